' Reads and writes supplier agreements on SQL Server: a header in acuerdo_proveedor_cabecera with
' item rows in acuerdo_proveedor_detalle. Every write except envioAprobacion first gets or reuses
' an audit id from Auditoria_DAO and logs a movement inside the same transaction, then commits
' only when each row count matches what was expected. nuevo and actualizar build one batch of item
' inserts and bind its numbered parameters in a second loop over the same list, so both loops must
' walk Detalles in the same order. State changes are plain updates of codigo_estado; reads return
' DataTables or a filled AcuerdosProveedor_BE.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.DateTime
Imports System.Configuration

''' <summary>
''' Holds only Shared functions and no fields; each call builds its own SqlDatabase from
''' General.Conexion and opens its own connection, so calls share no state.
''' </summary>
Public Class AcuerdoProveedor_DAO

    ''' <summary>
    ''' Creates a header and its item rows in one transaction and returns the new idacuerdo, or 0
    ''' when the audit step, the header insert or the item count check does not pass. Resultado
    ''' first counts the items and is only replaced by the id after commit. When a new audit id is
    ''' created it is written back to BE.IdAuditoria, so the caller's object shows the id used.
    ''' </summary>
    Public Shared Function nuevo(ByVal BE As AcuerdosProveedor_BE) As Integer
        Dim Resultado As Integer = 0
        Dim db As New SqlDatabase(General.Conexion)
        Dim idAcuerdo As Integer
        Dim cmd As SqlCommand
        Dim cmd2 As SqlCommand
        Dim sql As String

        Using cn As DbConnection = db.CreateConnection
            cn.Open()
            Dim tns As DbTransaction = cn.BeginTransaction()
            Try
                'AUDITORIA CABECERA
                If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("ACUERDO_PROVEEDOR_CABECERA", tns)
                If BE.IdAuditoria > 0 Then
                    ' Movement code 1 is logged for creation; actualizar logs 2 and anular logs 5.
                    If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Observacion, tns) = True Then
                        'OBTENER ID PARA EL NUEVO ACUERDO
                        sql = "SELECT TOP 1 idacuerdo FROM acuerdo_proveedor_cabecera WITH (UPDLOCK, HOLDLOCK) ORDER BY idacuerdo DESC"
                        cmd = db.GetSqlStringCommand(sql)
                        ' CommandTimeout is in seconds; this value, used on every command in the
                        ' class, is large enough that the client practically never cuts a query
                        ' off.
                        cmd.CommandTimeout = 100000000
                        Using dr As DbDataReader = db.ExecuteReader(cmd, tns)
                            ' TOP 1 returns at most one row, so the loop body runs once when the
                            ' table has rows.
                            If dr.HasRows Then
                                While dr.Read
                                    idAcuerdo = dr("idacuerdo") + 1
                                End While
                            Else
                                idAcuerdo = 1
                            End If
                            dr.Close()
                        End Using
                        cmd.Dispose()
                        'INSERTAR REGISTRA / MANTENER AUDITORIA
                        sql = ""
                        ' Ids and dates are concatenated into the text while the free-text columns
                        ' go in as parameters; codigo_estado is fixed at '03' for every new
                        ' agreement.
                        sql = "insert into acuerdo_proveedor_cabecera (" & _
                        "idacuerdo," & _
                        "idempresa," & _
                        "idpersona," & _
                        "fecha_inicio," & _
                        "fecha_caducidad," & _
                        "codigo_estado," & _
                        "codigo_moneda," & _
                        "observacion," & _
                        "titulo," & _
                        "idauditoria," & _
                        "fecha_registro" & _
                        ") values(" & _
                        idAcuerdo & "," & _
                        BE.IdEmpresa & "," & _
                        BE.IdProveedor & ",'" & _
                        Definiciones.MiFecha(BE.Fecha_inicio) & "','" & _
                        Definiciones.MiFecha(BE.Fecha_caducidad) & "','" & _
                        "03'," & _
                        "@codigo_moneda," & _
                        "@observacion," & _
                        "@titulo," & _
                        BE.IdAuditoria & ",'" & _
                        Definiciones.MiFecha(BE.Fecha_registro) & "')"
                        cmd = db.GetSqlStringCommand(sql)
                        ' If(x, "") turns a Nothing string into an empty string, so each parameter
                        ' always carries a value.
                        db.AddInParameter(cmd, "@codigo_moneda", DbType.String, If(BE.Codigo_moneda, ""))
                        db.AddInParameter(cmd, "@observacion", DbType.String, If(BE.Observacion, ""))
                        db.AddInParameter(cmd, "@titulo", DbType.String, If(BE.Titulo, ""))
                        cmd.CommandTimeout = 100000000
                        ' Exactly one inserted header row is required before the items are
                        ' written; any other count leaves Resultado at 0 and nothing is committed.
                        If db.ExecuteNonQuery(cmd, tns) = 1 Then
                            'ingreso correcto de cabecera AC, procedemos con el detalle
                            sql = ""
                            For Each b2 As AcuerdosProveedor_BE.DetalleBE In BE.Detalles
                                Resultado += 1
                                ' All item inserts are appended into one batch. Each item gets its
                                ' own numbered parameter names, e.g. with three items
                                ' @codigo_producto1 to @codigo_producto3, so the values never
                                ' collide inside the batch.
                                sql &= "insert into acuerdo_proveedor_detalle (" & _
                                "idacuerdo," & _
                                "codigo_producto," & _
                                "codigo_unimed," & _
                                "importe," & _
                                "porc_descuento," & _
                                "let_time," & _
                                "producto" & _
                                ") " & _
                                "values(" & _
                                idAcuerdo & "," & _
                                "@codigo_producto" & Resultado & "," & _
                                "@codigo_unimed" & Resultado & "," & _
                                Convert.ToString(b2.Importe, System.Globalization.CultureInfo.InvariantCulture) & "," & _
                                Convert.ToString(b2.Porc_descuento, System.Globalization.CultureInfo.InvariantCulture) & "," & _
                                "@let_time" & Resultado & "," & _
                                "@producto" & Resultado & "); "
                                cmd = db.GetSqlStringCommand(sql)
                                cmd.CommandTimeout = 100000000
                            Next
                            ' The batch is run through cmd2, created once from the finished text.
                            cmd2 = db.GetSqlStringCommand(sql)
                            cmd2.CommandTimeout = 100000000
                            ' This second pass numbers items exactly as the first one did, so
                            ' parameter i binds to the insert built for the i-th item.
                            Dim indice As Integer = 0
                            For Each b2 As AcuerdosProveedor_BE.DetalleBE In BE.Detalles
                                indice += 1
                                db.AddInParameter(cmd2, "@codigo_producto" & indice, DbType.String, If(b2.Codigo_producto, ""))
                                db.AddInParameter(cmd2, "@codigo_unimed" & indice, DbType.String, If(b2.Codigo_unimed, ""))
                                db.AddInParameter(cmd2, "@let_time" & indice, DbType.String, If(b2.Let_time, ""))
                                db.AddInParameter(cmd2, "@producto" & indice, DbType.String, If(b2.Producto, ""))
                            Next
                            'ingreso de detalle de AC
                            If db.ExecuteNonQuery(cmd2, tns) = Resultado Then
                                tns.Commit()
                                Resultado = idAcuerdo
                            Else
                                Resultado = 0
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Rolls back everything, audit rows included, then rethrows a plain Exception
                ' carrying only the original message, so callers do not see the original exception
                ' type.
                tns.Rollback()
                Throw New Exception(ex.Message)
            End Try
        End Using
        Return Resultado
    End Function
    ''' <summary>
    ''' Lists agreement headers whose fecha_inicio lies between the two dates, inclusive, with
    ''' supplier name, currency abbreviation, state name and creator name joined in. The WHERE on
    ''' t.tipo_persona keeps only persons with a type row equal to 2, so headers without such a row
    ''' are dropped despite the left join. NOLOCK reads take no shared locks and may see uncommitted
    ''' rows.
    ''' </summary>
    Public Shared Function listaAcuerdosCabecera(ByVal Fecha_Inicio As DateTime, ByVal Fecha_Fin As DateTime) As DataTable
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = "select  " & _
        "(dbo.FormatNum(a.idacuerdo,'0000000')) AS documento," & _
        "fecha_registro," & _
        "idacuerdo," & _
        "m.abreviado as moneda," & _
        "p.persona," & _
        "fecha_inicio," & _
        "fecha_caducidad," & _
        "titulo," & _
        "a.observacion," & _
        "a.codigo_estado," & _
        "l.estado," & _
        "a.idauditoria ," & _
        "usuario_creador = (select nombre from sys_usuarios with (nolock) where codigo_usuario=h.usuario) " & _
        "from acuerdo_proveedor_cabecera a with (nolock) " & _
        " left join m_personas p with (nolock) on p.idpersona = a.idpersona" & _
        " left join m_personas_tipo t with (nolock) on p.idpersona=t.idpersona" & _
        " left join m_moneda m with (nolock) on m.codigo_moneda=a.codigo_moneda" & _
        " left join m_estados l with (nolock) on l.codigo_estado=a.codigo_estado" & _
 " left join auditoria_movimientos h with (nolock) on a.idauditoria=h.idauditoria and idestado=1" & _
        " where t.tipo_persona = 2 " & _
        "AND a.fecha_inicio between '" & Left(Definiciones.MiFecha(Fecha_Inicio), 8) & "' and '" & Left(Definiciones.MiFecha(Fecha_Fin), 8) & "' "

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            ' Only the first table of the returned DataSet is handed back.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads one header by id into a new AcuerdosProveedor_BE. When no row matches, the object
    ''' comes back with its default values and no error is raised, so callers must check idacuerdo
    ''' themselves.
    ''' </summary>
    Public Shared Function traerAcuerdoCabecera(ByVal idAcuerdo As Integer) As AcuerdosProveedor_BE
        Dim BE As New AcuerdosProveedor_BE
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = "select " & _
        "idacuerdo," & _
        "idempresa," & _
        "codigo_moneda," & _
        "idpersona," & _
        "fecha_inicio," & _
        "fecha_caducidad," & _
        "titulo," & _
        "observacion," & _
        "idauditoria " & _
        "from acuerdo_proveedor_cabecera where " & _
        "idacuerdo = " & idAcuerdo
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read
                        ' Null id columns become 0 and null dates become Nothing. IIf evaluates
                        ' both branches before choosing, which does no harm here because reading a
                        ' column twice has no side effect.
                        BE.idacuerdo = IIf(IsDBNull(dr.Item("idacuerdo")) = True, 0, dr.Item("idacuerdo"))
                        BE.IdEmpresa = IIf(IsDBNull(dr.Item("idempresa")) = True, 0, dr.Item("idempresa"))
                        BE.IdProveedor = IIf(IsDBNull(dr.Item("idpersona")) = True, 0, dr.Item("idpersona"))
                        BE.Fecha_inicio = IIf(IsDBNull(dr.Item("fecha_inicio")) = True, Nothing, dr.Item("fecha_inicio"))
                        BE.Fecha_caducidad = IIf(IsDBNull(dr.Item("fecha_caducidad")) = True, Nothing, dr.Item("fecha_caducidad"))
                        BE.Codigo_moneda = IIf(IsDBNull(dr.Item("codigo_moneda")) = True, 0, dr.Item("codigo_moneda"))
                        BE.Observacion = IIf(IsDBNull(dr.Item("observacion")) = True, 0, dr.Item("observacion"))
                        BE.Titulo = IIf(IsDBNull(dr.Item("titulo")) = True, 0, dr.Item("titulo"))
                        BE.IdAuditoria = IIf(IsDBNull(dr.Item("idauditoria")) = True, 0, dr.Item("idauditoria"))
                    End While
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the item rows of one agreement; the unit abbreviation comes from the product's own
    ''' unit rather than from the codigo_unimed stored on the item, and a missing porc_descuento is
    ''' returned as 0.
    ''' </summary>
    Public Shared Function traerAcuerdoDetalle(ByVal idAcuerdo As Integer) As DataTable
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = "select idacuerdo,a.codigo_producto,a.producto,u.abreviado as unidad_medida,a.codigo_unimed,importe,isnull(porc_descuento,0) as porc_descuento,let_time from acuerdo_proveedor_detalle a " & _
        "left join productos p on a.codigo_producto = p.codigo_producto " & _
        "left join m_unidadmedida u on p.codigo_unimed = u.codigo_unimed" & _
        " where idacuerdo = " & idAcuerdo
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Updates a header and replaces all its items in one transaction, returning True only after
    ''' commit. False means the audit step, the header update or the item count check did not pass,
    ''' and nothing was committed.
    ''' </summary>
    Public Shared Function actualizar(ByVal BE As AcuerdosProveedor_BE) As Boolean
        Dim Resultado As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String
        Dim Contador2 As Integer = 0
        Dim cmd2 As DbCommand
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tns As DbTransaction = cn.BeginTransaction()
                Try
                    ' As in nuevo, an audit id already on BE is reused; otherwise a new one is
                    ' made and written back to BE.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA - ACTUALIZA", tns)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Observacion, tns) = True Then
                            'ACTUALIZAR CABECERA
                            sql = "update acuerdo_proveedor_cabecera set " & _
                            "idpersona=" & BE.IdProveedor & ", " & _
                            "fecha_inicio='" & Left(Definiciones.MiFecha(BE.Fecha_inicio), 8) & "', " & _
                            "fecha_caducidad='" & Left(Definiciones.MiFecha(BE.Fecha_caducidad), 8) & "', " & _
                            "codigo_moneda=@codigo_moneda, " & _
                            "observacion=@observacion, " & _
                            "titulo=@titulo, " & _
                            "idauditoria=" & BE.IdAuditoria & " " & _
                            "where idacuerdo=" & BE.idacuerdo
                            cmd = db.GetSqlStringCommand(sql)
                            db.AddInParameter(cmd, "@codigo_moneda", DbType.String, If(BE.Codigo_moneda, ""))
                            db.AddInParameter(cmd, "@observacion", DbType.String, If(BE.Observacion, ""))
                            db.AddInParameter(cmd, "@titulo", DbType.String, If(BE.Titulo, ""))
                            cmd.CommandTimeout = 100000000
                            ' The update must touch exactly one row, so an idacuerdo with no
                            ' header ends with False.
                            If db.ExecuteNonQuery(cmd, tns) = 1 Then
                                'ACTUALIZAR DETALLE
                                sql = ""
                                cmd.Dispose()
                                ' Every existing item is deleted and the full list is inserted
                                ' again; the delete count is not checked, so a header with no
                                ' items yet goes through the same path.
                                sql = "delete from acuerdo_proveedor_detalle where idacuerdo = " & BE.idacuerdo
                                cmd = db.GetSqlStringCommand(sql)
                                cmd.CommandTimeout = 100000000
                                db.ExecuteNonQuery(cmd, tns)

                                sql = ""
                                For Each _itemDet As AcuerdosProveedor_BE.DetalleBE In BE.Detalles
                                    Contador2 += 1
                                    ' Same numbered-parameter batch as in nuevo, using
                                    ' BE.idacuerdo instead of a generated id.
                                    sql &= "insert into acuerdo_proveedor_detalle (" & _
                                    "idacuerdo," & _
                                    "codigo_producto," & _
                                    "codigo_unimed," & _
                                    "importe," & _
                                    "porc_descuento," & _
                                    "let_time," & _
                                    "producto" & _
                                    ") " & _
                                    "values(" & _
                                    BE.idacuerdo & "," & _
                                    "@codigo_producto" & Contador2 & "," & _
                                    "@codigo_unimed" & Contador2 & "," & _
                                    Convert.ToString(_itemDet.Importe, System.Globalization.CultureInfo.InvariantCulture) & "," & _
                                    Convert.ToString(_itemDet.Porc_descuento, System.Globalization.CultureInfo.InvariantCulture) & "," & _
                                    "@let_time" & Contador2 & "," & _
                                    "@producto" & Contador2 & "); "
                                Next
                                cmd2 = db.GetSqlStringCommand(sql)
                                cmd2.CommandTimeout = 100000000
                                Dim indice As Integer = 0
                                For Each _itemDet As AcuerdosProveedor_BE.DetalleBE In BE.Detalles
                                    indice += 1
                                    db.AddInParameter(cmd2, "@codigo_producto" & indice, DbType.String, If(_itemDet.Codigo_producto, ""))
                                    db.AddInParameter(cmd2, "@codigo_unimed" & indice, DbType.String, If(_itemDet.Codigo_unimed, ""))
                                    db.AddInParameter(cmd2, "@let_time" & indice, DbType.String, If(_itemDet.Let_time, ""))
                                    db.AddInParameter(cmd2, "@producto" & indice, DbType.String, If(_itemDet.Producto, ""))
                                Next
                                ' The commit requires the inserted count to equal Contador2; e.g.
                                ' four items need a result of 4.
                                If db.ExecuteNonQuery(cmd2, tns) = Contador2 Then
                                    tns.Commit()
                                    Resultado = True
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Resultado
    End Function
    ''' <summary>
    ''' Marks an agreement with codigo_estado '05' and logs movement 5 with a fixed text; the item
    ''' rows stay in place. Returns True only when exactly one header row was updated and committed.
    ''' </summary>
    Public Shared Function anular(ByVal idAcuerdo As Integer, ByVal idAuditoria As Integer) As Boolean
        Dim Resultado As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String
        Dim dt_detalle As New DataTable
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tns As DbTransaction = cn.BeginTransaction()
                Try
                    If idAuditoria = 0 Then idAuditoria = Auditoria_DAO.Nuevo("acuerdo_proveedor_cabecera", tns)
                    If idAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 5, "ANULACION DE UN ACUERDO", tns) = True Then
                            dt_detalle = traerAcuerdoDetalle(idAcuerdo)
                            ' The same update also stores the audit id used for this movement on
                            ' the header.
                            sql = "update acuerdo_proveedor_cabecera set codigo_estado = '05', idauditoria=" & idAuditoria & " where idacuerdo=" & idAcuerdo
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(cmd, tns) = 1 Then
                                tns.Commit()
                                Resultado = True
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Resultado
    End Function
    ''' <summary>
    ''' Finds item rows for one product whose header has codigo_estado '01'. The condition on b in
    ''' the WHERE drops items without a matching header, so that left join behaves as an inner join.
    ''' </summary>
    Public Shared Function verificaProductoConAcuerdo(ByVal codigo_producto As String) As DataTable
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = "select b.idacuerdo,a.codigo_producto,a.producto,u.abreviado as unidad_medida,a.codigo_unimed,importe,isnull(porc_descuento,0) as porc_descuento,let_time from acuerdo_proveedor_detalle a " & _
        "left join productos p on a.codigo_producto = p.codigo_producto " & _
        "left join acuerdo_proveedor_cabecera b on a.idacuerdo=b.idacuerdo " & _
        "left join m_unidadmedida u on p.codigo_unimed = u.codigo_unimed where b.codigo_estado='01' and a.codigo_producto = @codigo_producto"

        cmd = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_producto", DbType.String, If(codigo_producto, ""))

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Sets codigo_estado to '29' and stores the approving user code; it runs without a transaction
    ''' or audit movement and returns True only when exactly one row changed.
    ''' </summary>
    Public Shared Function envioAprobacion(ByVal idAcuerdo As Integer, ByVal codigo_usuario As String) As Boolean
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = "update acuerdo_proveedor_cabecera set codigo_estado = '29', usuario_aprobacion=@usuario_aprobacion where idacuerdo=" & idAcuerdo
        Dim Resultado As Boolean
        cmd = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@usuario_aprobacion", DbType.String, If(codigo_usuario, ""))
        Try
            cmd.CommandTimeout = 100000000
            If db.ExecuteNonQuery(cmd) = 1 Then
                Resultado = True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Resultado
    End Function
    ''' <summary>
    ''' Lists headers in state '29', the state envioAprobacion writes, for the company set in
    ''' appSettings "idempresa". The value "Q" leaves out the approver filter, so every pending
    ''' header of that company is returned; any other code, Nothing included, keeps only rows whose
    ''' usuario_aprobacion equals it, with Nothing bound as an empty string.
    ''' </summary>
    Public Shared Function aprobacionesPedientesPorUsuario(ByVal codigo_usuario As String) As DataTable
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = "select " & _
            "documento = idacuerdo ," & _
            "fecha_registro ," & _
            "idacuerdo ," & _
            "fecha_inicio ," & _
            "fecha_caducidad ," & _
            "titulo ," & _
            "b.persona ," & _
            "c.moneda ," & _
            "a.idacuerdo ," & _
            "a.codigo_estado ," & _
            "d.estado ," & _
           "usuario=(select u.nombre from sys_usuarios u with (nolock) LEFT JOIN auditoria_movimientos am with (nolock) on u.codigo_usuario=am.usuario where am.idestado=1 and am.idauditoria = a.idauditoria ) " & _
            "from acuerdo_proveedor_cabecera a with (nolock) " & _
            "left join m_personas b with (nolock) on a.idpersona = b.idpersona " & _
            "left join m_moneda c with (nolock) on a.codigo_moneda=c.codigo_moneda " & _
            "left join m_estados d with (nolock) on a.codigo_estado = d.codigo_estado " & _
            "WHERE a.codigo_estado = '29' and a.idempresa=" & ConfigurationManager.AppSettings("idempresa") & " "
        ' The clause and its parameter are added under the same test, so the parameter exists
        ' exactly when the SQL names it.
        If codigo_usuario <> "Q" Then sql = sql & " and usuario_aprobacion = @usuario_aprobacion"

        cmd = db.GetSqlStringCommand(sql)
        If codigo_usuario <> "Q" Then db.AddInParameter(cmd, "@usuario_aprobacion", DbType.String, If(codigo_usuario, ""))
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sets codigo_estado to '25' after logging movement 2 with a fixed text, committing only when
    ''' exactly one row changed. The command is built before the connection opens and joins the
    ''' transaction when executed; on any failure before the commit nothing is committed.
    ''' </summary>
    Public Shared Function aprobarOC(ByVal idAcuerdo As Integer, ByVal idAuditoria As Integer) As Boolean
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = "update acuerdo_proveedor_cabecera set codigo_estado = '25' where idacuerdo=" & idAcuerdo
        Dim Resultado = False
        cmd = db.GetSqlStringCommand(sql)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tns As DbTransaction = cn.BeginTransaction()
                If idAuditoria = 0 Then idAuditoria = Auditoria_DAO.Nuevo("acuerdo_proveedor_cabecera - APROBACION DE AC", tns)
                If idAuditoria > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 2, "APROBACION DE AC", tns) = True Then
                        cmd.CommandTimeout = 100000000
                        If db.ExecuteNonQuery(cmd, tns) = 1 Then
                            Resultado = True
                            tns.Commit()
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Resultado
    End Function
    ''' <summary>
    ''' Follows the same flow as aprobarOC, but writes codigo_estado '26' and its own audit text,
    ''' still as movement 2.
    ''' </summary>
    Public Shared Function desaprobarOC(ByVal idAcuerdo As Integer, ByVal idAuditoria As Integer) As Boolean
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = "update acuerdo_proveedor_cabecera set codigo_estado = '26' where idacuerdo=" & idAcuerdo
        Dim Resultado = False
        cmd = db.GetSqlStringCommand(sql)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tns As DbTransaction = cn.BeginTransaction()
                If idAuditoria = 0 Then idAuditoria = Auditoria_DAO.Nuevo("acuerdo_proveedor_cabecera - DESAPROBACION DE AC", tns)
                If idAuditoria > 0 Then
                    If Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 2, "DESAPROBACION DE AC", tns) = True Then
                        cmd.CommandTimeout = 100000000
                        If db.ExecuteNonQuery(cmd, tns) = 1 Then
                            Resultado = True
                            tns.Commit()
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Resultado
    End Function
End Class
