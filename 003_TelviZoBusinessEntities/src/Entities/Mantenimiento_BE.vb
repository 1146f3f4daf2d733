''' <summary>
''' Acts only as a container for five nested types, each pairing an Integer id with a String name;
''' the outer class has no members of its own.
''' </summary>
Public Class Mantenimiento_BE

    ''' <summary>
    ''' AreaBE is the only nested type with a second id, IdZona, which nothing checks against any
    ''' zone record.
    ''' </summary>
    Public Class AreaBE

        Public Property Area As String
        Public Property IdArea As Integer
        Public Property IdZona As Integer
    End Class

    Public Class CargoBE

        Public Property Cargo As String
        Public Property IdCargo As Integer
    End Class

    Public Class DivisionBE

        Public Property Division As String
        Public Property IdDivision As Integer
    End Class

    Public Class GerenciaBE

        Public Property Gerencia As String
        Public Property IdGerencia As Integer
    End Class

    Public Class ModalidadBE

        Public Property Idmodalidad As Integer
        Public Property Modalidad As String
    End Class
End Class
