''' <summary>
''' Flat property bag for one auxiliar record, holding names, identity document, contact, address,
''' delivery and birthday data, with no logic or validation. Every Flag_ member is a free String, so
''' nothing here enforces the allowed values. The birthday is held both as Cumpleanio text and as
''' Integer Cumpleanio_Dia and Cumpleanio_Mes, and nothing keeps them in step. Unset Integer codes
''' such as Codigo_Ubigeo read as 0.
''' </summary>
Public Class Auxiliar_BE

    Public Property Apellido_Materno As String
    Public Property Apellido_Paterno As String
    Public Property Auxiliar As String
    Public Property Codigo_Auxiliar As Integer
    Public Property Codigo_Estado As String
    Public Property Codigo_Pais As Integer
    Public Property Codigo_Punto_Emision_Origen As String
    Public Property Codigo_Ubigeo As Integer
    Public Property Codigo_Ubigeo_Entrega As Integer
    Public Property Codigo_Vendedor As Integer
    Public Property Contacto As String
    Public Property Cumpleanio As String
    Public Property Cumpleanio_Dia As Integer
    Public Property Cumpleanio_Mes As Integer
    Public Property Direccion As String
    Public Property Direccion_Entrega As String
    Public Property Email1 As String
    Public Property Flag_Extranjero As String
    Public Property Flag_Madre As String
    Public Property Flag_Multiple As String
    Public Property Flag_NoMailing As String
    Public Property Flag_PNatural As String
    Public Property Flag_Taller As String
    Public Property Movil As String
    Public Property Nombres As String
    Public Property Numero_Identidad As String
    Public Property Obs_Auxiliar As String
    Public Property Talla_Calzado As String
    Public Property Talla_Ropa As String
    Public Property Telefono As String
    Public Property Tipo_Auxiliar As String
    Public Property Tipo_Identidad As String
End Class
