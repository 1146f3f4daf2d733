' Brings the database schema up to date one column at a time. Each shared function asks
' Existe_Campo whether a column is present in a table. Only when the reported value is not above
' zero does it run a single ALTER TABLE through an Enterprise Library SqlDatabase built from
' General.Conexion(). Because the check comes first, calling a function again after it has
' succeeded sends no DDL and just returns True, and no function relies on a column added by
' another. One function works the other way round: it changes the type of an existing column and
' does nothing when that column is absent.
Option Strict Off
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Windows.Forms


Partial Public Class EntityMapper

#Region "API 1.0"


#Region "Consultas API"



    ''' <summary>
    ''' Adds a nullable int CODIGO_PROGRAMACION to DOCUMENTOS_RECEPCION_CABECERA. The Boolean result
    ''' comes from the Integer returned by ExecuteNonQuery, converted implicitly under Option Strict
    ''' Off: any nonzero value gives True and zero gives False.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Programacion_Documentos_Recepcion_Cabecera() As Boolean

        ' Existe_Campo's result is read as a count: anything above zero means the column is
        ' already there, so the method returns True before any ALTER is sent.
        If Existe_Campo("CODIGO_PROGRAMACION", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If

        Dim strSQL As String

        ' No default is given, so every row that exists when this runs holds NULL in the new
        ' column.
        strSQL = "alter table DOCUMENTOS_RECEPCION_CABECERA add CODIGO_PROGRAMACION int"

        Dim totalresult As Integer = 0
        ' A new SqlDatabase is built on each call from General.Conexion(). The library opens and
        ' closes the connection inside ExecuteNonQuery, so no connection is held between these
        ' functions.
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            ' CommandTimeout is measured in seconds. This large value stops a slow ALTER on a big
            ' table from being cut off by the default timeout.
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            ' The implicit Integer-to-Boolean conversion happens here. SQL Server reports -1
            ' affected rows for a DDL statement, and -1 converts to True.
            Return totalresult
        Catch ex As Exception
            ' Only the message text is kept. The SqlException type, error number and stack trace
            ' are dropped, so callers can catch only Exception and read the text.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds FLAG_RECHAZADO as char(1) with default 'N'. The column is nullable and the ALTER has no
    ''' WITH VALUES, so rows present at that moment get NULL, and only later inserts that omit the
    ''' column get 'N'. As a result, a query for FLAG_RECHAZADO = 'N' does not return the older
    ''' rows.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Rechazado_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("FLAG_RECHAZADO", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table DOCUMENTOS_RECEPCION_CABECERA add FLAG_RECHAZADO char(1) default 'N'"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' OBS_RECHAZADO uses the text type. It holds long free text, but SQL Server will not compare
    ''' it with = against a varchar.
    ''' </summary>
    Public Shared Function Campo_Add_Obs_Rechazado_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("OBS_RECHAZADO", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table DOCUMENTOS_RECEPCION_CABECERA add OBS_RECHAZADO text"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' FLAG_ENVIADO on DOCUMENTOS_RECEPCION_PROGRAMACION follows the same char(1) default 'N'
    ''' pattern. Existing rows read NULL, and later inserts that leave the column out read 'N'.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Enviado_Documentos_Recepcion_Programacion() As Boolean

        If Existe_Campo("FLAG_ENVIADO", "DOCUMENTOS_RECEPCION_PROGRAMACION") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table DOCUMENTOS_RECEPCION_PROGRAMACION add FLAG_ENVIADO char(1) default 'N'"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' CODIGO_CONCEPTO on DETALLE_CHEQUERA_ITEM is a nullable int. The ALTER adds no default and no
    ''' foreign key, so nothing in this statement ties it to another table.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Concepto_Detalle_Chequera_Item() As Boolean

        If Existe_Campo("CODIGO_CONCEPTO", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table DETALLE_CHEQUERA_ITEM add CODIGO_CONCEPTO int"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' PARTIDA is varchar(30). Under SQL Server's default settings, storing a longer value later
    ''' raises a truncation error rather than cutting the value short.
    ''' </summary>
    Public Shared Function Campo_Add_Partida_Detalle_Chequera_Item() As Boolean

        If Existe_Campo("PARTIDA", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table DETALLE_CHEQUERA_ITEM add PARTIDA varchar(30)"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' The table name appears twice, once in the Existe_Campo call and once in the ALTER text. Both
    ''' must be edited together, or the check would look at a different table than the one the ALTER
    ''' changes.
    ''' </summary>
    Public Shared Function Campo_Add_Id_Color_M_Estados() As Boolean

        If Existe_Campo("ID_COLOR", "M_ESTADOS") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table M_ESTADOS add ID_COLOR int"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Adds IDAUDITORIA to M_ESTADOS. Sibling functions add a column of the same name and int type
    ''' to DOCUMENTOS_RECEPCION_PROGRAMACION, CABECERA_PROVISION, CABECERA_CHEQUERA and
    ''' DETALLE_CHEQUERA. Each has its own existence check, so the column being present on one table
    ''' says nothing about the others.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Estados() As Boolean

        If Existe_Campo("IDAUDITORIA", "M_ESTADOS") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table M_ESTADOS add IDAUDITORIA int"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the int IDAUDITORIA to DOCUMENTOS_RECEPCION_PROGRAMACION with no default, so rows that
    ''' already exist start as NULL.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Documentos_Recepcion_Programacion() As Boolean

        If Existe_Campo("IDAUDITORIA", "DOCUMENTOS_RECEPCION_PROGRAMACION") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table DOCUMENTOS_RECEPCION_PROGRAMACION add IDAUDITORIA int"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' OBS_PROCESADO is a second text column on DOCUMENTOS_RECEPCION_CABECERA, next to
    ''' OBS_RECHAZADO. The two are checked and added independently, so either one can exist without
    ''' the other.
    ''' </summary>
    Public Shared Function Campo_Add_Obs_Procesado_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("OBS_PROCESADO", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table DOCUMENTOS_RECEPCION_CABECERA add OBS_PROCESADO text"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' OBS_APROBADO on CABECERA_PROVISION is also of type text, so it has the same comparison
    ''' limits as the other observation columns.
    ''' </summary>
    Public Shared Function Campo_Add_Obs_Aprobado_Cabecera_Provision() As Boolean

        If Existe_Campo("OBS_APROBADO", "CABECERA_PROVISION") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table CABECERA_PROVISION add OBS_APROBADO text"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the int IDAUDITORIA to CABECERA_PROVISION with no default; existing provisions read
    ''' NULL until something writes it.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Provision() As Boolean

        If Existe_Campo("IDAUDITORIA", "CABECERA_PROVISION") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table CABECERA_PROVISION add IDAUDITORIA int"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' SECUENCIA_PROYECTO is an int. NUMERACION_PROYECTO on the same table is added further down as
    ''' varchar(30). They are separate columns with separate checks.
    ''' </summary>
    Public Shared Function Campo_Add_Secuencia_Proyecto_Documentos_Recepcion_Programacion() As Boolean

        If Existe_Campo("SECUENCIA_PROYECTO", "DOCUMENTOS_RECEPCION_PROGRAMACION") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table DOCUMENTOS_RECEPCION_PROGRAMACION add SECUENCIA_PROYECTO int"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' decimal(12,2) stores 12 digits, two of them after the point, so the largest value is
    ''' 9999999999.99. A larger amount makes the insert or update fail with an arithmetic overflow
    ''' error.
    ''' </summary>
    Public Shared Function Campo_Add_Neto_Pagar_Soles_Cabecera_Provision() As Boolean

        If Existe_Campo("NETO_PAGAR_SOLES", "CABECERA_PROVISION") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table CABECERA_PROVISION add NETO_PAGAR_SOLES decimal(12,2)"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Dollar counterpart on CABECERA_PROVISION with the same decimal(12,2) range. Like the soles
    ''' column, it starts as NULL on rows that already exist.
    ''' </summary>
    Public Shared Function Campo_Add_Neto_Pagar_Dolares_Cabecera_Provision() As Boolean

        If Existe_Campo("NETO_PAGAR_DOLARES", "CABECERA_PROVISION") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table CABECERA_PROVISION add NETO_PAGAR_DOLARES decimal(12,2)"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' The same pair of net amount columns is also added to DOCUMENTOS_RECEPCION_CABECERA. Each
    ''' table is checked on its own, so having the columns on CABECERA_PROVISION does not skip this
    ''' ALTER.
    ''' </summary>
    Public Shared Function Campo_Add_Neto_Pagar_Soles_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("NETO_PAGAR_SOLES", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table DOCUMENTOS_RECEPCION_CABECERA add NETO_PAGAR_SOLES decimal(12,2)"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the nullable decimal(12,2) dollar amount to DOCUMENTOS_RECEPCION_CABECERA, matching the
    ''' soles column added just above.
    ''' </summary>
    Public Shared Function Campo_Add_Neto_Pagar_Dolares_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("NETO_PAGAR_DOLARES", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table DOCUMENTOS_RECEPCION_CABECERA add NETO_PAGAR_DOLARES decimal(12,2)"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' NUMERACION_PROYECTO is varchar(30), unlike the int SECUENCIA_PROYECTO. Values here are
    ''' strings of at most 30 characters.
    ''' </summary>
    Public Shared Function Campo_Add_Numeracion_Proyecto_Documentos_Recepcion_Programacion() As Boolean

        If Existe_Campo("NUMERACION_PROYECTO", "DOCUMENTOS_RECEPCION_PROGRAMACION") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table DOCUMENTOS_RECEPCION_PROGRAMACION add NUMERACION_PROYECTO varchar(30)"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds the int IDAUDITORIA to the header table CABECERA_CHEQUERA; the detail table gets its
    ''' own copy in the next function.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Chequera() As Boolean

        If Existe_Campo("IDAUDITORIA", "CABECERA_CHEQUERA") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table CABECERA_CHEQUERA add IDAUDITORIA int"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to DETALLE_CHEQUERA, separate from the column on CABECERA_CHEQUERA. Adding
    ''' one does not add the other.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Detalle_Chequera() As Boolean

        If Existe_Campo("IDAUDITORIA", "DETALLE_CHEQUERA") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table DETALLE_CHEQUERA add IDAUDITORIA int"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' The table is written in lowercase here, in both the existence check and the ALTER. The two
    ''' spellings must stay alike so the check looks at the table the ALTER changes.
    ''' </summary>
    Public Shared Function Campo_Add_Responsable_Proyecto_Proyectos() As Boolean

        If Existe_Campo("RESPONSABLE_PROYECTO", "proyectos") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table proyectos add RESPONSABLE_PROYECTO varchar(150)"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' APRUEBA_PROGRAMACION_PAGOS is varchar(150), the same size as RESPONSABLE_PROYECTO,
    ''' ENTREGA_PROGRAMACION_PAGOS and RECIBE_PROGRAMACION_PAGOS on proyectos.
    ''' </summary>
    Public Shared Function Campo_Add_Aprueba_Programacion_Pagos_Proyectos() As Boolean

        If Existe_Campo("APRUEBA_PROGRAMACION_PAGOS", "proyectos") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table proyectos add APRUEBA_PROGRAMACION_PAGOS varchar(150)"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Adds ENTREGA_PROGRAMACION_PAGOS as a nullable varchar(150) on proyectos; existing projects
    ''' hold NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Entrega_Programacion_Pagos_Proyectos() As Boolean

        If Existe_Campo("ENTREGA_PROGRAMACION_PAGOS", "proyectos") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table proyectos add ENTREGA_PROGRAMACION_PAGOS varchar(150)"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds RECIBE_PROGRAMACION_PAGOS as a nullable varchar(150) on proyectos, checked
    ''' independently of the other varchar(150) project columns.
    ''' </summary>
    Public Shared Function Campo_Add_Recibe_Programacion_Pagos_Proyectos() As Boolean

        If Existe_Campo("RECIBE_PROGRAMACION_PAGOS", "proyectos") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table proyectos add RECIBE_PROGRAMACION_PAGOS varchar(150)"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' FECHA_INICIO is a datetime, which holds both the date and the time of day. Existing projects
    ''' get NULL because no default is given.
    ''' </summary>
    Public Shared Function Campo_Add_Fecha_Inicio_Proyectos() As Boolean

        If Existe_Campo("FECHA_INICIO", "proyectos") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table proyectos add FECHA_INICIO datetime"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Unlike the others, this function changes an existing column. If Existe_Campo reports zero,
    ''' the column is absent and the function returns True without doing anything.
    ''' </summary>
    Public Shared Function Campo_Update_Codigo_Auxiliar_Detalle_Provision() As Boolean

        If Existe_Campo("CODIGO_AUXILIAR", "DETALLE_PROVISION") = 0 Then
            Return True
        End If


        Dim strSQL As String

        ' Sets CODIGO_AUXILIAR to varchar(20). The statement runs every time the column exists,
        ' even if it is already varchar(20), because only existence is checked, not the current
        ' type. If a stored value is longer than 20 characters, SQL Server rejects the change, and
        ' the error comes back as an Exception.
        strSQL = "alter table DETALLE_PROVISION alter column CODIGO_AUXILIAR varchar(20)"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' FLAG_OPAGO on DOCUMENTOS follows the char(1) default 'N' pattern. Rows present before the
    ''' ALTER keep NULL, and only later inserts that omit the column get 'N'.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_OPago_Documentos() As Boolean

        If Existe_Campo("FLAG_OPAGO", "DOCUMENTOS") > 0 Then
            Return True
        End If

        Dim strSQL As String

        strSQL = "alter table DOCUMENTOS add FLAG_OPAGO char(1) default 'N'"

        Dim totalresult As Integer = 0
        Dim db As New SqlDatabase(General.Conexion())
        Dim Cmd As DbCommand

        Cmd = db.GetSqlStringCommand(strSQL)

        Try
            Cmd.CommandTimeout = 100000000
            totalresult = db.ExecuteNonQuery(Cmd)
            Return totalresult
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

#End Region

End Class
