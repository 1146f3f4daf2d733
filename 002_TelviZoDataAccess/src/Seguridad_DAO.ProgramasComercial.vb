' Each shared function here saves one screen of the commercial module as a program record,
' together with the access types that screen allows. The steps are the same in every function. It
' builds an Erp_Programa_BE with a fixed ePrograma code, the COMERCIAL module and a display title,
' then asks Erp_Programa_DAO.Obtener_IdPrograma for the record's id. It attaches a list of
' DetalleBE entries naming access types, then calls Actualiza when that id is positive or Nuevo
' otherwise. The functions keep no state between calls, so this code needs no call order. The
' Boolean result comes straight from Actualiza or Nuevo.
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General

Partial Public Class Seguridad_DAO

    ''' <summary>
    ''' Saves the dispatch-guide registration screen with only the Lectura access type and returns
    ''' the Boolean from Actualiza or Nuevo.
    ''' </summary>
    Public Shared Function guiaRemision_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            ' Codigo and IdModulo must be set before the lookup below, because they are the two
            ' arguments it passes; moving the lookup earlier would query with the entity's default
            ' values.
            oPrograma.Codigo = ePrograma.eReg_Guia_Remision
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "DOCUMENTOS - REGISTRO DE GUÍAS DE REMISIÓN"
            ' The id returned here decides the branch at the If below. For example, 12 sends the
            ' entity to Actualiza, while 0 sends it to Nuevo.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            ' Only IdAcceso is set on each new DetalleBE, so every other field of the detail keeps
            ' the default the type gives it.
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            ' The list is attached after it is filled, so the entity handed to the DAO carries
            ' exactly the entries added above; here there is one.
            oPrograma.Detalles = ListDetalle

            ' Only a strictly positive id counts as an existing record; zero or any negative value
            ' goes to the insert path.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            ' The caller gets a new plain Exception that carries only the original message text,
            ' so upstream handlers cannot catch on the original exception type.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Saves the consignment registration screen with the same lookup-then-save pattern and a
    ''' single Lectura access entry.
    ''' </summary>
    Public Shared Function consignaciones_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eReg_Consignaciones
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "DOCUMENTOS - REGISTRO DE CONSIGNACIONES"
            ' The lookup pairs eReg_Consignaciones with COMERCIAL; with a different module value
            ' it would look for a different record, even with the same code.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

            ' The choice between insert and update is made on every call. Running this again after
            ' Nuevo succeeds takes the Actualiza branch once the lookup returns a positive id.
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
    ''' Saves the consignment settlement screen, keyed by its own ePrograma code, with Lectura as
    ''' its only access type.
    ''' </summary>
    Public Shared Function liquidacionConsignaciones_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eReg_Liquidacion_de_Consignaciones
            oPrograma.IdModulo = eModulo.COMERCIAL
            ' The title, accents included, is stored on the entity as given. It plays no part in
            ' the lookup, which uses only Codigo and IdModulo.
            oPrograma.Programa = "DOCUMENTOS - LIQUIDACIÓN DE CONSIGNACIONES"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ' This single entry makes up all of Detalles for this screen.
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the sales-summary query screen and grants only Lectura.
    ''' </summary>
    Public Shared Function resumenVentas_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eCon_Resumen_Ventas
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "CONSULTAS - RESUMEN DE VENTAS"
            ' The lookup runs before the detail list is built, so its result depends only on the
            ' code and module set just above.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

            ' Both branches return the DAO's Boolean without changing it, so the caller sees
            ' exactly what Actualiza or Nuevo reported.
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
    ''' Saves the sales-analysis query screen with one Lectura access entry.
    ''' </summary>
    Public Shared Function analisisVentas_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eCon_Analisis_de_Ventas
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "CONSULTAS - ANÁLISIS DE VENTAS"
            ' The sales-analysis code and the module form the lookup key; the title is left out of
            ' it.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

            ' A positive id updates the existing record together with its single Lectura detail;
            ' otherwise the record is inserted.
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
    ''' Saves the sales-by-seller query screen and grants only Lectura.
    ''' </summary>
    Public Shared Function VentasVendedor_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eCon_Ventas_por_Vendedor
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "CONSULTAS - VENTAS POR VENDEDOR"
            ' The id from this lookup is stored on the entity, so the Actualiza branch receives
            ' the entity with its id already filled in.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the product-ranking query screen with two access entries, Lectura and then
    ''' ListaPrecios, in the order they are added to the list.
    ''' </summary>
    Public Shared Function rankingProducto_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eCon_Ranking_por_Producto
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "CONSULTAS - RANKING POR PRODUCTO"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            ' The first entry grants read access, as in every screen in this file.
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            ' A new DetalleBE is created here rather than reusing the previous one. Reusing it
            ' would put the same object in the list twice and overwrite the first entry's IdAcceso
            ' with ListaPrecios.
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.ListaPrecios
            ListDetalle.Add(detalle)

            ' Detalles now holds two entries: Lectura followed by ListaPrecios.
            oPrograma.Detalles = ListDetalle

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
    ''' Follows rankingProducto_comercial for the client-ranking screen and grants the same two
    ''' access types.
    ''' </summary>
    Public Shared Function rankingCliente_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eCon_Ranking_por_Cliente
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "CONSULTAS - RANKING POR CLIENTE"
            ' The client-ranking code and the module key this lookup; nothing else on the entity
            ' is read by it.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)


            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            ' This is a second, separate instance, so the list ends with two distinct entries:
            ' Lectura and ListaPrecios.
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.ListaPrecios
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the points-analysis query screen with a single Lectura access entry.
    ''' </summary>
    Public Shared Function analisisPuntos_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eCon_Analisis_de_Puntos
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "CONSULTAS - ANÁLISIS DE PUNTOS"
            ' The lookup for eCon_Analisis_de_Puntos within COMERCIAL decides between update and
            ' insert below.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the expired-points query screen and grants only Lectura.
    ''' </summary>
    Public Shared Function puntosVencidos_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eCon_PuntosVencidos
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "CONSULTAS - PUNTOS VENCIDOS"
            ' If this lookup returns zero or less, the branch below inserts a new record.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the client-points evaluation query screen with one Lectura access entry.
    ''' </summary>
    Public Shared Function evaluacionClientesPuntos_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eCon_EvaPuntos
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "CONSULTAS - EVALUACIÓN CLIENTES PUNTOS"
            ' The eCon_EvaPuntos code and the module key the lookup; the accented title does not
            ' take part in it.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the document-series maintenance screen and grants only Lectura.
    ''' </summary>
    Public Shared Function serieDocumentos_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eMan_Series_Documentos
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "MANTENIMIENTO - SERIE DOCUMENTOS"
            ' The lookup result is written onto the entity before the save, so both DAO calls
            ' receive the same IdPrograma value.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the points-card maintenance screen with a single Lectura access entry.
    ''' </summary>
    Public Shared Function tarjetaPuntos_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eMan_TarjetaPuntos
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "MANTENIMIENTO - TARJETAS PUNTOS"
            ' The id is looked up by eMan_TarjetaPuntos and the module; a positive result updates
            ' the existing record instead of inserting a new one.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the card-type maintenance screen and grants only Lectura.
    ''' </summary>
    Public Shared Function tarjetaTipo_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eMan_TipoTarjetas
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "MANTENIMIENTO - TIPO TARJETAS"
            ' The lookup key here is eMan_TipoTarjetas, which differs from the points-card code
            ' above, so the two screens are looked up separately.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the product maintenance screen with one Lectura access entry.
    ''' </summary>
    Public Shared Function productos_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eMan_Productos
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "MANTENIMIENTO - PRODUCTOS"
            ' The product maintenance code and the module drive this lookup; the id it returns
            ' selects the save branch.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the exchange-rate maintenance screen and grants only Lectura.
    ''' </summary>
    Public Shared Function TipoCambio_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eMan_TipoCambio
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "MANTENIMIENTO - TIPO DE CAMBIO"
            ' The id for eMan_TipoCambio within COMERCIAL is fetched here and decides the save
            ' path below.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the seller maintenance screen with a single Lectura access entry.
    ''' </summary>
    Public Shared Function Vendedores_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eMan_Vendedores
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "MANTENIMIENTO - VENDEDORES"
            ' The eMan_Vendedores code and the module key the lookup, so the title can change
            ' without affecting which record is found.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the payment-method maintenance screen and grants only Lectura.
    ''' </summary>
    Public Shared Function FormaPago_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eMan_FormaPago
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "MANTENIMIENTO - FORMA DE PAGO"
            ' The lookup uses eMan_FormaPago with COMERCIAL; its result is stored as IdPrograma
            ' before the branch.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the cash-register maintenance screen with five access entries, the longest list in
    ''' this file: Lectura, CierreMasivo, ProsFor, ListaPrecios and Importar, added in that order.
    ''' </summary>
    Public Shared Function cajas_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eMan_Cajas
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "MANTENIMIENTO - CAJAS"
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            ' Each access type gets its own new DetalleBE, so the five entries stay separate
            ' objects with separate IdAcceso values.
            detalle.IdAcceso = Definiciones.eTipoAcceso.CierreMasivo
            ListDetalle.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.ProsFor
            ListDetalle.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.ListaPrecios
            ListDetalle.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            ' Importar is the fifth and last entry. Adding another access type means one more
            ' create, set and add block before the save call at the If.
            detalle.IdAcceso = Definiciones.eTipoAcceso.Importar
            ListDetalle.Add(detalle)

            ' Detalles holds five entries here, against one or two for every other screen in this
            ' file.
            oPrograma.Detalles = ListDetalle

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
    ''' Saves a separate program record keyed by eMan_CajasVentas with only Lectura. Its title text
    ''' is the same as in cajas_comercial, but the lookup passes only Codigo and IdModulo, so the
    ''' title plays no part in choosing update or insert.
    ''' </summary>
    Public Shared Function cajasVentas_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eMan_CajasVentas
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "MANTENIMIENTO - CAJAS"
            ' The eMan_CajasVentas code keys this lookup, not eMan_Cajas.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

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
    ''' Saves the customer maintenance screen, the last function in this file, with a single Lectura
    ''' access entry.
    ''' </summary>
    Public Shared Function Clientes_comercial() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim ListDetalle As New List(Of Erp_Programa_BE.DetalleBE)

            oPrograma.Codigo = ePrograma.eMan_Clientes
            oPrograma.IdModulo = eModulo.COMERCIAL
            oPrograma.Programa = "MANTENIMIENTO - CLIENTES"
            ' The eMan_Clientes code and the module key the lookup; a positive id leads to
            ' Actualiza and anything else leads to Nuevo.
            oPrograma.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)

            'AGREGANDO DETALLE
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = Definiciones.eTipoAcceso.Lectura
            ListDetalle.Add(detalle)

            oPrograma.Detalles = ListDetalle

            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            ' As in every function here, the original exception is replaced by a new one that
            ' keeps only its message.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
