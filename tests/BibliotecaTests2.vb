Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess
Imports Xunit

''' <summary>
''' The library's jobs 25 to 32 (jobs.md) through the DAO calls their callers make, against the
''' SQL Server stand-in. The DAOs read the company from the idempresa setting, so the class joins
''' the collection of the tests that touch process-wide settings.
''' </summary>
<Collection("Programa")>
Public Class BibliotecaTests2

    ''' <summary>
    ''' Shared by every test in the class, so each call to Clave draws from one sequence. Random is
    ''' not built for concurrent use, which is why Clave takes a lock on it before each draw.
    ''' </summary>
    Private Shared ReadOnly azar As New Random()

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor runs before every test. It
    ''' resets idempresa to 1 and usuario_id to PRUEBAS even when an earlier test changed them. The
    ''' DAOs read the company and the user from those settings.
    ''' </summary>
    Public Sub New()
        SqlServerStandIn.Iniciar()
        ConfigurationManager.AppSettings.Set("idempresa", "1")
        ConfigurationManager.AppSettings.Set("usuario_id", "PRUEBAS")
    End Sub

    ''' <summary>
    ''' Gives a random key so that rows written by one run seldom meet rows left by another.
    ''' Random.Next excludes the upper bound, so the default range yields 100000 to 999998. Clave(1,
    ''' 29) yields a day from 1 to 28, which exists in every month. The keys are not guaranteed
    ''' unique; a repeat only makes a collision unlikely, not impossible.
    ''' </summary>
    Private Shared Function Clave(Optional ByVal desde As Integer = 100000, Optional ByVal hasta As Integer = 999999) As Integer
        SyncLock azar
            Return azar.Next(desde, hasta)
        End SyncLock
    End Function

    ' Job 25: an order is created (header), then saved with its lines, and read back with the
    ' line amounts split at the 18% tax the detail query applies.
    <Fact>
    Public Sub Pedidos_DAO_graba_el_pedido_y_lo_lee_con_sus_lineas()
        ' The order starts with an empty Detalles list. nuevo writes only the header here and is
        ' expected to give the entity its new IDPEDIDO.
        Dim dao As New Pedidos_DAO
        Dim pedido As New Pedidos_BE With {.IDEMPRESA = 1, .IDPEDIDO_TIPO = 1, .IDPERSONA = Clave(), .IDALMACEN = 3, .IDSUCURSAL = 2,
            .FECHA = New Date(2031, 5, 10), .FECHA_VENCIMIENTO = New Date(2031, 5, 20), .CODIGO_MONEDA = "01", .CODIGO_FORPAG = "001",
            .CODIGO_DOCUMENTO_GENERAR = "067", .PORCENTAJE_IMPUESTO = 18D, .COMENTARIO = "pedido mayorista", .FLAG_APROBADO = "N",
            .Detalles = New List(Of Pedidos_BE.DetalleBE)}
        ' The assertion on IDPEDIDO below depends on nuevo writing the generated key back into the
        ' same entity it was given.
        Assert.True(dao.nuevo(pedido))
        Assert.True(pedido.IDPEDIDO > 0)

        ' The header total is the sum of both lines: 118 + 236 = 354. Each line amount is quantity
        ' times unit price: 2 × 59 = 118 and 4 × 59 = 236.
        pedido.IMPORTE_TOTAL = 354D
        pedido.Detalles = New List(Of Pedidos_BE.DetalleBE) From {
            New Pedidos_BE.DetalleBE With {.CODIGO_PRODUCTO = "P" & Clave(), .CANTIDAD = 2D, .PRECIO_UNITARIO = 59D, .IMPORTE = 118D, .FLAG_INAFECTO = "N", .CODIGO_ESTADO = "01", .flag_titulo = "N"},
            New Pedidos_BE.DetalleBE With {.CODIGO_PRODUCTO = "P" & Clave(), .CANTIDAD = 4D, .PRECIO_UNITARIO = 59D, .IMPORTE = 236D, .FLAG_INAFECTO = "N", .CODIGO_ESTADO = "01", .flag_titulo = "N"}}
        ' actualizar must reach the row by the IDPEDIDO that nuevo set. It saves the header
        ' together with the new lines.
        Assert.True(dao.actualizar(pedido))

        ' NUMERO_PEDIDO is compared with the value held by the entity that was saved. So nuevo or
        ' actualizar must also fill it in on that entity.
        Dim leido As Pedidos_BE = dao.traerPedidoPorId(pedido.IDPEDIDO)
        Assert.Equal(pedido.NUMERO_PEDIDO, leido.NUMERO_PEDIDO)
        ' The entity never sets CODIGO_ESTADO, so the expected "10" has to come from the DAO's own
        ' writes.
        Assert.Equal("10", leido.CODIGO_ESTADO)
        Assert.Equal(354D, leido.IMPORTE_TOTAL)
        Assert.Equal(New Date(2031, 5, 10), leido.FECHA)
        Dim lineas As DataTable = dao.traerDetallePorId(pedido.IDPEDIDO)
        Assert.Equal(2, lineas.Rows.Count)
        ' The second line of the list is expected under secuencia 2. This means the lines are
        ' numbered from 1 in list order.
        Dim segunda As DataRow = lineas.Select("secuencia = 2")(0)
        ' The detail query treats the stored amount as tax-inclusive at 18%. For the second line:
        ' 236 / 1.18 = 200 net, and 200 × 0.18 = 36 tax. Rounding to two places absorbs any binary
        ' residue from the division.
        Assert.Equal(200D, Math.Round(CDec(segunda("importes")), 2))
        Assert.Equal(36D, Math.Round(CDec(segunda("IMPORTE_IMPUESTO")), 2))
        Assert.Equal(4D, CDec(segunda("cantidad")))
    End Sub

    ' Job 25: a company's orders are numbered from 10000 on, one after the other.
    <Fact>
    Public Sub Pedidos_DAO_numera_los_pedidos_de_la_empresa_desde_10000()
        Dim dao As New Pedidos_DAO
        ' A fresh random company has no orders yet. So its first order must take the starting
        ' number of the sequence.
        Dim empresa As Integer = Clave()
        Dim numeros As New List(Of Integer)
        ' Two orders in a row show both the starting value and the step of one.
        For i As Integer = 1 To 2
            Dim pedido As New Pedidos_BE With {.IDEMPRESA = empresa, .IDPEDIDO_TIPO = 1, .IDSUCURSAL = 2, .FECHA = New Date(2031, 5, 10),
                .FECHA_VENCIMIENTO = New Date(2031, 5, 20), .Detalles = New List(Of Pedidos_BE.DetalleBE)}
            Assert.True(dao.nuevo(pedido))
            ' The number is read straight from pedido_cabecera, filtered by the new id and the
            ' company. The test does not rely on the entity having been updated with it.
            numeros.Add(CInt(SqlServerStandIn.Ejecutar("SELECT numero_pedido FROM pedido_cabecera WHERE idpedido=@id AND idempresa=@e", "@id", pedido.IDPEDIDO, "@e", empresa)))
        Next

        Assert.Equal({10000, 10001}, numeros)
    End Sub

    ' Job 25: a dispatch of another company cannot be deleted from this one: its lines stay.
    <Fact>
    Public Sub Despachos_DAO_eliminar_no_borra_las_lineas_de_otra_empresa()
        Dim dao As New Despachos_DAO
        ' The detail line carries idempresa 2 to match the company under which the dispatch is
        ' created.
        Dim despacho As New Despachos_BE With {.Fecha = New Date(2031, 5, 10), .Glosa = "DESPACHO A TIENDA", .Detalles = New List(Of Despachos_BE.DetelleBE) From {
            New Despachos_BE.DetelleBE With {.Secuencia = 1, .Codigo_producto = "P" & Clave(), .Cantidad = 3D, .idempresa = 2, .glosa_detalle = ""}}}
        Try
            ' The dispatch is created under company 2. The setting is switched back before
            ' eliminar, so the delete runs as company 1.
            ConfigurationManager.AppSettings.Set("idempresa", "2")
            Assert.True(dao.nuevo(despacho))
            ConfigurationManager.AppSettings.Set("idempresa", "1")

            ' eliminar must report False when the dispatch belongs to another company, rather than
            ' claiming success.
            Assert.False(dao.eliminar(despacho.Codigo_despacho))

            ' The line is counted by dispatch code alone. A delete that reached the lines
            ' regardless of company would bring the count to 0.
            Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_despacho WHERE codigo_despacho=@d", "@d", despacho.Codigo_despacho)))
        Finally
            ' Restores company 1 even when an assertion above throws. Otherwise later tests in the
            ' Programa collection would run under company 2.
            ConfigurationManager.AppSettings.Set("idempresa", "1")
        End Try
    End Sub

    ' Job 26: a bank movement is saved with its detail lines under the next number of the account
    ' and read back.
    <Fact>
    Public Sub Movimiento_Cuenta_Banco_DAO_graba_el_movimiento_con_sus_lineas()
        ' A random account has no movements yet, so Nuevo numbers its movements from 1.
        Dim cuenta As String = "C" & Clave()
        ' Nuevo returns the movement number it assigns within the bank and account. Two calls on
        ' the same account must return 1 and then 2.
        Dim primero As Integer = Movimiento_Cuenta_Banco_DAO.Nuevo(Movimiento(cuenta, 1, 2), Nothing, Nothing)
        Dim segundo As Integer = Movimiento_Cuenta_Banco_DAO.Nuevo(Movimiento(cuenta, 1, 2), Nothing, Nothing)

        Assert.Equal(1, primero)
        Assert.Equal(2, segundo)
        ' The header is read with the same bank code "002" that the Movimiento helper sets.
        Dim leido As Movimiento_Cuenta_Banco_BE = Movimiento_Cuenta_Banco_DAO.Obtener_Cabecera("002", cuenta, segundo)
        Assert.Equal("E", leido.Ingreso_Egreso)
        Assert.Equal(250.5D, leido.Importe)
        Assert.Equal("PAGO A PROVEEDOR", leido.Descripcion)
        Assert.Equal(New Date(2031, 4, 2), leido.Fecha)
        Dim lineas As DataTable = Movimiento_Cuenta_Banco_DAO.Listar_Todos_Detalles("002", cuenta, segundo)
        Assert.Equal(2, lineas.Rows.Count)
        ' The line with secuencia 1 is expected to be listed as type "CUENTA", with the account
        ' number from the helper as its code.
        Assert.Equal("CUENTA", lineas.Select("secuencia = 1")(0)("tipo"))
        Assert.Equal("421101", lineas.Select("secuencia = 1")(0)("codigo"))
    End Sub

    ' Job 26: a detail line that cannot be written undoes the whole movement.
    <Fact>
    Public Sub Movimiento_Cuenta_Banco_DAO_no_deja_la_cabecera_si_falla_una_linea()
        Dim cuenta As String = "C" & Clave()

        ' Both detail lines get secuencia 1. The test expects this duplicate to make Nuevo throw
        ' partway through the lines.
        Assert.ThrowsAny(Of Exception)(Function() Movimiento_Cuenta_Banco_DAO.Nuevo(Movimiento(cuenta, 1, 1), Nothing, Nothing))

        ' Obtener_Cabecera on a missing movement is expected to return an entity whose Movimiento
        ' is 0. So 0 here means the header written before the failure was not kept.
        Assert.Equal(0, Movimiento_Cuenta_Banco_DAO.Obtener_Cabecera("002", cuenta, 1).Movimiento)
    End Sub

    ''' <summary>
    ''' Builds an expense movement with two detail lines whose sequence numbers the caller chooses.
    ''' Passing 1 and 2 gives a valid movement; passing 1 and 1 forces a failure. The line amounts
    ''' 200 + 50.5 add up to the header Importe of 250.5.
    ''' </summary>
    Private Shared Function Movimiento(ByVal cuenta As String, ByVal secuencia1 As Integer, ByVal secuencia2 As Integer) As Movimiento_Cuenta_Banco_BE
        ' Each line's dollar amount is its sol amount divided by the header exchange rate of 3.8.
        ' For example, 200 / 3.8 ≈ 52.63.
        Dim linea = Function(secuencia As Integer, importe As Decimal) New Movimiento_Cuenta_Banco_BE.DetalleBE With {
            .Secuencia = secuencia, .Cuenta = "421101", .DH = "D", .Glosa = "FACTURA", .Codigo_Moneda = "01", .Importe = importe,
            .Importe_Soles = importe, .Importe_Dolares = importe / 3.8D, .Fecha_Emision = New Date(2031, 4, 2), .Fecha_Vence = New Date(2031, 4, 2)}
        Return New Movimiento_Cuenta_Banco_BE With {.Codigo_Banco = "002", .Cuenta_Banco = cuenta, .Fecha = New Date(2031, 4, 2),
            .Fecha_Documento_Caja = New Date(2031, 4, 2), .Ingreso_Egreso = "E", .Descripcion = "PAGO A PROVEEDOR", .Tipo_Cambio = 3.8D,
            .Importe = 250.5D, .Codigo_Moneda = "01", .Automatico = "N", .Flag_Inicial = "N", .Anticipo_regularizacion = "N", .Responsable = "TESORERIA",
            .Detalles = New List(Of Movimiento_Cuenta_Banco_BE.DetalleBE) From {linea(secuencia1, 200D), linea(secuencia2, 50.5D)}}
    End Function

    ' Job 27: an account saved under its parent turns the parent into a non-last-level account.
    <Fact>
    Public Sub Plan_Contable_DAO_graba_la_cuenta_y_la_padre_deja_de_ser_ultimo_nivel()
        ' A random plan id keeps these accounts apart from any other chart of accounts in the
        ' database.
        Dim plan As Integer = Clave()
        ' The root account "42" is saved with an empty parent and its own flag set to last level.
        ' The next save has to clear that flag.
        Assert.True(Plan_Contable_DAO.Nuevo(Cuenta(plan, "42", ""), 0))
        ' Saving "421" under "42" is what must turn the parent into a non-last-level account.
        Assert.True(Plan_Contable_DAO.Nuevo(Cuenta(plan, "421", "42"), 0))

        ' Both accounts are read back from the same plan they were saved under.
        Dim padre As Plan_Contable_BE = Plan_Contable_DAO.Obtener("42", plan)
        Dim hija As Plan_Contable_BE = Plan_Contable_DAO.Obtener("421", plan)
        Assert.Equal("N", padre.Flag_UltimoNivel)
        Assert.Equal("S", hija.Flag_UltimoNivel)
        Assert.Equal("42", hija.Cuenta_Padre)
        Assert.Equal("CUENTA 421", hija.Descripcion)
        ' Nuevo is also expected to create an audit record and link it to the account.
        Assert.True(hija.IdAuditoria > 0)
    End Sub

    ' Job 27: with a parent that does not exist the new account is rolled back.
    <Fact>
    Public Sub Plan_Contable_DAO_no_graba_la_cuenta_sin_su_padre()
        ' A fresh plan guarantees that parent "60" does not exist.
        Dim plan As Integer = Clave()

        ' Nuevo must report False rather than throw when the parent is missing.
        Assert.False(Plan_Contable_DAO.Nuevo(Cuenta(plan, "601", "60"), 0))

        ' A count of 0 shows the account row was rolled back, not merely reported as failed.
        Assert.Equal(0, Plan_Contable_DAO.Contar_Registro("601", plan))
    End Sub

    ' Job 22: editing a preferential discount that has no brands left saves its new category lines
    ' and drops its former brand and feature lines.
    <Fact>
    Public Sub DescuentosPreferenciales_DAO_actualizar_sin_marcas_guarda_las_categorias_y_caracteristicas()
        ' The discount starts with one brand, one brand-category line and one feature line. Only
        ' the category line survives the edit.
        Dim dao As New DescuentosPreferenciales_DAO
        Dim persona As Integer = Clave()
        Dim descuento As New DescuentosPreferenciales_BE With {.idpersona = persona, .porc_descuento = 10D, .flag_por_tienda = "N", .codigo_estado = "01",
            .marcas = New List(Of DescuentosPreferenciales_BE.MarcasBE) From {New DescuentosPreferenciales_BE.MarcasBE With {.codigo_marca = "7", .porc_descuento = 5D}},
            .marca_categoria = New List(Of DescuentosPreferenciales_BE.MarcaCategoriaBE) From {New DescuentosPreferenciales_BE.MarcaCategoriaBE With {.codigo_marca = "7", .idcategoria = 1, .porc_descuento = 5D}},
            .marca_categoria_item = New List(Of DescuentosPreferenciales_BE.MarcasCategoriaItemBE) From {New DescuentosPreferenciales_BE.MarcasCategoriaItemBE With {.IDCARACTERISTICA = 3, .IDITEM = 4}}}
        ' nuevo writes the discount together with all three lists under the random person.
        Assert.True(dao.nuevo(descuento))

        ' Emptying the brand list is the case under test. The category line is kept and changed to
        ' category 2, and the feature list is emptied too.
        descuento.marcas.Clear()
        descuento.marca_categoria(0).idcategoria = 2
        descuento.marca_categoria_item.Clear()
        Assert.True(dao.actualizar(descuento))

        ' Counts the rows a table holds for this person. The table name is concatenated into the
        ' SQL, which is why it only ever receives the fixed names below.
        Dim contar = Function(tabla As String) CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM " & tabla & " WHERE idpersona=@p", "@p", persona))
        Assert.Equal(0, contar("M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA"))
        Assert.Equal(0, contar("M_PERSONAS_DESCUENTOS_PREFERENCIALES_CARACTERISTICA"))
        Assert.Equal(1, contar("M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA_CATEGORIA"))
        ' With exactly one category row left, the scalar query returns that row. It must hold the
        ' new category 2, not the old 1.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT idcategoria FROM M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA_CATEGORIA WHERE idpersona=@p", "@p", persona)))
    End Sub

    ' Job 25: a marked cheque is transferred to the bank and the account given for it.
    <Fact>
    Public Sub OrdenDistribucion_DAO_transferenciaCheques_graba_la_cuenta_del_cheque()
        ' The cheque starts untransferred, with no bank or account of its own.
        Dim cheque As Integer = NuevoCheque()

        ' The marking table asks for bank "002" and account "C07", which the assertions below then
        ' expect on the cheque row.
        Assert.True(OrdenDistribucion_DAO.transferenciaCheques(Cheques(cheque)))

        ' Trim guards against padding that a fixed-width column may add to the stored code.
        Assert.Equal("002", CStr(SqlServerStandIn.Ejecutar("SELECT codigo_banco FROM cheques_recibidos WHERE idcheque=@c", "@c", cheque)).Trim())
        Assert.Equal("C07", CStr(SqlServerStandIn.Ejecutar("SELECT cuenta_banco FROM cheques_recibidos WHERE idcheque=@c", "@c", cheque)).Trim())
    End Sub

    ' Job 25: transferring two marked cheques transfers both and says so.
    <Fact>
    Public Sub OrdenDistribucion_DAO_transferenciaCheques_de_dos_cheques_da_verdadero()
        Dim primero As Integer = NuevoCheque()
        Dim segundo As Integer = NuevoCheque()

        ' Both cheques are in one marking table, so a single call has to transfer each of them and
        ' still return True.
        Assert.True(OrdenDistribucion_DAO.transferenciaCheques(Cheques(primero, segundo)))

        ' Both ids are checked in one query. A count below 2 would mean the call stopped after the
        ' first cheque.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM cheques_recibidos WHERE idcheque IN (@a,@b) AND flag_transferido='S'", "@a", primero, "@b", segundo)))
    End Sub

    ' Job 25: a document moved to another order, whose order detail is updated afterwards, stays
    ' in the new order.
    <Fact>
    Public Sub OrdenDistribucion_DAO_actualizaKardexConNuevaOD_con_S_deja_el_documento_en_la_nueva_orden()
        ' Adds the iddistribucion column to cabecera_kardex when it is missing. The insert below
        ' writes that column, so this step has to come first.
        Actualizar_BD_DAO.Campo_Add_iddistribucion_cabecera_kardex()
        Dim antigua As Integer = Clave()
        Dim nueva As Integer = Clave()
        ' Only the old order gets a header row. The new order id exists only as a value passed to
        ' the DAO.
        SqlServerStandIn.Ejecutar("INSERT INTO inventarios_orden_distribucion_cabecera (iddistribucion,idempresa,idauditoria) VALUES (@d,1,@a)", "@d", antigua, "@a", Clave())
        ' The kardex entry is tied to the old order, and its identity is taken from SCOPE_IDENTITY
        ' in the same batch.
        Dim kardex As Integer = CInt(SqlServerStandIn.Ejecutar("INSERT INTO cabecera_kardex (idempresa,iddistribucion) VALUES (1,@d); SELECT CAST(SCOPE_IDENTITY() AS int)", "@d", antigua))

        ' With the flag "S", the document's kardex is moved to the new order. The old order's
        ' detail is then updated without pulling it back.
        Assert.True(OrdenDistribucion_DAO.actualizaKardexConNuevaOD(antigua, nueva, kardex, "S"))

        Assert.Equal(nueva, CInt(SqlServerStandIn.Ejecutar("SELECT iddistribucion FROM cabecera_kardex WHERE idkardex=@k", "@k", kardex)))
    End Sub

    ' Job 25: printing the settlement of an order that is not a delivery round lists its documents
    ' followed by the collections made on them.
    <Fact>
    Public Sub OrdenDistribucion_DAO_LiquidacionVentaPrint_con_reparto_N_lista_documentos_y_cobranzas()
        Dim od As Integer = Clave()
        ' The document is tied to the order, uses payment form "002", and returns its new
        ' transaction id.
        Dim transaccion As Integer = CInt(SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento (idempresa,codigo_documento,numero_serie,numero_documento,fecha_documento,nombre,codigo_estado,codigo_forpag,iddistribucion) " &
                                          "VALUES (1,'001',1,@n,@f,'CLIENTE UNO','01','002',@d); SELECT CAST(SCOPE_IDENTITY() AS int)", "@n", Clave(), "@f", New Date(2031, 7, 4), "@d", od))
        ' One line: 2 units × 10 = 20.
        SqlServerStandIn.Ejecutar("INSERT INTO detalle_documento (idtransaccion,secuencia,codigo_producto,cantidad,precio_unitario,importe_total) VALUES (@t,1,@p,2,10,20)", "@t", transaccion, "@p", "P" & Clave())
        ' A collection of 20 on the same document and order, so it settles the line in full.
        SqlServerStandIn.Ejecutar("INSERT INTO movimiento_documento (idtransaccion,movimiento,fecha,importe,documento_referencia,codigo_estado,iddistribucion,idempresa) VALUES (@t,1,@f,20,'0001','01',@d,1)", "@t", transaccion, "@f", New Date(2031, 7, 5), "@d", od)

        Dim tabla As DataTable = OrdenDistribucion_DAO.LiquidacionVentaPrint(od, "N")

        ' Two rows are expected: the document first and its collection after it. That order is why
        ' the collection is read from Rows(1).
        Assert.Equal(2, tabla.Rows.Count)
        Assert.Equal(20D, CDec(tabla.Rows(1)("importe_cobranza")))
    End Sub

    ' Job 25: the detailed settlement of an order counts only its documents that are not annulled.
    <Fact>
    Public Sub OrdenDistribucion_DAO_liquidacionRepartoDetallado_no_suma_los_documentos_anulados()
        Dim od As Integer = Clave()
        Dim producto As String = "P" & Clave()
        ' Two documents for the same product: one active with 2 units, and one with state "05" and
        ' 5 units. The expected totals show which of them is left out.
        For Each documento In {New With {.estado = "01", .cantidad = 2D}, New With {.estado = "05", .cantidad = 5D}}
            ' Both documents use payment form "001", so their quantities and amounts fall under
            ' the contado columns.
            Dim transaccion As Integer = CInt(SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento (idempresa,codigo_documento,numero_serie,numero_documento,fecha_documento,nombre,codigo_estado,codigo_forpag,iddistribucion) " &
                                              "VALUES (1,'001',1,@n,@f,'CLIENTE UNO',@e,'001',@d); SELECT CAST(SCOPE_IDENTITY() AS int)", "@n", Clave(), "@f", New Date(2031, 7, 4), "@e", documento.estado, "@d", od))
            ' The line amount is quantity × 10, giving 20 for the active document and 50 for the
            ' other.
            SqlServerStandIn.Ejecutar("INSERT INTO detalle_documento (idtransaccion,secuencia,codigo_producto,cantidad,precio_unitario,importe_total) VALUES (@t,1,@p,@c,10,@i)",
                                      "@t", transaccion, "@p", producto, "@c", documento.cantidad, "@i", documento.cantidad * 10D)
        Next

        Dim tabla As DataTable = OrdenDistribucion_DAO.liquidacionRepartoDetallado(od)

        ' Both documents share one product, so a single row is expected. It holds 2 units and 20,
        ' not the 7 units and 70 that counting both would give.
        Assert.Equal(1, tabla.Rows.Count)
        Assert.Equal(2D, CDec(tabla.Rows(0)("cantidad_contado")))
        Assert.Equal(20D, CDec(tabla.Rows(0)("importe_contado")))
    End Sub

    ' Job 25: the daily cash summary of a past date gives each salesman the advances of that date's
    ' year, not those of other years.
    <Fact>
    Public Sub OrdenDistribucion_DAO_resumenLiquidacionCajaDiario_da_los_adelantos_del_anio_de_la_fecha()
        ' The seller's identity document is what links him to the voucher lines below, through
        ' their analitico column.
        Dim vendedor As Integer = Clave()
        Dim documento As String = "D" & Clave()
        ' The day comes from Clave(1, 29) and ranges from 1 to 28. The date stays valid while
        ' still varying between runs.
        Dim fecha As New Date(2019, 3, Clave(1, 29))
        ' Random account and bank codes let the summary be filtered to this test's distribution
        ' header alone.
        Dim cuenta As String = "C" & Clave(10, 99)
        Dim banco As String = "B" & Clave(10, 99)
        SqlServerStandIn.Ejecutar("INSERT INTO clientes_vendedores (idvendedor,vendedor,documento_identidad) VALUES (@v,@n,@i)", "@v", vendedor, "@n", "VENDEDOR " & vendedor, "@i", documento)
        ' The settlement on the chosen date ties the seller to the bank and account the summary is
        ' asked for.
        SqlServerStandIn.Ejecutar("INSERT INTO inventarios_orden_distribucion_cabecera (iddistribucion,idempresa,idvendedor,fecha_liquidacion,total_efectivo,total_noefectivo,por_rendir,cuenta_banco,codigo_banco) " &
                                  "VALUES (@d,1,@v,@f,100,0,0,@c,@b)", "@d", Clave(), "@v", vendedor, "@f", fecha, "@c", cuenta, "@b", banco)
        ' One advance of 300 falls in the settlement year and one of 50 falls in the next year. An
        ' answer of 350 would mean the year was ignored; 300 means only that year was taken.
        For Each adelanto In {New With {.fecha = New Date(2019, 1, 10), .importe = 300D}, New With {.fecha = New Date(2020, 1, 10), .importe = 50D}}
            Dim voucher As Integer = Clave()
            SqlServerStandIn.Ejecutar("INSERT INTO cabecera_voucher (idvoucher,idempresa,anio,mes,fecha,anulado) VALUES (@id,1,@a,1,@f,'N')", "@id", voucher, "@a", adelanto.fecha.Year, "@f", adelanto.fecha)
            ' Each advance is a credit ("H") line on account "122", whose analitico is the
            ' seller's identity document.
            SqlServerStandIn.Ejecutar("INSERT INTO detalle_voucher (idvoucher,secuencia,cuenta,analitico,dh,importe_soles) VALUES (@id,1,'122',@i,'H',@m)", "@id", voucher, "@i", documento, "@m", adelanto.importe)
        Next

        ' The row is picked by the seller's name. The name is built from an integer, so the filter
        ' text holds no quote that could break it.
        Dim fila As DataRow = OrdenDistribucion_DAO.resumenLiquidacionCajaDiario(fecha, banco, cuenta).Select("vendedor = 'VENDEDOR " & vendedor & "'")(0)

        Assert.Equal(300D, CDec(fila("ADELANTOS")))
    End Sub

    ''' <summary>
    ''' Inserts a company-1 cheque of 500 marked as not transferred. It returns its identity, read
    ''' with SCOPE_IDENTITY in the same batch.
    ''' </summary>
    Private Shared Function NuevoCheque() As Integer
        Return CInt(SqlServerStandIn.Ejecutar("INSERT INTO cheques_recibidos (idempresa,banco,importe,codigo_moneda,flag_transferido) VALUES (1,'BANCO DEL CLIENTE',500,'01','N'); " &
                                              "SELECT CAST(SCOPE_IDENTITY() AS int)"))
    End Function

    ''' <summary>
    ''' Builds the marking table that transferenciaCheques reads. It has one row per id, each marked
    ''' "S" in "ok", with bank "002" and account "C07". The columns are added without a type, so
    ''' every value is stored as text, including the ids.
    ''' </summary>
    Private Shared Function Cheques(ParamArray ids As Integer()) As DataTable
        Dim tabla As New DataTable
        For Each columna As String In {"ok", "idcheque", "codigo_banco", "cuenta_banco"}
            tabla.Columns.Add(columna)
        Next
        For Each id As Integer In ids
            tabla.Rows.Add("S", id, "002", "C07")
        Next
        Return tabla
    End Function

    ' Job 18: the document list asked for a product gives the documents that have a line of it.
    <Fact>
    Public Sub Documento_Caja_DAO_ListaCabecera_Documento_filtra_por_producto()
        Dim producto As String = "P" & Clave()
        ' Saves the current idsucursal, which the Finally block puts back after the test switches
        ' to branch 1.
        Dim sucursal As String = ConfigurationManager.AppSettings("idsucursal")
        Try
            ConfigurationManager.AppSettings.Set("idsucursal", "1")
            Dim transacciones As New List(Of Integer)
            ' Two documents on the same date: one with the product asked for, and one with a
            ' different random product. Only the first may be listed.
            For Each codigo As String In {producto, "P" & Clave()}
                Dim transaccion As Integer = CInt(SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento (idempresa,idsucursal,codigo_documento,numero_serie,numero_documento,fecha_documento,nombre,codigo_estado) " &
                                                  "VALUES (1,1,'001',1,@n,@f,'CLIENTE UNO','01'); SELECT CAST(SCOPE_IDENTITY() AS int)", "@n", Clave(), "@f", New Date(2031, 7, 4)))
                SqlServerStandIn.Ejecutar("INSERT INTO detalle_documento (idtransaccion,secuencia,codigo_producto,cantidad) VALUES (@t,1,@p,1)", "@t", transaccion, "@p", codigo)
                transacciones.Add(transaccion)
            Next

            ' The range is a single day, and document code "001" matches both inserted documents.
            ' Only the product filter can tell them apart.
            Dim lista As DataTable = Documento_Caja_DAO.ListaCabecera_Documento(producto, New Date(2031, 7, 4), New Date(2031, 7, 4), "001")

            Assert.Equal(1, lista.Rows.Count)
            Assert.Equal(transacciones(0), CInt(lista.Rows(0)("idtransaccion")))
        Finally
            ' Puts back whatever idsucursal held before, which may be Nothing, so later tests see
            ' the setting unchanged.
            ConfigurationManager.AppSettings.Set("idsucursal", sucursal)
        End Try
    End Sub

    ' Job 27: the accounts of a product line are read for the chart of accounts asked for.
    <Fact>
    Public Sub LineaContable_DAO_traerCuentasPorID_da_las_cuentas_del_plan_pedido()
        Dim linea As Integer = Clave()
        ' The same line gets sales account "701" under plan 1 and "702" under plan 2.
        For Each plan As Integer In {1, 2}
            SqlServerStandIn.Ejecutar("INSERT INTO M_TIPO_PRODUCTO_CUENTA_ANIO (tipo_producto,idplancontable,cuenta_vta) VALUES (@t,@p,@c)", "@t", linea, "@p", plan, "@c", "70" & plan)
        Next

        ' Asking for plan 2 must return only that plan's row, so exactly one row holding "702" is
        ' expected.
        Dim cuentas As DataTable = New LineaContable_DAO().traerCuentasPorID(linea, 2)

        Assert.Equal(1, cuentas.Rows.Count)
        Assert.Equal("702", cuentas.Rows(0)("cuenta_vta"))
    End Sub

    ''' <summary>
    ''' Builds an account for the given plan with every flag filled. Each account, parent included,
    ''' starts as last level "S", so any "N" read back must come from the DAO. The description is
    ''' "CUENTA " followed by the number, which the tests compare against.
    ''' </summary>
    Private Shared Function Cuenta(ByVal plan As Integer, ByVal numero As String, ByVal padre As String) As Plan_Contable_BE
        Return New Plan_Contable_BE With {.IdPlanContable = plan, .Cuenta = numero, .Cuenta_Padre = padre, .Descripcion = "CUENTA " & numero,
            .Flag_UltimoNivel = "S", .Monetaria = "N", .Documento_Obligatorio = "N", .Auxiliar_Obligatorio = "N", .CC_Obligatorio = "N",
            .FecVen_Obligatorio = "N", .Moneda = "S", .Codigo_Moneda = "01", .Cuenta_PDT = numero, .Flag_Automatico = "N", .Tipo_Cuenta = 1,
            .Anexo_Obligatorio = "N", .Debe_Auto = "", .Haber_Auto = "", .Codigo_Funcion = "", .Codigo_Naturaleza = ""}
    End Function

    ' Job 28: the sales summary report sums the lines of each document of the company in the
    ' period, and its layout comes empty under the report's table name.
    <Fact>
    Public Sub resumenVentaDAO_suma_las_lineas_de_cada_documento()
        ' A fresh company, so the report period holds only this test's document for it.
        Dim empresa As Integer = Clave()
        SqlServerStandIn.Ejecutar("INSERT INTO empresas (idempresa,empresa,ruc) VALUES (@e,'EMPRESA REPORTE','20100000001')", "@e", empresa)
        ' Returns the identity of the single document, which the two lines below attach to.
        Dim transaccion As Integer = CInt(SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento (idempresa,codigo_documento,numero_documento,fecha_documento,nombre,codigo_estado) " &
                                  "VALUES (@e,'067',15,@f,'CLIENTE UNO','01'); SELECT CAST(SCOPE_IDENTITY() AS int)", "@e", empresa, "@f", New Date(2031, 6, 3)))
        ' Two lines of 100 + 18 = 118 each. Summed per document, they give subtotal 200, tax 36
        ' and total 236.
        For i As Integer = 1 To 2
            SqlServerStandIn.Ejecutar("INSERT INTO detalle_documento (idtransaccion,secuencia,codigo_producto,cantidad,importe_subtotal,importe_impuesto,importe_total) VALUES (@t,@s,'P1',1,100,18,118)",
                                      "@t", transaccion, "@s", i)
        Next

        ' The period covers the whole month that holds the document's date, and the company is the
        ' fresh one.
        Dim filas As DataTable = resumenVentaDAO.listaVentasPorFecha(New Date(2031, 6, 1), New Date(2031, 6, 30), empresa, 0)

        Assert.Equal(1, filas.Rows.Count)
        Assert.Equal("EMPRESA REPORTE", filas.Rows(0)("empresa"))
        Assert.Equal(200D, CDec(filas.Rows(0)("subtotal")))
        Assert.Equal(36D, CDec(filas.Rows(0)("iva")))
        Assert.Equal(236D, CDec(filas.Rows(0)("total")))
        ' resumenVenta is expected to return only the report layout. Its first table is named
        ' "resumenVentas", has no rows, and has a "total" column.
        Dim diseno As DataSet = resumenVentaDAO.resumenVenta()
        Assert.Equal("resumenVentas", diseno.Tables(0).TableName)
        Assert.Equal(0, diseno.Tables(0).Rows.Count)
        Assert.True(diseno.Tables(0).Columns.Contains("total"))
    End Sub

    ' Job 29: a production order is saved with its products and read back.
    <Fact>
    Public Sub Produccion_DAO_graba_la_orden_con_sus_productos()
        Dim dao As New Produccion_DAO
        ' Several dates are given as yyyyMMdd text, while FECHA_INICIO and FECHA_CIERRE are Date
        ' values. PRODUCCION is also text.
        Dim orden As New Produccion_BE With {.TIPO_AUXILIAR = "01", .CODIGO_AUXILIAR = "A" & Clave(), .FECHA_INICIO = New Date(2031, 3, 1),
            .FECHA_CIERRE = New Date(2031, 3, 31), .PRODUCCION = "150", .GLOSA = "POLOS TEMPORADA", .CODIGO_ESTADO = "01", .IdFase = 1,
            .Fecha_Inicio_Fase = "20310301", .NUMERO_LOTES = "3", .TIPO_CAMBIO = 3.8D, .FECHA_TERMINO_PROYECTADO = "20310325",
            .FECHA_CIERRE_USER = "20310331", .FECHA_EXTORNO = "20310331", .CODIGO_MARCA = "01", .ANIO = 2031, .ORDEN = 1, .FLAG_GASTOFABRIL = "N",
            .DETALLES = New List(Of Produccion_BE.DetalleBE) From {
                New Produccion_BE.DetalleBE With {.CODIGO_PRODUCTO = "POLO-S", .PRODUCCION = "100"},
                New Produccion_BE.DetalleBE With {.CODIGO_PRODUCTO = "POLO-M", .PRODUCCION = "50"}}}

        ' nuevo returns the new order id rather than a Boolean. A value above 0 marks success.
        Dim idot As Integer = dao.nuevo(orden)

        Assert.True(idot > 0)
        Dim leida As Produccion_BE = dao.traerPorID(idot)
        Assert.Equal(idot, leida.IDOT)
        Assert.Equal("POLOS TEMPORADA", leida.GLOSA)
        Assert.Equal("150", leida.PRODUCCION)
        Assert.Equal(New Date(2031, 3, 1), leida.FECHA_INICIO)
        Assert.Equal(1, leida.IdFase)
        Dim productos As DataTable = dao.traerDetallePorID(idot)
        Assert.Equal(2, productos.Rows.Count)
        ' The product "POLO-M" is expected to keep its quantity as the text "50".
        Assert.Equal("50", productos.Select("codigo_producto = 'POLO-M'")(0)("produccion"))
    End Sub

    ' Job 31: a year without tax rates takes the previous year's rates the first time one is read.
    <Fact>
    Public Sub Parametro_DAO_copia_las_tasas_del_anio_anterior()
        ' A year between 3000 and 8999 has no rates of its own. Only the previous year, anio − 1,
        ' is seeded below.
        Dim anio As Integer = Clave(3000, 9000)
        For mes As Integer = 1 To 2
            ' Two months of the previous year, each with tax 18 and UIT 5000 + month: 5001 for
            ' month 1 and 5002 for month 2.
            SqlServerStandIn.Ejecutar("INSERT INTO sys_parametros (anio,mes,tasa_igv,uit) VALUES (@a,@m,18,@u)", "@a", anio - 1, "@m", mes, "@u", 5000 + mes)
        Next

        ' The first read for the new year must copy the rates and return month 2's value, 5000 + 2
        ' = 5002.
        Assert.Equal(5002D, Parametro_DAO.Obtener_Variable(anio, 2, "uit"))

        ' After that first read, both months of the previous year are expected to exist for the
        ' new year.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM sys_parametros WHERE anio=@a", "@a", anio)))
        ' Month 1 is read from the copied rows and must keep the tax rate of 18.
        Assert.Equal(18D, Parametro_DAO.Obtener_Variable(anio, 1, "tasa_igv"))
    End Sub

    ' Job 32: a help-desk ticket is opened with its audit record and read back.
    <Fact>
    Public Sub IncidenteTicket_DAO_abre_el_ticket_y_lo_lee()
        ' The random user code lets the new ticket be found by user, because the ticket number is
        ' assigned by the DAO.
        Dim usuario As String = "T" & Clave()
        Dim ticket As New IncidenteTicket_BE With {.IdIncidente = 4, .IdSucursal = 12, .IdPersonaEmpleado = 7, .Tecnico = "SOPORTE",
            .Estado = "06", .FechaEmision = New Date(2031, 2, 1, 9, 30, 0), .DescripcionFechaEmision = "NO IMPRIME LA TICKETERA",
            .FechaEstimadaFin = New Date(2031, 2, 3), .FechaFinTecnico = New Date(2031, 2, 2), .FechaAceptacionSolic = New Date(2031, 2, 2),
            .IdEmpresa = 1, .Codigo_Usuario = usuario}

        ' The second argument is an empty DataTable.
        Assert.True(IncidenteTicket_DAO.Nuevo(ticket, New DataTable()))

        ' The query reads back the number under which the ticket was stored. Obtener is then
        ' called with it.
        Dim numero As Integer = CInt(SqlServerStandIn.Ejecutar("SELECT ticket FROM mantenimiento_tickets WHERE codigo_usuario=@u", "@u", usuario))
        Dim leido As IncidenteTicket_BE = IncidenteTicket_DAO.Obtener(numero)
        Assert.Equal("NO IMPRIME LA TICKETERA", leido.DescripcionFechaEmision)
        Assert.Equal(New Date(2031, 2, 1, 9, 30, 0), leido.FechaEmision)
        Assert.Equal(12, leido.IdSucursal)
        ' The ticket is expected to be linked to an audit record created along with it.
        Assert.True(leido.IdAuditoria > 0)
    End Sub

    ' Job 15: the schema upgrade creates M_TIPO_PRODUCTO with its 'N' defaults, so a new product
    ' type reads 'N' in its flags.
    <Fact>
    Public Sub Actualizar_BD_DAO_crea_tipo_producto_con_sus_valores_por_defecto()
        Dim tipo As Integer = Clave()
        ' Dropping the table forces the upgrade step down the path that creates it.
        SqlServerStandIn.Ejecutar("DROP TABLE M_TIPO_PRODUCTO")
        Assert.True(Actualizar_BD_DAO.Tabla_Add_M_Tipo_Producto())

        ' The insert leaves the flag columns out, so they can only get values from the column
        ' defaults.
        SqlServerStandIn.Ejecutar("INSERT INTO m_tipo_producto (tipo_producto,descripcion) VALUES (@t,'SERVICIO')", "@t", tipo)

        Assert.Equal("N", SqlServerStandIn.Ejecutar("SELECT flag_predeterminado FROM m_tipo_producto WHERE tipo_producto=@t", "@t", tipo))
        Assert.Equal("N", SqlServerStandIn.Ejecutar("SELECT flag_requiere_proveedor FROM m_tipo_producto WHERE tipo_producto=@t", "@t", tipo))
    End Sub

    ' Job 15: a proforma table that already has five of the six amount columns gets the sixth.
    <Fact>
    Public Sub Actualizar_BD_DAO_agrega_a_la_proforma_la_columna_que_le_falta()
        ' Only IMPORTE_TOTAL is removed. The other amount columns stay, so the step must add just
        ' the one that is missing.
        SqlServerStandIn.Ejecutar("ALTER TABLE compras_proforma_proveedor DROP COLUMN IMPORTE_TOTAL")

        Assert.True(Actualizar_BD_DAO.Campo_add_IMPORTE_TOTAL_compras_proforma_proveedor())

        ' Existe_Campo returns 1 when the column exists in the table.
        Assert.Equal(1, EntityMapper.Existe_Campo("IMPORTE_TOTAL", "compras_proforma_proveedor"))
    End Sub

    ' Job 15: FormatNum is found among the database's functions, so the upgrade does not create it again.
    <Fact>
    Public Sub Actualizar_BD_DAO_halla_FormatNum_y_no_la_crea_de_nuevo()
        ' The function must already exist before the upgrade runs. Funcion_Add_FormatNum is then
        ' expected to return True without creating it.
        Assert.Equal(1, EntityMapper.Existe_Funcion("FormatNum"))
        Assert.True(Actualizar_BD_DAO.Funcion_Add_FormatNum())
    End Sub

    ' Job 15: the instalment table is created with its foreign keys where it does not exist yet.
    <Fact>
    Public Sub Actualizar_BD_DAO_crea_la_tabla_de_cuotas_de_caja()
        ' Dropping the table makes the upgrade create it again, foreign keys included.
        SqlServerStandIn.Ejecutar("DROP TABLE MOVIMIENTO_CAJAVENTA_CUOTAS")

        Assert.True(Actualizar_BD_DAO.Tabla_Add_Movimiento_CajaVenta_Cuotas())

        Assert.Equal(1, Actualizar_BD_DAO.Existe_Tabla("MOVIMIENTO_CAJAVENTA_CUOTAS"))
    End Sub

    ' Job 15: the same for the entity mapper's upgrade step.
    <Fact>
    Public Sub EntityMapper_crea_la_tabla_de_cuotas_de_caja()
        ' Same setup as the Actualizar_BD_DAO test above. The table is dropped so that the
        ' EntityMapper step has to create it.
        SqlServerStandIn.Ejecutar("DROP TABLE MOVIMIENTO_CAJAVENTA_CUOTAS")

        Assert.True(EntityMapper.Tabla_Add_Movimiento_CajaVenta_Cuotas())

        Assert.Equal(1, EntityMapper.Existe_Tabla("MOVIMIENTO_CAJAVENTA_CUOTAS"))
    End Sub

    ' Job 22: a campaign's label shows its discount with the two decimals of the query's decimal(9,2).
    <Fact>
    Public Sub PromocionesCampanias_DAO_muestra_el_descuento_con_dos_decimales()
        Dim campania As Integer = Clave()
        ' A whole 15 is stored, so the two decimals in the label must come from the query's
        ' formatting.
        SqlServerStandIn.Ejecutar("INSERT INTO promocion_campania (idcampania,descripcion,porc_descuento,codigo_estado) VALUES (@c,'VERANO',15,'01')", "@c", campania)

        Dim fila As DataRow = PromocionesCampanias_DAO.traerCampanias().Select("idcampania = " & campania)(0)

        ' The label is the description, a space, the discount with two decimals, and " %".
        Assert.Equal("VERANO 15.00 %", fila("descripcion"))
    End Sub

    ' Job 21: a new family sets its buyer on its lines in transactions of their own, beside the open
    ' transaction of the family's insert; they go through at once and all of it stays.
    <Fact>
    Public Sub FamiliaCategoria_DAO_Nuevo_pone_el_comprador_en_sus_lineas_al_instante()
        Dim familia As Integer = Clave()
        ' A plan for the current year, with the family's id as plan id and company 1, is prepared
        ' before the family is created.
        SqlServerStandIn.Ejecutar("INSERT INTO plan_contable_empresa_anio (idplancontable,anio,idempresa) VALUES (@p,@a,1)", "@p", familia, "@a", CStr(Now.Year))
        ' One existing line of the family, which must receive the buyer.
        SqlServerStandIn.Ejecutar("INSERT INTO familia_lineas (idcategoria,idlinea,linea) VALUES (@f,1,'POLOS')", "@f", CStr(familia))
        ' The timer starts before Nuevo, so the elapsed time includes any wait caused by a lock
        ' between the family's transaction and the line updates.
        Dim reloj As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()

        ' Nuevo returns the family id as text. The True argument is passed along with the entity.
        Assert.Equal(CStr(familia), FamiliaCategoria_DAO.Nuevo(New Familia_Categoria_BE With {.Idcategoria = familia, .Categoria = "CABALLEROS", .Codigo_Estado = "01", .Usuario_comprador = "COMPRAS1"}, True))

        ' A call that blocked on its own open transaction would run past the 5-second bound, or
        ' time out before reaching it.
        Assert.InRange(reloj.Elapsed.TotalSeconds, 0, 5)
        Assert.Equal("CABALLEROS", SqlServerStandIn.Ejecutar("SELECT categoria FROM familia_categorias WHERE idcategoria = @f", "@f", CStr(familia)))
        Assert.Equal("COMPRAS1", SqlServerStandIn.Ejecutar("SELECT usuario_comprador FROM familia_lineas WHERE idcategoria = @f", "@f", CStr(familia)))
    End Sub

    ' Job 22: the promotion engine's batch (a table variable of the promotions active today) lists
    ' the branch's promotion of today with its DNI list, and leaves out the one that ended yesterday
    ' and the one of another branch.
    <Fact>
    Public Sub MotorPromociones_DAO_lista_las_de_hoy_de_la_sucursal()
        Dim sucursal As Integer = Clave()
        ' Three consecutive ids: the expired promotion, the one of another branch, and today's.
        ' The first id also serves as the promotion type id shared by all three.
        Dim vencida As Integer = Clave(), otra As Integer = vencida + 1, hoy As Integer = vencida + 2
        SqlServerStandIn.Ejecutar("INSERT INTO promocion_motor_tipo_promocion (idtipo_promocion,tipo_promocion,porc_descuento_minimo) VALUES (@t,'Descuento',10)", "@t", vencida)
        For Each motor As Integer In {vencida, otra, hoy}
            SqlServerStandIn.Ejecutar("INSERT INTO promocion_motor_cabecera (idmotor,idtipo_promocion,descripcion,codigo_estado,fecha_inicio,fecha_fin) VALUES (@m,@t,'DIA DEL PADRE','01',@i,@f)",
                                      "@m", motor, "@t", vencida, "@i", Date.Today.AddDays(-5), "@f", Date.Today.AddDays(If(motor = vencida, -1, 1)))
            ' Only the "otra" promotion is placed in the next branch id, so it must drop out of
            ' the branch query.
            SqlServerStandIn.Ejecutar("INSERT INTO promocion_motor_sucursales (idmotor,idempresa,idsucursal) VALUES (@m,1,@s)", "@m", motor, "@s", If(motor = otra, sucursal + 1, sucursal))
        Next
        ' Today's promotion enables only the DNI flag, so its DNI list is the only detail expected
        ' on it.
        SqlServerStandIn.Ejecutar("INSERT INTO promocion_motor_parametros (idmotor,idmotor_parametro,flag_categorias,flag_acumula_puntos,flag_lista_productos,flag_marca,flag_temporadas,flag_tipocompra,flag_lista_negra,flag_convenios,flag_tipo_compra,flag_global,flag_dni) " &
                                  "VALUES (@m,@m,'N','N','N','N','N','N','N','N','N','N','S')", "@m", hoy)
        SqlServerStandIn.Ejecutar("INSERT INTO promocion_motor_dni (idmotor,secuencia,numero_identidad,idpersona,descuento) VALUES (@m,1,'45454545',7,20)", "@m", hoy)

        ' Assert.Single fails if the expired or the other-branch promotion also appears.
        Dim promocion As MotorPromociones_BE = Assert.Single(New MotorPromociones_DAO().TraerPromocionesDelDiaPorSucursal(1, sucursal))

        Assert.Equal(hoy, promocion.IDMOTOR)
        Assert.Equal("45454545", Assert.Single(promocion.DNI).NUMERO_IDENTIDAD)
    End Sub

    ' Job 28: the shop payments report finds a sale of the period whether the period is a week or
    ' the whole month (the dates reach the server as month-first text), and gives its date as text.
    <Fact>
    Public Sub RPTComercial_DAO_RptPagoTienda_halla_la_venta_de_la_semana_y_del_mes()
        ' A random branch, combined with the T1.idsucursal filter, limits the report to this
        ' test's sale.
        Dim sucursal As Integer = Clave()
        Dim transaccion As Integer = CInt(SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento (idempresa,idsucursal,codigo_documento,numero_serie,numero_documento,fecha_documento,importe_total,codigo_estado) " &
                                  "VALUES (1,@s,'067',1,77,@f,118,'03'); SELECT CAST(SCOPE_IDENTITY() AS int)", "@s", sucursal, "@f", New Date(2031, 4, 10)))
        ' One payment of 118 with payment form "001", matching the document total.
        SqlServerStandIn.Ejecutar("INSERT INTO movimiento_documento (idtransaccion,movimiento,codigo_forma_pagoventa,importe) VALUES (@t,1,'001',118)", "@t", transaccion)
        Dim dao As New RPTComercial_DAO
        ' The filter is text appended to the report's query. It refers to the alias T1 and holds
        ' only an integer.
        Dim filtro As String = " AND T1.idsucursal = " & sucursal

        ' Both ranges contain the sale's day, so each call must return it. The week result is then
        ' used for the field checks.
        Dim semana As DataTable = dao.RptPagoTienda(filtro, New Date(2031, 4, 5), New Date(2031, 4, 11))
        Dim mes As DataTable = dao.RptPagoTienda(filtro, New Date(2031, 4, 1), New Date(2031, 4, 30))

        Assert.Equal(1, mes.Rows.Count)
        Assert.Equal(transaccion, Assert.Single(semana.Rows.Cast(Of DataRow)())("IDTRANSACCION"))
        ' The date is expected as dd/MM/yyyy text, not as a Date value.
        Assert.Equal("10/04/2031", semana.Rows(0)("FECHA_DOCUMENTO"))
        ' The expected document text puts series 1 as "001" and number 77 padded to eight digits.
        Assert.Equal("F001-00000077", semana.Rows(0)("DOCUMENTO"))
        Assert.Equal(118D, CDec(semana.Rows(0)("IMPORTE")))
    End Sub

    ' Job 32: a file attached in a transaction, as the purchase order attaches its files, keeps its
    ' bytes and its name.
    <Fact>
    Public Sub Adjuntar_DAO_guarda_el_archivo_y_lo_lista_igual()
        ' The stored and listed archivo is compared element by element with this array. Any change
        ' in length or content fails the test.
        Dim bytes As Byte() = {37, 80, 68, 70, 0, 255, 10}
        Dim adjunto As New Adjuntar_BE With {.Detalles = New List(Of Adjuntar_BE.DetalleBE) From {
            New Adjuntar_BE.DetalleBE With {.Secuencia = 1, .Archivo = bytes, .Nombre_Archivo = "cotizacion.pdf"}}}
        Dim id As Integer
        ' The connection and transaction are opened here, so Nuevo must write through the given
        ' transaction rather than its own.
        Using cn As New SqlClient.SqlConnection(General.Conexion())
            cn.Open()
            Using tr As SqlClient.SqlTransaction = cn.BeginTransaction()
                id = Adjuntar_DAO.Nuevo(adjunto, "COMPRAS_ORDEN_CABECERA", tr)
                ' Without this commit, disposing the SqlTransaction would roll the attachment
                ' back, and the listing below would find nothing.
                tr.Commit()
            End Using
        End Using

        Assert.True(id > 0)
        ' Exactly one detail row must come back for the new id.
        Dim fila As DataRow = Assert.Single(Adjuntar_DAO.Listar_Todos_Detalles(id).Rows.Cast(Of DataRow)())
        Assert.Equal(bytes, CType(fila("archivo"), Byte()))
        Assert.Equal("cotizacion.pdf", fila("nombre_archivo"))
    End Sub

    ' Job 32: the history of a sale lists its creation, with who made it and where.
    <Fact>
    Public Sub Auditoria_DAO_lista_la_creacion_de_la_venta()
        ' A document that has only creation data, so its history is expected to hold a single
        ' creation entry.
        Dim transaccion As Integer = CInt(SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento (idempresa,codigo_documento,usuario_creacion,maquina_creacion,fecha_creacion,glosa) " &
                                  "VALUES (1,'067','CAJERO1','CAJA-01',@f,'VENTA MOSTRADOR'); SELECT CAST(SCOPE_IDENTITY() AS int)", "@f", New Date(2031, 4, 10, 9, 0, 0)))

        Dim historia As DataTable = Auditoria_DAO.Listar_Todos_Movimientos_IdTransaccion(transaccion)

        Dim creacion As DataRow = Assert.Single(historia.Rows.Cast(Of DataRow)())
        ' The state label is expected in upper case and with its accent, as written.
        Assert.Equal("CREACIÓN", creacion("estado"))
        Assert.Equal("CAJERO1", creacion("usuario"))
        Assert.Equal(New Date(2031, 4, 10, 9, 0, 0), creacion("fecha"))
    End Sub

    ' A phase with no responsables yet is saved (the empty batch of
    ' responsables is not run).
    <Fact>
    Public Sub Fases_DAO_Nuevo_graba_la_fase_sin_responsables()
        ' A random suffix makes the phase name unlikely to repeat, so the count below sees only
        ' this insert.
        Dim fase As String = "CORTE " & Clave()

        ' detalles is an empty list, which is the case under test.
        Assert.True(Fases_DAO.Nuevo(New Fases_BE With {.Fase = fase, .Flag_Desarrollo = "N", .Flag_Produccion = "S", .Codigo_Estado = "01",
                                                       .orden = 1, .detalles = New List(Of Fases_BE.DetalleBE)}))

        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM ProduccionFases WHERE fase = @f", "@f", fase)))
    End Sub

    ' The family tree of the SUNAT categories lists a line under its category.
    <Fact>
    Public Sub Familia_Categoria_SegmentoSUNAT_DAO_Listar_Todos_lista_las_lineas()
        ' The category is a two-digit code from Clave(10, 99). The line code is "L" plus a random
        ' key.
        Dim categoria As String = CStr(Clave(10, 99)), linea As String = "L" & Clave()
        SqlServerStandIn.Ejecutar("INSERT INTO m_familia_lineas (codigo_categoria,codigo_linea,linea,codigo_estado,abreviado,idauditoria) VALUES (@c,@l,'POLOS','01','PO',7)",
                                  "@c", categoria, "@l", linea)

        Dim arbol As DataTable = Familia_Categoria_SegmentoSUNAT_DAO.Listar_Todos(False)

        ' The tree's code joins category and line with a dot. A line sits at level 2 and carries
        ' its abbreviation.
        Dim fila As DataRow = Assert.Single(arbol.Select("familia_codigo = '" & categoria & "." & linea & "'"))
        Assert.Equal(2, CInt(fila("nivel")))
        Assert.Equal("PO", fila("abreviado"))
    End Sub

    ' Job 21: a new SUNAT segment is stored under the code it is given, or else under the next
    ' code, and that code is returned.
    <Fact>
    Public Sub Familia_Categoria_SegmentoSUNAT_DAO_Nuevo_graba_y_devuelve_el_codigo()
        ' A random code and name let the rows of this test be found by code.
        Dim dado As String = CStr(Clave()), nombre As String = "SEGMENTO " & Clave()

        ' With True, the given code must be used and returned unchanged.
        Assert.Equal(dado, Familia_Categoria_SegmentoSUNAT_DAO.Nuevo(New Familia_SegmentoSUNAT_BE With {.Codigo_Segmento = dado, .Segmento_SUNAT = nombre, .Codigo_Estado = "01"}, True))
        ' With False and no code, Nuevo picks the next code itself and returns it.
        Dim siguiente As String = Familia_Categoria_SegmentoSUNAT_DAO.Nuevo(New Familia_SegmentoSUNAT_BE With {.Segmento_SUNAT = nombre & " B", .Codigo_Estado = "01"}, False)

        Assert.Equal(nombre, SqlServerStandIn.Ejecutar("SELECT segmento_sunat FROM FAMILIA_SEGMENTO_SUNAT WHERE codigo_segmento=@c", "@c", dado))
        ' Val compares the codes as numbers, so text ordering such as "9" after "10" cannot
        ' mislead the check.
        Assert.True(Val(siguiente) > Val(dado))
        Assert.Equal(nombre & " B", SqlServerStandIn.Ejecutar("SELECT segmento_sunat FROM FAMILIA_SEGMENTO_SUNAT WHERE codigo_segmento=@c", "@c", siguiente))
    End Sub

    ' Job 32: the detailed transfer list shows no date of an annulled destination guide (transfer
    ' of type 6) nor of an annulled receipt at the destination (other types).
    <Fact>
    Public Sub Interfaces_DAO_traerInterfacesDetallado_no_muestra_la_guia_ni_el_ingreso_anulados()
        ' tipo6 gets type 6. otro serves as both a transfer id and its own type id. anulado is the
        ' date put on the annulled kardex rows.
        Dim tipo6 As Integer = Clave(), otro As Integer = Clave(), destino As Integer = Clave(), anulado As New Date(2031, 6, 9)
        ' Type 6 and state "01" are added only when missing, so the shared rows stay unique across
        ' runs.
        SqlServerStandIn.Ejecutar("INSERT INTO reposiciones_tipo (IDTIPO,TIPO) SELECT 6,'T' WHERE NOT EXISTS (SELECT 1 FROM reposiciones_tipo WHERE IDTIPO=6)")
        SqlServerStandIn.Ejecutar("INSERT INTO reposiciones_tipo (IDTIPO,TIPO) VALUES (@t,'R')", "@t", otro)
        SqlServerStandIn.Ejecutar("INSERT INTO m_estados (codigo_estado,estado) SELECT '01','ACTIVO' WHERE NOT EXISTS (SELECT 1 FROM m_estados WHERE codigo_estado='01')")
        SqlServerStandIn.Ejecutar("INSERT INTO reposiciones_local (idlocal,idalmacen,local) VALUES (@l,@a,'TIENDA')", "@l", destino, "@a", destino)
        ' Each entry is transfer id, type and origin transfer. The third row, tipo6 + 1, is the
        ' destination transfer that comes from tipo6.
        For Each r As Object() In {New Object() {tipo6, 6, 0}, New Object() {otro, otro, 0}, New Object() {tipo6 + 1, otro, tipo6}}
            SqlServerStandIn.Ejecutar("INSERT INTO reposiciones_cabecera (IDREPOSICION,IDTIPO,CODIGO_ESTADO,IDALMACEN_ORIGEN,IDALMACEN_DESTINO,FECHA_EMISION,GLOSA,IDREPOSICION_ORIGEN) VALUES (@r,@t,'01',3,@d,@f,'TRF',@o)",
                                      "@r", r(0), "@t", r(1), "@d", destino, "@f", New Date(2031, 6, 1), "@o", r(2))
            ' Every transfer gets one detail line with 5 units ordered, delivered and dispatched.
            SqlServerStandIn.Ejecutar("INSERT INTO reposiciones_detalle (IDREPOSICION,IDITEM,CANTIDAD,CANTIDAD_ENTREGADA,CANTIDAD_DESPACHADA) VALUES (@r,1,5,5,5)", "@r", r(0))
        Next
        ' The destination transfer's guide is annulled.
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_kardex (idreposicion,codigo_documento,codigo_estado,fecha) VALUES (@r,'005','05',@f)", "@r", tipo6 + 1, "@f", anulado)
        ' The other transfer's guide and transit are valid, its receipt is annulled.
        Dim recepcion As Integer = CInt(SqlServerStandIn.Ejecutar("INSERT INTO cabecera_kardex (codigo_documento,codigo_estado,fecha) VALUES ('007','05',@f); SELECT CAST(SCOPE_IDENTITY() AS int)", "@f", anulado))
        ' The valid guide of transfer otro. The transit row below links it to the annulled
        ' receipt.
        Dim guia As Integer = CInt(SqlServerStandIn.Ejecutar("INSERT INTO cabecera_kardex (idreposicion,codigo_documento,codigo_estado,fecha) VALUES (@r,'005','01',@f); SELECT CAST(SCOPE_IDENTITY() AS int)", "@r", otro, "@f", New Date(2031, 6, 2)))
        ' The transit document "008" points from the guide to the receipt. This is how the list
        ' reaches the receipt's date.
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_kardex (IDKARDEX_ORIGEN_TRANSITO_IDKARDEXORIGEN,idkardex_destino,codigo_documento,codigo_estado,fecha) VALUES (@g,@q,'008','01',@f)", "@g", guia, "@q", recepcion, "@f", New Date(2031, 6, 3))

        ' The filter keeps only the two source transfers. The destination transfer tipo6 + 1 is
        ' reached through tipo6, not listed on its own.
        Dim lista As DataTable = New Interfaces_DAO().traerInterfacesDetallado(" AND A.IDREPOSICION IN (" & tipo6 & "," & otro & ") ")

        Assert.Equal(2, lista.Rows.Count)
        ' Bracketed names are needed in the Select filter because the column name holds spaces and
        ' dots.
        Assert.True(IsDBNull(lista.Select("[NRO. TRF.] = " & tipo6)(0)("FECHA GUÍA DESTINO")))
        Assert.True(IsDBNull(lista.Select("[NRO. TRF.] = " & otro)(0)("FECHA P.E. DESTINO")))
    End Sub

    ' The accounts of a line are changed for its own category only, not for a
    ' line of another category with the same idlinea.
    <Fact>
    Public Sub FamiliaLinea_DAO_ActualizaCuentaLinea_cambia_solo_su_categoria()
        ' Two adjacent categories share one random idlinea. Only the category tells their rows
        ' apart.
        Dim idlinea As Integer = Clave(), categoria As Integer = Clave(1000, 9999), otra As Integer = categoria + 1
        For Each c As Integer In {categoria, otra}
            ' Both rows start with sales account "7011".
            SqlServerStandIn.Ejecutar("INSERT INTO FAMILIA_LINEAS_PLANCONTABLE (idcategoria,idlinea,cuenta_venta) VALUES (@c,@l,'7011')", "@c", c, "@l", idlinea)
        Next

        ' The ids are passed as text because the entity holds them that way.
        Assert.True(FamiliaLinea_DAO.ActualizaCuentaLinea(New Familia_Linea_BE With {.Idcategoria = CStr(categoria), .Idlinea = CStr(idlinea),
                                                                                      .Cuenta_venta = "7012", .Idplancontable = 1}))

        Assert.Equal("7012", SqlServerStandIn.Ejecutar("SELECT cuenta_venta FROM FAMILIA_LINEAS_PLANCONTABLE WHERE idcategoria = @c AND idlinea = @l", "@c", categoria, "@l", idlinea))
        ' The other category's row must still hold "7011".
        Assert.Equal("7011", SqlServerStandIn.Ejecutar("SELECT cuenta_venta FROM FAMILIA_LINEAS_PLANCONTABLE WHERE idcategoria = @c AND idlinea = @l", "@c", otra, "@l", idlinea))
    End Sub

    ' An incident recorded today (stored with its time) is listed for a range ending today.
    <Fact>
    Public Sub Incidencas_DAO_lista_la_incidencia_del_ultimo_dia()
        Dim mensaje As String = "FALLO " & Clave()
        ' The random message is the only way to find this incident in the list below.
        Assert.True(Incidencas_DAO.nuevo(New Incidencias_BE With {.message = mensaje, .stack_trace = "", .target_site = "", .inner_exception = "",
            .Data = "", .imagen = New Byte() {1, 2, 3}, .codigo_usuario = "PRUEBAS", .maquina = "PC", .IP = "127.0.0.1", .Email = "", .Idmodulo = 20}))

        ' The incident is stored with its time of day. A range from today to today must still
        ' include it, which needs the end of the range to cover the whole day.
        Dim lista As DataTable = Incidencas_DAO.traerIncidencias(Date.Today, Date.Today)

        ' Exactly one listed row must carry the message.
        Assert.Equal(1, lista.Select("message = '" & mensaje & "'").Length)
    End Sub

    ' The reported-ticket count is that of the branch asked for.
    <Fact>
    Public Sub IncidenteTicket_DAO_cuenta_los_reportados_de_la_sucursal()
        Dim sucursal As Integer = Clave()
        ' One ticket goes to the asked branch and one to the next branch id.
        For Each idsucursal As Integer In {sucursal, sucursal + 1}
            Assert.True(IncidenteTicket_DAO.Nuevo(New IncidenteTicket_BE With {.IdIncidente = 4, .IdSucursal = idsucursal, .IdPersonaEmpleado = 7,
                .Tecnico = "SOPORTE", .Estado = "06", .FechaEmision = New Date(2031, 2, 1), .FechaEstimadaFin = New Date(2031, 2, 3),
                .FechaFinTecnico = New Date(2031, 2, 2), .FechaAceptacionSolic = New Date(2031, 2, 2), .IdEmpresa = 1, .Codigo_Usuario = "PRUEBAS"},
                New DataTable()))
        Next

        ' NroIncidencia must count only the asked branch, giving 1 rather than 2.
        Assert.Equal(1, IncidenteTicket_DAO.NroIncidencia(sucursal))
    End Sub

End Class
