''' <summary>
''' Holds company data such as fiscal addresses and tax identifiers. It also holds a PFX certificate
''' as raw bytes, with Certificado_Nombre and Certificado_Clave kept as plain Strings.
''' </summary>
Public Class Empresa_BE

    Public Property Cabecera_Reporte As String
    Public Property Certificado_Clave As String
    Public Property Certificado_Nombre As String
    Public Property Certificado_pfx As Byte()
    Public Property Direccion As String
    Public Property DIRECCION_FISCAL1 As String
    Public Property DIRECCION_FISCAL2 As String
    Public Property Empresa As String
    Public Property idsucursal_cd As Integer
    Public Property idsucursal_fiscal As Integer
    Public Property RISunat As String
    Public Property RUC As String
    Public Property Telefono As String
End Class
