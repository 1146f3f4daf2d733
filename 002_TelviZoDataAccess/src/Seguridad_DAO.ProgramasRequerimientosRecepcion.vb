' Registers the security definition of several ERP programs: each program's code, module and
' display name, plus the list of access types a role can be granted on it. Every function fills an
' Erp_Programa_BE header, asks Erp_Programa_DAO.Obtener_IdPrograma whether that code already
' exists in that module, attaches one DetalleBE per access type, and then calls Actualiza for an
' existing program or Nuevo for a new one. The functions are Shared and keep no state between
' calls, so they can run in any order and can be run again. A second run updates the same row
' instead of adding another.
Imports System.Data.SqlClient
Imports System.Data.Common

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones

Partial Public Class Seguridad_DAO

#Region "TRANSACCIONES"
    ''' <summary>
    ''' Defines the transfer program in the FINANZAS module with nine access types. It returns the
    ''' Boolean from Erp_Programa_DAO.Actualiza or Nuevo unchanged.
    ''' </summary>
    Public Shared Function Tran_Transferencia_Banco_Finanzas() As Boolean
        Try
            ' objE is the program header, and objLista collects the access rows that end up in
            ' objE.Detalles. objD is only a working variable that gets a new instance for each
            ' row.
            Dim objE As New Erp_Programa_BE
            Dim objD As Erp_Programa_BE.DetalleBE
            Dim objLista As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            objE.Codigo = ePrograma.PROGRAMACION_TRANSFERENCIA '2088
            objE.IdModulo = eModulo.FINANZAS
            objE.Programa = "MOVIMIENTOS DE TRANSFERENCIA"
            ' This lookup reads Codigo and IdModulo, so both must be set before it runs. Its
            ' result decides the insert-or-update branch at the end.
            objE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objE.Codigo, objE.IdModulo)

            ' Each access row must be a New DetalleBE. If one instance were reused and re-added,
            ' every list entry would point to the same object and hold only the last IdAcceso set.
            ' Only IdAcceso is filled, and the other DetalleBE members keep their defaults.
            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.CREAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.LEER
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.MODIFICAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ELIMINAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ANULAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.AUTORIZAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.REVERTIR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.IMPRIMIR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.EXPORTAR
            objLista.Add(objD)

            ' The header is saved only after every access row has been added, so the list handed
            ' to Actualiza or Nuevo is complete.
            objE.Detalles = objLista
            ' Any IdPrograma above zero means the program is already registered. For example, a
            ' lookup returning 15 sends the call to Actualiza with that id, while 0 (or anything
            ' negative) goes to Nuevo.
            If objE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objE)
            Else
                Return Erp_Programa_DAO.Nuevo(objE)
            End If
        Catch ex As Exception
            ' Whatever the DAO throws reaches the caller as a plain Exception holding only the
            ' original message text.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Defines the requirement-registration program for the LOGISTICA module. It has nine access
    ''' types, and the same list is used by the OBRA variant below.
    ''' </summary>
    Public Shared Function Tran_Requerimiento_Kardex_Inventarios() As Boolean
        Try
            Dim objE As New Erp_Programa_BE
            Dim objD As Erp_Programa_BE.DetalleBE
            Dim objLista As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            objE.Codigo = ePrograma.REQUERIMIENTO_KARDEX '2089
            objE.IdModulo = eModulo.LOGISTICA
            objE.Programa = "REGISTRO DE REQUERIMIENTOS"
            ' The same Codigo is also registered under OBRA, and the lookup uses both code and
            ' module. So this call finds or creates only the LOGISTICA row and never touches the
            ' OBRA one.
            objE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objE.Codigo, objE.IdModulo)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.CREAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.LEER
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.MODIFICAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            ' This set uses ELIMINAR_X_REFERENCIA instead of the ELIMINAR granted to the transfer
            ' program. It also adds VER_DETALLE and CONTROL_PENDIENTES, and it has no REVERTIR or
            ' EXPORTAR.
            objD.IdAcceso = eTipoAcceso.ELIMINAR_X_REFERENCIA
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ANULAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.AUTORIZAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.VER_DETALLE
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.IMPRIMIR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.CONTROL_PENDIENTES
            objLista.Add(objD)

            objE.Detalles = objLista
            ' Same insert-or-update rule as the transfer program: above zero updates, otherwise
            ' inserts.
            If objE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objE)
            Else
                Return Erp_Programa_DAO.Nuevo(objE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Copy of the requirement-registration definition for the OBRA module. The name and all nine
    ''' access types match the LOGISTICA version, so a change to one list should usually be made in
    ''' both.
    ''' </summary>
    Public Shared Function Tran_Requerimiento_Kardex_Obra() As Boolean
        Try
            Dim objE As New Erp_Programa_BE
            Dim objD As Erp_Programa_BE.DetalleBE
            Dim objLista As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            objE.Codigo = ePrograma.REQUERIMIENTO_KARDEX '2089
            objE.IdModulo = eModulo.OBRA
            objE.Programa = "REGISTRO DE REQUERIMIENTOS"
            ' Because the lookup is keyed by module, running this after the LOGISTICA version
            ' still finds no row the first time and calls Nuevo.
            objE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objE.Codigo, objE.IdModulo)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.CREAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.LEER
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.MODIFICAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ELIMINAR_X_REFERENCIA
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ANULAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.AUTORIZAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.VER_DETALLE
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.IMPRIMIR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.CONTROL_PENDIENTES
            objLista.Add(objD)

            objE.Detalles = objLista
            If objE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objE)
            Else
                Return Erp_Programa_DAO.Nuevo(objE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Defines the requirement-reception program for LOGISTICA with seven access types.
    ''' </summary>
    Public Shared Function Tran_Requerimiento_Kardex_Recepcion_Inventarios() As Boolean
        Try
            Dim objE As New Erp_Programa_BE
            Dim objD As Erp_Programa_BE.DetalleBE
            Dim objLista As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            objE.Codigo = ePrograma.RECEPCION_REQUERIMIENTO_KARDEX '2090
            objE.IdModulo = eModulo.LOGISTICA
            objE.Programa = "RECEPCION DE REQUERIMIENTOS"
            objE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objE.Codigo, objE.IdModulo)

            ' Reception grants no LEER, MODIFICAR or delete access. On top of CREAR, ANULAR,
            ' AUTORIZAR and IMPRIMIR it adds JUSTIFICAR, INICIALIZAR_ESTADO and RECOMPRA.
            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.CREAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ANULAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.AUTORIZAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.IMPRIMIR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.JUSTIFICAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.INICIALIZAR_ESTADO
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.RECOMPRA
            objLista.Add(objD)

            objE.Detalles = objLista
            ' If the program already exists, Actualiza receives this seven-entry list as the
            ' complete access set for the program.
            If objE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objE)
            Else
                Return Erp_Programa_DAO.Nuevo(objE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' OBRA copy of the requirement-reception program. It has the same name and the same seven
    ''' access types, in the same order, as the LOGISTICA version.
    ''' </summary>
    Public Shared Function Tran_Requerimiento_Kardex_Recepcion_Obra() As Boolean
        Try
            Dim objE As New Erp_Programa_BE
            Dim objD As Erp_Programa_BE.DetalleBE
            Dim objLista As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            objE.Codigo = ePrograma.RECEPCION_REQUERIMIENTO_KARDEX '2090
            objE.IdModulo = eModulo.OBRA
            objE.Programa = "RECEPCION DE REQUERIMIENTOS"
            ' Keyed by code and module, so this row is separate from the LOGISTICA reception row
            ' even though the code is shared.
            objE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objE.Codigo, objE.IdModulo)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.CREAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ANULAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.AUTORIZAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.IMPRIMIR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.JUSTIFICAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.INICIALIZAR_ESTADO
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.RECOMPRA
            objLista.Add(objD)

            objE.Detalles = objLista
            If objE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objE)
            Else
                Return Erp_Programa_DAO.Nuevo(objE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Defines the received-documents register for OBRA with six access types. These are CREAR,
    ''' LEER, MODIFICAR, ELIMINAR_X_REFERENCIA, ANULAR and AUTORIZAR, with no IMPRIMIR or
    ''' VER_DETALLE.
    ''' </summary>
    Public Shared Function Tran_Documento_Recepcion_Obra() As Boolean
        Try
            Dim objE As New Erp_Programa_BE
            Dim objD As Erp_Programa_BE.DetalleBE
            Dim objLista As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            objE.Codigo = ePrograma.DOCUMENTOS_RECEPCIONADOS '2091
            objE.IdModulo = eModulo.OBRA
            objE.Programa = "REGISTRO DE DOCUMENTOS RECEPCIONADOS"
            objE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objE.Codigo, objE.IdModulo)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.CREAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.LEER
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.MODIFICAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ELIMINAR_X_REFERENCIA
            objLista.Add(objD)

            ' ANULAR and AUTORIZAR are the last two entries here. This list ends where the
            ' requirement-registration list would continue with VER_DETALLE.
            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ANULAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.AUTORIZAR
            objLista.Add(objD)


            ' The blank line above is not a missing entry. Detalles gets exactly the six rows
            ' built so far.
            objE.Detalles = objLista
            If objE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objE)
            Else
                Return Erp_Programa_DAO.Nuevo(objE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' LOGISTICA copy of the received-documents register. It has the same six access types as the
    ''' OBRA version and is stored as its own row because the module differs.
    ''' </summary>
    Public Shared Function Tran_Documento_Recepcion_Inventarios() As Boolean
        Try
            Dim objE As New Erp_Programa_BE
            Dim objD As Erp_Programa_BE.DetalleBE
            Dim objLista As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            objE.Codigo = ePrograma.DOCUMENTOS_RECEPCIONADOS '2091
            objE.IdModulo = eModulo.LOGISTICA
            objE.Programa = "REGISTRO DE DOCUMENTOS RECEPCIONADOS"
            ' Looks up the received-documents code under LOGISTICA, so the result is independent
            ' of the OBRA call.
            objE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objE.Codigo, objE.IdModulo)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.CREAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.LEER
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.MODIFICAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ELIMINAR_X_REFERENCIA
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ANULAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.AUTORIZAR
            objLista.Add(objD)

            objE.Detalles = objLista
            If objE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objE)
            Else
                Return Erp_Programa_DAO.Nuevo(objE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Defines the scheduling program for received documents in OBRA with nine access types.
    ''' </summary>
    Public Shared Function Tran_Documento_Recepcion_Programacion_Obra() As Boolean
        Try
            Dim objE As New Erp_Programa_BE
            Dim objD As Erp_Programa_BE.DetalleBE
            Dim objLista As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            objE.Codigo = ePrograma.PROGRAMACION_DOCUMENTOS_RECEPCIONADOS '2092
            objE.IdModulo = eModulo.OBRA
            objE.Programa = "PROGRAMACION DE DOCUMENTOS RECEPCIONADOS"
            objE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objE.Codigo, objE.IdModulo)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.CREAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.LEER
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.MODIFICAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ELIMINAR_X_REFERENCIA
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ANULAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.AUTORIZAR
            objLista.Add(objD)

            ' The scheduling program adds VER_DETALLE and PROGRAMAR to the six register accesses.
            ' It ends with IMPRIMIR, which makes nine in total.
            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.VER_DETALLE
            objLista.Add(objD)

            ' PROGRAMAR appears only in the two scheduling programs in this file.
            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.PROGRAMAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.IMPRIMIR
            objLista.Add(objD)

            objE.Detalles = objLista
            If objE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objE)
            Else
                Return Erp_Programa_DAO.Nuevo(objE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' LOGISTICA copy of the document-scheduling program. Its nine access types match the OBRA
    ''' version entry for entry.
    ''' </summary>
    Public Shared Function Tran_Documento_Recepcion_Programacion_Inventarios() As Boolean
        Try
            Dim objE As New Erp_Programa_BE
            Dim objD As Erp_Programa_BE.DetalleBE
            Dim objLista As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            objE.Codigo = ePrograma.PROGRAMACION_DOCUMENTOS_RECEPCIONADOS '2092
            objE.IdModulo = eModulo.LOGISTICA
            objE.Programa = "PROGRAMACION DE DOCUMENTOS RECEPCIONADOS"
            ' Same code as the OBRA scheduling program. The module argument keeps the two
            ' registrations apart.
            objE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objE.Codigo, objE.IdModulo)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.CREAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.LEER
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.MODIFICAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ELIMINAR_X_REFERENCIA
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ANULAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.AUTORIZAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.VER_DETALLE
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.PROGRAMAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.IMPRIMIR
            objLista.Add(objD)

            objE.Detalles = objLista
            If objE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objE)
            Else
                Return Erp_Programa_DAO.Nuevo(objE)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Defines reception of scheduled documents for the FINANZAS module. It uses the seven-entry
    ''' reception set (CREAR, ANULAR, AUTORIZAR, IMPRIMIR, JUSTIFICAR, INICIALIZAR_ESTADO, RECOMPRA)
    ''' that is also used for requirement reception.
    ''' </summary>
    Public Shared Function Tran_Documento_Recepcion_Programacion_Recepcion_Finanzas() As Boolean
        Try
            Dim objE As New Erp_Programa_BE
            Dim objD As Erp_Programa_BE.DetalleBE
            Dim objLista As List(Of Erp_Programa_BE.DetalleBE) = New List(Of Erp_Programa_BE.DetalleBE)

            objE.Codigo = ePrograma.RECEPCION_DOCUMENTOS_PROGRAMADOS '2093
            objE.IdModulo = eModulo.FINANZAS
            objE.Programa = "RECEPCION DE DOCUMENTOS PROGRAMADOS"
            ' Only a FINANZAS row is looked up or created for this code. No LOGISTICA or OBRA
            ' registration of it is made in this file.
            objE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(objE.Codigo, objE.IdModulo)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.CREAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.ANULAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.AUTORIZAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.IMPRIMIR
            objLista.Add(objD)

            ' JUSTIFICAR, INICIALIZAR_ESTADO and RECOMPRA are granted here as in requirement
            ' reception, so the two reception lists stay identical.
            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.JUSTIFICAR
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.INICIALIZAR_ESTADO
            objLista.Add(objD)

            objD = New Erp_Programa_BE.DetalleBE
            objD.IdAcceso = eTipoAcceso.RECOMPRA
            objLista.Add(objD)


            ' Only the seven rows above are attached, and the blank line before this is not a
            ' skipped entry.
            objE.Detalles = objLista
            If objE.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(objE)
            Else
                Return Erp_Programa_DAO.Nuevo(objE)
            End If
        Catch ex As Exception
            ' As in every function here, the caller gets a new Exception carrying only the message
            ' text, so code that catches a specific exception type will not see the original one.
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
End Class
