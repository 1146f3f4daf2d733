''' <summary>
''' Holds one image as a byte array, Nothing until set, with two integer ids.
''' </summary>
Public Class foto_produccion_be

    Public Property idauditoria As Integer
    Public Property idfoto As Integer
    Public Property image As Byte()
End Class
