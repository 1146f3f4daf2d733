Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Static data-access methods for the documentos_series table. Each method builds its own
''' SqlDatabase from General.Conexion. Where a method takes an idempresa parameter and it is 0, or
''' takes none, rows are scoped to the company id read from the idempresa app setting.
''' </summary>
Public Class Documento_Serie_DAO
    ''' <summary>
    ''' Sets numero_actual for one serie and document code inside a transaction the caller supplies,
    ''' so the change commits or rolls back with the caller's other work. The optional idsucursal
    ''' narrows the update to one branch. flag_transferencia_tiendas takes no part in the statement.
    ''' </summary>
    Public Shared Function Actualiza_Numero_Actual(Numero_Serie As Integer, Codigo_Documento As String,
                                                    Numero_Actual As Integer, transaction As Common.DbTransaction, idempresa As Integer, flag_transferencia_tiendas As String, Optional ByVal idsucursal As Integer = 0) As Integer
        Dim objCmd As Common.DbCommand
        Dim Db As New SqlDatabase(General.Conexion)
        Try
            ' The company filter falls back to the app setting when idempresa is 0. For example, 0
            ' yields idempresa='<setting>' and 3 yields idempresa='3'. IIf evaluates both
            ' branches, so the setting is read even when a company id is passed.
            Dim consultaSQL As String = "UPDATE documentos_series SET numero_actual=" & Numero_Actual & " " &
                                        "WHERE numero_serie='" & Numero_Serie & "' AND codigo_documento=@codigo_documento AND idempresa='" & IIf(idempresa = 0, ConfigurationManager.AppSettings("idempresa"), idempresa) & "'"
            ' Without this clause, every branch row sharing the same serie, document code and
            ' company gets the new number. With idsucursal 7, only the row with idsucursal='7'
            ' changes.
            If idsucursal > 0 Then
                consultaSQL &= " and idsucursal='" & idsucursal & "'"
            End If
            objCmd = Db.GetSqlStringCommand(consultaSQL)
            ' A Nothing document code is sent as an empty string. It then matches only rows whose
            ' codigo_documento is empty, never all rows.
            Db.AddInParameter(objCmd, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
            objCmd.CommandTimeout = 100000000
            ' The Boolean comparison is converted to the Integer return type. The caller gets -1
            ' when one or more rows changed and 0 when none matched.
            Return Db.ExecuteNonQuery(objCmd, transaction) >= 1
        Catch ex As Exception
            ' Any database error is rethrown as a plain Exception carrying only the original
            ' message, so callers cannot catch provider-specific exception types here.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns the active electronic series (flag_electronico='S') of a company as a DataTable. The
    ''' template file name defaults to an empty string and flag_transferencia_tiendas defaults to
    ''' 'N' when null. The serie column is the serie number passed through dbo.FormatNum.
    ''' </summary>
    Public Shared Function Lista_CB(Codigo_documento As String, filtro As String, Optional idempresa As Integer = 0)
        Dim Tabla As DataTable
        Dim cadenaSQL As String = "SELECT a.numero_serie,numero_actual,numero_items," &
                                  "dbo.FormatNum(a.numero_serie,'000') AS serie," &
                                  "ISNULL(b.archivo,'') AS archivo,codigo_banco,cuenta_banco,flag_impresion_documento,codigo_documento " &
                                  ",flag_transferencia_tiendas=isnull(flag_transferencia_tiendas,'N') " &
                                  "FROM documentos_series a with (nolock) LEFT JOIN plantillas b  with (nolock) ON a.idplantilla=b.idplantilla " &
                                  "WHERE ISNULL(a.codigo_estado,'01')='01' and a.flag_electronico='S' AND a.idempresa='" & IIf(idempresa = 0, ConfigurationManager.AppSettings("idempresa"), idempresa) & "' "
        ' Codigo_documento is placed verbatim inside IN (...). It must already be a SQL-ready list
        ' such as "'01','03'", which produces IN ('01','03'). An empty string skips the document
        ' filter and lists all document types.
        If Codigo_documento <> "" Then
            cadenaSQL += " AND a.codigo_documento IN (" & Codigo_documento & ") "
        End If
        ' filtro must be a complete SQL predicate written against the aliases a and b. It is
        ' appended after AND exactly as given.
        If filtro <> "" Then
            cadenaSQL += " and " & filtro
        End If
        cadenaSQL += " ORDER BY a.numero_serie"
        Dim Db As New SqlDatabase(General.Conexion)
        Dim objCmd As Common.DbCommand = Db.GetSqlStringCommand(cadenaSQL)
        Try
            objCmd.CommandTimeout = 100000000
            ' Only the first result table is returned; the statement produces a single SELECT, so
            ' that table holds every row.
            Tabla = Db.ExecuteDataSet(objCmd).Tables(0)
            Return Tabla
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same query and parameter rules as Lista_CB, except there is no flag_electronico condition.
    ''' It therefore returns active series whether or not they are electronic.
    ''' </summary>
    Public Shared Function Lista_CB_Alterno(Codigo_documento As String, filtro As String, Optional idempresa As Integer = 0)
        Dim Tabla As DataTable
        Dim cadenaSQL As String = "SELECT a.numero_serie,numero_actual,numero_items," &
                                  "dbo.FormatNum(a.numero_serie,'000') AS serie," &
                                  "ISNULL(b.archivo,'') AS archivo,codigo_banco,cuenta_banco,flag_impresion_documento,codigo_documento " &
                                  ",flag_transferencia_tiendas=isnull(flag_transferencia_tiendas,'N') " &
                                  "FROM documentos_series a with (nolock) LEFT JOIN plantillas b  with (nolock) ON a.idplantilla=b.idplantilla " &
                                  "WHERE ISNULL(a.codigo_estado,'01')='01' AND a.idempresa='" & IIf(idempresa = 0, ConfigurationManager.AppSettings("idempresa"), idempresa) & "' "
        If Codigo_documento <> "" Then
            cadenaSQL += " AND a.codigo_documento IN (" & Codigo_documento & ") "
        End If
        If filtro <> "" Then
            cadenaSQL += " and " & filtro
        End If
        cadenaSQL += " ORDER BY a.numero_serie"
        Dim Db As New SqlDatabase(General.Conexion)
        Dim objCmd As Common.DbCommand = Db.GetSqlStringCommand(cadenaSQL)
        Try
            objCmd.CommandTimeout = 100000000
            Tabla = Db.ExecuteDataSet(objCmd).Tables(0)
            Return Tabla
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new serie row, with its audit entries, inside a transaction this method opens and
    ''' owns. Returns True only after a single-row insert has been committed.
    ''' </summary>
    Public Shared Function Nuevo(BE As TelviZo.BusinessEntities.Documento_Serie_BE) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim correcto As Boolean
        Dim objCmd As Common.DbCommand
        Dim cadenaSQL As String = ""
        Try
            ' The connection is opened here so the audit records and the insert share one
            ' transaction on the same connection.
            Using cn As Common.DbConnection = Db.CreateConnection ' se crea la conexcion
                cn.Open()
                Dim tr As Common.DbTransaction = cn.BeginTransaction ' objeto transaccion
                Try
                    ' procedimiento ANTES DE INSERTAR
                    If BE.IdAuditoria = 0 Then
                        ' When the entity has no audit id yet, a new audit header is created. Its
                        ' id is written back into BE, so the caller sees it and it is stored on
                        ' the inserted row.
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_SERIES", tr)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' Movement type 1 is logged against the audit id before the insert. If
                        ' either audit step fails, the insert is skipped and the method returns
                        ' False.
                        Dim pas As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "Nueva Serie", tr)
                        If pas = True Then
                            ' The company always comes from the app setting, not from
                            ' BE.Idempresa. A zero Idplantilla or Idsucursal becomes SQL NULL. For
                            ' example, Idplantilla 0 and Idsucursal 5 give NULL and '5'.
                            cadenaSQL = "INSERT INTO DOCUMENTOS_SERIES " &
                                  "(CODIGO_DOCUMENTO, IDEMPRESA, NUMERO_SERIE, NUMERO_ITEMS, NUMERO_ACTUAL, " &
                                  " CODIGO_ESTADO, IDAUDITORIA, idplantilla,codigo_banco,cuenta_banco,flag_predeterminado,idsucursal) " &
                                  "values (@codigo_documento," & ConfigurationManager.AppSettings("idempresa") & "," & BE.NumeroSerie & "," & BE.NumeroItems & "," & BE.NumeroActual & ",@codigo_estado" &
                                  ",'" & BE.IdAuditoria & "'," & IIf(BE.Idplantilla = 0, "NULL", BE.Idplantilla) & ",@codigo_banco,@cuenta_banco,@flag_predeterminado " &
                                   "," & IIf(BE.Idsucursal = 0, "NULL", "'" & BE.Idsucursal & "'") & ")"

                            objCmd = Db.GetSqlStringCommand(cadenaSQL)
                            Db.AddInParameter(objCmd, "@codigo_documento", DbType.String, If(BE.Codigo_documento, ""))
                            Db.AddInParameter(objCmd, "@codigo_estado", DbType.String, If(BE.CodigoEstado, ""))
                            Db.AddInParameter(objCmd, "@codigo_banco", DbType.String, If(BE.Codigo_banco, ""))
                            Db.AddInParameter(objCmd, "@cuenta_banco", DbType.String, If(BE.cuenta_banco, ""))
                            Db.AddInParameter(objCmd, "@flag_predeterminado", DbType.String, If(BE.Flag_predeterminado, ""))
                            objCmd.CommandTimeout = 100000000
                            ' Exactly one inserted row is treated as success and committed; any
                            ' other count rolls back the audit records as well.
                            If Db.ExecuteNonQuery(objCmd, tr) = 1 Then
                                tr.Commit()
                                correcto = True
                            Else
                                tr.Rollback()
                                correcto = False
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' Rolling back here undoes the audit header and movement written earlier in
                    ' the same transaction, before the error is rethrown.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


        ' correcto keeps its default False when the audit id stayed at 0 or the movement could not
        ' be logged.
        Return correcto
    End Function

    ''' <summary>
    ''' Loads one serie by document code, serie number and company into a Documento_Serie_BE.
    ''' Missing columns are replaced with empty strings, zeros, 'N' for flag_predeterminado and 'P'
    ''' for tipo_impresion.
    ''' </summary>
    Public Shared Function traerSerie(Codigo_documento As String, serie As Integer, Optional idempresa As Integer = 0) As TelviZo.BusinessEntities.Documento_Serie_BE
        Dim cadenaSQL As String = "select a.codigo_documento,a.numero_serie,a.numero_items,a.numero_actual,a.idplantilla,a.codigo_estado " &
                                  ",a.codigo_banco,a.cuenta_banco,isnull(a.flag_predeterminado,'N') as flag_predeterminado " &
                                  ",a.idempresa,a.idauditoria,a.idsucursal,isnull(b.tipo_impresion,'P') as tipo_impresion " &
                                  " from documentos_series a with(nolock) left join documentos b with(nolock) on a.codigo_documento=b.codigo_documento " &
                                  "where a.codigo_documento=@codigo_documento " &
                                  "and a.numero_serie='" & serie & "' and a.idempresa='" & IIf(idempresa = 0, ConfigurationManager.AppSettings("idempresa"), idempresa) & "' "
        Dim Db As New SqlDatabase(General.Conexion)
        Dim objCmd As Common.DbCommand = Db.GetSqlStringCommand(cadenaSQL)
        Db.AddInParameter(objCmd, "@codigo_documento", DbType.String, If(Codigo_documento, ""))
        Dim BE As New TelviZo.BusinessEntities.Documento_Serie_BE
        Try
            objCmd.CommandTimeout = 100000000
            Using dr As Common.DbDataReader = Db.ExecuteReader(objCmd)
                ' When no row matches, a new, unfilled entity is returned rather than Nothing. If
                ' several rows match, the fields of the last one read are kept.
                If dr.HasRows Then
                    While dr.Read
                        ' Each IIf maps DBNull to a default before assignment. Text fields become
                        ' "" and numeric fields become 0.
                        BE.Codigo_documento = IIf(IsDBNull(dr("codigo_documento")), "", dr("codigo_documento"))
                        BE.NumeroSerie = IIf(IsDBNull(dr("numero_serie")), 0, dr("numero_serie"))
                        BE.NumeroActual = IIf(IsDBNull(dr("numero_actual")), 0, dr("numero_actual"))
                        BE.NumeroItems = IIf(IsDBNull(dr("numero_items")), 0, dr("numero_items"))
                        BE.Idplantilla = IIf(IsDBNull(dr("idplantilla")), 0, dr("idplantilla"))
                        BE.CodigoEstado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                        BE.Idempresa = IIf(IsDBNull(dr("idempresa")), 0, dr("idempresa"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Codigo_banco = IIf(IsDBNull(dr("codigo_banco")), "", dr("codigo_banco"))
                        BE.cuenta_banco = IIf(IsDBNull(dr("cuenta_banco")), "", dr("cuenta_banco"))
                        BE.Flag_predeterminado = IIf(IsDBNull(dr("flag_predeterminado")), "", dr("flag_predeterminado"))
                        BE.Idsucursal = IIf(IsDBNull(dr("idsucursal")), 0, dr("idsucursal"))
                        ' tipo_impresion comes from the documentos table through a left join. A
                        ' document code missing there still yields 'P', both from ISNULL in SQL
                        ' and from this fallback.
                        BE.Tipo_impresion = IIf(IsDBNull(dr("tipo_impresion")), "P", dr("tipo_impresion"))
                    End While
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return BE
    End Function

    ''' <summary>
    ''' Finds the active electronic serie for a document code among the branches linked to the given
    ''' IDALMACEN. It returns a single entity filled from the last matching row.
    ''' </summary>
    Public Shared Function traerSerieElectronica(Codigo_documento As String,
                                                 IDALMACEN As Integer,
                                                 Optional idempresa As Integer = 0) As TelviZo.BusinessEntities.Documento_Serie_BE

        ' The branch condition uses a subquery on M_SUCURSALES. Only series whose idsucursal
        ' belongs to a branch with this IDALMACEN qualify, and the company condition applies to
        ' the serie row only.
        Dim cadenaSQL As String = " select a.codigo_documento,a.numero_serie,a.numero_items,a.numero_actual,a.idplantilla,a.codigo_estado " &
                                  "          ,a.codigo_banco,a.cuenta_banco,isnull(a.flag_predeterminado,'N') as flag_predeterminado " &
                                  "          ,a.idempresa,a.idauditoria,a.idsucursal,isnull(b.tipo_impresion,'P') as tipo_impresion  " &
                                  "         from documentos_series a with(nolock) left join documentos b with(nolock) on a.codigo_documento=b.codigo_documento " &
                                  " WHERE ISNULL(a.codigo_estado,'01')='01' and a.flag_electronico='S' AND a.idempresa='" & IIf(idempresa = 0, ConfigurationManager.AppSettings("idempresa"), idempresa) & "'  " &
                                  " AND a.codigo_documento IN (@codigo_documento) " &
                                  " and IDSUCURSAL in ( select IDSUCURSAL from M_SUCURSALES with (nolock) where IDALMACEN = " & IDALMACEN & " )  "

        Dim Db As New SqlDatabase(General.Conexion)
        Dim objCmd As Common.DbCommand = Db.GetSqlStringCommand(cadenaSQL)
        ' IN holds one parameter, so the whole string is compared as a single value. Passing
        ' "01,03" matches only a code literally equal to "01,03", not two codes.
        Db.AddInParameter(objCmd, "@codigo_documento", DbType.String, If(Codigo_documento, ""))
        Dim BE As New TelviZo.BusinessEntities.Documento_Serie_BE
        Try
            objCmd.CommandTimeout = 100000000
            ' Rows are read in whatever order the server returns them, since the query has no
            ' ORDER BY. When more than one serie qualifies, the one kept is not fixed by this
            ' code.
            Using dr As Common.DbDataReader = Db.ExecuteReader(objCmd)
                If dr.HasRows Then
                    While dr.Read
                        BE.Codigo_documento = IIf(IsDBNull(dr("codigo_documento")), "", dr("codigo_documento"))
                        BE.NumeroSerie = IIf(IsDBNull(dr("numero_serie")), 0, dr("numero_serie"))
                        BE.NumeroActual = IIf(IsDBNull(dr("numero_actual")), 0, dr("numero_actual"))
                        BE.NumeroItems = IIf(IsDBNull(dr("numero_items")), 0, dr("numero_items"))
                        BE.Idplantilla = IIf(IsDBNull(dr("idplantilla")), 0, dr("idplantilla"))
                        BE.CodigoEstado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                        BE.Idempresa = IIf(IsDBNull(dr("idempresa")), 0, dr("idempresa"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Codigo_banco = IIf(IsDBNull(dr("codigo_banco")), "", dr("codigo_banco"))
                        BE.cuenta_banco = IIf(IsDBNull(dr("cuenta_banco")), "", dr("cuenta_banco"))
                        BE.Flag_predeterminado = IIf(IsDBNull(dr("flag_predeterminado")), "", dr("flag_predeterminado"))
                        BE.Idsucursal = IIf(IsDBNull(dr("idsucursal")), 0, dr("idsucursal"))
                        ' Same DBNull defaults as traerSerie, including 'P' for tipo_impresion.
                        BE.Tipo_impresion = IIf(IsDBNull(dr("tipo_impresion")), "P", dr("tipo_impresion"))
                    End While
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return BE
    End Function
    ''' <summary>
    ''' Looks up a serie by document code for the configured company, optionally narrowed by a raw
    ''' SQL predicate. It also reads the document's abreviado.
    ''' </summary>
    Public Shared Function buscarSeriePorDocumento(codigo_documento As String, filtro As String) As TelviZo.BusinessEntities.Documento_Serie_BE
        ' abreviado comes from a correlated subquery on documentos in addition to the left join on
        ' the same table. A document code missing there gives NULL.
        Dim cadenaSQL As String = "select a.codigo_documento,a.numero_serie,a.numero_items,a.numero_actual,a.idplantilla,a.codigo_estado " &
                                  ",a.codigo_banco,a.cuenta_banco,isnull(a.flag_predeterminado,'N') as flag_predeterminado " &
                                  ",a.idempresa,a.idauditoria,a.idsucursal,isnull(b.tipo_impresion,'P') as tipo_impresion  " &
                                  ",abreviado=(select abreviado from documentos with (nolock) where codigo_documento=a.codigo_documento) " &
                                  "from documentos_series a with (nolock) left join documentos b with (nolock) on a.codigo_documento=b.codigo_documento " &
                                  "where a.codigo_documento=@codigo_documento and a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        ' filtro is appended verbatim after AND. For example, "a.numero_serie=1" limits the lookup
        ' to serie 1.
        If filtro <> "" Then
            cadenaSQL = cadenaSQL & " and " & filtro
        End If
        Dim Db As New SqlDatabase(General.Conexion)
        Dim objCmd As Common.DbCommand = Db.GetSqlStringCommand(cadenaSQL)
        Db.AddInParameter(objCmd, "@codigo_documento", DbType.String, If(codigo_documento, ""))
        Dim BE As New TelviZo.BusinessEntities.Documento_Serie_BE
        Try
            objCmd.CommandTimeout = 100000000
            Using dr As Common.DbDataReader = Db.ExecuteReader(objCmd)
                If dr.HasRows Then
                    While dr.Read
                        BE.Codigo_documento = IIf(IsDBNull(dr("codigo_documento")), "", dr("codigo_documento"))
                        BE.NumeroSerie = IIf(IsDBNull(dr("numero_serie")), 0, dr("numero_serie"))
                        BE.NumeroActual = IIf(IsDBNull(dr("numero_actual")), 0, dr("numero_actual"))
                        BE.NumeroItems = IIf(IsDBNull(dr("numero_items")), 0, dr("numero_items"))
                        BE.Idplantilla = IIf(IsDBNull(dr("idplantilla")), 0, dr("idplantilla"))
                        BE.CodigoEstado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                        BE.Idempresa = IIf(IsDBNull(dr("idempresa")), 0, dr("idempresa"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Codigo_banco = IIf(IsDBNull(dr("codigo_banco")), "", dr("codigo_banco"))
                        BE.cuenta_banco = IIf(IsDBNull(dr("cuenta_banco")), "", dr("cuenta_banco"))
                        BE.Flag_predeterminado = IIf(IsDBNull(dr("flag_predeterminado")), "", dr("flag_predeterminado"))
                        BE.Idsucursal = IIf(IsDBNull(dr("idsucursal")), 0, dr("idsucursal"))
                        BE.Tipo_impresion = IIf(IsDBNull(dr("tipo_impresion")), "P", dr("tipo_impresion"))
                        ' A NULL abreviado is mapped to "P", the same fallback value used for
                        ' tipo_impresion.
                        BE.Abreviado = IIf(IsDBNull(dr("abreviado")), "P", dr("abreviado"))
                    End While
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return BE
    End Function
    ''' <summary>
    ''' Lists every serie of the configured company, with display columns from the document, status,
    ''' branch, cash box and template tables.
    ''' </summary>
    Public Shared Function traerTodos(filtro As String) As DataTable
        Dim Tabla As DataTable
        ' All joins are LEFT, so a serie is listed even when its document, status, branch, cash
        ' account or template has no match; those columns are then NULL. Cash box names come only
        ' from m_cuentabanco rows with codigo_banco '000'.
        Dim cadenaSQL As String = "select a.codigo_documento,b.documento,dbo.formatNum(a.numero_serie,'000') as numero_serie,c.estado" &
                                  ",a.numero_items,a.numero_actual,a.idplantilla,a.codigo_estado,a.idempresa " &
                                  ",d.sucursal,e.descripcion as nombre_caja,f.plantilla,isnull(a.idauditoria,0) as idauditoria " &
                                  "from documentos_series a with (nolock) left join documentos b with (nolock) on a.codigo_documento = b.codigo_documento " &
                                  "left join m_estados c with (nolock) on a.codigo_estado = c.codigo_estado " &
                                  "left join m_sucursales d with (nolock) on a.idsucursal = d.idsucursal and d.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' " &
                                  "left join m_cuentabanco e with (nolock) on a.cuenta_banco=e.cuenta_banco and e.codigo_banco='000' " &
                                  "and e.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' " &
                                  "left join plantillas f with (nolock) on a.idplantilla=f.idplantilla " &
                                  "where  a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "'   "

        ' An empty filtro returns all series of the company. Otherwise the predicate is appended
        ' after AND exactly as given.
        If filtro <> "" Then
            cadenaSQL += " and " & filtro
        End If
        Dim Db As New SqlDatabase(General.Conexion)
        Dim objCmd As Common.DbCommand = Db.GetSqlStringCommand(cadenaSQL)
        Try
            objCmd.CommandTimeout = 100000000
            Tabla = Db.ExecuteDataSet(objCmd).Tables(0)
            Return Tabla
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Updates an existing serie's counters, template, bank fields, default flag and branch within
    ''' its own transaction. Returns True only when exactly one row was changed and committed.
    ''' </summary>
    Public Shared Function actualiza(BE As TelviZo.BusinessEntities.Documento_Serie_BE) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim correcto As Boolean
        Dim objCmd As Common.DbCommand
        Dim cadenaSQL As String = ""
        ' Starting at False means the method reports failure whenever the audit steps do not both
        ' succeed.
        correcto = False
        Try
            Using cn As Common.DbConnection = Db.CreateConnection ' se crea la conexcion
                cn.Open()
                Dim tr As Common.DbTransaction = cn.BeginTransaction ' objeto transaccion
                Try
                    ' procedimiento ANTES DE ACTUALIZAR
                    If BE.IdAuditoria = 0 Then
                        ' As in Nuevo, a missing audit id is created first. BE carries the new id
                        ' afterwards, but this UPDATE does not write idauditoria to the row.
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_SERIES", tr)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' Movement type 2 marks an update, whereas Nuevo logs type 1.
                        Dim pas As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "Actualiza serie", tr)
                        If pas = True Then
                            ' Rows are matched on document code, serie number and the configured
                            ' company. Unlike Nuevo, a zero Idplantilla or Idsucursal is written
                            ' as the value 0 rather than NULL.
                            cadenaSQL = "update DOCUMENTOS_SERIES set numero_actual=" & BE.NumeroActual & " ,numero_items='" & BE.NumeroItems & "',idplantilla='" & BE.Idplantilla & "' " &
                                        ",codigo_banco=@codigo_banco ,cuenta_banco=@cuenta_banco ,flag_predeterminado=@flag_predeterminado " &
                                        ",idsucursal='" & BE.Idsucursal & "' where codigo_documento=@codigo_documento " &
                                        "and numero_serie=" & BE.NumeroSerie & " and idempresa=" & ConfigurationManager.AppSettings("idempresa")


                            objCmd = Db.GetSqlStringCommand(cadenaSQL)
                            Db.AddInParameter(objCmd, "@codigo_banco", DbType.String, If(BE.Codigo_banco, ""))
                            Db.AddInParameter(objCmd, "@cuenta_banco", DbType.String, If(BE.cuenta_banco, ""))
                            Db.AddInParameter(objCmd, "@flag_predeterminado", DbType.String, If(BE.Flag_predeterminado, ""))
                            Db.AddInParameter(objCmd, "@codigo_documento", DbType.String, If(BE.Codigo_documento, ""))
                            objCmd.CommandTimeout = 100000000
                            ' Zero matched rows, for example a serie that does not exist, rolls
                            ' back the audit movement too and returns False.
                            If Db.ExecuteNonQuery(objCmd, tr) = 1 Then
                                tr.Commit()
                                correcto = True
                            Else
                                tr.Rollback()
                                correcto = False
                            End If
                        End If
                    End If

                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return correcto
    End Function
    ''' <summary>
    ''' Marks one serie as annulled by setting codigo_estado to '05' in its own transaction. No
    ''' audit record is written.
    ''' </summary>
    Public Shared Function anula(Codigo_Documento As String, numero_Serie As Integer) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim correcto As Boolean
        Dim objCmd As Common.DbCommand
        Dim cadenaSQL As String = ""
        correcto = False
        Try
            Using cn As Common.DbConnection = Db.CreateConnection ' se crea la conexcion
                cn.Open()
                Dim tr As Common.DbTransaction = cn.BeginTransaction ' objeto transaccion
                Try
                    ' The listing methods (Lista_CB, Lista_CB_Alterno and traerSerieElectronica)
                    ' keep only rows whose state is '01' or NULL. After this update the serie no
                    ' longer appears in them, but traerSerie and traerTodos still return it.
                    cadenaSQL = "update documentos_series set codigo_estado='05' where codigo_documento=@codigo_documento " &
                                "and numero_serie=" & numero_Serie & " and idempresa=" & ConfigurationManager.AppSettings("idempresa")
                    objCmd = Db.GetSqlStringCommand(cadenaSQL)
                    Db.AddInParameter(objCmd, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
                    objCmd.CommandTimeout = 100000000
                    ' Only a single affected row commits. A missing serie, or several rows sharing
                    ' the key, rolls back and returns False.
                    If Db.ExecuteNonQuery(objCmd, tr) = 1 Then
                        tr.Commit()
                        correcto = True
                    Else
                        tr.Rollback()
                        correcto = False
                    End If

                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return correcto
    End Function
    ''' <summary>
    ''' Lists the series assigned to one bank and account (the cash box) for the configured company,
    ''' with the account description.
    ''' </summary>
    Public Shared Function traerDocumentoPorCaja(codigo_banco As String, cuenta_banco As String) As DataTable
        Dim Tabla As DataTable
        ' The condition on b.idempresa sits in WHERE, not in the join. Series whose account has no
        ' matching m_cuentabanco row are therefore excluded, just as with an inner join.
        Dim cadenaSQL As String = "select b.codigo_banco,b.cuenta_banco,b.descripcion,a.NUMERO_SERIE,a.numero_items,a.numero_actual,a.codigo_documento,a.idsucursal " &
                                  "from documentos_series a with (nolock) left join m_cuentabanco b with (nolock) on a.codigo_banco = b.codigo_banco and a.cuenta_banco = b.cuenta_banco " &
                                  "where a.codigo_banco =@codigo_banco and a.cuenta_banco=@cuenta_banco and a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' " &
                                  "and b.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "'  "
        Dim Db As New SqlDatabase(General.Conexion)
        Dim objCmd As Common.DbCommand = Db.GetSqlStringCommand(cadenaSQL)
        Db.AddInParameter(objCmd, "@codigo_banco", DbType.String, If(codigo_banco, ""))
        Db.AddInParameter(objCmd, "@cuenta_banco", DbType.String, If(cuenta_banco, ""))
        Try
            objCmd.CommandTimeout = 100000000
            Tabla = Db.ExecuteDataSet(objCmd).Tables(0)
            Return Tabla
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads a single integer from one serie row. Filtro is a column name or SQL expression placed
    ''' directly in the SELECT list. For example, Filtro "numero_items" returns that serie's
    ''' numero_items.
    ''' </summary>
    Public Shared Function Obtener_Variable(Numero_Serie As Integer, Codigo_Documento As String, Filtro As String) As Integer
        Dim Db As New SqlDatabase(General.Conexion)
        ' TOP 1 without ORDER BY means that, if several rows share the serie, code and company,
        ' which row is read is left to the server.
        Dim Objcmd As Common.DbCommand = Db.GetSqlStringCommand("SELECT TOP 1 " & Filtro & " AS variable FROM documentos_series with (nolock) WHERE numero_serie='" & Numero_Serie & "' AND codigo_documento=@codigo_documento AND idempresa='" & ConfigurationManager.AppSettings("idempresa") & "'")
        Db.AddInParameter(Objcmd, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
        Dim Retorno As Integer = 0
        Try
            Objcmd.CommandTimeout = 100000000
            Using dr As Common.DbDataReader = Db.ExecuteReader(Objcmd)
                If dr.HasRows Then
                    While dr.Read()
                        ' The value is converted to the Integer return type, so Filtro must yield
                        ' something convertible to a number. NULL becomes 0.
                        Retorno = IIf(IsDBNull(dr("variable")), 0, dr("variable"))
                    End While
                    Return Retorno
                End If
            End Using
            ' No matching row gives 0, the same result as a NULL value, so callers cannot tell the
            ' two cases apart.
            Retorno = 0
            Return Retorno
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sets numero_actual and the audit id for one serie inside the caller's transaction, logging
    ''' an audit movement first. It never commits or rolls back, so the caller must finish the
    ''' transaction either way.
    ''' </summary>
    Public Shared Function Actualiza_Numero_Actual(Numero_Serie As Integer, Codigo_Documento As String, IdAuditoria As Integer,
                                                    Numero_Actual As Integer, transaction As Common.DbTransaction) As Boolean
        Dim objCmd As Common.DbCommand
        Dim cadenaSQL As String = ""
        Dim Db As New SqlDatabase(General.Conexion)
        Try
            ' The audit header is created inside the caller's transaction, so it disappears if the
            ' caller later rolls back.
            If IdAuditoria = 0 Then
                IdAuditoria = Auditoria_DAO.Nuevo("DOCUMENTOS_SERIES", transaction)
            End If
            If IdAuditoria > 0 Then
                Dim pas As Boolean = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 2, "MODIFICACION DEL NUMERO ACTUAL", transaction)
                If pas = True Then
                    ' Unlike the other overload, this statement also writes idauditoria, linking
                    ' the row to the audit record just used. The company always comes from the app
                    ' setting.
                    cadenaSQL = "UPDATE documentos_series SET numero_actual=" & Numero_Actual & ",idauditoria='" & IdAuditoria & "' " &
                                "WHERE numero_serie='" & Numero_Serie & "' AND codigo_documento=@codigo_documento AND idempresa='" & ConfigurationManager.AppSettings("idempresa") & "'"
                    objCmd = Db.GetSqlStringCommand(cadenaSQL)
                    Db.AddInParameter(objCmd, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
                    objCmd.CommandTimeout = 100000000
                    ' Success requires exactly one updated row; zero or several rows return False,
                    ' while the audit movement stays in the open transaction.
                    Dim correcto As Boolean = Db.ExecuteNonQuery(objCmd, transaction) = 1
                    If correcto = True Then
                        Return True
                    End If
                End If
            End If

            ' Reached when the audit id could not be obtained, the movement was not logged, or the
            ' row count was not one.
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
