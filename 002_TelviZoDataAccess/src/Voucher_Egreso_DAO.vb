' Reads and writes voucher headers in voucher_egreso_cabecera through Enterprise Library's
' SqlDatabase, using the connection string in General.Conexion. Listar_Todos and Obtener only
' read. Nuevo, Actualiza and Anula each run their work in one transaction on a single connection.
' Each of those three first makes sure an audit record exists, then logs an audit movement, then
' changes the header, and then hands the cheque detail rows to Chequera_DAO inside the same
' transaction. The transaction commits only when every step reports success; any false result
' rolls everything back, and any exception rolls back and is rethrown with only its message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Data.DataTableExtensions
Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports Newtonsoft.Json

Public Class Voucher_Egreso_DAO

    ''' <summary>
    ''' Returns one row per voucher header of the company named by the "idempresa" app setting, with
    ''' its project, state, a bank description and a count of cheques. Anio filters by the year of
    ''' fecha_giro when it is above zero.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Anio As Integer) As DataTable
        ' The description joins cash/bank name, currency abbreviation and account description with
        ' spaces; the correlated subquery counts detalle_chequera rows for the same voucher and
        ' company.
        Dim Consulta As String
        '
        Consulta = "SELECT a.codigo_voucher_egreso,a.codigo_estado,ISNULL(a.idauditoria,0) AS idauditoria,b.proyecto," _
                            & "a.fecha_giro,c.estado,ISNULL(a.numeracion_proyecto,'') AS numeracion_proyecto," _
                            & "(d.caja_banco + ' ' + f.abreviado + ' ' + e.descripcion) AS descripcion," _
                            & "(SELECT COUNT(g.cheque) FROM detalle_chequera g WHERE a.codigo_voucher_egreso=g.codigo_voucher_egreso AND b.idempresa=g.idempresa) AS nro_documentos " _
                            & "FROM voucher_egreso_cabecera a " _
                            & "LEFT JOIN proyectos b ON a.idproyecto=b.idproyecto " _
                            & "LEFT JOIN m_estados c ON a.codigo_estado=c.codigo_estado " _
                            & "LEFT JOIN m_cajabanco d ON a.codigo_banco=d.codigo_banco " _
                            & "LEFT JOIN m_cuentabanco e ON b.idempresa=e.idempresa AND a.codigo_banco=e.codigo_banco AND a.cuenta_banco=e.cuenta_banco " _
                            & "LEFT JOIN m_moneda f ON e.codigo_moneda=f.codigo_moneda " _
                            & "WHERE b.idempresa=@idempresa "
        '
        If Anio > 0 Then
            ' The year filter and the descending order on numeracion_proyecto are appended
            ' together, so with Anio of 0 or less the rows come back without a year filter and
            ' without an ORDER BY. Because the company filter is on b, a header with no matching
            ' project never appears.
            Consulta = Consulta & "AND YEAR(a.fecha_giro)='" & Anio & "' " _
                                & "ORDER BY ISNULL(a.numeracion_proyecto,'') DESC"
        End If
        '
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Dbc As DbCommand = Db.GetSqlStringCommand(Consulta)
        ' A missing app setting is sent as an empty string rather than NULL.
        Db.AddInParameter(Dbc, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        Try
            Dbc.CommandTimeout = 100000000
            ' Only the first result set is returned, since the command holds a single SELECT.
            Return Db.ExecuteDataSet(Dbc).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new header and its cheque details. It returns the new codigo_voucher_egreso on
    ''' success and 0 when any step reports failure. The header code, the per-project sequence and
    ''' the yearly numbering are all computed here, inside the transaction, from the current table
    ''' contents.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Voucher_Egreso_BE, ByVal TB As DataTable) As Integer
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Codigo_Voucher_Egreso_Aux As Integer = 0
        Dim Secuencial As Integer = 0
        Dim Numeracion_Proyecto As Integer = 0
        Dim Consulta As String
        Dim dbc As DbCommand
        Try
            Using cn As DbConnection = Db.CreateConnection()
                cn.Open()
                Dim Tx As DbTransaction = cn.BeginTransaction
                Try
                    ' A zero IdAuditoria means no audit record yet, so one is created in this
                    ' transaction and written back into BE; any value not above zero afterwards
                    ' skips straight to rollback.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("VOUCHER_EGRESO_CABECERA", Tx)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' Movement type 1 is the one logged on creation, with the gloss as its
                        ' text.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Glosa, Tx) = True Then
                            ' UPDLOCK with HOLDLOCK keeps the lock on the read range until the
                            ' transaction ends, so a second Nuevo running at the same time waits
                            ' here instead of reading the same maximum.
                            Consulta = "SELECT TOP 1 codigo_voucher_egreso FROM voucher_egreso_cabecera WITH (UPDLOCK, HOLDLOCK) ORDER BY codigo_voucher_egreso DESC"
                            dbc = Db.GetSqlStringCommand(Consulta)
                            dbc.CommandTimeout = 100000000
                            Using rst1 As DbDataReader = Db.ExecuteReader(dbc, Tx)
                                If rst1.HasRows = True Then
                                    Do While rst1.Read
                                        ' TOP 1 yields at most one row, so the loop runs once. A
                                        ' highest code of 41 gives 42, and an empty table gives 1.
                                        Codigo_Voucher_Egreso_Aux = rst1.Item("codigo_voucher_egreso") + 1
                                    Loop
                                Else
                                    Codigo_Voucher_Egreso_Aux = 1
                                End If
                                rst1.Close()
                            End Using
                            dbc.Dispose()
                            '
                            Consulta = ""
                            ' The next sequence is the highest secuencia_proyecto plus one, taken
                            ' within the project when IdProyecto is set and across all headers
                            ' when it is 0. NULL sequences count as 0.
                            Consulta = "SELECT TOP 1 ISNULL(secuencia_proyecto,0) AS secuencia_proyecto FROM voucher_egreso_cabecera " & IIf(BE.IdProyecto = 0, "", "WHERE idproyecto='" & BE.IdProyecto & "'") & " " _
                                        & "ORDER BY ISNULL(secuencia_proyecto,0) DESC"
                            dbc = Db.GetSqlStringCommand(Consulta)
                            dbc.CommandTimeout = 100000000
                            Using rst2 As DbDataReader = Db.ExecuteReader(dbc, Tx)
                                If rst2.HasRows = True Then
                                    Do While rst2.Read
                                        Secuencial = rst2.Item("secuencia_proyecto") + 1
                                    Loop
                                Else
                                    Secuencial = 1
                                End If
                                rst2.Close()
                            End Using
                            dbc.Dispose()
                            '
                            Consulta = ""
                            ' The numbering takes the last three characters of numeracion_proyecto
                            ' as an integer, among headers of the same giro year and, when set,
                            ' the same project. A highest value ending in "-007" gives 8, and no
                            ' rows gives 1. A NULL numbering reads as an empty string, which casts
                            ' to 0.
                            Consulta = "SELECT TOP 1 CAST((SUBSTRING(ISNULL(numeracion_proyecto,''),LEN(ISNULL(numeracion_proyecto,''))-2,3)) AS INT) AS numeracion_proyecto FROM voucher_egreso_cabecera " _
                                        & "WHERE YEAR(fecha_giro)='" & BE.Fecha_Giro.Year & "' " _
                                        & "" & IIf(BE.IdProyecto = 0, "", "AND idproyecto='" & BE.IdProyecto & "'") & " " _
                                        & "ORDER BY CAST((SUBSTRING(ISNULL(numeracion_proyecto,''),LEN(ISNULL(numeracion_proyecto,''))-2,3)) AS INT) DESC"
                            dbc = Db.GetSqlStringCommand(Consulta)
                            dbc.CommandTimeout = 100000000
                            Using rst3 As DbDataReader = Db.ExecuteReader(dbc, Tx)
                                If rst3.HasRows = True Then
                                    Do While rst3.Read
                                        Numeracion_Proyecto = rst3.Item("numeracion_proyecto") + 1
                                    Loop
                                Else
                                    Numeracion_Proyecto = 1
                                End If
                                rst3.Close()
                            End Using
                            dbc.Dispose()
                            '
                            Consulta = ""
                            ' The stored numbering is the year, a dash and the counter padded by
                            ' "000", so 8 becomes "008". Past 999 the format gives four digits,
                            ' while the read above keeps only the last three. New headers always
                            ' start in state '03', and a project of 0 is stored as NULL.
                            Consulta = "INSERT INTO voucher_egreso_cabecera (codigo_voucher_egreso,fecha_giro,idproyecto,codigo_banco,cuenta_banco,codigo_estado,idauditoria,secuencia_proyecto,numeracion_proyecto,glosa) " _
                                        & "VALUES (" & "'" & Codigo_Voucher_Egreso_Aux & "'," _
                                        & "'" & Definiciones.MiFecha(BE.Fecha_Giro.Date) & "'," _
                                        & "" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," _
                                        & "@codigo_banco," _
                                        & "@cuenta_banco," _
                                        & "'03','" & BE.IdAuditoria & "','" & Secuencial & "'," _
                                        & "'" & BE.Fecha_Giro.Year & "-" & Numeracion_Proyecto.ToString("000") & "'," _
                                        & "@glosa)"
                            dbc = Db.GetSqlStringCommand(Consulta)
                            ' Null bank code, account and gloss are sent as empty strings.
                            Db.AddInParameter(dbc, "@codigo_banco", DbType.String, If(BE.Codigo_Banco, ""))
                            Db.AddInParameter(dbc, "@cuenta_banco", DbType.String, If(BE.Cuenta_Banco, ""))
                            Db.AddInParameter(dbc, "@glosa", DbType.String, If(BE.Glosa, ""))
                            dbc.CommandTimeout = 100000000
                            ' Exactly one inserted row is required. The same numbering string is
                            ' passed to Chequera_DAO.Genera with the detail table TB, all within
                            ' Tx.
                            If Db.ExecuteNonQuery(dbc, Tx) = 1 Then
                                If Chequera_DAO.Genera(Codigo_Voucher_Egreso_Aux, BE.Fecha_Giro.Year & "-" & Numeracion_Proyecto.ToString("000"), TB, Tx) = True Then
                                    Tx.Commit()
                                    Return Codigo_Voucher_Egreso_Aux
                                End If
                            End If
                        End If
                    End If
                    ' Reached when the audit, the insert or the detail generation reports failure;
                    ' nothing from this call is kept.
                    Tx.Rollback()
                    Return 0
                Catch ex As Exception
                    Tx.Rollback()
                    ' Rolls back before rethrowing, so a failed step leaves no partial header,
                    ' audit or detail rows.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch exc As Exception
            Throw New Exception(exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one header by code into a new Voucher_Egreso_BE. Database NULLs become 0, an empty
    ''' string or Nothing, depending on the field.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Voucher_Egreso As Integer) As Voucher_Egreso_BE
        Dim Consulta As String
        '
        Consulta = "SELECT codigo_voucher_egreso,idproyecto,codigo_estado,codigo_banco,cuenta_banco,fecha_giro,idauditoria,secuencia_proyecto,numeracion_proyecto,glosa FROM voucher_egreso_cabecera " _
                        & "WHERE codigo_voucher_egreso='" & Codigo_Voucher_Egreso & "'"
        '
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Dbc As DbCommand = Db.GetSqlStringCommand(Consulta)
        Dim Datos As New Voucher_Egreso_BE
        Try
            Dbc.CommandTimeout = 100000000
            Using Rst As DbDataReader = Db.ExecuteReader(Dbc)
                If Rst.HasRows = True Then
                    Do While Rst.Read
                        ' With a unique code at most one row is read; if several matched, the last
                        ' one read would win.
                        Datos.Codigo_Voucher_Egreso = IIf(IsDBNull(Rst.Item("codigo_voucher_egreso")) = True, 0, Rst.Item("codigo_voucher_egreso"))
                        Datos.IdProyecto = IIf(IsDBNull(Rst.Item("idproyecto")) = True, 0, Rst.Item("idproyecto"))
                        Datos.Codigo_Estado = IIf(IsDBNull(Rst.Item("codigo_estado")) = True, "", Rst.Item("codigo_estado"))
                        Datos.Codigo_Banco = IIf(IsDBNull(Rst.Item("codigo_banco")) = True, "", Rst.Item("codigo_banco"))
                        Datos.Cuenta_Banco = IIf(IsDBNull(Rst.Item("cuenta_banco")) = True, "", Rst.Item("cuenta_banco"))
                        Datos.Fecha_Giro = IIf(IsDBNull(Rst.Item("fecha_giro")) = True, Nothing, Rst.Item("fecha_giro"))
                        Datos.IdAuditoria = IIf(IsDBNull(Rst.Item("idauditoria")) = True, 0, Rst.Item("idauditoria"))
                        Datos.Numeracion_Proyecto = IIf(IsDBNull(Rst.Item("numeracion_proyecto")) = True, "", Rst.Item("numeracion_proyecto"))
                        Datos.Glosa = IIf(IsDBNull(Rst.Item("glosa")) = True, "", Rst.Item("glosa"))
                    Loop
                    Return Datos
                End If
            End Using
            ' When no row matches, the returned entity has code 0, which is how callers can tell
            ' it was not found.
            Datos.Codigo_Voucher_Egreso = 0
            Return Datos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the audit id, the giro date and the gloss of an existing header, then replaces its
    ''' cheque details with TB. Returns True only when all steps succeed. Project, bank, account and
    ''' numbering are left unchanged.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Voucher_Egreso_BE, ByVal TB As DataTable) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Consulta As String
        Dim Dbc As DbCommand
        Dim TablaDetalle As New DataTable
        '
        Try
            Using cn As DbConnection = Db.CreateConnection()
                cn.Open()
                Dim Tx As DbTransaction = cn.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("VOUCHER_EGRESO_CABECERA", Tx)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' Movement type 2 is the one logged on update.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Glosa, Tx) = True Then
                            ' The current details are read before any change, so Quita_Genera
                            ' receives the old set to remove. This call is not given Tx.
                            TablaDetalle = Chequera_DAO.Listar_Todos_Detalles("codigo_voucher_egreso='" & BE.Codigo_Voucher_Egreso & "'")
                            Consulta = "UPDATE voucher_egreso_cabecera SET " _
                                        & "idauditoria='" & BE.IdAuditoria & "'," _
                                        & "fecha_giro='" & Definiciones.MiFecha(BE.Fecha_Giro.Date) & "'," _
                                        & "glosa=@glosa " _
                                        & "WHERE codigo_voucher_egreso='" & BE.Codigo_Voucher_Egreso & "'"
                            Dbc = Db.GetSqlStringCommand(Consulta)
                            Db.AddInParameter(Dbc, "@glosa", DbType.String, If(BE.Glosa, ""))
                            Dbc.CommandTimeout = 100000000
                            ' Exactly one row must be updated, so an unknown code makes the method
                            ' return False after rollback.
                            If Db.ExecuteNonQuery(Dbc, Tx) = 1 Then
                                If Chequera_DAO.Quita_Genera(TablaDetalle, Tx) = True Then
                                    ' The numbering comes from BE rather than from the database,
                                    ' so the caller must supply the stored value, for example from
                                    ' Obtener.
                                    If Chequera_DAO.Genera(BE.Codigo_Voucher_Egreso, BE.Numeracion_Proyecto, TB, Tx) = True Then
                                        Tx.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    Tx.Rollback()
                    Return False
                Catch ex As Exception
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch exc As Exception
            Throw New Exception(exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks a header as state '05' and removes its cheque details without generating new ones.
    ''' Returns True only when every step succeeds.
    ''' </summary>
    Public Shared Function Anula(ByVal Codigo_Voucher_Egreso As Integer, ByVal IdAuditoria As Integer) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Consulta As String
        Dim Dbc As DbCommand
        Dim TablaDetalle As New DataTable
        '
        Try
            Using cn As DbConnection = Db.CreateConnection()
                cn.Open()
                Dim Tx As DbTransaction = cn.BeginTransaction
                Try
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("VOUCHER_EGRESO_CABECERA", Tx)
                    End If
                    If IdAuditoria > 0 Then
                        ' Movement type 5 is logged with a fixed text instead of a gloss.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "ANULACION DE UN VOUCHER DE EGRESOS", Tx) = True Then
                            TablaDetalle = Chequera_DAO.Listar_Todos_Detalles("codigo_voucher_egreso='" & Codigo_Voucher_Egreso & "'")
                            Consulta = "UPDATE voucher_egreso_cabecera SET " _
                                        & "idauditoria='" & IdAuditoria & "'," _
                                        & "codigo_estado='05' " _
                                        & "WHERE codigo_voucher_egreso='" & Codigo_Voucher_Egreso & "'"
                            Dbc = Db.GetSqlStringCommand(Consulta)
                            Dbc.CommandTimeout = 100000000
                            ' A code that matches no header leaves zero rows updated, which leads
                            ' to rollback and False.
                            If Db.ExecuteNonQuery(Dbc, Tx) = 1 Then
                                If Chequera_DAO.Quita_Genera(TablaDetalle, Tx) = True Then
                                    Tx.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    ' Any failed step ends here, so neither the state change nor the detail
                    ' removal is kept.
                    Tx.Rollback()
                    Return False
                Catch ex As Exception
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch exc As Exception
            Throw New Exception(exc.Message)
        End Try
    End Function

End Class
