' Reads and writes branch records in m_sucursales and its child tables on SQL Server through
' Enterprise Library's SqlDatabase, building a new database object from General.Conexion in every
' call. Read methods return DataTables, some with an added "ok" Boolean column, or fill
' Sucursal_BE entities, and several scope rows to the company id held in the idempresa app
' setting. nuevo and actualizar do all their work on one connection and transaction: an audit
' header and movement through Auditoria_DAO, the main row, an optional m_punto_emision link, bulk
' copies of marca, cuenta banco and usuario rows, then the ubicación row, committing only at the
' end. Failures caught inside the methods reach callers as a plain Exception carrying only the
' original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Mixes Shared and instance members; the class declares no fields, so the instance methods share
''' no state and any instance gives the same results.
''' </summary>
Public Class Sucursal_DAO


    ''' <summary>
    ''' Returns the branches for a selection list, with an "ok" column set to False on every row
    ''' and, when Flag_Todos is True, an extra row with idsucursal 0 labelled "TODAS LAS
    ''' SUCURSALES".
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Flag_Todos As Boolean) As DataTable
        Dim cmd As System.Data.Common.DbCommand
        ' A NULL codigo_estado counts as '01' through ISNULL, so rows without a state are listed
        ' too. importe and no_afecto are constant 0.0 columns, idalmacen comes back as 0 when
        ' NULL, and rows are limited to the company id read from the idempresa app setting.
        Dim strSQL As String = "SELECT idsucursal,sucursal,abreviado ,ISNULL(abreviado,'') AS codigo_sucursal,0.0 AS importe,0.0 AS no_afecto ,idalmacen=isnull(idalmacen,0) FROM m_sucursales with (nolock) WHERE ISNULL(codigo_estado,'01')='01' and idempresa='" + System.Configuration.ConfigurationManager.AppSettings("idempresa") + "' ORDER BY sucursal"
        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Dim dt As New DataTable
        Dim Dr As DataRow
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            ' The "ok" column is added on the client side after the query; the loop below sets it
            ' to False in each row so no row holds DBNull there.
            dt.Columns.Add("ok", GetType(Boolean))
            For Each Dr In dt.Rows
                Dr.Item("ok") = False
            Next
            ' The added row is appended after the rows sorted by sucursal, so it is the last row;
            ' its other columns, such as abreviado and idalmacen, stay DBNull.
            If Flag_Todos Then
                Dr = dt.NewRow
                Dr.Item("idsucursal") = 0
                Dr.Item("sucursal") = "TODAS LAS SUCURSALES"
                Dr.Item("ok") = False
                dt.Rows.Add(Dr)
                dt.AcceptChanges()
            End If
            ' AcceptChanges marks every row Unchanged, so the added row and the "ok" values do not
            ' show up as pending changes if the table is later used with GetChanges or an adapter.
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            ' Only the message survives: callers receive a plain Exception, not the original
            ' exception type.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same columns and "ok" handling as Lista_CB, but with no company filter, so branches of all
    ''' companies are returned, and with no "all branches" row.
    ''' </summary>
    Public Shared Function Lista_CBCorp() As DataTable
        Dim cmd As System.Data.Common.DbCommand
        Dim strSQL As String = "SELECT idsucursal,sucursal,abreviado ,ISNULL(abreviado,'') AS codigo_sucursal,0.0 AS importe,0.0 AS no_afecto ,idalmacen=isnull(idalmacen,0) FROM m_sucursales with (nolock) WHERE ISNULL(codigo_estado,'01')='01'  ORDER BY sucursal"
        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Dim dt As New DataTable
        Dim Dr As DataRow
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            dt.Columns.Add("ok", GetType(Boolean))
            For Each Dr In dt.Rows
                Dr.Item("ok") = False
            Next
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns fewer columns than Lista_CBCorp, with sucursal first and idsucursal last, and no
    ''' importe, no_afecto or idalmacen; code that reads columns by position depends on this order.
    ''' </summary>
    Public Shared Function Lista_CBCorp2() As DataTable
        Dim cmd As System.Data.Common.DbCommand
        Dim strSQL As String = "SELECT sucursal,abreviado ,ISNULL(abreviado,'') AS codigo_sucursal, idsucursal  FROM m_sucursales with (nolock) WHERE ISNULL(codigo_estado,'01')='01'  ORDER BY sucursal"
        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Dim dt As New DataTable
        Dim Dr As DataRow
        Dim i As Integer = 0
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            dt.Columns.Add("ok", GetType(Boolean))
            For Each Dr In dt.Rows
                i = i + 1
                Dr.Item("ok") = False
            Next
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the branches visible to the user in the usuario_id app setting, across all
    ''' companies, with an "ok" column that is left unfilled.
    ''' </summary>
    Public Shared Function Lista_CBCorp3() As DataTable
        Dim cmd As System.Data.Common.DbCommand
        ' Besides the state filter, three fixed idsucursal values and names containing "dinet",
        ' "itinerante" or "muestras" are excluded.
        Dim strSQL As String = "SELECT idsucursal, sucursal,abreviado ,ISNULL(abreviado,'') AS codigo_sucursal FROM m_sucursales with (nolock) WHERE ISNULL(codigo_estado,'01')='01' and idsucursal not in (23,27,48) and sucursal not like '%dinet%' and sucursal not like '%itinerante%' and sucursal not like '%muestras%' "
        ' For any usuario_id other than "Q", rows are further limited to warehouses linked to that
        ' user code in almacenes_usuarios.
        If ConfigurationManager.AppSettings("usuario_id") <> "Q" Then
            strSQL = strSQL & " and idalmacen in ( select aux1.idalmacen from almacenes_usuarios aux1 with (nolock) where aux1.codigo_usuario = @usuario) "
        End If

        strSQL = strSQL & " ORDER BY sucursal"
        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        ' The @usuario parameter is added in both cases, even when the query text does not
        ' reference it; a missing app setting becomes an empty string through
        ' AgregarParametroTexto.
        AgregarParametroTexto(cmd, "@usuario", ConfigurationManager.AppSettings("usuario_id"))
        Dim dt As New DataTable

        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            ' Unlike Lista_CB, no loop fills "ok", so every row holds DBNull in that column.
            dt.Columns.Add("ok", GetType(Boolean))
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns each branch with its company name, sorted by branch name.
    ''' </summary>
    Public Shared Function traerTodos2() As DataTable
        Dim cmd As System.Data.Common.DbCommand
        ' The inner join keeps only branches whose company row exists, and both states must equal
        ' '01' exactly; a NULL CODIGO_ESTADO excludes the row here, unlike the ISNULL checks in
        ' the list methods above.
        Dim strSQL As String = "SELECT S.IDSUCURSAL, S.SUCURSAL, E.IDEMPRESA, E.EMPRESA  " &
                                "FROM M_SUCURSALES S WITH (NOLOCK)  " &
                                "JOIN EMPRESAS E WITH (NOLOCK) ON S.IDEMPRESA = E.IDEMPRESA  " &
                                "WHERE S.CODIGO_ESTADO = '01' AND E.CODIGO_ESTADO = '01'  " &
                                "ORDER BY S.SUCURSAL"
        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Dim dt As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one branch into a Sucursal_BE through a data reader, replacing DBNull with 0, "" or a
    ''' fixed flag for each field.
    ''' </summary>
    Public Shared Function traerSucursalPorID(idsucursal As Integer) As Sucursal_BE
        Dim be As New Sucursal_BE
        Dim cmd As System.Data.Common.DbCommand
        ' Only rows with codigo_estado '01' or NULL qualify. The three flags and tipo_sucursal get
        ' defaults in SQL ('0' and 1), which is why those fields are read without IsDBNull checks
        ' further down.
        Dim strSQL As String = "SELECT CODIGO_ANEXO, idsucursal,isnull(abreviado,'') AS abreviado,sucursal ,IDEMPRESA, NOMBRE_TIENDA, GIRO_RUBRO, DIRECCION1, DIRECCION2, TELEFONO, IDALMACEN, IDLISTA, IDPRECIO, IDCANAL, PUERTO_TICKETERA, TIPO_NEGOCIO, CODIGO_MARCA, FLAG_FILTRO_MARCA, isnull(FLAG_FACTURA_ELECTRONICA,'0') as FLAG_FACTURA_ELECTRONICA, isnull(FLAG_MATRICIAL,'0') as FLAG_MATRICIAL,isnull(FLAG_DOC_ASINCRONO,'0') as FLAG_DOC_ASINCRONO, isnull(IDTIPO_SUCURSAL,1) as tipo_sucursal " & _
                                    " FROM m_sucursales with (nolock) WHERE ISNULL(codigo_estado,'01')='01' and idsucursal = @1 "
        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = idsucursal
        Dim dr As Data.Common.DbDataReader
        Try
            cmd.CommandTimeout = 100000000
            ' The reader is disposed by the Using block below whether or not a row was found.
            dr = db.ExecuteReader(cmd)
            Using dr
                If dr.HasRows Then
                    ' Each row read overwrites every field, so with more than one match the last
                    ' row wins; with none, be is returned as constructed.
                    While dr.Read
                        be.idsucursal = IIf(IsDBNull(dr("idsucursal")), 0, dr("idsucursal"))
                        be.abreviado = IIf(IsDBNull(dr("abreviado")), "", dr("abreviado"))
                        be.sucursal = IIf(IsDBNull(dr("sucursal")), "", dr("sucursal"))
                        be.idempresa = IIf(IsDBNull(dr("IDEMPRESA")), 0, dr("IDEMPRESA"))
                        be.nombre_tienda = IIf(IsDBNull(dr("NOMBRE_TIENDA")), "", dr("NOMBRE_TIENDA"))
                        be.giro_rubro = IIf(IsDBNull(dr("GIRO_RUBRO")), "", dr("GIRO_RUBRO"))
                        be.direccion1 = IIf(IsDBNull(dr("DIRECCION1")), "", dr("DIRECCION1"))
                        be.direccion2 = IIf(IsDBNull(dr("DIRECCION2")), "", dr("DIRECCION2"))
                        be.telefono = IIf(IsDBNull(dr("TELEFONO")), "", dr("TELEFONO"))
                        be.idalmacen = IIf(IsDBNull(dr("IDALMACEN")), 0, dr("IDALMACEN"))
                        be.idlista = IIf(IsDBNull(dr("IDLISTA")), 0, dr("IDLISTA"))
                        be.idprecio = IIf(IsDBNull(dr("IDPRECIO")), 0, dr("IDPRECIO"))
                        be.idcanal = IIf(IsDBNull(dr("IDCANAL")), 0, dr("IDCANAL"))
                        be.puerto_ticketera = IIf(IsDBNull(dr("PUERTO_TICKETERA")), "", dr("PUERTO_TICKETERA"))
                        be.tipo_negocio = IIf(IsDBNull(dr("TIPO_NEGOCIO")), "", dr("TIPO_NEGOCIO"))
                        be.codigo_marca = IIf(IsDBNull(dr("CODIGO_MARCA")), 0, dr("CODIGO_MARCA"))
                        ' flag_filtro_marca falls back to "N" while flag_matricial falls back to
                        ' "0"; callers compare against these different defaults.
                        be.flag_filtro_marca = IIf(IsDBNull(dr("FLAG_FILTRO_MARCA")), "N", dr("FLAG_FILTRO_MARCA"))
                        be.flag_factura_electronica = dr("FLAG_FACTURA_ELECTRONICA")
                        be.flag_matricial = IIf(IsDBNull(dr("FLAG_MATRICIAL")), "0", dr("FLAG_MATRICIAL"))
                        be.FLAG_DOC_ASINCRONO = dr("FLAG_DOC_ASINCRONO")
                        be.tipo_sucursal = dr("tipo_sucursal")
                        be.codigo_anexo = IIf(IsDBNull(dr("CODIGO_ANEXO")), "", dr("CODIGO_ANEXO"))
                    End While
                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return be
    End Function

    ''' <summary>
    ''' Creates a branch and all its child rows in one transaction and returns True only when every
    ''' step ran and the transaction was committed.
    ''' </summary>
    Public Function nuevo(ByVal be As Sucursal_BE, ByVal TBMarcas As DataTable, ByVal beUbicacion As Sucursal_BE.Sucursales_Ubicacion_BE, ByVal TBCuentaBanco As DataTable, ByVal TBUsuario As DataTable) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        Dim novedad As Integer
        Dim strSQL As String = ""
        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As System.Data.Common.DbTransaction = cn.BeginTransaction()
                Try
                    ' Resetting idauditoria makes the following check always create a fresh audit
                    ' header, whatever value the caller put in be.
                    be.idauditoria = 0
                    If be.idauditoria = 0 Then
                        be.idauditoria = Auditoria_DAO.Nuevo("m_sucursales", tx)
                    End If
                    ' When the audit header id is not positive or the movement is not recorded, no
                    ' branch row is written and execution reaches the Return False at the end of
                    ' the method without a commit.
                    If be.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(be.idauditoria, 1, "", tx) = True Then
                            ' The new id is the current maximum plus one. UPDLOCK with HOLDLOCK
                            ' keeps the range locked until the transaction ends, so a concurrent
                            ' call running the same query waits rather than reading the same
                            ' maximum.
                            strSQL = "select isnull(max(idsucursal),0)+1 from m_sucursales with (updlock, holdlock) "
                            cmd = db.GetSqlStringCommand(strSQL)
                            cmd.CommandTimeout = 100000000
                            ' Example: with a highest idsucursal of 12 this yields 13; on an empty
                            ' table ISNULL turns the maximum into 0 and the result is 1, so
                            ' novedad is never below 1.
                            novedad = db.ExecuteScalar(cmd, tx)
                            cmd.Dispose()

                            ' Several values are placed straight into the text: the new id, audit
                            ' id, company id and idalmacen. idlista, idprecio, idcanal and
                            ' codigo_marca become NULL when 0. centro_costo becomes NULL when
                            ' Nothing or "", because VB compares a string with Nothing as an empty
                            ' string. A DBNull METROS_CUADRADOS becomes 0 and a DBNull
                            ' IDALMACEN_CONSIGNACION becomes NULL.
                            strSQL = "insert into m_sucursales (idsucursal,sucursal,abreviado,idauditoria,codigo_estado,centro_costo,idempresa,nombre_tienda,giro_rubro,direccion1,direccion2,telefono,idalmacen,idlista,idprecio,idcanal,puerto_ticketera,tipo_negocio,codigo_marca " & _
                                       ",metros_cuadrados " & _
                                       ",fecha_inicio " & _
                                       ",LONGITUD_X " & _
                                       ",LATITUD_Y " & _
                                       ",FLAG_FILTRO_MARCA " & _
                                       ",FLAG_FACTURA_ELECTRONICA " & _
                                       ",IDTIPO_SUCURSAL " & _
                                       ",FLAG_MATRICIAL " & _
                                       ",FLAG_CONSIGNACION " & _
                                       ",IDALMACEN_CONSIGNACION " & _
                                       ") values( '" + CStr(novedad) + "'" + ", @sucursal" + ", @abreviado" + ", '" + CStr(be.idauditoria) + "'" + ", @codigo_estado" + ", " + IIf(be.centro_costo = Nothing, "NULL", "@centro_costo") + ", '" & ConfigurationManager.AppSettings("idempresa") & "'" + ", @nombre_tienda" + ", @giro_rubro" + ", @direccion1" + ", @direccion2" + ", @telefono" + ", '" & be.idalmacen & "'" + ", " + IIf(be.idlista = 0, "NULL", " '" & be.idlista & "'") + ", " + IIf(be.idprecio = 0, "NULL", "'" & be.idprecio & "'") + ", " + IIf(be.idcanal = 0, "NULL", "'" & be.idcanal & "'") + ", @puerto_ticketera" + ", @tipo_negocio" + ", " + IIf(be.codigo_marca = 0, "NULL", CStr(be.codigo_marca)) & "" _
                                           & ", " & IIf(IsDBNull(be.METROS_CUADRADOS), 0, be.METROS_CUADRADOS) & "" _
                                            & ", @fecha_inicio" _
                                            & ", @longitud_x" _
                                            & ", @latitud_y" _
                                            & ", @flag_filtro_marca" _
                                           & ", @flag_factura_electronica" _
                                           & ", @idtipo_sucursal" _
                                           & ", @flag_matricial" _
                                           & ", @flag_consignacion" _
                                           & ", " & IIf(IsDBNull(be.IDALMACEN_CONSIGNACION), "NULL", be.IDALMACEN_CONSIGNACION) & " " _
                                           & ");"
                            cmd = db.GetSqlStringCommand(strSQL)
                            ' Each value passes through CStr into a VarChar parameter, so a DBNull
                            ' property is sent as the four-letter text NULL, not as a database
                            ' null; SQL Server converts the text to each column's type.
                            AgregarParametroTexto(cmd, "@fecha_inicio", CStr(IIf(IsDBNull(be.FECHA_INICIO), "NULL", be.FECHA_INICIO)))
                            AgregarParametroTexto(cmd, "@longitud_x", CStr(IIf(IsDBNull(be.LONGITUD_X), "NULL", be.LONGITUD_X)))
                            AgregarParametroTexto(cmd, "@latitud_y", CStr(IIf(IsDBNull(be.LATITUD_Y), "NULL", be.LATITUD_Y)))
                            AgregarParametroTexto(cmd, "@flag_filtro_marca", CStr(IIf(IsDBNull(be.flag_filtro_marca), "NULL", be.flag_filtro_marca)))
                            AgregarParametroTexto(cmd, "@flag_factura_electronica", CStr(IIf(IsDBNull(be.flag_factura_electronica), "NULL", be.flag_factura_electronica)))
                            AgregarParametroTexto(cmd, "@idtipo_sucursal", CStr(IIf(IsDBNull(be.idtipo_sucursal), "NULL", be.idtipo_sucursal)))
                            AgregarParametroTexto(cmd, "@flag_matricial", CStr(IIf(IsDBNull(be.flag_matricial), "NULL", be.flag_matricial)))
                            AgregarParametroTexto(cmd, "@flag_consignacion", CStr(IIf(IsDBNull(be.FLAG_CONSIGNACION), "NULL", be.FLAG_CONSIGNACION)))
                            AgregarParametroTexto(cmd, "@sucursal", be.sucursal)
                            AgregarParametroTexto(cmd, "@abreviado", be.abreviado)
                            AgregarParametroTexto(cmd, "@codigo_estado", be.codigo_estado)
                            ' @centro_costo is added even when the statement uses a literal NULL
                            ' instead; the unused parameter does not affect the insert.
                            AgregarParametroTexto(cmd, "@centro_costo", be.centro_costo)
                            AgregarParametroTexto(cmd, "@nombre_tienda", be.nombre_tienda)
                            AgregarParametroTexto(cmd, "@giro_rubro", be.giro_rubro)
                            AgregarParametroTexto(cmd, "@direccion1", be.direccion1)
                            AgregarParametroTexto(cmd, "@direccion2", be.direccion2)
                            AgregarParametroTexto(cmd, "@telefono", be.telefono)
                            AgregarParametroTexto(cmd, "@puerto_ticketera", be.puerto_ticketera)
                            AgregarParametroTexto(cmd, "@tipo_negocio", be.tipo_negocio)
                            cmd.CommandTimeout = 100000000
                            ' Exactly one inserted row is required to continue; any other count
                            ' rolls back the audit records and returns False.
                            If db.ExecuteNonQuery(cmd, tx) = 1 Then
                                ' A positive codigo_punto_emision reassigns that emission point to
                                ' the new branch inside the same transaction.
                                If be.codigo_punto_emision > 0 Then
                                    cmd.Dispose()
                                    strSQL = ""
                                    ' The company code is "0" followed by the idempresa setting,
                                    ' so a setting of "1" matches codigo_empresa '01'. The
                                    ' affected-row count is not checked, so an unmatched code does
                                    ' not stop the method.
                                    strSQL = "update m_punto_emision set idsucursal='" & CStr(novedad) & "' where codigo_empresa='0" + System.Configuration.ConfigurationManager.AppSettings("idempresa") + "'and codigo_punto_emision='" & CStr(be.codigo_punto_emision) & "'"
                                    cmd = db.GetSqlStringCommand(strSQL)
                                    cmd.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(cmd, tx)
                                End If

                                ' novedad is at least 1 from the MAX query, so this block always
                                ' runs once the insert succeeds.
                                If novedad > 0 Then
                                    Dim Dr As DataRow
                                    ' The caller's TBMarcas is modified in place: its IDSUCURSAL
                                    ' column must exist, and each row's value is overwritten with
                                    ' the new id.
                                    For Each Dr In TBMarcas.Rows
                                        Dr("IDSUCURSAL") = novedad
                                    Next
                                    TBMarcas.AcceptChanges()
                                    ' The bulk copy runs on the same connection and transaction,
                                    ' so a later rollback also removes these rows. With no column
                                    ' mappings, columns are matched by position, so TBMarcas must
                                    ' list its columns in the order of SUCURSALES_MARCAS.
                                    Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                        bulkCopy.BatchSize = 1000
                                        bulkCopy.BulkCopyTimeout = 999999999
                                        bulkCopy.DestinationTableName = "SUCURSALES_MARCAS"
                                        bulkCopy.WriteToServer(TBMarcas)
                                    End Using

                                    Dim Dr2 As DataRow
                                    For Each Dr2 In TBCuentaBanco.Rows
                                        Dr2("IDSUCURSAL") = novedad
                                    Next
                                    TBCuentaBanco.AcceptChanges()
                                    ' Same position-based copy as for marcas; TBCuentaBanco's
                                    ' column order must match M_SUCURSALES_CUENTA_BANCO.
                                    Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                        bulkCopy.BatchSize = 1000
                                        bulkCopy.BulkCopyTimeout = 999999999
                                        bulkCopy.DestinationTableName = "M_SUCURSALES_CUENTA_BANCO"
                                        bulkCopy.WriteToServer(TBCuentaBanco)
                                    End Using

                                    ' These four display columns are removed from the caller's
                                    ' table before copying, so TBUsuario must contain all of them,
                                    ' and passing the same table to a second call throws because
                                    ' they are already gone.
                                    TBUsuario.Columns.Remove("NOMBRE")
                                    TBUsuario.Columns.Remove("CARGO")
                                    TBUsuario.Columns.Remove("EMAIL")
                                    TBUsuario.Columns.Remove("SUCURSAL")
                                    TBUsuario.AcceptChanges()
                                    Dim Dr3 As DataRow
                                    For Each Dr3 In TBUsuario.Rows
                                        Dr3("IDSUCURSAL") = novedad
                                    Next
                                    ' After the removals, the remaining columns of TBUsuario must
                                    ' line up by position with M_SUCURSALES_USUARIO_TIENDA.
                                    Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                        bulkCopy.BatchSize = 1000
                                        bulkCopy.BulkCopyTimeout = 999999999
                                        bulkCopy.DestinationTableName = "M_SUCURSALES_USUARIO_TIENDA"
                                        bulkCopy.WriteToServer(TBUsuario)
                                    End Using

                                    strSQL = ""
                                    ' idoperador and idcentro_comercial are written into the text
                                    ' through CStr; the other location fields go through VarChar
                                    ' parameters, idZona converted to text first.
                                    strSQL = " Insert into m_sucursales_ubicacion (idsucursal, ubigeo, idoperador, flag_centro_comercial, idcentro_comercial, idpais, iddepartamento, idprovincias,iddistrito,codigo, idzona ) values ( " & CStr(novedad) & ",@ubigeo," & CStr(beUbicacion.idoperador) & ",@flag_centro_comercial," & CStr(beUbicacion.idcentro_comercial) & ",@idpais,@iddepartamento,@idprovincias,@iddistrito,@codigo,@idzona)"
                                    cmd = db.GetSqlStringCommand(strSQL)
                                    AgregarParametroTexto(cmd, "@ubigeo", beUbicacion.ubigeo)
                                    AgregarParametroTexto(cmd, "@flag_centro_comercial", beUbicacion.flag_centro_comercial)
                                    AgregarParametroTexto(cmd, "@idpais", beUbicacion.idPais)
                                    AgregarParametroTexto(cmd, "@iddepartamento", beUbicacion.idDepartamento)
                                    AgregarParametroTexto(cmd, "@idprovincias", beUbicacion.idprovincias)
                                    AgregarParametroTexto(cmd, "@iddistrito", beUbicacion.idDistrito)
                                    AgregarParametroTexto(cmd, "@codigo", beUbicacion.codigo)
                                    AgregarParametroTexto(cmd, "@idzona", CStr(beUbicacion.idZona))
                                    cmd.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(cmd, tx)

                                    ' The commit happens only here, after the main row, the links,
                                    ' the three bulk copies and the location row have all been
                                    ' written.
                                    tx.Commit()
                                    Return True
                                End If
                            Else
                                tx.Rollback()
                                Return False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception in the steps above rolls back everything written on this
                    ' transaction, including the bulk-copied rows, before it is rethrown.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' Reached only when the audit header or movement step does not succeed.
        Return False
    End Function
    ''' <summary>
    ''' Updates a branch and replaces all its child rows in one transaction, returning True only
    ''' after a commit.
    ''' </summary>
    Public Function actualizar(ByVal be As Sucursal_BE, ByVal TBMarcas As DataTable, ByVal beUbicacion As Sucursal_BE.Sucursales_Ubicacion_BE, ByVal TBCuentaBanco As DataTable, ByVal TBUsuario As DataTable) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        Dim strSQL As String = ""

        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As System.Data.Common.DbTransaction = cn.BeginTransaction()
                Try
                    ' Unlike nuevo, an idauditoria already set on be is reused; a new audit header
                    ' is created only when it is 0.
                    If be.idauditoria = 0 Then
                        be.idauditoria = Auditoria_DAO.Nuevo("m_sucursales", tx)
                    End If
                    If be.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(be.idauditoria, 2, "", tx) = True Then
                            ' One batch runs the update and then deletes every marca, location,
                            ' bank account and store-user row of the branch. The rows passed in
                            ' are reinserted below, so each table must hold the branch's complete
                            ' new set, not only changed rows.
                            strSQL = "update m_sucursales set sucursal=@sucursal" + ",abreviado=@abreviado" + ",idauditoria='" + CStr(be.idauditoria) + "'" + ",codigo_estado=@codigo_estado" + ",centro_costo=" + IIf(be.centro_costo = Nothing, "NULL", "@centro_costo") + ",idempresa='" + System.Configuration.ConfigurationManager.AppSettings("idempresa") + "'" + ",nombre_tienda=@nombre_tienda" + ",giro_rubro=@giro_rubro" + ",direccion1=@direccion1" + ",direccion2=@direccion2" + ",telefono=@telefono" + ",idalmacen='" + CStr(be.idalmacen) + "'" + ",idlista=" + IIf(be.idlista = 0, "NULL", "'" & be.idlista & "'") + ",idprecio=" + IIf(be.idprecio = 0, "NULL", "'" & be.idprecio & "'") + ",idcanal=" + IIf(be.idcanal = 0, "NULL", "'" & be.idcanal & "'") + ",puerto_ticketera=@puerto_ticketera" + ",tipo_negocio=@tipo_negocio " _
                                        & ",codigo_marca=" & IIf(be.codigo_marca = 0, "NULL", be.codigo_marca) & " " _
                                        & ",metros_cuadrados=" & IIf(IsDBNull(be.METROS_CUADRADOS), 0, be.METROS_CUADRADOS) & " " _
                                        & ",fecha_inicio=@fecha_inicio " _
                                        & ",LONGITUD_X=@longitud_x" _
                                        & ",LATITUD_Y=@latitud_y" _
                                        & ",FLAG_FILTRO_MARCA=@flag_filtro_marca" _
                                        & ",FLAG_FACTURA_ELECTRONICA=@flag_factura_electronica" _
                                        & ",FLAG_MATRICIAL=@flag_matricial" _
                                        & ",FLAG_CONSIGNACION=@flag_consignacion" _
                                        & ",IDALMACEN_CONSIGNACION=" & IIf(IsDBNull(be.IDALMACEN_CONSIGNACION), "NULL", be.IDALMACEN_CONSIGNACION) & " " _
                                        & ",IDTIPO_SUCURSAL=@idtipo_sucursal " _
                                        & " where idsucursal='" & be.idsucursal & "'" _
                                        & " DELETE SUCURSALES_MARCAS WHERE IDSUCURSAL = " & be.idsucursal _
                                        & " DELETE m_sucursales_ubicacion WHERE IDSUCURSAL = " & be.idsucursal _
                                        & " delete M_SUCURSALES_CUENTA_BANCO  WHERE IDSUCURSAL = " & be.idsucursal _
                                        & " delete M_SUCURSALES_USUARIO_TIENDA  WHERE IDSUCURSAL = " & be.idsucursal
                            cmd = db.GetSqlStringCommand(strSQL)
                            AgregarParametroTexto(cmd, "@fecha_inicio", CStr(IIf(IsDBNull(be.FECHA_INICIO), "NULL", be.FECHA_INICIO)))
                            AgregarParametroTexto(cmd, "@longitud_x", CStr(IIf(IsDBNull(be.LONGITUD_X), "NULL", be.LONGITUD_X)))
                            AgregarParametroTexto(cmd, "@latitud_y", CStr(IIf(IsDBNull(be.LATITUD_Y), "NULL", be.LATITUD_Y)))
                            AgregarParametroTexto(cmd, "@flag_filtro_marca", CStr(IIf(IsDBNull(be.flag_filtro_marca), "NULL", be.flag_filtro_marca)))
                            AgregarParametroTexto(cmd, "@flag_factura_electronica", CStr(IIf(IsDBNull(be.flag_factura_electronica), "NULL", be.flag_factura_electronica)))
                            AgregarParametroTexto(cmd, "@flag_matricial", CStr(IIf(IsDBNull(be.flag_matricial), "NULL", be.flag_matricial)))
                            AgregarParametroTexto(cmd, "@flag_consignacion", CStr(IIf(IsDBNull(be.FLAG_CONSIGNACION), "NULL", be.FLAG_CONSIGNACION)))
                            AgregarParametroTexto(cmd, "@idtipo_sucursal", CStr(IIf(IsDBNull(be.idtipo_sucursal), "NULL", be.idtipo_sucursal)))
                            AgregarParametroTexto(cmd, "@sucursal", be.sucursal)
                            AgregarParametroTexto(cmd, "@abreviado", be.abreviado)
                            AgregarParametroTexto(cmd, "@codigo_estado", be.codigo_estado)
                            AgregarParametroTexto(cmd, "@centro_costo", be.centro_costo)
                            AgregarParametroTexto(cmd, "@nombre_tienda", be.nombre_tienda)
                            AgregarParametroTexto(cmd, "@giro_rubro", be.giro_rubro)
                            AgregarParametroTexto(cmd, "@direccion1", be.direccion1)
                            AgregarParametroTexto(cmd, "@direccion2", be.direccion2)
                            AgregarParametroTexto(cmd, "@telefono", be.telefono)
                            AgregarParametroTexto(cmd, "@puerto_ticketera", be.puerto_ticketera)
                            AgregarParametroTexto(cmd, "@tipo_negocio", be.tipo_negocio)
                            cmd.CommandTimeout = 100000000
                            ' The count is the total over the whole batch. Example: the update
                            ' touches 1 row and the deletes remove 3 marcas, 1 location and 2
                            ' accounts, so 7 is returned; only a batch touching no row at all
                            ' rolls back.
                            If db.ExecuteNonQuery(cmd, tx) >= 1 Then
                                If be.codigo_punto_emision > 0 Then
                                    cmd.Dispose()
                                    strSQL = ""
                                    ' Same emission-point relink as in nuevo, using the existing
                                    ' branch id; the company code is again "0" plus the idempresa
                                    ' setting.
                                    strSQL = "update m_punto_emision set idsucursal='" & CStr(be.idsucursal) & "' where codigo_empresa='0" + System.Configuration.ConfigurationManager.AppSettings("idempresa") + "'and codigo_punto_emision='" & CStr(be.codigo_punto_emision) & "'"
                                    cmd = db.GetSqlStringCommand(strSQL)
                                    cmd.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(cmd, tx)
                                End If

                                Dim Dr As DataRow
                                ' Marca rows are forced onto the branch being updated before they
                                ' are copied.
                                For Each Dr In TBMarcas.Rows
                                    Dr("IDSUCURSAL") = be.idsucursal
                                Next
                                TBMarcas.AcceptChanges()
                                Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                    bulkCopy.BatchSize = 1000
                                    bulkCopy.BulkCopyTimeout = 999999999
                                    bulkCopy.DestinationTableName = "SUCURSALES_MARCAS"
                                    bulkCopy.WriteToServer(TBMarcas)
                                End Using

                                Dim Dr2 As DataRow
                                For Each Dr2 In TBCuentaBanco.Rows
                                    Dr2("IDSUCURSAL") = be.idsucursal
                                Next
                                TBCuentaBanco.AcceptChanges()
                                Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                    bulkCopy.BatchSize = 1000
                                    bulkCopy.BulkCopyTimeout = 999999999
                                    bulkCopy.DestinationTableName = "M_SUCURSALES_CUENTA_BANCO"
                                    bulkCopy.WriteToServer(TBCuentaBanco)
                                End Using

                                ' The same four columns are removed from the caller's table.
                                ' Unlike the marca and bank tables, TBUsuario rows are copied with
                                ' whatever IDSUCURSAL values they already hold.
                                TBUsuario.Columns.Remove("NOMBRE")
                                TBUsuario.Columns.Remove("CARGO")
                                TBUsuario.Columns.Remove("EMAIL")
                                TBUsuario.Columns.Remove("SUCURSAL")
                                TBUsuario.AcceptChanges()
                                Using bulkCopy As New SqlBulkCopy(cn, SqlBulkCopyOptions.Default, tx)
                                    bulkCopy.BatchSize = 1000
                                    bulkCopy.BulkCopyTimeout = 999999999
                                    bulkCopy.DestinationTableName = "M_SUCURSALES_USUARIO_TIENDA"
                                    bulkCopy.WriteToServer(TBUsuario)
                                End Using

                                strSQL = ""
                                ' Reinserts the location row that the batch above deleted, with
                                ' the same mix of inlined and parameter values as in nuevo.
                                strSQL = " Insert into m_sucursales_ubicacion (idsucursal, ubigeo, idoperador, flag_centro_comercial, idcentro_comercial, idpais, iddepartamento, idprovincias,iddistrito,codigo, idzona ) values ( " & CStr(be.idsucursal) & ",@ubigeo," & CStr(beUbicacion.idoperador) & ",@flag_centro_comercial," & CStr(beUbicacion.idcentro_comercial) & ",@idpais,@iddepartamento,@idprovincias,@iddistrito,@codigo,@idzona)"
                                cmd = db.GetSqlStringCommand(strSQL)
                                AgregarParametroTexto(cmd, "@ubigeo", beUbicacion.ubigeo)
                                AgregarParametroTexto(cmd, "@flag_centro_comercial", beUbicacion.flag_centro_comercial)
                                AgregarParametroTexto(cmd, "@idpais", beUbicacion.idPais)
                                AgregarParametroTexto(cmd, "@iddepartamento", beUbicacion.idDepartamento)
                                AgregarParametroTexto(cmd, "@idprovincias", beUbicacion.idprovincias)
                                AgregarParametroTexto(cmd, "@iddistrito", beUbicacion.idDistrito)
                                AgregarParametroTexto(cmd, "@codigo", beUbicacion.codigo)
                                AgregarParametroTexto(cmd, "@idzona", CStr(beUbicacion.idZona))
                                cmd.CommandTimeout = 100000000
                                db.ExecuteNonQuery(cmd, tx)

                                tx.Commit()
                                Return True
                            Else
                                ' Rolling back here also discards the audit header and movement
                                ' written earlier on this transaction.
                                tx.Rollback()
                                Return False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Deletes the branch row outright, with no audit record, and returns True only when exactly
    ''' one row was removed; any other count is rolled back.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        Dim strSQL As String
        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As System.Data.Common.DbTransaction = cn.BeginTransaction()
                Try
                    strSQL = "delete from m_sucursales where idsucursal=@1"
                    cmd = db.GetSqlStringCommand(strSQL)
                    cmd.CommandTimeout = 100000000
                    '-- agregando parametros del procedimiento --
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = id
                    '-- ---------------------------------------- --
                    If db.ExecuteNonQuery(cmd, tx) = 1 Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sets a branch's codigo_estado to '02' and records an audit movement, all in one transaction.
    ''' </summary>
    Public Function anula(ByVal id As Integer, ByVal idauditoria As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        Dim strSQL As String
        Dim dt As New DataTable
        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As System.Data.Common.DbTransaction = cn.BeginTransaction()
                Try
                    ' As in actualizar, a non-zero idauditoria is reused and a zero one gets a new
                    ' audit header.
                    If idauditoria = 0 Then
                        idauditoria = Auditoria_DAO.Nuevo("m_sucursales", tx)
                    End If
                    If idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, "", tx) = True Then
                            ' After this update the list queries that require
                            ' ISNULL(codigo_estado,'01')='01' no longer return the branch, while
                            ' traerPorid still loads it.
                            strSQL = "update m_sucursales set idauditoria='" + CStr(idauditoria) + "',codigo_estado='02' where idsucursal='" + CStr(id) + "'"
                            cmd = db.GetSqlStringCommand(strSQL)
                            cmd.CommandTimeout = 100000000
                            ' Any positive count commits; an unknown id updates nothing and
                            ' execution falls through to Return False.
                            If db.ExecuteNonQuery(cmd, tx) >= 1 Then
                                tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reaching this line leaves the transaction uncommitted, so the audit rows
                    ' written on it are not committed either.
                    Return False
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads a branch by id whatever its codigo_estado, unlike traerSucursalPorID, and hands the
    ''' single-table result to Util.llenaEntidad to fill be.
    ''' </summary>
    Public Function traerPorid(ByVal id As Integer) As Sucursal_BE
        Dim be As New Sucursal_BE
        Dim cmd As System.Data.Common.DbCommand
        Dim strSQL As String
        Dim db As SqlDatabase
        Dim dt As New DataTable
        ' metros_cuadrados defaults to 0 and fecha_inicio to '19000101' when NULL.
        ' codigo_punto_emision is a correlated lookup on alias a and is NULL when no emission
        ' point points at the branch. The two flags are converted to varchar with a '0' default.
        strSQL = "select idsucursal,sucursal,abreviado,idauditoria,codigo_estado,centro_costo,idempresa,nombre_tienda,giro_rubro,direccion1,direccion2,telefono,idalmacen,idlista,idprecio,idcanal,puerto_ticketera,tipo_negocio,isnull(metros_cuadrados,0) as metros_cuadrados,isnull(fecha_inicio,'19000101') as fecha_inicio " _
        & ",codigo_punto_emision=(select top 1 codigo_punto_emision from m_punto_emision where idsucursal=a.idsucursal) " _
        & ",codigo_marca " _
        & ",LONGITUD_X " _
        & ",LATITUD_Y " _
        & ", flag_filtro_marca=(isnull(a.flag_filtro_marca,'N'))" _
        & ", flag_factura_electronica= convert(varchar,(isnull(a.flag_factura_electronica,'0'))) " _
        & ",IDTIPO_SUCURSAL " _
        & ",flag_matricial = convert(varchar,(isnull(a.flag_matricial,'0'))) " _
        & ",FLAG_CONSIGNACION, IDALMACEN_CONSIGNACION" _
        & " from m_sucursales a with (nolock) where idsucursal=@1 "
        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id
            dt = db.ExecuteDataSet(cmd).Tables(0)
            Util.llenaEntidad(be, dt)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return be
    End Function
    ''' <summary>
    ''' Returns every branch of the configured company, of any codigo_estado, sorted by name; the
    ''' company id is placed in the text without quotes.
    ''' </summary>
    Public Function traerTodos() As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        Dim strSQL As String = "select idsucursal,sucursal,abreviado,idauditoria,codigo_estado,centro_costo,idempresa,nombre_tienda,giro_rubro,direccion1,direccion2,telefono,idalmacen,idlista,idprecio,idcanal,puerto_ticketera,tipo_negocio from m_sucursales with (nolock) where idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & " order by sucursal"
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the configured company's branches with their location, operator, shopping centre and
    ''' geographic names.
    ''' </summary>
    Public Function traerTodos_Operador() As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        ' Left joins keep branches that have no location row, with NULL operator, centre and
        ' geography. Each geographic level is looked up separately by its code in
        ' m_ubicacion_geografica, and flag_factura_electronica defaults to 0 here rather than '0'.
        Dim strSQL As String = "select a.idsucursal,a.sucursal,a.abreviado,a.idauditoria,a.codigo_estado,a.centro_costo,a.idempresa,a.nombre_tienda,a.giro_rubro,a.direccion1,a.direccion2,a.telefono,a.idalmacen,a.idlista,a.idprecio,a.idcanal,a.puerto_ticketera,a.tipo_negocio" _
            & ",c.operador" _
            & ",d.centro_comercial " _
            & ",pais = (select ug1.ubicacion_geografica from m_ubicacion_geografica ug1 where ug1.codigo_ubigeo = b.idpais)  " _
            & ",departamento = (select ug2.ubicacion_geografica from m_ubicacion_geografica ug2 where ug2.codigo_ubigeo = b.iddepartamento)  " _
            & ",provincia = (select ug3.ubicacion_geografica from m_ubicacion_geografica ug3 where ug3.codigo_ubigeo = b.idprovincias)  " _
            & ",distrito = (select ug4.ubicacion_geografica from m_ubicacion_geografica ug4 where ug4.codigo_ubigeo = b.iddistrito)  " _
            & ",a.metros_cuadrados" _
            & ", a.fecha_inicio  " _
            & ",a.LONGITUD_X" _
            & ", a.LATITUD_Y " _
            & ",flag_filtro_marca=(isnull(a.flag_filtro_marca,'N'))" _
            & ",flag_factura_electronica=(isnull(a.flag_factura_electronica,0)) " _
            & ",b.codigo" _
            & " from m_sucursales a with (nolock)" _
            & " left join m_sucursales_ubicacion b with (nolock) on a.idsucursal = b.idsucursal" _
            & " left join m_operadores c with (nolock) on b.idoperador = c.idoperador" _
            & " left join m_centros_comerciales d with (nolock) on b.idcentro_comercial = d.idcentro_comercial" _
            & " where idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "  order by a.sucursal"
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Finds a branch id from a warehouse id, across all companies and states.
    ''' </summary>
    Public Shared Function traerIDSucursalPorIDAlmacen(ByVal idalmacen As Integer) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        ' TOP 1 with no ORDER BY picks one row when several branches share the warehouse; a row
        ' with NULL idsucursal yields 1.
        Dim strSQL As String = "select top 1 isnull(idsucursal,1) from m_sucursales with (nolock) where idalmacen='" & idalmacen & "'"
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            ' With no matching row ExecuteScalar returns Nothing, which converts to 0 for the
            ' Integer result.
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a branch's codigo_marca within the configured company: 0 when the column is NULL,
    ''' and also 0 when no row matches, because Nothing converts to 0.
    ''' </summary>
    Public Shared Function traerMarcaPorSucursal(ByVal idsucursal As Integer) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        Dim strSQL As String = "select isnull(codigo_marca,0) as codigo_marca from m_sucursales with (nolock) where idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and idsucursal='" & idsucursal & "'"
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as TraerUbicacionBE and fills the location entity through
    ''' Util.llenaEntidad; this one needs an instance.
    ''' </summary>
    Public Function TraerUbicacion(ByVal IdSucursal As Integer) As Sucursal_BE.Sucursales_Ubicacion_BE
        Dim be As New Sucursal_BE.Sucursales_Ubicacion_BE
        Dim cmd As System.Data.Common.DbCommand
        Dim strSQL As String
        Dim db As SqlDatabase
        Dim dt As New DataTable
        strSQL = "SELECT idsucursal, ubigeo, idoperador, isnull(flag_centro_comercial,'N') as flag_centro_comercial, idcentro_comercial, idpais, iddepartamento, idprovincias,iddistrito,codigo, idZona 
 FROM m_sucursales_ubicacion with (nolock) 
 WHERE IDSUCURSAL = @1"
        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = IdSucursal
            dt = db.ExecuteDataSet(cmd).Tables(0)
            Util.llenaEntidad(be, dt)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return be
    End Function
    ''' <summary>
    ''' Returns the branch's rows from SUCURSALES_MARCAS, the table nuevo and actualizar bulk copy
    ''' into.
    ''' </summary>
    Public Function TraerMarcas(ByVal IdSucursal As Integer) As DataTable
        Dim cmd As System.Data.Common.DbCommand
        Dim strSQL As String
        Dim dt As New DataTable
        strSQL = "SELECT IDSUCURSAL
, CODIGO_MARCA
 FROM SUCURSALES_MARCAS 
 WHERE IDSUCURSAL = @1"
        Dim db As New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = IdSucursal
            dt = db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Takes a comma-separated list of brand codes and returns warehouse and company ids of
    ''' branches with those brands.
    ''' </summary>
    Public Shared Function traerAlmacenesPorSucursalMarca(ByVal codigo_marca As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        ' Each code gets its own parameter. Example: "3, 7" splits into "3" and " 7", producing
        ' "@marca0,@marca1" in the IN list with values "3" and "7" after Trim. An empty string
        ' still yields one parameter holding "".
        Dim marcas As String() = codigo_marca.Split(","c)
        Dim nombres(marcas.Length - 1) As String
        For i As Integer = 0 To marcas.Length - 1
            nombres(i) = "@marca" & CStr(i)
        Next
        ' Rows with idempresa 2 are excluded, together with branches whose state is neither '01'
        ' nor NULL.
        Dim strSQL As String = "SELECT idalmacen,idempresa FROM m_sucursales with (nolock) WHERE idempresa not in (2) and ISNULL(codigo_estado,'01')='01' and codigo_marca in (" & String.Join(",", nombres) & ")"
        cmd = db.GetSqlStringCommand(strSQL)
        For i As Integer = 0 To marcas.Length - 1
            AgregarParametroTexto(cmd, nombres(i), marcas(i).Trim())
        Next
        Dim dt As New DataTable

        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a branch's bank account rows, in the column layout of M_SUCURSALES_CUENTA_BANCO, the
    ''' table nuevo and actualizar copy into.
    ''' </summary>
    Public Shared Function TraerCuentaBancoPorSucursal(idSucursal As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        Dim strSQL As String = "SELECT IDSUCURSAL, SECUENCIA, CODIGO_BANCO, CUENTA_BANCO, CODIGO_MONEDA, CUENTA, DESCRIPCION  " _
                             & " FROM M_SUCURSALES_CUENTA_BANCO WITH (NOLOCK) " _
                             & " WHERE IDSUCURSAL =" & idSucursal & ""
        cmd = db.GetSqlStringCommand(strSQL)
        Dim dt As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns store users of a branch with their names and the branch name. The inner joins drop
    ''' any link row without a matching user or branch, and IDEMPRESA is a constant NULL column.
    ''' </summary>
    Public Shared Function TraerUsuarioTiendaPorSucursal(idSucursal As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        ' NOMBRE, CARGO, EMAIL and SUCURSAL are the four columns nuevo and actualizar remove
        ' before bulk copying; a table of this shape leaves IDSUCURSAL, CODIGO_USUARIO and
        ' IDEMPRESA, in that order.
        Dim strSQL As String = "SELECT C.IDSUCURSAL,C.SUCURSAL,A.CODIGO_USUARIO,B.NOMBRE,B.CARGO,B.EMAIL,IDEMPRESA=NULL" _
                             & " FROM M_SUCURSALES_USUARIO_TIENDA A WITH (NOLOCK)" _
                             & " INNER JOIN SYS_USUARIOS B WITH (NOLOCK)" _
                             & " ON B.CODIGO_USUARIO=A.CODIGO_USUARIO" _
                             & " INNER JOIN M_SUCURSALES C WITH (NOLOCK)" _
                             & " ON C.IDSUCURSAL=A.IDSUCURSAL" _
                             & " WHERE A.IDSUCURSAL = " & idSucursal
        cmd = db.GetSqlStringCommand(strSQL)
        Dim dt As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns branch types; an id of 0 means no filter, so every type is returned.
    ''' </summary>
    Public Shared Function TraerTipoSucursal(id As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        Dim strSQL As String = "SELECT IDTIPO_SUCURSAL,TIPO_SUCURSAL FROM M_SUCURSALES_TIPO "
        If id <> 0 Then
            strSQL = strSQL & " where IDTIPO_SUCURSAL =" & id
        End If
        cmd = db.GetSqlStringCommand(strSQL)
        Dim dt As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            dt.AcceptChanges()
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Shared counterpart of TraerUbicacion with the same query, usable without an instance.
    ''' </summary>
    Public Shared Function TraerUbicacionBE(ByVal IdSucursal As Integer) As Sucursal_BE.Sucursales_Ubicacion_BE
        Dim be As New Sucursal_BE.Sucursales_Ubicacion_BE
        Dim cmd As System.Data.Common.DbCommand
        Dim strSQL As String
        Dim db As SqlDatabase
        Dim dt As New DataTable
        strSQL = "SELECT idsucursal, ubigeo, idoperador, isnull(flag_centro_comercial,'N') as flag_centro_comercial, idcentro_comercial, idpais, iddepartamento, idprovincias,iddistrito,codigo, idzona  
 FROM m_sucursales_ubicacion with (nolock) 
 WHERE IDSUCURSAL = @1"
        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = IdSucursal
            dt = db.ExecuteDataSet(cmd).Tables(0)
            Util.llenaEntidad(be, dt)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return be
    End Function

    ''' <summary>
    ''' The branch type as an entity: TraerTipoSucursal's row with the zone flag, "N" when empty.
    ''' </summary>
    Public Shared Function TraerTipoSucursalBE(ByVal IdTipo_Sucursal As Integer) As Sucursal_BE.SucursalesTipo_BE
        Dim be As New Sucursal_BE.SucursalesTipo_BE
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand("SELECT IDTIPO_SUCURSAL,TIPO_SUCURSAL,ISNULL(FLAG_PREDOMINA_ZONA,'N') AS FLAG_PREDOMINA_ZONA FROM M_SUCURSALES_TIPO with (nolock) WHERE IDTIPO_SUCURSAL = @1")
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = IdTipo_Sucursal
            Util.llenaEntidad(be, db.ExecuteDataSet(cmd).Tables(0))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return be
    End Function

    ''' <summary>
    ''' Adds a VarChar parameter with no explicit size, so the size comes from the value; a Nothing
    ''' value is stored as an empty string, never as a database null.
    ''' </summary>
    Private Shared Sub AgregarParametroTexto(ByVal cmd As System.Data.Common.DbCommand, ByVal nombre As String, ByVal valor As String)
        cmd.Parameters.Add(New SqlParameter(nombre, SqlDbType.VarChar))
        cmd.Parameters(nombre).Value = If(valor, "")
    End Sub
End Class
