' Adds products to an existing price list in one database transaction, and loads the active price
' lists for a selector. Actualiza reads the highest detail sequence for the list. For each detail
' it then checks whether the product is already on the list and inserts only the new ones, with
' consecutive sequence numbers. It commits only when at least one insert ran and the total of
' affected rows equals the number of inserts. Lista_CB reads from either the central or the local
' connection and can append an "all lists" row. Both methods take the company code from app
' settings.
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration

Partial Public Class Lista_Precio_DAO

#Region "Mantenimiento de Listas de Precio"
    ''' <summary>
    ''' Returns True only after a commit. It returns False after a rollback, and on an error it
    ''' rolls back and throws a new Exception that carries only the original message, so the
    ''' original type and stack trace are lost.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Lista_Precio_BE) As Boolean
        Dim Base_De_Datos As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand
        Dim oDetalleBE As BusinessEntities.Lista_Precio_BE.DetalleBE
        Dim Cantidad_Registros As Integer = 0
        Dim Filas_Insertadas As Integer = 0
        Dim Secuencia As Integer = 0
        Dim Sql As String
        Dim Sql_del As String
        Try
            Using Conexion As DbConnection = Base_De_Datos.CreateConnection()
                Conexion.Open()
                Dim transaccion As DbTransaction = Conexion.BeginTransaction
                Try

                    ' Runs inside the transaction so the sequence comes from the same connection
                    ' that inserts. Example: if the highest secuencia is 7, new rows get 8, 9 and
                    ' so on; a list with no details starts at 1.
                    Sql = "SELECT TOP 1 secuencia FROM detalle_lista_precios WHERE codigo_lista=@codigo_lista AND codigo_empresa=@codigo_empresa ORDER BY secuencia DESC"
                    cmd = Base_De_Datos.GetSqlStringCommand(Sql)
                    Base_De_Datos.AddInParameter(cmd, "@codigo_lista", DbType.String, CStr(BE.Codigo_Lista))
                    Base_De_Datos.AddInParameter(cmd, "@codigo_empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa"))
                    cmd.CommandTimeout = 100000000
                    Using dr As DbDataReader = Base_De_Datos.ExecuteReader(cmd, transaccion)
                        If dr.HasRows Then
                            Do While dr.Read
                                ' TOP 1 limits the reader to one row, so this loop runs at most
                                ' once.
                                Secuencia = dr("secuencia") + 1
                            Loop
                        Else
                            Secuencia = 1
                        End If
                        dr.Close()
                    End Using
                    cmd.Dispose()

                    ' The insert text is built once and reused for every new product. The state is
                    ' fixed at '01', most price and discount columns at '0.0' and the offer flags
                    ' at 'N'. Only the public prices, the editability flags and the audit fields
                    ' come from parameters.
                    Sql = "INSERT INTO detalle_lista_precios (" & _
                    "codigo_empresa,codigo_lista," & _
                    "secuencia,codigo_producto," & _
                    "codigo_estado,flag_precio_editable,flag_descuento_editable," & _
                    "precio_unitario," & _
                    "porc_descuento,flag_oferta_distribuidor," & _
                    "precio_oferta_distribuidor," & _
                    "precio_unitario_me," & _
                    "precio_unitario_mn," & _
                    "precio_oferta_distribuidor_me," & _
                    "precio_publico," & _
                    "porc_descuento_publico,flag_precio_oferta," & _
                    "precio_oferta," & _
                    "precio_publico_me," & _
                    "precio_oferta_me," & _
                    "flag_descuento_publico_fijo,flag_descuento_distribuidor_fijo," & _
                    "fecha_creacion,usuario_creacion,maquina_creacion) " & _
                    "VALUES (@codigo_empresa,@codigo_lista," & _
                    "@secuencia,@codigo_producto," & _
                    "'01',@flag_precio_editable,@flag_descuento_editable," & _
                    "'0.0'," & _
                    "'0.0','N'," & _
                    "'0.0'," & _
                    "'0.0'," & _
                    "'0.0'," & _
                    "'0.0'," & _
                    "@precio_publico," & _
                    "'0.0','N'," & _
                    "'0.0'," & _
                    "@precio_publico_me," & _
                    "'0.0'," & _
                    "'N','N'," & _
                    "@fecha_creacion,@usuario_creacion,@maquina_creacion)"

                    ' The existence check runs on the same transaction, so it also sees rows
                    ' inserted earlier in this loop. A product repeated in Detalles is therefore
                    ' inserted only once.
                    For Each oDetalleBE In BE.Detalles
                        Dim Insertar As Boolean = False
                        Sql_del = "SELECT codigo_producto FROM detalle_lista_precios WHERE codigo_lista=@codigo_lista AND codigo_producto=@codigo_producto AND codigo_empresa=@codigo_empresa "
                        cmd = Base_De_Datos.GetSqlStringCommand(Sql_del)
                        Base_De_Datos.AddInParameter(cmd, "@codigo_lista", DbType.String, CStr(BE.Codigo_Lista))
                        Base_De_Datos.AddInParameter(cmd, "@codigo_producto", DbType.String, oDetalleBE.Codigo_Producto)
                        Base_De_Datos.AddInParameter(cmd, "@codigo_empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa"))
                        cmd.CommandTimeout = 100000000
                        Using dr_del As DbDataReader = Base_De_Datos.ExecuteReader(cmd, transaccion)
                            If Not dr_del.HasRows Then
                                Insertar = True
                            End If
                            dr_del.Close()
                        End Using
                        cmd.Dispose()
                        Sql_del = ""

                        If Insertar Then
                            ' Counts attempted inserts; later compared with Filas_Insertadas to
                            ' decide between commit and rollback.
                            Cantidad_Registros += 1
                            cmd = Base_De_Datos.GetSqlStringCommand(Sql)
                            Base_De_Datos.AddInParameter(cmd, "@codigo_empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa"))
                            Base_De_Datos.AddInParameter(cmd, "@codigo_lista", DbType.String, CStr(BE.Codigo_Lista))
                            Base_De_Datos.AddInParameter(cmd, "@secuencia", DbType.String, CStr(Secuencia))
                            Base_De_Datos.AddInParameter(cmd, "@codigo_producto", DbType.String, oDetalleBE.Codigo_Producto)
                            Base_De_Datos.AddInParameter(cmd, "@flag_precio_editable", DbType.String, BE.Flag_Precio_Editable)
                            Base_De_Datos.AddInParameter(cmd, "@flag_descuento_editable", DbType.String, BE.Flag_Descuento_Editable)
                            ' With Codigo_Moneda "01", Precio_Publico is stored as is and the _me
                            ' value is the price divided by tipo_cambio_pos. Otherwise the price
                            ' is multiplied by the rate, and the _me value is the raw price.
                            ' Example: price 10 and rate 3.5 give 10 and about 2.857 under "01",
                            ' and 35 and 10 otherwise. IIf evaluates both branches, so both
                            ' conversions of the setting always run.
                            Base_De_Datos.AddInParameter(cmd, "@precio_publico", DbType.String, CStr(IIf(BE.Codigo_Moneda = "01", CStr(oDetalleBE.Precio_Publico), CStr(oDetalleBE.Precio_Publico * ConfigurationManager.AppSettings("tipo_cambio_pos")))))
                            Base_De_Datos.AddInParameter(cmd, "@precio_publico_me", DbType.String, CStr(IIf(BE.Codigo_Moneda = "01", CStr(oDetalleBE.Precio_Publico / ConfigurationManager.AppSettings("tipo_cambio_pos")), CStr(oDetalleBE.Precio_Publico))))
                            Base_De_Datos.AddInParameter(cmd, "@fecha_creacion", DbType.String, Definiciones.MiFecha(Now()))
                            Base_De_Datos.AddInParameter(cmd, "@usuario_creacion", DbType.String, ConfigurationManager.AppSettings("usuario_id"))
                            Base_De_Datos.AddInParameter(cmd, "@maquina_creacion", DbType.String, Definiciones.Maquina)
                            cmd.CommandTimeout = 100000000
                            Filas_Insertadas += Base_De_Datos.ExecuteNonQuery(cmd, transaccion)
                            cmd.Dispose()
                            ' Advances only after an actual insert, so the sequence numbers stay
                            ' contiguous when products are skipped.
                            Secuencia += 1
                        End If
                    Next

                    ' If every product already existed, nothing was inserted and the transaction
                    ' is rolled back. The caller gets False in that case just as for a row-count
                    ' mismatch.
                    If Cantidad_Registros > 0 Then

                        If Filas_Insertadas = Cantidad_Registros Then

                            transaccion.Commit()
                            Return True

                        End If
                    End If
                    transaccion.Rollback()
                    Return False

                Catch ex As Exception
                    ' Rolls back before rethrowing so no partial set of details stays written.
                    transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Flag_SC switches both the connection and the app-setting key for the company code to their
    ''' central variants. The untyped return value is the DataTable built below.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Flag_SC As Boolean, ByVal Flag_Todos As Boolean)
        Dim oDatabase As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim oDbCommand As DbCommand
        Dim strSQL As String = "SELECT codigo_lista,lista FROM cabecera_lista_precios WHERE codigo_estado='01' AND codigo_empresa=@codigo_empresa " & "ORDER BY lista"
        oDbCommand = oDatabase.GetSqlStringCommand(strSQL)
        oDatabase.AddInParameter(oDbCommand, "@codigo_empresa", DbType.String, CStr(ConfigurationManager.AppSettings(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa"))))
        Dim myTabla As New DataTable
        Try
            Dim Fila As DataRow
            oDbCommand.CommandTimeout = 100000000
            myTabla = oDatabase.ExecuteDataSet(oDbCommand).Tables(0)
            ' The extra row is added after the query has sorted by name, so it ends up last, with
            ' codigo_lista 0. AcceptChanges marks it unchanged, so the table looks entirely
            ' freshly loaded.
            If Flag_Todos Then
                Fila = myTabla.NewRow
                Fila("codigo_lista") = 0
                Fila("lista") = "TODAS LAS LISTAS DE PRECIOS"
                myTabla.Rows.Add(Fila)
                myTabla.AcceptChanges()
            End If
            Return myTabla
        Catch ex As Exception
            ' Wraps any failure in a new Exception with only the message, as Actualiza does.
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

End Class
