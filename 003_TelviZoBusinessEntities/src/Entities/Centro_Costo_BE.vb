''' <summary>
''' Groups four shapes as nested classes with no logic and no collection properties, so records
''' relate only through shared IdCC and IdAuditoria values that callers must copy across. DetalleBE
''' adds Centro_Costo text with a Centro_Costo_Padre string, DetalleDestinoContableBE adds an
''' IdPlanContable with Debe_Auto and Haber_Auto strings, and EmpresaBE carries only the two ids.
''' </summary>
Public Class Centro_Costo_BE

    Public Property Codigo_Estado As String
    Public Property Descripcion As String
    Public Property IdAuditoria As Integer
    Public Property IdCC As Integer

    Public Class DetalleBE

        Public Property Centro_Costo As String
        Public Property Centro_Costo_Padre As String
        Public Property Codigo_Alterno As String
        Public Property Codigo_Estado As String
        Public Property Descripcion As String
        Public Property IdAuditoria As Integer
        Public Property IdCC As Integer

        Public Class DetalleDestinoContableBE

            Public Property Centro_Costo As String
            Public Property Codigo_Estado As String
            Public Property Debe_Auto As String
            Public Property Haber_Auto As String
            Public Property IdAuditoria As Integer
            Public Property IdCC As Integer
            Public Property IdPlanContable As Integer
        End Class
    End Class

    Public Class EmpresaBE

        Public Property IdAuditoria As Integer
        Public Property IdCC As Integer
    End Class
End Class
