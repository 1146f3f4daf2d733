''' <summary>
''' IdLocalizacionPadre can refer to another record's IdLocalizacion. Nothing here checks that such
''' a record exists, and an unset value reads as 0.
''' </summary>
Public Class Localizacion_BE

    Public Property IdLocalizacion As Integer
    Public Property IdLocalizacionPadre As Integer
    Public Property IdSucursal As Integer
    Public Property IdTipoLocalizacion As Integer
    Public Property Localizacion As String
End Class
