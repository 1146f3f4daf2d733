Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessLogic

''' <summary>
''' First step of a credit note: the kind of document it refers to, from the documents set up in
''' the commercial parameters. Tag is "1" when accepted.
''' </summary>
Public Class FacturaBoleta
    Inherits Form

    ''' <summary>
    ''' Set only when a row is accepted. The caller should read it only once Tag is "1".
    ''' </summary>
    Public Property Codigo_Documento As String
    ''' <summary>
    ''' Copied from the chosen row: "S" for the two manual kinds and "N" for the others.
    ''' </summary>
    Public Property flag_docManual As String

    Private WithEvents lstDocumentos As New ListBox With {.Dock = DockStyle.Fill, .DisplayMember = "descripcion"}
    Private WithEvents btnAceptar As New Button With {.Text = "Aceptar", .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Documento de Referencia"
        Size = New Size(320, 260)
        StartPosition = FormStartPosition.CenterParent
        Controls.Add(lstDocumentos)
        Controls.Add(btnAceptar)
    End Sub

    ''' <summary>
    ''' The parameters are read with False. Each configured code becomes one row, in the fixed order
    ''' below.
    ''' </summary>
    Private Sub FacturaBoleta_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim BE As ParametroComercialVenta_BE = ParametroComercialVenta_BL.Obtener(False)
        Dim TB As New DataTable
        TB.Columns.Add("descripcion")
        TB.Columns.Add("codigo_documento")
        TB.Columns.Add("flag_docmanual")
        Agregar(TB, "FACTURA", BE.Doc_ticket_factura, "N")
        Agregar(TB, "BOLETA", BE.Doc_ticket_boleta, "N")
        Agregar(TB, "FACTURA ELECTRONICA", BE.doc_comprobante_factura, "N")
        Agregar(TB, "BOLETA ELECTRONICA", BE.doc_comprobante_boleta, "N")
        Agregar(TB, "FACTURA MANUAL", BE.Doc_factura_manual, "S")
        Agregar(TB, "BOLETA MANUAL", BE.Doc_boleta_manual, "S")
        lstDocumentos.DataSource = TB
    End Sub

    Private Sub Agregar(ByVal TB As DataTable, ByVal descripcion As String, ByVal codigo As String, ByVal manual As String)
        ' An empty or Nothing code leaves that kind out, so only kinds set up in the parameters
        ' can be chosen.
        If codigo <> "" Then TB.Rows.Add(descripcion, codigo, manual)
    End Sub

    ''' <summary>
    ''' Both the button and a double-click accept. With nothing selected, the method returns, the
    ''' form stays open and Tag stays unset.
    ''' </summary>
    Private Sub Aceptar() Handles btnAceptar.Click, lstDocumentos.DoubleClick
        Dim Fila As DataRowView = TryCast(lstDocumentos.SelectedItem, DataRowView)
        If Fila Is Nothing Then Return
        ' The row values are Object, and assigning them to the String properties converts them.
        Codigo_Documento = Fila("codigo_documento")
        flag_docManual = Fila("flag_docmanual")
        Tag = "1"
        Close()
    End Sub

End Class
