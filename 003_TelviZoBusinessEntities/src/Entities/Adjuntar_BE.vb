''' <summary>
''' Attached files for the table named in Tabla. Each DetalleBE carries raw bytes, a file name and a
''' sequence number.
''' </summary>
Public Class Adjuntar_BE

    Public Property Detalles As List(Of Adjuntar_BE.DetalleBE)
    Public Property IdAdjuntar As Integer
    Public Property IdAuditoria As Integer
    Public Property Tabla As String

    Public Class DetalleBE

        Public Property Archivo As Byte()
        Public Property Nombre_Archivo As String
        Public Property Secuencia As Integer
    End Class
End Class
