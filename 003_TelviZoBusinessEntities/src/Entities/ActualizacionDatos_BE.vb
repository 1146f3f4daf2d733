''' <summary>
''' Personal data for an update, every field held as text, including FECHA_NACIMIENTO and UBIGEO, so
''' nothing here parses dates or numbers.
''' </summary>
Public Class ActualizacionDatos_BE

    Public Property APELLIDO_MATERNO As String
    Public Property APELLIDO_PATERNO As String
    Public Property DIRECCION As String
    Public Property EMAIL1 As String
    Public Property FECHA_NACIMIENTO As String
    Public Property MARCA As String
    Public Property MOVIL As String
    Public Property NOMBRES As String
    Public Property NUMERO_IDENTIDAD As String
    Public Property PERSONA As String
    Public Property UBIGEO As String
End Class
