' Keeps a local stock balance table in line with a central one, for the warehouse named by the
' idalmacen application setting. TraerStockOnline reads the product's balance from a central view
' and, when it is found, inserts or updates the local row through InsertarProductoSaldo and
' ActualizarProductoSaldo. Each of those runs its single statement in its own transaction on the
' ASINCRONO database. TraerProductoSaldo reads the local row only. Errors in the sync path are
' appended to a text log rather than thrown, while the other methods rethrow them as plain
' exceptions carrying only the message.
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class AlmacenSaldos_DAO
    ''' <summary>
    ''' Returns the central rows, of which only the first drives the local write; if anything fails
    ''' the error is logged and the function returns Nothing.
    ''' </summary>
    Public Shared Function TraerStockOnline(ByVal CODIGO_PRODUCTO As String) As DataTable
        Dim NombreDelArchivo As String = "C:\Torberio-Data\desconexiones_log.txt"
        Dim dbComando As Common.DbCommand
        Try
            Dim dbDalvotorOnline As Database = New SqlDatabase(BusinessEntities.General.Conexion("CENTRAL"))
            Dim dbDalvotorLocal As Database = New SqlDatabase(BusinessEntities.General.Conexion("ASINCRONO"))
            Dim DT_Saldos As New DataTable
            Dim DT_Cantidad As New DataTable

            ' Creating the log file runs inside the Try, so a failure here, such as a missing
            ' folder, also lands in the handler, where AppendText then fails as well and is
            ' swallowed.
            If Not System.IO.File.Exists(NombreDelArchivo) Then
                Dim fs As System.IO.FileStream = IO.File.Create(NombreDelArchivo)
                fs.Close()
            End If


            Dim sql As String = "SELECT * FROM VW_ALMACENES_SALDOS where CODIGO_PRODUCTO=@CODIGO_PRODUCTO AND IDALMACEN=@IDALMACEN"
            dbComando = dbDalvotorOnline.GetSqlStringCommand(sql)
            dbDalvotorOnline.AddInParameter(dbComando, "@CODIGO_PRODUCTO", DbType.String, If(CODIGO_PRODUCTO, ""))
            dbDalvotorOnline.AddInParameter(dbComando, "@IDALMACEN", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idalmacen"))
            ' CommandTimeout is measured in seconds, so this value in effect removes the time
            ' limit.
            dbComando.CommandTimeout = 100000000
            DT_Saldos = dbDalvotorOnline.ExecuteDataSet(dbComando).Tables(0)
            If DT_Saldos.Rows.Count > 0 Then

                ' Counts local rows for the same product and warehouse to choose between insert
                ' and update.
                sql = "SELECT COUNT(*) AS CANTIDAD FROM ALMACENES_SALDOS where CODIGO_PRODUCTO=@CODIGO_PRODUCTO AND IDALMACEN=@IDALMACEN"
                dbComando = dbDalvotorLocal.GetSqlStringCommand(sql)
                dbDalvotorLocal.AddInParameter(dbComando, "@CODIGO_PRODUCTO", DbType.String, If(CODIGO_PRODUCTO, ""))
                dbDalvotorLocal.AddInParameter(dbComando, "@IDALMACEN", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idalmacen"))
                dbComando.CommandTimeout = 100000000
                DT_Cantidad = dbDalvotorLocal.ExecuteDataSet(dbComando).Tables(0)
                ' With no local row, the central STOCK_FECHA is inserted first and converted to
                ' Integer on the call; CANTIDAD is compared as an Object through late binding.
                If DT_Cantidad.Rows(0)("CANTIDAD") = 0 Then
                    InsertarProductoSaldo(CODIGO_PRODUCTO, DT_Saldos.Rows(0)("STOCK_FECHA"))
                End If
                ' The update runs for a positive balance, including right after an insert, and for
                ' any balance when the local row already existed. A
                ' DBNull STOCK_FECHA fails conversion and ends in the log path.
                If CInt(DT_Saldos.Rows(0)("STOCK_FECHA")) > 0 OrElse DT_Cantidad.Rows(0)("CANTIDAD") <> 0 Then
                    ActualizarProductoSaldo(CODIGO_PRODUCTO, DT_Saldos.Rows(0)("STOCK_FECHA"))
                End If
            End If
            Return DT_Saldos

        Catch ex As Exception

            ' The nested Try discards any error from writing the log, so the handler itself never
            ' throws; each entry holds the timestamp, the product code and the exception message.
            Try
                Dim streamWriter As System.IO.StreamWriter = System.IO.File.AppendText(NombreDelArchivo)
                With streamWriter
                    .Write(BusinessEntities.Definiciones.MiFechaDDMMYYYYHora(Now) + " |  CODIGO_PRODUCTO: " + CODIGO_PRODUCTO + " | Mensaje:" + ex.Message)
                    .Flush()
                    .Close()
                End With

            Catch MsgException2 As Exception

            End Try
        End Try
    End Function
    ''' <summary>
    ''' Reads the local balance rows for the product in the configured warehouse; any failure is
    ''' rethrown as a plain Exception with only the original message.
    ''' </summary>
    Public Shared Function TraerProductoSaldo(ByVal CODIGO_PRODUCTO As String) As DataTable
        Dim dbComando As Common.DbCommand
        Dim dbDalvotorLocal As Database = New SqlDatabase(BusinessEntities.General.Conexion("ASINCRONO"))
        Dim Sql As String = "select * from ALMACENES_SALDOS where CODIGO_PRODUCTO=@CODIGO_PRODUCTO and IDALMACEN=@IDALMACEN"
        dbComando = dbDalvotorLocal.GetSqlStringCommand(Sql)
        dbDalvotorLocal.AddInParameter(dbComando, "@CODIGO_PRODUCTO", DbType.String, If(CODIGO_PRODUCTO, ""))
        dbDalvotorLocal.AddInParameter(dbComando, "@IDALMACEN", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idalmacen"))
        Try
            dbComando.CommandTimeout = 100000000
            Return dbDalvotorLocal.ExecuteDataSet(dbComando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Inserts one local balance row with IDEMPRESA 1, no last-movement date and the server's
    ''' current time as the recalculation time, committing only when exactly one row was affected.
    ''' </summary>
    Public Shared Function InsertarProductoSaldo(ByVal CODIGO_PRODUCTO As String, ByVal STOCK_FECHA As Integer) As Boolean
        Dim dbComando As Common.DbCommand
        Dim dbDalvotorLocal As Database = New SqlDatabase(BusinessEntities.General.Conexion("ASINCRONO"))
        Dim Sql As String
        Try
            Using dbConexion As Common.DbConnection = dbDalvotorLocal.CreateConnection()
                dbConexion.Open()
                Dim dbTransaccion As Common.DbTransaction = dbConexion.BeginTransaction()

                Try
                    ' STOCK_FECHA is an Integer, so its text form in the statement is a plain
                    ' number such as 12 or -3.
                    Sql = "INSERT INTO ALMACENES_SALDOS (CODIGO_PRODUCTO,IDALMACEN,IDEMPRESA,STOCK_FECHA,FECHA_ULTIMO_MOVIMIENTO,FECHA_ULTIMO_RECALCULO) VALUES (@CODIGO_PRODUCTO,@IDALMACEN,1," + CStr(STOCK_FECHA) + ",NULL,GETDATE());"
                    dbComando = dbDalvotorLocal.GetSqlStringCommand(Sql)
                    dbDalvotorLocal.AddInParameter(dbComando, "@CODIGO_PRODUCTO", DbType.String, If(CODIGO_PRODUCTO, ""))
                    dbDalvotorLocal.AddInParameter(dbComando, "@IDALMACEN", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idalmacen"))
                    dbComando.CommandTimeout = 100000000
                    ' Any other row count rolls back and returns False; errors roll back and are
                    ' rethrown as plain exceptions, and the Using closes the connection on every
                    ' path.
                    If dbDalvotorLocal.ExecuteNonQuery(dbComando, dbTransaccion) = 1 Then
                        dbTransaccion.Commit()
                        Return True
                    Else
                        dbTransaccion.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    dbTransaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the local STOCK_FECHA for the product and warehouse and returns True only when
    ''' exactly one row changed.
    ''' </summary>
    Public Shared Function ActualizarProductoSaldo(ByVal CODIGO_PRODUCTO As String, ByVal STOCK_FECHA As Integer) As Boolean
        Dim dbComando As Common.DbCommand
        Dim dbDalvotorLocal As Database = New SqlDatabase(BusinessEntities.General.Conexion("ASINCRONO"))
        Dim Sql As String
        Try
            Using dbConexion As Common.DbConnection = dbDalvotorLocal.CreateConnection()
                dbConexion.Open()
                Dim dbTransaccion As Common.DbTransaction = dbConexion.BeginTransaction()

                Try
                    Sql = "UPDATE ALMACENES_SALDOS SET STOCK_FECHA=" + CStr(STOCK_FECHA) + " where CODIGO_PRODUCTO=@CODIGO_PRODUCTO and IDALMACEN=@IDALMACEN"
                    dbComando = dbDalvotorLocal.GetSqlStringCommand(Sql)
                    dbDalvotorLocal.AddInParameter(dbComando, "@CODIGO_PRODUCTO", DbType.String, If(CODIGO_PRODUCTO, ""))
                    dbDalvotorLocal.AddInParameter(dbComando, "@IDALMACEN", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idalmacen"))
                    dbComando.CommandTimeout = 100000000
                    ' Zero matching rows, or duplicates such as two rows for the same product and
                    ' warehouse, give a count other than 1, so the change is rolled back and False
                    ' is returned.
                    If dbDalvotorLocal.ExecuteNonQuery(dbComando, dbTransaccion) = 1 Then
                        dbTransaccion.Commit()
                        Return True
                    Else
                        dbTransaccion.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    dbTransaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
