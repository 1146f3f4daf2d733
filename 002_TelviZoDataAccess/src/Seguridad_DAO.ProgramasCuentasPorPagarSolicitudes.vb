' Registers access-controlled programs in the program catalog and keeps each one up to date. Every
' public function describes one program with a code, a module, a display name and the list of
' access types that users can be granted on it. Each function first asks
' Erp_Programa_DAO.Obtener_IdPrograma whether that code and module pair already has a record. It
' then passes the whole description to Erp_Programa_DAO.Actualiza when the id is positive, or to
' Erp_Programa_DAO.Nuevo when it is not. The functions share no state, so they can be called in
' any order and called again.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Security.Cryptography

Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones
Imports TelviZo.BusinessEntities.General
Imports SPM

Partial Public Class Seguridad_DAO

#Region "Accesos"
    ''' <summary>
    ''' Registers the Finanzas query of pending payables with four accesses: consult, print,
    ''' read-only control and export query. It returns whatever Boolean the update or insert call
    ''' reports.
    ''' </summary>
    Public Shared Function Con_Pendiente_x_Pagar_Finanzas() As Boolean
        Try
            ' Obj carries the header and objDe the current access row. obj_ls_de collects the rows
            ' and is handed over as Obj.Detalles.
            Dim Obj As New Erp_Programa_BE
            Dim objDe As Erp_Programa_BE.DetalleBE
            Dim obj_ls_de As New List(Of Erp_Programa_BE.DetalleBE)

            'ENCABEZADO
            Obj.Codigo = ePrograma.PROG_CONSULTA_PENDIENTE_X_PAGAR
            Obj.IdModulo = eModulo.FINANZAS
            Obj.Programa = "CONSULTA DE PENDIENTES POR PAGAR"
            ' The lookup is keyed on both code and module. The result decides below whether this
            ' is an update or an insert. For example, a returned 12 leads to Actualiza with
            ' IdPrograma = 12, and a returned 0 leads to Nuevo.
            Obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Obj.Codigo, Obj.IdModulo)

            ''DETALLE/ACCESOS
            'CONSULTAR
            objDe = New Erp_Programa_BE.DetalleBE
            ' Only IdAcceso is set on each access row. Every other DetalleBE field keeps its
            ' default value.
            objDe.IdAcceso = eTipoAcceso.Consultar
            ' objDe is assigned a fresh DetalleBE before each Add. Because of that, the list holds
            ' separate objects and a later assignment does not change an entry that was already
            ' added.
            obj_ls_de.Add(objDe)

            'IMPRIMIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Imprimir
            obj_ls_de.Add(objDe)

            'CONTROL DE SOLO LECTURA 
            'NO PUEDE ACCEDER A CELDAS Y/O TABLAS DONDE SE  VEA EL PRECIO DE COSTO DE UN PRODUCTO/MONTOS 
            objDe = New Erp_Programa_BE.DetalleBE
            ' With this access the user keeps the screen but is blocked from cells or tables that
            ' show product cost prices or amounts, as the Spanish comment above states.
            objDe.IdAcceso = eTipoAcceso.Control_de_Solo_Lectura
            obj_ls_de.Add(objDe)

            'EXPORTAR CONSULTA
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Exportar_Consulta
            obj_ls_de.Add(objDe)

            ' The list is attached only after every row has been added, so the DAO call below
            ' receives the complete set of accesses in the order they were added.
            Obj.Detalles = obj_ls_de

            ' Any id of zero or less counts as "not registered yet". Running the function a second
            ' time therefore updates the record and does not insert a duplicate.
            If Obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Obj)
            Else
                Return Erp_Programa_DAO.Nuevo(Obj)
            End If

        Catch ex As Exception
            ' A plain Exception is raised that carries only the original message text. Callers
            ' cannot catch the original exception type, and the inner stack trace is not attached.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the Finanzas sub-contract query with the same four accesses as the
    ''' pending-payables query: consult, print, read-only control and export query.
    ''' </summary>
    Public Shared Function Con_Sub_Contrato_Finanzas() As Boolean
        Try
            Dim Obj As New Erp_Programa_BE
            Dim objDe As Erp_Programa_BE.DetalleBE
            Dim obj_ls_de As New List(Of Erp_Programa_BE.DetalleBE)

            'ENCABEZADO
            Obj.Codigo = ePrograma.PROG_CONSULTA_SUB_CONTRATO
            Obj.IdModulo = eModulo.FINANZAS
            Obj.Programa = "CONSULTA DE SUB CONTRATOS"
            ' Uses the same code and module lookup as the other functions. A positive id here
            ' means this program already exists under FINANZAS.
            Obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Obj.Codigo, Obj.IdModulo)

            ''DETALLE/ACCESOS
            'CONSULTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Consultar
            obj_ls_de.Add(objDe)

            'IMPRIMIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Imprimir
            obj_ls_de.Add(objDe)

            'CONTROL DE SOLO LECTURA 
            'NO PUEDE ACCEDER A CELDAS Y/O TABLAS DONDE SE  VEA EL PRECIO DE COSTO DE UN PRODUCTO/MONTOS 
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Control_de_Solo_Lectura
            obj_ls_de.Add(objDe)

            'EXPORTAR CONSULTA
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Exportar_Consulta
            obj_ls_de.Add(objDe)

            ' Hands over the four-row access list built above.
            Obj.Detalles = obj_ls_de

            ' Chooses update or insert by the id sign, in the same way as every other function
            ' here.
            If Obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Obj)
            Else
                Return Erp_Programa_DAO.Nuevo(Obj)
            End If

        Catch ex As Exception
            ' Passes on only the message of the failure from the lookup, the update or the insert.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the Finanzas query of payable account statements with consult, print, read-only
    ''' control and export query.
    ''' </summary>
    Public Shared Function Con_Estado_Cuenta_x_Pagar_Finanzas() As Boolean
        Try
            Dim Obj As New Erp_Programa_BE
            Dim objDe As Erp_Programa_BE.DetalleBE
            Dim obj_ls_de As New List(Of Erp_Programa_BE.DetalleBE)

            'ENCABEZADO
            Obj.Codigo = ePrograma.PROG_CONSULTA_ESTADO_CUENTA_X_PAGAR
            Obj.IdModulo = eModulo.FINANZAS
            Obj.Programa = "CONSULTA DE ESTADOS DE CUENTA POR PAGAR"
            ' The code and module pair identifies the record. Changing either value would make
            ' this function look up, and possibly insert, a different program.
            Obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Obj.Codigo, Obj.IdModulo)

            ''DETALLE/ACCESOS
            'CONSULTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Consultar
            obj_ls_de.Add(objDe)

            'IMPRIMIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Imprimir
            obj_ls_de.Add(objDe)

            'CONTROL DE SOLO LECTURA 
            'NO PUEDE ACCEDER A CELDAS Y/O TABLAS DONDE SE  VEA EL PRECIO DE COSTO DE UN PRODUCTO/MONTOS 
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Control_de_Solo_Lectura
            obj_ls_de.Add(objDe)

            'EXPORTAR CONSULTA
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Exportar_Consulta
            obj_ls_de.Add(objDe)

            ' Four access rows are attached, matching the other Finanzas queries in this file.
            Obj.Detalles = obj_ls_de

            If Obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Obj)
            Else
                Return Erp_Programa_DAO.Nuevo(Obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the Finanzas query of expenses to be accounted for. Its list has three accesses:
    ''' consult, print and read-only control. Unlike the three Finanzas queries above, it has no
    ''' export-query access.
    ''' </summary>
    Public Shared Function Con_Egreso_Rendir_Finanzas() As Boolean
        Try
            Dim Obj As New Erp_Programa_BE
            Dim objDe As Erp_Programa_BE.DetalleBE
            Dim obj_ls_de As New List(Of Erp_Programa_BE.DetalleBE)

            'ENCABEZADO
            Obj.Codigo = ePrograma.PROG_CONSULTA_EGRESOS_RENDIR
            Obj.IdModulo = eModulo.FINANZAS
            Obj.Programa = "CONSULTA DE EGRESOS A RENDIR"
            ' A positive id sends the three-row list to Actualiza. Otherwise Nuevo creates the
            ' program.
            Obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Obj.Codigo, Obj.IdModulo)

            ''DETALLE/ACCESOS
            'CONSULTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Consultar
            obj_ls_de.Add(objDe)

            'IMPRIMIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Imprimir
            obj_ls_de.Add(objDe)

            'CONTROL DE SOLO LECTURA 
            'NO PUEDE ACCEDER A CELDAS Y/O TABLAS DONDE SE  VEA EL PRECIO DE COSTO DE UN PRODUCTO/MONTOS 
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Control_de_Solo_Lectura
            obj_ls_de.Add(objDe)

            ' Only three rows are attached here, so export query is not among the accesses this
            ' function hands to the DAO.
            Obj.Detalles = obj_ls_de

            If Obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Obj)
            Else
                Return Erp_Programa_DAO.Nuevo(Obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the sales ranking query under the point-of-sale module. It has the shortest list
    ''' in the file, with two accesses: consult and print.
    ''' </summary>
    Public Shared Function Con_Ranking_Venta_Punto_Venta() As Boolean
        Try
            Dim Obj As New Erp_Programa_BE
            Dim objDe As Erp_Programa_BE.DetalleBE
            Dim obj_ls_de As New List(Of Erp_Programa_BE.DetalleBE)

            'ENCABEZADO
            Obj.Codigo = ePrograma.PROG_CONSULTA_RANKING_VENTAS
            ' This is the only program in the file under PUNTO_DE_VENTAS, so its id lookup is
            ' scoped to that module.
            Obj.IdModulo = eModulo.PUNTO_DE_VENTAS
            Obj.Programa = "CONSULTA DE RANKING DE VENTAS"
            Obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Obj.Codigo, Obj.IdModulo)

            ''DETALLE/ACCESOS
            'CONSULTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Consultar
            obj_ls_de.Add(objDe)

            'IMPRIMIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Imprimir
            obj_ls_de.Add(objDe)

            ' Two rows are attached: consult and print.
            Obj.Detalles = obj_ls_de

            If Obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Obj)
            Else
                Return Erp_Programa_DAO.Nuevo(Obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the maintenance screen for work areas under LOGISTICA. It has five accesses:
    ''' consult, new, edit, print and read-only control, with no annul or export.
    ''' </summary>
    Public Shared Function Man_Area_Trabajo_Compras() As Boolean
        Try
            Dim Obj As New Erp_Programa_BE
            Dim objDe As Erp_Programa_BE.DetalleBE
            Dim obj_ls_de As New List(Of Erp_Programa_BE.DetalleBE)

            'ENCABEZADO
            Obj.Codigo = ePrograma.SEG_MAN_AREAS_TRABAJO
            Obj.IdModulo = eModulo.LOGISTICA
            Obj.Programa = "MANTENIMIENTO DE LAS AREAS DE TRABAJO"
            ' The code comes from the SEG_MAN group of the program enumeration, but the module
            ' used for both lookup and saving is LOGISTICA.
            Obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Obj.Codigo, Obj.IdModulo)

            ''DETALLE/ACCESOS
            'CONSULTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Consultar
            obj_ls_de.Add(objDe)

            'NUEVO
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Nuevo
            obj_ls_de.Add(objDe)

            'EDITAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Editar
            obj_ls_de.Add(objDe)

            'IMPRIMIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Imprimir
            obj_ls_de.Add(objDe)

            'CONTROL DE SOLO LECTURA
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Control_de_Solo_Lectura
            obj_ls_de.Add(objDe)

            ' Five rows are attached, in the order consult, new, edit, print and read-only
            ' control.
            Obj.Detalles = obj_ls_de

            If Obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Obj)
            Else
                Return Erp_Programa_DAO.Nuevo(Obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the request-entry transaction under CONTROL_DE_OBRAS with nine accesses. These add
    ''' annul, associate to contracts, export and request control to the basic consult, new, edit,
    ''' print and read-only set.
    ''' </summary>
    Public Shared Function Tran_Solicitud_Obra() As Boolean
        Try
            Dim Obj As New Erp_Programa_BE
            Dim objDe As Erp_Programa_BE.DetalleBE
            Dim obj_ls_de As New List(Of Erp_Programa_BE.DetalleBE)

            'ENCABEZADO
            Obj.Codigo = ePrograma.SOLICITUD_OBRA
            ' The code SOLICITUD_OBRA is also used by Tran_Solicitud_Compras. Only this module
            ' value makes the lookup return a different id, so the two functions keep separate
            ' records.
            Obj.IdModulo = eModulo.CONTROL_DE_OBRAS
            Obj.Programa = "REGISTRO DE SOLICITUDES"
            Obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Obj.Codigo, Obj.IdModulo)

            ''DETALLE/ACCESOS
            'CONSULTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Consultar
            obj_ls_de.Add(objDe)

            'NUEVO
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Nuevo
            obj_ls_de.Add(objDe)

            'EDITAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Editar
            obj_ls_de.Add(objDe)

            'ANULAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Anular
            obj_ls_de.Add(objDe)

            'IMPRIMIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Imprimir
            obj_ls_de.Add(objDe)

            'CONTROL DE SOLO LECTURA
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Control_de_Solo_Lectura
            obj_ls_de.Add(objDe)

            'ASOCIAR A CONTRATOS
            objDe = New Erp_Programa_BE.DetalleBE
            ' Linking requests to contracts is granted separately from editing them.
            objDe.IdAcceso = eTipoAcceso.Asociar_a_Contratos
            obj_ls_de.Add(objDe)

            'EXPORTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Exportar
            obj_ls_de.Add(objDe)

            'CONTROL DE SOLICITUDES
            objDe = New Erp_Programa_BE.DetalleBE
            ' Request control is the ninth and last access added, after export.
            objDe.IdAcceso = eTipoAcceso.Control_de_Solicitudes
            obj_ls_de.Add(objDe)

            Obj.Detalles = obj_ls_de

            ' The id check is the same as in the other functions. Here it applies to the
            ' CONTROL_DE_OBRAS copy of the request program.
            If Obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Obj)
            Else
                Return Erp_Programa_DAO.Nuevo(Obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the same request-entry program as Tran_Solicitud_Obra under LOGISTICA. It uses the
    ''' same code, display name and nine accesses in the same order.
    ''' </summary>
    Public Shared Function Tran_Solicitud_Compras() As Boolean
        Try
            Dim Obj As New Erp_Programa_BE
            Dim objDe As Erp_Programa_BE.DetalleBE
            Dim obj_ls_de As New List(Of Erp_Programa_BE.DetalleBE)

            'ENCABEZADO
            Obj.Codigo = ePrograma.SOLICITUD_OBRA
            ' LOGISTICA is the only header value that differs from Tran_Solicitud_Obra. For
            ' example, if the obra record has id 40, this lookup still returns 0 until a LOGISTICA
            ' record exists, and so Nuevo runs.
            Obj.IdModulo = eModulo.LOGISTICA
            ' The display name matches the obra version exactly, so only the module tells the two
            ' entries apart.
            Obj.Programa = "REGISTRO DE SOLICITUDES"
            Obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Obj.Codigo, Obj.IdModulo)

            ''DETALLE/ACCESOS
            'CONSULTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Consultar
            obj_ls_de.Add(objDe)

            'NUEVO
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Nuevo
            obj_ls_de.Add(objDe)

            'EDITAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Editar
            obj_ls_de.Add(objDe)

            'ANULAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Anular
            obj_ls_de.Add(objDe)

            'IMPRIMIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Imprimir
            obj_ls_de.Add(objDe)

            'CONTROL DE SOLO LECTURA
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Control_de_Solo_Lectura
            obj_ls_de.Add(objDe)

            'ASOCIAR A CONTRATOS
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Asociar_a_Contratos
            obj_ls_de.Add(objDe)

            'EXPORTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Exportar
            obj_ls_de.Add(objDe)

            'CONTROL DE SOLICITUDES
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Control_de_Solicitudes
            obj_ls_de.Add(objDe)

            Obj.Detalles = obj_ls_de

            ' Whether this updates or inserts depends only on the LOGISTICA lookup, never on the
            ' obra record.
            If Obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Obj)
            Else
                Return Erp_Programa_DAO.Nuevo(Obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the Finanzas transaction for checks, receipts, manager's checks and bulk payments.
    ''' It has the longest list in the file, with ten accesses.
    ''' </summary>
    Public Shared Function Tran_Chequera_Cheque_Recibo_Finanzas() As Boolean
        Try
            Dim Obj As New Erp_Programa_BE
            Dim objDe As Erp_Programa_BE.DetalleBE
            Dim obj_ls_de As New List(Of Erp_Programa_BE.DetalleBE)

            'ENCABEZADO
            Obj.Codigo = ePrograma.PROG_TRANSACCION_CHEQUERA_CHEQUE_RECIBO_FINANZAS
            Obj.IdModulo = eModulo.FINANZAS
            Obj.Programa = "REGISTRO DE CHEQUES/RECIBOS/CHEQUES DE GERENCIA/PAGOS MASIVOS"
            Obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Obj.Codigo, Obj.IdModulo)

            ''DETALLE/ACCESOS
            'CONSULTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Consultar
            obj_ls_de.Add(objDe)

            'NUEVO
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Nuevo
            obj_ls_de.Add(objDe)

            'EDITAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Editar
            obj_ls_de.Add(objDe)

            'ANULAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Anular
            obj_ls_de.Add(objDe)

            'IMPRIMIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Imprimir
            obj_ls_de.Add(objDe)

            'CONTROL DE SOLO LECTURA
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Control_de_Solo_Lectura
            obj_ls_de.Add(objDe)

            'CIERRE ADM
            objDe = New Erp_Programa_BE.DetalleBE
            ' Administrative closing is granted as its own access, separate from edit and annul.
            objDe.IdAcceso = eTipoAcceso.Cierre_ADM
            obj_ls_de.Add(objDe)

            'EXPORTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Exportar
            obj_ls_de.Add(objDe)

            'AUTORIZACION PARA EXTORNO
            objDe = New Erp_Programa_BE.DetalleBE
            ' Authorization for reversals is a separate access from the general authorize access
            ' added next.
            objDe.IdAcceso = eTipoAcceso.Autorizacion_Extorno
            obj_ls_de.Add(objDe)

            'AUTORIZAR
            objDe = New Erp_Programa_BE.DetalleBE
            ' Authorize is the tenth access added.
            objDe.IdAcceso = eTipoAcceso.Autorizar
            obj_ls_de.Add(objDe)

            ' All ten rows are attached before the save call.
            Obj.Detalles = obj_ls_de

            If Obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Obj)
            Else
                Return Erp_Programa_DAO.Nuevo(Obj)
            End If

        Catch ex As Exception
            ' Only the message of the failure is passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the request-reception program under LOGISTICA. It has seven accesses: consult,
    ''' print, read-only control, export, notify lost request, receive and receive earlier requests.
    ''' </summary>
    Public Shared Function Tran_Solicitud_Recepcion_Compras() As Boolean
        Try
            Dim Obj As New Erp_Programa_BE
            Dim objDe As Erp_Programa_BE.DetalleBE
            Dim obj_ls_de As New List(Of Erp_Programa_BE.DetalleBE)

            'ENCABEZADO
            Obj.Codigo = ePrograma.SOLICITUD_OBRA_RECEPCION
            ' The code SOLICITUD_OBRA_RECEPCION is shared with Tran_Solicitud_Recepcion_Obra. The
            ' module is what separates the two records.
            Obj.IdModulo = eModulo.LOGISTICA
            Obj.Programa = "RECEPCION DE SOLICITUDES"
            Obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Obj.Codigo, Obj.IdModulo)

            ''DETALLE/ACCESOS
            'CONSULTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Consultar
            obj_ls_de.Add(objDe)

            'IMPRIMIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Imprimir
            obj_ls_de.Add(objDe)

            'CONTROL DE SOLO LECTURA
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Control_de_Solo_Lectura
            obj_ls_de.Add(objDe)

            'EXPORTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Exportar
            obj_ls_de.Add(objDe)

            'NOTIFICAR DONDE SE PIERDE UNA SOLICITUD COMPLETAMENTE
            objDe = New Erp_Programa_BE.DetalleBE
            ' This access covers flagging where a request is completely lost, as the Spanish
            ' comment above says.
            objDe.IdAcceso = eTipoAcceso.Notificar_Solicitud_Perdida
            obj_ls_de.Add(objDe)

            'RECIBIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Recibir
            obj_ls_de.Add(objDe)

            'RECIBIR ANTERIORES
            objDe = New Erp_Programa_BE.DetalleBE
            ' Receiving earlier requests is granted separately from the plain receive access added
            ' just before.
            objDe.IdAcceso = eTipoAcceso.Tran_Solicitud_Recibir_Anteriores
            obj_ls_de.Add(objDe)

            Obj.Detalles = obj_ls_de

            ' The update or insert decision uses the LOGISTICA id only.
            If Obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Obj)
            Else
                Return Erp_Programa_DAO.Nuevo(Obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the same reception program as Tran_Solicitud_Recepcion_Compras under
    ''' CONTROL_DE_OBRAS, with the same seven accesses in the same order.
    ''' </summary>
    Public Shared Function Tran_Solicitud_Recepcion_Obra() As Boolean
        Try
            Dim Obj As New Erp_Programa_BE
            Dim objDe As Erp_Programa_BE.DetalleBE
            Dim obj_ls_de As New List(Of Erp_Programa_BE.DetalleBE)

            'ENCABEZADO
            Obj.Codigo = ePrograma.SOLICITUD_OBRA_RECEPCION
            ' This module is the only header difference from the LOGISTICA reception function, so
            ' it gets its own id and its own access set.
            Obj.IdModulo = eModulo.CONTROL_DE_OBRAS
            Obj.Programa = "RECEPCION DE SOLICITUDES"
            Obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Obj.Codigo, Obj.IdModulo)

            ''DETALLE/ACCESOS
            'CONSULTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Consultar
            obj_ls_de.Add(objDe)

            'IMPRIMIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Imprimir
            obj_ls_de.Add(objDe)

            'CONTROL DE SOLO LECTURA
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Control_de_Solo_Lectura
            obj_ls_de.Add(objDe)

            'EXPORTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Exportar
            obj_ls_de.Add(objDe)

            'NOTIFICAR DONDE SE PIERDE UNA SOLICITUD COMPLETAMENTE
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Notificar_Solicitud_Perdida
            obj_ls_de.Add(objDe)

            'RECIBIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Recibir
            obj_ls_de.Add(objDe)

            'RECIBIR ANTERIORES
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Tran_Solicitud_Recibir_Anteriores
            obj_ls_de.Add(objDe)

            ' Seven rows are attached, matching the LOGISTICA reception program.
            Obj.Detalles = obj_ls_de

            If Obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Obj)
            Else
                Return Erp_Programa_DAO.Nuevo(Obj)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Registers the Finanzas expense-voucher transaction with seven accesses: consult, new, edit,
    ''' annul, print, read-only control and export.
    ''' </summary>
    Public Shared Function Tran_Voucher_Egreso_Finanzas() As Boolean
        Try
            Dim Obj As New Erp_Programa_BE
            Dim objDe As Erp_Programa_BE.DetalleBE
            Dim obj_ls_de As New List(Of Erp_Programa_BE.DetalleBE)

            'ENCABEZADO
            Obj.Codigo = ePrograma.PROG_TRANSACCION_VOUCHER_EGRESO_FINANZAS
            Obj.IdModulo = eModulo.FINANZAS
            Obj.Programa = "REGISTRO DE VOUCHERS DE EGRESO"
            ' A positive id makes Actualiza receive the seven-row list below. An id of 0 or less
            ' creates the voucher program through Nuevo.
            Obj.IdPrograma = Erp_Programa_DAO.Obtener_IdPrograma(Obj.Codigo, Obj.IdModulo)

            ''DETALLE/ACCESOS
            'CONSULTAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Consultar
            obj_ls_de.Add(objDe)

            'NUEVO
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Nuevo
            obj_ls_de.Add(objDe)

            'EDITAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Editar
            obj_ls_de.Add(objDe)

            'ANULAR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Anular
            obj_ls_de.Add(objDe)

            'IMPRIMIR
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Imprimir
            obj_ls_de.Add(objDe)

            'CONTROL DE SOLO LECTURA
            objDe = New Erp_Programa_BE.DetalleBE
            objDe.IdAcceso = eTipoAcceso.Control_de_Solo_Lectura
            obj_ls_de.Add(objDe)

            'EXPORTAR
            objDe = New Erp_Programa_BE.DetalleBE
            ' Export is the last access. This program has no authorize, closing or reversal
            ' accesses, unlike the check and receipt transaction.
            objDe.IdAcceso = eTipoAcceso.Exportar
            obj_ls_de.Add(objDe)

            Obj.Detalles = obj_ls_de

            ' The result of this branch is the Boolean returned to the caller.
            If Obj.IdPrograma > 0 Then
                Return Erp_Programa_DAO.Actualiza(Obj)
            Else
                Return Erp_Programa_DAO.Nuevo(Obj)
            End If

        Catch ex As Exception
            ' Only the message of the failure is passed on, as in every function in this file.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
