' Registers or refreshes the inventory module's programs in the program security catalogue, with
' one shared function per program. Each function fills an Erp_Programa_BE with a fixed program
' code, the INVENTARIOS module and a display title. It then asks
' Erp_Programa_DAO.Obtener_IdPrograma whether that code already exists in the module, and attaches
' one DetalleBE for each access type the program offers. Finally it calls Actualiza when a
' positive id came back and Nuevo otherwise, returning that call's Boolean. The functions share no
' state, so they can run alone or in any order, and each builds its objects from scratch.
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones
Imports Newtonsoft.Json
Imports System.Data.SqlClient

Partial Public Class Seguridad_DAO

#Region " Programas - Inventarios "

    ''' <summary>
    ''' Registers the dispatch-preparation process with four access types: Consulta,
    ''' _Auxiliar_de_Programa, Modificar and Eliminar. Every later function follows this same build,
    ''' lookup and save sequence and differs only in code, title and access list.
    ''' </summary>
    Public Shared Function preparaDespacho_inventarios() As Boolean
        Try
            ' Codigo and IdModulo together form the key passed to Obtener_IdPrograma, so both must
            ' be set before the lookup on the next lines. Programa is only the title carried to
            ' the save call.
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_PREPARAR_DESPACHO
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "PROCESOS - PREPARAR DESPACHO"
            ' The lookup runs before any detail is built, and its result alone decides between
            ' update and insert later on. The same code under another module would be a separate
            ' lookup, because IdModulo is part of the key.
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            ' A fresh DetalleBE is created for every entry. If one instance were reused and only
            ' IdAcceso changed, the list would hold four references to the same object, all
            ' showing the last access type (Eliminar).
            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso._Auxiliar_de_Programa
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Modificar
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Eliminar
            lstDetalle.Add(objDetalleBE)

            ' Detalles is assigned only after the list is complete, and the entries keep the order
            ' in which they were added: Consulta first, then the others as written.
            objBE.Detalles = lstDetalle
            ' Only a strictly positive id counts as existing. For example, a lookup returning 27
            ' sends the record to Actualiza with IdPrograma 27, while 0, or any negative value,
            ' falls through to Nuevo.
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            ' Nuevo receives the object with whatever non-positive IdPrograma the lookup returned,
            ' so that value travels with the record into the insert call.
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            ' Callers get a plain Exception that carries only the original message. The original
            ' exception type, such as SqlException, and its stack are not attached, so callers can
            ' only catch Exception here.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the mass-cancellation process with Consulta as its single access type. Unlike
    ''' preparaDespacho_inventarios, it offers no Modificar or Eliminar entries.
    ''' </summary>
    Public Shared Function anulacionMasiva_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_ANULACION_MASIVA
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "PROCESOS - ANULACIÓN MASIVA"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)
            
            ' The list holds just the Consulta entry, so the saved program exposes only
            ' consultation rights regardless of what an earlier registration carried.
            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the printers process with the same four access types, in the same order, as
    ''' preparaDespacho_inventarios: Consulta, _Auxiliar_de_Programa, Modificar and Eliminar.
    ''' </summary>
    Public Shared Function impresoras_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_IMPRESORAS
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "PROCESOS - IMPRESORAS"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso._Auxiliar_de_Programa
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Modificar
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Eliminar
            lstDetalle.Add(objDetalleBE)

            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the process that generates cancelled documents with Consulta only, the same access
    ''' shape as anulacionMasiva_inventarios.
    ''' </summary>
    Public Shared Function generarAnulados_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_GENERAR_ANULADOS
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "PROCESOS - GENERAR DOCUMENTOS ANULADOS"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the consumption-by-batch query with Consulta, Anular and Imprimir. It is a query
    ''' program, yet it carries Anular and has no Modificar entry.
    ''' </summary>
    Public Shared Function consumoPartidas_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_CONSUMO_PARTIDAS
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "CONSULTAS - CONSUMOS POR PARTIDAS"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Anular
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            lstDetalle.Add(objDetalleBE)

            ' Three entries are attached here, in the order Consulta, Anular, Imprimir.
            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the movement-detail query with four access types: Consulta, Modificar, Anular and
    ''' Imprimir. It has no _Auxiliar_de_Programa entry, unlike the maintenance programs below.
    ''' </summary>
    Public Shared Function detalleMovimientos_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_DETALLE_MOVIMIENTO
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "CONSULTAS - DETALLE MOVIMIENTOS"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Modificar
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Anular
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            lstDetalle.Add(objDetalleBE)

            ' Four entries reach the save call, and Imprimir is last.
            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the exchange-rate maintenance program. It has the same first three access types as
    ''' preparaDespacho_inventarios, but Anular takes the place of Eliminar as the fourth entry.
    ''' </summary>
    Public Shared Function tipoCambio_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_TIPO_CAMBIO
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "MANTENIMIENTO - TIPO DE CAMBIO"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso._Auxiliar_de_Programa
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Modificar
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Anular
            lstDetalle.Add(objDetalleBE)

            ' The list ends with Anular, so this program never receives an Eliminar entry from
            ' this function.
            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the bin card with costs under the stock-operations title prefix, with Consulta as
    ''' its only access type.
    ''' </summary>
    Public Shared Function bindCardCosto_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_BINCARD_COSTO
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "OPERACIONES DE STOCK - BIND CARD CON COSTOS"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            ' A single-entry list, the same as the one built by b_inventarios for this same code.
            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the unit inventory query with Consulta and Imprimir.
    ''' inventarioValorizado_inventarios and kardexAlmacen_inventarios use the same pair.
    ''' </summary>
    Public Shared Function inventarioUnidades_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_INVENTARIO_UNIDADES
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "CONSULTAS - INVENTARIO UNIDADES"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            lstDetalle.Add(objDetalleBE)

            ' Two entries reach the save call: Consulta first, then Imprimir.
            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the valued inventory query with the same Consulta and Imprimir pair as the unit
    ''' inventory query, under its own program code.
    ''' </summary>
    Public Shared Function inventarioValorizado_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_INVENTARIO_VALORIZDO
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "CONSULTAS - INVENTARIO VALORIZADO"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            lstDetalle.Add(objDetalleBE)

            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the kardex-by-warehouse query, again with only Consulta and Imprimir.
    ''' </summary>
    Public Shared Function kardexAlmacen_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_KARDEX_ALMACEN
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "CONSULTAS - KARDEX POR ALMACÉN"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Imprimir
            lstDetalle.Add(objDetalleBE)

            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the accounting-line maintenance program with five access types: Consulta,
    ''' _Auxiliar_de_Programa, Modificar, Evaluar and Anular. It is the only function in this region
    ''' that adds Evaluar.
    ''' </summary>
    Public Shared Function lineaContable_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_LINEA_CONTABLE
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "MANTENIMIENTO - LINEA CONTABLE"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso._Auxiliar_de_Programa
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Modificar
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Evaluar
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Anular
            lstDetalle.Add(objDetalleBE)

            ' With five entries, this is the longest access list attached by any function here.
            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds exactly the same record as bindCardCosto_inventarios: the same program code, module,
    ''' title and single Consulta entry. Whichever of the two runs, it targets the same code and
    ''' module pair in the lookup.
    ''' </summary>
    Public Shared Function b_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_BINCARD_COSTO
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "OPERACIONES DE STOCK - BIND CARD CON COSTOS"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            ' Because the key matches bindCardCosto_inventarios, a run after that function has
            ' saved the record finds a positive id and takes the Actualiza path.
            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the approval tray for requests under the SOLICITUDES title prefix, with Consulta
    ''' as its only access type.
    ''' </summary>
    Public Shared Function aprobacionSolicitudes_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_SOLICITUDES_BANDEJA_APROBACION
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "SOLICITUDES - BANDEJA DE APROBACIÓN DE SOLICITUDES"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            ' Only Consulta is attached, so approval actions are not modelled as separate access
            ' types by this function.
            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'INV_ANALISIS_MOVIMIENTOS_WF
    Public Shared Function analisisMovimientos_inventarios() As Boolean
        ' Registers the movement analysis under the stock-operations prefix with Consulta and
        ' Anular. analisisStock_inventarios uses this same pair.
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_ANALISIS_MOVIMIENTOS_WF
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "OPERACIONES DE STOCK - ANÁLSIS DE MOVIMIENTOS"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Anular
            lstDetalle.Add(objDetalleBE)

            ' Two entries reach the save call: Consulta, then Anular.
            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'INV_ANALISIS_STOCK_WF
    Public Shared Function analisisStock_inventarios() As Boolean
        ' Registers the stock analysis with Consulta and Anular, the same shape as
        ' analisisMovimientos_inventarios but under its own program code.
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_ANALISIS_STOCK_WF
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "OPERACIONES DE STOCK - ANÁLISIS DE STOCK"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Anular
            lstDetalle.Add(objDetalleBE)

            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registers the stock-in-other-branches view under the INV_ANALISIS_STOCK_SUCURSALES code,
    ''' with Consulta as its only access type.
    ''' </summary>
    Public Shared Function stockSucursales_inventarios() As Boolean
        Try
            Dim objBE As New Erp_Programa_BE
            Dim objDetalleBE As Erp_Programa_BE.DetalleBE
            Dim lstDetalle As New List(Of Erp_Programa_BE.DetalleBE)
            objBE.Codigo = ePrograma.INV_ANALISIS_STOCK_SUCURSALES
            objBE.IdModulo = eModulo.INVENTARIOS
            objBE.Programa = "OPERACIONES DE STOCK - STOCK EN OTRAS SUCURSALES"
            objBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objBE.Codigo, objBE.IdModulo)

            objDetalleBE = New Erp_Programa_BE.DetalleBE
            objDetalleBE.IdAcceso = eTipoAcceso.Consulta
            lstDetalle.Add(objDetalleBE)

            ' The single Consulta entry is attached before the same update-or-insert decision used
            ' throughout this region.
            objBE.Detalles = lstDetalle
            If objBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objBE)
            End If
            ' As in every function here, a lookup result of zero or below leads to Nuevo, and its
            ' Boolean is returned unchanged to the caller.
            Return Erp_Programa_DAO.Nuevo(objBE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region
    

End Class
