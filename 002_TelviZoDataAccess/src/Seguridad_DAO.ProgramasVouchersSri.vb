' Each shared function here describes one program of the Finanzas, Contabilidad or Administrador
' module as an Erp_Programa_BE. That object holds a code from ePrograma, a module from eModulo, a
' fixed title, and a list of DetalleBE rows, one per eTipoAcceso permission the program offers.
' Every function follows the same path. It sets the code and module, asks
' Erp_Programa_DAO.Obtener_IdPrograma for the id of that code and module pair, builds and attaches
' the detail list, and then returns the Boolean from Actualiza when the id is positive or from
' Nuevo otherwise. No state is shared between the functions, so they can run in any order and can
' be run again; a rerun takes the Actualiza branch whenever the lookup then yields a positive id.
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Definiciones
Imports TelviZo.Utilitario.Utilitarios_BE
Imports TelviZo.Utilitario.Utilitarios_DAO
Imports System.Data.OleDb
Imports System.Data.SqlServerCe

Partial Public Class Seguridad_DAO

    ''' <summary>
    ''' Describes the cheque collection program of Finanzas with five permissions: read access,
    ''' Cobrar, Nuevo, Ver and Eliminar. It returns whatever Actualiza or Nuevo reports for the
    ''' finished object.
    ''' </summary>
    Public Shared Function Tran_Cheque_Cobro_Finanzas() As Boolean
        Try
            Dim Program As New Erp_Programa_BE
            Dim ProgramDet As Erp_Programa_BE.DetalleBE
            Dim ListProgramDet As New List(Of Erp_Programa_BE.DetalleBE)

            ' Codigo and IdModulo must be filled before the lookup below, because that lookup
            ' takes both values. The same code under another module counts as a different program.
            Program.Codigo = ePrograma.Tran_Cheque_Cobro
            Program.IdModulo = eModulo.Finanzas
            Program.Programa = "COBRO DE CHEQUES"
            ' The id fetched here is the only thing that later chooses between Actualiza and
            ' Nuevo. Nothing else in the method reads it.
            Program.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Program.Codigo, Program.IdModulo)

            ' A fresh DetalleBE is created for every entry. If one instance were reused, the list
            ' would hold the same reference several times, and every entry would end up with the
            ' last IdAcceso assigned.
            ProgramDet = New Erp_Programa_BE.DetalleBE
            ' Only IdAcceso is set on each detail, so its other members keep whatever defaults
            ' DetalleBE gives them. Read access comes first in the list in every function of this
            ' class.
            ProgramDet.IdAcceso = eTipoAcceso.Acceso_Lectura
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Cobrar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Nuevo
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Ver
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Eliminar
            ListProgramDet.Add(ProgramDet)


            ' The list is attached only after all entries are added. The object handed to the DAO
            ' therefore carries the complete permission set in the order the entries were added.
            Program.Detalles = ListProgramDet

            ' If the lookup returned 12, the object goes to Actualiza carrying IdPrograma 12. If
            ' it returned 0 or a negative number, it goes to Nuevo with that same value still in
            ' IdPrograma.
            If Program.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Program)
            Else
                Return Erp_Programa_DAO.Nuevo(Program)
            End If

        Catch ex As Exception

            ' Callers only get the original message text inside a plain Exception. Code above this
            ' method has to catch Exception and cannot catch the original exception type.
            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Describes the document compensation program of Finanzas. At ten permissions it is the
    ''' largest set in this class, adding Imprimir, Anular, Exportar and the Aprobar and Desaprobar
    ''' pair to the usual read, Agregar, Editar, Ver and Eliminar.
    ''' </summary>
    Public Shared Function Tran_Compensacion_Finanzas() As Boolean
        Try
            Dim Program As New Erp_Programa_BE
            Dim ProgramDet As Erp_Programa_BE.DetalleBE
            Dim ListProgramDet As New List(Of Erp_Programa_BE.DetalleBE)

            Program.Codigo = ePrograma.Tran_Compensacion
            Program.IdModulo = eModulo.Finanzas
            Program.Programa = "COMPENSACION DE DOCUMENTOS"
            ' This lookup uses the Tran_Compensacion code under Finanzas. Whether this run updates
            ' or creates depends only on the id returned for that pair.
            Program.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Program.Codigo, Program.IdModulo)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Acceso_Lectura
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Agregar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Editar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Imprimir
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Ver
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Eliminar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Anular
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Exportar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ' Aprobar and Desaprobar are registered as two separate entries. Granting one to a
            ' user does not imply the other at this level.
            ProgramDet.IdAcceso = eTipoAcceso.Aprobar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Desaprobar
            ListProgramDet.Add(ProgramDet)


            Program.Detalles = ListProgramDet

            ' Same rule as the other functions: a positive id leads to Actualiza with all ten
            ' details, and any other value leads to Nuevo.
            If Program.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Program)
            Else
                Return Erp_Programa_DAO.Nuevo(Program)
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Describes the document scheduling program of Finanzas with six permissions. Besides read,
    ''' Nuevo, Ver and Eliminar, it adds the payment-related Pagar and AgregarPagos entries.
    ''' </summary>
    Public Shared Function Tran_Provision_Programacion_Finanzas() As Boolean
        Try
            Dim Program As New Erp_Programa_BE
            Dim ProgramDet As Erp_Programa_BE.DetalleBE
            Dim ListProgramDet As New List(Of Erp_Programa_BE.DetalleBE)

            Program.Codigo = ePrograma.Tran_Provision_Programacion
            Program.IdModulo = eModulo.Finanzas
            Program.Programa = "PROGRAMACION DE DOCUMENTOS"
            ' The Tran_Provision_Programacion code and the Finanzas module form the key that this
            ' lookup resolves to an id.
            Program.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Program.Codigo, Program.IdModulo)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Acceso_Lectura
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Pagar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Nuevo
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Ver
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Eliminar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ' AgregarPagos is added last, after Eliminar. The list order matches the order of
            ' these Add calls, not any order in eTipoAcceso.
            ProgramDet.IdAcceso = eTipoAcceso.AgregarPagos
            ListProgramDet.Add(ProgramDet)


            Program.Detalles = ListProgramDet

            If Program.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Program)
            Else
                Return Erp_Programa_DAO.Nuevo(Program)
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Describes the maintenance screen for SRI retention concepts in Finanzas. It gets the
    ''' five-entry maintenance set of read, Agregar, Editar, Ver and Eliminar, which it shares with
    ''' the voucher support, document and identity type maintenance functions below.
    ''' </summary>
    Public Shared Function Man_SRI_Concepto_Retencion_Finanzas() As Boolean
        Try
            Dim Program As New Erp_Programa_BE
            Dim ProgramDet As Erp_Programa_BE.DetalleBE
            Dim ListProgramDet As New List(Of Erp_Programa_BE.DetalleBE)

            Program.Codigo = ePrograma.Man_SRI_Concepto_Retencion
            Program.IdModulo = eModulo.Finanzas
            Program.Programa = "MANTENIMIENTO DE SRI CONCEPTO DE RETENCION"
            ' The lookup key is Man_SRI_Concepto_Retencion under Finanzas. A positive id returned
            ' here sends the object to Actualiza further down.
            Program.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Program.Codigo, Program.IdModulo)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Acceso_Lectura
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Agregar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Editar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Ver
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Eliminar
            ListProgramDet.Add(ProgramDet)


            Program.Detalles = ListProgramDet

            ' A positive id leads to Actualiza, anything else to Nuevo. The returned Boolean is
            ' passed straight back to the caller.
            If Program.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Program)
            Else
                Return Erp_Programa_DAO.Nuevo(Program)
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Describes the maintenance screen for SRI voucher support in Finanzas. It registers the same
    ''' five maintenance permissions, in the same order, as the retention concept function above.
    ''' </summary>
    Public Shared Function Man_SRI_Sustento_Comprobante_Finanzas() As Boolean
        Try
            Dim Program As New Erp_Programa_BE
            Dim ProgramDet As Erp_Programa_BE.DetalleBE
            Dim ListProgramDet As New List(Of Erp_Programa_BE.DetalleBE)

            Program.Codigo = ePrograma.Man_SRI_Sustento_Comprobante
            Program.IdModulo = eModulo.Finanzas
            Program.Programa = "MANTENIMIENTO DE SRI SUSTENTO COMPROBANTE"
            ' The key for this lookup is the Man_SRI_Sustento_Comprobante code under Finanzas.
            Program.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Program.Codigo, Program.IdModulo)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Acceso_Lectura
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Agregar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Editar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Ver
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Eliminar
            ListProgramDet.Add(ProgramDet)


            Program.Detalles = ListProgramDet

            ' The update-or-create branch works the same way as in every other function of this
            ' class.
            If Program.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Program)
            Else
                Return Erp_Programa_DAO.Nuevo(Program)
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Describes the expense item analysis program of Finanzas. It is a query-only program with
    ''' just two permissions, read access and Ver, and no entries that add, edit or delete.
    ''' </summary>
    Public Shared Function Con_Analisis_Partida_Gasto_Finanzas() As Boolean
        Try
            Dim Program As New Erp_Programa_BE
            Dim ProgramDet As Erp_Programa_BE.DetalleBE
            Dim ListProgramDet As New List(Of Erp_Programa_BE.DetalleBE)

            Program.Codigo = ePrograma.Con_Analisis_Partida_Gasto
            Program.IdModulo = eModulo.Finanzas
            Program.Programa = "ANALISIS DE PARTIDAS GASTO"
            ' The key for this lookup is Con_Analisis_Partida_Gasto under Finanzas.
            Program.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Program.Codigo, Program.IdModulo)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Acceso_Lectura
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Ver
            ListProgramDet.Add(ProgramDet)


            Program.Detalles = ListProgramDet

            ' With only two details attached, the object goes to Actualiza on a positive id and to
            ' Nuevo otherwise.
            If Program.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Program)
            Else
                Return Erp_Programa_DAO.Nuevo(Program)
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Describes the accounting entry program under the Contabilidad module with eight permissions,
    ''' adding Imprimir, Exportar and Nuevo to the maintenance set. Tran_Voucher_Finanzas below uses
    ''' the same code, title and permissions and differs only in the module.
    ''' </summary>
    Public Shared Function Tran_Voucher_Contabilidad() As Boolean
        Try
            Dim Program As New Erp_Programa_BE
            Dim ProgramDet As Erp_Programa_BE.DetalleBE
            Dim ListProgramDet As New List(Of Erp_Programa_BE.DetalleBE)

            Program.Codigo = ePrograma.Tran_Voucher
            ' Because the lookup is keyed on both code and module, this Contabilidad variant and
            ' the Finanzas variant resolve to separate ids. Each one is updated or created on its
            ' own.
            Program.IdModulo = eModulo.Contabilidad
            Program.Programa = "ASIENTO CONTABLE"
            Program.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Program.Codigo, Program.IdModulo)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Acceso_Lectura
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Agregar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Editar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Imprimir
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Ver
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Eliminar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Exportar
            ListProgramDet.Add(ProgramDet)

            ' Nuevo is added here in addition to Agregar, so this program offers both access types
            ' as separate entries.
            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Nuevo
            ListProgramDet.Add(ProgramDet)


            Program.Detalles = ListProgramDet

            ' A positive id found for Tran_Voucher under Contabilidad leads to Actualiza;
            ' otherwise Nuevo is called.
            If Program.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Program)
            Else
                Return Erp_Programa_DAO.Nuevo(Program)
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Describes the same accounting entry program as above, registered under the Finanzas module
    ''' instead. Any change to its permission list has to be repeated in the Contabilidad function
    ''' if both should stay identical.
    ''' </summary>
    Public Shared Function Tran_Voucher_Finanzas() As Boolean
        Try
            Dim Program As New Erp_Programa_BE
            Dim ProgramDet As Erp_Programa_BE.DetalleBE
            Dim ListProgramDet As New List(Of Erp_Programa_BE.DetalleBE)

            Program.Codigo = ePrograma.Tran_Voucher
            ' The module is the only field that differs from Tran_Voucher_Contabilidad. This keeps
            ' the lookup key distinct, for example Tran_Voucher under Finanzas as opposed to
            ' Tran_Voucher under Contabilidad.
            Program.IdModulo = eModulo.Finanzas
            Program.Programa = "ASIENTO CONTABLE"
            Program.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Program.Codigo, Program.IdModulo)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Acceso_Lectura
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Agregar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Editar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Imprimir
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Ver
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Eliminar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Exportar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Nuevo
            ListProgramDet.Add(ProgramDet)


            Program.Detalles = ListProgramDet

            ' The update-or-create choice follows the id of the Finanzas pair only. The
            ' Contabilidad record plays no part in it.
            If Program.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Program)
            Else
                Return Erp_Programa_DAO.Nuevo(Program)
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Describes the document maintenance program of the Administrador module, using the five-entry
    ''' maintenance set of read, Agregar, Editar, Ver and Eliminar.
    ''' </summary>
    Public Shared Function Man_Documento_Administrador() As Boolean
        Try
            Dim Program As New Erp_Programa_BE
            Dim ProgramDet As Erp_Programa_BE.DetalleBE
            Dim ListProgramDet As New List(Of Erp_Programa_BE.DetalleBE)

            Program.Codigo = ePrograma.Man_Documento_Administrador
            Program.IdModulo = eModulo.Administrador
            Program.Programa = "MANTENIMIENTO DE DOCUMENTOS"
            ' The key for this lookup is Man_Documento_Administrador under the Administrador
            ' module.
            Program.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Program.Codigo, Program.IdModulo)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Acceso_Lectura
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Agregar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Editar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Ver
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Eliminar
            ListProgramDet.Add(ProgramDet)

            Program.Detalles = ListProgramDet

            ' A positive id leads to Actualiza and any other value to Nuevo, the same as elsewhere
            ' in this class.
            If Program.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Program)
            Else
                Return Erp_Programa_DAO.Nuevo(Program)
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Describes the identity type maintenance program of the Administrador module, with the same
    ''' five maintenance permissions as the document maintenance function.
    ''' </summary>
    Public Shared Function Man_Tipo_Identidad_Administrador() As Boolean
        Try
            Dim Program As New Erp_Programa_BE
            Dim ProgramDet As Erp_Programa_BE.DetalleBE
            Dim ListProgramDet As New List(Of Erp_Programa_BE.DetalleBE)

            Program.Codigo = ePrograma.Man_Tipo_Identidad
            Program.IdModulo = eModulo.Administrador
            Program.Programa = "MANTENIMIENTO DE TIPO DE IDENTIDAD"
            ' The key for this lookup is Man_Tipo_Identidad under Administrador.
            Program.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Program.Codigo, Program.IdModulo)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Acceso_Lectura
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Agregar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Editar
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Ver
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Eliminar
            ListProgramDet.Add(ProgramDet)

            Program.Detalles = ListProgramDet

            ' The update-or-create branch works the same way as in the other functions.
            If Program.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Program)
            Else
                Return Erp_Programa_DAO.Nuevo(Program)
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Describes the report of documents with detraction in Finanzas. Reports here carry only read
    ''' access and Exportar.
    ''' </summary>
    Public Shared Function Rpt_Documentos_Detraccion_Finanzas() As Boolean
        Try
            Dim Program As New Erp_Programa_BE
            Dim ProgramDet As Erp_Programa_BE.DetalleBE
            Dim ListProgramDet As New List(Of Erp_Programa_BE.DetalleBE)

            Program.Codigo = ePrograma.Rpt_Documentos_Detraccion
            Program.IdModulo = eModulo.Finanzas
            Program.Programa = "REPORTE DE DOCUMENTOS CON DETRACCION"
            ' The key for this lookup is Rpt_Documentos_Detraccion under Finanzas.
            Program.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Program.Codigo, Program.IdModulo)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Acceso_Lectura
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Exportar
            ListProgramDet.Add(ProgramDet)

            Program.Detalles = ListProgramDet

            ' The object goes to Actualiza on a positive id and to Nuevo otherwise, with its two
            ' details attached.
            If Program.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Program)
            Else
                Return Erp_Programa_DAO.Nuevo(Program)
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Describes the trial balance report of Contabilidad, registered with the same two report
    ''' permissions, read access and Exportar, as the detraction report.
    ''' </summary>
    Public Shared Function Rpt_Balance_Comprobacion_Contabilidad() As Boolean
        Try
            Dim Program As New Erp_Programa_BE
            Dim ProgramDet As Erp_Programa_BE.DetalleBE
            Dim ListProgramDet As New List(Of Erp_Programa_BE.DetalleBE)

            Program.Codigo = ePrograma.Rpt_Balance_Comprobacion
            Program.IdModulo = eModulo.Contabilidad
            Program.Programa = "REPORTE DE BALANCE DE COMPROBACION"
            ' The key for this lookup is Rpt_Balance_Comprobacion under Contabilidad.
            Program.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Program.Codigo, Program.IdModulo)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Acceso_Lectura
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Exportar
            ListProgramDet.Add(ProgramDet)

            Program.Detalles = ListProgramDet

            If Program.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Program)
            Else
                Return Erp_Programa_DAO.Nuevo(Program)
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Describes the entry posting process of Contabilidad. Its permissions are read access plus
    ''' Mayorizar, a single action entry that belongs only to this program among the functions here.
    ''' </summary>
    Public Shared Function Pro_Mayorizar_Contabilidad() As Boolean
        Try
            Dim Program As New Erp_Programa_BE
            Dim ProgramDet As Erp_Programa_BE.DetalleBE
            Dim ListProgramDet As New List(Of Erp_Programa_BE.DetalleBE)

            Program.Codigo = ePrograma.Pro_Mayorizar
            Program.IdModulo = eModulo.Contabilidad
            Program.Programa = "MAYORIZACION DE ASIENTOS"
            ' The key for this lookup is Pro_Mayorizar under Contabilidad.
            Program.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Program.Codigo, Program.IdModulo)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Acceso_Lectura
            ListProgramDet.Add(ProgramDet)

            ProgramDet = New Erp_Programa_BE.DetalleBE
            ProgramDet.IdAcceso = eTipoAcceso.Mayorizar
            ListProgramDet.Add(ProgramDet)

            Program.Detalles = ListProgramDet

            ' A positive id leads to Actualiza and any other value to Nuevo, returning that call's
            ' Boolean.
            If Program.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Program)
            Else
                Return Erp_Programa_DAO.Nuevo(Program)
            End If

        Catch ex As Exception

            ' As in every function here, only the message text is rethrown inside a new Exception.
            Throw New Exception(ex.Message)

        End Try
    End Function

End Class
