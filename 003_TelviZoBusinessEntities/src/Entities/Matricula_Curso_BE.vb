Public Class Matricula_Curso_BE
End Class
