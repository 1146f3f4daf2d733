' Reads and writes maintenance tickets and their expense lines in SQL Server through the
' Enterprise Library SqlDatabase wrapper, opening a fresh database object from General.Conexion on
' every call. The two list functions return flat report rows that join each ticket to its incident
' type, company, employee and a three-level localization chain. Nuevo, Actualiza and Anula first
' get an audit id from Auditoria_DAO and log a movement, then write the ticket in the same
' transaction. Nuevo and Actualiza also bulk-copy the expense table into
' MANTENIMIENTO_INCIDENTES_GASTOS on that connection, so the ticket and its expenses commit or
' roll back together.
Imports TelviZo.BusinessEntities
Imports System.Configuration

Public Class IncidenteTicket_DAO
    ''' <summary>
    ''' Returns one row per ticket issued in the window, ordered by ticket number, as the first
    ''' table of the DataSet that ExecuteDataSet fills.
    ''' </summary>
    Public Shared Function Listar_IncidenteTicket(desde As Date, hasta As Date) As DataTable

        Dim bd As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim strsql As String
        Dim dbcomand As Common.DbCommand

        ' The inner query X builds the rows and the outer query only recodes two columns. M1 is
        ' the ticket's branch, M2 its parent and M3 the grandparent, giving SUCURSAL, ZONA and
        ' GRUPO; a missing parent leaves ZONA or GRUPO NULL. Because the WHERE tests
        ' M1.IDTIPO_LOCALIZACION, tickets with no M1 row are dropped despite the LEFT JOIN, and
        ' the INNER JOIN drops tickets with no employee row. The window is open at desde and
        ' closed at hasta: a ticket issued exactly at desde is left out, one issued exactly at
        ' hasta is kept.
        strsql = "SELECT X.EMPLEADO, DESCRIPCION_ACEPTACION_SOLIC, DESCRIPCION_FIN_TECNICO, " &
        "ESTADO, " &
        "TICKET, X.GRUPO, X.ZONA, X.SUCURSAL, X.TIPO_INCIDENTE, X.FECHA_EMISION, " &
         "X.DESCRIPCION_FECHA_EMISION, X.EMPRESA, FECHA_FIN_TECNICO, FECHA_ESTIMADA_FIN, " &
        "CASE ESTADO WHEN '07' THEN FECHA_ACEPTACION_SOLIC ELSE CONVERT(DATE,'01/01/1900') END AS FECHA_ACEPTACION_SOLIC, " &
        "CASE ESTADO WHEN '05' THEN 'ANULADO' WHEN '06' THEN 'REPORTADO' WHEN '07' THEN 'TERMINADO' WHEN '10' THEN 'PROGRAMADO' END AS TIPO_ESTADO " &
        "FROM ( " &
        "SELECT M7.NUMERO_IDENTIDAD + ' - ' + M7.PERSONA AS 'EMPLEADO', DESCRIPCION_ACEPTACION_SOLIC, DESCRIPCION_FIN_TECNICO, " &
        "ESTADO, " &
        "TICKET, M3.LOCALIZACION AS GRUPO, M2.LOCALIZACION AS ZONA, M1.LOCALIZACION AS SUCURSAL, M4.TIPO_INCIDENTE, M5.FECHA_EMISION, " &
        "M5.DESCRIPCION_FECHA_EMISION, M6.EMPRESA, M5.FECHA_FIN_TECNICO, M5.FECHA_ESTIMADA_FIN, M5.FECHA_ACEPTACION_SOLIC, M5.ESTADO AS TIPO_ESTADO " &
        "FROM MANTENIMIENTO_TICKETS M5 " &
        "LEFT JOIN MANTENIMIENTO_INCIDENTES M4 ON M4.IDINCIDENTE = M5.IDINCIDENTE " &
        "LEFT JOIN MANTENIMIENTO_LOCALIZACION M1 ON M1.IDSUCURSAL = M5.IDSUCURSAL " &
        "LEFT JOIN MANTENIMIENTO_LOCALIZACION M2 ON M2.IDLOCALIZACION = M1.IDLOCALIZACION_PADRE " &
        "LEFT JOIN MANTENIMIENTO_LOCALIZACION M3 ON M3.IDLOCALIZACION = M2.IDLOCALIZACION_PADRE " &
        "LEFT JOIN EMPRESAS M6 ON M6.IDEMPRESA = M5.IDEMPRESA " &
        "INNER JOIN M_PERSONAS M7 WITH (NOLOCK) ON M5.IDPERSONA_EMPLEADO = M7.IDPERSONA " &
        "WHERE M1.IDTIPO_LOCALIZACION = 3 AND (M5.FECHA_EMISION > '" & Definiciones.MiFecha(desde) &
        "' AND M5.FECHA_EMISION <= '" & Definiciones.MiFecha(hasta) &
        "')) X " &
        "ORDER BY TICKET"

        ' The date bounds are already part of the SQL text as quoted strings from
        ' Definiciones.MiFecha, so this command carries no parameters.
        dbcomand = bd.GetSqlStringCommand(strsql)
        Try
            dbcomand.CommandTimeout = 100000000
            Return bd.ExecuteDataSet(dbcomand).Tables(0)
        Catch ex As Exception
            ' Callers get a plain Exception holding only the original message, so they cannot
            ' catch SqlException or read the original stack trace.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same report as Listar_IncidenteTicket, limited to the single branch whose id is read from
    ''' the idsucursal application setting.
    ''' </summary>
    Public Shared Function Listar_IncidenteTicket_POS(desde As Date, hasta As Date) As DataTable

        Dim bd As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim strsql As String
        Dim dbcomand As Common.DbCommand

        ' Only the tail of the inner WHERE differs from Listar_IncidenteTicket. The setting's text
        ' is appended raw after "IDSUCURSAL =", so it must be a bare number; if the key is absent
        ' nothing is appended, the statement does not parse, and the error reaches the caller
        ' through the rethrow below.
        strsql = "SELECT X.EMPLEADO, DESCRIPCION_ACEPTACION_SOLIC, DESCRIPCION_FIN_TECNICO, " &
        "ESTADO, " &
        "TICKET, X.GRUPO, X.ZONA, X.SUCURSAL, X.TIPO_INCIDENTE, X.FECHA_EMISION, " &
         "X.DESCRIPCION_FECHA_EMISION, X.EMPRESA, FECHA_FIN_TECNICO, FECHA_ESTIMADA_FIN, " &
        "CASE ESTADO WHEN '07' THEN FECHA_ACEPTACION_SOLIC ELSE CONVERT(DATE,'01/01/1900') END AS FECHA_ACEPTACION_SOLIC, " &
        "CASE ESTADO WHEN '05' THEN 'ANULADO' WHEN '06' THEN 'REPORTADO' WHEN '07' THEN 'TERMINADO' WHEN '10' THEN 'PROGRAMADO' END AS TIPO_ESTADO " &
        "FROM ( " &
        "SELECT M7.NUMERO_IDENTIDAD + ' - ' + M7.PERSONA AS 'EMPLEADO', DESCRIPCION_ACEPTACION_SOLIC, DESCRIPCION_FIN_TECNICO, " &
        "ESTADO, " &
        "TICKET, M3.LOCALIZACION AS GRUPO, M2.LOCALIZACION AS ZONA, M1.LOCALIZACION AS SUCURSAL, M4.TIPO_INCIDENTE, M5.FECHA_EMISION, " &
        "M5.DESCRIPCION_FECHA_EMISION, M6.EMPRESA, M5.FECHA_FIN_TECNICO, M5.FECHA_ESTIMADA_FIN, M5.FECHA_ACEPTACION_SOLIC, M5.ESTADO AS TIPO_ESTADO " &
        "FROM MANTENIMIENTO_TICKETS M5 " &
        "LEFT JOIN MANTENIMIENTO_INCIDENTES M4 ON M4.IDINCIDENTE = M5.IDINCIDENTE " &
        "LEFT JOIN MANTENIMIENTO_LOCALIZACION M1 ON M1.IDSUCURSAL = M5.IDSUCURSAL " &
        "LEFT JOIN MANTENIMIENTO_LOCALIZACION M2 ON M2.IDLOCALIZACION = M1.IDLOCALIZACION_PADRE " &
        "LEFT JOIN MANTENIMIENTO_LOCALIZACION M3 ON M3.IDLOCALIZACION = M2.IDLOCALIZACION_PADRE " &
        "LEFT JOIN EMPRESAS M6 ON M6.IDEMPRESA = M5.IDEMPRESA " &
        "INNER JOIN M_PERSONAS M7 WITH (NOLOCK) ON M5.IDPERSONA_EMPLEADO = M7.IDPERSONA " &
        "WHERE M1.IDTIPO_LOCALIZACION = 3 AND (M5.FECHA_EMISION > '" & Definiciones.MiFecha(desde) &
        "' AND M5.FECHA_EMISION <= '" & Definiciones.MiFecha(hasta) & "') and M5.IDSUCURSAL =" & ConfigurationManager.AppSettings("idsucursal") & ") X " &
        "ORDER BY TICKET"

        dbcomand = bd.GetSqlStringCommand(strsql)
        Try
            dbcomand.CommandTimeout = 100000000
            Return bd.ExecuteDataSet(dbcomand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts one ticket and, when TBGastos has rows, all of its expense lines, returning True
    ''' only after the transaction commits. Every expense row gets the new ticket number, whatever
    ''' its ticket column held.
    ''' </summary>
    Public Shared Function Nuevo(BE As IncidenteTicket_BE, TBGastos As DataTable) As Boolean
        Dim bd As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim strsql As String
        Dim dbcomand As Common.DbCommand
        Try
            ' The audit calls, the insert, the identity read and the bulk copy all run on this one
            ' connection and its transaction, so a failure in any of them undoes the others.
            Using dbConn As IDbConnection = bd.CreateConnection()
                dbConn.Open()
                Dim dbtrans As IDbTransaction = dbConn.BeginTransaction

                Try

                    ' The reset makes the next test always true, so each insert gets its own new
                    ' audit record even if the caller filled IdAuditoria.
                    BE.IdAuditoria = 0
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("MANTENIMIENTO_TICKETS", dbtrans)

                    ' If no audit id comes back or the movement is not logged, control leaves both
                    ' Ifs without commit or rollback and the function returns False.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "", dbtrans) Then
                            ' Ids and dates are written into the SQL text, and free text goes
                            ' through parameters. IDAUDITORIA receives the id obtained just above.
                            strsql = "INSERT INTO MANTENIMIENTO_TICKETS (" &
                                "IDINCIDENTE, " &
                                "IDSUCURSAL, " &
                                "IDPERSONA_EMPLEADO, " &
                                "TECNICO, " &
                                "ESTADO, " &
                                "FECHA_EMISION, " &
                                "DESCRIPCION_FECHA_EMISION, " &
                                "FECHA_ESTIMADA_FIN, " &
                                "FECHA_FIN_TECNICO, " &
                                "DESCRIPCION_FIN_TECNICO, " &
                                "FECHA_ACEPTACION_SOLIC, " &
                                "DESCRIPCION_ACEPTACION_SOLIC, " &
                                "IDAUDITORIA, " &
                                "IDEMPRESA, CODIGO_USUARIO" &
                            ") VALUES (" & CStr(BE.IdIncidente) & "," &
                                CStr(BE.IdSucursal) & ", " &
                                CStr(BE.IdPersonaEmpleado) & ", " &
                                    "@TECNICO, " &
                                    "@ESTADO, '" &
                                    Definiciones.MiFecha(BE.FechaEmision) & "', " &
                                    "@DESCRIPCION_FECHA_EMISION, '" &
                                    Definiciones.MiFecha(BE.FechaEstimadaFin) & "', '" &
                                    Definiciones.MiFecha(BE.FechaFinTecnico) & "', " &
                                    "@DESCRIPCION_FIN_TECNICO, '" &
                                    Definiciones.MiFecha(BE.FechaAceptacionSolic) & "', " &
                                    "@DESCRIPCION_ACEPTACION_SOLIC, " &
                                    CStr(BE.IdAuditoria) & ", " & CStr(BE.IdEmpresa) & ", @CODIGO_USUARIO " &
                            ");"

                            dbcomand = bd.GetSqlStringCommand(strsql)
                            dbcomand.CommandTimeout = 100000000
                            ' A Nothing string property is sent as an empty string rather than as
                            ' NULL.
                            bd.AddInParameter(dbcomand, "@TECNICO", DbType.String, If(BE.Tecnico, ""))
                            bd.AddInParameter(dbcomand, "@ESTADO", DbType.String, If(BE.Estado, ""))
                            bd.AddInParameter(dbcomand, "@DESCRIPCION_FECHA_EMISION", DbType.String, If(BE.DescripcionFechaEmision, ""))
                            bd.AddInParameter(dbcomand, "@DESCRIPCION_FIN_TECNICO", DbType.String, If(BE.DescripcionFinTecnico, ""))
                            bd.AddInParameter(dbcomand, "@DESCRIPCION_ACEPTACION_SOLIC", DbType.String, If(BE.DescripcionAceptacionSolic, ""))
                            bd.AddInParameter(dbcomand, "@CODIGO_USUARIO", DbType.String, If(BE.Codigo_Usuario, ""))

                            ' If the insert reports no affected rows, the transaction is rolled
                            ' back and False is returned without reading an identity.
                            If bd.ExecuteNonQuery(dbcomand, DirectCast(dbtrans, Common.DbTransaction)) >= 1 Then
                                Dim TBTemp As New DataTable
                                strsql = "SELECT @@IDENTITY"
                                dbcomand = bd.GetSqlStringCommand(strsql)
                                dbcomand.CommandTimeout = 100000000
                                ' @@IDENTITY returns the identity value this session last generated
                                ' in MANTENIMIENTO_TICKETS. It is taken as the new ticket number and
                                ' stamped on every expense line before the bulk copy.
                                Dim INCIDENTEID = CInt(bd.ExecuteScalar(dbcomand, DirectCast(dbtrans, Common.DbTransaction)))

                                ' An empty expense table skips the bulk copy and the ticket alone
                                ' is committed. A Nothing table throws here, inside the Try, so
                                ' the insert is rolled back.
                                If TBGastos.Rows.Count > 0 Then
                                    TBTemp = New DataTable
                                    ' Working on a copy leaves the caller's table, with its
                                    ' display columns and ticket values, unchanged.
                                    TBTemp = TBGastos.Copy
                                    ' These are the display columns that ObtenerGastosPorTicket
                                    ' returns plus an ok column. Remove throws if a column is
                                    ' absent, so the table passed in must contain all four.
                                    TBTemp.Columns.Remove("secuencia")
                                    TBTemp.Columns.Remove("concepto")
                                    TBTemp.Columns.Remove("moneda")
                                    TBTemp.Columns.Remove("ok")
                                    For Each fila As DataRow In TBTemp.Rows
                                        fila("ticket") = INCIDENTEID
                                    Next
                                    ' Commits the ticket edits in the copy so every row is
                                    ' Unchanged before it is sent.
                                    TBTemp.AcceptChanges()

                                    Dim sqlBulkCopy As SqlClient.SqlBulkCopy
                                    ' The bulk copy must join the open transaction; without it the
                                    ' expense rows would be written outside it and would survive a
                                    ' rollback.
                                    sqlBulkCopy = New SqlClient.SqlBulkCopy(DirectCast(dbConn, SqlClient.SqlConnection), SqlClient.SqlBulkCopyOptions.Default, DirectCast(dbtrans, SqlClient.SqlTransaction))
                                    ' Rows go to the server in batches of 200, so 450 expense
                                    ' lines are sent as 200, 200 and 50; all of them stay inside
                                    ' the one transaction.
                                    sqlBulkCopy.BatchSize = 200
                                    sqlBulkCopy.DestinationTableName = "MANTENIMIENTO_INCIDENTES_GASTOS"
                                    ' Mappings match source columns by name, so each of these
                                    ' lowercase columns must exist in the copy or WriteToServer
                                    ' fails and the whole insert is rolled back.
                                    sqlBulkCopy.ColumnMappings.Add("ticket", "TICKET")
                                    sqlBulkCopy.ColumnMappings.Add("fecha", "FECHA")
                                    sqlBulkCopy.ColumnMappings.Add("idconcepto", "IDCONCEPTO")
                                    sqlBulkCopy.ColumnMappings.Add("descripcion", "DESCRIPCION")
                                    sqlBulkCopy.ColumnMappings.Add("codigo_moneda", "CODIGO_MONEDA")
                                    sqlBulkCopy.ColumnMappings.Add("importe", "IMPORTE")
                                    sqlBulkCopy.ColumnMappings.Add("importe_mn", "IMPORTE_MN")
                                    sqlBulkCopy.ColumnMappings.Add("importe_me", "IMPORTE_ME")
                                    sqlBulkCopy.ColumnMappings.Add("tipo_cambio", "TIPO_CAMBIO")
                                    sqlBulkCopy.ColumnMappings.Add("proveedor", "PROVEEDOR")
                                    sqlBulkCopy.WriteToServer(TBTemp)
                                End If

                                ' The commit happens only after both the ticket row and its
                                ' expense lines are written.
                                dbtrans.Commit()
                                Return True
                            Else
                                dbtrans.Rollback()
                                Return False
                            End If

                        End If
                    End If
                Catch ex As Exception
                    ' Any failure after BeginTransaction undoes the audit record, the ticket and
                    ' the expenses together before the error is rethrown.
                    dbtrans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Loads one ticket by number into an IncidenteTicket_BE. A missing ticket yields an object
    ''' left at its default values rather than Nothing.
    ''' </summary>
    Public Shared Function Obtener(ticket As Integer) As IncidenteTicket_BE

        Dim strsql As String
        Dim bd As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbcomand As Common.DbCommand
        Dim dr As Common.DbDataReader
        ' The ticket number is an Integer, so its text can only be digits and a sign.
        strsql = "SELECT " & _
            "TICKET, " & _
            "IDINCIDENTE, " & _
            "IDSUCURSAL, " & _
            "IDPERSONA_EMPLEADO, " & _
            "TECNICO, " & _
            "ESTADO, " & _
            "FECHA_EMISION, " & _
            "DESCRIPCION_FECHA_EMISION, " & _
            "FECHA_ESTIMADA_FIN, " & _
            "FECHA_FIN_TECNICO, " & _
            "DESCRIPCION_FIN_TECNICO, " & _
            "FECHA_ACEPTACION_SOLIC, " & _
            "DESCRIPCION_ACEPTACION_SOLIC, " & _
            "IDAUDITORIA, " & _
            "IDEMPRESA, " & _
            "CODIGO_USUARIO " & _
            "FROM MANTENIMIENTO_TICKETS " & _
            "WHERE TICKET = " & (CStr(ticket)) & ""


        dbcomand = bd.GetSqlStringCommand(strsql)

        Dim incidente As New IncidenteTicket_BE
        Try
            dbcomand.CommandTimeout = 100000000
            dr = bd.ExecuteReader(dbcomand)
            Using dr
                If dr.HasRows Then
                    ' TICKET is expected to match at most one row; if more came back, the loop
                    ' would leave the fields of the last row read.
                    While dr.Read
                        ' Each NULL column becomes 0 for ids or an empty string for text and dates
                        ' before it is assigned to the typed property.
                        incidente.Ticket = IIf(IsDBNull(dr("TICKET")), 0, dr("TICKET"))
                        incidente.IdIncidente = IIf(IsDBNull(dr("IDINCIDENTE")), 0, dr("IDINCIDENTE"))
                        incidente.IdSucursal = IIf(IsDBNull(dr("IDSUCURSAL")), 0, dr("IDSUCURSAL"))
                        incidente.IdPersonaEmpleado = IIf(IsDBNull(dr("IDPERSONA_EMPLEADO")), 0, dr("IDPERSONA_EMPLEADO"))
                        incidente.Tecnico = IIf(IsDBNull(dr("TECNICO")), "", dr("TECNICO"))
                        incidente.Estado = IIf(IsDBNull(dr("ESTADO")), "", dr("ESTADO"))
                        incidente.FechaEmision = IIf(IsDBNull(dr("FECHA_EMISION")), "", dr("FECHA_EMISION"))
                        incidente.DescripcionFechaEmision = IIf(IsDBNull(dr("DESCRIPCION_FECHA_EMISION")), "", dr("DESCRIPCION_FECHA_EMISION"))
                        incidente.FechaEstimadaFin = IIf(IsDBNull(dr("FECHA_ESTIMADA_FIN")), "", dr("FECHA_ESTIMADA_FIN"))
                        incidente.FechaFinTecnico = IIf(IsDBNull(dr("FECHA_FIN_TECNICO")), "", dr("FECHA_FIN_TECNICO"))
                        incidente.DescripcionFinTecnico = IIf(IsDBNull(dr("DESCRIPCION_FIN_TECNICO")), "", dr("DESCRIPCION_FIN_TECNICO"))
                        incidente.FechaAceptacionSolic = IIf(IsDBNull(dr("FECHA_ACEPTACION_SOLIC")), "", dr("FECHA_ACEPTACION_SOLIC"))
                        incidente.DescripcionAceptacionSolic = IIf(IsDBNull(dr("DESCRIPCION_ACEPTACION_SOLIC")), "", dr("DESCRIPCION_ACEPTACION_SOLIC"))
                        incidente.IdAuditoria = IIf(IsDBNull(dr("IDAUDITORIA")), 0, dr("IDAUDITORIA"))
                        incidente.IdEmpresa = IIf(IsDBNull(dr("IDEMPRESA")), 0, dr("IDEMPRESA"))
                        incidente.Codigo_Usuario = IIf(IsDBNull(dr("CODIGO_USUARIO")), "", dr("CODIGO_USUARIO"))
                    End While
                    Return incidente
                End If
            End Using

            ' Reached when the reader has no rows, returning the empty object made above.
            Return incidente

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Rewrites one ticket and replaces all of its expense lines with the rows in TBGastos, in a
    ''' single transaction. IDSUCURSAL and CODIGO_USUARIO are not in the SET list, so they keep
    ''' their stored values.
    ''' </summary>
    Public Shared Function Actualiza(BE As IncidenteTicket_BE, TBGastos As DataTable) As Boolean
        Dim strsql As String = ""
        Dim bd As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbcomand As Common.DbCommand
        Try
            Using dbConn As Common.DbConnection = bd.CreateConnection()
                dbConn.Open()

                Dim dbtrans As Common.DbTransaction = dbConn.BeginTransaction

                Try

                    ' A ticket that already has an audit record reuses it, so its movements stay
                    ' under the same id; a new one is made only when IdAuditoria is 0.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("MANTENIMIENTO_TICKETS", dbtrans)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "", dbtrans) Then
                            ' TICKET is compared with a quoted string, which SQL Server converts
                            ' to the column's type before matching.
                            strsql = "UPDATE MANTENIMIENTO_TICKETS SET IDINCIDENTE=" & CStr(BE.IdIncidente) & ", " &
                                "IDPERSONA_EMPLEADO=" & CStr(BE.IdPersonaEmpleado) & ", " &
                                "TECNICO = @TECNICO, " &
                                "ESTADO = @ESTADO, " &
                                "FECHA_EMISION = '" & Definiciones.MiFecha(BE.FechaEmision) & "', " &
                                "DESCRIPCION_FECHA_EMISION = @DESCRIPCION_FECHA_EMISION, " &
                                "FECHA_ESTIMADA_FIN = '" & Definiciones.MiFecha(BE.FechaEstimadaFin) & "', " &
                                "FECHA_FIN_TECNICO = '" & Definiciones.MiFecha(BE.FechaFinTecnico) & "', " &
                                "DESCRIPCION_FIN_TECNICO = @DESCRIPCION_FIN_TECNICO, " &
                                "FECHA_ACEPTACION_SOLIC = '" & Definiciones.MiFecha(BE.FechaAceptacionSolic) & "', " &
                                "DESCRIPCION_ACEPTACION_SOLIC = @DESCRIPCION_ACEPTACION_SOLIC, " &
                                "IDAUDITORIA = " & CStr(BE.IdAuditoria) & ", " &
                                "IDEMPRESA = " & CStr(BE.IdEmpresa) & " " &
                                "WHERE TICKET ='" & CStr(BE.Ticket) & "'"

                            dbcomand = bd.GetSqlStringCommand(strsql)
                            dbcomand.CommandTimeout = 100000000
                            bd.AddInParameter(dbcomand, "@TECNICO", DbType.String, If(BE.Tecnico, ""))
                            bd.AddInParameter(dbcomand, "@ESTADO", DbType.String, If(BE.Estado, ""))
                            bd.AddInParameter(dbcomand, "@DESCRIPCION_FECHA_EMISION", DbType.String, If(BE.DescripcionFechaEmision, ""))
                            bd.AddInParameter(dbcomand, "@DESCRIPCION_FIN_TECNICO", DbType.String, If(BE.DescripcionFinTecnico, ""))
                            bd.AddInParameter(dbcomand, "@DESCRIPCION_ACEPTACION_SOLIC", DbType.String, If(BE.DescripcionAceptacionSolic, ""))
                            ' Exactly one updated row is required; 0 rows, meaning an unknown
                            ' ticket, rolls back the audit entries and returns False.
                            If bd.ExecuteNonQuery(dbcomand, dbtrans) = 1 Then

                                Dim TBGastosInsert As New DataTable

                                dbcomand.Dispose()
                                ' The old expense lines are deleted without checking the count,
                                ' and the whole table is then inserted again. An empty TBGastos
                                ' therefore leaves the ticket with no expense lines.
                                strsql = "delete from MANTENIMIENTO_INCIDENTES_GASTOS where ticket=" & CStr(BE.Ticket)
                                dbcomand = bd.GetSqlStringCommand(strsql)
                                dbcomand.CommandTimeout = 100000000
                                bd.ExecuteNonQuery(dbcomand, dbtrans)

                                TBGastosInsert = New DataTable
                                TBGastosInsert = TBGastos.Copy
                                TBGastosInsert.Columns.Remove("secuencia")
                                TBGastosInsert.Columns.Remove("concepto")
                                TBGastosInsert.Columns.Remove("moneda")
                                TBGastosInsert.Columns.Remove("ok")
                                ' Unlike Nuevo, only rows without a ticket get this ticket's
                                ' number; rows read earlier by ObtenerGastosPorTicket keep the
                                ' value they already hold.
                                For Each fila As DataRow In TBGastosInsert.Rows
                                    If IsDBNull(fila("ticket")) Then
                                        fila("ticket") = BE.Ticket
                                    End If
                                Next
                                TBGastosInsert.AcceptChanges()

                                Dim sqlBulkCopy As SqlClient.SqlBulkCopy
                                ' Runs on the same connection and transaction as the update and
                                ' delete, so a failed copy also restores the deleted lines.
                                sqlBulkCopy = New SqlClient.SqlBulkCopy(DirectCast(dbConn, SqlClient.SqlConnection), SqlClient.SqlBulkCopyOptions.Default, DirectCast(dbtrans, SqlClient.SqlTransaction))
                                sqlBulkCopy.BatchSize = 200
                                sqlBulkCopy.DestinationTableName = "MANTENIMIENTO_INCIDENTES_GASTOS"
                                sqlBulkCopy.ColumnMappings.Add("ticket", "TICKET")
                                sqlBulkCopy.ColumnMappings.Add("fecha", "FECHA")
                                sqlBulkCopy.ColumnMappings.Add("idconcepto", "IDCONCEPTO")
                                sqlBulkCopy.ColumnMappings.Add("descripcion", "DESCRIPCION")
                                sqlBulkCopy.ColumnMappings.Add("codigo_moneda", "CODIGO_MONEDA")
                                sqlBulkCopy.ColumnMappings.Add("importe", "IMPORTE")
                                sqlBulkCopy.ColumnMappings.Add("importe_mn", "IMPORTE_MN")
                                sqlBulkCopy.ColumnMappings.Add("importe_me", "IMPORTE_ME")
                                sqlBulkCopy.ColumnMappings.Add("tipo_cambio", "TIPO_CAMBIO")
                                sqlBulkCopy.ColumnMappings.Add("proveedor", "PROVEEDOR")
                                sqlBulkCopy.WriteToServer(TBGastosInsert)

                                ' The update, the delete and the reinsert become visible together
                                ' only here.
                                dbtrans.Commit()
                                Return True
                            Else
                                dbtrans.Rollback()
                                Return False
                            End If

                        End If
                    End If

                Catch ex As Exception
                    dbtrans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Deletes one ticket row by number and returns True only when exactly one row went away;
    ''' otherwise the delete is rolled back and False is returned. Expense lines and audit records
    ''' are not touched.
    ''' </summary>
    Public Shared Function Eliminar(ticket As Integer) As Boolean
        Dim bd As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim strsql As String
        Dim dbcomand As Common.DbCommand

        Try
            Using dbConn As Common.DbConnection = bd.CreateConnection()
                dbConn.Open()
                Dim dbtrans As Common.DbTransaction = dbConn.BeginTransaction

                Try
                    strsql = "DELETE FROM MANTENIMIENTO_TICKETS " &
                    "WHERE ticket=@1"
                    dbcomand = bd.GetSqlStringCommand(strsql)
                    dbcomand.CommandTimeout = 100000000
                    ' The ticket number is sent as an Int parameter rather than written into the
                    ' SQL text.
                    dbcomand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    dbcomand.Parameters.Item("@1").Value = ticket
                    If bd.ExecuteNonQuery(dbcomand, dbtrans) = 1 Then
                        dbtrans.Commit()
                        Return True
                    Else
                        dbtrans.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    dbtrans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Marks a ticket as annulled by setting ESTADO to '05', which the list queries show as
    ''' ANULADO. The row stays in the table, and a movement is logged under the given or a newly
    ''' created audit id.
    ''' </summary>
    Public Shared Function Anula(ticket As Integer, idAuditoria As Integer) As Boolean
        Dim strsql As String
        Dim bd As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbcomand As Common.DbCommand
        Dim dt As New DataTable
        Try
            Using dbConn As Common.DbConnection = bd.CreateConnection()
                dbConn.Open()
                Dim dbtrans As Common.DbTransaction = dbConn.BeginTransaction

                Try

                    ' When the caller passes 0, a new audit record is created inside the
                    ' transaction and its id is written to the ticket.
                    If idAuditoria = 0 Then idAuditoria = Auditoria_DAO.Nuevo("MANTENIMIENTO_TICKETS", dbtrans)
                    If idAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(idAuditoria, 5, "", dbtrans) Then

                            ' Both values are quoted strings that SQL Server converts to the
                            ' column types; only IDAUDITORIA and ESTADO change.
                            strsql = "UPDATE MANTENIMIENTO_TICKETS SET IDAUDITORIA='" & CStr(idAuditoria) & "',ESTADO='05' WHERE TICKET='" & CStr(ticket) & "'"
                            dbcomand = bd.GetSqlStringCommand(strsql)
                            dbcomand.CommandTimeout = 100000000
                            ' One or more affected rows count as success; 0 rows, such as an
                            ' unknown ticket, falls through to the return below.
                            If bd.ExecuteNonQuery(dbcomand, dbtrans) >= 1 Then
                                dbtrans.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit step fails or no row was updated; the transaction is
                    ' neither committed nor rolled back here.
                    Return False
                Catch ex As Exception
                    dbtrans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns every localization row unfiltered. IDLOCALIZACION_PADRE is the same parent link the
    ''' list queries follow from branch to zone to group.
    ''' </summary>
    Public Shared Function Listar_Localizacion() As DataTable
        Dim strsql As String
        Dim bd As Microsoft.Practices.EnterpriseLibrary.Data.Database
        Dim dbcomand As Common.DbCommand
        strsql = "SELECT IDLOCALIZACION, IDTIPO_LOCALIZACION, LOCALIZACION, IDSUCURSAL, " &
            "IDLOCALIZACION_PADRE " &
            "FROM MANTENIMIENTO_LOCALIZACION"
        bd = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        dbcomand = bd.GetSqlStringCommand(strsql)
        Try
            dbcomand.CommandTimeout = 100000000
            Return bd.ExecuteDataSet(dbcomand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts the branch's tickets whose ESTADO is '06', which the list queries show as REPORTADO.
    ''' </summary>
    Public Shared Function NroIncidencia(idSucursal As Integer) As Integer
        Dim cantidad As Integer = 0
        Dim t As DataTable
        Dim strsql As String
        Dim bd As Microsoft.Practices.EnterpriseLibrary.Data.Database

        Dim dbcomand As Common.DbCommand
        ' The branch id is a typed Int32 parameter, and only ESTADO '06' is counted.
        strsql = " select COUNT(*) as NroIncidencia from MANTENIMIENTO_TICKETS a  where  a.ESTADO = '06' and a.IDSUCURSAL = @IDSUCURSAL"

        bd = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcomand = bd.GetSqlStringCommand(strsql)
        bd.AddInParameter(dbcomand, "@IDSUCURSAL", DbType.Int32, idSucursal)
        Try
            dbcomand.CommandTimeout = 100000000
            ' COUNT(*) always returns exactly one row, so Rows(0) exists and a branch with no such
            ' tickets gives 0.
            t = bd.ExecuteDataSet(dbcomand).Tables(0)
            If Not t Is Nothing Then
                cantidad = CInt(t.Rows(0)("NroIncidencia"))
            End If
            Return cantidad
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a ticket's expense lines with the concept and currency names added. The resulting
    ''' columns are the shape Nuevo and Actualiza expect, except for the ok column, which a caller
    ''' must add before passing the table back.
    ''' </summary>
    Public Shared Function ObtenerGastosPorTicket(ticket As Integer) As DataTable
        Dim strsql As String
        Dim bd As Microsoft.Practices.EnterpriseLibrary.Data.Database
        Dim dbcomand As Common.DbCommand

        ' The inner joins drop any expense line whose currency code or concept id has no matching
        ' row. There is no ORDER BY, so the row order is not fixed.
        strsql = "select " &
                 "ticket, " &
                 "secuencia, " &
                 "fecha, " &
                 "a.idconcepto, " &
                 "c.concepto , " &
                 "proveedor, " &
                 "a.codigo_moneda, " &
                 "b.moneda, " &
                 "    importe, " &
                 "tipo_cambio, " &
                 "importe_mn, " &
                 "importe_me, " &
                 "descripcion " &
                 "  from mantenimiento_incidentes_gastos a   " &
                 " inner join m_monedas b on b.codigo_moneda = a.codigo_moneda   " &
                 " inner join mantenimiento_incidentes_gastos_conceptos c on c.idconcepto = a.idconcepto  " &
                 " where a.ticket = " & CStr(ticket)
        bd = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        dbcomand = bd.GetSqlStringCommand(strsql)
        Try
            dbcomand.CommandTimeout = 100000000
            Return bd.ExecuteDataSet(dbcomand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
