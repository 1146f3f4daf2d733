Imports TelviZo.BusinessEntities
Imports SPM
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.OleDb
Imports System.Data
Imports TelviZo.BusinessEntities.General
Imports System.Linq
Imports System.Collections.Generic
Imports Newtonsoft.Json




Partial Public Class Documento_Transaccion_DAO

    ''' <summary>
    ''' Saves a sale document and everything attached to it inside the caller's transaction. It
    ''' returns the new idtransaccion, or 0 when a guarded insert or update affects no rows. Control
    ''' runs in a fixed chain: next codigo_transaccion and header insert, movements, optional
    ''' voucher and its link, then kardex stock entries split into a three-step consignment path and
    ''' a normal sale path. After that come the idkardex link, the detail lines, optional
    ''' kardex-invoice links, the numbering update with an optional electronic invoice, and finally
    ''' vales. BE is shared and mutated along the way (IdTransaccion, IdPersona, Tipo_Cambio), and
    ''' BE_Kardex and its detail objects are reused and rewritten by each kardex step. Any exception
    ''' rolls back the given transaction and is rethrown with only its message.
    ''' </summary>
    Public Shared Function Nuevo_Online_EC(ByVal BE As Documento_Transaccion_BE, ByVal Be_Vou As Voucher_BE, ByVal BE_Kardex As Kardex_BE, ByVal BEMovimiento As List(Of Documento_Transaccion_BE.MovimientoBE), Optional ByVal BEKardexConsig As Kardex_BE = Nothing, Optional ByVal transaction As System.Data.Common.DbTransaction = Nothing) As Integer
        ' Every command below runs through this database object with the transaction parameter;
        ' the connection comes from conexion.
        Dim db As New SqlDatabase(conexion)
        Dim cmdX As System.Data.Common.DbCommand
        Dim SQLString As String
        ' ITEMS counts the detail lines appended to the insert. It is later compared with the rows
        ' that insert affected, and it also numbers the per-line parameters.
        Dim ITEMS As Integer = 0
        Dim nIdTransaccion As Integer = 0
        Dim MiCodigo_Transaccion As Integer
        Dim idVoucher As Integer = 0
        Dim IdKardex As Integer = 0
        Dim bkardex As Kardex_BE
        Dim bkardexd As Kardex_BE.DetalleBE
        Dim lista_ds_consig As List(Of Kardex_BE.DetalleBE)

        Dim lista_d_consig_valido As List(Of Kardex_BE.DetalleBE)
        Dim listakas As List(Of Kardex_BE)
        Dim listakasd As List(Of Kardex_BE.DetalleBE)
        Dim lista_codigo_kardex As List(Of Integer)

        Dim lista_d_consig_salida As List(Of Kardex_BE.DetalleBE)
        Dim lista_d_consig_ingreso As List(Of Kardex_BE.DetalleBE)
        Dim listakas_consig As List(Of Kardex_BE)

        ' IdAlmacen_venta is the warehouse of the incoming kardex, and IdPersona_venta is the
        ' owner of the last consignment product found. pers_consignacion is a saved copy of the
        ' buyer, kept because BE.IdPersona is overwritten during the consignment steps.
        Dim IdAlmacen_venta As Integer

        Dim IdPersona_venta As Integer

        Dim pers_consignacion As Integer

        Dim moneda As String

        Dim b As Documento_Transaccion_BE.DetalleBE
        Dim subtotal As Decimal
        Dim subtotalD As Decimal
        Dim forzar_registro As Boolean

        ' The inner handler rolls back and clears IdAuditoria. The outer one only rethrows, so
        ' callers see a plain Exception carrying the original message.
        Try
            Try
                BE.IdAuditoria = 0
                ' The next code is the table maximum plus one, or 1 for an empty table; a maximum
                ' of 41 gives 42. UPDLOCK with HOLDLOCK keeps the range locked until the
                ' transaction ends, so another transaction running the same query waits instead of
                ' reading the same maximum.
                SQLString = "select isnull(max(codigo_transaccion),0)+1 from cabecera_documento with (updlock, holdlock)"
                cmdX = db.GetSqlStringCommand(SQLString)
                cmdX.CommandTimeout = 100000000
                ' ExecuteScalar returns Object, which is converted implicitly to Integer.
                MiCodigo_Transaccion = db.ExecuteScalar(cmdX, transaction)
                cmdX.Dispose()
                ' Fixed and numeric values are inlined, while free-text and code fields use @
                ' parameters. codigo_empresa is "0" followed by idempresa, taken from the
                ' idempresa setting when BE.idempresa is 0, so 1 becomes "01". Zero or empty
                ' inputs mostly become NULL, but Numero_Serie, Numero_Establecimiento and an empty
                ' Autorizacion become 0. codigo_estado is fixed at "09", and idauditoria takes the
                ' 0 set above.
                SQLString = "INSERT INTO cabecera_documento (codigo_empresa,codigo_transaccion,tipo_auxiliar,idempresa,codigo_documento,numero_serie,numero_establecimiento,numero_punto_emision,autorizacion,numero_documento,tipo_persona,idpersona,fecha_documento,codigo_moneda,glosa,tipo_cambio,porc_impuesto,importe_subtotal,importe_inafecto,importe_descuento,importe_igv,importe_total,codigo_estado,idauditoria,direccion_entrega,fecha_vencimiento,fecha_entrega,codigo_forpag,documento_referencia,nombre,direccion,telefono,correo_electronico,identidad,importe_retencion,importe_acuenta,flag_contabilizado,flag_generico,flag_descuento,flag_precio_imponible,flag_imprime_detallado,flag_precio_editable,flag_descuento_editable,flag_enviado,flag_entregado,flag_migrado,flag_impreso,codigo_documento_pos,flag_venta_personal,flag_pos,flag_pos_manual,porc_descuento,idtransaccion_origen,idvendedor,idproyecto,flag_afecta_inventario,flag_igv_diferido,idalmacen,importe_transporte,codigo_punto_emision,iddistribucion,flag_consignacion,flag_venta_inafecta,flag_transferencia_gratuita,idsucursal,idliqconripley,codigo_motivo,idmovimiento,modo_impresion,porc_percepcion,importe_percepcion,idpromocion,idtipoventa,fecha_creacion,usuario_creacion,maquina_creacion ,idcanal ,Cuenta_Banco ,Codigo_Banco ) VALUES " & _
                                            "('0" & IIf(BE.idempresa = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "" & "'" & "," & "'" & MiCodigo_Transaccion & "'" & _
                                            "" & ",'01'" & "," & "'" & IIf(BE.idempresa = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "" & "'" & "," & "@codigo_documento" & "," & "" & _
                                            "" & IIf(BE.Numero_Serie = 0, 0, "'" & BE.Numero_Serie & "'") & "" & "," & "" & _
                                            "" & IIf(BE.Numero_Establecimiento = 0, 0, "'" & BE.Numero_Establecimiento & "'") & "" & "," & "" & _
                                            "" & IIf(BE.Numero_Punto_Emision = 0, "NULL", "'" & BE.Numero_Punto_Emision & "'") & "" & "," & "" & _
                                            "" & IIf(BE.Autorizacion = "", 0, "@autorizacion") & "" & "," & "'" & BE.Numero_Documento _
                                            & "','" & BE.Tipo_Persona & "'," & "'" & BE.IdPersona & "','" & MiFecha(BE.Fecha_Documento.Date) & "'," & "@codigo_moneda" _
                                            & ",@glosa," & "'" & Convert.ToString(BE.Tipo_Cambio, System.Globalization.CultureInfo.InvariantCulture) & "','" & Convert.ToString(BE.Porc_Impuesto, System.Globalization.CultureInfo.InvariantCulture) & "'," & "'" & BE.Importe_SubTotal _
                                            & "','" & Convert.ToString(BE.Importe_Inafecto, System.Globalization.CultureInfo.InvariantCulture) & "'," & "'" & Convert.ToString(BE.Importe_Descuento, System.Globalization.CultureInfo.InvariantCulture) & "','" & BE.Importe_IGV & "'," & "'" & BE.Importe_Total _
                                            & "','09'," & "'" & BE.IdAuditoria _
                                            & "',@direccion_entrega," & "'" & MiFecha(BE.Fecha_Vencimiento.Date) & "','" & MiFecha(BE.Fecha_Entrega.Date) & "'," & _
                                            "" & IIf(BE.Codigo_ForPag = "", "NULL", "@codigo_forpag") & "," & "@documento_referencia" _
                                            & ",@nombre," & "@direccion,@telefono," & "@correo_electronico" _
                                            & ",@identidad," & "'0.0','0.0','N'," & "'N','N'," & "'" & BE.Flag_Precio_Imponible _
                                            & "','N'," & "'N','N'," & "'N','N'," & "'N','N'," & "" & IIf(BE.Codigo_Documento_Pos = "", "NULL", "@codigo_documento_pos") & "," & "'" & BE.Flag_Venta_Personal _
                                            & "','" & BE.Flag_Pos & "'," & "'" & BE.Flag_Pos_Manual & "','" & Convert.ToString(BE.Porc_Descuento, System.Globalization.CultureInfo.InvariantCulture) & "'," & "" & IIf(BE.IdTransaccion_Origen = 0, "NULL", "'" & BE.IdTransaccion_Origen & "'") & "," & "" & IIf(BE.IdVendedor = 0, "NULL", "'" & BE.IdVendedor & "'") & "," & "" & _
                                            "" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "" & "," & "'" & BE.Flag_Afecta_Inventario _
                                            & "','" & BE.Flag_IGV_Diferido & "'," & "" & IIf(BE.IdAlmacen = 0, "NULL", "'" & BE.IdAlmacen & "'") & "," & "" & Convert.ToString(BE.Importe_transporte, System.Globalization.CultureInfo.InvariantCulture) & "," & "" & _
                                            "" & IIf(BE.Codigo_punto_emision = 0, "NULL", BE.Codigo_punto_emision) & "" & "," & "" & _
                                            "" & IIf(BE.IdDistribucion = 0, "NULL", BE.IdDistribucion) & "," & "" & IIf(BE.Flag_consignacion = "", "'N'", "'" & BE.Flag_consignacion & "'") & "" & "," & "'" & BE.FlagVentaInafecta _
                                            & "'" & "," & "'" & BE.FlagTransferenciaGratuita & "'" & "," & "'" & BE.IdSucursal & "'" & "," & "" & IIf(BE.Idliqconripley = 0, "NULL", "'" & BE.Idliqconripley & "'") & "," & "" & IIf(BE.Codigo_motivo = Nothing, "NULL", "@codigo_motivo") & "," & _
                                            "" & IIf(BE.Idmovimiento = 0, "NULL", "'" & BE.Idmovimiento & "'") & "," & "" & IIf(BE.modo_impresion = 0, "NULL", "'" & BE.modo_impresion & "'") & "," & "" & IIf(BE.porc_percepcion = 0, "NULL", "'" & Convert.ToString(BE.porc_percepcion, System.Globalization.CultureInfo.InvariantCulture) & "'") & "," & "" & IIf(BE.importe_percepcion = 0, "NULL", "'" & Convert.ToString(BE.importe_percepcion, System.Globalization.CultureInfo.InvariantCulture) & "'") & "," & "" & IIf(BE.idpromocion = 0, "NULL", "'" & BE.idpromocion & "'") & "," & "" & IIf(BE.idtipoventa = 0, "NULL", "'" & BE.idtipoventa & "'") & "" & ", getdate(),'" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") _
                                            & "','" & Maquina() & _
                                            "'" & "," & BE.idcanal & ",@cuenta_banco" & ",@codigo_banco" & ")"
                cmdX = db.GetSqlStringCommand(SQLString)
                ' Every parameter is added even when the text replaced its placeholder with NULL;
                ' SQL Server accepts parameters the statement does not use. Prefixing "" turns
                ' Nothing into an empty string, so no parameter is null.
                db.AddInParameter(cmdX, "@glosa", DbType.String, "" & BE.Glosa)
                db.AddInParameter(cmdX, "@direccion_entrega", DbType.String, "" & BE.Direccion_Entrega)
                db.AddInParameter(cmdX, "@documento_referencia", DbType.String, "" & BE.Documento_Referencia)
                db.AddInParameter(cmdX, "@nombre", DbType.String, "" & BE.Nombre)
                db.AddInParameter(cmdX, "@direccion", DbType.String, "" & BE.Direccion)
                db.AddInParameter(cmdX, "@telefono", DbType.String, "" & BE.Telefono)
                db.AddInParameter(cmdX, "@correo_electronico", DbType.String, "" & BE.Correo_Electronico)
                db.AddInParameter(cmdX, "@identidad", DbType.String, "" & BE.Identidad)
                db.AddInParameter(cmdX, "@cuenta_banco", DbType.String, "" & BE.Cuenta_Banco)
                db.AddInParameter(cmdX, "@codigo_banco", DbType.String, "" & BE.Codigo_Banco)
                db.AddInParameter(cmdX, "@codigo_documento", DbType.String, "" & BE.Codigo_Documento)
                db.AddInParameter(cmdX, "@autorizacion", DbType.String, "" & BE.Autorizacion)
                db.AddInParameter(cmdX, "@codigo_moneda", DbType.String, "" & BE.Codigo_Moneda)
                db.AddInParameter(cmdX, "@codigo_forpag", DbType.String, "" & BE.Codigo_ForPag)
                db.AddInParameter(cmdX, "@codigo_documento_pos", DbType.String, "" & BE.Codigo_Documento_Pos)
                db.AddInParameter(cmdX, "@codigo_motivo", DbType.String, "" & BE.Codigo_motivo)

                cmdX.CommandTimeout = 100000000
                ' A header insert that affects no rows skips everything below and returns 0
                ' without rolling back.
                If db.ExecuteNonQuery(cmdX, transaction) >= 1 Then
                    cmdX.Dispose()
                    SQLString = ""
                    ' @@IDENTITY gives the last identity generated in this session. That is the
                    ' new header's id unless a trigger on cabecera_documento inserts into another
                    ' table with an identity column.
                    SQLString = "SELECT @@IDENTITY"
                    cmdX = db.GetSqlStringCommand(SQLString)
                    cmdX.CommandTimeout = 100000000
                    nIdTransaccion = db.ExecuteScalar(cmdX, transaction)

                    ' BE.IdTransaccion is read later by NuevoFacturaElectronica as the document
                    ' id, and by the vales step.
                    BE.IdTransaccion = nIdTransaccion
                    ' Under SPOS2 the list must not be Nothing, since Count is read without a
                    ' check. Movements are saved only when the first one is flagged predeterminado
                    ' "S", and only that first entry gets the ids.
                    If CredencialSistema = eCredencial.SPOS2 Then
                        If BEMovimiento.Count > 0 Then
                            If BEMovimiento(0).flag_predeterminado = "S" Then
                                BEMovimiento(0).idtransaccion = nIdTransaccion
                                BEMovimiento(0).idauditoria = BE.IdAuditoria

                                Documento_Transaccion_DAO.Nuevo_Movimiento(BEMovimiento, 0, 0, 0, 0, False, transaction)
                            End If
                        End If
                    Else

                        ' Other credentials save any non-empty list. The first movement gets
                        ' idtransaccion, idauditoria and codigo_transaccion only for channel 9;
                        ' otherwise movements are saved with the values they already carry.
                        If Not IsNothing(BEMovimiento) AndAlso BEMovimiento.Count > 0 Then
                            If BE.idcanal = 9 Then
                                BEMovimiento(0).idtransaccion = nIdTransaccion
                                BEMovimiento(0).idauditoria = BE.IdAuditoria
                                BEMovimiento(0).codigo_transaccion = MiCodigo_Transaccion
                            End If
                            Documento_Transaccion_DAO.Nuevo_Movimiento(BEMovimiento, 0, 0, 0, 0, False, transaction)
                        End If
                    End If

                    If Not IsNothing(Be_Vou) Then
                        ' The voucher is created linked to nIdTransaccion, and its id is written
                        ' back to the header next.
                        idVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, "", "", 0, 0, nIdTransaccion, 0, 0, 0, 0, False, transaction)
                    End If
                    'Actualiza Voucher
                    If idVoucher > 0 Or (idVoucher = 0 And IsNothing(Be_Vou)) Then
                        cmdX.Dispose()
                        SQLString = ""
                        ' idvoucher becomes NULL when no voucher was made.
                        SQLString = "UPDATE cabecera_documento SET idvoucher=" & IIf(idVoucher = 0, "NULL", "'" & idVoucher & "'") & " " & _
                                                "WHERE idtransaccion='" & nIdTransaccion & "'"
                        cmdX = db.GetSqlStringCommand(SQLString)
                        cmdX.CommandTimeout = 100000000
                        If db.ExecuteNonQuery(cmdX, transaction) >= 1 Then

                            '*****************************  INI Creacion Kardex y Detalle_Kardex Consignacion*****************************

                            '****************************************CONSIGNACION*********************************

                            IdAlmacen_venta = 0

                            lista_d_consig_salida = New List(Of Kardex_BE.DetalleBE)
                            lista_d_consig_ingreso = New List(Of Kardex_BE.DetalleBE)
                            listakas = New List(Of Kardex_BE)
                            listakasd = New List(Of Kardex_BE.DetalleBE)

                            bkardex = New Kardex_BE
                            bkardexd = New Kardex_BE.DetalleBE
                            lista_codigo_kardex = New List(Of Integer)

                            pers_consignacion = BE.IdPersona

                            IdPersona_venta = 0

                            moneda = ""

                            If Not BE_Kardex Is Nothing Then
                                'Obtener Almacen de Salida para la Consignación

                                IdAlmacen_venta = BE_Kardex.IdAlmacen

                                ' moneda is what remains of the incoming glosa after "SALIDA POR
                                ' VENTA" is removed. "SALIDA POR VENTA USD" leaves " USD", which
                                ' is later appended to each new glosa.
                                moneda = BE_Kardex.Glosa.Replace("SALIDA POR VENTA", "")

                            End If

                            ' Every incoming kardex detail starts with Valor_manual "N". When no
                            ' kardex is given, an empty list makes this loop and the next ones do
                            ' nothing.
                            For Each det In If(BE_Kardex Is Nothing, New List(Of Kardex_BE.DetalleBE), BE_Kardex.Detalles)


                                det.Valor_manual = "N"


                            Next


                            lista_d_consig_valido = New List(Of Kardex_BE.DetalleBE)
                            lista_ds_consig = New List(Of Kardex_BE.DetalleBE)
                            listakas_consig = New List(Of Kardex_BE)
                            ' listakas_consig holds the single incoming kardex. Each loop over it
                            ' below rewrites that same object, not a copy.
                            listakas_consig.Add(BE_Kardex)

                            For Each det In If(BE_Kardex Is Nothing, New List(Of Kardex_BE.DetalleBE), BE_Kardex.Detalles)

                                ' Looks up the consignment parameters of the product's owner,
                                ' restricted to products having characteristic item 917. Zero rows
                                ' marks an ordinary product, which goes to lista_d_consig_ingreso
                                ' for the normal sale path.
                                Dim sqlQuery As String = "   select IsNull(x1.PORC_ASEGURADO,0) as Costo_porcentaje,x1.IdPersona " & _
                                        "	   from CONSIGNACION_PARAMETRO_PERSONA x1 WITH (NOLOCK)" & _
                                        "		Inner Join PRODUCTOS x3 With(NoLock) ON" & _
                                        "		   X3.idpersona = X1.IDPERSONA" & _
                                        "       Inner Join PRODUCTOS_CARACTERISTICAS x4 With(NoLock) On " & _
                                        "	x4.CODIGO_PRODUCTO = x3.CODIGO_PRODUCTO " & _
                                        "		 WHERE X3.CODIGO_PRODUCTO = @codigo_producto AND X4.IDITEM = 917 "

                                cmdX = db.GetSqlStringCommand(sqlQuery)
                                db.AddInParameter(cmdX, "@codigo_producto", DbType.String, det.Codigo_Producto)
                                cmdX.CommandTimeout = 100000000

                                Dim dt As New DataTable

                                dt = db.ExecuteDataSet(cmdX, transaction).Tables(0)

                                If dt.Rows.Count = 0 Then
                                    lista_d_consig_ingreso.Add(det)
                                End If

                            Next


                            ' The same lookup runs again. Exactly one row marks a consignment
                            ' product, which receives the owner as IdPersona and the insured
                            ' percentage as Costo_porcentaje. A product with two or more rows goes
                            ' to neither list and gets no kardex line.
                            For Each det In If(BE_Kardex Is Nothing, New List(Of Kardex_BE.DetalleBE), BE_Kardex.Detalles)

                                Dim sqlQuery As String = "   select IsNull(x1.PORC_ASEGURADO,0) as Costo_porcentaje,x1.IdPersona " & _
                                        "	   from CONSIGNACION_PARAMETRO_PERSONA x1 WITH (NOLOCK)" & _
                                        "		Inner Join PRODUCTOS x3 With(NoLock) ON" & _
                                        "		   X3.idpersona = X1.IDPERSONA" & _
                                        "       Inner Join PRODUCTOS_CARACTERISTICAS x4 With(NoLock) On " & _
                                        "	x4.CODIGO_PRODUCTO = x3.CODIGO_PRODUCTO " & _
                                        "		 WHERE X3.CODIGO_PRODUCTO = @codigo_producto AND X4.IDITEM = 917 "

                                cmdX = db.GetSqlStringCommand(sqlQuery)
                                db.AddInParameter(cmdX, "@codigo_producto", DbType.String, det.Codigo_Producto)
                                cmdX.CommandTimeout = 100000000

                                Dim dt As New DataTable

                                dt = db.ExecuteDataSet(cmdX, transaction).Tables(0)

                                If dt.Rows.Count = 1 Then
                                    ' IdPersona_venta is overwritten on each match, so after the
                                    ' loop it holds the owner of the last consignment product.
                                    IdPersona_venta = Convert.ToInt32(dt.Rows(0)("IdPersona").ToString)
                                    det.IdPersona = IdPersona_venta
                                    det.Costo_porcentaje = Convert.ToDecimal(dt.Rows(0)("Costo_porcentaje").ToString)
                                    lista_d_consig_salida.Add(det)
                                End If

                            Next


                            '******************************************************************************

                            Dim IdAlmacen_Consignacion2 As Integer = 0


                            ' Both the consignment path and the normal path depend on lists filled
                            ' only from BE_Kardex details, so neither runs when BE_Kardex is
                            ' Nothing.
                            If lista_d_consig_salida.Count > 0 Then
                                '''Consignacion Ini

                                Dim sqlQuery2 As String = "SELECT T.IDALMACEN_CONSIGNACION FROM M_SUCURSALES T WITH(NOLOCK) " & _
                              "Where T.IDSUCURSAL = " & BE.IdSucursal & " AND T.FLAG_CONSIGNACION = 'S'"
                                cmdX = db.GetSqlStringCommand(sqlQuery2)
                                cmdX.CommandTimeout = 100000000
                                Dim dt As New DataTable

                                dt = db.ExecuteDataSet(cmdX, transaction).Tables(0)

                                ' The consignment warehouse stays 0 unless the branch has exactly
                                ' one row flagged FLAG_CONSIGNACION "S".
                                If dt.Rows.Count = 1 Then
                                    IdAlmacen_Consignacion2 = Convert.ToInt32(dt.Rows(0)("IDALMACEN_CONSIGNACION").ToString)
                                End If


                                ' Only these document codes post consignment movements; for other
                                ' codes the consignment products get no kardex entry here. The
                                ' three Nuevo_Online calls below run in order: out of the
                                ' consignment warehouse at zero cost, into the sale warehouse at
                                ' the consignment cost, then out of the sale warehouse linked to
                                ' the sale.
                                If BE.Codigo_Documento = "002" Or BE.Codigo_Documento = "001" Or BE.Codigo_Documento = "003" Or BE.Codigo_Documento = "067" Or BE.Codigo_Documento = "068" Then

                                    Dim kd As New Kardex_BE.DetalleBE

                                    For Each kar In listakas_consig
                                        ' bkardex = kar discards the new instance and points at
                                        ' the incoming kardex, so these settings change BE_Kardex
                                        ' itself. BE.IdPersona is also set temporarily to the
                                        ' fixed 92641.
                                        bkardex = New Kardex_BE
                                        bkardex = kar
                                        bkardex.IdAlmacen = IdAlmacen_Consignacion2
                                        bkardex.Codigo_Documento = "008"
                                        bkardex.IdMovimiento = 65
                                        bkardex.Glosa = "SALIDA AUTOMATICA " & moneda
                                        BE.IdPersona = 92641
                                        bkardex.IdPersona = 92641
                                        listakas.Add(bkardex)
                                    Next

                                    'Actualizo la Consignacion Salida detalle de consignacion para la sucursal

                                    BE_Kardex.Detalles = lista_d_consig_salida

                                    ' bkardexd = kd also points at the existing detail.
                                    ' Valor_manual "S" and the zero costs are therefore written
                                    ' into the lista_d_consig_salida objects, which the next two
                                    ' steps modify again.
                                    For Each kd In lista_d_consig_salida
                                        bkardexd = New Kardex_BE.DetalleBE
                                        bkardexd = kd
                                        bkardexd.Valor_manual = "S"
                                        bkardexd.Costo_Movimiento = 0
                                        bkardexd.Costo_MovimientoD = 0
                                        listakasd.Add(bkardexd)
                                    Next

                                    ' listakas(0) is the same object as the incoming kardex, now
                                    ' carrying the first step's header values. This first entry is
                                    ' saved without a transaction id (0).
                                    BE_Kardex = listakas(0)
                                    BE_Kardex.Detalles = listakasd
                                    '****************************INSERTANDO CABERA DEL KARDEX*********************************************

                                    IdKardex = Kardex_DAO.Nuevo_Online(BE_Kardex, 0, transaction, Nothing)

                                    ' The lists are recreated so the next step starts with only
                                    ' its own header and lines.
                                    listakas = New List(Of Kardex_BE)
                                    listakasd = New List(Of Kardex_BE.DetalleBE)


                                    'Actualizando la entrada del kardex, consignación entrada

                                    For Each kar In listakas_consig
                                        ' Second step: entry into the sale warehouse with movement
                                        ' 67 and persona type 2, owned by IdPersona_venta.
                                        bkardex = New Kardex_BE
                                        bkardex = kar
                                        bkardex.IdAlmacen = IdAlmacen_venta
                                        bkardex.Idalmacen_destino = 0
                                        bkardex.Codigo_Documento = "007"
                                        bkardex.IdMovimiento = 67
                                        bkardex.Glosa = "INGRESO AUTOMATICA " & moneda
                                        bkardex.Tipo_Persona = 2
                                        BE.IdPersona = IdPersona_venta
                                        bkardex.IdPersona = IdPersona_venta
                                        listakas.Add(bkardex)
                                    Next

                                    BE_Kardex.Detalles = lista_d_consig_salida

                                    For Each kd In lista_d_consig_salida
                                        ' Find returns the first sale line with the same product.
                                        ' Every consignment product must appear in BE.Detalles;
                                        ' otherwise b is Nothing and the cost line throws into the
                                        ' rollback handler.
                                        b = BE.Detalles.Find(Function(x) x.Codigo_Producto = kd.Codigo_Producto)

                                        bkardexd = New Kardex_BE.DetalleBE
                                        bkardexd = kd

                                        bkardexd.Valor_manual = "S"

                                        ' A zero exchange rate is replaced, permanently on BE, by
                                        ' the first movement's rate, so BE.Movimientos must then
                                        ' hold at least one entry. NuevoFacturaElectronica later
                                        ' sees the replaced value.
                                        If BE.Tipo_Cambio = 0 Then
                                            BE.Tipo_Cambio = BE.Movimientos(0).tipo_cambio
                                        End If

                                        ' Cost is the line subtotal times the consignment
                                        ' percentage, divided by the exchange rate for the
                                        ' foreign-currency value, and reduced by the header
                                        ' discount. For example, subtotal 200 at 60% gives 120,
                                        ' and at rate 3.75 gives 32; a 10% discount makes them 108
                                        ' and 28.8.
                                        subtotal = b.Importe_SubTotal * (kd.Costo_porcentaje / 100)
                                        subtotalD = (b.Importe_SubTotal * (kd.Costo_porcentaje / 100)) / BE.Tipo_Cambio


                                        If BE.Porc_Descuento > 0 Then
                                            subtotal = subtotal * (1 - BE.Porc_Descuento / 100)
                                            subtotalD = subtotalD * (1 - BE.Porc_Descuento / 100)
                                        End If


                                        bkardexd.Costo_Movimiento = subtotal
                                        bkardexd.Costo_MovimientoD = subtotalD
                                        listakasd.Add(bkardexd)
                                    Next

                                    BE_Kardex = listakas(0)
                                    BE_Kardex.Detalles = listakasd

                                    '****************************INSERTANDO CABERA DEL KARDEX*********************************************

                                    IdKardex = Kardex_DAO.Nuevo_Online(BE_Kardex, 0, transaction, Nothing)

                                    listakas = New List(Of Kardex_BE)
                                    listakasd = New List(Of Kardex_BE.DetalleBE)

                                    ' Only the entry id from this second step is collected.
                                    ' IdKardex itself is overwritten by each later Nuevo_Online
                                    ' call.
                                    lista_codigo_kardex.Add(IdKardex)

                                    'Actualizando la salida del kardex, consignación salida

                                    For Each kar In listakas_consig
                                        ' Third step: exit from the sale warehouse tied to
                                        ' nIdTransaccion with movement 68, restoring BE.IdPersona
                                        ' to the buyer.
                                        bkardex = New Kardex_BE
                                        bkardex = kar
                                        bkardex.Idtransaccion = nIdTransaccion
                                        bkardex.IdAlmacen = IdAlmacen_venta
                                        bkardex.Idalmacen_destino = 0
                                        bkardex.Codigo_Documento = "008"
                                        bkardex.IdMovimiento = 68
                                        bkardex.Glosa = "SALIDA AUTOMATICA " & moneda
                                        bkardex.Tipo_Persona = 2
                                        BE.IdPersona = pers_consignacion
                                        bkardex.IdPersona = pers_consignacion
                                        listakas.Add(bkardex)
                                    Next

                                    BE_Kardex.Detalles = lista_d_consig_salida

                                    For Each kd In lista_d_consig_salida
                                        b = BE.Detalles.Find(Function(x) x.Codigo_Producto = kd.Codigo_Producto)

                                        bkardexd = New Kardex_BE.DetalleBE
                                        bkardexd = kd

                                        bkardexd.Valor_manual = "N"

                                        bkardexd.idtransaccion = nIdTransaccion

                                        ' Same cost formula as the entry step, so the exit is
                                        ' valued at what came in. Each line is also stamped with
                                        ' the transaction and the buyer.
                                        subtotal = b.Importe_SubTotal * (kd.Costo_porcentaje / 100)

                                        subtotalD = (b.Importe_SubTotal * (kd.Costo_porcentaje / 100)) / BE.Tipo_Cambio

                                        If BE.Porc_Descuento > 0 Then
                                            subtotal = subtotal * (1 - BE.Porc_Descuento / 100)
                                            subtotalD = subtotalD * (1 - BE.Porc_Descuento / 100)
                                        End If

                                        bkardexd.Costo_Movimiento = subtotal
                                        bkardexd.Costo_MovimientoD = subtotalD
                                        bkardexd.IdPersona = pers_consignacion
                                        listakasd.Add(bkardexd)

                                    Next
                                    BE_Kardex = listakas(0)
                                    BE_Kardex.Detalles = listakasd

                                    '****************************INSERTANDO CABERA DEL KARDEX*********************************************

                                    IdKardex = Kardex_DAO.Nuevo_Online(BE_Kardex, nIdTransaccion, transaction, Nothing)

                                    listakas = New List(Of Kardex_BE)
                                    listakasd = New List(Of Kardex_BE.DetalleBE)

                                    ' Costs are reset so nothing carries into the normal path.
                                    subtotal = 0
                                    subtotalD = 0

                                    '''Consignacion Fin

                                End If
                            End If

                            ''*************************** INI del Kardex Normal  ***************************

                            If lista_d_consig_ingreso.Count > 0 Then

                                For Each kar In listakas_consig
                                    bkardex = New Kardex_BE
                                    bkardex = kar
                                    bkardex.Idtransaccion = nIdTransaccion
                                    bkardex.IdAlmacen = IdAlmacen_venta
                                    bkardex.Codigo_Documento = "008"

                                    bkardex.Glosa = "SALIDA POR VENTA " & moneda
                                    bkardex.IdMovimiento = 3
                                    bkardex.Tipo_Persona = 1
                                    bkardex.Idalmacen_destino = 0
                                    BE.IdPersona = pers_consignacion
                                    bkardex.IdPersona = BE.IdPersona
                                    listakas.Add(bkardex)
                                Next


                                BE_Kardex.Detalles = lista_d_consig_ingreso
                                listakasd = New List(Of Kardex_BE.DetalleBE)

                                For Each det In BE_Kardex.Detalles
                                    bkardexd = New Kardex_BE.DetalleBE
                                    bkardexd = det
                                    bkardexd.idtransaccion = nIdTransaccion
                                    bkardexd.Valor_manual = "N"

                                    bkardexd.IdPersona = pers_consignacion

                                    ' Costs come from the database. The local-currency cost is
                                    ' OBTIENECOSTOFECHA times the quantity; the foreign-currency
                                    ' cost is ObtieneCostoKardex times the quantity, divided by
                                    ' the current selling exchange rate. A null cost counts as 0.
                                    ' A zero rate from the exchange-rate function makes the
                                    ' division fail and lands in the rollback handler.
                                    Dim sql_q As String = " Select IsNull(dbo.OBTIENECOSTOFECHA(1," & IdAlmacen_venta & ",GETDATE(),@codigo_producto,'01'),0) * " & bkardexd.Cantidad & " As Costo_unitarioMN, (IsNull(dbo.ObtieneCostoKardex(1,YEAR(GETDATE()),GETDATE()," & IdAlmacen_venta & ",@codigo_producto,'01'),0) * " & bkardexd.Cantidad & ") / dbo.UFN_OBTIENE_TIPOCAMBIO_VENTA(GETDATE()) As Costo_unitarioME  "

                                    cmdX = db.GetSqlStringCommand(sql_q)
                                    db.AddInParameter(cmdX, "@codigo_producto", DbType.String, bkardexd.Codigo_Producto)
                                    cmdX.CommandTimeout = 100000000

                                    Dim dtcosto_unitario As New DataTable
                                    dtcosto_unitario = db.ExecuteDataSet(cmdX, transaction).Tables(0)

                                    ' With no result row, both costs are set to 0.
                                    If dtcosto_unitario.Rows.Count > 0 And dtcosto_unitario IsNot Nothing Then
                                        bkardexd.Costo_Movimiento = Convert.ToDecimal(dtcosto_unitario.Rows(0)("Costo_unitarioMN").ToString)
                                        bkardexd.Costo_MovimientoD = Convert.ToDecimal(dtcosto_unitario.Rows(0)("Costo_unitarioME").ToString)
                                    Else
                                        bkardexd.Costo_Movimiento = 0
                                        bkardexd.Costo_MovimientoD = 0
                                    End If

                                    listakasd.Add(bkardexd)
                                Next
                                ' IdKardex now takes this exit's id, replacing any consignment id.
                                BE_Kardex = listakas(0)
                                BE_Kardex.Detalles = listakasd
                                '****************************INSERTANDO CABERA DEL KARDEX*********************************************
                                IdKardex = Kardex_DAO.Nuevo_Online(BE_Kardex, nIdTransaccion, transaction, Nothing)

                                listakas = New List(Of Kardex_BE)
                                listakasd = New List(Of Kardex_BE.DetalleBE)
                                ' moneda is cleared after use.
                                moneda = ""
                            End If
                            '' ***************************** INI Creacion Kardex y Detalle_Kardex ****************************

                            If IdKardex > 0 Or (IdKardex = 0 And IsNothing(BE_Kardex)) Then
                                cmdX.Dispose()
                                SQLString = ""
                                ' idkardex stores the id from the last Nuevo_Online call, or NULL
                                ' when none ran.
                                SQLString = "UPDATE cabecera_documento SET idkardex=" & IIf(IdKardex = 0, "NULL", "'" & IdKardex & "'") & " " & _
                                                        "WHERE idtransaccion='" & nIdTransaccion & "'"
                                cmdX = db.GetSqlStringCommand(SQLString)
                                cmdX.CommandTimeout = 100000000
                                If db.ExecuteNonQuery(cmdX, transaction) >= 1 Then

                                    '*****************************  Creacion Detalle_Documento *****************************
                                    Dim SQLString_S As String = ""

                                    ' One multi-row insert covers all detail lines. Each line's
                                    ' text parameters are numbered by its position, so the first
                                    ' line uses @codigo_producto1, @placa_afiliado1, @cuenta1,
                                    ' @partida1 and @glosa1. The parameter loop below must follow
                                    ' the same order.
                                    SQLString_S = "INSERT INTO detalle_documento (codigo_empresa,codigo_transaccion,idtransaccion,secuencia,codigo_producto,cantidad,precio_unitario,porc_descuento,importe_total,codigo_estado,codigo_unimed,descuento,porc_impuesto,importe_subtotal,importe_impuesto,anio_afiliado,mes_afiliado,placa_afiliado,idalmacen,flag_titulo,flag_muestra,precio_titulo,flag_inafecto,precio_publico,precio_bruto,cantidad_regalo,cantidad_reporte,cuenta,partida,codigo_concepto,glosa,idkardex,idpedido,flag_promocion) VALUES "
                                    For Each b In BE.Detalles
                                        ITEMS += 1
                                        ' codigo_empresa repeats the header's "0"-plus-idempresa
                                        ' form. The placeholders for placa, cuenta and partida
                                        ' appear only when the value is not empty; otherwise NULL
                                        ' is written.
                                        SQLString_S = SQLString_S + (" (" & "'0" & IIf(BE.idempresa = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "'" & "," & _
                                            "" & "'" & MiCodigo_Transaccion & "'" & "," & "'" & nIdTransaccion & "','" & b.Secuencia & "'," & _
                                            "" & "@codigo_producto" & ITEMS & ",'" & b.Cantidad & "'," & _
                                            "" & "'" & b.Precio_Unitario & "','" & b.Porc_Descuento & "'," & _
                                            "" & "'" & b.Importe_Total & "','01'," & _
                                            "" & IIf(Trim(b.Codigo_UniMed) = "", "NULL", "'" & b.Codigo_UniMed & "'") & "" & "," & _
                                            "" & "'" & b.Descuento & "','" & b.Porc_Impuesto & "'," & _
                                            "" & "'" & b.Importe_SubTotal & "','" & b.Importe_Impuesto & "'," & _
                                            "" & IIf(b.Anio_Afiliado = 0, "NULL", "'" & b.Anio_Afiliado & "'") & "" & "," & _
                                            "" & IIf(b.Mes_Afiliado = 0, "NULL", "'" & b.Mes_Afiliado & "'") & "" & "," & _
                                            "" & IIf(b.Placa_Afiliado = "", "NULL", "@placa_afiliado" & ITEMS) & "" & "," & _
                                            "" & IIf(b.IdAlmacen = 0, "NULL", "'" & b.IdAlmacen & "'") & "" & "," & _
                                            "" & "'" & IIf(b.Flag_Titulo = Nothing, "N", b.Flag_Titulo) & "'" & ",'N'," & _
                                            "'0.0','" & b.Flag_Inafecto & "'," & _
                                            "" & "'" & b.Precio_Publico & "','" & b.Precio_Bruto & "'," & _
                                            "" & "'" & b.Cantidad_Regalo & "','" & b.Cantidad_Reporte & "'," & _
                                            "" & IIf(b.Cuenta = "", "NULL", "@cuenta" & ITEMS) & "" & "," & _
                                            "" & IIf(b.Partida = "", "NULL", "@partida" & ITEMS) & "" & "," & _
                                            "" & IIf(b.Codigo_Concepto = 0, "NULL", "'" & b.Codigo_Concepto & "'") & "" & "," & _
                                            "" & "@glosa" & ITEMS & ",")

                                        ' When a kardex was saved here, every line points to it.
                                        ' Otherwise each line keeps its own idkardex, or NULL when
                                        ' that is 0.
                                        If IdKardex > 0 Then
                                            SQLString_S = SQLString_S & "'" & IdKardex & "'"
                                        Else
                                            SQLString_S = SQLString_S & "" & IIf(b.idkardex = 0, "NULL", "" & b.idkardex & "") & ""
                                        End If

                                        SQLString_S = SQLString_S & "," & IIf(b.idpedido = 0, "NULL", "'" & b.idpedido & "'") & ""

                                        SQLString_S = SQLString_S & ",'" & b.flag_promocion & "'" & "),"
                                    Next

                                    ' Drops the trailing comma. BE.Detalles must hold at least one
                                    ' line: with none, only the space after VALUES is removed and
                                    ' the statement fails into the rollback handler.
                                    SQLString_S = SQLString_S.Substring(0, SQLString_S.Length - 1)

                                    Dim cmdT As System.Data.Common.DbCommand
                                    cmdT = db.GetSqlStringCommand(SQLString_S)
                                    cmdT.CommandTimeout = 100000000
                                    Dim numFila As Integer = 0
                                    ' Parameters for all five names are added for every line,
                                    ' matching the numbering above even where the text used NULL
                                    ' instead.
                                    For Each d In BE.Detalles
                                        numFila += 1
                                        db.AddInParameter(cmdT, "@codigo_producto" & numFila, DbType.String, "" & d.Codigo_Producto)
                                        db.AddInParameter(cmdT, "@placa_afiliado" & numFila, DbType.String, "" & d.Placa_Afiliado)
                                        db.AddInParameter(cmdT, "@cuenta" & numFila, DbType.String, "" & d.Cuenta)
                                        db.AddInParameter(cmdT, "@partida" & numFila, DbType.String, "" & d.Partida)
                                        db.AddInParameter(cmdT, "@glosa" & numFila, DbType.String, "" & d.Glosa)
                                    Next
                                    ' The rows affected must equal the number of lines;
                                    ' forzar_registro is not set in this method, so it is False.
                                    ' When the count differs, only the kardex-invoice links and
                                    ' the pedido collection are skipped. Numbering, the electronic
                                    ' invoice and vales still run, and the id is returned.
                                    If db.ExecuteNonQuery(cmdT, transaction) = ITEMS Or forzar_registro Then


                                        ' ********* Inserta los datos de la relacion del kardex y la facturación - Si aplica para el cliente.

                                        If BE.flag_contra_guia = "S" And BE.Detalles.Exists(Function(x) x.idkardex <> 0) Then

                                            cmdX.Dispose()

                                            SQLString = ""

                                            Dim fila As Integer = 0
                                            For Each b In BE.Detalles
                                                fila += 1
                                                ' One INSERT per linked line, chained with ';' into
                                                ' a single batch. The parameter suffix is the line
                                                ' position, so lines without a kardex simply leave a
                                                ' gap in the numbering.
                                                If b.idkardex <> 0 Then SQLString = SQLString & "INSERT INTO detalle_kardex_facturacion (idtransaccion,idkardex,codigo_producto,cantidad) values(" & nIdTransaccion & "," & b.idkardex & ",@codigo_producto" & fila & ",'" & b.Cantidad & "');"
                                            Next


                                            cmdX = db.GetSqlStringCommand(SQLString)
                                            cmdX.CommandTimeout = 100000000
                                            fila = 0
                                            ' Parameters are added for every line, including
                                            ' unlinked ones, so the suffix matches fila above.
                                            For Each b In BE.Detalles
                                                fila += 1
                                                db.AddInParameter(cmdX, "@codigo_producto" & fila, DbType.String, "" & b.Codigo_Producto)
                                            Next
                                            db.ExecuteNonQuery(cmdX, transaction)
                                        End If

                                        Dim dt_pedido As New DataTable

                                        dt_pedido.Columns.Add("idpedido", GetType(Integer))
                                        dt_pedido.AcceptChanges()

                                        ' Each idpedido is added only once: Select checks the
                                        ' table before a new row is added, so duplicates across
                                        ' lines collapse into one row.
                                        For Each b In BE.Detalles
                                            Dim filas As DataRow() = dt_pedido.Select("idpedido='" & b.idpedido & "'")
                                            If filas.Count = 0 Then
                                                Dim drpedido As DataRow = dt_pedido.NewRow()
                                                drpedido("idpedido") = b.idpedido
                                                dt_pedido.Rows.Add(drpedido)
                                            End If
                                        Next
                                        dt_pedido.AcceptChanges()
                                    End If
                                    ''********************************************************************************
                                    Dim objArchivoH As New SPM.cArchivoHDoc

                                    ' With an authorisation, the current number is advanced in the
                                    ' SRI authorisation table; otherwise it is advanced in the
                                    ' document series. The electronic invoice is generated only
                                    ' when that update succeeds and the EsDocFactElect setting is
                                    ' "S". NuevoFacturaElectronica uses the same db and
                                    ' transaction, so its inserts commit or roll back with this
                                    ' document.
                                    If Not BE.Autorizacion = "" Then
                                        If SRI_Autorizacion_DAO.Actualiza_Numero_Actual(BE.Codigo_Documento, "01", System.Configuration.ConfigurationManager.AppSettings("ruc_empresa"), BE.Autorizacion, BE.Numero_Documento, SRI_Autorizacion_DAO.Obtener_IdAuditoria(BE.Codigo_Documento, "01", System.Configuration.ConfigurationManager.AppSettings("ruc_empresa"), BE.Autorizacion), transaction) = True Then

                                            If System.Configuration.ConfigurationManager.AppSettings("EsDocFactElect") = "S" Then

                                                NuevoFacturaElectronica(BE, db, transaction)

                                            End If

                                        End If
                                    Else
                                        ' A non-positive IdSucursal is passed as 0.
                                        If Documento_Serie_DAO.Actualiza_Numero_Actual(BE.Numero_Serie, BE.Codigo_Documento, BE.Numero_Documento, transaction, BE.idempresa, "", IIf(BE.IdSucursal > 0, BE.IdSucursal, 0)) Then
                                            If System.Configuration.ConfigurationManager.AppSettings("EsDocFactElect") = "S" Then
                                                NuevoFacturaElectronica(BE, db, transaction)
                                            End If
                                        End If
                                    End If

                                    ' Vales is a JSON array of applied vouchers; a value of two
                                    ' characters or fewer, such as "[]", is skipped.
                                    If Not BE.Vales Is Nothing Then
                                        If BE.Vales.ToString.Length > 2 Then

                                            Dim ValesConsumo_Local As New ValesConsumo_BE

                                            Dim vales_Local As List(Of Documento_Transaccion_BE.Vales_AplicadosBE) = JsonConvert.DeserializeObject(Of List(Of Documento_Transaccion_BE.Vales_AplicadosBE))(BE.Vales)

                                            Dim oMotorPromocion_DAO As New MotorPromociones_DAO

                                            Dim descuentoDetalle As New DocumentoVenta_BE.CabeceraDocumentoDetalleDescuento
                                            Dim dttabla As New DataTable

                                            ' The vale table is fetched once and then searched by
                                            ' NUMERO_VALE for each applied vale.
                                            dttabla = oMotorPromocion_DAO.TraerDatosVistaValesArrowON("")

                                            For Each item In vales_Local

                                                ' A vale found there inserts one discount detail per
                                                ' matching row flagged FLAG_GENERICO "S", using that
                                                ' row's IDMOTOR and PORC_VALE and the applied
                                                ' amount. Matching rows with another flag add
                                                ' nothing. The same descuentoDetalle instance is
                                                ' reused, and each insert takes its current values.
                                                If dttabla.Select("NUMERO_VALE='" & item.numero_vale & "'").Count > 0 Then
                                                    Dim dr() As DataRow = dttabla.Select("NUMERO_VALE='" & item.numero_vale & "'")
                                                    For Each drow As DataRow In dr
                                                        If drow("FLAG_GENERICO") = "S" Then
                                                            descuentoDetalle.idmotor = Integer.Parse(drow("IDMOTOR").ToString)
                                                            descuentoDetalle.idtransaccion = BE.IdTransaccion
                                                            descuentoDetalle.importe_descuento = item.importe_aplicado
                                                            descuentoDetalle.importe_descuento1 = item.importe_aplicado
                                                            descuentoDetalle.PROCENTAJE1 = Decimal.Parse(drow("PORC_VALE").ToString)
                                                            descuentoDetalle.importe_descuento2 = 0
                                                            descuentoDetalle.PROCENTAJE2 = 0
                                                            descuentoDetalle.cantidad = 0
                                                            DocumentoVentaDAO.InsertCabeceraDocumentoDetalleDsto(descuentoDetalle, transaction)
                                                        End If
                                                    Next

                                                Else
                                                    ' A vale not in that table is marked as applied to
                                                    ' this transaction through ValesConsumo_DAO, with
                                                    ' BE.IdPersona. Every kardex path has restored
                                                    ' BE.IdPersona to the buyer by this point.
                                                    ValesConsumo_Local.idtransaccion_aplicacion = BE.IdTransaccion
                                                    ValesConsumo_Local.numero_vale = item.numero_vale
                                                    ValesConsumo_Local.importe_aplicado = item.importe_aplicado
                                                    ValesConsumo_Local.flag_aplicado = "S"
                                                    ValesConsumo_Local.idpersona = BE.IdPersona
                                                    ValesConsumo_DAO.actualizarXnroVale(ValesConsumo_Local)

                                                End If
                                            Next

                                        End If
                                    End If


                                    ' Success returns the new idtransaccion; BE.IdTransaccion
                                    ' holds the same value.
                                    Return nIdTransaccion
                                End If
                            End If
                        End If
                    End If

                End If
                ' Reached when a guarded insert or update affected no rows. No rollback happens on
                ' this path, which leaves that to the caller.
                Return 0
            Catch ex As Exception
                ' Only a supplied transaction is rolled back. The exception is rethrown as a new
                ' Exception carrying just the message.
                If Not transaction Is Nothing Then transaction.Rollback()
                BE.IdAuditoria = 0
                Throw New Exception(ex.Message)
            End Try
        Catch Ex As Exception
            Throw New Exception(Ex.Message)
        End Try
    End Function

End Class
