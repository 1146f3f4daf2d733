' Registers or refreshes entries in the ERP program catalog, one Shared function per screen across
' the Finanzas, Academia and Administrador modules. Each function fills an Erp_Programa_BE with a
' fixed ePrograma code, its module and a display title. It then asks
' Erp_Programa_DAO.Obtener_IdPrograma for the id of that code and module pair and attaches a list
' of DetalleBE rows naming the access types the screen offers. A positive id sends the entity to
' Erp_Programa_DAO.Actualiza and anything else to Erp_Programa_DAO.Nuevo, and that call's Boolean
' is returned unchanged. The functions read and write no shared fields, so they can be called
' independently and in any order.
Option Strict On
Option Explicit On

Imports System
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones
Imports TelviZo.BusinessEntities.Caja_BE
Imports TelviZo.BusinessEntities.Pedido_BE
Imports TelviZo.BusinessEntities.Venta_BE
Imports TelviZo.BusinessEntities.Producto_BE
Imports SPM.BusinessEntities.Pto_Vta_Horarios_BE
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Security.Cryptography

Partial Public Class Seguridad_DAO

#Region "_FINANZAS_"

    ''' <summary>
    ''' Builds the honorarios registration screen entry in the Finanzas module with eleven access
    ''' types, the largest detail list among the functions here, then saves it through the
    ''' lookup-then-branch step at the end.
    ''' </summary>
    Public Shared Function Tran_Provision_Honorario_Finanzas() As Boolean
        ' The Try covers both the id lookup and the save, so a failure in either one reaches the
        ' same Catch and is rethrown in the same way.
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim obj As Erp_Programa_BE.DetalleBE
            Dim lista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                ' The code and module set here are the key that Obtener_IdPrograma reads a few
                ' lines below, so both must be assigned before that call; changing either one
                ' makes the lookup search for a different program.
                .Codigo = TelviZo.BusinessEntities.General.ePrograma.FIN_990 '2058
                .IdModulo = TelviZo.BusinessEntities.General.eModulo.Finanzas
                .Programa = "REGISTRO DE HONORARIOS"
                ' Inside the With block, oPrograma.Codigo and .Codigo refer to the same object, so
                ' this reads the values just assigned. The returned id decides the branch after
                ' the block: a result of 0 leads to Nuevo, while a result of 37 leads to Actualiza
                ' with IdPrograma already set to 37.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)
                ' A fresh DetalleBE is created before each Add. Reusing obj without New would put
                ' one object in the list several times, and every entry would then carry the last
                ' IdAcceso assigned.
                obj = New Erp_Programa_BE.DetalleBE
                ' Only IdAcceso is filled on each detail; any other DetalleBE members keep their
                ' default values when the list is handed to the DAO.
                obj.IdAcceso = eTipoAcceso.Consultar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Nuevo
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Modificar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Anular
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Imprimir
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Exportar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.SubirExcel
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Procesar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Aprobar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Comprobante
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Gestionar
                lista.Add(obj)
                ' Detalles receives the list only after every entry has been added. Here it holds
                ' eleven rows in the order they were added, from Consultar through Gestionar.
                .Detalles = lista
            End With
            ' The test is strictly greater than zero, so a lookup result of 0 or of any negative
            ' value is treated as not yet registered and goes to Nuevo.
            If oPrograma.IdPrograma > 0 Then
                ' Actualiza receives the whole entity, including the id from the lookup and the
                ' full Detalles list, and its Boolean result is passed straight back to the
                ' caller.
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                ' Nuevo receives the same entity with whatever non-positive id the lookup
                ' produced, together with the complete detail list built above.
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            ' A plain Exception is built from the message alone, so callers see neither the
            ' original exception type nor its stack trace. A Catch for a specific type such as
            ' SqlException placed around these methods will not match.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same construction as the honorarios entry, but for the payment-order screen with
    ''' ten access types. Comprobante is the only type from the honorarios list that is not added
    ''' here.
    ''' </summary>
    Public Shared Function Tran_Provision_Orden_Pago_Finanzas() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim obj As Erp_Programa_BE.DetalleBE
            Dim lista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = TelviZo.BusinessEntities.General.ePrograma.FIN_991 '2059
                .IdModulo = TelviZo.BusinessEntities.General.eModulo.Finanzas
                .Programa = "REGISTRO DE ORDENES DE PAGO"
                ' The lookup key is FIN_991 in the Finanzas module; it shares that module with the
                ' honorarios entry but uses a different code, so the two screens are found
                ' separately.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Consultar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Nuevo
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Modificar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Anular
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Imprimir
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Exportar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.SubirExcel
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Procesar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Aprobar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Gestionar
                lista.Add(obj)
                ' Ten detail rows are attached here. Each one is a distinct object with only its
                ' IdAcceso set.
                .Detalles = lista
            End With
            ' Same branch rule as every function here: an id of 0 from the lookup creates the
            ' entry, and any positive id updates it.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "_CON_ACADEMIA_"

    ''' <summary>
    ''' Read-only analysis screen in the Academia module. Its detail list carries only Consultar and
    ''' Imprimir, so no editing access type is sent with it.
    ''' </summary>
    Public Shared Function Con_Analisis_Membresia_Asistencia_Academia() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim obj As Erp_Programa_BE.DetalleBE
            Dim lista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = TelviZo.BusinessEntities.General.ePrograma.CON_992 '2060
                .IdModulo = TelviZo.BusinessEntities.General.eModulo.Academia
                .Programa = "ANALISIS DE ASISTENCIAS"
                ' The lookup uses code CON_992 together with the Academia module, and that pair
                ' decides whether this call inserts or updates.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Consultar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Imprimir
                lista.Add(obj)
                .Detalles = lista
            End With
            ' With only two details, a positive id here sends Actualiza a list of exactly two
            ' rows, Consultar then Imprimir.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "_ACADEMIA_"

    ''' <summary>
    ''' Registers the payment-method analysis screen with the same two access types as the
    ''' attendance analysis; only the code and title differ.
    ''' </summary>
    Public Shared Function Con_Analisis_Membresia_Forma_Pago_Academia() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim obj As Erp_Programa_BE.DetalleBE
            Dim lista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = TelviZo.BusinessEntities.General.ePrograma.CON_993 '2061
                .IdModulo = TelviZo.BusinessEntities.General.eModulo.Academia
                .Programa = "ANALISIS DE FORMAS DE PAGO"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Consultar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Imprimir
                lista.Add(obj)
                .Detalles = lista
            End With
            ' Example: a lookup result of -1 fails the greater-than-zero test, so the entity goes
            ' to Nuevo with the two-row detail list.
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "_ACADEMIA_"

    ''' <summary>
    ''' Holiday maintenance screen in Academia with six access types, including Eliminar, Imprimir
    ''' and Exportar alongside the basic query and edit rights.
    ''' </summary>
    Public Shared Function Man_Feriado_Academia() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim obj As Erp_Programa_BE.DetalleBE
            Dim lista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = TelviZo.BusinessEntities.General.ePrograma.ACD_994 '2062
                .IdModulo = TelviZo.BusinessEntities.General.eModulo.Academia
                .Programa = "MANTENIMIENTO DE FERIADOS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Consultar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Nuevo
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Modificar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                ' Eliminar is used here, whereas the finance screens above register Anular. The
                ' two are separate eTipoAcceso values and each is added only where it is listed.
                obj.IdAcceso = eTipoAcceso.Eliminar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Imprimir
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Exportar
                lista.Add(obj)
                .Detalles = lista
            End With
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
    ''' Admission-form maintenance uses the same six access types as the holiday screen. Imprimir is
    ''' added before Eliminar, and the Detalles order follows that Add order.
    ''' </summary>
    Public Shared Function Man_Admision_Academia() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim obj As Erp_Programa_BE.DetalleBE
            Dim lista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = TelviZo.BusinessEntities.General.ePrograma.ACD_995 '2063
                .IdModulo = TelviZo.BusinessEntities.General.eModulo.Academia
                .Programa = "MANTENIMIENTO DE FICHAS DE ADMISION"
                ' The key is ACD_995 in Academia. As in each function here, the lookup runs before
                ' any detail is built, so the detail list plays no part in choosing between Nuevo
                ' and Actualiza.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Consultar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Nuevo
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Modificar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Imprimir
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Eliminar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Exportar
                lista.Add(obj)
                .Detalles = lista
            End With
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
    ''' Registers the screen titled APERTURA DE CURSOS under code ACD_996. It uses the same six
    ''' access types, in the same order, as the admission screen.
    ''' </summary>
    Public Shared Function Tran_Matricula_Curso_Academia() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim obj As Erp_Programa_BE.DetalleBE
            Dim lista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = TelviZo.BusinessEntities.General.ePrograma.ACD_996 '2064
                .IdModulo = TelviZo.BusinessEntities.General.eModulo.Academia
                .Programa = "APERTURA DE CURSOS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Consultar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Nuevo
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Modificar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Imprimir
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Eliminar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Exportar
                lista.Add(obj)
                ' Six rows are attached: Consultar, Nuevo, Modificar, Imprimir, Eliminar and
                ' Exportar.
                .Detalles = lista
            End With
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
    ''' Student-enrolment screen with five access types. It grants create and modify rights but adds
    ''' no Eliminar or Anular entry.
    ''' </summary>
    Public Shared Function Tran_Membresia_Academia() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim obj As Erp_Programa_BE.DetalleBE
            Dim lista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = TelviZo.BusinessEntities.General.ePrograma.ACD_997 '2065
                .IdModulo = TelviZo.BusinessEntities.General.eModulo.Academia
                .Programa = "MATRUCULA DE ALUMNOS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Consultar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Nuevo
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Modificar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Imprimir
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Exportar
                lista.Add(obj)
                ' Five detail rows are attached here, and the last one added is Exportar.
                .Detalles = lista
            End With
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
    ''' Attendance screen in Academia, and the only function here that registers GrabarMasivo and
    ''' EliminarMasivo.
    ''' </summary>
    Public Shared Function Tran_Membresia_Asistencia_Academia() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim obj As Erp_Programa_BE.DetalleBE
            Dim lista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = TelviZo.BusinessEntities.General.ePrograma.ACD_998 '2066
                .IdModulo = TelviZo.BusinessEntities.General.eModulo.Academia
                .Programa = "ASISTENCIA DE ALUMNOS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Consultar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                ' GrabarMasivo and EliminarMasivo are registered in place of Nuevo, Modificar and
                ' Eliminar, none of which is added for this screen.
                obj.IdAcceso = eTipoAcceso.GrabarMasivo
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.EliminarMasivo
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Imprimir
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Exportar
                lista.Add(obj)
                ' The list attached here holds five rows: Consultar, the two bulk types, Imprimir
                ' and Exportar.
                .Detalles = lista
            End With
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "_ADMINISTRADOR_"

    ''' <summary>
    ''' Status maintenance in the Administrador module with four access types. Modificar is granted
    ''' without Nuevo or Eliminar, so the detail list allows editing existing rows but carries no
    ''' create or delete right.
    ''' </summary>
    Public Shared Function Man_Estado_Administrador() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim obj As Erp_Programa_BE.DetalleBE
            Dim lista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = TelviZo.BusinessEntities.General.ePrograma.ADM_999 '2067
                .IdModulo = TelviZo.BusinessEntities.General.eModulo.Administrador
                .Programa = "MANTENIMIENTO DE ESTADOS"
                ' The lookup key here is ADM_999 with the Administrador module, so an identical
                ' code under another module would not match.
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Consultar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Modificar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Imprimir
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Exportar
                lista.Add(obj)
                .Detalles = lista
            End With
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
    ''' Group maintenance screen with the full six-type set of query, create, modify, delete, print
    ''' and export.
    ''' </summary>
    Public Shared Function Man_Erp_Grupo_Administrador() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim obj As Erp_Programa_BE.DetalleBE
            Dim lista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = TelviZo.BusinessEntities.General.ePrograma.ADM_1000 '2068
                .IdModulo = TelviZo.BusinessEntities.General.eModulo.Administrador
                .Programa = "MANTENIMIENTO DE ERP GRUPOS"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Consultar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Nuevo
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Modificar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Eliminar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Imprimir
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Exportar
                lista.Add(obj)
                ' Six rows are attached here, in the same order as the holiday maintenance screen.
                .Detalles = lista
            End With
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
    ''' Group-access maintenance uses the same six access types as group maintenance and is stored
    ''' under its own code, ADM_1001.
    ''' </summary>
    Public Shared Function Man_Erp_Acceso_Grupo_Administrador() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim obj As Erp_Programa_BE.DetalleBE
            Dim lista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = TelviZo.BusinessEntities.General.ePrograma.ADM_1001 '2069
                .IdModulo = TelviZo.BusinessEntities.General.eModulo.Administrador
                .Programa = "MANTENIMIENTO DE ERP ACCESOS DE GRUPO"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Consultar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Nuevo
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Modificar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Eliminar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Imprimir
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Exportar
                lista.Add(obj)
                .Detalles = lista
            End With
            ' Because the branch depends only on the looked-up id, a second call after a
            ' successful Nuevo takes the Actualiza path, provided Obtener_IdPrograma then returns
            ' the stored id.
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
    ''' System-parameter maintenance registers only Consultar and Modificar, so its detail list
    ''' carries no create, delete, print or export right.
    ''' </summary>
    Public Shared Function Man_Parametro_Administrador() As Boolean
        Try
            Dim oPrograma As New Erp_Programa_BE
            Dim obj As Erp_Programa_BE.DetalleBE
            Dim lista As New List(Of Erp_Programa_BE.DetalleBE)
            With oPrograma
                .Codigo = TelviZo.BusinessEntities.General.ePrograma.ADM_1002 '2070
                .IdModulo = TelviZo.BusinessEntities.General.eModulo.Administrador
                .Programa = "MANTENIMIENTO DE PARAMETROS DEL SISTEMA"
                .IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oPrograma.Codigo, oPrograma.IdModulo)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Consultar
                lista.Add(obj)
                obj = New Erp_Programa_BE.DetalleBE
                obj.IdAcceso = eTipoAcceso.Modificar
                lista.Add(obj)
                ' Two detail rows are attached here, which together with the two analysis screens
                ' gives the shortest detail lists among these functions.
                .Detalles = lista
            End With
            If oPrograma.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(oPrograma)
            Else
                Return Erp_Programa_DAO.Nuevo(oPrograma)
            End If
        Catch ex As Exception
            ' This method opens no transaction of its own. Any rollback after a failed lookup or
            ' save depends entirely on the DAO call that raised the error.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
