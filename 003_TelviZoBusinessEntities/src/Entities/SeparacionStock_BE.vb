''' <summary>
''' Flat record with upper-case names: four Integer identifiers, three text fields and
''' FECHA_EMISION, which stays Date.MinValue until set.
''' </summary>
Public Class SeparacionStock_BE

    Public Property CODIGO_ESTADO As String
    Public Property FECHA_EMISION As Date
    Public Property GLOSA As String
    Public Property IDAUDITORIA As Integer
    Public Property IDORDEN As Integer
    Public Property IDSEPARACION As Integer
    Public Property IDSEPARACION_TIPO As Integer
    Public Property NUMERO_ORDEN As String
End Class
