' Registers or refreshes program entries, each made of a code, a module and a display title,
' together with the access types it allows, across the accounting, finance, point-of-sale and
' commercial modules. Every shared function follows the same path. It builds a new Erp_Programa_BE
' and asks Erp_Programa_DAO.Obtener_IdPrograma for the stored id by code and module. It then fills
' a fresh list of DetalleBE entries, each holding one eTipoAcceso, and calls Actualiza when that
' id is positive or Nuevo otherwise. The functions share no state and need no particular call
' order. Each returns the Boolean from the DAO call it made and rethrows any failure as a general
' Exception that carries the original message.
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones

Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common

Partial Public Class Seguridad_DAO
    ''' <summary>
    ''' Declares the ledger-book maintenance program in the accounting module with five access
    ''' types: add, edit, delete, query and Anular_Id. The result is whatever the insert or update
    ''' call reports.
    ''' </summary>
    Public Shared Function Man_Libro_Contable_Contabilidad() As Boolean
        Try
            ' A new entity is built on every call, so nothing carries over between invocations or
            ' between the functions of this class.
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.Mantenimiento_Libro_Contable
            be.IdModulo = eModulo.Contabilidad
            be.Programa = "MANTENIMIENTO DE LIBROS CONTABLES"
            ' Looks up the stored id by the code and module pair. This has to run before the
            ' branch at the end, because that id alone decides whether the row is inserted or
            ' updated.
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            ' Each DetalleBE here sets only IdAcceso. The variable d is reassigned to a new
            ' instance before each Add, so every list entry is a separate object rather than one
            ' object added several times.
            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Editar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Eliminar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Consultar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Anular_Id
            dt.Add(d)

            ' The list is assigned whole to Detalles, so the access set handed to the DAO is
            ' exactly the entries added above.
            be.Detalles = dt

            ' A positive id means the program is already stored. For example, a lookup that
            ' returns 7 leads to Actualiza with IdPrograma 7, while 0 or a negative value sends
            ' the entity to Nuevo.
            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            ' Rewrapping keeps the message text but not the original exception type or its inner
            ' exception, so callers receive a general Exception.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the program coded Consulta_Analisis_Cuenta_x_Libro_Mensual in the accounting
    ''' module. Its title names a monthly account analysis query, and it is granted add and query
    ''' rights.
    ''' </summary>
    Public Shared Function Con_Balance_Comprobacion_Anual_Contabilidad() As Boolean
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.Consulta_Analisis_Cuenta_x_Libro_Mensual
            be.IdModulo = eModulo.Contabilidad
            be.Programa = "CONSULTA DE ANALISIS DE CUENTA MENSUAL"
            ' Same lookup-then-branch pattern as above: the id found for this code and module
            ' decides between update and insert further down.
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Consultar
            dt.Add(d)

            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the detailed account-and-document analysis query in accounting with two access
    ''' types, add and query.
    ''' </summary>
    Public Shared Function Con_Analisis_Cuenta_Analitico_Documento_Contabilidad() As Boolean
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.Consulta_Analisis_Analitico_Documento
            be.IdModulo = eModulo.Contabilidad
            be.Programa = "CONSULTA DE ANALISIS DE ANALITICO DETALLADO POR CUENTA Y DOCUMENTOS"
            ' The lookup key is Consulta_Analisis_Analitico_Documento with the accounting module.
            ' Because of that key, this entry is stored apart from the movement-level query that
            ' follows.
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Consultar
            dt.Add(d)

            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Movement-level variant of the previous query. It has its own program code, so the two are
    ''' looked up and saved as separate entries even though they carry the same two rights.
    ''' </summary>
    Public Shared Function Con_Analisis_Cuenta_Analitico_Documento_Movimiento_Contabilidad() As Boolean
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.Consulta_Analisis_Analitico_Documento_Movimiento
            be.IdModulo = eModulo.Contabilidad
            be.Programa = "CONSULTA DE ANALISIS DE ANALITICO DETALLADO DE MOVIMIENTOS POR CUENTA Y DOCUMENTOS"
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Consultar
            dt.Add(d)

            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Finance program for detraction payment records. It has the largest access set in this class,
    ''' ten types: payment configuration, exporting, file generation and approval, plus add, edit,
    ''' delete, query and both cancel variants.
    ''' </summary>
    Public Shared Function Tran_Chequera_Pago_Detraccion_Finanzas() As Boolean
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.Pago_Detraccion_Chequera
            be.IdModulo = eModulo.Finanzas
            be.Programa = "REGISTRO DE PAGOS DE DETRACCION"
            ' The finance module id is part of the lookup key. If the same code were stored under
            ' another module, it would not match here.
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Editar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Eliminar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            ' Anular_Documento and Anular_Id are both granted, as two separate access entries.
            d.IdAcceso = eTipoAcceso.Anular_Documento
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Consultar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Anular_Id
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Configurar_Pago_Detraccion
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Exportar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Generar_Archivo
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Aprobar
            dt.Add(d)

            ' All ten entries built above go to the DAO together in one Detalles list.
            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Finance program for detraction certificates with six rights. Besides add, query and
    ''' Anular_Id, it can create a new record, settle a detraction and regularize a detraction.
    ''' </summary>
    Public Shared Function Tran_Provision_Constancia_Detraccion_Finanzas() As Boolean
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.Provision_Constancia_Detraccion
            be.IdModulo = eModulo.Finanzas
            be.Programa = "REGISTRO DE CONSTANCIA DE DETRACCION"
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Crear_Nuevo_Registro
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Liquidar_Detraccion
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Consultar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Anular_Id
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            ' Regularizar_Detraccion is also granted to the receivables statement program defined
            ' next.
            d.IdAcceso = eTipoAcceso.Regularizar_Detraccion
            dt.Add(d)

            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Accounts-receivable statement query in finance with four rights: add, query, Anular_Id and
    ''' Regularizar_Detraccion.
    ''' </summary>
    Public Shared Function Con_Estado_Cuenta_x_Cobrar_Finanzas() As Boolean
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.Consulta_Estado_Cuenta_por_Cobrar
            be.IdModulo = eModulo.Finanzas
            be.Programa = "CONSULTA DE ESTADOS DE CUENTA POR COBRAR"
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Consultar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Anular_Id
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Regularizar_Detraccion
            dt.Add(d)

            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'PUNTO VENTA 
    Public Shared Function Con_Estado_Cuenta_Punto_Venta() As Boolean
        Try
            ' Point-of-sale account statement query, filed under the Punto_Venta_Tienda module
            ' with add and query rights.
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.Consulta_cuenta_punto_venta
            be.IdModulo = eModulo.Punto_Venta_Tienda
            be.Programa = "CONSULTA DE ESTADO DE CUENTA"
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Consultar
            dt.Add(d)

            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Permission entry for distributor price lookup at the point of sale. Its access list holds a
    ''' single entry, Agregar.
    ''' </summary>
    Public Shared Function buscarPrecioDistribuidor_POS() As Boolean
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.Aplicar_precio_distribuidor_POS
            be.IdModulo = eModulo.Punto_Venta_Tienda
            be.Programa = "BUSCAR PRECIO DISTRIBUIDOR"
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            ' With one detail, the DAO receives a one-element Detalles list. The insert-or-update
            ' decision below works the same way as for the larger sets.
            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Permission entry for changing the customer from the sales list at the point of sale, again
    ''' with Agregar as its one access type.
    ''' </summary>
    Public Shared Function cambiarCliente_POS() As Boolean
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.cambiar_cliente_POS
            be.IdModulo = eModulo.Punto_Venta_Tienda
            be.Programa = "CAMBIAR CLIENTE DESDE LISTA DE VENTAS"
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Permission entry for changing the salesperson from the sales list. It mirrors the
    ''' customer-change entry above except for its code and title.
    ''' </summary>
    Public Shared Function cambiarVendedor_POS() As Boolean
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.Cambiar_vendedor_POS
            be.IdModulo = eModulo.Punto_Venta_Tienda
            be.Programa = "CAMBIAR VENDEDOR DESDE LISTA DE VENTAS"
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'comercial
    Public Shared Function VentaDirectaEcuadorComercial() As Boolean
        ' Commercial-module program for Ecuador sales registration, granted just Agregar.
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.Venta_Directa_Ecuador
            be.IdModulo = eModulo.Comercial
            be.Programa = "REGISTRO DE VENTAS ECUADOR"
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Commercial-module affiliates program with one access type. Its title is stored in mixed
    ''' case, unlike the upper-case titles of the other programs in this class.
    ''' </summary>
    Public Shared Function afiliadosComercial() As Boolean
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.Afiliados
            be.IdModulo = eModulo.Comercial
            be.Programa = "Afiliados"
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Commercial liquidation process with six rights: add, Inicio, delete, print, Anular_Id and
    ''' query.
    ''' </summary>
    Public Shared Function liquidacionTortevex_comercial() As Boolean
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.LiquidacionTortevex
            be.IdModulo = eModulo.Comercial
            be.Programa = "PROCESOS - LIQUIDACIÓN TORTEVEX"
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            ' Inicio appears only here and in the orders program further down. It is listed
            ' between add and delete.
            d.IdAcceso = eTipoAcceso.Inicio
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Eliminar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Imprimir
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Anular_Id
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Consultar
            dt.Add(d)

            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Commercial import-order process whose access list holds only Agregar. The blank lines after
    ''' it add nothing.
    ''' </summary>
    Public Shared Function ImportarPedidoTortevex_comercial() As Boolean
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.ImportarPedidoTortevex
            be.IdModulo = eModulo.Comercial
            be.Programa = "PROCESOS - IMPORTAR PEDIDO TORTEVEX"
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)


            be.Detalles = dt

            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Commercial orders document program, granted the same six access types as the liquidation
    ''' process and in the same order.
    ''' </summary>
    Public Shared Function pedidos_comercial() As Boolean
        Try
            Dim be As New Erp_Programa_BE
            be.Codigo = ePrograma.PedidosComercial
            be.IdModulo = eModulo.Comercial
            be.Programa = "DOCUMENTOS - PEDIDOS"
            be.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(be.Codigo, be.IdModulo)

            Dim dt As New List(Of Erp_Programa_BE.DetalleBE)
            Dim d As Erp_Programa_BE.DetalleBE

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Agregar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Inicio
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Eliminar
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Imprimir
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Anular_Id
            dt.Add(d)

            d = New Erp_Programa_BE.DetalleBE
            d.IdAcceso = eTipoAcceso.Consultar
            dt.Add(d)

            be.Detalles = dt

            ' As in every function here, an existing id leads to an update and a missing one to a
            ' new record. The Boolean from that call is returned unchanged.
            If be.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(be)
            Else
                Return Erp_Programa_DAO.Nuevo(be)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
