' Registers the inventory module's screens in the security program catalog. Each shared function
' describes one program by an ePrograma code, the INVENTARIOS module and a display label, attaches
' the eTipoAcceso kinds that screen offers, and saves it through Erp_Programa_DAO. Every function
' takes the same path: Obtener_IdPrograma looks up an id for the code and module pair, and the id
' is stored on the entity. A positive id is then sent to Actualiza, and zero or less to Nuevo. The
' functions share no state, so callers may run them in any order, and each returns the Boolean of
' whichever DAO call it made.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones


Partial Public Class Seguridad_DAO

#Region "PROGRAMAS DE INVENTARIOS"

    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function impresionMasiva_inventarios() As Boolean
        ' A failure in the lookup, the entity setup or the save lands in the Catch below, so the
        ' caller gets either the DAO's Boolean or an exception, never a half-finished result.
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' Code and IdModulo together are the key handed to Obtener_IdPrograma, so both must be
            ' set before the lookup; changing either makes the lookup search for a different
            ' program.
            ProgramaBE.Codigo = ePrograma.IMPRESION_MASIVA_DE_DOCUMENTOS
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "PROCESOS - IMPRESIÓN MASIVA DE DOCUMENTOS"
            ' The looked-up value alone decides the save branch further down. For example, a
            ' returned 0 leads to Nuevo, while a returned 12 leads to Actualiza with IdPrograma =
            ' 12 on the entity.
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            ' Mass printing offers a single access kind, so the detail list handed to the DAO
            ' holds exactly one entry.
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' The test is strictly greater than zero, so a zero or negative id counts as not found
            ' and takes the Nuevo branch.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            ' Rethrows as a plain Exception carrying only the message; the original exception
            ' type, any inner exception and the stack trace do not reach the caller, so callers
            ' cannot catch data-access exception types from here.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function impresionEtiquetas_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' Shares the module with the mass-printing program, so the two are told apart only by
            ' their ePrograma codes; giving both the same code would make both functions look up
            ' and write the same program.
            ProgramaBE.Codigo = ePrograma.IMPRESION_DE_ETIQUETAS
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "PROCESOS - IMPRESIÓN DE ETIQUETAS"
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            ' Only Visualiza is listed; a screen that needs more access kinds must add further
            ' DetalleBE entries before Detalles is assigned.
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            ' Detalles is set only after every entry has been added, so the entity never holds a
            ' partly built list when it reaches the DAO.
            ProgramaBE.Detalles = PrograDs

            If ProgramaBE.IdPrograma > 0 Then
                ' Actualiza receives the same code, module, label and detail list that Nuevo
                ' would, plus the id found by the lookup.
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            ' Same message-only rethrow as the other programs, so a caller can only tell which
            ' program failed from where it made the call.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function recalcularStock_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' Only the code and label differ from the two printing programs; the single Visualiza
            ' detail and the save logic follow the same template.
            ProgramaBE.Codigo = ePrograma.RECALCULAR_DE_STOCK_DE_ALMACENES
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "PROCESOS - RECALCULAR DE STOCK DE ALMACENES"
            ' The lookup runs before any details are built, so if the data store cannot be reached
            ' the function stops here and no save is attempted.
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' Either branch saves a program whose only listed access is viewing.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function proveedores_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' Supplier maintenance lists six access kinds, against one for the process programs
            ' above.
            ProgramaBE.Codigo = ePrograma.PROVEEDORES
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "MANTENIMIENTO - REGISTRO DE PROVEEDORES"
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            ' A new DetalleBE is created for every access kind instead of changing IdAcceso on the
            ' previous one, so each list entry keeps its own access kind.
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Activar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Nuevo
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Editar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Eliminar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            ' Definir_Requerimientos is the sixth and last entry. The supplier set in order is
            ' Visualiza, Activar, Nuevo, Editar, Eliminar, Definir_Requerimientos.
            PrograD.IdAcceso = eTipoAcceso.Definir_Requerimientos
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' All six details travel with the entity whichever branch runs.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function almacenes_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' Warehouse maintenance program, built on the same lookup-then-save template.
            ProgramaBE.Codigo = ePrograma.ALMACEN
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "MANTENIMIENTO - REGISTRO DE ALMACENES"
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Activar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Nuevo
            PrograDs.Add(PrograD)

            ' Eliminar comes straight after Nuevo because this program has no Editar entry, giving
            ' five access kinds against six for suppliers.
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Eliminar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Definir_Requerimientos
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' Both branches receive the five-entry list; the branch depends only on the looked-up
            ' id.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function movimientoAlmacenes_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' The stock-movement program's access list matches the supplier program entry for
            ' entry and in the same order.
            ProgramaBE.Codigo = ePrograma.MOVIMIENTOS_DE_ALMACEN
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "MANTENIMIENTO - MOVIMIENTOS DE ALMACÉN"
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Activar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Nuevo
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Editar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Eliminar
            PrograDs.Add(PrograD)

            ' Definir_Requerimientos closes the list at six entries, as it does for suppliers.
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Definir_Requerimientos
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' The Boolean returned here is passed straight to the caller; nothing in this function
            ' inspects it.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function minimosMaximos_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' The minimums and maximums program uses the same module key as every other program in
            ' this file; only the code sets it apart.
            ProgramaBE.Codigo = ePrograma.MINIMOS_Y_MAXIMOS_STOCK
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "MANTENIMIENTO - MÍNIMOS Y MÁXIMOS DE STOCK"
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Activar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Nuevo
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Editar
            PrograDs.Add(PrograD)

            ' Eliminar closes this list at five entries. Unlike warehouses and brands, this
            ' program includes Editar but not Definir_Requerimientos.
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Eliminar
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' Same branch rule: a looked-up id above zero means Actualiza, otherwise Nuevo.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function productos_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' The product program carries the largest access list in this file.
            ProgramaBE.Codigo = ePrograma.PRODUCTOS
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "MANTENIMIENTO - REGISTRO DE PRODUCTOS / MATERIALES / RECURSOS / PRODUCTOS"
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Activar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Nuevo
            PrograDs.Add(PrograD)

            ' Copiar appears only here and in the product family program.
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Copiar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Eliminar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Definir_Requerimientos
            PrograDs.Add(PrograD)

            ' Editar is added after Definir_Requerimientos here, not right after Nuevo as in the
            ' supplier program. A List keeps insertion order, so the detail order handed to the
            ' DAO differs between programs.
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Editar
            PrograDs.Add(PrograD)

            ' Definir_Costos is used by this program alone and brings the count to eight:
            ' Visualiza, Activar, Nuevo, Copiar, Eliminar, Definir_Requerimientos, Editar,
            ' Definir_Costos.
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Definir_Costos
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' Whichever branch runs, the DAO receives all eight details together in one entity.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function marcas_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' The brand program's five access kinds are the same as the warehouse program's, in
            ' the same order.
            ProgramaBE.Codigo = ePrograma.MARCAS
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "MANTENIMIENTO - REGISTRO DE MARCAS"
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Activar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Nuevo
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            ' There is no Editar entry, so Eliminar directly follows Nuevo, as for warehouses.
            PrograD.IdAcceso = eTipoAcceso.Eliminar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Definir_Requerimientos
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' The save choice again rests entirely on the earlier lookup.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function familiaProductos_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' The product family program has the product program's entries minus Definir_Costos,
            ' with Editar last, for seven in all.
            ProgramaBE.Codigo = ePrograma.FAMILIA_DE_PRODUCTOS
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "MANTENIMIENTO - FAMILIA DE PRODUCTOS"
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Activar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Nuevo
            PrograDs.Add(PrograD)

            ' Copiar sits in the same position as in the product program, after Nuevo and before
            ' Eliminar.
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Copiar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Eliminar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Definir_Requerimientos
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Editar
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' The seven details go to whichever DAO call the id selects.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function transportistas_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' The carrier program uses the TRANSPORTISTAS code within the inventory module.
            ProgramaBE.Codigo = ePrograma.TRANSPORTISTAS
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "MANTENIMIENTO - REGISTRO DE TRANSPORTISTAS"
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Activar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Nuevo
            PrograDs.Add(PrograD)

            ' Editar is the fourth and last entry. No Eliminar or Definir_Requerimientos detail is
            ' written for carriers.
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Editar
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' The carrier entity reaches the DAO with four details on either branch.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function unidadMedida_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' The units-of-measure program also has four access kinds, but a different four from
            ' carriers.
            ProgramaBE.Codigo = ePrograma.UNIDADES_DE_MEDIDA
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "MANTENIMIENTO - REGISTRO DE UNIDADES DE MEDIDA"
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Activar
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Nuevo
            PrograDs.Add(PrograD)

            ' This list ends with Eliminar and has no Editar, the reverse of the carrier program,
            ' which has Editar but no Eliminar.
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Eliminar
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' A positive id updates the existing unit-of-measure program, and any other value
            ' creates it.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function familiaCuentaContable_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' The accounting-family program is keyed by FAMILIA_CUENTA_CONTABLE_INVENTARIO in the
            ' inventory module, and its label is stored exactly as written.
            ProgramaBE.Codigo = ePrograma.FAMILIA_CUENTA_CONTABLE_INVENTARIO
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "MANTENIMIENTO -  FAMILIA CUENTA CONTABLE"
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            ' There is no Activar entry; among the multi-entry programs in this file, this is the
            ' only one without it.
            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Nuevo
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            ' Definir_Requerimientos comes before Eliminar here, while every other program listing
            ' both puts Eliminar first.
            PrograD.IdAcceso = eTipoAcceso.Definir_Requerimientos
            PrograDs.Add(PrograD)

            PrograD = New Erp_Programa_BE.DetalleBE
            PrograD.IdAcceso = eTipoAcceso.Eliminar
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' The four details are saved in the order added: Visualiza, Nuevo,
            ' Definir_Requerimientos, Eliminar.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function parametros_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' The inventory parameters screen is saved with Visualiza only, like the process
            ' programs at the top of this region.
            ProgramaBE.Codigo = ePrograma.PARAMETROS
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "MANTENIMIENTO - PARAMETROS DE INVENTARIOS"
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            ' With a single entry, any further access kind for parameters would have to be added
            ' here before Detalles is assigned.
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' The same lookup-driven choice between update and create applies to the parameters
            ' program.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region
#Region "PROGRAMAS DE REQUERIMIENTOS"

    ''' <summary>
    ''' Registra o actualiza el programa
    ''' </summary>
    Public Shared Function liquidacionSeparaciones_inventarios() As Boolean
        Try
            Dim ProgramaBE As New Erp_Programa_BE
            Dim PrograD As Erp_Programa_BE.DetalleBE
            Dim PrograDs As New List(Of Erp_Programa_BE.DetalleBE)
            ' This program sits in the requirements region but is still saved under
            ' eModulo.INVENTARIOS, so its lookup and save use the same module as every other
            ' program here.
            ProgramaBE.Codigo = ePrograma.LIQUIDACION_SEPARACIONES
            ProgramaBE.IdModulo = eModulo.INVENTARIOS
            ProgramaBE.Programa = "REQUERIMIENTOS - LIQUIDACIÓN DE SEPARACIONES"
            ProgramaBE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(ProgramaBE.Codigo, ProgramaBE.IdModulo)
            'DETALLE
            PrograD = New Erp_Programa_BE.DetalleBE
            ' Separation settlement gets a single Visualiza detail.
            PrograD.IdAcceso = eTipoAcceso.Visualiza
            PrograDs.Add(PrograD)

            ProgramaBE.Detalles = PrograDs

            ' Like every function in this file, the result is the DAO's Boolean, with Actualiza
            ' for a positive id and Nuevo otherwise.
            If ProgramaBE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(ProgramaBE)
            Else
                Return Erp_Programa_DAO.Nuevo(ProgramaBE)
            End If
        Catch ex As Exception
            ' Errors surface as a plain Exception with the original message only, matching the
            ' rest of this file.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region
End Class
