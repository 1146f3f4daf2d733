Imports System.Data.Common
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Warehouse numbering and settings read by the inventory movements: the entry ("I") and exit
''' ("S") document counters of each warehouse per company (almacenes_empresas), its audit record
''' and its queue settings.
''' </summary>
Public Class Almacen_DAO

    ''' <summary>
    ''' Next entry ("I") or exit ("S") document number of the warehouse for the company: the
    ''' counter plus one, 1 when the counter is empty. Company 0 is the "idempresa" setting.
    ''' </summary>
    Public Shared Function Obtener_Numero_Documento(ByVal Tipo As String, ByVal IdAlmacen As Integer, ByVal IdEmpresa As Integer) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "SELECT ISNULL(" & IIf(Tipo = "S", "num_salida", "num_ingreso") & ",0)+1 AS numero_documento " &
                            "FROM almacenes_empresas WITH (nolock) WHERE idalmacen=@idalmacen AND idempresa=@idempresa"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@idalmacen", DbType.Int32, IdAlmacen)
        db.AddInParameter(cmd, "@idempresa", DbType.Int32, IIf(IdEmpresa = 0, ConfigurationManager.AppSettings("idempresa"), IdEmpresa))
        Try
            cmd.CommandTimeout = 100000000
            Dim numero As Object = db.ExecuteScalar(cmd)
            Return IIf(numero Is Nothing OrElse IsDBNull(numero), 1, numero)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Advances the entry ("I") or exit ("S") counter of the warehouse for the company by one,
    ''' inside the caller's transaction, and logs the change on the warehouse's audit record.
    ''' True when the counter row was updated.
    ''' </summary>
    Public Shared Function Actualiza_Numero_Documento(ByVal Tipo As String, ByVal IdAlmacen As Integer, ByVal IdAuditoria As Integer, ByVal transaction As DbTransaction, ByVal IdEmpresa As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Try
            If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("ALMACENES", transaction)
            If IdAuditoria > 0 AndAlso Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 2, "MODIFICACION DEL NUMERO DE DOCUMENTO", transaction) Then
                Dim campo As String = IIf(Tipo = "S", "num_salida", "num_ingreso")
                Dim sql As String = "UPDATE almacenes_empresas SET " & campo & "=ISNULL(" & campo & ",0)+1 " &
                                    "WHERE idalmacen=@idalmacen AND idempresa=@idempresa"
                Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                db.AddInParameter(cmd, "@idalmacen", DbType.Int32, IdAlmacen)
                db.AddInParameter(cmd, "@idempresa", DbType.Int32, IIf(IdEmpresa = 0, ConfigurationManager.AppSettings("idempresa"), IdEmpresa))
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd, transaction) = 1
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>The warehouse's audit record, 0 when it has none.</summary>
    Public Shared Function Obtener_IdAuditoria(ByVal IdAlmacen As Integer) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT TOP 1 ISNULL(idauditoria,0) FROM almacenes WITH (nolock) WHERE idalmacen=@idalmacen")
        db.AddInParameter(cmd, "@idalmacen", DbType.Int32, IdAlmacen)
        Try
            cmd.CommandTimeout = 100000000
            Dim id As Object = db.ExecuteScalar(cmd)
            Return IIf(id Is Nothing OrElse IsDBNull(id), 0, id)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The warehouse's two-digit code (as codigo_empresa is written on the kardex, "00" when the
    ''' warehouse is not found) and its queue flag.
    ''' </summary>
    Public Shared Function ObtenerCodigoAlmacen(ByVal IdAlmacen As Integer) As Almacen_BE
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT TOP 1 idalmacen, ISNULL(flag_colas,'N') AS flag_colas FROM almacenes WITH (nolock) WHERE idalmacen=@idalmacen")
        db.AddInParameter(cmd, "@idalmacen", DbType.Int32, IdAlmacen)
        Dim BE As New Almacen_BE
        BE.codigo_almacen = "00"
        BE.flag_colas = "N"
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                While dr.Read
                    BE.codigo_almacen = Right("0" & dr("idalmacen"), 2)
                    BE.flag_colas = dr("flag_colas")
                End While
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The queue settings (almacenes_permisos_queue) of the warehouse for the movement: queue
    ''' type, queue name and price list.
    ''' </summary>
    Public Shared Function almacenesColasPorIdmovimiento(ByVal IdAlmacen As Integer, ByVal IdMovimiento As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT idempresa,idalmacen,idmovimiento,idlista,idtipocola,nombre FROM almacenes_permisos_queue WITH (nolock) " &
                                                     "WHERE idalmacen=@idalmacen AND idmovimiento=@idmovimiento AND idempresa=@idempresa")
        db.AddInParameter(cmd, "@idalmacen", DbType.Int32, IdAlmacen)
        db.AddInParameter(cmd, "@idmovimiento", DbType.Int32, IdMovimiento)
        db.AddInParameter(cmd, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
