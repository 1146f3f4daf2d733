' Loads sales, tax, exchange-rate, accounting-book, company and branch settings from the business
' layer into this form's DataTables and into the AppSettings collection, where other code reads
' them back as string keys. Some steps rely on earlier writes: SaveCertificadoPFX reads the
' "CERTIFICADO" path that Empresa sets just before calling it, and the voucher, clearance and
' branch loaders read "idsucursal". The quick-sale button passes the cached tables to a new sale
' window, so the loaders have to run before that click for the window to receive filled data.
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessLogic
Imports System.Configuration

Partial Public Class Main_Pos_Oline
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Private TB_Empresa As DataTable = New DataTable
    Private TBFormaPagoVenta As DataTable = New DataTable
    Private TBPuntosSucursales As DataTable = New DataTable
    Private TBPromociones As DataTable = New DataTable
    Private TBLiquidaciones As DataTable = New DataTable

    ''' <summary>
    ''' The four voucher tables are filled by valesAutomaticos and handed unchanged to the
    ''' quick-sale window.
    ''' </summary>
    Private TBValesAutomaticos As DataTable = New DataTable
    Private TBValesXAplicar As DataTable = New DataTable
    Private TBValesXAplicarCategoria As DataTable = New DataTable
    Private TBValesXAplicarTemporada As DataTable = New DataTable
    Private TBTipoCambio As DataTable = New DataTable
    Private BE_Tipo_Cambio As Tipo_Cambio_BE = New Tipo_Cambio_BE
    Private BE_Pto_Vta As ParametroComercialVenta_BE = New ParametroComercialVenta_BE
    Private BE_Lta_Prec As ListaPrecio_BE = New ListaPrecio_BE
    Dim BLPuntos As Puntos_BL = New Puntos_BL()
    Dim BEPuntos As Puntos_BE = New Puntos_BE()
    Dim BLParametrosPuntos As ParametrosPuntos_BL = New ParametrosPuntos_BL()
    Dim BEParametrosPuntos As ParametrosPuntos_BE = New ParametrosPuntos_BE()
    Dim BLFormaPagoComercial As FormaPagoComercial_BL = New FormaPagoComercial_BL
    Dim TbArchivos As DataTable = New DataTable
    ''' <summary>
    ''' Holds a copy of the credit-card payment-form list made in ActualizarImagenesTarjeta, and is
    ''' passed to the sale window as TBTarjeta.
    ''' </summary>
    Dim TbImages As DataTable = New DataTable
    Dim TbValidar As DataTable = New DataTable
    Dim TBRecibirColas As DataTable = New DataTable
    Dim BEAsincrono As DocumentoVentaAsincrono_BE = New DocumentoVentaAsincrono_BE()
    Dim BLAsincrono As DocumentoVentaAsincrono_BL = New DocumentoVentaAsincrono_BL()
    Dim mINI As New cIniArray
    Private WithEvents TimerEnvioVentas As System.Windows.Forms.Timer = New Timer
    Private WithEvents TimerEnvioGuias As System.Windows.Forms.Timer = New Timer
    Dim procesoEnvioVentasActivo As Boolean = False
    Dim procesoColasLocalesActivo As Boolean = False
    Dim procesoEnvioGuiasActivo As Boolean = False

    Public Sub New()
        ' Skins are registered and enabled before InitializeComponent so the bonus skins already
        ' exist when the designer code builds and styles the controls.
        DevExpress.Skins.SkinManager.Default.RegisterAssembly(GetType(DevExpress.UserSkins.BonusSkins).Assembly)
        DevExpress.Skins.SkinManager.EnableFormSkins()
        InitializeComponent()
    End Sub

#Region "Funcionalidad"
    ''' <summary>
    ''' Runs four queries keyed by the "idsucursal" setting: active vouchers, and the voucher
    ''' application rules in general, by category and by season.
    ''' </summary>
    Public Sub valesAutomaticos()
        Dim BLValeAut As New ValeAutomatico_BL()
        TBValesAutomaticos = BLValeAut.ValesAutomaticosVigentes(System.Configuration.ConfigurationManager.AppSettings("idsucursal"))
        TBValesXAplicar = BLValeAut.ValesAutomaticosAplicacion(System.Configuration.ConfigurationManager.AppSettings("idsucursal"))
        TBValesXAplicarCategoria = BLValeAut.ValesAutomaticosAplicacionCategoria(System.Configuration.ConfigurationManager.AppSettings("idsucursal"))
        TBValesXAplicarTemporada = BLValeAut.ValesAutomaticosAplicacionTemporada(System.Configuration.ConfigurationManager.AppSettings("idsucursal"))

        ' If there is at least one active voucher but no category rules, the category table is
        ' replaced by the ValesAutomaticosSiembraCategoria result. For example, 2 active vouchers
        ' and 0 category rows trigger it. With 0 active vouchers the empty table is kept and no
        ' fallback query runs.
        If TBValesXAplicarCategoria.Rows.Count = 0 And TBValesAutomaticos.Rows.Count > 0 Then
            TBValesXAplicarCategoria = BLValeAut.ValesAutomaticosSiembraCategoria(System.Configuration.ConfigurationManager.AppSettings("idsucursal"))
        End If
        ' Same fallback as the category case, but for season rules, checked on its own, so either
        ' table can be replaced without the other.
        If TBValesXAplicarTemporada.Rows.Count = 0 And TBValesAutomaticos.Rows.Count > 0 Then
            TBValesXAplicarTemporada = BLValeAut.ValesAutomaticosSiembraTemporada(System.Configuration.ConfigurationManager.AppSettings("idsucursal"))
        End If

    End Sub
    Public Sub PromocionesCampanias()
        TBPromociones = PromocionesCampanias_BL.traerCampanias()
    End Sub

    Public Sub Liquidaciones()
        Dim TBL As New Liquidaciones_BL
        TBLiquidaciones = TBL.traerLiquidacionesAbiertasPorMarca(System.Configuration.ConfigurationManager.AppSettings("idsucursal"))
        ' Also fills codigo_marca_sucursal, which btnVentaRapida_ItemClick passes to the sale
        ' window along with the clearance table.
        codigo_marca_sucursal = Sucursal_BL.traerMarcaPorSucursal(System.Configuration.ConfigurationManager.AppSettings("idsucursal"))
    End Sub

    Public Sub parametrosPuntos()
        ' Only the exact value "S" loads points settings. Otherwise BEParametrosPuntos and
        ' TBPuntosSucursales keep whatever they held before, which on first use is a new empty
        ' entity and an empty table.
        If System.Configuration.ConfigurationManager.AppSettings("flag_pago_puntos") = "S" Then
            BEParametrosPuntos = BLParametrosPuntos.traerParametros()
            TBPuntosSucursales = BLParametrosPuntos.traerSucursales()
        End If
    End Sub

    Public Sub Tasa_IGV()
        Dim TB_Tasa_IGV As New DataTable
        TB_Tasa_IGV = Parametro_BL.Lista_CB_Tasa_IGV()
        Dim DR() As DataRow
        ' The filter is built from the current clock, e.g. "anio=<this year> and mes=<this
        ' month>", so the rate follows the month the code runs in.
        DR = TB_Tasa_IGV.Select("anio=" & Now.Year & " and mes=" & Now.Month)
        For Each dr1 As DataRow In DR
            ' Each matching row overwrites "igv", so with several matches the last one returned
            ' wins. With no match the key keeps its previous value.
            System.Configuration.ConfigurationManager.AppSettings.Set("igv", dr1("tasa_igv"))
        Next
    End Sub

    Public Sub parametrosEmpresa()
        Dim BE_Parametros_Empresa As New Hashtable
        BE_Parametros_Empresa = Parametro_BL.parametrosPorEmpresa()
        ' The three flags are copied from the hashtable by key name, so the keys must match the
        ' ones the business layer puts in it.
        System.Configuration.ConfigurationManager.AppSettings.Set("flag_tiene_pos", BE_Parametros_Empresa.Item("flag_tiene_pos"))
        System.Configuration.ConfigurationManager.AppSettings.Set("flag_tiene_ticket", BE_Parametros_Empresa.Item("flag_tiene_ticket"))
        System.Configuration.ConfigurationManager.AppSettings.Set("flag_numerador_caja", BE_Parametros_Empresa.Item("flag_numerador_caja"))
    End Sub

    Public Sub motivoAnulacionPos()
        Dim BE_Parametros_Pto_Vta As New ParametroComercialVenta_BE()
        BE_Parametros_Pto_Vta = ParametroComercialVenta_BL.Obtener(False)
        System.Configuration.ConfigurationManager.AppSettings.Set("motivo_anulacion_pos", BE_Parametros_Pto_Vta.Motivo_Anulacion)
    End Sub
    '***************************************************************************
    'Fecha:          22-09-2017
    'Descripcion:    Asigna el Tipo de Cambio al día al programa
    '***************************************************************************
    Public Sub Tipo_Cambio()
        ' Reads the rate for currency code "02" for today's date.
        BE_Tipo_Cambio = Tipo_Cambio_BL.Obtener("02", Now.Date)
        ' A zero commercial rate means no rate was found for today, so TipoCambioCero first
        ' replaces it with the latest rate of the year. For example, if today gives 0 and the
        ' latest "02" row holds 3.75, BE_Tipo_Cambio becomes 3.75 before the settings below are
        ' written.
        If CDbl(BE_Tipo_Cambio.Tipo_Cambio_Comercial) = 0.0 Then
            TipoCambioCero()
            ' If TipoCambioCero found no row, BE_Tipo_Cambio is still 0 and IIf falls back to the
            ' Tipo_Cambio_Comercial and TC_Venta members. IIf evaluates both arms, but both are
            ' plain reads.
            System.Configuration.ConfigurationManager.AppSettings.Set("tipo_cambio_pos", IIf(BE_Tipo_Cambio.Tipo_Cambio_Comercial = 0, Tipo_Cambio_Comercial, BE_Tipo_Cambio.Tipo_Cambio_Comercial))
            System.Configuration.ConfigurationManager.AppSettings.Set("tipo_cambio_venta", IIf(BE_Tipo_Cambio.TC_Venta = 0, TC_Venta, BE_Tipo_Cambio.TC_Venta))
            ' The commercial rate is stored both in AppSettings and in My.Settings.tipo_cambio, so
            ' code that reads either source sees the same value.
            My.Settings.tipo_cambio = IIf(BE_Tipo_Cambio.Tipo_Cambio_Comercial = 0, Tipo_Cambio_Comercial, BE_Tipo_Cambio.Tipo_Cambio_Comercial)
        Else
            System.Configuration.ConfigurationManager.AppSettings.Set("tipo_cambio_pos", IIf(BE_Tipo_Cambio.Tipo_Cambio_Comercial = 0, Tipo_Cambio_Comercial, BE_Tipo_Cambio.Tipo_Cambio_Comercial))
            System.Configuration.ConfigurationManager.AppSettings.Set("tipo_cambio_venta", IIf(BE_Tipo_Cambio.TC_Venta = 0, TC_Venta, BE_Tipo_Cambio.TC_Venta))
            My.Settings.tipo_cambio = IIf(BE_Tipo_Cambio.Tipo_Cambio_Comercial = 0, Tipo_Cambio_Comercial, BE_Tipo_Cambio.Tipo_Cambio_Comercial)
        End If

    End Sub

    Public Sub TipoCambioCero()
        ' Lists this year's rates and keeps only currency "02". The last row the filter returns is
        ' treated as the most recent, so the method depends on the order Listar_Ultimo_TC
        ' delivers.
        TBTipoCambio = Tipo_Cambio_BL.Listar_Ultimo_TC(DateAndTime.Year(Now.Date))
        Dim DR() As DataRow
        DR = TBTipoCambio.Select("codigo_moneda='02'")
        If Not DR.Length = 0 Then
            ' Both the member fields and BE_Tipo_Cambio are updated. Tipo_Cambio then prefers the
            ' entity value and keeps the members as its fallback.
            Tipo_Cambio_Comercial = CDec(DR(DR.Length - 1)("tipo_cambio_comercial"))
            TC_Venta = CDec(DR(DR.Length - 1)("tc_venta"))
            BE_Tipo_Cambio.Tipo_Cambio_Comercial = Tipo_Cambio_Comercial
            BE_Tipo_Cambio.TC_Venta = TC_Venta
        End If
    End Sub

    Public Sub Libro_Automatico()
        Dim BE_Libro_Contable As New Libro_Contable_BE.DetalleBE
        ' Each book is looked up by its exact description text, and its code is stored under its
        ' own key. A description that doesn't match exactly leaves that key holding whatever
        ' Obtener_Detalles returns for it.
        BE_Libro_Contable = Libro_Contable_BL.Obtener_Detalles("COMPENSACIONES")
        System.Configuration.ConfigurationManager.AppSettings.Set("codigo_libro_compensacion", BE_Libro_Contable.Codigo_Libro)
        BE_Libro_Contable = Libro_Contable_BL.Obtener_Detalles("REGISTRO DE COMPRAS")
        System.Configuration.ConfigurationManager.AppSettings.Set("codigo_libro_compra", BE_Libro_Contable.Codigo_Libro)
        BE_Libro_Contable = Libro_Contable_BL.Obtener_Detalles("REGISTRO DE HONORARIOS")
        System.Configuration.ConfigurationManager.AppSettings.Set("codigo_libro_honorario", BE_Libro_Contable.Codigo_Libro)
        BE_Libro_Contable = Libro_Contable_BL.Obtener_Detalles("CAJA Y BANCOS - EGRESOS")
        System.Configuration.ConfigurationManager.AppSettings.Set("codigo_libro_egreso", BE_Libro_Contable.Codigo_Libro)
        BE_Libro_Contable = Libro_Contable_BL.Obtener_Detalles("REGISTRO DE VENTAS")
        System.Configuration.ConfigurationManager.AppSettings.Set("codigo_libro_venta", BE_Libro_Contable.Codigo_Libro)
        BE_Libro_Contable = Libro_Contable_BL.Obtener_Detalles("CAJA Y BANCOS - INGRESOS")
        System.Configuration.ConfigurationManager.AppSettings.Set("codigo_libro_ingreso", BE_Libro_Contable.Codigo_Libro)
        BE_Libro_Contable = Libro_Contable_BL.Obtener_Detalles("CAJA Y BANCOS - TRANSFERENCIAS")
        System.Configuration.ConfigurationManager.AppSettings.Set("codigo_libro_transferencia", BE_Libro_Contable.Codigo_Libro)
        BE_Libro_Contable = Libro_Contable_BL.Obtener_Detalles("LETRAS POR PAGAR")
        System.Configuration.ConfigurationManager.AppSettings.Set("codigo_libro_letra_x_pagar", BE_Libro_Contable.Codigo_Libro)
        BE_Libro_Contable = Libro_Contable_BL.Obtener_Detalles("DOCUMENTOS ANULADOS")
        System.Configuration.ConfigurationManager.AppSettings.Set("codigo_libro_anulado", BE_Libro_Contable.Codigo_Libro)

        ' Automatic entries for voided documents are turned on ("S") only when the system
        ' credential is EQUI, and every other credential gets "N". The indexer assignment has the
        ' same effect as Set.
        If General.CredencialSistema = General.eCredencial.EQUI Then
            System.Configuration.ConfigurationManager.AppSettings("flag_asiento_auto_anulado") = "S"
        Else
            System.Configuration.ConfigurationManager.AppSettings("flag_asiento_auto_anulado") = "N"
        End If
    End Sub


    Public Sub MyHandler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)

    End Sub

    Public Sub Empresa()
        Dim MCU As New Mantenimientos.Win.CambioClave
        Dim BE_Empresa As New Empresa_BE
        ' Loads the company named by the "idempresa" setting and copies its contact, tax and
        ' electronic-invoicing data into AppSettings.
        BE_Empresa = BusinessLogic.Empresa_BL.Obtener(CInt(ConfigurationManager.AppSettings("idempresa")), False, True)
        System.Configuration.ConfigurationManager.AppSettings.Set("direccion_empresa", BE_Empresa.Direccion)
        System.Configuration.ConfigurationManager.AppSettings.Set("telefono_empresa", BE_Empresa.Telefono)
        System.Configuration.ConfigurationManager.AppSettings.Set("cabecera_reporte_empresa", BE_Empresa.Cabecera_Reporte)
        System.Configuration.ConfigurationManager.AppSettings.Set("ruc_empresa", BE_Empresa.RUC)

        System.Configuration.ConfigurationManager.AppSettings.Set("idsucursal_fiscal", BE_Empresa.idsucursal_fiscal)
        System.Configuration.ConfigurationManager.AppSettings.Set("idsucursal_cd", BE_Empresa.idsucursal_cd)

        System.Configuration.ConfigurationManager.AppSettings.Set("RazonSocialEmisor", BE_Empresa.Empresa)
        System.Configuration.ConfigurationManager.AppSettings.Set("NombreComercialEmisor", BE_Empresa.Empresa)
        System.Configuration.ConfigurationManager.AppSettings.Set("RucEmisor", BE_Empresa.RUC)
        System.Configuration.ConfigurationManager.AppSettings.Set("RISunat", BE_Empresa.RISunat)
        ' The certificate path is a fixed folder plus the certificate file name stored for the
        ' company. SaveCertificadoPFX later reads this key, so it must be set before that call.
        System.Configuration.ConfigurationManager.AppSettings.Set("CERTIFICADO", "C:\\Torberio-Data\\CPE\\" & BE_Empresa.Certificado_Nombre)
        System.Configuration.ConfigurationManager.AppSettings.Set("CERTIFICADOCLAVE", BE_Empresa.Certificado_Clave)
        System.Configuration.ConfigurationManager.AppSettings.Set("DIRECCION_FISCAL1", BE_Empresa.DIRECCION_FISCAL1)
        System.Configuration.ConfigurationManager.AppSettings.Set("DIRECCION_FISCAL2", BE_Empresa.DIRECCION_FISCAL2)
        ' When electronic invoicing is "1" and idempresa is 4, both issuer-name keys are
        ' overwritten with a fixed name in place of the company name set above.
        If ConfigurationManager.AppSettings("IsFacElectronica").Equals("1") Then
            If ConfigurationManager.AppSettings("idempresa") = 4 Then
                System.Configuration.ConfigurationManager.AppSettings.Set("RazonSocialEmisor", "MODAS EJEMPLO SAC")
                System.Configuration.ConfigurationManager.AppSettings.Set("NombreComercialEmisor", "MODAS EJEMPLO SAC")
            End If
        End If

        ActualizarImagenesTarjeta()

        ' The certificate is written only when the company record carries certificate bytes. The
        ' folders that SaveCertificadoPFX creates are not made otherwise.
        If BE_Empresa.Certificado_pfx IsNot Nothing Then
            SaveCertificadoPFX(BE_Empresa.Certificado_pfx)
        End If

    End Sub

    Private Sub ActualizarImagenesTarjeta()
        Dim TARJETAS_LOCAL As String = ConfigurationManager.AppSettings("TARJETASPATH")
        Dim CERTIFICADO_LOCAL As String = ConfigurationManager.AppSettings("CERTIFICADOPATH")
        Dim filename As String = String.Empty
        Dim TB_Forma_Pago_Imagen As DataTable
        ' The empty arguments list every card payment form without image data. Images are fetched
        ' one at a time below, and only for codes that have no local file.
        Dim TB_Forma_Pago As DataTable = BLFormaPagoComercial.Listar_Todos_Tarjetas_Credito("", "")
        If Not System.IO.Directory.Exists(TARJETAS_LOCAL) Then
            System.IO.Directory.CreateDirectory(TARJETAS_LOCAL)
        End If
        For Each dr As DataRow In TB_Forma_Pago.Rows
            ' Looks for "<codigo_forma_pagoventa>.JPG" in the "TARJETASPATH" folder. Windows file
            ' names ignore case, so the ".jpg" file written below counts as present on the next
            ' run and is not downloaded again.
            Dim Exist As Boolean = My.Computer.FileSystem.FileExists(TARJETAS_LOCAL + "\\" & dr.Item("codigo_forma_pagoventa") & ".JPG")
            If Exist = False Then
                ' Queries again with "S" and a filter on that one code to get the image column.
                ' The first returned row supplies the file name and bytes.
                TB_Forma_Pago_Imagen = BLFormaPagoComercial.Listar_Todos_Tarjetas_Credito("S", " codigo_forma_pagoventa ='" & dr.Item("codigo_forma_pagoventa") & "'")
                filename = TB_Forma_Pago_Imagen.Rows(0).Item("codigo_forma_pagoventa").ToString() & ".jpg"
                ' A row with no stored image (DBNull) writes no file, so that code is queried
                ' again each time this method runs.
                If Not IsDBNull(TB_Forma_Pago_Imagen.Rows(0).Item("imagen")) Then System.IO.File.WriteAllBytes(TARJETAS_LOCAL + "\\" + filename, TB_Forma_Pago_Imagen.Rows(0).Item("imagen"))
            End If
        Next

        If Not System.IO.Directory.Exists(CERTIFICADO_LOCAL) Then
            System.IO.Directory.CreateDirectory(CERTIFICADO_LOCAL)
        End If

        ' Copy gives the sale window its own table, separate from the one this query returned.
        TbImages = TB_Forma_Pago.Copy

    End Sub


    Private Sub SaveCertificadoPFX(CertificadoPFX As Byte())
        ' Besides the certificate path, reads six output folder paths plus the certificate folder,
        ' and creates each one that is missing before the file write.
        Dim CERTIFICADO As String = ConfigurationManager.AppSettings("CERTIFICADO")
        Dim SPMLine As String = ConfigurationManager.AppSettings("SPMLog")
        Dim XMLLine As String = ConfigurationManager.AppSettings("XML")
        Dim PDFLine As String = ConfigurationManager.AppSettings("PDF")
        Dim ZIPLine As String = ConfigurationManager.AppSettings("ZIP")
        Dim PDFTOPRINT As String = ConfigurationManager.AppSettings("PDFTOPRINT")
        Dim PROCESADO As String = ConfigurationManager.AppSettings("PROCESADO")
        Dim CERTIFICADO_LOCAL As String = ConfigurationManager.AppSettings("CERTIFICADOPATH")

        If Not System.IO.Directory.Exists(SPMLine) Then
            System.IO.Directory.CreateDirectory(SPMLine)
        End If
        If Not System.IO.Directory.Exists(XMLLine) Then
            System.IO.Directory.CreateDirectory(XMLLine)
        End If
        If Not System.IO.Directory.Exists(PDFLine) Then
            System.IO.Directory.CreateDirectory(PDFLine)
        End If
        If Not System.IO.Directory.Exists(ZIPLine) Then
            System.IO.Directory.CreateDirectory(ZIPLine)
        End If
        If Not System.IO.Directory.Exists(PDFTOPRINT) Then
            System.IO.Directory.CreateDirectory(PDFTOPRINT)
        End If
        If Not System.IO.Directory.Exists(PROCESADO) Then
            System.IO.Directory.CreateDirectory(PROCESADO)
        End If
        If Not System.IO.Directory.Exists(CERTIFICADO_LOCAL) Then
            System.IO.Directory.CreateDirectory(CERTIFICADO_LOCAL)
        End If

        ' An existing certificate file is left as it is, even if the stored bytes differ. Only a
        ' missing file is written.
        Dim Exist As Boolean = My.Computer.FileSystem.FileExists(CERTIFICADO)
        If Exist = False Then
            ' Creates the parent folder of the resolved certificate path, which can differ from
            ' "CERTIFICADOPATH", so the write can't fail for a missing directory.
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(CERTIFICADO)))
            System.IO.File.WriteAllBytes(CERTIFICADO, CertificadoPFX)
        End If

    End Sub

    Private Sub btnCotizaciones_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs)

    End Sub

    Private Sub btnVentaRapida_ItemClick(sender As System.Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnVentaRapida.ItemClick
        Dim Frm As New Mantenimientos.Win.VentaRapidaRetail()
        ' DataTables are reference types, so the window shares these table objects. A later reload
        ' that assigns a new table to a field here does not reach a window that is already open.
        Frm.BEParametrosPuntos = Me.BEParametrosPuntos
        Frm.TBFormaPagoVenta = Me.TBFormaPagoVenta
        Frm.TBPuntosSucursales = Me.TBPuntosSucursales
        Frm.TBPromociones = Me.TBPromociones
        Frm.TBLiquidaciones = Me.TBLiquidaciones
        Frm.codigo_marca_sucursal = codigo_marca_sucursal
        Frm.TBValesAutomaticos = TBValesAutomaticos
        Frm.TBValesXAplicar = TBValesXAplicar
        Frm.TBValesXAplicarCategoria = TBValesXAplicarCategoria
        Frm.TBValesXAplicarTemporada = TBValesXAplicarTemporada
        Frm.TBTarjeta = TbImages

        ' The module id 30 is set on the window before it is shown.
        Frm.IdModulo = 30
        If Frm.Visible Then
            Frm.Focus()
        Else
            Frm.Show()
        End If
    End Sub

    Public Sub Pto_Vta()
        Dim MCU As New Mantenimientos.Win.ParametrosComercialVentaEdit
        MCU.Pto_Vta()
        Dim BLFormaPago As New FormaPagoComercial_BL
        ' Loads the POS payment forms into TBFormaPagoVenta, which the quick-sale window also
        ' receives.
        TBFormaPagoVenta = BLFormaPago.ListarTodosPos()
        Dim BE_Empresa As Empresa_BE
        Dim BE_Sucursal As Sucursal_BE
        Dim DR() As DataRow
        Dim DR1() As DataRow

        ' Each payment form flagged as a gift card overwrites "codigo_gift_card_pos", so the last
        ' flagged row wins. With none, the key keeps its previous value.
        DR = TBFormaPagoVenta.Select("flag_gift_card='S'")
        For Each drFormaPago As DataRow In DR

            System.Configuration.ConfigurationManager.AppSettings.Set("codigo_gift_card_pos", drFormaPago("codigo_forma_pagoventa"))

        Next

        BE_Empresa = New Empresa_BE
        ' Unlike Empresa, this overload is called without the third argument, and only the RUC and
        ' company name are copied.
        BE_Empresa = BusinessLogic.Empresa_BL.Obtener(CInt(ConfigurationManager.AppSettings("idempresa")), False)
        System.Configuration.ConfigurationManager.AppSettings.Set("ruc_pos", BE_Empresa.RUC)
        System.Configuration.ConfigurationManager.AppSettings.Set("razon_social_pos", BE_Empresa.Empresa)

        'VALIDAR TIPO DE SUCURSAL'
        BE_Sucursal = New Sucursal_BE
        BE_Sucursal = Sucursal_BL.traerSucursalPorID(System.Configuration.ConfigurationManager.AppSettings("idsucursal"))
        System.Configuration.ConfigurationManager.AppSettings.Set("idtipo_sucursal", BE_Sucursal.tipo_sucursal)
        ' In VB, comparing a String to Nothing is also true for an empty string, so both a null
        ' and an empty filter flag store String.Empty.
        If BE_Sucursal.flag_filtro_marca = Nothing Then
            System.Configuration.ConfigurationManager.AppSettings.Set("flag_filtro_marca", String.Empty)
        Else
            System.Configuration.ConfigurationManager.AppSettings.Set("flag_filtro_marca", BE_Sucursal.flag_filtro_marca)
        End If

        ' Branch type 4 stores True under "sucursal_concesionario" and shows BarButtonItem2. Every
        ' other type stores False and hides it. The Boolean is stored as its string form, "True"
        ' or "False".
        If BE_Sucursal.tipo_sucursal = 4 Then
            System.Configuration.ConfigurationManager.AppSettings.Set("sucursal_concesionario", True)
            BarButtonItem2.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        Else
            System.Configuration.ConfigurationManager.AppSettings.Set("sucursal_concesionario", False)
            BarButtonItem2.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        End If


        'CodigoNotaVenta
        Dim TBDocumento As New DataTable
        ' The query is already filtered on flag_notaventa='S', and Select applies the same filter
        ' again. If several documents match, the last one sets "codigo_notaventa".
        TBDocumento = TelviZo.BusinessLogic.Documento_BL.Listar_Todos("flag_notaventa='S'")
        DR1 = TBDocumento.Select("flag_notaventa='S'")
        For Each drDocumento As DataRow In DR1

            System.Configuration.ConfigurationManager.AppSettings.Set("codigo_notaventa", drDocumento("codigo_documento"))

        Next
    End Sub

    Public Sub Lista_Precios()
        'Fecha:    09-12-2017
        'Descripcion:   Obtiene el codigo de moneda asociado a la lista de precio, el cual sera usado para tipo cambio
        BE_Lta_Prec = ListaPrecio_BL.Obtener_Cabecera(ConfigurationManager.AppSettings("idlista"))
        ' The editable-price and editable-discount flags and the currency code come from the
        ' header of the list named in "idlista".
        System.Configuration.ConfigurationManager.AppSettings.Set("flag_precio_editable", BE_Lta_Prec.Flag_Precio_Editable)
        System.Configuration.ConfigurationManager.AppSettings.Set("flag_descuento_editable", BE_Lta_Prec.Flag_Descuento_Editable)
        System.Configuration.ConfigurationManager.AppSettings.Set("codigo_moneda", BE_Lta_Prec.Codigo_Moneda)
    End Sub

#End Region

End Class
