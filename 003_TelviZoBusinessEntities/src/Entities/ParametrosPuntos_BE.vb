''' <summary>
''' Holds point-percentage, welcome-message and SMTP settings with a sucursales list of SucursalBE.
''' smtp_puerto is a String, so a port such as "587" must be parsed before use. sucursales is
''' Nothing until a caller assigns a List.
''' </summary>
Public Class ParametrosPuntos_BE

    Public Property bienvenida_asunto As String
    Public Property bienvenida_mensaje As String
    Public Property bienvenida_remitente As String
    Public Property codigo_estado As String
    Public Property factor_importacion As Decimal
    Public Property flag_mensaje_bienvenida As String
    Public Property idauditoria As Integer
    Public Property nombre_tarjeta As String
    Public Property porcentaje_puntos As Decimal
    Public Property smtp_clave As String
    Public Property smtp_email_prueba As String
    Public Property smtp_flag_autenticacion_ssl As String
    Public Property smtp_puerto As String
    Public Property smtp_servidor_saliente As String
    Public Property smtp_usuario As String
    Public Property sucursales As List(Of ParametrosPuntos_BE.SucursalBE)
    Public Property tipo_Cambio As Decimal

    ''' <summary>
    ''' Wraps a single idsucursal, so branches travel as a list of objects rather than bare
    ''' Integers.
    ''' </summary>
    Public Class SucursalBE

        Public Property idsucursal As Integer
    End Class
End Class
