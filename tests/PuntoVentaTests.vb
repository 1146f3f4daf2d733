Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms
Imports DevExpress.XtraBars
Imports Mantenimientos.Win
Imports TelviZo.Asincrono
Imports TelviZo.BusinessEntities
Imports Xunit

''' <summary>
''' A store of its own in the LOCAL stand-in database for one test: a user with the accesses given,
''' a company, a branch, its parameters, price list, cash registers, a card with its image, a
''' promotion, a liquidation, an automatic voucher and a cross promotion; the settings of the run
''' point at it. The rows every store shares (IGV rate of the month, sales book, exchange rate of
''' the day before) are added once.
''' </summary>
Public Class TiendaDePrueba
    ''' <summary>
    ''' Code of the user the constructor creates, "PV" followed by the store number, for example
    ''' "PV123456".
    ''' </summary>
    Public ReadOnly Usuario As String
    ''' <summary>
    ''' The same random number n serves as company, branch and brand id, so the three below always
    ''' equal each other.
    ''' </summary>
    Public ReadOnly IdEmpresa As Integer
    Public ReadOnly IdSucursal As Integer
    Public ReadOnly CodigoMarca As Integer
    ''' <summary>
    ''' Payment-form code "T" plus the last two digits of n; the card image is saved under this
    ''' name.
    ''' </summary>
    Public ReadOnly Tarjeta As String
    ''' <summary>
    ''' Folder of this store under the test run's base directory; every path setting the constructor
    ''' writes points inside it.
    ''' </summary>
    Public ReadOnly Carpeta As String

    ''' <summary>
    ''' Shared across stores so that numbers drawn in quick succession do not repeat a seed.
    ''' </summary>
    Private Shared ReadOnly Azar As New Random()

    ''' <summary>
    ''' Cajas is the number of registers to create, zero included; each entry of Programas becomes a
    ''' program access under module 30, and each entry of Modulos becomes a module access with code
    ''' 0.
    ''' </summary>
    Public Sub New(ByVal Cajas As Integer, ByVal Programas As Integer(), ByVal Modulos As Integer())
        SqlServerStandIn.Iniciar()
        ' n lies in 100000–999998 and is reused as the key of the company, branch, price list,
        ' promotions and voucher, so one store's rows do not collide with another's.
        Dim n As Integer = Azar.Next(100000, 999999)
        Usuario = "PV" & n
        IdEmpresa = n
        IdSucursal = n
        CodigoMarca = n
        ' For example, n = 123456 gives "T56"; two stores with the same last two digits share one
        ' payment-form row, because its insert is skipped when the code exists.
        Tarjeta = "T" & (n Mod 100).ToString("00")
        ' For example, BaseDirectory\Tiendas\123456.
        Carpeta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tiendas", CStr(n))

        Ejecutar("INSERT INTO sys_usuarios (codigo_usuario,nombre,codigo_estado) VALUES (@u,@nombre,'01')", "@u", Usuario, "@nombre", "Cajero " & n)
        Ejecutar("INSERT INTO sys_usuarios_empresas (codigo_usuario,idempresa) VALUES (@u,@n)", "@u", Usuario, "@n", n)
        Ejecutar("INSERT INTO erp_acceso (tipo,codigo_usuario) VALUES ('U',@u)", "@u", Usuario)
        ' Reads back the generated idacceso through the user code, which is unique to this store,
        ' so the access details below hang off this user's header.
        Dim IdAcceso As Integer = Ejecutar("SELECT idacceso FROM erp_acceso WHERE codigo_usuario=@u", "@u", Usuario)
        For Each Programa As Integer In Programas
            ' Each program is granted in module 30, which is the module id the point-of-sale
            ' windows report.
            Ejecutar("INSERT INTO erp_acceso_det (idacceso,codigo,idmodulo) VALUES (@a,@p,30)", "@a", IdAcceso, "@p", Programa)
        Next
        For Each Modulo As Integer In Modulos
            ' Module grants use code 0, matching the Tag 0 of a module card in the launcher.
            Ejecutar("INSERT INTO erp_acceso_det (idacceso,codigo,idmodulo) VALUES (@a,0,@m)", "@a", IdAcceso, "@m", Modulo)
        Next

        ' The company name "TIENDA n" is the title the point-of-sale window takes, and the RUC is
        ' what ruc_pos must hold after the load.
        Ejecutar("INSERT INTO empresas (idempresa,empresa,ruc,direccion,flag_default,codigo_estado) VALUES (@n,@empresa,'20100000001','Av. Prueba 1','S','01')",
                 "@n", n, "@empresa", "TIENDA " & n)
        Ejecutar("INSERT INTO M_SUCURSALES (IDSUCURSAL,IDEMPRESA,SUCURSAL,CODIGO_MARCA,IDTIPO_SUCURSAL,CODIGO_ESTADO) VALUES (@n,@n,'PRINCIPAL',@n,1,'01')", "@n", n)
        ' idlista is n, pointing at the price list inserted next, and the anulment reason is what
        ' motivo_anulacion_pos is expected to show.
        Ejecutar("INSERT INTO comercial_parametros (idempresa,nombre_tienda,idlista,idalmacen,motivo_anulacion,doc_ticket_factura,doc_ticket_boleta,flag_pago_puntos) " &
                 "VALUES (@n,'TIENDA',@n,1,'ERROR DE DIGITACION','01','03','S')", "@n", n)
        Ejecutar("INSERT INTO lista_precios_cabecera (idlista,lista,codigo_moneda,flag_precio_editable,flag_descuento_editable,codigo_estado) VALUES (@n,'LISTA','01','N','S','01')", "@n", n)
        Ejecutar("INSERT INTO sys_parametros_comercial (idempresa,flag_tiene_pos,flag_tiene_ticket,flag_numerador_caja) VALUES (@n,'S','N','N')", "@n", n)
        Ejecutar("INSERT INTO puntos_sucursales (idempresa,idsucursal) VALUES (@n,@n)", "@n", n)
        For Caja As Integer = 1 To Cajas
            ' Register k is written as account "CAJA k", series "k" and port "COMk", so with Cajas
            ' = 2 the second register has "CAJA 2", "2" and "COM2".
            Ejecutar("INSERT INTO m_cuentabanco (idempresa,codigo_banco,cuenta_banco,idsucursal,descripcion,codigo_moneda,flag_pos,serie_documento,puerto_impresion,observacion_documentos,codigo_estado) " &
                     "VALUES (@n,'CJ1',@cuenta,@n,'CAJA','01','S',@serie,@puerto,'GRACIAS','01')", "@n", n, "@cuenta", "CAJA " & Caja, "@serie", CStr(Caja), "@puerto", "COM" & Caja)
        Next
        ' The image bytes are stored in the payment form row; the load is expected to write them
        ' to TARJETASPATH as the code followed by ".jpg".
        Ejecutar("INSERT INTO m_forma_pagoventa (codigo_forma_pagoventa,forma_pagoventa,abreviado,imagen,flag_credito,flag_tarjeta_credito,codigo_estado) " &
                 "SELECT @t,'VISA','VISA',@img,'S','S','01' WHERE NOT EXISTS (SELECT 1 FROM m_forma_pagoventa WHERE codigo_forma_pagoventa=@t)", "@t", Tarjeta, "@img", New Byte() {255, 216, 255, 224})
        ' Dates from ten days ago to ten days ahead keep the campaign current on the day of the
        ' run; the liquidation, voucher and cross promotion below use the same window.
        Ejecutar("INSERT INTO promocion_campania (idcampania,descripcion,fecha_inicio,fecha_fin,porc_descuento,tipo_aplicacion,codigo_estado) VALUES (@n,'VERANO',@desde,@hasta,15,'T','01')",
                 "@n", n, "@desde", Now.Date.AddDays(-10), "@hasta", Now.Date.AddDays(10))
        Ejecutar("INSERT INTO promocion_liquidaciones (idliquidacion,descripcion,abreviado,fecha_inicio,fecha_fin,codigo_estado) VALUES (@n,'FIN DE TEMPORADA','FT',@desde,@hasta,'01')",
                 "@n", n, "@desde", Now.Date.AddDays(-10), "@hasta", Now.Date.AddDays(10))
        ' The liquidation detail needs only one product row for the load to read this liquidation.
        Ejecutar("INSERT INTO promocion_liquidaciones_detalle (idliquidacion,codigo_producto,precio,porc_descuento) VALUES (@n,'P001',50,30)", "@n", n)
        Ejecutar("INSERT INTO promocion_liquidaciones_sucursal (idliquidacion,idsucursal) VALUES (@n,@n)", "@n", n)
        Ejecutar("INSERT INTO promocion_vale_automatico (idvaleauto,descripcion,importe_consumo,importe_vale,fecha_emision_vale,fecha_caducidad_vale,fecha_inicio,fecha_fin,codigo_estado) " &
                 "VALUES (@n,'VALE',200,20,@desde,@hasta,@desde,@hasta,'01')", "@n", n, "@desde", Now.Date.AddDays(-10), "@hasta", Now.Date.AddDays(10))
        ' The voucher is tied to this store's brand through CODIGO_MARCA, which equals n.
        Ejecutar("INSERT INTO promocion_vale_automatico_marca (idvaleauto,codigo_marca) VALUES (@n,@n)", "@n", n)
        Ejecutar("INSERT INTO m_promociones_cruzadas (idpromocion_cruzada,descripcion,fecha_inicio,fecha_fin,codigo_estado) VALUES (@n,'2X1',@desde,@hasta,'01')",
                 "@n", n, "@desde", Now.Date.AddDays(-10), "@hasta", Now.Date.AddDays(10))
        Ejecutar("INSERT INTO m_promociones_cruzadas_sucursales (idpromocion_cruzada,idsucursal) VALUES (@n,@n)", "@n", n)

        ' Shared by every store of the run.
        For Each Banco As String In {"CJ1", "000"}
            ' Both bank codes are inserted only when missing, because these rows are shared by
            ' every store of the run.
            Ejecutar("INSERT INTO m_cajabanco (codigo_banco,caja_banco,codigo_estado) SELECT @b,'CAJA','01' WHERE NOT EXISTS (SELECT 1 FROM m_cajabanco WHERE codigo_banco=@b)", "@b", Banco)
        Next
        ' The IGV rate of 18 for the current year and month is added once; the load reads it into
        ' the igv setting.
        Ejecutar("INSERT INTO sys_parametros (anio,mes,tasa_igv) SELECT @a,@m,18 WHERE NOT EXISTS (SELECT 1 FROM sys_parametros WHERE anio=@a AND mes=@m)", "@a", Now.Year, "@m", Now.Month)
        Ejecutar("INSERT INTO libro_contable_automatico (concepto,codigo_libro,codigo_estado) SELECT 'REGISTRO DE VENTAS','14','01' WHERE NOT EXISTS (SELECT 1 FROM libro_contable_automatico WHERE concepto='REGISTRO DE VENTAS')")
        ' The only rate is dated yesterday, so the load has no rate for today and must fall back
        ' to this one; that yields tipo_cambio_pos 3.8 and tipo_cambio_venta 3.85.
        Ejecutar("INSERT INTO tipo_cambio (codigo_moneda,fecha,codigo_moneda_cambio,tc_compra,tc_venta,tipo_cambio_comercial) SELECT '02',@f,'01',3.7,3.85,3.8 WHERE NOT EXISTS (SELECT 1 FROM tipo_cambio WHERE codigo_moneda='02' AND fecha=@f)",
                 "@f", Now.Date.AddDays(-1))
        ' Added only while the table is empty, so the first store of the run sets the points
        ' parameters for all the stores that follow.
        Ejecutar("INSERT INTO puntos_parametros (porcentaje_puntos,nombre_tarjeta,codigo_estado) SELECT 2,'PUNTOS','01' WHERE NOT EXISTS (SELECT 1 FROM puntos_parametros)")

        ' Each pair is set in the in-memory AppSettings, where the program reads its settings, so
        ' the windows opened next work on this store; a later store overwrites every one of these
        ' keys.
        For Each Clave As String() In {({"usuario_id", Usuario}), ({"usuario", "Cajero " & n}), ({"idsucursal", CStr(n)}), ({"IsFacElectronica", "0"}),
                                       ({"TARJETASPATH", Path.Combine(Carpeta, "TARJETAS")}), ({"CERTIFICADOPATH", Path.Combine(Carpeta, "CPE")}),
                                       ({"SPMLog", Path.Combine(Carpeta, "LOG")}), ({"XML", Path.Combine(Carpeta, "XML")}), ({"PDF", Path.Combine(Carpeta, "PDF")}),
                                       ({"ZIP", Path.Combine(Carpeta, "ZIP")}), ({"PDFTOPRINT", Path.Combine(Carpeta, "PDFTOPRINT")}), ({"PROCESADO", Path.Combine(Carpeta, "PROCESADO")})}
            ConfigurationManager.AppSettings.Set(Clave(0), Clave(1))
        Next
        ' The launcher and sign-in read the display name from this setting, which is expected to
        ' show "Cajero n".
        TelviZo.Asincrono.My.MySettings.Default.usuario_nombre = "Cajero " & n
    End Sub

    ''' <summary>Runs one statement with its parameters on the LOCAL database.</summary>
    Public Shared Function Ejecutar(ByVal sql As String, ParamArray parametros As Object()) As Object
        ' The connection is opened and closed on each call, so every statement commits on its own.
        Using cn As New SqlConnection(General.Conexion())
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                ' Parameters come as name/value pairs, for example ("@n", 5, "@u", "PV5") adds @n
                ' = 5 and @u = "PV5"; an odd count raises IndexOutOfRangeException on the last
                ' name.
                For i As Integer = 0 To parametros.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(parametros(i)), parametros(i + 1))
                Next
                ' Returns the first column of the first row, or Nothing when the statement returns
                ' no rows, as an UPDATE does.
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs accion on the first open window that cumple as soon as it shows: a modal dialog or a
    ''' message box blocks the code that opened it, and this runs inside its message loop. If accion
    ''' fails the window is closed, so that the test fails on what it checks next instead of waiting.
    ''' </summary>
    Public Shared Function AlAbrir(ByVal cumple As Func(Of Form, Boolean), ByVal accion As Action(Of Form)) As Timer
        ' A Windows Forms timer ticks on the UI thread through whichever message loop is running,
        ' including the nested loop of a modal dialog; that is how this code reaches a window that
        ' blocks its caller.
        Dim Reloj As New Timer With {.Interval = 50}
        AddHandler Reloj.Tick, Sub(s, e)
                                   ' cumple is tested only on windows that are already visible, so
                                   ' a window still loading is not acted on.
                                   Dim Ventana As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso cumple(f))
                                   ' When the window is not open yet, the timer keeps ticking
                                   ' every 50 ms until it appears.
                                   If Ventana Is Nothing Then Return
                                   ' The timer is disposed before accion runs, so the next tick
                                   ' cannot run accion a second time while the first run is still
                                   ' blocked inside a dialog it opened.
                                   Reloj.Dispose()
                                   Try
                                       accion(Ventana)
                                   Catch ex As Exception
                                       ' The exception is only written to the error stream;
                                       ' closing the window ends its modal loop, so the code that
                                       ' opened it can go on.
                                       Console.Error.WriteLine(ex)
                                       Ventana.Close()
                                   End Try
                               End Sub
        Reloj.Start()
        ' The timer is returned so that a caller can dispose it if its window never opens, or
        ' check Enabled, which stays True until the window has been found.
        Return Reloj
    End Function

    ''' <summary>Answers the next message box with the given title by its button.</summary>
    Public Shared Sub Responder(ByVal Titulo As String, ByVal Boton As String)
        ' Message boxes are recognised by the name of their type together with their title; "&" is
        ' stripped from button texts, so "&Yes" matches "Yes".
        AlAbrir(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Text = Titulo,
                Sub(f) f.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = Boton).PerformClick())
    End Sub

    ''' <summary>
    ''' Until disposed, closes every message box but the exit question and keeps its text, so a
    ''' failure that a window only shows in a message box fails the test instead of blocking it.
    ''' </summary>
    Public Class Vigia
        Implements IDisposable

        ''' <summary>
        ''' Each entry has the form "title: text", in the order the boxes were closed; tests compare
        ''' the entries or join them with " / ".
        ''' </summary>
        Public ReadOnly Mensajes As New List(Of String)
        Private ReadOnly Reloj As New Timer With {.Interval = 50}

        Public Sub New()
            AddHandler Reloj.Tick, Sub(s, e)
                                       ' Boxes titled "Salir" are left alone so that Responder can
                                       ' answer the exit question; ToList takes a copy before any
                                       ' box closes, because closing changes OpenForms.
                                       For Each Caja As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible AndAlso f.Text <> "Salir").ToList()
                                           ' The text of the box is read from its non-public field
                                           ' msgbox_text by reflection.
                                           Mensajes.Add(Caja.Text & ": " & CStr(Caja.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Caja)))
                                           ' The box is dismissed with its first button, whatever
                                           ' that button is.
                                           Caja.Controls.OfType(Of Button)().First().PerformClick()
                                       Next
                                   End Sub
            Reloj.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' After this, message boxes are neither recorded nor closed.
            Reloj.Dispose()
        End Sub
    End Class

    ''' <summary>Raises the bar item's ItemClick as a click on its ribbon button does.</summary>
    Public Shared Sub Pulsar(ByVal Item As BarItem)
        ' OnItemClick is non-public and takes no arguments, so it is invoked through reflection
        ' with Nothing.
        GetType(BarItem).GetMethod("OnItemClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Item, Nothing)
    End Sub

    ''' <summary>Closes the point-of-sale window, answering its question with Yes, and the launcher it brings back.</summary>
    Public Shared Sub CerrarPuntoVenta(ByVal F As Main_Pos_Oline)
        ' A window the test has already closed is skipped here, but its timers are still stopped
        ' and its launcher is still closed.
        If Not F.IsDisposed Then
            ' The answer is queued before Close, because Close shows the "Salir" question modally
            ' and blocks until the box is answered.
            Responder("Salir", "Yes")
            F.Close()
        End If
        ' The send timers the load started keep running after the window closes; stopped here so
        ' they send nothing during the tests that follow.
        For Each Nombre As String In {"_TimerEnvioVentas", "_TimerEnvioGuias"}
            ' The private fields are still readable on a disposed form, so these timers stop even
            ' when the window closed earlier.
            CType(GetType(Main_Pos_Oline).GetField(Nombre, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(F), Timer).Stop()
        Next
        ' Answering Yes brings the launcher back; closing it here keeps the next test's check for
        ' no open launcher true.
        For Each Inicio As Main_Inicio In Application.OpenForms.OfType(Of Main_Inicio)().ToList()
            Inicio.Close()
        Next
    End Sub
End Class

''' <summary>
''' The point-of-sale window (jobs.md items 5, 6 and 10-14) through the program's own Main_Pos_Oline,
''' on a store of its own in the SQL Server stand-in.
''' </summary>
<Collection("Programa")>
Public Class PuntoVentaTests

    ''' <summary>
    ''' Show runs the window's load and returns only after any modal dialog the load opens is
    ''' closed, so handlers for such dialogs must be registered beforehand.
    ''' </summary>
    Private Shared Function Abrir() As Main_Pos_Oline
        Dim F As New Main_Pos_Oline
        F.Show()
        Return F
    End Function

    ''' <summary>Job 5: the load fills the settings from the store's data and hides the buttons the user may not use.</summary>
    <Fact>
    Public Sub LaCargaLlenaLosParametrosYOcultaLosBotonesNoPermitidos()
        ' One register and, as the only permission, program p6057_Pto_Pedido.
        Dim Tienda As New TiendaDePrueba(1, {General.ePrograma.p6057_Pto_Pedido}, {})
        ' The certificate name and bytes are stored on the company; the load is expected to write
        ' the bytes to the file that the CERTIFICADO setting names.
        TiendaDePrueba.Ejecutar("UPDATE empresas SET certificado_nombre=@cert,certificado_pfx=@pfx WHERE idempresa=@n",
                                "@cert", "cert" & Tienda.IdEmpresa & ".pfx", "@pfx", New Byte() {48, 130, 1, 2}, "@n", Tienda.IdEmpresa)
        ' The thread culture is saved here and restored in Finally, so whatever culture the load
        ' leaves on the thread does not reach later tests.
        Dim Cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Dim F As Main_Pos_Oline = Nothing
        Using Vigia As New TiendaDePrueba.Vigia
            Try
                F = Abrir()
                ' Reads the setting at the moment of each call, so it sees the values the load
                ' wrote.
                Dim Valor = Function(Clave As String) ConfigurationManager.AppSettings(Clave)

                ' With only p6057_Pto_Pedido granted, the quick-sale button must stay visible
                ' while the sales-list button is hidden.
                Assert.Equal(BarItemVisibility.Always, F.btnVentaRapida.Visibility)
                Assert.Equal(BarItemVisibility.Never, F.btnListaVentas.Visibility)
                Assert.Equal("TIENDA " & Tienda.IdEmpresa, F.Text)
                Assert.Equal(Tienda.IdEmpresa, CInt(F.comboEmpresa.EditValue))
                Assert.Equal(CStr(Tienda.IdEmpresa), Valor("idempresa"))
                ' No rate for today: the latest rate stored this year.
                Assert.Equal(3.8D, CDec(Valor("tipo_cambio_pos")))
                ' tipo_cambio_venta takes tc_venta from that same row, while tipo_cambio_pos took
                ' its tipo_cambio_comercial.
                Assert.Equal(3.85D, CDec(Valor("tipo_cambio_venta")))
                ' From here on, each expected value comes from a row the constructor wrote:
                ' company, branch, price list, the single register, the IGV rate, the parameters,
                ' the sales book and the cross promotion.
                Assert.Equal("20100000001", Valor("ruc_pos"))
                Assert.Equal("1", Valor("idtipo_sucursal"))
                Assert.Equal("N", Valor("flag_precio_editable"))
                Assert.Equal("COM1", Valor("puerto_impresion_pos"))
                Assert.Equal("CAJA 1", Valor("cuenta_banco"))
                Assert.Equal(18D, CDec(Valor("igv")))
                Assert.Equal("S", Valor("flag_tiene_pos"))
                Assert.Equal("ERROR DE DIGITACION", Valor("motivo_anulacion_pos"))
                Assert.Equal("14", Valor("codigo_libro_venta"))
                Assert.Equal("True", Valor("flag_promocion_cruzada"))
                ' The image file is named after the store's card code inside the store's own
                ' TARJETASPATH folder.
                Assert.True(File.Exists(Valor("TARJETASPATH") & "\\" & Tienda.Tarjeta & ".jpg"))
                Assert.Equal(New Byte() {48, 130, 1, 2}, File.ReadAllBytes(Valor("CERTIFICADO")))
                ' The certificate file is deleted once its bytes have been compared.
                File.Delete(Valor("CERTIFICADO"))
                ' An alert titled "Error" would mean the load failed on some of the store's data.
                Assert.Empty(Application.OpenForms.Cast(Of Form)().Where(Function(v) v.Text = "Error"))
                Assert.True(Vigia.Mensajes.Count = 0, String.Join(" / ", Vigia.Mensajes))
            Finally
                If F IsNot Nothing Then TiendaDePrueba.CerrarPuntoVenta(F)
                Threading.Thread.CurrentThread.CurrentCulture = Cultura
            End Try
        End Using
    End Sub

    ''' <summary>Job 6: with several registers the cashier picks one in Man_Caja_Registradora_CB and its data fill the settings.</summary>
    <Fact>
    Public Sub ConVariasCajasSeEligeUnaYLlenaLosParametros()
        Dim Tienda As New TiendaDePrueba(2, {}, {})
        Dim F As Main_Pos_Oline = Nothing
        Dim Filas As Integer
        Using Vigia As New TiendaDePrueba.Vigia
            Try
                ' Registered before Abrir, because the register chooser is modal during the load;
                ' Filas is filled by the closure before Show returns.
                TiendaDePrueba.AlAbrir(Function(v) TypeOf v Is Man_Caja_Registradora_CB,
                                       Sub(v)
                                           Dim Grilla As DataGridView = v.Controls.OfType(Of DataGridView)().Single()
                                           Filas = Grilla.Rows.Count
                                           ' Placing the current cell on the "CAJA 2" row selects
                                           ' that register.
                                           Grilla.CurrentCell = Grilla.Rows.Cast(Of DataGridViewRow)().First(Function(r) r.Cells("cuenta_banco").Value = "CAJA 2").Cells("cuenta_banco")
                                           v.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Aceptar").PerformClick()
                                       End Sub)
                ' Returns once the chooser has been accepted and the load has finished with the
                ' chosen register.
                F = Abrir()

                ' Both registers of the store are listed.
                Assert.Equal(2, Filas)
                Assert.Equal("CAJA 2", ConfigurationManager.AppSettings("cuenta_banco"))
                Assert.Equal("2", ConfigurationManager.AppSettings("serie_documento"))
                Assert.Equal("COM2", ConfigurationManager.AppSettings("puerto_impresion_pos"))
                Assert.True(Vigia.Mensajes.Count = 0, String.Join(" / ", Vigia.Mensajes))
            Finally
                If F IsNot Nothing Then TiendaDePrueba.CerrarPuntoVenta(F)
            End Try
        End Using
    End Sub

    ''' <summary>Job 6: with no register the alert says so and the register window opens, where one is set up; the next opening takes it.</summary>
    <Fact>
    Public Sub SinCajaAvisaYEnLasCajasSeCreaUna()
        ' With zero registers the load has no register to take.
        Dim Tienda As New TiendaDePrueba(0, {}, {})
        Dim F As Main_Pos_Oline = Nothing
        Using Vigia As New TiendaDePrueba.Vigia
            Try
                F = Abrir()

                ' Both the alert and the register window are still open after Show returns, so
                ' neither of them blocked the load.
                Dim Alerta As Form = Application.OpenForms.Cast(Of Form)().Single(Function(v) v.Text = "Error")
                Assert.Equal("No ha inicializado ninguna Caja", Alerta.Controls.OfType(Of Label)().Single().Text)
                Dim Cajas As Form = Application.OpenForms.Cast(Of Form)().Single(Function(v) v.GetType() Is GetType(Man_Caja_Registradora))
                Alerta.Close()
                ' The text boxes are addressed by their position in the panel: 0 is the name, 1
                ' the series and 4 the port; the next opening must return the series as
                ' serie_documento and the port as puerto_impresion_pos.
                Dim Campos As TextBox() = Cajas.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of TextBox)().ToArray()
                Campos(0).Text = "CAJA NUEVA"
                Campos(1).Text = "7"
                Campos(4).Text = "COM9"
                Cajas.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)().Single(Function(b) b.Text = "Grabar").PerformClick()
                Dim Grilla As DataGridView = Cajas.Controls.OfType(Of DataGridView)().Single()
                ' The grid must hold exactly the one register just saved.
                Assert.Equal(1, Grilla.Rows.Count)
                ' The saved account is read from the grid rather than taken from the typed name.
                Dim Cuenta As String = Grilla.Rows(0).Cells("cuenta_banco").Value
                Cajas.Close()
                ' Closing and reopening makes the load read the registers again, now finding the
                ' new one.
                TiendaDePrueba.CerrarPuntoVenta(F)

                F = Abrir()
                Assert.Equal(Cuenta, ConfigurationManager.AppSettings("cuenta_banco"))
                Assert.Equal("7", ConfigurationManager.AppSettings("serie_documento"))
                Assert.Equal("COM9", ConfigurationManager.AppSettings("puerto_impresion_pos"))
                Assert.Empty(Application.OpenForms.Cast(Of Form)().Where(Function(v) v.Text = "Error"))
                Assert.True(Vigia.Mensajes.Count = 0, String.Join(" / ", Vigia.Mensajes))
            Finally
                If F IsNot Nothing Then TiendaDePrueba.CerrarPuntoVenta(F)
            End Try
        End Using
    End Sub

    ''' <summary>Job 10: the quick sale and e-commerce sale buttons open their windows holding the tables and parameters the load read.</summary>
    <Fact>
    Public Sub LasVentasRapidasRecibenLoCargado()
        Dim Tienda As New TiendaDePrueba(1, {}, {})
        Dim F As Main_Pos_Oline = Nothing
        Using Vigia As New TiendaDePrueba.Vigia
            Try
                F = Abrir()

                ' Neither button blocks, so both windows are open when the checks run.
                TiendaDePrueba.Pulsar(F.btnVentaRapida)
                TiendaDePrueba.Pulsar(F.btnVentaOnline)

                ' OfType also returns subclasses, so the exact-type test keeps only the quick-sale
                ' window, even if VentaRapidaRetailEC derives from VentaRapidaRetail.
                Dim Rapida As VentaRapidaRetail = Application.OpenForms.OfType(Of VentaRapidaRetail)().Single(Function(v) v.GetType() Is GetType(VentaRapidaRetail))
                Dim Online As VentaRapidaRetailEC = Application.OpenForms.OfType(Of VentaRapidaRetailEC)().Single()
                Assert.Equal(Tienda.CodigoMarca, Rapida.codigo_marca_sucursal)
                Assert.Equal(30, Rapida.IdModulo)
                ' The campaign and liquidation ids equal n, so each filter must match the single
                ' row of this store.
                Assert.Single(Rapida.TBPromociones.Select("idcampania=" & Tienda.IdEmpresa))
                Assert.Single(Rapida.TBLiquidaciones.Select("idliquidacion=" & Tienda.IdEmpresa))
                Assert.Equal(Tienda.IdEmpresa, CInt(Rapida.TBValesAutomaticos.Rows(0)("idvaleauto")))
                Assert.Equal(Tienda.IdSucursal, CInt(Rapida.TBPuntosSucursales.Rows(0)("idsucursal")))
                Assert.Single(Rapida.TBTarjeta.Select("codigo_forma_pagoventa='" & Tienda.Tarjeta & "'"))
                ' Assert.Same requires the very same instances the load read, not copies, to be
                ' handed to both windows.
                Assert.Same(Rapida.TBPromociones, Online.TBPromociones)
                Assert.Same(Rapida.TBValesXAplicarCategoria, Online.TBValesXAplicarCategoria)
                Assert.Same(Rapida.BEParametrosPuntos, Online.BEParametrosPuntos)
                Assert.Equal(Tienda.CodigoMarca, Online.codigo_marca_sucursal)
                Rapida.Close()
                Online.Close()
                Assert.True(Vigia.Mensajes.Count = 0, String.Join(" / ", Vigia.Mensajes))
            Finally
                If F IsNot Nothing Then TiendaDePrueba.CerrarPuntoVenta(F)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' What a sale of the store needs: two products priced in its list, the generic customer, the
    ''' receipt series of its register and its warehouse, cash as payment form.
    ''' </summary>
    Private Shared Sub DatosDeVenta(ByVal Tienda As TiendaDePrueba)
        Dim n As Integer = Tienda.IdEmpresa
        ' IDPRECIO 1 matches the idprecio of the price rows inserted below.
        TiendaDePrueba.Ejecutar("UPDATE M_SUCURSALES SET IDPRECIO=1 WHERE IDSUCURSAL=@n", "@n", n)
        TiendaDePrueba.Ejecutar("UPDATE comercial_parametros SET codigo_almacen='01' WHERE idempresa=@n", "@n", n)
        TiendaDePrueba.Ejecutar("INSERT INTO m_moneda (codigo_moneda,moneda,abreviado,codigo_estado) SELECT '01','SOLES','S/','01' WHERE NOT EXISTS (SELECT 1 FROM m_moneda WHERE codigo_moneda='01')")
        TiendaDePrueba.Ejecutar("INSERT INTO m_forma_pagoventa (codigo_forma_pagoventa,forma_pagoventa,flag_efectivo,codigo_estado) SELECT '001','EFECTIVO','S','01' WHERE NOT EXISTS (SELECT 1 FROM m_forma_pagoventa WHERE codigo_forma_pagoventa='001')")
        ' Product A plus n costs 59.9 and product B plus n costs 20, both in this store's list n.
        For Each Producto As Object() In {({"A" & n, 59.9D}), ({"B" & n, 20D})}
            TiendaDePrueba.Ejecutar("INSERT INTO PRODUCTOS (CODIGO_PRODUCTO,PRODUCTO,CODIGO_ESTADO) VALUES (@c,'POLO','01')", "@c", Producto(0))
            TiendaDePrueba.Ejecutar("INSERT INTO lista_precios_detalle_item (idlista,idprecio,codigo_producto,precio,porc_descuento) VALUES (@n,1,@c,@p,0)", "@n", n, "@c", Producto(0), "@p", Producto(1))
        Next
        ' codigo_auxiliar 1 is the customer the saved sale is expected to carry.
        TiendaDePrueba.Ejecutar("INSERT INTO m_auxiliares (codigo_empresa,tipo_auxiliar,codigo_auxiliar,auxiliar,numero_identidad,flag_multiple) VALUES (@n,'01',1,'CLIENTES VARIOS','','S')", "@n", n)
        ' Receipt series B001 for document '03' on register "CAJA 1" starts at 41, so the first
        ' sale is numbered 42, shown as "B001-0000042".
        TiendaDePrueba.Ejecutar("INSERT INTO m_caja_banco_documento (codigo_empresa,codigo_banco,cuenta_banco,codigo_documento,serie,numero_actual,predeterminado,codigo_estado) VALUES (@n,'CJ1','CAJA 1','03','B001',41,'S','01')", "@n", n)
        ' Warehouse '01' matches the codigo_almacen set on the parameters above, and it is the
        ' warehouse the stock movement is checked against.
        TiendaDePrueba.Ejecutar("INSERT INTO m_almacenes (codigo_empresa,codigo_almacen,almacen,num_ingreso,num_salida) VALUES (@n,'01','PRINCIPAL',0,0)", "@n", n)
    End Sub

    ''' <summary>Opens the quick sale window from its button, fills the lines and presses Grabar; returns what the window said.</summary>
    Private Shared Function VenderRapido(ByVal F As Main_Pos_Oline, ByVal Vigia As TiendaDePrueba.Vigia, ParamArray Lineas As Object()) As String
        TiendaDePrueba.Pulsar(F.btnVentaRapida)
        Dim Rapida As VentaRapidaRetail = Application.OpenForms.OfType(Of VentaRapidaRetail)().Single(Function(v) v.GetType() Is GetType(VentaRapidaRetail))
        Dim Grilla As DataGridView = Rapida.Controls.OfType(Of DataGridView)().Single()
        ' Lines come as code/quantity pairs, for example ("A5", 2, "B5", 1) adds two grid rows.
        For i As Integer = 0 To Lineas.Length - 1 Step 2
            Grilla.Rows.Add(Lineas(i), Lineas(i + 1))
        Next
        ' "001" is the cash payment form that DatosDeVenta creates.
        Rapida.Controls.OfType(Of ComboBox)().Single().SelectedValue = "001"
        ' The box Grabar shows is modal, so Vigia's timer records it and closes it from inside
        ' PerformClick; the text is already in Mensajes when the click returns.
        Rapida.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Grabar").PerformClick()
        Rapida.Close()
        Return String.Join(" / ", Vigia.Mensajes)
    End Function

    ''' <summary>Job 10: a quick sale of two lines paid in cash is recorded with its number, lines, payment and stock out.</summary>
    <Fact>
    Public Sub LaVentaRapidaGrabaLaVenta()
        Dim Tienda As New TiendaDePrueba(1, {}, {})
        DatosDeVenta(Tienda)
        Dim n As Integer = Tienda.IdEmpresa
        Dim F As Main_Pos_Oline = Nothing
        Using Vigia As New TiendaDePrueba.Vigia
            Try
                F = Abrir()

                ' Two of A at 59.9 plus one of B at 20 makes 139.8, and the number is 41 + 1
                ' padded to seven digits.
                Assert.Equal("Venta Rápida - Marca " & n & ": Venta grabada: B001-0000042", VenderRapido(F, Vigia, "A" & n, 2, "B" & n, 1))
                Dim Venta As Integer = TiendaDePrueba.Ejecutar("SELECT codigo_movimiento_caja FROM cabecera_documento_caja WHERE codigo_empresa=@n AND documento='B001-0000042' AND codigo_documento='03' AND importe_total=139.8 AND codigo_auxiliar=1", "@n", n)
                Assert.Equal(2, TiendaDePrueba.Ejecutar("SELECT COUNT(*) FROM detalle_documento_caja WHERE codigo_empresa=@n AND codigo_movimiento_caja=@v", "@n", n, "@v", Venta))
                Assert.Equal(139.8D, CDec(TiendaDePrueba.Ejecutar("SELECT importe_total FROM movimiento_documento_caja WHERE codigo_empresa=@n AND codigo_movimiento_caja=@v AND codigo_forma_pagoventa='001'", "@n", n, "@v", Venta)))
                ' The stock out totals 2 + 1 = 3 units from warehouse '01'.
                Assert.Equal(3D, CDec(TiendaDePrueba.Ejecutar("SELECT SUM(d.cantidad) FROM cabecera_kardex c JOIN detalle_kardex d ON d.idkardex=c.idkardex WHERE c.codigo_empresa=@n AND c.codigo_movimiento_caja=@v AND c.codigo_almacen='01'", "@n", n, "@v", Venta)))
                ' After the save the series counter holds the number just used.
                Assert.Equal(42, TiendaDePrueba.Ejecutar("SELECT numero_actual FROM m_caja_banco_documento WHERE codigo_empresa=@n", "@n", n))
                ' The next sale takes the next movement and number.
                Vigia.Mensajes.Clear()
                ' A single B line for 20 takes number 43.
                Assert.Equal("Venta Rápida - Marca " & n & ": Venta grabada: B001-0000043", VenderRapido(F, Vigia, "B" & n, 1))
                ' The movement code increases by one from sale to sale.
                Assert.Equal(Venta + 1, TiendaDePrueba.Ejecutar("SELECT codigo_movimiento_caja FROM cabecera_documento_caja WHERE codigo_empresa=@n AND documento='B001-0000043'", "@n", n))
            Finally
                If F IsNot Nothing Then TiendaDePrueba.CerrarPuntoVenta(F)
            End Try
        End Using
    End Sub

    ''' <summary>Job 10: a product code the price list does not hold is said and nothing is written.</summary>
    <Fact>
    Public Sub UnCodigoDeProductoErradoSeDiceYNoGraba()
        Dim Tienda As New TiendaDePrueba(1, {}, {})
        DatosDeVenta(Tienda)
        Dim n As Integer = Tienda.IdEmpresa
        Dim F As Main_Pos_Oline = Nothing
        Using Vigia As New TiendaDePrueba.Vigia
            Try
                F = Abrir()

                ' The product X plus n is in no price list, so the save stops at that line even
                ' though the A line is valid.
                Assert.Equal("Venta Rápida - Marca " & n & ": El producto X" & n & " no existe en la lista de precios", VenderRapido(F, Vigia, "A" & n, 1, "X" & n, 1))
                ' Not even the valid line is written: no header exists for this company.
                Assert.Equal(0, TiendaDePrueba.Ejecutar("SELECT COUNT(*) FROM cabecera_documento_caja WHERE codigo_empresa=@n", "@n", n))
                ' The counter stays at 41, so a number is used up only by a sale that is saved.
                Assert.Equal(41, TiendaDePrueba.Ejecutar("SELECT numero_actual FROM m_caja_banco_documento WHERE codigo_empresa=@n", "@n", n))
            Finally
                If F IsNot Nothing Then TiendaDePrueba.CerrarPuntoVenta(F)
            End Try
        End Using
    End Sub

    ''' <summary>Job 11: each list button opens its list as the one MDI child of its kind, however often it is pressed.</summary>
    <Fact>
    Public Sub LasListasDeVentasSonUnaSolaVentanaHija()
        Dim Tienda As New TiendaDePrueba(1, {}, {})
        ' The lists need a payment form with an abbreviation.
        TiendaDePrueba.Ejecutar("INSERT INTO m_forma_pagoventa (codigo_forma_pagoventa,forma_pagoventa,abreviado,codigo_estado) SELECT '001','EFECTIVO','EF','01' WHERE NOT EXISTS (SELECT 1 FROM m_forma_pagoventa WHERE codigo_forma_pagoventa='001')")
        ' A sale dated today with document 001-000088 gives the list one row to show.
        TiendaDePrueba.Ejecutar("INSERT INTO cabecera_documento_caja (codigo_empresa,codigo_movimiento_caja,codigo_documento,documento,fecha,importe_total,codigo_estado,codigo_banco,cuenta_banco,fecha_creacion) " &
                                "VALUES (@n,1,'002','001-000088',@hoy,59.9,'01','CJ1','CAJA 1',GETDATE())", "@n", Tienda.IdEmpresa, "@hoy", Now.Date)
        Dim F As Main_Pos_Oline = Nothing
        Using Vigia As New TiendaDePrueba.Vigia
            Try
                F = Abrir()

                ' Each button is pressed twice; the checks below use Single to prove that the
                ' second press adds no second child.
                TiendaDePrueba.Pulsar(F.btnListaVentas)
                TiendaDePrueba.Pulsar(F.btnListaVentas)
                TiendaDePrueba.Pulsar(F.btnVentasLocal)
                TiendaDePrueba.Pulsar(F.btnVentasLocal)

                Dim Lista As ListaVentas = F.MdiChildren.OfType(Of ListaVentas)().Single(Function(v) v.GetType() Is GetType(ListaVentas))
                Dim Local As ListaVentasLocal = F.MdiChildren.OfType(Of ListaVentasLocal)().Single()
                Dim Ventas As DataGridView = Lista.Controls.OfType(Of DataGridView)().Single()
                ' The list shows the document prefixed by its abbreviation.
                Assert.Equal("BV 001-000088", Ventas.Rows.Cast(Of DataGridViewRow)().Single().Cells("Documento").Value)
                Assert.Equal("ListaVentas", Lista.Tag)
                Assert.Equal("ListaVentasLocal", Local.Tag)
                Assert.Equal(30, Local.idmodulo)
                Assert.True(Lista.Visible AndAlso Local.Visible)
                Assert.True(Vigia.Mensajes.Count = 0, String.Join(" / ", Vigia.Mensajes))
            Finally
                If F IsNot Nothing Then TiendaDePrueba.CerrarPuntoVenta(F)
            End Try
        End Using
    End Sub

    ''' <summary>Job 12: the credit note chain for a sale of this store reaches the new note with the document chosen, which issues it with the sale's lines.</summary>
    <Fact>
    Public Sub LaNotaDeCreditoLocalLlegaConElDocumentoDeReferenciaYSeEmite()
        Dim Tienda As New TiendaDePrueba(1, {}, {})
        DatosDeVenta(Tienda)
        Dim n As Integer = Tienda.IdEmpresa
        ' Document '03' is inserted as BOLETA with abbreviation BV; the reference on the note must
        ' carry both.
        TiendaDePrueba.Ejecutar("INSERT INTO documentos (codigo_documento,documento,abreviado,flag_venta,codigo_estado) SELECT '03','BOLETA','BV','S','01' WHERE NOT EXISTS (SELECT 1 FROM documentos WHERE codigo_documento='03')")
        ' A sale of this store with series 7 and number 4521, totalling 139.8, which the note will
        ' refer to.
        TiendaDePrueba.Ejecutar("INSERT INTO CABECERA_DOCUMENTO (idempresa,idsucursal,codigo_documento,numero_serie,numero_documento,fecha_documento,codigo_moneda,nombre,identidad,porc_impuesto,importe_total,codigo_estado) " &
                                "VALUES (@n,@n,'03',7,4521,GETDATE(),'01','ANA RUIZ','40404040',18,139.8,'01')", "@n", n)
        ' This company has only that one header, so the lookup returns its id.
        Dim IdTransaccion As Integer = TiendaDePrueba.Ejecutar("SELECT idtransaccion FROM CABECERA_DOCUMENTO WHERE idempresa=@n", "@n", n)
        For Each Linea As Object() In {({1, "A" & n, 2, 59.9D}), ({2, "B" & n, 1, 20D})}
            ' Each line's total is computed in SQL as quantity times price: 2 × 59.9 = 119.8 and 1
            ' × 20 = 20.
            TiendaDePrueba.Ejecutar("INSERT INTO DETALLE_DOCUMENTO (idtransaccion,secuencia,codigo_producto,cantidad,precio_unitario,importe_total) VALUES (@t,@s,@c,@q,@p,@q*@p)",
                                    "@t", IdTransaccion, "@s", Linea(0), "@c", Linea(1), "@q", Linea(2), "@p", Linea(3))
        Next
        Dim F As Main_Pos_Oline = Nothing
        Dim Nota As VentaRapidaNuevaNCLocal = Nothing
        Using Vigia As New TiendaDePrueba.Vigia
            Try
                F = Abrir()
                ' Four handlers are registered before the button is pressed, one for each dialog
                ' in the chain: document type, origin, reference number, and the new note. Each
                ' has its own timer, so each fires inside the modal loop of the dialog before it.
                TiendaDePrueba.AlAbrir(Function(v) TypeOf v Is FacturaBoleta,
                                       Sub(v)
                                           Dim Lista As ListBox = v.Controls.OfType(Of ListBox)().Single()
                                           ' The list must hold exactly one row described as
                                           ' "BOLETA".
                                           Lista.SelectedItem = Lista.Items.Cast(Of DataRowView)().Single(Function(r) r("descripcion") = "BOLETA")
                                           v.Controls.OfType(Of Button)().Single().PerformClick()
                                       End Sub)
                ' The origin dialog is accepted with its default choice, which must lead to the
                ' local reference.
                TiendaDePrueba.AlAbrir(Function(v) TypeOf v Is LocalOrigen, Sub(v) v.Controls.OfType(Of Button)().Single().PerformClick())
                TiendaDePrueba.AlAbrir(Function(v) TypeOf v Is FacturaBoletaNotaCreditoLocal,
                                       Sub(v)
                                           ' The numeric boxes are ordered by Top: the first takes
                                           ' the series and the second the number.
                                           Dim Numeros As List(Of NumericUpDown) = v.Controls.OfType(Of NumericUpDown)().OrderBy(Function(c) c.Top).ToList()
                                           Numeros(0).Value = 7
                                           Numeros(1).Value = 4521
                                           v.Controls.OfType(Of Button)().Single().PerformClick()
                                           ' If the dialog is still open after its button, it is
                                           ' closed so the chain does not wait on it.
                                           If v.Visible Then v.Close()
                                       End Sub)
                TiendaDePrueba.AlAbrir(Function(v) TypeOf v Is VentaRapidaNuevaNCLocal,
                                       Sub(v)
                                           ' A reference is kept so the reference fields can be
                                           ' checked after the chain ends.
                                           Nota = v
                                           v.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Emitir").PerformClick()
                                           If v.Visible Then v.Close()
                                       End Sub)

                TiendaDePrueba.Pulsar(F.btnNotaCredito)

                ' Nota is set only when the last dialog of the chain opened.
                Assert.NotNull(Nota)
                Assert.Equal(7, Nota.serie_Ref)
                Assert.Equal(4521, Nota.Documento_Ref)
                Assert.Equal("03", Nota.Codigo_Documento_Ref)
                Assert.Equal(IdTransaccion, Nota.Idtransaccion)
                Assert.Equal("BV", Nota.tipo_doc_Ref)
                Assert.Equal("N", Nota.Flag_DocManual_Ref)
                Assert.Equal("S", Nota.Flag_Origen_NC)
                Assert.Equal("LOCAL", Nota.Origen_NC)
                Assert.Equal("03", Nota.Codigo_Doc)
                ' The note takes the register's receipt series, so it too is numbered 41 + 1.
                Assert.Equal("Nota de Crédito: Nota de crédito emitida: B001-0000042", String.Join(" / ", Vigia.Mensajes))
                ' The reference is written as the series padded to three digits and the number
                ' padded to seven: 7 and 4521 give "007-0004521".
                Dim NotaCredito As Integer = TiendaDePrueba.Ejecutar("SELECT codigo_movimiento_caja FROM cabecera_documento_caja WHERE codigo_empresa=@n AND documento='B001-0000042' AND codigo_transaccion_ref=@t AND documento_ref='007-0004521' AND importe_total=139.8 AND descripcion_auxiliar='ANA RUIZ'",
                                                                    "@n", n, "@t", IdTransaccion)
                Assert.Equal(3D, CDec(TiendaDePrueba.Ejecutar("SELECT SUM(cantidad) FROM detalle_documento_caja WHERE codigo_empresa=@n AND codigo_movimiento_caja=@v", "@n", n, "@v", NotaCredito)))
                ' The stock movement is joined on warehouse guide and company, and must return the
                ' same 2 + 1 units.
                Assert.Equal(3D, CDec(TiendaDePrueba.Ejecutar("SELECT SUM(d.cantidad) FROM cabecera_kardex c JOIN detalle_kardex d ON d.codigo_guia_almacen=c.codigo_guia_almacen AND d.codigo_empresa=c.codigo_empresa WHERE c.codigo_empresa=@n AND c.codigo_movimiento_caja=@v", "@n", n, "@v", NotaCredito)))
            Finally
                If F IsNot Nothing Then TiendaDePrueba.CerrarPuntoVenta(F)
            End Try
        End Using
    End Sub

    ''' <summary>Job 12: for a sale of another store the remote dialog is asked; cancelling it ends the chain.</summary>
    <Fact>
    Public Sub CancelarElDocumentoDeOtroLocalTerminaLaNotaDeCredito()
        Dim Tienda As New TiendaDePrueba(1, {}, {})
        Dim F As Main_Pos_Oline = Nothing
        Dim Remoto As Boolean
        Dim Nota As Timer = Nothing
        Using Vigia As New TiendaDePrueba.Vigia
            Try
                F = Abrir()
                ' The document-type dialog is accepted with whatever it has selected.
                TiendaDePrueba.AlAbrir(Function(v) TypeOf v Is FacturaBoleta, Sub(v) v.Controls.OfType(Of Button)().Single().PerformClick())
                TiendaDePrueba.AlAbrir(Function(v) TypeOf v Is LocalOrigen,
                                       Sub(v)
                                           ' Choosing another store must send the chain to the
                                           ' remote dialog instead of the local one.
                                           v.Controls.OfType(Of RadioButton)().Single(Function(r) r.Text.Contains("otro local")).Checked = True
                                           v.Controls.OfType(Of Button)().Single().PerformClick()
                                       End Sub)
                ' Closing the remote dialog without accepting it is the cancellation under test.
                TiendaDePrueba.AlAbrir(Function(v) TypeOf v Is FacturaBoletaNotaCreditoRemoto,
                                       Sub(v)
                                           Remoto = True
                                           v.Close()
                                       End Sub)
                ' The timer is kept so the test can show that this window never opened.
                Nota = TiendaDePrueba.AlAbrir(Function(v) TypeOf v Is VentaRapidaNuevaNCLocal, Sub(v) v.Close())

                TiendaDePrueba.Pulsar(F.btnNotaCredito)

                Assert.True(Remoto)
                ' The handler disposes its timer when it fires, so a timer still enabled means the
                ' note window never appeared.
                Assert.True(Nota.Enabled)
                Assert.True(Vigia.Mensajes.Count = 0, String.Join(" / ", Vigia.Mensajes))
            Finally
                ' It never fired, so it would keep ticking into later tests unless disposed here.
                If Nota IsNot Nothing Then Nota.Dispose()
                If F IsNot Nothing Then TiendaDePrueba.CerrarPuntoVenta(F)
            End Try
        End Using
    End Sub

    ''' <summary>Job 13: the gift card button opens Tran_GiftCard inside the window and the campaign button opens the data update, which saves the customer and enrols it in the brand's campaign.</summary>
    <Fact>
    Public Sub GiftCardYCampanaAbrenSusVentanas()
        Dim Tienda As New TiendaDePrueba(1, {}, {})
        ' "4" followed by n, for example "4123456", is a DNI no other store uses.
        Dim Dni As String = "4" & Tienda.IdEmpresa
        ' The campaign is found by a description that ends with the brand number n and is current
        ' from yesterday to thirty days ahead.
        TiendaDePrueba.Ejecutar("INSERT INTO PROMOCION_MOTOR_CABECERA (DESCRIPCION,FECHA_INICIO,FECHA_FIN,CODIGO_ESTADO) VALUES (@d,@desde,@hasta,'01')",
                                "@d", "ACTUALIZACION DE DATOS MARCA" & Tienda.IdEmpresa, "@desde", Now.Date.AddDays(-1), "@hasta", Now.Date.AddDays(30))
        Dim Motor As Integer = TiendaDePrueba.Ejecutar("SELECT IDMOTOR FROM PROMOCION_MOTOR_CABECERA WHERE DESCRIPCION=@d", "@d", "ACTUALIZACION DE DATOS MARCA" & Tienda.IdEmpresa)
        ' A row with identity '00000000' and discount 20; after the save a row for the new DNI
        ' with the same discount is expected.
        TiendaDePrueba.Ejecutar("INSERT INTO PROMOCION_MOTOR_DNI (IDMOTOR,SECUENCIA,NUMERO_IDENTIDAD,DESCUENTO) VALUES (@m,1,'00000000',20)", "@m", Motor)
        Dim F As Main_Pos_Oline = Nothing
        Dim Campana As Boolean
        Using Vigia As New TiendaDePrueba.Vigia
            Try
                F = Abrir()
                TiendaDePrueba.AlAbrir(Function(v) TypeOf v Is ActualizacionDatos,
                                       Sub(v)
                                           ' The campaign window is expected to be modal, unlike
                                           ' the gift card window, which is an MDI child.
                                           Campana = v.Modal
                                           ' The text boxes are addressed by their position in the
                                           ' table: 0 the brand text, 1 the DNI, 2 and 3 the
                                           ' names, 8 the e-mail.
                                           Dim Textos As TextBox() = v.Controls.OfType(Of TableLayoutPanel)().Single().Controls.OfType(Of TextBox)().ToArray()
                                           Textos(0).Text = "marca" & Tienda.IdEmpresa
                                           Textos(1).Text = Dni
                                           Textos(2).Text = "ANA"
                                           Textos(3).Text = "PEREZ"
                                           Textos(8).Text = "ana@correo.pe"
                                           v.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Grabar").PerformClick()
                                       End Sub)

                ' The gift card window does not block, so the campaign button is pressed next in
                ' the same flow.
                TiendaDePrueba.Pulsar(F.btnGiftCard)
                TiendaDePrueba.Pulsar(F.btnCampañaActualizacionDatos)

                Dim Gift As Tran_GiftCard = F.MdiChildren.OfType(Of Tran_GiftCard)().Single()
                Assert.Equal(30, Gift.idmodulo)
                Assert.True(Gift.Visible)
                Assert.True(Campana)
                ' Saving must produce exactly this one message and nothing else.
                Assert.Equal({"Campaña de Actualización de Datos: Datos actualizados"}, Vigia.Mensajes)
                ' The person is stored with the surname before the first name.
                Dim Persona As Integer = TiendaDePrueba.Ejecutar("SELECT IDPERSONA FROM M_PERSONAS WHERE NUMERO_IDENTIDAD=@n AND PERSONA='PEREZ ANA' AND CORREO_VENTA_ELECTRONICA='ana@correo.pe'", "@n", Dni)
                Assert.Equal(20D, CDec(TiendaDePrueba.Ejecutar("SELECT DESCUENTO FROM PROMOCION_MOTOR_DNI WHERE IDMOTOR=@m AND NUMERO_IDENTIDAD=@n AND IDPERSONA=@p", "@m", Motor, "@n", Dni, "@p", Persona)))
            Finally
                If F IsNot Nothing Then TiendaDePrueba.CerrarPuntoVenta(F)
            End Try
        End Using
    End Sub

    ''' <summary>Job 14: closing asks; No keeps the window, Yes closes it and brings back the launcher.</summary>
    <Fact>
    Public Sub CerrarPreguntaYSiVuelveAlLanzador()
        Dim Tienda As New TiendaDePrueba(1, {}, {})
        Dim F As Main_Pos_Oline = Nothing
        Try
            F = Abrir()

            ' "No" is queued before Close because Close shows the "Salir" question modally.
            TiendaDePrueba.Responder("Salir", "No")
            F.Close()
            ' Answering No cancels the close, so the window is neither disposed nor hidden, and no
            ' launcher opens.
            Assert.False(F.IsDisposed)
            Assert.True(F.Visible)
            Assert.Empty(Application.OpenForms.OfType(Of Main_Inicio)())

            TiendaDePrueba.Responder("Salir", "Yes")
            F.Close()
            ' Answering Yes hides the window and shows the launcher again.
            Assert.False(F.Visible)
            Assert.True(Application.OpenForms.OfType(Of Main_Inicio)().Single().Visible)
        Finally
            ' If the window is already closed, only its timers are stopped and the launcher
            ' closed.
            If F IsNot Nothing Then TiendaDePrueba.CerrarPuntoVenta(F)
        End Try
    End Sub

End Class
