Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports SPM

''' <summary>
''' Data access for distribution orders: the inventarios_orden_distribucion_cabecera table plus the
''' kardex, document and cheque rows linked to it. Each method builds its own SqlDatabase on
''' General.Conexion, and most queries scope rows with the idempresa app setting. Every write method
''' except transferenciaCheques records an audit movement through Auditoria_DAO inside the same
''' transaction as its data change.
''' </summary>
Public Class OrdenDistribucion_DAO

    ''' <summary>
    ''' Lists headers whose emission day falls between desde and hasta, both inclusive, with the
    ''' seller name and state description from the left joins. Null flag columns come back as 'N',
    ''' so callers can test them without DBNull checks.
    ''' </summary>
    Public Shared Function listaCabecerasPorFecha(desde As Date, hasta As Date, idvendedor As Integer) As DataTable

        ' fecha_emision is turned into yyyymmdd text with style 112 and compared as text with the
        ' first eight characters of Definiciones.MiFecha. The range therefore works on whole days
        ' only while those characters keep that same form, and the time of day is ignored.
        Dim query As String = "select dbo.formatNum(iddistribucion,'000000') as documento,iddistribucion,fecha_emision,fecha_cierre,cv.vendedor,observaciones,estado,a.codigo_estado,a.idauditoria " & _
                              " ,isnull(flag_logistica,'N') as flag_logistica,isnull(flag_tesoreria,'N') as flag_tesoreria " & _
                              "from inventarios_orden_distribucion_cabecera a with (nolock) left join m_estados m with (nolock) on a.codigo_estado = m.codigo_estado " & _
                              "left join clientes_vendedores cv with (nolock) on a.idvendedor=cv.idvendedor " & _
                              "where convert(varchar(8),fecha_emision,112) between '" & Left(Definiciones.MiFecha(desde), 8) & "' and '" & Left(Definiciones.MiFecha(hasta), 8) & "' "

        ' The Integer is implicitly converted to Boolean: 0 means no seller filter, so every
        ' seller is returned, and any other value restricts the rows to that seller.
        If idvendedor Then
            query += " and a.idvendedor=" & idvendedor
        End If

        ' Each call creates its own SqlDatabase from General.Conexion; no connection or command is
        ' shared between methods.
        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        Try
            ' CommandTimeout is in seconds, so this value never ends a query in practice; the same
            ' setting is repeated on every command in the class.
            oCmd.CommandTimeout = 100000000

            ' ExecuteDataSet fills a new DataSet and only its first table is returned. When
            ' nothing matches, the table still has its columns and has zero rows.
            Return db.ExecuteDataSet(oCmd).Tables(0)

        Catch ex As Exception

            ' The new Exception carries only the original message, so callers see a plain
            ' Exception rather than the SqlException type. This wrapping is repeated in each catch
            ' block of the class.
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Returns headers liquidated in the date range, with cash totals, bank codes and voucher and
    ''' movement ids. Null totals come back as 0.0 and a null idvoucher_liquidacion as 0.
    ''' idmovimiento is selected twice, so when the data adapter fills the table the second copy is
    ''' named idmovimiento1.
    ''' </summary>
    Public Shared Function traerODLiquidacionCaja(desde As Date, hasta As Date, filtro As String) As DataTable

        ' fecha_liquidacion is compared directly with eight-character strings. That matches the
        ' value actualizaCaja and actualizaCajaActualizaBanco write into it, which is
        ' Left(MiFecha(...), 8).
        Dim query As String = "select dbo.formatNum(iddistribucion,'000000') as documento,iddistribucion,fecha_emision,fecha_cierre,cv.vendedor,observaciones,estado,a.codigo_estado,a.idauditoria " & _
                              " ,isnull(flag_logistica,'N') as flag_logistica,isnull(flag_tesoreria,'N') as flag_tesoreria " & _
                              ",isnull(total_efectivo,0.0) as total_efectivo,isnull(total_noefectivo,0.0) as total_noefectivo,caja" & _
                              ",isnull(por_rendir,0.0) as por_rendir,fecha_liquidacion,idmovimiento,importe_anticipo " & _
                              " ,isnull(idvoucher_liquidacion,0) as idvoucher_liquidacion,codigo_banco,cuenta_banco,codigo_banco_cheques,cuenta_banco_cheques,idmovimiento,idmovimiento_cheques" & _
                              " from inventarios_orden_distribucion_cabecera a with (nolock) left join m_estados m with (nolock) on a.codigo_estado = m.codigo_estado " & _
                              "left join clientes_vendedores cv with (nolock) on a.idvendedor=cv.idvendedor " & _
                              "where fecha_liquidacion between '" & Left(Definiciones.MiFecha(desde), 8) & "' and '" & Left(Definiciones.MiFecha(hasta), 8) & "' "

        ' filtro is appended verbatim as an extra AND predicate, so it must be valid SQL over the
        ' aliases a, m and cv. Both "" and Nothing skip it, because VB string comparison treats
        ' Nothing as equal to "".
        If filtro <> "" Then
            query += " and " & filtro
        End If


        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        Try
            oCmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(oCmd).Tables(0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Loads one header into a new OrdenDistribucion_BE. If no row matches the id and company, the
    ''' object comes back with its default values (Iddistribucion 0), so callers should test that
    ''' instead of checking for Nothing.
    ''' </summary>
    Public Shared Function obtenerCabecera(iddistribucion As Integer) As OrdenDistribucion_BE

        Dim query As String = "select iddistribucion " & _
                              ",fecha_emision,fecha_cierre,idzona,idvendedor" & _
                              ",observaciones,idauditoria,idempresa " & _
                              " ,codigo_banco,cuenta_banco,total_efectivo,total_noefectivo,por_rendir,idmovimiento" & _
                              ",fecha_liquidacion,importe_anticipo,idvoucher,idvoucher_liquidacion,idmovimiento_cheques" & _
                              ",cuenta_banco_cheques,codigo_banco_cheques " & _
                              " from inventarios_orden_distribucion_cabecera " & _
                              " where iddistribucion = " & iddistribucion & _
                              " and idempresa = " & System.Configuration.ConfigurationManager.AppSettings("idempresa")

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)
        Dim BE As New OrdenDistribucion_BE

        Try
            oCmd.CommandTimeout = 100000000

            ' Each row read overwrites the same object, so if more than one row matched, the last
            ' one read would be the one returned.
            Using dr As DbDataReader = db.ExecuteReader(oCmd)

                If dr.HasRows Then

                    While dr.Read()

                        ' IIf evaluates both branches before choosing one. That works here because
                        ' reading a DBNull column only yields DBNull.Value. The Object result is
                        ' then converted implicitly to each property's type.
                        BE.Idempresa = IIf(IsDBNull(dr("idempresa")), 0, dr("idempresa"))
                        BE.Iddistribucion = IIf(IsDBNull(dr("iddistribucion")), 0, dr("iddistribucion"))
                        BE.Fecha_emision = IIf(IsDBNull(dr("fecha_emision")), Nothing, dr("fecha_emision"))
                        BE.Fecha_cierre = IIf(IsDBNull(dr("fecha_cierre")), Nothing, dr("fecha_cierre"))
                        BE.Observacion = IIf(IsDBNull(dr("observaciones")), "", dr("observaciones"))
                        BE.Idvendedor = IIf(IsDBNull(dr("idvendedor")), 0, dr("idvendedor"))
                        BE.Idauditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Idzona = IIf(IsDBNull(dr("idzona")), Nothing, dr("idzona"))
                        BE.Codigo_banco = IIf(IsDBNull(dr("codigo_banco")), "", dr("codigo_banco"))
                        BE.Cuenta_banco = IIf(IsDBNull(dr("cuenta_banco")), "", dr("cuenta_banco"))
                        BE.Idmovimiento = IIf(IsDBNull(dr("idmovimiento")), 0, dr("idmovimiento"))

                        BE.Total_efectivo = IIf(IsDBNull(dr("total_efectivo")), 0, dr("total_efectivo"))
                        BE.Total_noefectivo = IIf(IsDBNull(dr("total_noefectivo")), 0, dr("total_noefectivo"))
                        BE.Por_rendir = IIf(IsDBNull(dr("por_rendir")), 0, dr("por_rendir"))
                        BE.Fecha_liquidacion = IIf(IsDBNull(dr("fecha_liquidacion")), Nothing, dr("fecha_liquidacion"))
                        BE.Importe_anticipo = IIf(IsDBNull(dr("importe_anticipo")), 0, dr("importe_anticipo"))
                        ' The header's idvoucher column, which aprobacionTesoreriaOD writes, is
                        ' mapped to Idvoucher_cierreventa rather than to a property named after
                        ' the column.
                        BE.Idvoucher_cierreventa = IIf(IsDBNull(dr("idvoucher")), 0, dr("idvoucher"))


                        ' Idvoucher_liquidacion and the cheque bank fields are the values
                        ' actualizaCaja and actualizaCajaActualizaBanco store. They are Nothing or
                        ' 0 after anulaLiquidacionCaja clears them.
                        BE.Idvoucher_liquidacion = IIf(IsDBNull(dr("idvoucher_liquidacion")), 0, dr("idvoucher_liquidacion"))

                        BE.Idmovimiento_cheques = IIf(IsDBNull(dr("idmovimiento_cheques")), 0, dr("idmovimiento_cheques"))
                        BE.Cuenta_banco_cheques = IIf(IsDBNull(dr("cuenta_banco_cheques")), "", dr("cuenta_banco_cheques"))
                        BE.Codigo_banco_cheques = IIf(IsDBNull(dr("codigo_banco_cheques")), "", dr("codigo_banco_cheques"))

                    End While

                End If

            End Using

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

        Return BE

    End Function 'obtenerCabecera

    ''' <summary>
    ''' Returns the kardex documents assigned to the order through cabecera_kardex.iddistribucion,
    ''' leaving out those in state '05', with the document abbreviation from documentos.
    ''' numero_documento is text formatted by dbo.formatNum with mask '000000'.
    ''' </summary>
    Public Shared Function obtenerDetalle(iddistribucion As Integer) As DataTable

        Dim query As String = "select idkardex,idempresa,iddistribucion,dbo.formatNum(b.numero_documento,'000000') as numero_documento,fecha as fecha_emision,c.abreviado as tipo_documento,nombre from cabecera_kardex b left join documentos c on b.codigo_documento = c.codigo_documento" & _
                              " where b.codigo_estado<>'05' and b.iddistribucion=" & iddistribucion & _
                              " and b.idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa")

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        Try
            oCmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(oCmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates a header and returns its new id, or 0 when the audit step or the insert fails. Audit
    ''' creation, id allocation and the insert share one transaction, so a rollback undoes all
    ''' three.
    ''' </summary>
    Public Shared Function nuevo(be As OrdenDistribucion_BE) As Integer

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand
        Dim retorno As Integer = 0
        Dim iddistribucion As Integer = 0
        Dim query As String

        Try

            ' The connection is opened explicitly and the transaction is started on it. Every
            ' audit and data command below passes tr, so all of them run on this connection.
            Using cn As DbConnection = db.CreateConnection()

                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()

                Try

                    ' An Idauditoria of 0 means the order has no audit header yet. One is created
                    ' inside the transaction and written back into be, so be.Idauditoria keeps the
                    ' new value even if the transaction is rolled back later.
                    If be.Idauditoria = 0 Then

                        be.Idauditoria = Auditoria_DAO.Nuevo("INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA", tr)

                    End If

                    If be.Idauditoria > 0 Then

                        ' Records audit movement type 1 with the observation text. A False result
                        ' falls through to the rollback, and the method returns 0.
                        If Auditoria_DAO.Nuevo_Movimientos(be.Idauditoria, 1, be.Observacion, tr) Then

                            ' The next id is the current maximum plus one. UPDLOCK with HOLDLOCK
                            ' keeps the read locked until commit, so a concurrent nuevo blocks
                            ' here instead of reading the same maximum. The maximum is taken
                            ' across all companies, because the query has no idempresa filter.
                            query = "SELECT TOP 1 iddistribucion FROM inventarios_orden_distribucion_cabecera WITH (UPDLOCK, HOLDLOCK) ORDER BY iddistribucion DESC"
                            oCmd = db.GetSqlStringCommand(query)

                            oCmd.CommandTimeout = 100000000

                            Using dr As DbDataReader = db.ExecuteReader(oCmd, tr)

                                If dr.HasRows Then

                                    While dr.Read()

                                        ' Example: if the highest existing id is 100041, the new
                                        ' id is 100042. The addition works on the boxed reader
                                        ' value through late binding.
                                        iddistribucion = dr("iddistribucion") + 1

                                    End While

                                Else

                                    ' When the table is empty, numbering starts at 100000.
                                    iddistribucion = 100000

                                End If

                                ' The reader must be closed before the insert runs on the same
                                ' transaction, because the connection holds only one open reader
                                ' unless MARS is enabled.
                                dr.Close()

                            End Using

                            oCmd.Dispose()

                            query = ""

                            ' New headers start in state '06' with both flags 'N', the same values
                            ' activarOD restores. An Idzona of 0 is stored as NULL. The
                            ' observations go through @observaciones, and all other values are
                            ' concatenated into the text.
                            query = "insert into inventarios_orden_distribucion_cabecera (iddistribucion,idvendedor,fecha_emision,observaciones,idempresa,idauditoria,codigo_estado,flag_logistica,flag_tesoreria,idzona) " & _
                                "values(" & iddistribucion & _
                                ",'" & be.Idvendedor & _
                                "','" & Definiciones.MiFecha(be.Fecha_emision) & _
                                "',@observaciones," & System.Configuration.ConfigurationManager.AppSettings("idempresa") & _
                                "," & be.Idauditoria & _
                                ",'" & "06" & _
                                "','" & "N" & _
                                "','" & "N" & _
                                "'," & IIf(be.Idzona = 0, "NULL", be.Idzona) & ") "

                            oCmd = db.GetSqlStringCommand(query)
                            oCmd.CommandTimeout = 100000000
                            ' If(be.Observacion, "") turns Nothing into an empty string, so the
                            ' parameter is never null.
                            db.AddInParameter(oCmd, "@observaciones", DbType.String, If(be.Observacion, ""))

                            ' The transaction commits and the id is returned only when exactly one
                            ' row was inserted. Any other count falls through to the rollback.
                            If db.ExecuteNonQuery(oCmd, tr) = 1 Then

                                tr.Commit()
                                Return iddistribucion

                            End If

                        End If

                    End If

                    ' Reached when the audit header could not be created, the audit movement
                    ' failed, or the insert count was not 1.
                    tr.Rollback()
                    Return 0

                Catch ex As Exception

                    ' The transaction is rolled back before rethrowing, and the outer catch wraps
                    ' the message a second time.
                    tr.Rollback()
                    Throw New Exception(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function 'nuevo

    ''' <summary>
    ''' Links a kardex document to an order by inserting a detail row. It records audit movement
    ''' type 2 on the order's audit header, and returns True only when the insert succeeds.
    ''' </summary>
    Public Shared Function actualizaOD(iddistribucion As Integer, idkardex As Integer) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand
        Dim idauditoria As Integer
        Dim ODAnterior As OrdenDistribucion_BE
        ODAnterior = OrdenDistribucion_DAO.obtenerCabecera(iddistribucion)

        Try

            Dim query As String

            ' The audit id is read outside the transaction. It stays 0 when no header matches the
            ' id and company.
            query = "select idauditoria from INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA " & _
                            "where iddistribucion=" & iddistribucion & _
                            " and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa")


            oCmd = db.GetSqlStringCommand(query)
            oCmd.CommandTimeout = 100000000

            Using dr As DbDataReader = db.ExecuteReader(oCmd)

                If dr.HasRows Then

                    While dr.Read()

                        ' Assigning a NULL idauditoria to the Integer throws here, and the outer
                        ' catch rethrows that as a plain Exception.
                        idauditoria = dr("idauditoria")

                    End While

                End If

            End Using

            oCmd.Dispose()

            query = ""

            Using cn As DbConnection = db.CreateConnection()

                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()

                Try

                    ' When the header has no audit id, a new audit header is created under the
                    ' detail table's name. That id is not written back to the order header.
                    If idauditoria = 0 Then
                        idauditoria = Auditoria_DAO.Nuevo("INVENTARIOS_ORDEN_DISTRIBUCION_DETALLE", tr)
                    End If

                    If idauditoria > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, "NUEVO DOCUMENTO RELACIONADO A OD", tr) Then

                            query = "INSERT INTO INVENTARIOS_ORDEN_DISTRIBUCION_DETALLE " & _
                                    "(IDDISTRIBUCION,IDKARDEX,IDEMPRESA) " & _
                                    "VALUES(" & iddistribucion & _
                                    "," & idkardex & _
                                    "," & System.Configuration.ConfigurationManager.AppSettings("idempresa") & _
                                    ") "

                            oCmd = db.GetSqlStringCommand(query)
                            oCmd.CommandTimeout = 100000000

                            ' The transaction commits and True is returned only when exactly one
                            ' detail row was inserted.
                            If db.ExecuteNonQuery(oCmd, tr) = 1 Then

                                tr.Commit()
                                Return True

                            End If

                        End If

                    End If

                    tr.Rollback()
                    Return False

                Catch ex As Exception

                    tr.Rollback()
                    Throw New Exception(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Approves the order for logistics by setting flag_logistica to 'S' and recording audit
    ''' movement type 7 "APROBACION DE LOGISTICA".
    ''' </summary>
    Public Shared Function aprobacionLogisticaOD(idDistribucion As Integer) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim query As String
        Dim idauditoria As Integer
        Dim salida As Boolean = False

        Try

            ' Only the audit id is fetched, on its own connection and before the transaction
            ' starts.
            query = "select idauditoria from INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA where iddistribucion=" & idDistribucion & _
                            " and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa")

            Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

            oCmd = db.GetSqlStringCommand(query)
            oCmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(oCmd)

                If dr.HasRows Then

                    While dr.Read()

                        idauditoria = dr("idauditoria")

                    End While

                End If

                dr.Close()

            End Using

            oCmd.Dispose()

            Using cn As DbConnection = db.CreateConnection()

                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()

                Try

                    ' Unlike nuevo, an idauditoria of 0 is passed to Nuevo_Movimientos as it is,
                    ' and no audit header is created. If the call returns False, neither Commit
                    ' nor Rollback runs: salida stays False, and the open transaction is discarded
                    ' when the connection is disposed.
                    If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 7, "APROBACION DE LOGISTICA", tr) Then

                        query = "update INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA " & _
                                "set flag_logistica='S' " & _
                                "where iddistribucion=" & idDistribucion & _
                                " and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa")


                        oCmd = db.GetSqlStringCommand(query)
                        oCmd.CommandTimeout = 100000000

                        ' The update must touch exactly one row, matched on id and company, before
                        ' the transaction commits.
                        If db.ExecuteNonQuery(oCmd, tr) = 1 Then

                            tr.Commit()
                            salida = True
                        Else

                            tr.Rollback()
                            salida = False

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

        Return salida

    End Function

    ''' <summary>
    ''' Marks the cheques checked in the table as transferred and stamps their bank and account. All
    ''' updates go out as one batched command, with no transaction and no audit entry. Exceptions
    ''' reach the caller unwrapped.
    ''' </summary>
    Public Shared Function transferenciaCheques(TBCheques As DataTable) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand

        Dim query As String = ""
        Dim salida As Boolean = False
        Dim indice As Integer = 0
        ' Only rows whose ok column is 'S' are used. The table must have ok, codigo_banco,
        ' cuenta_banco and idcheque columns.
        Dim filas As DataRow() = TBCheques.Select("ok='S'")

        For Each drw As DataRow In filas

            ' Each row gets its own UPDATE, with parameter names suffixed by the row's position.
            ' Example: two rows produce @codigo_banco0, @cuenta_banco0, @idcheque0 and
            ' @codigo_banco1, @cuenta_banco1, @idcheque1. When no rows are selected, the command
            ' text stays empty.
            query = query & " update cheques_recibidos set flag_transferido = 'S', codigo_banco=@codigo_banco" & indice & ", cuenta_banco=@cuenta_banco" & indice & " where idcheque=@idcheque" & indice & " "
            indice += 1

        Next

        oCmd = db.GetSqlStringCommand(query)
        oCmd.CommandTimeout = 100000000

        ' The second loop walks the same array in the same order, so each suffix matches the
        ' statement built above. Reordering either loop would bind values to the wrong cheque.
        indice = 0
        For Each drw As DataRow In filas

            db.AddInParameter(oCmd, "@codigo_banco" & indice, DbType.String, drw("codigo_banco").ToString())
            db.AddInParameter(oCmd, "@cuenta_banco" & indice, DbType.String, drw("cuenta_banco").ToString())
            ' idcheque is sent as a string, and SQL Server converts it when comparing it with the
            ' column.
            db.AddInParameter(oCmd, "@idcheque" & indice, DbType.String, drw("idcheque").ToString())
            indice += 1

        Next

        ' ExecuteNonQuery returns the affected-row count summed over the whole batch, so success
        ' requires the total to equal the number of selected rows. In the two-row example, an
        ' idcheque that matches nothing gives 1 and the result False, but the other update has
        ' already been applied.
        If db.ExecuteNonQuery(oCmd) = filas.Length Then

            salida = True

        End If

        Return salida
    End Function

    ''' <summary>
    ''' Approves the order for treasury. It creates or updates the sale-closing voucher, then sets
    ''' state '15' and flag_tesoreria 'S', and stores the voucher id in the header's idvoucher
    ''' column.
    ''' </summary>
    Public Shared Function aprobacionTesoreriaOD(idDistribucion As Integer, BE_vou As Voucher_BE) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim query As String
        Dim idauditoria As Integer
        Dim salida As Boolean = False
        Dim idVoucherCierreVenta As Integer

        Try

            'creo el voucher de cierre de venta

            If BE_vou.IdVoucher = 0 Then
                ' The voucher is written before the transaction exists, with Nothing passed as the
                ' transaction. It is therefore not undone if the header update rolls back later.
                idVoucherCierreVenta = Voucher_DAO.Nuevo(BE_vou, Nothing)
            Else
                idVoucherCierreVenta = BE_vou.IdVoucher
                ' When the voucher already has an id, it is updated in place and that id is
                ' reused.
                Voucher_DAO.Actualiza(BE_vou)
            End If


            query = "select idauditoria from INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA where iddistribucion=" & idDistribucion & _
                            " and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa")

            Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

            oCmd = db.GetSqlStringCommand(query)
            oCmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(oCmd)

                If dr.HasRows Then

                    While dr.Read()

                        idauditoria = dr("idauditoria")

                    End While

                End If

                dr.Close()

            End Using

            oCmd.Dispose()

            Using cn As DbConnection = db.CreateConnection()

                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()

                Try

                    ' Audit handling works as in aprobacionLogisticaOD: no audit header is created
                    ' when idauditoria is 0, and a False result leaves salida False without an
                    ' explicit rollback.
                    If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 7, "OD APROBADA", tr) Then

                        query = "update INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA " & _
                                "set codigo_estado='15', flag_tesoreria='S',idvoucher='" & idVoucherCierreVenta & "'" & _
                                " where iddistribucion=" & idDistribucion & _
                                " and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa")


                        oCmd = db.GetSqlStringCommand(query)
                        oCmd.CommandTimeout = 100000000

                        If db.ExecuteNonQuery(oCmd, tr) = 1 Then

                            tr.Commit()
                            salida = True

                        Else

                            tr.Rollback()
                            salida = False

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

        Return salida

    End Function

    ''' <summary>
    ''' Moves a kardex document from one order to another by rewriting
    ''' cabecera_kardex.iddistribucion. The audit movement is recorded on the old order's audit
    ''' header, with the new order id in its text.
    ''' </summary>
    Public Shared Function actualizaKardexConNuevaOD(idDistribucion_antigua As Integer, idDistribucion_nueva As Integer, idKardex As Integer, flagActualizaOD As String) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim query As String
        Dim idauditoria As Integer
        Dim salida As Boolean = False

        Try

            query = "select idauditoria from INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA where iddistribucion=" & idDistribucion_antigua & _
                            " and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa")

            Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

            oCmd = db.GetSqlStringCommand(query)
            oCmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(oCmd)

                If dr.HasRows Then

                    While dr.Read()

                        idauditoria = dr("idauditoria")

                    End While

                End If

                dr.Close()

            End Using

            oCmd.Dispose()

            Using cn As DbConnection = db.CreateConnection()

                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()

                Try

                    If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, "TRANSFERENCIA DE DOCUMENTO A OD:" & idDistribucion_nueva, tr) Then

                        query = "update cabecera_kardex " & _
                                "set iddistribucion=" & idDistribucion_nueva & _
                                " where idkardex=" & idKardex & " and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa")

                        oCmd = db.GetSqlStringCommand(query)
                        oCmd.CommandTimeout = 100000000

                        ' Any positive count commits, unlike the header updates, which require
                        ' exactly one row.
                        If db.ExecuteNonQuery(oCmd, tr) >= 1 Then

                            tr.Commit()
                            salida = True

                        Else

                            tr.Rollback()
                            salida = False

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

        Return salida

    End Function

    ''' <summary>
    ''' Reopens an order by setting both approval flags back to 'N' and the state back to '06', the
    ''' values nuevo starts with. The idvoucher written by aprobacionTesoreriaOD and any liquidation
    ''' fields are left unchanged.
    ''' </summary>
    Public Shared Function activarOD(idDistribucion As Integer) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim query As String
        Dim idauditoria As Integer
        Dim salida As Boolean = False

        Try

            query = "select idauditoria from INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA where iddistribucion=" & idDistribucion & _
                            " and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa")

            Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

            oCmd = db.GetSqlStringCommand(query)
            oCmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(oCmd)

                If dr.HasRows Then

                    While dr.Read()

                        idauditoria = dr("idauditoria")

                    End While

                End If

                dr.Close()

            End Using

            oCmd.Dispose()

            Using cn As DbConnection = db.CreateConnection()

                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()

                Try

                    If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 7, "ACTIVACIÓN OD", tr) Then

                        query = "update INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA " & _
                                "set flag_logistica='N',flag_tesoreria='N',codigo_estado='06' " & _
                                "where iddistribucion=" & idDistribucion & _
                                " and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa")


                        oCmd = db.GetSqlStringCommand(query)
                        oCmd.CommandTimeout = 100000000

                        If db.ExecuteNonQuery(oCmd, tr) = 1 Then

                            tr.Commit()
                            salida = True

                        Else

                            tr.Rollback()
                            salida = False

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

        Return salida

    End Function

    ''' <summary>
    ''' Returns an empty DataSet whose single table, LIQUIDACION_VENTAS, has the column layout the
    ''' sales liquidation report binds to. The caller fills the rows.
    ''' </summary>
    Public Shared Function RPTLiquidacionVenta() As DataSet

        ' A SELECT of typed constants with no FROM returns one row whose column types come from
        ' the CASTs and from GETDATE. producto and codigo_producto appear twice, so the data
        ' adapter names the second copies producto1 and codigo_producto1.
        Dim query As String = "select CAST('' AS VARCHAR) as numero_documento" & _
                              ",CAST('' AS VARCHAR) as empresa_rs" & _
                              ",CAST('' AS VARCHAR) as empresa_ruc " & _
                              " ,CAST('' AS VARCHAR) as tipo_documento " & _
                              " ,CAST('' AS VARCHAR) as persona " & _
                              " ,GETDATE() as fecha_emision" & _
                              ",GETDATE() as fecha_distribucion " & _
                              " ,CAST('' AS VARCHAR) as vendedor" & _
                              ",CAST('' AS VARCHAR) as codigo_producto" & _
                              ",CAST(0 AS INT) as cantidad" & _
                              ",CAST(0 AS INT) as iddistribucion " & _
                              ",CAST('' AS VARCHAR) as producto " & _
                                ",CAST('' AS VARCHAR) as tipo_movimiento " & _
                                ",CAST('' AS VARCHAR) as categoria  " & _
                                ",CAST('' AS VARCHAR) as nombre  " & _
                                ",CAST('' AS VARCHAR) as producto  " & _
                                ",CAST('' AS VARCHAR) as codigo_producto  " & _
                                ",CAST('' AS VARCHAR) as linea  " & _
                                ",CAST('' AS VARCHAR) as sublinea " & _
                                ",CAST('' AS VARCHAR) as unidad_medida " & _
                                ",CAST(0 as int) as botellas " & _
                                ",CAST(0 as int) as cajas" & _
                                ",CAST('' as VARCHAR) as codigo_unimed " & _
                                ",CAST('' as VARCHAR) as forma_pago " & _
                                ",CAST(0 as decimal) as precio_unitario " & _
                                ",CAST(0 as decimal) as contado_importe_subtotal_item " & _
                                ",CAST(0 as decimal) as contado_importe_impuesto_item " & _
                                ",CAST(0 as decimal) as contado_importe_total_item " & _
                                ",CAST(0 as decimal) as credito_precio_unitario " & _
                                ",CAST(0 as decimal) as credito_importe_subtotal_item " & _
                                ",CAST(0 as decimal) as credito_importe_impuesto_item " & _
                                ",CAST(0 as decimal) as credito_importe_total_item " & _
                                ",CAST(0 as decimal) as Promocion_importe_total_item " & _
                                ",CAST(0 as int) as cajas_contado " & _
                                ",CAST(0 as int) as botellas_contado " & _
                                ",CAST(0 as int) as cajas_credito " & _
                                ",CAST(0 as int) as botellas_credito " & _
                                ",CAST(0 as int) as cajas_promocion " & _
                                ",CAST(0 as int) as botellas_promocion " & _
                                ",CAST(0 as decimal) as importe_contado " & _
                                ",CAST(0 as decimal) as importe_credito " & _
                                ",CAST(0 as decimal) as importe_promocion " & _
                                ",CAST(0 as decimal) as total_liquidacion " & _
                                ",CAST(0 as decimal) as total_cobranza " & _
                                ",CAST(0 as decimal) as importe_cobranza " & _
                                ",CAST('' as VARCHAR) as numero_documento_venta " & _
                                ",CAST('' as VARCHAR) as zona " & _
                                ",CAST('' as VARCHAR) as observacion "

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        Dim ds As New DataSet

        Try

            oCmd.CommandTimeout = 100000000

            ds = db.ExecuteDataSet(oCmd)
            ' Clear removes the placeholder row and AcceptChanges leaves no pending changes, so
            ' only the schema remains. The rename replaces the adapter's default table name so the
            ' report can bind by name.
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()

            ds.Tables(0).TableName = "LIQUIDACION_VENTAS"

            Return ds

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Uses the same empty-schema technique for the table ANALISIS_LIQUIDACION, with single amount
    ''' columns instead of the contado and credito split. producto and codigo_producto are again
    ''' duplicated and come back as producto1 and codigo_producto1.
    ''' </summary>
    Public Shared Function RPTLiquidacionComodato() As DataSet

        Dim query As String = "select CAST('' AS VARCHAR) as numero_documento" & _
                              ",CAST('' AS VARCHAR) as empresa_rs" & _
                              ",CAST('' AS VARCHAR) as empresa_ruc " & _
                              " ,CAST('' AS VARCHAR) as tipo_documento " & _
                              " ,CAST('' AS VARCHAR) as persona " & _
                              " ,GETDATE() as fecha_emision" & _
                              ",GETDATE() as fecha_distribucion " & _
                              " ,CAST('' AS VARCHAR) as vendedor" & _
                              ",CAST('' AS VARCHAR) as codigo_producto" & _
                              ",CAST(0 AS INT) as cantidad" & _
                              ",CAST(0 AS INT) as iddistribucion " & _
                              ",CAST('' AS VARCHAR) as producto " & _
                                ",CAST('' AS VARCHAR) as tipo_movimiento " & _
                                ",CAST('' AS VARCHAR) as categoria  " & _
                                ",CAST('' AS VARCHAR) as nombre  " & _
                                ",CAST('' AS VARCHAR) as producto  " & _
                                ",CAST('' AS VARCHAR) as codigo_producto  " & _
                                ",CAST('' AS VARCHAR) as linea  " & _
                                ",CAST('' AS VARCHAR) as sublinea " & _
                                ",CAST('' AS VARCHAR) as unidad_medida " & _
                                ",CAST(0 as int) as botellas " & _
                                ",CAST(0 as int) as cajas" & _
                                ",CAST('' as VARCHAR) as codigo_unimed " & _
                                ",CAST('' as VARCHAR) as forma_pago " & _
                                ",CAST(0 as decimal) as precio_unitario " & _
                                ",CAST(0 as decimal) as importe_subtotal_item " & _
                                ",CAST(0 as decimal) as importe_impuesto_item " & _
                                ",CAST(0 as decimal) as importe_total_item "


        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        Dim ds As New DataSet

        Try

            oCmd.CommandTimeout = 100000000

            ds = db.ExecuteDataSet(oCmd)
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()

            ds.Tables(0).TableName = "ANALISIS_LIQUIDACION"

            Return ds

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Returns print rows for an order's liquidation: one per item line of the order's documents
    ''' not in state '05'. When flag_reparto is "N", collection receipts from movimiento_documento
    ''' are appended.
    ''' </summary>
    Public Shared Function LiquidacionVentaPrint(iddistribucion As Integer, flag_reparto As String) As DataTable

        ' The first SELECT fixes the result's column names and order. importe_cobranza and
        ' numero_documento_venta are placeholders here and carry values only in receipt rows.
        Dim query As String = "(select c.abreviado as tipo_documento" & _
                                ",fecha_documento as fecha_emision" & _
                                ",dbo.formatnum(a.numero_documento,'000000') as numero_documento " & _
                                " ,b.precio_unitario " & _
                                " ,a.nombre " & _
                                " ,b.importe_impuesto " & _
                                " ,b.importe_subtotal " & _
                                ",b.importe_total " & _
                                ",d.codigo_producto " & _
                                ",d.producto " & _
                                ",e.abreviado as unidad_medida " & _
                                ",b.cantidad " & _
                                ",f.categoria,d.codigo_unimed,g.abreviado as forma_pago " & _
                                ",producto2 " & _
                                ",0.0 as importe_cobranza " & _
                                ",'' as numero_documento_venta" & _
                                " from cabecera_documento a" & _
                                " left join detalle_documento b on a.idtransaccion = b.idtransaccion" & _
                                " left join documentos c on a.codigo_documento = c.codigo_documento" & _
                                " left join productos d on b.codigo_producto=d.codigo_producto" & _
                                " left join m_unidadmedida e on d.codigo_unimed = e.codigo_unimed" & _
                                " left join m_familia_categorias f on d.codigo_categoria=f.codigo_categoria" & _
                                " left join m_formapago g on a.codigo_forpag = g.codigo_forpag" & _
                                " where a.codigo_estado<>'05' and  a.iddistribucion=" & iddistribucion & _
                                " and a.idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & _
                                " ) "

        ' Only this branch adds ORDER BY, so with any other flag_reparto the rows have no defined
        ' order. Both SELECTs must keep the same 18 columns in the same order.
        ' documento_referencia_venta comes back under the name numero_documento_venta, and UNION
        ' merges identical rows. Example: reference '000123' shows as 'RC 000123', and
        ' importe_cobranza sums that transaction's amounts for that date and reference.
        If flag_reparto = "N" Then
            query += " union (select 'RC' as tipo_documento " & _
            ",a.fecha as fecha_emision    " & _
            ",'RC '+a.documento_referencia as numero_documento   " & _
            ",0 as precio_unitario           " & _
            ",b.nombre " & _
            ",0 as importe_impuesto   " & _
            ",0 as importe_subtotal  " & _
            ",0 as importe_total " & _
            ",'' as codigo_producto  " & _
            ",'' as producto  " & _
            ",'' as unidad_medida  " & _
            ",0 as cantidad  " & _
            ",'' as categoria ,'' as codigo_unimed ,'' as forma_pago  " & _
            ",'' producto2 " & _
            ",sum(a.importe) as importe_cobranza " & _
            ",documento_referencia_venta = (select  bx.abreviado + ' ' + dbo.formatnum(ax.numero_serie,'000') + ' - ' + dbo.formatnum(numero_documento,'000000') from cabecera_documento ax left join documentos bx on ax.codigo_documento = bx.codigo_documento  where ax.idtransaccion=a.idtransaccion)" & _
            " from movimiento_documento a" & _
            " left join cabecera_documento b on a.idtransaccion=b.idtransaccion " & _
            " where a.codigo_estado<>'05' and  a.iddistribucion=" & iddistribucion & " and a.idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & _
            " group by a.idtransaccion,a.fecha,a.documento_referencia,b.nombre" & ")" & _
             " order by fecha_emision,numero_documento,codigo_producto asc "
        End If

        ' The query text differs by flag_reparto only in the appended UNION; the execution path is
        ' the same for both.
        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        Try
            oCmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(oCmd).Tables(0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Returns the per-product liquidation for an order: one row per product on its documents not
    ''' in state '05'. Quantities and totals are split by the payment codes '001', '002' and '003'
    ''' into the contado, credito and promocion columns, and importe_promocion is always 0.
    ''' </summary>
    Public Shared Function liquidacionReparto(iddistribucion As Integer) As DataTable

        ' Each split column is a correlated subquery over all the order's documents for that
        ' product and payment code, and ISNULL turns a missing match into 0. Example: 3 units on a
        ' '001' document and 2 on a '002' document give cantidad_contado 3, cantidad_credito 2 and
        ' cantidad_promocion 0. The subqueries do not filter by idempresa; only the outer query
        ' does. Rows are sorted by the expression Producto_DAO.OrdenCodigoBarras returns, then by
        ' product code.
        Dim query As String = "select b.codigo_producto " & _
                                ",d.producto " & _
                                ",e.abreviado as unidad_medida " & _
                                ",codigo_unimed=isnull(d.codigo_unimed,'') " & _
                                ",cantidad_contado=isnull((select sum(cantidad) from cabecera_documento ax left join detalle_documento bx on ax.idtransaccion=bx.idtransaccion where ax.codigo_forpag='001' and ax.codigo_estado<>'05' and  ax.iddistribucion=" & iddistribucion & " and bx.codigo_producto=b.codigo_producto),0)" & _
                                ",cantidad_credito=isnull((select sum(cantidad) from cabecera_documento ax left join detalle_documento bx on ax.idtransaccion=bx.idtransaccion where ax.codigo_forpag='002' and ax.codigo_estado<>'05' and  ax.iddistribucion=" & iddistribucion & " and bx.codigo_producto=b.codigo_producto),0)" & _
                                ",cantidad_promocion=isnull((select sum(cantidad) from cabecera_documento ax left join detalle_documento bx on ax.idtransaccion=bx.idtransaccion where ax.codigo_forpag='003' and ax.codigo_estado<>'05' and ax.codigo_estado<>'05' and  ax.iddistribucion=" & iddistribucion & " and bx.codigo_producto=b.codigo_producto),0)" & _
                                ",importe_contado=isnull((select sum(bx.importe_total) from cabecera_documento ax left join detalle_documento bx on ax.idtransaccion=bx.idtransaccion where ax.codigo_forpag='001' and ax.codigo_estado<>'05' and  ax.iddistribucion=" & iddistribucion & " and bx.codigo_producto=b.codigo_producto),0)" & _
                                ",importe_credito=isnull((select sum(bx.importe_total) from cabecera_documento ax left join detalle_documento bx on ax.idtransaccion=bx.idtransaccion where ax.codigo_forpag='002' and ax.codigo_estado<>'05' and  ax.iddistribucion=" & iddistribucion & " and bx.codigo_producto=b.codigo_producto),0)" & _
                                ",importe_promocion=0" & _
                                ",d.producto2 ,d.codigo_barras" & _
                                " from cabecera_documento a left join detalle_documento b on a.idtransaccion = b.idtransaccion" & _
                                " left join documentos c on a.codigo_documento = c.codigo_documento" & _
                                " left join productos d on b.codigo_producto=d.codigo_producto" & _
                                " left join m_unidadmedida e on d.codigo_unimed = e.codigo_unimed" & _
                                " left join m_familia_categorias f on d.codigo_categoria=f.codigo_categoria" & _
                                " left join m_marcas i on d.codigo_marca=i.codigo_marca" & _
                                " where a.codigo_estado<>'05' and  a.iddistribucion=" & iddistribucion & _
                                " and a.idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & _
                                " group by b.codigo_producto ,d.producto ,e.abreviado ,d.codigo_unimed ,d.producto2 ,i.marca ,d.codigo_barras order by " & Producto_DAO.OrdenCodigoBarras("d.codigo_barras") & ",b.codigo_producto asc "

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        Try
            oCmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(oCmd).Tables(0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Works like liquidacionReparto but also groups by unit price and document type, with no ORDER
    ''' BY. The subqueries still match on product only, so every row of a product repeats the
    ''' product-wide totals. Example: one product sold at two prices gives two rows with the same
    ''' cantidad_contado.
    ''' </summary>
    Public Shared Function liquidacionRepartoDetallado(iddistribucion As Integer) As DataTable

        Dim query As String = "select c.abreviado as tipo_documento " & _
                                ",b.codigo_producto " & _
                                ",d.producto " & _
                                ",e.abreviado as unidad_medida " & _
                                ",d.codigo_unimed " & _
                                ",cantidad_contado=isnull((select sum(cantidad) from cabecera_documento ax left join detalle_documento bx on ax.idtransaccion=bx.idtransaccion where ax.codigo_forpag='001' and ax.codigo_estado<>'05' and  ax.iddistribucion=" & iddistribucion & " and bx.codigo_producto=b.codigo_producto),0)" & _
                                ",cantidad_credito=isnull((select sum(cantidad) from cabecera_documento ax left join detalle_documento bx on ax.idtransaccion=bx.idtransaccion where ax.codigo_forpag='002' and ax.codigo_estado<>'05' and  ax.iddistribucion=" & iddistribucion & " and bx.codigo_producto=b.codigo_producto),0)" & _
                                ",cantidad_promocion=isnull((select sum(cantidad) from cabecera_documento ax left join detalle_documento bx on ax.idtransaccion=bx.idtransaccion where ax.codigo_forpag='003' and ax.codigo_estado<>'05' and  ax.iddistribucion=" & iddistribucion & " and bx.codigo_producto=b.codigo_producto),0)" & _
                                ",importe_contado=isnull((select sum(bx.importe_total) from cabecera_documento ax left join detalle_documento bx on ax.idtransaccion=bx.idtransaccion where ax.codigo_forpag='001' and ax.codigo_estado<>'05' and  ax.iddistribucion=" & iddistribucion & " and bx.codigo_producto=b.codigo_producto),0)" & _
                                ",importe_credito=isnull((select sum(bx.importe_total) from cabecera_documento ax left join detalle_documento bx on ax.idtransaccion=bx.idtransaccion where ax.codigo_forpag='002' and ax.codigo_estado<>'05' and  ax.iddistribucion=" & iddistribucion & " and bx.codigo_producto=b.codigo_producto),0)" & _
                                ",importe_promocion=0" & _
                                ",b.precio_unitario" & _
                                " from cabecera_documento a left join detalle_documento b on a.idtransaccion = b.idtransaccion" & _
                                " left join documentos c on a.codigo_documento = c.codigo_documento" & _
                                " left join productos d on b.codigo_producto=d.codigo_producto" & _
                                " left join m_unidadmedida e on d.codigo_unimed = e.codigo_unimed" & _
                                " left join m_familia_categorias f on d.codigo_categoria=f.codigo_categoria" & _
                                " where a.codigo_estado<>'05' and  a.iddistribucion=" & iddistribucion & _
                                " and a.idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & _
                                " group by b.codigo_producto ,d.producto ,b.precio_unitario ,e.abreviado ,d.codigo_unimed ,c.abreviado "

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        Try
            oCmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(oCmd).Tables(0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Updates the editable header fields inside a transaction, with audit movement type 2
    ''' "MODIFICACION". No return type is declared, so the True or False result comes back as
    ''' Object.
    ''' </summary>
    Public Shared Function actualizar(be As OrdenDistribucion_BE)

        Dim query As String = ""
        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)

        Try

            Using cn As DbConnection = db.CreateConnection()

                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()

                Try

                    ' A new audit header is created when Idauditoria is 0 and stored both in be
                    ' and in the header's idauditoria column.
                    If be.Idauditoria = 0 Then

                        be.Idauditoria = Auditoria_DAO.Nuevo("INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA", tr)

                    End If

                    If be.Idauditoria > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(be.Idauditoria, 2, "MODIFICACION", tr) Then

                            ' Unlike nuevo, Idzona is written as it is, so 0 is stored as 0 rather
                            ' than NULL. The WHERE matches on iddistribucion alone, and the
                            ' observations go through @observaciones.
                            query = "UPDATE  INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA SET " & _
                                    " [fecha_emision] = '" & Definiciones.MiFecha(be.Fecha_emision) & _
                                    "',[idvendedor] =  " & be.Idvendedor & _
                                    ",[observaciones] =  @observaciones" & _
                                    " ,[idauditoria] =  " & be.Idauditoria & _
                                    ",[idpersona] =  " & be.Idpersona & _
                                    " ,[idzona] = " & be.Idzona & _
                                    " where iddistribucion=" & be.Iddistribucion

                            oCmd = db.GetSqlStringCommand(query)
                            oCmd.CommandTimeout = 100000000
                            db.AddInParameter(oCmd, "@observaciones", DbType.String, If(be.Observacion, ""))

                            ' Exactly one updated row is required to commit. Any other count rolls
                            ' back and returns False.
                            If db.ExecuteNonQuery(oCmd, tr) = 1 Then

                                tr.Commit()
                                Return True

                            End If

                        End If

                    End If

                    tr.Rollback()
                    Return False

                Catch ex As Exception

                    tr.Rollback()
                    Throw New Exception(ex.Message)

                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Records the cash liquidation. It creates the liquidation voucher and a bank movement inside
    ''' the transaction, then writes the totals, movement id, today's date, caja and bank fields to
    ''' the header. The result is an Object holding True or False.
    ''' </summary>
    Public Shared Function actualizaCaja(be As OrdenDistribucion_BE, BEmov As Movimiento_Cuenta_Banco_BE, BEVou As Voucher_BE)

        Dim query As String = ""
        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim idMovimiento As Integer

        Try

            Using cn As DbConnection = db.CreateConnection()

                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()

                Try

                    If be.Idauditoria = 0 Then

                        be.Idauditoria = Auditoria_DAO.Nuevo("INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA", tr)

                    End If

                    If be.Idauditoria > 0 Then

                        ' The new voucher id is stored in be.Idvoucher_liquidacion before the
                        ' update reads it through @idvoucher_liquidacion, so this order of steps
                        ' must be kept.
                        If Auditoria_DAO.Nuevo_Movimientos(be.Idauditoria, 2, "INGRESO A CAJA", tr) Then

                            'CREO EL VOUCHER
                            be.Idvoucher_liquidacion = Voucher_DAO.Nuevo(BEVou, tr)

                            'AGREGO MOVIMIENTOS

                            idMovimiento = Movimiento_Cuenta_Banco_DAO.Nuevo(BEmov, tr)

                            ' A movement id of 0 or less skips the header update and rolls
                            ' everything back, including the voucher.
                            If idMovimiento > 0 Then

                                ' fecha_liquidacion is set to the first eight MiFecha characters
                                ' of the current date and time. That is the same form
                                ' traerODLiquidacionCaja and resumenLiquidacionCajaDiario compare
                                ' against.
                                query = "UPDATE  INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA SET " & _
                                    " [total_efectivo] = '" & be.Total_efectivo & _
                                    "',[total_noefectivo] =  " & be.Total_noefectivo & _
                                    ",[por_rendir] =  '" & be.Por_rendir & _
                                    "' ,[idmovimiento] =  '" & idMovimiento & _
                                    "' ,[fecha_liquidacion] =  '" & Left(Definiciones.MiFecha(Now), 8) & _
                                    "' ,caja=@caja" & _
                                    " ,codigo_banco=@codigo_banco" & _
                                    " ,cuenta_banco=@cuenta_banco" & _
                                    " ,idvoucher_liquidacion=@idvoucher_liquidacion" & _
                                    " where iddistribucion=" & be.Iddistribucion


                                oCmd = db.GetSqlStringCommand(query)
                                oCmd.CommandTimeout = 100000000
                                db.AddInParameter(oCmd, "@caja", DbType.String, If(be.Caja, ""))
                                db.AddInParameter(oCmd, "@codigo_banco", DbType.String, If(be.Codigo_banco, ""))
                                db.AddInParameter(oCmd, "@cuenta_banco", DbType.String, If(be.Cuenta_banco, ""))
                                db.AddInParameter(oCmd, "@idvoucher_liquidacion", DbType.Int32, be.Idvoucher_liquidacion)

                                If db.ExecuteNonQuery(oCmd, tr) = 1 Then

                                    tr.Commit()
                                    Return True

                                End If

                            End If

                        End If

                    End If

                    tr.Rollback()
                    Return False

                Catch ex As Exception

                    tr.Rollback()
                    Throw New Exception(ex.Message)

                End Try

            End Using

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Returns the cheques registered against an order for the configured company.
    ''' </summary>
    Public Shared Function chequesRecibios(iddistribucion As Integer) As DataTable

        Dim query As String = "SELECT [idcheque] ,[idempresa],[banco],[importe],[codigo_moneda],[fecha_emision],[fecha_pago],[flag_diferido],[idpersona] FROM [CHEQUES_RECIBIDOS] where iddistribucion=" & iddistribucion & _
            " and idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa")

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        Try
            oCmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(oCmd).Tables(0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Returns cheques still held: not yet transferred ('N' or null), with idtransferencia and
    ''' idvoucher equal to the arguments and NULL read as 0. Example: (0, 0) returns cheques linked
    ''' to neither a transfer nor a voucher.
    ''' </summary>
    Public Shared Function chequesEnCartera(idtransaccion As Integer, idvoucher As Integer) As DataTable

        Dim query As String = "SELECT [idcheque] ,[idempresa],[banco],[importe],[codigo_moneda],[fecha_emision],[fecha_pago],[flag_diferido],[idpersona],idtransferencia" & _
                                ",idvoucher" & _
                                ",flag_transferido" & _
                                ",codigo_banco" & _
                                ",cuenta_banco" & _
                                " FROM [CHEQUES_RECIBIDOS]" & _
                                " where isnull(idtransferencia,0)=@1" & _
                                " and isnull(idvoucher,0)=@2" & _
                                " and idempresa=@3" & _
                                " and isnull(flag_transferido,'N')='N'"

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        oCmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
        oCmd.Parameters("@1").Value = idtransaccion

        oCmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int))
        oCmd.Parameters("@2").Value = idvoucher

        oCmd.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.Int))
        ' The app setting is a string; it is converted to the Int parameter type when the command
        ' runs.
        oCmd.Parameters("@3").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")

        Try
            oCmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(oCmd).Tables(0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Creates or updates a liquidation in one transaction. The voucher, the cheque movement and
    ''' the cash movement are each inserted when their id is 0 and updated otherwise. The header is
    ''' then rewritten with state '15', and the order's cheque rows are replaced by be.Cheques.
    ''' </summary>
    Public Shared Function actualizaCajaActualizaBanco(be As OrdenDistribucion_BE, BEmov As Movimiento_Cuenta_Banco_BE, BEMovCheques As Movimiento_Cuenta_Banco_BE, BEvou As Voucher_BE)

        Dim query As String = ""
        Dim queryInsertCheques As String = ""
        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim idMovmiento As Integer, idMovimientoCheques As Integer, idVoucherLiquidacion As Integer
        Dim CHEQUEBE As New OrdenDistribucion_BE.ChequesBE
        Dim indiceCheque As Integer = 0

        Try

            Using cn As DbConnection = db.CreateConnection()

                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()

                Try

                    If be.Idauditoria = 0 Then

                        be.Idauditoria = Auditoria_DAO.Nuevo("INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA", tr)

                    End If

                    If be.Idauditoria > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(be.Idauditoria, 2, "ACTUALIZA INGRESO A CAJA", tr) Then

                            ' Voucher_DAO.Actualiza receives tr here, unlike in
                            ' aprobacionTesoreriaOD, so the voucher change rolls back together
                            ' with the rest.
                            If BEvou.IdVoucher = 0 Then
                                'CREO EL VOUCHER
                                idVoucherLiquidacion = Voucher_DAO.Nuevo(BEvou, tr)

                            Else

                                idVoucherLiquidacion = BEvou.IdVoucher
                                Voucher_DAO.Actualiza(BEvou, tr)

                            End If

                            ' A new cheque movement id is copied into be.Idmovimiento_cheques.
                            ' When the movement is updated instead, be's existing value is
                            ' written, so the caller must have set it.
                            If BEMovCheques.Movimiento = 0 Then

                                idMovimientoCheques = Movimiento_Cuenta_Banco_DAO.Nuevo(BEMovCheques, tr)
                                be.Idmovimiento_cheques = idMovimientoCheques

                            Else

                                Movimiento_Cuenta_Banco_DAO.Actualiza(BEMovCheques, tr)

                            End If

                            'AGREGO MOVIMIENTOS
                            If BEmov.Movimiento = 0 Then
                                idMovmiento = Movimiento_Cuenta_Banco_DAO.Nuevo(BEmov, tr)
                            Else
                                idMovmiento = BEmov.Movimiento
                                Movimiento_Cuenta_Banco_DAO.Actualiza(BEmov, tr)
                            End If

                            ' The id is positive both for a newly created movement and for an
                            ' existing BEmov.Movimiento that was updated.
                            If idMovmiento > 0 Then

                                ' fecha_liquidacion comes from be.Fecha_liquidacion, not from the
                                ' current date as in actualizaCaja, so the caller controls the
                                ' liquidation day.
                                query = "UPDATE  INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA SET " & _
                                    " [total_efectivo] = '" & be.Total_efectivo & _
                                    "',[total_noefectivo] =  '" & be.Total_noefectivo & _
                                    "',[por_rendir] =  '" & be.Por_rendir & _
                                    "' ,[idmovimiento] =  '" & idMovmiento & _
                                    "' ,[fecha_liquidacion] =  '" & Left(Definiciones.MiFecha(be.Fecha_liquidacion), 8) & _
                                    "' ,caja=@caja" & _
                                    " ,codigo_banco=@codigo_banco" & _
                                    " ,cuenta_banco=@cuenta_banco" & _
                                    " ,idvoucher_liquidacion='" & idVoucherLiquidacion & _
                                    "' ,importe_anticipo='" & be.Importe_anticipo & _
                                    "' ,codigo_estado='15'" & _
                                    " ,idmovimiento_cheques='" & be.Idmovimiento_cheques & _
                                    "' ,cuenta_banco_cheques=@cuenta_banco_cheques" & _
                                    " ,codigo_banco_cheques=@codigo_banco_cheques" & _
                                    " where iddistribucion='" & be.Iddistribucion & "'"


                                oCmd = db.GetSqlStringCommand(query)
                                oCmd.CommandTimeout = 100000000
                                db.AddInParameter(oCmd, "@caja", DbType.String, If(be.Caja, ""))
                                db.AddInParameter(oCmd, "@codigo_banco", DbType.String, If(be.Codigo_banco, ""))
                                db.AddInParameter(oCmd, "@cuenta_banco", DbType.String, If(be.Cuenta_banco, ""))
                                db.AddInParameter(oCmd, "@cuenta_banco_cheques", DbType.String, If(be.Cuenta_banco_cheques, ""))
                                db.AddInParameter(oCmd, "@codigo_banco_cheques", DbType.String, If(be.Codigo_banco_cheques, ""))


                                ' Any positive count continues to the cheque rows; a zero count
                                ' rolls back.
                                If db.ExecuteNonQuery(oCmd, tr) >= 1 Then

                                    oCmd.Dispose()

                                    'primero borramos todas las referencias de esta distribucion
                                    query = "delete from cheques_recibidos where iddistribucion='" & be.Iddistribucion & "' and idempresa =  '" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "';"

                                    ' Every cheque row of this order and company is deleted before
                                    ' reinserting, so be.Cheques must hold the complete list. The
                                    ' delete count is not checked. Columns the insert does not
                                    ' write, such as flag_transferido, codigo_banco, cuenta_banco
                                    ' and idvoucher, are not carried over to the new rows.
                                    oCmd = db.GetSqlStringCommand(query)
                                    oCmd.CommandTimeout = 100000000


                                    db.ExecuteNonQuery(oCmd, tr)

                                    oCmd.Dispose()

                                    If Not IsNothing(be.Cheques) Then
                                        For Each CHEQUEBE In be.Cheques

                                            ' One INSERT is built per cheque, with indexed
                                            ' parameters for banco, flag_diferido and
                                            ' codigo_moneda and the other values concatenated.
                                            ' Example: two cheques use @banco0 and @banco1,
                                            ' @flag_diferido0 and @flag_diferido1, and so on.
                                            queryInsertCheques = queryInsertCheques & " insert into cheques_recibidos (banco,idpersona,fecha_emision,fecha_pago,flag_diferido,iddistribucion,idempresa,importe,codigo_moneda) values(@banco" & indiceCheque & ",'" & CHEQUEBE.Idpersona & "','" & Left(Definiciones.MiFecha(CHEQUEBE.Fecha_pago), 8) & "','" & Left(Definiciones.MiFecha(CHEQUEBE.Fecha_pago), 8) & "',@flag_diferido" & indiceCheque & ",'" & be.Iddistribucion & "','" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "','" & CHEQUEBE.Importe & "',@codigo_moneda" & indiceCheque & "); "
                                            indiceCheque += 1

                                        Next
                                    End If

                                    If queryInsertCheques <> "" Then

                                        oCmd = db.GetSqlStringCommand(queryInsertCheques)
                                        oCmd.CommandTimeout = 100000000

                                        ' The second loop must walk be.Cheques in the same order
                                        ' as the first, so each index binds to its own statement.
                                        ' It runs only when the text is non-empty, which means
                                        ' be.Cheques is not Nothing.
                                        indiceCheque = 0
                                        For Each CHEQUEBE In be.Cheques

                                            db.AddInParameter(oCmd, "@banco" & indiceCheque, DbType.String, If(CHEQUEBE.Banco, ""))
                                            db.AddInParameter(oCmd, "@flag_diferido" & indiceCheque, DbType.String, If(CHEQUEBE.Flag_diferido, ""))
                                            db.AddInParameter(oCmd, "@codigo_moneda" & indiceCheque, DbType.String, If(CHEQUEBE.Codigo_moneda, ""))
                                            indiceCheque += 1

                                        Next

                                        ' The batch returns the total inserted count, and any
                                        ' positive value commits.
                                        If db.ExecuteNonQuery(oCmd, tr) >= 1 Then

                                            tr.Commit()
                                            Return True

                                        End If

                                    Else

                                        ' With no cheques to insert, the header update and the
                                        ' delete are committed on their own.
                                        tr.Commit()
                                        Return True

                                    End If

                                End If

                            End If

                        End If

                    End If

                    ' Reached when the audit step fails, the movement id is not positive, the
                    ' header update affects no rows, or the cheque insert reports none.
                    tr.Rollback()
                    Return False

                Catch ex As Exception

                    tr.Rollback()
                    Throw New Exception(ex.Message)

                End Try

            End Using


        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Returns an empty-schema DataSet, table liquidacion_caja, for the cash liquidation report.
    ''' persona is selected twice, so the second copy becomes persona1.
    ''' </summary>
    Public Shared Function RPTLiquidacionCaja() As DataSet

        Dim query As String = "SELECT GETDATE() AS fecha_emision,CAST('' AS VARCHAR) AS vendedor,CAST('' AS VARCHAR) AS od,CAST('' AS VARCHAR) AS caja,CAST('' AS VARCHAR) AS empresa,CAST('' AS VARCHAR) AS empresa_ruc,CAST(0.0 AS DECIMAL) AS total_liquidacion,CAST(0.0 AS DECIMAL) AS total_efectivo,CAST(0.0 AS DECIMAL) AS total_noefectivo,CAST(0.0 AS DECIMAL) AS total_anticipo,CAST(0.0 AS DECIMAL) AS por_rendir,cast('' as varchar) as persona,cast('' as varchar) as banco,cast('' as varchar) as persona,0.0 as importe,cast('' as varchar) as moneda,GETDATE() as cheque_fecha_emision,GETDATE() as cheque_fecha_pago,cast('' as varchar) as diferido"

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        Dim ds As New DataSet

        Try

            oCmd.CommandTimeout = 100000000

            ds = db.ExecuteDataSet(oCmd)
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()

            ds.Tables(0).TableName = "liquidacion_caja"

            Return ds

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Returns an empty-schema DataSet, table historial_liquidacion, whose amount columns are all
    ''' DECIMAL. The caller fills the rows.
    ''' </summary>
    Public Shared Function RPTHistorialLiquidacionCaja() As DataSet

        Dim query As String = "SELECT  CAST('' AS VARCHAR) AS empresa,CAST('' AS VARCHAR) AS empresa_ruc,CAST('' AS VARCHAR) AS vendedor,CAST('' AS VARCHAR) AS od,cast(0.0 as decimal) as total_liquidacion,CAST(0.0 AS DECIMAL) AS efectivo,CAST(0.0 AS DECIMAL) AS cheque,CAST(0.0 AS DECIMAL) AS anticipo,CAST(0.0 AS DECIMAL) As por_rendir,cast(0.0 as DECIMAL) as total"

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        Dim ds As New DataSet

        Try

            oCmd.CommandTimeout = 100000000

            ds = db.ExecuteDataSet(oCmd)
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()

            ds.Tables(0).TableName = "historial_liquidacion"

            Return ds

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Builds the daily cash summary for one bank and account: one row per order liquidated on
    ''' fecha, together with its seller.
    ''' </summary>
    Public Shared Function resumenLiquidacionCajaDiario(fecha As Date, codigo_banco As String, cuenta_banco As String) As DataTable

        ' EFECTIVO adds the advance, read as 0 when null, to total_efectivo; a null total_efectivo
        ' still makes EFECTIVO null. ADELANTOS sums importe_soles over non-cancelled voucher lines
        ' of account '122' for the seller's document id, counting D as positive and other lines as
        ' negative, then negates the sum. Example: D 100 and H 30 give 70, reported as -70. The
        ' WHERE on b drops sellers with no order, and a seller with two orders that day appears
        ' twice.
        Dim query As String = "select a.vendedor " & _
                              ",EFECTIVO=total_efectivo+isnull(importe_anticipo,0) " & _
                              ",CHEQUES=total_noefectivo " & _
                              ",REGULARIZACION=por_rendir " & _
                              ",ADELANTOS=(select saldo=((sum(importe_soles * case when bx.DH='D' then 1 else -1 end))*-1) " & _
                              "from cabecera_voucher ax inner join detalle_voucher bx on ax.idvoucher = bx.idvoucher " & _
                              "where ax.anio=@4 and cuenta='122' and analitico=a.DOCUMENTO_IDENTIDAD and anulado='N')" & _
                              " from clientes_vendedores a with (nolock)  " & _
                              "left join inventarios_orden_distribucion_cabecera b with (nolock) on a.idvendedor=b.idvendedor" & _
                              " where b.fecha_liquidacion=@1 and cuenta_banco=@2 and codigo_banco=@3"

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        oCmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
        ' This is the same eight-character date form actualizaCaja writes into fecha_liquidacion.
        ' Substring(0, 8) throws if MiFecha returns fewer than eight characters.
        oCmd.Parameters("@1").Value = Definiciones.MiFecha(fecha).Substring(0, 8)

        oCmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
        oCmd.Parameters("@2").Value = cuenta_banco


        oCmd.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
        oCmd.Parameters("@3").Value = codigo_banco

        oCmd.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Int))
        ' The voucher year comes from fecha, so advances are totalled over that whole year, not
        ' only the given day.
        oCmd.Parameters("@4").Value = fecha.Year


        Try
            oCmd.CommandTimeout = 100000000

            Return db.ExecuteDataSet(oCmd).Tables(0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Returns an empty-schema DataSet, table RESUMEN_LIQUIDACION_CAJA_DIARIO, for the daily
    ''' summary report. The caller fills it from resumenLiquidacionCajaDiario along with caja, date
    ''' and company fields.
    ''' </summary>
    Public Shared Function RPTResumenLiquidacionCajaDiario() As DataSet

        Dim query As String = "select CAST('' as VARCHAR) as vendedor " & _
                                ",CAST('' as VARCHAR) as caja " & _
                                ",GETDATE() as fecha " & _
                                ",CAST(0 as decimal) as efectivo " & _
                                ",CAST(0 as decimal) as cheques " & _
                                ",CAST(0 as decimal) as regularizacion " & _
                                ",CAST(0 as decimal) as adelantos " & _
                                ",CAST('' as varchar) as empresa_rs " & _
                                ",CAST('' as varchar) as empresa_ruc "

        Dim db As New SqlDatabase(General.Conexion)
        Dim oCmd As DbCommand = db.GetSqlStringCommand(query)

        Dim ds As New DataSet

        Try

            oCmd.CommandTimeout = 100000000

            ds = db.ExecuteDataSet(oCmd)
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()

            ds.Tables(0).TableName = "RESUMEN_LIQUIDACION_CAJA_DIARIO"

            Return ds

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Undoes a cash liquidation by setting to NULL every field actualizaCaja and
    ''' actualizaCajaActualizaBanco write, except importe_anticipo and codigo_estado. The vouchers,
    ''' bank movements and cheque rows created for the liquidation are not changed here.
    ''' </summary>
    Public Shared Function anulaLiquidacionCaja(iddistribucion As Integer, idauditoria As Integer) As Boolean

        Dim query As String = ""
        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim salida As Boolean = False


        Try

            Using cn As DbConnection = db.CreateConnection()

                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()

                Try

                    ' When idauditoria is 0, a new audit header is created for the movement, but
                    ' its id is not stored on the order.
                    If idauditoria = 0 Then

                        idauditoria = Auditoria_DAO.Nuevo("INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA", tr)

                    End If

                    If idauditoria > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, "ANULACIÓN DE LIQUIDACIÓN", tr) Then

                            query = "UPDATE  INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA SET " & _
                                    " [total_efectivo] =NULL ,[total_noefectivo] =NULL ,[por_rendir] =NULL ,[idmovimiento] = NULL ,[idmovimiento_cheques] = NULL ,[fecha_liquidacion] = NULL ,caja=NULL ,codigo_banco=NULL ,cuenta_banco=NULL ,idvoucher_liquidacion=NULL ,codigo_banco_cheques=NULL ,cuenta_banco_cheques=NULL where iddistribucion=" & iddistribucion


                            oCmd = db.GetSqlStringCommand(query)
                            oCmd.CommandTimeout = 100000000

                            ' Exactly one row must be affected, matched on iddistribucion alone.
                            ' Otherwise the transaction rolls back and the method returns False.
                            If db.ExecuteNonQuery(oCmd, tr) = 1 Then

                                tr.Commit()
                                salida = True

                            Else

                                tr.Rollback()
                                salida = False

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

        Return salida

    End Function

    ''' <summary>
    ''' Cancels an order by setting codigo_estado to '05', the same code the kardex and document
    ''' queries in this class exclude. It records audit movement type 2 "ANULACIÓN DE OD" and
    ''' returns True only when exactly one header row changes.
    ''' </summary>
    Public Shared Function anular(iddistribucion As Integer, idauditoria As Integer) As Boolean

        Dim query As String = ""
        Dim oCmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim salida As Boolean = False

        Try

            Using cn As DbConnection = db.CreateConnection()

                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()

                Try

                    If idauditoria = 0 Then
                        idauditoria = Auditoria_DAO.Nuevo("INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA", tr)

                    End If

                    If idauditoria > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, "ANULACIÓN DE OD", tr) Then

                            ' Only the header changes; linked documents keep their own state.
                            ' listaCabecerasPorFecha does not filter on state, so cancelled orders
                            ' still appear in its results.
                            query = "UPDATE  INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA SET " & _
                                    " [codigo_estado]='05' where iddistribucion=" & iddistribucion

                            oCmd = db.GetSqlStringCommand(query)
                            oCmd.CommandTimeout = 100000000

                            If db.ExecuteNonQuery(oCmd, tr) = 1 Then

                                tr.Commit()
                                salida = True

                            Else

                                tr.Rollback()
                                salida = False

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

        Return salida

    End Function

End Class
