' Registers the inventory audit programs and the distribution liquidation and document programs in
' the ERP program catalog, with one Shared function per program, each doing an insert-or-update of
' a single catalog entry. Every function fills an Erp_Programa_BE with a fixed enum code, a module
' and a display title. It then asks Erp_Programa_DAO.Obtener_IdPrograma for the id stored under
' that code and module pair and attaches one read-only access detail. The entity goes to
' Erp_Programa_DAO.Actualiza when the id is positive and to Erp_Programa_DAO.Nuevo otherwise. The
' functions share no state and need no particular call order; each returns the Boolean produced by
' its save call.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient
Imports Utilitarios
Imports SPM

Partial Public Class Seguridad_DAO

#Region "PROGRAMAS DE AUDITORIA DE INVENTARIOS"

    ''' <summary>
    ''' Upserts the per-warehouse final-versus-initial balance audit under the inventory module. The
    ''' lookup key is the pair (Codigo, IdModulo), and the Programa title is not part of it. Editing
    ''' only the title text therefore keeps the same lookup and the same branch, and the new title
    ''' simply travels inside the entity to the save call.
    ''' </summary>
    Public Shared Function SFVsSIPorAlmacen_inventarios() As Boolean
        Try
            ' A new entity is built on every call and nothing is kept between calls, so each
            ' invocation reads the current id from the catalog again.
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            ' Codigo and IdModulo must both be set before the lookup, because Obtener_IdPrograma
            ' receives exactly these two values. Changing either one makes the lookup search a
            ' different key. If nothing is stored under that key, the function takes the Nuevo
            ' branch.
            obj.Codigo = General.ePrograma.AUDITORIA_SFVsSIXAlmacen
            obj.IdModulo = General.eModulo.INVENTARIOS
            obj.Programa = "AUDITORÍA - SALDO FINAL VS SALDO INICIAL POR ALMACÉN"
            ' Worked case: if the lookup yields 0, the branch below calls Nuevo. If it yields a
            ' positive id, say 12, the entity carries IdPrograma = 12 into Actualiza.
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            ' Leer is the only access level attached, and the detail's other fields stay at their
            ' defaults.
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            ' Detalles must be assigned before either save call, since the whole entity is passed.
            ' With this list, the entity handed over always holds exactly one detail.
            obj.Detalles = lstDetalle
            ' The test is strictly greater than zero, so 0 and negative ids both count as not yet
            ' registered and go to Nuevo.
            If obj.IdPrograma > 0 Then
                ' The Boolean from the save call is returned to the caller unchanged, with no
                ' further checks here.
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            ' Rethrows as a plain System.Exception carrying only the message. Callers therefore
            ' see neither the original exception type nor its stack trace or inner exception. Code
            ' that wraps these calls can only catch Exception in general, not a more specific
            ' type.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same upsert for the overall final-versus-initial balance audit, keyed by AUDITORIA_SFvsSI in
    ''' the inventory module. Its title differs from the per-warehouse program only by the POR
    ''' ALMACÉN suffix. The two stay separate catalog entries because their enum codes differ, not
    ''' because of the titles.
    ''' </summary>
    Public Shared Function SFvsSI_inventarios() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.AUDITORIA_SFvsSI
            obj.IdModulo = General.eModulo.INVENTARIOS
            obj.Programa = "AUDITORÍA - SALDO FINAL VS SALDO INICIAL"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the invalid-movements audit under code AUDITORIA_MovNoValidos in the inventory
    ''' module, with read access as its single detail.
    ''' </summary>
    Public Shared Function MovNoValidos_inventarios() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.AUDITORIA_MovNoValidos
            obj.IdModulo = General.eModulo.INVENTARIOS
            obj.Programa = "AUDITORÍA - MOVIMIENTOS NO VALIDOS"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            ' A failure inside either save call surfaces through the Catch below as a message-only
            ' exception rather than a False return. False reaches the caller only when Actualiza
            ' or Nuevo itself returns it.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the zero-balance movements audit, code AUDITORIA_MovimientosSaldoCero, inventory
    ''' module.
    ''' </summary>
    Public Shared Function MovimientosSaldoCero_inventarios() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            ' The enum value is what identifies this entry in the catalog lookup; the function
            ' name plays no part in it. Renaming the function leaves the stored program untouched,
            ' while changing this value points the lookup at another key.
            obj.Codigo = General.ePrograma.AUDITORIA_MovimientosSaldoCero
            obj.IdModulo = General.eModulo.INVENTARIOS
            obj.Programa = "AUDITORÍA - MOVIMIENTOS CON SALDO CERO"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the unit-cost variation audit, code AUDITORIA_VariacionCostoUnit, inventory
    ''' module, with the same read-only detail.
    ''' </summary>
    Public Shared Function VariacionCostoUnit_inventarios() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.AUDITORIA_VariacionCostoUnit
            obj.IdModulo = General.eModulo.INVENTARIOS
            obj.Programa = "AUDITORÍA - VARIACIÓN DE COSTO UNITARIO"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            ' When this function is rerun after a successful first registration and the lookup
            ' returns a positive id, this branch is taken. The already-stored entry is then passed
            ' to Actualiza, so repeated calls follow the update path.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the cost-adjustment codes audit, code AUDITORIA_CodigoAjusteCosto, inventory
    ''' module.
    ''' </summary>
    Public Shared Function CodigoAjusteCosto_inventarios() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.AUDITORIA_CodigoAjusteCosto
            obj.IdModulo = General.eModulo.INVENTARIOS
            obj.Programa = "AUDITORÍA - CÓDIGOS CON AJUSTE DE COSTO"

            ' The blank line above has no effect; the lookup still runs only after Codigo,
            ' IdModulo and Programa are all filled.
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the inconsistent-transfers audit, code AUDITORIA_TransferenciasInconsistentes,
    ''' inventory module.
    ''' </summary>
    Public Shared Function TransferenciasInconsistentes_inventarios() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.AUDITORIA_TransferenciasInconsistentes
            obj.IdModulo = General.eModulo.INVENTARIOS
            obj.Programa = "AUDITORÍA - TRANSFERENCIAS INCONSISTENTES"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the transfers-between-warehouses audit, code AUDITORIA_TransferenciaAlmacenes,
    ''' inventory module. It is the last function in the inventory audit group.
    ''' </summary>
    Public Shared Function TransferenciaAlmacenes_inventarios() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            ' Both transfer audits share the inventory module, so this code alone keeps their
            ' catalog entries apart.
            obj.Codigo = General.ePrograma.AUDITORIA_TransferenciaAlmacenes
            obj.IdModulo = General.eModulo.INVENTARIOS
            obj.Programa = "AUDITORÍA - TRANSFERENCIA ENTRE ALMACENES"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "PROGRAMAS DE LIQUIDACION Y DOCUMENTOS DE DISTRIBUCION"

    ''' <summary>
    ''' The distribution group starts here and follows the same upsert as the audit functions.
    ''' IdModulo is DISTRIBUCION, so the lookup key differs from the inventory programs even when
    ''' comparing codes. This function registers sales liquidation under
    ''' LIQUIDACION_liquidacionVentas.
    ''' </summary>
    Public Shared Function liquidacionVentas_distribucion() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.LIQUIDACION_liquidacionVentas
            obj.IdModulo = General.eModulo.DISTRIBUCION
            obj.Programa = "LIQUIDACIÓN - LIQUIDACION VENTAS"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            ' The module is part of the key: an entry stored with the same code under another
            ' module would not be found by this lookup, and the function would go to Nuevo.
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers comodato liquidation, code LIQUIDACION_liquidacionComodato, distribution module,
    ''' read-only detail.
    ''' </summary>
    Public Shared Function liquidacionComodato_distribucion() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.LIQUIDACION_liquidacionComodato
            obj.IdModulo = General.eModulo.DISTRIBUCION
            obj.Programa = "LIQUIDACIÓN - LIQUIDACION COMODATO"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers cash liquidation, code LIQUIDACION_LiquidacionCaja, distribution module.
    ''' </summary>
    Public Shared Function liquidacionCaja_distribucion() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.LIQUIDACION_LiquidacionCaja
            obj.IdModulo = General.eModulo.DISTRIBUCION
            obj.Programa = "LIQUIDACIÓN - LIQUIDACION CAJA"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the current-account program, code LIQUIDACION_CuentaCorriente, distribution
    ''' module. The function name starts with lowercase cuenta and ends in _Distribucion, but only
    ''' the enum code and module matter to the lookup.
    ''' </summary>
    Public Shared Function cuentaCorriente_Distribucion() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.LIQUIDACION_CuentaCorriente
            obj.IdModulo = General.eModulo.DISTRIBUCION
            obj.Programa = "LIQUIDACIÓN - CUENTA CORRIENTE"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the advances program, code LIQUIDACION_Adelantos, distribution module.
    ''' </summary>
    Public Shared Function adelantos_distribucion() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.LIQUIDACION_Adelantos
            obj.IdModulo = General.eModulo.DISTRIBUCION
            obj.Programa = "LIQUIDACIÓN - ADELANTOS"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the regularization program, code LIQUIDACION_Regularizacion, distribution module.
    ''' </summary>
    Public Shared Function regularizacion_distribucion() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.LIQUIDACION_Regularizacion
            obj.IdModulo = General.eModulo.DISTRIBUCION
            obj.Programa = "LIQUIDACIÓN - REGULARIZACIÓN"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the money-transfer program, code LIQUIDACION_transferenciaDinero, distribution
    ''' module.
    ''' </summary>
    Public Shared Function transferenciaDinero_distribucion() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.LIQUIDACION_transferenciaDinero
            obj.IdModulo = General.eModulo.DISTRIBUCION
            obj.Programa = "LIQUIDACIÓN - TRANSFERENCIA DE DINERO"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the cheque-transfer program, code LIQUIDACION_transferenciaCheques. It is kept
    ''' apart from the money-transfer entry only by its code, since both use the distribution
    ''' module.
    ''' </summary>
    Public Shared Function transferenciaCheques_distribucion() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.LIQUIDACION_transferenciaCheques
            obj.IdModulo = General.eModulo.DISTRIBUCION
            obj.Programa = "LIQUIDACIÓN - TRANSFERENCIA DE CHEQUES"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the distribution analysis program, code LIQUIDACION_Analisis_Distribucion,
    ''' distribution module.
    ''' </summary>
    Public Shared Function AnalisisDistribucion_distribucion() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.LIQUIDACION_Analisis_Distribucion
            obj.IdModulo = General.eModulo.DISTRIBUCION
            obj.Programa = "LIQUIDACIÓN - ANÁLISIS DE DISTRIBUCIÓN"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the sales register. Its enum member carries the LIQUIDACION_ prefix while its
    ''' title begins with DOCUMENTOS. The title prefix is display text only and has no effect on the
    ''' lookup or the branch taken.
    ''' </summary>
    Public Shared Function RegistroVentas_distribucion() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.LIQUIDACION_RegistroVentas
            obj.IdModulo = General.eModulo.DISTRIBUCION
            ' From here on, each title uses the DOCUMENTOS prefix; the lookup still depends only
            ' on the code and the DISTRIBUCION module.
            obj.Programa = "DOCUMENTOS - REGISTRO DE VENTAS"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the comodato register, code Liquidacion_RegistroComodato, distribution module. It
    ''' is a separate entry from comodato liquidation because the codes differ.
    ''' </summary>
    Public Shared Function RegistroComodato_distribucion() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.Liquidacion_RegistroComodato
            obj.IdModulo = General.eModulo.DISTRIBUCION
            obj.Programa = "DOCUMENTOS - REGISTRO DE COMODATO"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the guarantee-deposit register, code Liquidacion_RegistroDepositosGarantia,
    ''' distribution module.
    ''' </summary>
    Public Shared Function RegistroDepositosGarantia_distribucion() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.Liquidacion_RegistroDepositosGarantia
            obj.IdModulo = General.eModulo.DISTRIBUCION
            obj.Programa = "DOCUMENTOS - REGISTRO DE DEPÓSITOS EN GARANTÍA"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the asset-control register, code Liquidacion_RegistroControlActivos, distribution
    ''' module. It is the last program in the distribution group.
    ''' </summary>
    Public Shared Function RegistroControlActivos_distribucion() As Boolean
        Try
            Dim obj As New Erp_Programa_BE
            Dim objDetalle As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            obj.Codigo = General.ePrograma.Liquidacion_RegistroControlActivos
            obj.IdModulo = General.eModulo.DISTRIBUCION
            obj.Programa = "DOCUMENTOS - REGISTRO DE CONTROL DE ACTIVOS"
            obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obj.Codigo, obj.IdModulo)
            objDetalle = New Erp_Programa_BE.DetalleBE
            objDetalle.IdAcceso = Definiciones.eTipoAcceso.Leer
            lstDetalle.Add(objDetalle)
            obj.Detalles = lstDetalle
            If obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obj)
            Else
                ' Reached when the lookup returned 0 or a negative id. The entity is passed with
                ' that same non-positive IdPrograma and the single Leer detail.
                Return Erp_Programa_DAO.Nuevo(obj)
            End If
        Catch ex As Exception
            ' As in every function here, any exception from the lookup or the save is rethrown as
            ' a new Exception holding only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
