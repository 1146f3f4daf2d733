' Saves a document with its detail lines and linked records in one database transaction and
' returns the new idtransaccion. It reserves the next codigo_transaccion, inserts the header,
' reads back the identity, then adds movements, installments, voucher, kardex, detail rows, kardex
' links, order updates, numbering, electronic invoicing, a queue message and applied vales. Each
' later step keys on that id and uses the shared transaction tx wherever a helper accepts it. The
' voucher and kardex are created before the detail insert because their ids go into the header and
' the detail rows. A step that affects no rows rolls back and returns 0, and an exception rolls
' back and is rethrown with its message.
Imports System.Data
Imports System.Data.SqlClient

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones
Imports System.Data.Common
Imports Newtonsoft.Json

Partial Public Class Documento_Transaccion_DAO

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal, for example it's
    ''' becomes it''s. Nothing is returned unchanged, and VB's &amp; turns it into an empty string,
    ''' so a missing value is written as ''.
    ''' </summary>
    Private Shared Function EscaparComillasSql(ByVal valor As String) As String
        If valor Is Nothing Then Return Nothing
        Return valor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns the idtransaccion of the saved header after commit, or 0 after a rollback when a
    ''' required step affects no rows. Callers must tell these cases apart: 0 means nothing was
    ''' kept. The caller's BE receives IdTransaccion, and IdAuditoria is left at 0. Exceptions come
    ''' back as a plain Exception carrying only the original message.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Documento_Transaccion_BE, ByVal Be_Vou As Voucher_BE, ByVal BE_Kardex As Kardex_BE, ByVal BEMovimiento As List(Of BusinessEntities.Documento_Transaccion_BE.MovimientoBE), Optional BEKardexConsig As Kardex_BE = Nothing, Optional ByVal objCola As Object = Nothing) As Integer
        ' Shared loop variable, reused by the detail insert, the kardex-link loop and the
        ' order-collection loop.
        Dim objDE As Documento_Transaccion_BE.DetalleBE = Nothing
        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim resultado As Integer = 0
        ' Counts the detail tuples appended to the multi-row insert. The row count that insert
        ' reports is compared with it.
        Dim intNumerodetalles As Integer = 0
        Dim intCodigoVoucher As Integer = 0
        Dim intCodigoKardex As Integer = 0
        Dim CadenaComando As String
        ' Starts False and is not changed here, so only the row-count comparison decides whether
        ' the kardex links and order updates run.
        Dim TransaccionActualizacionNumeroActual As Boolean = False
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                ' Commands that receive tx join this transaction, so a rollback undoes the header
                ' and everything written through tx after it.
                Dim tx As DbTransaction = cn.BeginTransaction()
                Try
                    ' Reset before the insert because this value is written to the header's
                    ' idauditoria column and copied onto the first movement.
                    BE.IdAuditoria = 0
                    ' Reserves the next codigo_transaccion as max plus one. An empty table gives
                    ' 0+1 = 1, and a max of 41 gives 42. UPDLOCK with HOLDLOCK keeps the lock
                    ' until the transaction ends, so a concurrent save waits instead of reading
                    ' the same max.
                    CadenaComando = "select isnull(max(codigo_transaccion),0)+1 from cabecera_documento with (updlock, holdlock)"
                    Dim obj As DbCommand
                    obj = db.GetSqlStringCommand(CadenaComando)
                    ' The timeout is in seconds, so this large value means the client does not
                    ' time out a long statement.
                    obj.CommandTimeout = 100000000
                    ' ExecuteScalar returns Object. The assignment converts it to Integer, and the
                    ' number is reused for the header and every detail row.
                    Dim numero As Integer = db.ExecuteScalar(obj, tx)
                    obj.Dispose()

                    ' The column list and the values below must stay in the same order, because
                    ' values are matched by position. codigo_empresa gets a leading zero, so
                    ' idempresa 1 becomes '01'. An idempresa of 0 falls back to the idempresa app
                    ' setting. A zero Numero_Serie or Numero_Establecimiento is written as an
                    ' unquoted 0, a zero Numero_Punto_Emision as NULL, and an empty Autorizacion
                    ' as 0. Tipo_Cambio and the percentage and amount fields converted with
                    ' InvariantCulture always use a period as the decimal separator. codigo_estado
                    ' is fixed at '09'.
                    CadenaComando = "INSERT INTO cabecera_documento " & _
                    "(codigo_empresa,codigo_transaccion,tipo_auxiliar,idempresa,codigo_documento,numero_serie,numero_establecimiento,numero_punto_emision," & _
                    "autorizacion,numero_documento,tipo_persona,idpersona,fecha_documento," & _
                    "codigo_moneda,glosa,tipo_cambio,porc_impuesto,importe_subtotal,importe_inafecto,importe_descuento," & _
                    "importe_igv,importe_total,codigo_estado,idauditoria,direccion_entrega,fecha_vencimiento,fecha_entrega," & _
                    "codigo_forpag,documento_referencia,nombre,direccion,telefono,correo_electronico,identidad,importe_retencion," & _
                    "importe_acuenta,flag_contabilizado,flag_generico,flag_descuento,flag_precio_imponible,flag_imprime_detallado," & _
                    "flag_precio_editable,flag_descuento_editable,flag_enviado,flag_entregado,flag_migrado,flag_impreso,codigo_documento_pos," & _
                    "flag_venta_personal,flag_pos,flag_pos_manual,porc_descuento,idtransaccion_origen,idvendedor,idproyecto,flag_afecta_inventario,flag_igv_diferido," & _
                    "idalmacen,importe_transporte,codigo_punto_emision,iddistribucion,flag_consignacion,flag_venta_inafecta,flag_transferencia_gratuita,idsucursal," & _
                    "idliqconripley,codigo_motivo,idmovimiento,modo_impresion," & _
                "porc_percepcion,importe_percepcion,idpromocion,idtipoventa,fecha_creacion,usuario_creacion,maquina_creacion ,idcanal ,Cuenta_Banco ,Codigo_Banco ,Referencia ,version_sistema )" & _
                    " VALUES (" & _
                    "'0" & IIf(BE.idempresa = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "'" & _
                    ",'" & numero & "'" & _
                    ",'01'" & _
                    ",'" & IIf(BE.idempresa = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "'," & _
                    "'" & EscaparComillasSql(BE.Codigo_Documento) & "'," & _
                    "" & IIf(BE.Numero_Serie = 0, 0, "'" & BE.Numero_Serie & "'") & "," & _
                    "" & IIf(BE.Numero_Establecimiento = 0, 0, "'" & BE.Numero_Establecimiento & "'") & "," & _
                    "" & IIf(BE.Numero_Punto_Emision = 0, "NULL", "'" & BE.Numero_Punto_Emision & "'") & "," & _
                    "" & IIf(BE.Autorizacion = "", 0, "'" & EscaparComillasSql(BE.Autorizacion) & "'") & "," & _
                    "'" & EscaparComillasSql(BE.Numero_Documento) & "'," & _
                    "'" & EscaparComillasSql(BE.Tipo_Persona) & "'," & _
                    "'" & BE.IdPersona & "'," & _
                    "'" & MiFecha(BE.Fecha_Documento.Date) & "'," & _
                    "'" & EscaparComillasSql(BE.Codigo_Moneda) & "'," & _
                    "'" & EscaparComillasSql(BE.Glosa) & "'," & _
                    "'" & Convert.ToString(BE.Tipo_Cambio, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                    "'" & Convert.ToString(BE.Porc_Impuesto, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                    "'" & BE.Importe_SubTotal & "'," & _
                    "'" & Convert.ToString(BE.Importe_Inafecto, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                    "'" & Convert.ToString(BE.Importe_Descuento, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                    "'" & BE.Importe_IGV & "'," & _
                    "'" & BE.Importe_Total & "','09'," & _
                    "'" & BE.IdAuditoria & "'," & _
                    "'" & EscaparComillasSql(BE.Direccion_Entrega) & "'," & _
                    "'" & MiFecha(BE.Fecha_Vencimiento.Date) & "'," & _
                    "'" & MiFecha(BE.Fecha_Entrega.Date) & "'," & _
                    "" & IIf(BE.Codigo_ForPag = "", "NULL", "'" & EscaparComillasSql(BE.Codigo_ForPag) & "'") & "," & _
                    "'" & EscaparComillasSql(BE.Documento_Referencia) & "'," & _
                    "'" & EscaparComillasSql(BE.Nombre) & "'," & _
                    "'" & EscaparComillasSql(BE.Direccion) & "'," & _
                    "'" & EscaparComillasSql(BE.Telefono) & "'," & _
                    "'" & EscaparComillasSql(BE.Correo_Electronico) & "'," & _
                    "'" & EscaparComillasSql(BE.Identidad) & "',"
                    ' The values continue by position: '0.0' for importe_retencion and
                    ' importe_acuenta, then 'N' for flag_contabilizado, flag_generico and
                    ' flag_descuento. Flag_Precio_Imponible comes next, followed by 'N' for the
                    ' next seven flag columns. IIf evaluates both branches, so each expression in
                    ' either branch must be safe to run. String tests against Nothing, as for
                    ' Codigo_motivo, treat "" as Nothing, so an empty string also writes NULL.
                    ' idsucursal comes from the app setting, not from BE. The creation date comes
                    ' from the server's getdate(), and the user and version come from app
                    ' settings.
                    CadenaComando = CadenaComando & "'0.0','0.0','N'," & _
                    "'N','N'," & _
                    "'" & EscaparComillasSql(BE.Flag_Precio_Imponible) & "','N'," & _
                    "'N','N'," & _
                    "'N','N'," & _
                    "'N','N'," & _
                    "" & IIf(BE.Codigo_Documento_Pos = "", "NULL", "'" & EscaparComillasSql(BE.Codigo_Documento_Pos) & "'") & "," & _
                    "'" & EscaparComillasSql(BE.Flag_Venta_Personal) & "','" & EscaparComillasSql(BE.Flag_Pos) & "'," & _
                    "'" & EscaparComillasSql(BE.Flag_Pos_Manual) & "','" & BE.Porc_Descuento & "'," & _
                    "" & IIf(BE.IdTransaccion_Origen = 0, "NULL", "'" & BE.IdTransaccion_Origen & "'") & "," & _
                    "" & IIf(BE.IdVendedor = 0, "NULL", "'" & BE.IdVendedor & "'") & "," & _
                    "" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," & _
                    "'" & EscaparComillasSql(BE.Flag_Afecta_Inventario) & "','" & EscaparComillasSql(BE.Flag_IGV_Diferido) & "'," & _
                    "" & IIf(BE.IdAlmacen = 0, "NULL", "'" & BE.IdAlmacen & "'") & "," & _
                    BE.Importe_transporte & "," & _
                    "" & IIf(BE.Codigo_punto_emision = 0, "NULL", BE.Codigo_punto_emision) & "," & _
                    "" & IIf(BE.IdDistribucion = 0, "NULL", BE.IdDistribucion) & "," & _
                    "" & IIf(BE.Flag_consignacion = "", "'N'", "'" & EscaparComillasSql(BE.Flag_consignacion) & "'") & "," & _
                    "'" & EscaparComillasSql(BE.FlagVentaInafecta) & "'," & _
                    "'" & EscaparComillasSql(BE.FlagTransferenciaGratuita) & "'," & _
                    "'" & System.Configuration.ConfigurationManager.AppSettings("idsucursal") & "'," & _
                    IIf(BE.Idliqconripley = 0, "NULL", "'" & BE.Idliqconripley & "'") & "," & _
                    IIf(BE.Codigo_motivo = Nothing, "NULL", "'" & EscaparComillasSql(BE.Codigo_motivo) & "'") & "," & _
                    IIf(BE.Idmovimiento = 0, "NULL", "'" & BE.Idmovimiento & "'") & "," & _
                    IIf(BE.modo_impresion = 0, "NULL", "'" & BE.modo_impresion & "'") & "," & _
                    IIf(BE.porc_percepcion = 0, "NULL", "'" & BE.porc_percepcion & "'") & "," & _
                    IIf(BE.importe_percepcion = 0, "NULL", "'" & BE.importe_percepcion & "'") & "," & _
                    IIf(BE.idpromocion = 0, "NULL", "'" & BE.idpromocion & "'") & "," & _
                    IIf(BE.idtipoventa = 0, "NULL", "'" & BE.idtipoventa & "'") & ", getdate(),'" & _
                    System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & _
                    Maquina() & "'" & _
                    "," & BE.idcanal & ",'" & EscaparComillasSql(BE.Cuenta_Banco) & "'" & _
                    ",'" & EscaparComillasSql(BE.Codigo_Banco) & "'" & _
                    "," & IIf(BE.Referencia = "", "NULL", "'" & EscaparComillasSql(BE.Referencia) & "'") & ",'" & System.Configuration.ConfigurationManager.AppSettings("version_sistema") & "')"

                    ' The command variable is replaced after each statement, and the previous
                    ' command is disposed before the next one is built.
                    obj = db.GetSqlStringCommand(CadenaComando)
                    obj.CommandTimeout = 100000000

                    ' A header insert that affects no rows skips every remaining step and falls
                    ' through to the rollback that returns 0.
                    If db.ExecuteNonQuery(obj, tx) >= 1 Then
                        obj.Dispose()
                        CadenaComando = ""
                        ' Read in the same session and transaction immediately after the header
                        ' insert, before any other insert. This identity becomes the id that every
                        ' later step links to.
                        CadenaComando = "SELECT @@IDENTITY"
                        obj = db.GetSqlStringCommand(CadenaComando)
                        obj.CommandTimeout = 100000000
                        resultado = db.ExecuteScalar(obj, tx)
                        BE.IdTransaccion = resultado

                        ' Under the CX credential, movements are saved only when the first one is
                        ' marked predeterminado "S". That first entry is stamped with the new id
                        ' and auditoria before the whole list is passed. In this branch
                        ' BEMovimiento must not be Nothing, because Count is read without a check.
                        If General.CredencialSistema = eCredencial.CX Then

                            If BEMovimiento.Count > 0 Then
                                If BEMovimiento(0).flag_predeterminado = "S" Then
                                    BEMovimiento(0).idtransaccion = resultado
                                    BEMovimiento(0).idauditoria = BE.IdAuditoria
                                    Nuevo_Movimiento(BEMovimiento, 0, 0, 0, 0, False, tx)
                                End If

                            End If
                        Else
                            ' In the other credential branch, a non-empty list is always saved.
                            ' Only when idcanal is 9 is the first entry stamped with the new
                            ' idtransaccion, idauditoria and codigo_transaccion. Otherwise the
                            ' entries keep whatever ids the caller set.
                            If Not IsNothing(BEMovimiento) AndAlso BEMovimiento.Count > 0 Then
                                If BE.idcanal = 9 Then
                                    BEMovimiento(0).idtransaccion = resultado
                                    BEMovimiento(0).idauditoria = BE.IdAuditoria
                                    BEMovimiento(0).codigo_transaccion = numero
                                End If
                                Nuevo_Movimiento(BEMovimiento, 0, 0, 0, 0, False, tx)

                            End If


                        End If


                        ' Cuotas
                        If BE.Codigo_Documento = "067" Then
                            ' Document code "067" gets importe_neto_cobrar equal to the total,
                            ' plus one installment row.
                            obj.Dispose()
                            CadenaComando = ""
                            CadenaComando = "UPDATE cabecera_documento SET importe_neto_cobrar=" & BE.Importe_Total & " WHERE idtransaccion='" & resultado & "'"
                            obj = db.GetSqlStringCommand(CadenaComando)
                            obj.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(obj, tx) >= 1 Then
                                obj.Dispose()
                                CadenaComando = ""
                                ' A positional insert that depends on the CUOTA_DOCUMENTO column
                                ' order. With a total of 250.00, it writes installment 1, due on
                                ' Fecha_Vencimiento, for 250.00, with 100 as the last value. The
                                ' installment is added only if the header update above found the
                                ' row.
                                CadenaComando = "INSERT INTO CUOTA_DOCUMENTO VALUES ( " & BE.IdTransaccion & ",1,'" & MiFecha(BE.Fecha_Vencimiento.Date) & "'," & BE.Importe_Total & ",100) "
                                obj = db.GetSqlStringCommand(CadenaComando)
                                obj.CommandTimeout = 100000000
                                db.ExecuteNonQuery(obj, tx)
                            End If
                        End If

                        If Not IsNothing(Be_Vou) Then
                            ' The voucher is created inside tx and tied to the new idtransaccion.
                            ' Its returned id is checked next.
                            intCodigoVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, "", "", 0, 0, resultado, 0, 0, 0, 0, False, tx)
                        End If
                        ' Continues when a voucher was created, or when none was requested. A
                        ' supplied voucher that returns 0 leads to the rollback. idvoucher is
                        ' written as NULL when there is no voucher.
                        If intCodigoVoucher > 0 Or (intCodigoVoucher = 0 And IsNothing(Be_Vou)) Then
                            obj.Dispose()
                            CadenaComando = ""
                            CadenaComando = "UPDATE cabecera_documento SET idvoucher=" & IIf(intCodigoVoucher = 0, "NULL", "'" & intCodigoVoucher & "'") & " " & _
                            "WHERE idtransaccion='" & resultado & "'"
                            obj = db.GetSqlStringCommand(CadenaComando)
                            obj.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(obj, tx) >= 1 Then

                                If IsNothing(BE_Kardex) Then
                                    intCodigoKardex = 0
                                Else
                                    ' The kardex is created in the same transaction for the new
                                    ' idtransaccion. As with the voucher, a supplied kardex
                                    ' returning 0 ends in rollback.
                                    intCodigoKardex = Kardex_DAO.Nuevo(BE_Kardex, resultado, tx)
                                End If
                                If intCodigoKardex > 0 Or (intCodigoKardex = 0 And IsNothing(BE_Kardex)) Then
                                    obj.Dispose()
                                    CadenaComando = ""
                                    ' idkardex is written as NULL when no kardex was supplied.
                                    ' This update must succeed before the detail lines are
                                    ' inserted.
                                    CadenaComando = "UPDATE cabecera_documento SET idkardex=" & IIf(intCodigoKardex = 0, "NULL", "'" & intCodigoKardex & "'") & " " & _
                                    "WHERE idtransaccion='" & resultado & "'"
                                    obj = db.GetSqlStringCommand(CadenaComando)
                                    obj.CommandTimeout = 100000000
                                    If db.ExecuteNonQuery(obj, tx) >= 1 Then
                                        Dim CadenaComando2 As String = ""
                                        ' All detail lines go in one multi-row INSERT. Each line
                                        ' appends "(...),", and the final comma is cut afterwards.
                                        ' At least one detail line is required: with none, the
                                        ' trimmed text is not a valid statement, the command
                                        ' throws, and the Catch rolls everything back.
                                        CadenaComando2 = "INSERT INTO detalle_documento (codigo_empresa,codigo_transaccion,idtransaccion,secuencia,codigo_producto,cantidad,precio_unitario,porc_descuento,importe_total,codigo_estado,codigo_unimed,descuento,porc_impuesto,importe_subtotal,importe_impuesto,anio_afiliado,mes_afiliado,placa_afiliado,idalmacen,flag_titulo,flag_muestra,precio_titulo,flag_inafecto,precio_publico,precio_bruto,cantidad_regalo,cantidad_reporte,cuenta,partida,codigo_concepto,glosa,idkardex,idpedido,flag_promocion) VALUES "
                                        For Each objDE In BE.Detalles
                                            ' Each detail row repeats the header's
                                            ' codigo_transaccion and idtransaccion and uses
                                            ' codigo_estado '01'. Zero or empty optional fields
                                            ' become NULL. A Flag_Titulo that is Nothing or empty
                                            ' becomes 'N', flag_muestra is fixed at 'N', and
                                            ' precio_titulo is fixed at '0.0'.
                                            intNumerodetalles = intNumerodetalles + 1
                                            ' Detail rows take the header's codigo_empresa.
                                            CadenaComando2 = CadenaComando2 & " ('0" & IIf(BE.idempresa = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "'" & _
                                            ",'" & numero & "'" & _
                                            ",'" & resultado & "'" & _
                                            ",'" & objDE.Secuencia & "'," & _
                                            "'" & EscaparComillasSql(objDE.Codigo_Producto) & "'," & _
                                            "'" & objDE.Cantidad & "'," & _
                                            "'" & objDE.Precio_Unitario & "'," & _
                                            "'" & objDE.Porc_Descuento & "'," & _
                                            "'" & objDE.Importe_Total & "','01'," & _
                                            "" & IIf(Trim(objDE.Codigo_UniMed) = "", "NULL", "'" & EscaparComillasSql(objDE.Codigo_UniMed) & "'") & "," & _
                                            "'" & objDE.Descuento & "'," & _
                                            "'" & objDE.Porc_Impuesto & "'," & _
                                            "'" & objDE.Importe_SubTotal & "'," & _
                                            "'" & objDE.Importe_Impuesto & "'," & _
                                            "" & IIf(objDE.Anio_Afiliado = 0, "NULL", "'" & objDE.Anio_Afiliado & "'") & "," & _
                                            "" & IIf(objDE.Mes_Afiliado = 0, "NULL", "'" & objDE.Mes_Afiliado & "'") & "," & _
                                            "" & IIf(objDE.Placa_Afiliado = "", "NULL", "'" & EscaparComillasSql(objDE.Placa_Afiliado) & "'") & "," & _
                                            "" & IIf(objDE.IdAlmacen = 0, "NULL", "'" & objDE.IdAlmacen & "'") & ",'" & _
                                            "" & IIf(objDE.Flag_Titulo = Nothing, "N", EscaparComillasSql(objDE.Flag_Titulo)) & "','N','" & _
                                            "0.0','" & EscaparComillasSql(objDE.Flag_Inafecto) & "'," & _
                                            "'" & objDE.Precio_Publico & "','" & objDE.Precio_Bruto & "'," & _
                                            "'" & objDE.Cantidad_Regalo & "','" & objDE.Cantidad_Reporte & "'," & _
                                            "" & IIf(objDE.Cuenta = "", "NULL", "'" & EscaparComillasSql(objDE.Cuenta) & "'") & "," & _
                                            "" & IIf(objDE.Partida = "", "NULL", "'" & EscaparComillasSql(objDE.Partida) & "'") & "," & _
                                            "" & IIf(objDE.Codigo_Concepto = 0, "NULL", "'" & objDE.Codigo_Concepto & "'") & "," & _
                                            "'" & EscaparComillasSql(objDE.Glosa) & "',"

                                            ' When this save created a kardex, every detail row
                                            ' points to it. Otherwise each row keeps its own
                                            ' idkardex, written unquoted, or NULL when the row's
                                            ' idkardex is 0.
                                            If intCodigoKardex > 0 Then
                                                CadenaComando2 = CadenaComando2 & "'" & intCodigoKardex & "'"
                                            Else
                                                CadenaComando2 = CadenaComando2 & "" & IIf(objDE.idkardex = 0, "NULL", "" & objDE.idkardex & "") & ""
                                            End If

                                            CadenaComando2 = CadenaComando2 & "," & _
                                            "" & IIf(objDE.idpedido = 0, "NULL", "'" & objDE.idpedido & "'") & "" & _
                                            ",'" & EscaparComillasSql(objDE.flag_promocion) & "'),"
                                        Next
                                        ' Drops the trailing comma left by the last tuple.
                                        CadenaComando2 = CadenaComando2.Substring(0, CadenaComando2.Length - 1)
                                        Dim cmd1 As DbCommand = db.GetSqlStringCommand(CadenaComando2)
                                        cmd1.CommandTimeout = 100000000

                                        ' The follow-up work runs only if every detail tuple was
                                        ' inserted. For three details, the count must be 3. On a
                                        ' mismatch, only the kardex links and order updates are
                                        ' skipped: numbering, queue, vales and the commit below
                                        ' still run.
                                        If db.ExecuteNonQuery(cmd1, tx) = intNumerodetalles Or TransaccionActualizacionNumeroActual = True Then
                                            ' The kardex links are written when any detail line
                                            ' carries an idkardex, one per such line.
                                            If BE.flag_contra_guia = "S" And BE.Detalles.Exists(Function(d) d.idkardex <> 0) Then
                                                obj.Dispose()
                                                CadenaComando = ""
                                                For Each objDE In BE.Detalles
                                                    If objDE.idkardex <> 0 Then CadenaComando = CadenaComando & "INSERT INTO detalle_kardex_facturacion (idtransaccion,idkardex,codigo_producto,cantidad) values(" & resultado & "," & objDE.idkardex & ",'" & EscaparComillasSql(objDE.Codigo_Producto) & "','" & objDE.Cantidad & "');"
                                                Next
                                                obj = db.GetSqlStringCommand(CadenaComando)
                                                obj.CommandTimeout = 100000000
                                                db.ExecuteNonQuery(obj, tx)
                                            End If
                                            ' Collects the distinct idpedido values of the detail
                                            ' lines, so each order is handled once. For lines with
                                            ' orders 5, 5 and 7, the table holds 5 and 7. Lines
                                            ' with idpedido 0 contribute a 0 entry.
                                            Dim Dt As New DataTable
                                            Dt.Columns.Add("idpedido", GetType(Integer))
                                            Dt.AcceptChanges()
                                            Dim row As DataRow()
                                            Dim rownew As DataRow
                                            Dim Pedidos_BE As Pedidos_BE
                                            For Each objDE In BE.Detalles
                                                row = Dt.Select("idpedido='" & objDE.idpedido & "'")
                                                If row.Count = 0 Then
                                                    rownew = Dt.NewRow
                                                    rownew("idpedido") = objDE.idpedido
                                                    Dt.Rows.Add(rownew)
                                                End If
                                            Next
                                            Dt.AcceptChanges()
                                            Dim Pedidos_DAO As New Pedidos_DAO

                                            For Each itmRow As DataRow In Dt.Rows
                                                Pedidos_BE = New Pedidos_BE
                                                ' The order is read without tx, and its IDAUDITORIA
                                                ' is passed to atiendePedido, which runs inside the
                                                ' transaction.
                                                Pedidos_BE = Pedidos_DAO.traerPedidoPorId(itmRow("idpedido"))

                                                Pedidos_DAO.atiendePedido(itmRow("idpedido"), Pedidos_BE.IDAUDITORIA, tx)
                                            Next
                                        End If
                                        Dim archivoH As New SPM.cArchivoHDoc
                                        ' Documents with an Autorizacion advance their numbering
                                        ' through SRI_Autorizacion_DAO, keyed by code, "01", the
                                        ' ruc_empresa setting and the authorization. Other
                                        ' documents advance through Documento_Serie_DAO, keyed by
                                        ' series, code, empresa and sucursal, with sucursal 0 when
                                        ' IdSucursal is not positive. The electronic invoice is
                                        ' generated only when that update returns True and
                                        ' EsDocFactElect is "S". A False result skips it, but the
                                        ' save still commits.
                                        If BE.Autorizacion <> "" Then
                                            If SRI_Autorizacion_DAO.Actualiza_Numero_Actual(BE.Codigo_Documento, "01", System.Configuration.ConfigurationManager.AppSettings("ruc_empresa"), BE.Autorizacion, BE.Numero_Documento, SRI_Autorizacion_DAO.Obtener_IdAuditoria(BE.Codigo_Documento, "01", System.Configuration.ConfigurationManager.AppSettings("ruc_empresa"), BE.Autorizacion), tx) Then
                                                If System.Configuration.ConfigurationManager.AppSettings("EsDocFactElect") = "S" Then
                                                    NuevoFacturaElectronica(BE, db, tx)
                                                End If
                                            End If
                                        Else
                                            If Documento_Serie_DAO.Actualiza_Numero_Actual(BE.Numero_Serie, BE.Codigo_Documento, BE.Numero_Documento, tx, BE.idempresa, "", IIf(BE.IdSucursal > 0, BE.IdSucursal, 0)) Then
                                                If System.Configuration.ConfigurationManager.AppSettings("EsDocFactElect") = "S" Then
                                                    NuevoFacturaElectronica(BE, db, tx)
                                                End If
                                            End If
                                        End If


                                        ' objCola must be supplied when flag_cola_pedido is "S".
                                        ' It is called late-bound, and Nothing makes the call
                                        ' throw and the whole save roll back. ObtenerCPE must
                                        ' return at least two byte arrays.
                                        If BE.flag_cola_pedido = "S" Then
                                            Dim DetalleColaArrow As New List(Of RabbitMQ_BE.DetalleColaPedidoArrowBE)
                                            Dim lstPedfac As New List(Of Byte())
                                            Dim nomArchivoPDF As String
                                            ' The PDF name is built from series, number and
                                            ' document code and sent in the queue detail.
                                            nomArchivoPDF = ConcatenarNumeroDocumento(BE.Numero_Serie, BE.Numero_Documento, BE.Codigo_Documento)
                                            Dim enviar As New Utilitarios.GenerarPDF
                                            lstPedfac = ObtenerCPE(BE)

                                            DetalleColaArrow = ColaPedidoArrow(BE_Kardex, nomArchivoPDF, BE.nroPedido, lstPedfac(0), lstPedfac(1))

                                            ' The queue name is the fixed base plus
                                            ' General.PrefijoColas, and tx is passed along with
                                            ' the message.
                                            objCola.sendQueueNew("factura_pedido_arrow" & General.PrefijoColas, DetalleColaArrow, General.ConexionMQ, tx)

                                        End If

                                        'nuevo para los vales-----
                                        If Not BE.Vales Is Nothing Then
                                            ' BE.Vales is a JSON array. Text of two characters or
                                            ' fewer, such as "[]", is treated as no vales and
                                            ' skips this block.
                                            If BE.Vales.ToString.Length > 2 Then
                                                Dim ValesBE As ValesConsumo_BE
                                                ValesBE = New ValesConsumo_BE
                                                Dim listaValesAplicados As List(Of Documento_Transaccion_BE.Vales_AplicadosBE)
                                                listaValesAplicados = JsonConvert.DeserializeObject(Of List(Of Documento_Transaccion_BE.Vales_AplicadosBE))(BE.Vales)
                                                Dim MotorPromo As New MotorPromociones_DAO()
                                                Dim DetalleDsctoBE As New DocumentoVenta_BE.CabeceraDocumentoDetalleDescuento()
                                                Dim dtpromocion As New DataTable

                                                ' The vale view is loaded once, and each applied
                                                ' vale number is looked up in it.
                                                dtpromocion = MotorPromo.TraerDatosVistaValesArrowON("")


                                                For Each item As Documento_Transaccion_BE.Vales_AplicadosBE In listaValesAplicados
                                                    ' A vale found in the view writes one discount
                                                    ' detail for each of its rows flagged FLAG_GENERICO
                                                    ' "S", using that row's IDMOTOR and PORC_VALE and
                                                    ' the applied amount. The same DetalleDsctoBE
                                                    ' instance is refilled and inserted each time.
                                                    If dtpromocion.Select("NUMERO_VALE='" & item.numero_vale & "'").Count > 0 Then
                                                        For Each dr As DataRow In dtpromocion.Select("NUMERO_VALE='" & item.numero_vale & "'")
                                                            If dr("FLAG_GENERICO") = "S" Then


                                                                DetalleDsctoBE.idmotor = Integer.Parse(dr("IDMOTOR").ToString)
                                                                DetalleDsctoBE.idtransaccion = BE.IdTransaccion
                                                                DetalleDsctoBE.importe_descuento = item.importe_aplicado
                                                                DetalleDsctoBE.importe_descuento1 = item.importe_aplicado
                                                                DetalleDsctoBE.PROCENTAJE1 = Decimal.Parse(dr("PORC_VALE").ToString)
                                                                DetalleDsctoBE.importe_descuento2 = 0
                                                                DetalleDsctoBE.PROCENTAJE2 = 0
                                                                DetalleDsctoBE.cantidad = 0

                                                                DocumentoVentaDAO.InsertCabeceraDocumentoDetalleDsto(DetalleDsctoBE, tx)

                                                            End If
                                                        Next
                                                    Else
                                                        ' A vale not found in the view is marked applied to
                                                        ' this transaction and person. The same ValesBE
                                                        ' instance is reused for each such vale.
                                                        ValesBE.idtransaccion_aplicacion = BE.IdTransaccion
                                                        ValesBE.numero_vale = item.numero_vale
                                                        ValesBE.importe_aplicado = item.importe_aplicado
                                                        ValesBE.flag_aplicado = "S"
                                                        ValesBE.idpersona = BE.IdPersona

                                                        ' This update is not passed tx.
                                                        ValesConsumo_DAO.actualizarXnroVale(ValesBE)
                                                    End If


                                                Next

                                            End If
                                        End If

                                        ' Commit happens only here, after numbering, queueing and
                                        ' vales. An exception in any of them still reaches the
                                        ' Catch and rolls back.
                                        tx.Commit()
                                        Return resultado
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Reached when the header insert or a voucher or kardex link affected no rows,
                    ' or either creation returned 0 for a supplied entity. Whatever was already
                    ' written is rolled back and 0 tells the caller that no id is returned.
                    tx.Rollback()
                    Return 0


                Catch ex As Exception
                    ' Rolls back, clears IdAuditoria on the caller's BE, and rethrows a new
                    ' Exception with only the message. The original exception type and stack are
                    ' not passed on.
                    tx.Rollback()
                    BE.IdAuditoria = 0
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also wraps failures raised before the transaction exists, such as opening the
            ' connection, so every error reaches the caller as a plain Exception with the same
            ' message.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
