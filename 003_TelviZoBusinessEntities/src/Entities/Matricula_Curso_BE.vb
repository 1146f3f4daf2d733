''' <summary>
''' Holds Integer codes plus the bounds Min_Alumnos and Max_Alumnos. Nothing checks that Min_Alumnos
''' is at most Max_Alumnos, so 30 and 10 are accepted. Flag_Recuperable is a Boolean that defaults
''' to False.
''' </summary>
Public Class Matricula_Curso_BE

    Public Property Codigo_Admision As Integer
    Public Property Codigo_Curso As Integer
    Public Property Codigo_Estado As String
    Public Property Codigo_Matricula As String
    Public Property Codigo_Programa As Integer
    Public Property Codigo_Sede As Integer
    Public Property Codigo_Ubicacion As Integer
    Public Property Flag_Recuperable As Boolean
    Public Property IdAuditoria As Integer
    Public Property Max_Alumnos As Integer
    Public Property Min_Alumnos As Integer
End Class
