''' <summary>
''' Plain record pairing Integer idimportacion_concepto and idauditoria with concepto, abreviado and
''' state text.
''' </summary>
Public Class ConceptosImportaciones_BE

    Public Property abreviado As String
    Public Property codigo_estado As String
    Public Property concepto As String
    Public Property idauditoria As Integer
    Public Property idimportacion_concepto As Integer
End Class
