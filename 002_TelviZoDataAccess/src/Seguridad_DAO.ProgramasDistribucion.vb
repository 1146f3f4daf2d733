' Registers the security catalogue entries for the distribution module's screens, with one shared
' function per screen, each returning the Boolean from the persistence call. Every function fills
' an Erp_Programa_BE with an ePrograma code, eModulo.DISTRIBUCION and a display label. It then
' asks Erp_Programa_DAO.Obtener_IdPrograma for the id stored under that code and module, attaches
' a list of DetalleBE access rows, and calls Actualiza when the id is positive or Nuevo otherwise.
' The functions share no fields, so they can be called singly or in any order. Most grant only
' Visualizar, while Productos and ListaPrecios attach longer access lists.
Imports System.Data.Sql
Imports System.Data.SqlClient

Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones

Imports Newtonsoft.Json
Partial Public Class Seguridad_DAO
    ''' <summary>
    ''' Upserts the entry for the contract registration screen under the DOCUMENTOS label with a
    ''' single Visualizar access row. The steps below are the pattern that every other function in
    ''' the class repeats.
    ''' </summary>
    Public Shared Function RegistroContratoPrestamos_distribucion() As Boolean
        Try
            ' A fresh entity and detail list are built on every call, so nothing carries over
            ' between calls or between the functions of this class.
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            ' Codigo and IdModulo together form the key for the id lookup below, so both must be
            ' assigned before Obtener_IdPrograma is called. Moving the lookup above these lines
            ' would query with the entity's default values.
            _Programa.Codigo = ePrograma.RegistroContratoPrestamos
            _Programa.IdModulo = eModulo.DISTRIBUCION
            ' Programa is only the display text handed to Nuevo or Actualiza. The lookup does not
            ' read it, so which branch runs depends on code and module alone.
            _Programa.Programa = "DOCUMENTOS - REGISTRO DE CONTRATO DE PRESTAMO"
            ' The returned id decides the branch at the end. A positive value stays on the entity
            ' so Actualiza receives the id of the stored program.
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            ' Only IdAcceso is set on the detail, so any other DetalleBE fields keep their
            ' defaults when the list reaches the DAO.
            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            ' The list is attached only here, so Nuevo or Actualiza receives exactly the access
            ' rows added above.
            _Programa.Detalles = _Detalles
            ' Example: if the lookup returned 7, then 7 > 0 sends the entity to Actualiza. A
            ' return of 0, or any negative value, sends it to Nuevo as a new program.
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            ' Any failure from the lookup or the save is rethrown as a plain Exception carrying
            ' only the original message. Callers therefore see the message text but not the
            ' original exception type or its stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Upserts the inventory entry keyed by ePrograma.EntradaConOC with one Visualizar access,
    ''' following the same lookup-then-Nuevo-or-Actualiza path as the function above.
    ''' </summary>
    Public Shared Function EntradaConOC_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.EntradaConOC
            _Programa.IdModulo = eModulo.DISTRIBUCION
            ' The label is stored as written. Because the lookup matches on code and module only,
            ' editing this text later still leads to the Actualiza branch once the program exists.
            _Programa.Programa = "INVENTARIOS - ENTRATA CON OC"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            ' When the entry is already present, the returned Boolean comes from Actualiza. On
            ' first registration it comes from Nuevo.
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the ParteEntrada screen with the same single-access shape. Only the code and the
    ''' label differ from the previous functions.
    ''' </summary>
    Public Shared Function ParteEntrada_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.ParteEntrada
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "INVENTARIOS - PARTE DE ENTRADA"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            ' As in every function here, the Boolean from the DAO is returned directly, with no
            ' retry or fallback when it is False.
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the GuiaIngreso screen with only Visualizar access.
    ''' </summary>
    Public Shared Function GuiaIngreso_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.GuiaIngreso
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "INVENTARIOS - GUÍA DE INGRESO"
            ' Each call makes one lookup call followed by exactly one save call, whichever branch
            ' is taken.
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the GuiaRemision screen with the same layout and a Visualizar-only access list.
    ''' </summary>
    Public Shared Function GuiaRemision_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.GuiaRemision
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "INVENTARIOS - GUÍA DE REMISION"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            ' To grant more operations on this screen, add further DetalleBE rows as
            ' Productos_distribucion does, creating a new instance for each row.
            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the ParteSalida screen with a single Visualizar access.
    ''' </summary>
    Public Shared Function ParteSalida_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.ParteSalida
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "INVENTARIOS - PARTE DE SALIDA"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            ' A repeated call takes this branch whenever the lookup returns a positive id for the
            ' same code and module pair.
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the DevolucionAlmacen screen under the INVENTARIOS - DEVOLUCION label with
    ''' Visualizar access only.
    ''' </summary>
    Public Shared Function DevolucionAlmacen_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.DevolucionAlmacen
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "INVENTARIOS - DEVOLUCION"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            ' Because the wrapped exception replaces the original, a caller catching a specific
            ' type such as SqlException around this call will not match it.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the OrdenDistribucion screen in the INVENTARIOS group with Visualizar access.
    ''' </summary>
    Public Shared Function OrdenDistribucion_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.OrdenDistribucion
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "INVENTARIOS - ORDEN DE DISTRIBUCIÓN"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the AnalisisLiquidacion screen with Visualizar access only.
    ''' </summary>
    Public Shared Function AnalisisLiquidacion_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.AnalisisLiquidacion
            _Programa.IdModulo = eModulo.DISTRIBUCION
            ' The labels group screens by a prefix before the dash, such as DOCUMENTOS,
            ' INVENTARIOS or MANTENIMIENTO. No code here reads that prefix; it is only stored
            ' text.
            _Programa.Programa = "INVENTARIOS - ANÁLISIS DE LIQUIDACIÓN"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the AnalisisStock screen with Visualizar access only.
    ''' </summary>
    Public Shared Function AnalisisStock_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.AnalisisStock
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "INVENTARIOS - ANÁLISIS DE STOCK"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the Stock screen under its own ePrograma code, separate from AnalisisStock, so the
    ''' two are looked up and saved independently.
    ''' </summary>
    Public Shared Function Stock_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.Stock
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "INVENTARIOS - STOCK"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the SerieDocumentos screen, the first of the MANTENIMIENTO group here, with
    ''' Visualizar access only.
    ''' </summary>
    Public Shared Function SerieDocumentos_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.SerieDocumentos
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "MANTENIMIENTO - SERIE DOCUMENTOS"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the Productos screen. It is the only function in the class that attaches eight
    ''' access rows.
    ''' </summary>
    Public Shared Function Productos_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.Productos
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "MANTENIMIENTO - PRODUCTOS"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            ' Example of the resulting list: Visualizar, Accesos, Nuevo, Actualizar, Eliminar,
            ' Parametros, Exportar and Importar, in that order. Detalles.Count is therefore 8 when
            ' the entity reaches the save call.
            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)

            ' A new DetalleBE is created before each Add because the list stores references.
            ' Reusing the previous instance and only changing IdAcceso would make every entry
            ' carry the last value assigned.
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Accesos
            _Detalles.Add(_Detalle)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Nuevo
            _Detalles.Add(_Detalle)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Actualizar
            _Detalles.Add(_Detalle)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Eliminar
            _Detalles.Add(_Detalle)

            _Detalle = New Erp_Programa_BE.DetalleBE
            ' Parametros is used here, while ListaPrecios_distribucion uses ActParametros. These
            ' are two separate eTipoAcceso values.
            _Detalle.IdAcceso = eTipoAcceso.Parametros
            _Detalles.Add(_Detalle)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Exportar
            _Detalles.Add(_Detalle)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Importar
            _Detalles.Add(_Detalle)

            ' All eight rows travel with the entity in a single Nuevo or Actualiza call.
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the Clientes screen with Visualizar access only, even though it is a MANTENIMIENTO
    ''' screen like Productos.
    ''' </summary>
    Public Shared Function Clientes_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.Clientes
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "MANTENIMIENTO - CLIENTES"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the ListaPrecios screen with five access rows: Visualizar, Accesos, Nuevo,
    ''' Eliminar and ActParametros. Unlike Productos, it adds no Actualizar, Parametros, Exportar or
    ''' Importar row.
    ''' </summary>
    Public Shared Function ListaPrecios_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.ListaPrecios
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "MANTENIMIENTO - LISTA DE PRECIOS"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)

            ' As in Productos, a fresh instance is created before each Add, so each of the five
            ' rows keeps its own IdAcceso.
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Accesos
            _Detalles.Add(_Detalle)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Nuevo
            _Detalles.Add(_Detalle)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Eliminar
            _Detalles.Add(_Detalle)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.ActParametros
            _Detalles.Add(_Detalle)

            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the TipoPrecio screen with Visualizar access only.
    ''' </summary>
    Public Shared Function TipoPrecio_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.TipoPrecio
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "MANTENIMIENTO - TIPO DE PRECIOS"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the TipoCambio screen. Its code comes from ePrograma.eMan_TipoCambio, and that
    ''' value, together with the module, is what the lookup keys on.
    ''' </summary>
    Public Shared Function TipoCambio_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.eMan_TipoCambio
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "MANTENIMIENTO - TIPO DE CAMBIO"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the Vendedores screen with Visualizar access only.
    ''' </summary>
    Public Shared Function Vendedores_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.Vendedores
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "MANTENIMIENTO - VENDEDORES"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the FormaPago screen with Visualizar access only.
    ''' </summary>
    Public Shared Function FormaPago_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.FormaPago
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "MANTENIMIENTO - FORMA DE PAGO"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the Zonas screen, the last MANTENIMIENTO screen in this class, with Visualizar
    ''' access only.
    ''' </summary>
    Public Shared Function Zonas_distribucion() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalles As List(Of Erp_Programa_BE.DetalleBE)
            _Detalles = New List(Of Erp_Programa_BE.DetalleBE)

            _Programa.Codigo = ePrograma.Zonas
            _Programa.IdModulo = eModulo.DISTRIBUCION
            _Programa.Programa = "MANTENIMIENTO - ZONAS"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            Dim _Detalle As New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Visualizar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles
            ' As everywhere in the class, True or False from the DAO reaches the caller unchanged,
            ' and any exception arrives rewrapped with just its message.
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
