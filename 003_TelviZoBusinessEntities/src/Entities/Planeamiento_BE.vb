''' <summary>
''' Holds one plan header with FECHA_INICIO, FECHA_FIN and a nested Movimiento enum; nothing here
''' checks the order of the two dates.
''' </summary>
Public Class Planeamiento_BE

    Public Property Codigo_Estado As String
    Public Property CODIGO_MARCA As String
    Public Property CODIGO_SOLICITANTE As String
    Public Property FECHA_FIN As Date
    Public Property FECHA_INICIO As Date
    Public Property IDPLAN As Integer
    Public Property IDTEMPORADA As Integer
    Public Property TIPO_PLAN As String
    Public Property TITULO As String

    ''' <summary>
    ''' Movimiento starts at 1, so a default-initialised variable of this enum holds 0, which
    ''' matches neither NUEVO nor EDITADO.
    ''' </summary>
    Public Enum Movimiento
        NUEVO = 1
        EDITADO = 2
    End Enum
End Class
