' Registers screens of the ERP in the security catalog, one shared function per pair of program
' code and module, so that permissions can be attached per access type. Each function fills an
' Erp_Programa_BE with a code, a module and a display title, then asks
' Erp_Programa_DAO.Obtener_IdPrograma for the id stored for that code and module pair. It then
' builds a list of access-type details and attaches it to the entity. The entity goes to
' Erp_Programa_DAO.Actualiza when that id is positive and to Erp_Programa_DAO.Nuevo otherwise. The
' functions share no state and need no call order; the same code may be registered under several
' modules, each looked up separately. The Boolean each returns is the unchanged result of the
' chosen persistence call, and any failure is rethrown as a plain Exception carrying only the
' original message.
Imports TelviZo.BusinessEntities.General

Imports SPM.Datos
Imports TelviZo.BusinessEntities

Imports System.Collections.Generic
Imports TelviZo.BusinessEntities.Definiciones

Partial Public Class Seguridad_DAO

#Region "CATALOGOS"


    '----------------------___MANTENIMIENTO DE FAMILIAS DE PRODUCTOS___---------------------
    Public Shared Function Man_Familia_Obra() As Boolean
        ' Registers the program with code CatLinea under the Obra module with six access types. On
        ' a repeat run the id lookup decides between update and insert, so whether the record is
        ' refreshed or added again rests on what Obtener_IdPrograma returns for this pair.
        Try
            ' The entity and its detail list are created anew on every call, so nothing carries
            ' over between calls or between the functions of this class.
            Dim obe As New Erp_Programa_BE
            ' iacc is reused for every detail, but it is reassigned to a New DetalleBE before each
            ' Add, so every list entry is its own instance holding a single IdAcceso.
            Dim iacc As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            ' Codigo and IdModulo must both be set before the lookup below, because it reads them
            ' from the entity; moving the lookup above these lines would search with whatever the
            ' entity held at that point.
            obe.Codigo = ePrograma.CatLinea
            obe.IdModulo = eModulo.Obra

            obe.Programa = "MANTENIMIENTO DE CATEGORIAS/LINEAS/SUBLINEAS"
            ' The lookup is keyed only by the code and module pair and never sees the Programa
            ' text, so changing the title does not change which id is found.
            obe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obe.Codigo, obe.IdModulo)

            ' These six accesses are the same set registered for the finance catalogs below, but
            ' here Bajas comes before Eliminacion; the list order is simply the order of these Add
            ' calls.
            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Listado
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Nuevo
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Edicion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Bajas
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Historial
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Eliminacion
            detalles.Add(iacc)

            ' The list is attached only once complete, so Actualiza or Nuevo receives the id found
            ' above together with the full set of accesses.
            obe.Detalles = detalles
            ' Only a positive id counts as an existing record: an id of 12 goes to Actualiza,
            ' while 0 or -1 goes to Nuevo.
            If obe.IdPrograma > 0 Then
                ' The Boolean from Actualiza or Nuevo is returned unchanged; this function does
                ' not inspect it.
                Return Erp_Programa_DAO.Actualiza(obe)
            Else
                Return Erp_Programa_DAO.Nuevo(obe)
            End If

        Catch ex As Exception
            ' Rethrowing a new Exception built from ex.Message gives callers the base Exception
            ' type with no InnerException, so they cannot catch the original exception type from
            ' these functions.
            Throw New Exception(ex.Message)
        End Try
    End Function

    '-----------------------___MANTENIMIENTO DEL CENTRO DE COSTOS___-----------------------
    Public Shared Function Man_Centro_Costo_Finanzas() As Boolean
        ' Registers CatCentroCosto under Finanzas with six accesses: Listado, Nuevo, Edicion,
        ' Eliminacion, Bajas and Historial. The plan contable and partidas functions repeat this
        ' set in their own code, so a change to one list does not reach the others.
        Try
            Dim obe As New Erp_Programa_BE
            Dim iacc As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            obe.Codigo = ePrograma.CatCentroCosto
            obe.IdModulo = eModulo.Finanzas

            obe.Programa = "MANTENIMIENTO DE CENTRO DE COSTOS"
            ' As in every function here, the lookup runs after Codigo and IdModulo are assigned,
            ' and the id is stored on the entity so the branch at the end can read it.
            obe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obe.Codigo, obe.IdModulo)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Listado
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Nuevo
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Edicion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Eliminacion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Bajas
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Historial
            detalles.Add(iacc)

            obe.Detalles = detalles
            If obe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obe)
            Else
                Return Erp_Programa_DAO.Nuevo(obe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    '-----------------------___MANTENIMIENTO DEL PLAN CONTABLE___-----------------------
    Public Shared Function Man_Plan_Contable_Finanzas() As Boolean
        ' Registers CatPlanContable under Finanzas. The next function registers the same code
        ' under Contabilidad, and since the lookup takes both code and module, each pair is looked
        ' up on its own.
        Try
            Dim obe As New Erp_Programa_BE
            Dim iacc As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            obe.Codigo = ePrograma.CatPlanContable
            obe.IdModulo = eModulo.Finanzas

            obe.Programa = "MANTENIMIENTO DEL PLAN CONTABLE"
            obe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obe.Codigo, obe.IdModulo)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Listado
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Nuevo
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Edicion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Eliminacion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Bajas
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Historial
            detalles.Add(iacc)

            obe.Detalles = detalles
            If obe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obe)
            Else
                Return Erp_Programa_DAO.Nuevo(obe)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
   
    '-----------------------___MANTENIMIENTO DEL PLAN CONTABLE___-----------------------
    Public Shared Function Man_Plan_Contable_Contabilidad() As Boolean
        ' Differs from the Finanzas version only in IdModulo; the title and the access list are
        ' identical, so keeping the two modules alike means editing both functions.
        Try
            Dim obe As New Erp_Programa_BE
            Dim iacc As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            obe.Codigo = ePrograma.CatPlanContable
            ' With Contabilidad here, Obtener_IdPrograma is asked for the pair CatPlanContable and
            ' Contabilidad, independently of the Finanzas pair above.
            obe.IdModulo = eModulo.Contabilidad

            obe.Programa = "MANTENIMIENTO DEL PLAN CONTABLE"
            obe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obe.Codigo, obe.IdModulo)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Listado
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Nuevo
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Edicion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Eliminacion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Bajas
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Historial
            detalles.Add(iacc)

            obe.Detalles = detalles
            If obe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obe)
            Else
                Return Erp_Programa_DAO.Nuevo(obe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    '-----------------------___MANTENIMIENTO DE LAS PARTIDAS___-----------------------
    Public Shared Function Man_Partida_Finanzas() As Boolean
        ' Registers CatPartidas under Finanzas with the same six accesses, in the same order, as
        ' the centro de costos and plan contable functions.
        Try
            Dim obe As New Erp_Programa_BE
            Dim iacc As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            obe.Codigo = ePrograma.CatPartidas
            obe.IdModulo = eModulo.Finanzas

            obe.Programa = "MANTENIMIENTO DE PARTIDAS"
            obe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obe.Codigo, obe.IdModulo)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Listado
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Nuevo
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Edicion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Eliminacion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Bajas
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Historial
            detalles.Add(iacc)

            obe.Detalles = detalles
            If obe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obe)
            Else
                Return Erp_Programa_DAO.Nuevo(obe)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    '-----------------------___RECALCULO DE KARDEX___-----------------------
    Public Shared Function Pro_Recalcular_Kardex_Punto_Venta() As Boolean
        ' A process program rather than a catalog: it registers ProRecalcularKardex under
        ' PuntoVenta with only two accesses, Listado and Calculado, and none of the create, edit
        ' or delete accesses.
        Try
            Dim obe As New Erp_Programa_BE
            Dim iacc As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            obe.Codigo = ePrograma.ProRecalcularKardex
            obe.IdModulo = eModulo.PuntoVenta

            obe.Programa = "RECALCULO DE KARDEX"
            obe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obe.Codigo, obe.IdModulo)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Listado
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            ' Calculado appears only in the two kardex functions of this class.
            iacc.IdAcceso = eTipoAcceso.Calculado
            detalles.Add(iacc)

            obe.Detalles = detalles
            If obe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obe)
            Else
                Return Erp_Programa_DAO.Nuevo(obe)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Twin of the previous function for the Inventarios module; code, title and accesses match,
    ''' and only IdModulo differs, so each is looked up under its own code and module pair.
    ''' </summary>
    Public Shared Function Pro_Recalcular_Kardex_Inventarios() As Boolean
        Try
            Dim obe As New Erp_Programa_BE
            Dim iacc As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            obe.Codigo = ePrograma.ProRecalcularKardex
            obe.IdModulo = eModulo.Inventarios

            obe.Programa = "RECALCULO DE KARDEX"
            obe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obe.Codigo, obe.IdModulo)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Listado
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Calculado
            detalles.Add(iacc)

            obe.Detalles = detalles
            If obe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obe)
            Else
                Return Erp_Programa_DAO.Nuevo(obe)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers ConsultaRankingClientes under PuntoVenta with three accesses, Listado, Bajas and
    ''' Historial; unlike the maintenance programs it has no Nuevo or Edicion entry.
    ''' </summary>
    Public Shared Function Con_Ranking_Cliente_Punto_Venta() As Boolean
        Try
            Dim obe As New Erp_Programa_BE
            Dim iacc As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            obe.Codigo = ePrograma.ConsultaRankingClientes
            obe.IdModulo = eModulo.PuntoVenta

            obe.Programa = "CONSULTA DE RANKING DE CLIENTES"
            obe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obe.Codigo, obe.IdModulo)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Listado
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Bajas
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Historial
            detalles.Add(iacc)

            obe.Detalles = detalles
            If obe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obe)
            Else
                Return Erp_Programa_DAO.Nuevo(obe)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    '-----------------------___MANTENIMIENTO DE PRODUCTOS MODULO PUNTO DE VENTA___-----------------------
    Public Shared Function Man_Producto_Punto_Venta() As Boolean
        ' One of three functions registering CatProductos, here under PuntoVenta. Each of the
        ' three registers five accesses, Listado, Nuevo, Edicion, Bajas and Historial, and none of
        ' them adds Eliminacion.
        Try
            Dim obe As New Erp_Programa_BE
            Dim iacc As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            obe.Codigo = ePrograma.CatProductos
            obe.IdModulo = eModulo.PuntoVenta

            obe.Programa = "MANTENIMIENTO DE PRODUCTOS"
            obe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obe.Codigo, obe.IdModulo)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Listado
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Nuevo
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Edicion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Bajas
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Historial
            detalles.Add(iacc)

            obe.Detalles = detalles
            If obe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obe)
            Else
                Return Erp_Programa_DAO.Nuevo(obe)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    '-----------------------___MANTENIMIENTO DE PRODUCTOS MODULO OBRA___-----------------------
    Public Shared Function Man_Producto_Obra() As Boolean
        Try
            Dim obe As New Erp_Programa_BE
            Dim iacc As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            ' Same code as the PuntoVenta and Compras product functions; only eModulo.Obra sets
            ' this lookup apart.
            obe.Codigo = ePrograma.CatProductos
            obe.IdModulo = eModulo.Obra

            obe.Programa = "MANTENIMIENTO DE PRODUCTOS"
            obe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obe.Codigo, obe.IdModulo)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Listado
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Nuevo
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Edicion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Bajas
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Historial
            detalles.Add(iacc)

            obe.Detalles = detalles
            If obe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obe)
            Else
                Return Erp_Programa_DAO.Nuevo(obe)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    '-----------------------___MANTENIMIENTO DE PRODUCTOS MODULO COMPRAS___-----------------------
    Public Shared Function Man_Producto_Compras() As Boolean
        ' Compras variant of product maintenance, with the same title and five accesses as the
        ' other two, so a change to product permissions must be repeated in all three functions to
        ' keep the modules alike.
        Try
            Dim obe As New Erp_Programa_BE
            Dim iacc As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            obe.Codigo = ePrograma.CatProductos
            obe.IdModulo = eModulo.Compras

            obe.Programa = "MANTENIMIENTO DE PRODUCTOS"
            obe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obe.Codigo, obe.IdModulo)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Listado
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Nuevo
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Edicion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Bajas
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Historial
            detalles.Add(iacc)

            obe.Detalles = detalles
            If obe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obe)
            Else
                Return Erp_Programa_DAO.Nuevo(obe)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "TRANSACCIONES"

    '-----------------------___MANTENIMIENTO DE CHEQUERAS EN FINANZAS___-----------------------
    Public Shared Function Tran_Chequera_Finanzas() As Boolean
        ' Registers the Chequera transaction under Finanzas with six accesses. It leaves out
        ' Edicion and is the only function here that adds ListadoEmpleado, as its last entry.
        Try
            Dim obe As New Erp_Programa_BE
            Dim iacc As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            obe.Codigo = ePrograma.Chequera
            obe.IdModulo = eModulo.Finanzas

            obe.Programa = "CHEQUERAS"
            obe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obe.Codigo, obe.IdModulo)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Listado
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Nuevo
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Eliminacion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Bajas
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Historial
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.ListadoEmpleado
            detalles.Add(iacc)

            obe.Detalles = detalles
            If obe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obe)
            Else
                Return Erp_Programa_DAO.Nuevo(obe)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    '-----------------------___MANTENIMIENTO DE PROVISIONES DE COMPRAS EN FINANZAS___-----------------------
    Public Shared Function Tran_Provision_Compra_Finanzas() As Boolean
        ' Registers ProvisionCompra under Finanzas with the title "REGISTRO DE COMPRAS". Because
        ' the lookup uses only the code and module, that title can change without affecting which
        ' id is found.
        Try
            Dim obe As New Erp_Programa_BE
            Dim iacc As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            obe.Codigo = ePrograma.ProvisionCompra
            obe.IdModulo = eModulo.Finanzas

            obe.Programa = "REGISTRO DE COMPRAS"
            obe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(obe.Codigo, obe.IdModulo)

            ' With eleven accesses this is the largest list in the class: Listado, Nuevo, Edicion,
            ' Contabilizar, Bajas, Historial, AplicarPagos, Adelantos, Cancelacion, Reportes and
            ' Copiar.
            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Listado
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Nuevo
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Edicion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            ' Contabilizar, AplicarPagos, Adelantos, Cancelacion, Reportes and Copiar appear in no
            ' other function of this class.
            iacc.IdAcceso = eTipoAcceso.Contabilizar
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Bajas
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Historial
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.AplicarPagos
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Adelantos
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Cancelacion
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Reportes
            detalles.Add(iacc)

            iacc = New Erp_Programa_BE.DetalleBE
            iacc.IdAcceso = eTipoAcceso.Copiar
            detalles.Add(iacc)

            obe.Detalles = detalles
            ' Same positive-id rule as the other functions: a positive id sends the full
            ' eleven-entry list to Actualiza, and otherwise Nuevo receives it.
            If obe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(obe)
            Else
                Return Erp_Programa_DAO.Nuevo(obe)
            End If
        Catch ex As Exception
            ' As elsewhere, only the message survives the rethrow, and on success the Boolean from
            ' Actualiza or Nuevo is the only result.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
