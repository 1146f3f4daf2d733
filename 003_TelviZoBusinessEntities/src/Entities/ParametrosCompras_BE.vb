''' <summary>
''' Holds purchasing configuration as flat properties with no logic. The day counts
''' dias_vencimiento_exterior and dias_vencimiento_local are Strings, so date arithmetic needs
''' parsing first: "30" must become 30 before AddDays. Flags with OC and SC suffixes are separate
''' values, and each must be set on its own.
''' </summary>
Public Class ParametrosCompras_BE

    Public Property dias_vencimiento_exterior As String
    Public Property dias_vencimiento_local As String
    Public Property flag_atiende_oc_completo As String
    Public Property Flag_cuentaContableOC As String
    Public Property Flag_cuentaContableSC As String
    Public Property Flag_partidaOC As String
    Public Property Flag_partidaSC As String
    Public Property Flag_proyectoOC As String
    Public Property Flag_proyectoSC As String
    Public Property Flag_requiere_ccproveedor As String
    Public Property Flag_verDetalleAP As String
    Public Property Flag_verDetalleOC As String
    Public Property Flag_verDetalleSC As String
    Public Property Idempresa_aprobacion As Integer
    Public Property Idgestor As Integer
    Public Property idTipo_Costeo_importacion As Integer
    Public Property Ruta_gestor As String
End Class
