Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports TelviZo.Asincrono
Imports TelviZo.BusinessEntities
Imports Xunit

''' <summary>
''' Sign-in (jobs.md item 1) through the program's own Login_p, against the SQL Server stand-in.
''' </summary>
<Collection("Programa")>
Public Class ProgramTests

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so the database is initialised before every test
    ''' in this class.
    ''' </summary>
    Public Sub New()
        SqlServerStandIn.Iniciar()
    End Sub

    ''' <summary>An active user of the LOCAL database with the password stored as ClaveCrear keeps it.</summary>
    Private Shared Function CrearUsuario(ByVal Clave As String) As String
        ' "U" followed by 8 uppercase hex characters of a new Guid, for example "U3F9A0C1B", gives
        ' each test a user code of its own.
        Dim Usuario As String = "U" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper()
        Using cn As New SqlConnection(General.Conexion())
            cn.Open()
            Using cmd As New SqlCommand("INSERT INTO sys_usuarios (codigo_usuario, nombre, clave, codigo_estado) VALUES (@u, @n, @c, '01')", cn)
                cmd.Parameters.AddWithValue("@u", Usuario)
                cmd.Parameters.AddWithValue("@n", "Cajero " & Usuario)
                ' The password is stored as ClaveCrear produces it, not as typed, so Ingresar must
                ' match the typed text against that stored form.
                cmd.Parameters.AddWithValue("@c", Definiciones.ClaveCrear(Clave))
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return Usuario
    End Function

    <Fact>
    Public Sub UnParIncorrectoLoDiceYLaVentanaQueda()
        Dim Usuario As String = CrearUsuario("clave1")
        Using F As New Login_p
            F.Show()
            F.txtUsuario.Text = Usuario
            F.txtClave.Text = "otra"

            ' A wrong password makes Ingresar return False and leaves the form open with its
            ' message.
            Assert.False(F.Ingresar())
            Assert.Equal("Usuario o clave incorrectos", F.labMensaje.Text)
            Assert.True(F.Visible)
            ' This check relies on earlier tests of the collection having closed their launchers.
            Assert.Empty(Application.OpenForms.OfType(Of Main_Inicio)())
        End Using
    End Sub

    <Fact>
    Public Sub UnParCorrectoDejaElUsuarioYAbreElLanzador()
        Dim Usuario As String = CrearUsuario("clave1")
        Dim F As New Login_p
        F.Show()
        F.txtUsuario.Text = Usuario
        F.txtClave.Text = "clave1"

        Assert.True(F.Ingresar())
        ' A successful sign-in writes the user code into the in-memory AppSettings, where the rest
        ' of the program reads it.
        Assert.Equal(Usuario, ConfigurationManager.AppSettings("usuario_id"))
        Assert.Equal("Cajero " & Usuario, TelviZo.Asincrono.My.MySettings.Default.usuario_nombre)
        ' On success the sign-in window disposes itself before the launcher takes over.
        Assert.True(F.IsDisposed)
        Dim Inicio As Main_Inicio = Application.OpenForms.OfType(Of Main_Inicio)().Single()
        ' Closed here so later tests that expect no launcher do not find this one.
        Inicio.Close()
    End Sub

End Class
