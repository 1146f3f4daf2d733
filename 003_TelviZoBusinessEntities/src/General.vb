Imports System.Configuration
Imports System.IO

''' <summary>
''' Shared state and settings of the whole system: the connection strings, the queue suffix, the
''' INI file path, the installation credential, and the values that the data layer leaves here for
''' later steps (access tables, queue detail lists, promotion tables). It is a module, so its members
''' are reached as General.X, or bare wherever TelviZo.BusinessEntities is imported.
''' </summary>
Public Module General

    ''' <summary>
    ''' Name of the connection string used when Conexion is called without a name.
    ''' </summary>
    Public Const NombreConexionLocal As String = "LOCAL"

    ''' <summary>
    ''' Returns the connection string of that name from the program's configuration file
    ''' (connectionStrings). Without a name it returns the local database ("LOCAL"). A name that
    ''' the file does not define raises an error that names it.
    ''' </summary>
    Public Function Conexion(Optional ByVal Nombre As String = NombreConexionLocal) As String
        ' The Optional default only applies when the argument is left out; a caller passing
        ' Nothing or "" explicitly would otherwise look up an entry with no name, so both fall
        ' back here, e.g. Conexion("") reads the "LOCAL" entry just like Conexion().
        If String.IsNullOrEmpty(Nombre) Then Nombre = NombreConexionLocal
        ' The ConnectionStrings indexer returns Nothing for a name that has no entry instead of
        ' throwing, which is why the result is tested before use. Each call asks
        ' ConfigurationManager again; this module stores no connection string itself.
        Dim Cadena As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(Nombre)
        If Cadena Is Nothing Then
            ' Without this check the return line would fail with a NullReferenceException that
            ' hides which name was asked for; callers instead get this
            ' ConfigurationErrorsException, whose message carries the name, e.g. a missing "BI"
            ' entry when ConexionBI is called.
            Throw New ConfigurationErrorsException("No existe la cadena de conexion '" & Nombre & "' en el archivo de configuracion.")
        End If
        ' Only the text of the string is returned; opening, using and closing a connection is left
        ' to the caller.
        Return Cadena.ConnectionString
    End Function

    ''' <summary>
    ''' SQL Server database of the RabbitMQ queue control (QUEUE_MQ, QUEUE_ACCESO_BD).
    ''' </summary>
    Public Function ConexionMQ() As String
        ' Each named helper is a fixed-name call to Conexion, so renaming an entry in the
        ' configuration file means changing the literal here, and a missing "MQ" entry throws from
        ' Conexion rather than returning an empty string.
        Return Conexion("MQ")
    End Function

    ''' <summary>
    ''' Local SQL Server Compact store that keeps a copy of the queued messages.
    ''' </summary>
    Public Function ConexionMQSQLCompact() As String
        ' Same pattern with the "MQ_SQLCOMPACT" entry; the text returned is whatever that entry
        ' holds, so it must be in the form the SQL Server Compact provider expects.
        Return Conexion("MQ_SQLCOMPACT")
    End Function

    ''' <summary>
    ''' Database of the electronic invoicing documents (HDocumento / DDocumento).
    ''' </summary>
    Public Function ConexionFacturaElectronica() As String
        ' Throws if "FACTURA_ELECTRONICA" is not defined, like every wrapper here.
        Return Conexion("FACTURA_ELECTRONICA")
    End Function

    ''' <summary>
    ''' Reporting (BI) database.
    ''' </summary>
    Public Function ConexionBI() As String
        Return Conexion("BI")
    End Function

    ''' <summary>
    ''' Suffix added to every queue and exchange name, so that installations sharing one RabbitMQ
    ''' server keep their queues apart. Read from the "prefijo_colas" app setting; empty if missing.
    ''' </summary>
    Public ReadOnly Property PrefijoColas As String
        Get
            ' AppSettings returns Nothing for an absent key; If(…, "") turns that into an empty
            ' string, and a key present with an empty value also yields "". The value is read on
            ' each Get, and nothing is cached in this module.
            Return If(ConfigurationManager.AppSettings("prefijo_colas"), "")
        End Get
    End Property

    ''' <summary>
    ''' Installation credential (the client id of this installation) that switches client-specific
    ''' behaviour. Read from the "credencial_sistema" app setting as a number; 0 if missing.
    ''' </summary>
    Public ReadOnly Property CredencialSistema As eCredencial
        Get
            ' Read as text first so that a missing key can be detected before any numeric
            ' conversion is tried.
            Dim Valor As String = ConfigurationManager.AppSettings("credencial_sistema")
            ' Covers both an absent key (Nothing) and an empty value. 0 is not a member of
            ' eCredencial, whose values run 1 to 8, so any comparison against a named credential
            ' is false on an installation without the setting.
            If String.IsNullOrEmpty(Valor) Then Return 0
            ' CInt converts the text numerically: "3" yields the member with value 3, while text
            ' that is not a number throws InvalidCastException on every read of the property. No
            ' range check is done, so "9" or "101" come back as an eCredencial value that has no
            ' name.
            Return CInt(Valor)
        End Get
    End Property

    ''' <summary>
    ''' Full path of the INI file that cIniArray.IniGet reads: TelviZo.ini next to the program.
    ''' </summary>
    Public RutaIni As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TelviZo.ini")

    ' Queue session, set by RabbitMQ_DAO.CambiarEjecucionColas.
    Public Session_RabbitMQ As Date
    ''' <summary>
    ''' Declared As Object, so it starts as Nothing and holds whatever was last assigned; code
    ''' reading it has to convert it to the type that was stored.
    ''' </summary>
    Public Activar_Session_RabbitMQ As Object

    ' Access rights and projects of the signed-in user, loaded by UsuarioDAO.CargaAccesos.
    Public TB_Acceso As DataTable
    ''' <summary>
    ''' Like TB_Acceso, this table is Nothing until it is loaded, so reads before that point fail;
    ''' as a module field there is one table shared by every caller in the process, and assigning a
    ''' new table replaces the reference rather than merging rows.
    ''' </summary>
    Public TBProyectos As DataTable

    ' Queue details gathered while documents are saved, and whether there are any.
    Public ListaDetMQ As New List(Of RabbitMQ_BE.DetalleColaBE)
    ''' <summary>
    ''' Both lists are created empty when the module initializes, so they are not Nothing unless
    ''' reassigned. Being shared, entries added during one save remain until some code clears the
    ''' list or assigns a new one, and they are visible to every caller in the process.
    ''' </summary>
    Public ListaDetMQLog As New List(Of RabbitMQ_BE.DetalleColaBE)
    ''' <summary>
    ''' Defaults to False. It is a separate flag, not computed from ListaDetMQ.Count, so code that
    ''' fills or clears the list has to set it too or the two can disagree.
    ''' </summary>
    Public ListaDetMQ_Valor As Boolean
    ''' <summary>
    ''' Created empty like the lists above but holds DetalleColaListaPrecioBE items, a different
    ''' element type from the DetalleColaBE lists.
    ''' </summary>
    Public ListaPrecioMQ As New List(Of RabbitMQ_BE.DetalleColaListaPrecioBE)
    ''' <summary>
    ''' A single order reference, not a list: it is Nothing until assigned, and a second assignment
    ''' replaces the first.
    ''' </summary>
    Public ListaDetMQ_Pedido As Pedidos_BE
    ''' <summary>
    ''' The annulment, approval and disapproval slots are independent fields, so setting one of them
    ''' leaves the other three order fields untouched.
    ''' </summary>
    Public ListaDetMQ_Pedido_Anular As Pedidos_BE
    Public ListaDetMQ_Pedido_Aprobar As Pedidos_BE
    Public ListaDetMQ_Pedido_Desaprobar As Pedidos_BE

    ' Promotion tables loaded by MotorPromociones_DAO.
    Public CantidadTickes_promParamTable As DataTable
    ''' <summary>
    ''' Every promotion table in this block is Nothing until it is loaded, so code must check for
    ''' Nothing before reading rows; each is a single shared reference per process, replaced rather
    ''' than merged when a new table is assigned.
    ''' </summary>
    Public CantidadTickes_promTable As DataTable
    ''' <summary>
    ''' The thirteen PromocionesActivas_ tables are mirrored one for one by the thirteen
    ''' PromocionesOnomastico_ tables below, with the same suffixes; code working on one family must
    ''' use the matching field of that same family.
    ''' </summary>
    Public PromocionesActivas_promCategLineaTable As DataTable
    Public PromocionesActivas_promCategLineaTable2 As DataTable
    Public PromocionesActivas_promComboTable As DataTable
    Public PromocionesActivas_promConvenioTable As DataTable
    Public PromocionesActivas_promDNITable As DataTable
    ''' <summary>
    ''' Named without the Table suffix used by its neighbours, as is its Onomastico twin, so a
    ''' search for names ending in Table misses both.
    ''' </summary>
    Public PromocionesActivas_promGlobalCantidadTicket As DataTable
    Public PromocionesActivas_promManualesTable As DataTable
    Public PromocionesActivas_promMarcaTable As DataTable
    Public PromocionesActivas_promParamCaractTable As DataTable
    Public PromocionesActivas_promParamTable As DataTable
    Public PromocionesActivas_promProdTable As DataTable
    Public PromocionesActivas_promProdTable2 As DataTable
    Public PromocionesActivas_promTable As DataTable
    ''' <summary>
    ''' Declared in the same order as the Activas block, so the two lists can be checked side by
    ''' side when a table is added to one family.
    ''' </summary>
    Public PromocionesOnomastico_promCategLineaTable As DataTable
    Public PromocionesOnomastico_promCategLineaTable2 As DataTable
    Public PromocionesOnomastico_promComboTable As DataTable
    Public PromocionesOnomastico_promConvenioTable As DataTable
    Public PromocionesOnomastico_promDNITable As DataTable
    Public PromocionesOnomastico_promGlobalCantidadTicket As DataTable
    Public PromocionesOnomastico_promManualesTable As DataTable
    Public PromocionesOnomastico_promMarcaTable As DataTable
    Public PromocionesOnomastico_promParamCaractTable As DataTable
    Public PromocionesOnomastico_promParamTable As DataTable
    Public PromocionesOnomastico_promProdTable As DataTable
    Public PromocionesOnomastico_promProdTable2 As DataTable
    Public PromocionesOnomastico_promTable As DataTable

    ' Audit movement kinds (auditoria_movimientos.idestado) of Accion, TipoTransaccion,
    ' Estado_Auditoria and eTipoCambio: 1 new, 2 change, 5 annulment.
    Public Enum Accion
        ''' <summary>
        ''' Accion, TipoTransaccion, Estado_Auditoria and eTipoCambio are separate types with
        ''' overlapping numbers (Accion.Nuevo and eTipoCambio.Nuevo are both 1; Modificacion,
        ''' ActualizarOperacion and Actualiza are all 2), so comparing members of different enums
        ''' needs conversion to Integer, e.g. CInt(Accion.Modificacion) =
        ''' CInt(TipoTransaccion.ActualizarOperacion) is True.
        ''' </summary>
        Nuevo = 1
        ''' <summary>
        ''' Since these numbers are the stored idestado values, renumbering a member changes how
        ''' rows already written are read.
        ''' </summary>
        Modificacion = 2
    End Enum

    Public Enum TipoTransaccion
        ''' <summary>
        ''' The only member; converted to Integer it gives 2, the same number as
        ''' Accion.Modificacion.
        ''' </summary>
        ActualizarOperacion = 2
    End Enum

    Public Enum Estado_Auditoria
        ''' <summary>
        ''' No member of these four enums has the value 3 or 4; 5 stands alone here.
        ''' </summary>
        Anula = 5
    End Enum

    Public Enum eTipoCambio
        ''' <summary>
        ''' Same numbers as Accion.Nuevo and Accion.Modificacion under different member names, so
        ''' after conversion to Integer either enum yields the same stored number.
        ''' </summary>
        Nuevo = 1
        Actualiza = 2
    End Enum

    ''' <summary>
    ''' Modules (idmodulo). 20-31 and 5000-5007 are the launcher's cards; the others only need
    ''' distinct values.
    ''' </summary>
    Public Enum eModulo
        ''' <summary>
        ''' Across the whole enum each number from 1 to 47 is used exactly once, plus 5000 to 5007,
        ''' so a new module needs an unused value such as 48; a repeated value would make
        ''' Enum.GetName and ToString return either name for that number.
        ''' </summary>
        SeguridadHH = 20
        AsistenciaHH = 21
        Compras = 22
        ControlHH = 23
        ConsolaHH = 24
        RegistroHH = 25
        Ventas = 26
        ReportesHH = 27
        Inventarios = 28
        Distribucion = 29
        ''' <summary>
        ''' Separate members from Compras (22) despite the shared word; code must pick the module by
        ''' value, not by name.
        ''' </summary>
        Compras30 = 30
        Compras31 = 31
        ''' <summary>
        ''' The 5000 block sits apart from the small numbers, so a range test such as value &gt;=
        ''' 5000 separates these eight members from every other one.
        ''' </summary>
        Gerencial = 5000
        Logistica = 5001
        Produccion = 5002
        Presupuesto = 5003
        Obras = 5004
        Distribuciones = 5005
        Finanzas = 5006
        CallCenter = 5007
        ''' <summary>
        ''' Values 1 to 19 are declared here, after the 5000 block, and the sequence resumes at 32
        ''' below; declaration order has no effect on the values.
        ''' </summary>
        Contabilidad = 1
        Punto_Venta_Tienda = 2
        Comercial = 3
        Abastecimiento = 4
        Compras_Abastecimientos = 5
        ALMACEN = 6
        ''' <summary>
        ''' Several similar names carry different numbers: Inventarios 28, MODULO_DE_INVENTARIOS 7,
        ''' ModuloInventarios 18 and ModuloInventario_EXT 35.
        ''' </summary>
        MODULO_DE_INVENTARIOS = 7
        Obra = 8
        ''' <summary>
        ''' Names built on Punto and Venta are distinct modules: Punto_Venta_Tienda 2, PuntoVenta 9,
        ''' PUNTO_DE_VENTAS 41 and PUNTO_VENTA 44.
        ''' </summary>
        PuntoVenta = 9
        POS_COMERCIAL = 10
        POS_ONLINE = 11
        DocumentosVenta = 12
        Bds_Movimientos = 13
        Desarrollo = 14
        RegistroAsistencia = 15
        ModuloRH = 16
        ModuloBI = 17
        ModuloInventarios = 18
        ModuloFacturacion = 19
        ModuloComercial = 32
        ModuloVentas = 33
        ModuloLogistica = 34
        ModuloInventario_EXT = 35
        ModuloHelpDesk = 36
        ''' <summary>
        ''' HELP_DESK (37) and ModuloHelpDesk (36) are different values, as are Servicio_Tecnico
        ''' (45) and Servicio_TecnicoC (47), and Distribucion (29) and Distribuciones (5005).
        ''' </summary>
        HELP_DESK = 37
        BI_MONITOREO = 38
        Academia = 39
        Administrador = 40
        PUNTO_DE_VENTAS = 41
        CONTROL_DE_OBRAS = 42
        SistemasAdministrador = 43
        PUNTO_VENTA = 44
        Servicio_Tecnico = 45
        Central_de_citas = 46
        Servicio_TecnicoC = 47
    End Enum

    ''' <summary>
    ''' Programs (erp_programa.codigo). A number after "p" in the name is the code; the codes
    ''' noted beside their use in Seguridad_DAO keep those values; every other program has a code
    ''' of its own from 10001 on.
    ''' </summary>
    Public Enum ePrograma
        ''' <summary>
        ''' The number in names such as FIN_990 is not the code: FIN_990 through ADM_1002 run
        ''' consecutively from 2058 to 2070, so FIN_990 is 2058 and ADM_1002 is 2070.
        ''' </summary>
        FIN_990 = 2058
        FIN_991 = 2059
        CON_992 = 2060
        CON_993 = 2061
        ACD_994 = 2062
        ACD_995 = 2063
        ACD_996 = 2064
        ACD_997 = 2065
        ACD_998 = 2066
        ADM_999 = 2067
        ADM_1000 = 2068
        ADM_1001 = 2069
        ADM_1002 = 2070
        ''' <summary>
        ''' A consecutive block from 2088 to 2093; 2071 to 2087 are used by no member.
        ''' </summary>
        PROGRAMACION_TRANSFERENCIA = 2088
        REQUERIMIENTO_KARDEX = 2089
        RECEPCION_REQUERIMIENTO_KARDEX = 2090
        DOCUMENTOS_RECEPCIONADOS = 2091
        PROGRAMACION_DOCUMENTOS_RECEPCIONADOS = 2092
        RECEPCION_DOCUMENTOS_PROGRAMADOS = 2093
        ''' <summary>
        ''' For every p-prefixed member the digits after p equal the value, e.g. p6130_Mnt_SerieDoc
        ''' is 6130; numbers between them, such as 6063, 6064 and 6136, belong to no member.
        ''' </summary>
        p5016_mnt_proveedor = 5016
        p6057_Pto_Pedido = 6057
        p6058_Pto_LstPedido = 6058
        p6059_Pto_MovCaja = 6059
        p6060_Pto_CieCaja = 6060
        p6061_Pto_NotaCredito = 6061
        p6062_Pto_DevDinero = 6062
        p6065_Pto_LstAtencion = 6065
        p6066_Analisis_Ventas = 6066
        p6067_Venta_Por_Vendedor = 6067
        p6068_Ranking_Productos = 6068
        p6069_Ranking_Clientes = 6069
        p6129_Pto_GiftCard = 6129
        p6130_Mnt_SerieDoc = 6130
        p6131_Mnt_LisPrecios = 6131
        p6132_Mnt_TipPrecios = 6132
        p6133_Mnt_TipCambio = 6133
        p6134_Mnt_FormaPago = 6134
        p6135_Mnt_Vendedor = 6135
        p6137_Mnt_Producto = 6137
        p6138_Mnt_Parametro = 6138
        p6146_Seguimiento_TRF = 6146
        ''' <summary>
        ''' From here to the end the codes are consecutive, 10001 through 10361 with no gaps, so the
        ''' next new program takes 10362.
        ''' </summary>
        Mantenimiento_Libro_Contable = 10001
        Consulta_Analisis_Cuenta_x_Libro_Mensual = 10002
        Consulta_Analisis_Analitico_Documento = 10003
        Consulta_Analisis_Analitico_Documento_Movimiento = 10004
        Pago_Detraccion_Chequera = 10005
        Provision_Constancia_Detraccion = 10006
        Consulta_Estado_Cuenta_por_Cobrar = 10007
        Consulta_cuenta_punto_venta = 10008
        Aplicar_precio_distribuidor_POS = 10009
        cambiar_cliente_POS = 10010
        Cambiar_vendedor_POS = 10011
        Venta_Directa_Ecuador = 10012
        Afiliados = 10013
        LiquidacionTortevex = 10014
        ImportarPedidoTortevex = 10015
        PedidosComercial = 10016
        FacturarPedidos_comercial = 10017
        BandejaAprobacionnPedidos_comercial = 10018
        AnalisisPedidos_comercial = 10019
        ParametrosPuntos_comercial = 10020
        CostoVentas_comercial = 10021
        Letras_comercial = 10022
        FormaPagoPos_comercial = 10023
        Solicitud = 10024
        SolicitudPorUsuario = 10025
        AprobacionSolicitudes = 10026
        SolicitudMRP = 10027
        RecepcionSolicitudes = 10028
        Proformas = 10029
        CompraDirecta = 10030
        OrdenCompra = 10031
        Aprobacion_OC = 10032
        Registro_Acuerdos = 10033
        Historial_Precios = 10034
        Consulta_Analisis_Compras = 10035
        Recepcion_Despachos_Inventarios = 10036
        Proveedores = 10037
        Almacenes = 10038
        Almacenes_Movimientos = 10039
        Forma_Pago = 10040
        Productos = 10041
        Marcas = 10042
        Familia_Producto = 10043
        Unidad_Medida = 10044
        Area_Trabajo = 10045
        registroOrdenCompraPorUsuario = 10046
        aprobacionOrdenCompraMultiple = 10047
        aprobacionOrdenCompraPPTO = 10048
        aprobacionAcuerdo = 10049
        gruposAprobaciones_compras = 10050
        gruposAprobadores_compras = 10051
        lugaresEntrega_compras = 10052
        familiaCuentaContable_compras = 10053
        parametros_compras = 10054
        firmasCompras = 10055
        rankingProveedor_compras = 10056
        rankingProductos_compras = 10057
        tipoCambio_compras = 10058
        ABCCompras_compras = 10059
        importaciones_compras = 10060
        desAprobacionOC_compras = 10061
        seguimientoSC_compras = 10062
        ComprasPorFamilia_compras = 10063
        PROCESAMIENTO_DE_SOLICITUDES = 10064
        CONCEPTO_IMPORTACION = 10065
        TENDENCIA_DE_PRECIOS = 10066
        RESUMEN_DE_COMPRAS = 10067
        ENTRADA_CON_ORDEN_DE_COMPRA = 10068
        ENTRADA_ALMACEN = 10069
        GUIA_DE_INGRESO = 10070
        GUIA_DE_REMISION = 10071
        SALIDA_CON_REQUERIMIENTO = 10072
        SALIDA_X_REQUERIMIENTOS = 10073
        RECEPCION_DE_REQUERIMIENTOS = 10074
        CONSUMO_DE_MAQUINARIA = 10075
        DEVOLUCIONES_CON_DISTRIBUCION = 10076
        SOLICITUD_POR_USUARIO = 10077
        INV_PREPARAR_DESPACHO = 10078
        INV_ANULACION_MASIVA = 10079
        INV_IMPRESORAS = 10080
        INV_GENERAR_ANULADOS = 10081
        INV_CONSUMO_PARTIDAS = 10082
        INV_DETALLE_MOVIMIENTO = 10083
        INV_TIPO_CAMBIO = 10084
        INV_BINCARD_COSTO = 10085
        INV_INVENTARIO_UNIDADES = 10086
        INV_INVENTARIO_VALORIZDO = 10087
        INV_KARDEX_ALMACEN = 10088
        INV_LINEA_CONTABLE = 10089
        INV_SOLICITUDES_BANDEJA_APROBACION = 10090
        INV_ANALISIS_MOVIMIENTOS_WF = 10091
        INV_ANALISIS_STOCK_WF = 10092
        INV_ANALISIS_STOCK_SUCURSALES = 10093
        stockALaFecha_inventarios = 10094
        stockalafechaCostos_inventarios = 10095
        stock_inventarios = 10096
        stockcostos_inventarios = 10097
        fichaTecnicaTelas_inventarios = 10098
        caracteristicas_inventarios = 10099
        firmas_inventarios = 10100
        busquedaAvanzada_inventarios = 10101
        trabajadores_inventarios = 10102
        transformaciones_inventarios = 10103
        skuClientes_inventarios = 10104
        maquinarias_inventarios = 10105
        bindCard_inventarios = 10106
        kardexProducto_inventarios = 10107
        kardexProductoCostos_inventarios = 10108
        tomaInventario_inventarios = 10109
        aperturaInvetarioInicial_inventarios = 10110
        inventarioInicial_inventarios = 10111
        requerimientos_inventarios = 10112
        recepcionParteSalida_inventarios = 10113
        separaciones_inventarios = 10114
        analisisSeparacion_inventarios = 10115
        aprobacionOrdenCompra_inventarios = 10116
        ordenCompra_inventarios = 10117
        guiasAutomaticas_inventarios = 10118
        guiasCorporativas_inventarios = 10119
        transferencias_inventarios = 10120
        analisisTransferencias_inventarios = 10121
        Localtransferencias_inventarios = 10122
        ColoresTransferencias_inventarios = 10123
        CurvasTransferencias_inventarios = 10124
        ImportarParametrosTransferencias_inventarios = 10125
        ListarParametrosTransferencias_inventarios = 10126
        CubicajesTransferencias_inventarios = 10127
        IMPRESION_MASIVA_DE_DOCUMENTOS = 10128
        IMPRESION_DE_ETIQUETAS = 10129
        RECALCULAR_DE_STOCK_DE_ALMACENES = 10130
        ''' <summary>
        ''' ALMACEN here is 10131, unrelated to eModulo.ALMACEN (6); several program names also
        ''' repeat with different spellings, e.g. GuiaRemision 10172, GUIA_DE_REMISION 10071 and
        ''' eReg_Guia_Remision 10186, so pick members by their value.
        ''' </summary>
        ALMACEN = 10131
        MOVIMIENTOS_DE_ALMACEN = 10132
        MINIMOS_Y_MAXIMOS_STOCK = 10133
        FAMILIA_DE_PRODUCTOS = 10134
        TRANSPORTISTAS = 10135
        UNIDADES_DE_MEDIDA = 10136
        FAMILIA_CUENTA_CONTABLE_INVENTARIO = 10137
        PARAMETROS = 10138
        LIQUIDACION_SEPARACIONES = 10139
        CatLinea = 10140
        CatCentroCosto = 10141
        CatPlanContable = 10142
        CatPartidas = 10143
        ProRecalcularKardex = 10144
        ConsultaRankingClientes = 10145
        CatProductos = 10146
        Chequera = 10147
        ProvisionCompra = 10148
        AUDITORIA_SFVsSIXAlmacen = 10149
        AUDITORIA_SFvsSI = 10150
        AUDITORIA_MovNoValidos = 10151
        AUDITORIA_MovimientosSaldoCero = 10152
        AUDITORIA_VariacionCostoUnit = 10153
        AUDITORIA_CodigoAjusteCosto = 10154
        AUDITORIA_TransferenciasInconsistentes = 10155
        AUDITORIA_TransferenciaAlmacenes = 10156
        LIQUIDACION_liquidacionVentas = 10157
        LIQUIDACION_liquidacionComodato = 10158
        LIQUIDACION_LiquidacionCaja = 10159
        LIQUIDACION_Regularizacion = 10160
        LIQUIDACION_transferenciaDinero = 10161
        LIQUIDACION_transferenciaCheques = 10162
        LIQUIDACION_Analisis_Distribucion = 10163
        LIQUIDACION_RegistroVentas = 10164
        Liquidacion_RegistroComodato = 10165
        Liquidacion_RegistroDepositosGarantia = 10166
        Liquidacion_RegistroControlActivos = 10167
        RegistroContratoPrestamos = 10168
        EntradaConOC = 10169
        ParteEntrada = 10170
        GuiaIngreso = 10171
        GuiaRemision = 10172
        ParteSalida = 10173
        DevolucionAlmacen = 10174
        OrdenDistribucion = 10175
        AnalisisLiquidacion = 10176
        AnalisisStock = 10177
        Stock = 10178
        SerieDocumentos = 10179
        Clientes = 10180
        ListaPrecios = 10181
        TipoPrecio = 10182
        Vendedores = 10183
        FormaPago = 10184
        Zonas = 10185
        eReg_Guia_Remision = 10186
        eReg_Consignaciones = 10187
        eReg_Liquidacion_de_Consignaciones = 10188
        eCon_Resumen_Ventas = 10189
        eCon_Analisis_de_Ventas = 10190
        eCon_Ventas_por_Vendedor = 10191
        eCon_Ranking_por_Producto = 10192
        eCon_Ranking_por_Cliente = 10193
        eCon_Analisis_de_Puntos = 10194
        eCon_PuntosVencidos = 10195
        eCon_EvaPuntos = 10196
        eMan_Series_Documentos = 10197
        eMan_TarjetaPuntos = 10198
        eMan_TipoTarjetas = 10199
        eMan_Productos = 10200
        eMan_TipoCambio = 10201
        eMan_Vendedores = 10202
        eMan_FormaPago = 10203
        eMan_Cajas = 10204
        eMan_CajasVentas = 10205
        eMan_Clientes = 10206
        LISTA_PRECIOS = 10207
        TIPO_PRECIO = 10208
        CAJAS_REGISTRADORAS = 10209
        TICKET = 10210
        TICKET_LISTA = 10211
        MOVIMIENTO_CAJA = 10212
        CIERRE_CAJA = 10213
        NOTA_CREDITO = 10214
        DEVOLUCION_DINERO = 10215
        LISTA_CONSIGNACIONES = 10216
        LIQUIDAR_CONSIGNACIONES = 10217
        STOCK_DOCUMENTOS = 10218
        ANALISIS_VENTAS = 10219
        COSTO_VENTAS = 10220
        VENTAS_POR_VENDEDOR = 10221
        VENTAS_POR_VENDEDOR_RDC = 10222
        RANKING_POR_PRODUCTOS = 10223
        RANKING_POR_CLIENTE = 10224
        VENTAS_VENDEDOR = 10225
        RankingProducto_gerencial = 10226
        MovimientoCaja_gerencial = 10227
        AnalisisMovimientos_gerencial = 10228
        AnalisisStock_gerencial = 10229
        StockALaFecha_gerencial = 10230
        parteEntradaPosOnline = 10231
        giftCardPosOnline = 10232
        SerieDocumentosPosOnline = 10233
        listaPreciosPosOnline = 10234
        tipoPreciosPosOnline = 10235
        tipoCambioPosOnline = 10236
        Rpl_inventarios = 10237
        Consulta_KPI = 10238
        Corte_Inventario = 10239
        Transferencia_Telas = 10240
        Transferencia_Suministros = 10241
        Man_Interfaces = 10242
        Rep_Auto_Parametro_Maximo = 10243
        Rep_Auto_Analisis_Venta = 10244
        Rep_Auto_Parametro_Tienda_Linea = 10245
        Rep_Auto_Calculo_SOQ = 10246
        Rep_Auto_Maestro_Rutas = 10247
        Rep_Auto_Maestro_Repo = 10248
        Transferencias_Parametros = 10249
        TRF_PreD_Por_Aprobar = 10250
        Man_Canal = 10251
        CruceSaldos_compras = 10252
        btnOT = 10253
        btnOD = 10254
        btnPresupuestadoEjecutado = 10255
        btnHistoricoOP = 10256
        btnAnalisisODs = 10257
        btnRptOD = 10258
        btnRptOP = 10259
        btnReporteColecciones = 10260
        btnFase = 10261
        btnResponsables = 10262
        btnAuditores = 10263
        btnColeccion = 10264
        btnMarcas = 10265
        btnTalleres = 10266
        btnPatronistas = 10267
        btnCaracteristicasProduccion = 10268
        Registro_Asistencia_Manual = 10269
        Datos_Complementarios = 10270
        Asignar_Horario = 10271
        Registrar_Horario = 10272
        RRHH_Division = 10273
        RRHH_Gerencia = 10274
        RRHH_Area = 10275
        RRHH_Cargo = 10276
        HELP_DESK_NC_PENDIENTE_FUSION = 10277
        HELP_DESK_REGISTRO_VENTAS = 10278
        HELP_DESK_VALES_CONSUMO = 10279
        HELP_DESK_ALMACENES = 10280
        HELP_DESK_PRIVILEGIOS_ALMACENES = 10281
        COMERCIAL_MILLAS_BENEFIT = 10282
        COMPRAS_IMPORTACIONES_CERRADAS = 10283
        DATA_MINING_CLIENTES = 10284
        COMPRAS_DETALLE_IMPORTACIONES = 10285
        GIFT_CARD_CORPORATIVO = 10286
        PLANEAMIENTO_BA = 10287
        PLANNER_BA = 10288
        COSTO_BA = 10289
        BRAND_MANAGER_BA = 10290
        ABASTECIMIENTOS_OC_PACKING_LIST = 10291
        CREAR_PT = 10292
        CREAR_TELAS = 10293
        CREAR_AVIOS = 10294
        CREAR_OTROS = 10295
        PROG_CONSULTA_PENDIENTE_X_PAGAR = 10296
        PROG_CONSULTA_SUB_CONTRATO = 10297
        PROG_CONSULTA_ESTADO_CUENTA_X_PAGAR = 10298
        PROG_CONSULTA_EGRESOS_RENDIR = 10299
        PROG_CONSULTA_RANKING_VENTAS = 10300
        SEG_MAN_AREAS_TRABAJO = 10301
        SOLICITUD_OBRA = 10302
        PROG_TRANSACCION_CHEQUERA_CHEQUE_RECIBO_FINANZAS = 10303
        SOLICITUD_OBRA_RECEPCION = 10304
        PROG_TRANSACCION_VOUCHER_EGRESO_FINANZAS = 10305
        Man_Tercero = 10306
        Man_Trabajador = 10307
        Man_Proveedor = 10308
        Tran_Movimiento_Cuenta_Banco_Ingreso = 10309
        Tran_Movimiento_Cuenta_Banco_Egreso = 10310
        Tran_Orden_Compra = 10311
        Tran_Orden_Compra_Desde_SC = 10312
        DOCUMENTOS_RECHAZADOS = 10313
        CONSULTA_MOVIMIENTO_CUENTA_BANCO_FINANZAS = 10314
        REPORTE_DOCUMENTOS_FONDO_GARANTIA = 10315
        REPORTE_REGISTRO_DOCUMENTO = 10316
        MANTENIMIENTO_PROYECTO_FINANZAS = 10317
        MANTENIMIENTO_BANCO_FINANZAS = 10318
        MANTENIMIENTO_CUENTA_BANCO_FINANZAS = 10319
        MANTENIMIENTO_EMPRESA_ADMINISTRADOR = 10320
        MANTENIMIENTO_CAJA_CHICA = 10321
        REPORTE_CHEQUES_FINANZA = 10322
        TRANSACCION_CHEQUE_FIRMA_FINANZAS = 10323
        TRANSACCION_CHEQUE_ENTREGA_FINANZAS = 10324
        Tran_Cheque_Cobro = 10325
        Tran_Compensacion = 10326
        Tran_Provision_Programacion = 10327
        Man_SRI_Concepto_Retencion = 10328
        Man_SRI_Sustento_Comprobante = 10329
        Con_Analisis_Partida_Gasto = 10330
        Tran_Voucher = 10331
        Man_Documento_Administrador = 10332
        Man_Tipo_Identidad = 10333
        Rpt_Documentos_Detraccion = 10334
        Rpt_Balance_Comprobacion = 10335
        Pro_Mayorizar = 10336
        CierrePeriodosContables = 10337
        MantenimientoLibroContableAutomatico = 10338
        MantenimientoTipoCentroCosto = 10339
        MantenimientoCentroCostoEmpresa = 10340
        ConsultaAnalisisCuenta = 10341
        MantenimientoAutorizacion = 10342
        ConsultaAnalisisCuentaAnalitico = 10343
        ConsultaAnalisisCuentaCentroCosto = 10344
        MantenimientoCuentaAutomatica = 10345
        MantenimientoCuentaBanco = 10346
        ComprobanteConsulta = 10347
        ComprobanteConsultaInconsistente = 10348
        MantenimientoPartidaContable = 10349
        CuentaAmarreConsulta = 10350
        ReporteMayorGeneral = 10351
        MantenimientoBuenContribuyente = 10352
        MANTENIMIENTO_DE_CLIENTES = 10353
        MANTENIMIENTO_DE_MARCAS = 10354
        MANTENIMIENTO_DE_FORMA_PAGO_VENTA = 10355
        MANTENIMIENTO_DE_ALMACENES = 10356
        MANTENIMIENTO_DE_MOVIMIENTOS_ALMACEN = 10357
        MANTENIMIENTO_CATEGORIA_LINEA_SUBLINEA = 10358
        LIQUIDACION_CuentaCorriente = 10359
        LIQUIDACION_Adelantos = 10360
        RankingCliente_gerencial = 10361
    End Enum

    ''' <summary>
    ''' Installation credentials that the code switches on (see CredencialSistema).
    ''' </summary>
    Public Enum eCredencial
        ''' <summary>
        ''' Values run 1 to 8 with none skipped; CredencialSistema yields 0 when unset and can yield
        ''' numbers with no member, so a Select Case on this enum needs a Case Else for those.
        ''' </summary>
        T = 1
        EQUI = 2
        CX = 3
        SPOS2 = 4
        StandardPos = 5
        PuntoDeVenta = 6
        Dalremex = 7
        Localizacion = 8
    End Enum

    ''' <summary>
    ''' A separate enum from eCredencial with values 101 to 103, so CredencialSistema, typed
    ''' eCredencial, cannot be compared with these members without converting both sides to Integer;
    ''' a "credencial_sistema" setting of 101 is read back as an eCredencial with no name.
    ''' </summary>
    Public Enum CredencialSista_
        SOLURED_Mobile = 101
        SoluRed_Old = 102
        SOLURED_CHATBOT = 103
    End Enum

    ''' <summary>
    ''' Search kinds of Busqueda_Nuevo_DAO.Obtener. 17 and 54 are skipped, since that method
    ''' matches those numbers itself.
    ''' </summary>
    Public Enum eBusqueda_Nuevo
        ''' <summary>
        ''' Values run from 1 to 59, so the next unused number for a new kind is 60, and 17 and 54
        ''' must stay unused.
        ''' </summary>
        Producto = 1
        Trabajador = 2
        Auxiliar = 3
        ''' <summary>
        ''' Related names are separate kinds with their own numbers: Vendedor 4 and Vendedor_web 30;
        ''' Producto 1, ProductoFinal 26 and ProductoServicio 34; Centro_Costo 6 and
        ''' centro_costo_negocio 53.
        ''' </summary>
        Vendedor = 4
        Produccion = 5
        ''' <summary>
        ''' Produccion here is 5, unrelated to eModulo.Produccion (5002).
        ''' </summary>
        Centro_Costo = 6
        ''' <summary>
        ''' Almacen (7) and Almacen_sin_stock (24) are distinct kinds, as are Movimientos (19) and
        ''' Movimientos_sustento (25).
        ''' </summary>
        Almacen = 7
        Area_trabajo = 8
        Alumno = 9
        Proyecto = 10
        Partida = 11
        Documento = 12
        conceptos = 13
        CuentaContable = 14
        Ubigeo = 15
        tipo_sustento = 16
        Concepto_Retenciones = 18
        Movimientos = 19
        maes_seg = 20
        codigonaturaleza = 21
        codigofuncion = 22
        codigotransportista = 23
        Almacen_sin_stock = 24
        Movimientos_sustento = 25
        ProductoFinal = 26
        Transacciones = 27
        Anexos = 28
        TipoAnexo = 29
        Vendedor_web = 30
        idpersona = 31
        Moneda = 32
        tipoventa = 33
        ProductoServicio = 34
        Usuario = 35
        Forma_Pago = 36
        Sucursal = 37
        LugarEntrega = 38
        idmaquinaria = 39
        iddistribucion = 40
        idcluster = 41
        idcanal = 42
        idtipo_negocio = 43
        idtipo_cliente = 44
        idgarantia = 45
        idzona = 46
        idruta = 47
        idmodulo = 48
        idplantilla = 49
        idprecio = 50
        idlista = 51
        idfactor = 52
        centro_costo_negocio = 53
        ''' <summary>
        ''' 54 is skipped just before this member, so local is 55 rather than 54.
        ''' </summary>
        local = 55
        marca = 56
        lineas = 57
        Item = 58
        Cod_Lista = 59
    End Enum

End Module
