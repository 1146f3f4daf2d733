Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessLogic

''' <summary>
''' Sign-in window the program starts with; Main_Inicio's change-user button opens it again. A
''' right user and password set the user in the settings and open Main_Inicio. A wrong pair or an
''' empty field is said in the window, which stays open.
''' </summary>
Public Class Login_p

    Private Sub cmdAceptar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAceptar.Click
        Ingresar()
    End Sub

    Private Sub cmdSalir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSalir.Click
        Me.Close()
    End Sub

    Public Function Ingresar() As Boolean
        labMensaje.Text = ""
        If txtUsuario.Text.Trim = "" Or txtClave.Text = "" Then
            labMensaje.Text = "Ingrese el usuario y la clave"
            Return False
        End If

        Try
            ' Verificar leaves Codigo_Usuario empty when no active user has this user and password.
            Dim BE As UsuarioBE = UsuarioBL.Verificar(txtUsuario.Text.Trim, txtClave.Text)
            If String.IsNullOrEmpty(BE.Codigo_Usuario) Then
                labMensaje.Text = "Usuario o clave incorrectos"
                txtClave.Text = ""
                txtClave.Focus()
                Return False
            End If

            ConfigurationManager.AppSettings.Set("usuario_id", BE.Codigo_Usuario)
            ConfigurationManager.AppSettings.Set("usuario", BE.Nombre)
            My.Settings.usuario_nombre = BE.Nombre

            ' Main_Inicio is shown before this window closes, so the application, which ends when
            ' its last window closes, keeps running.
            Main_Inicio.Show()
            Me.Close()
            Return True
        Catch ex As Exception
            labMensaje.Text = ex.Message
            Return False
        End Try
    End Function

End Class
