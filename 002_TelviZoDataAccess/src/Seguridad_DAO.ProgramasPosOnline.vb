' Registers point-of-sale and management programs, with the access types each one exposes, in the
' program catalog. Every public function follows one pattern. It fills an Erp_Programa_BE with a
' code from ePrograma, a module from eModulo and a display name, then asks
' Erp_Programa_DAO.Obtener_IdPrograma for the id stored under that code and module. It then
' attaches a freshly built list of DetalleBE access entries and calls Actualiza when the id is
' positive, or Nuevo otherwise. The functions share no state, so they can run in any order, and
' each returns the Boolean given back by the DAO call it chose.
Imports TelviZo.BusinessEntities.General
Imports TelviZo.DataAccess.HelperDAO
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones

Partial Public Class Seguridad_DAO




    ''' <summary>
    ''' 26
    ''' MANTENIMIENTO DE CLIENTES
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function afiliados_comercial() As Boolean
        ' The whole registration sits in one Try, so a failure in the id lookup, in building the
        ' entity or in the save reaches the caller the same way: through the rethrow in the Catch
        ' block.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.AFILIADOS
            oProgramaBE.IdModulo = eModulo.POS_COMERCIAL
            oProgramaBE.Programa = "MANTENIMIENTO - AFILIADOS"
            ' The lookup is keyed only on Codigo and IdModulo, which must both be set before this
            ' line. The Programa text plays no part, so editing the display name still matches the
            ' same catalog entry whenever the lookup finds it.
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            ' MENU is the only access type granted here. Every function in this class adds MENU as
            ' its first entry, before any action-specific ones.
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            ' The list is attached only after all entries are added. It is created new on each
            ' call, so a second registration never carries over entries from an earlier call.
            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                ' The branch depends on the id that was looked up. A lookup returning 14 sends the
                ' entity, carrying IdPrograma 14, to Actualiza. A result of 0 or any negative
                ' value sends it to Nuevo. The Boolean from either call is returned unchanged.
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            ' Callers receive a plain Exception that holds only the message text. The original
            ' exception type, its inner exception and its stack trace are not carried along.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 27
    '''  MANTENIMIENTO DE LISTA PRECIOS
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ListaPrecios_comercial() As Boolean
        ' Registers the price-list maintenance program with five access entries instead of one,
        ' the largest set in this class.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.LISTA_PRECIOS
            oProgramaBE.IdModulo = eModulo.POS_COMERCIAL
            oProgramaBE.Programa = "MANTENIMIENTO - LISTA DE PRECIOS"
            ' LISTA_PRECIOS under POS_COMERCIAL is the key that decides between update and insert
            ' below.
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            ' Each entry gets its own New DetalleBE before IdAcceso is set, so setting the next
            ' access type never alters an entry already added to the list.
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.ACTUALIZA_PRECIOS
            ListaDetalles.Add(opDetalleBE)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.BUSCAR
            ListaDetalles.Add(opDetalleBE)

            opDetalleBE = New Erp_Programa_BE.DetalleBE
            ' ACTUALIZA_COSTO is added as a separate entry from ACTUALIZA_PRECIOS, so the two
            ' reach the DAO as two distinct access types.
            opDetalleBE.IdAcceso = eTipoAcceso.ACTUALIZA_COSTO
            ListaDetalles.Add(opDetalleBE)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            ' NO_ACTUALIZA_PRECIO_VENTA is added like any other entry; nothing in this code treats
            ' it differently despite its negative wording.
            opDetalleBE.IdAcceso = eTipoAcceso.NO_ACTUALIZA_PRECIO_VENTA
            ListaDetalles.Add(opDetalleBE)

            ' Detalles ends up with five entries, in the order of the Add calls: MENU,
            ' ACTUALIZA_PRECIOS, BUSCAR, ACTUALIZA_COSTO, NO_ACTUALIZA_PRECIO_VENTA.
            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                ' The update path is taken only when an id above zero was found for LISTA_PRECIOS
                ' in POS_COMERCIAL.
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 28
    ''' TIPO DE PRECIOS
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TipoPrecio_comercial() As Boolean
        ' Registers the price-type maintenance program under POS_COMERCIAL with MENU as its only
        ' access entry.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.TIPO_PRECIO
            oProgramaBE.IdModulo = eModulo.POS_COMERCIAL
            oProgramaBE.Programa = "MANTENIMIENTO - TIPO DE PRECIOS"
            ' LISTA_PRECIOS and TIPO_PRECIO share the POS_COMERCIAL module, so only the code keeps
            ' their catalog entries apart in this lookup.
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                ' A positive id means TIPO_PRECIO is already stored, and it is updated with the
                ' one-entry list.
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 29
    ''' CAJAS REGISTRADORAS
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function cajasRegistradora_comercial() As Boolean
        ' Registers cash-register maintenance, the last of the four POS_COMERCIAL programs in this
        ' class. The remaining functions target POS_ONLINE or GERENCIAL.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.CAJAS_REGISTRADORAS
            oProgramaBE.IdModulo = eModulo.POS_COMERCIAL
            oProgramaBE.Programa = "MANTENIMIENTO - CAJAS REGISTRADORAS"
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            ' There is a single MENU entry. To expose more actions for this program, add DetalleBE
            ' entries before this assignment, as ListaPrecios_comercial does.
            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 57
    ''' DOCUMENTOS - VENTA RAPIDA
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ventaRapida_posOnline() As Boolean
        ' Registers the quick-sale document program in POS_ONLINE with two access entries.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            ' The lookup code is TICKET rather than a constant named after quick sales. Any caller
            ' that registers TICKET under POS_ONLINE therefore resolves to this same catalog
            ' entry.
            oProgramaBE.Codigo = ePrograma.TICKET
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - VENTA RAPIDA"
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles

            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            opDetalleBE = New Erp_Programa_BE.DetalleBE
            ' PARA_VENTA_DIRECTA follows MENU, so the list for this program holds exactly these
            ' two access types, in that order.
            opDetalleBE.IdAcceso = eTipoAcceso.PARA_VENTA_DIRECTA
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                ' Nuevo is reached only when the TICKET and POS_ONLINE pair yielded no id above
                ' zero.
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 58
    ''' DOCUMENTOS - LISTA DE VENTAS
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function listaVentas_posOnline() As Boolean
        ' Registers the sales-list document program under TICKET_LISTA with four access entries.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.TICKET_LISTA
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - LISTA DE VENTAS"
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles

            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.BUSCAR
            ListaDetalles.Add(opDetalleBE)

            opDetalleBE = New Erp_Programa_BE.DetalleBE
            ' VER_DETALLE and ANULAR follow BUSCAR, giving the order MENU, BUSCAR, VER_DETALLE,
            ' ANULAR.
            opDetalleBE.IdAcceso = eTipoAcceso.VER_DETALLE
            ListaDetalles.Add(opDetalleBE)

            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.ANULAR
            ListaDetalles.Add(opDetalleBE)

            ' The four-entry list travels to the DAO inside oProgramaBE.Detalles rather than as a
            ' separate argument, so it must be assigned before the branch below.
            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 59
    ''' DOCUMENTOS - MOVIMIENTO DE CAJA
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function movimientoCaja_posOnline() As Boolean
        ' Registers the cash-movement document program in POS_ONLINE with only MENU access.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.MOVIMIENTO_CAJA
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - MOVIMIENTO DE CAJA"
            ' MOVIMIENTO_CAJA together with POS_ONLINE forms the lookup key; an id above zero
            ' means that pair is already stored.
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 60
    ''' DOCUMENTOS - CIERRE DE CAJA
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function cierreCaja_posOnline() As Boolean
        ' Registers the cash-closing document program. Its structure matches
        ' movimientoCaja_posOnline and differs only in code and display name.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.CIERRE_CAJA
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - CIERRE DE CAJA"
            ' Codigo and IdModulo are assigned first because this call reads them from the entity
            ' being built.
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 61
    ''' DOCUMENTOS - NOTA DE CREDITO
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function notaCredito_posOnline() As Boolean
        ' Registers the credit-note document program in POS_ONLINE with only MENU access.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.NOTA_CREDITO
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - NOTA DE CREDITO"
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                ' An id of zero or below leads here, creating the NOTA_CREDITO entry with its
                ' single MENU detail.
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 62
    ''' DOCUMENTOS - DEVOLUCIÓN DE DINERO
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function devolucionDinero_posOnline() As Boolean
        ' Registers the money-refund document program in POS_ONLINE with only MENU access.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.DEVOLUCION_DINERO
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - DEVOLUCIÓN DE DINERO"
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            ' Only the one MENU entry reaches the DAO for DEVOLUCION_DINERO.
            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 63
    ''' DOCUMENTOS - LISTA CONSIGNACIONES
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function listaConsignaciones_posOnline() As Boolean
        ' Registers the consignment-list program. Unlike the sales list, it adds no BUSCAR,
        ' VER_DETALLE or ANULAR entries, only MENU.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.LISTA_CONSIGNACIONES
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - LISTA CONSIGNACIONES"
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 64
    ''' DOCUMENTOS - LIQUIDAR CONSIGNACIONES
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function liquidarConsignaciones_posOnline() As Boolean
        ' Registers the consignment-settlement program in POS_ONLINE with only MENU access.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.LIQUIDAR_CONSIGNACIONES
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - LIQUIDAR CONSIGNACIONES"
            ' LIQUIDAR_CONSIGNACIONES is a different code from LISTA_CONSIGNACIONES in the same
            ' module, so the two programs get separate ids.
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 65
    ''' DOCUMENTOS - STOCK
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function StockDocumentos_posOnline() As Boolean
        ' Registers the stock document program under STOCK_DOCUMENTOS in POS_ONLINE with only MENU
        ' access.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.STOCK_DOCUMENTOS
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - STOCK"
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 66
    ''' DOCUMENTOS - ANÁLISIS DE VENTAS
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function analisisVentas_posOnline() As Boolean
        ' Registers the sales-analysis document program under ANALISIS_VENTAS in POS_ONLINE with
        ' only MENU access.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.ANALISIS_VENTAS
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - ANÁLISIS DE VENTAS"
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 141
    ''' DOCUMENTOS - COSTO VENTAS  GERENCIAL.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Shared Function costoVentas_gerencial() As Boolean
        ' Registers the cost-of-sales program in the GERENCIAL module, one of two functions in
        ' this class that target that module.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.COSTO_VENTAS
            oProgramaBE.IdModulo = eModulo.GERENCIAL
            oProgramaBE.Programa = "DOCUMENTOS - COSTO DE VENTAS"
            ' The lookup pairs COSTO_VENTAS with GERENCIAL, so this entry stays separate from the
            ' POS_ONLINE programs even though its display name also starts with DOCUMENTOS.
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 67
    ''' DOCUMENTOS - VENTAS POR VENDEDOR
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function VentasPorVendedor_posOnline() As Boolean
        ' Registers the sales-by-seller program in POS_ONLINE with only MENU access.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.VENTAS_POR_VENDEDOR
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - VENTAS POR VENDEDOR"
            ' The code here is VENTAS_POR_VENDEDOR. VentasVendedor_gerencial uses the same display
            ' name but the code VENTAS_VENDEDOR and the module GERENCIAL, so each looks up its own
            ' id.
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 6252
    ''' DOCUMENTOS - VENTAS POR VENDEDOR RDC
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function VentasPorVendedorRDC_posOnline() As Boolean
        ' Registers a further sales-by-seller program under VENTAS_POR_VENDEDOR_RDC. It shares
        ' POS_ONLINE with VentasPorVendedor_posOnline, so only the code keeps the two catalog
        ' entries apart.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.VENTAS_POR_VENDEDOR_RDC
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - VENTAS POR VENDEDOR RDC"
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 68
    ''' DOCUMENTOS - RANKING POR PRODUCTO
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function rankingPorProducto_posOnline() As Boolean
        ' Registers the product-ranking program under RANKING_POR_PRODUCTOS with only MENU access
        ' and no VER_DETALLE entry.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.RANKING_POR_PRODUCTOS
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - RANKING POR PRODUCTO"
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 69
    ''' DOCUMENTOS - RANKING POR CLIENTE
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function rankingPorCliene_posOnline() As Boolean
        ' Registers the customer-ranking program with MENU plus VER_DETALLE, one entry more than
        ' the product ranking above.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.RANKING_POR_CLIENTE
            oProgramaBE.IdModulo = eModulo.POS_ONLINE
            oProgramaBE.Programa = "DOCUMENTOS - RANKING POR CLIENTE"
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.VER_DETALLE
            ListaDetalles.Add(opDetalleBE)

            ' Two entries are attached: MENU first, then VER_DETALLE.
            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 120
    ''' DOCUMENTOS - VENTAS POR VENDEDOR
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function VentasVendedor_gerencial() As Boolean
        ' Registers the management-module sales-by-seller program. Its Programa text matches that
        ' of VentasPorVendedor_posOnline, so the display name alone cannot tell the two apart in
        ' the catalog.
        Try
            Dim oProgramaBE As New Erp_Programa_BE
            Dim opDetalleBE As Erp_Programa_BE.DetalleBE
            Dim ListaDetalles As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            oProgramaBE.Codigo = ePrograma.VENTAS_VENDEDOR
            oProgramaBE.IdModulo = eModulo.GERENCIAL
            oProgramaBE.Programa = "DOCUMENTOS - VENTAS POR VENDEDOR"
            oProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oProgramaBE.Codigo, oProgramaBE.IdModulo)

            'Detalles
            opDetalleBE = New Erp_Programa_BE.DetalleBE
            opDetalleBE.IdAcceso = eTipoAcceso.MENU
            ListaDetalles.Add(opDetalleBE)

            oProgramaBE.Detalles = ListaDetalles

            'Transacción
            If oProgramaBE.IdPrograma > 0 Then
                ' The program is updated when the VENTAS_VENDEDOR and GERENCIAL pair already has
                ' an id above zero, and inserted otherwise; the Boolean result is passed back as
                ' is.
                Return Erp_Programa_DAO.Actualiza(oProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(oProgramaBE)
            End If

        Catch ex As Exception
            ' As in every function here, the rethrow keeps only the message text of the original
            ' failure.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
