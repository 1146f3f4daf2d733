Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Stateless set of shared functions that read and write the chart of accounts (plan_contable), its
''' annex types and annexes, and the links between a company, a year and a plan. Each call builds
''' its own SqlDatabase from General.Conexion(), so no connection or transaction outlives a call.
''' Writes run inside one local transaction together with the audit entries made through
''' Auditoria_DAO, and commit only when every step reports success. Any database error is rethrown
''' as a plain Exception carrying just the original message.
''' </summary>
Public Class Plan_Contable_DAO

#Region "Métodos Públicos"

    ''' <summary>
    ''' Returns every account of one plan, ordered by account code and joined to the currency
    ''' abbreviation and the account type description. Both joins are LEFT, so accounts without a
    ''' currency or type still appear with nulls in those columns. The Anio argument is echoed back
    ''' as a constant column and does not restrict rows. niveles and codigo are both copies of
    ''' cuenta, returned as separate columns for the caller.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal IdPlanContable As Integer, ByVal Anio As Integer, ByVal filtro As String) As DataTable
        ' nivel is the code length minus one, so "10" gives 1 and "1011" gives 3. usable is 'N'
        ' whenever flag_automatico is 'S'. Otherwise it follows flag_ultimonivel, so only
        ' non-automatic last-level accounts come out as 'S'.
        Dim Sql As String = "SELECT a.cuenta AS niveles,a.cuenta,a.descripcion,a.cuenta_padre,len(a.cuenta)-1 AS nivel," +
                            "ISNULL(a.idauditoria,0) AS idauditoria,a.idplancontable," +
                            "a.debe_auto,a.haber_auto,a.monetaria,a.cc_obligatorio,a.auxiliar_obligatorio," +
                            "a.documento_obligatorio,a.fecven_obligatorio,a.flag_automatico," &
                            "(CASE when a.flag_automatico='S' THEN 'N' ELSE CASE WHEN a.flag_ultimonivel='S' THEN 'S' ELSE 'N' END END) AS usable," &
                            "b.abreviado AS mon,c.descripcion AS tipo_cuenta_desc,a.cuenta AS codigo," & Anio & " AS anio" &
                            ",a.anexo_obligatorio " &
                            "FROM plan_contable a " +
                            "LEFT JOIN m_moneda b ON a.codigo_moneda=b.codigo_moneda " +
                            "LEFT JOIN tipo_cuenta c ON a.tipo_cuenta=c.tipo_cuenta " +
                            "WHERE a.idplancontable='" & IdPlanContable & "' "

        ' filtro is appended verbatim after " and ", so it must be a complete SQL condition on the
        ' aliases a, b or c, for example "a.flag_ultimonivel='S'". An empty string leaves just the
        ' plan condition.
        If filtro <> "" Then
            Sql = Sql & " and " & filtro
        End If
        ' ORDER BY is appended last so that it follows any extra condition added above.
        Sql = Sql & " ORDER BY a.cuenta"

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(Sql)

        Try
            dbCommand.CommandTimeout = 100000000
            ' Tables(0) is the single result set of the query. An empty plan yields an empty
            ' table, not Nothing.
            Dim dtResultado As DataTable = Db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtResultado
        Catch ex As Exception
            ' Rethrowing keeps only the message, so callers see a generic Exception rather than
            ' the SqlException type and its error number.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists all annex types with no filter or ordering. idauditoria comes back as 0 where no audit
    ''' record is linked.
    ''' </summary>
    Public Shared Function Listar_Tipo_Anexo() As DataTable

        Dim Sql As String = "SELECT idtipoanexo,tipoanexo,codigo_estado,ISNULL(idauditoria,0) AS idauditoria,abreviado FROM plan_contable_tipoanexo"

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(Sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Dim dtResultado As DataTable = Db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtResultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists the annexes belonging to one annex type. A type with no annexes gives an empty table.
    ''' </summary>
    Public Shared Function Listar_Anexo(ByVal IdTipoAnexo As Integer) As DataTable

        Dim Sql As String = "SELECT idanexo,anexo,codigo_estado,ISNULL(idauditoria,0) AS idauditoria,abreviado FROM plan_contable_anexo WHERE idtipoanexo='" & IdTipoAnexo & "'"

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(Sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Dim dtResultado As DataTable = Db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtResultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Counts the rows with this account code in the given plan, so callers can tell whether a code
    ''' already exists. A Nothing code is sent as "" and counts empty-coded rows. COUNT always
    ''' returns one row, so the CInt below never receives Nothing.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Cuenta As String, ByVal IdPlanContable As Integer) As Integer

        Dim Sql As String = "SELECT COUNT(cuenta) FROM plan_contable WHERE cuenta=@cuenta AND idplancontable='" & IdPlanContable & "'"

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(dbCommand, "@cuenta", DbType.String, If(Cuenta, ""))

        Try
            dbCommand.CommandTimeout = 100000000
            Return CInt(Db.ExecuteScalar(dbCommand))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts a new account and, when it has a parent, marks the parent as no longer last-level.
    ''' Both writes and their audit records run in one transaction. Returns True only when every
    ''' step succeeded and the transaction committed. If any step reports failure, everything is
    ''' rolled back and False is returned; an exception also rolls back and is rethrown.
    ''' IdAuditoria_Cuenta_Padre is the parent's existing audit id, or 0 to create a new one.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Plan_Contable_BE, ByVal IdAuditoria_Cuenta_Padre As Integer) As Boolean

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand

        Dim Sql As String
        Dim inserta As Boolean

        Try
            ' The connection is opened here and the transaction is bound to it. Every
            ' Auditoria_DAO call and command below receives DbTrans, so all of them share this
            ' connection and commit or roll back together.
            Using DbConnection As DbConnection = Db.CreateConnection()
                DbConnection.Open()
                Dim DbTrans As DbTransaction = DbConnection.BeginTransaction

                Try
                    'Auditoria
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("PLAN_CONTABLE", DbTrans)
                    End If

                    ' An audit id of zero or less counts as failure and falls through to the
                    ' rollback at the end.
                    If BE.IdAuditoria > 0 Then
                        ' Records an audit movement with code 1 and the account description before
                        ' the row itself is written. If this fails, nothing is inserted.
                        inserta = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Descripcion, DbTrans)
                        If inserta = True Then

                            'Plan Contable
                            Sql = "INSERT INTO plan_contable (cuenta,idplancontable,descripcion,cuenta_padre,flag_ultimonivel," & _
                                                                    "monetaria," & _
                                                                    "documento_obligatorio," & _
                                                                    "auxiliar_obligatorio," & _
                                                                    "cc_obligatorio," & _
                                                                    "fecven_obligatorio," & _
                                                                    "moneda," & _
                                                                    "codigo_moneda," & _
                                                                    "codigo_funcion," & _
                                                                    "codigo_naturaleza," & _
                                                                    "cuenta_pdt," & _
                                                                    "flag_automatico," & _
                                                                    "tipo_cuenta," & _
                                                                    "debe_auto," & _
                                                                    "haber_auto," & _
                                                                    "idauditoria," & _
                                                                    "anexo_obligatorio," & _
                                                                    "idtipoanexo" & _
                                                                    ") VALUES (" & _
                                                                    "@cuenta,'" & _
                                                                    BE.IdPlanContable & "'," & _
                                                                    "@descripcion," & _
                                                                    "@cuenta_padre," & _
                                                                    "@flag_ultimonivel," & _
                                                                    "@monetaria," & _
                                                                    "@documento_obligatorio," & _
                                                                    "@auxiliar_obligatorio," & _
                                                                    "@cc_obligatorio," & _
                                                                    "@fecven_obligatorio," & _
                                                                    "@moneda," & _
                                                                    "@codigo_moneda," & _
                                                                    "@codigo_funcion," & _
                                                                    "@codigo_naturaleza," & _
                                                                    "@cuenta_pdt," & _
                                                                    "@flag_automatico,'" & _
                                                                    BE.Tipo_Cuenta & "'," & _
                                                                    "@debe_auto," & _
                                                                    "@haber_auto,'" & BE.IdAuditoria & "'," & _
                                                                    "@anexo_obligatorio," & _
                                                                    "" & IIf(BE.IdTipoAnexo = 0, "NULL", "'" & CStr(BE.IdTipoAnexo) & "'") & _
                                                                    ")"

                            ' idplancontable, tipo_cuenta, idauditoria and idtipoanexo are
                            ' concatenated into the text as quoted literals; the remaining values
                            ' are parameters. idtipoanexo 0 becomes the SQL NULL keyword and any
                            ' other value a quoted literal, so 5 yields '5'.
                            dbCommand = Db.GetSqlStringCommand(Sql)
                            ' Text fields that may be Nothing are sent as "" through If(x, ""),
                            ' which keeps those columns non-null.
                            Db.AddInParameter(dbCommand, "@cuenta", DbType.String, If(BE.Cuenta, ""))
                            Db.AddInParameter(dbCommand, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                            ' Parent, function code, nature code and the automatic debit and
                            ' credit accounts are stored as NULL when empty. In VB a Nothing
                            ' string compares equal to "", so Nothing also becomes NULL. IIf
                            ' evaluates both branches, which has no effect here because neither
                            ' branch has side effects.
                            Db.AddInParameter(dbCommand, "@cuenta_padre", DbType.String, IIf(BE.Cuenta_Padre = "", DBNull.Value, BE.Cuenta_Padre))
                            Db.AddInParameter(dbCommand, "@flag_ultimonivel", DbType.String, If(BE.Flag_UltimoNivel, ""))
                            Db.AddInParameter(dbCommand, "@monetaria", DbType.String, If(BE.Monetaria, ""))
                            Db.AddInParameter(dbCommand, "@documento_obligatorio", DbType.String, If(BE.Documento_Obligatorio, ""))
                            Db.AddInParameter(dbCommand, "@auxiliar_obligatorio", DbType.String, If(BE.Auxiliar_Obligatorio, ""))
                            Db.AddInParameter(dbCommand, "@cc_obligatorio", DbType.String, If(BE.CC_Obligatorio, ""))
                            Db.AddInParameter(dbCommand, "@fecven_obligatorio", DbType.String, If(BE.FecVen_Obligatorio, ""))
                            Db.AddInParameter(dbCommand, "@moneda", DbType.String, If(BE.Moneda, ""))
                            Db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                            Db.AddInParameter(dbCommand, "@codigo_funcion", DbType.String, IIf(BE.Codigo_Funcion = "", DBNull.Value, BE.Codigo_Funcion))
                            Db.AddInParameter(dbCommand, "@codigo_naturaleza", DbType.String, IIf(BE.Codigo_Naturaleza = "", DBNull.Value, BE.Codigo_Naturaleza))
                            Db.AddInParameter(dbCommand, "@cuenta_pdt", DbType.String, If(BE.Cuenta_PDT, ""))
                            Db.AddInParameter(dbCommand, "@flag_automatico", DbType.String, If(BE.Flag_Automatico, ""))
                            Db.AddInParameter(dbCommand, "@debe_auto", DbType.String, IIf(BE.Debe_Auto = "", DBNull.Value, BE.Debe_Auto))
                            Db.AddInParameter(dbCommand, "@haber_auto", DbType.String, IIf(BE.Haber_Auto = "", DBNull.Value, BE.Haber_Auto))
                            Db.AddInParameter(dbCommand, "@anexo_obligatorio", DbType.String, If(BE.Anexo_Obligatorio, ""))
                            dbCommand.CommandTimeout = 100000000
                            ' Exactly one affected row counts as success. Any other count leaves
                            ' inserta False and leads to the rollback.
                            inserta = Db.ExecuteNonQuery(dbCommand, DbTrans) = 1
                            If inserta = True Then
                                ' With no parent (empty or Nothing), the insert alone is enough.
                                ' The transaction commits here and the parent update is skipped.
                                If BE.Cuenta_Padre = "" Then
                                    DbTrans.Commit()
                                    Return True
                                Else
                                    'Cuenta Padre
                                    If IdAuditoria_Cuenta_Padre = 0 Then
                                        IdAuditoria_Cuenta_Padre = Auditoria_DAO.Nuevo("PLAN_CONTABLE", DbTrans)
                                    End If
                                    If IdAuditoria_Cuenta_Padre > 0 Then
                                        ' Logs the parent change under movement code 2 before the
                                        ' parent row is touched.
                                        inserta = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria_Cuenta_Padre, 2, "ACTUALIZANDO A ULTIMO NIVEL LA CUENTA PADRE", DbTrans)
                                        If inserta = True Then
                                            Sql = ""
                                            ' The insert command is disposed before the variable
                                            ' is reused for the parent update. The connection and
                                            ' transaction stay open.
                                            dbCommand.Dispose()
                                            ' Sets the parent's flag_ultimonivel to 'N' because it
                                            ' now has a child, which also makes Listar_Todos
                                            ' report it as not usable. The parent is also stamped
                                            ' with its audit id. It is matched by code within the
                                            ' same plan.
                                            Sql = "UPDATE plan_contable SET idauditoria='" & IdAuditoria_Cuenta_Padre & "',flag_ultimonivel='N' WHERE cuenta=@cuenta_padre AND idplancontable='" & BE.IdPlanContable & "'"
                                            dbCommand = Db.GetSqlStringCommand(Sql)
                                            Db.AddInParameter(dbCommand, "@cuenta_padre", DbType.String, BE.Cuenta_Padre)
                                            dbCommand.CommandTimeout = 100000000
                                            ' If the parent code does not exist in this plan, zero
                                            ' rows change and inserta becomes False. The child
                                            ' insert above is then rolled back too, so a child can
                                            ' only be added under an existing parent.
                                            inserta = Db.ExecuteNonQuery(dbCommand, DbTrans) = 1
                                            If inserta = True Then
                                                DbTrans.Commit()
                                                Return True
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If

                    ' Every path where a step returned False or a non-positive audit id ends here,
                    ' and nothing written in this call survives.
                    DbTrans.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolls back before rethrowing, so the exception never leaves an account
                    ' written without its parent update.
                    DbTrans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch exc As Exception
            Throw New Exception(exc.Message)
        End Try

    End Function
    ''' <summary>
    ''' Creates an annex type with an id computed here, in one transaction together with its audit
    ''' record. Returns True after commit, or False after rollback when any step fails.
    ''' </summary>
    Public Shared Function Nuevo_Tipo_Anexo(ByVal BE As Plan_Contable_BE.TipoAnexoBE) As Boolean

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand

        Dim Sql As String
        Dim inserta As Boolean
        Dim idtipoanexo As Integer = 0

        Try
            Using DbConnection As DbConnection = Db.CreateConnection()
                DbConnection.Open()
                Dim DbTrans As DbTransaction = DbConnection.BeginTransaction

                Try
                    'Auditoria
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("PLAN_CONTABLE_TIPOANEXO", DbTrans)
                    End If

                    If BE.IdAuditoria > 0 Then
                        inserta = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.TipoAnexo, DbTrans)
                        If inserta = True Then

                            ' Finds the current highest id. UPDLOCK with HOLDLOCK keeps the range
                            ' locked until this transaction ends. A second caller running the same
                            ' query therefore waits, instead of reading the same maximum and
                            ' choosing the same id.
                            Sql = "SELECT TOP 1 idtipoanexo FROM plan_contable_tipoanexo WITH (UPDLOCK, HOLDLOCK) ORDER BY idtipoanexo DESC"
                            dbCommand = Db.GetSqlStringCommand(Sql)
                            dbCommand.CommandTimeout = 100000000

                            ' The reader runs on the transaction's connection, and the Using block
                            ' must close it before the insert below. SqlClient does not allow a
                            ' second command on a connection while a reader is still open, unless
                            ' multiple active result sets are enabled.
                            Using dr As DbDataReader = Db.ExecuteReader(dbCommand, DbTrans)
                                If dr.HasRows Then
                                    ' TOP 1 returns at most one row, so the loop runs once: a
                                    ' highest id of 7 gives 8. An empty table takes the Else
                                    ' branch and starts at 1.
                                    While dr.Read()
                                        idtipoanexo = dr("idtipoanexo") + 1
                                    End While
                                Else
                                    idtipoanexo = 1
                                End If
                            End Using
                            dbCommand.Dispose()

                            'Tipo Anexo
                            Sql = "INSERT INTO plan_contable_tipoanexo (idtipoanexo,tipoanexo,codigo_estado,idauditoria,abreviado) VALUES ('" & idtipoanexo & "',@tipoanexo,@codigo_estado,'" & BE.IdAuditoria & "',@abreviado)"
                            ' The computed id and the audit id are written as quoted literals. The
                            ' descriptive fields go as parameters, with Nothing turned into "".
                            dbCommand = Db.GetSqlStringCommand(Sql)
                            Db.AddInParameter(dbCommand, "@tipoanexo", DbType.String, If(BE.TipoAnexo, ""))
                            Db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            Db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            dbCommand.CommandTimeout = 100000000
                            inserta = Db.ExecuteNonQuery(dbCommand, DbTrans) = 1
                            ' Commits only when exactly one row went in. The commit also releases
                            ' the range lock taken by the id query.
                            If inserta = True Then
                                DbTrans.Commit()
                                Return True
                            End If
                        End If
                    End If

                    ' Any earlier step that failed ends here. The rollback also discards the audit
                    ' entry and releases the lock on plan_contable_tipoanexo.
                    DbTrans.Rollback()
                    Return False
                Catch ex As Exception
                    DbTrans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch exc As Exception
            Throw New Exception(exc.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts one annex under an annex type, together with its audit record, in a single
    ''' transaction. idanexo is not in the column list, so the table itself supplies it.
    ''' BE.IdTipoAnexo is written as a quoted literal without being checked here.
    ''' </summary>
    Public Shared Function Nuevo_Anexo(ByVal BE As Plan_Contable_BE.AnexoBE) As Boolean

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand

        Dim Sql As String
        Dim inserta As Boolean

        Try
            Using DbConnection As DbConnection = Db.CreateConnection()
                DbConnection.Open()
                Dim DbTrans As DbTransaction = DbConnection.BeginTransaction

                Try
                    'Auditoria
                    If BE.IdAuditoria = 0 Then
                        ' Same pattern as the other inserts: a missing audit id is created inside
                        ' this transaction and written back into BE.
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("PLAN_CONTABLE_ANEXO", DbTrans)
                    End If

                    If BE.IdAuditoria > 0 Then
                        inserta = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Anexo, DbTrans)
                        If inserta = True Then

                            'Plan Contable
                            Sql = "INSERT INTO plan_contable_anexo (anexo,codigo_estado,idauditoria,abreviado,idtipoanexo) VALUES (@anexo,@codigo_estado,'" & BE.IdAuditoria & "',@abreviado,'" & BE.IdTipoAnexo & "')"

                            dbCommand = Db.GetSqlStringCommand(Sql)
                            Db.AddInParameter(dbCommand, "@anexo", DbType.String, If(BE.Anexo, ""))
                            Db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            Db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            dbCommand.CommandTimeout = 100000000
                            ' One inserted row commits; any other count falls through to the
                            ' rollback.
                            inserta = Db.ExecuteNonQuery(dbCommand, DbTrans) = 1
                            If inserta = True Then
                                DbTrans.Commit()
                                Return True
                            End If

                        End If
                    End If

                    DbTrans.Rollback()
                    Return False
                Catch ex As Exception
                    DbTrans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch exc As Exception
            Throw New Exception(exc.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one account by code and plan into a new Plan_Contable_BE. Null columns are replaced by
    ''' fixed defaults, so callers never receive DBNull. The defaults are "" for text, 0 for ids and
    ''' type, "N" for the yes/no flags, "S" for moneda and "01" for codigo_moneda.
    ''' </summary>
    Public Shared Function Obtener(ByVal Cuenta As String, ByVal IdPlanContable As Integer) As Plan_Contable_BE

        Dim Sql As String = "SELECT cuenta,idplancontable,descripcion,monetaria,cc_obligatorio,auxiliar_obligatorio," & _
                            "documento_obligatorio,codigo_funcion,codigo_naturaleza,fecven_obligatorio,moneda,codigo_moneda," & _
                            "cuenta_pdt,cuenta_padre,tipo_cuenta,debe_auto,haber_auto,idauditoria,flag_ultimonivel,anexo_obligatorio,idtipoanexo " & _
                            "FROM plan_contable " & _
                            "WHERE cuenta=@cuenta AND idplancontable='" & IdPlanContable & "'"
        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(Sql)
        ' The code is passed as a parameter; a Nothing code is looked up as "".
        Db.AddInParameter(dbCommand, "@cuenta", DbType.String, If(Cuenta, ""))
        Dim BE As Plan_Contable_BE

        BE = New Plan_Contable_BE
        Try
            dbCommand.CommandTimeout = 100000000

            Using dr As DbDataReader = Db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    ' The pair (cuenta, idplancontable) is expected to match one row. If more
                    ' matched, the loop would leave the last row's values in BE.
                    While dr.Read()
                        ' IIf returns Object, and the assignment converts it to the property type
                        ' at run time. A column value that does not convert throws here and is
                        ' rethrown below.
                        BE.Cuenta = IIf(IsDBNull(dr("cuenta")), "", dr("cuenta"))
                        BE.IdPlanContable = IIf(IsDBNull(dr("idplancontable")), 0, dr("idplancontable"))
                        BE.Descripcion = IIf(IsDBNull(dr("descripcion")), "", dr("descripcion"))
                        BE.Monetaria = IIf(IsDBNull(dr("monetaria")), "N", dr("monetaria"))
                        BE.CC_Obligatorio = IIf(IsDBNull(dr("cc_obligatorio")), "N", dr("cc_obligatorio"))
                        BE.Auxiliar_Obligatorio = IIf(IsDBNull(dr("auxiliar_obligatorio")), "N", dr("auxiliar_obligatorio"))
                        BE.Documento_Obligatorio = IIf(IsDBNull(dr("documento_obligatorio")), "N", dr("documento_obligatorio"))
                        BE.Codigo_Funcion = IIf(IsDBNull(dr("codigo_funcion")), "", dr("codigo_funcion"))
                        BE.Codigo_Naturaleza = IIf(IsDBNull(dr("codigo_naturaleza")), "", dr("codigo_naturaleza"))
                        BE.FecVen_Obligatorio = IIf(IsDBNull(dr("fecven_obligatorio")), "N", dr("fecven_obligatorio"))
                        BE.Moneda = IIf(IsDBNull(dr("moneda")), "S", dr("moneda"))
                        BE.Codigo_Moneda = IIf(IsDBNull(dr("codigo_moneda")), "01", dr("codigo_moneda"))
                        BE.Cuenta_PDT = IIf(IsDBNull(dr("cuenta_pdt")), "", dr("cuenta_pdt"))
                        BE.Cuenta_Padre = IIf(IsDBNull(dr("cuenta_padre")), "", dr("cuenta_padre"))
                        BE.Tipo_Cuenta = IIf(IsDBNull(dr("tipo_cuenta")), 0, dr("tipo_cuenta"))
                        BE.Debe_Auto = IIf(IsDBNull(dr("debe_auto")), "", dr("debe_auto"))
                        BE.Haber_Auto = IIf(IsDBNull(dr("haber_auto")), "", dr("haber_auto"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Flag_UltimoNivel = IIf(IsDBNull(dr("flag_ultimonivel")), "N", dr("flag_ultimonivel"))
                        BE.Anexo_Obligatorio = IIf(IsDBNull(dr("anexo_obligatorio")), "N", dr("anexo_obligatorio"))
                        BE.IdTipoAnexo = IIf(IsDBNull(dr("idtipoanexo")), 0, dr("idtipoanexo"))
                    End While
                    Return BE
                End If
            End Using

            ' Not-found is signalled by an empty Cuenta on an otherwise default object, not by
            ' Nothing, so callers test BE.Cuenta = "".
            BE.Cuenta = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one annex type by id. Null columns become defaults: "" for text, 0 for ids and "01"
    ''' for codigo_estado.
    ''' </summary>
    Public Shared Function Obtener_Tipo_Anexo(ByVal IdTipoAnexo As Integer) As Plan_Contable_BE.TipoAnexoBE

        Dim Sql As String = "SELECT idtipoanexo,tipoanexo,idauditoria,codigo_estado,abreviado " & _
                            "FROM plan_contable_tipoanexo WHERE idtipoanexo='" & IdTipoAnexo & "' "
        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(Sql)
        Dim BE As Plan_Contable_BE.TipoAnexoBE

        BE = New Plan_Contable_BE.TipoAnexoBE
        Try
            dbCommand.CommandTimeout = 100000000

            Using dr As DbDataReader = Db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    While dr.Read()
                        BE.IdTipoAnexo = IIf(IsDBNull(dr("idtipoanexo")), 0, dr("idtipoanexo"))
                        BE.TipoAnexo = IIf(IsDBNull(dr("tipoanexo")), "", dr("tipoanexo"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                        BE.Abreviado = IIf(IsDBNull(dr("abreviado")), "", dr("abreviado"))
                    End While
                    Return BE
                End If
            End Using

            ' With no matching row, the returned object has IdTipoAnexo = 0, which callers use as
            ' the not-found marker.
            BE.IdTipoAnexo = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one annex by id, including its owning type id, with the same null defaults as
    ''' Obtener_Tipo_Anexo.
    ''' </summary>
    Public Shared Function Obtener_Anexo(ByVal IdAnexo As Integer) As Plan_Contable_BE.AnexoBE

        Dim Sql As String = "SELECT idanexo,anexo,idauditoria,codigo_estado,abreviado,idtipoanexo " & _
                            "FROM plan_contable_anexo WHERE idanexo='" & IdAnexo & "' "
        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(Sql)
        Dim BE As Plan_Contable_BE.AnexoBE

        BE = New Plan_Contable_BE.AnexoBE
        Try
            dbCommand.CommandTimeout = 100000000

            Using dr As DbDataReader = Db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    While dr.Read()
                        BE.IdAnexo = IIf(IsDBNull(dr("idanexo")), 0, dr("idanexo"))
                        BE.Anexo = IIf(IsDBNull(dr("anexo")), "", dr("anexo"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                        BE.Abreviado = IIf(IsDBNull(dr("abreviado")), "", dr("abreviado"))
                        BE.IdTipoAnexo = IIf(IsDBNull(dr("idtipoanexo")), 0, dr("idtipoanexo"))
                    End While
                    Return BE
                End If
            End Using

            ' When no row matches, IdTipoAnexo is set to 0 and returned as the not-found marker. A
            ' found annex whose idtipoanexo is null also reads back as 0.
            BE.IdTipoAnexo = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns one column of an account, chosen by name in Filtro, for the plan linked to the
    ''' configured company and the given year. The result is the value as text, or "" when the row
    ''' is missing or the column is null.
    ''' </summary>
    Public Shared Function Obtener_Variable(ByVal Cuenta As String, ByVal Anio As Integer, ByVal Filtro As String) As String

        Dim Columna As String
        Using Builder As New SqlCommandBuilder()
            ' QuoteIdentifier wraps the name in brackets and doubles any closing bracket, so
            ' "descripcion" becomes [descripcion] and the text is always read as a single column
            ' name. A name that is not a column of plan_contable fails at execution.
            Columna = Builder.QuoteIdentifier(Filtro)
        End Using

        ' Although written as a LEFT JOIN, the WHERE condition a.idplancontable=c.idplancontable
        ' discards rows without a matching company-year link. An account is therefore returned
        ' only if its plan is the one assigned to that company for Anio.
        Dim Sql As String = "SELECT a." & Columna & " AS variable" & _
                            " FROM plan_contable a" & _
                            " LEFT JOIN plan_contable_empresa_anio c ON a.idplancontable=c.idplancontable" & _
                            " AND c.anio='" & Anio & "' AND c.idempresa=@idempresa" & _
                            " WHERE a.cuenta=@cuenta AND a.idplancontable=c.idplancontable"

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(Sql)
        ' The company id comes from the idempresa application setting. When the setting is absent
        ' it is sent as "", which matches no link and yields "".
        Db.AddInParameter(dbCommand, "@idempresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("idempresa"), ""))
        Db.AddInParameter(dbCommand, "@cuenta", DbType.String, If(Cuenta, ""))
        Dim Variable As String = ""

        Try
            dbCommand.CommandTimeout = 100000000

            Using dr As DbDataReader = Db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    While dr.Read()
                        ' If the account matches more than once, the last row read wins.
                        Variable = IIf(IsDBNull(dr("variable")), "", dr("variable"))
                    End While
                    Return Variable
                End If
            End Using

            Variable = ""
            Return Variable
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the editable fields of one account, identified by code and plan, after logging an
    ''' audit movement with code 2, all in one transaction. cuenta, idplancontable and cuenta_padre
    ''' are not in the SET list, so an account cannot be renamed or moved to another parent here.
    ''' Returns True only when exactly one row changed.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Plan_Contable_BE) As Boolean

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand

        Dim Sql As String
        Dim Actualizado As Boolean

        Try
            Using DbConnection As DbConnection = Db.CreateConnection()
                DbConnection.Open()
                Dim DbTrans As DbTransaction = DbConnection.BeginTransaction

                Try
                    'Auditoria
                    If BE.IdAuditoria = 0 Then
                        ' An account stored without an audit id receives one now, and the UPDATE
                        ' below stores it in the row.
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("PLAN_CONTABLE", DbTrans)
                    End If

                    If BE.IdAuditoria > 0 Then
                        Actualizado = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Descripcion, DbTrans)
                        If Actualizado = True Then

                            'Plan Contable
                            Sql = "UPDATE plan_contable SET descripcion=@descripcion," & _
                                                                    "monetaria=@monetaria," & _
                                                                    "documento_obligatorio=@documento_obligatorio," & _
                                                                    "auxiliar_obligatorio=@auxiliar_obligatorio," & _
                                                                    "cc_obligatorio=@cc_obligatorio," & _
                                                                    "fecven_obligatorio=@fecven_obligatorio," & _
                                                                    "moneda=@moneda," & _
                                                                    "codigo_moneda=@codigo_moneda," & _
                                                                    "codigo_funcion=@codigo_funcion," & _
                                                                    "codigo_naturaleza=@codigo_naturaleza," & _
                                                                    "cuenta_pdt=@cuenta_pdt," & _
                                                                    "tipo_cuenta='" & BE.Tipo_Cuenta & "'," & _
                                                                    "debe_auto=@debe_auto," & _
                                                                    "haber_auto=@haber_auto," & _
                                                                    "idauditoria='" & BE.IdAuditoria & "'," & _
                                                                    "flag_ultimonivel=@flag_ultimonivel," & _
                                                                    "anexo_obligatorio=@anexo_obligatorio," & _
                                                                    "idtipoanexo=" & IIf(BE.IdTipoAnexo = 0, "NULL", "'" & CStr(BE.IdTipoAnexo) & "'") & " " & _
                                                                    "WHERE cuenta=@cuenta AND idplancontable='" & BE.IdPlanContable & "'"

                            ' tipo_cuenta, idauditoria and idplancontable are embedded as quoted
                            ' literals. An idtipoanexo of 0 clears the column with NULL.
                            dbCommand = Db.GetSqlStringCommand(Sql)
                            Db.AddInParameter(dbCommand, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                            Db.AddInParameter(dbCommand, "@monetaria", DbType.String, If(BE.Monetaria, ""))
                            Db.AddInParameter(dbCommand, "@documento_obligatorio", DbType.String, If(BE.Documento_Obligatorio, ""))
                            Db.AddInParameter(dbCommand, "@auxiliar_obligatorio", DbType.String, If(BE.Auxiliar_Obligatorio, ""))
                            Db.AddInParameter(dbCommand, "@cc_obligatorio", DbType.String, If(BE.CC_Obligatorio, ""))
                            Db.AddInParameter(dbCommand, "@fecven_obligatorio", DbType.String, If(BE.FecVen_Obligatorio, ""))
                            Db.AddInParameter(dbCommand, "@moneda", DbType.String, If(BE.Moneda, ""))
                            Db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                            ' Empty or Nothing values for these four columns are stored as NULL,
                            ' matching what Nuevo writes. The other text fields are stored as "".
                            Db.AddInParameter(dbCommand, "@codigo_funcion", DbType.String, IIf(BE.Codigo_Funcion = "", DBNull.Value, BE.Codigo_Funcion))
                            Db.AddInParameter(dbCommand, "@codigo_naturaleza", DbType.String, IIf(BE.Codigo_Naturaleza = "", DBNull.Value, BE.Codigo_Naturaleza))
                            Db.AddInParameter(dbCommand, "@cuenta_pdt", DbType.String, If(BE.Cuenta_PDT, ""))
                            Db.AddInParameter(dbCommand, "@debe_auto", DbType.String, IIf(BE.Debe_Auto = "", DBNull.Value, BE.Debe_Auto))
                            Db.AddInParameter(dbCommand, "@haber_auto", DbType.String, IIf(BE.Haber_Auto = "", DBNull.Value, BE.Haber_Auto))
                            Db.AddInParameter(dbCommand, "@flag_ultimonivel", DbType.String, If(BE.Flag_UltimoNivel, ""))
                            Db.AddInParameter(dbCommand, "@anexo_obligatorio", DbType.String, If(BE.Anexo_Obligatorio, ""))
                            Db.AddInParameter(dbCommand, "@cuenta", DbType.String, If(BE.Cuenta, ""))
                            dbCommand.CommandTimeout = 100000000
                            ' Zero rows means the code is not in that plan. The transaction,
                            ' including the audit movement, is then rolled back and False is
                            ' returned.
                            Actualizado = Db.ExecuteNonQuery(dbCommand, DbTrans) = 1
                            If Actualizado = True Then
                                DbTrans.Commit()
                                Return True
                            End If
                        End If
                    End If

                    DbTrans.Rollback()
                    Return False
                Catch ex As Exception
                    DbTrans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch exc As Exception
            Throw New Exception(exc.Message)
        End Try

    End Function

    ''' <summary>
    ''' Updates the text fields of one annex type by id, with an audit movement code 2 in the same
    ''' transaction. The id itself is not changed. Returns False when no row has that id.
    ''' </summary>
    Public Shared Function Actualiza_Tipo_Anexo(ByVal BE As Plan_Contable_BE.TipoAnexoBE) As Boolean

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand

        Dim Sql As String = ""
        Dim Actualiza As Boolean

        Try
            Using DbConnection As DbConnection = Db.CreateConnection()
                DbConnection.Open()
                Dim DbTrans As DbTransaction = DbConnection.BeginTransaction

                Try
                    'Auditoria
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("PLAN_CONTABLE_TIPOANEXO", DbTrans)
                    End If

                    If BE.IdAuditoria > 0 Then
                        Actualiza = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.TipoAnexo, DbTrans)
                        If Actualiza = True Then

                            ' The audit id is stamped into the row as a quoted literal, so the row
                            ' points to the audit record written just above.
                            Sql = "UPDATE plan_contable_tipoanexo SET tipoanexo=@tipoanexo,idauditoria='" & BE.IdAuditoria & "',codigo_estado=@codigo_estado,abreviado=@abreviado WHERE idtipoanexo='" & BE.IdTipoAnexo & "' "
                            dbCommand = Db.GetSqlStringCommand(Sql)
                            Db.AddInParameter(dbCommand, "@tipoanexo", DbType.String, If(BE.TipoAnexo, ""))
                            Db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            Db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            dbCommand.CommandTimeout = 100000000
                            Actualiza = Db.ExecuteNonQuery(dbCommand, DbTrans) = 1
                            If Actualiza = True Then
                                DbTrans.Commit()
                                Return True
                            End If

                        End If
                    End If

                    DbTrans.Rollback()
                    Return False
                Catch ex As Exception
                    DbTrans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch exc As Exception
            Throw New Exception(exc.Message)
        End Try

    End Function

    ''' <summary>
    ''' Updates an annex's text fields and its type id, so an annex can be moved under another annex
    ''' type. Its audit movement and the update commit together only when exactly one row matches
    ''' IdAnexo.
    ''' </summary>
    Public Shared Function Actualiza_Anexo(ByVal BE As Plan_Contable_BE.AnexoBE) As Boolean

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand

        Dim Sql As String = ""
        Dim Actualiza As Boolean

        Try
            Using DbConnection As DbConnection = Db.CreateConnection()
                DbConnection.Open()
                Dim DbTrans As DbTransaction = DbConnection.BeginTransaction

                Try
                    'Auditoria
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("PLAN_CONTABLE_ANEXO", DbTrans)
                    End If

                    If BE.IdAuditoria > 0 Then
                        Actualiza = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Anexo, DbTrans)
                        If Actualiza = True Then

                            ' IdTipoAnexo is written as given, with no NULL handling, so 0 is
                            ' stored as the value 0 rather than NULL.
                            Sql = "UPDATE plan_contable_anexo SET anexo=@anexo,idauditoria='" & BE.IdAuditoria & "',codigo_estado=@codigo_estado,abreviado=@abreviado,idtipoanexo='" & BE.IdTipoAnexo & "' WHERE idanexo='" & BE.IdAnexo & "' "
                            dbCommand = Db.GetSqlStringCommand(Sql)
                            Db.AddInParameter(dbCommand, "@anexo", DbType.String, If(BE.Anexo, ""))
                            Db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            Db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            dbCommand.CommandTimeout = 100000000
                            Actualiza = Db.ExecuteNonQuery(dbCommand, DbTrans) = 1
                            If Actualiza = True Then
                                DbTrans.Commit()
                                Return True
                            End If

                        End If
                    End If

                    DbTrans.Rollback()
                    Return False
                Catch ex As Exception
                    DbTrans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch exc As Exception
            Throw New Exception(exc.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes one account by code and plan with a single statement, outside any transaction and
    ''' without an audit record. Returns True only when exactly one row was removed. The parent's
    ''' flag_ultimonivel is left as it is.
    ''' </summary>
    Public Shared Function Elimina(ByVal Cuenta As String, ByVal IdPlanContable As Integer) As Boolean

        Dim Sql As String = "DELETE FROM plan_contable WHERE cuenta=@cuenta AND idplancontable='" & IdPlanContable & "'"

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(dbCommand, "@cuenta", DbType.String, If(Cuenta, ""))

        Try
            dbCommand.CommandTimeout = 100000000
            ' A code that does not exist deletes nothing and returns False rather than throwing.
            Return Db.ExecuteNonQuery(dbCommand) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Lists the cost centres attached to the configured company, with their descriptions. The LEFT
    ''' JOIN keeps a cost centre whose header row is missing, with a null description. With no
    ''' declared return type the function returns Object, so callers receive the DataTable through
    ''' late binding.
    ''' </summary>
    Public Shared Function Lista_CB_Empresa()
        Dim Sql As String = "SELECT a.idcc,b.descripcion FROM centrocosto_empresa a LEFT JOIN centrocosto_cabecera b ON a.idcc=b.idcc WHERE a.idempresa=@idempresa"

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(dbCommand, "@idempresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("idempresa"), ""))

        Try
            dbCommand.CommandTimeout = 100000000
            Dim dtResultado As DataTable = Db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtResultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists the plan assigned to each year for the configured company, newest year first. Like
    ''' Lista_CB_Empresa, it returns Object.
    ''' </summary>
    Public Shared Function Lista_CB_Empresa_Anio()
        Dim Sql As String = "SELECT idplancontable,anio FROM plan_contable_empresa_anio WHERE idempresa=@idempresa ORDER BY anio DESC"

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(dbCommand, "@idempresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("idempresa"), ""))

        Try
            dbCommand.CommandTimeout = 100000000
            Dim dtResultado As DataTable = Db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtResultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the plan id linked to the configured company for the current calendar year, taken
    ''' from the local clock. ExecuteScalar reads only the first column of the first row. With no
    ''' row it yields Nothing, which CInt turns into 0.
    ''' </summary>
    Public Shared Function traerIDPlanContablePorEmpresaPorAnio() As Integer

        Dim Sql As String = "SELECT idplancontable FROM plan_contable_empresa_anio WHERE idempresa=@idempresa and anio='" & Now.Year & "' ORDER BY anio DESC"

        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(dbCommand, "@idempresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("idempresa"), ""))
        Dim resultado As Integer = 0
        Try
            dbCommand.CommandTimeout = 100000000
            resultado = CInt(Db.ExecuteScalar(dbCommand))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Returns the plan id for the configured company and the given year, or 0 when no link exists
    ''' or the id is null. NOLOCK reads without waiting on writers, so a link that is not yet
    ''' committed can be seen.
    ''' </summary>
    Public Shared Function Obtener_IdPlanContable_Empresa_Anio(ByVal Anio As Integer) As Integer
        Dim Sql As String = "SELECT idplancontable FROM plan_contable_empresa_anio a with (nolock) WHERE anio='" & Anio & "' AND idempresa=@idempresa "
        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(dbCommand, "@idempresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("idempresa"), ""))

        Dim IdPlanContable As Integer = 0
        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = Db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    ' If more than one link exists for the year, the last row read is returned.
                    While dr.Read()
                        IdPlanContable = IIf(IsDBNull(dr("idplancontable")), 0, dr("idplancontable"))
                    End While
                    Return IdPlanContable
                End If
            End Using
            IdPlanContable = 0
            Return IdPlanContable
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the last-level accounts of the plan linked to the configured company for a year.
    ''' Each comes with a display text built from code and description, such as "1011 - Cash"; a
    ''' null description leaves just "1011 - ". The flag_ultimonivel filter in WHERE also drops the
    ''' all-null rows the LEFT JOIN would produce for a year whose plan has no accounts.
    ''' </summary>
    Public Shared Function traerCuentas(ByVal anio As Integer) As DataTable
        Dim Db As Database
        Db = New SqlDatabase(General.Conexion())
        Dim strQuery As String
        strQuery = "SELECT b.cuenta,b.cuenta+' - '+ISNULL(b.descripcion,'') AS descripcion FROM plan_contable_empresa_anio a with (nolock) LEFT JOIN plan_contable b with (nolock) ON a.idplancontable=b.idplancontable WHERE a.anio=" & anio & " and flag_ultimonivel='S' and a.idempresa=@idempresa "
        Dim dbCommand As DbCommand = Db.GetSqlStringCommand(strQuery)
        Db.AddInParameter(dbCommand, "@idempresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("idempresa"), ""))
        Try
            dbCommand.CommandTimeout = 100000000
            ' A year with no linked plan, or a plan with no last-level accounts, gives an empty
            ' table.
            Dim dtResultado As DataTable = Db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtResultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

End Class
