''' <summary>
''' Holds one entry that can point to a parent through IdPadre. IdProyecto is a Byte, so only 0 to
''' 255 fit and 256 fails to convert. IdModulo is a String while the other ids are Integers.
''' </summary>
Public Class Menu_BE

    Public Property Codigo_Estado As String
    Public Property Flag_Menu As String
    Public Property Flag_Operativo As String
    Public Property Formulario As String
    Public Property IdAuditoria As Integer
    Public Property IdMenu As Integer
    Public Property IdModulo As String
    Public Property IdPadre As Integer
    Public Property IdPrograma As Integer
    Public Property IdProyecto As Byte
    Public Property Menu As String
    Public Property Orden As Integer
End Class
