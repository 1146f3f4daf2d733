Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common


''' <summary>
''' Every member is Shared and keeps no state. Each call builds its own SqlDatabase from
''' General.Conexion, so the methods need no call order and share nothing between calls.
''' </summary>
Public Class CuentaBanco_DAO
#Region " TABLAS "
    ''' <summary>
    ''' Returns the company's rows with codigo_banco '000' and flag_pos 'S'. A non-empty filtro is
    ''' appended verbatim after ' and ', so it must be a complete SQL condition on m_cuentabanco
    ''' columns. An empty filtro returns every matching row.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim strSQL As String = ""
        Dim cmd As DbCommand
        Dim db As Database
        ' The idempresa setting is read on each call and spliced in as a quoted literal. A missing
        ' key concatenates as an empty string.
        strSQL = "SELECT cuenta_banco,descripcion,serie_impresora,serie_documento,numero_actual,nombre_pc_caja,puerto_impresion,codigo_estado,flag_touch_panel, observacion_documentos from m_cuentabanco WHERE idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND codigo_banco='000' AND flag_pos='S' "
        If filtro <> "" Then
            strSQL = strSQL & " and " & filtro
        End If

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            ' Only the message reaches the caller; the original exception type and stack trace are
            ' not carried over.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates a row and returns True only when the insert touched exactly one row and the
    ''' transaction committed. An IdAuditoria already on BE is reused; otherwise a new one is
    ''' written back to BE before the outcome is known, so BE keeps it even after a rollback. If the
    ''' id is not positive or the movement log returns False, no insert runs, no Commit is issued
    ''' and the result is False.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Cuenta_Banco_BE) As Boolean
        Dim strSQL As String = ""
        Dim cmd As DbCommand
        Dim contar As Double
        Dim db As Database
        Dim dr As DbDataReader
        Dim serie As String = ""

        strSQL = ""
        serie = ""
        db = New SqlDatabase(General.Conexion)

        Dim Resultado As Boolean = False
        Try
            Using con As DbConnection = db.CreateConnection
                con.Open()
                ' The audit record, its movement, the number lookup and the insert all run on tx.
                ' An exception in any of them rolls back the earlier steps in the Catch below.
                Dim tx As DbTransaction = con.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("m_cuentabanco", tx)
                    End If
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "NUEVA CAJA", tx) Then
                            ' cuenta_banco is cast to INT so the ordering is numeric. A text sort
                            ' would rank '9' above '10' and pick the wrong maximum.
                            strSQL = "SELECT TOP 1 CAST(cuenta_banco AS INT) AS cuenta_banco FROM m_cuentabanco " _
                                & "WHERE idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND codigo_banco='000' " _
                                & "ORDER BY CAST(cuenta_banco AS INT) DESC"
                            cmd = db.GetSqlStringCommand(strSQL)
                            cmd.CommandTimeout = 100000000
                            dr = db.ExecuteReader(cmd, tx)
                            Using dr
                                If dr.HasRows Then
                                    While dr.Read
                                        ' Worked example: a top value of 7 gives contar 8 and
                                        ' serie '008', and 41 gives '042'. The format only pads,
                                        ' so 999 yields '1000' with four digits.
                                        contar = Val(dr.Item("cuenta_banco")) + 1
                                        serie = contar.ToString("000")
                                    End While
                                Else
                                    ' With no row for the company under codigo_banco '000', the
                                    ' first account becomes '001'.
                                    serie = "001"
                                End If
                            End Using
                            strSQL = ""
                            cmd.Dispose()
                            ' flag_recibo, flag_chequera, flag_pos, flag_caja_chica and
                            ' flag_cheque_gerencia are fixed at 'S','N','S','S','N', so every row
                            ' created here has flag_pos 'S' and shows up in Listar_Todos.
                            ' Numero_serie, Numero_actual, IdAuditoria and the company and branch
                            ' ids are concatenated into the text; the remaining values go through
                            ' parameters.
                            strSQL = "INSERT INTO m_cuentabanco (idempresa,codigo_banco,cuenta_banco,descripcion,serie_impresora," _
                            & "serie_documento,numero_actual,nombre_pc_caja,puerto_impresion,codigo_estado,flag_touch_panel," _
                            & "flag_recibo,flag_chequera,flag_pos,flag_caja_chica,flag_cheque_gerencia," _
                            & "idauditoria,idsucursal,flag_ticket,codigo_moneda,observacion_documentos) VALUES (" _
                            & "'" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "','000','" & serie & "',@descripcion,@serie_impresora," _
                            & "'" & BE.Numero_serie & "','" & BE.Numero_actual & "',@nombre_pc_caja,@puerto_impresion,@codigo_estado,@flag_touch_panel," _
                            & "'S','N','S','S','N'," _
                            & "'" & BE.IdAuditoria & "','" & System.Configuration.ConfigurationManager.AppSettings("idsucursal") & "',@flag_ticket,@codigo_moneda,@observacion_documentos)"
                            cmd = db.GetSqlStringCommand(strSQL)
                            ' If(x, "") turns a Nothing property into an empty string, so these
                            ' columns receive '' rather than NULL.
                            db.AddInParameter(cmd, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                            db.AddInParameter(cmd, "@serie_impresora", DbType.String, If(BE.Serie_Impresora, ""))
                            db.AddInParameter(cmd, "@nombre_pc_caja", DbType.String, If(BE.Nombre_PC_Caja, ""))
                            db.AddInParameter(cmd, "@puerto_impresion", DbType.String, If(BE.Puerto_Impresion, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@flag_touch_panel", DbType.String, If(BE.Flag_Touch_Panel, ""))
                            db.AddInParameter(cmd, "@flag_ticket", DbType.String, If(BE.Flag_ticket, ""))
                            db.AddInParameter(cmd, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                            db.AddInParameter(cmd, "@observacion_documentos", DbType.String, If(BE.observacion_documentos, ""))
                            cmd.CommandTimeout = 100000000
                            ' Any affected count other than one rolls back the whole transaction,
                            ' including the audit entry and movement created above.
                            If db.ExecuteNonQuery(cmd, tx) = 1 Then
                                tx.Commit()
                                Resultado = True
                            Else
                                tx.Rollback()
                                Resultado = False
                            End If
                        End If
                    End If


                Catch ex As Exception
                    ' The rollback runs before rethrowing so that no audit rows survive a failed
                    ' lookup or insert.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Connection-open failures and errors already rewrapped by the inner Catch both reach
            ' the caller as a plain Exception with the message.
            Throw New Exception(ex.Message)
        End Try


        Return Resultado

    End Function
    ''' <summary>
    ''' Loads one row by cuenta_banco for the configured company. NULL columns map to '' for text, 0
    ''' for Numero_actual and IdAuditoria, and 'N' for Flag_ticket and Flag_Pos. When nothing
    ''' matches, a new object with Cuenta_Banco set to '' is returned instead of Nothing, so callers
    ''' test that field to detect absence.
    ''' </summary>
    Public Shared Function Obtener(ByVal Cuenta_Banco As String) As Cuenta_Banco_BE
        Dim strSQL As String = ""
        Dim cmd As DbCommand
        Dim db As Database
        Dim dr As DbDataReader

        strSQL = "SELECT cuenta_banco,descripcion,serie_impresora,serie_documento,numero_actual,nombre_pc_caja," _
            & "puerto_impresion,codigo_estado,flag_touch_panel,idauditoria ,flag_ticket ,flag_pos ,codigo_moneda ,observacion_documentos FROM m_cuentabanco " _
            & "WHERE idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND codigo_banco='000' AND cuenta_banco=@cuenta_banco "

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
        Dim BE As New Cuenta_Banco_BE
        Try
            cmd.CommandTimeout = 100000000
            dr = db.ExecuteReader(cmd)
            Using dr
                If dr.HasRows Then
                    ' Each Read overwrites the same object, so if several rows matched, the last
                    ' one read would win.
                    While dr.Read
                        BE.Cuenta_Banco = IIf(IsDBNull(dr.Item("cuenta_banco")), "", dr.Item("cuenta_banco"))
                        BE.Descripcion = IIf(IsDBNull(dr.Item("descripcion")), "", dr.Item("descripcion"))
                        BE.Serie_Impresora = IIf(IsDBNull(dr.Item("serie_impresora")), "", dr.Item("serie_impresora"))
                        BE.Numero_serie = IIf(IsDBNull(dr.Item("serie_documento")), "", dr.Item("serie_documento"))
                        BE.Numero_actual = IIf(IsDBNull(dr.Item("numero_actual")), 0, dr.Item("numero_actual"))
                        BE.Nombre_PC_Caja = IIf(IsDBNull(dr.Item("nombre_pc_caja")), "", dr.Item("nombre_pc_caja"))
                        BE.Puerto_Impresion = IIf(IsDBNull(dr.Item("puerto_impresion")), "", dr.Item("puerto_impresion"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr.Item("codigo_estado")), "", dr.Item("codigo_estado"))
                        BE.Flag_Touch_Panel = IIf(IsDBNull(dr.Item("flag_touch_panel")), "", dr.Item("flag_touch_panel"))
                        BE.IdAuditoria = IIf(IsDBNull(dr.Item("idauditoria")), 0, dr.Item("idauditoria"))
                        BE.Flag_ticket = IIf(IsDBNull(dr.Item("flag_ticket")), "N", dr.Item("flag_ticket"))
                        BE.Flag_Pos = IIf(IsDBNull(dr.Item("flag_pos")), "N", dr.Item("flag_pos"))
                        BE.Codigo_Moneda = IIf(IsDBNull(dr.Item("codigo_moneda")), "", dr.Item("codigo_moneda"))
                        BE.observacion_documentos = IIf(IsDBNull(dr.Item("observacion_documentos")), "", dr.Item("observacion_documentos"))
                    End While
                    Return BE
                End If
            End Using
            BE.Cuenta_Banco = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the editable columns of the row found by cuenta_banco and returns True only when
    ''' exactly one row changed; zero matches give False rather than an exception. cuenta_banco,
    ''' idempresa and idauditoria are left unchanged. The row is matched by the idsucursal setting,
    ''' not idempresa, so an account registered under another branch is not updated.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Cuenta_Banco_BE) As Boolean
        Dim strSQL As String = ""
        Dim cmd As DbCommand
        Dim db As Database

        strSQL = _
            "UPDATE m_cuentabanco SET " _
            & "descripcion=@descripcion," _
            & "serie_impresora=@serie_impresora," _
            & "serie_documento='" & BE.Numero_serie & "'," _
            & "numero_actual='" & BE.Numero_actual & "'," _
            & "nombre_pc_caja=@nombre_pc_caja," _
            & "puerto_impresion=@puerto_impresion," _
            & "codigo_estado=@codigo_estado," _
            & "flag_touch_panel=@flag_touch_panel, " _
            & "flag_ticket=@flag_ticket, " _
            & "flag_pos=@flag_pos, " _
            & "codigo_moneda=@codigo_moneda, " _
            & "observacion_documentos=@observacion_documentos " _
            & "WHERE " _
            & " idsucursal='" & System.Configuration.ConfigurationManager.AppSettings("idsucursal") & "' AND codigo_banco='000' AND cuenta_banco=@cuenta_banco "

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@descripcion", DbType.String, If(BE.Descripcion, ""))
        db.AddInParameter(cmd, "@serie_impresora", DbType.String, If(BE.Serie_Impresora, ""))
        db.AddInParameter(cmd, "@nombre_pc_caja", DbType.String, If(BE.Nombre_PC_Caja, ""))
        db.AddInParameter(cmd, "@puerto_impresion", DbType.String, If(BE.Puerto_Impresion, ""))
        db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        db.AddInParameter(cmd, "@flag_touch_panel", DbType.String, If(BE.Flag_Touch_Panel, ""))
        db.AddInParameter(cmd, "@flag_ticket", DbType.String, If(BE.Flag_ticket, ""))
        db.AddInParameter(cmd, "@flag_pos", DbType.String, If(BE.Flag_Pos, ""))
        db.AddInParameter(cmd, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
        db.AddInParameter(cmd, "@observacion_documentos", DbType.String, If(BE.observacion_documentos, ""))
        ' A Nothing Cuenta_Banco becomes '', which is sent as the key value in the WHERE clause.
        db.AddInParameter(cmd, "@cuenta_banco", DbType.String, If(BE.Cuenta_Banco, ""))
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Lists the company's accounts joined with m_moneda, m_cajabanco and M_SUCURSALES, kept only
    ''' where e.codigo_estado meets the condition and sorted by the raw description. The declared
    ''' return type is Object, but the value returned is a DataTable.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Flag_Todos As Boolean, ByVal Filtro As String)
        ' descripcion is composed. When flag_pos is 'S' or codigo_banco is '000', it is abreviado
        ' + ' ' + descripcion, so 'USD' and 'CAJA 1' give 'USD CAJA 1'; other rows are also
        ' prefixed with caja_banco. The plain text stays in cuenta_banco_desc, and a NULL
        ' serie_documento or numero_actual comes back as 0.
        Dim strSQL As String = "SELECT a.codigo_banco,a.cuenta_banco,a.idempresa,a.idsucursal,descripcion=CASE WHEN a.flag_pos='S' OR a.codigo_banco='000' THEN (b.abreviado + ' ' + a.descripcion) ELSE (c.caja_banco + ' ' + b.abreviado + ' ' + a.descripcion) END,a.serie_impresora,a.flag_touch_panel,a.puerto_impresion,ISNULL(a.nombre_pc_caja,'') AS nombre_pc_caja,a.codigo_moneda,c.caja_banco, a.descripcion AS cuenta_banco_desc ,serie_documento=isnull(serie_documento,0),numero_actual=isnull(numero_actual,0) ,observacion_documentos=isnull(observacion_documentos,'') FROM m_cuentabanco a with (nolock) LEFT JOIN m_moneda b with (nolock) ON a.codigo_moneda=b.codigo_moneda LEFT JOIN m_cajabanco c with (nolock) ON a.codigo_banco=c.codigo_banco LEFT JOIN M_SUCURSALES E with (nolock) ON a.codigo_banco=c.codigo_banco AND a.idsucursal=e.IDSUCURSAL WHERE e.codigo_estado='01' AND a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'"

        ' Filtro is appended verbatim after 'AND ' and has to use the a, b, c or E aliases of the
        ' joined tables.
        If Filtro <> "" Then strSQL += "AND " & Filtro
        strSQL += " order by a.descripcion "

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim Tabla As New DataTable()

        Dim column As New DataColumn()
        Dim indice As Integer = 0

        Try
            cmd.CommandTimeout = 100000000
            Tabla = db.ExecuteDataSet(cmd).Tables(0)

            column = New DataColumn()
            ' indice is added after the fill, so the query itself never supplies it.
            column.DataType = System.Type.GetType("System.Int32")
            column.ColumnName = "indice"
            Tabla.Columns.Add(column)
            Tabla.AcceptChanges()
            ' Rows are numbered 1..n in query order, which is by a.descripcion; three rows get 1,
            ' 2 and 3.
            For Each dr_datos As DataRow In Tabla.Rows
                indice = indice + 1
                dr_datos.Item("indice") = indice
            Next
            ' AcceptChanges marks the numbered rows Unchanged, so the table reports no pending
            ' edits to a caller that checks GetChanges.
            Tabla.AcceptChanges()
            ' The 'TODAS LAS CAJAS' row is appended after the numbered rows with indice 0 and
            ' empty codes, and its other columns stay DBNull. It is last in row order but first
            ' when sorted by indice.
            If Flag_Todos = True Then
                Dim dr As DataRow
                dr = Tabla.NewRow
                dr.Item("indice") = 0
                dr.Item("codigo_banco") = ""
                dr.Item("cuenta_banco") = ""
                dr.Item("descripcion") = "TODAS LAS CAJAS"
                Tabla.Rows.Add(dr)
                Tabla.AcceptChanges()
            End If
            Return Tabla
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Same columns and post-processing as Lista_CB, except that the WHERE clause has no idempresa
    ''' condition. Only Filtro and the e.codigo_estado condition limit the rows, across every
    ''' company in the table.
    ''' </summary>
    Public Shared Function Lista_CB2(ByVal Flag_Todos As Boolean, ByVal Filtro As String)
        Dim strSQL As String = "SELECT a.codigo_banco,a.idempresa,a.idsucursal,a.cuenta_banco,descripcion=CASE WHEN a.flag_pos='S' OR a.codigo_banco='000' THEN (b.abreviado + ' ' + a.descripcion) ELSE (c.caja_banco + ' ' + b.abreviado + ' ' + a.descripcion) END,a.serie_impresora,a.flag_touch_panel,a.puerto_impresion,ISNULL(a.nombre_pc_caja,'') AS nombre_pc_caja,a.codigo_moneda,c.caja_banco, a.descripcion AS cuenta_banco_desc ,serie_documento=isnull(serie_documento,0),numero_actual=isnull(numero_actual,0) ,observacion_documentos=isnull(observacion_documentos,'') FROM m_cuentabanco a with (nolock) LEFT JOIN m_moneda b with (nolock) ON a.codigo_moneda=b.codigo_moneda LEFT JOIN m_cajabanco c with (nolock) ON a.codigo_banco=c.codigo_banco LEFT JOIN M_SUCURSALES E with (nolock) ON a.codigo_banco=c.codigo_banco AND a.idsucursal=e.IDSUCURSAL WHERE e.codigo_estado='01' "

        If Filtro <> "" Then strSQL += "AND " & Filtro
        strSQL += " order by a.descripcion "

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim Tabla As New DataTable()

        Dim column As New DataColumn()
        Dim indice As Integer = 0

        Try
            cmd.CommandTimeout = 100000000
            Tabla = db.ExecuteDataSet(cmd).Tables(0)

            column = New DataColumn()
            column.DataType = System.Type.GetType("System.Int32")
            column.ColumnName = "indice"
            Tabla.Columns.Add(column)
            Tabla.AcceptChanges()
            For Each dr_datos As DataRow In Tabla.Rows
                indice = indice + 1
                dr_datos.Item("indice") = indice
            Next
            Tabla.AcceptChanges()
            ' Flag_Todos adds the same indice-0 'TODAS LAS CAJAS' row at the end, as in Lista_CB.
            If Flag_Todos = True Then
                Dim dr As DataRow
                dr = Tabla.NewRow
                dr.Item("indice") = 0
                dr.Item("codigo_banco") = ""
                dr.Item("cuenta_banco") = ""
                dr.Item("descripcion") = "TODAS LAS CAJAS"
                Tabla.Rows.Add(dr)
                Tabla.AcceptChanges()
            End If
            Return Tabla
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns the company's accounts in the shape of a document-series list. serie_documento
    ''' appears raw as numero_serie and, after passing through dbo.formatnum with '000', as serie.
    ''' numero_items, archivo, flag_impresion_documento and codigo_documento hold the fixed values
    ''' 0, '', 'N' and ''. Only Filtro narrows the rows, and it is appended after ' AND '.
    ''' </summary>
    Public Shared Function series(ByVal codigo_documento As String, ByVal Filtro As String)
        Dim strSQL As String = "select numero_serie = serie_documento,numero_actual,numero_items=0,serie=dbo.formatnum(serie_documento,'000'),archivo='',codigo_banco,cuenta_banco,flag_impresion_documento='N',codigo_documento='' from m_cuentabanco where idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'"

        If Filtro <> "" Then strSQL += " AND " & Filtro
        strSQL += " order by serie_documento asc  "


        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim Tabla As New DataTable()

        Dim column As New DataColumn()
        Dim indice As Integer = 0

        Try
            cmd.CommandTimeout = 100000000
            Tabla = db.ExecuteDataSet(cmd).Tables(0)

            ' The table is returned as filled, without the indice column or the extra row that the
            ' Lista_* methods add.
            Return Tabla
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Variant of Lista_CB that adds ESTADO_TIENDA and drops the e.codigo_estado condition, so
    ''' accounts are listed whatever the state of their branch. It is still limited to the
    ''' configured company.
    ''' </summary>
    Public Shared Function Lista_CB_BandejaCierre(ByVal Flag_Todos As Boolean, ByVal Filtro As String)
        ' ESTADO_TIENDA is a correlated lookup of M_ESTADOS.ESTADO by the branch's codigo_estado.
        ' When the left join finds no branch, E.CODIGO_ESTADO is NULL, the subquery matches
        ' nothing and the column comes back NULL.
        Dim strSQL As String = "SELECT a.codigo_banco,a.cuenta_banco,a.idempresa,a.idsucursal,descripcion=CASE WHEN a.flag_pos='S' OR a.codigo_banco='000' THEN (b.abreviado + ' ' + a.descripcion) ELSE (c.caja_banco + ' ' + b.abreviado + ' ' + a.descripcion) END,a.serie_impresora,a.flag_touch_panel,a.puerto_impresion,ISNULL(a.nombre_pc_caja,'') AS nombre_pc_caja,a.codigo_moneda,c.caja_banco, a.descripcion AS cuenta_banco_desc ,serie_documento=isnull(serie_documento,0),numero_actual=isnull(numero_actual,0) ,observacion_documentos=isnull(observacion_documentos,'') ,ESTADO_TIENDA=(SELECT X1.ESTADO FROM M_ESTADOS X1 WITH (NOLOCK) WHERE X1.CODIGO_ESTADO = E.CODIGO_ESTADO) FROM m_cuentabanco a with (nolock) LEFT JOIN m_moneda b with (nolock) ON a.codigo_moneda=b.codigo_moneda LEFT JOIN m_cajabanco c with (nolock) ON a.codigo_banco=c.codigo_banco LEFT JOIN M_SUCURSALES E with (nolock) ON a.codigo_banco=c.codigo_banco AND a.idsucursal=e.IDSUCURSAL WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'"

        If Filtro <> "" Then strSQL += "AND " & Filtro
        strSQL += " order by a.descripcion "

        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim Tabla As New DataTable()

        Dim column As New DataColumn()
        Dim indice As Integer = 0

        Try
            cmd.CommandTimeout = 100000000
            Tabla = db.ExecuteDataSet(cmd).Tables(0)

            column = New DataColumn()
            column.DataType = System.Type.GetType("System.Int32")
            column.ColumnName = "indice"
            Tabla.Columns.Add(column)
            Tabla.AcceptChanges()
            For Each dr_datos As DataRow In Tabla.Rows
                indice = indice + 1
                dr_datos.Item("indice") = indice
            Next
            Tabla.AcceptChanges()
            ' Flag_Todos works as in Lista_CB: it appends the indice-0 'TODAS LAS CAJAS' row after
            ' the numbered rows.
            If Flag_Todos = True Then
                Dim dr As DataRow
                dr = Tabla.NewRow
                dr.Item("indice") = 0
                dr.Item("codigo_banco") = ""
                dr.Item("cuenta_banco") = ""
                dr.Item("descripcion") = "TODAS LAS CAJAS"
                Tabla.Rows.Add(dr)
                Tabla.AcceptChanges()
            End If
            Return Tabla
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
