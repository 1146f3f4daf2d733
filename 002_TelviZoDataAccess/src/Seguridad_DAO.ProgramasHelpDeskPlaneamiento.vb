' Registers a set of programs, each with its allowed access types, in a security catalog, one
' shared function per program. Every function follows the same path. It fills an Erp_Programa_BE
' with an ePrograma code, an eModulo module and a display name. It asks
' Erp_Programa_DAO.Obtener_IdPrograma for the existing id of that code and module, and attaches a
' list of DetalleBE access entries. It then calls Actualiza when the id is positive and Nuevo
' otherwise, returning that call's Boolean. Nothing is shared between the functions, so they can
' be called in any order, and each one builds its own entity and list from scratch.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones

Partial Public Class Seguridad_DAO
    ''' <summary>
    ''' Registers the Help Desk pending-NC fusion program with a single Consultar access and returns
    ''' whatever Actualiza or Nuevo reports.
    ''' </summary>
    Public Shared Function Help_Desk_NC_Pendientes_Fusion() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            ' Declared without New because a fresh DetalleBE is created before each Add. Reusing
            ' the variable is fine, since the list keeps the earlier instance after objDet is
            ' reassigned.
            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                ' Code and module are assigned before IdPrograma because the lookup in this same
                ' With block reads them back through .Codigo and .IdModulo.
                .Codigo             = ePrograma.HELP_DESK_NC_PENDIENTE_FUSION
                .IdModulo           = eModulo.HELP_DESK
                .Programa           = "Help Desk - NC Pendientes Fusión"
                ' If this line were moved above the two assignments, the lookup would receive the
                ' entity's default code and module, not the values for this program.
                .IdPrograma         = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet                  = New Erp_Programa_BE.DetalleBE
            ' Consultar is the only access granted, so this program's detail list has exactly one
            ' entry.
            objDet.IdAcceso         = eTipoAcceso.Consultar
            lst.Add(objDet)

            ' The property is set to the list built in this call, so any details the entity held
            ' before are replaced, not merged.
            oPrograma.Detalles      = lst
            ' The id decides insert versus update. If the lookup returns 0 for a code never seen,
            ' Nuevo is called. If it returns 15, Actualiza is called with IdPrograma 15 already
            ' set on the entity. Any value of zero or below takes the Nuevo branch.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            ' Callers get a plain Exception with the same message. The original exception is not
            ' attached as InnerException, so its type and stack trace are not available above this
            ' point.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as the function above, for the Help Desk sales-register program, with Consultar
    ''' as its only access.
    ''' </summary>
    Public Shared Function Help_Desk_Registro_Ventas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.HELP_DESK_REGISTRO_VENTAS
                .IdModulo = eModulo.HELP_DESK
                .Programa = "Help Desk - Registro de Ventas"
                ' Both code and module go to the lookup, so each program is resolved by that pair.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            ' A positive id updates the existing entry; anything else creates a new one.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the Help Desk consumption-voucher program with one Consultar access.
    ''' </summary>
    Public Shared Function Help_Desk_Vales_Consumo() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.HELP_DESK_VALES_CONSUMO
                .IdModulo = eModulo.HELP_DESK
                ' The display name is stored exactly as written here.
                .Programa = "Help Desk - Vales de Consumo"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            ' The returned Boolean is passed through unchanged from whichever persistence call
            ' runs.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the Help Desk warehouses program with one Consultar access.
    ''' </summary>
    Public Shared Function Help_Desk_Almacenes() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.HELP_DESK_ALMACENES
                .IdModulo = eModulo.HELP_DESK
                .Programa = "Help Desk - Almacenes"
                ' The lookup result is what decides, a few lines below, whether this call inserts
                ' or updates.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the Help Desk warehouse-privileges program with one Consultar access.
    ''' </summary>
    Public Shared Function Help_Desk_Privilegios_Almacenes() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.HELP_DESK_PRIVILEGIOS_ALMACENES
                .IdModulo = eModulo.HELP_DESK
                ' This display name contains an underscore, unlike the others in this class, and
                ' it is stored as given.
                .Programa = "Help Desk - Privilegios_Almacenes"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            ' Same insert-or-update choice as above, keyed on the id returned by the lookup.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the miles program under the COMERCIAL module, although its display name starts
    ''' with "Consultas". Only Consultar access is attached.
    ''' </summary>
    Public Shared Function Comercial_Millas_Benefit() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.COMERCIAL_MILLAS_BENEFIT
                ' The module passed to the lookup comes from this line, so changing it changes
                ' which existing entry the lookup is asked for.
                .IdModulo = eModulo.COMERCIAL
                .Programa = "Consultas - Millas Benefit"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Registers the closed-imports query under the COMPRAS module, with Consultar as the only
    ''' access.
    ''' </summary>
    Public Shared Function Compras_Importaciones_Cerradas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.COMPRAS_IMPORTACIONES_CERRADAS
                .IdModulo = eModulo.COMPRAS
                .Programa = "Consultas - Importaciones Cerradas"
                ' Resolved by the COMPRAS module and this code before the detail list is attached.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the client data-mining program. It is the only function here that uses the
    ''' BI_MONITOREO module, and it grants Consultar only.
    ''' </summary>
    Public Shared Function BI_DMClientes() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo     = ePrograma.DATA_MINING_CLIENTES
                .IdModulo   = eModulo.BI_MONITOREO
                .Programa   = "DM Clientes"
                ' As in every other function, the id must be looked up after code and module are
                ' set within this With block.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the import-detail query under COMPRAS with a single Consultar access.
    ''' </summary>
    Public Shared Function Compras_Detalle_Importaciones() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.COMPRAS_DETALLE_IMPORTACIONES
                .IdModulo = eModulo.COMPRAS
                .Programa = "Consultas - Detalle de Importaciones"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            ' Zero or negative ids from the lookup lead to Nuevo; positive ids lead to Actualiza.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the corporate gift card document program under COMERCIAL with a single Consultar
    ''' access.
    ''' </summary>
    Public Shared Function Gift_Card_Corporativo() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.GIFT_CARD_CORPORATIVO
                .IdModulo = eModulo.COMERCIAL
                ' The upper-case part of the display name is stored as written.
                .Programa = "Documentos - GIFT CARD CORPORATIVO"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Registers the BA planning program under COMERCIAL with a single Consultar access. The next
    ''' function builds a much larger access list for its program.
    ''' </summary>
    Public Shared Function PlaneamientoBA() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.PLANEAMIENTO_BA
                .IdModulo = eModulo.COMERCIAL
                .Programa = "Planeamiento - BA"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            ' The result of Actualiza or Nuevo becomes this function's return value.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the BA planner program with six access types. These are the four basic ones
    ''' (Consultar, Nuevo, Actualizar, Eliminar) plus editing of polo rates and of minimum stock.
    ''' </summary>
    Public Shared Function PlannerBA() As Boolean
        Try
            Dim oPrograma   As New Erp_Programa_BE

            Dim objDet      As Erp_Programa_BE.DetalleBE
            Dim lst         As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.PLANNER_BA
                .IdModulo = eModulo.COMERCIAL
                .Programa = "Planner - BA"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            ' The entries are added in this order: Consultar, Nuevo, Actualizar, Eliminar,
            ' Editar_Tarifas_Polos, Editar_Stock_Minimo. Each gets its own DetalleBE, so the six
            ' list items are distinct objects.
            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            ' The Nuevo access here is an eTipoAcceso value in a detail entry. It is not the
            ' Erp_Programa_DAO.Nuevo call used further down.
            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Nuevo
            lst.Add(objDet)

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Actualizar
            lst.Add(objDet)

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Eliminar
            lst.Add(objDet)

            objDet = New Erp_Programa_BE.DetalleBE
            ' This access and the one after it are specific to this program; no other function in
            ' this class grants them.
            objDet.IdAcceso = eTipoAcceso.Editar_Tarifas_Polos
            lst.Add(objDet)

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Editar_Stock_Minimo
            lst.Add(objDet)

            ' The full list of six entries is assigned before the insert-or-update call, so all
            ' six are sent together.
            oPrograma.Detalles = lst
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            ' As elsewhere, only the message survives the rethrow.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the BA cost program with the four basic access types: Consultar, Nuevo, Actualizar
    ''' and Eliminar.
    ''' </summary>
    Public Shared Function CostoBA() As Boolean
        Try
            Dim oPrograma   As New Erp_Programa_BE

            Dim objDet      As Erp_Programa_BE.DetalleBE
            Dim lst         As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo     = ePrograma.COSTO_BA
                .IdModulo   = eModulo.COMERCIAL
                .Programa   = "Costo - BA"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            ' The four entries are added in the order Consultar, Nuevo, Actualizar, Eliminar, each
            ' in a new DetalleBE.
            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Nuevo
            lst.Add(objDet)

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Actualizar
            lst.Add(objDet)

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Eliminar
            lst.Add(objDet)

            ' The list holds four entries at this point, and it replaces any details already on
            ' the entity.
            oPrograma.Detalles = lst
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the BA brand-manager program with seven access types. These are the four basic
    ''' ones plus product-prefix creation, the product master and name editing.
    ''' </summary>
    Public Shared Function BrandManagerBA() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.BRAND_MANAGER_BA
                .IdModulo = eModulo.COMERCIAL
                .Programa = "Brand Manager - BA"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            ' The order of addition is Consultar, Nuevo_prfx_del_producto, Maestro_Productos,
            ' Nuevo, Actualizar, Habilitar_Modificar_Nombre, Eliminar. The program-specific
            ' entries are mixed in between the basic ones rather than placed after them.
            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Nuevo_prfx_del_producto
            lst.Add(objDet)

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Maestro_Productos
            lst.Add(objDet)

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Nuevo
            lst.Add(objDet)

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Actualizar
            lst.Add(objDet)

            objDet = New Erp_Programa_BE.DetalleBE
            ' This access is added only in this function.
            objDet.IdAcceso = eTipoAcceso.Habilitar_Modificar_Nombre
            lst.Add(objDet)

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Eliminar
            lst.Add(objDet)

            ' Seven entries are assigned here, the largest detail list in this class.
            oPrograma.Detalles = lst
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the purchase-order packing-list program under COMPRAS with a single Consultar
    ''' access.
    ''' </summary>
    Public Shared Function OC_PackingList() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.ABASTECIMIENTOS_OC_PACKING_LIST
                .IdModulo = eModulo.COMPRAS
                ' The whole display name is upper case and is stored as written.
                .Programa = "ABASTECIMIENTOS - PACKING LIST"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the finished-product creation program under PRODUCCION with a single Consultar
    ''' access. The next three functions differ from it only in code and name.
    ''' </summary>
    Public Shared Function crearPT() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.CREAR_PT
                .IdModulo = eModulo.PRODUCCION
                .Programa = "MANTENIMIENTO - PRODUCTOS - CREAR PT"
                ' The lookup uses CREAR_PT with PRODUCCION, so a code entered under another module
                ' would not be the one found here.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the fabric creation program under PRODUCCION with one Consultar access.
    ''' </summary>
    Public Shared Function crearTelas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.CREAR_TELAS
                .IdModulo = eModulo.PRODUCCION
                .Programa = "MANTENIMIENTO - PRODUCTOS - CREAR TELAS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            ' A positive id takes the update branch; otherwise the program is inserted.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the trims creation program under PRODUCCION with one Consultar access.
    ''' </summary>
    Public Shared Function crearAvios() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.CREAR_AVIOS
                .IdModulo = eModulo.PRODUCCION
                .Programa = "MANTENIMIENTO - PRODUCTOS - CREAR AVIOS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            ' The Boolean from the chosen persistence call is returned as is.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the catch-all product creation program under PRODUCCION with one Consultar access,
    ''' the last registration in this class.
    ''' </summary>
    Public Shared Function crearOtros() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE

            Dim objDet As Erp_Programa_BE.DetalleBE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)

            With oPrograma
                .Codigo = ePrograma.CREAR_OTROS
                .IdModulo = eModulo.PRODUCCION
                .Programa = "MANTENIMIENTO - PRODUCTOS - CREAR OTROS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(.Codigo, .IdModulo)
            End With

            objDet = New Erp_Programa_BE.DetalleBE
            objDet.IdAcceso = eTipoAcceso.Consultar
            lst.Add(objDet)

            oPrograma.Detalles = lst
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                ' Reached when the lookup returned zero or less, which creates a new program entry
                ' with its single Consultar detail.
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            ' Any failure in the lookup or in persistence arrives here and leaves as a plain
            ' Exception carrying only the message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    '/// FIN
End Class
