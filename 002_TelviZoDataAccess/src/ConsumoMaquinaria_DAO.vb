' Reads and maintains machinery records in the inventarios_maquinarias table and reports the stock
' movements charged to each machine, using Enterprise Library's SqlDatabase over the connection
' string from General.Conexion. The read methods return DataTables or a filled Maquinarias_BE. The
' write methods (nuevo, actualizar, anulado) share one pattern on a single connection and
' transaction: obtain or create an audit header through Auditoria_DAO, log an audit movement, then
' run the table change, committing only when exactly one row is affected. Every method catches any
' exception and rethrows a plain Exception carrying only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration

Public Class ConsumoMaquinaria_DAO

    ''' <summary>
    ''' Builds one row per kardex detail line that names a machine, between the two dates inclusive,
    ''' for the company set in the idempresa app setting. Only documents with codes '005' or '008'
    ''' are included, and headers whose codigo_estado is '05' (the value anulado writes for
    ''' machines) are left out. Both dates go through Definiciones.MiFecha, and only the first 8
    ''' characters of each result are placed in the SQL text.
    ''' </summary>
    Public Shared Function listaConsumoMaquinaria(ByVal desde As Date, ByVal hasta As Date) As DataTable

        Dim cmd As System.Data.Common.DbCommand

        Dim sql As String

        ' The filter isnull(d.idmaquinaria,0)<>0 drops headers with no detail row as well as
        ' details without a machine, so the left join to detalle_kardex acts like an inner join.
        ' costo_movimiento multiplies the quantity by the unit cost that
        ' UFN_OBTIENE_COSTOKARDEX_NET returns for that company, product, date and warehouse. For
        ' example, 3 units at a cost of 12.50 give 37.50. fecha uses SQL Server style 103
        ' (dd/mm/yyyy), and anio keeps the year as a number.
        sql = "select a.documento," & _
"c.numero_documento," & _
"fecha=convert(varchar(10),c.fecha,103)," & _
"anio=year(c.fecha)," & _
"p.persona," & _
"i.serie,i.tipo,i.descripcion as descripcion_maquina " & _
",i.codigo,i.marca,i.modelo," & _
"d.codigo_producto," & _
"d.cantidad," & _
"costo_movimiento=d.cantidad*(select dbo.UFN_OBTIENE_COSTOKARDEX_NET(c.idempresa,d.codigo_producto,c.fecha,c.idalmacen))," & _
"d.idmaquinaria " & _
",usuario_solicitante=(select persona from m_personas where idpersona=c.idpersona_referencia) " & _
",producto " & _
"from cabecera_kardex c " & _
"left join detalle_kardex d on c.idkardex = d.idkardex " & _
" left join inventarios_maquinarias i on d.idmaquinaria = i.idmaquinaria " & _
"left join documentos a on c.codigo_documento = a.codigo_documento " & _
"left join m_personas p on p.idpersona = c.idpersona " & _
"left join productos j on d.codigo_producto = j.codigo_producto " & _
"where c.codigo_estado<>'05' and  c.codigo_documento in ('005','008') and c.fecha between '" & Left(Definiciones.MiFecha(desde), 8) & "' and '" & Left(Definiciones.MiFecha(hasta), 8) & "' and isnull(d.idmaquinaria,0)<>0 and c.idempresa=" & ConfigurationManager.AppSettings("idempresa") & ""

        Dim dbFac As SqlDatabase
        dbFac = New SqlDatabase(General.Conexion())

        cmd = dbFac.GetSqlStringCommand(sql)

        Try

            cmd.CommandTimeout = 100000000

            Return dbFac.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Fills a combo-style list of every machine, with no company filter, unlike traerMaquinarias.
    ''' The display text is "codigo - descripcion". Under SQL Server's default null concatenation, a
    ''' null in either column makes the whole text null.
    ''' </summary>
    Public Shared Function cbMaquinarias() As DataTable
        Dim cmd As System.Data.Common.DbCommand
        Dim sql As String = "select idmaquinaria,maquinaria=(codigo + ' - '+descripcion) from inventarios_maquinarias"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a Maquinarias_BE for one id, mapping each DBNull to 0 or an empty string. If no row
    ''' matches, the caller gets a newly constructed object with whatever defaults Maquinarias_BE
    ''' has, not Nothing, so callers must check Idmaquinaria themselves. Tipo is neither selected
    ''' nor set.
    ''' </summary>
    Public Shared Function traerMaquinariaPorID2(ByVal idmaquinaria As Integer) As Maquinarias_BE
        Dim sql As String = "select idmaquinaria,codigo,serie,descripcion,serie,marca,modelo,codigo_estado,idauditoria from inventarios_maquinarias where idmaquinaria=@1"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sql)

        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = idmaquinaria
        Dim objecto As New Maquinarias_BE

        Try
            cmd.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(cmd)
                ' The reader loop copies every returned row into the same object, so with more
                ' than one row the last one read would win.
                If dr.HasRows Then
                    While dr.Read
                        objecto.Idmaquinaria = IIf(IsDBNull(dr.Item("idmaquinaria")), 0, dr.Item("idmaquinaria"))
                        objecto.Codigo = IIf(IsDBNull(dr.Item("codigo")), "", dr.Item("codigo"))
                        objecto.Serie = IIf(IsDBNull(dr.Item("serie")), "", dr.Item("serie"))
                        objecto.Descripcion = IIf(IsDBNull(dr.Item("descripcion")), "", dr.Item("descripcion"))
                        objecto.Modelo = IIf(IsDBNull(dr.Item("modelo")), "", dr.Item("modelo"))
                        objecto.Marca = IIf(IsDBNull(dr.Item("marca")), "", dr.Item("marca"))
                        objecto.Codigo_estado = IIf(IsDBNull(dr.Item("codigo_estado")), "", dr.Item("codigo_estado"))
                        objecto.Idauditoria = IIf(IsDBNull(dr.Item("idauditoria")), 0, dr.Item("idauditoria"))
                    End While
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return objecto
    End Function
    ''' <summary>
    ''' Returns the id, code, serial and description columns for one machine as a DataTable. The
    ''' table is empty when the id does not exist.
    ''' </summary>
    Public Shared Function traerMaquinariaPorID(ByVal idmaquinaria As Integer) As DataTable
        Dim sql As String = "select idmaquinaria,codigo,serie,descripcion from inventarios_maquinarias where idmaquinaria=@1"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sql)
        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = idmaquinaria

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists the company's machines together with the state name from m_estados. The left join
    ''' keeps machines whose codigo_estado has no match, and for those rows estado is null.
    ''' </summary>
    Public Shared Function traerMaquinarias() As DataTable
        Dim sql As String = "select idmaquinaria, tipo, serie, descripcion, marca, modelo, idempresa, codigo, a.idauditoria,a.codigo_estado,b.estado from inventarios_maquinarias a left join m_estados b on a.codigo_estado=b.codigo_estado  where a.idempresa=@1"
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sql)

        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        ' The app setting is a string passed into an Int parameter. It is converted when the
        ' command runs, so a non-numeric setting fails at execution time.
        cmd.Parameters("@1").Value = ConfigurationManager.AppSettings("idempresa")

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Inserts a machine and returns True only after the audit header, the audit movement and the
    ''' insert all succeed in one committed transaction. The id is computed inside the transaction
    ''' instead of coming from BE.
    ''' </summary>
    Public Shared Function nuevo(ByVal BE As Maquinarias_BE) As Boolean
        Dim cmd As System.Data.Common.DbCommand
        Dim sql As String
        Dim result As Boolean = False
        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion())
        Dim sigNumero As Integer = 0

        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
                cn.Open()

                Dim tx = cn.BeginTransaction
                Try

                    Dim nResult As Boolean = False

                    ' Clearing Idauditoria makes every insert start a new audit header, whatever
                    ' value the caller passed in. The id it receives is also written back into the
                    ' caller's BE.
                    BE.Idauditoria = 0

                    If BE.Idauditoria = 0 Then
                        BE.Idauditoria = Auditoria_DAO.Nuevo("inventarios_maquinarias", tx)
                    End If


                    ' If the audit header id is not positive, or the movement fails, result stays
                    ' False and neither Commit nor Rollback runs before the connection is
                    ' disposed.
                    If BE.Idauditoria > 0 Then

                        nResult = Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 1, "", tx)

                        If nResult = True Then

                            '*******************************************************************************
                            '   NUMERO CORRELATIVO
                            '*******************************************************************************
                            sql = "SELECT isnull(max(idmaquinaria),0)+1 " & _
                                    "FROM inventarios_maquinarias WITH (UPDLOCK, HOLDLOCK) "
                            ' UPDLOCK with HOLDLOCK keeps the range locked until this transaction
                            ' ends, so concurrent inserts wait for it instead of reading the same
                            ' maximum. An empty table gives isnull(null,0)+1 = 1, and a maximum of
                            ' 41 gives 42.
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            ' ExecuteScalar returns an Object, which is converted implicitly to
                            ' Integer here.
                            sigNumero = db.ExecuteScalar(cmd, tx)
                            cmd.Dispose()

                            sql = ""
                            sql = "insert into inventarios_maquinarias(" & _
                                "idMaquinaria," & _
                                "serie, " & _
                                "descripcion, " & _
                                "marca, " & _
                                "modelo, " & _
                                "idempresa, " & _
                                "codigo, " & _
                                "codigo_estado," & _
                                "idauditoria" & _
                                ") " & _
                                "values(" & sigNumero & ",@serie,@descripcion,@marca,@modelo,@idempresa,@codigo,@codigo_estado,'" & BE.Idauditoria & "') "
                            cmd = db.GetSqlStringCommand(sql)
                            db.AddInParameter(cmd, "@serie", DbType.String, If(BE.Serie, ""))
                            db.AddInParameter(cmd, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                            db.AddInParameter(cmd, "@marca", DbType.String, If(BE.Marca, ""))
                            db.AddInParameter(cmd, "@modelo", DbType.String, If(BE.Modelo, ""))
                            db.AddInParameter(cmd, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
                            db.AddInParameter(cmd, "@codigo", DbType.String, If(BE.Codigo, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_estado, ""))
                            cmd.CommandTimeout = 100000000
                            ' Exactly one affected row counts as success. Any other count rolls
                            ' back the audit rows written earlier in the same transaction.
                            nResult = db.ExecuteNonQuery(cmd, tx) = 1

                            If nResult = True Then
                                tx.Commit()
                                result = True
                            Else
                                tx.Rollback()
                                result = False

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

        Return result
    End Function
    ''' <summary>
    ''' Updates the descriptive fields and state of an existing machine, keyed by BE.Idmaquinaria.
    ''' An audit header is created only when BE has none, and a movement of kind 2 is logged against
    ''' it. idempresa is not changed.
    ''' </summary>
    Public Shared Function actualizar(ByVal BE As Maquinarias_BE) As Boolean
        Dim cmd As System.Data.Common.DbCommand
        Dim sql As String
        Dim result As Boolean = False
        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion())
        Dim sigNumero As Integer = 0

        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
                cn.Open()

                Dim tx = cn.BeginTransaction
                Try

                    Dim nResult As Boolean = False

                    If BE.Idauditoria = 0 Then
                        BE.Idauditoria = Auditoria_DAO.Nuevo("inventarios_maquinarias", tx)
                    End If

                    If BE.Idauditoria > 0 Then

                        nResult = Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 2, "", tx)

                        If nResult = True Then

                            sql = ""

                            ' The audit id and machine id are placed directly in the SQL text,
                            ' while the other fields are parameters. A missing machine id updates
                            ' 0 rows, which rolls back the whole transaction and returns False.
                            sql = "update inventarios_maquinarias set serie=@serie,descripcion=@descripcion,marca=@marca,modelo=@modelo,codigo=@codigo,codigo_estado=@codigo_estado ,idauditoria = '" & BE.Idauditoria & "' where idmaquinaria='" & BE.Idmaquinaria & "'"

                            cmd = db.GetSqlStringCommand(sql)
                            db.AddInParameter(cmd, "@serie", DbType.String, If(BE.Serie, ""))
                            db.AddInParameter(cmd, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                            db.AddInParameter(cmd, "@marca", DbType.String, If(BE.Marca, ""))
                            db.AddInParameter(cmd, "@modelo", DbType.String, If(BE.Modelo, ""))
                            db.AddInParameter(cmd, "@codigo", DbType.String, If(BE.Codigo, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_estado, ""))
                            cmd.CommandTimeout = 100000000
                            nResult = db.ExecuteNonQuery(cmd, tx) = 1

                            If nResult = True Then
                                tx.Commit()
                                result = True
                            Else
                                tx.Rollback()
                                result = False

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

        Return result
    End Function
    ''' <summary>
    ''' Marks a machine with codigo_estado '05' under a movement of kind 2 with the text "ANULADO".
    ''' If idauditoria is 0, a new header is created for the log, but the update does not store that
    ''' id on the row, and the caller does not receive it because the parameter is ByVal.
    ''' </summary>
    Public Shared Function anulado(ByVal idmaquinaria As Integer, ByVal idauditoria As Integer) As Boolean
        Dim cmd As System.Data.Common.DbCommand
        Dim sql As String
        Dim result As Boolean = False
        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion())

        Try
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
                cn.Open()

                Dim tx = cn.BeginTransaction
                Try

                    Dim nResult As Boolean = False

                    If idauditoria = 0 Then
                        idauditoria = Auditoria_DAO.Nuevo("inventarios_maquinarias", tx)
                    End If

                    If idauditoria > 0 Then

                        nResult = Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, "ANULADO", tx)

                        If nResult = True Then

                            sql = ""
                            sql = "update inventarios_maquinarias set codigo_estado='05' where idmaquinaria='" & idmaquinaria & "'"

                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            ' As in the other writes, only a single updated row commits. An
                            ' unknown idmaquinaria rolls back the audit movement and returns
                            ' False.
                            nResult = db.ExecuteNonQuery(cmd, tx) = 1

                            If nResult = True Then
                                tx.Commit()
                                result = True
                            Else
                                tx.Rollback()
                                result = False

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

        Return result
    End Function
End Class
