''' <summary>
''' Holds one row tying IDMOTOR to an IDEMPRESA and an IDSUCURSAL, with a DESCRIPCION.
''' </summary>
Public Class MotorPromocionesManuales_BE

    Public Property DESCRIPCION As String
    Public Property IDEMPRESA As Integer
    Public Property IDMOTOR As Integer
    Public Property IDSUCURSAL As Integer
End Class
