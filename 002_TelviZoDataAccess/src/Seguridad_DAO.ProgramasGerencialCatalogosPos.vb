' Registers or refreshes a fixed set of program entries in the security catalog, one Shared
' function per screen. Each function builds an Erp_Programa_BE with a code, a module and a display
' title. It asks Erp_Programa_DAO.Obtener_IdPrograma for the id stored under that code and module,
' attaches a list of DetalleBE entries that each carry only an IdAcceso, and passes the object to
' Actualiza when the id is positive or to Nuevo otherwise. The functions share no state and need
' no calling order. The six ending in _gerencial use DocumentosVenta; the seven ending in
' _posOnline use pos_online.
Imports TelviZo.BusinessEntities

Partial Public Class Seguridad_DAO

    ''' <summary>
    ''' Registers the product-ranking program under DocumentosVenta with a single Consultar access.
    ''' The Boolean returned is whatever Actualiza or Nuevo reports, passed through unchanged.
    ''' </summary>
    Public Shared Function rankingProducto_gerencial() As Boolean
        Try
            Dim oPrg As New Erp_Programa_BE
            Dim oPrgDet As Erp_Programa_BE.DetalleBE
            Dim list As New List(Of Erp_Programa_BE.DetalleBE)

            ' Codigo and IdModulo are set before the id lookup because Obtener_IdPrograma is
            ' called with exactly these two values. If the lookup moved above these assignments,
            ' it would receive whatever a new Erp_Programa_BE starts with.
            oPrg.Codigo = General.ePrograma.RankingProducto_gerencial
            oPrg.IdModulo = General.eModulo.DocumentosVenta
            oPrg.Programa = "DOCUMENTOS - RANKING POR PRODUCTO"
            ' The lookup result picks the save path further down. A positive id is treated as an
            ' existing registration and goes to Actualiza. Zero or a negative value sends the
            ' object to Nuevo.
            oPrg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrg.Codigo, oPrg.IdModulo)

            'CONSULTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            ' Only IdAcceso is set on each detail. Any other DetalleBE members keep the values a
            ' new instance starts with.
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Consultar
            list.Add(oPrgDet)

            ' Detalles is assigned once, after every entry has been added. For this program it
            ' holds one entry, so Consultar is the only access kind passed on.
            oPrg.Detalles = list
            ' Worked example: if Obtener_IdPrograma returns 0 for RankingProducto_gerencial under
            ' DocumentosVenta, Nuevo receives the object with IdPrograma 0. If it returns 12,
            ' Actualiza receives it with IdPrograma 12 and the same one-entry Detalles.
            If oPrg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrg)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrg)
            End If
        Catch ex As Exception
            ' The new Exception carries only ex.Message. Callers therefore see the base Exception
            ' type with no InnerException, and the original exception's type and stack trace are
            ' not attached.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers RankingCliente_gerencial under DocumentosVenta with one Consultar access. Nothing
    ''' is cached between calls, so every call repeats the lookup and picks its branch from the
    ''' current result.
    ''' </summary>
    Public Shared Function rankingCliene_gerencial() As Boolean
        Try
            Dim oPrg As New Erp_Programa_BE
            Dim oPrgDet As Erp_Programa_BE.DetalleBE
            Dim list As New List(Of Erp_Programa_BE.DetalleBE)

            oPrg.Codigo = General.ePrograma.RankingCliente_gerencial
            oPrg.IdModulo = General.eModulo.DocumentosVenta
            oPrg.Programa = "DOCUMENTOS - RANKING POR CLIENTE"
            ' The code and module pair used here is the only key the branch depends on. Changing
            ' either enum value means the lookup searches under a different key.
            oPrg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrg.Codigo, oPrg.IdModulo)

            'CONSULTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            ' This single Consultar entry is the whole access list for the client ranking program.
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Consultar
            list.Add(oPrgDet)

            oPrg.Detalles = list
            ' Only the sign of the id matters here. Both Actualiza and Nuevo receive the complete
            ' object, including the title string set above.
            If oPrg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrg)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrg)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the cash-movement program under DocumentosVenta. Like the two ranking functions,
    ''' it offers only Consultar.
    ''' </summary>
    Public Shared Function movimientoCaja_gerencial() As Boolean
        Try
            Dim oPrg As New Erp_Programa_BE
            Dim oPrgDet As Erp_Programa_BE.DetalleBE
            Dim list As New List(Of Erp_Programa_BE.DetalleBE)

            oPrg.Codigo = General.ePrograma.MovimientoCaja_gerencial
            oPrg.IdModulo = General.eModulo.DocumentosVenta
            oPrg.Programa = "DOCUMENTOS - MOVIMIENTO DE CAJA"
            ' The lookup runs after the title is set, but only Codigo and IdModulo are passed to
            ' it, so the title text plays no part in finding the id.
            oPrg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrg.Codigo, oPrg.IdModulo)

            'CONSULTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Consultar
            ' With one entry added, Detalles has a count of 1 when it is attached below.
            list.Add(oPrgDet)

            oPrg.Detalles = list
            ' The Boolean from whichever save call runs is returned directly, with no check or
            ' retry in this method.
            If oPrg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrg)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrg)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the movement-analysis program. It is the first function here to add a second
    ''' access kind.
    ''' </summary>
    Public Shared Function analisisMovimientos_gerencial() As Boolean
        Try
            Dim oPrg As New Erp_Programa_BE
            Dim oPrgDet As Erp_Programa_BE.DetalleBE
            Dim list As New List(Of Erp_Programa_BE.DetalleBE)

            oPrg.Codigo = General.ePrograma.AnalisisMovimientos_gerencial
            oPrg.IdModulo = General.eModulo.DocumentosVenta
            ' The title begins with the stock-operations prefix, but the module passed is
            ' DocumentosVenta. The lookup and both save paths use IdModulo, not the title text.
            oPrg.Programa = "OPERACIONES DE STOCK - ANÁLSIS DE MOVIMIENTOS"
            oPrg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrg.Codigo, oPrg.IdModulo)

            'CONSULTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            ' Consultar is added first and Exportar second, so Detalles holds them in that order.
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Consultar
            list.Add(oPrgDet)

            'EXPORTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            ' A fresh DetalleBE is created before Exportar is set because List stores references.
            ' Reusing the previous object and changing its IdAcceso would leave both slots
            ' pointing at one object that reads Exportar.
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Exportar
            list.Add(oPrgDet)

            ' Worked example: Detalles has a count of 2 here, holding Consultar then Exportar,
            ' whichever save path follows.
            oPrg.Detalles = list
            If oPrg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrg)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrg)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the stock-analysis program under DocumentosVenta with the same two access kinds as
    ''' movement analysis.
    ''' </summary>
    Public Shared Function analisisStock_gerencial() As Boolean
        Try
            Dim oPrg As New Erp_Programa_BE
            Dim oPrgDet As Erp_Programa_BE.DetalleBE
            Dim list As New List(Of Erp_Programa_BE.DetalleBE)

            oPrg.Codigo = General.ePrograma.AnalisisStock_gerencial
            oPrg.IdModulo = General.eModulo.DocumentosVenta
            oPrg.Programa = "OPERACIONES DE STOCK - ANÁLISIS DE STOCK"
            ' The code read here is AnalisisStock_gerencial. Combined with DocumentosVenta, it
            ' forms the key the lookup and save branch use.
            oPrg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrg.Codigo, oPrg.IdModulo)

            'CONSULTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Consultar
            list.Add(oPrgDet)

            'EXPORTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Exportar
            ' Exportar is appended after Consultar, giving the same two-entry list as the
            ' movement-analysis function.
            list.Add(oPrgDet)

            oPrg.Detalles = list
            ' A positive id, for example 7, sends the two-entry object to Actualiza. A result of 0
            ' sends it to Nuevo.
            If oPrg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrg)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrg)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the stock-as-of-date program. Its four access kinds make it the widest list among
    ''' the DocumentosVenta functions.
    ''' </summary>
    Public Shared Function stockALaFecha_gerencial() As Boolean
        Try
            Dim oPrg As New Erp_Programa_BE
            Dim oPrgDet As Erp_Programa_BE.DetalleBE
            Dim list As New List(Of Erp_Programa_BE.DetalleBE)

            oPrg.Codigo = General.ePrograma.StockALaFecha_gerencial
            oPrg.IdModulo = General.eModulo.DocumentosVenta
            oPrg.Programa = "OPERACIONES DE STOCK - STOCK A LA FECHA"
            oPrg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrg.Codigo, oPrg.IdModulo)

            'CONSULTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            ' Consultar is the first of four entries. The list order follows the order of the Add
            ' calls.
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Consultar
            list.Add(oPrgDet)

            'ACTUALIZAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            ' Actualizar is added second. No other function in this class adds it.
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Actualizar
            list.Add(oPrgDet)

            'EXPORTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            ' Exportar is added third, on its own fresh instance, for the same reference reason as
            ' in the analysis functions.
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Exportar
            list.Add(oPrgDet)

            'GERENCIAL
            oPrgDet = New Erp_Programa_BE.DetalleBE
            ' Gerencial is added last. This is the only function here that includes it.
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Gerencial
            list.Add(oPrgDet)

            ' Worked example: Detalles has a count of 4 here, holding Consultar, Actualizar,
            ' Exportar and Gerencial in that order.
            oPrg.Detalles = list
            If oPrg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrg)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrg)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the entry-slip program under pos_online with seven access kinds. The six functions
    ''' after it repeat this list unchanged.
    ''' </summary>
    Public Shared Function parteEntrada_posOnline() As Boolean
        Try
            Dim oPrg As New Erp_Programa_BE
            Dim oPrgDet As Erp_Programa_BE.DetalleBE
            Dim list As New List(Of Erp_Programa_BE.DetalleBE)

            oPrg.Codigo = General.ePrograma.parteEntradaPosOnline
            ' The module switches to pos_online from here on, so the lookup searches a different
            ' module key than the _gerencial functions above.
            oPrg.IdModulo = General.eModulo.pos_online
            oPrg.Programa = "OPERACIONES DE STOCK - REGISTRO DE PARTES DE ENTRADA"
            ' As in every function, the id lookup follows the Codigo and IdModulo assignments it
            ' reads.
            oPrg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrg.Codigo, oPrg.IdModulo)

            'CONSULTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Consultar
            list.Add(oPrgDet)

            'CREAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            ' The enum members crear, editar and fechaSistema are used as they stand in
            ' Definiciones.eTipoAcceso.
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.crear
            list.Add(oPrgDet)

            'EDITAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.editar
            list.Add(oPrgDet)

            'ANULAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Anular
            ' Anular is added fourth, after the create and edit entries.
            list.Add(oPrgDet)

            'EXPORTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Exportar
            list.Add(oPrgDet)

            'FECHA SISTEMA
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.fechaSistema
            ' fechaSistema is added sixth, between Exportar and Eliminar.
            list.Add(oPrgDet)

            'ELIMINAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Eliminar
            ' Eliminar closes the seven-entry list.
            list.Add(oPrgDet)

            ' Worked example: Detalles has a count of 7 here, holding Consultar, crear, editar,
            ' Anular, Exportar, fechaSistema and Eliminar in that order.
            oPrg.Detalles = list
            If oPrg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrg)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrg)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the gift-card program under pos_online with the same seven access kinds as the
    ''' entry-slip function.
    ''' </summary>
    Public Shared Function giftcard_posOnline() As Boolean
        Try
            Dim oPrg As New Erp_Programa_BE
            Dim oPrgDet As Erp_Programa_BE.DetalleBE
            Dim list As New List(Of Erp_Programa_BE.DetalleBE)

            ' giftCardPosOnline is the code that separates this registration from the other
            ' pos_online ones. The list and module are identical to theirs.
            oPrg.Codigo = General.ePrograma.giftCardPosOnline
            oPrg.IdModulo = General.eModulo.pos_online
            oPrg.Programa = "DOCUMENTO - GIFT CARD"
            oPrg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrg.Codigo, oPrg.IdModulo)

            'CONSULTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Consultar
            ' Each of the seven entries gets its own DetalleBE, so the list holds seven distinct
            ' objects.
            list.Add(oPrgDet)

            'CREAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.crear
            list.Add(oPrgDet)

            'EDITAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.editar
            list.Add(oPrgDet)

            'ANULAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Anular
            list.Add(oPrgDet)

            'EXPORTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Exportar
            list.Add(oPrgDet)

            'FECHA SISTEMA
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.fechaSistema
            list.Add(oPrgDet)

            'ELIMINAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Eliminar
            list.Add(oPrgDet)

            ' The seven-entry list is attached just before the branch, so both save paths receive
            ' it.
            oPrg.Detalles = list
            If oPrg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrg)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrg)
            End If
        Catch ex As Exception
            ' As elsewhere, only the message survives this rethrow.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the document-series maintenance program under pos_online with the seven-entry
    ''' access list.
    ''' </summary>
    Public Shared Function SerieDocumentos_posOnline() As Boolean
        Try
            Dim oPrg As New Erp_Programa_BE
            Dim oPrgDet As Erp_Programa_BE.DetalleBE
            Dim list As New List(Of Erp_Programa_BE.DetalleBE)

            oPrg.Codigo = General.ePrograma.SerieDocumentosPosOnline
            oPrg.IdModulo = General.eModulo.pos_online
            oPrg.Programa = "MANTENIMIENTO - SERIE DOCUMENTOS"
            ' The id comes from the SerieDocumentosPosOnline and pos_online pair. A positive
            ' result routes to Actualiza below.
            oPrg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrg.Codigo, oPrg.IdModulo)

            'CONSULTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Consultar
            list.Add(oPrgDet)

            'CREAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.crear
            list.Add(oPrgDet)

            'EDITAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.editar
            list.Add(oPrgDet)

            'ANULAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Anular
            list.Add(oPrgDet)

            'EXPORTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Exportar
            list.Add(oPrgDet)

            'FECHA SISTEMA
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.fechaSistema
            list.Add(oPrgDet)

            'ELIMINAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Eliminar
            ' Eliminar is last here as well, giving the same order as the other pos_online
            ' functions.
            list.Add(oPrgDet)

            oPrg.Detalles = list
            If oPrg.IdPrograma > 0 Then
                ' If the lookup found, for example, id 40, this call receives IdPrograma 40
                ' together with all seven entries.
                Return Erp_Programa_DAO.Actualiza(oPrg)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrg)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the price-list maintenance program under pos_online with the seven-entry access
    ''' list.
    ''' </summary>
    Public Shared Function listaPrecios_posOnline() As Boolean
        Try
            Dim oPrg As New Erp_Programa_BE
            Dim oPrgDet As Erp_Programa_BE.DetalleBE
            Dim list As New List(Of Erp_Programa_BE.DetalleBE)

            oPrg.Codigo = General.ePrograma.listaPreciosPosOnline
            oPrg.IdModulo = General.eModulo.pos_online
            oPrg.Programa = "MANTENIMIENTO - LISTA DE PRECIOS"
            ' Only listaPreciosPosOnline and pos_online feed the lookup. The title string is not
            ' part of the key.
            oPrg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrg.Codigo, oPrg.IdModulo)

            'CONSULTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Consultar
            list.Add(oPrgDet)

            'CREAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.crear
            list.Add(oPrgDet)

            'EDITAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.editar
            list.Add(oPrgDet)

            'ANULAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Anular
            list.Add(oPrgDet)

            'EXPORTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Exportar
            list.Add(oPrgDet)

            'FECHA SISTEMA
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.fechaSistema
            list.Add(oPrgDet)

            'ELIMINAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Eliminar
            list.Add(oPrgDet)

            ' Detalles holds seven entries when attached, matching the other pos_online
            ' registrations.
            oPrg.Detalles = list
            If oPrg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrg)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrg)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the price-type maintenance program under pos_online with the seven-entry access
    ''' list.
    ''' </summary>
    Public Shared Function tipoPrecios_posOnline() As Boolean
        Try
            Dim oPrg As New Erp_Programa_BE
            Dim oPrgDet As Erp_Programa_BE.DetalleBE
            Dim list As New List(Of Erp_Programa_BE.DetalleBE)

            oPrg.Codigo = General.ePrograma.tipoPreciosPosOnline
            oPrg.IdModulo = General.eModulo.pos_online
            oPrg.Programa = "MANTENIMIENTO - TIPO DE PRECIO"
            ' The lookup key is tipoPreciosPosOnline with pos_online, which determines whether
            ' this call inserts or updates.
            oPrg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrg.Codigo, oPrg.IdModulo)

            'CONSULTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Consultar
            list.Add(oPrgDet)

            'CREAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.crear
            list.Add(oPrgDet)

            'EDITAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.editar
            list.Add(oPrgDet)

            'ANULAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Anular
            list.Add(oPrgDet)

            'EXPORTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Exportar
            list.Add(oPrgDet)

            'FECHA SISTEMA
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.fechaSistema
            list.Add(oPrgDet)

            'ELIMINAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Eliminar
            list.Add(oPrgDet)

            ' Seven entries are attached here before the sign of IdPrograma selects the save call.
            oPrg.Detalles = list
            If oPrg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrg)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrg)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the exchange-rate maintenance program under pos_online with the seven-entry access
    ''' list.
    ''' </summary>
    Public Shared Function tipoCambio_posOnline() As Boolean
        Try
            Dim oPrg As New Erp_Programa_BE
            Dim oPrgDet As Erp_Programa_BE.DetalleBE
            Dim list As New List(Of Erp_Programa_BE.DetalleBE)

            oPrg.Codigo = General.ePrograma.tipoCambioPosOnline
            oPrg.IdModulo = General.eModulo.pos_online
            oPrg.Programa = "MANTENIMIENTO - TIPO DE CAMBIO"
            ' The key is tipoCambioPosOnline with pos_online. An id of 0 from this lookup leads to
            ' Nuevo.
            oPrg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrg.Codigo, oPrg.IdModulo)

            'CONSULTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Consultar
            list.Add(oPrgDet)

            'CREAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.crear
            list.Add(oPrgDet)

            'EDITAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.editar
            list.Add(oPrgDet)

            'ANULAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Anular
            list.Add(oPrgDet)

            'EXPORTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Exportar
            list.Add(oPrgDet)

            'FECHA SISTEMA
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.fechaSistema
            list.Add(oPrgDet)

            'ELIMINAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Eliminar
            list.Add(oPrgDet)

            ' The list holds seven distinct DetalleBE objects in the fixed order used by every
            ' pos_online function here.
            oPrg.Detalles = list
            If oPrg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrg)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrg)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the payment-method maintenance program under pos_online with the seven-entry
    ''' access list.
    ''' </summary>
    Public Shared Function formaPago_posOnline() As Boolean
        Try
            Dim oPrg As New Erp_Programa_BE
            Dim oPrgDet As Erp_Programa_BE.DetalleBE
            Dim list As New List(Of Erp_Programa_BE.DetalleBE)

            ' Unlike the other pos_online functions, the code comes from the p6134_Mnt_FormaPago
            ' member. The lookup key is that code together with pos_online.
            oPrg.Codigo = General.ePrograma.p6134_Mnt_FormaPago
            oPrg.IdModulo = General.eModulo.pos_online
            oPrg.Programa = "MANTENIMIENTO - FORMA PAGO"
            oPrg.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrg.Codigo, oPrg.IdModulo)

            'CONSULTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Consultar
            list.Add(oPrgDet)

            'CREAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.crear
            list.Add(oPrgDet)

            'EDITAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.editar
            list.Add(oPrgDet)

            'ANULAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Anular
            list.Add(oPrgDet)

            'EXPORTAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Exportar
            list.Add(oPrgDet)

            'FECHA SISTEMA
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.fechaSistema
            list.Add(oPrgDet)

            'ELIMINAR
            oPrgDet = New Erp_Programa_BE.DetalleBE
            oPrgDet.IdAcceso = Definiciones.eTipoAcceso.Eliminar
            list.Add(oPrgDet)

            ' Worked example: with seven entries attached and a lookup result of 0, Nuevo receives
            ' the object. With a result of 25, Actualiza receives IdPrograma 25.
            oPrg.Detalles = list
            If oPrg.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrg)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrg)
            End If
        Catch ex As Exception
            ' Failures from the lookup or either save call are rethrown as a plain Exception
            ' carrying only their message.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
