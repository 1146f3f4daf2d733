' Reads and writes automatic accounts (table cuenta_automatica) and their per-plan assignment to a
' chart account (table plan_contable_cuenta_automatica). Each method opens its own SqlDatabase on
' General.Conexion, so no state is shared between calls. The numbered Cuenta_Automatica_N
' functions seed fixed rows by calling Contar_Registro and then Nuevo. Listar_Todos_Detalles and
' Obtener_Detalles read the assignments, and Actualiza_Detalles replaces them. Both write paths
' first obtain an audit id from Auditoria_DAO and record an audit movement inside the same
' transaction as the data change. They commit only when the final statement affects exactly one
' row.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities

Public Class Cuenta_Automatica_DAO

#Region "Detallado"

    ''' <summary>
    ''' Returns one row per automatic account for the given plan: its id and name, the assigned
    ''' chart account and that account's description. IdPlanContable and Anio come back as columns
    ''' so the caller gets a complete row even where nothing is assigned yet.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal IdPlanContable As Integer, ByVal Anio As Integer) As DataTable
        ' The plan filter sits in the first LEFT JOIN's ON clause, not in WHERE, so unassigned
        ' automatic accounts are kept with NULL b columns. For those rows the WHERE falls back
        ' through both ISNULLs to the requested plan id and compares it with itself, so they
        ' always pass. For example, with three automatic accounts and one assigned in plan 5,
        ' three rows return, and two of them have cuenta '' and idauditoria 0. Their codigo_estado
        ' stays NULL because it has no ISNULL. Integer arguments are concatenated as literals;
        ' only string values elsewhere go through parameters.
        Dim strSql As String = "SELECT a.idcuentaauto,a.cuenta_automatica," & _
                               "c.descripcion," & _
                               "ISNULL(b.cuenta,'') AS cuenta," & _
                               "ISNULL(b.idplancontable," & IdPlanContable & ") AS idplancontable," & _
                               "b.codigo_estado," & _
                               "ISNULL(b.idauditoria,0) AS idauditoria," & _
                               Anio & " AS anio " & _
                               "FROM cuenta_automatica a " & _
                               "LEFT JOIN plan_contable_cuenta_automatica b ON a.idcuentaauto=b.idcuentaauto AND b.idplancontable='" & IdPlanContable & "' " & _
                               "LEFT JOIN plan_contable c ON b.idplancontable=c.idplancontable AND b.cuenta=c.cuenta " & _
                               "WHERE ISNULL(b.idplancontable,ISNULL(c.idplancontable,'" & IdPlanContable & "'))='" & IdPlanContable & "'"

        ' A new SqlDatabase on the shared connection string is built per call, and the Enterprise
        ' Library opens and closes the connection around each Execute call.
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strSql)

        Try
            ' CommandTimeout is in seconds, so this value lets a slow query run far longer than
            ' the ADO.NET default before it is cancelled.
            command.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(command)
            ' The statement returns a single result set, so the first table of the DataSet holds
            ' all the rows.
            Return ds.Tables(0)
        Catch ex As Exception
            ' Callers get a plain Exception that carries only the message; the original exception
            ' type, inner exception and stack trace are not kept. Every method here follows the
            ' same pattern.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Cabecera"

    ''' <summary>
    ''' Counts automatic accounts whose name equals the argument exactly. The seed functions use it
    ''' to decide whether their row already exists.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Cuenta_Automatica As String) As Integer
        Dim strSql As String = "SELECT COUNT(idcuentaauto) FROM cuenta_automatica WHERE cuenta_automatica=@cuenta_automatica "

        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strSql)
        ' A Nothing argument is sent as an empty string, never as DBNull, so it only matches rows
        ' with an empty name.
        db.AddInParameter(command, "@cuenta_automatica", DbType.String, If(Cuenta_Automatica, ""))

        Try
            command.CommandTimeout = 100000000
            ' ExecuteScalar returns Object, and it is converted implicitly to Integer; COUNT
            ' always yields a number, so there is no null to handle.
            Dim i As Integer = db.ExecuteScalar(command)
            Return i
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts one automatic account with the id taken from BE, together with its audit records, in
    ''' a single transaction. Returns True only after a commit. It returns False after a rollback
    ''' when the audit step or the insert does not succeed, and it rethrows on any error.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Cuenta_Automatica_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand
        Dim strSql As String
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                ' The transaction is passed to both Auditoria_DAO calls and to the insert, so the
                ' audit rows and the new account commit or roll back together.
                Dim oT As DbTransaction = cn.BeginTransaction
                Try
                    ' An audit header is created only when BE has none. The new id is written back
                    ' into BE, so it stays on the caller's object even if the transaction is later
                    ' rolled back.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("CUENTA_AUTOMATICA", oT)
                    End If

                    If BE.IdAuditoria > 0 Then
                        ' The audit movement is recorded with code 1 and the account name;
                        ' Actualiza_Detalles passes 2 instead. The insert runs only if this call
                        ' returns True.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Cuenta_Automatica, oT) Then

                            ' The id and audit id are embedded as quoted literals, while the name
                            ' is bound as a parameter.
                            strSql = "INSERT INTO cuenta_automatica (idcuentaauto,cuenta_automatica,idauditoria) VALUES ('" & BE.IdCuentaAuto & "',@cuenta_automatica,'" & BE.IdAuditoria & "')"

                            command = db.GetSqlStringCommand(strSql)
                            db.AddInParameter(command, "@cuenta_automatica", DbType.String, If(BE.Cuenta_Automatica, ""))
                            command.CommandTimeout = 100000000
                            ' Only an insert of exactly one row commits. Any other count drops
                            ' through to the rollback and returns False.
                            If db.ExecuteNonQuery(command, oT) = 1 Then
                                oT.Commit()
                                Return True
                            End If
                        End If
                    End If

                    ' This is reached when the audit id is not positive, when the movement fails,
                    ' or when the insert count is not 1.
                    oT.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolling back before rethrowing keeps audit rows from being committed without
                    ' the account row. The Using block then closes the connection.
                    oT.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Detalle"

    ''' <summary>
    ''' Loads the assignment row that matches the automatic account, chart account and plan. If no
    ''' row matches, it returns a DetalleBE with only Cuenta and Codigo_Estado set, and the passed
    ''' ids are not copied into it.
    ''' </summary>
    Public Shared Function Obtener_Detalles(ByVal IdCuentaAuto As Integer, ByVal Cuenta As String, ByVal IdPlancontable As Integer) As Cuenta_Automatica_BE.DetalleBE
        Dim strSql As String = "SELECT idcuentaauto,cuenta,idplancontable,idauditoria,codigo_estado FROM plan_contable_cuenta_automatica WHERE idcuentaauto='" & IdCuentaAuto & "' AND cuenta=@cuenta AND idplancontable='" & IdPlancontable & "'"

        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strSql)
        ' A Nothing Cuenta is sent as an empty string, matching the empty value that
        ' Listar_Todos_Detalles shows for unassigned rows.
        db.AddInParameter(command, "@cuenta", DbType.String, If(Cuenta, ""))

        Dim BE As New Cuenta_Automatica_BE.DetalleBE

        Try
            command.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(command)
                If dr.HasRows Then
                    ' If more than one row matches, each pass overwrites the fields, so the last
                    ' row read wins.
                    While dr.Read
                        ' IIf evaluates both branches, which works here because reading a DBNull
                        ' column does not throw. The Object result is then assigned with
                        ' late-bound conversion.
                        BE.IdCuentaAuto = IIf(IsDBNull(dr.Item("idcuentaauto")) = True, 0, dr.Item("idcuentaauto"))
                        BE.Cuenta = IIf(IsDBNull(dr.Item("cuenta")) = True, "", dr.Item("cuenta"))
                        BE.IdPlanContable = IIf(IsDBNull(dr.Item("idplancontable")) = True, 0, dr.Item("idplancontable"))
                        BE.IdAuditoria = IIf(IsDBNull(dr.Item("idauditoria")) = True, 0, dr.Item("idauditoria"))
                        ' A NULL status is read as "01", the same default used when no row is
                        ' found below.
                        BE.Codigo_Estado = IIf(IsDBNull(dr.Item("codigo_estado")) = True, "01", dr.Item("codigo_estado"))
                    End While
                    ' This returns inside the Using block, so the reader is still disposed before
                    ' the method exits.
                    Return BE
                End If
            End Using
            ' On no match these two fields get defaults, so a caller can show an empty account
            ' with status "01"; all other fields keep whatever DetalleBE sets on construction.
            BE.Cuenta = ""
            BE.Codigo_Estado = "01"
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the assignment of one automatic account in one plan. It deletes any existing row
    ''' for that pair and inserts the values from BE, with audit records, in one transaction.
    ''' Returns True only after a commit.
    ''' </summary>
    Public Shared Function Actualiza_Detalles(ByVal BE As Cuenta_Automatica_BE.DetalleBE) As Boolean
        Dim strSql As String = "", command As DbCommand, db As New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim oT As DbTransaction = cn.BeginTransaction
                Try
                    ' As in Nuevo, a missing audit id is created under this table's name and
                    ' stored back into BE before the transaction's outcome is known.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("PLAN_CONTABLE_CUENTA_AUTOMATICA", oT)
                    If BE.IdAuditoria > 0 Then
                        ' Movement code 2 is recorded with the chart account rather than the
                        ' automatic account name.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Cuenta, oT) Then

                            ' The delete filters on the automatic account and plan only, not on
                            ' cuenta, so the insert that follows leaves a single row per pair,
                            ' whatever account was there before.
                            strSql = "DELETE FROM plan_contable_cuenta_automatica WHERE idcuentaauto='" & BE.IdCuentaAuto & "' AND idplancontable='" & BE.IdPlanContable & "'"
                            command = db.GetSqlStringCommand(strSql)
                            command.CommandTimeout = 100000000
                            ' The delete's row count is not checked, so a first-time assignment
                            ' with nothing to delete goes ahead the same way as a replacement.
                            db.ExecuteNonQuery(command, oT)

                            strSql = ""
                            ' The delete command is disposed before the variable is reused for the
                            ' insert, and the transaction stays open.
                            command.Dispose()

                            ' Status and account are parameters, so Nothing in either is stored as
                            ' an empty string; the ids and audit id are quoted literals.
                            strSql = "INSERT INTO plan_contable_cuenta_automatica (idcuentaauto,idplancontable,codigo_estado,idauditoria,cuenta) VALUES ('" & BE.IdCuentaAuto & "','" & BE.IdPlanContable & "',@codigo_estado,'" & BE.IdAuditoria & "',@cuenta)"

                            command = db.GetSqlStringCommand(strSql)
                            db.AddInParameter(command, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(command, "@cuenta", DbType.String, If(BE.Cuenta, ""))
                            command.CommandTimeout = 100000000

                            ' Commit depends only on the insert affecting one row; otherwise the
                            ' delete is undone by the rollback below.
                            If db.ExecuteNonQuery(command, oT) = 1 Then
                                oT.Commit()
                                Return True
                            End If

                        End If
                    End If
                    ' If the audit id is not positive, the movement fails, or the insert count is
                    ' not 1, the rollback restores any row the delete removed.
                    oT.Rollback()

                    Return False
                Catch ex As Exception
                    oT.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns every automatic account's id and name as a DataTable, with no ORDER BY, so the row
    ''' order is whatever the server returns. It is declared without a return type, so callers
    ''' receive it as Object.
    ''' </summary>
    Public Shared Function Lista_CB()
        Dim strSql As String = "SELECT idcuentaauto,cuenta_automatica FROM cuenta_automatica"

        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strSql)
        Try
            command.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(command)
            ' The table is returned even when it has no rows; only errors raise an exception.
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Ensures that automatic account 1 exists with its fixed name. On an empty table, the count is
    ''' 0, so Nuevo inserts id 1 with a fresh audit header. A second call finds a count of 1 and
    ''' returns True without writing anything.
    ''' </summary>
    Public Shared Function Cuenta_Automatica_1() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 1
            BE.Cuenta_Automatica = "FACTURAS POR PAGAR MN"
            BE.IdAuditoria = 0
            ' Existence is checked by name, not by id, and the check runs outside Nuevo's
            ' transaction.
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            ' True here means the row was already present, not that anything was inserted.
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Each numbered function from here on repeats the pattern of Cuenta_Automatica_1 with its own
    ''' hard-coded id and name. The 28 names are all distinct, so each name check is tied to exactly
    ''' one id.
    ''' </summary>
    Public Shared Function Cuenta_Automatica_2() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 2
            BE.Cuenta_Automatica = "FACTURAS POR PAGAR ME"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_3() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 3
            BE.Cuenta_Automatica = "IMPUESTO A LAS VENTAS"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_4() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 4
            BE.Cuenta_Automatica = "CREDITO FISCAL"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Ids 5 and 6 differ only in their name suffix, MN and ME, like several other consecutive
    ''' pairs. Because the lookup is by the full name, each member of a pair is seeded on its own.
    ''' </summary>
    Public Shared Function Cuenta_Automatica_5() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 5
            BE.Cuenta_Automatica = "HONORARIOS POR PAGAR MN"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_6() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 6
            BE.Cuenta_Automatica = "HONORARIOS POR PAGAR ME"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_7() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 7
            BE.Cuenta_Automatica = "LETRAS POR PAGAR MN"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Cuenta_Automatica_8() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 8
            BE.Cuenta_Automatica = "LETRAS POR PAGAR ME"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Cuenta_Automatica_9() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 9
            BE.Cuenta_Automatica = "LETRAS POR COBRAR MN"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Because each seed runs its own transaction, a failure in one leaves the earlier ids already
    ''' committed, and the caller sees only that function's False or exception.
    ''' </summary>
    Public Shared Function Cuenta_Automatica_10() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 10
            BE.Cuenta_Automatica = "LETRAS POR COBRAR ME"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_11() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 11
            BE.Cuenta_Automatica = "IMPUESTO CUARTA CATEGORIA"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_12() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 12
            BE.Cuenta_Automatica = "FACTURAS POR COBRAR MN"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_13() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 13
            BE.Cuenta_Automatica = "FACTURAS POR COBRAR ME"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_14() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 14
            BE.Cuenta_Automatica = "GANANCIA POR DIFERENCIA DE CAMBIO"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_15() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 15
            BE.Cuenta_Automatica = "PERDIDA POR DIFERENCIA DE CAMBIO"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_16() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 16
            BE.Cuenta_Automatica = "GANANCIA POR REDONDEO MONETARIO"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_17() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 17
            BE.Cuenta_Automatica = "PERDIDA POR REDONDEO MONETARIO"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_18() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 18
            BE.Cuenta_Automatica = "FACTURAS POR PAGAR AL EXTERIOR"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_19() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 19
            BE.Cuenta_Automatica = "DETRACCIONES POR PAGAR"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_20() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 20
            BE.Cuenta_Automatica = "IMPUESTO SELECTIVO AL CONSUMO - ISC"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Id 21 uses a name whose first word is neither FACTURAS nor LETRAS, and the same name check
    ''' applies to it unchanged.
    ''' </summary>
    Public Shared Function Cuenta_Automatica_21() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 21
            BE.Cuenta_Automatica = "IGV DIFERIDO MN"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_22() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 22
            BE.Cuenta_Automatica = "IGV DIFERIDO ME"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_23() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 23
            BE.Cuenta_Automatica = "MINUTA POR COBRAR MN"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_24() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 24
            BE.Cuenta_Automatica = "MINUTA POR COBRAR ME"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_25() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 25
            BE.Cuenta_Automatica = "RETENCION IGV MN"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Cuenta_Automatica_26() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 26
            BE.Cuenta_Automatica = "RETENCION IGV ME"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Id 27 starts the last pair; these are separate insert transactions, so one of the pair can
    ''' exist without the other.
    ''' </summary>
    Public Shared Function Cuenta_Automatica_27() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 27
            BE.Cuenta_Automatica = "FONDO DE GARANTIA MN"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Id 28 is the highest id seeded in this class; a new automatic account would need its own
    ''' function following the same check-then-Nuevo steps.
    ''' </summary>
    Public Shared Function Cuenta_Automatica_28() As Boolean
        Try
            Dim BE As New Cuenta_Automatica_BE
            BE.IdCuentaAuto = 28
            BE.Cuenta_Automatica = "FONDO DE GARANTIA ME"
            BE.IdAuditoria = 0
            If Contar_Registro(BE.Cuenta_Automatica) = 0 Then
                Return Nuevo(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
