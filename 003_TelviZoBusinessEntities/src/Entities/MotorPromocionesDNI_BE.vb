Public Class MotorPromocionesDNI_BE
End Class
