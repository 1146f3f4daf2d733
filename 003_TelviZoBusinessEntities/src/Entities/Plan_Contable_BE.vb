''' <summary>
''' Holds one Cuenta row linked to its parent through Cuenta_Padre, with the _Obligatorio and flag
''' properties stored as Strings. It shares the Integer IdTipoAnexo key with the nested TipoAnexoBE
''' and AnexoBE, and nothing here checks that the ids match existing rows. Tipo_Cuenta is an Integer
''' while Codigo_Naturaleza is text.
''' </summary>
Public Class Plan_Contable_BE

    Public Property Anexo_Obligatorio As String
    Public Property Auxiliar_Obligatorio As String
    Public Property CC_Obligatorio As String
    Public Property Codigo_Funcion As String
    ''' <summary>
    ''' Codigo_Moneda and Moneda are two separate Strings; setting one does not fill the other.
    ''' </summary>
    Public Property Codigo_Moneda As String
    Public Property Codigo_Naturaleza As String
    Public Property Cuenta As String
    Public Property Cuenta_Padre As String
    Public Property Cuenta_PDT As String
    Public Property Debe_Auto As String
    Public Property Descripcion As String
    Public Property Documento_Obligatorio As String
    Public Property FecVen_Obligatorio As String
    Public Property Flag_Automatico As String
    Public Property Flag_UltimoNivel As String
    Public Property Haber_Auto As String
    Public Property IdAuditoria As Integer
    ''' <summary>
    ''' IdPlanContable and Cuenta are kept separately; an unset IdPlanContable reads 0.
    ''' </summary>
    Public Property IdPlanContable As Integer
    Public Property IdTipoAnexo As Integer
    Public Property Moneda As String
    Public Property Monetaria As String
    Public Property Tipo_Cuenta As Integer

    Public Class AnexoBE

        Public Property Abreviado As String
        Public Property Anexo As String
        Public Property Codigo_Estado As String
        Public Property IdAnexo As Integer
        Public Property IdAuditoria As Integer
        Public Property IdTipoAnexo As Integer
    End Class

    Public Class TipoAnexoBE

        Public Property Abreviado As String
        Public Property Codigo_Estado As String
        Public Property IdAuditoria As Integer
        Public Property IdTipoAnexo As Integer
        Public Property TipoAnexo As String
    End Class
End Class
