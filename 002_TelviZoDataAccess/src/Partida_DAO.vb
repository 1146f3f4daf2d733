' Reads and writes a tree of budget items stored in m_partidas, where each code is a dotted path
' such as "3.2.1", and the items' links to accounts in m_partidas_contable. Every method builds
' its own SqlDatabase from General.Conexion and runs a text command, so no state is shared between
' calls. Nuevo, Actualiza and Actualiza_Detalles each open one connection and one transaction, get
' or reuse an audit id through Auditoria_DAO, record an audit movement, and only then write the
' item. They commit only when each step succeeds and otherwise roll back. Failures reach callers
' as a new Exception that carries only the original message.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Every member is Shared and the class has no fields, so callers never create an instance and one
''' call cannot affect another except through the database.
''' </summary>
Public Class Partida_DAO

    ''' <summary>
    ''' Returns every item in m_partidas plus two synthetic root rows, "INGRESOS" with
    ''' partida_codigo "I" and "EGRESOS" with "E". partida_codigo puts ingreso_egreso in front of
    ''' the code, and a top-level item with no parent gets ingreso_egreso itself as partida_padre.
    ''' So a level-1 item "3" with ingreso_egreso "I" gets partida_codigo "I.3" and partida_padre
    ''' "I", which is the partida_codigo of the INGRESOS row.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable

        Dim _Tabla As DataTable
        ' valor is the sort key. A level-1 code gets a trailing '0' and deeper codes lose their
        ' dots, so "3" gives 30, "3.1" gives 31 and "3.2.1" gives 321, which puts a parent ahead
        ' of its first children. A code with any character other than digits and dots makes the
        ' CAST fail, and the method then throws.
        Dim _Ope As String = "SELECT partida AS niveles,partida,partida_nombre,nivel,(ingreso_egreso+'.'+partida) AS partida_codigo," & _
                                    "(ISNULL((ingreso_egreso+'.'+partida_padre),ingreso_egreso)) AS partida_padre," & _
                                    "valor=CAST(CASE WHEN nivel=1 THEN partida+'0' ELSE REPLACE(partida,'.','') END AS INT),ISNULL(idauditoria,0) AS idauditoria,codigo_equivalente " & _
                                    "FROM m_partidas " & _
                                    "ORDER BY valor "

        Dim EnterpriseDB As New SqlDatabase(General.Conexion)
        Dim UnSQLStringCommand As DbCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
        Dim _Fila As DataRow
        Try
            UnSQLStringCommand.CommandTimeout = 100000000
            _Tabla = EnterpriseDB.ExecuteDataSet(UnSQLStringCommand).Tables(0)
            ' The two root rows are added after the query runs, so they sit at the end of the
            ' table and are not placed by ORDER BY. Their nivel and valor are 0. Columns not set
            ' here, such as idauditoria and codigo_equivalente, keep the new row's defaults.
            _Fila = _Tabla.NewRow()
            _Fila("niveles") = "INGRESOS"
            _Fila("partida") = ""
            _Fila("partida_nombre") = ""
            _Fila("nivel") = "0"
            _Fila("partida_codigo") = "I"
            _Fila("partida_padre") = ""
            _Fila("valor") = 0
            _Tabla.Rows.Add(_Fila)
            _Fila = _Tabla.NewRow()
            _Fila("niveles") = "EGRESOS"
            _Fila("partida") = ""
            _Fila("partida_nombre") = ""
            _Fila("nivel") = "0"
            _Fila("partida_codigo") = "E"
            _Fila("partida_padre") = ""
            _Fila("valor") = 0
            _Tabla.Rows.Add(_Fila)
            ' AcceptChanges marks the added root rows as Unchanged, so code that checks RowState
            ' or hands the table to an adapter does not treat them as pending inserts.
            _Tabla.AcceptChanges()
            Return _Tabla
        Catch ex As Exception
            ' The rethrown Exception keeps only the message text; the original exception type and
            ' inner exception are not carried over.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the same tree as Listar_Todos, with each item's linked account for one accounting
    ''' plan. The LEFT JOINs keep items that have no link, and ISNULL puts IdPlanContable into
    ''' idplancontable for those rows. Anio is copied into every row as the column anio and does not
    ''' filter anything.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal IdPlanContable As Integer, ByVal Anio As Integer) As DataTable

        Dim _Tabla As DataTable
        ' The WHERE keeps an item if it has no link at all or if it is linked to the requested
        ' plan. Example with IdPlanContable 3: an item with no link row resolves to '3'='3' and is
        ' kept, while an item linked only to plan 5 resolves to '5'='3' and is dropped. Only items
        ' whose codigo_estado is '01' or NULL are returned.
        Dim _Ope As String = "SELECT a.partida AS niveles,a.partida,a.partida_nombre,a.nivel,(a.ingreso_egreso+'.'+a.partida) AS partida_codigo," & _
                                    "(ISNULL((a.ingreso_egreso+'.'+a.partida_padre),a.ingreso_egreso)) AS partida_padre," & _
                                    "valor=CAST(CASE WHEN a.nivel=1 THEN a.partida+'0' ELSE REPLACE(a.partida,'.','') END AS INT),c.descripcion,ISNULL(b.cuenta,'') AS cuenta,ISNULL(b.idplancontable," & IdPlanContable & ") AS idplancontable,b.codigo_estado,ISNULL(b.idauditoria,0) AS idauditoria," & Anio & " AS anio " & _
                                    "FROM m_partidas a " & _
                                    "LEFT JOIN m_partidas_contable b ON a.partida=b.partida " & _
                                    "LEFT JOIN plan_contable c ON b.idplancontable=c.idplancontable AND b.cuenta=c.cuenta " & _
                                    "WHERE ISNULL(b.idplancontable,ISNULL(c.idplancontable,'" & IdPlanContable & "'))='" & IdPlanContable & "' AND ISNULL(a.codigo_estado,'01')='01' ORDER BY valor"

        Dim EnterpriseDB As New SqlDatabase(General.Conexion)
        Dim UnSQLStringCommand As DbCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
        Dim _Fila As DataRow
        Try
            UnSQLStringCommand.CommandTimeout = 100000000
            _Tabla = EnterpriseDB.ExecuteDataSet(UnSQLStringCommand).Tables(0)
            ' These are the same two root rows as in Listar_Todos. Their descripcion, cuenta,
            ' idplancontable and anio columns are not set.
            _Fila = _Tabla.NewRow()
            _Fila("niveles") = "INGRESOS"
            _Fila("partida") = ""
            _Fila("partida_nombre") = ""
            _Fila("nivel") = "0"
            _Fila("partida_codigo") = "I"
            _Fila("partida_padre") = ""
            _Fila("valor") = 0
            _Tabla.Rows.Add(_Fila)
            _Fila = _Tabla.NewRow()
            _Fila("niveles") = "EGRESOS"
            _Fila("partida") = ""
            _Fila("partida_nombre") = ""
            _Fila("nivel") = "0"
            _Fila("partida_codigo") = "E"
            _Fila("partida_padre") = ""
            _Fila("valor") = 0
            _Tabla.Rows.Add(_Fila)
            _Tabla.AcceptChanges()
            Return _Tabla
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Counts items that match the given filters. Each empty string argument, and a Nivel of 0 or
    ''' less, leaves its filter out, and VB compares a Nothing string as equal to "". Partida is an
    ''' exclusion, not a match, so the row with that code is not counted. Example: ("3.4", "3",
    ''' "Materiales", 2) counts level-2 children of "3" named "Materiales" other than "3.4". With
    ''' every filter empty it counts every item with a non-NULL code.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Partida As String, ByVal Partida_Padre As String, ByVal Partida_Nombre As String, ByVal Nivel As Integer) As Integer

        Dim _Ope As String = "SELECT COUNT(partida) FROM m_partidas WHERE NOT partida IS NULL "
        If Partida > "" Then _Ope = _Ope & "AND partida<>@partida "
        If Partida_Padre <> "" Then _Ope = _Ope & "AND partida_padre=@partida_padre "
        If Partida_Nombre <> "" Then _Ope = _Ope & "AND partida_nombre=@partida_nombre "
        If Nivel > 0 Then _Ope = _Ope & "AND nivel='" & Nivel & "' "

        Dim EnterpriseDB As New SqlDatabase(General.Conexion)
        Dim UnSQLStringCommand As DbCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
        ' Parameters are added under exactly the same conditions that added their clauses, so the
        ' command has one value for each placeholder in its text, and no value without a
        ' placeholder.
        If Partida > "" Then EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida", DbType.String, Partida)
        If Partida_Padre <> "" Then EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida_padre", DbType.String, Partida_Padre)
        If Partida_Nombre <> "" Then EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida_nombre", DbType.String, Partida_Nombre)
        Try
            UnSQLStringCommand.CommandTimeout = 100000000
            Return CInt(EnterpriseDB.ExecuteScalar(UnSQLStringCommand))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts a new item whose code is generated here from its siblings. It returns the generated
    ''' code on success and "" when any step reports failure. The audit record, the audit movement,
    ''' the code lookup and the insert all run in one transaction, so a failure at any step leaves
    ''' none of them in the database.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Partida_BE) As String

        Dim EnterpriseDB As New SqlDatabase(General.Conexion)
        Dim UnSQLStringCommand As DbCommand
        Dim _Result As Integer = 0
        Dim Codigo, _Ope As String
        Try
            Using UnConnection As DbConnection = EnterpriseDB.CreateConnection
                UnConnection.Open()
                Dim UnTransaction As DbTransaction = Nothing
                UnTransaction = UnConnection.BeginTransaction
                Try
                    ' BE is changed in place: when it arrives with IdAuditoria 0, it keeps the new
                    ' audit id even if the transaction is later rolled back.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_PARTIDAS", UnTransaction)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Partida_Nombre, UnTransaction) Then
                            ' A top-level item gets the largest numeric level-1 code plus one, and
                            ' its level (_Result) is 1. Example: existing codes "1", "2" and "7"
                            ' give "8"; no level-1 rows gives "1". UPDLOCK with HOLDLOCK keeps the
                            ' rows read locked until commit, so two concurrent inserts of this
                            ' kind cannot both read the same maximum.
                            If BE.Partida_Padre = "" Then
                                Dim _Tabla As DataTable
                                Dim Row As DataRow
                                Dim _Valor As Integer
                                _Ope = "SELECT partida FROM m_partidas WITH (UPDLOCK, HOLDLOCK) WHERE nivel=1 "
                                UnSQLStringCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
                                UnSQLStringCommand.CommandTimeout = 100000000
                                _Tabla = EnterpriseDB.ExecuteDataSet(UnSQLStringCommand, UnTransaction).Tables(0)
                                If _Tabla.Rows.Count > 0 Then
                                    _Valor = 0
                                    For Each Row In _Tabla.Rows
                                        ' Codes are compared as integers, so "10" outranks "9". A
                                        ' non-numeric level-1 code makes CInt throw, which rolls
                                        ' back the whole insert.
                                        If CInt(Row("partida")) > _Valor Then _Valor = CInt(Row("partida"))
                                    Next
                                    Codigo = CStr(_Valor + 1)
                                Else
                                    Codigo = "1"
                                End If
                                _Result = 1
                            Else
                                Dim _Tabla As DataTable
                                Dim Row As DataRow
                                ' For a child item, the new level is the parent's nivel plus one.
                                ' If the parent code does not exist, the method returns "" at
                                ' once: nothing is committed, and the open transaction ends when
                                ' the outer Using closes the connection.
                                _Ope = "SELECT nivel FROM m_partidas WHERE partida=@partida_padre"
                                UnSQLStringCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
                                EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida_padre", DbType.String, BE.Partida_Padre)
                                UnSQLStringCommand.CommandTimeout = 100000000
                                Dim dr As DbDataReader = EnterpriseDB.ExecuteReader(UnSQLStringCommand, UnTransaction)
                                Using dr
                                    If dr.HasRows Then
                                        Do While dr.Read
                                            ' If several rows share the parent code, the level
                                            ' comes from the last row read.
                                            _Result = dr("nivel") + 1
                                        Loop
                                    Else
                                        Return ""
                                    End If
                                    dr.Close()
                                End Using
                                _Ope = ""
                                UnSQLStringCommand.Dispose()
                                ' Reads the existing siblings, which have the same parent and the
                                ' same new level, under the same locks as the top-level branch.
                                ' This keeps two concurrent child inserts under one parent from
                                ' computing the same next code.
                                _Ope = "SELECT partida FROM m_partidas WITH (UPDLOCK, HOLDLOCK) WHERE nivel='" & _Result & "' AND partida_padre=@partida_padre "
                                UnSQLStringCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
                                EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida_padre", DbType.String, BE.Partida_Padre)
                                UnSQLStringCommand.CommandTimeout = 100000000
                                _Tabla = EnterpriseDB.ExecuteDataSet(UnSQLStringCommand, UnTransaction).Tables(0)
                                If _Tabla.Rows.Count > 0 Then
                                    Dim Arr() As String
                                    Dim Ult, Va As Integer
                                    Dim cod As String
                                    Ult = 0
                                    cod = ""
                                    ' Finds the sibling whose last segment is numerically largest
                                    ' and rebuilds that sibling's code with the last segment plus
                                    ' one. Example: siblings "3.1", "3.2" and "3.10" under "3"
                                    ' have last segments 1, 2 and 10, so the result is "3.11".
                                    ' With no siblings the code is the parent code plus ".1", so
                                    ' "3.2" gives "3.2.1".
                                    For Each Row In _Tabla.Rows
                                        Arr = Row("partida").ToString.Split("."c)
                                        If CInt(Arr(Arr.Length - 1)) > Ult Then
                                            Ult = CInt(Arr(Arr.Length - 1))
                                            cod = ""
                                            For Va = 0 To Arr.Length - 1
                                                ' This single-line If copies the first segment,
                                                ' copies each middle segment with a dot in front,
                                                ' and replaces the last segment with its value plus
                                                ' one. Example: "3.2.4" builds "3", then "3.2", then
                                                ' "3.2.5".
                                                If Va = 0 Then cod = Arr(Va) Else If Va = Arr.Length - 1 Then cod = cod & "." & (CInt(Arr(Va)) + 1) Else cod = cod & "." & Arr(Va)
                                            Next
                                        End If
                                    Next
                                    Codigo = cod
                                Else
                                    Codigo = BE.Partida_Padre & ".1"
                                End If
                            End If
                            _Ope = ""
                            UnSQLStringCommand.Dispose()
                            _Ope = "INSERT INTO m_partidas (partida,partida_nombre,partida_padre,ingreso_egreso,nivel,codigo_estado,flag_subcontrato,flag_obra,idauditoria,flag_detraccion," & _
                                                                                         "codigo_equivalente) VALUES (@partida,@partida_nombre,"
                            _Ope = _Ope & IIf(BE.Partida_Padre = "", "NULL", "@partida_padre") & "," & "@ingreso_egreso,'" & _Result & "'," & "@codigo_estado,@flag_subcontrato," & "@flag_obra,'" & BE.IdAuditoria & "'," & "@flag_detraccion,@codigo_equivalente)"
                            UnSQLStringCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida", DbType.String, Codigo)
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida_nombre", DbType.String, If(BE.Partida_Nombre, ""))
                            If BE.Partida_Padre <> "" Then EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida_padre", DbType.String, BE.Partida_Padre)
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@ingreso_egreso", DbType.String, If(BE.Ingreso_Egreso, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@flag_subcontrato", DbType.String, If(BE.Flag_SubContrato, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@flag_obra", DbType.String, If(BE.Flag_Obra, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@flag_detraccion", DbType.String, If(BE.Flag_Detraccion, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@codigo_equivalente", DbType.String, If(BE.Codigo_Equivalente, ""))
                            UnSQLStringCommand.CommandTimeout = 100000000
                            ' The transaction commits only when exactly one row is inserted, and
                            ' the generated code is returned so the caller can learn it. Otherwise
                            ' everything written in this call, audit rows included, is rolled
                            ' back.
                            If (EnterpriseDB.ExecuteNonQuery(UnSQLStringCommand, UnTransaction) = 1) Then
                                UnTransaction.Commit()
                                Return Codigo
                            Else
                                UnTransaction.Rollback()
                                Return ""
                            End If
                        Else
                            UnTransaction.Rollback()
                            Return ""
                        End If
                    Else
                        UnTransaction.Rollback()
                        Return ""
                    End If
                Catch ex As Exception
                    ' The inner handler rolls back before rethrowing, and the outer handler wraps
                    ' the exception again, so the original message passes through both wrappers
                    ' unchanged.
                    UnTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one item by code into a Partida_BE. NULL columns become defaults: "" for text, "N" for
    ''' the three flags, -1 for nivel, "01" for codigo_estado and 0 for idauditoria. If no row
    ''' matches, it returns a fresh entity whose Partida is "". If several rows match, the last row
    ''' read wins.
    ''' </summary>
    Public Shared Function Obtener(ByVal Partida As String) As Partida_BE

        Dim _Ope As String = "SELECT partida,partida_nombre,partida_padre,ingreso_egreso,flag_subcontrato,nivel,flag_obra,codigo_estado,idauditoria,flag_detraccion,codigo_equivalente " & _
                             "FROM m_partidas WHERE partida=@partida "
        Dim EnterpriseDB As New SqlDatabase(General.Conexion)
        Dim UnSQLStringCommand As DbCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
        EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida", DbType.String, If(Partida, ""))
        Dim BE As New Partida_BE
        Try
            UnSQLStringCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = EnterpriseDB.ExecuteReader(UnSQLStringCommand)
                If dr.HasRows Then
                    Do While dr.Read
                        BE.Partida = IIf(IsDBNull(dr("partida")), "", dr("partida"))
                        BE.Partida_Nombre = IIf(IsDBNull(dr("partida_nombre")), "", dr("partida_nombre"))
                        BE.Partida_Padre = IIf(IsDBNull(dr("partida_padre")), "", dr("partida_padre"))
                        BE.Ingreso_Egreso = IIf(IsDBNull(dr("ingreso_egreso")), "", dr("ingreso_egreso"))
                        BE.Flag_SubContrato = IIf(IsDBNull(dr("flag_subcontrato")), "N", dr("flag_subcontrato"))
                        ' IIf evaluates both branches and returns Object, so each assignment
                        ' depends on VB's late-bound conversion into the property's type.
                        BE.Nivel = IIf(IsDBNull(dr("nivel")), -1, dr("nivel"))
                        BE.Flag_Obra = IIf(IsDBNull(dr("flag_obra")), "N", dr("flag_obra"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Flag_Detraccion = IIf(IsDBNull(dr("flag_detraccion")), "N", dr("flag_detraccion"))
                        BE.Codigo_Equivalente = IIf(IsDBNull(dr("codigo_equivalente")), "", dr("codigo_equivalente"))
                    Loop
                    Return BE
                End If
            End Using
            BE.Partida = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads the link row for one item, account and plan. If there is no match, it returns a new
    ''' DetalleBE with Cuenta "" and Codigo_Estado "01", and its other properties stay as newly
    ''' constructed.
    ''' </summary>
    Public Shared Function Obtener_Detalles(ByVal Partida As String, ByVal Cuenta As String, ByVal IdPlancontable As Integer) As Partida_BE.DetalleBE

        Dim _Ope As String = "SELECT partida,cuenta,idplancontable,idauditoria,codigo_estado " & _
                             "FROM m_partidas_contable WHERE partida=@partida AND cuenta=@cuenta AND idplancontable='" & IdPlancontable & "'"
        Dim EnterpriseDB As New SqlDatabase(General.Conexion)
        Dim UnSQLStringCommand As DbCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
        EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida", DbType.String, If(Partida, ""))
        EnterpriseDB.AddInParameter(UnSQLStringCommand, "@cuenta", DbType.String, If(Cuenta, ""))
        Dim BE As New Partida_BE.DetalleBE
        Try
            UnSQLStringCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = EnterpriseDB.ExecuteReader(UnSQLStringCommand)
                If dr.HasRows Then
                    Do While dr.Read
                        BE.Partida = IIf(IsDBNull(dr("partida")), "", dr("partida"))
                        BE.Cuenta = IIf(IsDBNull(dr("cuenta")), "", dr("cuenta"))
                        BE.IdPlanContable = IIf(IsDBNull(dr("idplancontable")), 0, dr("idplancontable"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                    Loop
                    Return BE
                End If
            End Using
            BE.Cuenta = ""
            BE.Codigo_Estado = "01"
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the account linked to an item in the plan assigned to the configured company for the
    ''' given year. The condition a.idplancontable=b.idplancontable in the WHERE drops every row the
    ''' LEFT JOIN left unmatched, so the join acts as an inner join. If several accounts match, the
    ''' last one read is returned; if none match, the result is "".
    ''' </summary>
    Public Shared Function Obtener_Cuenta(ByVal Partida As String, ByVal Anio As Integer) As String

        Dim _Ope As String = "SELECT a.cuenta " & _
                             "FROM m_partidas_contable a " & _
                             "LEFT JOIN plan_contable_empresa_anio b ON a.idplancontable=b.idplancontable AND b.anio='" & Anio & "' AND b.idempresa=@idempresa " & _
                             "WHERE a.partida=@partida AND a.idplancontable=b.idplancontable"
        Dim EnterpriseDB As New SqlDatabase(General.Conexion)
        Dim UnSQLStringCommand As DbCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
        ' When the idempresa app setting is missing, the empty string is sent as the company
        ' parameter.
        EnterpriseDB.AddInParameter(UnSQLStringCommand, "@idempresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("idempresa"), ""))
        EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida", DbType.String, If(Partida, ""))
        Dim _Cuenta As String = ""
        Try
            UnSQLStringCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = EnterpriseDB.ExecuteReader(UnSQLStringCommand)
                If dr.HasRows Then
                    Do While dr.Read
                        _Cuenta = IIf(IsDBNull(dr("cuenta")), "", dr("cuenta"))
                    Loop
                    Return _Cuenta
                End If
            End Using
            _Cuenta = ""
            Return _Cuenta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Updates an item's descriptive fields and flags inside one audited transaction. It returns
    ''' True only when exactly one row has the code; otherwise it rolls back and returns False. The
    ''' statement never changes partida, partida_padre or nivel, so an item's code and place in the
    ''' tree stay the same.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Partida_BE) As Boolean

        Dim _Ope As String = ""
        Dim UnSQLStringCommand As DbCommand
        Dim EnterpriseDB As New SqlDatabase(General.Conexion)
        Try
            Using UnConnection As DbConnection = EnterpriseDB.CreateConnection
                UnConnection.Open()
                Dim UnTransaction As DbTransaction
                UnTransaction = UnConnection.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_PARTIDAS", UnTransaction)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Partida_Nombre, UnTransaction) Then
                            _Ope = "UPDATE m_partidas SET " & _
                                   "partida_nombre=@partida_nombre," & _
                                   "ingreso_egreso=@ingreso_egreso," & _
                                   "flag_subcontrato=@flag_subcontrato," & _
                                   "flag_obra=@flag_obra," & _
                                   "codigo_estado=@codigo_estado," & _
                                   "idauditoria='" & BE.IdAuditoria & "'," & _
                                   "flag_detraccion=@flag_detraccion," & _
                                   "codigo_equivalente=@codigo_equivalente " & _
                                   "WHERE partida=@partida"
                            UnSQLStringCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida_nombre", DbType.String, If(BE.Partida_Nombre, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@ingreso_egreso", DbType.String, If(BE.Ingreso_Egreso, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@flag_subcontrato", DbType.String, If(BE.Flag_SubContrato, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@flag_obra", DbType.String, If(BE.Flag_Obra, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@flag_detraccion", DbType.String, If(BE.Flag_Detraccion, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@codigo_equivalente", DbType.String, If(BE.Codigo_Equivalente, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida", DbType.String, If(BE.Partida, ""))
                            UnSQLStringCommand.CommandTimeout = 100000000
                            ' Propagation and commit happen only when the main update hit exactly
                            ' one row. If no row or several rows have the code, control falls
                            ' through to the rollback below.
                            If (EnterpriseDB.ExecuteNonQuery(UnSQLStringCommand, UnTransaction) = 1) Then
                                _Ope = ""
                                UnSQLStringCommand.Dispose()
                                ' After the main update succeeds, income/expense type and
                                ' flag_obra are copied to this item and every code that starts with
                                ' its code followed by a dot. Its descendants therefore inherit them.
                                ' The number of rows touched here is not checked.
                                _Ope = "UPDATE m_partidas SET ingreso_egreso=@ingreso_egreso,flag_obra=@flag_obra WHERE partida=@partida OR partida LIKE @partida + '.%'"
                                UnSQLStringCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
                                EnterpriseDB.AddInParameter(UnSQLStringCommand, "@ingreso_egreso", DbType.String, If(BE.Ingreso_Egreso, ""))
                                EnterpriseDB.AddInParameter(UnSQLStringCommand, "@flag_obra", DbType.String, If(BE.Flag_Obra, ""))
                                EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida", DbType.String, If(BE.Partida, ""))
                                UnSQLStringCommand.CommandTimeout = 100000000
                                EnterpriseDB.ExecuteNonQuery(UnSQLStringCommand, UnTransaction)
                                UnTransaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    UnTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    UnTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Replaces an item's account link for one plan. It first deletes every link the item has in
    ''' that plan, whatever the account, then inserts the single new link. After a successful call
    ''' the item has exactly one account in that plan. The delete's row count is not checked, so the
    ''' same call both creates a first link and replaces an existing one.
    ''' </summary>
    Public Shared Function Actualiza_Detalles(ByVal BE As Partida_BE.DetalleBE) As Boolean

        Dim _Ope As String = ""
        Dim UnSQLStringCommand As DbCommand
        Dim EnterpriseDB As New SqlDatabase(General.Conexion)
        Try
            Using UnConnection As DbConnection = EnterpriseDB.CreateConnection
                UnConnection.Open()
                Dim UnTransaction As DbTransaction
                UnTransaction = UnConnection.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_PARTIDAS_CONTABLE", UnTransaction)
                    If BE.IdAuditoria > 0 Then
                        ' The audit movement is recorded with the account code as its text, where
                        ' Actualiza uses the item name.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Cuenta, UnTransaction) Then
                            _Ope = "DELETE FROM m_partidas_contable WHERE partida=@partida AND idplancontable='" & BE.IdPlanContable & "'"
                            UnSQLStringCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida", DbType.String, If(BE.Partida, ""))
                            UnSQLStringCommand.CommandTimeout = 100000000
                            EnterpriseDB.ExecuteNonQuery(UnSQLStringCommand, UnTransaction)
                            _Ope = ""
                            UnSQLStringCommand.Dispose()
                            _Ope = "INSERT INTO m_partidas_contable (partida,idplancontable,codigo_estado,idauditoria,cuenta) VALUES (" & _
                                   "@partida," & _
                                   "'" & BE.IdPlanContable & "'," & _
                                   "@codigo_estado," & _
                                   "'" & BE.IdAuditoria & "'," & _
                                   "@cuenta)"
                            UnSQLStringCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida", DbType.String, If(BE.Partida, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            EnterpriseDB.AddInParameter(UnSQLStringCommand, "@cuenta", DbType.String, If(BE.Cuenta, ""))
                            UnSQLStringCommand.CommandTimeout = 100000000
                            ' The delete and the insert commit together only when the insert adds
                            ' one row; otherwise both are rolled back.
                            If (EnterpriseDB.ExecuteNonQuery(UnSQLStringCommand, UnTransaction) = 1) Then
                                UnTransaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    UnTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    UnTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes one item by code outside any transaction and without an audit entry. It returns True
    ''' only when exactly one row was removed. The statement names only the row with this exact
    ''' code, not rows whose codes extend it or rows in m_partidas_contable.
    ''' </summary>
    Public Shared Function Elimina(ByVal Partida As String) As Boolean

        Dim _Ope As String = "DELETE FROM m_partidas WHERE partida=@partida "
        Dim EnterpriseDB As New SqlDatabase(General.Conexion)
        Dim UnSQLStringCommand As DbCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
        EnterpriseDB.AddInParameter(UnSQLStringCommand, "@partida", DbType.String, If(Partida, ""))
        Try
            UnSQLStringCommand.CommandTimeout = 100000000
            Return (EnterpriseDB.ExecuteNonQuery(UnSQLStringCommand) = 1)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns active items, those with codigo_estado '01' or NULL, as a DataTable typed as Object,
    ''' for use as a list source. descripcion joins the code and the name, so "3.2" and "Materiales"
    ''' give "3.2 - Materiales". An empty or Nothing Ingreso_Egreso returns both types. There is no
    ''' ORDER BY, so row order is whatever the server returns.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Ingreso_Egreso As String) As Object

        Dim EnterpriseDB As Database
        Dim UnSQLStringCommand As DbCommand
        Dim _Ope As String = "SELECT partida,partida_nombre,descripcion = partida + ' - ' + partida_nombre FROM m_partidas WHERE ISNULL(codigo_estado,'01')='01' "
        If Ingreso_Egreso <> "" Then _Ope = _Ope & "AND ingreso_egreso=@ingreso_egreso"

        EnterpriseDB = New SqlDatabase(General.Conexion)
        UnSQLStringCommand = EnterpriseDB.GetSqlStringCommand(_Ope)
        ' The parameter is added under the same condition that appended its clause, so the command
        ' text and its parameters always agree.
        If Ingreso_Egreso <> "" Then EnterpriseDB.AddInParameter(UnSQLStringCommand, "@ingreso_egreso", DbType.String, Ingreso_Egreso)
        Try
            UnSQLStringCommand.CommandTimeout = 100000000
            Return EnterpriseDB.ExecuteDataSet(UnSQLStringCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
