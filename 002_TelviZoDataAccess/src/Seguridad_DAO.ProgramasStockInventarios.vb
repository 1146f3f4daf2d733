Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones
Imports Utilitarios
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities.Mantenimiento
Partial Public Class Seguridad_DAO
#Region "Inventarios"
    ''' <summary>
    ''' Registers the stock-to-date screen in the security catalogue with four access types and
    ''' returns whatever Actualiza or Nuevo returns. Running it again is an upsert: the lookup below
    ''' decides between updating and inserting.
    ''' </summary>
    Public Shared Function stockALaFecha_inventarios() As Boolean
        ' The Try covers the lookup as well as both save calls, so a failure in Obtener_IdPrograma
        ' stops the method before Actualiza or Nuevo can run.
        Try
            ' Each call builds its own Erp_Programa_BE in a local variable. The methods of this
            ' region share no fields, so any of them can be called on its own and in any order.
            Dim _Programa As New Erp_Programa_BE
            ' _Detalle is declared without New and stays Nothing until the first DetalleBE is
            ' created below, so nothing may read it before that assignment.
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            ' The list starts empty and grows by one entry per Add. After the four Adds below its
            ' Count is 4, in the order Consultar, vSoloFaltantes, Imprimir, Exportar.
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.stockALaFecha_inventarios
            ' Codigo and IdModulo together form the key passed to Obtener_IdPrograma. If either
            ' one changes, the earlier entry is no longer found and Nuevo runs instead of
            ' Actualiza.
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' The title follows the "SECTION - SCREEN" pattern that every entry in this region
            ' uses.
            _Programa.Programa = "OPERACIONES DE STOCK - STOCK A LA FECHA"
            ' This lookup must run after Codigo and IdModulo are set, because it reads both from
            ' _Programa.
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            ' A new DetalleBE is created before each Add so that every list entry keeps its own
            ' IdAcceso.
            _Detalle = New Erp_Programa_BE.DetalleBE
            ' Consultar is the first access type added in every method of this region.
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            ' vSoloFaltantes is registered only here and in stock_inventarios. No other screen in
            ' this region offers it.
            _Detalle.IdAcceso = eTipoAcceso.vSoloFaltantes
            ' With this Add the list holds Consultar and vSoloFaltantes. The two remaining trios
            ' bring it to four entries before it is attached to _Programa.
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            ' Imprimir comes third here. stock_inventarios registers it second, right after
            ' Consultar.
            _Detalle.IdAcceso = eTipoAcceso.Imprimir
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            ' Exportar is the last access for this screen. A further access type would be added by
            ' repeating the New, IdAcceso and Add trio after this point and before Detalles is
            ' assigned.
            _Detalle.IdAcceso = eTipoAcceso.Exportar
            _Detalles.Add(_Detalle)
            ' Detalles is attached only after the list holds every access type, so the call below
            ' always receives the complete set for this screen.
            _Programa.Detalles = _Detalles

            ' Only a positive IdPrograma counts as an existing entry. Zero or a negative value
            ' leads to creating a new one.
            If _Programa.IdPrograma > 0 Then
                ' Actualiza receives the IdPrograma found by the lookup together with the full
                ' four-entry list, and its Boolean result is passed back to the caller unchanged.
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                ' This branch runs when the lookup gave 0 or less, as on the first run for this
                ' Codigo and module. Nuevo then receives that non-positive IdPrograma with the
                ' same four access types.
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message text,
            ' whichever type was first thrown.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The cost variant registers Consultar alone, without the print, export or vSoloFaltantes
    ''' access types of the plain stock-to-date screen.
    ''' </summary>
    Public Shared Function stockALaFechaCostos_inventarios() As Boolean
        ' Building the entity, the lookup and the save all sit inside this Try, so an exception at
        ' any step skips every later step of the method.
        Try
            ' A fresh entity per call means nothing from an earlier call to
            ' stockALaFecha_inventarios carries into this registration, even when both run one
            ' after the other.
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.stockalafechaCostos_inventarios
            ' The module matches the plain stock-to-date entry, so only Codigo separates the two
            ' in the lookup.
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' This title is the plain stock-to-date title with " CON COSTOS" appended, and it
            ' keeps the shared OPERACIONES DE STOCK prefix.
            _Programa.Programa = "OPERACIONES DE STOCK - STOCK A LA FECHA CON COSTOS"
            ' The lookup uses this screen's own Codigo, so this entry never updates the
            ' stock-to-date entry without costs.
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            ' This is the only DetalleBE created in this method, so the list handed on has Count
            ' 1.
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles

            ' If the lookup yields, say, 12, then 12 > 0 holds and the existing entry is updated.
            ' A result of 0 falls through to Nuevo.
            If _Programa.IdPrograma > 0 Then
                ' The set sent to Actualiza holds Consultar alone, whatever this method may have
                ' sent on earlier runs.
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            ' The rethrow keeps only ex.Message. The stack trace and any inner exception of the
            ' original are not passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This method registers the same four access types as stockALaFecha_inventarios, added in a
    ''' different order.
    ''' </summary>
    Public Shared Function stock_inventarios() As Boolean
        ' The Try/Catch shape matches the other methods of this region, so callers handle failures
        ' from this screen exactly as they handle the others.
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.stock_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' The section prefix is the one the stock-to-date screens use, but the lookup still
            ' keys on this method's own Codigo.
            _Programa.Programa = "OPERACIONES DE STOCK - STOCK DE INVENTARIOS"
            ' The lookup reads the Codigo and IdModulo assigned just above, so these assignments
            ' have to stay before this line.
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            ' After this Add the list holds Consultar. Imprimir and Exportar follow before
            ' vSoloFaltantes.
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Imprimir
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Exportar
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            ' vSoloFaltantes is added last here, whereas stockALaFecha_inventarios adds it second.
            ' Both lists end with four entries.
            _Detalle.IdAcceso = eTipoAcceso.vSoloFaltantes
            _Detalles.Add(_Detalle)
            ' The list now holds Consultar, Imprimir, Exportar and vSoloFaltantes, in that order.
            _Programa.Detalles = _Detalles

            ' Update-or-create works as in stockALaFecha_inventarios: a positive IdPrograma means
            ' the entry is already registered.
            If _Programa.IdPrograma > 0 Then
                ' An existing entry for this screen is updated with these four access types.
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Like stockALaFechaCostos_inventarios, the cost view of this screen gets Consultar only.
    ''' </summary>
    Public Shared Function stockCostos_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.stockcostos_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' This title is this screen's title with " CON COSTOS" appended, the same naming step
            ' used by the two other cost variants.
            _Programa.Programa = "OPERACIONES DE STOCK - STOCK DE INVENTARIOS CON COSTOS"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            ' One DetalleBE is created here, so Detalles has a single Consultar entry.
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles

            ' A positive IdPrograma means this cost entry was found under its own Codigo, so the
            ' entry without costs is never touched here.
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            ' As elsewhere in this region, only the message text survives the rethrow.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This is a read-only entry with a single Consultar access.
    ''' </summary>
    Public Shared Function fichaTecnicaTelas_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.fichaTecnicaTelas_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' The CONSULTAS prefix is shared only with busquedaAvanzada_inventarios among the
            ' methods of this region.
            _Programa.Programa = "CONSULTAS - FICHA TECNICA"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            ' Detalles holds one entry, so a run of this method sends Consultar as the only access
            ' for this screen.
            _Programa.Detalles = _Detalles

            ' The same test applies: 0 or a negative IdPrograma creates the entry, and any
            ' positive value updates it.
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
    ''' The maintenance catalogue for characteristics registers only Consultar, unlike the other
    ''' maintenance screens here, which also get NroCopiasFicha.
    ''' </summary>
    Public Shared Function caracteristicas_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.caracteristicas_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' The title uses the MANTENIMIENTO prefix, like firmas, trabajadores, skuClientes and
            ' maquinarias.
            _Programa.Programa = "MANTENIMIENTO - CARACTERISTICAS"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            ' With a single Add before this line, Detalles has Count 1.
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
    ''' Firmas gets Editar and Anular together with NroCopiasFicha, but no Imprimir.
    ''' </summary>
    Public Shared Function firmas_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.firmas_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' The lookup below uses the firmas Codigo, so this entry is upserted separately from
            ' every other maintenance screen.
            _Programa.Programa = "MANTENIMIENTO - FIRMAS"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            ' NroCopiasFicha comes right after Consultar in every method of this region that
            ' registers it.
            _Detalle.IdAcceso = eTipoAcceso.NroCopiasFicha
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            ' Anular is third here. trabajadores, transformaciones and maquinarias also place it
            ' third.
            _Detalle.IdAcceso = eTipoAcceso.Anular
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            ' Editar is added last here, while skuClientes_inventarios adds it third. The list
            ' ends as Consultar, NroCopiasFicha, Anular, Editar.
            _Detalle.IdAcceso = eTipoAcceso.Editar
            _Detalles.Add(_Detalle)
            _Programa.Detalles = _Detalles

            ' When the entry already exists, Actualiza receives these four access types.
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
    ''' The search screen registers Consultar only.
    ''' </summary>
    Public Shared Function busquedaAvanzada_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.busquedaAvanzada_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' This title shares the CONSULTAS prefix with fichaTecnicaTelas_inventarios.
            _Programa.Programa = "CONSULTAS - BUSQUEDA AVANZADA"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            ' One Consultar entry is the whole set for this screen.
            _Programa.Detalles = _Detalles

            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            ' The rethrow drops the original exception type and stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This adds Codigo_alterno to the usual record accesses. transformaciones_inventarios adds
    ''' Codigo_alterno1 on top of that.
    ''' </summary>
    Public Shared Function trabajadores_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.trabajadores_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' The MANTENIMIENTO prefix matches the other maintenance entries. The access list
            ' below is what sets this screen apart.
            _Programa.Programa = "MANTENIMIENTO - TRABAJADORES"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            ' Up to Imprimir, this order matches maquinarias_inventarios entry for entry.
            _Detalle.IdAcceso = eTipoAcceso.NroCopiasFicha
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Anular
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Imprimir
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            ' Codigo_alterno is the fifth and last entry here, and transformaciones_inventarios
            ' repeats it in the same position.
            _Detalle.IdAcceso = eTipoAcceso.Codigo_alterno
            _Detalles.Add(_Detalle)
            ' Five entries are attached: Consultar, NroCopiasFicha, Anular, Imprimir,
            ' Codigo_alterno.
            _Programa.Detalles = _Detalles

            If _Programa.IdPrograma > 0 Then
                ' Update and create both receive the same five-entry list. Only the IdPrograma
                ' they get differs.
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Six access types make this the largest set in the region, and Codigo_alterno1 appears only
    ''' here.
    ''' </summary>
    Public Shared Function transformaciones_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.transformaciones_inventarios
            ' The module is the same as elsewhere, but this is the only title in the region under
            ' the MOVIMIENTOS DE ALMACÉN section.
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' The title keeps its accented character as written, and that exact text is what gets
            ' stored as Programa.
            _Programa.Programa = "MOVIMIENTOS DE ALMACÉN - TRANSFORMACIONES"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            ' The first five Adds here match trabajadores_inventarios in the same order, so that
            ' method's set is a prefix of this one.
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.NroCopiasFicha
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Anular
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Imprimir
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Codigo_alterno
            ' With Codigo_alterno the list reaches five. The next trio makes it six.
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Codigo_alterno1
            _Detalles.Add(_Detalle)
            ' Detalles is assigned with six entries, ending in Codigo_alterno and Codigo_alterno1.
            _Programa.Detalles = _Detalles

            If _Programa.IdPrograma > 0 Then
                ' An existing transformations entry is updated with all six access types at once.
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Editar is granted here but Anular is not, the reverse of maquinarias_inventarios.
    ''' </summary>
    Public Shared Function skuClientes_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.skuClientes_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' The title keeps the MANTENIMIENTO prefix. The set of access types is what
            ' distinguishes this screen from maquinarias.
            _Programa.Programa = "MANTENIMIENTO - SKU CLIENTES"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            ' NroCopiasFicha follows Consultar, as in the other maintenance methods that register
            ' it.
            _Detalle.IdAcceso = eTipoAcceso.NroCopiasFicha
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            ' Editar comes third here, before Imprimir, so the list reads Consultar,
            ' NroCopiasFicha, Editar, Imprimir.
            _Detalle.IdAcceso = eTipoAcceso.Editar
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Imprimir
            _Detalles.Add(_Detalle)
            ' Four entries are attached, one of them Editar and none of them Anular.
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
    ''' This is the same set as trabajadores_inventarios, minus Codigo_alterno.
    ''' </summary>
    Public Shared Function maquinarias_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.maquinarias_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' The lookup below pairs this title's Codigo with the inventory module, as every
            ' method in the region does.
            _Programa.Programa = "MANTENIMIENTO - MAQUINARIAS"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.NroCopiasFicha
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Anular
            ' Anular is third, as in trabajadores_inventarios and transformaciones_inventarios.
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Imprimir
            _Detalles.Add(_Detalle)
            ' The list holds Consultar, NroCopiasFicha, Anular and Imprimir, with Count 4.
            _Programa.Detalles = _Detalles

            If _Programa.IdPrograma > 0 Then
                ' A found entry is updated with these four access types.
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers Consultar only.
    ''' </summary>
    Public Shared Function bindCard_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.bindCard_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' This title uses the OPERACIONES DE STOCK prefix, like the stock and kardex screens.
            _Programa.Programa = "OPERACIONES DE STOCK - BIND CARD"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            ' A single Consultar entry makes up the whole access list for this screen.
            _Programa.Detalles = _Detalles

            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            ' Only the message text of the original exception reaches the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The kardex without costs offers Exportar and Imprimir. The cost variant below offers
    ''' Consultar only.
    ''' </summary>
    Public Shared Function kardexProducto_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.kardexProducto_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' The kardex entries sit under the same OPERACIONES DE STOCK prefix as the stock
            ' screens.
            _Programa.Programa = "OPERACIONES DE STOCK - KARDEX POR PRODUCTO"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            ' Exportar is added before Imprimir here, the reverse of the order in the two stock
            ' methods that register both.
            _Detalle.IdAcceso = eTipoAcceso.Exportar
            _Detalles.Add(_Detalle)
            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Imprimir
            _Detalles.Add(_Detalle)
            ' Three entries are attached: Consultar, Exportar, Imprimir.
            _Programa.Detalles = _Detalles

            If _Programa.IdPrograma > 0 Then
                ' When the kardex entry exists, Actualiza receives the three-entry list.
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The cost variant has its own Codigo, so it is looked up and upserted independently of
    ''' kardexProducto_inventarios.
    ''' </summary>
    Public Shared Function kardexProductoCostos_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.kardexProductoCostos_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' This title is the kardex title with " CON COSTOS" appended, following the
            ' cost-variant pattern above.
            _Programa.Programa = "OPERACIONES DE STOCK - KARDEX POR PRODUCTO CON COSTOS"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            ' Detalles holds only Consultar, so the cost kardex is sent without Exportar or
            ' Imprimir.
            _Programa.Detalles = _Detalles

            If _Programa.IdPrograma > 0 Then
                ' A positive IdPrograma found under this variant's Codigo updates only this entry.
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The inventory count screen registers Consultar only.
    ''' </summary>
    Public Shared Function tomaInventario_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.tomaInventario_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' The title ends with a trailing space, and that space is part of the text stored as
            ' Programa.
            _Programa.Programa = "OPERACIONES DE STOCK - TOMA DE INVETARIOS "
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            ' One entry, Consultar, is the complete list sent for this screen.
            _Programa.Detalles = _Detalles

            If _Programa.IdPrograma > 0 Then
                ' Updating and creating both send the same one-entry list. Only IdPrograma tells
                ' them apart.
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The opening-stock screen registers Consultar only. The name used here must match the
    ''' ePrograma member exactly as spelled.
    ''' </summary>
    Public Shared Function aperturaInvetarioInicial_inventarios() As Boolean
        Try
            Dim _Programa As New Erp_Programa_BE
            Dim _Detalle As Erp_Programa_BE.DetalleBE
            Dim _Detalles As New List(Of Erp_Programa_BE.DetalleBE)

            '-------------------------------------------------------------------------
            _Programa.Codigo = ePrograma.aperturaInvetarioInicial_inventarios
            _Programa.IdModulo = eModulo.MODULO_DE_INVENTARIOS
            ' The title follows the OPERACIONES DE STOCK prefix used by the other stock
            ' operations.
            _Programa.Programa = "OPERACIONES DE STOCK - APERTURA DE INVENTARIO INICIAL"
            _Programa.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(_Programa.Codigo, _Programa.IdModulo)

            _Detalle = New Erp_Programa_BE.DetalleBE
            _Detalle.IdAcceso = eTipoAcceso.Consultar
            _Detalles.Add(_Detalle)
            ' With one Add above, Detalles has Count 1.
            _Programa.Detalles = _Detalles

            ' As in each method of this region, a lookup result of 0 or less leads to Nuevo and
            ' any positive result leads to Actualiza.
            If _Programa.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(_Programa)
            Else
                Return Erp_Programa_DAO.Nuevo(_Programa)
            End If
        Catch ex As Exception
            ' The last method of the region rethrows in the same way, so the caller sees a plain
            ' Exception with only the message.
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
End Class
