Public Class MotorPromocionesCombo_BE
End Class
