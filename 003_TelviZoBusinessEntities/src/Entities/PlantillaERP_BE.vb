Public Class PlantillaERP_BE
End Class
