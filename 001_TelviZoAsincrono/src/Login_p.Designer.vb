<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Login_p
    Inherits DevExpress.XtraEditors.XtraForm

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.labUsuario = New DevExpress.XtraEditors.LabelControl()
        Me.txtUsuario = New System.Windows.Forms.TextBox()
        Me.labClave = New DevExpress.XtraEditors.LabelControl()
        Me.txtClave = New System.Windows.Forms.TextBox()
        Me.labMensaje = New DevExpress.XtraEditors.LabelControl()
        Me.cmdAceptar = New DevExpress.XtraEditors.SimpleButton()
        Me.cmdSalir = New DevExpress.XtraEditors.SimpleButton()
        Me.SuspendLayout()
        '
        'labUsuario
        '
        Me.labUsuario.Location = New System.Drawing.Point(20, 23)
        Me.labUsuario.Name = "labUsuario"
        Me.labUsuario.TabIndex = 0
        Me.labUsuario.Text = "Usuario"
        '
        'txtUsuario
        '
        Me.txtUsuario.Location = New System.Drawing.Point(90, 20)
        Me.txtUsuario.Name = "txtUsuario"
        Me.txtUsuario.Size = New System.Drawing.Size(170, 20)
        Me.txtUsuario.TabIndex = 1
        '
        'labClave
        '
        Me.labClave.Location = New System.Drawing.Point(20, 53)
        Me.labClave.Name = "labClave"
        Me.labClave.TabIndex = 2
        Me.labClave.Text = "Clave"
        '
        'txtClave
        '
        Me.txtClave.Location = New System.Drawing.Point(90, 50)
        Me.txtClave.Name = "txtClave"
        Me.txtClave.Size = New System.Drawing.Size(170, 20)
        Me.txtClave.TabIndex = 3
        Me.txtClave.UseSystemPasswordChar = True
        '
        'labMensaje
        '
        Me.labMensaje.ForeColor = System.Drawing.Color.DarkRed
        Me.labMensaje.Location = New System.Drawing.Point(20, 80)
        Me.labMensaje.Name = "labMensaje"
        Me.labMensaje.TabIndex = 4
        '
        'cmdAceptar
        '
        Me.cmdAceptar.Location = New System.Drawing.Point(90, 105)
        Me.cmdAceptar.Name = "cmdAceptar"
        Me.cmdAceptar.Size = New System.Drawing.Size(80, 25)
        Me.cmdAceptar.TabIndex = 5
        Me.cmdAceptar.Text = "&Aceptar"
        '
        'cmdSalir
        '
        Me.cmdSalir.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdSalir.Location = New System.Drawing.Point(180, 105)
        Me.cmdSalir.Name = "cmdSalir"
        Me.cmdSalir.Size = New System.Drawing.Size(80, 25)
        Me.cmdSalir.TabIndex = 6
        Me.cmdSalir.Text = "&Salir"
        '
        'Login_p
        '
        Me.AcceptButton = Me.cmdAceptar
        Me.CancelButton = Me.cmdSalir
        Me.ClientSize = New System.Drawing.Size(284, 145)
        Me.Controls.Add(Me.labUsuario)
        Me.Controls.Add(Me.txtUsuario)
        Me.Controls.Add(Me.labClave)
        Me.Controls.Add(Me.txtClave)
        Me.Controls.Add(Me.labMensaje)
        Me.Controls.Add(Me.cmdAceptar)
        Me.Controls.Add(Me.cmdSalir)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Login_p"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Ingreso al Sistema"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents labUsuario As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtUsuario As System.Windows.Forms.TextBox
    Friend WithEvents labClave As DevExpress.XtraEditors.LabelControl
    Friend WithEvents txtClave As System.Windows.Forms.TextBox
    Friend WithEvents labMensaje As DevExpress.XtraEditors.LabelControl
    Friend WithEvents cmdAceptar As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents cmdSalir As DevExpress.XtraEditors.SimpleButton

End Class
