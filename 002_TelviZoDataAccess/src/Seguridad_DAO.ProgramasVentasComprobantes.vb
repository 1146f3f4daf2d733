' Registers or refreshes entries in the ERP program catalog, one shared function per screen,
' process or report. Every function fills an Erp_Programa_BE with a fixed Codigo, IdModulo and
' display label. It then asks Erp_Programa_DAO.Obtener_IdPrograma for the id stored under that
' Codigo and IdModulo pair, and attaches a single detail row with IdAcceso 1. A positive id sends
' the object to Erp_Programa_DAO.Actualiza and anything else to Erp_Programa_DAO.Nuevo, and that
' call's Boolean is returned. The functions share no fields; each builds its own objects on every
' call.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports SPM = TelviZo.BusinessEntities
Imports System.Data.Common

Partial Public Class Seguridad_DAO

#Region "Rutas de distribucion"
    ''' <summary>
    ''' Ensures the catalog holds the entry labelled MANTENIMIENTO - RUTAS under Codigo 6006 in
    ''' module 29, returning whatever Boolean the chosen DAO write reports.
    ''' </summary>
    Public Shared Function Rutas_distribucion() As Boolean
        ' The lookup and the write both sit inside this Try, so a failure in either one reaches
        ' the same Catch.
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            ' Codigo and IdModulo together form the key passed to Obtener_IdPrograma, so both must
            ' be assigned before the IdPrograma lookup.
            objprograma.Codigo = 6006
            objprograma.IdModulo = 29
            objprograma.Programa = "MANTENIMIENTO - RUTAS"
            ' IdPrograma is overwritten with the looked-up id; the branch below treats any value
            ' above zero as an existing row.
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            ' The detail list carries exactly one entry, and IdAcceso is its only field set here;
            ' other DetalleBE fields keep their defaults.
            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            ' Worked case: a lookup result of 0 fails the test and goes to Nuevo, while a result
            ' of 12 goes to Actualiza with IdPrograma still 12 on the object.
            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            ' Only ex.Message survives the rethrow; the caller gets a plain Exception without the
            ' original type, stack trace or inner exception.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Modulos de distribucion"

    ''' <summary>
    ''' Follows the same build, lookup and branch sequence as Rutas_distribucion, here for
    ''' MANTENIMIENTO - MODULOS under Codigo 6007 in module 29.
    ''' </summary>
    Public Shared Function Modulos_distribucion() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6007
            objprograma.IdModulo = 29
            objprograma.Programa = "MANTENIMIENTO - MODULOS"
            ' A lookup that returns a negative number also fails the greater-than-zero test below,
            ' so it is handled the same way as 0 and sent to Nuevo.
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            ' Detalles must be assigned before either DAO call, because the object is passed whole
            ' and this is the only place the list is attached.
            objprograma.Detalles = lstDetallePrg

            ' Actualiza receives the object with the IdPrograma just looked up, so the key fields,
            ' the label and the detail travel together in one call.
            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Orden compra de distribucion"
    ''' <summary>
    ''' Registers INVENTARIOS - ORDEN DE COMPRA under Codigo 6008 in module 29.
    ''' </summary>
    Public Shared Function OrdenCompra_distribucion() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            ' This Codigo and IdModulo pair is also used by BandejaAprobacionOC_distribucion, so
            ' both functions pass identical arguments to Obtener_IdPrograma.
            objprograma.Codigo = 6008
            objprograma.IdModulo = 29
            objprograma.Programa = "INVENTARIOS - ORDEN DE COMPRA"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            ' The insert and update branches both return the DAO's Boolean directly; nothing else
            ' in this function decides success.
            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Bandeja de aprobacion OC"

    ''' <summary>
    ''' Sends the label INVENTARIOS - BANDEJA DE APROBACIÓN DE ORDEN DE COMPRA under Codigo 6008 in
    ''' module 29.
    ''' </summary>
    Public Shared Function BandejaAprobacionOC_distribucion() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            ' The key matches OrdenCompra_distribucion, so when a row exists both functions pass
            ' the same IdPrograma to Actualiza, each with its own Programa text.
            objprograma.Codigo = 6008
            objprograma.IdModulo = 29
            objprograma.Programa = "INVENTARIOS - BANDEJA DE APROBACIÓN DE ORDEN DE COMPRA"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            ' Example: if OrdenCompra_distribucion has already been stored and the lookup returns
            ' its id, this call goes to Actualiza rather than Nuevo.
            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Analisis de venta"
    ''' <summary>
    ''' Registers REPORTES - ANÁLISIS DE VENTAS under Codigo 6010 in module 29. The label keeps its
    ''' accented characters exactly as written.
    ''' </summary>
    Public Shared Function AnalisisVenta_distribucion() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6010
            objprograma.IdModulo = 29
            objprograma.Programa = "REPORTES - ANÁLISIS DE VENTAS"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            ' A new DetalleBE and list are built on each call, so the detail handed to the DAO is
            ' never shared with another function's object.
            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            ' Wrapping in a new Exception means a caller catching a specific data-access exception
            ' type will not match here; only the message text carries over.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Ventas por vendedor"
    ''' <summary>
    ''' Registers REPORTES - VENTAS POR VENDEDOR under Codigo 6011 in module 29.
    ''' </summary>
    Public Shared Function VentaVendedor_distribucion() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6011
            objprograma.IdModulo = 29
            objprograma.Programa = "REPORTES - VENTAS POR VENDEDOR"
            ' Obtener_IdPrograma(6011, 29) is the single read this function makes before writing.
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            ' Trace: a lookup result of 0 routes to Nuevo, so the insert path sees IdPrograma
            ' equal to 0 on the object it receives.
            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Ranking por producto"
    ''' <summary>
    ''' Registers REPORTES - RANKING POR PRODUCTO under Codigo 6012 in module 29.
    ''' </summary>
    Public Shared Function RankingProducto_distribucion() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6012
            objprograma.IdModulo = 29
            objprograma.Programa = "REPORTES - RANKING POR PRODUCTO"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            ' Any positive id, however large, takes the update path; the code applies no upper
            ' bound.
            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Ranking por cliente"
    ''' <summary>
    ''' Registers REPORTES - RANKING POR CLIENTE under Codigo 6013 in module 29.
    ''' </summary>
    Public Shared Function RankingCliente_distribucion() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6013
            objprograma.IdModulo = 29
            objprograma.Programa = "REPORTES - RANKING POR CLIENTE"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            ' Replacing Detalles with a list of one entry means the object sent to the DAO names
            ' exactly one access value, IdAcceso 1.
            objprograma.Detalles = lstDetallePrg

            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Liquidacion de caja diario"

    ''' <summary>
    ''' Registers REPORTES - LIQUIDACIÓN DE CAJA DIARIO under Codigo 6014 in module 29.
    ''' </summary>
    Public Shared Function LiquidacionCajaDiario_distribucion() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6014
            objprograma.IdModulo = 29
            objprograma.Programa = "REPORTES - LIQUIDACIÓN DE CAJA DIARIO"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            ' Example: a stored row found with id 40 makes this call Actualiza, carrying the label
            ' text above alongside id 40.
            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Record de Vendedores"

    ''' <summary>
    ''' Registers REPORTES - RECORD DE VENDEDORES under Codigo 6053 in module 29. This sits apart
    ''' from the 6010 to 6014 report codes used above.
    ''' </summary>
    Public Shared Function recordVendedores_distribucion() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6053
            objprograma.IdModulo = 29
            objprograma.Programa = "REPORTES - RECORD DE VENDEDORES"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            ' If the lookup throws, neither branch runs and the exception goes straight to the
            ' Catch below.
            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Contabilizar ventas de distribucion"
    ''' <summary>
    ''' Registers LIQUIDACIÓN - CONTABILIZAR VENTAS under Codigo 6098 in module 29.
    ''' </summary>
    Public Shared Function contabilizarVentas_distribucion() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6098
            objprograma.IdModulo = 29
            objprograma.Programa = "LIQUIDACIÓN - CONTABILIZAR VENTAS"
            ' contabilizarVentas_comercial uses a different Codigo and IdModulo, so the two
            ' accounting entries are looked up under separate keys.
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Contabilizar Ventas de Comercial"
    ''' <summary>
    ''' Registers PROCESOS - CONTABILIZAR VENTAS under Codigo 6114 in module 26. Every function
    ''' named with _comercial passes IdModulo 26, while the _distribucion ones pass 29.
    ''' </summary>
    Public Shared Function contabilizarVentas_comercial() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6114
            objprograma.IdModulo = 26
            objprograma.Programa = "PROCESOS - CONTABILIZAR VENTAS"
            ' The lookup here uses module 26. A program with the same Codigo stored under module
            ' 29 would not match this key.
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Gift Card"
    ''' <summary>
    ''' Registers PROCESOS - GIFT CARD under Codigo 6139 in module 26.
    ''' </summary>
    Public Shared Function giftCard_comercial() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6139
            objprograma.IdModulo = 26
            objprograma.Programa = "PROCESOS - GIFT CARD"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            ' Example: Obtener_IdPrograma(6139, 26) returning 0 sends the object to Nuevo, and a
            ' positive result sends it to Actualiza.
            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Record de clientes"
    ''' <summary>
    ''' Registers REPORTES - RECORD DE CLIENTES under Codigo 6054 in module 29, next to the 6053
    ''' vendor record entry.
    ''' </summary>
    Public Shared Function recordClientes_distribucion() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6054
            objprograma.IdModulo = 29
            objprograma.Programa = "REPORTES - RECORD DE CLIENTES"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            ' The object is complete only after this assignment; the DAO calls below read Codigo,
            ' IdModulo, Programa, IdPrograma and Detalles from it.
            objprograma.Detalles = lstDetallePrg

            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Registro de ventas de comercial"
    ''' <summary>
    ''' Registers DOCUMENTOS - REGISTRO DE VENTAS under Codigo 6022 in module 26. The DOCUMENTOS
    ''' entries below continue from 6023 to 6028 in the same module.
    ''' </summary>
    Public Shared Function registroVentas_comercial() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6022
            objprograma.IdModulo = 26
            objprograma.Programa = "DOCUMENTOS - REGISTRO DE VENTAS"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            ' Unlike the other Codigo values, this one is not checked for uniqueness here; the
            ' database lookup alone decides between insert and update.
            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Registro de facturas de comercial"
    ''' <summary>
    ''' Registers DOCUMENTOS - REGISTRO DE FACTURAS under Codigo 6023 in module 26.
    ''' </summary>
    Public Shared Function facturas_comercial() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6023
            objprograma.IdModulo = 26
            objprograma.Programa = "DOCUMENTOS - REGISTRO DE FACTURAS"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            ' The caller receives the message text only, which is the sole clue to whether the
            ' lookup or the write failed.
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Registro de boletas de comercial"
    ''' <summary>
    ''' Registers DOCUMENTOS - REGISTRO DE BOLETAS under Codigo 6024 in module 26.
    ''' </summary>
    Public Shared Function boletas_comercial() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6024
            objprograma.IdModulo = 26
            objprograma.Programa = "DOCUMENTOS - REGISTRO DE BOLETAS"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            ' A zero or negative IdPrograma here means the lookup found no usable id for (6024,
            ' 26).
            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "registro de notas de credito de comercial"
    ''' <summary>
    ''' Registers DOCUMENTOS - REGISTRO DE NOTAS DE CREDITO under Codigo 6025 in module 26. Unlike
    ''' some labels above, this one is written without an accent.
    ''' </summary>
    Public Shared Function notaCredito_comercial() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6025
            objprograma.IdModulo = 26
            objprograma.Programa = "DOCUMENTOS - REGISTRO DE NOTAS DE CREDITO"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            ' As in every function here, exactly one detail with IdAcceso 1 is attached, whichever
            ' branch runs.
            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Registro de notas de debito de comercial"
    ''' <summary>
    ''' Registers DOCUMENTOS - REGISTRO DE NOTAS DE DEBITO under Codigo 6026 in module 26.
    ''' </summary>
    Public Shared Function notaDebito_comercial() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6026
            objprograma.IdModulo = 26
            objprograma.Programa = "DOCUMENTOS - REGISTRO DE NOTAS DE DEBITO"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            ' Trace: a lookup result of 7 goes to Actualiza with IdPrograma 7, and a result of 0
            ' goes to Nuevo.
            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Registro de notas de venta de comercial"
    ''' <summary>
    ''' Registers DOCUMENTOS - REGISTRO DE NOTAS DE VENTA under Codigo 6027 in module 26.
    ''' </summary>
    Public Shared Function notaVenta_comercial() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6027
            objprograma.IdModulo = 26
            objprograma.Programa = "DOCUMENTOS - REGISTRO DE NOTAS DE VENTA"
            ' The id from this lookup is kept on the object itself, so Actualiza and Nuevo both
            ' see it.
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "registro de cotizaciones de comercial"
    ''' <summary>
    ''' Registers DOCUMENTOS - REGISTRO DE COTIZACIONES under Codigo 6028 in module 26, the last
    ''' Codigo in the 6022 to 6028 DOCUMENTOS range.
    ''' </summary>
    Public Shared Function cotizaciones_comercial() As Boolean
        Try
            Dim objprograma As New SPM.Erp_Programa_BE
            Dim detalleprg As SPM.Erp_Programa_BE.DetalleBE
            Dim lstDetallePrg As New List(Of SPM.Erp_Programa_BE.DetalleBE)

            objprograma.Codigo = 6028
            objprograma.IdModulo = 26
            objprograma.Programa = "DOCUMENTOS - REGISTRO DE COTIZACIONES"
            objprograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objprograma.Codigo, objprograma.IdModulo)

            detalleprg = New SPM.Erp_Programa_BE.DetalleBE
            detalleprg.IdAcceso = 1
            lstDetallePrg.Add(detalleprg)

            objprograma.Detalles = lstDetallePrg

            ' Whichever branch runs, its Boolean is the function's result; the function returns no
            ' other value.
            If objprograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objprograma)
            Else
                Return Erp_Programa_DAO.Nuevo(objprograma)
            End If

        Catch ex As Exception
            ' This rethrow also replaces the exception type, so callers see a plain Exception here
            ' just as in every other function in the class.
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

End Class
