Imports ClosedXML.Excel
Imports System.Configuration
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

    Private ReadOnly azar As New Random()
    Private ReadOnly previos As New Dictionary(Of String, String)

    Public Sub New()
        SqlServerStandIn.Iniciar()
        For Each clave As String In {"usuario_id", "idsucursal", "idempresa", "codigo_empresa", "tipo_cambio_pos"}
            previos(clave) = ConfigurationManager.AppSettings(clave)
        Next
        ConfigurationManager.AppSettings.Set("usuario_id", "PRUEBAS")
        ConfigurationManager.AppSettings.Set("idsucursal", "1")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each previo In previos
            ConfigurationManager.AppSettings.Set(previo.Key, previo.Value)
        Next
    End Sub

    Private Shared empresas As Integer = 60

    ''' <summary>A company of its own for each test, so the per-company counters start empty.</summary>
    Private Function NuevaEmpresa() As Integer
        Dim idempresa As Integer = Threading.Interlocked.Increment(empresas)
        ConfigurationManager.AppSettings.Set("idempresa", CStr(idempresa))
        ConfigurationManager.AppSettings.Set("codigo_empresa", CStr(idempresa))
        Return idempresa
    End Function

    ' Job 17: a new user is written with its groups, companies and projects, and read back.
    <Fact>
    Public Sub UsuarioDAO_Nuevo_graba_el_usuario_con_sus_grupos()
        Dim codigo As String = "N" & azar.Next(100000, 999999)
        Dim proyectos As New DataTable
        proyectos.Columns.Add("marca", GetType(Boolean))
        proyectos.Columns.Add("idproyecto", GetType(Integer))
        proyectos.Rows.Add(True, 3)
        proyectos.Rows.Add(False, 4)
        Dim usuario As New UsuarioBE With {.Codigo_Usuario = codigo, .Nombre = "Cajera", .Clave = "secreta", .Cargo = "Caja",
                                           .Grupos = New List(Of Integer) From {2, 9}, .Empresas = New List(Of Integer) From {1}}

        Assert.True(UsuarioDAO.Nuevo(usuario, proyectos))

        Dim leido As UsuarioBE = UsuarioDAO.Leer(codigo)
        Assert.Equal("Cajera", leido.Nombre)
        Assert.Equal("01", leido.Codigo_Estado)
        Assert.Equal(New List(Of Integer) From {2, 9}, leido.Grupos.OrderBy(Function(g) g).ToList())
        Assert.Equal(codigo, UsuarioDAO.Verificar(codigo, "secreta").Codigo_Usuario)
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM erp_usuario_proyecto WHERE codigo_usuario=@c AND idproyecto=3", "@c", codigo)))
    End Sub

    ''' <summary>Quick sale of one line paid in cash.</summary>
    Private Function VentaRapida(ByVal producto As String) As DocumentoVenta_BE
        Dim venta As New DocumentoVenta_BE With {.Fecha = Today, .Codigo_Documento = "002", .Codigo_Banco = "01", .Cuenta_Banco = "CAJA1",
            .Flag_DocManual = "N", .Codigo_Moneda = "01", .Descripcion_Auxiliar = "CLIENTES VARIOS", .Porcentaje_Impuesto = 18D,
            .Importe_SubTotal = 100D, .Importe_Impuesto = 18D, .Importe_Total = 118D, .Tipo_Cambio = 3.7D, .Flag_Venta_Personal = "N", .Flag_Dscto_Precio = "N",
            .Detalles = New List(Of DocumentoVenta_BE.DetalleBE) From {
                New DocumentoVenta_BE.DetalleBE With {.Codigo_Detalle = "1", .Codigo_Producto = producto, .Cantidad = 2D, .Precio_Unitario = 59D,
                                                      .Importe_SubTotal = 100D, .Importe_Impuesto = 18D, .Importe_Total = 118D, .Precio_Unitario_Real = 59D}},
            .Movimientos = New List(Of DocumentoVenta_BE.MovimientoBE) From {
                New DocumentoVenta_BE.MovimientoBE With {.Secuencia_Movimiento = 1, .Fecha = Today, .Tipo_Cambio = 3.7D, .Flag_NC_Otro_Pos = "N",
                                                         .Codigo_Forma_PagoVenta = "001", .Codigo_Moneda = "01", .Importe_Total = 118D}}}
        Return venta
    End Function

    Private Function SalidaPos(ByVal almacen As String, ByVal producto As String) As Kardex_POS_BE
        Return New Kardex_POS_BE With {.Codigo_Almacen = almacen, .Codigo_Documento = "002", .Fecha = Today, .Nombre = "CLIENTES VARIOS", .Glosa = "VENTA ",
            .Tipo_Mov_I_S = "S", .Detalles = New List(Of Kardex_POS_BE.DetalleBE) From {
                New Kardex_POS_BE.DetalleBE With {.Secuencia = 1, .Codigo_Movimiento = "12", .Codigo_Producto = producto, .Cantidad = 2D, .Precio_Unitario = 59D}}}
    End Function

    ''' <summary>The cash register's default boleta series 001 at number 41, and warehouse "almacen".</summary>
    Private Sub PrepararCaja(ByVal empresa As String, ByVal almacen As String, ByVal conAlmacen As Boolean)
        SqlServerStandIn.Ejecutar("INSERT INTO m_caja_banco_documento (codigo_empresa,codigo_banco,cuenta_banco,codigo_documento,serie,numero_actual,predeterminado,codigo_estado) VALUES (@e,'01','CAJA1','002','001',41,'S','01')", "@e", empresa)
        If conAlmacen Then SqlServerStandIn.Ejecutar("INSERT INTO m_almacenes (codigo_empresa,codigo_almacen,almacen,num_ingreso,num_salida) VALUES (@e,@a,'TIENDA',0,7)", "@e", empresa, "@a", almacen)
    End Sub

    ' Job 18: a quick sale takes the next number of its series, writes header, line, payment and the
    ' stock exit of the warehouse, and the sales list shows it.
    <Fact>
    Public Sub DocumentoVentaDAO_Nuevo_graba_la_venta_rapida_con_su_numero()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim almacen As String = "01"
        PrepararCaja(empresa, almacen, True)

        Dim numero As String = DocumentoVentaDAO.Nuevo(VentaRapida("P001"), SalidaPos(almacen, "P001"), Nothing, Nothing, Nothing, False)

        Assert.Equal("001-0000042", numero)
        Assert.Equal(42, CInt(SqlServerStandIn.Ejecutar("SELECT numero_actual FROM m_caja_banco_documento WHERE codigo_empresa=@e", "@e", empresa)))
        Assert.Equal(8, CInt(SqlServerStandIn.Ejecutar("SELECT num_salida FROM m_almacenes WHERE codigo_empresa=@e", "@e", empresa)))
        Dim lista As DataTable = DocumentoVentaDAO.ListaCabecera(0, "", Today, Today)
        Dim fila As DataRow = lista.Rows.Cast(Of DataRow)().Single()
        Assert.Equal("BV 001-0000042", fila("documento"))
        Assert.Equal(42, CInt(fila("numero_documento")))
        Assert.Equal(118D, CDec(fila("importe_total")))
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_documento_caja WHERE codigo_empresa=@e AND cantidad=2", "@e", empresa)))
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM movimiento_documento_caja WHERE codigo_empresa=@e AND importe_total=118", "@e", empresa)))
    End Sub

    ' Job 18: when the stock exit cannot be written (the warehouse has no counter) the whole sale is
    ' rolled back: no header, and the series keeps its number.
    <Fact>
    Public Sub DocumentoVentaDAO_Nuevo_sin_salida_de_almacen_no_graba_nada()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim almacen As String = "01"
        PrepararCaja(empresa, almacen, False)

        Assert.Equal("", DocumentoVentaDAO.Nuevo(VentaRapida("P001"), SalidaPos(almacen, "P001"), Nothing, Nothing, Nothing, False))

        Assert.Equal(41, CInt(SqlServerStandIn.Ejecutar("SELECT numero_actual FROM m_caja_banco_documento WHERE codigo_empresa=@e", "@e", empresa)))
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM cabecera_documento_caja WHERE codigo_empresa=@e", "@e", empresa)))
        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_documento_caja WHERE codigo_empresa=@e", "@e", empresa)))
    End Sub

    ' Job 18: the cash closing adds up the day's currency exchanges both ways: 100 dollars bought for
    ' 350 soles and 180 soles sold for 50 dollars leave 170 soles and -50 dollars.
    <Fact>
    Public Sub ConsultasVentasCaja_DAO_Listar_Cierre_Caja_suma_los_cambios_en_ambos_sentidos()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim dia As New Date(2031, 5, 6)
        For Each cambio In {({"02", 100D, 350D}), ({"01", 180D, 50D})}
            SqlServerStandIn.Ejecutar("INSERT INTO cambio_dinero_caja (codigo_empresa,codigo_estado,fecha,moneda_origen,importe_origen,importe_cambio) VALUES (@e,'01',@f,@m,@o,@c)",
                                      "@e", "0" & empresa, "@f", dia, "@m", cambio(0), "@o", cambio(1), "@c", cambio(2))
        Next

        Dim cierre As DataTable = ConsultasVentasCaja_DAO.Listar_Cierre_Caja("", "", empresa, "1", dia, dia)

        Dim fila As DataRow = cierre.Select("codigo_forma_pagoventa='999'").Single()
        Assert.Equal(170D, CDec(fila("imp_s")))
        Assert.Equal(-50D, CDec(fila("imp_d")))
    End Sub

    ' Job 18: two movements of one cash document that pay with the same earlier document each file
    ' their counter-movement under it with a sequence of its own.
    <Fact>
    Public Sub DocumentoVentaDAO_Nuevo_Movimiento_numera_cada_contramovimiento_del_mismo_documento()
        Dim empresa As String = CStr(NuevaEmpresa())
        SqlServerStandIn.Ejecutar("INSERT INTO movimiento_documento_caja (codigo_empresa,codigo_movimiento_caja,secuencia_movimiento,importe_total) VALUES (@e,40,1,-50)", "@e", empresa)
        Dim pago = Function(secuencia As Integer) New Documento_Caja_BE.MovimientoBE With {.Secuencia_Movimiento = secuencia, .Fecha = Today, .Tipo_Cambio = 3.7D,
            .Codigo_Movimiento_Caja_Ref = 40, .Flag_NC_Otro_Pos = "N", .Codigo_Forma_PagoVenta = "006", .Codigo_Moneda = "01", .Importe_Total = 20D}
        Dim documento As New Documento_Caja_BE With {.Codigo_Movimiento_Caja = 50, .Movimientos = New List(Of Documento_Caja_BE.MovimientoBE) From {pago(1), pago(2)}}

        Assert.True(DocumentoVentaDAO.Nuevo_Movimiento(documento, Nothing, Nothing))

        Assert.Equal(3, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(DISTINCT secuencia_movimiento) FROM movimiento_documento_caja WHERE codigo_empresa=@e AND codigo_movimiento_caja=40", "@e", empresa)))
    End Sub

    ' Job 18: a new gift card is recorded with its one movement: the card, its head-office header
    ' and the movement line.
    <Fact>
    Public Sub Gift_Pos_DAO_Nuevo_graba_la_tarjeta_con_su_movimiento()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim tarjeta As New Gift_Pos_BE With {.Gift_Card = "770001", .Codigo_Moneda = "01", .Fecha = New Date(2031, 6, 1), .Importe = 150D,
            .Nombre = "ANA RUIZ", .Tipo_Cambio = 3.7D, .idsucursal = 1, .Codigo_Estado = "01", .detalles = New List(Of Gift_Pos_BE.DetalleBE) From {
                New Gift_Pos_BE.DetalleBE With {.Fecha = New Date(2031, 6, 1), .DocRefer = "42", .Beneficiario = "LUIS TORRES", .Codigo_Moneda = "01",
                    .Importe = 150D, .Factor = 1D, .Codigo_Estado = "01"}}}

        Assert.True(Gift_Pos_DAO.Nuevo(tarjeta, 0, Nothing))

        Assert.Equal(150D, CDec(SqlServerStandIn.Ejecutar("SELECT importe FROM gift_pos WHERE idempresa=@e AND gift_card=770001", "@e", empresa)))
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM cabecera_gift_card WHERE idempresa=@e AND gift_card=770001", "@e", empresa)))
        Assert.Equal("LUIS TORRES", SqlServerStandIn.Ejecutar("SELECT beneficiario FROM detalle_gift_card WHERE idempresa=@e AND gift_card=770001 AND secuencia=1", "@e", empresa))
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_gift_card WHERE idempresa=@e", "@e", empresa)))
    End Sub

    ' Job 19: the queue run is taken by one machine only: the free control row is claimed and a
    ' second claim is refused until it is freed.
    <Fact>
    Public Sub RabbitMQ_DAO_toma_la_ejecucion_de_colas_una_sola_vez()
        Dim mq As String = General.ConexionMQ()
        Using cn As New SqlClient.SqlConnection(mq)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("DELETE FROM QUEUE_ACCESO_BD; INSERT INTO QUEUE_ACCESO_BD (SECUENCIA,ESTADO,HORA_RENOVACION,ACTIVAR_SESSION) VALUES (1,'N',2,'S')", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        Assert.True(RabbitMQ_DAO.EstadoEjecucionColas())
        Assert.False(RabbitMQ_DAO.EstadoEjecucionColas())

        Using cn As New SqlClient.SqlConnection(mq)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand("SELECT NUEVA_SESSION FROM QUEUE_ACCESO_BD WHERE SECUENCIA=1 AND ESTADO='S'", cn)
                Assert.InRange(CDate(cmd.ExecuteScalar()), DateTime.Now.AddHours(2).AddMinutes(-1), DateTime.Now.AddHours(2).AddMinutes(1))
            End Using
        End Using
        Assert.Equal("S", CStr(General.Activar_Session_RabbitMQ))
        Assert.True(RabbitMQ_DAO.CambiarEjecucionColas("N"))
        Assert.True(RabbitMQ_DAO.EstadoEjecucionColas())
    End Sub

    ''' <summary>Warehouse of the company with entry counter 7.</summary>
    Private Function PrepararAlmacen(ByVal idempresa As Integer) As Integer
        Dim idalmacen As Integer = azar.Next(1000, 100000)
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes (idalmacen,almacen,codigo_estado,flag_colas) VALUES (@a,'CENTRAL','01','N')", "@a", idalmacen)
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes_empresas (idalmacen,idempresa,num_ingreso,num_salida) VALUES (@a,@e,7,0)", "@a", idalmacen, "@e", idempresa)
        Return idalmacen
    End Function

    Private Function Ingreso(ByVal idalmacen As Integer, ByVal idmovimiento As Integer) As Kardex_BE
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
        SqlServerStandIn.Ejecutar("INSERT INTO almacenes_movimientos (idmovimiento,movimiento_almacen,entrada_salida,flag_requiere_costo) VALUES (@m,'INGRESO POR COMPRA','I','S')", "@m", idmovimiento)
        Dim idalmacen As Integer = PrepararAlmacen(idempresa)

        Dim idkardex As Integer = Kardex_DAO.Nuevo(Ingreso(idalmacen, idmovimiento))

        Assert.True(idkardex > 0)
        Assert.Equal(8, CInt(SqlServerStandIn.Ejecutar("SELECT numero_documento FROM cabecera_kardex WHERE idkardex=@k", "@k", idkardex)))
        Assert.Equal(8, CInt(SqlServerStandIn.Ejecutar("SELECT num_ingreso FROM almacenes_empresas WHERE idalmacen=@a", "@a", idalmacen)))
        Dim lineas As DataTable = Kardex_DAO.Listar_Todos_Detalles(idkardex, idalmacen)
        Assert.Equal({"P001", "P002"}, lineas.Rows.Cast(Of DataRow)().Select(Function(f) CStr(f("codigo_producto"))).ToArray())
        Assert.Equal(5D, CDec(lineas.Rows(0)("cantidad")))
    End Sub

    ' Job 20: a movement that is not defined fails and leaves neither the entry nor a used number.
    <Fact>
    Public Sub Kardex_DAO_Nuevo_con_movimiento_inexistente_revierte_todo()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim idmovimiento As Integer = azar.Next(100000, 200000)
        Dim idalmacen As Integer = PrepararAlmacen(idempresa)

        Assert.ThrowsAny(Of Exception)(Function() Kardex_DAO.Nuevo(Ingreso(idalmacen, idmovimiento)))

        Assert.Equal(0, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM cabecera_kardex WHERE idalmacen=@a", "@a", idalmacen)))
        Assert.Equal(7, CInt(SqlServerStandIn.Ejecutar("SELECT num_ingreso FROM almacenes_empresas WHERE idalmacen=@a", "@a", idalmacen)))
    End Sub

    ' Job 20: with no movement type chosen, the warehouse notes of every type are listed.
    <Fact>
    Public Sub ConsultasStock_DAO_PartesAlmacen_sin_tipo_lista_todos_los_partes()
        Dim idempresa As Integer = NuevaEmpresa()
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_kardex (codigo_empresa,codigo_almacen,codigo_guia_almacen,fecha,glosa,codigo_estado,numero_documento) VALUES (@e,'01',1,@f,'PARTE','01',1)", "@e", CStr(idempresa), "@f", Today.AddHours(12))
        SqlServerStandIn.Ejecutar("INSERT INTO detalle_kardex (secuencia,codigo_empresa,codigo_almacen,codigo_guia_almacen,codigo_movimiento,cantidad) VALUES (1,@e,'01',1,'01',4)", "@e", CStr(idempresa))

        Dim partes As DataTable = ConsultasStock_DAO.PartesAlmacen("01", "", Today, Today)

        Assert.Equal("PARTE", partes.Rows.Cast(Of DataRow)().Single()("glosa"))
        Assert.Equal(4D, CDec(partes.Rows(0)("cantidad")))
    End Sub

    ' Job 21: a new product is written with its purchase code, characteristic and list price, and read back.
    <Fact>
    Public Sub Producto_DAO_Nuevo_graba_el_producto_y_sus_precios()
        NuevaEmpresa()
        Dim codigo As String = "PR" & azar.Next(100000, 999999)
        Dim producto As New Producto_BE With {.Codigo_Producto = codigo, .Producto = "POLO BASICO", .Codigo_Estado = "01", .Codigo_UniMed = "UND",
            .Idcategoria = 1, .Idlinea = 2, .Idsublinea = 3, .Codigo_Marca = 4, .Tipo_Producto = 1, .Flag_Inafecto = "N", .Flag_Percepcion = "N",
            .Flag_No_Kardex = "N", .Flag_Padre = "N", .Codigo_Barras = "775" & codigo,
            .Compras = New List(Of Producto_BE.CompraBE) From {New Producto_BE.CompraBE With {.Codigo_Compra = "C-" & codigo}},
            .Caracteristicas = New List(Of Producto_BE.CaracteristicasBE) From {New Producto_BE.CaracteristicasBE With {.Iditem = 11}},
            .ListaPrecios = New List(Of Producto_BE.ListaPreciosBE) From {New Producto_BE.ListaPreciosBE With {.Idlista = 1, .Idprecio = 1, .Precio = 39.9D}}}

        Assert.True(Producto_DAO.Nuevo(producto))

        Dim leido As Producto_BE = Producto_DAO.Obtener(codigo)
        Assert.Equal("POLO BASICO", leido.Producto)
        Assert.Equal(2, leido.Idlinea)
        Assert.Equal(4, leido.Codigo_Marca)
        Assert.Equal("775" & codigo, leido.Codigo_Barras)
        Assert.Equal(39.9D, CDec(SqlServerStandIn.Ejecutar("SELECT precio FROM lista_precios_detalle_item WHERE codigo_producto=@c AND idlista=1", "@c", codigo)))
        Assert.Equal("C-" & codigo, SqlServerStandIn.Ejecutar("SELECT codigo_compra FROM productos_compras WHERE codigo_producto=@c", "@c", codigo))
        Assert.Equal(11, CInt(SqlServerStandIn.Ejecutar("SELECT iditem FROM productos_caracteristicas WHERE codigo_producto=@c", "@c", codigo)))
    End Sub

    Private Shared Function PreciosDeProducto(ByVal codigo As String, ByVal precio As Decimal) As DataTable
        Dim tabla As New DataTable
        For Each columna As String In {"codigo", "precio_unitario", "porc_descuento", "flag_oferta_distribuidor", "precio_oferta_distribuidor",
                                       "precio_publico", "porc_descuento_publico", "flag_precio_oferta", "precio_oferta"}
            tabla.Columns.Add(columna, If(columna = "codigo" OrElse columna.StartsWith("flag"), GetType(String), GetType(Decimal)))
        Next
        tabla.Rows.Add(codigo, precio, 0D, "N", precio, precio, 0D, "N", precio)
        Return tabla
    End Function

    ' Job 22: a new price list in soles takes the company's next code, and its product price is kept in
    ' soles and, at the POS exchange rate, in dollars.
    <Fact>
    Public Sub Lista_Precio_DAO_Nuevo_graba_la_lista_con_sus_precios()
        Dim empresa As String = CStr(NuevaEmpresa())
        ConfigurationManager.AppSettings.Set("tipo_cambio_pos", "4")
        Dim lista As New Lista_Precio_BE With {.Lista = "TIENDAS", .Abreviado = "TDA", .Codigo_Moneda = "01", .Flag_Vigente = "S",
            .Flag_Precio_Editable = "N", .Flag_Descuento_Editable = "N", .Flag_PuntoVenta = "S", .Flag_Exportacion = "N", .Codigo_Almacen = "01"}

        Assert.True(Lista_Precio_DAO.Nuevo(lista, PreciosDeProducto("P001", 50D), Nothing, Nothing, Nothing))
        Assert.True(Lista_Precio_DAO.Nuevo(lista, PreciosDeProducto("P002", 20D), Nothing, Nothing, Nothing))

        Dim leida As Lista_Precio_BE = Lista_Precio_DAO.Obtener_Cabecera(2)
        Assert.Equal("TIENDAS", leida.Lista)
        Assert.Equal("S", leida.Flag_PuntoVenta)
        Assert.Equal(20D, CDec(SqlServerStandIn.Ejecutar("SELECT precio_unitario_mn FROM detalle_lista_precios WHERE codigo_empresa=@e AND codigo_lista=2", "@e", empresa)))
        Assert.Equal(5D, CDec(SqlServerStandIn.Ejecutar("SELECT precio_unitario_me FROM detalle_lista_precios WHERE codigo_empresa=@e AND codigo_lista=2", "@e", empresa)))
    End Sub

    ' Job 23: a new client is written with its contacts and read back by its new id.
    <Fact>
    Public Sub Persona_DAO_Nuevo_graba_el_cliente_con_sus_contactos()
        Dim dni As String = CStr(azar.Next(10000000, 99999999))
        Dim persona As New Persona_BE With {.Persona = "Quispe Rojas Ana", .Abreviado = "ANA", .Apellido_Paterno = "Quispe", .Apellido_Materno = "Rojas",
            .Nombres = "Ana", .Flag_PNatural = "S", .Tipo_Identidad = "01", .Numero_Identidad = dni, .Direccion = "AV. SOL 123", .Direccion_entrega = "Av. Sol 123",
            .Codigo_Estado = "01", .Flag_Multiple = "N", .Flag_Extranjero = "N", .Ubigeo = "", .Cumpleanio = "", .idzona = "0", .idarea = "0", .idmodulo = "0",
            .flag_mailing = "S", .Contactos = New List(Of Persona_BE.ContactoBE) From {
                New Persona_BE.ContactoBE With {.Secuencia = 1, .Contacto = "JUAN", .Email1 = "juan@example.com"},
                New Persona_BE.ContactoBE With {.Secuencia = 2, .Contacto = "ROSA"}}}

        Dim idpersona As Integer = Persona_DAO.Nuevo(persona, 1)

        Assert.True(idpersona > 0)
        Dim leida As Persona_BE = Persona_DAO.Obtener(idpersona)
        Assert.Equal("QUISPE ROJAS ANA", leida.Persona)
        Assert.Equal(dni, leida.Numero_Identidad)
        Assert.Equal("AV. SOL 123", leida.Direccion_entrega)
        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM m_personas_contacto WHERE idpersona=@p", "@p", idpersona)))
        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM m_personas_clientes WHERE idpersona=@p", "@p", idpersona)))
    End Sub

    ' Job 23: a seller's edited abbreviation is saved with the rest of its data.
    <Fact>
    Public Sub ClienteVendedor_DAO_Actualiza_graba_el_abreviado()
        Dim vendedor As New ClienteVendedor_BE With {.Vendedor = "ANA QUISPE", .Abreviado = "ANA", .Codigo_Estado = "01", .Documento_Identidad = "", .Telefono = ""}
        vendedor.Codigo_Vendedor = CStr(ClienteVendedor_DAO.Nuevo(vendedor))
        vendedor.Abreviado = "AQUISPE"

        Assert.True(ClienteVendedor_DAO.Actualiza(vendedor))
        Assert.Equal("AQUISPE", ClienteVendedor_DAO.Obtener(CInt(vendedor.Codigo_Vendedor)).Abreviado)
    End Sub

    ' Job 24: a purchase order is numbered for the company and its lines are listed back.
    <Fact>
    Public Sub Compra_Orden_DAO_Nuevo_graba_la_orden_con_sus_lineas()
        NuevaEmpresa()
        Dim orden As New Compra_Orden_BE With {.IdPersona = 7, .Fecha_Emision = Today, .Fecha_Vencimiento = Today.AddDays(30), .Fecha_Entrega = Today.AddDays(10),
            .Codigo_ForPag = "", .Codigo_Moneda = "01", .Condicion_Pago = "CREDITO 30", .Direccion_Entrega = "ALMACEN CENTRAL", .Observacion = "REPOSICION",
            .Tipo_Cambio = 3.7D, .Porc_Impuesto = 18D, .Importe_SubTotal = 100D, .Importe_Impuesto = 18D, .Importe_Total = 118D, .Local_Exterior = "L",
            .Incluye_Impuesto = "N", .titulo_uso = "", .referencia = "", .area_trabajo = "", .Codigo_documento = "013", .Flag_PreDistribuida = "N",
            .Detalles = New List(Of Compra_Orden_BE.DetalleBE) From {
                New Compra_Orden_BE.DetalleBE With {.Codigo_Producto = "P001", .idalmacen = 1, .Descripcion_Articulo = "POLO", .Marca = "", .Flag_Inafecto = "N",
                                                    .Cantidad = 10D, .Precio_Unitario = 10D, .Precio_Total = 100D, .Codigo_UniMed = "UND", .Obs = "", .fecha_entrega = Today,
                                                    .Distribuciones = New List(Of Compra_Orden_BE.DetalleBE.DetalleDistribucionBE)}}}

        Dim idorden As Integer = Compra_Orden_DAO.Nuevo(orden)
        Dim segunda As Integer = Compra_Orden_DAO.Nuevo(orden)

        Assert.Equal(idorden + 1, segunda)
        Assert.Equal(100001, CInt(SqlServerStandIn.Ejecutar("SELECT numero_orden FROM compras_orden_cabecera WHERE idorden=@o", "@o", segunda)))
        Dim lineas As DataTable = Compra_Orden_DAO.Listar_Todos_Detalles(idorden)
        Assert.Equal("P001", lineas.Rows.Cast(Of DataRow)().Single()("codigo_producto"))
        Assert.Equal(100D, CDec(lineas.Rows(0)("importe_total")))
    End Sub

    ' Job 24: a purchase request keeps its lines' purchase type when it is edited.
    <Fact>
    Public Sub Compra_Solicitud_DAO_Actualiza_conserva_el_tipo_de_compra()
        NuevaEmpresa()
        Dim solicitud As New Compra_Solicitud_BE With {.Fecha_Solicitud = Today, .Fecha_entrega = Today.AddDays(7), .Observacion = "UTILES", .Codigo_moneda = "01",
            .Tipo_cambio = 3.7D, .Titulo_uso = "", .Area_trabajo = "",
            .Detalles = New List(Of Compra_Solicitud_BE.DetalleBE) From {
                New Compra_Solicitud_BE.DetalleBE With {.Codigo_Producto = "P001", .IdAlmacen = 1, .Descripcion_Articulo = "PAPEL", .Flag_InAfecto = "N",
                                                        .Cantidad_Solicitada = 5D, .Precio_Referencial = 2D, .Importe_total = 10D, .Codigo_UniMed = "UND", .Centro_costo = "",
                                                        .Obs_Item = "", .Fecha_Entrega = Today, .Codigo_estado = "03", .Cuenta = "", .Tipo_compra = "02",
                                                        .Distribuciones = New List(Of Compra_Solicitud_BE.DetalleBE.DetalleDistribucionBE)}}}
        solicitud.IdSolicitud = Compra_Solicitud_DAO.Nuevo(solicitud, Nothing)
        solicitud.Observacion = "UTILES DE OFICINA"

        Assert.True(Compra_Solicitud_DAO.Actualiza(solicitud))
        Assert.Equal("02", Convert.ToString(Compra_Solicitud_DAO.Listar_Todos_Detalles(solicitud.IdSolicitud).Rows.Cast(Of DataRow)().Single()("tipo_compra")))
    End Sub

    ' Job 31: a configuration item is written into soluflex_cpe..Configuracion inside a transaction, even when
    ' that database is first reached there, and read back.
    <Fact>
    Public Sub Configuracion_DAO_Nuevo_graba_en_la_otra_base_y_se_lee()
        Dim valor As String = "V" & azar.Next(100000, 999999)

        Assert.True(Configuracion_DAO.Nuevo(New Configuracion_BE With {.IdTabla = 7, .IdItem = 1, .vcValor = valor, .vcAbreviatura = "CFG", .bEstado = "1"}))

        Assert.Single(Configuracion_DAO.Listar_Todas_Configuraciones().Select("vcValor = '" & valor & "'"))
    End Sub

    ' Job 31: changing one item of a configuration table that holds two items changes that item alone.
    <Fact>
    Public Sub Configuracion_DAO_Actualiza_cambia_solo_su_item()
        Dim tabla As Integer = azar.Next(1000, 999999)
        For item As Integer = 1 To 2
            Assert.True(Configuracion_DAO.Nuevo(New Configuracion_BE With {.IdTabla = tabla, .IdItem = item, .vcValor = "V" & item, .vcAbreviatura = "CFG", .bEstado = "1"}))
        Next

        Assert.True(Configuracion_DAO.Actualiza(New Configuracion_BE With {.IdTabla = tabla, .IdItem = 2, .vcValor = "NUEVO", .vcAbreviatura = "CFG", .bEstado = "1"}))

        Dim items As DataRow() = Configuracion_DAO.Listar_Todas_Configuraciones().Select("IdTabla = " & tabla, "IdItem")
        Assert.Equal({"V1", "NUEVO"}, items.Select(Function(f) CStr(f("vcValor"))).ToArray())
    End Sub

    ''' <summary>An empty table with the columns of a database table in their order: the DAOs' bulk copies
    ''' match the caller's columns to the table's by position.</summary>
    Private Shared Function ComoTabla(ByVal nombre As String) As DataTable
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Return db.ExecuteDataSet(db.GetSqlStringCommand("SELECT * FROM " & nombre & " WHERE 1 = 0")).Tables(0)
    End Function

    ' Job 22: a new price list is written with its products and prices (SqlBulkCopy) and they read back.
    <Fact>
    Public Sub ListaPrecio_DAO_nuevo_graba_los_precios_de_la_lista()
        Dim productos As DataTable = ComoTabla("lista_precios_detalle")
        productos.Rows.Add(productos.NewRow())
        productos.Rows(0)("codigo_producto") = "LP1"
        ' the grid's 11 descriptive columns (8 to 18), which nuevo removes before the copy
        Dim precios As DataTable = ComoTabla("lista_precios_detalle_item")
        For i As Integer = 8 To 18
            precios.Columns.Add("descriptiva" & i).SetOrdinal(i)
        Next
        Dim fila As DataRow = precios.NewRow()
        fila("idprecio") = 1 : fila("codigo_producto") = "LP1" : fila("precio") = 45.5D : fila("porc_descuento") = 10D
        precios.Rows.Add(fila)

        Assert.True(ListaPrecio_DAO.nuevo(New ListaPrecio_BE With {.Lista = "OUTLET", .Codigo_Moneda = "01", .Flag_Maestro = "N"}, precios, productos))

        Dim idlista As Integer = CInt(precios.Rows(0)("idlista"))
        Assert.Equal(45.5D, CDec(SqlServerStandIn.Ejecutar("SELECT precio FROM lista_precios_detalle_item WHERE idlista = @l AND codigo_producto = 'LP1'", "@l", idlista)))
        Assert.Equal("LP1", SqlServerStandIn.Ejecutar("SELECT codigo_producto FROM lista_precios_detalle WHERE idlista = @l", "@l", idlista))
    End Sub

    ' Job 22: a new liquidation is written with its lines and branches (SqlBulkCopy) and its lines read back.
    <Fact>
    Public Sub Liquidaciones_DAO_nuevo_graba_las_lineas_de_la_liquidacion()
        Dim lineas As DataTable = ComoTabla("promocion_liquidaciones_detalle")
        lineas.Columns.Add("producto")
        lineas.Columns.Add("ACTIVO")
        Dim fila As DataRow = lineas.NewRow()
        fila("codigo_producto") = "LQ1" : fila("precio") = 19.9D : fila("porc_descuento") = 30D
        lineas.Rows.Add(fila)
        Dim sucursales As DataTable = ComoTabla("promocion_liquidaciones_sucursal")
        sucursales.Rows.Add(sucursales.NewRow())
        sucursales.Rows(0)("idsucursal") = 1
        Dim dao As New Liquidaciones_DAO

        Assert.True(dao.nuevo(New Liquidaciones_BE With {.descripcion = "FIN DE TEMPORADA", .abreviado = "FT", .codigo_estado = "01",
                                                          .fecha_inicio = Today, .fecha_fin = Today.AddDays(7)}, lineas, sucursales))

        Dim id As Integer = CInt(lineas.Rows(0)("idliquidacion"))
        Dim leidas As DataTable = dao.traerDetalle(id)
        Assert.Equal("LQ1", leidas.Rows(0)("codigo_producto"))
        Assert.Equal(19.9D, CDec(leidas.Rows(0)("precio")))
        Assert.Single(dao.traerSucursales(id).Rows)
    End Sub

    ' Job 24: approving a supplier agreement writes its state in the transaction of its audit movement; both stay.
    <Fact>
    Public Sub AcuerdoProveedor_DAO_aprobarOC_aprueba_el_acuerdo_al_instante()
        Dim acuerdo As New AcuerdosProveedor_BE With {.IdEmpresa = 1, .IdProveedor = 5, .Codigo_moneda = "01", .Titulo = "TEMPORADA", .Fecha_inicio = Today,
            .Fecha_caducidad = Today.AddMonths(6), .Fecha_registro = Today, .Detalles = New List(Of AcuerdosProveedor_BE.DetalleBE) From {
                New AcuerdosProveedor_BE.DetalleBE With {.Codigo_producto = "AP1", .Codigo_unimed = "UND", .Importe = 12D, .Producto = "POLO"}}}
        Dim id As Integer = AcuerdoProveedor_DAO.nuevo(acuerdo)
        Dim reloj As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()

        Assert.True(AcuerdoProveedor_DAO.aprobarOC(id, acuerdo.IdAuditoria))

        Assert.InRange(reloj.Elapsed.TotalSeconds, 0, 5)
        Assert.Equal("25", SqlServerStandIn.Ejecutar("SELECT codigo_estado FROM acuerdo_proveedor_cabecera WHERE idacuerdo = @i", "@i", id))
        Assert.Equal("APROBACION DE AC", SqlServerStandIn.Ejecutar("SELECT glosa FROM auditoria_movimientos WHERE idauditoria = @a AND idestado = 2", "@a", acuerdo.IdAuditoria))
    End Sub

    ' Job 24: on a machine whose culture writes decimals with a comma, a line with a fractional amount is saved as it is.
    <Fact>
    Public Sub AcuerdoProveedor_DAO_nuevo_guarda_los_decimales_en_cualquier_cultura()
        Dim cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
            Dim acuerdo As New AcuerdosProveedor_BE With {.IdEmpresa = 1, .IdProveedor = 5, .Codigo_moneda = "01", .Titulo = "TEMPORADA", .Fecha_inicio = Today,
                .Fecha_caducidad = Today.AddMonths(6), .Fecha_registro = Today, .Detalles = New List(Of AcuerdosProveedor_BE.DetalleBE) From {
                    New AcuerdosProveedor_BE.DetalleBE With {.Codigo_producto = "AP2", .Codigo_unimed = "UND", .Importe = 12.5D, .Porc_descuento = 2.5D, .Producto = "POLO"}}}

            Dim id As Integer = AcuerdoProveedor_DAO.nuevo(acuerdo)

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
        Dim venta As DocumentoVenta_BE = VentaRapida("P001")
        venta.Movimientos = New List(Of DocumentoVenta_BE.MovimientoBE) From {
            New DocumentoVenta_BE.MovimientoBE With {.Secuencia_Movimiento = 1, .Fecha = Today, .Tipo_Cambio = 3.7D, .Flag_NC_Otro_Pos = "N", .Codigo_Movimiento_Caja_Ref = 900,
                                                     .Codigo_Forma_PagoVenta = "004", .Codigo_Moneda = "01", .Importe_Total = 18D},
            New DocumentoVenta_BE.MovimientoBE With {.Secuencia_Movimiento = 2, .Fecha = Today, .Tipo_Cambio = 3.7D, .Flag_NC_Otro_Pos = "N", .Codigo_Movimiento_Caja_Ref = 900,
                                                     .Codigo_Forma_PagoVenta = "004", .Codigo_Moneda = "01", .Importe_Total = 100D}}

        Assert.Equal("001-0000042", DocumentoVentaDAO.Nuevo(venta, SalidaPos(almacen, "P001"), Nothing, Nothing, Nothing, False))

        Assert.Equal(3, CInt(SqlServerStandIn.Ejecutar("SELECT SUM(secuencia_movimiento) FROM movimiento_documento_caja WHERE codigo_empresa=@e AND codigo_movimiento_caja=900", "@e", empresa)))
    End Sub

    ' The same for payments added to a cash document (Documento_Caja_DAO.4).
    <Fact>
    Public Sub Documento_Caja_DAO_Nuevo_Movimiento_numera_los_dos_pagos_al_mismo_documento_referido()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim documento As New Documento_Caja_BE With {.Codigo_Movimiento_Caja = 5, .Movimientos = New List(Of Documento_Caja_BE.MovimientoBE)}
        For secuencia As Integer = 1 To 2
            documento.Movimientos.Add(New Documento_Caja_BE.MovimientoBE With {.Secuencia_Movimiento = secuencia, .Fecha = Today, .Tipo_Cambio = 3.7D, .Flag_NC_Otro_Pos = "N",
                .Codigo_Movimiento_Caja_Ref = 900, .Gift_Card = "", .NC_Documento = "", .NC_Origen = "", .Codigo_Forma_PagoVenta = "004", .Codigo_Moneda = "01", .Importe_Total = 10D})
        Next

        Assert.True(Documento_Caja_DAO.Nuevo_Movimiento(documento, Nothing, Nothing))

        Assert.Equal(3, CInt(SqlServerStandIn.Ejecutar("SELECT SUM(secuencia_movimiento) FROM movimiento_documento_caja WHERE codigo_empresa=@e AND codigo_movimiento_caja=900", "@e", empresa)))
    End Sub

    ' A sales header stored without a name shows its person's name.
    <Fact>
    Public Sub DocumentoVentaDAO_ObtenerCabecera_sin_nombre_da_el_de_la_persona()
        Dim empresa As Integer = NuevaEmpresa()
        Dim persona As Integer = 700000 + empresa
        SqlServerStandIn.Ejecutar("INSERT INTO m_personas (idpersona,persona) VALUES (@p,'ANA RUIZ')", "@p", persona)
        SqlServerStandIn.Ejecutar("INSERT INTO cabecera_documento (idempresa,codigo_documento,idpersona,nombre,importe_total) VALUES (@e,'002',@p,NULL,118)", "@e", empresa, "@p", persona)
        Dim id As Integer = CInt(SqlServerStandIn.Ejecutar("SELECT MAX(idtransaccion) FROM cabecera_documento WHERE idempresa=@e", "@e", empresa))

        Assert.Equal("ANA RUIZ", DocumentoVentaDAO.ObtenerCabecera(id).Nombre)
    End Sub

    ' A reception document without lines is saved (the empty line batch is not run).
    <Fact>
    Public Sub Documento_Recepcion_DAO_Nuevo_graba_un_documento_sin_lineas()
        Dim idempresa As Integer = NuevaEmpresa()
        Dim documento As New Documento_Recepcion_BE With {.IdPersona = 1, .Codigo_Documento = "001", .Documento = "F001-1", .Glosa = "SIN LINEAS",
            .Fecha_Emision = Today, .Codigo_Moneda = "01", .Tipo_Cambio = 3.7D, .Detalles = New List(Of Documento_Recepcion_BE.DetalleBE)}

        Assert.True(Documento_Recepcion_DAO.Nuevo(documento))

        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM documentos_recepcion_cabecera WHERE idempresa=@e", "@e", idempresa)))
    End Sub

    ' Two movements of one transaction in one list get movement numbers 1 and 2.
    <Fact>
    Public Sub Documento_Transaccion_DAO_Nuevo_Movimiento_numera_cada_movimiento_de_la_lista()
        NuevaEmpresa()
        Dim idtransaccion As Integer = azar.Next(100000000, 999999999)
        Dim movimientos As New List(Of Documento_Transaccion_BE.MovimientoBE)
        For i As Integer = 1 To 2
            movimientos.Add(New Documento_Transaccion_BE.MovimientoBE With {.idtransaccion = idtransaccion, .fecha = Today, .importe = 10D * i,
                .importe_mn = 10D * i, .tipo_cambio = 3.7D, .codigo_moneda = "01", .codigo_banco = "", .cuenta_banco = "", .flag_retencion = "",
                .codigo_forma_pagoventa = "001", .flag_pos = "", .banco_cheque = "", .codigo_moneda_cheque = "", .flag_cheque = ""})
        Next

        Using cnx As Common.DbConnection = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion).CreateConnection()
            cnx.Open()
            Dim tr As Common.DbTransaction = cnx.BeginTransaction()
            Assert.True(Documento_Transaccion_DAO.Nuevo_Movimiento(movimientos, 0, 0, 0, 0, False, tr))
            tr.Commit()
        End Using

        Assert.Equal(2, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(DISTINCT movimiento) FROM movimiento_documento WHERE idtransaccion=@t", "@t", idtransaccion)))
    End Sub

    ' Under a day/month culture, 5 January is still found as 5 January.
    <Fact>
    Public Sub Documento_Transaccion_DAO_ObtenerFecha_encuentra_la_fecha_en_cultura_dia_mes()
        Dim idtransaccion As Integer = azar.Next(100000000, 999999999)
        Dim fecha As New Date(2024, 1, 5)
        SqlServerStandIn.Ejecutar("INSERT INTO movimiento_documento_voucher (idtransaccion,movimiento,idvoucher,fecha) VALUES (@t,1,1,@f)",
                                  "@t", idtransaccion, "@f", Definiciones.MiFecha(fecha))
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
            Assert.True(Documento_Transaccion_DAO.ObtenerFecha(idtransaccion, fecha, 1))
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    ''' <summary>A sales document of its own company with a series row that Nuevo advances.</summary>
    Private Function NuevoDocumentoTransaccion(ByVal lineas As Integer) As Documento_Transaccion_BE
        Dim idempresa As Integer = NuevaEmpresa()
        SqlServerStandIn.Ejecutar("INSERT INTO documentos_series (idempresa,codigo_documento,numero_serie,numero_actual) VALUES (@e,'001',1,0)", "@e", idempresa)
        Dim documento As New Documento_Transaccion_BE With {.Codigo_Documento = "001", .Numero_Serie = 1, .Numero_Documento = 1, .Tipo_Persona = "1", .IdPersona = 5,
            .Fecha_Documento = Today, .Fecha_Vencimiento = Today, .Fecha_Entrega = Today, .Codigo_Moneda = "01", .Glosa = "VENTA", .Tipo_Cambio = 1D,
            .Porc_Impuesto = 18D, .Importe_SubTotal = "10", .Importe_IGV = "1.8", .Importe_Total = "11.8", .Codigo_ForPag = "", .Documento_Referencia = "",
            .Nombre = "CLIENTE", .Direccion = "", .Telefono = "", .Correo_Electronico = "", .Identidad = "", .Direccion_Entrega = "", .Flag_Precio_Imponible = "N",
            .Codigo_Documento_Pos = "", .Flag_Venta_Personal = "N", .Flag_Pos = "N", .Flag_Pos_Manual = "N", .Flag_Afecta_Inventario = "N", .Flag_IGV_Diferido = "N",
            .Flag_consignacion = "", .FlagVentaInafecta = "N", .FlagTransferenciaGratuita = "N", .flag_percepcion = "N",
            .Detalles = New List(Of Documento_Transaccion_BE.DetalleBE)}
        For i As Integer = 1 To lineas
            documento.Detalles.Add(New Documento_Transaccion_BE.DetalleBE With {.Secuencia = i, .Codigo_Producto = "P" & i, .Cantidad = 1D, .Precio_Unitario = 10D,
                .Importe_Total = "11.8", .Codigo_UniMed = "UND", .Importe_SubTotal = 10D, .Importe_Impuesto = 1.8D, .Placa_Afiliado = "", .Flag_Inafecto = "N",
                .Cuenta = "", .Partida = "", .Glosa = ""})
        Next
        Return documento
    End Function

    ' Documento_Transaccion_DAO.21: a document without detail lines is saved, not rolled back.
    <Fact>
    Public Sub Documento_Transaccion_DAO_Nuevo_graba_un_documento_sin_lineas()
        Dim documento As Documento_Transaccion_BE = NuevoDocumentoTransaccion(0)

        Dim id As Integer = Documento_Transaccion_DAO.Nuevo(documento)

        Assert.NotEqual(0, id)
        Assert.Equal("VENTA", SqlServerStandIn.Ejecutar("SELECT glosa FROM cabecera_documento WHERE idtransaccion = @i", "@i", id))
    End Sub

    ' A survey answer that is written is reported as saved.
    <Fact>
    Public Sub Encuesta_DAO_GuardarRespuesta_informa_la_respuesta_grabada()
        Dim transaccion As Integer = azar.Next(100000, 999999)

        Assert.True(Encuesta_DAO.GuardarRespuesta(1, 2, 3, "5", transaccion))

        Assert.Equal(1, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM encuesta_respuesta WHERE idtransaccion=@t", "@t", transaccion)))
    End Sub

    ' A group saved without users is written and then listed.
    <Fact>
    Public Sub Erp_Grupo_DAO_Nuevo_graba_y_lista_un_grupo_sin_usuarios()
        Dim nombre As String = "G" & azar.Next(100000, 999999)
        Dim grupo As New Erp_Grupo_BE With {.Grupo = nombre, .Obs = "", .IdEstado = 1, .Detalles = New List(Of Erp_Grupo_BE.DetalleBE)}

        Assert.True(Erp_Grupo_DAO.Nuevo(grupo))

        Assert.Equal(1, Erp_Grupo_DAO.Listar_Todos_Cabecera("a.grupo='" & nombre & "'").Rows.Count)
    End Sub

    ''' <summary>Saves a one-sheet workbook filled by llenar to a temporary .xlsx file.</summary>
    Private Shared Function LibroTemporal(llenar As Action(Of IXLWorksheet)) As String
        Dim archivo As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
        Using libro As New XLWorkbook()
            llenar(libro.AddWorksheet("Hoja1"))
            libro.SaveAs(archivo)
        End Using
        Return archivo
    End Function

    ' Stock count: zone id in C, then price, discount, two costs and conversion code in D to H;
    ' an empty quantity counts as 1.
    <Fact>
    Public Sub Excel_DAO_ImportacionTomaInventario_lee_el_precio_tras_la_zona()
        Dim nombreZona As String = "ZONA " & azar.Next(100000, 999999)
        SqlServerStandIn.Ejecutar("INSERT INTO inventarios_zonas (zona) VALUES (@z)", "@z", nombreZona)
        Dim idzona As Integer = CInt(SqlServerStandIn.Ejecutar("SELECT MAX(idzona) FROM inventarios_zonas WHERE zona=@z", "@z", nombreZona))
        Dim archivo As String = LibroTemporal(Sub(hoja)
                                                  hoja.Cell("A1").Value = "P001" : hoja.Cell("B1").Value = 2 : hoja.Cell("C1").Value = idzona
                                                  hoja.Cell("D1").Value = 15.5 : hoja.Cell("E1").Value = 10 : hoja.Cell("F1").Value = 7
                                                  hoja.Cell("G1").Value = 8 : hoja.Cell("H1").Value = "CONV1"
                                                  hoja.Cell("A2").Value = "P002" : hoja.Cell("C2").Value = idzona : hoja.Cell("D2").Value = 3
                                              End Sub)
        Try
            Dim tabla As DataTable = Excel_DAO.ImportacionTomaInventario(archivo)

            Assert.Equal(2, tabla.Rows.Count)
            Assert.Equal(15.5D, tabla.Rows(0)("precio_unitario"))
            Assert.Equal(10D, tabla.Rows(0)("porc_descuento"))
            Assert.Equal(7D, tabla.Rows(0)("costo_movimiento"))
            Assert.Equal(8D, tabla.Rows(0)("costo_movimientod"))
            Assert.Equal("CONV1", tabla.Rows(0)("codigo_producto_conversion"))
            Assert.Equal(nombreZona, tabla.Rows(0)("zona"))
            Assert.Equal(1D, tabla.Rows(1)("cantidad"))
            Assert.Equal(3D, tabla.Rows(1)("precio_unitario"))
        Finally
            File.Delete(archivo)
        End Try
    End Sub

    ' A combo of two products leaves C and D empty; it is still a combo.
    <Fact>
    Public Sub Excel_DAO_MotorPromocionesProductoCombos_acepta_un_combo_de_dos_productos()
        Dim archivo As String = LibroTemporal(Sub(hoja)
                                                  hoja.Cell("A1").Value = "P001" : hoja.Cell("B1").Value = "P002" : hoja.Cell("E1").Value = "19.90"
                                                  hoja.Cell("A2").Value = "P003" : hoja.Cell("B2").Value = "P004" : hoja.Cell("C2").Value = "P005"
                                                  hoja.Cell("D2").Value = "P006" : hoja.Cell("E2").Value = "29.90"
                                              End Sub)
        Try
            Dim tabla As DataTable = Excel_DAO.MotorPromocionesProductoCombos(archivo)

            Assert.NotNull(tabla)
            Assert.Equal(2, tabla.Rows.Count)
            Assert.Equal("P002", tabla.Rows(0)("CODIGO_PRODUCTO2"))
            Assert.Equal("", tabla.Rows(0)("CODIGO_PRODUCTO3"))
            Assert.Equal("P006", tabla.Rows(1)("CODIGO_PRODUCTO4"))
        Finally
            File.Delete(archivo)
        End Try
    End Sub

    ' Product lines: an empty quantity in B counts as 1, as the stock-count import does.
    <Fact>
    Public Sub Excel_DAO_ListarTodos_cuenta_1_si_la_cantidad_esta_vacia()
        Dim archivo As String = LibroTemporal(Sub(hoja)
                                                  hoja.Cell("A1").Value = "P001" : hoja.Cell("C1").Value = 12.5
                                                  hoja.Cell("A2").Value = "P002" : hoja.Cell("B2").Value = 4 : hoja.Cell("C2").Value = 3
                                              End Sub)
        Try
            Dim tabla As DataTable = Excel_DAO.ListarTodos(archivo)

            Assert.Equal(2, tabla.Rows.Count)
            Assert.Equal(1D, tabla.Rows(0)("cantidad"))
            Assert.Equal(12.5D, tabla.Rows(0)("precio_unitario"))
            Assert.Equal(4D, tabla.Rows(1)("cantidad"))
        Finally
            File.Delete(archivo)
        End Try
    End Sub

    ' Gift_Card_Sede_Central_DAO.Nuevo_Detalle writes every movement of a sale, numbering the
    ' movements of one card one after another.
    <Fact>
    Public Sub Gift_Card_Sede_Central_DAO_Nuevo_Detalle_graba_todos_los_movimientos()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim c1 As Integer = azar.Next(800000, 849999)
        Dim c2 As Integer = c1 + 50000
        Dim gc As New Gift_Card_Sede_Central_BE With {.Detalles = New List(Of Gift_Card_Sede_Central_BE.DetalleBE)}
        For Each c As Integer In {c1, c1, c2}
            gc.Detalles.Add(New Gift_Card_Sede_Central_BE.DetalleBE With {.Codigo_Gift = c, .Fecha = New Date(2031, 6, 1), .idsucursal = 1,
                .DocRefer = "42", .idtransaccion = 7, .Codigo_Moneda = "01", .Importe = 20D, .Factor = -1D, .Codigo_Estado = "01"})
        Next

        Assert.True(Gift_Card_Sede_Central_DAO.Nuevo_Detalle(gc, True, Nothing))

        Assert.Equal(3, CInt(SqlServerStandIn.Ejecutar("SELECT COUNT(*) FROM detalle_gift_card WHERE idempresa=@e", "@e", empresa)))
        Assert.Equal(3, CInt(SqlServerStandIn.Ejecutar("SELECT SUM(secuencia) FROM detalle_gift_card WHERE idempresa=@e AND gift_card=@c", "@e", empresa, "@c", c1)))
    End Sub

    ' A new card with two movement lines numbers them 1 and 2.
    <Fact>
    Public Sub Gift_Pos_DAO_Nuevo_numera_cada_movimiento_de_la_tarjeta()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim c As Integer = azar.Next(900000, 949999)
        Dim tarjeta As New Gift_Pos_BE With {.Gift_Card = CStr(c), .Codigo_Moneda = "01", .Fecha = New Date(2031, 6, 1), .Importe = 150D,
            .Nombre = "ANA RUIZ", .Tipo_Cambio = 3.7D, .idsucursal = 1, .Codigo_Estado = "01", .detalles = New List(Of Gift_Pos_BE.DetalleBE)}
        For Each b As String In {"LUIS TORRES", "EVA DIAZ"}
            tarjeta.detalles.Add(New Gift_Pos_BE.DetalleBE With {.Fecha = New Date(2031, 6, 1), .DocRefer = "42", .Beneficiario = b,
                .Codigo_Moneda = "01", .Importe = 75D, .Factor = 1D, .Codigo_Estado = "01"})
        Next

        Assert.True(Gift_Pos_DAO.Nuevo(tarjeta, 0, Nothing))

        Assert.Equal("LUIS TORRES", SqlServerStandIn.Ejecutar("SELECT beneficiario FROM detalle_gift_card WHERE idempresa=@e AND gift_card=@c AND secuencia=1", "@e", empresa, "@c", c))
        Assert.Equal("EVA DIAZ", SqlServerStandIn.Ejecutar("SELECT beneficiario FROM detalle_gift_card WHERE idempresa=@e AND gift_card=@c AND secuencia=2", "@e", empresa, "@c", c))
    End Sub

    ' A sale that passes its own transaction commits the card itself, as Documento_Caja_DAO does.
    <Fact>
    Public Sub Gift_Pos_DAO_Nuevo_deja_el_commit_a_la_transaccion_del_llamador()
        Dim empresa As String = CStr(NuevaEmpresa())
        Dim c As Integer = azar.Next(950000, 999999)
        Dim tarjeta As New Gift_Pos_BE With {.Gift_Card = CStr(c), .Codigo_Moneda = "01", .Fecha = New Date(2031, 6, 1), .Importe = 80D,
            .Nombre = "ANA RUIZ", .Tipo_Cambio = 3.7D, .idsucursal = 1, .Codigo_Estado = "01", .detalles = New List(Of Gift_Pos_BE.DetalleBE) From {
                New Gift_Pos_BE.DetalleBE With {.Fecha = New Date(2031, 6, 1), .DocRefer = "42", .Beneficiario = "LUIS TORRES", .Codigo_Moneda = "01",
                    .Importe = 80D, .Factor = 1D, .Codigo_Estado = "01"}}}

        Using cn As New SqlClient.SqlConnection(General.Conexion())
            cn.Open()
            Dim tr As SqlClient.SqlTransaction = cn.BeginTransaction()
            Assert.True(Gift_Pos_DAO.Nuevo(tarjeta, 0, tr))
            tr.Commit()
        End Using

        Assert.Equal(80D, CDec(SqlServerStandIn.Ejecutar("SELECT importe FROM gift_pos WHERE idempresa=@e AND gift_card=@c", "@e", empresa, "@c", c)))
    End Sub

    ' A count saved with no lines is annulled and reports it.
    <Fact>
    Public Sub Inventario_DAO_anula_el_conteo_sin_lineas()
        Dim empresa As Integer = NuevaEmpresa()
        Dim almacen As String = "01"
        Assert.True(Inventario_DAO.Nuevo(New Inventario_BE With {.Codigo_Almacen = almacen, .Fecha = New Date(2031, 3, 4), .Glosa = "SIN LINEAS",
            .Detalles = New List(Of Inventario_BE.DetalleBE)}))

        Assert.True(Inventario_DAO.Anular(almacen, 1))

        Assert.Equal("05", SqlServerStandIn.Ejecutar("SELECT codigo_estado FROM cabecera_inventario WHERE codigo_empresa=@e AND codigo_almacen=@a AND codigo_inventario=1",
            "@e", CStr(empresa), "@a", almacen))
    End Sub

End Class
