' Declares the designer-generated half of a DevExpress ribbon form: its disposal, its ribbon
' buttons, a UI-thread timer, a background worker, and fields holding parametric sale data and
' timing settings. Dispose releases the designer's component container before handing off to the
' base form.
Imports RabbitMQ.Client
Imports Newtonsoft.Json
Imports System.Threading
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessLogic

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Main_Pos_Oline
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The container only exists when the designer has added components, so the Nothing check
        ' avoids a null reference on a form without any.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Runs whether or not disposing is True, so the base form always gets to release its own
        ' resources.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnGiftCard As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnCuentasXCobrar As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnEntreTiendas As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnAvanceMeta As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnSeguimientoTRF As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnRegAsistencia As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnincidentes As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnEntradaOC As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnActualizarSqlCompact As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarButtonItem2 As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnVentasLocal As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, unlike the BackgroundWorker below, whose
    ''' DoWork runs on a pool thread.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents btnVentaOnline As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnPedidosWeb As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents btnCampañaActualizacionDatos As DevExpress.XtraBars.BarButtonItem

#Region "Campos"

    Dim Filas_Empresa() As DataRow
    Dim BE_Aux As Persona_BE

    '----- formas de pago del comercial -------'
    '-------DATOS PARAMETRICOS--------'
    Private codigo_marca_sucursal As Int32
    ''' <summary>
    ''' Decimal keeps exchange-rate values exact in base ten, where Double would round them.
    ''' </summary>
    Dim Tipo_Cambio_Comercial As Decimal
    Dim TC_Venta As Decimal
    Dim flag_promocion_cruzada As Boolean
    Dim Flag_Origen_NC As String
    Dim Origen_NC As String

    '---ARCHIVOS----

    '------------Timer asíncrono--------
    Private Const API_TOKEN As String = "YOUR_API_TOKEN"
    ''' <summary>
    ''' Against the five-minute limit below, 5 minutes is 300 seconds, or five intervals of 60
    ''' seconds.
    ''' </summary>
    Private Const INTERVALO_SEGUNDOS As Integer = 60
    Private Const RUTA_LOG_COLAS_API As String = "C:\Torberio-Data"
    ''' <summary>
    ''' Both timestamps hold Date.MinValue until they are assigned.
    ''' </summary>
    Private ultimoMovimientoVentas As Date
    Private ultimoMovimientoGuias As Date
    Private Const MAX_MINUTOS_SIN_MOVIMIENTO As Integer = 5

    Private servicioColasLocal As Mantenimientos.Win.ColasVentasLocal

#End Region

End Class
