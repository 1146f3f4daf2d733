''' <summary>
''' Carries one document line as flat auto-properties layered on BaseBe, keyed by the Integer pair
''' IDDocumento and IDDetalle. Up to three tributo slots each repeat a code, an international code
''' and a name. Amounts and quantities are Decimals that read 0 until set.
''' </summary>
Public Class DDocumentoBE
    Inherits BaseBe

    ''' <summary>
    ''' Typed Decimal despite its prefix, so it holds a number rather than True/False and reads 0
    ''' when never assigned.
    ''' </summary>
    Public Property bIndicaDescuentoItem As Decimal
    Public Property cCodigoRazonTributo As String
    Public Property cCodigoTributo As String
    ''' <summary>
    ''' The numbered suffixes form parallel slots. Each slot string stays Nothing when its slot is
    ''' not filled, so readers must tolerate Nothing in slots 2 and 3.
    ''' </summary>
    Public Property cCodigoTributo2 As String
    Public Property cCodigoTributo3 As String
    Public Property cCodigoTributoInternacional As String
    Public Property cCodigoTributoInternacional2 As String
    Public Property cCodigoTributoInternacional3 As String
    Public Property cNombreTributo As String
    Public Property cNombreTributo2 As String
    Public Property cNombreTributo3 As String
    Public Property cNumeroDocumento As String
    Public Property cOrdenItem As String
    Public Property cTipoDocumentoEmisor As String
    Public Property cTipoPrecio As String
    Public Property cUnidadMedida As String
    Public Property IDDetalle As Integer
    Public Property IDDocumento As Integer
    Public Property TipoConsulta As String
    Public Property vcCantidadItem As Decimal
    Public Property vcDescripcionItem As String
    Public Property vcMontoDescuentoItem As Decimal
    ''' <summary>
    ''' An unused amount slot reads 0, the same as a real zero amount, so a filled code field is the
    ''' only sign that a slot is in use.
    ''' </summary>
    Public Property vcMontoTributo2 As Decimal
    Public Property vcMontoTributo3 As Decimal
    Public Property vcMontoTributoLinea As Decimal
    Public Property vcMontoTributoLinea2 As Decimal
    Public Property vcValorUnitario As Decimal
    Public Property vcValorVentaItemCigv As Decimal
    Public Property vcValorVentaUnitarioSigv As Decimal
End Class
