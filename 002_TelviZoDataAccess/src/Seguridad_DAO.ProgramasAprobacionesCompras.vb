' Registers the purchasing screens of the Compras_Abastecimientos module in the program catalog,
' with one shared function per screen and no state shared between them. Each function fills a
' fresh Erp_Programa_BE with the screen's ePrograma code, the module and a display title. It then
' asks Erp_Programa_DAO.Obtener_IdPrograma for the stored id of that code and module pair, and
' attaches the list of access types the screen offers. A positive id sends the entity to
' Erp_Programa_DAO.Actualiza; anything else sends it to Erp_Programa_DAO.Nuevo. Running a function
' twice therefore updates on the second run once the first has stored an id that
' Obtener_IdPrograma returns.
Imports TelviZo.BusinessEntities
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlServerCe
Imports System.Windows.Forms
Imports TelviZo.BusinessEntities.Common
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones

Partial Public Class Seguridad_DAO

#Region "COMPRAS"
    ''' <summary>
    ''' Upserts the per-user purchase order entry screen with only the Consultar access. It returns
    ''' whatever Boolean Actualiza or Nuevo gives back, so False comes from the DAO and not from
    ''' this code.
    ''' </summary>
    Public Shared Function ordenCompraPorUsuario() As Boolean
        Try
            ' A new entity is built on every call, so nothing carries over from a previous run or
            ' from the other functions in this region.
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.registroOrdenCompraPorUsuario
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "ABASTECIMIENTOS - REGISTRO DE ORDEN DE COMPRA POR USUARIO"
            ' This lookup must come after Codigo and IdModulo are set, because both are its
            ' arguments. If it ran earlier, it would search with default values and could route a
            ' known screen to Nuevo.
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            ' The detalle variable is reused, but New runs before each Add, so every list entry is
            ' a distinct object. Dropping a New would add the same object twice and leave both
            ' entries with the last IdAcceso assigned.
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            ' The list is attached before the branch below, so both Actualiza and Nuevo receive
            ' the same access set.
            objProgramaBE.Detalles = detalles

            ' Only a strictly positive id counts as existing. For example, an id of 7 goes to
            ' Actualiza, while 0 or any negative value goes to Nuevo.
            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception carrying only the original Message.
            ' Callers cannot catch by the original exception type, and no inner exception is
            ' attached.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Upserts the multiple-approval tray for purchase orders. Its ePrograma member is
    ''' aprobacionOrdenCompraMultiple, although the function name is spelled differently, so search
    ''' by the enum when looking for callers of the catalog entry.
    ''' </summary>
    Public Shared Function aprobacionOrdenCompraMultriple() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.aprobacionOrdenCompraMultiple
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            ' The title literal is passed to Actualiza as well as Nuevo on every run, so editing
            ' this text is what changes the name sent for an already registered screen.
            objProgramaBE.Programa = "ABASTECIMIENTOS - BANDEJA APROBACIÓN DE ORDEN DE COMPRA MULTIPLE"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            ' A single Consultar entry is the full access set for this tray; adding an access type
            ' means adding another New, assign and Add block before Detalles is set.
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            ' The Boolean from the chosen DAO call is returned directly, with no further check
            ' here.
            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the budget (PPTO) approval tray for purchase orders, following the same lookup,
    ''' build and upsert sequence with Consultar as the only access.
    ''' </summary>
    Public Shared Function aprobacionOrdenCompraPPTO() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.aprobacionOrdenCompraPPTO
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "ABASTECIMIENTOS - BANDEJA APROBACIÓN DE ORDEN DE COMPRA PPTO"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            ' The branch depends only on the id returned above; Codigo and IdModulo are identical
            ' on both paths.
            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Upserts the agreements approval tray with only Consultar access, under the same module as
    ''' the purchase order trays.
    ''' </summary>
    Public Shared Function aprobacionAcuerdo() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.aprobacionAcuerdo
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            ' This title omits the accent that the other tray titles use on the same word, and it
            ' is sent exactly as written.
            objProgramaBE.Programa = "ABASTECIMIENTOS - BANDEJA APROBACION DE ACUERDOS"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            ' Because the module id is fixed to Compras_Abastecimientos, the lookup finds this
            ' code only within that module.
            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Upserts the approval-groups maintenance screen. It uses the _compras variant of the enum
    ''' member, which keeps it apart from any same-named screen registered under another module.
    ''' </summary>
    Public Shared Function gruposAprobaciones() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.gruposAprobaciones_compras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            ' The title prefix is MANTENIMIENTO rather than ABASTECIMIENTOS, but the module id set
            ' just above is still Compras_Abastecimientos.
            objProgramaBE.Programa = "MANTENIMIENTO - GRUPOS DE APROBACIONES"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the approver-groups maintenance screen with Consultar only, separate from the
    ''' approval-groups entry above through its own ePrograma code.
    ''' </summary>
    Public Shared Function gruposAprobadores() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            ' The _compras suffix selects the purchasing variant of this code, and together with
            ' IdModulo it forms the pair that Obtener_IdPrograma searches for.
            objProgramaBE.Codigo = ePrograma.gruposAprobadores_compras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "MANTENIMIENTO - GRUPOS DE APROBADORES"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Upserts the delivery places maintenance screen and is the first function here with more than
    ''' one access type. Its four entries are added in the order Consultar, Propiedades, Anular and
    ''' Exportar.
    ''' </summary>
    Public Shared Function lugaresEntrega() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.lugaresEntrega_compras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "MANTENIMIENTO - LUGARES DE ENTREGA (PROFORMA)"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            ' Propiedades is the second entry and is added only by this function, firmas_compras
            ' and tipoCambio_compras.
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Propiedades
            detalles.Add(detalle)

            ' Anular is added here as the third entry, after Propiedades.
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Anular
            detalles.Add(detalle)

            ' Exportar is the plain export access, a separate enum member from the ExportarExcel
            ' used by the ranking and ABC queries.
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Exportar
            detalles.Add(detalle)


            ' After this assignment the list holds four distinct DetalleBE objects, one per access
            ' type added above.
            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the account-family maintenance screen for purchasing with the single Consultar
    ''' access.
    ''' </summary>
    Public Shared Function familiaCuentaContable_compras() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.familiaCuentaContable_compras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "MANTENIMIENTO - FAMILIA CUENTA CONTABLE"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the purchasing parameters screen with the single Consultar access, following the
    ''' same sequence as the other maintenance entries.
    ''' </summary>
    Public Shared Function parametros_compras() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.parametros_compras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "MANTENIMIENTO - PARAMETROS COMPRAS"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the signatures maintenance screen. Its four access types match lugaresEntrega
    ''' exactly, in the same order, so a change meant for both must be made in both places.
    ''' </summary>
    Public Shared Function firmas_compras() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.firmasCompras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "MANTENIMIENTO - FIRMAS"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            ' Propiedades follows Consultar as the second entry, as it does in lugaresEntrega.
            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Propiedades
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Anular
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Exportar
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the supplier ranking query with three accesses: Consultar, Imprimir and
    ''' ExportarExcel. The three query screens ranking, productos and ABC share this exact set.
    ''' </summary>
    Public Shared Function rankingProveedor_compras() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.rankingProveedor_compras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "CONSULTAS - RANKING DE PROVEEDORES"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Imprimir
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            ' ExportarExcel is its own enum member, so granting it does not also add the plain
            ' Exportar access.
            detalle.IdAcceso = eTipoAcceso.ExportarExcel
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the product ranking query with the same three-entry access set as the supplier
    ''' ranking.
    ''' </summary>
    Public Shared Function rankingProductos_compras() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.rankingProductos_compras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "CONSULTAS - RANKING DE PRODUCTOS"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Imprimir
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.ExportarExcel
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the exchange-rate maintenance screen. It matches lugaresEntrega's set except that
    ''' Imprimir takes the fourth position where the others have Exportar.
    ''' </summary>
    Public Shared Function tipoCambio_compras() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.tipoCambio_compras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "MANTENIMIENTO - TIPO DE CAMBIO"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Propiedades
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Anular
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            ' Imprimir here replaces Exportar, so the exchange-rate screen is registered without
            ' any export access.
            detalle.IdAcceso = eTipoAcceso.Imprimir
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the detailed ABC query with Consultar, Imprimir and ExportarExcel, the same three
    ''' accesses as the ranking queries.
    ''' </summary>
    Public Shared Function ABCCompras_compras() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.ABCCompras_compras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "CONSULTAS - ABC DETALLADO"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Imprimir
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.ExportarExcel
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the imports screen, which carries the largest access set in this region with six
    ''' entries.
    ''' </summary>
    Public Shared Function importaciones_compras() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.importaciones_compras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "ABASTECIMIENTOS - IMPORTACIONES"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Anular
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            ' Modificar is added only by this function among those shown.
            detalle.IdAcceso = eTipoAcceso.Modificar
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Exportar
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Imprimir
            detalles.Add(detalle)

            detalle = New Erp_Programa_BE.DetalleBE
            ' SalidaImportaciones is specific to this screen and is added last, after Imprimir.
            detalle.IdAcceso = eTipoAcceso.SalidaImportaciones
            detalles.Add(detalle)

            ' The six entries reach the DAO in the order they were added: Consultar, Anular,
            ' Modificar, Exportar, Imprimir and SalidaImportaciones.
            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the tray for withdrawing purchase order approvals, with only Consultar access and
    ''' the ABASTECIMIENTOS title prefix.
    ''' </summary>
    Public Shared Function desAprobacionOC_compras() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.desAprobacionOC_compras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "ABASTECIMIENTOS - BANDEJA DESAPROBACIÓN DE ORDEN DE COMPRA"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the request tracking query with the single Consultar access. Unlike the ranking
    ''' queries, it has no print or Excel entries.
    ''' </summary>
    Public Shared Function seguimientoSC_compras() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.seguimientoSC_compras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "CONSULTAS - SEGUIMIENTO DE SOLICITUDES"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Upserts the purchases-by-product-family query with only Consultar, following the same
    ''' lookup, build and upsert steps as the functions above.
    ''' </summary>
    Public Shared Function ComprasPorFamilia_compras() As Boolean
        Try
            Dim objProgramaBE As New Erp_Programa_BE
            objProgramaBE.Codigo = ePrograma.ComprasPorFamilia_compras
            objProgramaBE.IdModulo = eModulo.Compras_Abastecimientos
            objProgramaBE.Programa = "CONSULTAS - COMPRAS POR FAMILIA DE PRODUCTOS"
            objProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objProgramaBE.Codigo, objProgramaBE.IdModulo)
            Dim detalle As Erp_Programa_BE.DetalleBE
            Dim detalles As New List(Of Erp_Programa_BE.DetalleBE)

            detalle = New Erp_Programa_BE.DetalleBE
            detalle.IdAcceso = eTipoAcceso.Consultar
            detalles.Add(detalle)

            objProgramaBE.Detalles = detalles

            If objProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(objProgramaBE)
            End If

        Catch ex As Exception
            ' Like every function in this region, this one turns a DAO or lookup failure into a
            ' new Exception that keeps only the message text.
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
End Class
