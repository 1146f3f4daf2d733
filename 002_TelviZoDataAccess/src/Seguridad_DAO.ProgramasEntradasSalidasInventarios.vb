' Registers the security catalogue entries for purchasing and warehouse screens. Each of the
' sixteen shared functions builds one Erp_Programa_BE with a program code, a module and a caption,
' then attaches one DetalleBE per allowed access type and saves the result. Before saving, it
' looks up the existing id through Erp_Programa_DAO.Obtener_IdPrograma using the code and module;
' a positive id sends the entity to Actualiza, and anything else sends it to Nuevo. The functions
' share no fields and none calls another, so they can run in any order. Each one returns the
' Boolean from its save call.
Imports TelviZo.BusinessEntities.Definiciones

Imports TelviZo.BusinessEntities.General
Partial Public Class Seguridad_DAO
    ''' <summary>
    ''' Purchasing-module consultation registered with a single VER detail, so this program ends up
    ''' with exactly one access type. Several later functions repeat this one-entry shape.
    ''' </summary>
    Public Shared Function ProcesamientoSCOC_compras() As Boolean
        Try
            ' The entity starts empty. Codigo and IdModulo must be filled before the lookup below
            ' because they are the only arguments that lookup receives.
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            ' A new list is created on every call, so entries from an earlier call can never leak
            ' into this one.
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.PROCESAMIENTO_DE_SOLICITUDES
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.COMPRAS
            ' The caption is set before the lookup but is not passed to it, so editing this text
            ' does not change which existing record is matched.
            mBEP.Programa = "CONSULTAS - PROCESAMIENTO DE SOLICITUDES A ORDEN DE COMPRA"
            ' The lookup result chooses the save path. For example, a returned 37 leaves
            ' IdPrograma at 37 and Actualiza receives the entity, while a returned 0 leaves it at
            ' 0 and Nuevo is called instead.
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            ' A fresh DetalleBE is made for each entry, and only IdAcceso is set on it. Any other
            ' detail fields keep whatever values the constructor gives them.
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            ' Detalles is assigned only after the list is complete, so it holds every entry
            ' whether the property keeps the list reference or copies it.
            mBEP.Detalles = mListadoMBEPD
            ' The test is strictly greater than zero, so a zero id and a negative id both take the
            ' Nuevo branch.
            If mBEP.IdPrograma > 0 Then
                ' The Boolean from the save call is returned unchanged. This function adds no
                ' success check of its own, and a False result is not turned into an exception.
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            ' A new Exception is thrown carrying only the original message. The original
            ' exception's type is not kept and no inner exception is set, so callers can only
            ' catch Exception and read Message.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Maintenance screen in the purchasing module, registered with six access types in this list
    ''' order: VER, EDITAR, ELIMINAR, CLP, COPIAR and NUEVO.
    ''' </summary>
    Public Shared Function ConceptoImportaciones_compras() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.CONCEPTO_IMPORTACION
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.COMPRAS
            mBEP.Programa = "MANTENIMIENTO - CONCEPTO IMPORTACIONES"
            ' Codigo and IdModulo are both set above, so the lookup receives CONCEPTO_IMPORTACION
            ' and COMPRAS as its two arguments.
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            ' mBEPD is pointed at a new instance before each Add. Reusing one instance would place
            ' the same object in the list several times, and every entry would then show the last
            ' IdAcceso assigned.
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.EDITAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.ELIMINAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.CLP
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.COPIAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.NUEVO
            mListadoMBEPD.Add(mBEPD)
            ' The list now holds six entries. Adding or removing an access type for this program
            ' means adding or removing one create, assign and Add group above this line.
            mBEP.Detalles = mListadoMBEPD
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Purchasing consultation registered with VER only. Apart from its ePrograma member and
    ''' caption, its steps match ProcesamientoSCOC_compras.
    ''' </summary>
    Public Shared Function tendenciaPrecios_compras() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.TENDENCIA_DE_PRECIOS
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.COMPRAS
            mBEP.Programa = "CONSULTAS - TENDENCIA DE PRECIOS"
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            mBEP.Detalles = mListadoMBEPD
            ' The same positive-id rule applies here: once the lookup finds an existing program,
            ' the one-entry detail list goes to Actualiza rather than creating a second record
            ' through Nuevo.
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Report entry in the purchasing module, also registered with VER as its only access type. It
    ''' is the last function here that passes COMPRAS as the module.
    ''' </summary>
    Public Shared Function resumenCompras_compras() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.RESUMEN_DE_COMPRAS
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.COMPRAS
            mBEP.Programa = "REPORTES - RESUMEN DE COMPRAS"
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            mBEP.Detalles = mListadoMBEPD
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' First of the warehouse functions. From here on IdModulo is ALMACEN instead of COMPRAS, so
    ''' the lookup receives ALMACEN as its module argument.
    ''' </summary>
    Public Shared Function entradaConOC_inventarios() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.ENTRADA_CON_ORDEN_DE_COMPRA
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.ALMACEN
            mBEP.Programa = "MOVIMIENTOS DE ALMACÉN - REGISTRO DE PARTES DE ENTRADA CON ORDEN DE COMPRA"
            ' The module is set on the line above, so the lookup is made with
            ' ENTRADA_CON_ORDEN_DE_COMPRA and ALMACEN.
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            mBEP.Detalles = mListadoMBEPD
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Warehouse entry-slip registration with eight access types. It adds ANULAR and
    ''' LIBERACION_DE_RESERVAS to the six types that ConceptoImportaciones_compras uses.
    ''' </summary>
    Public Shared Function parteEntrada_inventarios() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.ENTRADA_ALMACEN
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.ALMACEN
            mBEP.Programa = "MOVIMIENTOS DE ALMACÉN - REGISTRO DE PARTES DE ENTRADA"
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.EDITAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.ELIMINAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            ' Entries here run NUEVO, COPIAR, CLP, whereas ConceptoImportaciones_compras lists
            ' CLP, COPIAR, NUEVO. The shown code gives no meaning to this order beyond the order
            ' of the list passed to the save call.
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.NUEVO
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.COPIAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.CLP
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            ' ANULAR and LIBERACION_DE_RESERVAS are the two entries that separate this eight-type
            ' set from the six-type purchasing maintenance set.
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.ANULAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.LIBERACION_DE_RESERVAS
            mListadoMBEPD.Add(mBEPD)
            ' The list holds eight entries when it is attached, and that list goes unchanged into
            ' either save path.
            mBEP.Detalles = mListadoMBEPD
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Warehouse receipt-guide program registered with VER only, unlike the remission-guide
    ''' function below, which attaches eight access types.
    ''' </summary>
    Public Shared Function guiaIngreso_inventarios() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.GUIA_DE_INGRESO
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.ALMACEN
            mBEP.Programa = "MOVIMIENTOS DE ALMACÉN - REGISTRO DE GUÍAS DE INGRESO"
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            mBEP.Detalles = mListadoMBEPD
            ' The decision between Actualiza and Nuevo rests only on the looked-up id. The size of
            ' the detail list plays no part in it.
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the same eight access types, in the same order, as parteEntrada_inventarios. Each
    ''' function builds its own list, so a change to one list is not carried into the other.
    ''' </summary>
    Public Shared Function guiaRemision_inventarios() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.GUIA_DE_REMISION
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.ALMACEN
            mBEP.Programa = "MOVIMIENTOS DE ALMACÉN - REGISTRO DE GUÍAS DE REMISIÓN"
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.EDITAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.ELIMINAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.NUEVO
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.COPIAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.CLP
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.ANULAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.LIBERACION_DE_RESERVAS
            mListadoMBEPD.Add(mBEPD)
            ' Detalles receives the full eight-entry list built above, ending with ANULAR and
            ' LIBERACION_DE_RESERVAS.
            mBEP.Detalles = mListadoMBEPD
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers four access types: VER, EDITAR, COPIAR and CLP. No ELIMINAR, NUEVO or ANULAR entry
    ''' is added for this program.
    ''' </summary>
    Public Shared Function salidaConRequerimiento_inventarios() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            ' This uses ePrograma.SALIDA_CON_REQUERIMIENTO, a different member from the
            ' SALIDA_X_REQUERIMIENTOS used by parteSalida_inventarios, so the two functions call
            ' the lookup with different codes.
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.SALIDA_CON_REQUERIMIENTO
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.ALMACEN
            mBEP.Programa = "MOVIMIENTOS DE ALMACÉN - REGISTRO DE SALIDA CON REQUEMIENTO"
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.EDITAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.COPIAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.CLP
            mListadoMBEPD.Add(mBEPD)
            ' The list holds four entries here. Adding an access type later means inserting
            ' another create, assign and Add group before this assignment.
            mBEP.Detalles = mListadoMBEPD
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers eight access types, the same set in the same order as parteEntrada_inventarios and
    ''' guiaRemision_inventarios.
    ''' </summary>
    Public Shared Function parteSalida_inventarios() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            ' The code is SALIDA_X_REQUERIMIENTOS, and together with ALMACEN it decides which
            ' existing record, if any, the lookup matches.
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.SALIDA_X_REQUERIMIENTOS
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.ALMACEN
            mBEP.Programa = "MOVIMIENTOS DE ALMACÉN - REGISTRO DE PARTES DE SALIDA"
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.EDITAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.ELIMINAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.NUEVO
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.COPIAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.CLP
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.ANULAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.LIBERACION_DE_RESERVAS
            mListadoMBEPD.Add(mBEPD)
            ' Detalles receives all eight entries. Whichever branch runs below, the whole list is
            ' passed along with the entity.
            mBEP.Detalles = mListadoMBEPD
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers four access types. It is the only function here that adds RECEPCION_OC, which it
    ''' places second, after VER.
    ''' </summary>
    Public Shared Function recepcionRequemientos_inventarios() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.RECEPCION_DE_REQUERIMIENTOS
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.ALMACEN
            mBEP.Programa = "MOVIMIENTOS DE ALMACÉN - REGISTRO DE RECEPCIÓN DE REQUERIMIENTOS"
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            ' RECEPCION_OC takes the slot that EDITAR holds in salidaConRequerimiento_inventarios;
            ' otherwise the two four-entry lists match VER, COPIAR and CLP.
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.RECEPCION_OC
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.COPIAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.CLP
            mListadoMBEPD.Add(mBEPD)
            mBEP.Detalles = mListadoMBEPD
            ' The return value is whatever the chosen save call reports, passed through without
            ' change.
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Warehouse consultation registered with VER only, following the same one-entry pattern as the
    ''' purchasing consultations.
    ''' </summary>
    Public Shared Function consumoMaquinaria_inventarios() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.CONSUMO_DE_MAQUINARIA
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.ALMACEN
            mBEP.Programa = "CONSULTAS - CONSUMO DE MAQUINARIAS"
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            mBEP.Detalles = mListadoMBEPD
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Warehouse returns program registered under DEVOLUCIONES_CON_DISTRIBUCION with VER as its
    ''' only access type.
    ''' </summary>
    Public Shared Function devoluciones_inventarios() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.DEVOLUCIONES_CON_DISTRIBUCION
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.ALMACEN
            mBEP.Programa = "MOVIMIENTOS DE ALMACÉN - DEVOLUCIONES CON ORDEN DE DISTRIBUCION"
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            mBEP.Detalles = mListadoMBEPD
            ' A positive id from the lookup keeps this single-entry program on the Actualiza path.
            ' A zero or negative id creates it through Nuevo.
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            ' A failure in the lookup or in either save call reaches this handler and is rethrown
            ' as a plain Exception carrying the same message.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Largest set in this file: twelve access types. It includes APROBAR, CONTABILIZAR, GES,
    ''' EXCEL, RESERVAR and ADJUNTAR, none of which any other function here adds.
    ''' </summary>
    Public Shared Function solicitudes_inventarios() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.SOLICITUD
            ' The module stored is ALMACEN, set here. The caption text is not consulted when the
            ' lookup or save branch is chosen.
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.ALMACEN
            mBEP.Programa = "SOLICITUDES - REGISTRO DE SOLICITUDES"
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.EDITAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.ELIMINAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.COPIAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            ' APROBAR appears fifth, after the common VER, EDITAR, ELIMINAR and COPIAR entries and
            ' before NUEVO.
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.APROBAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.NUEVO
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.CONTABILIZAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.GES
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.EXCEL
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.CLP
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            ' RESERVAR and ADJUNTAR are the last two entries, so the list passed to the save call
            ' ends with them.
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.RESERVAR
            mListadoMBEPD.Add(mBEPD)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.ADJUNTAR
            mListadoMBEPD.Add(mBEPD)
            ' Twelve entries are attached here, the most in this file. Each one is a separate
            ' DetalleBE instance.
            mBEP.Detalles = mListadoMBEPD
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Last function in the file: VER only, under SOLICITUD_POR_USUARIO. It passes a different
    ''' ePrograma member to the lookup than solicitudes_inventarios, so its record is looked up by
    ''' its own code.
    ''' </summary>
    Public Shared Function solicitudesPorUsuario_inventarios() As Boolean
        Try
            Dim mBEP As New TelviZo.BusinessEntities.Erp_Programa_BE
            Dim mBEPD As TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim mListadoMBEPD As New List(Of TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE)
            mBEP.Codigo = TelviZo.BusinessEntities.General.ePrograma.SOLICITUD_POR_USUARIO
            mBEP.IdModulo = TelviZo.BusinessEntities.General.eModulo.ALMACEN
            mBEP.Programa = "SOLICITUDES - REGISTRO DE SOLICITUDES POR USUARIO"
            mBEP.IdPrograma = TelviZo.DataAccess.Erp_Programa_DAO.Obtener_IdPrograma(mBEP.Codigo, mBEP.IdModulo)
            mBEPD = New TelviZo.BusinessEntities.Erp_Programa_BE.DetalleBE
            mBEPD.IdAcceso = TelviZo.BusinessEntities.Definiciones.eTipoAcceso.VER
            mListadoMBEPD.Add(mBEPD)
            mBEP.Detalles = mListadoMBEPD
            ' As in every function here, the positive-id test alone decides between updating and
            ' creating the program record.
            If mBEP.IdPrograma > 0 Then
                Return DataAccess.Erp_Programa_DAO.Actualiza(mBEP)
            Else
                Return DataAccess.Erp_Programa_DAO.Nuevo(mBEP)
            End If
        Catch ex As Exception
            ' A plain Exception with the original message is rethrown, so a failure here looks the
            ' same to callers as a failure in any other function in this class.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
