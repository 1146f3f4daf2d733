Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


''' <summary>
''' Every method builds its own SqlDatabase from General.Conexion. The write methods run inside a
''' transaction and count the call a success only when exactly one row is affected; Anula accepts
''' one or more rows. Any error is rethrown as a plain Exception that keeps only the original
''' message, so the original exception type and stack trace do not reach the caller.
''' </summary>
Public Class ValesConsumo_DAO

    ''' <summary>
    ''' Inserts one voucher whose key is the current maximum idvale plus one, and copies that key
    ''' into BE.numero_vale as text. When trans is given, the statements run on it and this method
    ''' neither commits nor rolls back, which leaves that to the caller. Without trans, the method
    ''' opens, commits or rolls back its own transaction. The return value is numero_vale converted
    ''' to Integer, so on an empty table the first voucher returns 1.
    ''' </summary>
    Public Shared Function nuevo(ByVal BE As BusinessEntities.ValesConsumo_BE, Optional ByVal trans As DbTransaction = Nothing) As Integer
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        ' Despite its name, id holds the SQL text of each statement in turn, not a key.
        Dim id As String = ""
        Dim mitrans As DbTransaction
        Dim Return_Global As Boolean
        Dim nuevo_id As Integer
        Try
            Using conn As DbConnection = db.CreateConnection
                conn.Open()

                ' Both statements below execute on mitrans. With a caller's transaction, the new
                ' row and its key lock therefore become part of that caller's unit of work.
                If Not IsNothing(trans) Then
                    mitrans = trans
                Else
                    mitrans = conn.BeginTransaction
                End If

                Try

                    ' The insert below has no idauditoria column, so the new row carries no audit
                    ' link, and the entity is reset to match.
                    BE.idauditoria = 0

                    ' UPDLOCK with HOLDLOCK keeps the read range locked until the transaction
                    ' ends, so two concurrent inserts cannot both read the same maximum.
                    ' isnull(...,0) makes an empty table yield 1. For example, if the current
                    ' maximum is 41, the new key is 42.
                    id = "SELECT isnull(max(idvale),0)+1 FROM vales_consumo WITH (UPDLOCK, HOLDLOCK) "
                    cmd = db.GetSqlStringCommand(id)
                    cmd.CommandTimeout = 100000000
                    nuevo_id = CInt(db.ExecuteScalar(cmd, mitrans))
                    cmd.Dispose()
                    ' numero_vale is the same value as idvale in text form (42 becomes "42"), and
                    ' it is what the method returns.
                    BE.numero_vale = CStr(nuevo_id)

                    ' idvale, idpersona, idtransaccion, both dates, idpromocion_cruzada and
                    ' porc_vale are written directly into the text; the other values are bound as
                    ' parameters. A zero idpersona, idtransaccion or idpromocion_cruzada is stored
                    ' as NULL. Each date is the first eight characters of Definiciones.MiFecha's
                    ' output. flag_aplicado always starts as 'N'. When flag_automatico equals
                    ' Nothing, the literal 'N' is written instead of the parameter.
                    id = "insert into vales_consumo (idvale,numero_vale,idpersona,acreedor,importe,idmotivo,codigo_moneda,codigo_estado,fecha_emision,fecha_caducidad,flag_aplicado,idtransaccion,flag_automatico,idpromocion_cruzada,porc_vale) values( '" & nuevo_id & "'" & _
                    ",@numero_vale" & _
                    "," & IIf(BE.idpersona = 0, "NULL", "'" & BE.idpersona & "'") & _
                    ",@acreedor" & _
                    ",@importe" & _
                    ",@idmotivo" & _
                    ",@codigo_moneda" & _
                    ",@codigo_estado" & _
                    ",'" & Left(Definiciones.MiFecha(BE.fecha_emision), 8) & "'" & _
                    ",'" & Left(Definiciones.MiFecha(BE.fecha_caducidad), 8) & "'" & _
                    ",'N'" & _
                    "," & IIf(BE.idtransaccion = 0, "NULL", "'" & BE.idtransaccion & "'") & _
                    "," & IIf(BE.flag_automatico = Nothing, "'N'", "@flag_automatico") & _
                    "," & IIf(BE.idpromocion_cruzada = 0, "NULL", BE.idpromocion_cruzada) & _
                    "," & BE.porc_vale & _
                    ");"
                    cmd = db.GetSqlStringCommand(id)
                    cmd.CommandTimeout = 100000000
                    ' Every parameter is VarChar and is built as "" & value, so a Nothing value is
                    ' sent as an empty string rather than DBNull. Numeric values such as importe
                    ' go as text and SQL Server converts them to the column type.
                    cmd.Parameters.Add(New SqlParameter("@numero_vale", SqlDbType.VarChar))
                    cmd.Parameters("@numero_vale").Value = "" & BE.numero_vale
                    cmd.Parameters.Add(New SqlParameter("@acreedor", SqlDbType.VarChar))
                    cmd.Parameters("@acreedor").Value = "" & BE.acreedor
                    cmd.Parameters.Add(New SqlParameter("@importe", SqlDbType.VarChar))
                    cmd.Parameters("@importe").Value = "" & BE.importe
                    cmd.Parameters.Add(New SqlParameter("@idmotivo", SqlDbType.VarChar))
                    cmd.Parameters("@idmotivo").Value = "" & BE.idmotivo
                    cmd.Parameters.Add(New SqlParameter("@codigo_moneda", SqlDbType.VarChar))
                    cmd.Parameters("@codigo_moneda").Value = "" & BE.codigo_moneda
                    cmd.Parameters.Add(New SqlParameter("@codigo_estado", SqlDbType.VarChar))
                    cmd.Parameters("@codigo_estado").Value = "" & BE.codigo_estado
                    ' This parameter is added unconditionally; when the text holds 'N' instead,
                    ' the parameter is simply not referenced by the statement.
                    cmd.Parameters.Add(New SqlParameter("@flag_automatico", SqlDbType.VarChar))
                    cmd.Parameters("@flag_automatico").Value = "" & BE.flag_automatico
                    ' Exactly one inserted row counts as success. With a caller's transaction
                    ' nothing is committed here. With the method's own transaction, the commit
                    ' makes the row visible and releases the key lock taken by the SELECT above.
                    If db.ExecuteNonQuery(cmd, mitrans) = 1 Then
                        If Not IsNothing(trans) Then
                        Else
                            mitrans.Commit()
                        End If
                        Return_Global = True
                    Else
                        Return_Global = False
                        ' For any other count only the method's own transaction is rolled back; no
                        ' exception is raised and the method still reaches the return of the
                        ' generated number.
                        If IsNothing(trans) Then mitrans.Rollback()
                    End If
                Catch ex As Exception
                    Return_Global = False
                    ' A caller-supplied transaction is never rolled back here; the exception is
                    ' passed up so the caller can decide.
                    If IsNothing(trans) Then mitrans.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
        Return BE.numero_vale
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the voucher identified by BE.idvale, after recording an
    ''' audit movement of type 2 in the same transaction. When BE.idauditoria is 0,
    ''' Auditoria_DAO.Nuevo creates an audit header for "vales_consumo" and its id is stored back on
    ''' BE, so the caller sees the new id. Returns True only when exactly one row changed.
    ''' </summary>
    Public Function actualizar(ByVal BE As BusinessEntities.ValesConsumo_BE) As Boolean
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim id As String = ""
        Dim mitrans As DbTransaction
        Dim resultado As Boolean

        Try
            Using conn As DbConnection = db.CreateConnection
                conn.Open()
                mitrans = conn.BeginTransaction

                Try

                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("vales_consumo", mitrans)
                    End If

                    ' If no audit id is obtained (0 or less), or Nuevo_Movimientos returns False,
                    ' no update runs and resultado stays False. The uncommitted audit work is then
                    ' discarded when the connection is disposed at the end of the Using block.
                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, "", mitrans) Then
                            ' Unlike nuevo, this statement also writes idauditoria. It leaves
                            ' flag_automatico, idtransaccion, idpromocion_cruzada, porc_vale and
                            ' the application columns untouched. A zero idpersona is stored as
                            ' NULL.
                            id = "UPDATE vales_consumo SET " & _
                                "numero_vale=@numero_vale" & _
                                ",idpersona=" & IIf(BE.idpersona = 0, "NULL", "'" & BE.idpersona & "'") & _
                                ",acreedor=@acreedor" & _
                                ",importe=@importe" & _
                                ",idmotivo=@idmotivo" & _
                                ",codigo_moneda=@codigo_moneda " & _
                                ",codigo_estado=@codigo_estado " & _
                                ",fecha_emision='" & Left(Definiciones.MiFecha(BE.fecha_emision), 8) & "' " & _
                                ",fecha_caducidad='" & Left(Definiciones.MiFecha(BE.fecha_caducidad), 8) & "' " & _
                                ",idauditoria='" & BE.idauditoria & "' " & _
                                "WHERE idvale='" & BE.idvale & "'"
                            cmd = db.GetSqlStringCommand(id)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@numero_vale", SqlDbType.VarChar))
                            cmd.Parameters("@numero_vale").Value = "" & BE.numero_vale
                            cmd.Parameters.Add(New SqlParameter("@acreedor", SqlDbType.VarChar))
                            cmd.Parameters("@acreedor").Value = "" & BE.acreedor
                            cmd.Parameters.Add(New SqlParameter("@importe", SqlDbType.VarChar))
                            cmd.Parameters("@importe").Value = "" & BE.importe
                            cmd.Parameters.Add(New SqlParameter("@idmotivo", SqlDbType.VarChar))
                            cmd.Parameters("@idmotivo").Value = "" & BE.idmotivo
                            cmd.Parameters.Add(New SqlParameter("@codigo_moneda", SqlDbType.VarChar))
                            cmd.Parameters("@codigo_moneda").Value = "" & BE.codigo_moneda
                            cmd.Parameters.Add(New SqlParameter("@codigo_estado", SqlDbType.VarChar))
                            cmd.Parameters("@codigo_estado").Value = "" & BE.codigo_estado
                            ' The commit covers the audit header, the movement and the update
                            ' together. A rollback on a count other than one therefore also
                            ' removes the audit rows created above.
                            If db.ExecuteNonQuery(cmd, mitrans) = 1 Then
                                mitrans.Commit()
                                resultado = True
                            Else
                                mitrans.Rollback()
                                resultado = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    mitrans.Rollback()
                    resultado = False
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
        Return resultado

    End Function

    ''' <summary>
    ''' Records how a voucher was applied, locating it by numero_vale rather than idvale, and writes
    ''' no audit. A zero idtransaccion_aplicacion, importe_aplicado or idpersona, or a flag_aplicado
    ''' of "N", is stored as NULL. If the number matches no row or several rows, the work is rolled
    ''' back and the method returns False.
    ''' </summary>
    Public Shared Function actualizarXnroVale(ByVal BE As BusinessEntities.ValesConsumo_BE) As Boolean
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim id As String = ""
        Dim mitrans As DbTransaction
        Dim resultado As Boolean

        Try
            Using conn As DbConnection = db.CreateConnection
                conn.Open()
                mitrans = conn.BeginTransaction

                Try
                    id = "UPDATE vales_consumo SET " & _
                    " idtransaccion_aplicacion=" & IIf(BE.idtransaccion_aplicacion = 0, "NULL", "'" & BE.idtransaccion_aplicacion & "'") & _
                    ", importe_aplicado=" & IIf(CDbl(BE.importe_aplicado) = 0, "NULL", "@importe_aplicado") & _
                    ", flag_aplicado=" & IIf(BE.flag_aplicado = "N", "NULL", "@flag_aplicado") & _
                    ", idpersona=" & IIf(BE.idpersona = 0, "NULL", "'" & BE.idpersona & "'") & _
                    "  WHERE numero_vale=@numero_vale"

                    cmd = db.GetSqlStringCommand(id)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@numero_vale", SqlDbType.VarChar))
                    cmd.Parameters("@numero_vale").Value = "" & BE.numero_vale
                    ' Both parameters are added whether or not the text references them; when NULL
                    ' was written instead, they are simply left unused.
                    cmd.Parameters.Add(New SqlParameter("@importe_aplicado", SqlDbType.VarChar))
                    cmd.Parameters("@importe_aplicado").Value = "" & BE.importe_aplicado
                    cmd.Parameters.Add(New SqlParameter("@flag_aplicado", SqlDbType.VarChar))
                    cmd.Parameters("@flag_aplicado").Value = "" & BE.flag_aplicado
                    If db.ExecuteNonQuery(cmd, mitrans) = 1 Then
                        mitrans.Commit()
                        resultado = True
                    Else
                        mitrans.Rollback()
                        resultado = False
                    End If

                Catch ex As Exception
                    mitrans.Rollback()
                    resultado = False
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
        Return resultado

    End Function

    ''' <summary>
    ''' Physically deletes a voucher by idvale, with the key bound as an Int parameter. Unlike
    ''' Anula, no audit movement is recorded. If no row, or more than one row, is removed, the work
    ''' is rolled back and False is returned.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer) As Boolean
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String
        Try
            Using conn As DbConnection = db.CreateConnection
                Dim mitrans As DbTransaction
                conn.Open()
                mitrans = conn.BeginTransaction
                Try
                    sql = "DELETE FROM vales_consumo WHERE idvale=@1"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = id

                    If db.ExecuteNonQuery(cmd, mitrans) = 1 Then
                        mitrans.Commit()
                        Return True
                    Else
                        mitrans.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    mitrans.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Cancels rather than deletes. It records an audit movement of type 5, then sets codigo_estado
    ''' to '02' and stamps the audit id on the row. Because traerPorNumero, buscarCupon and
    ''' traerTodos only return state '01', a cancelled voucher disappears from them. IdAuditoria is
    ''' passed ByVal, so an audit id created here is not passed back to the caller.
    ''' </summary>
    Public Function Anula(ByVal Id As Integer, ByVal IdAuditoria As Integer) As Boolean

        Dim db As Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim query As String
        Dim dtb As DataTable = New DataTable

        Try
            Using Mconn As DbConnection = db.CreateConnection()
                Dim Mtran As DbTransaction
                Mconn.Open()
                Mtran = Mconn.BeginTransaction()

                Try

                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("vales_consumo", Mtran)
                    End If

                    ' When no audit id is obtained, the movement fails, or no row matches, the
                    ' method returns False without committing. The pending transaction is then
                    ' discarded when the connection is disposed.
                    If IdAuditoria > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "", Mtran) Then

                            query = "UPDATE vales_consumo SET idauditoria='" & IdAuditoria & "',codigo_estado='02' WHERE idvale='" & Id & "'"
                            cmd = db.GetSqlStringCommand(query)
                            cmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(cmd, Mtran) >= 1 Then
                                Mtran.Commit()
                                Return True
                            End If
                        End If
                    End If

                    Return False

                Catch ex As Exception
                    Mtran.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Loads one voucher by idvale without a transaction and hands the whole result table to
    ''' Util.llenaEntidad to fill a new entity. Only the selected columns can be filled, so
    ''' application data, idtransaccion and porc_vale are not populated here.
    ''' </summary>
    Public Function traerPorID(ByVal id As Integer) As BusinessEntities.ValesConsumo_BE
        Dim BE As New ValesConsumo_BE
        Dim cmd As DbCommand
        Dim sql As String
        Dim dtb As New DataTable
        sql = "select idvale,numero_vale,idpersona,acreedor,importe,idmotivo,codigo_moneda,idauditoria,codigo_estado,fecha_emision,fecha_caducidad,flag_automatico from vales_consumo  where idvale=@1"
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id

            dtb = db.ExecuteDataSet(cmd).Tables(0)
            BE = Util.llenaEntidad(BE, dtb)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
        Return BE
    End Function

    ''' <summary>
    ''' Returns every voucher issued by one transaction, adding RESTRICCIONES from
    ''' PROMOCION_VALE_AUTOMATICO. A promotion row matches when its emission date equals the
    ''' voucher's and it is linked to a brand of the branch where the issuing document was recorded.
    ''' As a scalar subquery, it yields NULL when nothing matches and raises a SQL error when more
    ''' than one row does. idTransaccion is an Integer, so it is concatenated as digits only; for
    ''' example, 1234 gives "A.idtransaccion = 1234".
    ''' </summary>
    Public Function traerPorIDTransaccion(ByVal idTransaccion As Integer) As DataTable
        Dim sql As String = "SELECT A.idvale,A.numero_vale, A.idpersona, A.acreedor, A.importe, A.idmotivo, A.fecha_emision, A.fecha_caducidad, " & _
            "RESTRICCIONES = ( " & _
            "SELECT X1.RESTRICCIONES " & _
            "FROM PROMOCION_VALE_AUTOMATICO X1 WITH (NOLOCK) " & _
            "WHERE X1.FECHA_EMISION_VALE = A.FECHA_EMISION " & _
            "AND X1.IDVALEAUTO IN ( " & _
            "SELECT X2.IDVALEAUTO " & _
            "FROM PROMOCION_VALE_AUTOMATICO_MARCA X2 WITH (NOLOCK) " & _
            "WHERE X2.CODIGO_MARCA IN ( " & _
            "SELECT X3.CODIGO_MARCA " & _
            "FROM M_SUCURSALES X3 WITH (NOLOCK) " & _
            "WHERE X3.IDSUCURSAL IN ( " & _
            "SELECT X4.IDSUCURSAL " & _
            "FROM CABECERA_DOCUMENTO X4 WITH (NOLOCK) " & _
            "WHERE X4.IDTRANSACCION = A.IDTRANSACCION " & _
            ") " & _
            ") " & _
            ") " & _
            ") " & _
            "FROM vales_consumo A where A.idtransaccion = " & idTransaccion

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Finds a voucher by number that is in state '01' and valid today. CONVERT style 112 turns
    ''' today into yyyymmdd text, which is compared with fecha_emision and fecha_caducidad, and both
    ''' bounds are inclusive. The result also reports where the voucher was applied: the store name
    ''' and a document label such as 'BV' for code '002', followed by the series and number passed
    ''' through dbo.FormatNum. Unapplied vouchers get empty strings and idtransaccion_aplicacion 0.
    ''' </summary>
    Public Function buscarCupon(ByVal id As String, Optional ByVal filtro As String = "") As BusinessEntities.ValesConsumo_BE
        Dim BE As New ValesConsumo_BE
        Dim cmd As DbCommand
        Dim sql As String
        Dim dtb As New DataTable

        ' A document code outside the six listed makes the CASE return NULL, and concatenating
        ' NULL with text yields NULL, so documento_aplicacion comes back NULL for that row.
        sql = "select idvale,numero_vale,idpersona,acreedor,importe,flag_automatico ,porc_vale, idmotivo,codigo_moneda,idauditoria, " & _
        "isnull(idtransaccion_aplicacion,0) as idtransaccion_aplicacion, " & _
        "tienda_aplicacion = ( " & _
        "case when idtransaccion_aplicacion is null then '' " & _
        "else " & _
        "( " & _
        "select a.nombre_tienda " & _
        "from m_sucursales a with (nolock) " & _
        "where a.idsucursal in ( select b.idsucursal from cabecera_documento b with (nolock) where b.idtransaccion = idtransaccion_aplicacion ) " & _
        ") " & _
        "end " & _
        "), " & _
        "documento_aplicacion = ( " & _
        "case when idtransaccion_aplicacion is null then '' " & _
        "else ( " & _
        "select (case c.codigo_documento " & _
        "when '001' then 'FT' " & _
        "when '002' then 'BV' " & _
        "when '024' then 'TF' " & _
        "when '025' then 'TB' " & _
        "when '067' then 'FE' " & _
        "when '068' then 'BE' " & _
        "end) + ' ' + dbo.FormatNum(c.numero_serie, '000') + '-' + dbo.FormatNum(c.numero_documento, '0000000') " & _
        "from cabecera_documento c with (nolock) where c.idtransaccion = idtransaccion_aplicacion ) " & _
        "end) " & _
        "from vales_consumo with (nolock) " & _
        "where codigo_estado='01' and numero_vale=@1 " & _
        "and fecha_caducidad>=CONVERT(char(10), getdate(), 112) and  CONVERT(char(10), getdate(), 112)>=fecha_emision "

        ' filtro is appended after AND exactly as given, so it must be a complete SQL predicate
        ' over vales_consumo's columns.
        If filtro <> "" Then sql = sql & " and " & filtro
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = id


            dtb = db.ExecuteDataSet(cmd).Tables(0)
            BE = Util.llenaEntidad(BE, dtb)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
        Return BE
    End Function

    ''' <summary>
    ''' Applies the same state and date-validity rules as buscarCupon but returns fewer columns and
    ''' no application details. When idPersona is greater than 0, only vouchers owned by that person
    ''' match; 0 skips the owner check.
    ''' </summary>
    Public Function traerPorNumero(ByVal id As String, Optional ByVal idPersona As Integer = 0, Optional ByVal filtro As String = "") As BusinessEntities.ValesConsumo_BE
        Dim BE As New ValesConsumo_BE
        Dim cmd As DbCommand
        Dim sql As String
        Dim dtb As New DataTable
        sql = "select idvale,numero_vale,idpersona,acreedor,importe,flag_automatico ,idmotivo,codigo_moneda,idauditoria from vales_consumo  where codigo_estado='01' and numero_vale=@1 and fecha_caducidad>=CONVERT(char(10), getdate(), 112) and  CONVERT(char(10), getdate(), 112)>=fecha_emision "
        ' The ownership condition is added before filtro, so a caller's filtro is combined with it
        ' by AND and cannot widen the owner restriction.
        If idPersona > 0 Then sql = sql & " and idpersona = '" & idPersona & "'"
        If filtro <> "" Then sql = sql & " and " & filtro
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = id


            dtb = db.ExecuteDataSet(cmd).Tables(0)
            BE = Util.llenaEntidad(BE, dtb)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
        Return BE
    End Function

    ''' <summary>
    ''' Lists active vouchers that are valid today and whose issuing document belongs to the company
    ''' set in appSettings "idempresa". Each row includes the owner's name through a left join (NULL
    ''' when there is no matching person), flags defaulting to 'N', a document reference built from
    ''' documentos.abreviado, and the branch. A voucher with no issuing transaction makes the
    ''' company subquery NULL, so the comparison is not true and that voucher is excluded.
    ''' </summary>
    Public Function traerTodos(ByVal desde As Date, ByVal hasta As Date, ByVal filtro As String) As DataTable
        Dim sql As String = "SELECT idvale,numero_vale,a.idpersona,b.persona,acreedor,importe,idmotivo,a.codigo_estado,flag_aplicado=isnull(flag_aplicado,'N') ," & _
        "fecha_caducidad,fecha_emision,flag_automatico=isnull(flag_automatico,'N') ," & _
        "documento_referencia=(select (select abreviado from documentos with (nolock) where codigo_documento = x.codigo_documento)" & _
        "+' '+dbo.formatnum(x.numero_serie,'000')+'-'+dbo.formatnum(x.numero_documento,'0000000') " & _
        "from cabecera_documento x with (nolock) where idtransaccion = a.idtransaccion) " & _
         ",sucursal=(select sucursal from m_sucursales with (nolock) where idsucursal=(select idsucursal from cabecera_documento with (nolock) where idtransaccion=a.idtransaccion)) ,porc_vale " & _
        "FROM vales_consumo a with (nolock) left join m_personas b with (nolock) " & _
        "on a.idpersona = b.idpersona where 1=1 and a.codigo_estado = '01'  and (select idempresa from cabecera_documento with (nolock) where idtransaccion = a.idtransaccion) = " & System.Configuration.ConfigurationManager.AppSettings("idempresa") & " " & _
        "and a.fecha_emision <= CONVERT(char(10), getdate(), 112) and a.fecha_caducidad >= CONVERT(char(10), getdate(), 112)"
        ' In Visual Basic a String compared with Nothing is also equal when it is empty, so both
        ' Nothing and "" skip the extra condition.
        If filtro <> Nothing Then sql = sql & " and " & filtro
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists vouchers in any state whose fecha_emision falls between desde and hasta inclusive,
    ''' using the first eight characters of MiFecha for each bound. Besides the issuing document and
    ''' branch, it reports where each voucher was applied; both application columns are NULL for
    ''' vouchers not yet applied. Unlike traerTodos, it has no company filter and no porc_vale
    ''' column.
    ''' </summary>
    Public Function traerTodosComercial(ByVal desde As Date, ByVal hasta As Date, ByVal filtro As String) As DataTable
        Dim sql As String = "SELECT idvale,numero_vale,a.idpersona,b.persona,acreedor,importe,idmotivo,a.codigo_estado,flag_aplicado=isnull(flag_aplicado,'N') ," & _
        "fecha_caducidad,fecha_emision,flag_automatico=isnull(flag_automatico,'N') ," & _
        "documento_referencia=(select (select abreviado from documentos with (nolock) where codigo_documento = x.codigo_documento)" & _
        "+' '+dbo.formatnum(x.numero_serie,'000')+'-'+dbo.formatnum(x.numero_documento,'0000000') " & _
        "from cabecera_documento x with (nolock) where idtransaccion = a.idtransaccion) " & _
         ",sucursal=(select sucursal from m_sucursales with (nolock) where idsucursal=(select idsucursal from cabecera_documento with (nolock) where idtransaccion=a.idtransaccion)) " & _
        ",documento_aplicacion=(select (select abreviado from documentos with (nolock) where codigo_documento = x.codigo_documento)" & _
        "+' '+dbo.formatnum(x.numero_serie,'000')+'-'+dbo.formatnum(x.numero_documento,'0000000') " & _
        "from cabecera_documento x with (nolock) where idtransaccion = a.idtransaccion_aplicacion) " & _
        ",sucursal_aplicacion=(select sucursal from m_sucursales with (nolock) where idsucursal=(select idsucursal from cabecera_documento with (nolock) where idtransaccion=a.idtransaccion_aplicacion)) " & _
        "FROM vales_consumo a with (nolock) left join m_personas b with (nolock) " & _
        "on a.idpersona = b.idpersona where fecha_emision between '" & Left(Definiciones.MiFecha(desde), 8) & "' and '" & Left(Definiciones.MiFecha(hasta), 8) & "'    "
        ' As in traerTodos, both Nothing and an empty filtro leave the query unchanged.
        If filtro <> Nothing Then sql = sql & " and " & filtro
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function



    ''' <summary>
    ''' nuevo for a sale received through the asynchronous queue: each voucher the sale issued
    ''' (BE.ValesConsumidos) is recorded for the new sale. Returns how many were recorded.
    ''' </summary>
    Public Shared Function nuevo2(ByVal BE As BusinessEntities.DocumentoVentaAsincrono_BE, ByVal idtransaccion As Integer, Optional ByVal trans As DbTransaction = Nothing) As Integer
        Dim Registrados As Integer = 0
        ' Each consumed voucher becomes a fresh entity; idvale and numero_vale are left for nuevo
        ' to generate. If nuevo throws, the loop stops. With a caller's transaction, the earlier
        ' inserts remain pending for the caller to commit or roll back. Without one, each earlier
        ' nuevo call has already committed its own row.
        For Each v As BusinessEntities.DocumentoVentaAsincrono_BE.ValesConsumidosBE In BE.ValesConsumidos
            Dim Vale As New BusinessEntities.ValesConsumo_BE
            Vale.idpersona = v.idpersona
            Vale.acreedor = v.acreedor
            Vale.importe = v.importe
            Vale.idmotivo = v.idmotivo
            Vale.codigo_moneda = v.codigo_moneda
            Vale.codigo_estado = v.codigo_estado
            Vale.fecha_emision = v.fecha_emision
            Vale.fecha_caducidad = v.fecha_caducidad
            Vale.idtransaccion = idtransaccion
            Vale.flag_automatico = v.flag_automatico
            Vale.idpromocion_cruzada = v.idpromocion_cruzada
            Vale.porc_vale = v.porc_vale
            ' The number returned by nuevo is not kept; only the count of completed calls is
            ' reported.
            nuevo(Vale, trans)
            ' The counter increases for every call that returns without throwing, so it reflects
            ' calls made rather than rows confirmed as inserted.
            Registrados += 1
        Next
        Return Registrados
    End Function

End Class
