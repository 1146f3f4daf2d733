' Registers purchase, order and sales screens as security program records, with one shared
' function per screen in this part of Seguridad_DAO. Each function fills an Erp_Programa_BE with
' an ePrograma code, a module number and a menu caption, then asks
' Erp_Programa_DAO.Obtener_IdPrograma for any id already stored under that code and module. It
' attaches one DetalleBE per eTipoAcceso permission the screen offers. The record goes to
' Actualiza when the lookup returned an id and to Nuevo otherwise, and that call's Boolean is
' returned. The functions share no state, so they can run in any order or be repeated.
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Math

Partial Public Class Seguridad_DAO


    ''' <summary>
    ''' Registers the order invoicing process in module 26 with only the Consultar permission. Every
    ''' function below repeats this exact shape, so a screen is added by copying it and changing the
    ''' code, the module, the caption and the permission list.
    ''' </summary>
    Public Shared Function FacturarPedidos_comercial() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            ' Codigo and IdModulo must be set before the lookup below, because together they form
            ' the key passed to Obtener_IdPrograma.
            prg.Codigo = ePrograma.FacturarPedidos_comercial
            ' The module number is part of the lookup key, so it has to match the module the
            ' record was first stored under or the lookup will not find it.
            prg.IdModulo = 26
            prg.Programa = "PROCESOS - FACTURAR PEDIDOS"
            ' The id returned here decides between updating and inserting below. Any value of zero
            ' or less is treated as not yet registered.
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            ' Each permission gets a fresh DetalleBE because lst holds references. Reusing one
            ' object would make every entry point at the same instance, all carrying the last
            ' IdAcceso assigned.
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            prg.Detalles = lst

            ' With a positive id, Actualiza receives prg carrying that IdPrograma. Otherwise Nuevo
            ' receives prg with the id still holding whatever the lookup returned.
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            ' Wrapping the error in a new Exception keeps only the message text, not the original
            ' type, inner exception or stack trace, so callers can catch Exception and read
            ' Message but nothing more specific.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the order approval tray in module 26 with a single Consultar permission, following
    ''' the same lookup-then-update-or-insert flow.
    ''' </summary>
    Public Shared Function BandejaAprobacionnPedidos_comercial() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.BandejaAprobacionnPedidos_comercial
            prg.IdModulo = 26
            prg.Programa = "DOCUMENTOS - BANDEJA APROBACIÓN PEDIDO"
            ' Same key as above: this function's own ePrograma code plus module 26.
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            prg.Detalles = lst

            ' A repeated call lands here, since the earlier call will normally have created the
            ' row the lookup now finds.
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the order analysis query in module 26 with two permissions. Whichever branch runs,
    ''' Detalles reaches Actualiza or Nuevo as Consultar followed by ListadoReportes.
    ''' </summary>
    Public Shared Function analisisPedidos_comercial() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.AnalisisPedidos_comercial
            prg.IdModulo = 26
            prg.Programa = "CONSULTAS - ANÁLISIS PEDIDOS"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            ' A new instance again, so the two list entries stay distinct objects with different
            ' IdAcceso values.
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.ListadoReportes : lst.Add(l)
            prg.Detalles = lst

            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the points parameters maintenance screen in module 26, with Consultar as its only
    ''' permission.
    ''' </summary>
    Public Shared Function parametrosPuntos_comercial() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.ParametrosPuntos_comercial
            prg.IdModulo = 26
            prg.Programa = "MANTENIMIENTO - PARÁMETROS PUNTOS"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            prg.Detalles = lst

            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the cost of sales query with Consultar only. It is the one function with the
    ''' _comercial suffix that uses module 28 rather than 26.
    ''' </summary>
    Public Shared Function costoVentas_comercial() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.CostoVentas_comercial
            ' Because the lookup key is code plus module, Obtener_IdPrograma searches under 28
            ' here. A row stored for this code under any other module would not match, and Nuevo
            ' would be called instead of Actualiza.
            prg.IdModulo = 28
            prg.Programa = "CONSULTAS - COSTO DE VENTAS"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            prg.Detalles = lst

            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the bills screen in module 26 with six permissions: Consultar, Configurar, Nuevo,
    ''' Modificar, Cancelar and ListadoReportes, the same set and order that formaPagoPos_comercial
    ''' uses.
    ''' </summary>
    Public Shared Function Letras_comercial() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.Letras_comercial
            prg.IdModulo = 26
            prg.Programa = "DOCUMENTOS - LETRAS"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            ' Entries are added in this order, and the list is handed to the DAO in the same
            ' order.
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Configurar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Nuevo : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Modificar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Cancelar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.ListadoReportes : lst.Add(l)
            ' Detalles holds six entries at this point.
            prg.Detalles = lst

            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the POS payment method maintenance screen in module 26, with the same six
    ''' permissions, in the same order, as Letras_comercial.
    ''' </summary>
    Public Shared Function formaPagoPos_comercial() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.FormaPagoPos_comercial
            prg.IdModulo = 26
            prg.Programa = "MANTENIMIENTO - FORMA PAGO POS"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Configurar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Nuevo : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Modificar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Cancelar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.ListadoReportes : lst.Add(l)
            prg.Detalles = lst

            ' The same update-or-insert choice, keyed on FormaPagoPos_comercial and module 26.
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the request entry screen, the first of eight functions under module 22. It carries
    ''' twelve permissions, from Consultar through CambiarMoneda.
    ''' </summary>
    Public Shared Function solicitud() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.Solicitud
            ' Module 22 is shared by every request and purchasing screen from here to the end of
            ' the class.
            prg.IdModulo = 22
            prg.Programa = "SOLICITUDES - REGISTRO DE SOLICITUDES"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Configurar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Nuevo : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.ListadoReportes : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            ' ConsultaNumeroOC, VerOrdenMRP and CambiarMoneda also appear in the purchase order
            ' list further down. Each screen keeps its own copy, so they are changed
            ' independently.
            l.IdAcceso = eTipoAcceso.ConsultaNumeroOC : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Exportar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Enviar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            ' Aprobar and Desaprobar are stored as separate permissions on this record.
            l.IdAcceso = eTipoAcceso.Aprobar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Desaprobar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Cancelar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.VerOrdenMRP : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.CambiarMoneda : lst.Add(l)
            ' Twelve entries are passed on, in the order they were added above.
            prg.Detalles = lst

            ' For a screen already registered, Actualiza receives the full twelve-entry list
            ' together with the stored id.
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the per-user request screen in module 22 with Consultar only. Its ePrograma code
    ''' differs from solicitud's, so the two lookups resolve to separate records.
    ''' </summary>
    Public Shared Function solicitudPorUsuario() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.SolicitudPorUsuario
            prg.IdModulo = 22
            ' The caption is descriptive text only and takes no part in the lookup, which uses
            ' just Codigo and IdModulo.
            prg.Programa = "SOLICITUDES - REGISTRO DE SOLICITUD POR USUARIO"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            prg.Detalles = lst

            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the request approval tray in module 22 with a single Consultar permission.
    ''' </summary>
    Public Shared Function aprobacionSolicitudes() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.AprobacionSolicitudes
            prg.IdModulo = 22
            prg.Programa = "SOLICITUDES - BANDEJA APROBACION DE SOLICITUDES"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            prg.Detalles = lst

            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the MRP-generated requests screen in module 22, again with only Consultar.
    ''' </summary>
    Public Shared Function solicitudMRP() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.SolicitudMRP
            prg.IdModulo = 22
            prg.Programa = "SOLICITUDES - SOLICITUDES POR MRP"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            prg.Detalles = lst

            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers request reception in module 22 with Consultar only. The ABASTECIMIENTOS caption
    ''' prefix does not change the module, which stays 22.
    ''' </summary>
    Public Shared Function recepcionSolicitudes() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.RecepcionSolicitudes
            prg.IdModulo = 22
            prg.Programa = "ABASTECIMIENTOS - RECEPCION DE SOLICITUDES"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            prg.Detalles = lst

            ' As in every function here, an id of zero or below sends the record to Nuevo.
            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the quotation entry screen in module 22, with Consultar as its only permission.
    ''' </summary>
    Public Shared Function proformas() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.Proformas
            prg.IdModulo = 22
            prg.Programa = "ABASTECIMIENTOS - REGISTRO DE PROFORMAS"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            prg.Detalles = lst

            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the urgent purchase order screen under its own CompraDirecta code with just
    ''' Consultar, so this record gets none of the twenty permissions listed for ordenCompra.
    ''' </summary>
    Public Shared Function compraDirecta() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.CompraDirecta
            prg.IdModulo = 22
            ' The caption differs from ordenCompra's only by the word URGENTE, but the distinct
            ' code keeps the lookups apart.
            prg.Programa = "ABASTECIMIENTOS - REGISTRO DE ORDEN DE COMPRA URGENTE"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            prg.Detalles = lst

            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the purchase order screen in module 22 with the longest list here: twenty
    ''' permissions, from Consultar through generarOC.
    ''' </summary>
    Public Shared Function ordenCompra() As Boolean
        Try
            Dim prg As New Erp_Programa_BE
            Dim lst As New List(Of Erp_Programa_BE.DetalleBE)
            Dim l As Erp_Programa_BE.DetalleBE

            prg.Codigo = ePrograma.OrdenCompra
            prg.IdModulo = 22
            prg.Programa = "ABASTECIMIENTOS - REGISTRO DE ORDEN DE COMPRA"
            prg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(prg.Codigo, prg.IdModulo)

            l = New Erp_Programa_BE.DetalleBE
            ' Consultar comes first here, as in every list in this class.
            l.IdAcceso = eTipoAcceso.Consultar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Nuevo : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Exportar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.ListadoReportes : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Cancelar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.ConsultaNumeroOC : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            ' ModificarOC and CerrarCambiarEstadoOC are purchase-order-specific values used in
            ' place of the plain Modificar permission.
            l.IdAcceso = eTipoAcceso.ModificarOC : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.CerrarCambiarEstadoOC : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.Enviar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.FacturarOC : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            ' IngresarPedido, TraerPedidosCliente and ConfirmarRecepcionCliente extend this record
            ' beyond plain order maintenance into customer order actions.
            l.IdAcceso = eTipoAcceso.IngresarPedido : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.TraerPedidosCliente : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.ConfirmarRecepcionCliente : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.ReimprimirCertificado : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.CambiarMoneda : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            ' Configurar sits near the end of this list, unlike the other multi-permission lists
            ' where it comes second. The order only affects how the list reaches the DAO.
            l.IdAcceso = eTipoAcceso.Configurar : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.VerOrdenMRP : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.ReImprimirOC : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            ' simularOC and generarOC keep their lower-case names as declared in eTipoAcceso.
            l.IdAcceso = eTipoAcceso.simularOC : lst.Add(l)
            l = New Erp_Programa_BE.DetalleBE
            l.IdAcceso = eTipoAcceso.generarOC : lst.Add(l)
            ' Twenty entries are attached, whether this record goes to Actualiza or to Nuevo.
            prg.Detalles = lst

            If prg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(prg)
            Else
                Return Erp_Programa_DAO.Nuevo(prg)
            End If

        Catch ex As Exception
            ' Failures in the lookup or the save surface here with only their original message
            ' preserved.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
