' The audit movement states (auditoria_movimientos.idestado) under the names the DAOs pass to
' Auditoria_DAO.Nuevo_Movimientos: 1 new, 2 change, 5 annulment, 11 reversal, 22 posting, 24 change
' of period or of account. Each value follows the literal the other DAOs write for the same glosa.

Partial Public Class Auditoria_DAO

    Public Enum Accion
        NUEVO_VOUCHER = 1
        MODIFICACION_VOUCHER = 2
        ANULACION_VOUCHER = 5
    End Enum

    Public Enum Operaciones
        Actualizar = 2
    End Enum

    Public Enum Tipo_movimiento
        INSERT = 1
        UPDATE = 2
        ANULACION = 5
        CONTABILIZACION = 22
        CAMBIO_PERIODO = 24
    End Enum

    Public Enum eTipo_Movimiento
        Insertar = 1
        Actualizar = 2
    End Enum

End Class

Public Enum AccionDB
    Insert = 1
    Update = 2
End Enum

Public Enum AccionDocumentos
    Anula = 5
End Enum

''' <summary>Written when a promotion's header is saved again, so it is a change.</summary>
Public Enum Accion_BE
    CONSULTA = 2
End Enum

Public Enum Auditoria_TipoMovimiento
    Nuevo = 1
    Modificacion = 2
    Anulacion = 5
    CambiodePeriodo = 24
End Enum

Public Enum Type_Accion
    Nuevo = 1
    Modificacion = 2
    Anulacion = 5
End Enum

Public Enum Modo_Apertura
    Nuevo = 1
    Edicion = 2
End Enum

''' <summary>A cancellation of the document, written as the provisions write it (1).</summary>
Public Enum Movimiento_Tipo
    A = 1
End Enum

Public Enum tipo_movimiento_auditoria
    Nuevo_registro = 1
End Enum

Public Class Enumeradores
    Public Enum Accion
        Alta = 1
        Modificacion = 2
        Baja = 5
    End Enum
End Class

Public Class Enumerados
    Public Enum Acciones
        REGISTRAR = 1
        EXTORNAR = 11
        MODIFICAR = 24
    End Enum
End Class

Public Class SPM_Cls
    Public Class SPM_Enumerados
        Public Enum AccionMovAuditoria
            Nuevo = 1
            Modificacion = 2
        End Enum
    End Class
End Class
