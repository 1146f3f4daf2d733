''' <summary>
''' An approval setup for a group: a header with amount, currency, state and text flags, and three
''' child lists, Cuentas_contables, Detalles and Grupos, built from the nested classes. The account
''' rows and level rows repeat Idgrupo_aprobacion, which ties each row to the header's group.
''' </summary>
Public Class Aprobaciones_BE

    Public Property Codigo_estado As String
    Public Property Codigo_moneda As String
    ''' <summary>
    ''' All three child lists start as Nothing until a caller assigns them.
    ''' </summary>
    Public Property Cuentas_contables As List(Of Aprobaciones_BE.AprobacionCuentaContable_BE)
    Public Property Detalles As List(Of Aprobaciones_BE.AprobacionesDetalle_BE)
    Public Property Flag_ppto As String
    Public Property Flag_secuencia As String
    Public Property Flag_solicitud As String
    Public Property Glosa As String
    Public Property Grupos As List(Of Aprobaciones_BE.AprobacionesGrupos_BE)
    Public Property Idaprobacion As Integer
    Public Property Idauditoria As Integer
    Public Property Idempresa As Integer
    Public Property Idgrupo_aprobacion As Integer
    ''' <summary>
    ''' Decimal keeps exact cents, with no floating-point rounding.
    ''' </summary>
    Public Property Importe As Decimal
    Public Property Nombre_grupo As String

    Public Class AprobacionCuentaContable_BE

        Public Property Cuenta As String
        Public Property Idgrupo_aprobacion As Integer
        Public Property Idplancontable As Integer
    End Class

    Public Class AprobacionesDetalle_BE

        Public Property Idgrupo_aprobacion As Integer
        Public Property Nivel As Integer
        Public Property Requerido As String
    End Class

    Public Class AprobacionesGrupos_BE

        Public Property Codigo_usuario As String
    End Class

    Public Class AprobacionesTipo_BE

        Public Property Descripcion As String
        Public Property Idtipo_aprobacion As Integer
        Public Property Peso As Decimal
    End Class
End Class
