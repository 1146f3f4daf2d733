''' <summary>
''' Auto-properties only, with no logic: five integers that read 0 when unset and three strings,
''' including the two flags, that stay Nothing.
''' </summary>
Public Class VALIDA_DOC_VTA_UPBE

    Public Property COD_MARCA As Integer
    Public Property CODIGO_DOCUMENTO As String
    Public Property FLAG_QUEUE As String
    Public Property FLAG_VALIDA As String
    Public Property IDORDER As Integer
    Public Property IDSUCURSAL As Integer
    Public Property NUMERO_DOCUMENTO As Integer
    Public Property NUMERO_SERIE As Integer
End Class
