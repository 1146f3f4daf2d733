''' <summary>
''' Keeps date and time apart: FECHA is a Date but HORA is a String, and neither is checked. Joining
''' them needs the caller to parse HORA.
''' </summary>
Public Class IngresoSalidaTrabajador_BE

    Public Property CODIGO_TRABAJADOR As String
    Public Property ENTRADA_SALIDA As String
    Public Property FECHA As Date
    Public Property HORA As String
    Public Property IDPERSONA As Integer
    Public Property IDSUCURSAL As Integer
    Public Property MAQUINA_CREACION As String
    Public Property RELOJ As String
    Public Property USUARIO_CREACION As String
End Class
