Imports System.Windows.Forms
Imports TelviZo.Asincrono
Imports TelviZo.BusinessEntities
Imports Xunit

''' <summary>
''' The module launcher (jobs.md items 2 and 3) through the program's own Main_Inicio, for a user
''' of the SQL Server stand-in with accesses to some modules.
''' </summary>
<Collection("Programa")>
Public Class LanzadorTests

    ''' <summary>Job 2: only the modules the user may open are cards, each with its image; the second card is focused.</summary>
    <Fact>
    Public Sub MuestraSoloLosModulosPermitidosConSuImagen()
        Dim Tienda As New TiendaDePrueba(1, {}, {General.eModulo.SeguridadHH, General.eModulo.Compras30})
        Using L As New Main_Inicio
            L.Show()

            Dim Modulos As DataTable = L.GridControl1.DataSource
            Assert.Equal({20, 30}, Modulos.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("idmodulo"))))
            Assert.Equal(2, L.GridControl1.Controls.Count)
            Assert.All(L.GridControl1.Controls.Cast(Of Control)(), Sub(Tarjeta) Assert.NotNull(Tarjeta.Controls.OfType(Of PictureBox)().Single().Image))
            Assert.Equal(30, CInt(L.LayoutView1.GetFocusedRowCellValue("idmodulo")))
            Assert.Equal("Cajero " & Tienda.IdEmpresa, L.labUsuario.Text)
        End Using
    End Sub

    ''' <summary>Job 3: accepting module 30 opens the point-of-sale window and closes the launcher.</summary>
    <Fact>
    Public Sub ElModulo30AbreElPuntoDeVentaYCierraElLanzador()
        Dim Tienda As New TiendaDePrueba(1, {}, {General.eModulo.SeguridadHH, General.eModulo.Compras30})
        Dim L As New Main_Inicio
        L.Show()
        Using Vigia As New TiendaDePrueba.Vigia
            Try
                L.Aceptar()

                Assert.True(L.IsDisposed)
                Dim F As Main_Pos_Oline = Application.OpenForms.OfType(Of Main_Pos_Oline)().Single()
                Assert.Equal("TIENDA " & Tienda.IdEmpresa, F.Text)
                Assert.True(Vigia.Mensajes.Count = 0, String.Join(" / ", Vigia.Mensajes))
            Finally
                For Each F As Main_Pos_Oline In Application.OpenForms.OfType(Of Main_Pos_Oline)().ToList()
                    TiendaDePrueba.CerrarPuntoVenta(F)
                Next
            End Try
        End Using
    End Sub

    ''' <summary>Job 3: double-clicking the card of module 20 opens Main_Administrador and closes the launcher.</summary>
    <Fact>
    Public Sub DobleClicEnElModulo20AbreElAdministrador()
        Dim Tienda As New TiendaDePrueba(1, {}, {General.eModulo.SeguridadHH, General.eModulo.Compras30})
        Dim L As New Main_Inicio
        L.Show()
        Try
            Dim Tarjeta As Control = L.GridControl1.Controls.Cast(Of Control)().Single(Function(c) CInt(c.Tag) = 0)
            GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Tarjeta, {EventArgs.Empty})

            Assert.True(L.IsDisposed)
            Assert.True(Application.OpenForms.OfType(Of Main_Administrador)().Single().Visible)
        Finally
            For Each V As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) TypeOf f Is Main_Administrador OrElse TypeOf f Is Main_Inicio).ToList()
                V.Close()
            Next
            For Each V As Main_Inicio In Application.OpenForms.OfType(Of Main_Inicio)().ToList()
                V.Close()
            Next
        End Try
    End Sub

End Class
