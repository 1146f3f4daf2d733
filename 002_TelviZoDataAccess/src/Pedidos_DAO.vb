Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports System.Linq
Imports SPM.Datos.QueueDB.NET
Imports Newtonsoft.Json
Partial Public Class Pedidos_DAO


    ''' <summary>
    ''' Saves a new order and everything derived from it inside one database transaction. The header
    ''' goes in first, then the detail lines. Type 5 orders also get a stock movement. A sales
    ''' document with its stock exit and payment movement is then built and registered, and the work
    ''' is committed. Returns True once committed. Returns False if the header insert does not
    ''' report one row or the detail inserts report fewer rows than lines. Any exception rolls back
    ''' and is rethrown. The method writes NUMERO_PEDIDO, CODIGO_DOCUMENTO, IDPEDIDO and each line's
    ''' SECUENCIA, DESCUENTO and IMPORTE back into BE.
    ''' </summary>
    Public Function nuevo(ByVal BE As Pedidos_BE) As Boolean
        ' Every command in this method is built from this one Enterprise Library database object,
        ' whose connection string comes from General.Conexion().
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion())
        Dim cmd As System.Data.Common.DbCommand
        Dim str As String = ""
        ' The per-company order number computed below, stored as NUMERO_PEDIDO.
        Dim secuencia As Integer
        ' Running line counter, reset and reused for the detail inserts, the stock movement lines
        ' and the sales document lines.
        Dim nro_item As Integer
        Dim nropedido As Integer
        Dim Tienda As Integer

        ' Only filled and saved for order type 5.
        Dim oKardex_BE As New Kardex_BE
        Dim DT As DataTable
        Dim cct As System.Data.Common.DbConnection
        ' Stays False unless one of the commit paths sets it, so every early exit without an
        ' exception reports failure.
        Dim _resultado As Boolean
        Try
            ' The connection is opened here and the transaction begins on it. Only commands
            ' executed with ctransx take part in that transaction.
            cct = db.CreateConnection
            Using cct
                cct.Open()
                Dim ctransx = cct.BeginTransaction
                Try
                    ' The header is always inserted with audit id 0, whatever the caller set.
                    BE.IDAUDITORIA = 0
                    str = "SELECT isnull(max(idpedido),0)+1 as pedido" & _
                               " from PEDIDO_CABECERA"
                    cmd = db.GetSqlStringCommand(str)
                    ' CommandTimeout is in seconds, so this value leaves the query practically
                    ' without a time limit; the same value is repeated on every command below.
                    cmd.CommandTimeout = 100000000
                    nropedido = db.ExecuteScalar(cmd)
                    cmd.Dispose()


                    ' UPDLOCK with HOLDLOCK keeps the read range locked until the transaction
                    ' ends. Two concurrent saves for the same company therefore cannot both read
                    ' the same maximum before one of them commits.
                    str = "SELECT isnull(max(numero_pedido),0) as pedido" & _
                               " from PEDIDO_CABECERA WITH (UPDLOCK, HOLDLOCK) where idempresa=@idempresa"
                    cmd = db.GetSqlStringCommand(str)
                    cmd.CommandTimeout = 100000000
                    ' A company id of 0 means "use the idempresa application setting". IIf
                    ' evaluates both branches, so the setting is read every time, but it is only
                    ' used when the id is 0.
                    AgregarParametroPedido(cmd, "@idempresa", IIf(BE.IDEMPRESA = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.IDEMPRESA))
                    secuencia = db.ExecuteScalar(cmd, ctransx)
                    ' The first order of a company is numbered 10000; later ones continue from the
                    ' maximum. For example, a stored maximum of 10457 yields 10458. ISNULL turns
                    ' "no rows" into 0, which selects the 10000 start.
                    If secuencia = 0 Then
                        secuencia = 10000
                    Else
                        secuencia = secuencia + 1
                    End If
                    cmd.Dispose()
                    ' For order types 6 and 4, the branch is looked up from the warehouse: the
                    ' active ('01') branch of the company whose idalmacen matches BE.IDALMACEN.
                    If BE.IDPEDIDO_TIPO = 6 Or BE.IDPEDIDO_TIPO = 4 Then
                        str = "select idsucursal from m_sucursales where codigo_estado = '01' and idempresa=@idempresa and idalmacen = @idalmacen"
                        cmd = db.GetSqlStringCommand(str)
                        cmd.CommandTimeout = 100000000
                        AgregarParametroPedido(cmd, "@idempresa", IIf(BE.IDEMPRESA = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.IDEMPRESA))
                        AgregarParametroPedido(cmd, "@idalmacen", BE.IDALMACEN)
                        ' If no branch row matches, ExecuteScalar yields Nothing and the Integer
                        ' becomes 0, which makes type 6 fall back to the configured branch below.
                        Tienda = db.ExecuteScalar(cmd)
                    End If

                    BE.NUMERO_PEDIDO = secuencia
                    BE.CODIGO_DOCUMENTO = "006"

                    BE.CODIGO_ESTADO = IIf(BE.IDPEDIDO_TIPO = 5 Or BE.IDPEDIDO_TIPO = 7, "25", "01")
                    ' From here on BE.IDEMPRESA holds the effective company, converted from the
                    ' application setting when it was 0. That setting must therefore be numeric.
                    BE.IDEMPRESA = IIf(BE.IDEMPRESA = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), BE.IDEMPRESA)
                    BE.IDLOCAL = IIf(BE.IDLOCAL = 0, 0, BE.IDLOCAL)
                    ' Type 6 takes the branch found from the warehouse, or the idsucursal setting
                    ' if none was found. Every other type keeps its own branch unless it is 0.
                    If BE.IDPEDIDO_TIPO = 6 Then
                        BE.IDSUCURSAL = IIf(Tienda = 0, System.Configuration.ConfigurationManager.AppSettings("idsucursal"), Tienda)
                    Else
                        BE.IDSUCURSAL = IIf(BE.IDSUCURSAL = 0, System.Configuration.ConfigurationManager.AppSettings("idsucursal"), BE.IDSUCURSAL)
                    End If

                    BE.IDLISTA = IIf(BE.IDLISTA = 0, 0, BE.IDLISTA)
                    BE.IDPERSONA_CAJERO = IIf(BE.IDPERSONA_CAJERO = 0, 0, BE.IDPERSONA_CAJERO)
                    BE.TIPO_CAMBIO = IIf(BE.TIPO_CAMBIO = 0, 0, BE.TIPO_CAMBIO)
                    BE.IDTIPO_TRANSFERENCIA = IIf(BE.IDTIPO_TRANSFERENCIA = 0, 0, BE.IDTIPO_TRANSFERENCIA)

                    ' The header row is inserted with state "10".
                    BE.CODIGO_ESTADO = "10"

                    str = ""
                    ' The column list and the values list must stay in the same order and count;
                    ' each @name is bound by AgregarParametroPedido below.
                    str = "insert into pedido_cabecera (FECHA,fecha_vencimiento," & _
                           "idlocal,IDEMPRESA,NUMERO_SERIE" & vbTab & " " & _
                                  ",NUMERO_PEDIDO" & vbTab & " " & _
                                  ",CODIGO_DOCUMENTO" & vbTab & " " & _
                                  ",IDPERSONA" & vbTab & " " & _
                                  ",CODIGO_MONEDA" & vbTab & " " & _
                                  ",CODIGO_FORPAG" & vbTab & " " & _
                                  ",IDALMACEN" & vbTab & " " & _
                                  ",IDVENDEDOR" & vbTab & " " & _
                                  ",IDSUCURSAL" & vbTab & " " & _
                                  ",IDLISTA" & vbTab & " " & _
                                  ",PORCENTAJE_IMPUESTO" & vbTab & " " & _
                                  ",IMPORTE_NETO" & vbTab & " " & _
                                  ",IMPORTE_DESCUENTO" & vbTab & " " & _
                                  ",IMPORTE_IMPUESTO" & vbTab & " " & _
                                  ",IMPORTE_TOTAL" & vbTab & " " & _
                                  ",CODIGO_DOCUMENTO_GENERAR" & vbTab & " " & _
                                  ",IMPORTE_INAFECTO" & vbTab & " " & _
                                  ",COMENTARIO" & vbTab & " " & _
                                  ",FLAG_APROBADO" & vbTab & " " & _
                                  ",CODIGO_ESTADO" & vbTab & " " & _
                                  ",IDAUDITORIA" & vbTab & " " & _
                                  ",ORDEN_CLIENTE," & _
                                  "DESCUENTO_IMPORTE," & _
                                  "FLAG_PRECIO_IMPONIBLE," & _
                                  "IDPERSONA_CAJERO,TIPO_CAMBIO,UBIGEO_DINET,IDAGENCIA,IDPEDIDO_TIPO,IDINTERFACE_PEDIDO,IDTIPO_TRANSFERENCIA,FLAG_CANJE_LETRAS,IDECOMMERCE,IDORDER,IDPERSONA_LOCAL,IMPORTE_FLETE,FLAG_CLIENTE,FLAG_VENDEDOR,FLAG_COLA ,PORC_DESCUENTO,METODO_PAGO,PAYMENT_GATEWAY,VALES,CODIGO_COMPRADOR,CANTIDADLETRA,FRECUENCIA,DIAS,QUEUE,NRO_TELEFONO,EMAIL_CONTACTO,DNI_CONTACTO,NOM_CONTACTO,DIRECCION_ENTREGA )" & vbTab & " " & _
                           " values(@FECHA,@FECHA_VENCIMIENTO,@IDLOCAL,@IDEMPRESA,@NUMERO_SERIE,@NUMERO_PEDIDO,@CODIGO_DOCUMENTO,@IDPERSONA,@CODIGO_MONEDA,@CODIGO_FORPAG," & _
                           "@IDALMACEN,@IDVENDEDOR,@IDSUCURSAL,@IDLISTA,@PORCENTAJE_IMPUESTO,@IMPORTE_NETO,@IMPORTE_DESCUENTO,@IMPORTE_IMPUESTO,@IMPORTE_TOTAL," & _
                           "@CODIGO_DOCUMENTO_GENERAR,@IMPORTE_INAFECTO,@COMENTARIO,@FLAG_APROBADO,@CODIGO_ESTADO,@IDAUDITORIA,@ORDEN_CLIENTE,@DESCUENTO_IMPORTE," & _
                           "@FLAG_PRECIO_IMPONIBLE,@IDPERSONA_CAJERO,@TIPO_CAMBIO,@UBIGEO_DINET,@IDAGENCIA,@IDPEDIDO_TIPO,@IDINTERFACE_PEDIDO,@IDTIPO_TRANSFERENCIA," & _
                           "@FLAG_CANJE_LETRAS,@IDECOMMERCE,@IDORDER,@IDPERSONA_LOCAL,@IMPORTE_FLETE,@FLAG_CLIENTE,@FLAG_VENDEDOR,@FLAG_COLA,@PORC_DESCUENTO," & _
                           "@METODO_PAGO,@PAYMENT_GATEWAY,@VALES,@CODIGO_COMPRADOR,@CANTIDADLETRA,@FRECUENCIA,@DIAS,@QUEUE,@NRO_TELEFONO,@EMAIL_CONTACTO," & _
                           "@DNI_CONTACTO,@NOM_CONTACTO,@DIRECCION_ENTREGA" & _
                           ")"

                    cmd = db.GetSqlStringCommand(str)
                    cmd.CommandTimeout = 100000000
                    ' Both dates are passed as text: the first eight characters of what
                    ' Definiciones.MiFecha returns.
                    AgregarParametroPedido(cmd, "@FECHA", Left(Definiciones.MiFecha(BE.FECHA), 8))
                    AgregarParametroPedido(cmd, "@FECHA_VENCIMIENTO", Left(Definiciones.MiFecha(BE.FECHA_VENCIMIENTO), 8))
                    AgregarParametroPedido(cmd, "@IDLOCAL", BE.IDLOCAL)
                    AgregarParametroPedido(cmd, "@IDEMPRESA", BE.IDEMPRESA)
                    AgregarParametroPedido(cmd, "@NUMERO_SERIE", BE.NUMERO_SERIE)
                    AgregarParametroPedido(cmd, "@NUMERO_PEDIDO", BE.NUMERO_PEDIDO)
                    AgregarParametroPedido(cmd, "@CODIGO_DOCUMENTO", BE.CODIGO_DOCUMENTO)
                    AgregarParametroPedido(cmd, "@IDPERSONA", BE.IDPERSONA)
                    AgregarParametroPedido(cmd, "@CODIGO_MONEDA", BE.CODIGO_MONEDA)
                    AgregarParametroPedido(cmd, "@CODIGO_FORPAG", BE.CODIGO_FORPAG)
                    AgregarParametroPedido(cmd, "@IDALMACEN", BE.IDALMACEN)
                    ' A salesperson id or price list id of 0 is stored as NULL rather than 0.
                    ' DBNull passes through AgregarParametroPedido unchanged.
                    AgregarParametroPedido(cmd, "@IDVENDEDOR", IIf(BE.IDVENDEDOR = 0, DBNull.Value, BE.IDVENDEDOR))
                    AgregarParametroPedido(cmd, "@IDSUCURSAL", BE.IDSUCURSAL)
                    AgregarParametroPedido(cmd, "@IDLISTA", IIf(BE.IDLISTA = 0, DBNull.Value, BE.IDLISTA))
                    AgregarParametroPedido(cmd, "@PORCENTAJE_IMPUESTO", BE.PORCENTAJE_IMPUESTO)
                    AgregarParametroPedido(cmd, "@IMPORTE_NETO", BE.IMPORTE_NETO)
                    AgregarParametroPedido(cmd, "@IMPORTE_DESCUENTO", BE.IMPORTE_DESCUENTO)
                    AgregarParametroPedido(cmd, "@IMPORTE_IMPUESTO", BE.IMPORTE_IMPUESTO)
                    AgregarParametroPedido(cmd, "@IMPORTE_TOTAL", BE.IMPORTE_TOTAL)
                    AgregarParametroPedido(cmd, "@CODIGO_DOCUMENTO_GENERAR", BE.CODIGO_DOCUMENTO_GENERAR)
                    AgregarParametroPedido(cmd, "@IMPORTE_INAFECTO", BE.IMPORTE_INAFECTO)
                    AgregarParametroPedido(cmd, "@COMENTARIO", BE.COMENTARIO)
                    AgregarParametroPedido(cmd, "@FLAG_APROBADO", BE.FLAG_APROBADO)
                    AgregarParametroPedido(cmd, "@CODIGO_ESTADO", BE.CODIGO_ESTADO)
                    AgregarParametroPedido(cmd, "@IDAUDITORIA", BE.IDAUDITORIA)
                    AgregarParametroPedido(cmd, "@ORDEN_CLIENTE", BE.ORDEN_CLIENTE)
                    AgregarParametroPedido(cmd, "@DESCUENTO_IMPORTE", BE.DESCUENTO_IMPORTE)
                    AgregarParametroPedido(cmd, "@FLAG_PRECIO_IMPONIBLE", BE.FLAG_PRECIO_IMPONIBLE)
                    AgregarParametroPedido(cmd, "@IDPERSONA_CAJERO", BE.IDPERSONA_CAJERO)
                    AgregarParametroPedido(cmd, "@TIPO_CAMBIO", BE.TIPO_CAMBIO)
                    AgregarParametroPedido(cmd, "@UBIGEO_DINET", BE.UBIGEO_DINET)
                    AgregarParametroPedido(cmd, "@IDAGENCIA", BE.IDAGENCIA)
                    AgregarParametroPedido(cmd, "@IDPEDIDO_TIPO", BE.IDPEDIDO_TIPO)
                    AgregarParametroPedido(cmd, "@IDINTERFACE_PEDIDO", BE.IDINTERFACE_PEDIDO)
                    AgregarParametroPedido(cmd, "@IDTIPO_TRANSFERENCIA", BE.IDTIPO_TRANSFERENCIA)
                    AgregarParametroPedido(cmd, "@FLAG_CANJE_LETRAS", BE.FLAG_CANJE_LETRAS)
                    AgregarParametroPedido(cmd, "@IDECOMMERCE", BE.IDECOMMERCE)
                    AgregarParametroPedido(cmd, "@IDORDER", BE.IDORDER)
                    AgregarParametroPedido(cmd, "@IDPERSONA_LOCAL", BE.IDPERSONA_LOCAL)
                    AgregarParametroPedido(cmd, "@IMPORTE_FLETE", BE.IMPORTE_FLETE)
                    AgregarParametroPedido(cmd, "@FLAG_CLIENTE", BE.FLAG_CLIENTE)
                    AgregarParametroPedido(cmd, "@FLAG_VENDEDOR", BE.FLAG_VENDEDOR)
                    AgregarParametroPedido(cmd, "@FLAG_COLA", BE.FLAG_COLA)
                    AgregarParametroPedido(cmd, "@PORC_DESCUENTO", BE.PORC_DESCUENTO)
                    AgregarParametroPedido(cmd, "@METODO_PAGO", BE.METODO_PAGO)
                    AgregarParametroPedido(cmd, "@PAYMENT_GATEWAY", BE.PAYMENT_GATEWAY)
                    ' The @VALES column is fed from VALES_APLICADOS, not from a property named
                    ' VALES.
                    AgregarParametroPedido(cmd, "@VALES", BE.VALES_APLICADOS)
                    AgregarParametroPedido(cmd, "@CODIGO_COMPRADOR", BE.CODIGO_COMPRADOR)
                    AgregarParametroPedido(cmd, "@CANTIDADLETRA", BE.cantidadletra)
                    AgregarParametroPedido(cmd, "@FRECUENCIA", BE.frecuencia)
                    AgregarParametroPedido(cmd, "@DIAS", BE.dias)
                    AgregarParametroPedido(cmd, "@QUEUE", BE.QUEUE)
                    AgregarParametroPedido(cmd, "@NRO_TELEFONO", BE.NRO_TELEFONO)
                    AgregarParametroPedido(cmd, "@EMAIL_CONTACTO", BE.EMAIL_CONTACTO)
                    AgregarParametroPedido(cmd, "@DNI_CONTACTO", BE.DNI_CONTACTO)
                    AgregarParametroPedido(cmd, "@NOM_CONTACTO", BE.NOM_CONTACTO)
                    AgregarParametroPedido(cmd, "@DIRECCION_ENTREGA", BE.DIRECCION_ENTREGA)

                    ' Everything after the header depends on the header insert reporting exactly
                    ' one affected row. Otherwise none of the later steps run and the method
                    ' returns False.
                    If db.ExecuteNonQuery(cmd, ctransx) = 1 Then

                        cmd.Dispose()
                        str = ""
                        ' Reads the identity value generated on this connection by the header
                        ' insert. That value becomes IDPEDIDO and the foreign key of every detail
                        ' row.
                        str = "SELECT @@IDENTITY"
                        cmd = db.GetSqlStringCommand(str)
                        cmd.CommandTimeout = 100000000
                        nropedido = db.ExecuteScalar(cmd, ctransx)
                        BE.IDPEDIDO = nropedido

                        If Not (IsNothing(BE.MOVIMIENTOS)) Then
                            ' Extra movements attached to the order are saved before the details,
                            ' and receive the open transaction.
                            Nuevo_Movimiento(BE.MOVIMIENTOS, ctransx)
                        End If
                        ' str is cleared so the check after the loop can tell whether any detail
                        ' was inserted: it stays empty only when Detalles has no items. A Detalles
                        ' of Nothing makes the For Each throw, which lands in the rollback path.
                        str = ""
                        Dim filas As Integer = 0
                        Dim o As Pedidos_BE.DetalleBE
                        For Each o In BE.Detalles
                            nro_item = nro_item + 1
                            ' Detail lines are numbered 1, 2, 3… in the order of BE.Detalles, and
                            ' that number is written back into each line object.
                            o.SECUENCIA = nro_item
                            o.IDEMPRESA = IIf(o.IDEMPRESA = 0, 0, o.IDEMPRESA)
                            str = "insert into pedido_detalle (" & _
                                        "IDPEDIDO," & _
                                        "SECUENCIA," & _
                                        "CODIGO_PRODUCTO," & _
                                        "CANTIDAD," & _
                                        "PRECIO_UNITARIO," & _
                                        "PORCENTAJE_DESCUENTO," & _
                                        "IMPORTE," & _
                                        "PRECIO_BRUTO," & _
                                        "DESCUENTO," & _
                                        "FLAG_INAFECTO," & _
                                        "PRECIO_UNITARIO_NC," & _
                                        "CANTIDAD_ATENDIDA," & _
                                        "CODIGO_ESTADO," & _
                                        "SKU_CLIENTE," & _
                                        "PRECIO_PUBLICO," & _
                                        "IDEMPRESA," & _
                                        "FLAG_TITULO," & _
                                        "PRECIO_TITULO," & _
                                        "IDOFERTA," & _
                                        "OBS," & _
                                        "PORCENTAJE_IMPUESTO," & _
                                        "IMPORTE_NETO," & _
                                        "IMPORTE_IMPUESTO, " & _
                                        "IMPORTE_TOTAL " & _
                                        ") values(" & _
                                        "@IDPEDIDO,@SECUENCIA,@CODIGO_PRODUCTO,@CANTIDAD,@PRECIO_UNITARIO,@PORCENTAJE_DESCUENTO,@IMPORTE,@PRECIO_BRUTO," & _
                                        "@DESCUENTO,@FLAG_INAFECTO,@PRECIO_UNITARIO_NC,@CANTIDAD_ATENDIDA,@CODIGO_ESTADO,@SKU_CLIENTE,@PRECIO_PUBLICO," & _
                                        "@IDEMPRESA,@FLAG_TITULO,@PRECIO_TITULO,@IDOFERTA,@OBS,@PORCENTAJE_IMPUESTO,@IMPORTE_NETO,@IMPORTE_IMPUESTO,@IMPORTE_TOTAL)"
                            cmd = db.GetSqlStringCommand(str)
                            cmd.CommandTimeout = 100000000
                            ' Links every detail row to the header through the identity just read,
                            ' not through the per-company NUMERO_PEDIDO.
                            AgregarParametroPedido(cmd, "@IDPEDIDO", nropedido)
                            AgregarParametroPedido(cmd, "@SECUENCIA", o.SECUENCIA)
                            AgregarParametroPedido(cmd, "@CODIGO_PRODUCTO", o.CODIGO_PRODUCTO)
                            AgregarParametroPedido(cmd, "@CANTIDAD", o.CANTIDAD)
                            AgregarParametroPedido(cmd, "@PRECIO_UNITARIO", o.PRECIO_UNITARIO)
                            AgregarParametroPedido(cmd, "@PORCENTAJE_DESCUENTO", o.PORCENTAJE_DESCUENTO)
                            AgregarParametroPedido(cmd, "@IMPORTE", o.IMPORTE)
                            AgregarParametroPedido(cmd, "@PRECIO_BRUTO", o.PRECIO_BRUTO)
                            AgregarParametroPedido(cmd, "@DESCUENTO", o.DESCUENTO)
                            AgregarParametroPedido(cmd, "@FLAG_INAFECTO", o.FLAG_INAFECTO)
                            AgregarParametroPedido(cmd, "@PRECIO_UNITARIO_NC", o.PRECIO_UNITARIO_NC)
                            AgregarParametroPedido(cmd, "@CANTIDAD_ATENDIDA", o.CANTIDAD_ATENDIDA)
                            AgregarParametroPedido(cmd, "@CODIGO_ESTADO", o.CODIGO_ESTADO)
                            AgregarParametroPedido(cmd, "@SKU_CLIENTE", o.SKU_CLIENTE)
                            AgregarParametroPedido(cmd, "@PRECIO_PUBLICO", o.PRECIO_PUBLICO)
                            AgregarParametroPedido(cmd, "@IDEMPRESA", o.IDEMPRESA)
                            AgregarParametroPedido(cmd, "@FLAG_TITULO", o.flag_titulo)
                            AgregarParametroPedido(cmd, "@PRECIO_TITULO", o.precio_titulo)
                            AgregarParametroPedido(cmd, "@IDOFERTA", o.idoferta)
                            AgregarParametroPedido(cmd, "@OBS", o.obs)
                            AgregarParametroPedido(cmd, "@PORCENTAJE_IMPUESTO", o.PORCENTAJE_IMPUESTO)
                            AgregarParametroPedido(cmd, "@IMPORTE_NETO", o.IMPORTE_NETO)
                            AgregarParametroPedido(cmd, "@IMPORTE_IMPUESTO", o.IMPORTE_IMPUESTO)
                            AgregarParametroPedido(cmd, "@IMPORTE_TOTAL", o.IMPORTE_TOTAL)
                            ' Each insert should add one row. filas is compared with the line
                            ' count after the loop to detect a line that was not stored.
                            filas = filas + db.ExecuteNonQuery(cmd, ctransx)
                        Next
                        ' In VB an empty string equals Nothing, so an order with no lines skips
                        ' all document generation and goes straight to the commit in the Else
                        ' branch.
                        If Not (str = Nothing) Then
                            ' If any detail insert affected fewer rows than expected, the whole
                            ' order, header included, is rolled back and False is returned.
                            If filas >= nro_item Then

                                ' Type 5 orders post a stock movement (document "008", movement 3)
                                ' built from the order lines, inside the same transaction.
                                If BE.IDPEDIDO_TIPO = 5 Then
                                    oKardex_BE.IdAlmacen = BE.IDALMACEN
                                    oKardex_BE.Fecha = BE.FECHA
                                    oKardex_BE.IdPersona = BE.IDPERSONA
                                    oKardex_BE.Codigo_Estado = "10"
                                    oKardex_BE.Codigo_Documento = "008"
                                    oKardex_BE.Codigo_Moneda = "01"
                                    oKardex_BE.idempresa = BE.IDEMPRESA
                                    oKardex_BE.IdMovimiento = 3
                                    oKardex_BE.Tipo_Persona = "1"
                                    oKardex_BE.Tipo_Cambio_Almacen = BE.TIPO_CAMBIO
                                    nro_item = 0
                                    Dim olistadetallekardex As New List(Of Kardex_BE.DetalleBE)
                                    Dim odetallekardex As Kardex_BE.DetalleBE

                                    For Each o In BE.Detalles
                                        odetallekardex = New Kardex_BE.DetalleBE
                                        ' Shipping-charge lines are left out of the stock
                                        ' movement. A line is skipped if its product name starts
                                        ' with "GASTOS ENVIO" or if flag_gasto_envio is "S".
                                        ' Sequences are renumbered over the kept lines, so with
                                        ' three lines where the second is shipping, the movement
                                        ' gets sequences 1 and 2.
                                        If InStr(o.PRODUCTO, "GASTOS ENVIO") = 1 Then
                                            Continue For
                                        End If

                                        If o.flag_gasto_envio = "S" Then
                                            Continue For
                                        End If
                                        nro_item = nro_item + 1
                                        odetallekardex.Secuencia = nro_item
                                        odetallekardex.Codigo_Producto = o.CODIGO_PRODUCTO
                                        odetallekardex.Cantidad = o.CANTIDAD
                                        odetallekardex.Codigo_UniMed = "01"
                                        odetallekardex.flag_consignacion = "N"
                                        olistadetallekardex.Add(odetallekardex)
                                    Next
                                    oKardex_BE.Detalles = olistadetallekardex
                                    Kardex_DAO.Nuevo(oKardex_BE, Nothing, Nothing, Nothing, ctransx, Nothing)
                                End If
                                ' Stores the order on General, accessed through the type name,
                                ' before the sales document is built.
                                General.ListaDetMQ_Pedido = BE
                                Dim oDocumento_Transaccion_BE As Documento_Transaccion_BE
                                oDocumento_Transaccion_BE = New Documento_Transaccion_BE
                                oDocumento_Transaccion_BE.flag_cola_pedido = BE.FLAG_COLA
                                oDocumento_Transaccion_BE.IdTransaccion = 0
                                oDocumento_Transaccion_BE.nroPedido = BE.NUMERO_PEDIDO
                                oDocumento_Transaccion_BE.IdSucursal = BE.IDSUCURSAL
                                oDocumento_Transaccion_BE.IdAlmacen = BE.IDALMACEN
                                oDocumento_Transaccion_BE.idempresa = BE.IDEMPRESA
                                oDocumento_Transaccion_BE.IdAuditoria = BE.IDAUDITORIA
                                oDocumento_Transaccion_BE.IdPersona = BE.IDPERSONA
                                oDocumento_Transaccion_BE.Identidad = BE.numero_identidad
                                oDocumento_Transaccion_BE.IdVoucher = 0
                                oDocumento_Transaccion_BE.idcanal = 9
                                oDocumento_Transaccion_BE.Codigo_Documento = BE.CODIGO_DOCUMENTO_GENERAR

                                ' The document series is taken from the first series row for the
                                ' document type to generate. Rows are restricted to branches that
                                ' belong to the order's warehouse. At least one row must exist:
                                ' with none, Rows(0) throws and the order is rolled back.
                                Dim DT_Serie As DataTable = Documento_Serie_DAO.Lista_CB(BE.CODIGO_DOCUMENTO_GENERAR, "a.idsucursal IN ( SELECT IDSUCURSAL FROM M_SUCURSALES WITH (NOLOCK) WHERE IDALMACEN = " & BE.IDALMACEN & ")", 0)

                                oDocumento_Transaccion_BE.Numero_Serie = DT_Serie.Rows(0)("serie")
                                ' The new document number is the series' current number plus one.
                                ' For example, numero_actual 245 gives document 246.
                                oDocumento_Transaccion_BE.Numero_Documento = DT_Serie.Rows(0)("numero_actual") + 1
                                oDocumento_Transaccion_BE.Numero_Establecimiento = 0
                                oDocumento_Transaccion_BE.Numero_Punto_Emision = 0
                                oDocumento_Transaccion_BE.Autorizacion = ""

                                oDocumento_Transaccion_BE.Fecha_Documento = BE.FECHA
                                oDocumento_Transaccion_BE.Tipo_Persona = 1
                                oDocumento_Transaccion_BE.IdPersona = BE.IDPERSONA
                                ' persona must not be Nothing, since ToUpper is called on it.
                                oDocumento_Transaccion_BE.Nombre = BE.persona.ToUpper
                                oDocumento_Transaccion_BE.Correo_Electronico = BE.email1
                                oDocumento_Transaccion_BE.Fecha_Vencimiento = BE.FECHA_VENCIMIENTO
                                oDocumento_Transaccion_BE.Fecha_Entrega = BE.FECHA_VENCIMIENTO
                                oDocumento_Transaccion_BE.Codigo_ForPag = BE.CODIGO_FORPAG

                                oDocumento_Transaccion_BE.Codigo_Moneda = BE.CODIGO_MONEDA
                                oDocumento_Transaccion_BE.Glosa = ""
                                oDocumento_Transaccion_BE.Codigo_Estado = "12"
                                oDocumento_Transaccion_BE.Direccion = BE.direccion
                                oDocumento_Transaccion_BE.Direccion_Entrega = BE.DIRECCION_ENTREGA
                                oDocumento_Transaccion_BE.Importe_Descuento = BE.DESCUENTO_IMPORTE
                                oDocumento_Transaccion_BE.Codigo_motivo = "01"
                                oDocumento_Transaccion_BE.Flag_Generico = "N"
                                oDocumento_Transaccion_BE.Flag_Afecta_Inventario = "S"
                                oDocumento_Transaccion_BE.Flag_Descuento = "N"
                                oDocumento_Transaccion_BE.Flag_Precio_Imponible = "N"
                                oDocumento_Transaccion_BE.Glosa = ""
                                oDocumento_Transaccion_BE.Flag_Pos = "S"
                                oDocumento_Transaccion_BE.Flag_Pos_Manual = "N"
                                oDocumento_Transaccion_BE.Flag_Enviado = "N"
                                oDocumento_Transaccion_BE.Flag_Venta_Personal = "N"
                                oDocumento_Transaccion_BE.IdVendedor = 2154
                                oDocumento_Transaccion_BE.Flag_consignacion = "N"
                                oDocumento_Transaccion_BE.FlagVentaInafecta = "N"
                                oDocumento_Transaccion_BE.FlagTransferenciaGratuita = "N"
                                oDocumento_Transaccion_BE.IdProyecto = 0
                                oDocumento_Transaccion_BE.IdDistribucion = 0
                                oDocumento_Transaccion_BE.flag_contra_guia = "N"
                                oDocumento_Transaccion_BE.Idmovimiento = 3
                                oDocumento_Transaccion_BE.Tipo_Cambio = BE.TIPO_CAMBIO
                                oDocumento_Transaccion_BE.Porc_Impuesto = BE.PORCENTAJE_IMPUESTO
                                oDocumento_Transaccion_BE.porc_percepcion = 0
                                oDocumento_Transaccion_BE.importe_percepcion = 0
                                oDocumento_Transaccion_BE.Flag_Venta_Personal = "N"
                                oDocumento_Transaccion_BE.Porc_Descuento = BE.PORC_DESCUENTO


                                ' The first bank account row of the order's branch supplies bank
                                ' code and account. Without rows both stay empty strings.
                                DT = Cuenta_Banco_DAO.Listar_Todos("a.idsucursal=" & BE.IDSUCURSAL)
                                Dim cb As String = String.Empty
                                Dim cc As String = String.Empty
                                If DT.Rows.Count > 0 Then
                                    cb = DT.Rows(0)("codigo_banco")
                                    cc = DT.Rows(0)("cuenta_banco")
                                End If
                                oDocumento_Transaccion_BE.Cuenta_Banco = cc
                                oDocumento_Transaccion_BE.Codigo_Banco = cb
                                oDocumento_Transaccion_BE.Codigo_Moneda_SUNAT = "PEN"
                                oDocumento_Transaccion_BE.flag_cola_pedido = BE.FLAG_COLA

                                nro_item = 0
                                Dim olistadetalle As New List(Of Documento_Transaccion_BE.DetalleBE)
                                Dim odetalle As Documento_Transaccion_BE.DetalleBE
                                Dim lineas As Integer = 0
                                Dim _subtotal As Decimal
                                Dim _importe_impuesto As Decimal
                                Dim _importe_neto As Decimal
                                Dim _importe_descuento As Decimal
                                Dim _importe_bruto As Decimal
                                Dim _factor_ajuste As Decimal
                                Dim _importe_descuento_prod As Decimal
                                Dim _valor_bruto_gr As Decimal
                                Dim _importe_bruto_gr As Decimal

                                ' First pass over the lines: each line's discount and amount are
                                ' recomputed from the public price and written back into
                                ' BE.Detalles. Example: 2 units at 50 with 10 % give a gross of
                                ' 100, DESCUENTO 10 and IMPORTE 90. The pedido_detalle rows
                                ' already inserted keep the values the caller sent.
                                For Each o In BE.Detalles
                                    _valor_bruto_gr = 0
                                    _importe_bruto_gr = 0
                                    _valor_bruto_gr = o.CANTIDAD * o.PRECIO_PUBLICO
                                    _importe_bruto_gr = _valor_bruto_gr * (o.PORCENTAJE_DESCUENTO / 100)
                                    o.DESCUENTO = _importe_bruto_gr
                                    _valor_bruto_gr = _valor_bruto_gr - _importe_bruto_gr
                                    o.IMPORTE = _valor_bruto_gr
                                    _importe_descuento = _importe_descuento + _importe_bruto_gr

                                    ' Exempt lines ("S") are accumulated separately from taxable
                                    ' lines.
                                    If o.FLAG_INAFECTO = "S" Then
                                        _importe_bruto = _importe_bruto + _valor_bruto_gr
                                    Else
                                        _importe_neto = _importe_neto + _valor_bruto_gr
                                    End If
                                Next

                                ' Second pass: one sales document line per order line, shipping
                                ' lines included. Secuencia restarts at 1.
                                For Each o In BE.Detalles
                                    odetalle = New Documento_Transaccion_BE.DetalleBE
                                    lineas = lineas + 1
                                    nro_item = nro_item + 1
                                    odetalle.flag_gasto_envio = o.flag_gasto_envio
                                    odetalle.Secuencia = nro_item
                                    odetalle.Codigo_Producto = o.CODIGO_PRODUCTO
                                    odetalle.Producto = o.PRODUCTO.ToUpper
                                    odetalle.Cantidad = o.CANTIDAD
                                    odetalle.Precio_Unitario = o.PRECIO_PUBLICO
                                    odetalle.Porc_Descuento = o.PORCENTAJE_DESCUENTO
                                    odetalle.Codigo_UniMed = "01"
                                    odetalle.Codigo_UniMed_SUNAT = "NIU"
                                    odetalle.Flag_Inafecto = o.FLAG_INAFECTO
                                    odetalle.Anio_Afiliado = 0
                                    odetalle.Mes_Afiliado = 0
                                    odetalle.Placa_Afiliado = ""
                                    odetalle.Cuenta = ""
                                    odetalle.Partida = ""
                                    odetalle.Codigo_Concepto = 0
                                    odetalle.Cantidad_Regalo = 0
                                    odetalle.Cantidad_Reporte = o.CANTIDAD
                                    odetalle.IdAlmacen = BE.IDALMACEN
                                    odetalle.Porc_Impuesto = BE.PORCENTAJE_IMPUESTO
                                    ' Format with "n" turns the value into text with two decimals
                                    ' and group separators of the current culture, e.g. 1234.5
                                    ' becomes "1,234.50" under an English culture.
                                    odetalle.Precio_Publico = Format(o.PRECIO_PUBLICO, "n")
                                    odetalle.Precio_Bruto = Format(o.PRECIO_PUBLICO, "n")
                                    odetalle.Descuento = Format(o.DESCUENTO, "n")
                                    odetalle.Glosa = "VENTA ECOMMERCE"
                                    odetalle.Flag_Titulo = o.flag_titulo
                                    odetalle.idkardex = 0
                                    odetalle.idpedido = BE.IDPEDIDO


                                    ' Tax at a fixed 18 % of the line amount. Only the last branch
                                    ' below uses this value.
                                    _importe_impuesto = (o.IMPORTE * 18) / 100
                                    ' Exempt lines carry no tax, and subtotal equals total equals
                                    ' IMPORTE.
                                    If odetalle.Flag_Inafecto = "S" Then
                                        odetalle.Importe_SubTotal = Format(o.IMPORTE, "n")
                                        odetalle.Importe_Impuesto = 0
                                        odetalle.Importe_Total = Format(o.IMPORTE, "n")
                                    Else

                                        If odetalle.Flag_Inafecto = "N" Then


                                            ' For type 7, the amount is treated as tax-inclusive.
                                            ' The tax is taken as the difference, so subtotal plus
                                            ' tax always equals the total: IMPORTE 118 gives
                                            ' subtotal 100 and tax 18.
                                            If BE.IDPEDIDO_TIPO = 7 Then 'lo hago indpendiente ya que se puede agregar al caso normal pero no ataco el caso de guias actual q son probadas 13/10/2020

                                                odetalle.Importe_Total = Format(o.IMPORTE, "n")
                                                odetalle.Importe_SubTotal = CDbl(odetalle.Importe_Total) / 1.18
                                                odetalle.Importe_Impuesto = odetalle.Importe_Total - odetalle.Importe_SubTotal
                                            Else
                                                ' Other taxable lines also treat IMPORTE as
                                                ' tax-inclusive. Here the tax is 18 % of the rounded
                                                ' subtotal. For example, IMPORTE 90 gives subtotal
                                                ' 76.27, tax 13.7286 and total 90.00.
                                                odetalle.Importe_SubTotal = Format(o.IMPORTE / 1.18, "n")
                                                odetalle.Importe_Impuesto = (odetalle.Importe_SubTotal * 18) / 100
                                                odetalle.Importe_Total = Format(o.IMPORTE, "n")
                                            End If

                                        Else
                                            ' A flag other than "S" or "N" treats IMPORTE as the
                                            ' net amount and adds 18 % on top: 100 becomes tax 18
                                            ' and total 118.
                                            odetalle.Importe_SubTotal = Format(o.IMPORTE, "n")
                                            odetalle.Importe_Impuesto = _importe_impuesto
                                            odetalle.Importe_Total = Format(o.IMPORTE + _importe_impuesto, "n")
                                        End If
                                    End If
                                    olistadetalle.Add(odetalle)
                                Next

                                Dim _importe_ne As Decimal = 0
                                Dim _importe_imp As Decimal = 0
                                Dim _importe_to As Decimal = 0
                                ' The document header totals are the sums of the line subtotals,
                                ' taxes and totals just computed, not the totals received in BE.
                                For Each d In olistadetalle
                                    _importe_ne = _importe_ne + d.Importe_SubTotal
                                    _importe_imp = _importe_imp + d.Importe_Impuesto
                                    _importe_to = _importe_to + d.Importe_Total
                                Next
                                Dim _igv As Decimal = BE.PORCENTAJE_IMPUESTO

                                _importe_neto = _importe_neto - _importe_descuento_prod
                                _importe_impuesto = _importe_neto - (_importe_neto / ((100 + _igv) / 100))

                                _subtotal = _importe_neto + _importe_impuesto

                                oDocumento_Transaccion_BE.nroPedido = BE.NUMERO_PEDIDO

                                oDocumento_Transaccion_BE.Importe_Inafecto = 0
                                oDocumento_Transaccion_BE.Importe_Descuento = _importe_descuento_prod
                                ' Header amounts are set from the line sums, formatted to two
                                ' decimals.
                                oDocumento_Transaccion_BE.Importe_Total = Format(_importe_to, "n")
                                oDocumento_Transaccion_BE.Importe_SubTotal = Format(_importe_ne, "n")
                                oDocumento_Transaccion_BE.Importe_Inafecto = 0
                                oDocumento_Transaccion_BE.Importe_IGV = Format(_importe_imp, "n")
                                oDocumento_Transaccion_BE.Detalles = olistadetalle
                                Dim ODT As Documento_Transaccion_DAO
                                ODT = New Documento_Transaccion_DAO
                                Dim esdocfact As String
                                ' Records whether the generated document type uses electronic
                                ' invoicing, storing it under the "EsDocFactElect" key of the
                                ' application settings. The document itself is flagged "1"
                                ' regardless of that result.
                                esdocfact = General_DAO.EsDocumentoconFacturaElectronica(BE.CODIGO_DOCUMENTO_GENERAR)
                                System.Configuration.ConfigurationManager.AppSettings.Set("EsDocFactElect", esdocfact)
                                oDocumento_Transaccion_BE.isFacturaElectronica = "1"


                                Dim modifica_factabol As String = String.Empty

                                ' Suffix for stock and document texts. The series is padded to
                                ' three digits and the number to six, so series 1 and number 246
                                ' give "001-000246".
                                Dim ss As String = " | " & oDocumento_Transaccion_BE.Abreviado_documento & " " & oDocumento_Transaccion_BE.Numero_Serie.ToString("000") & _
                                    "-" & oDocumento_Transaccion_BE.Numero_Documento.ToString("000000")

                                ' Code "067" is issued with SUNAT document code "01", abbreviation
                                ' "FT" and identity type "6". Code "068" uses "03", "BV" and "1".
                                ' Any other code leaves these fields and the glosa text unset.
                                If BE.CODIGO_DOCUMENTO_GENERAR = "067" Then
                                    oDocumento_Transaccion_BE.Codigo_Documento_SUNAT = "01"
                                    oDocumento_Transaccion_BE.Abreviado_documento = "FT"
                                    oDocumento_Transaccion_BE.RucCliente = BE.numero_identidad
                                    oDocumento_Transaccion_BE.Tipo_Identidad_Sunat = "6"
                                    modifica_factabol = "FAC. SALIDA POR VENTA" & ss
                                End If

                                If BE.CODIGO_DOCUMENTO_GENERAR = "068" Then
                                    oDocumento_Transaccion_BE.Codigo_Documento_SUNAT = "03"
                                    oDocumento_Transaccion_BE.Abreviado_documento = "BV"
                                    oDocumento_Transaccion_BE.RucCliente = BE.numero_identidad
                                    oDocumento_Transaccion_BE.Tipo_Identidad_Sunat = "1"
                                    modifica_factabol = "BOL. SALIDA POR VENTA" & ss
                                End If
                                Dim oKardex_BE_S As New Kardex_BE
                                With oKardex_BE_S
                                    .Glosa &= ss
                                End With

                                oKardex_BE_S.IdKardex = 0
                                oKardex_BE_S.IdAlmacen = BE.IDALMACEN
                                oKardex_BE_S.Numero_Serie = 0
                                ' The stock exit takes its own document number from the
                                ' warehouse's "S" sequence. The warehouse id is converted with
                                ' Val, so a non-numeric value becomes 0.
                                oKardex_BE_S.Numero_Documento = Almacen_DAO.Obtener_Numero_Documento("S", CInt(Val(BE.IDALMACEN)), 0)
                                oKardex_BE_S.IdAuditoria = 0
                                oKardex_BE_S.Codigo_Documento = "008"
                                oKardex_BE_S.Fecha = BE.FECHA
                                oKardex_BE_S.Tipo_Cambio_Almacen = BE.TIPO_CAMBIO
                                oKardex_BE_S.Tipo_Persona = 1
                                oKardex_BE_S.IdPersona = BE.IDPERSONA
                                oKardex_BE_S.Nombre = BE.persona
                                oKardex_BE_S.IDORDER = BE.IDORDER
                                oKardex_BE_S.Glosa = modifica_factabol
                                oKardex_BE_S.IdMovimiento = 3
                                oKardex_BE_S.Codigo_Moneda = "01"
                                oKardex_BE_S.Codigo_Documento_Factura = ""
                                oKardex_BE_S.Numero_Documento_Factura = ""
                                oKardex_BE_S.Codigo_Transportista = 0
                                oKardex_BE_S.Fecha_traslado = BE.FECHA
                                oKardex_BE_S.Direccion_entrega = BE.DIRECCION_ENTREGA

                                nro_item = 0
                                Dim olistadetallekardex_S As New List(Of Kardex_BE.DetalleBE)
                                Dim odetallekardex_S As Kardex_BE.DetalleBE
                                Dim odetalledocvta As New Documento_Transaccion_BE.DetalleBE
                                ' The stock exit lines are built from the sales document lines,
                                ' not from the order lines, and shipping lines are skipped the
                                ' same way as above. Here the name is upper-cased first, so
                                ' lower-case variants also match.
                                For Each odetalledocvta In oDocumento_Transaccion_BE.Detalles
                                    odetallekardex_S = New Kardex_BE.DetalleBE
                                    If InStr(odetalledocvta.Producto.ToUpper, "GASTOS ENVIO") = 1 Then
                                        Continue For
                                    End If
                                    If odetalledocvta.flag_gasto_envio = "S" Then
                                        Continue For
                                    End If
                                    nro_item = nro_item + 1
                                    odetallekardex_S.Secuencia = nro_item
                                    odetallekardex_S.Codigo_Producto = odetalledocvta.Codigo_Producto
                                    odetallekardex_S.Cantidad = odetalledocvta.Cantidad
                                    odetallekardex_S.Precio_Unitario = odetalledocvta.Precio_Unitario
                                    odetallekardex_S.Costo_Movimiento = 0
                                    odetallekardex_S.Codigo_UniMed = odetalledocvta.Codigo_UniMed
                                    odetallekardex_S.Partida = ""
                                    odetallekardex_S.IdOrden = 0
                                    odetallekardex_S.Cantidad_Atendida_Orden_Compra = 0
                                    odetallekardex_S.IdRequerimiento = 0
                                    odetallekardex_S.Cantidad_Atendida_Requerimiento = 0
                                    odetallekardex_S.idpedido = BE.IDPEDIDO
                                    olistadetallekardex_S.Add(odetallekardex_S)
                                Next
                                oKardex_BE_S.Detalles = olistadetallekardex_S

                                Dim oMovimientoBE As New Documento_Transaccion_BE.MovimientoBE
                                ' The bank account is looked up again for the payment movement,
                                ' with the same first-row rule and empty-string fallback.
                                DT = Cuenta_Banco_DAO.Listar_Todos("a.idsucursal=" & BE.IDSUCURSAL)
                                cb = ""
                                cc = ""
                                If DT.Rows.Count > 0 Then
                                    cb = DT.Rows(0)("codigo_banco")
                                    cc = DT.Rows(0)("cuenta_banco")
                                End If
                                Dim lista_movimientos As New List(Of Documento_Transaccion_BE.MovimientoBE)
                                oMovimientoBE.codigo_banco = cb
                                oMovimientoBE.codigo_moneda = "01"
                                oMovimientoBE.cuenta_banco = cc
                                ' One payment movement covers the whole document total. It is
                                ' marked as automatic cancellation and as the default movement.
                                oMovimientoBE.importe = oDocumento_Transaccion_BE.Importe_Total
                                oMovimientoBE.iddistribucion = 0
                                oMovimientoBE.fecha = Now.Date
                                oMovimientoBE.idtransaccion = 0
                                oMovimientoBE.tipo_cambio = BE.TIPO_CAMBIO
                                oMovimientoBE.codigo_estado = "01"
                                oMovimientoBE.flag_cancelacion_auto = "S"
                                oMovimientoBE.flag_pos = "N"
                                oMovimientoBE.idauditoria = 0
                                oMovimientoBE.importe_mn = oDocumento_Transaccion_BE.Importe_Total
                                ' Amount in the other currency, as total divided by the exchange
                                ' rate, which therefore must not be 0. Example: 118 at 3.75 gives
                                ' about 31.47.
                                oMovimientoBE.importe_me = oDocumento_Transaccion_BE.Importe_Total / oDocumento_Transaccion_BE.Tipo_Cambio
                                ' Warehouse 527 gets payment form "022"; every other warehouse
                                ' gets "019".
                                If Not BE.IDALMACEN = 527 Then
                                    oMovimientoBE.codigo_forma_pagoventa = "019"
                                Else
                                    oMovimientoBE.codigo_forma_pagoventa = "022"
                                End If
                                oMovimientoBE.flag_predeterminado = "S"
                                lista_movimientos.Add(oMovimientoBE)

                                Dim CodigoDocumento As Integer

                                ' Saves the sales document, its stock exit and the payment
                                ' movement on the same transaction, so they are committed or
                                ' rolled back together with the order.
                                CodigoDocumento = Documento_Transaccion_DAO.Nuevo_Online_EC(oDocumento_Transaccion_BE, Nothing, oKardex_BE_S, lista_movimientos, Nothing, ctransx)

                                oDocumento_Transaccion_BE.Numero_Documento = oDocumento_Transaccion_BE.Numero_Documento + 1

                                ' Commit point for the header, details, optional type 5 movement
                                ' and the sales document.
                                ctransx.Commit()
                                _resultado = True

                                'Hace el pedido para Woo Commerce

                                If (BE.IDECOMMERCE <> 0) And (BE.IDPEDIDO_TIPO <> 5) And BE.IDPEDIDO_TIPO <> 7 Then

                                    ' Runs only after the commit, for orders with a nonzero
                                    ' ecommerce id and a type other than 5 and 7. The saved order
                                    ' stays committed even if this call fails.
                                    nuevo_Woo(BE)

                                End If
                            Else
                                _resultado = False
                                ' Rolls back the header and every detail when the affected-row
                                ' check fails.
                                ctransx.Rollback()
                            End If
                        Else
                            ctransx.Commit()
                            _resultado = True
                        End If
                    End If
                Catch ex As Exception
                    BE.IDAUDITORIA = 0
                    _resultado = False
                    ctransx.Rollback()

                    ' Callers receive a new Exception carrying only the message. The original
                    ' exception type and stack trace are not passed on.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also wraps failures that happen before the transaction exists, such as opening the
            ' connection.
            Throw New Exception(ex.Message)
        End Try
        Return _resultado
    End Function

    ''' <summary>
    ''' Creates a provider-neutral parameter and adds it to the command. The value's type determines
    ''' how the provider sends it. Only Nothing is replaced, by an empty string. DBNull.Value passes
    ''' through and is stored as NULL, and boxed numbers are never Nothing.
    ''' </summary>
    Private Shared Sub AgregarParametroPedido(ByVal cmd As System.Data.Common.DbCommand, ByVal nombre As String, ByVal valor As Object)
        Dim p As System.Data.Common.DbParameter = cmd.CreateParameter()
        p.ParameterName = nombre
        p.Value = If(valor, CObj(String.Empty))
        cmd.Parameters.Add(p)
    End Sub
End Class
