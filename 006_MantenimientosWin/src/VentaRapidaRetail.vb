Imports TelviZo.BusinessEntities

''' <summary>
''' Quick sale window. It receives the tables and parameters the point-of-sale window loaded and
''' shows each of them.
''' </summary>
Public Class VentaRapidaRetail
    Inherits Form

    Public Property BEParametrosPuntos As ParametrosPuntos_BE
    Public Property TBFormaPagoVenta As DataTable
    Public Property TBPuntosSucursales As DataTable
    Public Property TBPromociones As DataTable
    Public Property TBLiquidaciones As DataTable
    Public Property codigo_marca_sucursal As Integer
    Public Property TBValesAutomaticos As DataTable
    Public Property TBValesXAplicar As DataTable
    Public Property TBValesXAplicarCategoria As DataTable
    Public Property TBValesXAplicarTemporada As DataTable
    Public Property TBTarjeta As DataTable
    Public Property IdModulo As Integer

    Private Paginas As New TabControl With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Venta Rápida"
        Size = New Size(900, 600)
        Controls.Add(Paginas)
    End Sub

    Private Sub VentaRapidaRetail_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = Text & " - Marca " & codigo_marca_sucursal
        Agregar("Formas de Pago", New DataGridView With {.DataSource = TBFormaPagoVenta})
        Agregar("Tarjetas", New DataGridView With {.DataSource = TBTarjeta})
        Agregar("Promociones", New DataGridView With {.DataSource = TBPromociones})
        Agregar("Liquidaciones", New DataGridView With {.DataSource = TBLiquidaciones})
        Agregar("Vales Automáticos", New DataGridView With {.DataSource = TBValesAutomaticos})
        Agregar("Vales por Aplicar", New DataGridView With {.DataSource = TBValesXAplicar})
        Agregar("Vales por Categoría", New DataGridView With {.DataSource = TBValesXAplicarCategoria})
        Agregar("Vales por Temporada", New DataGridView With {.DataSource = TBValesXAplicarTemporada})
        Agregar("Puntos", New PropertyGrid With {.SelectedObject = BEParametrosPuntos})
        Agregar("Puntos por Sucursal", New DataGridView With {.DataSource = TBPuntosSucursales})
    End Sub

    Private Sub Agregar(ByVal titulo As String, ByVal control As Control)
        Dim Pagina As New TabPage(titulo)
        control.Dock = DockStyle.Fill
        If TypeOf control Is DataGridView Then
            CType(control, DataGridView).ReadOnly = True
            CType(control, DataGridView).AllowUserToAddRows = False
        End If
        Pagina.Controls.Add(control)
        Paginas.TabPages.Add(Pagina)
    End Sub

End Class
