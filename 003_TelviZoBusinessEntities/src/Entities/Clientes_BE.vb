''' <summary>
''' Serves only as a container for three nested shapes and declares no properties of its own, so the
''' nested classes are used directly and nothing links their instances. Every member of CreditosBE,
''' DistribucionBE and ReferenciaVentasBE is a String, including ids such as IdCanal, the
''' LineaCredito value and dates such as FechaNacimiento and VencimientioGarantia. Any parsing of
''' numbers or dates therefore happens outside these classes.
''' </summary>
Public Class Clientes_BE

    Public Class CreditosBE

        Public Property DocumentoReferencia As String
        Public Property Entidad As String
        Public Property FlagAprobado As String
        Public Property Idgarantia As String
        Public Property Kardex As String
        Public Property LineaCredito As String
        Public Property Notario As String
        Public Property Observaciones As String
        Public Property VencimientioGarantia As String
    End Class

    Public Class DistribucionBE

        Public Property DiasVisita As String
        Public Property IdCanal As String
        Public Property Idcluster As String
        Public Property IdModulo As String
        Public Property IdRuta As String
        Public Property IdTipoCliente As String
        Public Property IdTipoNegocio As String
        Public Property IdZona As String
        Public Property Ubigeo As String
    End Class

    Public Class ReferenciaVentasBE

        Public Property ApellidoMaterno As String
        Public Property ApellidoPaterno As String
        Public Property FechaNacimiento As String
        Public Property Observaciones As String
        Public Property PrimerNombre As String
        Public Property SegundoNombre As String
    End Class
End Class
