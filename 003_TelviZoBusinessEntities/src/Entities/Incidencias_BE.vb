''' <summary>
''' Holds an error report with user, machine, IP, email, module and an image as bytes. The message,
''' stack trace, target site and inner exception are kept as plain text.
''' </summary>
Public Class Incidencias_BE

    Public Property codigo_usuario As String
    Public Property Data As String
    Public Property Email As String
    Public Property Idmodulo As Integer
    Public Property imagen As Byte()
    Public Property inner_exception As String
    Public Property IP As String
    Public Property maquina As String
    Public Property message As String
    Public Property stack_trace As String
    Public Property target_site As String
End Class
