Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

''' <summary>
''' Follows the same per-call connection and transaction pattern as the concept DAO, but for
''' incident types (tipo_incidente, dias_estimado). It adds a report query that joins tickets with
''' their expenses.
''' </summary>
Public Class Incidentes_DAO
#Region "Consultas_SELECT"
    ''' <summary>
    ''' The filtro text must be a complete SQL condition with no leading AND, because it is appended
    ''' after "and". An empty filtro returns all incident types.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim strSQL As String
        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)            'Establece la conexión.
        strSQL = "SELECT idIncidente, tipo_incidente, dias_estimado FROM mantenimiento_incidentes where 1=1 "
        If filtro <> "" Then
            strSQL += " and  " & filtro
        End If

        Dim cmd As DbCommand = bd.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Listar_Todos = bd.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Counts the rows with the given id. A result of 0 means the incident type does not exist.
    ''' </summary>
    Public Shared Function Contar_Registro(idIncidente As Integer) As Integer
        Dim strSQL As String
        strSQL = "SELECT COUNT(idIncidente) FROM mantenimiento_incidentes WHERE idIncidente = @idIncidente "
        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)            'Establece la conexión.
        Dim cmd As DbCommand = bd.GetSqlStringCommand(strSQL)
        bd.AddInParameter(cmd, "@idIncidente", DbType.Int32, idIncidente)
        Try
            cmd.CommandTimeout = 100000000
            Contar_Registro = CInt(bd.ExecuteScalar(cmd))
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "METODOS DE ACTUALIZACION"
    ''' <summary>
    ''' Inserts an incident type. Tipo_incidente goes in as a parameter, while Dias_estimados is
    ''' written into the SQL text as its string form.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Incidentes_BE) As Boolean

        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)            'Establece la conexión.
        Dim strSQL As String = ""
        Dim result As Integer = 0

        Try
            Using cn As DbConnection = bd.CreateConnection
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    ' With Dias_estimados = 3, the statement ends "VALUES (@tipo_incidente, 3 )".
                    strSQL = "INSERT INTO mantenimiento_incidentes (tipo_incidente, dias_estimado) VALUES (@tipo_incidente, " & BE.Dias_estimados & " )"

                    Dim cmd As DbCommand = bd.GetSqlStringCommand(strSQL)
                    bd.AddInParameter(cmd, "@tipo_incidente", DbType.String, If(BE.Tipo_incidente, ""))
                    cmd.CommandTimeout = 100000000
                    ' The transaction commits only when exactly one row was inserted.
                    Dim IsNewRegistro = bd.ExecuteNonQuery(cmd, tx) = 1
                    If IsNewRegistro Then
                        tx.Commit()
                        Nuevo = True
                    Else
                        tx.Rollback()
                        Nuevo = False
                    End If
                Catch exTr As Exception
                    ' A failed insert is rolled back first, then rethrown with only its message.
                    tx.Rollback()
                    Throw New System.Exception(exTr.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Loads one incident type by id. When no row matches, an empty Incidentes_BE is returned
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function Obtener(ByVal idIncidente As Integer) As Incidentes_BE
        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)            'Establece la conexión.
        Dim cmd As DbCommand
        Dim reader As DbDataReader
        Dim strSQL As String

        strSQL = "SELECT idincidente, tipo_incidente, dias_estimado    FROM mantenimiento_incidentes WHERE idIncidente='" & idIncidente & "' "

        cmd = bd.GetSqlStringCommand(strSQL)
        Dim BE As New Incidentes_BE
        Try
            cmd.CommandTimeout = 100000000
            reader = bd.ExecuteReader(cmd)
            Using reader
                If reader.HasRows Then
                    While reader.Read
                        ' DBNull maps to 0 for both numeric columns and to an empty string for the
                        ' type name. If several rows match, the last row read wins.
                        BE.IdIncidentes = IIf(IsDBNull(reader("idIncidente")), 0, reader("idIncidente"))
                        BE.Tipo_incidente = IIf(IsDBNull(reader("tipo_incidente")), "", reader("tipo_incidente"))
                        BE.Dias_estimados = IIf(IsDBNull(reader("dias_estimado")), 0, reader("dias_estimado"))
                    End While
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Updates both columns of the row identified by BE.IdIncidentes. Dias_estimados is sent as a
    ''' quoted literal: 5 becomes dias_estimado='5', which relies on SQL Server converting it to the
    ''' column's type.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Incidentes_BE) As Boolean
        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)            'Establece la conexión.
        Dim cmd As DbCommand
        Dim strSQL As String = ""

        Try
            Using cn As DbConnection = bd.CreateConnection
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Try

                    strSQL = "UPDATE mantenimiento_incidentes SET dias_estimado='" & BE.Dias_estimados & "' , tipo_incidente=@tipo_incidente WHERE idIncidente='" & BE.IdIncidentes & "'"

                    cmd = bd.GetSqlStringCommand(strSQL)
                    bd.AddInParameter(cmd, "@tipo_incidente", DbType.String, If(BE.Tipo_incidente, ""))
                    cmd.CommandTimeout = 100000000
                    ' The method returns False, after a rollback, when the id matches no row.
                    Dim IsNewRegistro = bd.ExecuteNonQuery(cmd, tx) = 1
                    If IsNewRegistro Then
                        tx.Commit()
                        Actualiza = True
                    Else
                        tx.Rollback()
                        Actualiza = False
                    End If
                Catch exTr As Exception
                    tx.Rollback()
                    Throw New System.Exception(exTr.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes by id inside a transaction. It returns True only for exactly one deleted row.
    ''' </summary>
    Public Shared Function Eliminar(ByVal idIncidente As Integer) As Boolean

        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)            'Establece la conexión.
        Dim strSQL As String = ""
        Dim result As Integer = 0

        Try
            Using cn As DbConnection = bd.CreateConnection
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    strSQL = "delete mantenimiento_incidentes where idIncidente = '" & idIncidente & "'"

                    Dim cmd As DbCommand = bd.GetSqlStringCommand(strSQL)
                    cmd.CommandTimeout = 100000000
                    Dim IsNewRegistro = bd.ExecuteNonQuery(cmd, tx) = 1
                    If IsNewRegistro Then
                        tx.Commit()
                        Eliminar = True
                    Else
                        tx.Rollback()
                        Eliminar = False
                    End If
                Catch exTr As Exception
                    tx.Rollback()
                    ' Throw with no argument rethrows the original exception, so a SqlException
                    ' keeps its Number and can reach the filtered handler below.
                    Throw
                End Try
            End Using
        Catch ex As SqlClient.SqlException When ex.Number = 547
            Throw New System.Exception("No se puede eliminar este registro, esta siendo usado")
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists each expense line for tickets issued strictly between desde and hasta. Both bounds are
    ''' exclusive, so a ticket stamped exactly at desde or hasta is left out.
    ''' </summary>
    Public Shared Function Listar_Todos_Gastos(desde As Date, hasta As Date) As DataTable
        Dim strSQL As String
        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)  'Establece la conexión.
        ' GRUPO walks two levels up the location tree from the store's location H and keeps that
        ' ancestor only if its type is 1; ZONA takes H's direct parent only if its type is 2.
        ' Where the hierarchy does not match, the column is NULL. Because every join is INNER,
        ' expenses whose store has no location row, or whose ticket has no matching technician or
        ' person, are dropped. NOLOCK reads without shared locks, so uncommitted rows can appear.
        strSQL = "SELECT A.TICKET AS 'TICKET', D.TIPO_INCIDENTE AS 'INCIDENTE', E.SUCURSAL AS 'TIENDA', F.PERSONA AS 'REPORTADO_POR', G.NOMBRE AS 'TEC_RESPONSABLE', C.CONCEPTO AS 'CONCEPTO', B.IMPORTE AS 'IMPORTE', B.DESCRIPCION AS 'DESCRIPCION_GASTO', " _
        & "'GRUPO' = (SELECT X1.LOCALIZACION FROM MANTENIMIENTO_LOCALIZACION X1 WITH (NOLOCK) WHERE X1.IDTIPO_LOCALIZACION = 1 AND X1.IDLOCALIZACION IN ( SELECT X2.IDLOCALIZACION_PADRE FROM MANTENIMIENTO_LOCALIZACION X2 WITH (NOLOCK) WHERE X2.IDLOCALIZACION IN ( SELECT X3.IDLOCALIZACION_PADRE FROM MANTENIMIENTO_LOCALIZACION X3 WITH (NOLOCK) WHERE X3.IDLOCALIZACION = H.IDLOCALIZACION ) ) ), " _
        & "'ZONA' = (SELECT X4.LOCALIZACION FROM MANTENIMIENTO_LOCALIZACION X4 WITH (NOLOCK) WHERE X4.IDTIPO_LOCALIZACION = 2 AND X4.IDLOCALIZACION IN ( SELECT X5.IDLOCALIZACION_PADRE FROM MANTENIMIENTO_LOCALIZACION X5 WITH (NOLOCK) WHERE X5.IDLOCALIZACION = H.IDLOCALIZACION ) ) " _
        & "FROM MANTENIMIENTO_TICKETS A WITH (NOLOCK)" _
        & "INNER JOIN MANTENIMIENTO_INCIDENTES_GASTOS B WITH (NOLOCK) ON A.TICKET = B.TICKET" _
        & " INNER JOIN MANTENIMIENTO_INCIDENTES_GASTOS_CONCEPTOS C WITH (NOLOCK) ON B.IDCONCEPTO = C.IDCONCEPTO" _
        & " INNER JOIN MANTENIMIENTO_INCIDENTES D WITH (NOLOCK) ON D.IDINCIDENTE = A.IDINCIDENTE" _
        & " INNER JOIN M_SUCURSALES E WITH (NOLOCK) ON A.IDSUCURSAL = E.IDSUCURSAL" _
        & " INNER JOIN M_PERSONAS F WITH (NOLOCK) ON A.IDPERSONA_EMPLEADO = F.IDPERSONA" _
        & " INNER JOIN SYS_USUARIOS G WITH (NOLOCK) ON A.TECNICO = G.CODIGO_USUARIO" _
        & " INNER JOIN MANTENIMIENTO_LOCALIZACION H WITH (NOLOCK) ON A.IDSUCURSAL = H.IDSUCURSAL" _
        & " WHERE A.FECHA_EMISION > '" & Definiciones.MiFecha(desde) & "'" _
        & " AND A.FECHA_EMISION < '" & Definiciones.MiFecha(hasta) & "'"

        Dim cmd As DbCommand = bd.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            ' Only the first table is returned, since the query yields one result set.
            Listar_Todos_Gastos = bd.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
#End Region

End Class
