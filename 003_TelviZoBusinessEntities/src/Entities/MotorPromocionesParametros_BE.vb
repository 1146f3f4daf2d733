''' <summary>
''' Holds one set of String switches keyed by IDMOTOR_PARAMETRO. Each MotorPromociones_BE instance
''' creates one of these in its PARAMETROS property.
''' </summary>
Public Class MotorPromocionesParametros_BE

    Public Property CODIGO_VALE_GENERICO As String
    ''' <summary>
    ''' Every FLAG_ field is a String, not a Boolean, so any text is accepted and an unset flag is
    ''' Nothing, not False.
    ''' </summary>
    Public Property FLAG_2DO_PRODUCTO As String
    Public Property FLAG_ACUMULA_PUNTOS As String
    Public Property FLAG_CATEGORIAS As String
    Public Property FLAG_CATEGORIAS2 As String
    Public Property FLAG_COMBO As String
    Public Property FLAG_CONVENIOS As String
    Public Property FLAG_DNI As String
    Public Property FLAG_GLOBAL As String
    Public Property FLAG_GRATIS As String
    Public Property FLAG_LISTA_NEGRA As String
    Public Property FLAG_LISTA_PRECIO_OFERTA As String
    Public Property FLAG_LISTA_PRODUCTOS As String
    Public Property FLAG_LISTA_PRODUCTOS2 As String
    Public Property FLAG_MARCA As String
    Public Property FLAG_TEMPORADAS As String
    ''' <summary>
    ''' FLAG_TIPO_COMPRA and FLAG_TIPOCOMPRA are separate properties; setting one leaves the other
    ''' unchanged.
    ''' </summary>
    Public Property FLAG_TIPO_COMPRA As String
    Public Property FLAG_TIPOCOMPRA As String
    Public Property FLAG_VALE_AUTO As String
    Public Property FLAG_VALE_GENERICO As String
    Public Property IDMOTOR_PARAMETRO As Integer
End Class
