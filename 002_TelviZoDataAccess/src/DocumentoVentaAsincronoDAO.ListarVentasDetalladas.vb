Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports TelviZo.Utils
Imports System.Data.SqlServerCe

Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Partial Public Class DocumentoVentaAsincronoDAO

#Region "Apoyo para Interface"

    ''' <summary>
    ''' Builds one complete sale for the transaction id. It reads the header first, then each child
    ''' table in turn, and attaches every result to the returned object. Each child query is
    ''' filtered by IDTRANSACCION on its own, so no child list depends on the header having been
    ''' found. When the id matches nothing, the result is a default-constructed document whose child
    ''' collections are all empty lists.
    ''' </summary>
    Public Function ListarVentasLocalesDetalladas(ByVal IdTransaccion As String) As DocumentoVentaAsincrono_BE
        Dim cmd As DbCommand
        Dim SQLString As String = ""
        Dim dbConexion As SqlDatabase
        ' A new SqlDatabase is built from the "ASINCRONO" connection string on each call. No
        ' transaction spans the queries, and together with NOLOCK this means the header and its
        ' child lists can reflect different moments if the sale is being changed while it is read.
        dbConexion = New SqlDatabase(General.Conexion("ASINCRONO"))
        ' The document is created before Try so there is always an object to return. Any property
        ' that no query sets keeps the value its constructor gives it.
        Dim ecabecera_documento As DocumentoVentaAsincrono_BE = New DocumentoVentaAsincrono_BE
        ' All thirteen queries share this one Try. An error in a late query, such as the contacts,
        ' discards everything already loaded for the header and the other lists.
        Try

            ' IDALMACEN does not live in CABECERA_DOCUMENTO. It is pulled from M_SUCURSALES
            ' through the header's idsucursal. If the branch has no row, the column comes back
            ' NULL and IdAlmacen becomes 0. If the branch has more than one row, SQL Server
            ' rejects the scalar subquery and the whole call fails. WITH (NOLOCK) reads
            ' uncommitted rows, so a sale still being written can be read half-finished.
            SQLString = "select a.*,(select IDALMACEN from M_SUCURSALES  WITH (NOLOCK)  where idsucursal=a.idsucursal ) as IDALMACEN from CABECERA_DOCUMENTO a WITH (NOLOCK) WHERE a.IDTRANSACCION=@IdTransaccion ORDER BY a.IDTRANSACCION ASC"
            ' GetSqlStringCommand builds a text command with no parameters. The id has to be added
            ' to it below before it runs.
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            ' CommandTimeout is in seconds. 100,000,000 s is about 1,157 days, so no query here
            ' ends on a timeout. The same value is set before every query below.
            cmd.CommandTimeout = 100000000
            ' The id is bound as a string parameter on every query, so any comparison with a
            ' non-string IDTRANSACCION column is converted by SQL Server, not by this code.
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            ' ExecuteReader runs the header query. The Using block disposes the reader when the
            ' block ends, even when a column read throws. The next query therefore starts only
            ' after this reader is finished, and the readers never overlap.
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                ' With no header rows, the loop is skipped. Every header property keeps its
                ' default, but the child queries below still run and can still fill their lists
                ' for the same id.
                If dr.HasRows Then
                    ' With equality on IDTRANSACCION, more than one header row means each later
                    ' row overwrites every property set from the earlier one. The values of the
                    ' last row read win.
                    Do While dr.Read()

                        ' Each IIf passes NULL columns through as the default on the left. For
                        ' example, a NULL IMPORTE_DESCUENTO yields 0.0 and a NULL CODIGO_DOCUMENTO
                        ' yields "". IIf evaluates both arms, which is harmless here because
                        ' reading a NULL column returns DBNull and does not throw. The result is
                        ' an Object converted late-bound to each property's type.
                        ecabecera_documento.Codigo_Documento = IIf(IsDBNull(dr.Item("CODIGO_DOCUMENTO")), "", dr.Item("CODIGO_DOCUMENTO"))
                        ' Numeric identifiers such as the series default to the integer 0. Text
                        ' codes such as CODIGO_DOCUMENTO default to "".
                        ecabecera_documento.Numero_Serie = IIf(IsDBNull(dr.Item("NUMERO_SERIE")), 0, dr.Item("NUMERO_SERIE"))
                        ' A NULL document number arrives as 0. A caller building a printed number
                        ' from series and number would see 0 rather than an error.
                        ecabecera_documento.Numero_Documento = IIf(IsDBNull(dr.Item("NUMERO_DOCUMENTO")), 0, dr.Item("NUMERO_DOCUMENTO"))
                        ' For date properties, Nothing becomes the type's default value, not a
                        ' null marker, unless the property is declared nullable.
                        ecabecera_documento.Fecha = IIf(IsDBNull(dr.Item("FECHA_DOCUMENTO")), Nothing, dr.Item("FECHA_DOCUMENTO"))
                        ' The currency code is kept as text. A NULL here becomes "" rather than
                        ' any default currency.
                        ecabecera_documento.Codigo_Moneda = IIf(IsDBNull(dr.Item("CODIGO_MONEDA")), "", dr.Item("CODIGO_MONEDA"))
                        ecabecera_documento.Tipo_Auxiliar = IIf(IsDBNull(dr.Item("TIPO_AUXILIAR")), "", dr.Item("TIPO_AUXILIAR"))
                        ' A NULL amount becomes the Double 0.0 and is then converted to the
                        ' property's type. For example, a NULL subtotal with a 118.00 total yields
                        ' Importe_SubTotal 0 next to Importe_Total 118.
                        ecabecera_documento.Importe_SubTotal = IIf(IsDBNull(dr.Item("IMPORTE_SUBTOTAL")), 0.0, dr.Item("IMPORTE_SUBTOTAL"))
                        ecabecera_documento.Importe_Descuento = IIf(IsDBNull(dr.Item("IMPORTE_DESCUENTO")), 0.0, dr.Item("IMPORTE_DESCUENTO"))
                        ' The tax rate defaults to 0.0 when NULL. The row is still loaded, with no
                        ' tax percentage, rather than being rejected.
                        ecabecera_documento.Porc_impuesto = IIf(IsDBNull(dr.Item("PORC_IMPUESTO")), 0.0, dr.Item("PORC_IMPUESTO"))
                        ' The tax amount is copied as stored. It is not recomputed here from
                        ' Porc_impuesto and the subtotal, so the two can disagree if the row does.
                        ecabecera_documento.Importe_igv = IIf(IsDBNull(dr.Item("IMPORTE_IGV")), 0.0, dr.Item("IMPORTE_IGV"))
                        ecabecera_documento.Importe_InAfecto = IIf(IsDBNull(dr.Item("IMPORTE_INAFECTO")), 0.0, dr.Item("IMPORTE_INAFECTO"))
                        ecabecera_documento.Importe_Total = IIf(IsDBNull(dr.Item("IMPORTE_TOTAL")), 0.0, dr.Item("IMPORTE_TOTAL"))
                        ' The amount paid on account is read as stored, defaulting to 0.0. It is
                        ' not derived from the payment movements loaded further down.
                        ecabecera_documento.Importe_ACuenta = IIf(IsDBNull(dr.Item("IMPORTE_ACUENTA")), 0.0, dr.Item("IMPORTE_ACUENTA"))
                        ' A NULL cancellation date becomes Nothing, which a non-nullable date
                        ' property turns into its minimum value.
                        ecabecera_documento.Fecha_Cancelacion = IIf(IsDBNull(dr.Item("FECHA_CANCELACION")), Nothing, dr.Item("FECHA_CANCELACION"))
                        ecabecera_documento.Codigo_Estado = IIf(IsDBNull(dr.Item("CODIGO_ESTADO")), "", dr.Item("CODIGO_ESTADO"))
                        ' A NULL exchange rate arrives as 0.0 rather than being marked as missing.
                        ecabecera_documento.Tipo_Cambio = IIf(IsDBNull(dr.Item("TIPO_CAMBIO")), 0.0, dr.Item("TIPO_CAMBIO"))
                        ' The reference document is text here, defaulting to "". The numeric link
                        ' to another sale is read separately into Idtransaccion_referencia.
                        ecabecera_documento.Documento_Ref = IIf(IsDBNull(dr.Item("DOCUMENTO_REFERENCIA")), "", dr.Item("DOCUMENTO_REFERENCIA"))
                        ecabecera_documento.Glosa = IIf(IsDBNull(dr.Item("GLOSA")), "", dr.Item("GLOSA"))
                        ecabecera_documento.Nombre = IIf(IsDBNull(dr.Item("NOMBRE")), "", dr.Item("NOMBRE"))
                        ' The accounting flag defaults to "" here, not "N". A NULL therefore reads
                        ' as neither set nor explicitly unset.
                        ecabecera_documento.Flag_contabilizado = IIf(IsDBNull(dr.Item("FLAG_CONTABILIZADO")), "", dr.Item("FLAG_CONTABILIZADO"))
                        ecabecera_documento.Usuario_Creacion = IIf(IsDBNull(dr.Item("USUARIO_CREACION")), "", dr.Item("USUARIO_CREACION"))
                        ecabecera_documento.Maquina_creacion = IIf(IsDBNull(dr.Item("MAQUINA_CREACION")), "", dr.Item("MAQUINA_CREACION"))
                        ' The audit creation and update dates follow the same rule as other dates:
                        ' NULL becomes Nothing and then the property type's default.
                        ecabecera_documento.Fecha_Creacion = IIf(IsDBNull(dr.Item("FECHA_CREACION")), Nothing, dr.Item("FECHA_CREACION"))
                        ecabecera_documento.Usuario_Actualiza = IIf(IsDBNull(dr.Item("USUARIO_ACTUALIZA")), "", dr.Item("USUARIO_ACTUALIZA"))
                        ecabecera_documento.Maquina_Actualiza = IIf(IsDBNull(dr.Item("MAQUINA_ACTUALIZA")), "", dr.Item("MAQUINA_ACTUALIZA"))
                        ecabecera_documento.Fecha_Actualiza = IIf(IsDBNull(dr.Item("FECHA_ACTUALIZA")), Nothing, dr.Item("FECHA_ACTUALIZA"))
                        ' The header's bank code and account are read as text with "" for NULL.
                        ' Payment rows carry their own bank fields separately.
                        ecabecera_documento.Codigo_Banco = IIf(IsDBNull(dr.Item("CODIGO_BANCO")), "", dr.Item("CODIGO_BANCO"))
                        ecabecera_documento.Cuenta_Banco = IIf(IsDBNull(dr.Item("CUENTA_BANCO")), "", dr.Item("CUENTA_BANCO"))
                        ecabecera_documento.Flag_Descuento = IIf(IsDBNull(dr.Item("FLAG_DESCUENTO")), "", dr.Item("FLAG_DESCUENTO"))
                        ecabecera_documento.flag_precio_imponible = IIf(IsDBNull(dr.Item("FLAG_PRECIO_IMPONIBLE")), "", dr.Item("FLAG_PRECIO_IMPONIBLE"))
                        ' The name lookup on the reader also finds a column whose stored case
                        ' differs, because the reader falls back to a case-insensitive match. The
                        ' mixed-case name here therefore still resolves.
                        ecabecera_documento.Porc_descuento = IIf(IsDBNull(dr.Item("Porc_descuento")), 0.0, dr.Item("Porc_descuento"))
                        ecabecera_documento.Flag_Imprime_Detallado = IIf(IsDBNull(dr.Item("FLAG_IMPRIME_DETALLADO")), "", dr.Item("FLAG_IMPRIME_DETALLADO"))
                        ' The point-of-sale document code is text with a "" default. It sits next
                        ' to the FLAG_POS flags read just below.
                        ecabecera_documento.Codigo_documento_pos = IIf(IsDBNull(dr.Item("CODIGO_DOCUMENTO_POS")), "", dr.Item("CODIGO_DOCUMENTO_POS"))
                        ' Flags default to "N" when NULL, while the other text columns above
                        ' default to "". Code that tests a flag for "S" treats a missing value as
                        ' not set.
                        ecabecera_documento.Flag_pos = IIf(IsDBNull(dr.Item("FLAG_POS")), "N", dr.Item("FLAG_POS"))
                        ecabecera_documento.Flag_pos_manual = IIf(IsDBNull(dr.Item("FLAG_POS_MANUAL")), "N", dr.Item("FLAG_POS_MANUAL"))
                        ecabecera_documento.Flag_Enviado = IIf(IsDBNull(dr.Item("FLAG_ENVIADO")), "N", dr.Item("FLAG_ENVIADO"))
                        ecabecera_documento.Flag_Impreso = IIf(IsDBNull(dr.Item("FLAG_IMPRESO")), "N", dr.Item("FLAG_IMPRESO"))
                        ecabecera_documento.Identidad = IIf(IsDBNull(dr.Item("IDENTIDAD")), "", dr.Item("IDENTIDAD"))
                        ecabecera_documento.Flag_Entregado = IIf(IsDBNull(dr.Item("FLAG_ENTREGADO")), "N", dr.Item("FLAG_ENTREGADO"))
                        ecabecera_documento.Flag_Venta_Personal = IIf(IsDBNull(dr.Item("FLAG_VENTA_PERSONAL")), "N", dr.Item("FLAG_VENTA_PERSONAL"))
                        ecabecera_documento.Flag_Migrado = IIf(IsDBNull(dr.Item("FLAG_MIGRADO")), "N", dr.Item("FLAG_MIGRADO"))
                        ' Flag_Imprime_Generico is filled from the column FLAG_GENERICO. The
                        ' property and column names differ.
                        ecabecera_documento.Flag_Imprime_Generico = IIf(IsDBNull(dr.Item("FLAG_GENERICO")), "N", dr.Item("FLAG_GENERICO"))
                        ' IDPERSONA is copied as stored. The customer record further down is found
                        ' through IDENTIDAD, so the two can point at different persons.
                        ecabecera_documento.Idpersona = IIf(IsDBNull(dr.Item("IDPERSONA")), 0, dr.Item("IDPERSONA"))
                        ecabecera_documento.IdAuditoria = IIf(IsDBNull(dr.Item("IDAUDITORIA")), 0, dr.Item("IDAUDITORIA"))
                        ecabecera_documento.idEmpresa = IIf(IsDBNull(dr.Item("IDEMPRESA")), 0, dr.Item("IDEMPRESA"))
                        ' The transaction id read back from the row matches the parameter for any
                        ' found header. It stays 0 only when no header row was read.
                        ecabecera_documento.Idtransaccion = IIf(IsDBNull(dr.Item("IDTRANSACCION")), 0, dr.Item("IDTRANSACCION"))
                        ' The origin and referenced transaction ids default to 0 when NULL, so 0
                        ' means no link.
                        ecabecera_documento.Idtransaccion_Origen = IIf(IsDBNull(dr.Item("IDTRANSACCION_ORIGEN")), 0, dr.Item("IDTRANSACCION_ORIGEN"))
                        ecabecera_documento.idvoucher = IIf(IsDBNull(dr.Item("IDVOUCHER")), 0, dr.Item("IDVOUCHER"))
                        ecabecera_documento.Idvendedor = IIf(IsDBNull(dr.Item("IDVENDEDOR")), 0, dr.Item("IDVENDEDOR"))
                        ecabecera_documento.Idtransaccion_referencia = IIf(IsDBNull(dr.Item("idtransaccion_referencia")), 0, dr.Item("idtransaccion_referencia"))
                        ' The gift code defaults to the integer 0. The gift card tables loaded
                        ' later are filtered by transaction, not by this code.
                        ecabecera_documento.Codigo_Gift = IIf(IsDBNull(dr.Item("codigo_gift")), 0, dr.Item("codigo_gift"))
                        ecabecera_documento.Flag_notacredito = IIf(IsDBNull(dr.Item("flag_notacredito")), "N", dr.Item("flag_notacredito"))
                        ' idsucursal is the same column the header query used to look up IDALMACEN
                        ' in M_SUCURSALES.
                        ecabecera_documento.idSucursal = IIf(IsDBNull(dr.Item("idsucursal")), 0, dr.Item("idsucursal"))
                        ' The detraction and guarantee-fund flags on the header default to "N".
                        ' Payment rows read their own copies of these flags independently.
                        ecabecera_documento.Flag_Detraccion = IIf(IsDBNull(dr.Item("FLAG_DETRACCION")), "N", dr.Item("FLAG_DETRACCION"))
                        ecabecera_documento.Flag_AutoDetraccion = IIf(IsDBNull(dr.Item("FLAG_AUTODETRACCION")), "N", dr.Item("FLAG_AUTODETRACCION"))
                        ecabecera_documento.Flag_Fondo_Garantia = IIf(IsDBNull(dr.Item("FLAG_FONDO_GARANTIA")), "N", dr.Item("FLAG_FONDO_GARANTIA"))
                        ecabecera_documento.Flag_Calculo_Manual = IIf(IsDBNull(dr.Item("FLAG_CALCULO_MANUAL")), "N", dr.Item("FLAG_CALCULO_MANUAL"))
                        ecabecera_documento.Flag_Venta_Finanzas = IIf(IsDBNull(dr.Item("FLAG_VENTA_FINANZAS")), "N", dr.Item("FLAG_VENTA_FINANZAS"))
                        ecabecera_documento.Flag_Referencia_Provision = IIf(IsDBNull(dr.Item("FLAG_REFERENCIA_PROVISION")), "N", dr.Item("FLAG_REFERENCIA_PROVISION"))
                        ecabecera_documento.Flag_Tipo_Fondo_Garantia = IIf(IsDBNull(dr.Item("FLAG_TIPO_FONDO_GARANTIA")), "N", dr.Item("FLAG_TIPO_FONDO_GARANTIA"))
                        ' A NULL sale type arrives as 0.
                        ecabecera_documento.idTipoVenta = IIf(IsDBNull(dr.Item("IDTIPOVENTA")), 0, dr.Item("IDTIPOVENTA"))
                        ' Flag_Servicios defaults to the integer 0, not to "N" like the other
                        ' flags, so its property type decides how a missing value is seen.
                        ecabecera_documento.Flag_Servicios = IIf(IsDBNull(dr.Item("FLAG_SERVICIOS")), 0, dr.Item("FLAG_SERVICIOS"))
                        ' The credit note type defaults to 0. It sits next to Flag_notacredito,
                        ' which defaults to "N".
                        ecabecera_documento.tipo_notacredito = IIf(IsDBNull(dr.Item("TIPO_NOTACREDITO")), 0, dr.Item("TIPO_NOTACREDITO"))
                        ecabecera_documento.idTipoVenta = IIf(IsDBNull(dr.Item("IDTIPOVENTA")), 0, dr.Item("IDTIPOVENTA"))
                        ' The electronic and tax-authority send flags default to "N". A NULL
                        ' therefore reads as not sent.
                        ecabecera_documento.Flag_Electronico = IIf(IsDBNull(dr.Item("FLAG_ELECTRONICO")), "N", dr.Item("FLAG_ELECTRONICO"))
                        ecabecera_documento.Flag_Enviado_Sunat = IIf(IsDBNull(dr.Item("FLAG_ENVIADO_SUNAT")), "N", dr.Item("FLAG_ENVIADO_SUNAT"))
                        ecabecera_documento.Flag_Enviado_Sunat_Anulado = IIf(IsDBNull(dr.Item("FLAG_ENVIADO_SUNAT_ANULADO")), "N", dr.Item("FLAG_ENVIADO_SUNAT_ANULADO"))
                        ecabecera_documento.Flag_Enviado_Sunat_Resumen = IIf(IsDBNull(dr.Item("FLAG_ENVIADO_SUNAT_RESUMEN")), "N", dr.Item("FLAG_ENVIADO_SUNAT_RESUMEN"))
                        ' This is the computed IDALMACEN column from the header query. It is not a
                        ' stored header field, so it reflects the branch row at read time.
                        ecabecera_documento.IdAlmacen = IIf(IsDBNull(dr.Item("IDALMACEN")), 0, dr.Item("IDALMACEN"))
                        ' idcanal defaults to 0 when NULL.
                        ecabecera_documento.idcanal = IIf(IsDBNull(dr.Item("IDCANAL")), 0, dr.Item("IDCANAL"))

                        ' The promotion and manual-reason ids default to 0. The tax-authority
                        ' reason text defaults to "".
                        ecabecera_documento.IDPROMOCION = IIf(IsDBNull(dr.Item("IDPROMOCION")), 0, dr.Item("IDPROMOCION"))
                        ecabecera_documento.IdMotivo_Manual = IIf(IsDBNull(dr.Item("IDMOTIVO_MANUAL")), 0, dr.Item("IDMOTIVO_MANUAL"))
                        ecabecera_documento.Motivo_Sunat = IIf(IsDBNull(dr.Item("MOTIVO_SUNAT")), "", dr.Item("MOTIVO_SUNAT"))
                        ' Importe_Redondeo is filled from the column IMPORTE_RESIDUO. The property
                        ' and column names differ.
                        ecabecera_documento.Importe_Redondeo = IIf(IsDBNull(dr.Item("IMPORTE_RESIDUO")), 0, dr.Item("IMPORTE_RESIDUO"))
                        ' The bag-tax amount defaults to the integer 0 rather than 0.0. Either
                        ' literal is converted to the property's type.
                        ecabecera_documento.IMPORTE_ICBPER = IIf(IsDBNull(dr.Item("IMPORTE_ICBPER")), 0, dr.Item("IMPORTE_ICBPER"))
                        ' This property is not read from the table. It is set to "S" whenever a
                        ' header row exists. It stays at its default only when no header row was
                        ' found.
                        ecabecera_documento.flag_ventaRapida = "S"

                    Loop
                End If
            End Using

            ' Payment movements of the document, ordered by MOVIMIENTO, come after the detail
            ' lines.
            Dim edocumento_vale As DocumentoVentaAsincrono_BE.DetalleDocumentoBE = New DocumentoVentaAsincrono_BE.DetalleDocumentoBE
            ' The list starts empty. If the query finds no lines, this empty list is what gets
            ' attached to the document.
            Dim edocumento_vales As List(Of DocumentoVentaAsincrono_BE.DetalleDocumentoBE) = New List(Of DocumentoVentaAsincrono_BE.DetalleDocumentoBE)

            ' The inner join keeps only lines whose CODIGO_PRODUCTO exists in PRODUCTOS. A line
            ' with an unknown product is left out of DetallesDocumento, with no error.
            ' CODIGO_TRIBUTARIO is the literal 'NIU' for every line, so codigo_unimed_sunat never
            ' takes its "" default. SECUENCIA ordering fixes the line order the receiver sees.
            SQLString = "select a.*, b.PRODUCTO,'NIU' as CODIGO_TRIBUTARIO from DETALLE_DOCUMENTO a with(nolock) inner join PRODUCTOS b  with(nolock) on b.CODIGO_PRODUCTO=a.CODIGO_PRODUCTO WHERE IDTRANSACCION=@IdTransaccion ORDER BY SECUENCIA ASC"
            ' The detail query runs on a new command. The previous command and its parameter are
            ' not reused.
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            ' The parameter has to be added again on each new command. A command that runs without
            ' @IdTransaccion fails, and the Catch turns that failure into the generic exception.
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            ' Rows come back already ordered by SECUENCIA, so the list order matches the line
            ' sequence with no sorting here.
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A new object per row is required. Reusing the instance created above
                        ' would add the same reference to the list over and over, so every entry
                        ' would end up holding the last row's values. The same pattern repeats in
                        ' every loop below.
                        edocumento_vale = New DocumentoVentaAsincrono_BE.DetalleDocumentoBE

                        ' The column is looked up as "Secuencia". The case-insensitive fallback
                        ' matches a SECUENCIA column.
                        edocumento_vale.Secuencia = IIf(IsDBNull(dr.Item("Secuencia")), 0, dr.Item("Secuencia"))
                        ' Only a.* and b.PRODUCTO are selected, so CODIGO_PRODUCTO appears once in
                        ' the row and the lookup by name is unambiguous, even though both tables
                        ' hold that column.
                        edocumento_vale.Codigo_Producto = IIf(IsDBNull(dr.Item("CODIGO_PRODUCTO")), "", dr.Item("CODIGO_PRODUCTO"))
                        ' PRODUCTO comes from the joined PRODUCTOS row. Because of the inner join,
                        ' a row read here always has a matching product, although its PRODUCTO
                        ' value can still be NULL and become "".
                        edocumento_vale.Producto = IIf(IsDBNull(dr.Item("PRODUCTO")), "", dr.Item("PRODUCTO"))
                        ' This is always the constant from the query.
                        edocumento_vale.codigo_unimed_sunat = IIf(IsDBNull(dr.Item("CODIGO_TRIBUTARIO")), "", dr.Item("CODIGO_TRIBUTARIO"))

                        ' A NULL CANTIDAD or PRECIO_UNITARIO becomes 0, so a line can arrive with
                        ' zero quantity or price rather than being left out.
                        edocumento_vale.Cantidad = IIf(IsDBNull(dr.Item("CANTIDAD")), 0, dr.Item("CANTIDAD"))
                        ' The unit price is copied as stored. It is not recomputed from
                        ' Importe_Total and Cantidad.
                        edocumento_vale.Precio_Unitario = IIf(IsDBNull(dr.Item("PRECIO_UNITARIO")), 0, dr.Item("PRECIO_UNITARIO"))

                        ' The detail column PORC_DESCUENTO fills Porcentaje_Descuento. The
                        ' header's percentage was read from Porc_descuento into Porc_descuento.
                        edocumento_vale.Porcentaje_Descuento = IIf(IsDBNull(dr.Item("PORC_DESCUENTO")), 0, dr.Item("PORC_DESCUENTO"))
                        ' Line subtotal, tax and total are taken as stored. Their sum across lines
                        ' is not checked against the header amounts.
                        edocumento_vale.Importe_SubTotal = IIf(IsDBNull(dr.Item("IMPORTE_SUBTOTAL")), 0, dr.Item("IMPORTE_SUBTOTAL"))
                        edocumento_vale.Importe_Impuesto = IIf(IsDBNull(dr.Item("IMPORTE_IMPUESTO")), 0, dr.Item("IMPORTE_IMPUESTO"))
                        edocumento_vale.Importe_Total = IIf(IsDBNull(dr.Item("IMPORTE_TOTAL")), 0, dr.Item("IMPORTE_TOTAL"))
                        ' Line flags default to "N" when NULL, except flag_inafecto two lines
                        ' below, which defaults to "".
                        edocumento_vale.Flag_Titulo = IIf(IsDBNull(dr.Item("FLAG_TITULO")), "N", dr.Item("FLAG_TITULO"))
                        edocumento_vale.Flag_Muestra = IIf(IsDBNull(dr.Item("FLAG_MUESTRA")), "N", dr.Item("FLAG_MUESTRA"))
                        ' Gift quantity defaults to 0. It is kept apart from Cantidad, and the two
                        ' are never combined here.
                        edocumento_vale.Cantidad_Regalo = IIf(IsDBNull(dr.Item("CANTIDAD_REGALO")), 0, dr.Item("CANTIDAD_REGALO"))
                        ' flag_inafecto defaults to "" rather than "N", so a NULL value is not the
                        ' same as an explicit "N".
                        edocumento_vale.flag_inafecto = IIf(IsDBNull(dr.Item("FLAG_INAFECTO")), "", dr.Item("FLAG_INAFECTO"))
                        ' The "real" price and discount columns are kept alongside the regular
                        ' ones. No value is derived from the other here.
                        edocumento_vale.Precio_Unitario_Real = IIf(IsDBNull(dr.Item("precio_unitario_real")), 0, dr.Item("precio_unitario_real"))
                        edocumento_vale.Porc_Descuento_Real = IIf(IsDBNull(dr.Item("porc_descuento_real")), 0, dr.Item("porc_descuento_real"))
                        edocumento_vale.Glosa_Descuento = IIf(IsDBNull(dr.Item("glosa_descuento")), "", dr.Item("glosa_descuento"))
                        edocumento_vale.Flag_Mano_Obra = IIf(IsDBNull(dr.Item("FLAG_MANO_OBRA")), "N", dr.Item("FLAG_MANO_OBRA"))
                        edocumento_vale.flag_dscto_preferencial = IIf(IsDBNull(dr.Item("flag_dscto_preferencial")), "N", dr.Item("flag_dscto_preferencial"))
                        edocumento_vale.Flag_Documento_Digitado = IIf(IsDBNull(dr.Item("FLAG_DOCUMENTO_DIGITADO")), "N", dr.Item("FLAG_DOCUMENTO_DIGITADO"))
                        ' idliquidacion defaults to 0 when NULL.
                        edocumento_vale.idliquidacion = IIf(IsDBNull(dr.Item("idliquidacion")), 0, dr.Item("idliquidacion"))
                        ' porc_descuento1 and porc_descuento2 fill Porcentaje_Descuento1 and 2.
                        ' These are separate from Porcentaje_Descuento above.
                        edocumento_vale.Porcentaje_Descuento1 = IIf(IsDBNull(dr.Item("porc_descuento1")), 0, dr.Item("porc_descuento1"))
                        edocumento_vale.Porcentaje_Descuento2 = IIf(IsDBNull(dr.Item("porc_descuento2")), 0, dr.Item("porc_descuento2"))
                        ' The column idmotor1 is stored in IdMotor.
                        edocumento_vale.IdMotor = IIf(IsDBNull(dr.Item("idmotor1")), 0, dr.Item("idmotor1"))
                        ' idmotor2 goes into IdMotor2 under its own name, while idmotor1 feeds
                        ' IdMotor.
                        edocumento_vale.IdMotor2 = IIf(IsDBNull(dr.Item("idmotor2")), 0, dr.Item("idmotor2"))
                        ' The line bag-tax amount defaults to 0, as on the header.
                        edocumento_vale.IMPORTE_ICBPER = IIf(IsDBNull(dr.Item("IMPORTE_ICBPER")), 0, dr.Item("IMPORTE_ICBPER"))
                        ' Each line is added only after all of its fields are set. An exception in
                        ' the middle of a row leaves that row out of the list, but the whole load
                        ' fails anyway.
                        edocumento_vales.Add(edocumento_vale)
                    Loop
                End If
            End Using
            ' Each child collection is assigned even when no rows were read. Every list property
            ' is therefore a non-null list, empty on no rows, never Nothing.
            ecabecera_documento.DetallesDocumento = edocumento_vales

            ' This first instance is never added. Each loop pass replaces it before filling.
            Dim emovimiento_documento As DocumentoVentaAsincrono_BE.MovimientoDocumentoBE = New DocumentoVentaAsincrono_BE.MovimientoDocumentoBE
            ' An empty list here becomes MovimientosDocumento when the sale has no payment rows.
            Dim emovimiento_documentos As List(Of DocumentoVentaAsincrono_BE.MovimientoDocumentoBE) = New List(Of DocumentoVentaAsincrono_BE.MovimientoDocumentoBE)

            ' MOVIMIENTO orders the payments. Its value is also kept per row as
            ' Secuencia_Movimiento.
            SQLString = "select * from MOVIMIENTO_DOCUMENTO WITH (NOLOCK) WHERE IDTRANSACCION=@IdTransaccion ORDER BY MOVIMIENTO ASC"
            ' A new command again, with the same timeout and parameter steps as the queries before
            ' it.
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A fresh payment object per row, for the reason given in the detail loop.
                        emovimiento_documento = New DocumentoVentaAsincrono_BE.MovimientoDocumentoBE

                        ' The column Movimiento is stored in Secuencia_Movimiento. The column
                        ' importe is stored in Importe_Total.
                        emovimiento_documento.Secuencia_Movimiento = IIf(IsDBNull(dr.Item("Movimiento")), 0, dr.Item("Movimiento"))
                        ' The payment date follows the usual rule: NULL becomes Nothing and then
                        ' the property type's default.
                        emovimiento_documento.Fecha = IIf(IsDBNull(dr.Item("Fecha")), Nothing, dr.Item("Fecha"))
                        emovimiento_documento.Importe_Total = IIf(IsDBNull(dr.Item("importe")), 0, dr.Item("importe"))
                        ' importe_mn and importe_me are copied as stored. Neither is derived here
                        ' from importe and Tipo_Cambio.
                        emovimiento_documento.importe_mn = IIf(IsDBNull(dr.Item("importe_mn")), 0, dr.Item("importe_mn"))
                        emovimiento_documento.importe_me = IIf(IsDBNull(dr.Item("importe_me")), 0, dr.Item("importe_me"))
                        emovimiento_documento.Tipo_Cambio = IIf(IsDBNull(dr.Item("Tipo_Cambio")), 0, dr.Item("Tipo_Cambio"))
                        ' The payment's bank code, account and currency default to "" when NULL.
                        emovimiento_documento.Codigo_banco = IIf(IsDBNull(dr.Item("codigo_banco")), "", dr.Item("codigo_banco"))
                        emovimiento_documento.Cuenta_banco = IIf(IsDBNull(dr.Item("cuenta_banco")), "", dr.Item("cuenta_banco"))
                        emovimiento_documento.Codigo_Moneda = IIf(IsDBNull(dr.Item("codigo_moneda")), "", dr.Item("codigo_moneda"))
                        ' The payment method code is kept as text, with "" when NULL.
                        emovimiento_documento.Codigo_Forma_PagoVenta = IIf(IsDBNull(dr.Item("codigo_forma_pagoventa")), "", dr.Item("codigo_forma_pagoventa"))
                        ' Payment flags default to "N". This matches the header flags, not the
                        ' bank movement flags further down, which default to "".
                        emovimiento_documento.Flag_Cancelacion_Auto = IIf(IsDBNull(dr.Item("FLAG_CANCELACION_AUTO")), "N", dr.Item("FLAG_CANCELACION_AUTO"))
                        emovimiento_documento.FLAG_POS = IIf(IsDBNull(dr.Item("FLAG_POS")), "N", dr.Item("FLAG_POS"))
                        emovimiento_documento.FLAG_MIGRADO = IIf(IsDBNull(dr.Item("FLAG_MIGRADO")), "N", dr.Item("FLAG_MIGRADO"))
                        ' The cash movement reference defaults to 0 when NULL.
                        emovimiento_documento.Codigo_Movimiento_Caja_Ref = IIf(IsDBNull(dr.Item("codigo_movimiento_caja_ref")), 0, dr.Item("codigo_movimiento_caja_ref"))
                        ' The credit-note fields on a payment describe a credit note applied as
                        ' payment. NC_Saldo, NC_Documento, NC_Fecha and NC_Origen each take their
                        ' own default.
                        emovimiento_documento.Flag_NC_Otro_Pos = IIf(IsDBNull(dr.Item("flag_nc_otro_pos")), "N", dr.Item("flag_nc_otro_pos"))
                        emovimiento_documento.NC_Saldo = IIf(IsDBNull(dr.Item("nc_saldo")), 0, dr.Item("nc_saldo"))
                        emovimiento_documento.NC_Documento = IIf(IsDBNull(dr.Item("nc_documento")), "", dr.Item("nc_documento"))
                        ' NC_Fecha follows the same date default rule as Fecha.
                        emovimiento_documento.NC_Fecha = IIf(IsDBNull(dr.Item("nc_fecha")), Nothing, dr.Item("nc_fecha"))
                        emovimiento_documento.NC_Origen = IIf(IsDBNull(dr.Item("nc_origen")), "", dr.Item("nc_origen"))
                        emovimiento_documento.FLAG_DETRACCION = IIf(IsDBNull(dr.Item("FLAG_DETRACCION")), "N", dr.Item("FLAG_DETRACCION"))
                        emovimiento_documento.FLAG_FONDO_GARANTIA = IIf(IsDBNull(dr.Item("FLAG_FONDO_GARANTIA")), "N", dr.Item("FLAG_FONDO_GARANTIA"))
                        emovimiento_documento.FLAG_AUTODETRACCION = IIf(IsDBNull(dr.Item("FLAG_AUTODETRACCION")), "N", dr.Item("FLAG_AUTODETRACCION"))
                        ' Gift card fields on a payment row are kept as read. The gift card tables
                        ' themselves are loaded separately below.
                        emovimiento_documento.Gift_Card = IIf(IsDBNull(dr.Item("gift_card")), "", dr.Item("gift_card"))
                        ' Gift_Saldo defaults to 0 and Gift_Fecha to Nothing. Note that Gift_Card
                        ' just above is text with "" as its default.
                        emovimiento_documento.Gift_Saldo = IIf(IsDBNull(dr.Item("gift_saldo")), 0, dr.Item("gift_saldo"))
                        emovimiento_documento.Gift_Fecha = IIf(IsDBNull(dr.Item("gift_fecha")), Nothing, dr.Item("gift_fecha"))
                        ' A NULL Codigo_AP becomes Nothing, which for a value-type property is
                        ' that type's default.
                        emovimiento_documento.Codigo_AP = IIf(IsDBNull(dr.Item("Codigo_AP")), Nothing, dr.Item("Codigo_AP"))

                        ' The payment is appended in the MOVIMIENTO order returned by the query.
                        emovimiento_documentos.Add(emovimiento_documento)
                    Loop
                End If
            End Using
            ' Attached even when empty, as with the detail lines.
            ecabecera_documento.MovimientosDocumento = emovimiento_documentos


            ' Replaced on every row before being filled, so this initial instance is never added.
            Dim emovimiento_cuenta_banco As DocumentoVentaAsincrono_BE.MovimientoCuentaBancoBE = New DocumentoVentaAsincrono_BE.MovimientoCuentaBancoBE
            Dim emovimiento_cuenta_bancos As List(Of DocumentoVentaAsincrono_BE.MovimientoCuentaBancoBE) = New List(Of DocumentoVentaAsincrono_BE.MovimientoCuentaBancoBE)

            ' Bank account movements of the transaction are read in MOVIMIENTO order.
            SQLString = "select * from MOVIMIENTO_CUENTA_BANCO WITH (NOLOCK) WHERE IDTRANSACCION=@IdTransaccion ORDER BY MOVIMIENTO ASC"
            ' Bank movement rows are matched only on IDTRANSACCION, not on the payment rows' bank
            ' and account columns.
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A fresh bank movement object per row keeps the list entries distinct.
                        emovimiento_cuenta_banco = New DocumentoVentaAsincrono_BE.MovimientoCuentaBancoBE
                        ' Bank and account default to "". These two, with Movimiento, are the
                        ' columns that also appear on the detail rows read next.
                        emovimiento_cuenta_banco.Codigo_Banco = IIf(IsDBNull(dr.Item("codigo_banco")), "", dr.Item("codigo_banco"))
                        emovimiento_cuenta_banco.Cuenta_Banco = IIf(IsDBNull(dr.Item("cuenta_banco")), "", dr.Item("cuenta_banco"))
                        ' movimiento defaults to "" here, while on payment rows the same kind of
                        ' column defaults to 0.
                        emovimiento_cuenta_banco.Movimiento = IIf(IsDBNull(dr.Item("movimiento")), "", dr.Item("movimiento"))
                        ' fecha becomes Nothing when NULL, as do fecha_creacion and
                        ' fecha_documento_caja below.
                        emovimiento_cuenta_banco.Fecha = IIf(IsDBNull(dr.Item("fecha")), Nothing, dr.Item("fecha"))
                        emovimiento_cuenta_banco.Codigo_Moneda = IIf(IsDBNull(dr.Item("codigo_moneda")), "", dr.Item("codigo_moneda"))
                        ' The income/expense indicator defaults to "". A NULL therefore reads as
                        ' neither direction.
                        emovimiento_cuenta_banco.Ingreso_Egreso = IIf(IsDBNull(dr.Item("ingreso_egreso")), "", dr.Item("ingreso_egreso"))
                        emovimiento_cuenta_banco.Descripcion = IIf(IsDBNull(dr.Item("descripcion")), "", dr.Item("descripcion"))
                        ' The exchange rate and amount default to 0.
                        emovimiento_cuenta_banco.Tipo_Cambio = IIf(IsDBNull(dr.Item("tipo_cambio")), 0, dr.Item("tipo_cambio"))
                        emovimiento_cuenta_banco.Importe = IIf(IsDBNull(dr.Item("importe")), 0, dr.Item("importe"))
                        ' The concept, document code and document text default to "" when NULL.
                        emovimiento_cuenta_banco.Codigo_Concepto_Movimiento = IIf(IsDBNull(dr.Item("codigo_concepto_movimiento")), "", dr.Item("codigo_concepto_movimiento"))
                        emovimiento_cuenta_banco.Codigo_Documento = IIf(IsDBNull(dr.Item("codigo_documento")), "", dr.Item("codigo_documento"))
                        emovimiento_cuenta_banco.Documento = IIf(IsDBNull(dr.Item("documento")), "", dr.Item("documento"))
                        ' The reconciled, accounted and automatic flags default to "" here, not
                        ' "N".
                        emovimiento_cuenta_banco.Flag_Conciliado = IIf(IsDBNull(dr.Item("flag_conciliado")), "", dr.Item("flag_conciliado"))
                        emovimiento_cuenta_banco.Flag_Contabilizado = IIf(IsDBNull(dr.Item("flag_contabilizado")), "", dr.Item("flag_contabilizado"))
                        emovimiento_cuenta_banco.Automatico = IIf(IsDBNull(dr.Item("automatico")), "", dr.Item("automatico"))
                        emovimiento_cuenta_banco.fecha_creacion = IIf(IsDBNull(dr.Item("fecha_creacion")), Nothing, dr.Item("fecha_creacion"))
                        ' The creating user and machine are copied as text.
                        emovimiento_cuenta_banco.usuario_creacion = IIf(IsDBNull(dr.Item("usuario_creacion")), "", dr.Item("usuario_creacion"))
                        emovimiento_cuenta_banco.maquina_creacion = IIf(IsDBNull(dr.Item("maquina_creacion")), "", dr.Item("maquina_creacion"))
                        ' responsable defaults to "".
                        emovimiento_cuenta_banco.Responsable = IIf(IsDBNull(dr.Item("responsable")), "", dr.Item("responsable"))
                        emovimiento_cuenta_banco.Fecha_Documento_Caja = IIf(IsDBNull(dr.Item("fecha_documento_caja")), Nothing, dr.Item("fecha_documento_caja"))
                        emovimiento_cuenta_banco.Flag_Inicial = IIf(IsDBNull(dr.Item("flag_inicial")), "", dr.Item("flag_inicial"))
                        ' idpersona and tipo_persona default to 0. Nothing here checks them
                        ' against the header's person.
                        emovimiento_cuenta_banco.IdPersona = IIf(IsDBNull(dr.Item("idpersona")), 0, dr.Item("idpersona"))
                        emovimiento_cuenta_banco.Tipo_Persona = IIf(IsDBNull(dr.Item("tipo_persona")), 0, dr.Item("tipo_persona"))
                        ' idempresa and idvoucher default to 0.
                        emovimiento_cuenta_banco.idempresa = IIf(IsDBNull(dr.Item("idempresa")), 0, dr.Item("idempresa"))
                        emovimiento_cuenta_banco.IdVoucher = IIf(IsDBNull(dr.Item("idvoucher")), 0, dr.Item("idvoucher"))
                        ' The row is added in MOVIMIENTO order.
                        emovimiento_cuenta_bancos.Add(emovimiento_cuenta_banco)
                    Loop
                End If
            End Using
            ' Attached whether or not any bank movement was found.
            ecabecera_documento.MovimientoCuentaBanco = emovimiento_cuenta_bancos

            ' The initial detail instance is replaced on each row.
            Dim emovimiento_cuenta_banco_detalle As DocumentoVentaAsincrono_BE.MovimientoCuentaBancoDetalleBE = New DocumentoVentaAsincrono_BE.MovimientoCuentaBancoDetalleBE
            Dim emovimiento_cuenta_bancos_detalle As List(Of DocumentoVentaAsincrono_BE.MovimientoCuentaBancoDetalleBE) = New List(Of DocumentoVentaAsincrono_BE.MovimientoCuentaBancoDetalleBE)

            ' Detail rows of the bank movements are read in MOVIMIENTO order. Rows with equal
            ' MOVIMIENTO come back in no fixed order, because secuencia is not part of the ORDER
            ' BY.
            SQLString = "select * from MOVIMIENTO_CUENTA_BANCO_DETALLE WITH (NOLOCK) WHERE IDTRANSACCION=@IdTransaccion ORDER BY MOVIMIENTO ASC"
            ' Detail rows are fetched independently of the bank movement rows above. Nothing here
            ' nests them under their parent movements.
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A new detail object per row.
                        emovimiento_cuenta_banco_detalle = New DocumentoVentaAsincrono_BE.MovimientoCuentaBancoDetalleBE
                        emovimiento_cuenta_banco_detalle.Codigo_Banco = IIf(IsDBNull(dr.Item("codigo_banco")), "", dr.Item("codigo_banco"))
                        emovimiento_cuenta_banco_detalle.Cuenta_Banco = IIf(IsDBNull(dr.Item("cuenta_banco")), "", dr.Item("cuenta_banco"))
                        ' Movimiento defaults to "" here too, matching the parent rows. Rows can
                        ' be paired with their movement by bank, account and this value.
                        emovimiento_cuenta_banco_detalle.Movimiento = IIf(IsDBNull(dr.Item("movimiento")), "", dr.Item("movimiento"))
                        ' secuencia defaults to 0.
                        emovimiento_cuenta_banco_detalle.Secuencia = IIf(IsDBNull(dr.Item("secuencia")), 0, dr.Item("secuencia"))
                        ' The column is looked up as "Cuenta". A NULL becomes 0, so Cuenta is
                        ' numeric here while Cuenta_Banco is text.
                        emovimiento_cuenta_banco_detalle.Cuenta = IIf(IsDBNull(dr.Item("Cuenta")), 0, dr.Item("Cuenta"))
                        emovimiento_cuenta_banco_detalle.Codigo_Moneda = IIf(IsDBNull(dr.Item("codigo_moneda")), "", dr.Item("codigo_moneda"))
                        ' The amount and its local and foreign currency versions are all copied as
                        ' stored. Each defaults to 0.
                        emovimiento_cuenta_banco_detalle.Importe = IIf(IsDBNull(dr.Item("importe")), 0, dr.Item("importe"))
                        emovimiento_cuenta_banco_detalle.Importe_Soles = IIf(IsDBNull(dr.Item("importe_soles")), 0, dr.Item("importe_soles"))
                        emovimiento_cuenta_banco_detalle.Importe_Dolares = IIf(IsDBNull(dr.Item("importe_dolares")), 0, dr.Item("importe_dolares"))
                        ' DH defaults to "" when NULL.
                        emovimiento_cuenta_banco_detalle.DH = IIf(IsDBNull(dr.Item("DH")), "", dr.Item("DH"))
                        emovimiento_cuenta_banco_detalle.Glosa = IIf(IsDBNull(dr.Item("glosa")), "", dr.Item("glosa"))
                        ' The accounting analytic code and document code default to "".
                        emovimiento_cuenta_banco_detalle.Analitico_Contable = IIf(IsDBNull(dr.Item("Analitico_Contable")), "", dr.Item("Analitico_Contable"))
                        emovimiento_cuenta_banco_detalle.Codigo_Documento = IIf(IsDBNull(dr.Item("codigo_documento")), "", dr.Item("codigo_documento"))
                        ' The issue and due dates each become Nothing when NULL.
                        emovimiento_cuenta_banco_detalle.Fecha_Emision = IIf(IsDBNull(dr.Item("Fecha_Emision")), Nothing, dr.Item("Fecha_Emision"))
                        emovimiento_cuenta_banco_detalle.Fecha_Vence = IIf(IsDBNull(dr.Item("Fecha_Vence")), Nothing, dr.Item("Fecha_Vence"))
                        ' idpersona and tipo_persona default to 0.
                        emovimiento_cuenta_banco_detalle.IdPersona = IIf(IsDBNull(dr.Item("idpersona")), 0, dr.Item("idpersona"))
                        emovimiento_cuenta_banco_detalle.Tipo_Persona = IIf(IsDBNull(dr.Item("tipo_persona")), 0, dr.Item("tipo_persona"))
                        ' Codigo_Concepto defaults to "".
                        emovimiento_cuenta_banco_detalle.Codigo_Concepto = IIf(IsDBNull(dr.Item("Codigo_Concepto")), "", dr.Item("Codigo_Concepto"))
                        emovimiento_cuenta_banco_detalle.IdEmpresa = IIf(IsDBNull(dr.Item("idempresa")), 0, dr.Item("idempresa"))
                        ' The detail row is appended in MOVIMIENTO order.
                        emovimiento_cuenta_bancos_detalle.Add(emovimiento_cuenta_banco_detalle)
                    Loop
                End If
            End Using
            ' Attached even when empty.
            ecabecera_documento.MovimientoCuentaBancoDetalle = emovimiento_cuenta_bancos_detalle

            ' The first discount instance is never added.
            Dim ecabecera_documento_detalle_descuento As DocumentoVentaAsincrono_BE.CabeceraDocumentoDetalleDescuentoBE = New DocumentoVentaAsincrono_BE.CabeceraDocumentoDetalleDescuentoBE
            Dim ecabecera_documento_detalles_descuento As List(Of DocumentoVentaAsincrono_BE.CabeceraDocumentoDetalleDescuentoBE) = New List(Of DocumentoVentaAsincrono_BE.CabeceraDocumentoDetalleDescuentoBE)

            ' Per-product discount rows are read in SECUENCIA order.
            SQLString = "select * from CABECERA_DOCUMENTO_DETALLE_DESCUENTO WITH (NOLOCK) WHERE IDTRANSACCION=@IdTransaccion ORDER BY SECUENCIA ASC"
            ' A new command for the discount query, with its own parameter.
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A new discount object per row.
                        ecabecera_documento_detalle_descuento = New DocumentoVentaAsincrono_BE.CabeceraDocumentoDetalleDescuentoBE
                        ' Discount rows carry only a product code. Nothing here links them to a
                        ' particular DetallesDocumento line, and a product appearing on two lines
                        ' cannot be told apart here.
                        ecabecera_documento_detalle_descuento.codigo_producto = IIf(IsDBNull(dr.Item("codigo_producto")), "", dr.Item("codigo_producto"))
                        ecabecera_documento_detalle_descuento.importe_descuento = IIf(IsDBNull(dr.Item("importe_descuento")), 0, dr.Item("importe_descuento"))
                        ' idmotor here fills idmotor. The detail lines read idmotor1 into IdMotor.
                        ecabecera_documento_detalle_descuento.idmotor = IIf(IsDBNull(dr.Item("idmotor")), 0, dr.Item("idmotor"))
                        ' The discounted quantity defaults to 0.
                        ecabecera_documento_detalle_descuento.cantidad = IIf(IsDBNull(dr.Item("cantidad")), 0, dr.Item("cantidad"))
                        ' idcampania defaults to 0 when NULL.
                        ecabecera_documento_detalle_descuento.idcampania = IIf(IsDBNull(dr.Item("idcampania")), 0, dr.Item("idcampania"))
                        ecabecera_documento_detalle_descuento.idmotor2 = IIf(IsDBNull(dr.Item("idmotor2")), 0, dr.Item("idmotor2"))
                        ' PROCENTAJE1 and PROCENTAJE2 are the column names as they exist, and the
                        ' property names match them.
                        ecabecera_documento_detalle_descuento.PROCENTAJE1 = IIf(IsDBNull(dr.Item("PROCENTAJE1")), 0, dr.Item("PROCENTAJE1"))
                        ecabecera_documento_detalle_descuento.PROCENTAJE2 = IIf(IsDBNull(dr.Item("PROCENTAJE2")), 0, dr.Item("PROCENTAJE2"))
                        ' The upper-case column names fill the lower-case properties
                        ' importe_descuento1 and importe_descuento2.
                        ecabecera_documento_detalle_descuento.importe_descuento1 = IIf(IsDBNull(dr.Item("IMPORTE_DESCUENTO1")), 0, dr.Item("IMPORTE_DESCUENTO1"))
                        ecabecera_documento_detalle_descuento.importe_descuento2 = IIf(IsDBNull(dr.Item("IMPORTE_DESCUENTO2")), 0, dr.Item("IMPORTE_DESCUENTO2"))

                        ' Rows are added in SECUENCIA order.
                        ecabecera_documento_detalles_descuento.Add(ecabecera_documento_detalle_descuento)
                    Loop
                End If
            End Using
            ' Attached even when empty.
            ecabecera_documento.CabeceraDocumentoDetalleDescuento = ecabecera_documento_detalles_descuento

            ' Replaced on every row before use.
            Dim ecabecera_documento_gift_card As DocumentoVentaAsincrono_BE.CabeceraGiftCardBE = New DocumentoVentaAsincrono_BE.CabeceraGiftCardBE
            Dim ecabecera_documento_gift_cards As List(Of DocumentoVentaAsincrono_BE.CabeceraGiftCardBE) = New List(Of DocumentoVentaAsincrono_BE.CabeceraGiftCardBE)

            ' No ORDER BY here, so the gift card list comes back in whatever order the server
            ' returns. The same holds for DETALLE_GIFT_CARD, GIFT_POS, CABECERA_KARDEX,
            ' DETALLE_KARDEX and both voucher tables.
            SQLString = "select * from CABECERA_GIFT_CARD WITH (NOLOCK) WHERE IDTRANSACCION=@IdTransaccion "
            ' A new command for the gift card headers.
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A new gift card header object per row.
                        ecabecera_documento_gift_card = New DocumentoVentaAsincrono_BE.CabeceraGiftCardBE
                        ' codigo_empresa is text with "", while IdEmpresa below is numeric with 0.
                        ' Both are kept.
                        ecabecera_documento_gift_card.codigo_empresa = IIf(IsDBNull(dr.Item("codigo_empresa")), "", dr.Item("codigo_empresa"))
                        ' Gift_Card defaults to 0 here, while the payment rows read gift_card with
                        ' a "" default.
                        ecabecera_documento_gift_card.Gift_Card = IIf(IsDBNull(dr.Item("Gift_Card")), 0, dr.Item("Gift_Card"))
                        ' Ingresos, Egresos and Movimientos are copied as stored. No balance is
                        ' computed from them here.
                        ecabecera_documento_gift_card.Ingresos = IIf(IsDBNull(dr.Item("Ingresos")), 0, dr.Item("Ingresos"))
                        ecabecera_documento_gift_card.Egresos = IIf(IsDBNull(dr.Item("Egresos")), 0, dr.Item("Egresos"))
                        ecabecera_documento_gift_card.Movimientos = IIf(IsDBNull(dr.Item("Movimientos")), 0, dr.Item("Movimientos"))
                        ' Fecha_Creacion becomes Nothing when NULL.
                        ecabecera_documento_gift_card.Fecha_Creacion = IIf(IsDBNull(dr.Item("Fecha_Creacion")), Nothing, dr.Item("Fecha_Creacion"))
                        ' The gift card status defaults to the integer 0, while the header's
                        ' Codigo_Estado defaults to "".
                        ecabecera_documento_gift_card.Codigo_Estado = IIf(IsDBNull(dr.Item("Codigo_Estado")), 0, dr.Item("Codigo_Estado"))
                        ecabecera_documento_gift_card.IdEmpresa = IIf(IsDBNull(dr.Item("IdEmpresa")), 0, dr.Item("IdEmpresa"))

                        ' Rows are added in the order the server returns them.
                        ecabecera_documento_gift_cards.Add(ecabecera_documento_gift_card)
                    Loop
                End If
            End Using
            ' Attached even when empty.
            ecabecera_documento.CabeceraGiftCard = ecabecera_documento_gift_cards

            ' Replaced on every row.
            Dim edetalle_documento_gift_card As DocumentoVentaAsincrono_BE.DetalleGiftCardBE = New DocumentoVentaAsincrono_BE.DetalleGiftCardBE
            Dim edetalle_documento_gift_cards As List(Of DocumentoVentaAsincrono_BE.DetalleGiftCardBE) = New List(Of DocumentoVentaAsincrono_BE.DetalleGiftCardBE)

            ' Gift card movement rows are filtered only by IDTRANSACCION, not by the gift cards
            ' just read.
            SQLString = "select * from DETALLE_GIFT_CARD WITH (NOLOCK) WHERE IDTRANSACCION=@IdTransaccion "
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A new gift card detail object per row.
                        edetalle_documento_gift_card = New DocumentoVentaAsincrono_BE.DetalleGiftCardBE
                        edetalle_documento_gift_card.codigo_empresa = IIf(IsDBNull(dr.Item("codigo_empresa")), "", dr.Item("codigo_empresa"))
                        edetalle_documento_gift_card.Gift_Card = IIf(IsDBNull(dr.Item("Gift_Card")), 0, dr.Item("Gift_Card"))
                        ' Secuencia defaults to 0. The list is not sorted by it.
                        edetalle_documento_gift_card.Secuencia = IIf(IsDBNull(dr.Item("Secuencia")), 0, dr.Item("Secuencia"))
                        ' Fecha becomes Nothing when NULL.
                        edetalle_documento_gift_card.Fecha = IIf(IsDBNull(dr.Item("Fecha")), Nothing, dr.Item("Fecha"))
                        ' Codigo_Gift defaults to 0.
                        edetalle_documento_gift_card.Codigo_Gift = IIf(IsDBNull(dr.Item("Codigo_Gift")), 0, dr.Item("Codigo_Gift"))
                        ' A NULL DocRefer defaults to 0.
                        edetalle_documento_gift_card.DocRefer = IIf(IsDBNull(dr.Item("DocRefer")), 0, dr.Item("DocRefer"))
                        ' A NULL Beneficiario becomes Nothing rather than "", unlike the other
                        ' text columns.
                        edetalle_documento_gift_card.Beneficiario = IIf(IsDBNull(dr.Item("Beneficiario")), Nothing, dr.Item("Beneficiario"))
                        ' A NULL Codigo_Moneda defaults to 0 here, while the header and movement
                        ' rows use "" for their currency columns.
                        edetalle_documento_gift_card.Codigo_Moneda = IIf(IsDBNull(dr.Item("Codigo_Moneda")), 0, dr.Item("Codigo_Moneda"))
                        ' Importe and Factor each default to 0.
                        edetalle_documento_gift_card.Importe = IIf(IsDBNull(dr.Item("Importe")), 0, dr.Item("Importe"))
                        edetalle_documento_gift_card.Factor = IIf(IsDBNull(dr.Item("Factor")), 0, dr.Item("Factor"))
                        ' Codigo_Estado defaults to 0, as on the gift card headers.
                        edetalle_documento_gift_card.Codigo_Estado = IIf(IsDBNull(dr.Item("Codigo_Estado")), 0, dr.Item("Codigo_Estado"))
                        ' The lookup is done as "IdEmpresa". idsucursal defaults to 0 on the next
                        ' line.
                        edetalle_documento_gift_card.idempresa = IIf(IsDBNull(dr.Item("IdEmpresa")), 0, dr.Item("IdEmpresa"))
                        edetalle_documento_gift_card.idsucursal = IIf(IsDBNull(dr.Item("idsucursal")), 0, dr.Item("idsucursal"))

                        ' Appended in server order.
                        edetalle_documento_gift_cards.Add(edetalle_documento_gift_card)
                    Loop
                End If
            End Using
            ' Attached even when empty.
            ecabecera_documento.DetalleGiftCard = edetalle_documento_gift_cards

            ' The initial GiftPOS instance is never added.
            Dim egiftPOS As DocumentoVentaAsincrono_BE.GiftPOSBE = New DocumentoVentaAsincrono_BE.GiftPOSBE
            Dim egiftPOSes As List(Of DocumentoVentaAsincrono_BE.GiftPOSBE) = New List(Of DocumentoVentaAsincrono_BE.GiftPOSBE)

            ' A new command for GIFT_POS, filtered by IDTRANSACCION only.
            SQLString = "select * from GIFT_POS WITH (NOLOCK) WHERE IDTRANSACCION=@IdTransaccion "
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A new GiftPOS object per row.
                        egiftPOS = New DocumentoVentaAsincrono_BE.GiftPOSBE
                        ' codigo_empresa defaults to "". Codigo_Gift on the next line defaults to
                        ' 0.
                        egiftPOS.codigo_empresa = IIf(IsDBNull(dr.Item("codigo_empresa")), "", dr.Item("codigo_empresa"))
                        egiftPOS.Codigo_Gift = IIf(IsDBNull(dr.Item("Codigo_Gift")), 0, dr.Item("Codigo_Gift"))
                        ' Codigo_Moneda defaults to 0 here, as on the gift card movement rows.
                        egiftPOS.Codigo_Moneda = IIf(IsDBNull(dr.Item("Codigo_Moneda")), 0, dr.Item("Codigo_Moneda"))
                        ' Fecha becomes Nothing when NULL.
                        egiftPOS.Fecha = IIf(IsDBNull(dr.Item("Fecha")), Nothing, dr.Item("Fecha"))
                        ' The amount defaults to 0. Nombre defaults to "" on the next line.
                        egiftPOS.Importe = IIf(IsDBNull(dr.Item("Importe")), 0, dr.Item("Importe"))
                        egiftPOS.Nombre = IIf(IsDBNull(dr.Item("Nombre")), "", dr.Item("Nombre"))
                        egiftPOS.Codigo_Estado = IIf(IsDBNull(dr.Item("Codigo_Estado")), 0, dr.Item("Codigo_Estado"))
                        ' Flag_Enviado defaults to "N", unlike the person row's Flag_Enviado
                        ' further down, which defaults to "".
                        egiftPOS.Flag_Enviado = IIf(IsDBNull(dr.Item("Flag_Enviado")), "N", dr.Item("Flag_Enviado"))
                        ' Gift_Card defaults to 0, matching the gift card tables.
                        egiftPOS.Gift_Card = IIf(IsDBNull(dr.Item("Gift_Card")), 0, dr.Item("Gift_Card"))
                        ' A NULL Tipo_Cambio yields 0.0.
                        egiftPOS.Tipo_Cambio = IIf(IsDBNull(dr.Item("Tipo_Cambio")), 0.0, dr.Item("Tipo_Cambio"))
                        ' idempresa, idsucursal and idvendedor default to 0. Nothing here checks
                        ' them against the header.
                        egiftPOS.idempresa = IIf(IsDBNull(dr.Item("IdEmpresa")), 0, dr.Item("IdEmpresa"))
                        egiftPOS.idsucursal = IIf(IsDBNull(dr.Item("idsucursal")), 0, dr.Item("idsucursal"))
                        egiftPOS.idvendedor = IIf(IsDBNull(dr.Item("idvendedor")), 0, dr.Item("idvendedor"))

                        ' Appended in server order.
                        egiftPOSes.Add(egiftPOS)
                    Loop
                End If
            End Using
            ' Attached even when empty.
            ecabecera_documento.GiftPOS = egiftPOSes

            ' The initial kardex header instance is never added.
            Dim ecabecera_kardex As DocumentoVentaAsincrono_BE.CabeceraKardexBE = New DocumentoVentaAsincrono_BE.CabeceraKardexBE
            Dim ecabecera_kardexes As List(Of DocumentoVentaAsincrono_BE.CabeceraKardexBE) = New List(Of DocumentoVentaAsincrono_BE.CabeceraKardexBE)

            ' Stock movement headers are tied to the sale through IDTRANSACCION, not through the
            ' document number.
            SQLString = "select * from CABECERA_KARDEX WITH (NOLOCK) WHERE IDTRANSACCION=@IdTransaccion "
            ' A new command for CABECERA_KARDEX.
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A new kardex header object per row.
                        ecabecera_kardex = New DocumentoVentaAsincrono_BE.CabeceraKardexBE

                        ' The kardex's own document code, series and number are read here. They
                        ' are not compared with the sale header's values.
                        ecabecera_kardex.Codigo_Documento = IIf(IsDBNull(dr.Item("codigo_documento")), "", dr.Item("codigo_documento"))
                        ecabecera_kardex.Numero_Serie = IIf(IsDBNull(dr.Item("numero_serie")), 0, dr.Item("numero_serie"))
                        ecabecera_kardex.Numero_Documento = IIf(IsDBNull(dr.Item("numero_documento")), 0, dr.Item("numero_documento"))
                        ' fecha becomes Nothing when NULL.
                        ecabecera_kardex.Fecha = IIf(IsDBNull(dr.Item("fecha")), Nothing, dr.Item("fecha"))
                        ' The warehouse exchange rate defaults to 0.
                        ecabecera_kardex.Tipo_Cambio_Almacen = IIf(IsDBNull(dr.Item("tipo_cambio_almacen")), 0, dr.Item("tipo_cambio_almacen"))
                        ' tipo_persona and idpersona default to 0. nombre defaults to "".
                        ecabecera_kardex.Tipo_Persona = IIf(IsDBNull(dr.Item("tipo_persona")), 0, dr.Item("tipo_persona"))
                        ecabecera_kardex.IdPersona = IIf(IsDBNull(dr.Item("idpersona")), 0, dr.Item("idpersona"))
                        ecabecera_kardex.Nombre = IIf(IsDBNull(dr.Item("nombre")), "", dr.Item("nombre"))
                        ' codigo_estado and idauditoria are assigned without the DBNull check used
                        ' on the other columns.
                        ecabecera_kardex.Codigo_Estado = dr.Item("codigo_estado")
                        ' codigo_moneda defaults to "".
                        ecabecera_kardex.Codigo_Moneda = IIf(IsDBNull(dr.Item("codigo_moneda")), "", dr.Item("codigo_moneda"))
                        ' idmovimiento defaults to 0. The same column is read on each
                        ' DetalleKardex row.
                        ecabecera_kardex.IdMovimiento = IIf(IsDBNull(dr.Item("idmovimiento")), 0, dr.Item("idmovimiento"))
                        ecabecera_kardex.IdAuditoria = dr.Item("idauditoria")
                        ' idempresa defaults to 0.
                        ecabecera_kardex.idempresa = IIf(IsDBNull(dr.Item("idempresa")), 0, dr.Item("idempresa"))
                        ' This IdAlmacen comes from the kardex row itself. It is separate from the
                        ' header's IdAlmacen, which is looked up through the branch, and the two
                        ' are not compared.
                        ecabecera_kardex.IdAlmacen = IIf(IsDBNull(dr.Item("idalmacen")), 0, dr.Item("idalmacen"))
                        ' idtransaccion matches the parameter for every row read.
                        ecabecera_kardex.Idtransaccion = IIf(IsDBNull(dr.Item("idtransaccion")), 0, dr.Item("idtransaccion"))
                        ecabecera_kardex.Fecha_Creacion = IIf(IsDBNull(dr.Item("fecha_creacion")), Nothing, dr.Item("fecha_creacion"))
                        ' The column usuario_creacion fills Usuario_creador, and maquina_creacion
                        ' fills MaquinaCreacion on the next line.
                        ecabecera_kardex.Usuario_creador = IIf(IsDBNull(dr.Item("usuario_creacion")), "", dr.Item("usuario_creacion"))
                        ecabecera_kardex.MaquinaCreacion = IIf(IsDBNull(dr.Item("maquina_creacion")), "", dr.Item("maquina_creacion"))
                        ' flag_consignacion and glosa default to "".
                        ecabecera_kardex.Flag_consignacion = IIf(IsDBNull(dr.Item("flag_consignacion")), "", dr.Item("flag_consignacion"))
                        ecabecera_kardex.Glosa = IIf(IsDBNull(dr.Item("glosa")), "", dr.Item("glosa"))

                        ' Appended in server order.
                        ecabecera_kardexes.Add(ecabecera_kardex)
                    Loop
                End If
            End Using
            ' Attached even when empty.
            ecabecera_documento.CabeceraKardex = ecabecera_kardexes

            ' Replaced on every row.
            Dim edetalle_kardex As DocumentoVentaAsincrono_BE.DetalleKardexBE = New DocumentoVentaAsincrono_BE.DetalleKardexBE
            Dim edetalle_kardexes As List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE) = New List(Of DocumentoVentaAsincrono_BE.DetalleKardexBE)

            ' Stock movement lines are filtered by IDTRANSACCION only. They are not matched to the
            ' CABECERA_KARDEX rows read above by idmovimiento.
            SQLString = "select * from DETALLE_KARDEX WITH (NOLOCK) WHERE IDTRANSACCION=@IdTransaccion "
            ' A new command for DETALLE_KARDEX.
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A new kardex line object per row.
                        edetalle_kardex = New DocumentoVentaAsincrono_BE.DetalleKardexBE
                        ' secuencia and idmovimiento default to 0.
                        edetalle_kardex.Secuencia = IIf(IsDBNull(dr.Item("secuencia")), 0, dr.Item("secuencia"))
                        edetalle_kardex.Idmovimiento = IIf(IsDBNull(dr.Item("idmovimiento")), 0, dr.Item("idmovimiento"))
                        ' fecha becomes Nothing when NULL.
                        edetalle_kardex.Fecha = IIf(IsDBNull(dr.Item("fecha")), Nothing, dr.Item("fecha"))
                        ' codigo_estado on the lines defaults to "" when NULL.
                        edetalle_kardex.Codigo_Estado = IIf(IsDBNull(dr.Item("codigo_estado")), "", dr.Item("codigo_estado"))
                        ' Quantity and unit price default to 0. They are not compared with the
                        ' sale's detail lines.
                        edetalle_kardex.Cantidad = IIf(IsDBNull(dr.Item("cantidad")), 0, dr.Item("cantidad"))
                        edetalle_kardex.Precio_Unitario = IIf(IsDBNull(dr.Item("precio_unitario")), 0, dr.Item("precio_unitario"))
                        ' The product code and unit-of-measure code default to "".
                        edetalle_kardex.Codigo_Producto = IIf(IsDBNull(dr.Item("codigo_producto")), "", dr.Item("codigo_producto"))
                        edetalle_kardex.Codigo_UniMed = IIf(IsDBNull(dr.Item("codigo_unimed")), "", dr.Item("codigo_unimed"))
                        ' tipo_cambio defaults to 0.
                        edetalle_kardex.Tipo_Cambio = IIf(IsDBNull(dr.Item("tipo_cambio")), 0, dr.Item("tipo_cambio"))
                        ' costo_movimiento and costo_movimientod are both copied as stored.
                        ' Neither is derived from the other through the exchange rate.
                        edetalle_kardex.Costo_Movimiento = IIf(IsDBNull(dr.Item("costo_movimiento")), 0, dr.Item("costo_movimiento"))
                        edetalle_kardex.Costo_MovimientoD = IIf(IsDBNull(dr.Item("costo_movimientod")), 0, dr.Item("costo_movimientod"))
                        ' tipo_persona and idpersona default to 0.
                        edetalle_kardex.Tipo_Persona = IIf(IsDBNull(dr.Item("tipo_persona")), 0, dr.Item("tipo_persona"))
                        edetalle_kardex.IdPersona = IIf(IsDBNull(dr.Item("idpersona")), 0, dr.Item("idpersona"))
                        ' idkardex defaults to 0 when NULL.
                        edetalle_kardex.Idkardex = IIf(IsDBNull(dr.Item("idkardex")), 0, dr.Item("idkardex"))
                        ' flag_consignacion defaults to "", as on the kardex header.
                        edetalle_kardex.flag_consignacion = IIf(IsDBNull(dr.Item("flag_consignacion")), "", dr.Item("flag_consignacion"))

                        ' Appended in server order.
                        edetalle_kardexes.Add(edetalle_kardex)
                    Loop
                End If
            End Using
            ' Attached even when empty.
            ecabecera_documento.DetalleKardex = edetalle_kardexes

            ' The initial voucher instance is never added.
            Dim evales_consumidos As DocumentoVentaAsincrono_BE.ValesConsumidosBE = New DocumentoVentaAsincrono_BE.ValesConsumidosBE
            Dim eval_consumidoes As List(Of DocumentoVentaAsincrono_BE.ValesConsumidosBE) = New List(Of DocumentoVentaAsincrono_BE.ValesConsumidosBE)

            ' Only vouchers with FLAG_AUTOMATICO = 'S' are included. Other VALES_CONSUMO rows tied
            ' to this transaction are not sent. Because of this filter, flag_automatico below is
            ' always "S" when a row is read.
            SQLString = "select * from VALES_CONSUMO WITH (NOLOCK) WHERE  FLAG_AUTOMATICO='S' AND IDTRANSACCION=@IdTransaccion "
            ' A new command for VALES_CONSUMO. The flag filter is part of the SQL text, so it is
            ' applied by the server.
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A new voucher object per row.
                        evales_consumidos = New DocumentoVentaAsincrono_BE.ValesConsumidosBE

                        ' idvale and numero_vale default to 0.
                        evales_consumidos.idvale = IIf(IsDBNull(dr.Item("idvale")), 0, dr.Item("idvale"))
                        evales_consumidos.numero_vale = IIf(IsDBNull(dr.Item("numero_vale")), 0, dr.Item("numero_vale"))
                        ' The voucher's own idpersona defaults to 0. acreedor defaults to "" on
                        ' the next line.
                        evales_consumidos.idpersona = IIf(IsDBNull(dr.Item("idpersona")), 0, dr.Item("idpersona"))
                        evales_consumidos.acreedor = IIf(IsDBNull(dr.Item("acreedor")), "", dr.Item("acreedor"))
                        ' importe defaults to 0 and idmotivo to 0.
                        evales_consumidos.importe = IIf(IsDBNull(dr.Item("importe")), 0, dr.Item("importe"))
                        evales_consumidos.idmotivo = IIf(IsDBNull(dr.Item("idmotivo")), 0, dr.Item("idmotivo"))
                        ' The currency and status codes default to "".
                        evales_consumidos.codigo_moneda = IIf(IsDBNull(dr.Item("codigo_moneda")), "", dr.Item("codigo_moneda"))
                        evales_consumidos.codigo_estado = IIf(IsDBNull(dr.Item("codigo_estado")), "", dr.Item("codigo_estado"))
                        ' flag_aplicado defaults to "N".
                        evales_consumidos.flag_aplicado = IIf(IsDBNull(dr.Item("flag_aplicado")), "N", dr.Item("flag_aplicado"))
                        ' The issue and expiry dates become Nothing when NULL.
                        evales_consumidos.fecha_emision = IIf(IsDBNull(dr.Item("fecha_emision")), Nothing, dr.Item("fecha_emision"))
                        evales_consumidos.fecha_caducidad = IIf(IsDBNull(dr.Item("fecha_caducidad")), Nothing, dr.Item("fecha_caducidad"))
                        ' idtransaccion matches the parameter for every row read.
                        evales_consumidos.idtransaccion = IIf(IsDBNull(dr.Item("idtransaccion")), 0, dr.Item("idtransaccion"))
                        evales_consumidos.flag_automatico = IIf(IsDBNull(dr.Item("flag_automatico")), "N", dr.Item("flag_automatico"))
                        ' valesaplicados is filled from the column importe_aplicado.
                        evales_consumidos.valesaplicados = IIf(IsDBNull(dr.Item("importe_aplicado")), 0, dr.Item("importe_aplicado"))
                        ' The applying transaction id defaults to 0, meaning no applying sale is
                        ' recorded.
                        evales_consumidos.idtransaccion_aplicacion = IIf(IsDBNull(dr.Item("idtransaccion_aplicacion")), 0, dr.Item("idtransaccion_aplicacion"))
                        ' Nothing as the default here and on the next two lines becomes the
                        ' default value of each property's type.
                        evales_consumidos.idempresa = IIf(IsDBNull(dr.Item("idempresa")), Nothing, dr.Item("idempresa"))
                        evales_consumidos.idpromocion_cruzada = IIf(IsDBNull(dr.Item("idpromocion_cruzada")), Nothing, dr.Item("idpromocion_cruzada"))
                        evales_consumidos.porc_vale = IIf(IsDBNull(dr.Item("porc_vale")), Nothing, dr.Item("porc_vale"))
                        ' Appended in server order.
                        eval_consumidoes.Add(evales_consumidos)
                    Loop
                End If
            End Using
            ' Attached even when no automatic voucher exists.
            ecabecera_documento.ValesConsumidos = eval_consumidoes

            ' The initial instance is never added.
            Dim evales_utilizados As DocumentoVentaAsincrono_BE.ValesUtilizadosBE = New DocumentoVentaAsincrono_BE.ValesUtilizadosBE
            Dim eval_utilizadoes As List(Of DocumentoVentaAsincrono_BE.ValesUtilizadosBE) = New List(Of DocumentoVentaAsincrono_BE.ValesUtilizadosBE)

            ' Every VALES_UTILIZADOS row of the transaction is included. There is no flag filter
            ' like the one on VALES_CONSUMO.
            SQLString = "select * from VALES_UTILIZADOS WITH (NOLOCK) WHERE  IDTRANSACCION=@IdTransaccion "
            ' A new command for VALES_UTILIZADOS.
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A new used-voucher object per row.
                        evales_utilizados = New DocumentoVentaAsincrono_BE.ValesUtilizadosBE
                        ' idvale and numero_vale default to 0.
                        evales_utilizados.idvale = IIf(IsDBNull(dr.Item("idvale")), 0, dr.Item("idvale"))
                        evales_utilizados.numero_vale = IIf(IsDBNull(dr.Item("numero_vale")), 0, dr.Item("numero_vale"))
                        ' A NULL importe_aplicado yields 0.0.
                        evales_utilizados.importe_aplicado = IIf(IsDBNull(dr.Item("importe_aplicado")), 0.0, dr.Item("importe_aplicado"))
                        ' idtransaccion_aplicacion and idtransaccion default to 0. Here the same
                        ' importe_aplicado column fills importe_aplicado, while on consumed
                        ' vouchers it fills valesaplicados.
                        evales_utilizados.idtransaccion_aplicacion = IIf(IsDBNull(dr.Item("idtransaccion_aplicacion")), 0, dr.Item("idtransaccion_aplicacion"))
                        evales_utilizados.idtransaccion = IIf(IsDBNull(dr.Item("idtransaccion")), 0, dr.Item("idtransaccion"))
                        ' Appended in server order.
                        eval_utilizadoes.Add(evales_utilizados)

                    Loop
                End If
            End Using
            ' Attached even when empty.
            ecabecera_documento.ValesUtilizados = eval_utilizadoes

            ' The initial person instance is never added.
            Dim eMPersonas As DocumentoVentaAsincrono_BE.MPersonasBE = New DocumentoVentaAsincrono_BE.MPersonasBE
            Dim eMPersonases As List(Of DocumentoVentaAsincrono_BE.MPersonasBE) = New List(Of DocumentoVentaAsincrono_BE.MPersonasBE)

            ' The customer is matched through the header's IDENTIDAD against NUMERO_IDENTIDAD, not
            ' through the header's IDPERSONA. Only persons with CODIGO_ESTADO '01' qualify. TOP 1
            ' has no ORDER BY, so when several rows qualify, which one comes back is not fixed. No
            ' match leaves MPersonas as an empty list.
            SQLString = "select TOP 1 * from M_PERSONAS  WITH (NOLOCK) where CODIGO_ESTADO='01' AND NUMERO_IDENTIDAD IN (SELECT IDENTIDAD FROM CABECERA_DOCUMENTO WITH (NOLOCK) WHERE IDTRANSACCION=@IdTransaccion) "
            ' When the header row is missing or its IDENTIDAD is NULL, the IN subquery yields no
            ' value, so the reader is empty and no person is loaded.
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A new person object, created at most once because of TOP 1.
                        eMPersonas = New DocumentoVentaAsincrono_BE.MPersonasBE

                        ' This IdPersona is the matched person's own id. It can differ from the
                        ' header's Idpersona.
                        eMPersonas.IdPersona = IIf(IsDBNull(dr.Item("IDPERSONA")), 0, dr.Item("IDPERSONA"))
                        ' The name parts default to "" when NULL. No full name is assembled from
                        ' them here.
                        eMPersonas.Persona = IIf(IsDBNull(dr.Item("PERSONA")), "", dr.Item("PERSONA"))
                        eMPersonas.Abreviado = IIf(IsDBNull(dr.Item("ABREVIADO")), "", dr.Item("ABREVIADO"))
                        eMPersonas.Apellido_Paterno = IIf(IsDBNull(dr.Item("APELLIDO_PATERNO")), "", dr.Item("APELLIDO_PATERNO"))
                        eMPersonas.Apellido_Materno = IIf(IsDBNull(dr.Item("APELLIDO_MATERNO")), "", dr.Item("APELLIDO_MATERNO"))
                        eMPersonas.Nombres = IIf(IsDBNull(dr.Item("NOMBRES")), "", dr.Item("NOMBRES"))
                        ' Text flags on the person default to "", not "N".
                        eMPersonas.Flag_PNatural = IIf(IsDBNull(dr.Item("FLAG_PNATURAL")), "", dr.Item("FLAG_PNATURAL"))
                        eMPersonas.Tipo_Identidad = IIf(IsDBNull(dr.Item("TIPO_IDENTIDAD")), "", dr.Item("TIPO_IDENTIDAD"))
                        ' Numero_Identidad equals the header's IDENTIDAD by way of the IN match.
                        eMPersonas.Numero_Identidad = IIf(IsDBNull(dr.Item("NUMERO_IDENTIDAD")), "", dr.Item("NUMERO_IDENTIDAD"))
                        ' Address and phone fields default to "".
                        eMPersonas.Direccion = IIf(IsDBNull(dr.Item("DIRECCION")), "", dr.Item("DIRECCION"))
                        eMPersonas.Telefono = IIf(IsDBNull(dr.Item("TELEFONO")), "", dr.Item("TELEFONO"))
                        eMPersonas.Telefono2 = IIf(IsDBNull(dr.Item("TELEFONO2")), "", dr.Item("TELEFONO2"))
                        eMPersonas.Movil = IIf(IsDBNull(dr.Item("MOVIL")), "", dr.Item("MOVIL"))
                        eMPersonas.Contacto = IIf(IsDBNull(dr.Item("CONTACTO")), "", dr.Item("CONTACTO"))
                        eMPersonas.Flag_Extranjero = IIf(IsDBNull(dr.Item("FLAG_EXTRANJERO")), "", dr.Item("FLAG_EXTRANJERO"))
                        ' Codigo_Pais defaults to the integer 0.
                        eMPersonas.Codigo_Pais = IIf(IsDBNull(dr.Item("CODIGO_PAIS")), 0, dr.Item("CODIGO_PAIS"))
                        eMPersonas.Referencia = IIf(IsDBNull(dr.Item("REFERENCIA")), "", dr.Item("REFERENCIA"))
                        eMPersonas.Pagina_WEB = IIf(IsDBNull(dr.Item("PAGINA_WEB")), "", dr.Item("PAGINA_WEB"))
                        ' Both email fields default to "".
                        eMPersonas.EMail1 = IIf(IsDBNull(dr.Item("EMAIL1")), "", dr.Item("EMAIL1"))
                        eMPersonas.EMail2 = IIf(IsDBNull(dr.Item("EMAIL2")), "", dr.Item("EMAIL2"))
                        eMPersonas.Flag_Multiple = IIf(IsDBNull(dr.Item("FLAG_MULTIPLE")), "", dr.Item("FLAG_MULTIPLE"))
                        eMPersonas.Flag_Enviado = IIf(IsDBNull(dr.Item("FLAG_ENVIADO")), "", dr.Item("FLAG_ENVIADO"))
                        ' Because of the WHERE clause, the person's status can only hold a value
                        ' that SQL Server compares equal to '01'.
                        eMPersonas.Codigo_Estado = IIf(IsDBNull(dr.Item("CODIGO_ESTADO")), "", dr.Item("CODIGO_ESTADO"))
                        ' IDAUDITORIA defaults to 0.
                        eMPersonas.IdAuditoria = IIf(IsDBNull(dr.Item("IDAUDITORIA")), 0, dr.Item("IDAUDITORIA"))
                        eMPersonas.Nombre_Comercial = IIf(IsDBNull(dr.Item("NOMBRE_COMERCIAL")), "", dr.Item("NOMBRE_COMERCIAL"))
                        eMPersonas.codigo_forpag = IIf(IsDBNull(dr.Item("codigo_forpag")), "", dr.Item("codigo_forpag"))
                        eMPersonas.direccion_entrega = IIf(IsDBNull(dr.Item("direccion_entrega")), "", dr.Item("direccion_entrega"))
                        ' idsucursal here is the person's own branch, separate from the header's
                        ' idsucursal.
                        eMPersonas.idsucursal = IIf(IsDBNull(dr.Item("idsucursal")), 0, dr.Item("idsucursal"))
                        eMPersonas.minicodigo = IIf(IsDBNull(dr.Item("minicodigo")), "", dr.Item("minicodigo"))
                        ' ubigeo defaults to "".
                        eMPersonas.ubigeo = IIf(IsDBNull(dr.Item("ubigeo")), "", dr.Item("ubigeo"))
                        ' A NULL cumpleanio is stored as the four-character text "0000", not as ""
                        ' like the other text fields.
                        eMPersonas.cumpleanio = IIf(IsDBNull(dr.Item("cumpleanio")), "0000", dr.Item("cumpleanio"))
                        ' idcalificacion defaults to 0.
                        eMPersonas.idcalificacion = IIf(IsDBNull(dr.Item("idcalificacion")), 0, dr.Item("idcalificacion"))
                        eMPersonas.flag_frecuencia = IIf(IsDBNull(dr.Item("flag_frecuencia")), "", dr.Item("flag_frecuencia"))
                        ' CENTRO_COSTO defaults to 0 when NULL.
                        eMPersonas.centro_costo = IIf(IsDBNull(dr.Item("CENTRO_COSTO")), 0, dr.Item("CENTRO_COSTO"))
                        eMPersonas.flag_mailing = IIf(IsDBNull(dr.Item("FLAG_MAILING")), "", dr.Item("FLAG_MAILING"))
                        ' sexo defaults to "".
                        eMPersonas.sexo = IIf(IsDBNull(dr.Item("sexo")), "", dr.Item("sexo"))
                        ' The column fecha_nacimiento is stored in fecha_nac.
                        eMPersonas.fecha_nac = IIf(IsDBNull(dr.Item("fecha_nacimiento")), Nothing, dr.Item("fecha_nacimiento"))
                        ' flag_fecha_nac defaults to "".
                        eMPersonas.flag_fecha_nac = IIf(IsDBNull(dr.Item("flag_fecha_nac")), "", dr.Item("flag_fecha_nac"))
                        ' Added at most once.
                        eMPersonases.Add(eMPersonas)
                    Loop
                End If
            End Using
            ' MPersonas holds at most one entry because of TOP 1.
            ecabecera_documento.MPersonas = eMPersonases


            ' The initial contact instance is never added.
            Dim eMPersonasContacto As DocumentoVentaAsincrono_BE.MPersonasContactoBE = New DocumentoVentaAsincrono_BE.MPersonasContactoBE
            ' An empty list here is the result when no person matched.
            Dim eMPersonasContactoes As List(Of DocumentoVentaAsincrono_BE.MPersonasContactoBE) = New List(Of DocumentoVentaAsincrono_BE.MPersonasContactoBE)

            ' This subquery repeats the M_PERSONAS filter used for MPersonas above, so that
            ' contacts are fetched for the same person. Keep the two filters in step when changing
            ' either one. Every contact row of that IDPERSONA is returned, whatever its own
            ' CODIGO_ESTADO.
            SQLString = "select * from m_personas_contacto WITH (NOLOCK) where IDPERSONA in (select TOP 1 IDPERSONA from M_PERSONAS  WITH (NOLOCK) where CODIGO_ESTADO='01' AND NUMERO_IDENTIDAD IN (SELECT IDENTIDAD FROM CABECERA_DOCUMENTO WITH (NOLOCK) WHERE IDTRANSACCION=@IdTransaccion))"
            ' A new command for the contact query.
            cmd = dbConexion.GetSqlStringCommand(SQLString)
            cmd.CommandTimeout = 100000000
            dbConexion.AddInParameter(cmd, "@IdTransaccion", DbType.String, IdTransaccion)
            Using dr As DbDataReader = dbConexion.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()

                        ' A new contact object per row.
                        eMPersonasContacto = New DocumentoVentaAsincrono_BE.MPersonasContactoBE

                        ' IdPersona equals the person picked by the inner TOP 1 subquery.
                        eMPersonasContacto.IdPersona = IIf(IsDBNull(dr.Item("IDPERSONA")), 0, dr.Item("IDPERSONA"))
                        ' A NULL SECUENCIA defaults to "", so the property is read as text here.
                        eMPersonasContacto.Secuencia = IIf(IsDBNull(dr.Item("SECUENCIA")), "", dr.Item("SECUENCIA"))
                        ' CONTACTO and both email fields default to "".
                        eMPersonasContacto.Contacto = IIf(IsDBNull(dr.Item("CONTACTO")), "", dr.Item("CONTACTO"))
                        eMPersonasContacto.Email1 = IIf(IsDBNull(dr.Item("EMAIL1")), "", dr.Item("EMAIL1"))
                        eMPersonasContacto.Email2 = IIf(IsDBNull(dr.Item("EMAIL2")), "", dr.Item("EMAIL2"))
                        ' The contact's own status defaults to "".
                        eMPersonasContacto.Codigo_Estado = IIf(IsDBNull(dr.Item("CODIGO_ESTADO")), "", dr.Item("CODIGO_ESTADO"))
                        eMPersonasContacto.Telefono = IIf(IsDBNull(dr.Item("TELEFONO")), "", dr.Item("TELEFONO"))
                        eMPersonasContacto.Celular = IIf(IsDBNull(dr.Item("CELULAR")), "", dr.Item("CELULAR"))
                        eMPersonasContacto.Telefono2 = IIf(IsDBNull(dr.Item("TELEFONO2")), "", dr.Item("TELEFONO2"))
                        eMPersonasContacto.Direccion = IIf(IsDBNull(dr.Item("DIRECCION")), "", dr.Item("DIRECCION"))
                        ' Telefono, Telefono2 and Direccion are assigned twice from the same
                        ' columns, and the second assignment gives the same result.
                        eMPersonasContacto.Telefono = IIf(IsDBNull(dr.Item("TELEFONO")), "", dr.Item("TELEFONO"))
                        eMPersonasContacto.Telefono2 = IIf(IsDBNull(dr.Item("TELEFONO2")), "", dr.Item("TELEFONO2"))
                        eMPersonasContacto.Direccion = IIf(IsDBNull(dr.Item("DIRECCION")), "", dr.Item("DIRECCION"))
                        ' Cargo, Nextel and Ciudad default to "".
                        eMPersonasContacto.Cargo = IIf(IsDBNull(dr.Item("CARGO")), "", dr.Item("CARGO"))
                        eMPersonasContacto.Nextel = IIf(IsDBNull(dr.Item("NEXTEL")), "", dr.Item("NEXTEL"))
                        eMPersonasContacto.Ciudad = IIf(IsDBNull(dr.Item("ciudad")), "", dr.Item("ciudad"))
                        ' The email-on-payment and purchases flags default to "", not "N".
                        eMPersonasContacto.FLAG_ENVIAR_EMAIL_PAGO = IIf(IsDBNull(dr.Item("FLAG_ENVIAR_EMAIL_PAGO")), "", dr.Item("FLAG_ENVIAR_EMAIL_PAGO"))
                        eMPersonasContacto.Flag_Compras = IIf(IsDBNull(dr.Item("FLAG_COMPRAS")), "", dr.Item("FLAG_COMPRAS"))
                        ' Appended in server order.
                        eMPersonasContactoes.Add(eMPersonasContacto)
                    Loop
                End If
            End Using
            ' Contacts are attached even when no person matched, in which case the list is empty.
            ecabecera_documento.MPersonasContacto = eMPersonasContactoes

        Catch ex As Exception
            ' A failure in any query or column read, such as a missing column name or a value that
            ' will not convert, stops the whole load. The caller gets a new plain Exception
            ' carrying only the original message, and no partly filled document is returned.
            Throw New Exception(ex.Message)
        End Try

        ' Unless an exception escaped, a document object is always returned. Callers cannot tell
        ' "not found" from this value alone. They must check fields such as Idtransaccion, which
        ' stays at its default when no header row was read.
        Return ecabecera_documento

    End Function

#End Region

End Class
