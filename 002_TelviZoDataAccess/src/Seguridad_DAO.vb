' Each function registers one maintenance screen in the security catalogue, for one module,
' together with the access rights that screen offers. It fills an Erp_Programa_BE with a program
' code from ePrograma, a module from eModulo and a display name. It then asks
' Erp_Programa_DAO.Obtener_IdPrograma for the id already stored for that code and module pair, and
' attaches a list of DetalleBE rows, one per eTipoAcceso value. The looked-up id decides between
' Erp_Programa_DAO.Actualiza and Erp_Programa_DAO.Nuevo, and the function returns that call's
' Boolean. The functions share no state and need no call order, and one program code can appear
' under several modules, each pairing being its own entry.
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones

Partial Public Class Seguridad_DAO
    ''' <summary>
    ''' COMERCIAL
    ''' </summary>
    Public Shared Function Man_Cliente_Comercial() As Boolean
        ' The whole body sits in one Try, so a failure in the id lookup, in the list building or
        ' in the persistence call reaches the same handler at the end.
        Try
            ' A new entity and a new list are made on every call, so nothing carries over between
            ' calls or between the other registration functions in this class.
            Dim oPrograma As New Erp_Programa_BE
            Dim oPrograma_Detalle As Erp_Programa_BE.DetalleBE
            Dim oListaProgramaDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            ' Codigo and IdModulo together form the lookup key. The COMERCIAL entry uses the same
            ' program code as the PUNTO_VENTA and FINANZAS entries below, and only the module
            ' separates them.
            oPrograma.Codigo = ePrograma.MANTENIMIENTO_DE_CLIENTES
            oPrograma.IdModulo = eModulo.COMERCIAL
            ' This name carries a "- COMERCIAL" suffix, while the other two clients entries use
            ' the plain name. The lookup is keyed on code and module, not on this text.
            oPrograma.Programa = "MANTENIMIENTO DE CLIENTES - COMERCIAL"
            ' Codigo and IdModulo must be assigned before this line because they are the arguments
            ' passed in. Moving the lookup above them would query with the properties' default
            ' values.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            ' Each access entry gets its own New instance. If a single DetalleBE were created once
            ' and added five times, every slot would reference the same object, and all of them
            ' would hold the last IdAcceso assigned.
            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            ' Only IdAcceso is set on a detail here; no program id is written onto it. The rows
            ' reach their program only through oPrograma.Detalles.
            oPrograma_Detalle.IdAcceso = eTipoAcceso.NUEVO
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.EDITAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ELIMINAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.APROBAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            ' ADMINISTRADOR_SISTEMA is added last, which gives five entries in this order: NUEVO,
            ' EDITAR, ELIMINAR, APROBAR, ADMINISTRADOR_SISTEMA.
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ADMINISTRADOR_SISTEMA
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            ' The list is attached only once it is complete, so the entity handed to Actualiza or
            ' Nuevo carries all five access types.
            oPrograma.Detalles = oListaProgramaDetalle

            ' For example, if the lookup returns 15 for clients under COMERCIAL, then 15 > 0 and
            ' the program goes to Actualiza. A return of 0, or any negative value, sends it to
            ' Nuevo instead.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            ' The handler wraps only ex.Message in a plain Exception. Callers see the text but not
            ' the original exception type, its inner exception or its stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the clients maintenance screen for PUNTO_VENTA with the same five access types as
    ''' the COMERCIAL entry, under the plain name with no module suffix.
    ''' </summary>
    Public Shared Function Man_Cliente_Punto_Venta() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oPrograma_Detalle As Erp_Programa_BE.DetalleBE
            Dim oListaProgramaDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            ' The program code is the same as in the COMERCIAL registration. The PUNTO_VENTA
            ' module makes this a different code and module pair for Obtener_IdPrograma.
            oPrograma.Codigo = ePrograma.MANTENIMIENTO_DE_CLIENTES
            oPrograma.IdModulo = eModulo.PUNTO_VENTA
            oPrograma.Programa = "MANTENIMIENTO DE CLIENTES"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.NUEVO
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.EDITAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ELIMINAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.APROBAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ADMINISTRADOR_SISTEMA
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma.Detalles = oListaProgramaDetalle

            ' On a database with no entry for this pair, the first call goes through Nuevo.
            ' Whether a later call finds an id above zero and goes through Actualiza depends on
            ' what Obtener_IdPrograma returns after that insert.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            ' As in every function here, the caller receives a plain Exception holding only the
            ' message text.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' FINANZAS
    ''' </summary>
    Public Shared Function Man_Cliente_Finanzas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oPrograma_Detalle As Erp_Programa_BE.DetalleBE
            Dim oListaProgramaDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            ' This is the third registration of the clients program code, here under FINANZAS. Its
            ' name matches the PUNTO_VENTA entry exactly, so the name alone does not tell the two
            ' apart; the module does.
            oPrograma.Codigo = ePrograma.MANTENIMIENTO_DE_CLIENTES
            oPrograma.IdModulo = eModulo.FINANZAS
            oPrograma.Programa = "MANTENIMIENTO DE CLIENTES"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.NUEVO
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.EDITAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ELIMINAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.APROBAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ADMINISTRADOR_SISTEMA
            ' The access list is identical to the other clients registrations: five entries,
            ' ending with ADMINISTRADOR_SISTEMA.
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma.Detalles = oListaProgramaDetalle

            ' The same branch as above: an id greater than zero updates the stored entry, and zero
            ' or below creates it.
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
    ''' PUNTO DE VENTA
    ''' </summary>
    Public Shared Function Man_Marca_Punto_Venta() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oPrograma_Detalle As Erp_Programa_BE.DetalleBE
            Dim oListaProgramaDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            ' Registers the brands program under PUNTO_VENTA. The same code is also registered
            ' under COMPRAS and OBRAS below, and all three use the name "MANTENIMIENTO DE MARCAS".
            oPrograma.Codigo = ePrograma.MANTENIMIENTO_DE_MARCAS
            oPrograma.IdModulo = eModulo.PUNTO_VENTA
            oPrograma.Programa = "MANTENIMIENTO DE MARCAS"
            ' The lookup runs per module. An existing brands entry under COMPRAS does not make
            ' this PUNTO_VENTA lookup return a positive id.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.NUEVO
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.EDITAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ELIMINAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.APROBAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            ' The brands registrations grant the same five access types as the clients ones.
            ' Adding a type here changes only this module's entry.
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ADMINISTRADOR_SISTEMA
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma.Detalles = oListaProgramaDetalle

            ' Actualiza receives the full five-entry list even when the program already exists, so
            ' the list built here is what reaches the update.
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
    ''' COMPRAS
    ''' </summary>
    Public Shared Function Man_Marca_Compras() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oPrograma_Detalle As Erp_Programa_BE.DetalleBE
            Dim oListaProgramaDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.MANTENIMIENTO_DE_MARCAS
            ' Here the brands code is paired with COMPRAS, giving the second of its three module
            ' entries.
            oPrograma.IdModulo = eModulo.COMPRAS
            oPrograma.Programa = "MANTENIMIENTO DE MARCAS"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.NUEVO
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.EDITAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ELIMINAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.APROBAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ADMINISTRADOR_SISTEMA
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma.Detalles = oListaProgramaDetalle

            ' For example, if brands under COMPRAS has never been stored and the lookup gives 0,
            ' the 0 > 0 test fails and Nuevo is called.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            ' Exceptions raised by Obtener_IdPrograma, Actualiza or Nuevo all end here and are
            ' rethrown with only their message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' OBRAS
    ''' </summary>
    Public Shared Function Man_Marca_Obra() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oPrograma_Detalle As Erp_Programa_BE.DetalleBE
            Dim oListaProgramaDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.MANTENIMIENTO_DE_MARCAS
            ' OBRAS is the third module for the brands code. It is the only registration in this
            ' class that uses the OBRAS module.
            oPrograma.IdModulo = eModulo.OBRAS
            oPrograma.Programa = "MANTENIMIENTO DE MARCAS"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.NUEVO
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.EDITAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ELIMINAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.APROBAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ADMINISTRADOR_SISTEMA
            ' Five access types again. The brands entries add no CAMBIAR_FECHA right.
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma.Detalles = oListaProgramaDetalle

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
    ''' PUNTO VENTA
    ''' </summary>
    Public Shared Function Man_Forma_Pago_Venta_Punto_Venta() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oPrograma_Detalle As Erp_Programa_BE.DetalleBE
            Dim oListaProgramaDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            ' Registers the sales payment-method program for PUNTO_VENTA only. No other function
            ' in this class uses this program code.
            oPrograma.Codigo = ePrograma.MANTENIMIENTO_DE_FORMA_PAGO_VENTA
            oPrograma.IdModulo = eModulo.PUNTO_VENTA
            oPrograma.Programa = "MANTENIMIENTO DE FORMA PAGO VENTA"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.NUEVO
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.EDITAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ELIMINAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.APROBAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ADMINISTRADOR_SISTEMA
            ' The list stops at five entries, the same set as the clients and brands screens.
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma.Detalles = oListaProgramaDetalle

            ' The return value is whatever Actualiza or Nuevo reports, and this function adds no
            ' check of its own.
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
    ''' PUNTO VENTA
    ''' </summary>
    Public Shared Function Man_Almacen_Punto_Venta() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oPrograma_Detalle As Erp_Programa_BE.DetalleBE
            Dim oListaProgramaDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            ' Registers the warehouses program under PUNTO_VENTA. Man_Almacen_Compras registers
            ' the same code and name under COMPRAS.
            oPrograma.Codigo = ePrograma.MANTENIMIENTO_DE_ALMACENES
            oPrograma.IdModulo = eModulo.PUNTO_VENTA
            oPrograma.Programa = "MANTENIMIENTO DE ALMACENES"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.NUEVO
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.EDITAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ELIMINAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.APROBAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ADMINISTRADOR_SISTEMA
            ' The warehouses entry grants the standard five access types and no date-change right.
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma.Detalles = oListaProgramaDetalle

            If oPrograma.IdPrograma > 0 Then
                ' When the PUNTO_VENTA warehouses entry already exists, only this branch runs, and
                ' Nuevo is not reached.
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' COMPRAS
    ''' </summary>
    Public Shared Function Man_Almacen_Compras() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oPrograma_Detalle As Erp_Programa_BE.DetalleBE
            Dim oListaProgramaDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            ' This is the COMPRAS counterpart of the warehouses registration, with the identical
            ' name and access list. Only the module differs.
            oPrograma.Codigo = ePrograma.MANTENIMIENTO_DE_ALMACENES
            oPrograma.IdModulo = eModulo.COMPRAS
            oPrograma.Programa = "MANTENIMIENTO DE ALMACENES"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.NUEVO
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.EDITAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ELIMINAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.APROBAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ADMINISTRADOR_SISTEMA
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma.Detalles = oListaProgramaDetalle

            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                ' Nuevo is reached when the lookup yields zero or a negative id for warehouses
                ' under COMPRAS.
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' PUNTO DE VENTA
    ''' </summary>
    Public Shared Function Man_Movimiento_Almacen_Punto_Venta() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oPrograma_Detalle As Erp_Programa_BE.DetalleBE
            Dim oListaProgramaDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            ' Registers stock movements under PUNTO_VENTA. This is the first function in the class
            ' whose access list goes beyond five entries.
            oPrograma.Codigo = ePrograma.MANTENIMIENTO_DE_MOVIMIENTOS_ALMACEN
            oPrograma.IdModulo = eModulo.PUNTO_VENTA
            oPrograma.Programa = "MANTENIMIENTO DE MOVIMIENTOS DE ALMACEN"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.NUEVO
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.EDITAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ELIMINAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.APROBAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ADMINISTRADOR_SISTEMA
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            ' CAMBIAR_FECHA is a sixth access type. Only the stock-movement and category
            ' registrations in this class add it: Man_Movimiento_Almacen_Punto_Venta,
            ' Man_Movimiento_Almacen_Compras, Man_Familia_Punto_Venta and Man_Familia_Compras.
            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.CAMBIAR_FECHA
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            ' At this point the list holds six entries: the standard five in their usual order,
            ' followed by CAMBIAR_FECHA.
            oPrograma.Detalles = oListaProgramaDetalle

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
    ''' COMPRAS
    ''' </summary>
    Public Shared Function Man_Movimiento_Almacen_Compras() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oPrograma_Detalle As Erp_Programa_BE.DetalleBE
            Dim oListaProgramaDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            ' This is the COMPRAS counterpart of the stock-movement registration, and it also
            ' carries six access types.
            oPrograma.Codigo = ePrograma.MANTENIMIENTO_DE_MOVIMIENTOS_ALMACEN
            oPrograma.IdModulo = eModulo.COMPRAS
            oPrograma.Programa = "MANTENIMIENTO DE MOVIMIENTOS DE ALMACEN"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.NUEVO
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.EDITAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ELIMINAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.APROBAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ADMINISTRADOR_SISTEMA
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            ' Without this entry, the COMPRAS stock-movement program would be sent with the same
            ' five types as the warehouses screen and would lack the date-change right.
            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.CAMBIAR_FECHA
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma.Detalles = oListaProgramaDetalle

            ' For example, if the lookup returns 42 for stock movements under COMPRAS, then 42 > 0
            ' and Actualiza receives all six details.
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
    ''' PUNTO VENTA
    ''' </summary>
    Public Shared Function Man_Familia_Punto_Venta() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oPrograma_Detalle As Erp_Programa_BE.DetalleBE
            Dim oListaProgramaDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            ' The program code and the display name refer to categories, lines and sublines, while
            ' the function name uses Familia. The code is what the lookup keys on.
            oPrograma.Codigo = ePrograma.MANTENIMIENTO_CATEGORIA_LINEA_SUBLINEA
            oPrograma.IdModulo = eModulo.PUNTO_VENTA
            oPrograma.Programa = "MANTENIMIENTO DE CATEGORIAS/LINEAS/SUBLINEAS"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.NUEVO
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.EDITAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ELIMINAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.APROBAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ADMINISTRADOR_SISTEMA
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            ' Categories under PUNTO_VENTA also receive CAMBIAR_FECHA, for six entries in total.
            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.CAMBIAR_FECHA
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma.Detalles = oListaProgramaDetalle

            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                ' Reached only when no positive id came back for categories under PUNTO_VENTA.
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' COMPRAS
    ''' </summary>
    Public Shared Function Man_Familia_Compras() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim oPrograma_Detalle As Erp_Programa_BE.DetalleBE
            Dim oListaProgramaDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            ' Here the categories code is paired with COMPRAS, the second and last module this
            ' class registers it under.
            oPrograma.Codigo = ePrograma.MANTENIMIENTO_CATEGORIA_LINEA_SUBLINEA
            oPrograma.IdModulo = eModulo.COMPRAS
            oPrograma.Programa = "MANTENIMIENTO DE CATEGORIAS/LINEAS/SUBLINEAS"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.NUEVO
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.EDITAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ELIMINAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.APROBAR
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.ADMINISTRADOR_SISTEMA
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            ' CAMBIAR_FECHA is appended last here as well, keeping the same order as the other
            ' three six-entry registrations.
            oPrograma_Detalle = New Erp_Programa_BE.DetalleBE
            oPrograma_Detalle.IdAcceso = eTipoAcceso.CAMBIAR_FECHA
            oListaProgramaDetalle.Add(oPrograma_Detalle)

            oPrograma.Detalles = oListaProgramaDetalle

            ' Deciding by the looked-up id lets repeated calls go to Actualiza instead of Nuevo
            ' once a positive id is found for categories under COMPRAS.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If

        Catch ex As Exception
            ' As everywhere in this class, the original exception is replaced by a new plain
            ' Exception that carries only its message.
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
