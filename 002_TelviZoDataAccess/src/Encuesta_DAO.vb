' Reads and writes survey data through an Enterprise Library SqlDatabase built from the connection
' string in BusinessEntities.General.Conexion. Traer_Preguntas loads the active questions for a
' company and branch, GuardarRespuesta stores one answer, and Listar_Analisis_Encuesta returns an
' analysis table of documents with their answers. Each shared method opens its own connection,
' builds SQL text, runs it through the Database object and holds no state between calls. Any error
' is rethrown as a plain Exception carrying only the message, so callers lose the original
' exception type and stack trace.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Public Class Encuesta_DAO

    ''' <summary>
    ''' Both ids are integers, so they are appended to the SQL as numeric text. The inner joins keep
    ''' only questions and question types whose estado is '01', under active surveys. An empty table
    ''' means nothing matched.
    ''' </summary>
    Public Shared Function Traer_Preguntas(ByVal IdEmpresa As Integer, IdSucursal As Integer) As DataTable
        Dim dtb As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Sql As String
        Dim cmd As DbCommand
        Dim dtr As DataTable = New DataTable
        Try
            Using cn As DbConnection = dtb.CreateConnection
                cn.Open()
                Try

                    Sql = "select a.idencuesta, a.idempresa,a.idsucursal, b.idpregunta, b.idtipopregunta,b.pregunta, " &
" b.rango, b.valor1, b.valor2, b.listado, c.tipo " &
" from ENCUESTA a with (nolock) " &
" inner join ENCUESTA_PREGUNTAS b with (nolock) on a.idencuesta=b.idencuesta and b.estado='01' " &
" inner join ENCUESTA_TIPO_PREGUNTA c with (nolock) on b.idtipopregunta=c.idtipopregunta and c.estado='01' " &
" where a.estado='01' and a.idempresa=" & IdEmpresa & " and a.idsucursal=" & IdSucursal


                    cmd = dtb.GetSqlStringCommand(Sql)
                    cmd.CommandTimeout = 100000000
                    ' Only the first table of the returned DataSet is used.
                    dtr = dtb.ExecuteDataSet(cmd).Tables(0)
                    Return dtr
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function


    ''' <summary>
    ''' Returns True only after ExecuteNonQuery completes. Any failure is thrown rather than
    ''' returned as False.
    ''' </summary>
    Public Shared Function GuardarRespuesta(ByVal IdEncuesta As Integer, ByVal IdPregunta As Integer,
                                            ByVal IdPersona As Integer, ByVal Respuesta As String, ByVal Idtransaccion As Integer) As Boolean
        Dim res As Boolean = False
        Dim dtb As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Sql As String
        Dim cmd As DbCommand
        Try
            Using cn As DbConnection = dtb.CreateConnection
                cn.Open()
                Try

                    ' The numeric ids are written into the text, while the free-form answer goes
                    ' through a parameter. Fecha is stamped from the server clock by getdate().
                    Sql = "INSERT INTO ENCUESTA_RESPUESTA ([IDENCUESTA] ,[IDPREGUNTA] ,[IDPERSONA] ,[RESPUESTA],[Fecha],[idtransaccion]) VALUES (" & IdEncuesta & "," &
                           IdPregunta & "," & IdPersona & ",@Respuesta,getdate()," & Idtransaccion & ") "

                    cmd = dtb.GetSqlStringCommand(Sql)
                    cmd.CommandTimeout = 100000000
                    ' A Nothing answer is stored as an empty string.
                    dtb.AddInParameter(cmd, "@Respuesta", DbType.String, If(Respuesta, ""))

                    dtb.ExecuteNonQuery(cmd)
                    res = True
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns one row per qualifying document, newest FECHA_CREACION first, with its customer,
    ''' location and answer data.
    ''' </summary>
    Public Shared Function Listar_Analisis_Encuesta(ByVal Fecha_Inicio As Date, ByVal Fecha_Fin As Date, ByVal filtro As String) As DataTable
        Dim dtb As Database = New SqlDatabase(BusinessEntities.General.Conexion)

        Dim sql As String
        Dim cmd As DbCommand
        Dim dtr As New DataTable
        Try
            Using cn As DbConnection = dtb.CreateConnection
                cn.Open()
                Try
                    Dim idsSucursal As New List(Of Integer)

                    ' Subquery y takes documents with CODIGO_ESTADO 12 in the date range and drops
                    ' the fixed branch and document-code lists. It left-joins answers so that
                    ' documents without an answer still appear, with Respuesta forced to 0. The
                    ' outer join to ENCUESTA keeps only branches with an active survey. A document
                    ' repeats once per such survey and once per matching answer row. "where 1=1"
                    ' lets each later filter start with "and".
                    sql = "	select y.idtransaccion,y.IdSucursal,y.SUCURSAL,y.IdEmpresa,y.EMPRESA,y.Respuesta,y.Fecha,y.FECHA_CREACION,y.Cantidad,y.Ventas " &
                        " ,Y.PERSONA,Y.DIRECCION,Y.EMAIL1,Y.cumpleanio,Y.UBIGEO,Y.DEPARTAMENTO,Y.PROVINCIA,Y.DISTRITO " &
                        " from " &
                        " (SELECT X.idtransaccion,X.IdSucursal,f.SUCURSAL,X.IdEmpresa,C.EMPRESA, " &
                        " CASE   WHEN a.Respuesta = '' THEN 0 " &
                         " WHEN A.Respuesta IS NULL THEN 0 " &
                         " ELSE A.Respuesta END AS Respuesta " &
                        " ,convert(date,x.FECHA_DOCUMENTO) as Fecha,x.FECHA_CREACION, 1 AS Cantidad " &
                        " ,1 AS Ventas " &
            " ,P.PERSONA,P.DIRECCION,P.EMAIL1,P.cumpleanio,P.UBIGEO,U.DEPARTAMENTO,U.PROVINCIA,U.DISTRITO " &
" FROM dbo.CABECERA_DOCUMENTO X WITH (nolock)  " &
" LEFT JOIN dbo.ENCUESTA_RESPUESTA AS a WITH (nolock) ON X.IDTRANSACCION=A.idtransaccion  " &
" LEFT JOIN dbo.ENCUESTA AS b WITH (nolock) ON a.IdEncuesta = b.IdEncuesta " &
" INNER JOIN dbo.EMPRESAS AS C WITH (nolock) ON  X.IdEmpresa=C.IDEMPRESA " &
" INNER JOIN dbo.M_SUCURSALES AS f WITH (nolock) ON f.IDSUCURSAL=x.idsucursal " &
" INNER JOIN dbo.M_PERSONAS AS P WITH (nolock) ON  X.IDPERSONA=P.IDPERSONA " &
" LEFT JOIN VW_UBIGEO_GEOGRAFICO AS U WITH (nolock) ON U.CODIGO_UBIGEO=P.UBIGEO " &
                        " WHERE convert(date,x.FECHA_DOCUMENTO) between  " &
                        " convert(date,@FechaInicio) and convert(date,@FechaFin) " &
                        " and x.idsucursal not in (1,23) and x.CODIGO_ESTADO=12  " &
                        " and x.CODIGO_DOCUMENTO in (select CODIGO_DOCUMENTO from DOCUMENTOS where CODIGO_DOCUMENTO not in ('003','026','069'))  ) y " &
                        " inner join ENCUESTA z  WITH (nolock) ON  y.idsucursal=z.IdSucursal and z.Estado='01' " &
                        " where 1=1 "

                    ' A Nothing or empty filtro adds no branch filter. Each comma part is trimmed
                    ' of spaces and single quotes and then parsed. For example, "'5', 7,x" gives
                    ' @suc0=5 and @suc1=7, and "x" is skipped.
                    If filtro <> "" Then
                        Dim marcadores As New List(Of String)
                        For Each parte As String In filtro.Split(","c)
                            Dim id As Integer
                            If Integer.TryParse(parte.Trim().Trim("'"c), id) Then
                                marcadores.Add("@suc" & idsSucursal.Count)
                                idsSucursal.Add(id)
                            End If
                        Next
                        ' If no part parses, no filter is added, so every branch is returned
                        ' rather than none.
                        If marcadores.Count > 0 Then
                            sql &= " and y.idsucursal in  (" & String.Join(",", marcadores) & ") "
                        End If
                    End If

                    sql &= " ORDER BY y.FECHA_CREACION desc "


                    cmd = dtb.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    ' Both bounds are sent as dates and compared with between on converted dates,
                    ' so both end days are fully included.
                    dtb.AddInParameter(cmd, "@FechaInicio", DbType.Date, Fecha_Inicio.Date)
                    dtb.AddInParameter(cmd, "@FechaFin", DbType.Date, Fecha_Fin.Date)
                    ' Names are built from the same index as the markers, so @suc i always
                    ' receives idsSucursal(i).
                    For i As Integer = 0 To idsSucursal.Count - 1
                        dtb.AddInParameter(cmd, "@suc" & i, DbType.Int32, idsSucursal(i))
                    Next
                    dtr = dtb.ExecuteDataSet(cmd).Tables(0)
                    Return dtr
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


End Class
