' Registers purchasing and inventory programs in a program catalog, each with the access types it
' supports, using one shared function per program. Every function fills an Erp_Programa_BE with an
' ePrograma code, an eModulo module and a display title. It then asks
' Erp_Programa_DAO.Obtener_IdPrograma for the id that goes with that code and module, and attaches
' one DetalleBE per access type. The entity goes to Actualiza when the id is positive and to Nuevo
' otherwise. The functions share no state and can be called in any order, and each returns the
' Boolean from whichever of the two save calls ran.
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones
Imports System.Data.SqlClient
Imports SPM.Datos

Partial Public Class Seguridad_DAO

    ''' <summary>
    ''' Registers the purchase-order approval tray under Abastecimiento with a single access type,
    ''' Consultar, so the entity it saves carries a one-item detail list. The Boolean from Actualiza
    ''' or Nuevo is returned as is; this function does no check of its own on it.
    ''' </summary>
    Public Shared Function aprobacionOrdenCompra() As Boolean
        Try

            ' oBe is built fresh on every call. It carries the header fields and, after the
            ' lookup, the id that decides between update and insert, so nothing from an earlier
            ' call carries over.
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            ' Declared without an instance. Each access type below gets its own New DetalleBE
            ' before it is filled and added to the list.
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            ' Codigo and IdModulo must be set before the Obtener_IdPrograma call, because they are
            ' the two values that call receives.
            oBe.Codigo = ePrograma.Aprobacion_OC
            oBe.IdModulo = eModulo.Abastecimiento
            oBe.Programa = "ABASTECIMIENTOS - BANDEJA APROBACION DE ORDEN DE COMPRA"
            ' The looked-up id is stored on the entity itself, so Actualiza receives the id of the
            ' entry to update. A result of 0 or less, for example 0, sends the same entity to
            ' Nuevo instead.
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            ' Only IdAcceso is set on each detail, so the entries in a list differ from one
            ' another by access type alone.
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            ' Detalles receives the list built here. With the single Add above, the saved entity
            ' lists only Consultar.
            oBe.Detalles = list

            ' The sign of IdPrograma picks the path. An id of 37 from the lookup calls Actualiza,
            ' while 0 calls Nuevo, and only one of the two runs per call.
            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            ' Any failure in the lookup, the list building or the save comes back as a plain
            ' System.Exception that holds only the original message text. Callers therefore see
            ' the same exception type whatever went wrong underneath.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the agreements register, ePrograma.Registro_Acuerdos, in Abastecimiento. It
    ''' follows the same single-detail pattern, with Consultar as the only access type.
    ''' </summary>
    Public Shared Function Acuerdos() As Boolean
        Try
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            oBe.Codigo = ePrograma.Registro_Acuerdos
            oBe.IdModulo = eModulo.Abastecimiento
            oBe.Programa = "ABASTECIMIENTOS - REGISTRO DE ACUERDOS"
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            oBe.Detalles = list

            ' The same positive-id test as the other functions decides whether this entry is
            ' updated or inserted.
            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the price-history query. Its title starts with CONSULTAS, but IdModulo is still
    ''' Abastecimiento, because the module comes from the enum assignment and not from the text. It
    ''' attaches one Consultar detail.
    ''' </summary>
    Public Shared Function historialPrecios() As Boolean
        Try
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            oBe.Codigo = ePrograma.Historial_Precios
            oBe.IdModulo = eModulo.Abastecimiento
            oBe.Programa = "CONSULTAS - HISTORIAL DE PRECIOS"
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            oBe.Detalles = list

            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the purchase-analysis query. It is built the same way as historialPrecios apart
    ''' from its ePrograma code and title, and it also attaches only Consultar.
    ''' </summary>
    Public Shared Function analisisCompra() As Boolean
        Try
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            oBe.Codigo = ePrograma.Consulta_Analisis_Compras
            oBe.IdModulo = eModulo.Abastecimiento
            ' The accented title is assigned as an ordinary string, and nothing in this function
            ' changes it before it reaches the save call.
            oBe.Programa = "CONSULTAS - ANÁLISIS DE COMPRAS"
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            oBe.Detalles = list

            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This is the only function here that files its program under eModulo.Inventarios rather than
    ''' Abastecimiento. It attaches three details in this order: Consultar, Detallado and Exportar.
    ''' </summary>
    Public Shared Function recepcionDespachos_inventarios() As Boolean
        Try
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            oBe.Codigo = ePrograma.Recepcion_Despachos_Inventarios
            ' Changing this module value also changes the second argument of the lookup below,
            ' which is the value the update-or-insert decision depends on.
            oBe.IdModulo = eModulo.Inventarios
            oBe.Programa = "MOVIMIENTOS - RECEPCIÓN DE DESPACHOS"
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            ' Assigning a New DetalleBE before each Add keeps the three entries separate. Reusing
            ' the first instance would add the same object three times, and every entry would then
            ' hold Exportar, the last value set.
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Detallado
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Exportar
            list.Add(oDetalleBE)
            oBe.Detalles = list

            ' Whichever path runs receives all three details in the single entity passed to it.
            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers supplier maintenance with six access types: Consultar, AprobarCambio, Actualizar,
    ''' Eliminar, Exportar and Imprimir. The same six, in the same order, are used by
    ''' movimientosAlmacenes_compras, marcas_compras and areaTrabajo_compras.
    ''' </summary>
    Public Shared Function proveedores_compras() As Boolean
        Try
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            oBe.Codigo = ePrograma.Proveedores
            oBe.IdModulo = eModulo.Abastecimiento
            oBe.Programa = "MANTENIMIENTO - PROVEEDORES"
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.AprobarCambio
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Actualizar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Eliminar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Exportar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            list.Add(oDetalleBE)
            ' To give this program another access type, create another DetalleBE, set its IdAcceso
            ' and Add it before this assignment.
            oBe.Detalles = list

            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers warehouse maintenance with five access types. Compared with proveedores_compras it
    ''' leaves out Eliminar, so the entity carries Consultar, AprobarCambio, Actualizar, Exportar
    ''' and Imprimir.
    ''' </summary>
    Public Shared Function almacenes_compras() As Boolean
        Try
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            oBe.Codigo = ePrograma.Almacenes
            oBe.IdModulo = eModulo.Abastecimiento
            oBe.Programa = "MANTENIMIENTO - ALMACENES"
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.AprobarCambio
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Actualizar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Exportar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            list.Add(oDetalleBE)
            oBe.Detalles = list

            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers warehouse-movement maintenance. It is filed under Abastecimiento, whereas
    ''' recepcionDespachos_inventarios uses Inventarios, and its six details match
    ''' proveedores_compras one for one.
    ''' </summary>
    Public Shared Function movimientosAlmacenes_compras() As Boolean
        Try
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            oBe.Codigo = ePrograma.Almacenes_Movimientos
            oBe.IdModulo = eModulo.Abastecimiento
            oBe.Programa = "MANTENIMIENTO - MOVIMIENTOS ALMACENES"
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.AprobarCambio
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Actualizar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Eliminar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Exportar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            list.Add(oDetalleBE)
            oBe.Detalles = list

            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers payment-method maintenance with five details. Unlike proveedores_compras it has no
    ''' Exportar entry: it keeps Eliminar and ends with Imprimir.
    ''' </summary>
    Public Shared Function formaPago_compras() As Boolean
        Try
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            oBe.Codigo = ePrograma.Forma_Pago
            oBe.IdModulo = eModulo.Abastecimiento
            oBe.Programa = "MANTENIMIENTO - FORMAS DE PAGO"
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.AprobarCambio
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Actualizar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Eliminar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            list.Add(oDetalleBE)
            oBe.Detalles = list

            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers product maintenance, which has the largest set in this class at eight details:
    ''' Consultar, AprobarCambio, Actualizar, Anular, Exportar, Imprimir, Eliminar and Autorizar. It
    ''' is the only function here that adds Autorizar.
    ''' </summary>
    Public Shared Function productos_compras() As Boolean
        Try
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            oBe.Codigo = ePrograma.Productos
            oBe.IdModulo = eModulo.Abastecimiento
            oBe.Programa = "MANTENIMIENTO - REGISTRO DE PRODUCTOS / MATERIALES / RECURSOS / PRODUCTOS"
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.AprobarCambio
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Actualizar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            ' Anular appears only here and in familiaProductos_compras. In both it sits between
            ' Actualizar and Exportar.
            oDetalleBE.IdAcceso = eTipoAcceso.Anular
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Exportar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            list.Add(oDetalleBE)
            ' Eliminar is added after Imprimir here, whereas in proveedores_compras it comes
            ' before Exportar. Each list's order follows its own Add calls.
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Eliminar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Autorizar
            list.Add(oDetalleBE)
            oBe.Detalles = list

            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers brand maintenance. Apart from its code and title it is the same as
    ''' proveedores_compras, with the same six details in the same order.
    ''' </summary>
    Public Shared Function marcas_compras() As Boolean
        Try
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            oBe.Codigo = ePrograma.Marcas
            oBe.IdModulo = eModulo.Abastecimiento
            oBe.Programa = "MANTENIMIENTO - MARCAS DE PRODUCTOS"
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.AprobarCambio
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Actualizar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Eliminar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Exportar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            list.Add(oDetalleBE)
            oBe.Detalles = list

            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Registers product-family maintenance with seven details. These are productos_compras' set
    ''' minus Autorizar, in the same order, so Anular comes after Actualizar and Eliminar is last.
    ''' </summary>
    Public Shared Function familiaProductos_compras() As Boolean
        Try
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            oBe.Codigo = ePrograma.Familia_Producto
            oBe.IdModulo = eModulo.Abastecimiento
            oBe.Programa = "MANTENIMIENTO - FAMILIAS"
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.AprobarCambio
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Actualizar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Anular
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Exportar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Eliminar
            list.Add(oDetalleBE)
            oBe.Detalles = list

            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers unit-of-measure maintenance with four details: Consultar, AprobarCambio,
    ''' Actualizar and Imprimir. It has neither Eliminar nor Exportar.
    ''' </summary>
    Public Shared Function unidadMedida_compras() As Boolean
        Try
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            oBe.Codigo = ePrograma.Unidad_Medida
            oBe.IdModulo = eModulo.Abastecimiento
            oBe.Programa = "MANTENIMIENTO - UNIDADES DE MEDIDA"
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.AprobarCambio
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Actualizar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            list.Add(oDetalleBE)
            oBe.Detalles = list

            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers work-area maintenance with the six-detail set it shares with proveedores_compras.
    ''' Like every other function here, it returns the Boolean from Actualiza or Nuevo and rethrows
    ''' any failure as a plain Exception.
    ''' </summary>
    Public Shared Function areaTrabajo_compras() As Boolean
        Try
            Dim oBe As New BusinessEntities.Erp_Programa_BE
            Dim oDetalleBE As BusinessEntities.Erp_Programa_BE.DetalleBE
            Dim list As New List(Of BusinessEntities.Erp_Programa_BE.DetalleBE)
            oBe.Codigo = ePrograma.Area_Trabajo
            oBe.IdModulo = eModulo.Abastecimiento
            oBe.Programa = "MANTENIMIENTO - AREAS DE TRABAJO"
            oBe.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oBe.Codigo, oBe.IdModulo)

            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Consultar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.AprobarCambio
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Actualizar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Eliminar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Exportar
            list.Add(oDetalleBE)
            oDetalleBE = New BusinessEntities.Erp_Programa_BE.DetalleBE
            oDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            list.Add(oDetalleBE)
            oBe.Detalles = list

            ' Because the id comes from the lookup just above, calling this function twice reaches
            ' Actualiza on the second call only if the lookup then returns a positive id.
            If oBe.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oBe)
            Else
                Return Erp_Programa_DAO.Nuevo(oBe)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
