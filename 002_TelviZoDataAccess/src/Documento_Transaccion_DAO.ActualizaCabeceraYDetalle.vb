' Updates a document header and fully rebuilds its detail lines inside one database transaction,
' and separately checks whether a voucher movement row exists for a given transaction, movement
' and date. Actualiza runs its steps in a fixed order on one connection and one transaction: make
' sure the document has an audit id, record an audit movement, update the header, delete every
' detail row, then insert all current details in a single batched command. It commits only when
' each step succeeds and the inserted row count matches the number of details; on any other
' outcome it rolls back and restores BE.IdAuditoria. ObtenerFecha is independent of Actualiza and
' runs its query outside any transaction.
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Sql
Partial Public Class Documento_Transaccion_DAO
    ''' <summary>
    ''' Returns True only after a commit. It returns False when the audit id stays at zero or below,
    ''' when Nuevo_Movimientos reports failure, when the header update touches no row, or when the
    ''' detail batch reports a row count other than the number of details. Exceptions roll back and
    ''' are rethrown.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Documento_Transaccion_BE) As Boolean
        Dim Instruccion As String
        Dim oCommand As DbCommand
        Dim oCommandDet As DbCommand
        Dim sqlDB As New SqlDatabase(Conexion())

        ' cont counts detail lines. It serves as the secuencia value, as the suffix of each
        ' detail's parameter names, and as the row count the detail batch must report.
        Dim cont As Integer = 0
        Try
            Using cnx As DbConnection = sqlDB.CreateConnection()
                cnx.Open()
                ' This transaction is passed to every Auditoria_DAO call and every command below,
                ' so all the writes commit or roll back together.
                Dim transaction As DbTransaction = cnx.BeginTransaction
                Dim idAuditoriaPrevio As Integer = BE.IdAuditoria


                    Try
                        ' An IdAuditoria of 0 means the document has no audit record yet. The new
                        ' record is created inside the same transaction, so a rollback removes it.
                        ' The id is written back to BE, and a rollback restores the earlier value.
                        If BE.IdAuditoria = 0 Then
                            BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_DOCUMENTO", transaction)
                        End If
                        ' If no positive audit id is available, neither branch runs and control
                        ' falls through to the rollback that returns False.
                        If BE.IdAuditoria > 0 Then
                            ' The movement is recorded with the document's Glosa before the header
                            ' is touched. A False result skips the update and leads to the
                            ' rollback.
                            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Glosa, transaction) Then
                                ' Free-text fields go through parameters, while amounts, dates and
                                ' ids are written into the text. Optional ids equal to 0 become
                                ' SQL NULL, for example IdVendedor = 0 gives idvendedor=NULL and
                                ' IdVendedor = 7 gives idvendedor='7'. An empty Codigo_ForPag
                                ' writes NULL instead of referencing @codigo_forpag. numero_serie,
                                ' numero_establecimiento, numero_punto_emision and
                                ' importe_transporte are inserted without quotes.
                                Instruccion = "UPDATE cabecera_documento SET idpersona=@idpersona," & _
                                              "fecha_documento='" & MiFecha(BE.Fecha_Documento.Date) & "'," & _
                                              "codigo_moneda=@codigo_moneda," & _
                                              "glosa=@glosa," & _
                                              "tipo_cambio='" & BE.Tipo_Cambio & "'," & _
                                              "importe_subtotal='" & BE.Importe_SubTotal & "'," & _
                                              "importe_inafecto='" & BE.Importe_Inafecto & "'," & _
                                              "importe_descuento='" & BE.Importe_Descuento & "'," & _
                                              "importe_igv='" & BE.Importe_IGV & "'," & _
                                              "importe_total='" & BE.Importe_Total & "'," & _
                                              "direccion_entrega=@direccion_entrega," & _
                                              "idauditoria='" & BE.IdAuditoria & "'," & _
                                              "fecha_vencimiento='" & MiFecha(BE.Fecha_Vencimiento.Date) & "'," & _
                                              "fecha_entrega='" & MiFecha(BE.Fecha_Entrega.Date) & "'," & _
                                              "codigo_forpag=" & IIf(BE.Codigo_ForPag = "", "NULL", "@codigo_forpag") & "," & _
                                              "documento_referencia=@documento_referencia," & _
                                              "nombre=@nombre," & _
                                              "direccion=@direccion," & _
                                              "telefono=@telefono," & _
                                              "correo_electronico=@correo_electronico," & _
                                              "identidad=@identidad," & _
                                              "porc_descuento='" & BE.Porc_Descuento & "'," & _
                                              "idtransaccion_origen=" & IIf(BE.IdTransaccion_Origen = 0, "NULL", "'" & BE.IdTransaccion_Origen & "'") & "," & _
                                              "idvoucher=" & IIf(BE.IdVoucher = 0, "NULL", "'" & BE.IdVoucher & "'") & "," & _
                                              "idkardex=" & IIf(BE.IdKardex = 0, "NULL", "'" & BE.IdKardex & "'") & "," & _
                                              "idvendedor=" & IIf(BE.IdVendedor = 0, "NULL", "'" & BE.IdVendedor & "'") & "," & _
                                              "idproyecto=" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," & _
                                              "flag_precio_imponible=@flag_precio_imponible," & _
                                              "codigo_documento=@codigo_documento," & _
                                              "numero_serie=" & BE.Numero_Serie & "," & _
                                              "numero_establecimiento=" & BE.Numero_Establecimiento & "," & _
                                              "numero_punto_emision=" & BE.Numero_Punto_Emision & "," & _
                                              "autorizacion=@autorizacion," & _
                                              "numero_documento=@numero_documento," & _
                                              "flag_afecta_inventario=@flag_afecta_inventario," & _
                                              "flag_igv_diferido=@flag_igv_diferido," & _
                                              "idalmacen=" & IIf(BE.IdAlmacen = 0, "NULL", "'" & BE.IdAlmacen & "'") & ", " & _
                                              "importe_transporte=" & BE.Importe_transporte & ", " & _
                                              "codigo_punto_emision=" & IIf(BE.Codigo_punto_emision = 0, "NULL", BE.Codigo_punto_emision) & " " & _
                                              ",iddistribucion=" & IIf(BE.IdDistribucion = 0, "NULL", BE.IdDistribucion) & " " & _
                                                ",idmovimiento=" & IIf(BE.Idmovimiento = 0, "NULL", BE.Idmovimiento) & " " & _
                                              ",porc_percepcion=" & IIf(BE.porc_percepcion = 0, "NULL", "'" & BE.porc_percepcion & "'") & _
                                              ",importe_percepcion=" & IIf(BE.importe_percepcion = 0, "NULL", "'" & BE.importe_percepcion & "'") & _
                                                 " WHERE idtransaccion='" & BE.IdTransaccion & "'"
                                oCommand = sqlDB.GetSqlStringCommand(Instruccion)
                                ' Each value is prefixed with "" & so a property holding Nothing
                                ' is sent as an empty string rather than a null value. All
                                ' parameters are added even when the text does not reference them,
                                ' as with @codigo_forpag when the code is empty.
                                sqlDB.AddInParameter(oCommand, "@glosa", DbType.String, "" & BE.Glosa)
                                sqlDB.AddInParameter(oCommand, "@direccion_entrega", DbType.String, "" & BE.Direccion_Entrega)
                                sqlDB.AddInParameter(oCommand, "@documento_referencia", DbType.String, "" & BE.Documento_Referencia)
                                sqlDB.AddInParameter(oCommand, "@nombre", DbType.String, "" & BE.Nombre)
                                sqlDB.AddInParameter(oCommand, "@direccion", DbType.String, "" & BE.Direccion)
                                sqlDB.AddInParameter(oCommand, "@telefono", DbType.String, "" & BE.Telefono)
                                sqlDB.AddInParameter(oCommand, "@correo_electronico", DbType.String, "" & BE.Correo_Electronico)
                                sqlDB.AddInParameter(oCommand, "@identidad", DbType.String, "" & BE.Identidad)
                                sqlDB.AddInParameter(oCommand, "@autorizacion", DbType.String, "" & BE.Autorizacion)
                                sqlDB.AddInParameter(oCommand, "@numero_documento", DbType.String, "" & BE.Numero_Documento)
                                sqlDB.AddInParameter(oCommand, "@idpersona", DbType.String, "" & BE.IdPersona)
                                sqlDB.AddInParameter(oCommand, "@codigo_moneda", DbType.String, "" & BE.Codigo_Moneda)
                                sqlDB.AddInParameter(oCommand, "@codigo_forpag", DbType.String, "" & BE.Codigo_ForPag)
                                sqlDB.AddInParameter(oCommand, "@flag_precio_imponible", DbType.String, "" & BE.Flag_Precio_Imponible)
                                sqlDB.AddInParameter(oCommand, "@codigo_documento", DbType.String, "" & BE.Codigo_Documento)
                                sqlDB.AddInParameter(oCommand, "@flag_afecta_inventario", DbType.String, "" & BE.Flag_Afecta_Inventario)
                                sqlDB.AddInParameter(oCommand, "@flag_igv_diferido", DbType.String, "" & BE.Flag_IGV_Diferido)
                                oCommand.CommandTimeout = 100000000
                                ' At least one header row must be updated. If no row has this
                                ' idtransaccion, the details are left untouched and the method
                                ' rolls back and returns False.
                                If sqlDB.ExecuteNonQuery(oCommand, transaction) >= 1 Then
                                    ' All existing detail rows of the document are removed before
                                    ' reinsertion. The lines are therefore renumbered from 1 in
                                    ' the order of BE.Detalles, whatever sequence they had before.
                                    Instruccion = "DELETE FROM detalle_documento WHERE idtransaccion='" & BE.IdTransaccion & "'"
                                    oCommandDet = sqlDB.GetSqlStringCommand(Instruccion)
                                    oCommandDet.CommandTimeout = 100000000
                                    sqlDB.ExecuteNonQuery(oCommandDet, transaction)
                                    ' Instruccion is emptied and reused to accumulate one INSERT
                                    ' per detail, each ended by a semicolon, so all the details
                                    ' are sent as a single batch.
                                    Instruccion = ""
                                    oCommandDet.Dispose()
                                    For Each detalle As Documento_Transaccion_BE.DetalleBE In BE.Detalles
                                        ' The third detail, for example, gets secuencia '3' and
                                        ' parameters @producto3, @glosa3, @placa3 and so on. The
                                        ' second loop relies on the same numbering.
                                        cont = cont + 1
                                        ' The column list and the VALUES list must stay in the
                                        ' same order. Optional values become NULL when empty or
                                        ' zero (Codigo_Producto, Codigo_UniMed, Anio_Afiliado,
                                        ' Mes_Afiliado, Placa_Afiliado, IdAlmacen, Cuenta,
                                        ' Partida, Codigo_Concepto, idkardex). Comparing a String
                                        ' with = Nothing in VB is also true for "", so an empty
                                        ' product code writes NULL too. codigo_estado,
                                        ' flag_titulo, flag_muestra and precio_titulo always get
                                        ' fixed literals. Porc_Percepcion, Importe_Percepcion and
                                        ' idtransaccion_percepcion are written unquoted with no
                                        ' NULL substitution.
                                        Instruccion = Instruccion & "INSERT INTO detalle_documento (" & _
                                                                    "idtransaccion,secuencia," & _
                                                                    "codigo_producto,cantidad," & _
                                                                    "precio_unitario,porc_descuento," & _
                                                                    "importe_total,codigo_estado," & _
                                                                    "codigo_unimed," & _
                                                                    "descuento,porc_impuesto," & _
                                                                    "importe_subtotal,importe_impuesto," & _
                                                                    "anio_afiliado," & _
                                                                    "mes_afiliado," & _
                                                                    "placa_afiliado," & _
                                                                    "idalmacen," & _
                                                                    "flag_titulo,flag_muestra," & _
                                                                    "precio_titulo,flag_inafecto," & _
                                                                    "precio_publico,precio_bruto," & _
                                                                    "cantidad_regalo,cantidad_reporte," & _
                                                                    "cuenta," & _
                                                                    "partida," & _
                                                                    "codigo_concepto," & _
                                                                    "glosa" & _
                                                                    ",idkardex" & _
                                                                    ",porc_percepcion" & _
                                                                    ",importe_percepcion" & _
                                                                     ",idtransaccion_percepcion" & _
                                                                     ") " & _
                                                                "VALUES ('" & BE.IdTransaccion & "','" & cont & "'" & _
                                                                        "," & IIf(detalle.Codigo_Producto = Nothing, "NULL", "@producto" & cont) & _
                                                                        "" & _
                                                                        ",'" & detalle.Cantidad & "'," & _
                                                                        "'" & detalle.Precio_Unitario & "','" & detalle.Porc_Descuento & "'," & _
                                                                        "'" & detalle.Importe_Total & "','01'," & _
                                                                        "" & IIf(Trim(detalle.Codigo_UniMed) = "", "NULL", "@unimed" & cont) & "," & _
                                                                        "'" & detalle.Descuento & "','" & detalle.Porc_Impuesto & "'," & _
                                                                        "'" & detalle.Importe_SubTotal & "','" & detalle.Importe_Impuesto & "'," & _
                                                                        "" & IIf(detalle.Anio_Afiliado = 0, "NULL", "'" & detalle.Anio_Afiliado & "'") & "," & _
                                                                        "" & IIf(detalle.Mes_Afiliado = 0, "NULL", "'" & detalle.Mes_Afiliado & "'") & "," & _
                                                                        "" & IIf(detalle.Placa_Afiliado = "", "NULL", "@placa" & cont) & "," & _
                                                                        "" & IIf(detalle.IdAlmacen = 0, "NULL", "'" & detalle.IdAlmacen & "'") & "," & _
                                                                        "'N','N'," & _
                                                                        "'0.0',@inafecto" & cont & "," & _
                                                                        "'" & detalle.Precio_Publico & "','" & detalle.Precio_Bruto & "'," & _
                                                                        "'" & detalle.Cantidad_Regalo & "','" & detalle.Cantidad_Reporte & "'," & _
                                                                        "" & IIf(detalle.Cuenta = "", "NULL", "@cuenta" & cont) & "," & _
                                                                        "" & IIf(detalle.Partida = "", "NULL", "@partida" & cont) & "," & _
                                                                        "" & IIf(detalle.Codigo_Concepto = 0, "NULL", "'" & detalle.Codigo_Concepto & "'") & "," & _
                                                                        "@glosa" & cont & _
                                                                       "," & IIf(detalle.idkardex = 0, "NULL", "" & detalle.idkardex & "") & _
                                                                       "," & detalle.Porc_Percepcion & _
                                                                       "" & "," & detalle.Importe_Percepcion & "" & "," & detalle.idtransaccion_percepcion & "" & "); "
                                    Next
                                    ' With no details, the header update and the deletion are
                                    ' committed as they are, so the document is left with no
                                    ' detail rows.
                                    If cont = 0 Then
                                        transaction.Commit()
                                        Return True
                                    End If
                                    ' The second loop must visit BE.Detalles in the same order as
                                    ' the first, so that indice reproduces the cont suffix used in
                                    ' the SQL text.
                                    oCommandDet = sqlDB.GetSqlStringCommand(Instruccion)
                                    Dim indice As Integer = 0
                                    For Each detalle As Documento_Transaccion_BE.DetalleBE In BE.Detalles
                                        indice = indice + 1
                                        ' All seven parameters are added for every detail, even
                                        ' where the text wrote NULL instead of the parameter, for
                                        ' example a detail with an empty Cuenta still gets
                                        ' @cuenta.
                                        sqlDB.AddInParameter(oCommandDet, "@placa" & indice, DbType.String, "" & detalle.Placa_Afiliado)
                                        sqlDB.AddInParameter(oCommandDet, "@glosa" & indice, DbType.String, "" & detalle.Glosa)
                                        sqlDB.AddInParameter(oCommandDet, "@producto" & indice, DbType.String, "" & detalle.Codigo_Producto)
                                        sqlDB.AddInParameter(oCommandDet, "@unimed" & indice, DbType.String, "" & detalle.Codigo_UniMed)
                                        sqlDB.AddInParameter(oCommandDet, "@inafecto" & indice, DbType.String, "" & detalle.Flag_Inafecto)
                                        sqlDB.AddInParameter(oCommandDet, "@cuenta" & indice, DbType.String, "" & detalle.Cuenta)
                                        sqlDB.AddInParameter(oCommandDet, "@partida" & indice, DbType.String, "" & detalle.Partida)
                                    Next
                                    oCommandDet.CommandTimeout = 100000000
                                    ' For the batch, ExecuteNonQuery reports the rows affected
                                    ' across all its INSERT statements. With one row per INSERT,
                                    ' this must equal cont, for example 4 for four details. Any
                                    ' other count falls through to the rollback.
                                    If sqlDB.ExecuteNonQuery(oCommandDet, transaction) = cont Then
                                        transaction.Commit()
                                        Return True
                                    End If
                                End If


                            End If
                        End If
                        ' Reached whenever a check above fails. The rollback undoes any audit
                        ' record, the movement, the header update and the detail deletion made so
                        ' far.
                        transaction.Rollback()
                        BE.IdAuditoria = idAuditoriaPrevio
                        Return False
                    Catch ex As Exception
                        ' The rollback comes before the rethrow, so no partial update survives.
                        ' The new Exception carries only the message, so the original exception
                        ' type and stack trace are lost.
                        transaction.Rollback()
                        BE.IdAuditoria = idAuditoriaPrevio
                        Throw New Exception(ex.Message)
                    End Try
            End Using

        Catch ex As Exception
            ' This outer handler also catches failures to open the connection or begin the
            ' transaction. Errors from the inner handler are wrapped again here, still carrying
            ' only the message.
            Throw New Exception(ex.Message)
        End Try
    End Function
  
    ''' <summary>
    ''' Returns True when at least one movimiento_documento_voucher row matches the transaction id,
    ''' the movement number and the exact date. It runs outside any transaction, so it does not see
    ''' the pending changes of an Actualiza call that is running on another connection.
    ''' </summary>
    Public Shared Function ObtenerFecha(ByVal idTransaccion As Integer, ByVal Fecha As Date, _
                                         ByVal Movimiento As Integer) As Boolean
        Dim instruccion As String
        Dim oCommand As DbCommand
        Dim sqlDB As New SqlDatabase(Conexion())

        ' with(nolock) reads without taking shared locks, so rows from uncommitted transactions
        ' can be counted. Fecha is passed as a date parameter, and the comparison
        ' is equality, so any time part must match as well.
        instruccion = "Select fecha from movimiento_documento_voucher  with(nolock) where idtransaccion = '" & idTransaccion & "' and movimiento = '" & Movimiento & "' and fecha = @fecha"
        oCommand = sqlDB.GetSqlStringCommand(instruccion)
        ' Fecha is the only parameter. idTransaccion and Movimiento are placed in the text as
        ' quoted numbers.
        sqlDB.AddInParameter(oCommand, "@fecha", DbType.DateTime, Fecha)
        Try
            oCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = sqlDB.ExecuteReader(oCommand)
                ' Only the existence of a row matters, and the fecha column is never read. The
                ' Using block disposes the reader on both return paths.
                If dr.HasRows Then
                    Return True
                End If
                Return False
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
