''' <summary>
''' Holds one template row; Flag_Predeterminado is a String, and nothing here limits it to one row
''' per IdTipo.
''' </summary>
Public Class Plantilla_BE

    Public Property Archivo As String
    Public Property Codigo_Estado As String
    Public Property Flag_Predeterminado As String
    Public Property IdAuditoria As Integer
    Public Property IdPlantilla As Integer
    Public Property IdTipo As Integer
    Public Property Plantilla As String
End Class
