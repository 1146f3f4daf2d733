' Persists dispatch records: a header row in cabecera_despacho plus numbered detail rows in
' detalle_despacho, each write tied to an audit record through Auditoria_DAO. The write methods
' nuevo, actualizar, cambiarEstado and eliminar each open their own connection and transaction,
' and pass that transaction to every command and to the audit calls. They commit only when the
' expected row counts come back. Header reads and writes are scoped to the company id from the
' idempresa app setting, while detail reads and the detail delete in actualizar filter by dispatch
' code alone. Failures are rethrown as a new Exception that carries only the original message.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Configuration

''' <summary>
''' Every method builds its own SqlDatabase from General.Conexion, so an instance holds no state and
''' separate calls never share a connection or transaction.
''' </summary>
Public Class Despachos_DAO
    ''' <summary>
    ''' Creates a dispatch with the next free code and writes that code back into
    ''' BE.Codigo_despacho. It returns True only after the header and at least one detail row are
    ''' committed. If BE.Idauditoria is 0, a new audit record is created inside the same
    ''' transaction, so a rollback removes it as well.
    ''' </summary>
    Public Function nuevo(BE As Despachos_BE) As Boolean
        Dim ok As Boolean
        ' Kept so the caller's audit id can be put back when the insert is rolled back.
        Dim idauditoriaInicial As Integer = BE.Idauditoria
        Dim dbc As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Dim detalleBE As New Despachos_BE.DetelleBE
        Try
            Using cx As DbConnection = db.CreateConnection()
                cx.Open()
                Dim trx As DbTransaction = cx.BeginTransaction()
                Try
                    If BE.Idauditoria = 0 Then
                        BE.Idauditoria = Auditoria_DAO.Nuevo("cabecera_despacho", trx)
                    End If
                    If BE.Idauditoria > 0 Then
                        ' Movement type 1 is recorded with the gloss cut to its first 100
                        ' characters; if the movement is not recorded, nothing else runs and ok
                        ' stays False.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 1, Microsoft.VisualBasic.Left(BE.Glosa, 100), trx) Then

                            ' UPDLOCK with HOLDLOCK keeps the read range locked until the
                            ' transaction ends, so two concurrent calls cannot read the same
                            ' maximum and insert the same code.
                            sql = "select max(codigo_despacho) from cabecera_despacho with (updlock, holdlock)"
                            dbc = db.GetSqlStringCommand(sql)
                            dbc.CommandTimeout = 100000000
                            ' An empty table gives NULL, taken as 0, so the first dispatch gets
                            ' code 1; with an existing maximum of 41 the next line makes the new
                            ' code 42.
                            BE.Codigo_despacho = IIf(IsDBNull(db.ExecuteScalar(dbc, trx)), 0, db.ExecuteScalar(dbc, trx))
                            BE.Codigo_despacho = BE.Codigo_despacho + 1
                            dbc.Dispose()

                            sql = "insert into cabecera_despacho(codigo_despacho,fecha,glosa,idempresa,idauditoria,codigo_estado,codigo_empresa) values(@1,@2,@3,@4,@5,'01','01') "
                            dbc = db.GetSqlStringCommand(sql)
                            dbc.CommandTimeout = 100000000
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                            dbc.Parameters("@1").Value = BE.Codigo_despacho
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            ' Only the first eight characters of the string from
                            ' Definiciones.MiFecha are stored; traerDespachos compares fecha
                            ' against strings cut the same way, so both must stay in step.
                            dbc.Parameters("@2").Value = Definiciones.MiFecha(BE.Fecha).Substring(0, 8)
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                            dbc.Parameters("@3").Value = BE.Glosa
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Int))
                            ' The company id comes from configuration as text and is bound as an
                            ' Int; every header query in this class uses the same setting.
                            dbc.Parameters("@4").Value = ConfigurationManager.AppSettings("idempresa")
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@5", SqlDbType.Int))
                            dbc.Parameters("@5").Value = BE.Idauditoria
                            ' Exactly one inserted header row is required before any detail is
                            ' written; otherwise the transaction is rolled back.
                            If db.ExecuteNonQuery(dbc, trx) = 1 Then


                                sql = "insert into detalle_despacho (codigo_empresa,codigo_despacho,secuencia,codigo_producto,cantidad,idempresa,glosa_detalle) values('01',@1,@2,@3,@4,@5,@6)"
                                Dim filas As Integer = 0
                                ' The loop variable replaces the DetelleBE created at the top, and
                                ' each detail gets a fresh command with its own parameters.
                                For Each detalleBE In BE.Detalles
                                    ' On the first pass this disposes the header insert command.
                                    dbc.Dispose()
                                    dbc = db.GetSqlStringCommand(sql)
                                    dbc.CommandTimeout = 100000000
                                    ' Parameters built from a value let the provider infer the SQL
                                    ' type from it; valorDetalle turns Nothing into an empty
                                    ' string.
                                    dbc.Parameters.Add(New SqlClient.SqlParameter("@1", valorDetalle(BE.Codigo_despacho)))
                                    dbc.Parameters.Add(New SqlClient.SqlParameter("@2", valorDetalle(detalleBE.Secuencia)))
                                    dbc.Parameters.Add(New SqlClient.SqlParameter("@3", valorDetalle(detalleBE.Codigo_producto)))
                                    dbc.Parameters.Add(New SqlClient.SqlParameter("@4", valorDetalle(detalleBE.Cantidad)))
                                    dbc.Parameters.Add(New SqlClient.SqlParameter("@5", valorDetalle(detalleBE.idempresa)))
                                    dbc.Parameters.Add(New SqlClient.SqlParameter("@6", valorDetalle(detalleBE.glosa_detalle)))
                                    filas += db.ExecuteNonQuery(dbc, trx)
                                Next

                                ' At least one detail row must be inserted, so a dispatch with an
                                ' empty Detalles list is rolled back and reported as False.
                                If filas >= 1 Then

                                    trx.Commit()
                                    ok = True
                                Else
                                    ok = False
                                    trx.Rollback()
                                    ' Restoring the starting id keeps the caller from holding an
                                    ' audit id whose record was just rolled back.
                                    BE.Idauditoria = idauditoriaInicial
                                End If
                            Else
                                ok = False
                                trx.Rollback()
                                BE.Idauditoria = idauditoriaInicial
                            End If

                        End If
                    End If
                Catch ex As Exception
                    ok = False
                    trx.Rollback()
                    ' This rollback also undoes an audit record created above; the outer handler
                    ' then receives the new exception.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Any failure, including one rethrown from the inner block, leaves BE.Idauditoria at
            ' 0, not at the value the caller passed in.
            BE.Idauditoria = 0
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Rewrites the header date and gloss of an existing dispatch and replaces all its details. The
    ''' old detail rows are deleted and BE.Detalles is inserted again in the same transaction.
    ''' Returns True only when the header update hits one row and at least one detail is inserted.
    ''' </summary>
    Public Function actualizar(BE As Despachos_BE) As Boolean
        Dim ok As Boolean
        Dim dbc As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Dim detalleBE As New Despachos_BE.DetelleBE
        Try
            Using cx As DbConnection = db.CreateConnection()
                cx.Open()
                Dim trx As DbTransaction = cx.BeginTransaction()
                Try
                    If BE.Idauditoria = 0 Then
                        BE.Idauditoria = Auditoria_DAO.Nuevo("cabecera_despacho", trx)
                    End If
                    If BE.Idauditoria > 0 Then
                        ' Movement type 2 is recorded with an empty text before the header
                        ' changes.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 2, "", trx) Then

                            sql = "update cabecera_despacho set fecha=@1,glosa=@2 where codigo_despacho=@3 and idempresa=@4"
                            dbc = db.GetSqlStringCommand(sql)
                            dbc.CommandTimeout = 100000000
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
                            dbc.Parameters("@1").Value = Definiciones.MiFecha(BE.Fecha).Substring(0, 8)
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            dbc.Parameters("@2").Value = BE.Glosa
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.Int))
                            dbc.Parameters("@3").Value = BE.Codigo_despacho
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Int))
                            dbc.Parameters("@4").Value = ConfigurationManager.AppSettings("idempresa")
                            ' A count other than one means no dispatch with this code for the
                            ' configured company; details are then left alone and the method
                            ' returns False.
                            If db.ExecuteNonQuery(dbc, trx) = 1 Then

                                dbc.Dispose()
                                sql = "delete from detalle_despacho where codigo_despacho=@1"
                                dbc = db.GetSqlStringCommand(sql)
                                dbc.CommandTimeout = 100000000
                                dbc.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                                dbc.Parameters("@1").Value = BE.Codigo_despacho

                                ' The row count is ignored, so a dispatch that had no details is
                                ' still updated.
                                db.ExecuteNonQuery(dbc, trx)

                                dbc.Dispose()
                                sql = "insert into detalle_despacho (codigo_empresa,codigo_despacho,secuencia,codigo_producto,cantidad,idempresa,glosa_detalle) values('01',@1,@2,@3,@4,@5,@6)"
                                Dim filas As Integer = 0
                                For Each detalleBE In BE.Detalles
                                    dbc.Dispose()
                                    dbc = db.GetSqlStringCommand(sql)
                                    dbc.CommandTimeout = 100000000
                                    dbc.Parameters.Add(New SqlClient.SqlParameter("@1", valorDetalle(BE.Codigo_despacho)))
                                    dbc.Parameters.Add(New SqlClient.SqlParameter("@2", valorDetalle(detalleBE.Secuencia)))
                                    dbc.Parameters.Add(New SqlClient.SqlParameter("@3", valorDetalle(detalleBE.Codigo_producto)))
                                    dbc.Parameters.Add(New SqlClient.SqlParameter("@4", valorDetalle(detalleBE.Cantidad)))
                                    dbc.Parameters.Add(New SqlClient.SqlParameter("@5", valorDetalle(detalleBE.idempresa)))
                                    dbc.Parameters.Add(New SqlClient.SqlParameter("@6", valorDetalle(detalleBE.glosa_detalle)))
                                    filas += db.ExecuteNonQuery(dbc, trx)
                                Next

                                ' As in nuevo, an empty detail list rolls the whole update back,
                                ' including the deleted details.
                                If filas >= 1 Then

                                    trx.Commit()
                                    ok = True
                                Else
                                    ok = False
                                    trx.Rollback()
                                End If
                            End If

                        End If
                    End If
                Catch ex As Exception
                    trx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Sets codigo_estado on one dispatch header after recording movement type 14 with the given
    ''' gloss. idauditoria is used as passed, and no audit record is created here.
    ''' </summary>
    Public Function cambiarEstado(codigo_despacho As Integer, idauditoria As Integer, codigo_estado As String, glosa As String) As Boolean
        Dim ok As Boolean
        Dim dbc As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Dim detalleBE As New Despachos_BE.DetelleBE
        Dim BE As New Despachos_BE
        Try
            Using cx As DbConnection = db.CreateConnection()
                cx.Open()
                Dim trx As DbTransaction = cx.BeginTransaction()
                Try

                    If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 14, glosa, trx) Then


                        sql = "update cabecera_despacho set codigo_estado=@1 where codigo_despacho=@2 and idempresa=@3"
                        dbc = db.GetSqlStringCommand(sql)
                        dbc.CommandTimeout = 100000000
                        dbc.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
                        dbc.Parameters("@1").Value = codigo_estado
                        dbc.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                        dbc.Parameters("@2").Value = codigo_despacho
                        dbc.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.Int))
                        dbc.Parameters("@3").Value = ConfigurationManager.AppSettings("idempresa")
                        ' True only when exactly one header of the configured company changed;
                        ' otherwise the movement is rolled back too.
                        If db.ExecuteNonQuery(dbc, trx) = 1 Then


                            trx.Commit()
                            ok = True
                        Else
                            ok = False
                            trx.Rollback()
                        End If


                    End If

                Catch ex As Exception
                    trx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Returns one row per dispatch whose fecha lies between desde and hasta inclusive, with the
    ''' summed quantity of its details and its state description. Because of the left joins, a
    ''' dispatch without details still appears, with a NULL cantidad.
    ''' </summary>
    Public Function traerDespachos(desde As Date, hasta As Date) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand
        ' usuario_creador looks up the name of the user on a movement with idestado 1, which is
        ' the movement type nuevo records when a dispatch is created.
        Dim sql As String = "select  a.codigo_despacho,fecha ,glosa ,cantidad=sum(cantidad) ,usuario_creador=(select nombre from sys_usuarios where codigo_usuario=(select top 1 usuario from auditoria_movimientos ax where ax.idauditoria=a.idauditoria and ax.idestado=1)),d.estado from cabecera_despacho a left join detalle_despacho b on a.codigo_despacho = b.codigo_despacho left join productos c on b.codigo_producto = c.codigo_producto left join m_estados d on a.codigo_estado = d.codigo_estado where a.fecha between @1 and @2 and a.idempresa=@3 group by a.codigo_despacho,fecha,glosa,a.idauditoria,d.estado "
        dbc = db.GetSqlStringCommand(sql)
        Try
            dbc.CommandTimeout = 100000000
            dbc.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
            ' Both bounds use the same eight-character form as the stored fecha, so BETWEEN
            ' compares like with like.
            dbc.Parameters("@1").Value = Definiciones.MiFecha(desde).Substring(0, 8)
            dbc.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
            dbc.Parameters("@2").Value = Definiciones.MiFecha(hasta).Substring(0, 8)
            dbc.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.Int))
            dbc.Parameters("@3").Value = ConfigurationManager.AppSettings("idempresa")

            Return db.ExecuteDataSet(dbc).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try


    End Function

    ''' <summary>
    ''' Returns the header of one dispatch of the configured company, or Nothing when no row
    ''' matches; its details come separately from traerDetallePorID.
    ''' </summary>
    Public Function traerDespachoPorID(id As Integer) As Despachos_BE
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand
        Dim dr As DbDataReader
        Dim sql As String = "select codigo_despacho,fecha,glosa,idempresa,idauditoria " _
            & "from cabecera_despacho a " _
            & "where codigo_despacho=@1 and idempresa=@2"
        dbc = db.GetSqlStringCommand(sql)
        Dim BE As New Despachos_BE
        Try
            dbc.CommandTimeout = 100000000
            dbc.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            dbc.Parameters("@1").Value = id
            dbc.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int))
            dbc.Parameters("@2").Value = ConfigurationManager.AppSettings("idempresa")
            dr = db.ExecuteReader(dbc)
            Using dr
                If (dr.HasRows) Then
                    ' If several rows matched, the last one read would win; NULL columns become 0,
                    ' an empty string or the default Date.
                    While (dr.Read())
                        BE.Codigo_despacho = IIf(IsDBNull(dr("codigo_despacho")), 0, dr("codigo_despacho"))
                        BE.Fecha = IIf(IsDBNull(dr("fecha")), Nothing, dr("fecha"))
                        BE.Glosa = IIf(IsDBNull(dr("glosa")), "", dr("glosa"))
                        BE.Idauditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                    End While
                Else
                    BE = Nothing
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return BE
    End Function

    ''' <summary>
    ''' Returns the detail rows of a dispatch ordered by secuencia and joined to product data. A
    ''' missing product leaves its columns NULL, while flag_inafecto defaults to 'N' and
    ''' glosa_detalle to an empty string.
    ''' </summary>
    Public Function traerDetallePorID(id As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand
        Dim sql As String = "select codigo_despacho,cantidad,secuencia,tienda,a.codigo_producto,b.producto,b.codigo_barras,b.codigo_unimed ,a.idempresa ,flag_inafecto=isnull(b.flag_inafecto,'N') ,glosa_detalle=isnull(a.glosa_detalle,'') " _
            & "from detalle_despacho a " _
            & "left join productos b on a.codigo_producto=b.codigo_producto " _
            & "where codigo_despacho=@1 order by secuencia"
        dbc = db.GetSqlStringCommand(sql)
        Dim BE As New Despachos_BE
        Try
            dbc.CommandTimeout = 100000000
            dbc.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            dbc.Parameters("@1").Value = id

            Return db.ExecuteDataSet(dbc).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Maps Nothing to an empty string so every detail parameter carries a value; any other value,
    ''' including 0, passes through unchanged.
    ''' </summary>
    Private Shared Function valorDetalle(valor As Object) As Object
        If valor Is Nothing Then
            Return ""
        End If
        Return valor
    End Function

    ''' <summary>
    ''' Deletes a dispatch and its details in one transaction. Returns True when at least one row
    ''' was removed and False when nothing matched.
    ''' </summary>
    Public Function eliminar(id As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand
        Dim sql As String

        Try
            Using cx As DbConnection = db.CreateConnection()
                cx.Open()
                Dim trx As DbTransaction = cx.BeginTransaction()
                Try

                    ' The detail delete runs only if the header belongs to the configured company,
                    ' so details of another company's dispatch with the same code are not touched;
                    ' details go first, then the header.
                    sql = "delete from detalle_despacho where codigo_despacho=@1 and exists(select 1 from cabecera_despacho where codigo_despacho=@1 and idempresa=@2);delete from cabecera_despacho where codigo_despacho=@1 and idempresa=@2"
                    dbc = db.GetSqlStringCommand(sql)
                    dbc.CommandTimeout = 100000000
                    dbc.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    dbc.Parameters("@1").Value = id
                    dbc.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int))
                    dbc.Parameters("@2").Value = ConfigurationManager.AppSettings("idempresa")
                    ' Zero affected rows means there is no header for this company, so the
                    ' transaction is rolled back and False returned.
                    If db.ExecuteNonQuery(dbc, trx) >= 1 Then
                        trx.Commit()

                        Return True
                    Else
                        trx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    trx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
