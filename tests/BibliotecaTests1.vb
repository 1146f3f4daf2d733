Imports ClosedXML.Excel
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess
Imports Xunit

''' <summary>
''' Library jobs 17 to 24 (jobs.md) through the DAO calls their callers make, against the SQL
''' Server stand-in. The company settings they read are process-wide, hence the collection.
''' </summary>
<Collection("Programa")>
Public Class BibliotecaTests1
    Implements IDisposable

    ''' <summary>
    ''' Source of random codes and ids for this test instance. Rows inserted by the tests stay in
    ''' the shared database, so product codes, warehouse ids, transaction ids and similar keys are
    ''' drawn at random to avoid meeting a row left by another test or an earlier run. The helpers
    ''' draw from different ranges where two kinds of id must not meet.
    ''' </summary>
    Private ReadOnly azar As New Random()
    ''' <summary>
    ''' Values the five settings held before this test changed them, keyed by setting name. Dispose
    ''' writes them back. A setting that was absent is kept as Nothing and written back as Nothing.
    ''' </summary>
    Private ReadOnly previos As New Dictionary(Of String, String)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. It prepares the
    ''' database helper, saves the five settings the tests change most and fixes the user and the
    ''' branch.
    ''' </summary>
    Public Sub New()
        SqlServerStandIn.Iniciar()
        ' Only these five keys are restored by Dispose. Tests that change codigo_empresa_central,
        ' conexion_central or a connection string save and restore those themselves in a Finally
        ' block.
        For Each clave As String In {"usuario_id", "idsucursal", "idempresa", "codigo_empresa", "tipo_cambio_pos"}
            previos(clave) = ConfigurationManager.AppSettings(clave)
        Next
        ' Every test starts as user PRUEBAS on branch 1. Several inserts below use idsucursal 1 so
        ' they match this branch. The test that sets idsucursal to its company number relies on
        ' Dispose to put 1 back.
        ConfigurationManager.AppSettings.Set("usuario_id", "PRUEBAS")
        ConfigurationManager.AppSettings.Set("idsucursal", "1")
    End Sub

    ''' <summary>
    ''' Runs after each test, whether it passed or failed. A company id or exchange rate set by one
    ''' test therefore does not carry into the next test of the collection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each previo In previos
            ConfigurationManager.AppSettings.Set(previo.Key, previo.Value)
        Next
    End Sub

    ''' <summary>
    ''' Shared counter of the company ids handed out in this process. It starts at 60, so the first
    ''' NuevaEmpresa call returns 61 and the next 62. A test that needs two companies calls
    ''' NuevaEmpresa twice and is left with the second one configured.
    ''' </summary>
    Private Shared empresas As Integer = 60

    ''' <summary>A company of its own for each test, so the per-company counters start empty.</summary>
    Private Function NuevaEmpresa() As Integer
        ' Interlocked.Increment returns the incremented value. Two calls therefore never get the
        ' same id, even when instances run on different threads.
        Dim idempresa As Integer = Threading.Interlocked.Increment(empresas)
        ' The same number goes into both idempresa and codigo_empresa. Some DAOs key their rows by
        ' one and some by the other, and the assertions query whichever column the DAO under test
        ' writes.
        ConfigurationManager.AppSettings.Set("idempresa", CStr(idempresa))
        ConfigurationManager.AppSettings.Set("codigo_empresa", CStr(idempresa))
        ' Returned as Integer. Callers that query text company columns convert it with CStr, and a
        ' few prefix a zero to store rows under a padded code.
        Return idempresa
    End Function

    ' Job 17: a new user is written with its groups, companies and projects, and read back.
    <Fact>
    Public Sub UsuarioDAO_Nuevo_graba_el_usuario_con_sus_grupos()
        ' A new user code each run, "N" plus six random digits. Nuevo then inserts rather than
        ' meeting an existing user, and Leer and Verificar read back this user only.
        Dim codigo As String = "N" & azar.Next(100000, 999999)
        ' Projects grid as the user form passes it: a Boolean mark column and the project id. Only
        ' marked rows are expected to become user projects.
        Dim proyectos As New DataTable
        proyectos.Columns.Add("marca", GetType(Boolean))
        proyectos.Columns.Add("idproyecto", GetType(Integer))
        ' Project 3 is marked and project 4 is not. The last assertion counts project 3 under this
        ' user, so the mark decides what is written.
        proyectos.Rows.Add(True, 3)
        proyectos.Rows.Add(False, 4)
        ' Two groups, 2 and 9, and one company. Codigo_Estado is left unset so that the read-back
        ' "01" shows the write side supplies the active state itself.
        Dim usuario As New UsuarioBE With {.Codigo_Usuario = codigo, .Nombre = "Cajera", .Clave = "secreta", .Cargo = "Caja",
                                           .Grupos = New List(Of Integer) From {2, 9}, .Empresas = New List(Of Integer) From {1}}

        Assert.True(UsuarioDAO.Nuevo(usuario, proyectos))

        ' Read back through the DAO rather than by direct SQL. The assertions therefore cover both
        ' the columns Nuevo writes and the columns Leer maps back.
        Dim leido As UsuarioBE = UsuarioDAO.Leer(codigo)
        Assert.Equal("Cajera", leido.Nombre)
        Assert.Equal("01", leido.Codigo_Estado)
        ' Groups are sorted before comparing, so the test does not depend on the order in which
        ' Leer returns them.
        Assert.Equal(New List(Of Integer) From {2, 9}, leido.Grupos.OrderBy(Function(g) g).ToList())
        ' Verificar with the code and the plain password given at creation must find the user.
        ' This checks that the stored password matches what Verificar compares.
        Assert.Equal(codigo, UsuarioDAO.Verificar(codigo, "secreta").Codigo_Usuario)
        ' Exactly one row for the marked project 3. No row is expected for the unmarked project 4,
        ' and duplicates would raise the count.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM erp_usuario_proyecto WHERE codigo_usuario=@c AND idproyecto=3", "@c", codigo)))
    End Sub

    ' Job 17: the current-account, advances and management customer-ranking programs are registered
    ' under codes of their own, so registering them leaves the comodato, cash-settlement and
    ' management product-ranking programs as they were.
    <Fact>
    Public Sub Seguridad_DAO_registra_cada_programa_con_su_codigo()
        ' The And operator, not AndAlso, so both registrations run even when the first returns
        ' False. All six programs are registered before the counts below, and the assertion fails
        ' if any call reports False.
        Assert.True(Seguridad_DAO.liquidacionComodato_distribucion() And Seguridad_DAO.cuentaCorriente_Distribucion())
        Assert.True(Seguridad_DAO.liquidacionCaja_distribucion() And Seguridad_DAO.adelantos_distribucion())
        Assert.True(Seguridad_DAO.rankingProducto_gerencial() And Seguridad_DAO.rankingCliene_gerencial())
        ' Each of the six program codes must appear exactly once in erp_programas. A registration
        ' that reused another program's code would leave one code with two rows and another with
        ' none.
        For Each programa In {General.ePrograma.LIQUIDACION_liquidacionComodato, General.ePrograma.LIQUIDACION_CuentaCorriente, General.ePrograma.LIQUIDACION_LiquidacionCaja,
                             General.ePrograma.LIQUIDACION_Adelantos, General.ePrograma.RankingProducto_gerencial, General.ePrograma.RankingCliente_gerencial}
            ' The enum value itself is the code stored in erp_programas, hence the CInt.
            Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM erp_programas WHERE codigo=@c", "@c", CInt(programa))))
        Next
        ' The comodato program must keep its own description after the other five are registered.
        ' A registration under its code would overwrite the text.
        Assert.Equal("LIQUIDACIÓN - LIQUIDACION COMODATO", CStr(SqlServerStandIn.Ejecutar("SELECT programa FROM erp_programas WHERE codigo=@c", "@c", CInt(General.ePrograma.LIQUIDACION_liquidacionComodato))))
    End Sub

    ''' <summary>Quick sale of one line paid in cash.</summary>
    Private Function VentaRapida(ByVal producto As String) As DocumentoVenta_BE
        ' A one-line quick sale of document 002, paid from bank 01 account CAJA1, the same keys
        ' PrepararCaja gives its series row. Amounts agree: 2 units at 59 make 118, split as 100
        ' subtotal plus 18 tax at 18 percent, paid by one cash movement of 118 in form 001.
        Dim venta As New DocumentoVenta_BE With {.Fecha = Today, .Codigo_Documento = "002", .Codigo_Banco = "01", .Cuenta_Banco = "CAJA1",
            .Flag_DocManual = "N", .Codigo_Moneda = "01", .Descripcion_Auxiliar = "CLIENTES VARIOS", .Porcentaje_Impuesto = 18D,
            .Importe_SubTotal = 100D, .Importe_Impuesto = 18D, .Importe_Total = 118D, .Tipo_Cambio = 3.7D, .Flag_Venta_Personal = "N", .Flag_Dscto_Precio = "N",
            .Detalles = New List(Of DocumentoVenta_BE.DetalleBE) From {
                New DocumentoVenta_BE.DetalleBE With {.Codigo_Detalle = "1", .Codigo_Producto = producto, .Cantidad = 2D, .Precio_Unitario = 59D,
                                                      .Importe_SubTotal = 100D, .Importe_Impuesto = 18D, .Importe_Total = 118D, .Precio_Unitario_Real = 59D}},
            .Movimientos = New List(Of DocumentoVenta_BE.MovimientoBE) From {
                New DocumentoVenta_BE.MovimientoBE With {.Secuencia_Movimiento = 1, .Fecha = Today, .Tipo_Cambio = 3.7D, .Flag_NC_Otro_Pos = "N",
                                                         .Codigo_Forma_PagoVenta = "001", .Codigo_Moneda = "01", .Importe_Total = 118D}}}
        ' A new entity on each call. Tests that change its name or payments do not affect other
        ' tests.
        Return venta
    End Function

    Private Function SalidaPos(ByVal almacen As String, ByVal producto As String) As Kardex_POS_BE
        ' Stock exit ("S") matching VentaRapida: same document 002, same customer text and one
        ' line of 2 units at 59. The sale and its kardex movement describe the same goods.
        Return New Kardex_POS_BE With {.Codigo_Almacen = almacen, .Codigo_Documento = "002", .Fecha = Today, .Nombre = "CLIENTES VARIOS", .Glosa = "VENTA ",
            .Tipo_Mov_I_S = "S", .Detalles = New List(Of Kardex_POS_BE.DetalleBE) From {
                New Kardex_POS_BE.DetalleBE With {.Secuencia = 1, .Codigo_Movimiento = "12", .Codigo_Producto = producto, .Cantidad = 2D, .Precio_Unitario = 59D}}}
    End Function

    ''' <summary>The cash register's default boleta series 001 at number 41, and warehouse "almacen".</summary>
    Private Sub PrepararCaja(ByVal empresa As String, ByVal almacen As String, ByVal conAlmacen As Boolean)
        ' Default ('S') boleta series 001 of document 002 for CAJA1, at number 41. The next sale
        ' takes 42, returned as series, dash and seven-digit number: "001-0000042".
        SqlServerStandIn.Ejecutar("INSERT INTO m_caja_banco_documento (codigo_empresa,codigo_banco,cuenta_banco,codigo_documento,serie,numero_actual,predeterminado,codigo_estado) VALUES (@e,'01','CAJA1','002','001',41,'S','01')", "@e", empresa)
        ' The warehouse row holds the exit counter num_salida at 7, so a written stock exit moves
        ' it to 8. With conAlmacen False there is no row, so the exit has no counter to take.
        If conAlmacen Then SqlServerStandIn.Ejecutar("INSERT INTO m_almacenes (codigo_empresa,codigo_almacen,almacen,num_ingreso,num_salida) VALUES (@e,@a,'TIENDA',0,7)", "@e", empresa, "@a", almacen)
    End Sub

    ' Job 18: a quick sale takes the next number of its series, writes header, line, payment and the
    ' stock exit of the warehouse, and the sales list shows it.
    <Fact>
    Public Sub DocumentoVentaDAO_Nuevo_graba_la_venta_rapida_con_su_numero()
        ' A new company, so the series, warehouse and sales list hold only this test's rows and
        ' the single-row assertions hold.
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim almacen As String = "01"
        PrepararCaja(empresa, almacen, True)

        ' Nuevo returns the document number as text. The rollback test below expects an empty
        ' string when the sale is not saved.
        Dim numero As String = DocumentoVentaDAO.Nuevo(VentaRapida("P001"), SalidaPos(almacen, "P001"), Nothing, Nothing, Nothing, False)

        ' 41 + 1 = 42, padded to seven digits after the series.
        Assert.Equal("001-0000042", numero)
        ' The series row itself now stands at 42, so the next sale would take 43.
        Assert.Equal(42, CInt(SqlServerStandIn.Ejecutar("SELECT numero_actual FROM m_caja_banco_documento WHERE codigo_empresa=@e", "@e", empresa)))
        ' The stock exit used the warehouse exit counter: 7 + 1 = 8.
        Assert.Equal(8, CInt(SqlServerStandIn.Ejecutar("SELECT num_salida FROM m_almacenes WHERE codigo_empresa=@e", "@e", empresa)))
        ' Today's headers for this company. Single works because the company is new and this is
        ' its only sale.
        Dim lista As DataTable = DocumentoVentaDAO.ListaCabecera(0, "", Today, Today)
        Dim fila As DataRow = lista.Rows.Cast(Of DataRow)().Single()
        ' The list shows the label "BV 001-0000042", and numero_documento below is the bare number
        ' 42.
        Assert.Equal("BV 001-0000042", fila("documento"))
        Assert.Equal(42, CInt(fila("numero_documento")))
        Assert.Equal(118D, CDec(fila("importe_total")))
        ' One detail line with quantity 2 and one payment of 118 were written along with the
        ' header.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_documento_caja WHERE codigo_empresa=@e AND cantidad=2", "@e", empresa)))
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM movimiento_documento_caja WHERE codigo_empresa=@e AND importe_total=118", "@e", empresa)))
    End Sub

    ' Job 18: when the stock exit cannot be written (the warehouse has no counter) the whole sale is
    ' rolled back: no header, and the series keeps its number.
    <Fact>
    Public Sub DocumentoVentaDAO_Nuevo_sin_salida_de_almacen_no_graba_nada()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim almacen As String = "01"
        ' No warehouse row, so the stock exit cannot take a number and the sale must fail as a
        ' whole.
        PrepararCaja(empresa, almacen, False)

        ' An empty string means the sale was not saved.
        Assert.Equal("", DocumentoVentaDAO.Nuevo(VentaRapida("P001"), SalidaPos(almacen, "P001"), Nothing, Nothing, Nothing, False))

        ' The series stays at 41. The number taken before the failing exit was undone together
        ' with the rest of the sale.
        Assert.Equal(41, CInt(SqlServerStandIn.Ejecutar("SELECT numero_actual FROM m_caja_banco_documento WHERE codigo_empresa=@e", "@e", empresa)))
        ' Neither header nor line remains for this company. Header, lines, payments and stock exit
        ' are expected to commit or roll back together.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM cabecera_documento_caja WHERE codigo_empresa=@e", "@e", empresa)))
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_documento_caja WHERE codigo_empresa=@e", "@e", empresa)))
    End Sub

    ' Job 18: the cash closing adds up the day's currency exchanges both ways: 100 dollars bought for
    ' 350 soles and 180 soles sold for 50 dollars leave 170 soles and -50 dollars.
    <Fact>
    Public Sub ConsultasVentasCaja_DAO_Listar_Cierre_Caja_suma_los_cambios_en_ambos_sentidos()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim dia As New Date(2031, 5, 6)
        ' Each array holds origin currency, origin amount and exchanged amount. The expected
        ' totals come from adding each exchanged amount under the other currency and subtracting
        ' each origin amount under its own. Soles: 350 − 180 = 170. Dollars: 50 − 100 = −50.
        For Each cambio In {({"02", 100D, 350D}), ({"01", 180D, 50D})}
            ' Rows are stored under "0" plus the company number (061 for company 61), while
            ' Listar_Cierre_Caja below receives the plain number. The test expects the closing to
            ' find them anyway. Both rows are dated on the single day the closing covers.
            SqlServerStandIn.Ejecutar("INSERT INTO cambio_dinero_caja (codigo_empresa,codigo_estado,fecha,moneda_origen,importe_origen,importe_cambio) VALUES (@e,'01',@f,@m,@o,@c)",
                                      "@e", "0" & empresa, "@f", dia, "@m", cambio(0), "@o", cambio(1), "@c", cambio(2))
        Next

        ' A range of one day, from the day to itself, for this company and point 1.
        Dim cierre As DataTable = ConsultasVentasCaja_DAO.Listar_Cierre_Caja("", "", empresa, "1", dia, dia)

        ' Form of payment 999 is the row where the closing places currency exchanges. Single fails
        ' if the exchanges were split over several such rows.
        Dim fila As DataRow = cierre.Select("codigo_forma_pagoventa='999'").Single()
        Assert.Equal(170D, CDec(fila("imp_s")))
        Assert.Equal(-50D, CDec(fila("imp_d")))
    End Sub

    ' Job 18: two movements of one cash document that pay with the same earlier document each file
    ' their counter-movement under it with a sequence of its own.
    <Fact>
    Public Sub DocumentoVentaDAO_Nuevo_Movimiento_numera_cada_contramovimiento_del_mismo_documento()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' Earlier cash document 40 already holds a movement with sequence 1. New counter-movements
        ' under it must take sequences after 1.
        SqlServerStandIn.Ejecutar("INSERT INTO movimiento_documento_caja (codigo_empresa,codigo_movimiento_caja,secuencia_movimiento,importe_total) VALUES (@e,40,1,-50)", "@e", empresa)
        ' Factory of payments that each reference document 40 through Codigo_Movimiento_Caja_Ref,
        ' form 006, 20 each.
        Dim pago = Function(secuencia As Integer) New Documento_Caja_BE.MovimientoBE With {.Secuencia_Movimiento = secuencia, .Fecha = Today, .Tipo_Cambio = 3.7D,
            .Codigo_Movimiento_Caja_Ref = 40, .Flag_NC_Otro_Pos = "N", .Codigo_Forma_PagoVenta = "006", .Codigo_Moneda = "01", .Importe_Total = 20D}
        ' Cash document 50 pays twice against document 40. Each payment files a counter-movement
        ' under 40.
        Dim documento As New Documento_Caja_BE With {.Codigo_Movimiento_Caja = 50, .Movimientos = New List(Of Documento_Caja_BE.MovimientoBE) From {pago(1), pago(2)}}

        Assert.True(DocumentoVentaDAO.Nuevo_Movimiento(documento, Nothing, Nothing))

        ' Three distinct sequences under 40: the existing 1 plus 2 and 3 for the two new
        ' counter-movements. If both took the same number, the distinct count would be 2.
        Assert.Equal(3, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(DISTINCT secuencia_movimiento) FROM movimiento_documento_caja WHERE codigo_empresa=@e AND codigo_movimiento_caja=40", "@e", empresa)))
    End Sub

    ' Job 18: a new gift card is recorded with its one movement: the card, its head-office header
    ' and the movement line.
    <Fact>
    Public Sub Gift_Pos_DAO_Nuevo_graba_la_tarjeta_con_su_movimiento()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' The card number is given as text, while the checks compare gift_card with a number.
        Dim tarjeta As New Gift_Pos_BE With {.Gift_Card = "770001", .Codigo_Moneda = "01", .Fecha = New Date(2031, 6, 1), .Importe = 150D,
            .Nombre = "ANA RUIZ", .Tipo_Cambio = 3.7D, .idsucursal = 1, .Codigo_Estado = "01", .detalles = New List(Of Gift_Pos_BE.DetalleBE) From {
                New Gift_Pos_BE.DetalleBE With {.Fecha = New Date(2031, 6, 1), .DocRefer = "42", .Beneficiario = "LUIS TORRES", .Codigo_Moneda = "01",
                    .Importe = 150D, .Factor = 1D, .Codigo_Estado = "01"}}}

        ' Zero and no caller transaction, so the DAO commits the card on its own.
        Assert.True(Gift_Pos_DAO.Nuevo(tarjeta, 0, Nothing))

        ' The card row keeps the amount given, 150.
        Assert.Equal(150D, CDec(SqlServerStandIn.Ejecutar("SELECT importe FROM gift_pos WHERE idempresa=@e AND gift_card=770001", "@e", empresa)))
        ' One head-office header for the card.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM cabecera_gift_card WHERE idempresa=@e AND gift_card=770001", "@e", empresa)))
        ' The only movement line takes sequence 1 and keeps the beneficiary.
        Assert.Equal("LUIS TORRES", SqlServerStandIn.Ejecutar("SELECT beneficiario FROM detalle_gift_card WHERE idempresa=@e AND gift_card=770001 AND secuencia=1", "@e", empresa))
        ' Exactly one movement line for the whole company, so nothing was written twice.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_gift_card WHERE idempresa=@e", "@e", empresa)))
    End Sub

    ' Job 18: a sale's two payments, recorded under the day's cash closing at a head office whose
    ' payments are keyed by company and transaction (no IDTRANSACCION, the shape this routine
    ' writes), are both written and the call reports it.
    <Fact>
    Public Sub Documento_Caja_Sede_Central_DAO_NuevoMovimiento_Venta_graba_los_pagos_y_devuelve_True()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' Rebuilds the payments table of catalog torberio_sede_central in the shape this routine
        ' writes: keyed by company and transaction, with no IDTRANSACCION.
        Dim sede As String = SedeConPagosSinIdTransaccion("torberio_sede_central")
        ' Separate access to the same head-office catalog, used only to count the written
        ' payments.
        Dim db As New SqlDatabase(sede)
        ' codigo_empresa_central is not among the five keys Dispose restores, so it is saved here
        ' and put back in Finally.
        Dim previa As String = ConfigurationManager.AppSettings("codigo_empresa_central")
        ConfigurationManager.AppSettings.Set("codigo_empresa_central", empresa)
        Try
            ' Factory of head-office payments in soles, with the amount copied to Importe_MN.
            Dim pago = Function(forma As String, importe As Decimal) New Documento_Caja_Sede_Central_BE.MovimientoBE With {.Fecha = Today, .Importe = importe,
                .Importe_MN = importe, .Tipo_Cambio = 3.7D, .Codigo_Moneda = "01", .Glosa = "VENTA", .Codigo_Forma_PagoVenta = forma}
            ' Transaction 900 with two payments of 100 and 18, 118 in all.
            Dim venta As New Documento_Caja_Sede_Central_BE With {.Codigo_Transaccion = 900,
                .Movimientos = New List(Of Documento_Caja_Sede_Central_BE.MovimientoBE) From {pago("001", 100D), pago("002", 18D)}}

            ' The closing has today's date and point of issue 1. The head-office connection string
            ' is passed explicitly.
            Assert.True(Documento_Caja_Sede_Central_DAO.NuevoMovimiento_Venta(venta, New Cierre_Caja_BE With {.Fecha = Today, .Codigo_Punto_Emision = 1}, sede))

            ' Both payments are present under this company and transaction 900. The company is a
            ' digits-only number, so concatenating it into the query is enough here.
            Assert.Equal(2, CInt(db.ExecuteScalar(db.GetSqlStringCommand("SELECT COUNT(*) FROM movimiento_documento WHERE codigo_empresa='" & empresa & "' AND codigo_transaccion=900"))))
        Finally
            ConfigurationManager.AppSettings.Set("codigo_empresa_central", previa)
        End Try
    End Sub

    ' A head-office database of the given catalog whose payments table is keyed by company and
    ' transaction, with no IDTRANSACCION. Returns its connection string.
    Private Shared Function SedeConPagosSinIdTransaccion(ByVal catalogo As String) As String
        ' The LOCAL connection string must contain exactly "Initial Catalog=torberio;" for the
        ' catalog to change to the one given.
        Dim sede As String = General.Conexion().Replace("Initial Catalog=torberio;", "Initial Catalog=" & catalogo & ";")
        Dim db As New SqlDatabase(sede)
        ' DROP runs unconditionally, so the table must already exist in that catalog or this call
        ' throws. Recreating it on every call also discards rows left by earlier runs.
        db.ExecuteNonQuery(db.GetSqlStringCommand("DROP TABLE movimiento_documento"))
        ' Payments table with codigo_empresa and codigo_transaccion, no IDTRANSACCION column and
        ' no identity. Shape of a head office whose payments are keyed by company and transaction.
        db.ExecuteNonQuery(db.GetSqlStringCommand("CREATE TABLE movimiento_documento (codigo_empresa varchar(20), codigo_transaccion int, movimiento int, fecha datetime, importe decimal(12,2), " &
            "importe_mn decimal(12,2), importe_me decimal(12,2), tipo_cambio decimal(8,3), codigo_transaccion_ref int, codigo_estado char(2), fecha_creacion datetime, usuario_creacion varchar(50), " &
            "maquina_creacion varchar(50), codigo_moneda char(2), glosa varchar(200), flag_contabilizado char(1), codigo_forma_pagoventa varchar(3), codigo_cierre_caja int, " &
            "flag_cancelacion_auto char(1), flag_pos char(1), flag_migrado char(1), codigo_movimiento_caja_ref int)"))
        ' The modified connection string, for the DAO call and the checks on that catalog.
        Return sede
    End Function

    ' Job 18: a sale sent to the head office whose stock lines are refused there, after its document
    ' was committed, fails with the refusal itself, not with a rollback of the committed document.
    <Fact>
    Public Sub Documento_Caja_Sede_Central_DAO_Nuevo_informa_el_error_de_las_lineas_de_kardex()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' Both settings this test changes are saved together and restored in Finally.
        Dim previas As String() = {ConfigurationManager.AppSettings("codigo_empresa_central"), ConfigurationManager.AppSettings("conexion_central")}
        ConfigurationManager.AppSettings.Set("codigo_empresa_central", empresa)
        ' The central connection points at the local database, so the "head office" writes land
        ' where the checks can see them.
        ConfigurationManager.AppSettings.Set("conexion_central", General.Conexion())
        Try
            ' Series and warehouse 01 with counters, so only the kardex lines are left to fail.
            PrepararCaja(empresa, "01", True)
            ' Cash document 77 with a header and a line marked not sent ('N'). The document under
            ' test refers to 77.
            SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento_caja (codigo_empresa,codigo_movimiento_caja,flag_enviado) VALUES (@e,77,'N')", "@e", empresa)
            SqlServerStandIn.Ejecutar("INSERT INTO detalle_documento_caja (codigo_empresa,codigo_movimiento_caja,codigo_detalle,flag_enviado) VALUES (@e,77,1,'N')", "@e", empresa)
            ' Sale 001-42 of 118 whose single line uses a product code with an apostrophe. The
            ' head office refuses that line when its kardex lines are written.
            Dim documento As New Documento_Caja_Sede_Central_BE With {.Codigo_Documento = "002", .Numero_Serie = 1, .Numero_Documento = 42, .Fecha_Documento = Today,
                .Codigo_Moneda = "01", .Nombre = "CLIENTES VARIOS", .Codigo_Estado = "01", .Codigo_Movimiento_Caja = 77, .Importe_Total = 118D,
                .Detalles = New List(Of Documento_Caja_Sede_Central_BE.DetalleBE) From {New Documento_Caja_Sede_Central_BE.DetalleBE With {.Secuencia = 1,
                    .Codigo_Producto = "D'ONOFRIO", .Cantidad = 2D, .Precio_Unitario = 59D, .Codigo_Almacen = "01", .Codigo_Estado = "01", .Importe_Total = 118D}}}

            ' A failure shows a message box before it is thrown: the watcher closes it.
            Using vigia As New TiendaDePrueba.Vigia
                ' ThrowsAny accepts any exception type. The point is the message, not the type.
                Dim fallo As Exception = Assert.ThrowsAny(Of Exception)(Function() Documento_Caja_Sede_Central_DAO.Nuevo("N", documento, SalidaPos("01", "D'ONOFRIO"), General.Conexion()))
                ' The message must contain the text that follows the apostrophe in the product
                ' code. It must be the refusal raised by the kardex lines, not an error from
                ' rolling back a transaction that was already committed.
                Assert.Contains("ONOFRIO", fallo.Message)
            End Using
        Finally
            ' Settings restored whether the assertions passed or not.
            ConfigurationManager.AppSettings.Set("codigo_empresa_central", previas(0))
            ConfigurationManager.AppSettings.Set("conexion_central", previas(1))
        End Try
    End Sub

    ' Job 18: when writing a sale's payments fails at the head office after the old ones were deleted
    ' (NuevoMovimiento writes IDTRANSACCION into a payments table without it, NuevoMovimiento_Venta
    ' leaves out the IDTRANSACCION that the default payments table requires), the payments it held
    ' before stay as they were.
    <Fact>
    Public Sub Documento_Caja_Sede_Central_DAO_NuevoMovimiento_que_falla_conserva_los_pagos_anteriores()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' A second catalog, so this test's rebuilt payments table is not shared with the test
        ' above.
        Dim sede As String = SedeConPagosSinIdTransaccion("torberio_sede_pagos")
        Dim db As New SqlDatabase(sede)
        Dim previa As String = ConfigurationManager.AppSettings("codigo_empresa_central")
        ConfigurationManager.AppSettings.Set("codigo_empresa_central", empresa)
        Try
            ' Header of transaction 900 in the head-office catalog. The payments below belong to
            ' it.
            db.ExecuteNonQuery(db.GetSqlStringCommand("INSERT INTO cabecera_documento (codigo_empresa,codigo_transaccion) VALUES ('" & empresa & "',900)"))
            ' A closing in the head-office catalog. The existing payment is filed under its id.
            Dim cierre As Integer = Cierre_Caja_DAO.Nuevo(New Cierre_Caja_BE With {.Fecha = Today, .Codigo_Punto_Emision = 1}, sede)
            ' The existing payment: movement 1, form 001, 118. It must survive the failed call.
            db.ExecuteNonQuery(db.GetSqlStringCommand("INSERT INTO movimiento_documento (codigo_empresa,codigo_transaccion,movimiento,importe,codigo_forma_pagoventa,codigo_cierre_caja) " &
                "VALUES ('" & empresa & "',900,1,118,'001'," & cierre & ")"))
            ' A replacement payment of 118 in form 002. Seeing 001 afterwards shows the old
            ' payment was kept.
            Dim venta As New Documento_Caja_Sede_Central_BE With {.Codigo_Transaccion = 900,
                .Movimientos = New List(Of Documento_Caja_Sede_Central_BE.MovimientoBE) From {New Documento_Caja_Sede_Central_BE.MovimientoBE With {.Fecha = Today,
                    .Importe = 118D, .Importe_MN = 118D, .Tipo_Cambio = 3.7D, .Codigo_Moneda = "01", .Glosa = "VENTA", .Codigo_Forma_PagoVenta = "002"}}}

            ' NuevoMovimiento reports failure on this table.
            Assert.False(Documento_Caja_Sede_Central_DAO.NuevoMovimiento(venta, New Cierre_Caja_BE With {.Fecha = Today, .Codigo_Punto_Emision = 1}, sede))

            ' Form 001 is still there. The delete of old payments is not kept when the write of
            ' new ones fails.
            Assert.Equal("001", db.ExecuteScalar(db.GetSqlStringCommand("SELECT codigo_forma_pagoventa FROM movimiento_documento WHERE codigo_empresa='" & empresa & "' AND codigo_transaccion=900")))

            ' A closing in the local database, whose payments table has IDTRANSACCION.
            Dim cierreLocal As Integer = Cierre_Caja_DAO.Nuevo(New Cierre_Caja_BE With {.Fecha = Today, .Codigo_Punto_Emision = 1}, General.Conexion())
            ' The existing local payment: random idtransaccion, form 006, 118, referring to cash
            ' document 77.
            SqlServerStandIn.Ejecutar("INSERT INTO movimiento_documento (idtransaccion,movimiento,codigo_empresa,codigo_transaccion,importe,codigo_forma_pagoventa,codigo_cierre_caja,codigo_movimiento_caja_ref) " &
                "VALUES (@t,1,@e,900,118,'006',@c,77)", "@t", azar.Next(100000, 999999), "@e", empresa, "@c", cierreLocal)
            ' The same sale now pays with form 006 against document 77, the shape
            ' NuevoMovimiento_Venta writes locally.
            venta.Movimientos(0).Codigo_Forma_PagoVenta = "006"
            venta.Movimientos(0).Codigo_Movimiento_Caja_Ref = 77

            ' NuevoMovimiento_Venta reports failure against the local table.
            Assert.False(Documento_Caja_Sede_Central_DAO.NuevoMovimiento_Venta(venta, New Cierre_Caja_BE With {.Fecha = Today, .Codigo_Punto_Emision = 1}, General.Conexion()))

            ' The earlier local payment of 118 is still there after the failed call.
            Assert.Equal(118D, CDec(SqlServerStandIn.Ejecutar("SELECT importe FROM movimiento_documento WHERE codigo_empresa=@e AND codigo_transaccion=900", "@e", empresa)))
        Finally
            ConfigurationManager.AppSettings.Set("codigo_empresa_central", previa)
        End Try
    End Sub

    ' Job 18: a credit note's lines are listed once each, with the stock of the warehouse that the
    ' head office's own point-of-sale parameters name, whatever parameters other companies hold.
    <Fact>
    Public Sub Documento_Caja_Sede_Central_DAO_ListaDetalleNotaCredito_lista_cada_linea_una_vez_con_el_stock_de_su_almacen()
        ' The first company is only a neighbour with its own POS parameters. The second call
        ' leaves idempresa and codigo_empresa set to the company under test.
        Dim otra As String = CStr(NuevaEmpresa())
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim previa As String = ConfigurationManager.AppSettings("codigo_empresa_central")
        ' The head office is the company under test, so its POS parameters must decide the
        ' warehouse.
        ConfigurationManager.AppSettings.Set("codigo_empresa_central", empresa)
        Try
            ' Used both as idtransaccion and as codigo_transaccion of the credit-note line.
            Dim transaccion As Integer = azar.Next(100000, 999999)
            ' This company's POS parameters name warehouse 01, the other company's name 02. A
            ' lookup that ignored the company would meet both rows.
            SqlServerStandIn.Ejecutar("INSERT INTO m_parametro_puntoventa (codigo_empresa,codigo_almacen) VALUES (@e,'01')", "@e", empresa)
            SqlServerStandIn.Ejecutar("INSERT INTO m_parametro_puntoventa (codigo_empresa,codigo_almacen) VALUES (@e,'02')", "@e", otra)
            SqlServerStandIn.Ejecutar("INSERT INTO m_productos (codigo_empresa,codigo_producto,producto) VALUES (@e,'NC1','POLO')", "@e", empresa)
            ' Stock of the product is 7 in warehouse 01 and 3 in warehouse 02, both under the
            ' company under test.
            SqlServerStandIn.Ejecutar("INSERT INTO saldos_almacen (codigo_empresa,codigo_almacen,codigo_producto,stock_fecha) VALUES (@e,'01','NC1',7)", "@e", empresa)
            SqlServerStandIn.Ejecutar("INSERT INTO saldos_almacen (codigo_empresa,codigo_almacen,codigo_producto,stock_fecha) VALUES (@e,'02','NC1',3)", "@e", empresa)
            ' A credit-note line with negative quantity and amounts: −2 units at −59 for −118.
            SqlServerStandIn.Ejecutar("INSERT INTO detalle_documento (idtransaccion,secuencia,codigo_empresa,codigo_transaccion,codigo_producto,cantidad,precio_unitario,importe_total) " &
                "VALUES (@t,1,@e,@t,'NC1',-2,-59,-118)", "@e", empresa, "@t", transaccion)

            ' ListaDetalleNotaCredito reads the lines of this credit-note transaction on the given
            ' connection.
            Dim lineas As DataTable = Documento_Caja_Sede_Central_DAO.ListaDetalleNotaCredito(transaccion, General.Conexion())

            ' One row only. A join reaching both parameter rows or both stock rows would repeat
            ' the line.
            Assert.Equal(1, lineas.Rows.Count)
            ' The stock is that of warehouse 01, 7, read back by the same query shape so that the
            ' types match.
            Assert.Equal(SqlServerStandIn.Ejecutar("SELECT stock_fecha FROM saldos_almacen WHERE codigo_empresa=@e AND codigo_almacen='01'", "@e", empresa), lineas.Rows(0)("stock"))
        Finally
            ConfigurationManager.AppSettings.Set("codigo_empresa_central", previa)
        End Try
    End Sub

    ' Job 18: the head office's header and id lookups (ObtenerCabecera_Documento, ObTener_IdTransaccion,
    ' ObtenerCabecera) hand their connections back, so more lookups than the pool holds all go through.
    <Fact>
    Public Sub Documento_Caja_Sede_Central_DAO_lecturas_de_cabecera_devuelven_su_conexion()
        ' The LOCAL entry and its text are kept so that the pool limit set below can be undone in
        ' Finally.
        Dim local As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("LOCAL")
        Dim cadena As String = local.ConnectionString
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim previa As String = ConfigurationManager.AppSettings("codigo_empresa_central")
        ' Header of transaction 900 under "0" plus the company: series 1, number 42, POS flags and
        ' POS document '002'. ObtenerCabecera_Documento searches by these.
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento (codigo_empresa,codigo_transaccion,numero_serie,numero_documento,flag_pos,flag_pos_manual,codigo_documento_pos) " &
            "VALUES (@e,900,1,42,'S','N','002')", "@e", "0" & empresa)
        ' A second header of transaction 900 under the plain company. Its generated idtransaccion
        ' is what ObTener_IdTransaccion must return.
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento (codigo_empresa,codigo_transaccion) VALUES (@e,900)", "@e", empresa)
        Dim id As Integer = CInt(SqlServerStandIn.Ejecutar("SELECT idtransaccion FROM cabecera_documento WHERE codigo_empresa=@e AND codigo_transaccion=900", "@e", empresa))
        Try
            ConfigurationManager.AppSettings.Set("codigo_empresa_central", empresa)
            ' The pool is capped at three connections with a five-second connect timeout. Five
            ' rounds of three lookups open fifteen connections, so one lookup that kept its
            ' connection would make a later open wait and fail.
            local.ConnectionString = cadena & ";Max Pool Size=3;Connect Timeout=5"
            For i As Integer = 1 To 5
                ' The document list is passed with its SQL quotes, "'002'". Series 1 and number 42
                ' match the first header inserted above.
                Assert.Equal(900, Documento_Caja_Sede_Central_DAO.ObtenerCabecera_Documento(1, 42, "'002'", "N", 0, General.Conexion()).Codigo_Transaccion)
                Assert.Equal(id, Documento_Caja_Sede_Central_DAO.ObTener_IdTransaccion(900, General.Conexion()))
                Assert.Equal(900, Documento_Caja_Sede_Central_DAO.ObtenerCabecera(900, General.Conexion()).Codigo_Transaccion)
            Next
        Finally
            ' The connection string is restored before the company setting, in the Finally block,
            ' so later tests get the normal pool.
            local.ConnectionString = cadena
            ConfigurationManager.AppSettings.Set("codigo_empresa_central", previa)
        End Try
    End Sub

    ' Job 20: a count whose header cannot be annulled leaves its stock movements as they were; with
    ' its header it is annulled with its movements.
    <Fact>
    Public Sub InventarioNuevo_DAO_Anular_sin_cabecera_no_anula_los_movimientos()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' Two stock movements, guides 5 and 6 of warehouse 01, tied to count 9 and active ('01').
        For Each guia As Integer In {5, 6}
            SqlServerStandIn.Ejecutar("INSERT INTO cabecera_kardex (codigo_empresa,codigo_guia_almacen,codigo_almacen,codigo_inventario,codigo_estado) VALUES (@e,@g,'01','9','01')", "@e", empresa, "@g", guia)
        Next

        ' No count header exists yet. Anular reports False.
        Assert.False(InventarioNuevo_DAO.Anular("01", 9))
        ' Neither movement was set to the annulled state '05', so no movement is annulled without
        ' its header.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM cabecera_kardex WHERE codigo_empresa=@e AND codigo_estado='05'", "@e", empresa)))

        ' Now the count header exists, active, for count 9 of warehouse 01.
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_inventario (codigo_empresa,codigo_inventario,codigo_almacen,codigo_estado) VALUES (@e,'9','01','01')", "@e", empresa)
        Assert.True(InventarioNuevo_DAO.Anular("01", 9))
        ' Both movements of the count are annulled with it.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM cabecera_kardex WHERE codigo_empresa=@e AND codigo_estado='05'", "@e", empresa)))
        ' The header itself is annulled.
        Assert.Equal("05", SqlServerStandIn.Ejecutar("SELECT codigo_estado FROM cabecera_inventario WHERE codigo_empresa=@e", "@e", empresa))
    End Sub

    ' Job 19: the queue run is taken by one machine only: the free control row is claimed and a
    ' second claim is refused until it is freed.
    <Fact>
    Public Sub RabbitMQ_DAO_toma_la_ejecucion_de_colas_una_sola_vez()
        ' The queue control table lives in the database named by General.ConexionMQ, not in the
        ' main one.
        Dim mq As String = General.ConexionMQ()
        Using cn As New SqlClient.SqlConnection(mq)
            cn.Open()
            ' Resets the control table to one free row: ESTADO 'N', a renewal of 2 hours and
            ' ACTIVAR_SESSION 'S'.
            Using cmd As New SqlClient.SqlCommand("DELETE FROM QUEUE_ACCESO_BD; INSERT INTO QUEUE_ACCESO_BD (SECUENCIA,ESTADO,HORA_RENOVACION,ACTIVAR_SESSION) VALUES (1,'N',2,'S')", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' The first claim finds the row free and takes it.
        Assert.True(RabbitMQ_DAO.EstadoEjecucionColas())
        ' The second claim finds the row taken and is refused.
        Assert.False(RabbitMQ_DAO.EstadoEjecucionColas())

        Using cn As New SqlClient.SqlConnection(mq)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("SELECT NUEVA_SESSION FROM QUEUE_ACCESO_BD WHERE SECUENCIA=1 AND ESTADO='S'", cn)
                ' The new session expiry is now plus HORA_RENOVACION, 2 hours, within a minute
                ' either way to allow for the time the calls took.
                Assert.InRange(CDate(cmd.ExecuteScalar()), DateTime.Now.AddHours(2).AddMinutes(-1), DateTime.Now.AddHours(2).AddMinutes(1))
            End Using
        End Using
        ' The claim copies ACTIVAR_SESSION from the row into General.Activar_Session_RabbitMQ.
        Assert.Equal("S", CStr(General.Activar_Session_RabbitMQ))
        ' Freeing the run with "N" makes the row claimable again, as the next assertion shows.
        Assert.True(RabbitMQ_DAO.CambiarEjecucionColas("N"))
        Assert.True(RabbitMQ_DAO.EstadoEjecucionColas())
    End Sub

    ''' <summary>Warehouse of the company with entry counter 7.</summary>
    Private Function PrepararAlmacen(ByVal idempresa As Integer) As Integer
        ' Warehouse id drawn from 1000 to 99999, below the ranges used for the other random ids of
        ' these tests.
        Dim idalmacen As Integer = azar.Next(1000, 100000)
        ' The warehouse itself, active and with flag_colas 'N'.
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes (idalmacen,almacen,codigo_estado,flag_colas) VALUES (@a,'CENTRAL','01','N')", "@a", idalmacen)
        ' The company's counters for this warehouse: entries at 7, exits at 0. A saved entry
        ' therefore takes number 8.
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes_empresas (idalmacen,idempresa,num_ingreso,num_salida) VALUES (@a,@e,7,0)", "@a", idalmacen, "@e", idempresa)
        Return idalmacen
    End Function

    Private Function Ingreso(ByVal idalmacen As Integer, ByVal idmovimiento As Integer) As Kardex_BE
        ' Entry of document 009, series 1, with two lines: 5 units of P001 at 10 and 3 units of
        ' P002 at 4.
        Return New Kardex_BE With {.IdAlmacen = idalmacen, .IdMovimiento = idmovimiento, .Codigo_Documento = "009", .Numero_Serie = "1", .Fecha = Today,
            .Codigo_Moneda = "01", .Nombre = "PROVEEDOR", .Glosa = "INGRESO", .Direccion_entrega = "", .flag_voucher = "N",
            .Detalles = New List(Of Kardex_BE.DetalleBE) From {
                New Kardex_BE.DetalleBE With {.Secuencia = 1, .Codigo_Producto = "P001", .Cantidad = 5D, .Precio_Unitario = 10D},
                New Kardex_BE.DetalleBE With {.Secuencia = 2, .Codigo_Producto = "P002", .Cantidad = 3D, .Precio_Unitario = 4D}}}
    End Function

    ' Job 20: a stock entry takes the warehouse's next entry number and its lines are listed back.
    <Fact>
    Public Sub Kardex_DAO_Nuevo_graba_el_ingreso_con_el_numero_del_almacen()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim idmovimiento As Integer = azar.Next(1000, 100000)
        ' Movement type defined as an entry ('I') that requires cost. Kardex_DAO.Nuevo must find
        ' it.
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes_movimientos (idmovimiento,movimiento_almacen,entrada_salida,flag_requiere_costo) VALUES (@m,'INGRESO POR COMPRA','I','S')", "@m", idmovimiento)
        Dim idalmacen As Integer = PrepararAlmacen(idempresa)

        ' Nuevo returns the new idkardex, or 0 when it saves nothing, as later tests show.
        Dim idkardex As Integer = Kardex_DAO.Nuevo(Ingreso(idalmacen, idmovimiento))

        Assert.True(idkardex > 0)
        ' The header took the warehouse's next entry number: 7 + 1 = 8.
        Assert.Equal(8, CInt(SqlServerStandIn.Ejecutar("SELECT numero_documento FROM cabecera_kardex WHERE idkardex=@k", "@k", idkardex)))
        ' The company's entry counter of the warehouse was moved to 8.
        Assert.Equal(8, CInt(SqlServerStandIn.Ejecutar("SELECT num_ingreso FROM almacenes_empresas WHERE idalmacen=@a", "@a", idalmacen)))
        Dim lineas As DataTable = Kardex_DAO.Listar_Todos_Detalles(idkardex, idalmacen)
        ' Lines come back in sequence order: P001, then P002.
        Assert.Equal({"P001", "P002"}, lineas.Rows.Cast(Of DataRow)().Select(Function(f) CStr(f("codigo_producto"))).ToArray())
        Assert.Equal(5D, CDec(lineas.Rows(0)("cantidad")))
    End Sub

    ' Job 20: a movement that is not defined fails and leaves neither the entry nor a used number.
    <Fact>
    Public Sub Kardex_DAO_Nuevo_con_movimiento_inexistente_revierte_todo()
        Dim idempresa As Integer = NuevaEmpresa()
        ' Drawn from 100000 to 199999, a range in which no test here defines a movement. The
        ' movement is therefore not defined.
        Dim idmovimiento As Integer = azar.Next(100000, 200000)
        Dim idalmacen As Integer = PrepararAlmacen(idempresa)

        ' The missing movement makes Nuevo throw rather than return.
        Assert.ThrowsAny(Of Exception)(Function() Kardex_DAO.Nuevo(Ingreso(idalmacen, idmovimiento)))

        ' No header for the warehouse, and the counter is still 7. The number taken before the
        ' failure was undone with the header.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM cabecera_kardex WHERE idalmacen=@a", "@a", idalmacen)))
        Assert.Equal(7, CInt(SqlServerStandIn.Ejecutar("SELECT num_ingreso FROM almacenes_empresas WHERE idalmacen=@a", "@a", idalmacen)))
    End Sub

    ' Job 20: the guide data of a movement (date, document, series, number, transfer date) is written to the
    ' replenishment header of that movement.
    <Fact>
    Public Sub Kardex_DAO_cambiaEstado_con_entidad_graba_la_guia_en_la_reposicion()
        ' A kardex id far above the ids the other tests use. Only the replenishment row refers to
        ' it; no kardex row is needed.
        Dim idkardex As Integer = azar.Next(900000000, 999999999)
        Dim idreposicion As Integer = azar.Next(100000, 900000)
        ' Replenishment header, active, linked to that kardex id. cambiaEstado finds it by this
        ' link.
        SqlServerStandIn.Ejecutar("INSERT INTO REPOSICIONES_CABECERA (IDREPOSICION,CODIGO_ESTADO,idkardex) VALUES (@r,'01',@k)", "@r", idreposicion, "@k", idkardex)
        ' Guide data: document 005, series "2", number 77 and two dates a day apart, the transfer
        ' after the issue.
        Dim guia As New Kardex_BE With {.IdKardex = idkardex, .Fecha = New Date(2024, 3, 5), .Codigo_Documento = "005", .Numero_Serie = "2",
                                        .Numero_Documento = 77, .Fecha_traslado = New Date(2024, 3, 6)}

        ' cambiaEstado with the entity writes the guide data into the replenishment of that
        ' movement.
        Assert.True(Kardex_DAO.cambiaEstado(guia))

        ' The replenishment now carries document 005, series 2 (written from the text "2") and
        ' number 77.
        Assert.Equal(77, CInt(SqlServerStandIn.Ejecutar("SELECT numero_documento FROM REPOSICIONES_CABECERA WHERE IDREPOSICION=@r AND codigo_documento='005' AND numero_serie=2", "@r", idreposicion)))
        ' Both dates are stored as given: the issue date in fecha and the transfer date in
        ' fecha_traslado.
        Assert.Equal(New Date(2024, 3, 5), CDate(SqlServerStandIn.Ejecutar("SELECT fecha FROM REPOSICIONES_CABECERA WHERE IDREPOSICION=@r", "@r", idreposicion)))
        Assert.Equal(New Date(2024, 3, 6), CDate(SqlServerStandIn.Ejecutar("SELECT fecha_traslado FROM REPOSICIONES_CABECERA WHERE IDREPOSICION=@r", "@r", idreposicion)))
    End Sub

    ' Job 20: with no movement type chosen, the warehouse notes of every type are listed.
    <Fact>
    Public Sub ConsultasStock_DAO_PartesAlmacen_sin_tipo_lista_todos_los_partes()
        Dim idempresa As Integer = NuevaEmpresa()
        ' The note is dated today at noon. The query below asks for today to today, so the range
        ' must include the whole last day.
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_kardex (codigo_empresa,codigo_almacen,codigo_guia_almacen,fecha,glosa,codigo_estado,numero_documento) VALUES (@e,'01',1,@f,'PARTE','01',1)", "@e", CStr(idempresa), "@f", Today.AddHours(12))
        ' One line of movement '01' with 4 units, joined to the note by company, warehouse and
        ' guide.
        SqlServerStandIn.Ejecutar("INSERT INTO detalle_kardex (secuencia,codigo_empresa,codigo_almacen,codigo_guia_almacen,codigo_movimiento,cantidad) VALUES (1,@e,'01',1,'01',4)", "@e", CStr(idempresa))

        ' Warehouse 01 with an empty movement type, meaning no type filter.
        Dim partes As DataTable = ConsultasStock_DAO.PartesAlmacen("01", "", Today, Today)

        ' Single: the note appears once, with its line's quantity.
        Assert.Equal("PARTE", partes.Rows.Cast(Of DataRow)().Single()("glosa"))
        Assert.Equal(4D, CDec(partes.Rows(0)("cantidad")))
    End Sub

    ' Job 20: the warehouse balances asked for one season list only the products of that season.
    <Fact>
    Public Sub ConsultasStock_DAO_Listar_Saldos_Almacen_filtra_por_temporada()
        Dim idempresa As Integer = NuevaEmpresa()
        ' Random warehouse and item ids keep these products apart from rows of other runs.
        Dim idalmacen As Integer = azar.Next(500000, 900000)
        Dim verano As Integer = azar.Next(500000, 900000)
        Dim producto As String = "TS" & azar.Next(100000, 999999)
        ' Characteristic 1 is the season characteristic. It is inserted only if missing, since it
        ' is shared by all runs.
        SqlServerStandIn.Ejecutar("INSERT INTO caracteristicas (idcaracteristica,caracteristica,identificador) SELECT 1,'TEMPORADA','TEMPORADAS' WHERE NOT EXISTS (SELECT 1 FROM caracteristicas WHERE idcaracteristica=1)")
        ' Two season items: verano is summer and verano + 1 is winter.
        SqlServerStandIn.Ejecutar("INSERT INTO caracteristicas_items (iditem,idcaracteristica,item) VALUES (@v,1,'VERANO'),(@i,1,'INVIERNO')", "@v", verano, "@i", verano + 1)
        ' The company row is inserted only if missing, since the balances join to it.
        SqlServerStandIn.Ejecutar("INSERT INTO empresas (idempresa) SELECT @e WHERE NOT EXISTS (SELECT 1 FROM empresas WHERE idempresa=@e)", "@e", idempresa)
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes (idalmacen,almacen) VALUES (@a,'TIENDA')", "@a", idalmacen)
        ' Product 0 gets the summer item and product 1 the winter item. Both stand in the same
        ' warehouse and company.
        For i As Integer = 0 To 1
            SqlServerStandIn.Ejecutar("INSERT INTO productos (codigo_producto,producto) VALUES (@c,'POLO')", "@c", producto & i)
            SqlServerStandIn.Ejecutar("INSERT INTO productos_caracteristicas (codigo_producto,iditem) VALUES (@c,@t)", "@c", producto & i, "@t", verano + i)
            ' A stock row for each product. vw_stockalafecha must accept inserts in the test
            ' database for this setup to work.
            SqlServerStandIn.Ejecutar("INSERT INTO vw_stockalafecha (codigo_producto,idalmacen,idempresa) VALUES (@c,@a,@e)", "@c", producto & i, "@a", idalmacen, "@e", idempresa)
        Next

        ' The season filter holds the summer item alone. The other arguments take their empty or
        ' default forms.
        Dim saldos As DataTable = ConsultasStock_DAO.Listar_Saldos_Almacen(CStr(idalmacen), "", Nothing, {CStr(verano)}, Nothing, "", Definiciones.eTipoBusqueda.Todos, False, "S", False, False)

        ' Only product 0, the summer product, is listed.
        Assert.Equal(producto & "0", saldos.Rows.Cast(Of DataRow)().Single()("codigo_producto"))
        ' The season name comes from the item, not from the filter's id.
        Assert.Equal("VERANO", saldos.Rows(0)("temporada"))
    End Sub

    ' Job 18: the detailed list of products sold prices a line or a document with no discount stored
    ' as undiscounted, instead of leaving the public price and the general total null.
    <Fact>
    Public Sub ConsultasVentasCaja_DAO_ProductosVendidosDetallado_sin_descuento_guardado_no_deja_nulos()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim dia As New Date(2031, 7, 8)
        ' Header 1 has a NULL general discount and header 2 a discount of 37.5 percent, both on
        ' the same day.
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento_caja (codigo_empresa,codigo_movimiento_caja,fecha,codigo_documento,documento,codigo_estado,porcentaje_descuento) " &
                                  "VALUES (@e,1,@f,'002','001-1','01',NULL),(@e,2,@f,'002','001-2','01',37.5)", "@e", empresa, "@f", dia)
        ' Line PA: 2 at 100 with 12.5 percent line discount, total 175. Line PB: 1 at 40 with a
        ' NULL line discount, total 25.
        SqlServerStandIn.Ejecutar("INSERT INTO detalle_documento_caja (codigo_empresa,codigo_movimiento_caja,codigo_detalle,codigo_producto,cantidad,precio_unitario,porcentaje_descuento,importe_total) " &
                                  "VALUES (@e,1,1,'PA',2,100,12.5,175),(@e,2,1,'PB',1,40,NULL,25)", "@e", empresa)

        ' Company 0 and a one-day range. Nothing leaves the remaining filter out.
        Dim vendidos As DataTable = ConsultasVentasCaja_DAO.ProductosVendidosDetallado(0, dia, dia, Nothing)

        Dim sinDescuentoGeneral As DataRow = vendidos.Select("codigo_producto='PA'").Single()
        ' PA's public price is 100 less 12.5 percent = 87.5. Its general total is 175 unchanged,
        ' because the NULL header discount counts as 0.
        Assert.Equal(87.5D, CDec(sinDescuentoGeneral("pre_publico")))
        Assert.Equal(175D, CDec(sinDescuentoGeneral("importe_total_general")))
        Dim sinDescuentoDeLinea As DataRow = vendidos.Select("codigo_producto='PB'").Single()
        ' PB's public price is 40, because the NULL line discount counts as 0. Its general total
        ' applies the header's 37.5 percent: 40 × 0.625 = 25.
        Assert.Equal(40D, CDec(sinDescuentoDeLinea("pre_publico")))
        Assert.Equal(25D, CDec(sinDescuentoDeLinea("importe_total_general")))
    End Sub

    ' Over two days the seller's average ticket and units per ticket are those of the whole range:
    ' 180 in three tickets with six units give 60 and 2, not the daily 50 + 80 and 1 + 4.
    <Fact>
    Public Sub ConsultasVentasCaja_DAO_VentasVendedorDetalleAcumulado_promedia_todo_el_rango()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim vendedor As Integer = azar.Next(100000, 999999)
        ' A seller of its own, so the accumulated row holds this test's sales alone.
        SqlServerStandIn.Ejecutar("INSERT INTO clientes_vendedores (idvendedor,vendedor) VALUES (@v,'ANA')", "@v", vendedor)
        ' Each array holds day, amount and units. Day 1 has sales of 40 and 60 with one unit each.
        ' Day 2 has one sale of 80 with four units.
        For Each venta In {({1, 40, 1}), ({1, 60, 1}), ({2, 80, 4})}
            ' SCOPE_IDENTITY returns the idtransaccion generated by this insert. The detail line
            ' is attached to it.
            Dim transaccion As Integer = CInt(SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento (idempresa,idsucursal,idvendedor,codigo_documento,fecha_documento,importe_subtotal,importe_total,codigo_estado) " &
                "VALUES (@e,1,@v,'002',@f,@i,@i,'01'); SELECT CAST(SCOPE_IDENTITY() AS int)", "@e", empresa, "@v", vendedor, "@f", New Date(2031, 8, venta(0)), "@i", venta(1)))
            SqlServerStandIn.Ejecutar("INSERT INTO detalle_documento (idtransaccion,secuencia,codigo_producto,cantidad) VALUES (@t,1,'P1',@c)", "@t", transaccion, "@c", venta(2))
        Next

        ' The row of this seller over both days.
        Dim fila As DataRow = ConsultasVentasCaja_DAO.VentasVendedorDetalleAcumulado(New Date(2031, 8, 1), New Date(2031, 8, 2), "S").Select("CodigoAsesor=" & vendedor).Single()

        ' Three tickets over the range.
        Assert.Equal(3, CInt(fila("Tickets")))
        ' Averages over the whole range: 180 / 3 = 60 per ticket and 6 / 3 = 2 units per ticket.
        ' Adding each day's own averages would give 130 and 5.
        Assert.Equal(60D, CDec(fila("TicketPromedio")))
        Assert.Equal(2D, CDec(fila("Und/Ticket")))
    End Sub

    ' A kardex header with two detail lines is listed once, with the quantity of both lines.
    <Fact>
    Public Sub ConsultasStock_DAO_listaCabecerasPorCodigo_lista_una_vez_cada_cabecera()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim almacen As Integer = azar.Next(100000, 999999)
        ' Kardex header of a random warehouse, so only this header matches the warehouse filter
        ' below.
        Dim idkardex As Integer = CInt(SqlServerStandIn.Ejecutar("INSERT INTO cabecera_kardex (idempresa,idalmacen,codigo_documento,numero_documento,codigo_estado,fecha) " &
            "VALUES (@e,@a,'007',1,'01',@f); SELECT CAST(SCOPE_IDENTITY() AS int)", "@e", empresa, "@a", almacen, "@f", New Date(2031, 8, 1)))
        ' Two lines of 2 and 3 units under the same header.
        SqlServerStandIn.Ejecutar("INSERT INTO detalle_kardex (idkardex,secuencia,codigo_producto,cantidad) VALUES (@k,1,'P1',2),(@k,2,'P2',3)", "@k", idkardex)

        ' Assert.Single fails if the header came back once per line.
        Dim fila As DataRow = Assert.Single(ConsultasStock_DAO.listaCabecerasPorCodigo(almacen, Nothing, Nothing, "").Rows.Cast(Of DataRow)())

        Assert.Equal(idkardex, CInt(fila("idkardex")))
        ' The header's quantity is the sum of its lines: 2 + 3 = 5.
        Assert.Equal(5D, CDec(fila("cantidad")))
    End Sub

    ' Job 21: a new product is written with its purchase code, characteristic and list price, and read back.
    <Fact>
    Public Sub Producto_DAO_Nuevo_graba_el_producto_y_sus_precios()
        ' Sets the company whose lists and products the DAO writes. Its id is not needed
        ' afterwards.
        NuevaEmpresa()
        Dim codigo As String = "PR" & azar.Next(100000, 999999)
        Dim producto As New Producto_BE With {.Codigo_Producto = codigo, .Producto = "POLO BASICO", .Codigo_Estado = "01", .Codigo_UniMed = "UND",
            .Idcategoria = 1, .Idlinea = 2, .Idsublinea = 3, .Codigo_Marca = 4, .Tipo_Producto = 1, .Flag_Inafecto = "N", .Flag_Percepcion = "N",
            .Flag_No_Kardex = "N", .Flag_Padre = "N", .Codigo_Barras = "775" & codigo,
            .Compras = New List(Of Producto_BE.CompraBE) From {New Producto_BE.CompraBE With {.Codigo_Compra = "C-" & codigo}},
            .Caracteristicas = New List(Of Producto_BE.CaracteristicasBE) From {New Producto_BE.CaracteristicasBE With {.Iditem = 11}},
            .ListaPrecios = New List(Of Producto_BE.ListaPreciosBE) From {New Producto_BE.ListaPreciosBE With {.Idlista = 1, .Idprecio = 1, .Precio = 39.9D}}}

        ' Nuevo writes the product, its purchase code, its characteristic and its list price.
        Assert.True(Producto_DAO.Nuevo(producto))

        ' Obtener maps the written columns back into a new entity.
        Dim leido As Producto_BE = Producto_DAO.Obtener(codigo)
        Assert.Equal("POLO BASICO", leido.Producto)
        Assert.Equal(2, leido.Idlinea)
        Assert.Equal(4, leido.Codigo_Marca)
        Assert.Equal("775" & codigo, leido.Codigo_Barras)
        ' List 1 holds the price 39.9 for this product.
        Assert.Equal(39.9D, CDec(SqlServerStandIn.Ejecutar("SELECT precio FROM lista_precios_detalle_item WHERE codigo_producto=@c AND idlista=1", "@c", codigo)))
        ' The purchase code written with the product.
        Assert.Equal("C-" & codigo, SqlServerStandIn.Ejecutar("SELECT codigo_compra FROM productos_compras WHERE codigo_producto=@c", "@c", codigo))
        ' The characteristic item 11 written with the product.
        Assert.Equal(11, CInt(SqlServerStandIn.Ejecutar("SELECT iditem FROM productos_caracteristicas WHERE codigo_producto=@c", "@c", codigo)))
    End Sub

    Private Shared Function PreciosDeProducto(ByVal codigo As String, ByVal precio As Decimal) As DataTable
        Dim tabla As New DataTable
        ' Grid columns of a price list in the order the DAO reads them.
        For Each columna As String In {"codigo", "precio_unitario", "porc_descuento", "flag_oferta_distribuidor", "precio_oferta_distribuidor",
                                       "precio_publico", "porc_descuento_publico", "flag_precio_oferta", "precio_oferta"}
            ' The code and the flag columns are text. Every price and percentage column is
            ' Decimal.
            tabla.Columns.Add(columna, If(columna = "codigo" OrElse columna.StartsWith("flag"), GetType(String), GetType(Decimal)))
        Next
        ' One product with no discounts, flags "N", and every price equal to the one given.
        tabla.Rows.Add(codigo, precio, 0D, "N", precio, precio, 0D, "N", precio)
        Return tabla
    End Function

    ' Job 22: a new price list in soles takes the company's next code, and its product price is kept in
    ' soles and, at the POS exchange rate, in dollars.
    <Fact>
    Public Sub Lista_Precio_DAO_Nuevo_graba_la_lista_con_sus_precios()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' POS exchange rate 4. The dollar price is expected to be the soles price divided by it.
        ConfigurationManager.AppSettings.Set("tipo_cambio_pos", "4")
        Dim lista As New Lista_Precio_BE With {.Lista = "TIENDAS", .Abreviado = "TDA", .Codigo_Moneda = "01", .Flag_Vigente = "S",
            .Flag_Precio_Editable = "N", .Flag_Descuento_Editable = "N", .Flag_PuntoVenta = "S", .Flag_Exportacion = "N", .Codigo_Almacen = "01"}

        ' The same list entity is saved twice, with different products. Each call creates a list.
        Assert.True(Lista_Precio_DAO.Nuevo(lista, PreciosDeProducto("P001", 50D), Nothing, Nothing, Nothing))
        ' With a new company the first list takes code 1 and this one code 2.
        Assert.True(Lista_Precio_DAO.Nuevo(lista, PreciosDeProducto("P002", 20D), Nothing, Nothing, Nothing))

        ' Header of list 2 read back through the DAO.
        Dim leida As Lista_Precio_BE = Lista_Precio_DAO.Obtener_Cabecera(2)
        Assert.Equal("TIENDAS", leida.Lista)
        Assert.Equal("S", leida.Flag_PuntoVenta)
        ' List 2's product price in soles is 20.
        Assert.Equal(20D, CDec(SqlServerStandIn.Ejecutar("SELECT precio_unitario_mn FROM detalle_lista_precios WHERE codigo_empresa=@e AND codigo_lista=2", "@e", empresa)))
        ' The same price in dollars at the POS rate: 20 / 4 = 5.
        Assert.Equal(5D, CDec(SqlServerStandIn.Ejecutar("SELECT precio_unitario_me FROM detalle_lista_precios WHERE codigo_empresa=@e AND codigo_lista=2", "@e", empresa)))
    End Sub

    ' Job 23: a new client is written with its contacts and read back by its new id.
    <Fact>
    Public Sub Persona_DAO_Nuevo_graba_el_cliente_con_sus_contactos()
        ' A random eight-digit identity number, so this person does not meet a person of an
        ' earlier run.
        Dim dni As String = CStr(azar.Next(10000000, 99999999))
        ' The name, surnames and addresses are given in mixed case. The assertions expect the
        ' saved name and delivery address in upper case.
        Dim persona As New Persona_BE With {.Persona = "Quispe Rojas Ana", .Abreviado = "ANA", .Apellido_Paterno = "Quispe", .Apellido_Materno = "Rojas",
            .Nombres = "Ana", .Flag_PNatural = "S", .Tipo_Identidad = "01", .Numero_Identidad = dni, .Direccion = "AV. SOL 123", .Direccion_entrega = "Av. Sol 123",
            .Codigo_Estado = "01", .Flag_Multiple = "N", .Flag_Extranjero = "N", .Ubigeo = "", .Cumpleanio = "", .idzona = "0", .idarea = "0", .idmodulo = "0",
            .flag_mailing = "S", .Contactos = New List(Of Persona_BE.ContactoBE) From {
                New Persona_BE.ContactoBE With {.Secuencia = 1, .Contacto = "JUAN", .Email1 = "juan@example.com"},
                New Persona_BE.ContactoBE With {.Secuencia = 2, .Contacto = "ROSA"}}}

        ' Nuevo returns the new idpersona, greater than 0 when saved.
        Dim idpersona As Integer = Persona_DAO.Nuevo(persona, 1)

        Assert.True(idpersona > 0)
        Dim leida As Persona_BE = Persona_DAO.Obtener(idpersona)
        ' The name is read back in upper case.
        Assert.Equal("QUISPE ROJAS ANA", leida.Persona)
        Assert.Equal(dni, leida.Numero_Identidad)
        ' The delivery address given in mixed case is read back in upper case.
        Assert.Equal("AV. SOL 123", leida.Direccion_entrega)
        ' Both contacts were written under the new id.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM m_personas_contacto WHERE idpersona=@p", "@p", idpersona)))
        ' The person was also registered once as a client.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM m_personas_clientes WHERE idpersona=@p", "@p", idpersona)))
    End Sub

    ' Job 23: a seller's edited abbreviation is saved with the rest of its data.
    <Fact>
    Public Sub ClienteVendedor_DAO_Actualiza_graba_el_abreviado()
        Dim vendedor As New ClienteVendedor_BE With {.Vendedor = "ANA QUISPE", .Abreviado = "ANA", .Codigo_Estado = "01", .Documento_Identidad = "", .Telefono = ""}
        ' Nuevo returns the new seller code. The entity takes it so that Actualiza updates that
        ' seller.
        vendedor.Codigo_Vendedor = CStr(ClienteVendedor_DAO.Nuevo(vendedor))
        ' Only the abbreviation changes between the insert and the update.
        vendedor.Abreviado = "AQUISPE"

        Assert.True(ClienteVendedor_DAO.Actualiza(vendedor))
        ' The update wrote the new abbreviation.
        Assert.Equal("AQUISPE", ClienteVendedor_DAO.Obtener(CInt(vendedor.Codigo_Vendedor)).Abreviado)
    End Sub

    ' Job 24: a purchase order is numbered for the company and its lines are listed back.
    <Fact>
    Public Sub Compra_Orden_DAO_Nuevo_graba_la_orden_con_sus_lineas()
        NuevaEmpresa()
        ' Purchase order of one line, 10 units at 10, plus 18 percent tax: 118. Not
        ' predistributed, with no distributions.
        Dim orden As New Compra_Orden_BE With {.IdPersona = 7, .Fecha_Emision = Today, .Fecha_Vencimiento = Today.AddDays(30), .Fecha_Entrega = Today.AddDays(10),
            .Codigo_ForPag = "", .Codigo_Moneda = "01", .Condicion_Pago = "CREDITO 30", .Direccion_Entrega = "ALMACEN CENTRAL", .Observacion = "REPOSICION",
            .Tipo_Cambio = 3.7D, .Porc_Impuesto = 18D, .Importe_SubTotal = 100D, .Importe_Impuesto = 18D, .Importe_Total = 118D, .Local_Exterior = "L",
            .Incluye_Impuesto = "N", .titulo_uso = "", .referencia = "", .area_trabajo = "", .Codigo_documento = "013", .Flag_PreDistribuida = "N",
            .Detalles = New List(Of Compra_Orden_BE.DetalleBE) From {
                New Compra_Orden_BE.DetalleBE With {.Codigo_Producto = "P001", .idalmacen = 1, .Descripcion_Articulo = "POLO", .Marca = "", .Flag_Inafecto = "N",
                                                    .Cantidad = 10D, .Precio_Unitario = 10D, .Precio_Total = 100D, .Codigo_UniMed = "UND", .Obs = "", .fecha_entrega = Today,
                                                    .Distribuciones = New List(Of Compra_Orden_BE.DetalleBE.DetalleDistribucionBE)}}}

        ' The same entity saved twice gives two orders.
        Dim idorden As Integer = Compra_Orden_DAO.Nuevo(orden)
        Dim segunda As Integer = Compra_Orden_DAO.Nuevo(orden)

        ' The second order's id follows the first's.
        Assert.Equal(idorden + 1, segunda)
        ' With a new company the second order takes number 100001.
        Assert.Equal(100001, CInt(SqlServerStandIn.Ejecutar("SELECT numero_orden FROM compras_orden_cabecera WHERE idorden=@o", "@o", segunda)))
        ' Lines of the first order read back.
        Dim lineas As DataTable = Compra_Orden_DAO.Listar_Todos_Detalles(idorden)
        Assert.Equal("P001", lineas.Rows.Cast(Of DataRow)().Single()("codigo_producto"))
        ' The line total is the line's price total, 100.
        Assert.Equal(100D, CDec(lineas.Rows(0)("importe_total")))
    End Sub

    ' Job 24: a purchase request keeps its lines' purchase type when it is edited.
    <Fact>
    Public Sub Compra_Solicitud_DAO_Actualiza_conserva_el_tipo_de_compra()
        NuevaEmpresa()
        ' Request of one line of purchase type "02", with state "03".
        Dim solicitud As New Compra_Solicitud_BE With {.Fecha_Solicitud = Today, .Fecha_entrega = Today.AddDays(7), .Observacion = "UTILES", .Codigo_moneda = "01",
            .Tipo_cambio = 3.7D, .Titulo_uso = "", .Area_trabajo = "",
            .Detalles = New List(Of Compra_Solicitud_BE.DetalleBE) From {
                New Compra_Solicitud_BE.DetalleBE With {.Codigo_Producto = "P001", .IdAlmacen = 1, .Descripcion_Articulo = "PAPEL", .Flag_InAfecto = "N",
                                                        .Cantidad_Solicitada = 5D, .Precio_Referencial = 2D, .Importe_total = 10D, .Codigo_UniMed = "UND", .Centro_costo = "",
                                                        .Obs_Item = "", .Fecha_Entrega = Today, .Codigo_estado = "03", .Cuenta = "", .Tipo_compra = "02",
                                                        .Distribuciones = New List(Of Compra_Solicitud_BE.DetalleBE.DetalleDistribucionBE)}}}
        ' Nuevo returns the new id. The entity takes it so Actualiza edits this request.
        solicitud.IdSolicitud = Compra_Solicitud_DAO.Nuevo(solicitud, Nothing)
        ' Only the observation changes. The line must keep its purchase type.
        solicitud.Observacion = "UTILES DE OFICINA"

        Assert.True(Compra_Solicitud_DAO.Actualiza(solicitud))
        ' Convert.ToString turns a NULL into "", so a purchase type lost by the update fails the
        ' comparison instead of the cast.
        Assert.Equal("02", Convert.ToString(Compra_Solicitud_DAO.Listar_Todos_Detalles(solicitud.IdSolicitud).Rows.Cast(Of DataRow)().Single()("tipo_compra")))
    End Sub

    ' Job 24: a purchase order's line distributions are written with the order and written again when it is edited.
    <Fact>
    Public Sub Compra_Orden_DAO_Nuevo_y_Actualiza_graban_las_distribuciones()
        NuevaEmpresa()
        ' Predistributed order ("S") whose one line of 10 units is split 6 to warehouse 1 and 4 to
        ' warehouse 2.
        Dim orden As New Compra_Orden_BE With {.IdPersona = 7, .Fecha_Emision = Today, .Fecha_Vencimiento = Today.AddDays(30), .Fecha_Entrega = Today.AddDays(10),
            .Codigo_ForPag = "", .Codigo_Moneda = "01", .Condicion_Pago = "CREDITO 30", .Direccion_Entrega = "ALMACEN CENTRAL", .Observacion = "REPOSICION",
            .Tipo_Cambio = 3.7D, .Porc_Impuesto = 18D, .Importe_SubTotal = 100D, .Importe_Impuesto = 18D, .Importe_Total = 118D, .Local_Exterior = "L",
            .Incluye_Impuesto = "N", .titulo_uso = "", .referencia = "", .area_trabajo = "", .Codigo_documento = "013", .Flag_PreDistribuida = "S",
            .Detalles = New List(Of Compra_Orden_BE.DetalleBE) From {
                New Compra_Orden_BE.DetalleBE With {.Codigo_Producto = "P001", .idalmacen = 1, .Descripcion_Articulo = "POLO", .Marca = "", .Flag_Inafecto = "N",
                                                    .Cantidad = 10D, .Precio_Unitario = 10D, .Precio_Total = 100D, .Codigo_UniMed = "UND", .Obs = "", .fecha_entrega = Today,
                                                    .Distribuciones = New List(Of Compra_Orden_BE.DetalleBE.DetalleDistribucionBE) From {
                    New Compra_Orden_BE.DetalleBE.DetalleDistribucionBE With {.Secuencia = 1, .Fecha_Entrega = Today, .IdAlmacen = 1, .Cantidad_Solicitada = 6D},
                    New Compra_Orden_BE.DetalleBE.DetalleDistribucionBE With {.Secuencia = 2, .Fecha_Entrega = Today, .IdAlmacen = 2, .Cantidad_Solicitada = 4D}}}}}
        ' Nuevo returns the order id, which the lambda below uses to read the distributions.
        orden.IdOrden = Compra_Orden_DAO.Nuevo(orden)
        ' Re-reads the distributions of product P001 on each call, in sequence order, as
        ' quantities.
        Dim cantidades = Function() Compra_Orden_DAO.Listar_Todos_Detalles_Distribuciones(orden.IdOrden, "P001").Rows.Cast(Of DataRow)().
                                        OrderBy(Function(r) CInt(r("secuencia"))).Select(Function(r) CDec(r("cantidad_solicitada"))).ToList()
        ' After the insert: 6 then 4.
        Assert.Equal(New List(Of Decimal) From {6D, 4D}, cantidades())
        orden.Observacion = "REPOSICION URGENTE"

        Assert.True(Compra_Orden_DAO.Actualiza(orden))
        ' After the edit, still 6 then 4. Distributions lost by the update would give an empty
        ' list, and written twice they would give four entries.
        Assert.Equal(New List(Of Decimal) From {6D, 4D}, cantidades())
    End Sub

    ' Job 31: a configuration item is written into soluflex_cpe..Configuracion inside a transaction, even when
    ' that database is first reached there, and read back.
    <Fact>
    Public Sub Configuracion_DAO_Nuevo_graba_en_la_otra_base_y_se_lee()
        ' A random value, so the row written by this run is the only one with it.
        Dim valor As String = "V" & azar.Next(100000, 999999)

        ' Table 7, item 1, active.
        Assert.True(Configuracion_DAO.Nuevo(New Configuracion_BE With {.IdTabla = 7, .IdItem = 1, .vcValor = valor, .vcAbreviatura = "CFG", .bEstado = "1"}))

        ' Exactly one configuration row with this run's value is listed back.
        Assert.Single(Configuracion_DAO.Listar_Todas_Configuraciones().Select("vcValor = '" & valor & "'"))
    End Sub

    ' Job 31: changing one item of a configuration table that holds two items changes that item alone.
    <Fact>
    Public Sub Configuracion_DAO_Actualiza_cambia_solo_su_item()
        ' A random configuration table id, so its two items belong to this run only.
        Dim tabla As Integer = azar.Next(1000, 999999)
        For item As Integer = 1 To 2
            ' Items 1 and 2 of the table, with values V1 and V2.
            Assert.True(Configuracion_DAO.Nuevo(New Configuracion_BE With {.IdTabla = tabla, .IdItem = item, .vcValor = "V" & item, .vcAbreviatura = "CFG", .bEstado = "1"}))
        Next

        ' Changes item 2 of the table only.
        Assert.True(Configuracion_DAO.Actualiza(New Configuracion_BE With {.IdTabla = tabla, .IdItem = 2, .vcValor = "NUEVO", .vcAbreviatura = "CFG", .bEstado = "1"}))

        ' Items of this table in IdItem order.
        Dim items As DataRow() = Configuracion_DAO.Listar_Todas_Configuraciones().Select("IdTabla = " & tabla, "IdItem")
        ' Item 1 keeps V1 and item 2 has the new value. An update that ignored the item would
        ' change both.
        Assert.Equal({"V1", "NUEVO"}, items.Select(Function(f) CStr(f("vcValor"))).ToArray())
    End Sub

    ''' <summary>An empty table with the columns of a database table in their order: the DAOs' bulk copies
    ''' match the caller's columns to the table's by position.</summary>
    Private Shared Function ComoTabla(ByVal nombre As String) As DataTable
        ' Reads the table's schema only: WHERE 1 = 0 returns no rows but keeps the columns in
        ' their order.
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        ' The table name is concatenated into the query. Callers pass fixed table names only.
        Return db.ExecuteDataSet(db.GetSqlStringCommand("SELECT * FROM " & nombre & " WHERE 1 = 0")).Tables(0)
    End Function

    ' Job 22: a new price list is written with its products and prices (SqlBulkCopy) and they read back.
    <Fact>
    Public Sub ListaPrecio_DAO_nuevo_graba_los_precios_de_la_lista()
        ' Product rows with the columns of lista_precios_detalle, one product LP1.
        Dim productos As DataTable = ComoTabla("lista_precios_detalle")
        productos.Rows.Add(productos.NewRow())
        productos.Rows(0)("codigo_producto") = "LP1"
        ' the grid's 11 descriptive columns (8 to 18), which nuevo removes before the copy
        Dim precios As DataTable = ComoTabla("lista_precios_detalle_item")
        ' Eleven text columns are inserted at ordinals 8 to 18. Each SetOrdinal places a column
        ' after the one before, so the table's own columns from ordinal 8 on move to 19 and later.
        For i As Integer = 8 To 18
            precios.Columns.Add("descriptiva" & i).SetOrdinal(i)
        Next
        Dim fila As DataRow = precios.NewRow()
        ' One price row: price type 1, product LP1, price 45.5, discount 10 percent.
        fila("idprecio") = 1 : fila("codigo_producto") = "LP1" : fila("precio") = 45.5D : fila("porc_descuento") = 10D
        precios.Rows.Add(fila)

        ' The list is saved with its products and prices. nuevo removes the descriptive columns
        ' before copying.
        Assert.True(ListaPrecio_DAO.nuevo(New ListaPrecio_BE With {.Lista = "OUTLET", .Codigo_Moneda = "01", .Flag_Maestro = "N"}, precios, productos))

        ' nuevo writes the new idlista back into the caller's price rows, which is how the test
        ' learns the id.
        Dim idlista As Integer = CInt(precios.Rows(0)("idlista"))
        ' The price row arrived in lista_precios_detalle_item under that list.
        Assert.Equal(45.5D, CDec(SqlServerStandIn.Ejecutar("SELECT precio FROM lista_precios_detalle_item WHERE idlista = @l AND codigo_producto = 'LP1'", "@l", idlista)))
        ' The product row arrived in lista_precios_detalle under that list.
        Assert.Equal("LP1", SqlServerStandIn.Ejecutar("SELECT codigo_producto FROM lista_precios_detalle WHERE idlista = @l", "@l", idlista))
    End Sub

    ' Job 22: a new liquidation is written with its lines and branches (SqlBulkCopy) and its lines read back.
    <Fact>
    Public Sub Liquidaciones_DAO_nuevo_graba_las_lineas_de_la_liquidacion()
        ' Lines with the columns of promocion_liquidaciones_detalle plus two grid columns,
        ' producto and ACTIVO.
        Dim lineas As DataTable = ComoTabla("promocion_liquidaciones_detalle")
        lineas.Columns.Add("producto")
        lineas.Columns.Add("ACTIVO")
        Dim fila As DataRow = lineas.NewRow()
        ' One line: product LQ1 at 19.9 with 30 percent discount.
        fila("codigo_producto") = "LQ1" : fila("precio") = 19.9D : fila("porc_descuento") = 30D
        lineas.Rows.Add(fila)
        ' Branch rows with the table's columns, one for branch 1.
        Dim sucursales As DataTable = ComoTabla("promocion_liquidaciones_sucursal")
        sucursales.Rows.Add(sucursales.NewRow())
        sucursales.Rows(0)("idsucursal") = 1
        Dim dao As New Liquidaciones_DAO

        ' A liquidation running from today for seven days.
        Assert.True(dao.nuevo(New Liquidaciones_BE With {.descripcion = "FIN DE TEMPORADA", .abreviado = "FT", .codigo_estado = "01",
                                                          .fecha_inicio = Today, .fecha_fin = Today.AddDays(7)}, lineas, sucursales))

        ' nuevo writes the new idliquidacion back into the caller's line rows.
        Dim id As Integer = CInt(lineas.Rows(0)("idliquidacion"))
        ' The lines are read back through the DAO by that id.
        Dim leidas As DataTable = dao.traerDetalle(id)
        Assert.Equal("LQ1", leidas.Rows(0)("codigo_producto"))
        Assert.Equal(19.9D, CDec(leidas.Rows(0)("precio")))
        ' One branch was written.
        Assert.Single(dao.traerSucursales(id).Rows)
    End Sub

    ' Job 24: approving a supplier agreement writes its state in the transaction of its audit movement; both stay.
    <Fact>
    Public Sub AcuerdoProveedor_DAO_aprobarOC_aprueba_el_acuerdo_al_instante()
        Dim acuerdo As New AcuerdosProveedor_BE With {.IdEmpresa = 1, .IdProveedor = 5, .Codigo_moneda = "01", .Titulo = "TEMPORADA", .Fecha_inicio = Today,
            .Fecha_caducidad = Today.AddMonths(6), .Fecha_registro = Today, .Detalles = New List(Of AcuerdosProveedor_BE.DetalleBE) From {
                New AcuerdosProveedor_BE.DetalleBE With {.Codigo_producto = "AP1", .Codigo_unimed = "UND", .Importe = 12D, .Producto = "POLO"}}}
        ' nuevo returns the agreement id and fills acuerdo.IdAuditoria, which the approval needs.
        Dim id As Integer = AcuerdoProveedor_DAO.nuevo(acuerdo)
        ' Times the approval alone.
        Dim reloj As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()

        ' aprobarOC receives the agreement and its audit id.
        Assert.True(AcuerdoProveedor_DAO.aprobarOC(id, acuerdo.IdAuditoria))

        ' The approval must finish within five seconds. A call that blocks until a timeout fails
        ' here even if it ends up saving.
        Assert.InRange(reloj.Elapsed.TotalSeconds, 0, 5)
        ' The agreement's state is now '25'.
        Assert.Equal("25", SqlServerStandIn.Ejecutar("SELECT codigo_estado FROM acuerdo_proveedor_cabecera WHERE idacuerdo = @i", "@i", id))
        ' The audit record of the agreement has an approval movement, state 2, with that text.
        Assert.Equal("APROBACION DE AC", SqlServerStandIn.Ejecutar("SELECT glosa FROM auditoria_movimientos WHERE idauditoria = @a AND idestado = 2", "@a", acuerdo.IdAuditoria))
    End Sub

    ' Job 24: on a machine whose culture writes decimals with a comma, a line with a fractional amount is saved as it is.
    <Fact>
    Public Sub AcuerdoProveedor_DAO_nuevo_guarda_los_decimales_en_cualquier_cultura()
        ' The culture is saved so Finally can put it back for the other tests.
        Dim cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' es-ES writes decimals with a comma: 12.5 prints as "12,5".
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
            ' A line with a fractional amount, 12.5, and discount, 2.5.
            Dim acuerdo As New AcuerdosProveedor_BE With {.IdEmpresa = 1, .IdProveedor = 5, .Codigo_moneda = "01", .Titulo = "TEMPORADA", .Fecha_inicio = Today,
                .Fecha_caducidad = Today.AddMonths(6), .Fecha_registro = Today, .Detalles = New List(Of AcuerdosProveedor_BE.DetalleBE) From {
                    New AcuerdosProveedor_BE.DetalleBE With {.Codigo_producto = "AP2", .Codigo_unimed = "UND", .Importe = 12.5D, .Porc_descuento = 2.5D, .Producto = "POLO"}}}

            ' nuevo returns the agreement id used to find the line.
            Dim id As Integer = AcuerdoProveedor_DAO.nuevo(acuerdo)

            ' The amount is stored as 12.5. Text built with the comma culture would not be read
            ' back as that value.
            Assert.Equal(12.5D, CDec(SqlServerStandIn.Ejecutar("SELECT importe FROM acuerdo_proveedor_detalle WHERE idacuerdo = @i", "@i", id)))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    ' Two payments of one quick sale that both point to the same earlier cash
    ' document each add a counter-entry under it, numbered 1 and 2 (not both 1, which met the key).
    <Fact>
    Public Sub DocumentoVentaDAO_Nuevo_numera_los_dos_pagos_al_mismo_documento_referido()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim almacen As String = "01"
        PrepararCaja(empresa, almacen, True)
        ' The standard quick sale, whose payments are replaced below.
        Dim venta As DocumentoVenta_BE = VentaRapida("P001")
        ' Two payments of 18 and 100, 118 in all. Both refer to earlier cash document 900 in form
        ' 004.
        venta.Movimientos = New List(Of DocumentoVenta_BE.MovimientoBE) From {
            New DocumentoVenta_BE.MovimientoBE With {.Secuencia_Movimiento = 1, .Fecha = Today, .Tipo_Cambio = 3.7D, .Flag_NC_Otro_Pos = "N", .Codigo_Movimiento_Caja_Ref = 900,
                                                     .Codigo_Forma_PagoVenta = "004", .Codigo_Moneda = "01", .Importe_Total = 18D},
            New DocumentoVenta_BE.MovimientoBE With {.Secuencia_Movimiento = 2, .Fecha = Today, .Tipo_Cambio = 3.7D, .Flag_NC_Otro_Pos = "N", .Codigo_Movimiento_Caja_Ref = 900,
                                                     .Codigo_Forma_PagoVenta = "004", .Codigo_Moneda = "01", .Importe_Total = 100D}}

        ' The sale is saved and takes number 42 as usual.
        Assert.Equal("001-0000042", DocumentoVentaDAO.Nuevo(venta, SalidaPos(almacen, "P001"), Nothing, Nothing, Nothing, False))

        ' Their counter-entries under 900 take sequences 1 and 2, which sum to 3. Two entries
        ' numbered 1 would sum to 2 or meet the key.
        Assert.Equal(3, CInt(SqlServerStandIn.Ejecutar("SELECT SUM(secuencia_movimiento) FROM movimiento_documento_caja WHERE codigo_empresa=@e AND codigo_movimiento_caja=900", "@e", empresa)))
    End Sub

    ' The same for payments added to a cash document (Documento_Caja_DAO.NuevoMovimientoConCuotas).
    <Fact>
    Public Sub Documento_Caja_DAO_Nuevo_Movimiento_numera_los_dos_pagos_al_mismo_documento_referido()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' Cash document 5 receives the payments. The counter-entries go under document 900.
        Dim documento As New Documento_Caja_BE With {.Codigo_Movimiento_Caja = 5, .Movimientos = New List(Of Documento_Caja_BE.MovimientoBE)}
        For secuencia As Integer = 1 To 2
            ' Two payments of 10, sequences 1 and 2, both referring to document 900 in form 004.
            documento.Movimientos.Add(New Documento_Caja_BE.MovimientoBE With {.Secuencia_Movimiento = secuencia, .Fecha = Today, .Tipo_Cambio = 3.7D, .Flag_NC_Otro_Pos = "N",
                .Codigo_Movimiento_Caja_Ref = 900, .Gift_Card = "", .NC_Documento = "", .NC_Origen = "", .Codigo_Forma_PagoVenta = "004", .Codigo_Moneda = "01", .Importe_Total = 10D})
        Next

        ' No caller transaction: the DAO works in its own.
        Assert.True(Documento_Caja_DAO.Nuevo_Movimiento(documento, Nothing, Nothing))

        ' Counter-entries 1 and 2 under document 900: sum 3.
        Assert.Equal(3, CInt(SqlServerStandIn.Ejecutar("SELECT SUM(secuencia_movimiento) FROM movimiento_documento_caja WHERE codigo_empresa=@e AND codigo_movimiento_caja=900", "@e", empresa)))
    End Sub

    ' A sales header stored without a name shows its person's name.
    <Fact>
    Public Sub DocumentoVentaDAO_ObtenerCabecera_sin_nombre_da_el_de_la_persona()
        Dim empresa As Integer = NuevaEmpresa()
        ' A person id unique to the company, so the header's person is the one inserted here.
        Dim persona As Integer = 700000 + empresa
        SqlServerStandIn.Ejecutar("INSERT INTO m_personas (idpersona,persona) VALUES (@p,'ANA RUIZ')", "@p", persona)
        ' A header with a NULL name, pointing to that person.
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento (idempresa,codigo_documento,idpersona,nombre,importe_total) VALUES (@e,'002',@p,NULL,118)", "@e", empresa, "@p", persona)
        ' The highest id of the company is this header, since the company is new.
        Dim id As Integer = CInt(SqlServerStandIn.Ejecutar("SELECT MAX(idtransaccion) FROM cabecera_documento WHERE idempresa=@e", "@e", empresa))

        ' ObtenerCabecera fills the missing name from the person.
        Assert.Equal("ANA RUIZ", DocumentoVentaDAO.ObtenerCabecera(id).Nombre)
    End Sub

    ' A reception document without lines is saved (the empty line batch is not run).
    <Fact>
    Public Sub Documento_Recepcion_DAO_Nuevo_graba_un_documento_sin_lineas()
        Dim idempresa As Integer = NuevaEmpresa()
        ' A reception document with an empty list of lines.
        Dim documento As New Documento_Recepcion_BE With {.IdPersona = 1, .Codigo_Documento = "001", .Documento = "F001-1", .Glosa = "SIN LINEAS",
            .Fecha_Emision = Today, .Codigo_Moneda = "01", .Tipo_Cambio = 3.7D, .Detalles = New List(Of Documento_Recepcion_BE.DetalleBE)}

        ' Nuevo saves the header and skips the empty line batch.
        Assert.True(Documento_Recepcion_DAO.Nuevo(documento))

        ' One header under the company.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM documentos_recepcion_cabecera WHERE idempresa=@e", "@e", idempresa)))
    End Sub

    ' Two movements of one transaction in one list get movement numbers 1 and 2.
    <Fact>
    Public Sub Documento_Transaccion_DAO_Nuevo_Movimiento_numera_cada_movimiento_de_la_lista()
        NuevaEmpresa()
        ' A random transaction id. The movements need no header for this check.
        Dim idtransaccion As Integer = azar.Next(100000000, 999999999)
        Dim movimientos As New List(Of Documento_Transaccion_BE.MovimientoBE)
        For i As Integer = 1 To 2
            ' Movements of 10 and 20 under the same transaction, form 001.
            movimientos.Add(New Documento_Transaccion_BE.MovimientoBE With {.idtransaccion = idtransaccion, .fecha = Today, .importe = 10D * i,
                .importe_mn = 10D * i, .tipo_cambio = 3.7D, .codigo_moneda = "01", .codigo_banco = "", .cuenta_banco = "", .flag_retencion = "",
                .codigo_forma_pagoventa = "001", .flag_pos = "", .banco_cheque = "", .codigo_moneda_cheque = "", .flag_cheque = ""})
        Next

        Using cnx As Common.DbConnection = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion).CreateConnection()
            cnx.Open()
            ' The caller's transaction. The DAO writes in it and the test commits, so nothing is
            ' kept unless the commit runs.
            Dim tr As Common.DbTransaction = cnx.BeginTransaction()
            ' Nuevo_Movimiento writes both movements in the transaction given.
            Assert.True(Documento_Transaccion_DAO.Nuevo_Movimiento(movimientos, 0, 0, 0, 0, False, tr))
            tr.Commit()
        End Using

        ' Two distinct movement numbers, 1 and 2. Both numbered 1 would give 1.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(DISTINCT movimiento) FROM movimiento_documento WHERE idtransaccion=@t", "@t", idtransaccion)))
    End Sub

    ' Under a day/month culture, 5 January is still found as 5 January.
    <Fact>
    Public Sub Documento_Transaccion_DAO_ObtenerFecha_encuentra_la_fecha_en_cultura_dia_mes()
        Dim idtransaccion As Integer = azar.Next(100000000, 999999999)
        ' Day 5 of month 1. Read the other way round it would be day 1 of month 5, so a swap shows
        ' up.
        Dim fecha As New Date(2024, 1, 5)
        SqlServerStandIn.Ejecutar("INSERT INTO movimiento_documento_voucher (idtransaccion,movimiento,idvoucher,fecha) VALUES (@t,1,1,@f)",
                                  "@t", idtransaccion, "@f", Definiciones.MiFecha(fecha))
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            ' es-PE writes dates day first.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
            ' ObtenerFecha must find movement 1 of the transaction on that date.
            Assert.True(Documento_Transaccion_DAO.ObtenerFecha(idtransaccion, fecha, 1))
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    ''' <summary>A sales document of its own company with a series row that Nuevo advances.</summary>
    Private Function NuevoDocumentoTransaccion(ByVal lineas As Integer) As Documento_Transaccion_BE
        Dim idempresa As Integer = NuevaEmpresa()
        ' Series 1 of document 001 for the new company at 0. Nuevo advances it.
        SqlServerStandIn.Ejecutar("INSERT INTO documentos_series (idempresa,codigo_documento,numero_serie,numero_actual) VALUES (@e,'001',1,0)", "@e", idempresa)
        ' A document of 10 plus 1.8 tax, 11.8 in all. Several amounts are given as text, as the
        ' entity takes them.
        Dim documento As New Documento_Transaccion_BE With {.Codigo_Documento = "001", .Numero_Serie = 1, .Numero_Documento = 1, .Tipo_Persona = "1", .IdPersona = 5,
            .Fecha_Documento = Today, .Fecha_Vencimiento = Today, .Fecha_Entrega = Today, .Codigo_Moneda = "01", .Glosa = "VENTA", .Tipo_Cambio = 1D,
            .Porc_Impuesto = 18D, .Importe_SubTotal = "10", .Importe_IGV = "1.8", .Importe_Total = "11.8", .Codigo_ForPag = "", .Documento_Referencia = "",
            .Nombre = "CLIENTE", .Direccion = "", .Telefono = "", .Correo_Electronico = "", .Identidad = "", .Direccion_Entrega = "", .Flag_Precio_Imponible = "N",
            .Codigo_Documento_Pos = "", .Flag_Venta_Personal = "N", .Flag_Pos = "N", .Flag_Pos_Manual = "N", .Flag_Afecta_Inventario = "N", .Flag_IGV_Diferido = "N",
            .Flag_consignacion = "", .FlagVentaInafecta = "N", .FlagTransferenciaGratuita = "N", .flag_percepcion = "N",
            .Detalles = New List(Of Documento_Transaccion_BE.DetalleBE)}
        ' Each line is 1 unit at 10, 1.8 tax, 11.8 total. Zero lines leaves the list empty.
        For i As Integer = 1 To lineas
            documento.Detalles.Add(New Documento_Transaccion_BE.DetalleBE With {.Secuencia = i, .Codigo_Producto = "P" & i, .Cantidad = 1D, .Precio_Unitario = 10D,
                .Importe_Total = "11.8", .Codigo_UniMed = "UND", .Importe_SubTotal = 10D, .Importe_Impuesto = 1.8D, .Placa_Afiliado = "", .Flag_Inafecto = "N",
                .Cuenta = "", .Partida = "", .Glosa = ""})
        Next
        Return documento
    End Function

    ' Documento_Transaccion_DAO.NuevoCabeceraYDetalle: a document without detail lines is saved, not rolled back.
    <Fact>
    Public Sub Documento_Transaccion_DAO_Nuevo_graba_un_documento_sin_lineas()
        ' A document with no lines.
        Dim documento As Documento_Transaccion_BE = NuevoDocumentoTransaccion(0)

        ' Nuevo returns the new idtransaccion.
        Dim id As Integer = Documento_Transaccion_DAO.Nuevo(documento)

        ' Not 0, so the header was kept, not rolled back for lack of lines.
        Assert.NotEqual(0, id)
        ' The header written is this document's, with glosa VENTA.
        Assert.Equal("VENTA", SqlServerStandIn.Ejecutar("SELECT glosa FROM cabecera_documento WHERE idtransaccion = @i", "@i", id))
    End Sub

    ' Documento_Transaccion_DAO.Nuevo_Online_EC: a sale of two consignment products of two
    ' consignors enters each product under its own consignor.
    <Fact>
    Public Sub Documento_Transaccion_DAO_Nuevo_Online_EC_ingresa_cada_consignacion_a_su_consignador()
        ' A document with two lines whose products are replaced below.
        Dim documento As Documento_Transaccion_BE = NuevoDocumentoTransaccion(2)
        Dim clave As Integer = azar.Next(100000, 999999)
        ' Branch and consignment warehouse ids from the same random base, one apart.
        Dim sucursal As Integer = clave, almacen As Integer = clave + 1
        ' The branch works with consignment and names the consignment warehouse.
        SqlServerStandIn.Ejecutar("INSERT INTO m_sucursales (idsucursal,flag_consignacion,idalmacen_consignacion) VALUES (@s,'S',@a)", "@s", sucursal, "@a", almacen)
        ' A stock exit from another warehouse, base + 2. Its lines are added below.
        Dim kardex As New Kardex_BE With {.IdAlmacen = almacen + 1, .Glosa = "SALIDA POR VENTA", .Fecha = Today, .Codigo_Moneda = "01", .Numero_Serie = "1",
            .Nombre = "CLIENTE", .Detalles = New List(Of Kardex_BE.DetalleBE)}
        For i As Integer = 1 To 2
            Dim producto As String = "CG" & clave & i
            ' A consignment parameter whose id and person both equal base + i. Product i belongs
            ' to that consignor.
            SqlServerStandIn.Ejecutar("INSERT INTO consignacion_parametro_persona (idconsignacion_parametro,idpersona,porc_asegurado) VALUES (@c,@c,50)", "@c", clave + i)
            ' Product i is owned by person base + i.
            SqlServerStandIn.Ejecutar("INSERT INTO productos (codigo_producto,idpersona) VALUES (@p,@c)", "@p", producto, "@c", clave + i)
            SqlServerStandIn.Ejecutar("INSERT INTO productos_caracteristicas (codigo_producto,iditem) VALUES (@p,917)", "@p", producto)
            ' The sale line of product i.
            documento.Detalles(i - 1).Codigo_Producto = producto
            ' The exit line of product i, 1 unit at 10.
            kardex.Detalles.Add(New Kardex_BE.DetalleBE With {.Secuencia = i, .Codigo_Producto = producto, .Cantidad = 1D, .Precio_Unitario = 10D, .Codigo_UniMed = "UND"})
        Next
        ' The sale's branch is the consignment branch set up above.
        documento.IdSucursal = sucursal

        Using cnx As Common.DbConnection = New SqlDatabase(General.Conexion).CreateConnection()
            cnx.Open()
            ' The caller's transaction, committed by the test after the call.
            Dim tr As Common.DbTransaction = cnx.BeginTransaction()
            ' No movement payments and no other optional parts. The result is non-zero when the
            ' sale is saved.
            Assert.NotEqual(0, Documento_Transaccion_DAO.Nuevo_Online_EC(documento, Nothing, kardex, New List(Of Documento_Transaccion_BE.MovimientoBE), Nothing, tr))
            tr.Commit()
        End Using

        For i As Integer = 1 To 2
            ' Movement 67's line of product i carries person base + i. Each product is entered
            ' under its own consignor, not both under one.
            Assert.Equal(clave + i, CInt(SqlServerStandIn.Ejecutar("SELECT idpersona FROM detalle_kardex WHERE codigo_producto=@p AND idmovimiento=67", "@p", "CG" & clave & i)))
        Next
    End Sub

    ' A survey answer that is written is reported as saved.
    <Fact>
    Public Sub Encuesta_DAO_GuardarRespuesta_informa_la_respuesta_grabada()
        ' A random transaction, so only this answer matches it.
        Dim transaccion As Integer = azar.Next(100000, 999999)

        ' GuardarRespuesta reports True when the answer was written.
        Assert.True(Encuesta_DAO.GuardarRespuesta(1, 2, 3, "5", transaccion))

        ' One answer row for that transaction.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM encuesta_respuesta WHERE idtransaccion=@t", "@t", transaccion)))
    End Sub

    ' A group saved without users is written and then listed.
    <Fact>
    Public Sub Erp_Grupo_DAO_Nuevo_graba_y_lista_un_grupo_sin_usuarios()
        ' A random group name, so the filter finds this group only.
        Dim nombre As String = "G" & azar.Next(100000, 999999)
        ' A group with an empty user list.
        Dim grupo As New Erp_Grupo_BE With {.Grupo = nombre, .Obs = "", .IdEstado = 1, .Detalles = New List(Of Erp_Grupo_BE.DetalleBE)}

        Assert.True(Erp_Grupo_DAO.Nuevo(grupo))

        ' The filter is passed as a SQL condition on alias a.
        Assert.Equal(1, Erp_Grupo_DAO.Listar_Todos_Cabecera("a.grupo='" & nombre & "'").Rows.Count)
    End Sub

    ''' <summary>Saves a one-sheet workbook filled by llenar to a temporary .xlsx file.</summary>
    Private Shared Function LibroTemporal(llenar As Action(Of IXLWorksheet)) As String
        ' A unique name in the temp folder. Callers delete the file in Finally.
        Dim archivo As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
        Using libro As New XLWorkbook()
            ' The sheet is named Hoja1. The callback fills its cells before saving.
            llenar(libro.AddWorksheet("Hoja1"))
            libro.SaveAs(archivo)
        End Using
        Return archivo
    End Function

    ' Stock count: zone id in C, then price, discount, two costs and conversion code in D to H;
    ' an empty quantity counts as 1.
    <Fact>
    Public Sub Excel_DAO_ImportacionTomaInventario_lee_el_precio_tras_la_zona()
        ' A random zone name, so MAX finds the zone inserted here.
        Dim nombreZona As String = "ZONA " & azar.Next(100000, 999999)
        SqlServerStandIn.Ejecutar("INSERT INTO inventarios_zonas (zona) VALUES (@z)", "@z", nombreZona)
        ' The zone's generated id, written in column C of the sheet.
        Dim idzona As Integer = CInt(SqlServerStandIn.Ejecutar("SELECT MAX(idzona) FROM inventarios_zonas WHERE zona=@z", "@z", nombreZona))
        Dim archivo As String = LibroTemporal(Sub(hoja)
                                                  ' Row 1: product, quantity 2 and zone.
                                                  hoja.Cell("A1").Value = "P001" : hoja.Cell("B1").Value = 2 : hoja.Cell("C1").Value = idzona
                                                  ' Row 1 continues with price 15.5, discount 10 and
                                                  ' costs 7 and 8.
                                                  hoja.Cell("D1").Value = 15.5 : hoja.Cell("E1").Value = 10 : hoja.Cell("F1").Value = 7
                                                  ' Row 1 ends with the conversion code in H.
                                                  hoja.Cell("G1").Value = 8 : hoja.Cell("H1").Value = "CONV1"
                                                  ' Row 2 has no quantity in B, only product, zone and
                                                  ' price 3.
                                                  hoja.Cell("A2").Value = "P002" : hoja.Cell("C2").Value = idzona : hoja.Cell("D2").Value = 3
                                              End Sub)
        Try
            Dim tabla As DataTable = Excel_DAO.ImportacionTomaInventario(archivo)

            ' Both rows are read.
            Assert.Equal(2, tabla.Rows.Count)
            Assert.Equal(15.5D, tabla.Rows(0)("precio_unitario"))
            Assert.Equal(10D, tabla.Rows(0)("porc_descuento"))
            Assert.Equal(7D, tabla.Rows(0)("costo_movimiento"))
            Assert.Equal(8D, tabla.Rows(0)("costo_movimientod"))
            Assert.Equal("CONV1", tabla.Rows(0)("codigo_producto_conversion"))
            ' The zone's name is looked up from the id in C.
            Assert.Equal(nombreZona, tabla.Rows(0)("zona"))
            ' The empty quantity of row 2 reads as 1.
            Assert.Equal(1D, tabla.Rows(1)("cantidad"))
            ' Row 2's price comes from column D even though B is empty.
            Assert.Equal(3D, tabla.Rows(1)("precio_unitario"))
        Finally
            File.Delete(archivo)
        End Try
    End Sub

    ' A combo of two products leaves C and D empty; it is still a combo.
    <Fact>
    Public Sub Excel_DAO_MotorPromocionesProductoCombos_acepta_un_combo_de_dos_productos()
        Dim archivo As String = LibroTemporal(Sub(hoja)
                                                  ' Row 1 is a combo of two products with C and D
                                                  ' empty, price 19.90 as text.
                                                  hoja.Cell("A1").Value = "P001" : hoja.Cell("B1").Value = "P002" : hoja.Cell("E1").Value = "19.90"
                                                  ' Row 2 is a combo of four products with price
                                                  ' 29.90.
                                                  hoja.Cell("A2").Value = "P003" : hoja.Cell("B2").Value = "P004" : hoja.Cell("C2").Value = "P005"
                                                  hoja.Cell("D2").Value = "P006" : hoja.Cell("E2").Value = "29.90"
                                              End Sub)
        Try
            Dim tabla As DataTable = Excel_DAO.MotorPromocionesProductoCombos(archivo)

            ' NotNull: the import returns a table rather than Nothing when a row has empty
            ' columns.
            Assert.NotNull(tabla)
            Assert.Equal(2, tabla.Rows.Count)
            Assert.Equal("P002", tabla.Rows(0)("CODIGO_PRODUCTO2"))
            ' An empty product column reads as an empty string, not as a null.
            Assert.Equal("", tabla.Rows(0)("CODIGO_PRODUCTO3"))
            ' The fourth product of the second combo is in column D.
            Assert.Equal("P006", tabla.Rows(1)("CODIGO_PRODUCTO4"))
        Finally
            File.Delete(archivo)
        End Try
    End Sub

    ' Product lines: an empty quantity in B counts as 1, as the stock-count import does.
    <Fact>
    Public Sub Excel_DAO_ListarTodos_cuenta_1_si_la_cantidad_esta_vacia()
        Dim archivo As String = LibroTemporal(Sub(hoja)
                                                  ' Row 1: product and price 12.5, with B empty.
                                                  hoja.Cell("A1").Value = "P001" : hoja.Cell("C1").Value = 12.5
                                                  ' Row 2: product, quantity 4 and price 3.
                                                  hoja.Cell("A2").Value = "P002" : hoja.Cell("B2").Value = 4 : hoja.Cell("C2").Value = 3
                                              End Sub)
        Try
            Dim tabla As DataTable = Excel_DAO.ListarTodos(archivo)

            Assert.Equal(2, tabla.Rows.Count)
            ' The empty quantity reads as 1.
            Assert.Equal(1D, tabla.Rows(0)("cantidad"))
            Assert.Equal(12.5D, tabla.Rows(0)("precio_unitario"))
            ' A quantity present is kept: 4.
            Assert.Equal(4D, tabla.Rows(1)("cantidad"))
        Finally
            File.Delete(archivo)
        End Try
    End Sub

    ' Sales: headers in row 1 from A to X, then one row per sale until column A is empty; all
    ' twenty sales come back.
    <Fact>
    Public Sub Excel_DAO_importarVentas_lee_todas_las_filas()
        Dim archivo As String = LibroTemporal(Sub(hoja)
                                                  ' Headers "Campo 1" to "Campo 24" in row 1, columns
                                                  ' A to X.
                                                  For columna As Integer = 1 To 24
                                                      hoja.Cell(1, columna).Value = "Campo " & columna
                                                  Next
                                                  ' Twenty sales in rows 2 to 21, each with a document
                                                  ' in A and a customer in B.
                                                  For fila As Integer = 2 To 21
                                                      hoja.Cell(fila, 1).Value = "F001-" & fila : hoja.Cell(fila, 2).Value = "CLIENTE " & fila
                                                  Next
                                              End Sub)
        Try
            Dim tabla As DataTable = Excel_DAO.importarVentas(archivo)

            ' All twenty rows are read, up to the first empty A.
            Assert.Equal(20, tabla.Rows.Count)
            ' Header "Campo 1" becomes column campo_1. Row index 19 is sheet row 21, the last
            ' sale.
            Assert.Equal("F001-21", tabla.Rows(19)("campo_1"))
        Finally
            File.Delete(archivo)
        End Try
    End Sub

    ' Gift_Card_Sede_Central_DAO.Nuevo_Detalle writes every movement of a sale, numbering the
    ' movements of one card one after another.
    <Fact>
    Public Sub Gift_Card_Sede_Central_DAO_Nuevo_Detalle_graba_todos_los_movimientos()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' The first card is drawn from 800000 to 849999, apart from the ranges the other gift-card
        ' tests use.
        Dim c1 As Integer = azar.Next(800000, 849999)
        ' The second card is 50000 higher, so it never equals the first.
        Dim c2 As Integer = c1 + 50000
        Dim gc As New Gift_Card_Sede_Central_BE With {.Detalles = New List(Of Gift_Card_Sede_Central_BE.DetalleBE)}
        ' Two movements of the first card and one of the second.
        For Each c As Integer In {c1, c1, c2}
            gc.Detalles.Add(New Gift_Card_Sede_Central_BE.DetalleBE With {.Codigo_Gift = c, .Fecha = New Date(2031, 6, 1), .idsucursal = 1,
                .DocRefer = "42", .idtransaccion = 7, .Codigo_Moneda = "01", .Importe = 20D, .Factor = -1D, .Codigo_Estado = "01"})
        Next

        ' Nuevo_Detalle writes the three movements. The True and Nothing arguments are passed as
        ' given.
        Assert.True(Gift_Card_Sede_Central_DAO.Nuevo_Detalle(gc, True, Nothing))

        ' All three movements were written under the company.
        Assert.Equal(3, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_gift_card WHERE idempresa=@e", "@e", empresa)))
        ' The first card's movements are numbered 1 and 2, which sum to 3.
        Assert.Equal(3, CInt(SqlServerStandIn.Ejecutar("SELECT SUM(secuencia) FROM detalle_gift_card WHERE idempresa=@e AND gift_card=@c", "@e", empresa, "@c", c1)))
    End Sub

    ' A new card with two movement lines numbers them 1 and 2.
    <Fact>
    Public Sub Gift_Pos_DAO_Nuevo_numera_cada_movimiento_de_la_tarjeta()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' A random card in a range of its own.
        Dim c As Integer = azar.Next(900000, 949999)
        Dim tarjeta As New Gift_Pos_BE With {.Gift_Card = CStr(c), .Codigo_Moneda = "01", .Fecha = New Date(2031, 6, 1), .Importe = 150D,
            .Nombre = "ANA RUIZ", .Tipo_Cambio = 3.7D, .idsucursal = 1, .Codigo_Estado = "01", .detalles = New List(Of Gift_Pos_BE.DetalleBE)}
        ' Two movements of 75, one for each beneficiary, 150 in all, the card's amount.
        For Each b As String In {"LUIS TORRES", "EVA DIAZ"}
            tarjeta.detalles.Add(New Gift_Pos_BE.DetalleBE With {.Fecha = New Date(2031, 6, 1), .DocRefer = "42", .Beneficiario = b,
                .Codigo_Moneda = "01", .Importe = 75D, .Factor = 1D, .Codigo_Estado = "01"})
        Next

        ' No caller transaction.
        Assert.True(Gift_Pos_DAO.Nuevo(tarjeta, 0, Nothing))

        ' The first movement is sequence 1.
        Assert.Equal("LUIS TORRES", SqlServerStandIn.Ejecutar("SELECT beneficiario FROM detalle_gift_card WHERE idempresa=@e AND gift_card=@c AND secuencia=1", "@e", empresa, "@c", c))
        ' The second is sequence 2.
        Assert.Equal("EVA DIAZ", SqlServerStandIn.Ejecutar("SELECT beneficiario FROM detalle_gift_card WHERE idempresa=@e AND gift_card=@c AND secuencia=2", "@e", empresa, "@c", c))
    End Sub

    ' A sale that passes its own transaction commits the card itself, as Documento_Caja_DAO does.
    <Fact>
    Public Sub Gift_Pos_DAO_Nuevo_deja_el_commit_a_la_transaccion_del_llamador()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' A random card in a range of its own.
        Dim c As Integer = azar.Next(950000, 999999)
        Dim tarjeta As New Gift_Pos_BE With {.Gift_Card = CStr(c), .Codigo_Moneda = "01", .Fecha = New Date(2031, 6, 1), .Importe = 80D,
            .Nombre = "ANA RUIZ", .Tipo_Cambio = 3.7D, .idsucursal = 1, .Codigo_Estado = "01", .detalles = New List(Of Gift_Pos_BE.DetalleBE) From {
                New Gift_Pos_BE.DetalleBE With {.Fecha = New Date(2031, 6, 1), .DocRefer = "42", .Beneficiario = "LUIS TORRES", .Codigo_Moneda = "01",
                    .Importe = 80D, .Factor = 1D, .Codigo_Estado = "01"}}}

        Using cn As New SqlClient.SqlConnection(General.Conexion())
            cn.Open()
            ' The caller's SqlClient transaction. The DAO must write in it and leave the commit to
            ' the test.
            Dim tr As SqlClient.SqlTransaction = cn.BeginTransaction()
            ' The card is written inside the caller's transaction.
            Assert.True(Gift_Pos_DAO.Nuevo(tarjeta, 0, tr))
            ' Commit would throw if the transaction had already been committed or rolled back
            ' inside Nuevo.
            tr.Commit()
        End Using

        ' The card is stored after the caller's commit.
        Assert.Equal(80D, CDec(SqlServerStandIn.Ejecutar("SELECT importe FROM gift_pos WHERE idempresa=@e AND gift_card=@c", "@e", empresa, "@c", c)))
    End Sub

    ' A count saved with no lines is annulled and reports it.
    <Fact>
    Public Sub Inventario_DAO_anula_el_conteo_sin_lineas()
        Dim empresa As Integer = NuevaEmpresa()
        Dim almacen As String = "01"
        ' A count with no lines. The new company's first count is number 1.
        Assert.True(Inventario_DAO.Nuevo(New Inventario_BE With {.Codigo_Almacen = almacen, .Fecha = New Date(2031, 3, 4), .Glosa = "SIN LINEAS",
            .Detalles = New List(Of Inventario_BE.DetalleBE)}))

        ' Count 1 of warehouse 01 is annulled.
        Assert.True(Inventario_DAO.Anular(almacen, 1))

        ' Its header is in the annulled state '05'.
        Assert.Equal("05", SqlServerStandIn.Ejecutar("SELECT codigo_estado FROM cabecera_inventario WHERE codigo_empresa=@e AND codigo_almacen=@a AND codigo_inventario=1",
            "@e", CStr(empresa), "@a", almacen))
    End Sub

    ' Job 20: a transfer out of one warehouse saves both headers and advances the exit counter of
    ' the origin and the entry counter of the destination, whose number the counterpart takes.
    <Fact>
    Public Sub Kardex_DAO_Nuevo_Tranferencia_Ajuste_graba_la_transferencia_y_sus_contadores()
        Dim idempresa As Integer = NuevaEmpresa()
        ' Origin and destination are 100000 apart, so they never coincide.
        Dim origen As Integer = azar.Next(1000, 100000)
        Dim destino As Integer = origen + 100000
        ' Origin counters: entries 7, exits 3.
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes_empresas (idalmacen,idempresa,num_ingreso,num_salida) VALUES (@a,@e,7,3)", "@a", origen, "@e", idempresa)
        ' Destination counters: entries 11, exits 5.
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes_empresas (idalmacen,idempresa,num_ingreso,num_salida) VALUES (@a,@e,11,5)", "@a", destino, "@e", idempresa)
        ' A transfer exit of document 008 with one line of a product whose code has an apostrophe.
        Dim transferencia As New Kardex_BE With {.IdAlmacen = origen, .Idalmacen_destino = destino, .Tipo_movimiento = "S", .Codigo_Documento = "008",
            .Fecha = Today, .Nombre = "TRASLADO", .Glosa = "TRANSFERENCIA", .IdMovimiento = 4,
            .Detalles = New List(Of Kardex_BE.DetalleBE) From {New Kardex_BE.DetalleBE With {.Secuencia = 1, .Codigo_Producto = "P'01", .Cantidad = 2D, .Precio_Unitario = 5D}}}

        ' The call returns the origin's new exit number: 3 + 1 = 4.
        Assert.Equal(4, Kardex_DAO.Nuevo_Tranferencia_Ajuste(transferencia))

        ' The origin's exit counter is 4.
        Assert.Equal(4, CInt(SqlServerStandIn.Ejecutar("SELECT num_salida FROM almacenes_empresas WHERE idalmacen=@a AND idempresa=@e", "@a", origen, "@e", idempresa)))
        ' The destination's entry counter moved from 11 to 12.
        Assert.Equal(12, CInt(SqlServerStandIn.Ejecutar("SELECT num_ingreso FROM almacenes_empresas WHERE idalmacen=@a AND idempresa=@e", "@a", destino, "@e", idempresa)))
        ' The counterpart header in the destination has document 008.
        Assert.Equal("008", CStr(SqlServerStandIn.Ejecutar("SELECT codigo_documento FROM cabecera_kardex WHERE codigo_almacen=@d AND codigo_empresa=@e", "@d", CStr(destino), "@e", CStr(idempresa))))
        ' And number 12, the destination's new entry number.
        Assert.Equal(12, CInt(SqlServerStandIn.Ejecutar("SELECT numero_documento FROM cabecera_kardex WHERE codigo_almacen=@d AND codigo_empresa=@e", "@d", CStr(destino), "@e", CStr(idempresa))))
        ' Two lines of the product, one under each header. The apostrophe is doubled inside the
        ' SQL literal.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_kardex WHERE codigo_producto='P''01' AND codigo_empresa=@e", "@e", CStr(idempresa))))
    End Sub

    ' Job 24: a product of a purchase order received in two warehouses gets the attended quantity
    ' of each warehouse on its own order line.
    <Fact>
    Public Sub Kardex_DAO_actualizaAtencionOC_atiende_cada_almacen_de_la_orden()
        Dim idempresa As Integer = NuevaEmpresa()
        ' An order of its own, state '31'.
        Dim idorden As Integer = azar.Next(100000, 1000000)
        Dim almacen1 As Integer = azar.Next(1000, 100000)
        ' The second warehouse is 100000 above the first.
        Dim almacen2 As Integer = almacen1 + 100000
        SqlServerStandIn.Ejecutar("INSERT INTO compras_orden_cabecera (idorden,idempresa,codigo_estado,idauditoria) VALUES (@o,@e,'31',0)", "@o", idorden, "@e", idempresa)
        For Each almacen As Integer In {almacen1, almacen2}
            ' One order line per warehouse for product OC1, 10 each, none attended.
            SqlServerStandIn.Ejecutar("INSERT INTO compras_orden_detalle (idorden,codigo_producto,idalmacen,cantidad,cantidad_atendida,codigo_estado,idsolicitud) VALUES (@o,'OC1',@a,10,0,'01',0)", "@o", idorden, "@a", almacen)
        Next
        ' Receipts of 4 in the first warehouse and 6 in the second.
        For Each recibido In {New With {.Almacen = almacen1, .Cantidad = 4}, New With {.Almacen = almacen2, .Cantidad = 6}}
            SqlServerStandIn.Ejecutar("INSERT INTO cabecera_kardex (idempresa,idalmacen,codigo_estado) VALUES (@e,@a,'01')", "@e", idempresa, "@a", recibido.Almacen)
            ' The highest kardex id of the warehouse is the receipt header just inserted.
            Dim idkardex As Integer = CInt(SqlServerStandIn.Ejecutar("SELECT MAX(idkardex) FROM cabecera_kardex WHERE idalmacen=@a", "@a", recibido.Almacen))
            ' The receipt line refers to the order.
            SqlServerStandIn.Ejecutar("INSERT INTO detalle_kardex (idkardex,secuencia,codigo_producto,cantidad,idorden,codigo_estado) VALUES (@k,1,'OC1',@c,@o,'01')", "@k", idkardex, "@c", recibido.Cantidad, "@o", idorden)
        Next

        ' Recomputes the attended quantities of the order.
        Kardex_DAO.actualizaAtencionOC(idorden)

        ' The first warehouse's line has 4 attended.
        Assert.Equal(4D, CDec(SqlServerStandIn.Ejecutar("SELECT cantidad_atendida FROM compras_orden_detalle WHERE idorden=@o AND idalmacen=@a", "@o", idorden, "@a", almacen1)))
        ' The second warehouse's line has 6 attended. Adding both receipts to one line would give
        ' 10.
        Assert.Equal(6D, CDec(SqlServerStandIn.Ejecutar("SELECT cantidad_atendida FROM compras_orden_detalle WHERE idorden=@o AND idalmacen=@a", "@o", idorden, "@a", almacen2)))
    End Sub

    ' Job 20: movements without lines. The first note of a code in a warehouse finds no earlier
    ' number (0); a saved movement whose lines are all removed is saved; an old POS movement
    ' without lines still advances the warehouse counter, so the next one takes a new number.
    <Fact>
    Public Sub Kardex_DAO_movimientos_sin_lineas_numeran_y_se_graban()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim idmovimiento As Integer = azar.Next(1000, 100000)
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes_movimientos (idmovimiento,movimiento_almacen,entrada_salida,flag_requiere_costo) VALUES (@m,'INGRESO POR COMPRA','I','S')", "@m", idmovimiento)
        Dim idalmacen As Integer = PrepararAlmacen(idempresa)

        ' No note of document 009 exists yet in the warehouse: 0.
        Assert.Equal(0, Kardex_DAO.maximoNroParte("009", idalmacen))

        ' The entity that is updated later. Its lines are emptied below.
        Dim movimiento As Kardex_BE = Ingreso(idalmacen, idmovimiento)
        ' A separate entry is saved to obtain the id. The entry counter moves from 7 to 8.
        movimiento.IdKardex = Kardex_DAO.Nuevo(Ingreso(idalmacen, idmovimiento))
        movimiento.Detalles = New List(Of Kardex_BE.DetalleBE)
        ' An update with no lines is saved.
        Assert.True(Kardex_DAO.Actualiza(movimiento))
        ' No lines remain under the movement.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_kardex WHERE idkardex=@k", "@k", movimiento.IdKardex)))

        Dim antiguo As Kardex_BE = Ingreso(idalmacen, idmovimiento)
        ' An old POS movement with no lines.
        antiguo.Detalles = New List(Of Kardex_BE.DetalleBE)
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Using cn As Common.DbConnection = db.CreateConnection()
            cn.Open()
            Dim tx As Common.DbTransaction = cn.BeginTransaction()
            ' Saved in the caller's transaction. The returned id must be positive.
            Assert.True(Kardex_DAO.Nuevo_pos_antiguo(antiguo, 0, tx) > 0)
            tx.Commit()
        End Using
        ' 7 + 1 for the first entry + 1 for the old POS movement = 9. The movement without lines
        ' still used a number.
        Assert.Equal(9, CInt(SqlServerStandIn.Ejecutar("SELECT num_ingreso FROM almacenes_empresas WHERE idalmacen=@a", "@a", idalmacen)))
    End Sub

    ' Job 20: on a machine whose culture writes decimals with a comma, a movement updated in the
    ' caller's transaction keeps its fractional exchange rate and quantities.
    <Fact>
    Public Sub Kardex_DAO_Actualiza_guarda_los_decimales_en_cualquier_cultura()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim idmovimiento As Integer = azar.Next(1000, 100000)
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes_movimientos (idmovimiento,movimiento_almacen,entrada_salida,flag_requiere_costo) VALUES (@m,'INGRESO POR COMPRA','I','S')", "@m", idmovimiento)
        Dim idalmacen As Integer = PrepararAlmacen(idempresa)
        Dim movimiento As Kardex_BE = Ingreso(idalmacen, idmovimiento)
        ' Saved first, then changed below to fractional values.
        movimiento.IdKardex = Kardex_DAO.Nuevo(Ingreso(idalmacen, idmovimiento))
        ' Fractional exchange rate and quantity and price for the update.
        movimiento.Tipo_Cambio_Almacen = 3.75D
        movimiento.Detalles(0).Cantidad = 2.5D
        movimiento.Detalles(0).Precio_Unitario = 10.25D
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            ' es-ES writes decimals with a comma.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
            Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
            Using cn As Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As Common.DbTransaction = cn.BeginTransaction()
                ' Actualiza in the caller's transaction returns the movement's id.
                Assert.Equal(movimiento.IdKardex, Kardex_DAO.Actualiza(movimiento, tx))
                tx.Commit()
            End Using
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try

        ' The exchange rate is stored as 3.75.
        Assert.Equal(3.75D, CDec(SqlServerStandIn.Ejecutar("SELECT tipo_cambio_almacen FROM cabecera_kardex WHERE idkardex=@k", "@k", movimiento.IdKardex)))
        ' The quantity is stored as 2.5 and the price below as 10.25.
        Assert.Equal(2.5D, CDec(SqlServerStandIn.Ejecutar("SELECT cantidad FROM detalle_kardex WHERE idkardex=@k AND secuencia=1", "@k", movimiento.IdKardex)))
        Assert.Equal(10.25D, CDec(SqlServerStandIn.Ejecutar("SELECT precio_unitario FROM detalle_kardex WHERE idkardex=@k AND secuencia=1", "@k", movimiento.IdKardex)))
    End Sub

    Private Function MovimientoSinCosto() As Integer
        ' Drawn from 200000 to 899999, apart from the ranges of the other movement ids.
        Dim idmovimiento As Integer = azar.Next(200000, 900000)
        ' Defines an entry movement ('I') with flag_requiere_costo 'S'.
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes_movimientos (idmovimiento,movimiento_almacen,entrada_salida,flag_requiere_costo) VALUES (@m,'INGRESO POR COMPRA','I','S')", "@m", idmovimiento)
        Return idmovimiento
    End Function

    ' Job 20: a movement of exactly 250 lines is saved with all its lines.
    <Fact>
    Public Sub Kardex_DAO_Nuevo_con_250_lineas_las_graba_todas()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim idalmacen As Integer = PrepararAlmacen(idempresa)
        Dim entrada As Kardex_BE = Ingreso(idalmacen, MovimientoSinCosto())
        ' Exactly 250 lines, P1 to P250, 1 unit at 2 each.
        entrada.Detalles = Enumerable.Range(1, 250).Select(Function(i) New Kardex_BE.DetalleBE With {.Secuencia = i, .Codigo_Producto = "P" & i, .Cantidad = 1D, .Precio_Unitario = 2D}).ToList()

        Dim idkardex As Integer = Kardex_DAO.Nuevo(entrada)

        Assert.True(idkardex > 0)
        ' All 250 lines are stored.
        Assert.Equal(250, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_kardex WHERE idkardex=@k", "@k", idkardex)))
    End Sub

    ' Job 20: a replenishment guide (005) marks its replenishment delivered; a later movement without
    ' a replenishment leaves that replenishment as it is.
    <Fact>
    Public Sub Kardex_DAO_Nuevo_sin_reposicion_no_toca_la_reposicion_de_la_guia_anterior()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim idalmacen As Integer = PrepararAlmacen(idempresa)
        Dim idmovimiento As Integer = MovimientoSinCosto()
        Dim idreposicion As Integer = azar.Next(100000, 900000)
        ' Series 1 of guide document 005 for the company, at 0, active.
        SqlServerStandIn.Ejecutar("INSERT INTO documentos_series (idempresa,codigo_documento,numero_serie,numero_actual,codigo_estado,flag_transferencia_tiendas) VALUES (@e,'005',1,0,'01','N')", "@e", idempresa)
        ' Replenishment in state '10'.
        SqlServerStandIn.Ejecutar("INSERT INTO REPOSICIONES_CABECERA (IDREPOSICION,CODIGO_ESTADO) VALUES (@r,'10')", "@r", idreposicion)
        ' Its line of P001 has 0 delivered.
        SqlServerStandIn.Ejecutar("INSERT INTO REPOSICIONES_DETALLE (IDREPOSICION,IDITEM,CODIGO_PRODUCTO,CANTIDAD_ENTREGADA) VALUES (@r,1,'P001',0)", "@r", idreposicion)
        Dim guia As Kardex_BE = Ingreso(idalmacen, idmovimiento)
        guia.Codigo_Documento = "005"
        ' The guide names the company and the replenishment.
        guia.idempresa = idempresa
        guia.idreposicion = idreposicion
        Assert.True(Kardex_DAO.Nuevo(guia) > 0)
        ' The guide's line of P001, 5 units, was delivered to the replenishment.
        Assert.Equal(5D, CDec(SqlServerStandIn.Ejecutar("SELECT CANTIDAD_ENTREGADA FROM REPOSICIONES_DETALLE WHERE IDREPOSICION=@r", "@r", idreposicion)))

        Dim entrada As Kardex_BE = Ingreso(idalmacen, idmovimiento)
        ' A later plain entry of 9 units of P001 with no replenishment.
        entrada.Detalles(0).Cantidad = 9D
        Assert.True(Kardex_DAO.Nuevo(entrada) > 0)

        ' Still 5. Adding the later entry would give 14, and overwriting it would give 9.
        Assert.Equal(5D, CDec(SqlServerStandIn.Ejecutar("SELECT CANTIDAD_ENTREGADA FROM REPOSICIONES_DETALLE WHERE IDREPOSICION=@r", "@r", idreposicion)))
    End Sub

    ' Job 20: a movement whose inverse movement cannot advance its series returns 0 and leaves nothing.
    <Fact>
    Public Sub Kardex_DAO_Nuevo_con_inverso_que_no_numera_devuelve_0_sin_guardar_nada()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim idalmacen As Integer = PrepararAlmacen(idempresa)
        Dim inverso As Kardex_BE = Ingreso(idalmacen, MovimientoSinCosto())
        ' The inverse is a guide 005, and the company has no series row for it.
        inverso.Codigo_Documento = "005"

        ' Nuevo with an inverse returns 0 when the inverse cannot be numbered.
        Assert.Equal(0, Kardex_DAO.Nuevo(Ingreso(idalmacen, MovimientoSinCosto()), inverso))

        ' Neither movement is stored.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM cabecera_kardex WHERE idalmacen=@a", "@a", idalmacen)))
        ' The entry counter is still 7.
        Assert.Equal(7, CInt(SqlServerStandIn.Ejecutar("SELECT num_ingreso FROM almacenes_empresas WHERE idalmacen=@a", "@a", idalmacen)))
    End Sub

    ' Job 20: on a machine whose culture writes decimals with a comma, the POS movement and the
    ' consignment keep their fractional costs, quantities and exchange rate.
    <Fact>
    Public Sub Kardex_DAO_POS_y_consignacion_guardan_los_decimales_en_cualquier_cultura()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim idalmacen As Integer = PrepararAlmacen(idempresa)
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Dim idpos, idconsignacion As Integer
        Try
            ' es-ES writes decimals with a comma.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
            Dim pos As Kardex_BE = Ingreso(idalmacen, MovimientoSinCosto())
            ' Fractional costs in soles and dollars on the first line.
            pos.Detalles(0).Costo_Movimiento = 2.5D
            pos.Detalles(0).Costo_MovimientoD = 0.75D
            Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
            Using cn As Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim trx As Common.DbTransaction = cn.BeginTransaction()
                ' Nuevo_POS writes in the caller's transaction and returns the id.
                idpos = Kardex_DAO.Nuevo_POS(pos, 0, trx)
                trx.Commit()
            End Using

            Dim consignacion As Kardex_BE = Ingreso(idalmacen, MovimientoSinCosto())
            ' Fractional exchange rate and quantity for the consignment.
            consignacion.Tipo_Cambio_Almacen = 3.75D
            consignacion.Detalles(0).Cantidad = 2.5D
            ' NuevaConsignacion returns its id.
            idconsignacion = Kardex_DAO.NuevaConsignacion(consignacion)
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try

        ' The POS costs are stored as 2.5 and 0.75.
        Assert.Equal(2.5D, CDec(SqlServerStandIn.Ejecutar("SELECT costo_movimiento FROM detalle_kardex WHERE idkardex=@k AND secuencia=1", "@k", idpos)))
        Assert.Equal(0.75D, CDec(SqlServerStandIn.Ejecutar("SELECT costo_movimientod FROM detalle_kardex WHERE idkardex=@k AND secuencia=1", "@k", idpos)))
        ' The consignment's rate is stored as 3.75 and its quantity as 2.5.
        Assert.Equal(3.75D, CDec(SqlServerStandIn.Ejecutar("SELECT tipo_cambio_almacen FROM cabecera_kardex WHERE idkardex=@k", "@k", idconsignacion)))
        Assert.Equal(2.5D, CDec(SqlServerStandIn.Ejecutar("SELECT cantidad FROM detalle_kardex WHERE idkardex=@k AND secuencia=1", "@k", idconsignacion)))
    End Sub

    ' Job 18: a quick sale to a customer whose name holds a quote saves, its stock exit keeps the name;
    ' a guide-style exit without cash movement (0, as Nuevo_Guia_Despacho passes) stores none.
    <Fact>
    Public Sub Kardex_POS_DAO_Nuevo_graba_nombre_con_apostrofo_y_sin_movimiento_de_caja()
        Dim empresa As String = CStr(NuevaEmpresa())
        PrepararCaja(empresa, "01", True)
        Dim venta As DocumentoVenta_BE = VentaRapida("P001")
        ' The customer's name has an apostrophe, on the sale and on its stock exit.
        venta.Descripcion_Auxiliar = "D'ANGELO"
        Dim salida As Kardex_POS_BE = SalidaPos("01", "P001")
        salida.Nombre = "D'ANGELO"

        ' A failure shows a message box before it is thrown: the watcher closes it.
        Using vigia As New TiendaDePrueba.Vigia
            ' The sale is saved with number 42.
            Assert.Equal("001-0000042", DocumentoVentaDAO.Nuevo(venta, salida, Nothing, Nothing, Nothing, False))
        End Using
        ' The exit header keeps the name as typed.
        Assert.Equal("D'ANGELO", SqlServerStandIn.Ejecutar("SELECT nombre FROM cabecera_kardex WHERE codigo_empresa=@e", "@e", empresa))

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Using cn As Common.DbConnection = db.CreateConnection()
            cn.Open()
            Dim tx As Common.DbTransaction = cn.BeginTransaction()
            Using vigia As New TiendaDePrueba.Vigia
                ' Cash movement 0 and an empty document, as a guide without cash movement passes
                ' them.
                Assert.True(Kardex_POS_DAO.Nuevo(SalidaPos("01", "P001"), 0, "", tx))
            End Using
            tx.Commit()
        End Using
        ' Exactly one header of the company has no cash movement: this exit. The sale's exit has
        ' one.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM cabecera_kardex WHERE codigo_empresa=@e AND codigo_movimiento_caja IS NULL", "@e", empresa)))
    End Sub

    ' Job 18: a sale header for a warehouse without counter gives 0 and leaves the caller's
    ' transaction usable; a central re-send whose earlier header has no lines replaces that header.
    <Fact>
    Public Sub Kardex_POS_DAO_NuevoVenta_Cabecera_deja_la_transaccion_y_reemplaza_la_cabecera_central()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim previa As String = ConfigurationManager.AppSettings("codigo_empresa_central")
        ' codigo_empresa_central is saved and restored in Finally.
        ConfigurationManager.AppSettings.Set("codigo_empresa_central", empresa)
        Try
            Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
            Using vigia As New TiendaDePrueba.Vigia, cn As Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As Common.DbTransaction = cn.BeginTransaction()
                ' Warehouse 09 has no row, so the header gets no number and the call returns 0.
                Assert.Equal(0, Kardex_POS_DAO.NuevoVenta_Cabecera(SalidaPos("09", "P001"), 5, "001-0000005", tx))
                ' The central form of the same call also returns 0.
                Assert.Equal(0, Kardex_POS_DAO.NuevoVenta_Cabecera_SedeCentral("N", SalidaPos("09", "P001"), 5, "001-0000005", tx, General.Conexion()))
                ' The transaction can still run a query after both failures.
                Assert.Equal(0, CInt(db.ExecuteScalar(db.GetSqlStringCommand("SELECT COUNT(*) FROM m_almacenes WHERE codigo_almacen='09'"), tx)))
                ' Rolled back, so nothing of this part stays.
                tx.Rollback()
            End Using

            ' Series and warehouse 01 with counters for the re-send.
            PrepararCaja(empresa, "01", True)
            ' The earlier central header: guide 3 of warehouse 01 for cash movement 77, movement
            ' '12', with no lines.
            SqlServerStandIn.Ejecutar("INSERT INTO cabecera_kardex (codigo_empresa,codigo_guia_almacen,codigo_almacen,codigo_documento,codigo_movimiento_caja,codigo_movimiento) VALUES (@e,3,'01','002',77,'12')", "@e", empresa)
            Dim reenvio As Kardex_POS_BE = SalidaPos("01", "P001")
            ' The re-send names the same warehouse, cash movement, movement and state as the
            ' earlier header.
            reenvio.Alm_Pos = "01" : reenvio.Codigo_Movimiento_Caja = "77" : reenvio.Codigo_Movimiento = "12" : reenvio.Codigo_Estado = "01"
            Using vigia As New TiendaDePrueba.Vigia, cn As Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As Common.DbTransaction = cn.BeginTransaction()
                ' The re-send with "S" returns 4.
                Assert.Equal(4, Kardex_POS_DAO.NuevoVenta_Cabecera_SedeCentral("S", reenvio, 900, "001-0000042", tx, General.Conexion()))
                tx.Commit()
            End Using
            ' Guide 3 is gone, replaced by the re-sent header.
            Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM cabecera_kardex WHERE codigo_empresa=@e AND codigo_guia_almacen=3", "@e", empresa)))
        Finally
            ConfigurationManager.AppSettings.Set("codigo_empresa_central", previa)
        End Try
    End Sub

    ' Job 18: in a database whose CABECERA_KARDEX has IDKARDEX as a plain column, a sale's stock
    ' exit makes that column the identity and is written with its line.
    <Fact>
    Public Sub Kardex_POS_DAO_Nuevo_sin_identidad_IDKARDEX_graba_la_salida()
        Dim local As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("LOCAL")
        Dim cadena As String = local.ConnectionString
        Dim empresa As String = CStr(NuevaEmpresa())
        Try
            ' A new catalog name with a random suffix, so this table change touches only that
            ' catalog.
            local.ConnectionString = cadena.Replace("Initial Catalog=torberio;", "Initial Catalog=torberio_sin_idkardex" & azar.Next(1000, 99999) & ";")
            ' The kardex header table is recreated with IDKARDEX as a plain nullable column, not
            ' an identity.
            SqlServerStandIn.Ejecutar("DROP TABLE CABECERA_KARDEX")
            SqlServerStandIn.Ejecutar("CREATE TABLE CABECERA_KARDEX (IDKARDEX int NULL, codigo_empresa varchar(20), codigo_guia_almacen int, codigo_almacen varchar(10), " &
                "codigo_documento varchar(3), numero_serie int, numero_documento int, fecha datetime, tipo_auxiliar varchar(2), codigo_auxiliar int, nombre varchar(100), " &
                "glosa varchar(200), codigo_estado varchar(2), fecha_creacion datetime, usuario_creacion varchar(50), maquina_creacion varchar(50), codigo_movimiento_caja int, " &
                "flag_pos char(1), flag_diferido char(1), flag_rapido char(1), id_pos int, alm_pos varchar(10), documento_pos varchar(20), fecha_pos datetime, " &
                "almacen_pos varchar(10), codigo_movimiento varchar(3))")
            ' Series and warehouse 01 in that catalog.
            PrepararCaja(empresa, "01", True)
            Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
            Using vigia As New TiendaDePrueba.Vigia, cn As Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As Common.DbTransaction = cn.BeginTransaction()
                ' A stock exit with no cash movement, in the caller's transaction.
                Assert.True(Kardex_POS_DAO.Nuevo(SalidaPos("01", "P001"), 0, "", tx))
                tx.Commit()
            End Using
            ' One header for the company.
            Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM cabecera_kardex WHERE codigo_empresa=@e", "@e", empresa)))
            ' And its line.
            Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_kardex WHERE codigo_empresa=@e", "@e", empresa)))
        Finally
            ' Restores the LOCAL string, so later tests use the usual catalog.
            local.ConnectionString = cadena
        End Try
    End Sub

    ' Job 20: a guide whose series cannot advance is rolled back and leaves no stock message of its
    ' line; once the series exists, the saved guide leaves its message.
    <Fact>
    Public Sub Kardex_DAO_Nuevo_revertido_no_deja_mensajes_de_stock()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim idalmacen As Integer = PrepararAlmacen(idempresa)
        Dim idmovimiento As Integer = MovimientoSinCosto()
        Dim producto As String = "MQ" & azar.Next(100000, 999999)
        Dim marca As Integer = azar.Next(100000, 999999)
        ' A product that is its own parent, with line and brand equal to the same random number.
        SqlServerStandIn.Ejecutar("INSERT INTO productos (codigo_producto,codigo_padre,idlinea,codigo_marca) VALUES (@p,@p,@m,@m)", "@p", producto, "@m", marca)
        ' The line, brand and brand-company rows the queue message needs.
        SqlServerStandIn.Ejecutar("INSERT INTO familia_lineas (idlinea) VALUES (@m)", "@m", marca)
        SqlServerStandIn.Ejecutar("INSERT INTO m_marcas (codigo_marca,marca) VALUES (@m,'MARCA')", "@m", marca)
        ' The company sells the brand wholesale.
        SqlServerStandIn.Ejecutar("INSERT INTO marca_empresas (codigo_marca,idempresa,flag_mayorista) VALUES (@m,@e,'S')", "@m", marca, "@e", idempresa)
        ' Queue permission for this company, warehouse, movement and price list 1.
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes_permisos_queue (idempresa,idalmacen,idmovimiento,idlista) VALUES (@e,@a,@v,1)", "@e", idempresa, "@a", idalmacen, "@v", idmovimiento)
        Dim guia As Kardex_BE = Ingreso(idalmacen, idmovimiento)
        ' Guide 005 with voucher flag 'S' for the company.
        guia.Codigo_Documento = "005" : guia.idempresa = idempresa : guia.flag_voucher = "S"
        ' One line of the product, 4 units.
        guia.Detalles = New List(Of Kardex_BE.DetalleBE) From {New Kardex_BE.DetalleBE With {.Secuencia = 1, .Codigo_Producto = producto, .Cantidad = 4D, .Precio_Unitario = 10D}}

        ' No series row for guide 005: the guide is not saved and returns 0.
        Assert.Equal(0, Kardex_DAO.Nuevo(guia))
        ' No stock message remains for the product, so messages of the rolled-back guide were
        ' discarded.
        Assert.Empty(General.ListaDetMQ.Where(Function(d) d.codigo_producto = producto))

        ' Now the series exists.
        SqlServerStandIn.Ejecutar("INSERT INTO documentos_series (idempresa,codigo_documento,numero_serie,numero_actual,codigo_estado,flag_transferencia_tiendas) VALUES (@e,'005',1,0,'01','N')", "@e", idempresa)
        ' The same guide is saved.
        Assert.True(Kardex_DAO.Nuevo(guia) > 0)
        ' Exactly one message for the product, with quantity 4.
        Assert.Equal(4, General.ListaDetMQ.Single(Function(d) d.codigo_producto = producto).cantidad)
    End Sub

    ' Job 20: a guide renumbered on a series that has no row is reported as not saved and keeps its
    ' number; on a series at 41 it takes 42 and the series moves to 42.
    <Fact>
    Public Sub Kardex_DAO_ActualizaCabecera_sin_serie_no_renumera_la_guia()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim idtransaccion As Integer = azar.Next(100000000, 999999999)
        ' A guide of document 005, series 3, number 7.
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_kardex (idempresa,idtransaccion,codigo_documento,numero_serie,numero_documento) VALUES (@e,@t,'005',3,7)", "@e", idempresa, "@t", idtransaccion)

        ' No series row: not renumbered, reported False.
        Assert.False(Kardex_DAO.ActualizaCabecera(idtransaccion, 1, "GUIA", 0, 3))
        ' The guide keeps number 7.
        Assert.Equal(7, CInt(SqlServerStandIn.Ejecutar("SELECT numero_documento FROM cabecera_kardex WHERE idtransaccion=@t", "@t", idtransaccion)))

        ' Series 3 of 005 for branch 1 at 41.
        SqlServerStandIn.Ejecutar("INSERT INTO documentos_series (idempresa,idsucursal,codigo_documento,numero_serie,numero_actual,codigo_estado) VALUES (@e,1,'005',3,41,'01')", "@e", idempresa)
        ' Renumbering succeeds.
        Assert.True(Kardex_DAO.ActualizaCabecera(idtransaccion, 1, "GUIA", 0, 3))
        ' The guide takes 41 + 1 = 42.
        Assert.Equal(42, CInt(SqlServerStandIn.Ejecutar("SELECT numero_documento FROM cabecera_kardex WHERE idtransaccion=@t", "@t", idtransaccion)))
        ' The series moves to 42.
        Assert.Equal(42, CInt(SqlServerStandIn.Ejecutar("SELECT numero_actual FROM documentos_series WHERE idempresa=@e AND codigo_documento='005'", "@e", idempresa)))
    End Sub

    ' Job 22: a consignment settlement from the 15th to the 28th, entered on a day-first machine,
    ' keeps its dates.
    <Fact>
    Public Sub Liquidaciones_DAO_nuevaLiquidacion_guarda_las_fechas_en_cualquier_cultura()
        Dim empresa As Integer = NuevaEmpresa()
        ' Lines with the columns of liquidacion_detalle plus three grid columns.
        Dim lineas As DataTable = ComoTabla("liquidacion_detalle")
        lineas.Columns.Add("IDEMPRESA")
        lineas.Columns.Add("SUCURSAL")
        lineas.Columns.Add("PRODUCTO")
        Dim fila As DataRow = lineas.NewRow()
        ' One line of 2 units on a day inside the range.
        fila("FECHA") = New Date(2026, 3, 20) : fila("IDSUCURSAL") = 1 : fila("DOCUMENTO") = "F 001-000245" : fila("CODIGO_PRODUCTO") = "LQ2" : fila("CANTIDAD") = 2D
        lineas.Rows.Add(fila)
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            ' es-PE writes dates day first.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
            ' The range starts on day 15 and ends on day 28. Neither day can be read as a month,
            ' so a day/month swap fails rather than passing unseen.
            Assert.True(New Liquidaciones_DAO().nuevaLiquidacion(lineas, New Date(2026, 3, 15), New Date(2026, 3, 28), "5", "0", CStr(empresa)))
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try

        ' nuevaLiquidacion writes the new id back into the caller's line.
        Dim id As Integer = CInt(lineas.Rows(0)("idliquidacion"))
        ' Start and end are stored as given.
        Assert.Equal(New Date(2026, 3, 15), CDate(SqlServerStandIn.Ejecutar("SELECT fechainicio FROM liquidacion_cabecera WHERE idliquidacion=@i AND idempresa=@e", "@i", id, "@e", empresa)))
        Assert.Equal(New Date(2026, 3, 28), CDate(SqlServerStandIn.Ejecutar("SELECT fechafin FROM liquidacion_cabecera WHERE idliquidacion=@i AND idempresa=@e", "@i", id, "@e", empresa)))
    End Sub

    ' Job 10: the quick sale prices a product that has its own row and its parent's row in the list:
    ' the product's own price wins, and a product priced only through its parent takes the parent's.
    <Fact>
    Public Sub ListaPrecio_DAO_traerPrecioPorProducto_prefiere_el_precio_del_producto()
        Dim idlista As Integer = azar.Next(100000, 999999)
        ' Parent, child and sibling codes built from the random list id.
        Dim padre As String = "F" & idlista, hijo As String = "H" & idlista, hermano As String = "S" & idlista
        ' The currency row is inserted only if missing, since it is shared.
        SqlServerStandIn.Ejecutar("INSERT INTO m_moneda (codigo_moneda,moneda,abreviado) SELECT '01','SOLES','S/' WHERE NOT EXISTS (SELECT 1 FROM m_moneda WHERE codigo_moneda='01')")
        SqlServerStandIn.Ejecutar("INSERT INTO lista_precios_cabecera (idlista,lista,codigo_moneda,codigo_estado) VALUES (@l,'TIENDA','01','01')", "@l", idlista)
        ' Both child and sibling have the parent.
        SqlServerStandIn.Ejecutar("INSERT INTO PRODUCTOS (CODIGO_PRODUCTO,PRODUCTO,CODIGO_PADRE) VALUES (@h,'POLO M',@p)", "@h", hijo, "@p", padre)
        SqlServerStandIn.Ejecutar("INSERT INTO PRODUCTOS (CODIGO_PRODUCTO,PRODUCTO,CODIGO_PADRE) VALUES (@h,'POLO L',@p)", "@h", hermano, "@p", padre)
        ' The child has its own price: 45 with 5 percent discount.
        SqlServerStandIn.Ejecutar("INSERT INTO lista_precios_detalle_item (idlista,idprecio,codigo_producto,precio,porc_descuento) VALUES (@l,1,@h,45,5)", "@l", idlista, "@h", hijo)
        ' The parent is priced at 40 with no discount.
        SqlServerStandIn.Ejecutar("INSERT INTO lista_precios_detalle_item (idlista,idprecio,codigo_producto,precio,porc_descuento) VALUES (@l,1,@p,40,0)", "@l", idlista, "@p", padre)

        Dim precio As Hashtable = ListaPrecio_DAO.traerPrecioPorProducto(idlista, 1, hijo)
        ' The child's own price wins: 45, discount 5.
        Assert.Equal(45D, CDec(precio("precio")))
        Assert.Equal(5D, CDec(precio("porc_descuento")))
        ' The sibling has no row of its own and takes the parent's 40.
        Assert.Equal(40D, CDec(ListaPrecio_DAO.traerPrecioPorProducto(idlista, 1, hermano)("precio")))
    End Sub

    ' Job 22: editing a list whose grid added a product (its detail row has no idlista yet) keeps the
    ' new product's detail beside the old one.
    <Fact>
    Public Sub ListaPrecio_DAO_Actualiza_graba_los_productos_nuevos()
        ' The list is first created with product AC1.
        Dim productos As DataTable = ComoTabla("lista_precios_detalle")
        productos.Rows.Add(productos.NewRow())
        productos.Rows(0)("codigo_producto") = "AC1"
        Dim precios As DataTable = ComoTabla("lista_precios_detalle_item")
        ' The descriptive columns of the creation grid, as in the earlier list test.
        For i As Integer = 8 To 18
            precios.Columns.Add("descriptiva" & i).SetOrdinal(i)
        Next
        Dim fila As DataRow = precios.NewRow()
        fila("idprecio") = 1 : fila("codigo_producto") = "AC1" : fila("precio") = 30D : fila("porc_descuento") = 0D
        precios.Rows.Add(fila)
        Dim lista As New ListaPrecio_BE With {.Lista = "CATALOGO", .Codigo_Moneda = "01", .Flag_Maestro = "N"}
        Assert.True(ListaPrecio_DAO.nuevo(lista, precios, productos))
        ' The new id written back by nuevo.
        Dim idlista As Integer = CInt(precios.Rows(0)("idlista"))

        ' the grid's layout of traerListaPreciosDetalleItem: 15 descriptive columns (8 to 22)
        Dim items As DataTable = ComoTabla("lista_precios_detalle_item")
        For i As Integer = 8 To 22
            items.Columns.Add("descriptiva" & i).SetOrdinal(i)
        Next
        ' Price rows for the old product AC1 and the new product AC2.
        For Each producto As String In {"AC1", "AC2"}
            fila = items.NewRow()
            fila("idlista") = idlista : fila("idprecio") = 1 : fila("codigo_producto") = producto : fila("precio") = 30D : fila("porc_descuento") = 0D
            items.Rows.Add(fila)
        Next
        Dim detalles As DataTable = ComoTabla("lista_precios_detalle")
        ' Detail rows: AC1 with its idlista, AC2 without one. The first two columns are idlista
        ' and codigo_producto.
        detalles.Rows.Add(idlista, "AC1")
        detalles.Rows.Add(DBNull.Value, "AC2")
        ' The entity names the list being edited.
        lista.IdLista = idlista

        Assert.True(ListaPrecio_DAO.Actualiza(lista, items, detalles))

        ' The new product has a detail row.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM lista_precios_detalle WHERE idlista = @l AND codigo_producto = 'AC2'", "@l", idlista)))
        ' Two details: the old one kept beside the new one.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM lista_precios_detalle WHERE idlista = @l", "@l", idlista)))
    End Sub

    ' Job 22: a list in soles saved under a culture with a decimal comma keeps its product and generic
    ' prices; a product then removed from the grid and saved leaves the caller's table.
    <Fact>
    Public Sub Lista_Precio_DAO_Nuevo_y_Actualiza_con_coma_decimal()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' POS exchange rate 4.
        ConfigurationManager.AppSettings.Set("tipo_cambio_pos", "4")
        Dim lista As New Lista_Precio_BE With {.Lista = "OUTLET", .Abreviado = "OUT", .Codigo_Moneda = "01", .Flag_Vigente = "S",
            .Flag_Precio_Editable = "N", .Flag_Descuento_Editable = "N", .Flag_PuntoVenta = "S", .Flag_Exportacion = "N", .Codigo_Almacen = "01"}
        Dim productos As DataTable = PreciosDeProducto("P001", 12.5D)
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            ' es-ES writes decimals with a comma.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
            ' The product and the generic item are priced at 12.5.
            Assert.True(Lista_Precio_DAO.Nuevo(lista, productos, PreciosDeProducto("G001", 12.5D), Nothing, Nothing))
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try

        For Each columna As String In {"codigo_producto", "codigo_generico"}
            ' Each row, product or generic, is 12.5 in soles.
            Assert.Equal(12.5D, CDec(SqlServerStandIn.Ejecutar("SELECT precio_unitario_mn FROM detalle_lista_precios WHERE codigo_empresa=@e AND codigo_lista=1 AND " & columna & " IS NOT NULL", "@e", empresa)))
            ' And 12.5 / 4 = 3.125 in dollars.
            Assert.Equal(3.125D, CDec(SqlServerStandIn.Ejecutar("SELECT precio_unitario_me FROM detalle_lista_precios WHERE codigo_empresa=@e AND codigo_lista=1 AND " & columna & " IS NOT NULL", "@e", empresa)))
        Next

        ' Code 1 is the list just created for the new company.
        lista.Codigo_Lista = "1"
        ' AcceptChanges first, so Delete marks the row Deleted instead of removing an added row.
        productos.AcceptChanges()
        productos.Rows(0).Delete()
        ' Actualiza with the deleted row.
        Assert.True(Lista_Precio_DAO.Actualiza(lista, productos, Nothing, Nothing, Nothing))
        ' AcceptChanges drops the row only if it is still Deleted. A row restored by the DAO would
        ' stay.
        productos.AcceptChanges()
        Assert.Empty(productos.Rows)
        ' The product is gone from the list.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_lista_precios WHERE codigo_empresa=@e AND codigo_lista=1 AND codigo_producto='P001'", "@e", empresa)))
    End Sub

    ' Job 22: a local list is replaced by a central list of another code: the copied rows take the
    ' local code.
    <Fact>
    Public Sub Lista_Precio_DAO_Actualiza_copia_la_lista_central_con_el_codigo_local()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' The central database's connection string.
        Dim central As String = ConfigurationManager.ConnectionStrings("CENTRAL").ConnectionString
        Dim previo As String = ConfigurationManager.AppSettings("conexion_central")
        ' conexion_central is restored in Finally.
        ConfigurationManager.AppSettings.Set("conexion_central", central)
        Try
            ' Local list 3 has product VIEJO.
            SqlServerStandIn.Ejecutar("INSERT INTO detalle_lista_precios (codigo_empresa,codigo_lista,secuencia,codigo_producto,precio_unitario) VALUES (@e,3,1,'VIEJO',10)", "@e", empresa)
            Using cn As New SqlClient.SqlConnection(central)
                cn.Open()
                ' Central list 8 has product NUEVO.
                Using cmd As New SqlClient.SqlCommand("INSERT INTO detalle_lista_precios (codigo_empresa,codigo_lista,secuencia,codigo_producto,precio_unitario) VALUES (@e,8,1,'NUEVO',25)", cn)
                    cmd.Parameters.AddWithValue("@e", empresa)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            ' Local list 3 is replaced by central list 8.
            Assert.True(Lista_Precio_DAO.Actualiza(3, 8))

            ' List 3 now holds NUEVO.
            Assert.Equal("NUEVO", SqlServerStandIn.Ejecutar("SELECT codigo_producto FROM detalle_lista_precios WHERE codigo_empresa=@e AND codigo_lista=3", "@e", empresa))
            ' No rows under code 8 locally.
            Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_lista_precios WHERE codigo_empresa=@e AND codigo_lista=8", "@e", empresa)))
        Finally
            ConfigurationManager.AppSettings.Set("conexion_central", previo)
        End Try
    End Sub

    ' MotorPromociones_DAO .vb/.3/.4: the manual-discount promotion of another
    ' company than 1 is active for its branch; the status update closes every promotion it is
    ' given; a promotion ending at 23:59:59 of the last day of the range is listed; several ids
    ' in one string find the branches and lines of each.
    <Fact>
    Public Sub MotorPromociones_DAO_promociones_de_otra_empresa_y_hasta_fin_de_dia()
        ' A random company and branch, not set by NuevaEmpresa.
        Dim empresa As Integer = azar.Next(100, 999), sucursal As Integer = azar.Next(100000, 999999)
        ' Two promotions with consecutive ids.
        Dim manual As Integer = azar.Next(2000000, 8000000), otra As Integer = manual + 1
        ' A promotion type with that name.
        SqlServerStandIn.Ejecutar("INSERT INTO promocion_motor_tipo_promocion (idtipo_promocion,glosa,tipo_promocion) VALUES (@t,'DSCTO','Descuento Manual')", "@t", manual)
        For Each motor As Integer In {manual, otra}
            ' Both promotions are active from five days ago until the last second of today.
            SqlServerStandIn.Ejecutar("INSERT INTO promocion_motor_cabecera (idmotor,idtipo_promocion,descripcion,codigo_estado,fecha_inicio,fecha_fin) VALUES (@m,@t,'CYBER','01',@i,@f)",
                                      "@m", motor, "@t", manual, "@i", Date.Today.AddDays(-5), "@f", Date.Today.AddDays(1).AddSeconds(-1))
            ' Both are for the company and branch.
            SqlServerStandIn.Ejecutar("INSERT INTO promocion_motor_sucursales (idmotor,idempresa,idsucursal) VALUES (@m,@e,@s)", "@m", motor, "@e", empresa, "@s", sucursal)
            ' The parameters mark them manual ('S').
            SqlServerStandIn.Ejecutar("INSERT INTO promocion_motor_parametros (idmotor,idmotor_parametro,flag_categorias,flag_acumula_puntos,flag_lista_productos,flag_marca,flag_temporadas,flag_tipocompra,flag_lista_negra,flag_convenios,flag_tipo_compra,flag_global,flag_dni,flag_manual) " &
                                      "VALUES (@m,@m,'S','N','N','N','N','N','N','N','N','N','N','S')", "@m", motor)
            ' One category line per promotion: category 3, line equal to the promotion id.
            SqlServerStandIn.Ejecutar("INSERT INTO promocion_motor_categorias_lineas (idmotor,secuencia,idcategoria,idlinea,descuento) VALUES (@m,1,3,@m,10)", "@m", motor)
        Next
        Dim dao As New MotorPromociones_DAO

        ' Both promotions are active today for the branch.
        Assert.Equal(2, dao.TraerPromocionesDelDiaPorSucursal(empresa, sucursal).Count)
        ' Ids separated by a comma.
        Assert.Equal(2, dao.TraerSucursalesPorMotorIds(manual & "," & otra).Rows.Count)
        ' Ids separated by a comma and a space.
        Assert.Equal(2, dao.TraerCategoriasLineasPorMotorIds(manual & ", " & otra).Rows.Count)
        Dim filtro As String = "IDMOTOR IN (" & manual & "," & otra & ")"
        ' The range ends today at midnight, and the promotions end at the last second of today.
        ' Both are listed.
        Assert.Equal(2, dao.TraerTodos(Date.Today.AddDays(-5), Date.Today).Select(filtro).Length)
        Assert.Equal(2, dao.TraerTodosQueTienenFechaFin(Date.Today.AddDays(-5), Date.Today).Select(filtro).Length)

        Dim cerrar As New DataTable
        ' The closing table holds both ids.
        cerrar.Columns.Add("idmotor", GetType(Integer))
        cerrar.Rows.Add(manual)
        cerrar.Rows.Add(otra)
        Assert.True(dao.ActualizarEstados(cerrar))
        ' Both promotions are in state '05'.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM promocion_motor_cabecera WHERE idmotor IN (@a,@b) AND codigo_estado='05'", "@a", manual, "@b", otra)))
    End Sub

    ' Movimiento_Cuenta_Banco_DAO .vb/.4/.5/.9: movements without detail lines
    ' are saved; the opening balance of a range with no bank or account selected covers every
    ' account; a cash document's movements are deleted without a caller's transaction.
    <Fact>
    Public Sub Movimiento_Cuenta_Banco_DAO_graba_y_anula_movimientos()
        NuevaEmpresa()
        ' A random account, so the counts see this test's movements only.
        Dim cuenta As String = "G5" & azar.Next(100000, 999999)
        ' A new deposit of 100 for each call.
        Dim movimiento = Function() New Movimiento_Cuenta_Banco_BE With {.Codigo_Banco = "002", .Cuenta_Banco = cuenta, .Fecha = New Date(2031, 4, 2),
            .Ingreso_Egreso = "I", .Descripcion = "DEPOSITO", .Tipo_Cambio = 3.8D, .Importe = 100D, .Responsable = "TESORERIA", .Documento = "D",
            .Detalles = New List(Of Movimiento_Cuenta_Banco_BE.DetalleBE)}
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Using cn As Common.DbConnection = db.CreateConnection()
            cn.Open()
            Dim tr As Common.DbTransaction = cn.BeginTransaction()
            ' The single form returns movement number 1.
            Assert.Equal(1, Movimiento_Cuenta_Banco_DAO.Nuevo(movimiento(), 0, False, tr))
            ' The list form also saves, in the same transaction.
            Assert.True(Movimiento_Cuenta_Banco_DAO.Nuevo(New List(Of Movimiento_Cuenta_Banco_BE) From {movimiento()}, 0, False, 0, tr))
            tr.Commit()
        End Using
        ' A movement of 50 in another bank and account for the company.
        SqlServerStandIn.Ejecutar("INSERT INTO movimiento_cuenta_banco (idempresa,codigo_banco,cuenta_banco,movimiento,fecha,ingreso_egreso,importe) VALUES (@e,'003','OTRA',1,@f,'I',50)",
                                  "@e", ConfigurationManager.AppSettings("idempresa"), "@f", New Date(2031, 4, 2))

        ' A range in the month after the movements, with no bank or account chosen.
        Dim lista As DataTable = Movimiento_Cuenta_Banco_DAO.Listar_Todos_Cabecera(New Date(2031, 5, 1), New Date(2031, 5, 31), 0, 0, "", "", "", "")
        ' The opening balance covers every account: 100 + 100 + 50 = 250.
        Assert.Equal(250D, CDec(lista.Rows(0)("campo_calculado")))

        ' Links the two movements to transaction 77.
        SqlServerStandIn.Ejecutar("UPDATE movimiento_cuenta_banco SET idtransaccion=77 WHERE idempresa=@e AND cuenta_banco=@c", "@e", ConfigurationManager.AppSettings("idempresa"), "@c", cuenta)
        ' Delete with no caller transaction.
        Assert.True(Movimiento_Cuenta_Banco_DAO.Elimina(77, "002", cuenta))
        ' No movement remains in the account.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM movimiento_cuenta_banco WHERE idempresa=@e AND cuenta_banco=@c", "@e", ConfigurationManager.AppSettings("idempresa"), "@c", cuenta)))
    End Sub

    ' Matricula_Curso_DAO: saving an opening whose price table holds an
    ' unchanged, a modified and a deleted tier writes the changes, and the deleted tier stays
    ' deleted in the caller's table.
    <Fact>
    Public Sub Matricula_Curso_DAO_graba_la_apertura_con_sus_tarifas()
        NuevaEmpresa()
        Dim tarifas As New DataTable
        tarifas.Columns.Add("clases_mes", GetType(Integer))
        tarifas.Columns.Add("importe_total", GetType(Decimal))
        ' Tiers: 4 classes at 100, 8 at 180, 12 at 250.
        tarifas.Rows.Add(4, 100D)
        tarifas.Rows.Add(8, 180D)
        tarifas.Rows.Add(12, 250D)
        Dim apertura As New Matricula_Curso_BE With {.Codigo_Curso = 5, .Min_Alumnos = 3, .Max_Alumnos = 20, .Codigo_Estado = "01"}
        Assert.True(Matricula_Curso_DAO.Nuevo(apertura, tarifas))
        ' AcceptChanges, so the later edit and delete are the only changes.
        tarifas.AcceptChanges()

        ' Code 1 is the new company's first opening.
        apertura.Codigo_Matricula = "1"
        ' The middle tier changes to 170.
        tarifas.Rows(1)("importe_total") = 170D
        ' The last tier is marked Deleted.
        tarifas.Rows(2).Delete()
        Assert.True(Matricula_Curso_DAO.Actualiza(apertura, tarifas))

        ' The caller's row is still Deleted after the save.
        Assert.Equal(DataRowState.Deleted, tarifas.Rows(2).RowState)
        Dim guardadas As String = CStr(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM matricula_curso_precio WHERE codigo_empresa=@e AND codigo_matricula=1", "@e", ConfigurationManager.AppSettings("codigo_empresa")))
        ' The count is compared as text, "2".
        Assert.Equal("2", guardadas)
        ' The 8-class tier is 170.
        Assert.Equal(170D, CDec(SqlServerStandIn.Ejecutar("SELECT importe_total FROM matricula_curso_precio WHERE codigo_empresa=@e AND codigo_matricula=1 AND clases_mes=8", "@e", ConfigurationManager.AppSettings("codigo_empresa"))))
    End Sub

    ' Jobs 5 and 31: the sale and points settings are those of the configured company, and saving the
    ' loaded sale settings keeps the sales-note document.
    <Fact>
    Public Sub ParametrosComercialVenta_y_Puntos_son_los_de_la_empresa()
        Dim idempresa As Integer = NuevaEmpresa()
        ' idsucursal is set to the company number. Dispose restores it.
        ConfigurationManager.AppSettings.Set("idsucursal", CStr(idempresa))
        ' The company's sale settings with sales-note document 7.
        SqlServerStandIn.Ejecutar("INSERT INTO comercial_parametros (idempresa,nombre_tienda,doc_notaventa) VALUES (@e,'TIENDA',7)", "@e", idempresa)
        ' Points settings of another company, card OTRA. The ids are derived from the company
        ' number.
        SqlServerStandIn.Ejecutar("INSERT INTO puntos_parametros (idparametro,idempresa,nombre_tarjeta,codigo_estado) VALUES (@i,@e,'OTRA','01')", "@i", idempresa * 10, "@e", idempresa + 100000)
        ' This company's card, PROPIA.
        SqlServerStandIn.Ejecutar("INSERT INTO puntos_parametros (idparametro,idempresa,nombre_tarjeta,codigo_estado) VALUES (@i,@e,'PROPIA','01')", "@i", idempresa * 10 + 1, "@e", idempresa)

        ' The sale settings are read and saved back with only the brand filter changed.
        Dim venta As ParametroComercialVenta_BE = ParametroComercialVenta_DAO.Obtener(False)
        venta.Flag_filtro_marca = "N"
        Assert.True(ParametroComercialVenta_DAO.Actualiza(venta, Nothing))

        ' Document 7 is kept.
        Assert.Equal(7, CInt(SqlServerStandIn.Ejecutar("SELECT doc_notaventa FROM comercial_parametros WHERE idempresa=@e", "@e", idempresa)))
        ' The points settings are this company's.
        Assert.Equal("PROPIA", New ParametrosPuntos_DAO().traerParametros().nombre_tarjeta)
    End Sub

    ' Job 24: the purchase settings keep the due days they are saved with, and a new packing list
    ' gives back its id.
    <Fact>
    Public Sub ParametrosCompras_y_PackingList_guardan_lo_que_se_les_da()
        Dim idempresa As Integer = NuevaEmpresa()
        ' Creates the company's purchase settings.
        Assert.True(ParametrosCompras_DAO.nuevo())
        Dim compras As ParametrosCompras_BE = ParametrosCompras_DAO.Obtener()
        ' The due days are given as text.
        compras.dias_vencimiento_local = "30"
        compras.dias_vencimiento_exterior = "45"
        ' Saved.
        Assert.True(ParametrosCompras_DAO.Actualiza(compras))
        ' Read back as saved.
        Assert.Equal("30", CStr(ParametrosCompras_DAO.Obtener().dias_vencimiento_local))
        Assert.Equal("45", CStr(ParametrosCompras_DAO.Obtener().dias_vencimiento_exterior))

        Dim packing As New PackingList_BE With {.Fecha_Emision = Today, .glosa = "EMBARQUE", .Codigo_estado = "01", .IdPersona = 1}
        ' A packing list with three empty tables.
        Dim idpacking As Integer = New PackingList_DAO().nuevo(packing, New DataTable, New DataTable, New DataTable)

        ' A non-zero id.
        Assert.NotEqual(0, idpacking)
        ' The packing list belongs to the company.
        Assert.Equal(idempresa, CInt(SqlServerStandIn.Ejecutar("SELECT idempresa FROM compras_packing_list_cabecera WHERE idpacking=@i", "@i", idpacking)))
    End Sub

    ' Job 31: a month missing in a year that has other months is copied from the previous year,
    ' on a machine whose culture writes decimals with a comma; a month missing in both years is 0.
    <Fact>
    Public Sub Parametro_DAO_Obtener_Variable_copia_el_mes_que_falta()
        ' A year far beyond any real data.
        Dim anio As Integer = azar.Next(3000, 9000)
        ' The year before has month 1 at 18 and month 2 at 18.5.
        SqlServerStandIn.Ejecutar("INSERT INTO sys_parametros (anio,mes,tasa_igv) VALUES (@a,1,18)", "@a", anio - 1)
        SqlServerStandIn.Ejecutar("INSERT INTO sys_parametros (anio,mes,tasa_igv) VALUES (@a,2,18.5)", "@a", anio - 1)
        ' This year has month 1 at 19 only.
        SqlServerStandIn.Ejecutar("INSERT INTO sys_parametros (anio,mes,tasa_igv) VALUES (@a,1,19)", "@a", anio)
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            ' es-ES writes decimals with a comma.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")

            ' Month 2 is missing this year and is copied from the year before: 18.5.
            Assert.Equal(18.5D, Parametro_DAO.Obtener_Variable(anio, 2, "tasa_igv"))
            ' Month 1 is this year's own: 19.
            Assert.Equal(19D, Parametro_DAO.Obtener_Variable(anio, 1, "tasa_igv"))
            ' Still one row for month 1: reading did not copy over it.
            Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM sys_parametros WHERE anio=@a AND mes=1", "@a", anio)))
            ' Month 3 is missing in both years: 0.
            Assert.Equal(0D, Parametro_DAO.Obtener_Variable(anio, 3, "tasa_igv"))
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    ' Jobs 25 and 27: changing one product's maximum of a store with several products, and
    ' deleting that store, work; changing item 1 leaves item 10 alone and reaches item 1.1.
    <Fact>
    Public Sub ParametroTiendaLinea_y_Partida_cambian_solo_sus_filas()
        Dim idlocal As Integer = azar.Next(100000, 1000000)
        ' One store with two products, maxima 5 and 6.
        SqlServerStandIn.Ejecutar("INSERT INTO reposiciones_tienda_sku (idlocal,codigo_producto,parametro_maximo) VALUES (@l,'A1',5)", "@l", idlocal)
        SqlServerStandIn.Ejecutar("INSERT INTO reposiciones_tienda_sku (idlocal,codigo_producto,parametro_maximo) VALUES (@l,'B2',6)", "@l", idlocal)

        ' Changes A1 to 9.
        Assert.True(ParametroTiendaLinea_DAO.Actualiza(New ParametroMaximo_BE With {.IdLocal = idlocal, .Codigo_Producto = "A1", .ParametroMaximo = 9}))
        Assert.Equal(9, CInt(SqlServerStandIn.Ejecutar("SELECT parametro_maximo FROM reposiciones_tienda_sku WHERE idlocal=@l AND codigo_producto='A1'", "@l", idlocal)))
        ' B2 stays at 6.
        Assert.Equal(6, CInt(SqlServerStandIn.Ejecutar("SELECT parametro_maximo FROM reposiciones_tienda_sku WHERE idlocal=@l AND codigo_producto='B2'", "@l", idlocal)))
        ' Deleting the store removes all its rows.
        Assert.True(ParametroTiendaLinea_DAO.Eliminar(idlocal))
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM reposiciones_tienda_sku WHERE idlocal=@l", "@l", idlocal)))

        Dim partida As String = CStr(azar.Next(100000, 1000000))
        ' Codes: the partida, a child with ".1", and a sibling with "0" appended.
        For Each codigo As String In {partida, partida & ".1", partida & "0"}
            ' The child has the partida as parent and level 2. The others are level 1 with no
            ' parent.
            SqlServerStandIn.Ejecutar("INSERT INTO m_partidas (partida,partida_nombre,partida_padre,nivel,ingreso_egreso,flag_obra) VALUES (@p,'PARTIDA',@padre,@n,'I','N')",
                                      "@p", codigo, "@padre", If(codigo.Contains("."), partida, ""), "@n", If(codigo.Contains("."), 2, 1))
        Next

        ' Changes the partida to 'E'.
        Assert.True(Partida_DAO.Actualiza(New Partida_BE With {.Partida = partida, .Partida_Nombre = "PARTIDA", .Ingreso_Egreso = "E", .Flag_Obra = "S", .Codigo_Estado = "01"}))
        ' The child follows.
        Assert.Equal("E", CStr(SqlServerStandIn.Ejecutar("SELECT ingreso_egreso FROM m_partidas WHERE partida=@p", "@p", partida & ".1")))
        ' The sibling whose code only starts with the same digits stays 'I'.
        Assert.Equal("I", CStr(SqlServerStandIn.Ejecutar("SELECT ingreso_egreso FROM m_partidas WHERE partida=@p", "@p", partida & "0")))
    End Sub

    ''' <summary>An order header of the current company, without lines.</summary>
    Private Function NuevoPedido(ByVal fecha As Date, Optional ByVal idorder As Integer = 0) As Pedidos_BE
        ' A header of branch 1 with random person and warehouse and no lines. IDORDER defaults to
        ' 0.
        Dim pedido As New Pedidos_BE With {.IDPEDIDO_TIPO = 1, .IDPERSONA = azar.Next(100000, 999999), .IDALMACEN = azar.Next(100000, 999999),
            .IDSUCURSAL = 1, .FECHA = fecha, .FECHA_VENCIMIENTO = fecha.AddDays(10), .CODIGO_MONEDA = "01", .CODIGO_FORPAG = "001",
            .CODIGO_DOCUMENTO_GENERAR = "067", .PORCENTAJE_IMPUESTO = 18D, .FLAG_APROBADO = "N", .IDORDER = idorder,
            .Detalles = New List(Of Pedidos_BE.DetalleBE)}
        ' nuevo saves it and fills IDPEDIDO.
        Assert.True(New Pedidos_DAO().nuevo(pedido))
        Return pedido
    End Function

    Private Shared Function LineaPedido(ByVal cantidad As Decimal) As Pedidos_BE.DetalleBE
        ' Product "G7" plus the quantity. The amount is 10 × quantity.
        Return New Pedidos_BE.DetalleBE With {.CODIGO_PRODUCTO = "G7" & cantidad, .CANTIDAD = cantidad, .PRECIO_UNITARIO = 10D,
            .IMPORTE = 10D * cantidad, .FLAG_INAFECTO = "N", .CODIGO_ESTADO = "01", .flag_titulo = "N"}
    End Function

    ' Job 25: an order's state is changed by its id, and an order with no documents goes back
    ' to approved under the audit record that atiendePedido creates for it.
    <Fact>
    Public Sub Pedidos_DAO_cambia_el_estado_y_atiende_el_pedido_por_su_id()
        NuevaEmpresa()
        Dim dao As New Pedidos_DAO
        ' A new order.
        Dim pedido As Pedidos_BE = NuevoPedido(New Date(2031, 6, 3))

        ' State '29' by order id.
        Assert.True(dao.cambiaEstado(pedido.IDPEDIDO, 0, "29", "ENVIO A APROBACION", Nothing))
        Assert.Equal("29", SqlServerStandIn.Ejecutar("SELECT codigo_estado FROM pedido_cabecera WHERE idpedido=@id", "@id", pedido.IDPEDIDO))

        ' One line of 2 units.
        pedido.Detalles = New List(Of Pedidos_BE.DetalleBE) From {LineaPedido(2D)}
        ' Saved with its line.
        Assert.True(dao.actualizar(pedido))
        Using cn As New SqlClient.SqlConnection(General.Conexion())
            cn.Open()
            Dim tx As SqlClient.SqlTransaction = cn.BeginTransaction()
            ' atiendePedido in the caller's transaction.
            Assert.True(dao.atiendePedido(pedido.IDPEDIDO, 0, tx))
            tx.Commit()
        End Using
        ' State '25'.
        Assert.Equal("25", SqlServerStandIn.Ejecutar("SELECT codigo_estado FROM pedido_cabecera WHERE idpedido=@id", "@id", pedido.IDPEDIDO))
        ' The header now has an audit id.
        Assert.NotEqual(0, CInt(SqlServerStandIn.Ejecutar("SELECT ISNULL(idauditoria,0) FROM pedido_cabecera WHERE idpedido=@id", "@id", pedido.IDPEDIDO)))
    End Sub

    ' Job 25: saving an order whose lines were all removed leaves it without lines.
    <Fact>
    Public Sub Pedidos_DAO_actualizar_sin_lineas_quita_las_lineas()
        NuevaEmpresa()
        Dim dao As New Pedidos_DAO
        Dim pedido As Pedidos_BE = NuevoPedido(New Date(2031, 6, 3))
        ' Two lines, saved.
        pedido.Detalles = New List(Of Pedidos_BE.DetalleBE) From {LineaPedido(1D), LineaPedido(3D)}
        Assert.True(dao.actualizar(pedido))

        ' The lines are removed.
        pedido.Detalles = New List(Of Pedidos_BE.DetalleBE)
        Assert.True(dao.actualizar(pedido))

        ' No lines remain.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM pedido_detalle WHERE idpedido=@id", "@id", pedido.IDPEDIDO)))
    End Sub

    ' Job 28: the e-commerce order list shows only the current company's orders, and the order
    ' analysis given only a start date lists the orders from that date on.
    <Fact>
    Public Sub Pedidos_DAO_reportes_filtran_por_empresa_y_por_fecha_desde()
        Dim dao As New Pedidos_DAO
        ' A random web order number.
        Dim ajena As Integer = azar.Next(100000, 999999)
        NuevaEmpresa()
        ' The first company's order, carrying that web number.
        Dim otro As Pedidos_BE = NuevoPedido(New Date(2031, 6, 3), ajena)
        ' Its warehouse and a line, so the list would join it if unfiltered.
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes (idalmacen, almacen) VALUES (@a, 'ALMACEN G7')", "@a", otro.IDALMACEN)
        SqlServerStandIn.Ejecutar("INSERT INTO pedido_detalle (idpedido, secuencia, codigo_producto, cantidad) VALUES (@id, 1, 'G7', 1)", "@id", otro.IDPEDIDO)
        ' The second company is now configured.
        NuevaEmpresa()
        ' An order of the current company.
        Dim propio As Pedidos_BE = NuevoPedido(New Date(2031, 6, 3))

        Dim lista As DataTable = dao.traerPedidosEC(Nothing, Nothing, "")
        ' The other company's web order is not listed.
        Assert.Empty(lista.Select("[NUM. PEDIDO WEB] = " & ajena))

        ' From the first of the month with no end: this order is included.
        Dim analisis As DataTable = dao.analisisPedido2(New Date(2031, 6, 1), Nothing, 0)
        Assert.Single(analisis.Select("IDPERSONA = " & propio.IDPERSONA))
        ' From the day after it: the order is not included.
        Assert.Empty(dao.analisisPedido2(New Date(2031, 6, 4), Nothing, 0).Select("IDPERSONA = " & propio.IDPERSONA))
        Dim producto As String = "G7" & azar.Next(100000, 999999)
        ' A product in category 2 with a line on the own order.
        SqlServerStandIn.Ejecutar("INSERT INTO productos (codigo_producto, producto, idcategoria) VALUES (@p, 'PRODUCTO G7', 2)", "@p", producto)
        SqlServerStandIn.Ejecutar("INSERT INTO pedido_detalle (idpedido, secuencia, codigo_producto, cantidad) VALUES (@id, 1, @p, 1)", "@id", propio.IDPEDIDO, "@p", producto)
        ' The detailed analysis lists the own order once.
        Assert.Single(dao.analisisPedido(New Date(2031, 6, 1), Nothing, 0, 0, 0).Select("IDPERSONA = " & propio.IDPERSONA))
    End Sub

    ''' <summary>A client written through Persona_DAO.Nuevo, with no contacts.</summary>
    Private Function NuevoCliente() As Integer
        ' A client with a random identity number and no contacts.
        Dim persona As New Persona_BE With {.Persona = "Rojas Paz Luis", .Abreviado = "LUIS", .Apellido_Paterno = "Rojas", .Apellido_Materno = "Paz",
            .Nombres = "Luis", .Flag_PNatural = "S", .Tipo_Identidad = "01", .Numero_Identidad = CStr(azar.Next(10000000, 99999999)), .Direccion = "JR. LUNA 5",
            .Direccion_entrega = "Jr. Luna 5", .Codigo_Estado = "01", .Flag_Multiple = "N", .Flag_Extranjero = "N", .Ubigeo = "", .Cumpleanio = "",
            .idzona = "0", .idarea = "0", .idmodulo = "0", .flag_mailing = "S", .Contactos = New List(Of Persona_BE.ContactoBE)}
        ' Returns the new id.
        Return Persona_DAO.Nuevo(persona, 1)
    End Function

    ' Job 23: editing a client with a contact changes its own salesperson (Persona_DAO.Actualiza).
    <Fact>
    Public Sub Persona_DAO_Actualiza_cambia_el_vendedor_del_cliente()
        Dim idpersona As Integer = NuevoCliente()
        ' The client's salesperson is 5.
        SqlServerStandIn.Ejecutar("INSERT INTO m_personas_clientes_vendedores (idpersona,idvendedor) VALUES (@p,5)", "@p", idpersona)
        Dim persona As Persona_BE = Persona_DAO.Obtener(idpersona)
        ' Two contacts are given.
        persona.Contactos = New List(Of Persona_BE.ContactoBE) From {
            New Persona_BE.ContactoBE With {.Secuencia = 1, .Contacto = "MARIA", .Email1 = "", .Celular = ""},
            New Persona_BE.ContactoBE With {.Secuencia = 2, .Contacto = "PEDRO", .Email1 = "", .Celular = ""}}
        ' And salesperson 9.
        persona.ClienteVendedores = New List(Of Persona_BE.clienteVendedoresBE) From {New Persona_BE.clienteVendedoresBE With {.IdVendedor = 9}}

        Assert.True(Persona_DAO.Actualiza(persona, 1))
        ' The salesperson is now 9.
        Assert.Equal(9, CInt(SqlServerStandIn.Ejecutar("SELECT idvendedor FROM m_personas_clientes_vendedores WHERE idpersona=@p", "@p", idpersona)))
        ' Two contacts.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM m_personas_contacto WHERE idpersona=@p", "@p", idpersona)))
    End Sub

    ' Job 23: editing a client with two sales channels keeps both (Persona_DAO.Actualiza).
    <Fact>
    Public Sub Persona_DAO_Actualiza_graba_todos_los_canales_de_venta_del_cliente()
        Dim persona As Persona_BE = Persona_DAO.Obtener(NuevoCliente())
        ' Contacts Nothing.
        persona.Contactos = Nothing
        ' Two channels, the second with list 3.
        persona.CanalVenta = New List(Of Persona_BE.ClienteCanalVenta) From {New Persona_BE.ClienteCanalVenta With {.Idcanal = 1, .flag_requiere_ubigeo = "N"}, New Persona_BE.ClienteCanalVenta With {.Idcanal = 2, .Idlista = 3, .flag_requiere_ubigeo = "S"}}

        Assert.True(Persona_DAO.Actualiza(persona, 1))
        ' Both channels are written.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM m_personas_clientes_canal_venta WHERE idpersona=@p", "@p", persona.IdPersona)))
    End Sub

    ' Job 23: a person without birth date or birthday is saved and read back (Persona_DAO.ActualizaHDDatosClienteYAnular, .ObtenerPersona).
    <Fact>
    Public Sub Persona_DAO_Actualiza_HD_sin_fecha_de_nacimiento()
        Dim idpersona As Integer = NuevoCliente()
        Dim persona As Persona_BE = Persona_DAO.Obtener(idpersona)
        ' No birth date.
        persona.fecha_nac = Nothing
        persona.Contactos = Nothing

        ' Saved.
        Assert.True(Persona_DAO.Actualiza_HD(persona, 1))
        ' Stored as NULL.
        Assert.True(IsDBNull(SqlServerStandIn.Ejecutar("SELECT fecha_nacimiento FROM m_personas WHERE idpersona=@p", "@p", idpersona)))
        Dim leida As Persona_BE = Persona_DAO.Obtener(idpersona)
        ' Birthday day and month read as "00".
        Assert.Equal("00", leida.Cumpleanio_dia)
        Assert.Equal("00", leida.Cumpleanio_mes)
    End Sub

    ' Job 23: a worker whose brands and branches are all removed keeps none (Persona_DAO.DatosComplementariosYCuentas).
    <Fact>
    Public Sub Persona_DAO_ActualizaDatosComplementarios_quita_marcas_y_locales()
        Dim idpersona As Integer = azar.Next(500000, 900000)
        ' A worker with one brand and one branch.
        SqlServerStandIn.Ejecutar("INSERT INTO m_personas_trabajador (idpersona) VALUES (@p)", "@p", idpersona)
        SqlServerStandIn.Ejecutar("INSERT INTO m_personas_trabajador_marca (idpersona,idmarca) VALUES (@p,3)", "@p", idpersona)
        SqlServerStandIn.Ejecutar("INSERT INTO m_personas_trabajador_local (idpersona,idlocal) VALUES (@p,4)", "@p", idpersona)
        ' The update gives empty lists.
        Dim trabajador As New Persona_BE.TrabajadorBE With {.IdPersona = idpersona, .CodigoEstado = "01", .IdArea = 1, .IdCargo = 1, .IdEmpresa = 1,
            .Genero = "M", .Flag_Egreso = "N", .FechaIngreso = Today, .FechaEgreso = Today, .Codigo_Marca = "1", .Sucursal = 1, .IdModalidad = 1,
            .Marcas = New List(Of Persona_BE.TrabajadorBE.MarcaBE), .Locales = New List(Of Persona_BE.TrabajadorBE.LocalBE)}

        Assert.True(Persona_DAO.ActualizaDatosComplementarios(trabajador))
        ' No brands remain.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM m_personas_trabajador_marca WHERE idpersona=@p", "@p", idpersona)))
        ' No branches remain.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM m_personas_trabajador_local WHERE idpersona=@p", "@p", idpersona)))
    End Sub

    ' Job 29: plans listed without a date range are those of the brand asked for (Planeamiento_DAO).
    <Fact>
    Public Sub Planeamiento_DAO_TraerPlan_sin_fechas_lista_los_planes_de_la_marca()
        Dim marca As Integer = azar.Next(100000, 900000)
        Dim temporada As Integer = azar.Next(100000, 900000)
        Dim solicitante As String = "PL" & azar.Next(100000, 999999)
        ' State 91 is inserted only if missing.
        SqlServerStandIn.Ejecutar("INSERT INTO m_estados (codigo_estado,estado) SELECT '91','PLAN' WHERE NOT EXISTS (SELECT 1 FROM m_estados WHERE codigo_estado='91')")
        SqlServerStandIn.Ejecutar("INSERT INTO caracteristicas_items (iditem,idcaracteristica,item) VALUES (@t,1,'VERANO')", "@t", temporada)
        SqlServerStandIn.Ejecutar("INSERT INTO sys_usuarios (codigo_usuario,nombre) VALUES (@u,'PLANNER')", "@u", solicitante)
        ' One plan for each of two brands, the same applicant.
        For Each codigo As Integer In {marca, marca + 1}
            SqlServerStandIn.Ejecutar("INSERT INTO m_marcas (codigo_marca,marca) VALUES (@m,'MARCA')", "@m", codigo)
            SqlServerStandIn.Ejecutar("INSERT INTO plan_cabecera (titulo,codigo_estado,codigo_marca,fecha_inicio,codigo_solicitante,idtemporada,tipo_plan) " &
                                      "VALUES ('PLAN','91',@m,@f,@u,@t,'1')", "@m", codigo, "@f", Today, "@u", solicitante, "@t", temporada)
        Next

        ' The brand asked for, with no dates.
        Dim planes As DataTable = New Planeamiento_DAO().TraerPlan(CStr(marca), Nothing, Nothing)

        ' This applicant's plan appears once.
        Assert.Equal(1, planes.Select("codigo_solicitante='" & solicitante & "'").Length)
        ' Every plan listed is of the brand asked for.
        Assert.All(planes.Rows.Cast(Of DataRow)(), Sub(fila) Assert.Equal(marca, CInt(fila("codigo_marca"))))
    End Sub

    ' Job 27: the advance balance is that of the year asked for, not of the current year (Voucher_DAO).
    <Fact>
    Public Sub VoucherDAO_buscarSaldoAnticipo_lee_el_anio_pedido()
        Dim cuenta As String = "T" & azar.Next(100000, 999999)
        Dim pasado As Integer = azar.Next(100000000, 999999999)
        Dim actual As Integer = pasado + 1
        ' An earlier-year voucher and a current-year voucher.
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_voucher (idvoucher,idempresa,anio,mes,anulado) VALUES (@p,1,2020,5,'N'),(@a,1,@y,1,'N')", "@p", pasado, "@a", actual, "@y", Today.Year)
        ' Earlier year: H 150, D 50. Current year: H 30.
        SqlServerStandIn.Ejecutar("INSERT INTO detalle_voucher (idvoucher,cuenta,analitico,dh,importe_soles) VALUES (@p,@c,'A1','H',150),(@p,@c,'A1','D',50),(@a,@c,'A1','H',30)", "@p", pasado, "@a", actual, "@c", cuenta)

        ' Earlier year: 150 − 50 = 100.
        Assert.Equal(100D, Voucher_DAO.buscarSaldoAnticipo(2020, cuenta, "A1"))
        ' Current year: 30.
        Assert.Equal(30D, Voucher_DAO.buscarSaldoAnticipo(Today.Year, cuenta, "A1"))
    End Sub

    ' Job 25: a transfer read by id carries its own id, and a local with no priority reads as 0 (Reposiciones_DAO).
    <Fact>
    Public Sub Reposiciones_DAO_lee_la_transferencia_por_id_y_el_local_sin_prioridad()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim idreposicion As Integer = azar.Next(500000, 900000)
        Dim idlocal As Integer = azar.Next(500000, 900000)
        ' A transfer header of the company.
        SqlServerStandIn.Ejecutar("INSERT INTO reposiciones_cabecera (idreposicion,codigo_estado,idempresa) VALUES (@r,'01',@e)", "@r", idreposicion, "@e", idempresa)
        ' A local with no priority.
        SqlServerStandIn.Ejecutar("INSERT INTO reposiciones_local (idlocal,codigo,local,idempresa) VALUES (@l,'L1','LOCAL SIN PRIORIDAD',@e)", "@l", idlocal, "@e", idempresa)

        ' Read by id.
        Dim transferencia As ReposicionesCabecera_BE = Reposiciones_DAO.traerTRFPorID(idreposicion)
        Dim local As ReposicionesLocal_BE = Reposiciones_DAO.Obtener(idlocal)

        ' It carries its own id.
        Assert.Equal(idreposicion, transferencia.IdReposicion)
        Assert.Equal("01", transferencia.Codigo_Estado)
        Assert.Equal("LOCAL SIN PRIORIDAD", local.Local)
        ' No priority reads as "0".
        Assert.Equal("0", local.Prioridad)
    End Sub

    ' Job 25: a transfer header with no requirement, interface or sequence is saved with those columns NULL (Reposiciones_DAO).
    <Fact>
    Public Sub Reposiciones_DAO_Nuevo_Cabeceratrx_sin_requerimiento_graba_la_cabecera()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim glosa As String = "TRF " & azar.Next(100000, 999999)
        ' A header with no requirement, interface or sequence.
        Dim cabecera As New ReposicionesCabecera_BE With {.Codigo_Estado = "01", .IdLocal = 1, .Flag_Automatico = "S", .IdEmpresa = idempresa, .IdTipo = 3,
                                                         .Usuario_Creacion = "PRUEBAS", .Usuario_Maquina = "PC", .Fecha_Creacion = Now, .Glosa = glosa}
        ' One line of 2 units.
        Dim detalle As New ReposicionesDetalle_BE With {.Codigo_Producto = "P001", .Cantidad = "2", .Cantidad_Atendida = 2D}
        Dim db As New SqlDatabase(General.Conexion())
        Dim idreposicion As Integer
        Using cn As DbConnection = db.CreateConnection()
            cn.Open()
            ' The caller's transaction, committed by the test.
            Dim tran As DbTransaction = cn.BeginTransaction()
            idreposicion = Reposiciones_DAO.Nuevo_Cabeceratrx(cabecera, tran, detalle)
            tran.Commit()
        End Using

        Assert.True(idreposicion > 0)
        ' Found with requirement and sequence NULL.
        Assert.Equal(glosa, CStr(SqlServerStandIn.Ejecutar("SELECT glosa FROM reposiciones_cabecera WHERE idreposicion=@r AND idrequerimiento IS NULL AND secuencia IS NULL", "@r", idreposicion)))
        ' One line.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM reposiciones_detalle WHERE idreposicion=@r", "@r", idreposicion)))
    End Sub

    ' Job 20: an edited transformation keeps the date form the search compares and is linked to its new audit record (Transformaciones_DAO).
    <Fact>
    Public Sub Transformaciones_DAO_actualizar_guarda_la_fecha_buscable_y_la_auditoria()
        ' A random day years ahead, so no other transformation shares it.
        Dim fecha As Date = New Date(2034, 1, 1).AddDays(azar.Next(0, 3000))
        Dim documento As New TransformacionesBE With {.Fecha_emision = fecha, .Obs = "TRANSFORMACION", .Idalmacen = 1, .Tipo_cambio = 3.7D,
            .Detalles = New List(Of TransformacionesBE.DetalleBE) From {
                New TransformacionesBE.DetalleBE With {.Codigo_producto = "P001", .Entrada_salida = "S", .Secuencia = 1, .Cantidad = 2D, .Costo_unitario = 5D, .Fecha_entrada = fecha, .Flag_servicio = "N"}}}
        Dim dao As New Transformaciones_DAO()
        ' nuevo returns the id.
        documento.Idtransformacion = dao.nuevo(documento)
        ' The edit moves it a day later at 10:30.
        Dim editado As Date = fecha.AddDays(1).AddHours(10).AddMinutes(30)
        documento.Fecha_emision = editado
        ' No audit id, so the update must create one.
        documento.Idauditoria = 0

        ' Saved.
        Assert.True(dao.actualizar(documento))

        ' The search by date alone finds the edited day's document.
        Dim lista As DataTable = dao.traerTransformaciones(editado.Date, editado.Date)
        Assert.Contains(documento.Idtransformacion, lista.Rows.Cast(Of DataRow)().Select(Function(f) CInt(f("idtransformacion"))))
        ' The entity's new audit id matches the stored one.
        Assert.Equal(documento.Idauditoria, CInt(SqlServerStandIn.Ejecutar("SELECT idauditoria FROM transformaciones_kardex WHERE idtransformacion=@t", "@t", documento.Idtransformacion)))
    End Sub

    ' Job 20: editing a separation so that no line keeps a quantity saves the header and leaves no lines (SeparacionStock_DAO).
    <Fact>
    Public Sub SeparacionStock_DAO_Actualizar_sin_cantidades_graba_la_edicion()
        Dim glosa As String = "SEP " & azar.Next(100000, 999999)
        ' A separation header.
        Dim separacion As New SeparacionStock_BE With {.IDSEPARACION_TIPO = 1, .GLOSA = glosa, .IDORDEN = 1, .NUMERO_ORDEN = "1", .CODIGO_ESTADO = "01", .FECHA_EMISION = Today}
        Dim lineas As New DataTable
        lineas.Columns.Add("CODIGO_PRODUCTO", GetType(String))
        lineas.Columns.Add("PRODUCTO", GetType(String))
        lineas.Columns.Add("CANTIDAD", GetType(Decimal))
        lineas.Columns.Add("IDORDEN", GetType(Integer))
        ' One line of 3.
        lineas.Rows.Add("P001", "PRODUCTO 1", 3D, 1)
        Assert.True(SeparacionStock_DAO.Nuevo(separacion, lineas))
        ' The id is found by the unique glosa.
        separacion.IDSEPARACION = CInt(SqlServerStandIn.Ejecutar("SELECT idseparacion FROM separacion_cabecera WHERE glosa=@g", "@g", glosa))
        separacion.GLOSA = glosa & " EDITADA"
        ' The line's quantity becomes 0.
        lineas.Rows(0)("CANTIDAD") = 0D

        ' Saved.
        Assert.True(SeparacionStock_DAO.Actualizar(separacion, lineas))

        ' The glosa is updated.
        Assert.Equal(glosa & " EDITADA", CStr(SqlServerStandIn.Ejecutar("SELECT glosa FROM separacion_cabecera WHERE idseparacion=@s", "@s", separacion.IDSEPARACION)))
        ' No lines remain.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM separacion_detalle WHERE idseparacion=@s", "@s", separacion.IDSEPARACION)))
    End Sub

    ' Job 21: a reservation line with two partial returns counts its reserved quantity once in the
    ' available stock (Separaciones_DAO.traerDetalleSeparacionesPorID, .analisisSeparaciones).
    <Fact>
    Public Sub Separaciones_DAO_disponible_con_dos_devoluciones_cuenta_la_separacion_una_vez()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim codigo As String = "SD" & azar.Next(100000, 999999)
        SqlServerStandIn.Ejecutar("INSERT INTO productos (codigo_producto,producto,codigo_estado) VALUES (@c,'POLO','01')", "@c", codigo)
        ' Stock 100 in warehouse 7.
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes_saldos (codigo_producto,idalmacen,idempresa,stock_fecha) VALUES (@c,7,@e,100)", "@c", codigo, "@e", idempresa)
        Dim dao As New Separaciones_DAO
        ' A reservation of 10.
        Dim id As Integer = dao.nuevo(New Separaciones_BE With {.FECHA = Today, .IDALMACEN = 7, .GLOSA = "SEPARACION", .Responsable = "PRUEBAS",
            .Detalles = New List(Of Separaciones_BE.DetallesBE) From {New Separaciones_BE.DetallesBE With {.Codigo_producto = codigo, .Cantidad = 10D}}})
        For Each vez In {1, 2}
            ' Two returns of 2 each.
            dao.devolucion(New Kardex_BE With {.Detalles = New List(Of Kardex_BE.DetalleBE) From {New Kardex_BE.DetalleBE With {.Idseparacion = id, .Codigo_Producto = codigo, .Cantidad = 2D}}})
        Next

        ' 100 in stock less the 10 reserved, of which 4 came back.
        Assert.Equal(94D, CDec(dao.traerDetalleSeparacionesPorID(id).Rows(0)("disponible")))
        ' The analysis gives the same 94.
        Assert.Equal(94D, CDec(dao.analisisSeparaciones().Select("idseparacion=" & id)(0)("disponible")))
    End Sub

    ' Job 21: a reservation dispatched by two movements, one of them annulled, counts only the
    ' live movement's quantity as attended (Separaciones_DAO.analisisSeparaciones).
    <Fact>
    Public Sub Separaciones_DAO_analisisSeparaciones_no_cuenta_el_despacho_anulado()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim codigo As String = "SA" & azar.Next(100000, 999999)
        SqlServerStandIn.Ejecutar("INSERT INTO productos (codigo_producto,producto,codigo_estado) VALUES (@c,'POLO','01')", "@c", codigo)
        Dim dao As New Separaciones_DAO
        Dim id As Integer = dao.nuevo(New Separaciones_BE With {.FECHA = Today, .IDALMACEN = 7, .GLOSA = "SEPARACION", .Responsable = "PRUEBAS",
            .Detalles = New List(Of Separaciones_BE.DetallesBE) From {New Separaciones_BE.DetallesBE With {.Codigo_producto = codigo, .Cantidad = 10D}}})
        ' Dispatches of 3, live ('01'), and 4, annulled ('05').
        For Each despacho In {New With {.Estado = "01", .Cantidad = 3D}, New With {.Estado = "05", .Cantidad = 4D}}
            ' A kardex header of document 005 in the dispatch's state. SCOPE_IDENTITY returns its
            ' id.
            Dim idkardex As Integer = CInt(SqlServerStandIn.Ejecutar("INSERT INTO cabecera_kardex (idempresa,idalmacen,codigo_documento,numero_serie,numero_documento,codigo_estado) " &
                "VALUES (@e,7,'005',1,1,@s); SELECT CAST(SCOPE_IDENTITY() AS int)", "@e", idempresa, "@s", despacho.Estado))
            SqlServerStandIn.Ejecutar("INSERT INTO detalle_kardex (idkardex,secuencia,codigo_producto,cantidad) VALUES (@k,1,@c,@q)", "@k", idkardex, "@c", codigo, "@q", despacho.Cantidad)
            ' The dispatch is tied to the reservation.
            SqlServerStandIn.Ejecutar("INSERT INTO separaciones_despacho (idkardex,idseparacion,codigo_producto,cantidad_despacho) VALUES (@k,@s,@c,@q)", "@k", idkardex, "@s", id, "@c", codigo, "@q", despacho.Cantidad)
        Next

        ' Attended is 3 only.
        Assert.Equal(3D, CDec(dao.analisisSeparaciones().Select("idseparacion=" & id)(0)("cantidad_atendida")))
    End Sub

    ' Job 21: a new product without bottle or box code keeps both codes NULL (ProductoNuevo_DAO.Nuevo).
    <Fact>
    Public Sub ProductoNuevo_DAO_Nuevo_sin_botella_ni_caja_las_deja_en_NULL()
        NuevaEmpresa()
        Dim codigo As String = "PN" & azar.Next(100000, 999999)

        ' Empty codes.
        Assert.True(ProductoNuevo_DAO.Nuevo(New Producto_BE With {.Codigo_Producto = codigo, .Producto = "POLO", .Codigo_Estado = "01", .Codigo_botella = "", .Codigo_caja = ""}))

        ' Stored as NULL.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM productos WHERE codigo_producto=@c AND codigo_botella IS NULL AND codigo_caja IS NULL", "@c", codigo)))
    End Sub

    ' Job 21: a new product and its update keep every purchase code of the list, not only the last
    ' one (ProductoNuevo_DAO.Nuevo, .Actualiza).
    <Fact>
    Public Sub ProductoNuevo_DAO_Nuevo_y_Actualiza_graban_todos_los_codigos_de_compra()
        NuevaEmpresa()
        Dim codigo As String = "PC" & azar.Next(100000, 999999)
        ' Builds two purchase codes.
        Dim compras = Function(a As String, b As String) New List(Of Producto_BE.CompraBE) From {New Producto_BE.CompraBE With {.Codigo_Compra = a}, New Producto_BE.CompraBE With {.Codigo_Compra = b}}
        Dim producto As New Producto_BE With {.Codigo_Producto = codigo, .Producto = "POLO", .Codigo_Estado = "01", .Compras = compras("C1", "C2")}
        ' Counts the two codes of the product.
        Dim grabadas = Function(a As String, b As String) CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM productos_compras WHERE codigo_producto=@c AND codigo_compra IN (@a,@b)", "@c", codigo, "@a", a, "@b", b))

        Assert.True(ProductoNuevo_DAO.Nuevo(producto))
        ' Both written.
        Assert.Equal(2, grabadas("C1", "C2"))
        ' The update replaces them with two others.
        producto.Compras = compras("C3", "C4")
        Assert.True(ProductoNuevo_DAO.Actualiza(producto))
        ' Both new ones are written.
        Assert.Equal(2, grabadas("C3", "C4"))
    End Sub

    ' Job 21: the cost-centre groups listed are the configured company's shop groups (Compra_Orden_DAO.ListarGrupo).
    <Fact>
    Public Sub Compra_Orden_DAO_ListarGrupo_lista_los_grupos_de_la_empresa()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim idcc As Integer = azar.Next(100000, 999999)
        ' A cost centre of the company and year.
        SqlServerStandIn.Ejecutar("INSERT INTO centrocosto_empresa_anio (idcentrocosto,idempresa,anio) VALUES (@c,@e,@a)", "@c", idcc, "@e", idempresa, "@a", Today.Year)
        ' Marked as a shop group, G1.
        SqlServerStandIn.Ejecutar("INSERT INTO centrocosto (idcc,centro_costo,descripcion,flag_grupo_tienda) VALUES (@c,'G1','TIENDAS','S')", "@c", idcc)

        Dim grupos As DataTable = Compra_Orden_DAO.ListarGrupo()

        ' Exactly G1.
        Assert.Equal({"G1"}, grupos.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("CENTRO_COSTO"))).ToArray())
    End Sub

    ' Job 21: the transfer headers and lines of an approved order are written in the caller's
    ' transaction, so rolling it back leaves none of them (Pedidos_DAO.AgregarTransferencia).
    <Fact>
    Public Sub Pedidos_DAO_AgregarTransferencia_escribe_en_la_transaccion_recibida()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim idpedido As Integer = azar.Next(100000, 999999)
        Dim lineas As New DataTable
        ' One line of category 1, product P001, 2 units.
        lineas.Columns.Add("idcategoria", GetType(Integer))
        lineas.Columns.Add("codigo_producto", GetType(String))
        lineas.Columns.Add("cantidad", GetType(Decimal))
        lineas.Rows.Add(1, "P001", 2D)
        Using cn As DbConnection = New SqlDatabase(General.Conexion()).CreateConnection()
            cn.Open()
            ' The caller's transaction.
            Dim trans As DbTransaction = cn.BeginTransaction()
            ' Writes in it.
            Pedidos_DAO.AgregarTransferencia(New Pedidos_BE With {.IDPEDIDO = idpedido, .IDEMPRESA = idempresa, .IDLOCAL = 5, .IDINTERFACE_PEDIDO = 1}, lineas, trans, 1)
            ' Rolled back.
            trans.Rollback()
        End Using

        ' Nothing remains for the order.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM reposiciones_cabecera WHERE idpedido=@p", "@p", idpedido)))
    End Sub

    ' Job 21: a product update keeps every purchase code of its list, not only the last one (Producto_DAO.ActualizaAnular).
    <Fact>
    Public Sub Producto_DAO_Actualiza_graba_todos_los_codigos_de_compra()
        NuevaEmpresa()
        Dim codigo As String = "PA" & azar.Next(100000, 999999)
        ' An existing product.
        SqlServerStandIn.Ejecutar("INSERT INTO productos (codigo_producto,producto,codigo_estado) VALUES (@c,'POLO','01')", "@c", codigo)
        ' The update gives two purchase codes.
        Dim producto As New Producto_BE With {.Codigo_Producto = codigo, .Producto = "POLO PIMA", .Codigo_Estado = "01", .Flag_Padre = "N",
            .Compras = New List(Of Producto_BE.CompraBE) From {New Producto_BE.CompraBE With {.Codigo_Compra = "C1-" & codigo},
                                                               New Producto_BE.CompraBE With {.Codigo_Compra = "C2-" & codigo}}}

        Assert.True(Producto_DAO.Actualiza(producto))

        ' Both are kept.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM productos_compras WHERE codigo_producto=@c AND codigo_compra IN (@a,@b)", "@c", codigo, "@a", "C1-" & codigo, "@b", "C2-" & codigo)))
    End Sub

    ' Job 21: parents and their children saved without bottle or box code, with an empty or missing
    ' feature list, are all written and keep those codes NULL (Producto_DAO.Nuevo, .NuevaTela, .NuevoProductoTerminado).
    <Fact>
    Public Sub Producto_DAO_altas_con_hijos_sin_botella_ni_caracteristicas_graban_todo()
        NuevaEmpresa()
        Dim padre As String = "PT" & azar.Next(100000, 999999)
        Dim tela As String = "TE" & azar.Next(100000, 999999)
        ' A finished product with an empty feature list and one child.
        Dim terminado As New Producto_BE With {.Codigo_Producto = padre, .Producto = "CASACA", .Codigo_Estado = "01", .Flag_Padre = "S",
            .Caracteristicas = New List(Of Producto_BE.CaracteristicasBE),
            .Hijos = New List(Of Producto_BE.HijosBE) From {New Producto_BE.HijosBE With {.Codigo_hijo = padre & "1", .Descripcion = "CASACA ROJA M", .Iditem_color = 5, .Iditem_talla = 6}}}
        ' A fabric with no feature list and one child.
        Dim telaBE As New Producto_BE With {.Codigo_Producto = tela, .Producto = "JERSEY", .Codigo_Estado = "01", .Flag_Padre = "S",
            .Hijos = New List(Of Producto_BE.HijosBE) From {New Producto_BE.HijosBE With {.Codigo_hijo = tela & "1", .Descripcion = "JERSEY AZUL", .Iditem_color = 7}}}

        ' Saved.
        Assert.True(Producto_DAO.nuevoProductoTerminado(terminado))
        Assert.True(Producto_DAO.nuevaTela(telaBE))

        For Each c As String In {padre, padre & "1", tela, tela & "1"}
            ' Parents and children are written with NULL codes.
            Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM productos WHERE codigo_producto=@c AND codigo_botella IS NULL AND codigo_caja IS NULL", "@c", c)))
        Next
    End Sub

    ' Job 31: a sede whose locations are listed back unchanged but one is renamed is saved (Sede_DAO).
    <Fact>
    Public Sub Sede_DAO_Actualiza_con_ubicaciones_sin_cambios_graba_la_modificada()
        Dim sede As String = CStr(azar.Next(100000, 999999))
        ' A sede with two locations.
        SqlServerStandIn.Ejecutar("INSERT INTO m_sedes (codigo_sede,sede,codigo_estado) VALUES (@s,'NORTE','01')", "@s", sede)
        SqlServerStandIn.Ejecutar("INSERT INTO m_sede_ubicacion (codigo_sede,codigo_ubicacion,ubicacion,abreviado,codigo_estado) VALUES (@s,1,'ALMACEN','ALM','01')", "@s", sede)
        SqlServerStandIn.Ejecutar("INSERT INTO m_sede_ubicacion (codigo_sede,codigo_ubicacion,ubicacion,abreviado,codigo_estado) VALUES (@s,2,'TIENDA','TDA','01')", "@s", sede)
        ' Read back.
        Dim ubicaciones As DataTable = Sede_DAO.Listar_Todos_Detalles(CInt(sede))
        ' Only location 2 is renamed.
        ubicaciones.Select("codigo_ubicacion=2")(0)("ubicacion") = "TIENDA 2"

        Assert.True(Sede_DAO.Actualiza(New Sede_BE With {.Codigo_Sede = sede, .Sede = "NORTE", .Codigo_Estado = "01"}, ubicaciones))

        ' Stored.
        Assert.Equal("TIENDA 2", SqlServerStandIn.Ejecutar("SELECT ubicacion FROM m_sede_ubicacion WHERE codigo_sede=@s AND codigo_ubicacion=2", "@s", sede))
    End Sub

    ' Job 21: a recipe lists each component with its own name, and the product listing with
    ' characteristics runs and shows a null parent flag as "N" (Producto_DAO.TraerDatosRelacionados, .ListarTodos).
    <Fact>
    Public Sub Producto_DAO_receta_y_listado_con_caracteristicas_muestran_cada_producto()
        NuevaEmpresa()
        Dim codigo As String = "PR" & azar.Next(100000, 999999)
        SqlServerStandIn.Ejecutar("INSERT INTO productos (codigo_producto,producto,codigo_estado) VALUES (@c,'PAN','01')", "@c", codigo)
        SqlServerStandIn.Ejecutar("INSERT INTO productos (codigo_producto,producto,codigo_estado,flag_padre) VALUES (@c,'HARINA','01','N')", "@c", codigo & "H")
        ' The recipe uses the component.
        SqlServerStandIn.Ejecutar("INSERT INTO productos_receta_produccion (idproducto,codigo_producto,cantidad) VALUES (@c,@h,2)", "@c", codigo, "@h", codigo & "H")

        ' The component has its own name.
        Assert.Equal("HARINA", Producto_DAO.traerReceta(codigo).Rows(0)("producto"))
        ' The listing with characteristics.
        Dim listado As DataTable = Producto_DAO.Listar_Todos(codigo, Definiciones.eTipoBusqueda.Codigo_Producto, "", "", "", False, "", True)
        ' A null parent flag shows "N".
        Assert.Equal("N", CStr(listado.Select("codigo_producto='" & codigo & "'")(0)("flag_padre")))
    End Sub

    ' Job 29: an order without products is saved, read back with its own costs and listed with its own phase days (Produccion_DAO).
    <Fact>
    Public Sub ProduccionDAO_graba_la_orden_sin_productos_y_la_lee_con_sus_costos()
        Dim dao As New Produccion_DAO
        ' A random start day far in the future, so this order is alone in its range.
        Dim inicio As Date = New Date(2500, 1, 1).AddDays(azar.Next(0, 30000))
        ' An order with no products and its costs.
        Dim orden As New Produccion_BE With {.TIPO_AUXILIAR = "01", .CODIGO_AUXILIAR = "A" & azar.Next(100000, 999999), .FECHA_INICIO = inicio,
            .FECHA_CIERRE = inicio.AddDays(30), .PRODUCCION = "80", .CODIGO_ESTADO = "06", .IdFase = 1, .Fecha_Inicio_Fase = "#12:00:00 AM#",
            .FECHA_TERMINO_PROYECTADO = "#12:00:00 AM#", .FECHA_CIERRE_USER = "#12:00:00 AM#", .FECHA_EXTORNO = "20310331", .TIPO_CAMBIO = 3.8D,
            .GASTOS_MENSUALES_MN = 100D, .GASTOS_MENSUALES_ME = 26D, .COSTO_DIRECTO_ME = 5D, .COSTO_INDIRECTO_ME = 6D,
            .COSTO_DIRECTO_MN = 19D, .COSTO_INDIRECTO_MN = 23D, .DETALLES = New List(Of Produccion_BE.DetalleBE)}

        ' Returns the id.
        Dim idot As Integer = dao.nuevo(orden)

        Assert.True(idot > 0)
        Dim leida As Produccion_BE = dao.traerPorID(idot)
        ' Each cost is read back.
        Assert.Equal(100D, leida.GASTOS_MENSUALES_MN)
        Assert.Equal(26D, leida.GASTOS_MENSUALES_ME)
        Assert.Equal(5D, leida.COSTO_DIRECTO_ME)
        Assert.Equal(6D, leida.COSTO_INDIRECTO_ME)
        Assert.Equal(19D, leida.COSTO_DIRECTO_MN)
        Assert.Equal(23D, leida.COSTO_INDIRECTO_MN)
        For Each dias As Integer In {10, 3}
            ' Phase movements 10 and 3 days ago.
            SqlServerStandIn.Ejecutar("INSERT INTO produccion_fases_movimiento (idot,idfase,fecha,Idfase_Anterior) VALUES (@i,1,@f,0)", "@i", idot, "@f", Today.AddDays(-dias))
        Next
        Dim fila As DataRow = dao.traerTodos(inicio, inicio).Select("IDOT = " & idot)(0)
        ' Days in the phase: 3, from the latest movement. Only the size is compared.
        Assert.Equal(3, Math.Abs(CInt(fila("DIAS_FASE"))))
    End Sub

    ' Job 29: the consumption of an order with two services stores both cost rows with their own prices (Produccion_DAO).
    <Fact>
    Public Sub ProduccionDAO_actualizarConsumo_graba_cada_servicio()
        Dim idot As Integer = azar.Next(1000000, 9000000)
        ' Two services: 10 at 4.5 and 20 at 2.
        Dim orden As New Produccion_BE With {.IDOT = idot, .CODIGO_PRODUCCION = "7", .CODIGO_EMPRESA = "01", .Servicios = New List(Of Produccion_BE.DetalleOS) From {
            New Produccion_BE.DetalleOS With {.fecha = New Date(2031, 5, 2), .precio_unitario = 4.5D, .cantidad = 10D, .tipo_Cambio = 3.8D, .idorden = "11", .codigo_producto = "CORTE"},
            New Produccion_BE.DetalleOS With {.fecha = New Date(2031, 5, 3), .precio_unitario = 2D, .cantidad = 20D, .tipo_Cambio = 3.8D, .idorden = "12", .codigo_producto = "COSTURA"}}}

        Assert.True(New Produccion_DAO().actualizarConsumo(orden))

        ' Two cost rows.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM produccion_costos WHERE idot=@i", "@i", idot)))
        ' The first keeps 4.5.
        Assert.Equal(4.5D, CDec(SqlServerStandIn.Ejecutar("SELECT precio_unitario FROM produccion_costos WHERE idot=@i AND codigo_producto='CORTE'", "@i", idot)))
    End Sub

    ' Job 31: the latest dollar rate of the year is returned even when another currency has a later rate (Tipo_Cambio_DAO).
    <Fact>
    Public Sub TipoCambioDAO_Listar_Ultimo_TC_da_el_ultimo_tipo_del_dolar()
        Dim anio As Integer = azar.Next(2200, 2499)
        ' The dollar, '02', with sale 3.75.
        SqlServerStandIn.Ejecutar("INSERT INTO tipo_cambio (codigo_moneda,fecha,codigo_moneda_cambio,tc_compra,tc_venta,tipo_cambio_comercial) VALUES ('02',@f,'01',3.5,3.75,3.7)", "@f", New Date(anio, 6, 1))
        ' Another currency on a later day.
        SqlServerStandIn.Ejecutar("INSERT INTO tipo_cambio (codigo_moneda,fecha,codigo_moneda_cambio,tc_compra,tc_venta,tipo_cambio_comercial) VALUES ('03',@f,'01',4.1,4.2,4.15)", "@f", New Date(anio, 6, 2))

        Dim ultimo As DataTable = Tipo_Cambio_DAO.Listar_Ultimo_TC(anio)

        ' The dollar.
        Assert.Equal("02", CStr(ultimo.Rows(0)("codigo_moneda")))
        ' At 3.75.
        Assert.Equal(3.75D, CDec(ultimo.Rows(0)("tc_venta")))
    End Sub

    ' Job 16: a clone gets the list and the empty text of the entity it copies (Util).
    <Fact>
    Public Sub Util_clonaEntidad_copia_listas_y_textos_vacios()
        ' An empty text, a number-like text and a list.
        Dim orden As New Produccion_BE With {.GLOSA = "", .PRODUCCION = "80", .DETALLES = New List(Of Produccion_BE.DetalleBE) From {New Produccion_BE.DetalleBE With {.CODIGO_PRODUCTO = "POLO-S"}}}

        ' Cloned into a new entity.
        Dim copia As Produccion_BE = Util.clonaEntidad(orden, New Produccion_BE)

        Assert.Equal("80", copia.PRODUCCION)
        ' The empty text is copied.
        Assert.Equal("", copia.GLOSA)
        ' The list is the same object, not a copy.
        Assert.Same(orden.DETALLES, copia.DETALLES)
    End Sub

    ''' <summary>A payable document of one line whose texts carry an apostrophe.</summary>
    Private Function ProvisionConApostrofo(ByVal documento As String) As Provision_BE
        ' A payable document of one line whose glosa, approval note and line text carry
        ' apostrophes.
        Return New Provision_BE With {.Tipo_Persona = 1, .IdPersona = 1, .Codigo_Documento = "01", .Documento = documento, .Fecha = Today,
            .Glosa = "COMPRA A D'ONOFRIO", .Obs_Aprobado = "VISTO D'ARCY", .Tipo_Cambio = 3D, .Tiene_Detraccion = "N", .Calculo_Manual = "N",
            .Codigo_Moneda = "01", .Moneda = "S", .Flag_Fondo_Garantia = "N", .Aplicar_Retencion = "N", .Flag_NoIGV = "N", .Anio_Contable = 2031, .Mes_Contable = 5,
            .Detalles = New List(Of Provision_BE.DetalleBE) From {
                New Provision_BE.DetalleBE With {.Secuencia = 1, .DH = "D", .Glosa = "CAFE D'ORO " & documento, .Cantidad = 1D, .Tipo_Calculo = "N",
                                                 .Transferencia = "N", .Adelanto = "N", .Analitico_Contable = "", .Tipo_Persona = "1", .IdPersona = 1}}}
    End Function

    ' Job 27: a payable document whose description, observation and line text carry an apostrophe is saved as typed (Provision_DAO.Nuevo).
    <Fact>
    Public Sub Provision_DAO_Nuevo_graba_textos_con_apostrofo()
        NuevaEmpresa()
        Dim documento As String = "F1-" & azar.Next(100000, 999999)

        Using cnx As Common.DbConnection = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion).CreateConnection()
            cnx.Open()
            ' The caller's transaction, committed by the test.
            Dim tr As Common.DbTransaction = cnx.BeginTransaction()
            ' Saved.
            Assert.True(Provision_DAO.Nuevo(New List(Of Provision_BE) From {ProvisionConApostrofo(documento)}, 0, 0, False, tr))
            tr.Commit()
        End Using

        ' The apostrophe is doubled in the SQL literal.
        Assert.Equal("VISTO D'ARCY", CStr(SqlServerStandIn.Ejecutar("SELECT obs_aprobado FROM cabecera_provision WHERE documento=@d AND glosa='COMPRA A D''ONOFRIO'", "@d", documento)))
        ' The line is found by its text.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_provision WHERE glosa=@g", "@g", "CAFE D'ORO " & documento)))
    End Sub

    ' Job 27: editing a payable document keeps a description and a line text that carry an apostrophe (Provision_DAO.Actualiza).
    <Fact>
    Public Sub Provision_DAO_Actualiza_graba_textos_con_apostrofo()
        NuevaEmpresa()
        Dim idprovision As Integer = azar.Next(500000, 900000)
        ' An existing header.
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_provision (idprovision,glosa) VALUES (@p,'ANTES')", "@p", idprovision)
        Dim provision As Provision_BE = ProvisionConApostrofo("F2-1")
        ' The entity names it.
        provision.IdProvision = idprovision

        ' Updated.
        Assert.True(Provision_DAO.Actualiza(provision, Nothing))
        ' The text is kept as typed.
        Assert.Equal("COMPRA A D'ONOFRIO", CStr(SqlServerStandIn.Ejecutar("SELECT glosa FROM cabecera_provision WHERE idprovision=@p", "@p", idprovision)))
        ' So is the line's.
        Assert.Equal("CAFE D'ORO F2-1", CStr(SqlServerStandIn.Ejecutar("SELECT glosa FROM detalle_provision WHERE idprovision=@p", "@p", idprovision)))
    End Sub

    ' Job 27: an annulled document without a voucher moves to another period (Provision_DAO.CambioPeriodoPrograma).
    <Fact>
    Public Sub Provision_DAO_Cambio_Periodo_sin_voucher_de_un_anulado_cambia_el_periodo()
        NuevaEmpresa()
        Dim idprovision As Integer = azar.Next(500000, 900000)
        ' An annulled header in month 5.
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_provision (idprovision,anio_contable,mes_contable,codigo_estado) VALUES (@p,2031,5,'05')", "@p", idprovision)

        ' Moved to month 6 with no voucher.
        Assert.True(Provision_DAO.Cambio_Periodo(idprovision, 0, "F3-1", 0, 0, Nothing, 2031, 6, "CAMBIO", "05"))
        ' Now month 6.
        Assert.Equal(6, CInt(SqlServerStandIn.Ejecutar("SELECT mes_contable FROM cabecera_provision WHERE idprovision=@p", "@p", idprovision)))
    End Sub

    ' Job 25: the replenishment parameter lists filtered by a condition return the rows that match (ReposicionesParametros_DAO).
    <Fact>
    Public Sub ReposicionesParametros_DAO_Listar_con_filtro_devuelve_las_filas_que_cumplen()
        Dim marca As Integer = azar.Next(100000, 900000)
        SqlServerStandIn.Ejecutar("INSERT INTO reposicion_parametro_marca (codigo_marca) VALUES (@m)", "@m", marca)
        ' Category shares of 10, 20, 30, 40 and 0.
        SqlServerStandIn.Ejecutar("INSERT INTO REPOSICION_PARAMETRO_CATEGORIA (idcategoria,codigo_marca,porc_s0,porc_s1,porc_s2,porc_s3,porc_s4) VALUES (7,@m,10,20,30,40,0)", "@m", marca)
        ' A line of 50 and 50.
        SqlServerStandIn.Ejecutar("INSERT INTO REPOSICION_PARAMETRO_LINEA (idlinea,idcategoria,codigo_marca,porc_s0,porc_s1,porc_s2,porc_s3,porc_s4) VALUES (3,7,@m,50,50,0,0,0)", "@m", marca)
        ' An automatic parameter.
        SqlServerStandIn.Ejecutar("INSERT INTO reposiciones_parametros_auto (idparametro_auto,codigo_producto,idlocal,metodo) VALUES (@m,'P1',1,'CURVA')", "@m", marca)

        ' The filter strings are SQL conditions.
        Assert.Equal(1, ReposicionesParametros_DAO.Listar_Parametro_Marcas("codigo_marca=" & marca).Rows.Count)
        ' Total 10 + 20 + 30 + 40 + 0 = 100.
        Assert.Equal(100D, CDec(ReposicionesParametros_DAO.Listar_Parametro_Categorias("codigo_marca=" & marca).Rows(0)("total")))
        ' The line's id.
        Assert.Equal(3, CInt(ReposicionesParametros_DAO.Listar_Parametro_Lineas("codigo_marca=" & marca).Rows(0)("idlinea")))
        ' The method.
        Assert.Equal("CURVA", ReposicionesParametros_DAO.Listar_Todos_Auto("a.idparametro_auto=" & marca).Rows(0)("metodo"))
    End Sub

    ' Job 18: two manual-discount authorizations saved together are both kept (Venta_DAO).
    <Fact>
    Public Sub Venta_DAO_Grabar_Autorizacion_Descuento_Manual_graba_todas_las_filas()
        Dim idpersona As Integer = azar.Next(100000, 900000)
        Dim autorizaciones As New DataTable
        ' Integer columns and a comment.
        For Each columna As String In {"IDSUCURSAL", "IDVENDEDOR", "IDPERSONA", "IDTRANSACCION"}
            autorizaciones.Columns.Add(columna, GetType(Integer))
        Next
        autorizaciones.Columns.Add("COMENTARIO", GetType(String))
        ' Two authorizations for the same person.
        autorizaciones.Rows.Add(1, 0, idpersona, 0, "PRIMERA")
        autorizaciones.Rows.Add(1, 0, idpersona, 0, "SEGUNDA")

        Assert.True(Venta_DAO.Grabar_Autorizacion_Descuento_Manual(autorizaciones))
        ' Both are kept.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM descuentos_manuales_historial WHERE idpersona=@p", "@p", idpersona)))
    End Sub

    ' Job 18: a sale with a discount on its header and two lines gets one discount row (Venta_DAO).
    <Fact>
    Public Sub Venta_DAO_AnalisisDistribucion_agrega_un_descuento_por_documento()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim producto As String = "AD" & azar.Next(100000, 999999)
        Dim fecha As New Date(2031, 5, 20)
        ' Document D30 is inserted only if missing.
        SqlServerStandIn.Ejecutar("INSERT INTO documentos (codigo_documento,documento,abreviado,flag_venta,flag_notacredito,codigo_estado) SELECT 'D30','BOLETA','BV','S','N','01' WHERE NOT EXISTS (SELECT 1 FROM documentos WHERE codigo_documento='D30')")
        SqlServerStandIn.Ejecutar("INSERT INTO productos (codigo_producto,producto) VALUES (@c,'POLO')", "@c", producto)
        ' A header with a 10 discount. SCOPE_IDENTITY returns the new id.
        Dim idtransaccion As Integer = CInt(SqlServerStandIn.Ejecutar(
            "INSERT INTO cabecera_documento (idempresa,idsucursal,codigo_documento,numero_serie,numero_documento,fecha_documento,codigo_estado,importe_descuento,porc_impuesto,flag_pos,flag_precio_imponible) " &
            "VALUES (@e,1,'D30',1,15,@f,'01',10,18,'N','S'); SELECT CAST(SCOPE_IDENTITY() AS int)", "@e", idempresa, "@f", fecha))
        For secuencia As Integer = 1 To 2
            ' Two lines, each 50 before tax and 59 after.
            SqlServerStandIn.Ejecutar("INSERT INTO detalle_documento (idtransaccion,secuencia,codigo_producto,cantidad,precio_unitario,porc_descuento,importe_subtotal,importe_total,flag_inafecto) " &
                                      "VALUES (@t,@s,@c,1,59,0,50,59,'N')", "@t", idtransaccion, "@s", secuencia, "@c", producto)
        Next

        ' The day's analysis.
        Dim analisis As DataTable = Venta_DAO.AnalisisDistribucion(fecha, fecha, "")

        ' Two product rows.
        Assert.Equal(2, analisis.Select("codigo_producto='" & producto & "'").Length)
        ' One discount row.
        Assert.Single(analisis.Select("codigo_producto='DESCUENTO'"))
        ' Of −10. One row per line would give two.
        Assert.Equal(-10D, CDec(analisis.Select("codigo_producto='DESCUENTO'")(0)("importe_total")))
    End Sub

    ' Job 22: a list's details are replaced by a product and a season whose codes carry an apostrophe
    ' (Lista_Precio_DAO.ReemplazaDetalles).
    <Fact>
    Public Sub Lista_Precio_DAO_Actualiza_reemplaza_detalles_con_apostrofo()
        Dim empresa As String = CStr(NuevaEmpresa())
        ' A product whose code carries an apostrophe.
        Dim productos As DataTable = DetallesDeLista("D'ONOFRIO", 10D)
        Dim temporadas As New DataTable
        temporadas.Columns.Add("codigotemporada", GetType(String))
        ' A season whose code carries an apostrophe.
        temporadas.Rows.Add("O'25")

        ' List 5's details are replaced.
        Assert.True(Lista_Precio_DAO.Actualiza(5, productos, Nothing, Nothing, temporadas))

        ' The product is stored as typed.
        Assert.Equal("D'ONOFRIO", SqlServerStandIn.Ejecutar("SELECT codigo_producto FROM detalle_lista_precios WHERE codigo_empresa=@e AND codigo_lista=5", "@e", empresa))
        ' The season is stored as typed.
        Assert.Equal("O'25", SqlServerStandIn.Ejecutar("SELECT codigotemporada FROM lista_precios_descuentos_temporada WHERE codigo_empresa=@e AND codigo_lista=5", "@e", empresa))
    End Sub

    ''' <summary>Product rows of a price list as Lista_Precio_DAO.Actualiza (list code) reads them, one product.</summary>
    Private Shared Function DetallesDeLista(ByVal codigo As String, ByVal precio As Decimal) As DataTable
        Dim tabla As New DataTable
        ' Five text columns.
        For Each columna As String In {"codigo", "flag_precio_editable", "flag_descuento_editable", "flag_oferta_distribuidor", "flag_precio_oferta"}
            tabla.Columns.Add(columna, GetType(String))
        Next
        ' Eleven price columns.
        For Each columna As String In {"precio_unitario", "porc_descuento", "precio_oferta_distribuidor", "precio_unitario_me", "precio_unitario_mn",
                                       "precio_oferta_distribuidor_me", "precio_publico", "porc_descuento_publico", "precio_oferta", "precio_publico_me", "precio_oferta_me"}
            ' Their default is the price, so the five-value row fills them.
            tabla.Columns.Add(columna, GetType(Decimal)).DefaultValue = precio
        Next
        ' One product.
        tabla.Rows.Add(codigo, "N", "N", "N", "N")
        Return tabla
    End Function

    ' Job 22: a list's details replaced under a culture with a decimal comma keep the product's price
    ' and the line's discounts (Lista_Precio_DAO.ReemplazaDetalles).
    <Fact>
    Public Sub Lista_Precio_DAO_Actualiza_reemplaza_detalles_con_coma_decimal()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim lineas As New DataTable
        ' Category and line.
        For Each columna As String In {"codigo_categoria", "codigo_linea"}
            lineas.Columns.Add(columna, GetType(String))
        Next
        ' Two discounts.
        For Each columna As String In {"porc_descuento", "porc_descuento_publico"}
            lineas.Columns.Add(columna, GetType(Decimal))
        Next
        ' 12.5 and 2.5.
        lineas.Rows.Add("01", "001", 12.5D, 2.5D)
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            ' es-ES writes decimals with a comma.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
            ' List 6 with the lines.
            Assert.True(Lista_Precio_DAO.Actualiza(6, DetallesDeLista("P001", 12.5D), Nothing, lineas, Nothing))
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try

        ' The price is stored as 12.5.
        Assert.Equal(12.5D, CDec(SqlServerStandIn.Ejecutar("SELECT precio_unitario FROM detalle_lista_precios WHERE codigo_empresa=@e AND codigo_lista=6", "@e", empresa)))
        ' The discounts are stored as 12.5 and 2.5.
        Assert.Equal(12.5D, CDec(SqlServerStandIn.Ejecutar("SELECT porc_descuento FROM lista_precios_descuentos_linea WHERE codigo_empresa=@e AND codigo_lista=6", "@e", empresa)))
        Assert.Equal(2.5D, CDec(SqlServerStandIn.Ejecutar("SELECT porc_descuento_publico FROM lista_precios_descuentos_linea WHERE codigo_empresa=@e AND codigo_lista=6", "@e", empresa)))
    End Sub

    ' Job 23: a new client whose name, address, contact and legal representative carry an apostrophe is
    ' written with them (Persona_DAO.NuevaPersona).
    <Fact>
    Public Sub Persona_DAO_Nuevo_graba_nombres_y_direcciones_con_apostrofo()
        ' Surnames, addresses, a contact and a legal representative with apostrophes.
        Dim persona As New Persona_BE With {.Persona = "O'Brien Rojas Ana", .Abreviado = "ANA", .Apellido_Paterno = "O'Brien", .Apellido_Materno = "Rojas",
            .Nombres = "Ana", .Flag_PNatural = "S", .Tipo_Identidad = "01", .Numero_Identidad = CStr(azar.Next(10000000, 99999999)), .Direccion = "JR. O'HIGGINS 250",
            .Direccion_entrega = "Jr. O'Higgins 250", .Codigo_Estado = "01", .Flag_Multiple = "N", .Flag_Extranjero = "N", .Ubigeo = "", .Cumpleanio = "",
            .idzona = "0", .idarea = "0", .idmodulo = "0", .flag_mailing = "S",
            .Contactos = New List(Of Persona_BE.ContactoBE) From {New Persona_BE.ContactoBE With {.Secuencia = 1, .Contacto = "D'ANGELO"}},
            .Legales = New List(Of Persona_BE.LegalBE) From {New Persona_BE.LegalBE With {.Representante_Legal = "O'NEILL", .Direccion = "AV. O'HIGGINS 9"}}}

        ' Saved.
        Dim idpersona As Integer = Persona_DAO.Nuevo(persona, 1)

        Assert.True(idpersona > 0)
        ' The name is stored in upper case.
        Assert.Equal("O'BRIEN ROJAS ANA", Persona_DAO.Obtener(idpersona).Persona)
        ' So is the delivery address.
        Assert.Equal("JR. O'HIGGINS 250", Persona_DAO.Obtener(idpersona).Direccion_entrega)
        ' The contact is stored as typed.
        Assert.Equal("D'ANGELO", SqlServerStandIn.Ejecutar("SELECT contacto FROM m_personas_contacto WHERE idpersona=@p", "@p", idpersona))
        ' The legal address is stored as typed.
        Assert.Equal("AV. O'HIGGINS 9", SqlServerStandIn.Ejecutar("SELECT direccion FROM m_personas_legal WHERE idpersona=@p", "@p", idpersona))
    End Sub

    ' A new natural-person client with no contacts, not yet saved.
    Private Function ClienteSinGuardar() As Persona_BE
        ' A client with a random identity number and no contacts, not saved.
        Return New Persona_BE With {.Persona = "Paz Rojas Eva", .Abreviado = "EVA", .Apellido_Paterno = "Paz", .Apellido_Materno = "Rojas",
            .Nombres = "Eva", .Flag_PNatural = "S", .Tipo_Identidad = "01", .Numero_Identidad = CStr(azar.Next(10000000, 99999999)), .Direccion = "JR. LUNA 7",
            .Direccion_entrega = "Jr. Luna 7", .Codigo_Estado = "01", .Flag_Multiple = "N", .Flag_Extranjero = "N", .Ubigeo = "", .Cumpleanio = "",
            .idzona = "0", .idarea = "0", .idmodulo = "0", .flag_mailing = "S", .Contactos = New List(Of Persona_BE.ContactoBE)}
    End Function

    ' Job 23: a new client with a salesperson and no contacts is written with its salesperson
    ' (Persona_DAO.NuevaPersona).
    <Fact>
    Public Sub Persona_DAO_Nuevo_graba_el_cliente_con_vendedor_y_sin_contactos()
        Dim persona As Persona_BE = ClienteSinGuardar()
        ' With salesperson 7.
        persona.ClienteVendedores = New List(Of Persona_BE.clienteVendedoresBE) From {New Persona_BE.clienteVendedoresBE With {.IdVendedor = 7}}

        Dim idpersona As Integer = Persona_DAO.Nuevo(persona, 1)

        Assert.True(idpersona > 0)
        ' Salesperson 7.
        Assert.Equal(7, CInt(SqlServerStandIn.Ejecutar("SELECT idvendedor FROM m_personas_clientes_vendedores WHERE idpersona=@p", "@p", idpersona)))
    End Sub

    ' Job 23: a new client with two branches is written with both (Persona_DAO.NuevaPersona).
    <Fact>
    Public Sub Persona_DAO_Nuevo_graba_todos_los_locales_del_cliente()
        Dim persona As Persona_BE = ClienteSinGuardar()
        ' Two branches.
        persona.Locales = New List(Of Persona_BE.LocalesBE) From {New Persona_BE.LocalesBE With {.DIRECCION = "AV. UNO 1"}, New Persona_BE.LocalesBE With {.DIRECCION = "AV. DOS 2"}}

        Dim idpersona As Integer = Persona_DAO.Nuevo(persona, 1)

        Assert.True(idpersona > 0)
        ' Both are written.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM M_PERSONAS_LOCALES WHERE idpersona=@p", "@p", idpersona)))
    End Sub

    ' Job 23: a new client with two sales channels is written with both, and the channels of the
    ' person whose id the entity still carries stay as they were (Persona_DAO.NuevaPersona).
    <Fact>
    Public Sub Persona_DAO_Nuevo_graba_todos_los_canales_de_venta_del_cliente()
        Dim otra As Integer = azar.Next(900000000, 999999999)
        ' Another person's channel 9.
        SqlServerStandIn.Ejecutar("INSERT INTO m_personas_clientes_canal_venta (idpersona,idcanal,flag_requiere_ubigeo) VALUES (@p,9,'N')", "@p", otra)
        Dim persona As Persona_BE = ClienteSinGuardar()
        ' The entity carries that person's id.
        persona.IdPersona = otra
        ' Two channels.
        persona.CanalVenta = New List(Of Persona_BE.ClienteCanalVenta) From {New Persona_BE.ClienteCanalVenta With {.Idcanal = 1, .flag_requiere_ubigeo = "N"}, New Persona_BE.ClienteCanalVenta With {.Idcanal = 2, .Idlista = 3, .flag_requiere_ubigeo = "S"}}

        ' A new client.
        Dim idpersona As Integer = Persona_DAO.Nuevo(persona, 1)

        Assert.True(idpersona > 0)
        ' Its two channels.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM m_personas_clientes_canal_venta WHERE idpersona=@p AND idcanal IN (1,2)", "@p", idpersona)))
        ' The other person still has one.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM m_personas_clientes_canal_venta WHERE idpersona=@p", "@p", otra)))
    End Sub

    ' Job 32: a program updated with one course added next to an unchanged one keeps both (Programa_DAO).
    <Fact>
    Public Sub Programa_DAO_Actualiza_agrega_un_curso_junto_a_uno_sin_cambios()
        Dim codigo As Integer = azar.Next(100000, 900000)
        ' A program with one course.
        SqlServerStandIn.Ejecutar("INSERT INTO m_programas (codigo_programa,programa,codigo_estado) VALUES (@p,'INGLES','01')", "@p", CStr(codigo))
        SqlServerStandIn.Ejecutar("INSERT INTO m_programas_cursos (codigo_programa,codigo_curso,curso,abreviado) VALUES (@p,1,'BASICO','B')", "@p", CStr(codigo))
        ' Read back.
        Dim cursos As DataTable = Programa_DAO.Listar_Todos_Detalles(codigo)
        ' A new course with code 0. The grid's columns are code, name and abbreviation.
        cursos.Rows.Add(0, "AVANZADO", "A")

        ' Updated.
        Assert.True(Programa_DAO.Actualiza(New Programa_BE With {.Codigo_Programa = CStr(codigo), .Programa = "INGLES", .Codigo_Estado = "01"}, cursos))
        ' Two courses.
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM m_programas_cursos WHERE codigo_programa=@p", "@p", CStr(codigo))))
    End Sub

    ' Job 18: a ticket with no lines is not saved, so no id comes back; a ticket update reports the row it changed (TicketRecaudacion_DAO).
    <Fact>
    Public Sub TicketRecaudacion_DAO_devuelve_solo_lo_que_guardo()
        Dim dao As New TicketRecaudacion_DAO
        ' A ticket with no lines.
        Dim vacio As New TicketRecaudacion_BE With {.IDSUCURSAL = 1, .IDVENDEDOR = 1, .IDPERSONA = 1, .IMPORTE = 118D, .EAN = "E" & azar.Next(100000, 999999),
                                                    .CODIGO_ESTADO = "03", .TIPO = "T", .detalles = New List(Of TicketRecaudacion_BE.DetalleBE)}
        ' One with a line of 118.
        Dim conLinea As New TicketRecaudacion_BE With {.IDSUCURSAL = 1, .IDVENDEDOR = 1, .IDPERSONA = 1, .IMPORTE = 118D, .EAN = "E" & azar.Next(100000, 999999),
                                                       .CODIGO_ESTADO = "03", .TIPO = "T", .detalles = New List(Of TicketRecaudacion_BE.DetalleBE) From {
                New TicketRecaudacion_BE.DetalleBE With {.CODIGO_PRODUCTO = "P1", .CANTIDAD = 2D, .PRECIO_UNITARIO = 59D, .IMPORTE_TOTAL = 118D, .GLOSA_DESCUENTO = ""}}}

        ' Returns 0.
        Assert.Equal(0, dao.nuevo(vacio))
        ' Returns its id.
        Dim idticket As Integer = dao.nuevo(conLinea)
        Assert.True(idticket > 0)
        ' The update reports one row.
        Assert.Equal(1, dao.actualizar(idticket, 5, 2, 777))
        ' State '12'.
        Assert.Equal("12", SqlServerStandIn.Ejecutar("SELECT codigo_estado FROM ticket_recaudacion_cabecera WHERE idticket=@t", "@t", idticket))
    End Sub

    ' Job 28: the shop payments report runs under a day/month culture over a whole month (RPTComercial_DAO).
    <Fact>
    Public Sub RPTComercial_DAO_RptPagoTienda_cubre_el_mes_en_cultura_dia_mes()
        Dim sucursal As Integer = azar.Next(100000, 999999)
        ' A document of a random branch on day 13 of the month. SCOPE_IDENTITY returns its id.
        Dim transaccion As Integer = CInt(SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento (idempresa,idsucursal,codigo_documento,numero_serie,numero_documento,fecha_documento,importe_total,codigo_estado) " &
                                  "VALUES (1,@s,'068',1,13,@f,118,'03'); SELECT CAST(SCOPE_IDENTITY() AS int)", "@s", sucursal, "@f", New Date(2031, 4, 13)))
        ' A payment of 118.
        SqlServerStandIn.Ejecutar("INSERT INTO movimiento_documento (idtransaccion,movimiento,codigo_forma_pagoventa,importe) VALUES (@t,1,'001',118)", "@t", transaccion)
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Dim tabla As DataTable
        Try
            ' es-PE writes dates day first.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
            ' The filter is a SQL fragment, over the whole month.
            tabla = New RPTComercial_DAO().RptPagoTienda(" AND T1.idsucursal = " & sucursal, New Date(2031, 4, 1), New Date(2031, 4, 30))
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try

        ' Exactly that document. Day 13 cannot be read as a month.
        Assert.Equal(transaccion, Assert.Single(tabla.Rows.Cast(Of DataRow)())("IDTRANSACCION"))
    End Sub

    ' Job 18: updating a reason read without its audit id links the row to the audit record the update opened (ValesMotivo_DAO).
    <Fact>
    Public Sub ValesMotivo_DAO_actualizar_guarda_la_auditoria_nueva()
        Dim dao As New ValesMotivo_DAO
        Dim motivo As New ValesMotivo_BE With {.motivo = "CANJE", .codigo_estado = "01"}
        ' nuevo fills the entity's audit id.
        Assert.True(dao.nuevo(motivo))
        ' The motive is found by that audit id.
        Dim idmotivo As Integer = CInt(SqlServerStandIn.Ejecutar("SELECT idmotivo FROM vales_motivos WHERE idauditoria=@a", "@a", motivo.idauditoria))

        ' The update entity has no audit id.
        Dim cambio As New ValesMotivo_BE With {.idmotivo = idmotivo, .motivo = "CANJE TIENDA", .codigo_estado = "01"}
        ' actualizar fills one.
        Assert.True(dao.actualizar(cambio))

        ' It is stored.
        Assert.Equal(cambio.idauditoria, CInt(SqlServerStandIn.Ejecutar("SELECT idauditoria FROM vales_motivos WHERE idmotivo=@m", "@m", idmotivo)))
    End Sub

    ' Job 23: an update that finds no row rolls back and leaves no audit id of the undone work on the entity (Tipo_Identidad_DAO).
    <Fact>
    Public Sub Tipo_Identidad_DAO_Actualiza_fallido_no_guarda_la_auditoria_deshecha()
        ' A random type code that is not stored.
        Dim tipo As New Tipo_Identidad_BE With {.Tipo_Identidad = "X" & azar.Next(1, 9), .Identidad = "PASAPORTE", .Abreviado = "PAS", .Codigo_Estado = "01", .Flag_Validacion = "N"}

        ' Not found: False.
        Assert.False(Tipo_Identidad_DAO.Actualiza(tipo))
        ' No audit id is left on the entity.
        Assert.Equal(0, tipo.IdAuditoria)
    End Sub

    ''' <summary>The detail grid of a filed document: one row with the given note.</summary>
    Private Function DetalleArchivo(ByVal glosa As Object) As DataTable
        Dim detalle As New DataTable
        ' Eight integer columns and glosa.
        For Each columna As String In {"idempresa", "ano_documento", "mes_documento", "idsucursal", "idubicacion_tipo", "numero_serie", "correlativo_inicial", "correlativo_final"}
            detalle.Columns.Add(columna, GetType(Integer))
        Next
        detalle.Columns.Add("glosa", GetType(String))
        ' One row, series 3, correlatives 100 to 150.
        detalle.Rows.Add(1, 2031, 5, 1, 1, 3, 100, 150, glosa)
        Return detalle
    End Function

    ' Job 27: a new filed document returns its id, and a detail row without a note stores NULL, not
    ' the text "NULL" (RegistroDocumentos_DAO).
    <Fact>
    Public Sub RegistroDocumentos_DAO_nuevo_devuelve_el_id_y_graba_la_glosa_nula()
        ' A random area.
        Dim documento As New RegistroDocumentos_BE With {.IdArea = azar.Next(100000, 999999), .Fecha_Registro = Today, .Fecha_Vencimiento = Today.AddYears(1), .glosa = "CAJA 7"}

        ' The glosa is DBNull.
        Dim id As Integer = New RegistroDocumentos_DAO().nuevo(documento, DetalleArchivo(DBNull.Value))

        ' The returned id is the new header's.
        Assert.Equal(documento.IdArea, CInt(SqlServerStandIn.Ejecutar("SELECT idarea FROM archivo_documento_cabecera WHERE idarchivo=@id", "@id", id)))
        ' The glosa is NULL, not text.
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM archivo_documento_detalle WHERE idarchivo=@id AND glosa IS NULL AND numero_serie=3", "@id", id)))
    End Sub

    ' Job 27: a filed document with no detail rows can be deleted (RegistroDocumentos_DAO).
    <Fact>
    Public Sub RegistroDocumentos_DAO_eliminar_borra_el_documento_sin_detalles()
        ' A header with no details.
        Dim id As Integer = azar.Next(100000000, 999999999)
        SqlServerStandIn.Ejecutar("INSERT INTO archivo_documento_cabecera (idarchivo,idarea,glosa) VALUES (@id,1,'SIN DETALLE')", "@id", id)

        ' Deleted.
        Assert.True(New RegistroDocumentos_DAO().eliminar(id))

        ' Gone.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM archivo_documento_cabecera WHERE idarchivo=@id", "@id", id)))
    End Sub

    ' Job 25: in a store with several products, the maximum of one product changes only that row, and
    ' deleting the store removes all its rows (Reposiciones_SOQ_DAO).
    <Fact>
    Public Sub Reposiciones_SOQ_DAO_Actualiza_y_Eliminar_en_tienda_con_varios_productos()
        Dim idlocal As Integer = azar.Next(100000000, 999999999)
        ' Two products, 5 and 7.
        SqlServerStandIn.Ejecutar("INSERT INTO reposiciones_tienda_sku (idlocal,codigo_producto,parametro_maximo) VALUES (@l,'P001',5),(@l,'P002',7)", "@l", idlocal)

        ' P002 to 9.
        Assert.True(Reposiciones_SOQ_DAO.Actualiza(New ParametroMaximo_BE With {.IdLocal = idlocal, .Codigo_Producto = "P002", .ParametroMaximo = 9}))
        ' P001 stays 5.
        Assert.Equal(5D, CDec(SqlServerStandIn.Ejecutar("SELECT parametro_maximo FROM reposiciones_tienda_sku WHERE idlocal=@l AND codigo_producto='P001'", "@l", idlocal)))
        ' P002 is 9.
        Assert.Equal(9D, CDec(SqlServerStandIn.Ejecutar("SELECT parametro_maximo FROM reposiciones_tienda_sku WHERE idlocal=@l AND codigo_producto='P002'", "@l", idlocal)))

        ' The store is deleted.
        Assert.True(Reposiciones_SOQ_DAO.Eliminar(idlocal))
        ' No rows remain.
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM reposiciones_tienda_sku WHERE idlocal=@l", "@l", idlocal)))
    End Sub

    ' Job 18: updating a voucher links it to the audit header created for the update (ValesConsumo_DAO).
    <Fact>
    Public Sub ValesConsumo_DAO_actualizar_graba_la_auditoria_del_vale()
        ' A voucher of 20.
        Dim vale As New ValesConsumo_BE With {.acreedor = "ANA TORRES", .importe = 20D, .idmotivo = 1, .codigo_moneda = "01", .codigo_estado = "01",
                                              .fecha_emision = Today, .fecha_caducidad = Today.AddDays(30)}
        ' nuevo fills numero_vale.
        ValesConsumo_DAO.nuevo(vale)
        ' Used as the id.
        vale.idvale = CInt(vale.numero_vale)
        ' Now 25.
        vale.importe = 25D

        ' Updated.
        Assert.True(New ValesConsumo_DAO().actualizar(vale))

        ' The audit id is filled.
        Assert.True(vale.idauditoria > 0)
        ' And stored.
        Assert.Equal(vale.idauditoria, CInt(SqlServerStandIn.Ejecutar("SELECT idauditoria FROM vales_consumo WHERE idvale=@id", "@id", vale.idvale)))
    End Sub

End Class
