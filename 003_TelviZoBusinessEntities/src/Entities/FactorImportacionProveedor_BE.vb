''' <summary>
''' Holds import factors for a supplier, port and shipment type. It has three tiers named chico,
''' estandar and grande, each with a String value and a Decimal factor, plus an Integer threshold in
''' MayorIgual.
''' </summary>
Public Class FactorImportacionProveedor_BE

    Public Property chico As String
    Public Property codigo_estado As String
    Public Property estandar As String
    Public Property factorChico As Decimal
    Public Property factorEstandar As Decimal
    Public Property factorGrande As Decimal
    Public Property grande As String
    Public Property idauditoria As Integer
    Public Property idFactor_Importacion_Proveedor As Integer
    Public Property idPersona As Integer
    Public Property idpuerto As Integer
    Public Property idTipo_Embarque As Integer
    Public Property MayorIgual As Integer
End Class
