' Reads and writes transport agencies and pending orders on SQL Server through Enterprise
' Library's SqlDatabase, building a new database object from the shared connection string in every
' method. An agency header row and its freight cost rows are saved together. Creation sends one
' batched INSERT statement. The update runs in a transaction that deletes the agency's cost rows
' and bulk-copies the supplied table in their place. Read methods return the first table of the
' resulting DataSet, and execution errors are rethrown as a plain Exception carrying only the
' message.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Configuration

Partial Public Class Pedidos_DAO

    ''' <summary>
    ''' Builds one SQL batch: a header INSERT followed by a single multi-row INSERT into the cost
    ''' table. Each row of TB gets its own numbered set of placeholders, so the statement length
    ''' grows with the row count.
    ''' </summary>
    Public Function nueva_agencia2(ByVal BE As Pedido_Agencia_BE, ByVal TB As DataTable) As Boolean

        Dim vSql As String = "INSERT INTO pedido_agencia_transporte (idagencia,identificado,agencia,numero_identidad,direccion,glosa) VALUES (@idagencia,@identificado,@agencia,@numero_identidad,@direccion,@glosa)"

        vSql = vSql & " insert into COSTO_FLETE_AGENCIA_TRANSPORTE ( idagencia,ubigeo,dias_total_entrega,tarifa_base_kg,tarifa_adicional_kg) "
        Dim n As Integer = 0
        For Each DR As DataRow In TB.Rows
            ' Index n makes each placeholder unique and opens the VALUES list only once. For
            ' example, two rows give " values (@r_idagencia0, …, @r_adicional0), (@r_idagencia1,
            ' …, @r_adicional1)".
            vSql = vSql & If(n = 0, " values (", ", (") & "@r_idagencia" & n & ", @r_ubigeo" & n & ", @r_dias" & n & ", @r_base" & n & ", @r_adicional" & n & ")  "
            n += 1
        Next
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(vSql)
        db.AddInParameter(cmd, "@idagencia", DbType.String, CStr(BE.idagencia))
        db.AddInParameter(cmd, "@identificado", DbType.String, If(BE.identificado, ""))
        db.AddInParameter(cmd, "@agencia", DbType.String, If(BE.agencia, ""))
        db.AddInParameter(cmd, "@numero_identidad", DbType.String, If(BE.numero_identidad, ""))
        db.AddInParameter(cmd, "@direccion", DbType.String, If(BE.direccion, ""))
        db.AddInParameter(cmd, "@glosa", DbType.String, If(BE.glosa, ""))
        ' The second pass must walk the rows in the same order as the first, so that suffix n
        ' binds each row's values to the placeholders generated for it.
        n = 0
        For Each DR As DataRow In TB.Rows
            ' The cast to SqlCommand allows AddWithValue, which infers each parameter's type from
            ' the row's value instead of declaring it.
            Dim sqlCmd As SqlCommand = CType(cmd, SqlCommand)
            sqlCmd.Parameters.AddWithValue("@r_idagencia" & n, DR.Item("IDAGENCIA"))
            sqlCmd.Parameters.AddWithValue("@r_ubigeo" & n, DR.Item("UBIGEO"))
            sqlCmd.Parameters.AddWithValue("@r_dias" & n, DR.Item("DIAS_TOTAL_ENTREGA"))
            sqlCmd.Parameters.AddWithValue("@r_base" & n, DR.Item("TARIFA_BASE_KG"))
            sqlCmd.Parameters.AddWithValue("@r_adicional" & n, DR.Item("TARIFA_ADICIONAL_KG"))
            n += 1
        Next
        Try
            cmd.CommandTimeout = 100000000
            ' ExecuteNonQuery sums the affected rows of both statements. The method returns True
            ' only for one header row plus n cost rows; with 3 cost rows it expects 4.
            Return (db.ExecuteNonQuery(cmd) = 1 + n)
        Catch ex As Exception
            ' Only the message text reaches the caller; the original exception type and stack
            ' trace are not kept.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Updates only the header columns, matched by idagencia. It returns True only when exactly one
    ''' row changes, so an unknown id returns False rather than throwing.
    ''' </summary>
    Public Function actualiza_agencia(ByVal BE As Pedido_Agencia_BE) As Boolean
        Dim vSql As String = "UPDATE pedido_agencia_transporte SET identificado=@identificado,numero_identidad=@numero_identidad,agencia=@agencia" & _
            ",direccion=@direccion,glosa=@glosa WHERE idagencia=@idagencia"
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim cmd As DbCommand
        Dim band As Boolean = False
        cmd = db.GetSqlStringCommand(vSql)
        db.AddInParameter(cmd, "@identificado", DbType.String, If(BE.identificado, ""))
        db.AddInParameter(cmd, "@numero_identidad", DbType.String, If(BE.numero_identidad, ""))
        db.AddInParameter(cmd, "@agencia", DbType.String, If(BE.agencia, ""))
        db.AddInParameter(cmd, "@direccion", DbType.String, If(BE.direccion, ""))
        db.AddInParameter(cmd, "@glosa", DbType.String, If(BE.glosa, ""))
        db.AddInParameter(cmd, "@idagencia", DbType.String, CStr(BE.idagencia))
        Try
            cmd.CommandTimeout = 100000000
            If db.ExecuteNonQuery(cmd) = 1 Then
                band = True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return band
    End Function
    ''' <summary>
    ''' Replaces an agency's header and all of its freight cost rows as one unit. Its own connection
    ''' and transaction make the update, the delete and the bulk copy commit or roll back together.
    ''' </summary>
    Public Function actualiza_agencia2(ByVal BE As Pedido_Agencia_BE, ByVal TB As DataTable) As Boolean
        Dim vSql As String = ""

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        Dim band As Boolean = False

        Using cn As DbConnection = db.CreateConnection
            cn.Open()
            Dim t As DbTransaction = cn.BeginTransaction

            Try

                vSql = "UPDATE pedido_agencia_transporte SET identificado=@identificado,numero_identidad=@numero_identidad,agencia=@agencia,direccion=@direccion,glosa=@glosa WHERE idagencia=@idagencia"

                ' Deleting every existing cost row for the agency first means TB becomes the
                ' complete new set, not a list of changes.
                vSql = vSql & " delete from COSTO_FLETE_AGENCIA_TRANSPORTE where IDAGENCIA=@idagencia"

                Dim cmd As DbCommand = db.GetSqlStringCommand(vSql)
                db.AddInParameter(cmd, "@identificado", DbType.String, If(BE.identificado, ""))
                db.AddInParameter(cmd, "@numero_identidad", DbType.String, If(BE.numero_identidad, ""))
                db.AddInParameter(cmd, "@agencia", DbType.String, If(BE.agencia, ""))
                db.AddInParameter(cmd, "@direccion", DbType.String, If(BE.direccion, ""))
                db.AddInParameter(cmd, "@glosa", DbType.String, If(BE.glosa, ""))
                db.AddInParameter(cmd, "@idagencia", DbType.String, CStr(BE.idagencia))
                cmd.CommandTimeout = 100000000
                ' Any non-negative count sets band, so the cost rows are rewritten even when no
                ' header row matched the id.
                If db.ExecuteNonQuery(cmd, t) >= 0 Then
                    band = True

                    ' These columns are removed from the caller's own table. Without column
                    ' mappings, SqlBulkCopy pairs columns by position, so the remaining columns
                    ' must match the order of COSTO_FLETE_AGENCIA_TRANSPORTE. If a column is
                    ' missing, Remove throws and the whole transaction rolls back.
                    TB.Columns.Remove("DEPARTAMENTO")
                    TB.Columns.Remove("PROVINCIA")
                    TB.Columns.Remove("DISTRITO")

                    TB.AcceptChanges()

                    ' The bulk copy reuses the open connection and transaction, so its rows stay
                    ' uncommitted until Commit. Both casts require SqlClient objects.
                    Using bk As New SqlClient.SqlBulkCopy(CType(cn, SqlConnection), SqlClient.SqlBulkCopyOptions.Default, CType(t, SqlTransaction))
                        bk.BatchSize = 1000
                        bk.BulkCopyTimeout = 999999999
                        bk.DestinationTableName = "COSTO_FLETE_AGENCIA_TRANSPORTE"
                        bk.WriteToServer(TB)
                    End Using

                End If
                t.Commit()

            Catch ex As Exception
                ' Rolls back the header update, the delete and any batches already copied, then
                ' rethrows.
                t.Rollback()
                Throw New Exception(ex.Message)
            End Try

        End Using

        Return band
    End Function
    ''' <summary>
    ''' Lists every agency with a NOLOCK hint, so rows written by uncommitted transactions can
    ''' appear.
    ''' </summary>
    Public Function Pedidos_Agencia() As DataTable
        Dim vSql As String = "SELECT a.idagencia,a.identificado,a.agencia,a.numero_identidad ,a.direccion,a.glosa FROM pedido_agencia_transporte a with (nolock) "
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(vSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns orders in state '29' for the company id read from the idempresa app setting. The
    ''' subqueries add the summed quantity and the creating user's name, taken from the audit row
    ''' with idestado 1.
    ''' </summary>
    Public Function pedidosPorAprobarPorUsuario(ByVal codigo_usuario As String) As DataTable
        Dim vSql As String = "SELECT a.idpedido,a.fecha,b.estado,a.codigo_estado ,documento=a.numero_pedido,c.abreviado as moneda,d.persona ,e.forma_pago ,ISNULL(a.idauditoria,0) AS idauditoria,cantidad=(SELECT SUM(cantidad) from pedido_detalle WHERE idpedido=a.idpedido),importe_soles=a.importe_total ,usuario_creacion=(select nombre from sys_usuarios with (nolock) where codigo_usuario=(select usuario from auditoria_movimientos with (nolock) where idauditoria=a.idauditoria and idestado=1)) , a.IDECOMMERCE , ISNULL(a.IDORDER,0) as IDORDER, f.IDREPOSICION,isnull(f.FLAG_ENVIADO,'O') as FLAG_ENVIADO,isnull(f.CODIGO_ESTADO,'00') as CODIGO_ESTADO_OK ,a.IDINTERFACE_PEDIDO, a.IDPEDIDO_TIPO ,CONTACTO_NOMBRE=(CASE WHEN CONTACTO_NOMBRE='' THEN NULL ELSE CONTACTO_NOMBRE END) ,CONTACTO_EMAIL=(CASE WHEN CONTACTO_EMAIL='' THEN NULL ELSE CONTACTO_EMAIL END) " & _
            "FROM pedido_cabecera a  WITH(NOLOCK) " & _
            "left join m_moneda c WITH(NOLOCK)  on a.codigo_moneda=c.codigo_moneda LEFT JOIN m_estados b WITH(NOLOCK)  ON a.codigo_estado=b.codigo_estado INNER JOIN M_PERSONAS D  WITH(NOLOCK) ON A.IDPERSONA = D.IDPERSONA " & _
            "INNER JOIN M_FORMAPAGO E  WITH(NOLOCK) ON A.CODIGO_FORPAG = E.CODIGO_FORPAG left join REPOSICIONES_CABECERA f with (nolock) on  a.IDPEDIDO=f.IDPEDIDO " & _
            "WHERE a.codigo_estado = '29' and a.idempresa=@idempresa "

        ' The value "Q" skips the approver filter and returns matching orders for all approvers.
        ' The check at the parameter below must stay the same, or the SQL and its parameters will
        ' not match.
        If codigo_usuario <> "Q" Then
            vSql = vSql & " and usuario_aprobacion = @usuario_aprobacion"
        End If

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(vSql)
        db.AddInParameter(cmd, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        If codigo_usuario <> "Q" Then
            db.AddInParameter(cmd, "@usuario_aprobacion", DbType.String, If(codigo_usuario, ""))
        End If
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
