' Saves one inventory movement: a cabecera_kardex header and its detalle_kardex lines, all written
' through one transaction that is either opened here or passed in by the caller. The document
' number and the warehouse guide code come from locked MAX+1 reads or from series and warehouse
' counters, and those counters are advanced only after every line has been written. An optional
' voucher is saved first so its id can go into the header. An optional inverse movement is saved
' by calling this same function again inside the same transaction, and its id is then linked back
' to the first header. Only the call that opened the transaction commits it, after which per-line
' queue messages and replenishment updates run outside that transaction.
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities


Imports System.Data.SqlServerCe
Partial Public Class Kardex_DAO


#Region "Metodos Especificos"

    ' Set while the nested call for the inverse movement runs on this thread.
    <ThreadStatic> Private Shared guardandoMovimientoInverso As Boolean

    ''' <summary>
    ''' Returns the new idkardex. It returns 0 when the header insert or the last line batch affects
    ''' no rows, or when a number counter fails to update; in those cases the transaction, including
    ''' a caller's transaction, is rolled back. Any exception is rethrown as a plain Exception. When
    ''' Trans is given, the caller owns the commit, and this call skips the state changes, the
    ''' pedido updates and the commit. objCola must be non-null whenever the warehouse has a queue
    ''' set for this movement.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Kardex_BE, Optional BEMovInverso As Kardex_BE = Nothing, Optional BEVoucher As Voucher_BE = Nothing, Optional BE_Req As Requerimiento_Kardex_BE = Nothing, Optional Trans As DbTransaction = Nothing, Optional objCola As Object = Nothing) As Integer


        Dim Command As DbCommand
        Dim Command2 As DbCommand
        Dim Command5 As DbCommand
        Dim db As New SqlDatabase(General.Conexion())
        Dim Filas As Integer = 0
        Dim detalles As DataTable
        ' orden receives the new header's idkardex. It is written to every line and is the value
        ' returned on success.
        Dim orden As Integer = 0
        Dim sSql As String
        Dim SqlTotal As String
        Dim Numero_Asiento As Integer = 0
        ' paso marks when the next SQL fragment must open a new statement instead of appending to
        ' the text built so far. It is reused for the line inserts and for the pedido updates.
        Dim paso As Boolean
        ' Assigned only when a series row is found for a non-electronic 005 or 040 document;
        ' otherwise it is passed on unset.
        Dim FlagTransferenciaTiendas As String
        Dim numeroDocumento As Integer = 0
        ' Starts as an empty list and is filled only when the queue type is 1.
        Dim A_ColasRab As New List(Of RabbitMQ_BE.DetalleColaAutoBE)
        Dim SqlActEstados As String
        Dim IDORDER As String

        Dim ITEMDOC As Kardex_BE.DetalleBE


        Try
            Using CN As DbConnection = db.CreateConnection()
                CN.Open()

                ' When Trans is supplied, it is used as is and this call never commits it.
                Dim Trans_Kardex As DbTransaction = IIf(Trans Is Nothing, CN.BeginTransaction(), Trans)

                Try
                    ' IdAuditoria is forced to 0, and that 0 is the value the header insert stores
                    ' in idauditoria.
                    BE.IdAuditoria = 0

                    ' The next guide code is one above the highest stored code; on an empty table,
                    ' ISNULL gives 0 + 1 = 1. UPDLOCK and HOLDLOCK keep the read locked until the
                    ' transaction ends, so a concurrent insert waits instead of reading the same
                    ' maximum. Example: a highest code of 120 gives 121, which the header and
                    ' every line share.
                    Dim sqlNumDoc As String = "select isnull(max(codigo_guia_almacen),0)+1 from cabecera_kardex with (updlock, holdlock) "
                    Command = db.GetSqlStringCommand(sqlNumDoc)
                    Command.CommandTimeout = 100000000
                    Dim codigo_guia_almacen As Integer = db.ExecuteScalar(Command, Trans_Kardex)

                    Dim Ent_Almacen As New Almacen_BE
                    ' Ent_Almacen supplies codigo_almacen, which is stored as NULL on the header
                    ' and lines when it is "00". It also supplies flag_colas, which decides
                    ' whether a warehouse queue message is sent. This read is not given
                    ' Trans_Kardex.
                    Ent_Almacen = Almacen_DAO.ObtenerCodigoAlmacen(BE.IdAlmacen)

                    sSql = ""
                    ' Codes 005 and 040 take their number from the document series. Code 008 takes
                    ' the highest stored number for this warehouse and company. Every other code
                    ' takes the warehouse counter.
                    If BE.Codigo_Documento = "005" Or BE.Codigo_Documento = "040" Then ''''''''''''SE GENERA SERIE - CORRELATIVO
                        If BE.Flag_Electronico = "S" Then
                            ' Electronic documents keep the number the caller already assigned.
                            numeroDocumento = BE.Numero_Documento
                        Else
                            Dim dtCorrelativoPorSerieDocumento As New DataTable
                            dtCorrelativoPorSerieDocumento = SeriesDocumento_DAO.buscaCorrelativoPorDocumentoPorSerie(BE.Codigo_Documento, BE.Numero_Serie, BE.idempresa, Trans_Kardex)
                            If dtCorrelativoPorSerieDocumento.Rows.Count > 0 Then
                                ' Example: numero_actual 41 yields 42. That number is written back
                                ' later through Actualiza_Numero_Actual, together with the series
                                ' flag read here.
                                numeroDocumento = dtCorrelativoPorSerieDocumento.Rows(0).Item("numero_actual") + 1
                                FlagTransferenciaTiendas = CStr(dtCorrelativoPorSerieDocumento.Rows(0).Item("flag_transferencia_tiendas"))


                                ' The caller's number wins only when it is positive and no IDORDER
                                ' is set. When an IDORDER is set, the computed number is copied
                                ' back into BE so the caller can see it. Otherwise the computed
                                ' number is used and BE is left unchanged.
                                If BE.Numero_Documento > 0 And BE.IDORDER = 0 Then
                                    numeroDocumento = BE.Numero_Documento
                                Else
                                    If BE.IDORDER > 0 Then
                                        BE.Numero_Documento = numeroDocumento
                                    End If
                                End If


                            Else
                                ' A series with no row starts at 1.
                                numeroDocumento = 1
                            End If

                        End If
                    ElseIf BE.Codigo_Documento = "008" Then
                        ' Uses the same locked MAX+1 pattern as the guide code, scoped to
                        ' warehouse, document code and company. A company id of 0 falls back to
                        ' the idempresa app setting. With no prior 008 documents, the result is 1.
                        sSql = "Select IsNull(MAX(NUMERO_DOCUMENTO),0) + 1 As numero_documento From cabecera_kardex with (updlock, holdlock) WHERE idalmacen='" & BE.IdAlmacen & "' AND  CODIGO_DOCUMENTO = '" & BE.Codigo_Documento & "' " &
                             " AND idempresa='" & IIf(BE.idempresa = 0, ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "'"
                        Command = db.GetSqlStringCommand(sSql)
                        Command.CommandTimeout = 100000000
                        numeroDocumento = db.ExecuteScalar(Command, Trans_Kardex)
                    Else
                        ' Within this branch the code is never 008, so the IIf always passes "I".
                        ' The matching increment happens later through Actualiza_Numero_Documento.
                        numeroDocumento = Almacen_DAO.Obtener_Numero_Documento(IIf(BE.Codigo_Documento = "008", "S", "I"), BE.IdAlmacen, BE.idempresa) 'GENARADO NUMERO DE DOCUMENTO
                    End If
                    '''''''FIN SERIE CORRELATIVO PARA FACTURAS

                    '*******************************************************************************************
                    '*******************nuevo codigo voucher*****************************
                    Dim auditoria As Integer

                    ' A voucher is saved only when one is passed with a Codigo_Libro. Its returned
                    ' number becomes idvoucher on the header, and 0 is stored as NULL.
                    If IsNothing(BEVoucher) OrElse IsNothing(BEVoucher.Codigo_Libro) Then
                        auditoria = 0
                    Else
                        auditoria = 1
                    End If

                    ' The Integer flag converts to Boolean here: 1 is True and 0 is False. The
                    ' voucher is written inside Trans_Kardex, so any later rollback removes it as
                    ' well.
                    If auditoria Then
                        Numero_Asiento = Voucher_DAO.Nuevo(BEVoucher, Trans_Kardex)
                    End If

                    '*********************************nuevo

                    SqlTotal = "INSERT INTO cabecera_kardex (" &
                            "codigo_documento,numero_serie,numero_documento,fecha,tipo_cambio_almacen,tipo_persona," &
                            "idpersona,nombre,glosa,codigo_estado,codigo_moneda,flag_pos,flag_diferido," &
                            "flag_rapido,flag_recepcionado,idmovimiento,idauditoria," &
                            "codigo_documento_factura,numero_documento_factura,idempresa," &
                            "idalmacen,idtransportista,idmaquinaria,iddistribucion,direccion_entrega" &
                            ",idkardex_origen,idalmacen_destino,idkardex_destino,idobra,flag_consignacion" &
                            ",flag_separacion,codigo_produccion,codigo_empresa,codigo_almacen,fecha_traslado" &
                            ",idsucursal_referencia,modo_impresion,codigo_punto_emision_referencia" &
                            ",codigo_guia_almacen,idpersona_referencia,idtransformacion,idliqconripley,idpersona_referencia2" &
                            ",idlocal,idalmacen_origen,IDOT,idvoucher,IDKARDEX_ORIGEN_TRANSITO,IDKARDEX_ORIGEN_TRANSITO_IDKARDEXORIGEN" &
                            ",idreposicion,folio,FLAG_ELECTRONICO,PREFIJO_SERIE,CODIGO_UBIGEO_ENTREGA,PESO_BRUTO,fecha_creacion,usuario_creacion,maquina_creacion) VALUES (" &
                        "'" & Replace(BE.Codigo_Documento, "'", "''") & "'" & ",'" & Replace(BE.Numero_Serie, "'", "''") & "'" & ",'" & numeroDocumento & "'" &
                        ",'" & Definiciones.MiFecha(BE.Fecha.Date) & "'" & ",'" &
                        BE.Tipo_Cambio_Almacen & "'" & "," &
                        IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & ""

                    ' Zero ids, empty strings and Nothing are written as NULL or as a default:
                    ' estado "10", consignment, separation and electronic flags "N", the user from
                    ' the usuario_id setting, and the machine from Definiciones.Maquina. Text
                    ' values have their single quotes doubled. codigo_empresa is the idempresa
                    ' setting with a leading "0", cut to the last two characters, so "3" becomes
                    ' "03" and "12" stays "12". Fecha_traslado keeps only the first 8 characters
                    ' of MiFecha's output.
                    SqlTotal = SqlTotal & "," &
                        IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "" & ",'" &
                        Replace(BE.Nombre, "'", "''") & "','" & Replace(BE.Glosa, "'", "''") & "'" & ",'" &
                        IIf(BE.Codigo_Estado = "", "10", Replace(BE.Codigo_Estado, "'", "''")) & "'" & ",'" & Replace(BE.Codigo_Moneda, "'", "''") & "'" & ",'N'" & ",'N'" & ",'N'" &
                        ",'N'" & ",'" &
                        BE.IdMovimiento & "','" &
                        BE.IdAuditoria & "'," &
                        "" & IIf(BE.Codigo_Documento_Factura = "", "NULL", "'" & Replace(BE.Codigo_Documento_Factura, "'", "''") & "'") & "," &
                        "" & IIf(BE.Numero_Documento_Factura = "", "NULL", "'" & Replace(BE.Numero_Documento_Factura, "'", "''") & "'") & "," &
                        "'" & IIf(BE.idempresa = 0, ConfigurationManager.AppSettings("idempresa"), BE.idempresa) & "'," &
                        "'" & BE.IdAlmacen & "'," &
                        "" & IIf(BE.Codigo_Transportista = 0, "NULL", "'" & BE.Codigo_Transportista & "'") & "," &
                        "" & IIf(BE.Idmaquinaria = 0, "NULL", "'" & BE.Idmaquinaria & "'") & "," &
                        "" & IIf(BE.Iddistribucion = 0, "NULL", BE.Iddistribucion) & " " & ", '" & Replace(BE.Direccion_entrega, "'", "''") & "'," &
                        "" & IIf(BE.Idkardex_origen = 0, "NULL", "'" & BE.Idkardex_origen & "'") & " " & "," &
                        "" & IIf(BE.Idalmacen_destino = 0, "NULL", "'" & BE.Idalmacen_destino & "'") & " " & "," &
                        "" & IIf(BE.Idkardex_destino = 0, "NULL", "'" & BE.Idkardex_destino & "'") & "," &
                        "" & IIf(BE.Idobra = 0, "NULL", "'" & BE.Idobra & "'") & "," &
                        "" & IIf(BE.Flag_consignacion = "", "'N'", "'" & Replace(BE.Flag_consignacion, "'", "''") & "'") & ",'" &
                        "" & IIf(BE.Flag_separacion = "", "N", Replace(BE.Flag_separacion, "'", "''")) & "' " & "," &
                        "" & IIf(BE.Codigo_produccion = 0, "NULL", "'" & BE.Codigo_produccion & "'") & " " & ",'" &
                        Right("0" & ConfigurationManager.AppSettings("idempresa"), 2) & "' " & "," &
                        "" & IIf(Ent_Almacen.codigo_almacen = "00", "NULL", "'" & Ent_Almacen.codigo_almacen & "'") & "" & "," & "" & IIf(BE.Fecha_traslado = Nothing, "NULL", "'" & Left(Definiciones.MiFecha(BE.Fecha_traslado), 8) & "'") & "" & "," & "" & IIf(BE.Idsucursal_referencia = 0, "NULL", "'" & BE.Idsucursal_referencia & "'") & "" & ",'" & Replace(BE.Modo_impresion, "'", "''") & "'" & "," &
                        "" & IIf(BE.Codigo_punto_emision = 0, "NULL", "'" & BE.Codigo_punto_emision & "'") & "" & ",'" & codigo_guia_almacen & "'" & "," &
                        "" & IIf(BE.Idpersona_referencia = 0, "NULL", "'" & BE.Idpersona_referencia & "'") & "" & "," &
                        "" & IIf(BE.Idtransformacion = 0, "NULL", "'" & BE.Idtransformacion & "'") & "" & "," &
                        "" & IIf(BE.Idliqconripley = 0, "NULL", "'" & BE.Idliqconripley & "'") & "" & "," &
                        "" & IIf(BE.idpersona_referencia2 = 0, "NULL", "'" & BE.idpersona_referencia2 & "'") & "" & "," &
                        "" & IIf(BE.idlocal = 0, "NULL", "'" & BE.idlocal & "'") & "" & "," &
                        "" & IIf(BE.idalmacen_origen = 0, "NULL", "'" & BE.idalmacen_origen & "'") & "" & "," &
                        "" & IIf(BE.IDOT = 0, "NULL", "'" & BE.IDOT & "'") & "" & "," &
                        "" & IIf(Numero_Asiento = 0, "NULL", "'" & Numero_Asiento & "'") & "" & "," &
                        "" & IIf(BE.idkardex_origen_transito = 0, "NULL", "'" & BE.idkardex_origen_transito & "'") & "" & "," &
                        "" & IIf(BE.idkardex_origen_transito_idkardex_origen = 0, "NULL", "'" & BE.idkardex_origen_transito_idkardex_origen & "'") & "" & "," &
                        "" & IIf(BE.idreposicion = 0, "NULL", "'" & BE.idreposicion & "'") & "" & "," &
                        "" & IIf(BE.folio = "", "NULL", "'" & Replace(BE.folio, "'", "''") & "'") & "" & "," &
                        "" & IIf(BE.Flag_Electronico = "", "'N'", "'" & Replace(BE.Flag_Electronico, "'", "''") & "'") & "" & "," &
                        "" & IIf(BE.PREFIJO_SERIE = "", "NULL", "'" & Replace(BE.PREFIJO_SERIE, "'", "''") & "'") & "" & "," &
                        "" & IIf(BE.CODIGO_UBIGEO_ENTREGA = 0, "NULL", "'" & BE.CODIGO_UBIGEO_ENTREGA & "'") & "" & "," &
                        "" & IIf(BE.PESO_BRUTO = 0, "NULL", "'" & BE.PESO_BRUTO & "'") & "" & ",getdate()" & "," &
                        "" & IIf(BE.UsuarioCreacion = Nothing, "'" & ConfigurationManager.AppSettings("usuario_id") & "'", "'" & Replace(BE.UsuarioCreacion, "'", "''") & "'") & "" & "," &
                        "" & IIf(BE.MaquinaCreacion = Nothing, "'" & Replace(Definiciones.Maquina, "'", "''") & "'", "'" & Replace(BE.MaquinaCreacion, "'", "''") & "'") & "" & ")"

                    ' If the header insert affects no rows, everything that follows is skipped and
                    ' the code falls through to the rollback, returning 0.
                    Command = db.GetSqlStringCommand(SqlTotal)
                    Command.CommandTimeout = 100000000
                    '----------------------------------------------
                    If db.ExecuteNonQuery(Command, Trans_Kardex) >= 1 Then

                        Command.Dispose()


                        SqlTotal = ""

                        'obtiene el ulltimo idkardex que se acaba de insertar

                        SqlTotal = "SELECT @@IDENTITY"
                        Command = db.GetSqlStringCommand(SqlTotal)
                        Command.CommandTimeout = 100000000
                        ' @@IDENTITY returns the last identity value generated on the session. It
                        ' must therefore run on Trans_Kardex's connection straight after the
                        ' header insert, before any other insert on that session.
                        orden = db.ExecuteScalar(Command, Trans_Kardex)

                        SqlTotal = ""
                        ''------------------'''''''''''''''''''''''''
                        Dim CostoSoles As String = ""
                        Dim sSql_costoSoles As String = ""

                        ' The movement type's flag_requiere_costo decides whether costs are
                        ' computed here. If this IDMOVIMIENTO has no row, Rows(0) throws and the
                        ' catch rolls everything back.
                        sSql = "SELECT flag_requiere_costo FROM ALMACENES_MOVIMIENTOS where IDMOVIMIENTO =" & BE.IdMovimiento
                        Command = db.GetSqlStringCommand(sSql)
                        Command.CommandTimeout = 100000000
                        detalles = New DataTable


                        BE.Flag_Requiere_Costo = ""

                        detalles = db.ExecuteDataSet(Command, Trans_Kardex).Tables(0)
                        BE.Flag_Requiere_Costo = detalles.Rows(0).Item("flag_requiere_costo").ToString
                        ''----------------
                        ''*****inserta detalles
                        paso = True


                        ' Lines are written as one multi-row INSERT per 250 lines. When paso is
                        ' True, a new statement starts with the column list; later lines append
                        ' ",(...)" value groups. Example: 600 lines run as two batches of 250
                        ' inside the loop, and the last 100 run after the queue step.
                        For Each ITEMDOC In BE.Detalles

                            '----calcula costo movimiento
                            If BE.Flag_Requiere_Costo <> "S" Then

                                ' When the movement type does not require costs, the line's cost
                                ' is recomputed from OBTIENECOSTOFECHA for today and this
                                ' warehouse, multiplied by quantity despite the unitario alias,
                                ' with a missing cost read as 0. The foreign-currency value
                                ' divides that total by today's sale rate. Example: cost 2.50 and
                                ' quantity 4 give 10.00, and at a rate of 4 that is 2.50. When the
                                ' flag is "S", the costs already on the line are kept.
                                sSql_costoSoles = " Select IsNull(dbo.OBTIENECOSTOFECHA(1," & BE.IdAlmacen & ",GETDATE(),'" & Replace(ITEMDOC.Codigo_Producto, "'", "''") & "','01'),0) * " & ITEMDOC.Cantidad & " As Costo_unitarioMN, " &
                                                "(IsNull(dbo.OBTIENECOSTOFECHA(1," & BE.IdAlmacen & ",GETDATE(),'" & Replace(ITEMDOC.Codigo_Producto, "'", "''") & "','01'),0) * " & ITEMDOC.Cantidad & ") / " &
                                                "dbo.UFN_OBTIENE_TIPOCAMBIO_VENTA(GETDATE()) As Costo_unitarioME  "
                                Command = db.GetSqlStringCommand(sSql_costoSoles)
                                Command.CommandTimeout = 100000000

                                Dim dt_CostoActual As New DataTable
                                dt_CostoActual = db.ExecuteDataSet(Command, Trans_Kardex).Tables(0)


                                If dt_CostoActual.Rows.Count > 0 And dt_CostoActual Is Nothing = False Then

                                    ITEMDOC.Costo_Movimiento = Convert.ToDecimal(dt_CostoActual.Rows(0).Item("Costo_unitarioMN").ToString)
                                    ITEMDOC.Costo_MovimientoD = Convert.ToDecimal(dt_CostoActual.Rows(0).Item("Costo_unitarioME").ToString)


                                Else

                                    ITEMDOC.Costo_Movimiento = 0
                                    ITEMDOC.Costo_MovimientoD = 0

                                End If

                                Command.Dispose()

                            End If '-------FIN COSTO




                            If paso = True Then
                                Filas = Filas + 1
                                ' Each line copies the header's movement, date, exchange rate,
                                ' person and guide code, with codigo_estado fixed to '01'. Empty
                                ' or zero optional fields become NULL, and Valor_manual and
                                ' Flag_inafecto default to 'N'.
                                SqlTotal = SqlTotal & "INSERT INTO detalle_kardex (" &
                                    "secuencia,idmovimiento," &
                                    "fecha,codigo_estado," &
                                    "cantidad,precio_unitario," &
                                    "codigo_producto," &
                                    "codigo_unimed," &
                                    "tipo_cambio,costo_movimiento,costo_movimientod," &
                                    "tipo_persona," &
                                    "idpersona," &
                                    "idorden," &
                                    "cantidad_atendida_orden_compra," &
                                    "idrequerimiento," &
                                    "cantidad_atendida_requerimiento," &
                                    "partida," &
                                    "idkardex" &
                                    ",idsolicitud" &
                                    ",precio_venta" &
                                    ",idmaquinaria" &
                                    ",valor_manual " &
                                    ",codigo_almacen " &
                                    ",codigo_guia_almacen " &
                                    ",codigo_empresa " &
                                    ",codigo_producto_conversion " &
                                    ",flag_inafecto" &
                                    ",glosa_detalle" &
                                    ",idpedido" &
                                    ",iditem_frente" &
                                    ",numero_lote" &
                                    ")" & "VALUES ('" &
                                    ITEMDOC.Secuencia & "','" & BE.IdMovimiento & "'," &
                                    "'" & Definiciones.MiFecha(BE.Fecha.Date) & "','01'," &
                                    "'" & ITEMDOC.Cantidad & "','" & ITEMDOC.Precio_Unitario & "'," &
                                    "'" & Replace(ITEMDOC.Codigo_Producto, "'", "''") & "'," & "" & IIf(ITEMDOC.Codigo_UniMed = "", "NULL", "'" & Replace(ITEMDOC.Codigo_UniMed, "'", "''") & "'") & "," &
                                    "'" & BE.Tipo_Cambio_Almacen & "','" & ITEMDOC.Costo_Movimiento & "','" & ITEMDOC.Costo_MovimientoD & "'," &
                                    "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," &
                                    "" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," &
                                    "" & IIf(ITEMDOC.IdOrden = 0, "NULL", "'" & ITEMDOC.IdOrden & "'") & "," &
                                    "'" & ITEMDOC.Cantidad_Atendida_Orden_Compra & "'," &
                                    "" & IIf(ITEMDOC.IdRequerimiento = 0, "NULL", "'" & ITEMDOC.IdRequerimiento & "'") & "," &
                                    "'" & ITEMDOC.Cantidad_Atendida_Requerimiento & "'," &
                                    "" & IIf(Trim(ITEMDOC.Partida) = "", "NULL", "'" & Replace(ITEMDOC.Partida, "'", "''") & "'") & "," &
                                    "'" & orden & "'" & "," & IIf(ITEMDOC.Idsolicitud = 0, "NULL", ITEMDOC.Idsolicitud) & ",'" & ITEMDOC.Precio_venta & "'," & IIf(ITEMDOC.Idmaquinaria = 0, "NULL", ITEMDOC.Idmaquinaria) & ", " &
                                    "'" & IIf(ITEMDOC.Valor_manual = "", "N", Replace(ITEMDOC.Valor_manual, "'", "''")) & "' " & "," &
                                    "" & IIf(Ent_Almacen.codigo_almacen = "00", "NULL", "'" & Ent_Almacen.codigo_almacen & "'") & "," &
                                    "'" & codigo_guia_almacen & "'" & "," &
                                    "'" & Right("0" & ConfigurationManager.AppSettings("idempresa"), 2) & "' " & "," &
                                    "" & IIf(ITEMDOC.Codigo_producto_conversion = "", "NULL", "'" & Replace(ITEMDOC.Codigo_producto_conversion, "'", "''") & "'") & "" & ",'" &
                                    "" & IIf(ITEMDOC.Flag_inafecto = "", "N", Replace(ITEMDOC.Flag_inafecto, "'", "''")) & "'" & "," &
                                    "" & IIf(ITEMDOC.Glosa_detalle = "", "NULL", "'" & Replace(ITEMDOC.Glosa_detalle, "'", "''") & "'") & "" & "," &
                                    "" & IIf(ITEMDOC.idpedido = 0, "NULL", "'" & ITEMDOC.idpedido & "'") & "" & "," &
                                    "" & IIf(ITEMDOC.iditem_frente = 0, "NULL", "'" & ITEMDOC.iditem_frente & "'") & "" & "," &
                                    "" & IIf(ITEMDOC.numero_lote = Nothing, "NULL", "'" & Replace(ITEMDOC.numero_lote, "'", "''") & "'") & "" & ") "

                                paso = False
                            Else
                                Filas = Filas + 1

                                ' This value group must follow the same column order as the INSERT
                                ' opened above. A column added there needs a matching value in
                                ' both builders.
                                SqlTotal = SqlTotal & " ,('" &
                                    ITEMDOC.Secuencia & "','" & BE.IdMovimiento & "'," &
                                    "'" & Definiciones.MiFecha(BE.Fecha.Date) & "','01'," &
                                    "'" & ITEMDOC.Cantidad & "','" & ITEMDOC.Precio_Unitario & "'," &
                                    "'" & Replace(ITEMDOC.Codigo_Producto, "'", "''") & "'," & "" & IIf(ITEMDOC.Codigo_UniMed = "", "NULL", "'" & Replace(ITEMDOC.Codigo_UniMed, "'", "''") & "'") & "," &
                                    "'" & BE.Tipo_Cambio_Almacen & "','" & ITEMDOC.Costo_Movimiento & "','" & ITEMDOC.Costo_MovimientoD & "'," &
                                    "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," &
                                    "" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," &
                                    "" & IIf(ITEMDOC.IdOrden = 0, "NULL", "'" & ITEMDOC.IdOrden & "'") & "," &
                                    "'" & ITEMDOC.Cantidad_Atendida_Orden_Compra & "'," &
                                    "" & IIf(ITEMDOC.IdRequerimiento = 0, "NULL", "'" & ITEMDOC.IdRequerimiento & "'") & "," &
                                    "'" & ITEMDOC.Cantidad_Atendida_Requerimiento & "'," &
                                    "" & IIf(Trim(ITEMDOC.Partida) = "", "NULL", "'" & Replace(ITEMDOC.Partida, "'", "''") & "'") & "," &
                                    "'" & orden & "'" & "," & IIf(ITEMDOC.Idsolicitud = 0, "NULL", ITEMDOC.Idsolicitud) & ",'" & ITEMDOC.Precio_venta & "'," & IIf(ITEMDOC.Idmaquinaria = 0, "NULL", ITEMDOC.Idmaquinaria) & ", " &
                                    "'" & IIf(ITEMDOC.Valor_manual = "", "N", Replace(ITEMDOC.Valor_manual, "'", "''")) & "' " & "," &
                                    "" & IIf(Ent_Almacen.codigo_almacen = "00", "NULL", "'" & Ent_Almacen.codigo_almacen & "'") & ",'" &
                                    "" & codigo_guia_almacen & "'" & ",'" &
                                    "" & Right("0" & ConfigurationManager.AppSettings("idempresa"), 2) & "' " & "," &
                                    "" & IIf(ITEMDOC.Codigo_producto_conversion = "", "NULL", "'" & Replace(ITEMDOC.Codigo_producto_conversion, "'", "''") & "'") & "" & ",'" &
                                    "" & IIf(ITEMDOC.Flag_inafecto = "", "N", Replace(ITEMDOC.Flag_inafecto, "'", "''")) & "'" & "," &
                                    "" & IIf(ITEMDOC.Glosa_detalle = "", "NULL", "'" & Replace(ITEMDOC.Glosa_detalle, "'", "''") & "'") & "" & "," &
                                    "" & IIf(ITEMDOC.idpedido = 0, "NULL", "'" & ITEMDOC.idpedido & "'") & "" & "," &
                                    "" & IIf(ITEMDOC.iditem_frente = 0, "NULL", "'" & ITEMDOC.iditem_frente & "'") & "" & "," &
                                    "" & IIf(ITEMDOC.numero_lote = Nothing, "NULL", "'" & Replace(ITEMDOC.numero_lote, "'", "''") & "'") & "" & ") "

                            End If

                            ' A full batch is sent without checking its row count; only the final
                            ' partial batch is checked. Resetting paso makes the next line open a
                            ' new INSERT.
                            If Filas = 250 Then

                                Filas = 0
                                paso = True
                                Command2 = db.GetSqlStringCommand(SqlTotal)
                                Command2.CommandTimeout = 1000000000
                                db.ExecuteNonQuery(Command2, Trans_Kardex)
                                Command2.Dispose()
                                SqlTotal = ""
                            End If
                        Next

                        '*************************************


                        If Ent_Almacen.flag_colas = "S" And BE.IdAlmacen <> 196 Then

                            ' Warehouses with queues enabled, other than 196, look up the queue
                            ' set for this movement. Type 1 builds its messages with
                            ' ColaCruceSaldo. Type 2 and any other type leave A_ColasRab empty,
                            ' and sendQueueNew is still called with that empty list.
                            Dim dt As DataTable
                            dt = Almacen_DAO.almacenesColasPorIdmovimiento(BE.IdAlmacen, BE.IdMovimiento)

                            If dt.Rows.Count > 0 Then
                                Dim idtipocola As Integer = dt.Rows(0).Item("idtipocola")
                                Dim nombreCola As String = dt.Rows(0).Item("nombre")
                                Select Case idtipocola
                                    Case 1
                                        A_ColasRab = ColaCruceSaldo(BE, dt)
                                    Case 2
                                End Select
                                ' objCola is typed Object, so sendQueueNew is bound at run time. A
                                ' null objCola throws here, which rolls the whole movement back.
                                ' This call runs before the last line batch and before the commit,
                                ' and it receives Trans_Kardex.
                                objCola.sendQueueNew(nombreCola.Trim & General.PrefijoColas, A_ColasRab, General.ConexionMQ, Trans_Kardex)
                            End If


                        End If


                        ' The last partial batch runs here, and it must affect at least one row or
                        ' the movement rolls back and returns 0. With no detail lines, or a line
                        ' count that is an exact multiple of 250, SqlTotal is empty and nothing is
                        ' left to run.
                        If SqlTotal <> "" Then
                            Command2 = db.GetSqlStringCommand(SqlTotal)
                            Command2.CommandTimeout = 1000000000
                        End If
                        ' OrElse keeps Command2 from being executed when no text was built for it.
                        If SqlTotal = "" OrElse db.ExecuteNonQuery(Command2, Trans_Kardex) >= 1 Then

                            If BE.Codigo_Documento = "005" Or BE.Codigo_Documento = "040" Then
                                ' Series counters advance only at this point, after all lines are
                                ' written. A result of 0 rolls back everything, the voucher
                                ' included. FlagTransferenciaTiendas is passed exactly as it was
                                ' read, and may be unset.
                                If Documento_Serie_DAO.Actualiza_Numero_Actual(BE.Numero_Serie, BE.Codigo_Documento, numeroDocumento, Trans_Kardex, BE.idempresa, FlagTransferenciaTiendas, 0) = 0 Then
                                    Trans_Kardex.Rollback()
                                    Return 0
                                End If
                            Else
                                ' Every other code advances the warehouse counter: "S" for 008 and
                                ' "I" otherwise, together with the warehouse's audit id. A False
                                ' result rolls back everything.
                                If Not Almacen_DAO.Actualiza_Numero_Documento(IIf(BE.Codigo_Documento = "008", "S", "I"), BE.IdAlmacen, Almacen_DAO.Obtener_IdAuditoria(BE.IdAlmacen), Trans_Kardex, BE.idempresa) Then
                                    Trans_Kardex.Rollback()
                                    Return 0
                                End If
                            End If

                            If Not IsNothing(BEMovInverso) Then
                                ' The inverse movement gets fresh ids and points back to this
                                ' header through Idkardex_origen before it is saved.
                                BEMovInverso.IdAuditoria = 0
                                BEMovInverso.IdKardex = 0
                                BEMovInverso.Idkardex_origen = orden


                                If BE.Codigo_Documento = "005" Then
                                    ' Example: numeroDocumento 42 appends "| GS ", the formatted
                                    ' series and "-000042" to the inverse glosa; codes other than
                                    ' 005 append "PS" instead.
                                    BEMovInverso.Glosa = BEMovInverso.Glosa & "| GS " & Format(BE.Numero_Serie, "000") & "-" & Format(numeroDocumento, "000000")
                                Else
                                    BEMovInverso.Glosa = BEMovInverso.Glosa & "| PS " & Format(BE.Numero_Serie, "000") & "-" & Format(numeroDocumento, "000000")
                                End If

                                ' The nested call shares Trans_Kardex, so it does not commit, and
                                ' its own Rollback or catch ends the shared transaction; its 0 is
                                ' returned at once. It returns the new idkardex, which is stored as
                                ' idkardex_destino on this header. The inverse header already points
                                ' back through idkardex_origen.
                                Dim IdkardexDestinoRegistrado As Integer
                                ' The thread-static flag lets the nested call skip the
                                ' replenishment step. Finally clears it even when the nested call
                                ' throws.
                                guardandoMovimientoInverso = True
                                Try
                                    IdkardexDestinoRegistrado = Nuevo(BEMovInverso, Nothing, Nothing, Nothing, Trans_Kardex, objCola)
                                Finally
                                    guardandoMovimientoInverso = False
                                End Try
                                If IdkardexDestinoRegistrado = 0 Then Return 0
                                ' idempresa falls back to the setting when it is 0 or less. The
                                ' row count of this update is not checked.
                                sSql = "update cabecera_kardex set idkardex_destino = '" & IdkardexDestinoRegistrado & "' where idkardex='" & orden & "' and idempresa='" & IIf(BE.idempresa > 0, BE.idempresa, ConfigurationManager.AppSettings("idempresa")) & "'"
                                Command.Dispose()

                                Command = db.GetSqlStringCommand(sSql)
                                Command.CommandTimeout = 100000000
                                db.ExecuteNonQuery(Command, Trans_Kardex)

                            End If

                            ' Atiende runs in every call, including the nested one, which always
                            ' passes Nothing for BE_Req.
                            Requerimiento_Kardex_DAO.Atiende("", BE_Req, Trans_Kardex)
                            ' Only the call that opened the transaction performs the state
                            ' changes, the pedido updates and the commit. When the caller passed
                            ' Trans, all of these are left to the caller.
                            If IsNothing(Trans) Then
                                '''****************seccion para cambio de estados (peticiones en tránsito)

                                If Not IsNothing(BE.kardexEstados) Then
                                    Dim oDetalle As Kardex_BE.DetalleIdKardexEstadosBE = New Kardex_BE.DetalleIdKardexEstadosBE

                                    For Each oDetalle In BE.kardexEstados
                                        ' Each listed kardex gets its new estado and glosa through
                                        ' cambiaEstado, inside the same transaction.
                                        cambiaEstado(oDetalle.idkardex, oDetalle.codigo_estado, oDetalle.glosa, Trans_Kardex)
                                    Next

                                End If

                                '******************************************************

                                If BE.flag_voucher = "N" Then
                                    ' IDORDER is converted from BE's value to the string used in
                                    ' both pedido updates.
                                    IDORDER = Replace(BE.IDORDER, "'", "''")
                                    ' The pedido header estado defaults to "10" when
                                    ' Codigo_Estado_Cabecera is empty.
                                    SqlActEstados = "UPDATE a SET CODIGO_ESTADO = '" & IIf(BE.Codigo_Estado_Cabecera = "", "10", Replace(BE.Codigo_Estado_Cabecera, "'", "''")) & "' " &
                                         "FROM PEDIDO_CABECERA a WITH (NOLOCK) " &
                                         "WHERE IDPEDIDO= '" & IDORDER & "' "

                                    Command5 = db.GetSqlStringCommand(SqlActEstados)
                                    Command5.CommandTimeout = 100000000

                                    ' Line updates run only if the pedido header update matched a
                                    ' row. If it did not, they are skipped, but the commit below
                                    ' still happens.
                                    If db.ExecuteNonQuery(Command5, Trans_Kardex) >= 1 Then
                                        Command5.Dispose()

                                        paso = True

                                        ' All line updates are joined into one batch. Each sets
                                        ' the pedido line, matched by Secuencia_Pedido, to the
                                        ' kardex line's estado and overwrites CANTIDAD_ATENDIDA
                                        ' with this line's quantity.
                                        For Each ITEMDOC In BE.Detalles


                                            If paso Then
                                                SqlActEstados = "UPDATE a SET A.CODIGO_ESTADO= '" & Replace(ITEMDOC.Codigo_Estado_Pedido, "'", "''") & "' ,a.CANTIDAD_ATENDIDA = " & ITEMDOC.Cantidad & " " &
                                                    "FROM PEDIDO_DETALLE a WITH (NOLOCK) WHERE IDPEDIDO = '" & IDORDER & "' and a.SECUENCIA = " & ITEMDOC.Secuencia_Pedido & " "
                                                paso = False
                                            Else
                                                SqlActEstados = SqlActEstados &
                                                    " UPDATE a SET A.CODIGO_ESTADO= '" & Replace(ITEMDOC.Codigo_Estado_Pedido, "'", "''") & "' ,a.CANTIDAD_ATENDIDA = " & ITEMDOC.Cantidad & " " &
                                                    "FROM PEDIDO_DETALLE a WITH (NOLOCK) WHERE IDPEDIDO = '" & IDORDER & "' and a.SECUENCIA = " & ITEMDOC.Secuencia_Pedido & ""
                                            End If

                                        Next


                                        Command5 = db.GetSqlStringCommand(SqlActEstados)
                                        Command5.CommandTimeout = 1000000000
                                        ' The scalar result is discarded; only an exception here
                                        ' prevents the commit, through the catch's rollback.
                                        db.ExecuteScalar(Command5, Trans_Kardex)

                                    End If

                                End If

                                ' All earlier writes, including the voucher and the nested inverse
                                ' movement, become permanent together at this commit.
                                Trans_Kardex.Commit()
                            End If

                            ' One message per line is gathered only once the movement is saved:
                            ' after the commit above, or, when the caller passed Trans, once all of
                            ' this movement is written. CInt rounds half to even, so a quantity of
                            ' 2.5 is sent as 2 and 3.5 as 4. An inverse movement with lines always
                            ' leaves messages to send.
                            If BE.flag_voucher <> "N" Then
                                For Each ITEMDOC In BE.Detalles
                                    EnviarColasRabbit(BE.IdAlmacen, IIf(BE.idempresa = 0,
                                                                        ConfigurationManager.AppSettings("idempresa"),
                                                                        BE.idempresa),
                                                      BE.IdMovimiento,
                                                      ITEMDOC.Codigo_Producto,
                                                      CInt(ITEMDOC.Cantidad),
                                                      "b.flag_mayorista='S'")
                                Next
                            End If
                            ' The shared flag is set when the inverse movement has lines and is
                            ' left unchanged otherwise.
                            If Not IsNothing(BEMovInverso) AndAlso BEMovInverso.Detalles.Count > 0 Then General.ListaDetMQ_Valor = True

                            ' Trans_Kardex is not passed to these calls, and in the outermost call
                            ' it is already committed. The nested call for the inverse movement
                            ' skips this step. Delivered quantities are taken from the inverse
                            ' movement's lines when there is one, else from BE's lines, while the
                            ' replenishment id comes from BE.
                            If Not guardandoMovimientoInverso Then
                                ' Runs only for code 005 with a replenishment id. When this call
                                ' opened the transaction, failures here come after the commit, so
                                ' they throw while the movement stays saved.
                                If BE.Codigo_Documento = "005" And BE.idreposicion > 0 Then
                                    Dim DETsDocumentoKardex As New List(Of Kardex_BE.DetalleBE)
                                    Dim DETsDocumentoToRepos As New ReposicionesCabecera_BE.DetalleBE
                                    Dim DETsDocumentoRepos As New List(Of ReposicionesCabecera_BE.DetalleBE)
                                    Dim CabRepos As New ReposicionesCabecera_BE
                                    Dim ItemDetalleREPO As Kardex_BE.DetalleBE

                                    DETsDocumentoKardex = If(IsNothing(BEMovInverso), BE.Detalles, BEMovInverso.Detalles)
                                    For Each ItemDetalleREPO In DETsDocumentoKardex
                                        DETsDocumentoToRepos = New ReposicionesCabecera_BE.DetalleBE
                                        DETsDocumentoToRepos.IdReposicion = BE.idreposicion
                                        DETsDocumentoToRepos.Codigo_Producto = ItemDetalleREPO.Codigo_Producto
                                        DETsDocumentoToRepos.Cantidad_Entregada = ItemDetalleREPO.Cantidad
                                        DETsDocumentoRepos.Add(DETsDocumentoToRepos)
                                    Next

                                    CabRepos.IdReposicion = BE.idreposicion
                                    CabRepos.detalle = DETsDocumentoRepos
                                    ' Delivered quantities are written first, and then the
                                    ' replenishment status is set to "42".
                                    Reposiciones_DAO.ActualizaTransferencia(CabRepos)
                                    Reposiciones_DAO.ActualizaEstadoEnvioCola(BE.idreposicion, "42")
                                End If
                            End If
                            Return orden
                        End If
                    End If
                    ' Reached when the header insert or the final line batch affects no rows.
                    Trans_Kardex.Rollback()
                    Return 0
                Catch ex As Exception
                    BE.IdAuditoria = 0
                    ' When Trans was passed in, this also rolls back the caller's work, unless
                    ' a nested call has already ended it.
                    If Not IsNothing(Trans_Kardex.Connection) Then Trans_Kardex.Rollback()
                    ' Only the message is kept; the original exception type and stack trace are
                    ' dropped.
                    Throw New Exception(ex.Message())
                End Try

            End Using
        Catch ex As Exception
            ' Catches failures from creating or opening the connection, and wraps the inner
            ' handler's exception a second time.
            Throw New Exception(ex.Message())
        End Try

    End Function


#End Region


End Class
