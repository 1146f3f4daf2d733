''' <summary>
''' Holds twelve String properties and no numeric types. Values such as Numero_identidad,
''' Numero_licencia, Placa and Telefono therefore keep any leading zeros and formatting as entered.
''' </summary>
Public Class Transportista_BE

    Public Property Codigo_transportista As String
    Public Property Conductor As String
    Public Property Constancia_inscripcion As String
    Public Property Direccion As String
    Public Property Inscripcion As String
    Public Property Numero_identidad As String
    Public Property Numero_licencia As String
    Public Property Placa As String
    Public Property Telefono As String
    Public Property Tipo_identidad As String
    Public Property Transportista As String
    Public Property Vehiculo As String
End Class
