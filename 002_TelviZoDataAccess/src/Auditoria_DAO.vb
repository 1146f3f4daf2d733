' Reads and writes audit history for kardex headers, document headers and gift cards through
' Enterprise Library SqlDatabase commands built on the shared connection string. Nuevo reserves
' the next idauditoria and records the table name. Nuevo_Movimientos then appends numbered state
' rows to auditoria_movimientos under that id. Listar_Todos_Movimientos reads those rows back, and
' Listar_Corte_Inventario uses their dates to find which kardex headers cover a given date. The
' other listings build the same column shape from creation and update fields, so callers can show
' every source in one grid.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data
Imports System.Configuration

Public Class Auditoria_DAO

#Region "Listado"

#Region "Corte Inventario"

    ''' <summary>
    ''' Returns the kardex documents whose audit window contains Fecha. Each window runs from the
    ''' earliest to the latest date among the header's own date and its movements in states 1 or 2.
    ''' </summary>
    Public Shared Function Listar_Corte_Inventario(ByVal IdEmpresa As String, ByVal IdAlmacen As String, ByVal Fecha As Date) As DataTable
        ' The UNION ALL with a.fecha gives a header with no matching movements its own date as
        ' both bounds. Style 120 renders dates as char(10), so the outer CASE compares text. Fecha
        ' equal to a bound counts as inside. A NULL bound makes its comparison not true, so that
        ' row falls through to 'SI' and is kept.
        Dim sql As String = "SELECT documento, fecha, fecha_auditoria_min, fecha_auditoria_max, glosa  " &
        " from ( " &
        " select  " &
        " documento=(b.ABREVIADO+' '+dbo.FormatNum(a.NUMERO_SERIE,'000')+'-'+ dbo.FormatNum(a.NUMERO_DOCUMENTO,'0000000')) " &
        ",fecha=convert(char(10),a.FECHA ,120)" &
        ",fecha_auditoria_min = convert(char(10), " &
            "			(select MIN(FECHA) " &
            "			 FROM ( select fecha " &
            "					From AUDITORIA_MOVIMIENTOS  with(nolock)        " &
            "				    where IDAUDITORIA = a.IDAUDITORIA and IDESTADO in (1,2)  " &
            "                   UNION ALL  " &
            "                   Select a.fecha " &
            "					) as NNN ) " &
        "   ,120)  	" &
        ",fecha_auditoria_max = convert(char(10), " &
            "			(select MAX(FECHA) " &
            "			 FROM ( select fecha " &
            "					From AUDITORIA_MOVIMIENTOS  with(nolock)        " &
            "				    where IDAUDITORIA = a.IDAUDITORIA and IDESTADO in (1,2)  " &
            "                   UNION ALL  " &
            "                   Select a.fecha " &
            "					) as NNN ) " &
        "			,120)  " &
        ",glosa, idempresa, idalmacen " &
        " from CABECERA_KARDEX a with(nolock) inner join DOCUMENTOS b  with(nolock) " &
        " on a.CODIGO_DOCUMENTO = b.codigo_documento " &
        " where idempresa = @IdEmpresa And idalmacen = @IdAlmacen" &
        " ) as Mitabla " &
        " where (case when @Fecha<fecha_auditoria_min 	  then 'NO' 	  else (case when @Fecha>fecha_auditoria_max " &
        "				 then 'NO' 				 else 'SI' " &
        "           End " &
        "			)     End )='SI' " &
        " ORDER BY fecha DESC"


        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        ' Null company or warehouse becomes an empty string, which matches only rows stored with
        ' an empty code.
        db.AddInParameter(cmd, "@IdEmpresa", DbType.String, If(IdEmpresa, ""))
        db.AddInParameter(cmd, "@IdAlmacen", DbType.String, If(IdAlmacen, ""))
        ' Fecha is passed as the first eight characters of MiFecha's result, typed as a string, so
        ' it is compared as text against the formatted bounds.
        db.AddInParameter(cmd, "@Fecha", DbType.String, Left(MiFecha(Fecha), 8))
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Rethrows only the message, so callers lose the original exception type and stack.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Builds up to two rows from the kardex header itself. Row 1 is the creation and always
    ''' appears when the id exists. Row 2 is the update and appears only when usuario_actualiza is
    ''' set. Version is blank because the header has none.
    ''' </summary>
    Public Shared Function Listar_Todos_Movimientos_IdKardex(ByVal IdKardex As Integer) As DataTable
        ' The integer id is written into the text inside quotes, and SQL Server converts it back
        ' for the comparison with idkardex.
        Dim sql As String = "(SELECT secuencia = 1,estado = 'CREACIÓN',a.usuario_creacion as usuario,maquina_creacion as maquina,fecha_creacion as fecha,a.glosa, version='' " & _
        "FROM cabecera_kardex a WITH (NOLOCK) WHERE a.idkardex='" & IdKardex & "' " & _
        ")union all (SELECT secuencia = 2,estado = 'ACTUALIZACIÓN',a.usuario_actualiza as usuario,maquina_actualiza as maquina,fecha_actualiza as fecha,a.glosa, version='' " & _
        "FROM cabecera_kardex a WITH (NOLOCK) WHERE a.idkardex='" & IdKardex & "' and usuario_actualiza is not null )"
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try

            cmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Same two-row creation and update history as the kardex version, read from cabecera_documento
    ''' by transaction id and without NOLOCK hints.
    ''' </summary>
    Public Shared Function Listar_Todos_Movimientos_IdTransaccion(ByVal IdTransaccion As Integer) As DataTable
        Dim sql As String = "(SELECT secuencia = 1,estado = 'CREACIÓN',a.usuario_creacion as usuario,maquina_creacion as maquina,fecha_creacion as fecha,a.glosa, version='' " & _
        "FROM cabecera_documento a WHERE a.idtransaccion='" & IdTransaccion & "' " & _
        ")union all (SELECT secuencia = 2,estado = 'ACTUALIZACIÓN',a.usuario_actualiza as usuario,maquina_actualiza as maquina,fecha_actualiza as fecha,a.glosa, version='' " & _
        "FROM cabecera_documento a WHERE a.idtransaccion='" & IdTransaccion & "' and usuario_actualiza is not null )"
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try

            cmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists the stored movements of one audit, newest first. The LEFT JOIN keeps movements whose
    ''' state has no match in auditoria_estados, with a NULL estado.
    ''' </summary>
    Public Shared Function Listar_Todos_Movimientos(ByVal IdAuditoria As Integer) As DataTable
        Dim sql As String = "SELECT a.secuencia,b.estado,a.usuario,a.maquina,a.fecha,a.glosa, a.version " & _
        "FROM auditoria_movimientos a LEFT JOIN auditoria_estados b ON a.idestado=b.idestado WHERE a.idauditoria='" & IdAuditoria & "' ORDER BY a.fecha DESC "
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

  

    ''' <summary>
    ''' Returns at most a single creation row per matching gift card, with a glosa built as 'GC: '
    ''' followed by the card value.
    ''' </summary>
    Public Shared Function Listar_Todos_Movimientos_Gift_Card(ByVal gift_card As Integer) As DataTable
        Dim sql As String = "(SELECT secuencia = 1,estado = 'CREACIÓN',a.usuario_creacion as usuario,maquina_creacion as maquina,fecha_creacion as fecha,glosa='GC: '+a.gift_card, version='' " & _
        "FROM cabecera_gift_card a WHERE a.gift_card='" & gift_card & "' )"
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try

            cmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Nuevo"

    ''' <summary>
    ''' Allocates the next audit id and inserts its auditoria_tabla row inside the caller's
    ''' transaction. It returns the new id, or 0 when the insert affects a row count other than one.
    ''' </summary>
    Public Shared Function Nuevo(ByVal Tabla As String, ByVal transaction As DbTransaction) As Integer
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim IdCabeceraPersona As Integer = 0
        Try
            '------------------------OBTENER ULTIMO ID--------------------------------
            Dim sql As String = "SELECT TOP 1 idauditoria FROM auditoria_tabla WITH (UPDLOCK, HOLDLOCK) ORDER BY idauditoria DESC"
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            cmd.CommandTimeout = 100000000
            Using rdr As DbDataReader = db.ExecuteReader(cmd, transaction)
                If rdr.HasRows Then
                    While rdr.Read
                        ' TOP 1 yields a single row, so the loop assigns once. For example, a
                        ' highest stored id of 41 gives 42.
                        IdCabeceraPersona = rdr("idauditoria") + 1
                    End While
                Else
                    ' An empty table starts numbering at 1.
                    IdCabeceraPersona = 1
                End If
                rdr.Close()
            End Using
            cmd.Dispose()
            '-----------------------OBTENER ULTIMO ID------------------------------
            sql = ""
            sql = "INSERT INTO auditoria_tabla " &
            "(idauditoria,tabla) " &
            "VALUES ('" & IdCabeceraPersona & "',@Tabla) "

            cmd = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@Tabla", DbType.String, If(Tabla, ""))
            cmd.CommandTimeout = 100000000
            Dim retorno As Boolean = (db.ExecuteNonQuery(cmd, transaction) = 1)
            If retorno = True Then
                Return IdCabeceraPersona
            Else
                Return 0
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Appends one movement to an audit with the next per-audit sequence and returns True only if
    ''' exactly one row was inserted.
    ''' </summary>
    Public Shared Function Nuevo_Movimientos(ByVal IdAuditoria As Integer, ByVal IdEstado As Integer, Optional ByVal Glosa As String = "", Optional ByVal transaction As DbTransaction = Nothing) As Boolean
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Secuencia As Integer = 0
        Try
            '------------------------OBTENER ULTIMO ID--------------------------------
            Dim sql As String = "SELECT TOP 1 secuencia FROM auditoria_movimientos WITH (UPDLOCK, HOLDLOCK) WHERE idauditoria='" & IdAuditoria & "' ORDER BY secuencia DESC"
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            cmd.CommandTimeout = 100000000
            Using rdr As DbDataReader = db.ExecuteReader(cmd, transaction)
                If rdr.HasRows Then
                    While rdr.Read
                        Secuencia = rdr("secuencia") + 1
                    End While
                Else
                    Secuencia = 1
                End If
                rdr.Close()
            End Using
            cmd.Dispose()
            '-----------------------OBTENER ULTIMO ID------------------------------
            sql = ""
            sql = "INSERT INTO auditoria_movimientos " &
            "(idauditoria,secuencia,idestado,glosa,usuario,maquina,version,fecha) " &
            "VALUES ('" & IdAuditoria & "','" & Secuencia & "','" & IdEstado & "',@Glosa,@Usuario,@Maquina,@Version,GETDATE()) "

            cmd = db.GetSqlStringCommand(sql)
            db.AddInParameter(cmd, "@Glosa", DbType.String, If(Glosa, ""))
            ' User and version come from the usuario_id and version_sistema app settings, and a
            ' missing key is stored as an empty string. The timestamp comes from the server's
            ' GETDATE(), not the client clock.
            db.AddInParameter(cmd, "@Usuario", DbType.String, If(ConfigurationManager.AppSettings.Item("usuario_id"), ""))
            db.AddInParameter(cmd, "@Maquina", DbType.String, If(Maquina(), ""))
            db.AddInParameter(cmd, "@Version", DbType.String, If(ConfigurationManager.AppSettings.Item("version_sistema"), ""))
            cmd.CommandTimeout = 100000000
            Dim retorno As Boolean = (db.ExecuteNonQuery(cmd, transaction) = 1)
            Return retorno
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
