Public Class MotorPromociones_BE
End Class
