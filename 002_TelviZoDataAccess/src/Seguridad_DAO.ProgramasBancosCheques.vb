' Describes each security program in this file (document reception, rejected documents, bank and
' cash movements, cheques, projects, companies and reports) and saves it through Erp_Programa_DAO.
' Every function follows the same path. It fills an Erp_Programa_BE with an ePrograma code, a
' numeric module id and a display name, then asks Obtener_IdPrograma for the id already stored
' under that code and module. It attaches a list of DetalleBE entries that each carry only an
' IdAcceso number, then calls Actualiza when the id is positive or Nuevo otherwise. The functions
' share no state, so they can run in any order, and each returns the Boolean given by Actualiza or
' Nuevo.
Imports TelviZo.BusinessEntities.Definiciones.General
Imports TelviZo.BusinessEntities.Definiciones
Imports TelviZo.BusinessEntities

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common

Imports System.Data.SqlClient
Imports System.Data.SqlServerCe

Partial Public Class Seguridad_DAO


   ''' <summary>
   ''' Sets up the scheduled-documents reception program in module 28 with seven access entries, the
   ''' longest list in this file, including 18 and 20, which no other function here uses.
   ''' </summary>
   Public Shared Function Tran_Documento_Recepcion_Programacion_Recepcion_Inventarios() As Boolean
      Try
         ' The entity is fully built before any save call, so Actualiza or Nuevo receives one
         ' object with Codigo, IdModulo, Programa, IdPrograma and Detalles all set.
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         ' Entries are kept in the order they are added, and the list is passed on unchanged, so
         ' adding the same IdAcceso twice would send it twice.
         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.RECEPCION_DOCUMENTOS_PROGRAMADOS
         oErp_Programa_BE.IdModulo = 28
         oErp_Programa_BE.Programa = "RECEPCION DE DOCUMENTOS PROGRAMADOS"
         ' Must come after Codigo and IdModulo are assigned, because both are passed as the lookup
         ' key; moved earlier, it would search with whatever the constructor left in those
         ' properties.
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         ' Every function in this file starts its list with IdAcceso 1.
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 8
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 13
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 7
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 18
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 20
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 17
         oListaDetalleBE.Add(oDetalleBE)

         ' Detalles is assigned only once the list is complete, so the saved entity carries all
         ' seven entries.
         oErp_Programa_BE.Detalles = oListaDetalleBE

         ' Any id above zero counts as existing. Example: if the lookup for
         ' RECEPCION_DOCUMENTOS_PROGRAMADOS in module 28 returns 0, Nuevo runs; if it returns 45,
         ' Actualiza runs with IdPrograma 45.
         If oErp_Programa_BE.IdPrograma > 0 Then
            ' The result is whatever Actualiza reports; this function adds no check of its own on
            ' it.
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         ' Only the message is carried over: callers get a plain Exception without the original
         ' exception type, inner exception or stack trace, so upstream handlers cannot tell
         ' failures apart by type.
         Throw New Exception(ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' Rejected-documents program for module 24; it shares its code, display name and access list
   ''' (1, 3, 5, 8, 13, 19) with Tran_Documento_Recepcion_Rechazado_Inventarios and differs only in
   ''' IdModulo.
   ''' </summary>
   Public Shared Function Tran_Documento_Recepcion_Rechazado_Obra() As Boolean
      Try
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.DOCUMENTOS_RECHAZADOS
         oErp_Programa_BE.IdModulo = 24
         oErp_Programa_BE.Programa = "DOCUMENTOS RECHAZADOS"
         ' The lookup is keyed on code plus module, so this call and the one in the Inventarios
         ' variant resolve separately, letting one ePrograma value be stored once per module.
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 3
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 5
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 8
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 13
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 19
         oListaDetalleBE.Add(oDetalleBE)

         ' Six entries are attached here, against seven for the scheduled-reception program, even
         ' though the two functions both belong to the document reception group.
         oErp_Programa_BE.Detalles = oListaDetalleBE

         If oErp_Programa_BE.IdPrograma > 0 Then
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            ' Reached when module 24 has no positive id for DOCUMENTOS_RECHAZADOS, independently
            ' of what module 28 holds for the same code.
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         Throw New Exception(ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' Module 28 twin of the previous function; module 28 is also where the scheduled-reception
   ''' program is saved.
   ''' </summary>
   Public Shared Function Tran_Documento_Recepcion_Rechazado_Inventarios() As Boolean
      Try
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.DOCUMENTOS_RECHAZADOS
         ' This module id is the only thing separating this entry from the module 24 one. Setting
         ' it to 24 would make both functions look up the same code-and-module pair and send
         ' identical entities down the same branch.
         oErp_Programa_BE.IdModulo = 28
         oErp_Programa_BE.Programa = "DOCUMENTOS RECHAZADOS"
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 3
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 5
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 8
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 13
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 19
         oListaDetalleBE.Add(oDetalleBE)

         ' Same six-entry list as the module 24 variant; a change to rejected-document access must
         ' be made in both functions, because nothing shares the list between them.
         oErp_Programa_BE.Detalles = oListaDetalleBE

         If oErp_Programa_BE.IdPrograma > 0 Then
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         Throw New Exception(ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' Query program in module 23 that grants only entries 1, 8 and 13, a subset of the five granted
   ''' to the maintenance programs further down.
   ''' </summary>
   Public Shared Function Con_Movimiento_Cuenta_Banco_Finanzas() As Boolean
      Try
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.CONSULTA_MOVIMIENTO_CUENTA_BANCO_FINANZAS
         oErp_Programa_BE.IdModulo = 23
         oErp_Programa_BE.Programa = "CONSULTA DE MOVIMIENTO CAJA/BANCO"
         ' Codigo CONSULTA_MOVIMIENTO_CUENTA_BANCO_FINANZAS with module 23 is the key here; the
         ' Programa text plays no part in the lookup.
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 8
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 13
         oListaDetalleBE.Add(oDetalleBE)

         ' Three entries only; no 2 or 3, which the maintenance programs add.
         oErp_Programa_BE.Detalles = oListaDetalleBE

         If oErp_Programa_BE.IdPrograma > 0 Then
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         Throw New Exception(ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' The module 23 reports in this file (this one, Rpt_Registo_Documentos_Finanzas and
   ''' Rpt_Cheque_Finanzas) all receive the same two entries, 1 and 7.
   ''' </summary>
   Public Shared Function Rpt_Documentos_Fondo_Garantia_Finanzas() As Boolean
      Try
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.REPORTE_DOCUMENTOS_FONDO_GARANTIA
         oErp_Programa_BE.IdModulo = 23
         oErp_Programa_BE.Programa = "REPORTE DE DOCUMENTOS CON FONDO DE GARANTIA"
         ' Lookup on REPORTE_DOCUMENTOS_FONDO_GARANTIA in module 23 picks the branch below.
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 7
         oListaDetalleBE.Add(oDetalleBE)

         oErp_Programa_BE.Detalles = oListaDetalleBE

         If oErp_Programa_BE.IdPrograma > 0 Then
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         Throw New Exception(ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' Identical access set to the other reports; only Codigo and Programa differ, so the code in
   ''' the lookup key is what keeps these reports apart.
   ''' </summary>
   Public Shared Function Rpt_Registo_Documentos_Finanzas() As Boolean
      Try
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.REPORTE_REGISTRO_DOCUMENTO
         oErp_Programa_BE.IdModulo = 23
         oErp_Programa_BE.Programa = "REPORTE DE REGISTRO DE DOCUMENTOS"
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 7
         oListaDetalleBE.Add(oDetalleBE)

         oErp_Programa_BE.Detalles = oListaDetalleBE

         ' The same positive-id test as every other function; a stored id for
         ' REPORTE_REGISTRO_DOCUMENTO in module 23 leads to Actualiza.
         If oErp_Programa_BE.IdPrograma > 0 Then
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         Throw New Exception(ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' First of the maintenance programs that grant entries 1, 2, 3, 8 and 13;
   ''' Man_Caja_Banco_Finanzas, Man_Cuenta_Banco_Finanzas, Man_Caja_Chica_Finanzas and
   ''' Man_Empresa_Administrador grant the same five.
   ''' </summary>
   Public Shared Function Man_Proyecto_Finanzas() As Boolean
      Try
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.MANTENIMIENTO_PROYECTO_FINANZAS
         oErp_Programa_BE.IdModulo = 23
         oErp_Programa_BE.Programa = "MANTENIMIENTO DE PROYECTOS"
         ' Key is MANTENIMIENTO_PROYECTO_FINANZAS with module 23.
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 2
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 3
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 8
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 13
         oListaDetalleBE.Add(oDetalleBE)

         ' Five entries; the same values appear in the same order in each maintenance function
         ' here.
         oErp_Programa_BE.Detalles = oListaDetalleBE

         If oErp_Programa_BE.IdPrograma > 0 Then
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         Throw New Exception(ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' Differs from Man_Proyecto_Finanzas only in Codigo and Programa; the lookup on
   ''' MANTENIMIENTO_BANCO_FINANZAS within module 23 decides between update and insert.
   ''' </summary>
   Public Shared Function Man_Caja_Banco_Finanzas() As Boolean
      Try
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.MANTENIMIENTO_BANCO_FINANZAS
         oErp_Programa_BE.IdModulo = 23
         oErp_Programa_BE.Programa = "MANTENIMIENTO DE BANCOS"
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 2
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 3
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 8
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 13
         oListaDetalleBE.Add(oDetalleBE)

         ' The list is assigned whole; the DetalleBE objects are set up here with nothing but
         ' IdAcceso.
         oErp_Programa_BE.Detalles = oListaDetalleBE

         If oErp_Programa_BE.IdPrograma > 0 Then
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         Throw New Exception(ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' Bank-account maintenance in module 23 with the shared five-entry maintenance list.
   ''' </summary>
   Public Shared Function Man_Cuenta_Banco_Finanzas() As Boolean
      Try
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.MANTENIMIENTO_CUENTA_BANCO_FINANZAS
         oErp_Programa_BE.IdModulo = 23
         oErp_Programa_BE.Programa = "MANTENIMIENTO DE CUENTAS BANCARIAS"
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 2
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 3
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 8
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 13
         oListaDetalleBE.Add(oDetalleBE)

         oErp_Programa_BE.Detalles = oListaDetalleBE

         ' A positive id from the lookup on MANTENIMIENTO_CUENTA_BANCO_FINANZAS sends this entity
         ' to Actualiza; zero or below sends it to Nuevo.
         If oErp_Programa_BE.IdPrograma > 0 Then
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         Throw New Exception(ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' The only function here that uses module 20. It grants the same five entries as the module 23
   ''' maintenance programs, and since each function builds its own list, a change to that set has
   ''' to be repeated here.
   ''' </summary>
   Public Shared Function Man_Empresa_Administrador() As Boolean
      Try
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.MANTENIMIENTO_EMPRESA_ADMINISTRADOR
         ' Module 20 is part of the lookup key, so this program is looked up apart from the module
         ' 23 programs even though its access list matches theirs.
         oErp_Programa_BE.IdModulo = 20
         oErp_Programa_BE.Programa = "MANTENIMIENTO DE EMPRESAS"
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 2
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 3
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 8
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 13
         oListaDetalleBE.Add(oDetalleBE)

         oErp_Programa_BE.Detalles = oListaDetalleBE

         If oErp_Programa_BE.IdPrograma > 0 Then
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         Throw New Exception(ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' Petty-cash maintenance, the last of the five-entry maintenance group in module 23.
   ''' </summary>
   Public Shared Function Man_Caja_Chica_Finanzas() As Boolean
      Try
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.MANTENIMIENTO_CAJA_CHICA
         oErp_Programa_BE.IdModulo = 23
         oErp_Programa_BE.Programa = "MANTENIMIENTO DE CAJA CHICA"
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 2
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 3
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 8
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 13
         oListaDetalleBE.Add(oDetalleBE)

         ' Once assigned, Detalles holds entries 1, 2, 3, 8 and 13 for the save call below.
         oErp_Programa_BE.Detalles = oListaDetalleBE

         If oErp_Programa_BE.IdPrograma > 0 Then
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         Throw New Exception(ex.Message)
      End Try
   End Function


   ''' <summary>
   ''' Cheque listing report in module 23, granted entries 1 and 7 like the other reports.
   ''' </summary>
   Public Shared Function Rpt_Cheque_Finanzas() As Boolean
      Try
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.REPORTE_CHEQUES_FINANZA
         oErp_Programa_BE.IdModulo = 23
         oErp_Programa_BE.Programa = "REPORTE DE LISTADO DE CHEQUES"
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 7
         oListaDetalleBE.Add(oDetalleBE)

         ' Two entries; a report program here gets neither the 8 and 13 pair nor the 2 and 3 pair.
         oErp_Programa_BE.Detalles = oListaDetalleBE

         If oErp_Programa_BE.IdPrograma > 0 Then
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         Throw New Exception(ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' Cheque signing in module 23 with entries 1, 22, 17, 8 and 13; it differs from
   ''' Tran_Cheque_Entrega_Finanzas only in code, name and 22 in place of 23.
   ''' </summary>
   Public Shared Function Tran_Cheque_Firma_Finanzas() As Boolean
      Try
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.TRANSACCION_CHEQUE_FIRMA_FINANZAS
         oErp_Programa_BE.IdModulo = 23
         oErp_Programa_BE.Programa = "FIRMA DE CHEQUES"
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         ' IdAcceso 22 appears only in this function.
         oDetalleBE.IdAcceso = 22
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         ' IdAcceso 17 is shared with the delivery program below and with the scheduled-reception
         ' program at the top of the file.
         oDetalleBE.IdAcceso = 17
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 8
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 13
         oListaDetalleBE.Add(oDetalleBE)

         ' The list ends with 8 and 13, the same closing pair as the maintenance programs.
         oErp_Programa_BE.Detalles = oListaDetalleBE

         If oErp_Programa_BE.IdPrograma > 0 Then
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         Throw New Exception(ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' Cheque delivery in module 23, built like the signing program with one access value swapped.
   ''' </summary>
   Public Shared Function Tran_Cheque_Entrega_Finanzas() As Boolean
      Try
         Dim oErp_Programa_BE As New Erp_Programa_BE
         Dim oDetalleBE As Erp_Programa_BE.DetalleBE

         Dim oListaDetalleBE As New List(Of Erp_Programa_BE.DetalleBE)
         oErp_Programa_BE.Codigo = TelviZo.BusinessEntities.General.ePrograma.TRANSACCION_CHEQUE_ENTREGA_FINANZAS
         oErp_Programa_BE.IdModulo = 23
         oErp_Programa_BE.Programa = "ENTREGA DE CHEQUES"
         oErp_Programa_BE.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(oErp_Programa_BE.Codigo, oErp_Programa_BE.IdModulo)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 1
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         ' This 23 is an IdAcceso value, set on the DetalleBE; it is separate from the IdModulo 23
         ' set on the program above.
         oDetalleBE.IdAcceso = 23
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 17
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 8
         oListaDetalleBE.Add(oDetalleBE)

         oDetalleBE = New Erp_Programa_BE.DetalleBE
         oDetalleBE.IdAcceso = 13
         oListaDetalleBE.Add(oDetalleBE)

         oErp_Programa_BE.Detalles = oListaDetalleBE

         ' TRANSACCION_CHEQUE_ENTREGA_FINANZAS in module 23 takes Actualiza when the lookup finds
         ' a positive id and Nuevo otherwise.
         If oErp_Programa_BE.IdPrograma > 0 Then
            Return Erp_Programa_DAO.Actualiza(oErp_Programa_BE)
         Else
            Return Erp_Programa_DAO.Nuevo(oErp_Programa_BE)
         End If

      Catch ex As Exception
         ' As in every function here, the caller sees only the message text of the failure.
         Throw New Exception(ex.Message)
      End Try
   End Function

End Class
