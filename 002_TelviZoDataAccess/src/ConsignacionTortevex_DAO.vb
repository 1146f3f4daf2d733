' Reads and writes header records in LIQUIDACION_CONSIGNACION_TORTEVEX and their detail lines in
' LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE, through an Enterprise Library SqlDatabase built from
' General.Conexion. nuevo, factuedo and actualizar each open their own connection and transaction.
' Each creates or reuses an audit id through Auditoria_DAO and records a movement before touching
' the tables, so the audit trail commits or rolls back together with the data. Reads run a single
' command without a transaction and return a DataTable or a filled entity. Dates are written and
' queried as the first eight characters of the text Definiciones.MiFecha returns, so range filters
' compare those strings. Every method rethrows failures as a plain Exception carrying only the
' original message.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Linq

Public Class ConsignacionTortevex_DAO
    ''' <summary>
    ''' Saves the header, its detail lines and an audit movement together. Returns the id assigned
    ''' to the header, or 0 when the audit steps fail before any insert runs or no detail line is saved.
    ''' </summary>
    Function nuevo(ByVal BE As ConsignacionTortevex_BE) As Integer
        Dim Db As New SqlDatabase(General.Conexion)
        Dim id As Integer
        Dim sqlCommand As String = ""
        Dim command As DbCommand
        Try
            Using connection As DbConnection = Db.CreateConnection()
                connection.Open()
                ' The audit steps, the header insert and every detail insert share this
                ' transaction, and it is committed only after the detail rows are counted, so a
                ' failure at any step commits nothing.
                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try
                    ' An IDAUDITORIA of 0 means no audit record yet, so one is created for the
                    ' header table inside this transaction; a nonzero id supplied by the caller is
                    ' reused and only gets a new movement.
                    If BE.IDAUDITORIA = 0 Then BE.IDAUDITORIA = Auditoria_DAO.Nuevo("LIQUIDACION_CONSIGNACION_TORTEVEX", transaction)
                    If BE.IDAUDITORIA > 0 Then
                        ' Logs movement type 1 with at most the first 100 characters of GLOSA; if
                        ' this returns False, no insert runs and id keeps its initial 0.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IDAUDITORIA, 1, Left(BE.GLOSA, 100), transaction) Then
                            ' The new id is the highest existing id plus one, read under a lock held
                            ' until the transaction ends. For example, a highest id of 41 gives id 42.
                            sqlCommand = "SELECT isnull(max(idliqconripley),0)+1  from LIQUIDACION_CONSIGNACION_TORTEVEX WITH (UPDLOCK, HOLDLOCK)  "
                            command = Db.GetSqlStringCommand(sqlCommand)
                            command.CommandTimeout = 100000000
                            ' IIf evaluates both branches, so this query is executed twice
                            ' and the second result is kept.
                            id = IIf(IsDBNull(Db.ExecuteScalar(command, transaction)), 0, Db.ExecuteScalar(command, transaction))
                            command.Dispose()

                            ' The header row takes the id computed above, and both dates are
                            ' stored as eight-character strings.
                            sqlCommand = "insert into LIQUIDACION_CONSIGNACION_TORTEVEX (IDLIQCONRIPLEY,NUMERO,GLOSA,FECHA_INICIO,FECHA_FINAL,idauditoria) values(@1,@2,@3,@4,@5,@6);"
                            command = Db.GetSqlStringCommand(sqlCommand)
                            command.CommandTimeout = 100000000
                            command.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            command.Parameters("@1").Value = id
                            command.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            command.Parameters("@2").Value = BE.NUMERO
                            command.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            command.Parameters("@3").Value = BE.GLOSA
                            command.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                            command.Parameters("@4").Value = Left(BusinessEntities.Definiciones.MiFecha(BE.FECHA_INICIO), 8)
                            command.Parameters.Add(New SqlParameter("@5", SqlDbType.VarChar))
                            command.Parameters("@5").Value = Left(BusinessEntities.Definiciones.MiFecha(BE.FECHA_FINAL), 8)
                            command.Parameters.Add(New SqlParameter("@6", SqlDbType.Int))
                            command.Parameters("@6").Value = BE.IDAUDITORIA

                            ' Detail lines are written only when exactly one header row was
                            ' inserted.
                            If Db.ExecuteNonQuery(command, transaction) = 1 Then
                                sqlCommand = ""
                                command.Dispose()
                                Dim num As Integer = 0
                                Dim filas As Integer = 0

                                ' num counts the lines from 1 in list order and is stored as
                                ' SECUENCIA, so the third item in Detalles gets secuencia 3.
                                For Each item As ConsignacionTortevex_BE.DetalleBE In BE.Detalles
                                    num += 1

                                    ' IDSUCURSAL is filled with a literal NULL, so the parameter
                                    ' numbers skip it: CODIGO_MARCA, the fourteenth column, takes
                                    ' @13.
                                    sqlCommand = "insert into LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE (IDLIQCONRIPLEY,FECHA,SUCURSAL_TORTEVEX,SKU,CANTIDAD,VENTA_TORTEVEX,DSCTO_ITEM_TORTEVEX,DSCTO_TICKET_TORTEVEX,DSCTO_TOTAL_TORTEVEX,VALOR_VENTA,MARKUP,TIPODOC_TORTEVEX,IDSUCURSAL,CODIGO_MARCA,CODIGO_PRODUCTO,SECUENCIA,DESCRIPCION_TORTEVEX,CAJA_TORTEVEX,TICKET_TORTEVEX,VENDEDOR_TORTEVEX,idlocal) " &
                                             "values(@1,@2,@3,@4,@5,@6,@7,@8,@9,@10,@11,@12,NULL,@13,@14,@15,@16,@17,@18,@19,@20);"
                                    command = Db.GetSqlStringCommand(sqlCommand)
                                    command.CommandTimeout = 100000000
                                    command.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                                    command.Parameters("@1").Value = id

                                    ' Concatenating with "" turns every value into a string, and a
                                    ' Nothing becomes an empty string; all go as VarChar, leaving
                                    ' conversion to the column types to SQL Server.
                                    Dim valores() As String = {Left(BusinessEntities.Definiciones.MiFecha(item.FECHA), 8), "" & item.SUCURSAL_TORTEVEX, "" & item.SKU, "" & item.CANTIDAD, "" & item.VENTA_TORTEVEX, "" & item.DSCTO_ITEM_TORTEVEX, "" & item.DSCTO_TICKET_TORTEVEX, "" & item.DSCTO_TOTAL_TORTEVEX, "" & item.VALOR_VENTA, "" & item.MARKUP, "" & item.TIPODOC_TORTEVEX,
                                                               "" & item.CODIGO_MARCA, "" & item.CODIGO_PRODUCTO, "" & num, "" & item.DESCRIPCION_TORTEVEX, "" & item.CAJA_TORTEVEX, "" & item.TICKET_TORTEVEX, "" & item.VENDEDOR_TORTEVEX, "" & item.Idlocal}
                                    ' Element i binds to @(i+2) because @1 already holds the
                                    ' header id: valores(0), the date, goes to @2; valores(13),
                                    ' num, goes to @15 (SECUENCIA); valores(18), Idlocal, goes to
                                    ' @20. The array order must match the column list.
                                    For i As Integer = 0 To valores.Length - 1
                                        command.Parameters.Add(New SqlParameter("@" & (i + 2), SqlDbType.VarChar))
                                        command.Parameters("@" & (i + 2)).Value = valores(i)
                                    Next

                                    ' filas accumulates the rows affected by each detail insert,
                                    ' which decides below between commit and rollback.
                                    filas += Db.ExecuteNonQuery(command, transaction)
                                    command.Dispose()
                                Next

                                ' An empty Detalles list rolls back the header and audit entry.
                                ' 0 is returned in that case.
                                If filas >= 1 Then
                                    transaction.Commit()
                                Else
                                    transaction.Rollback()
                                    id = 0
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Clears the audit id because the record created in this transaction no longer
                    ' exists after the rollback, so a later call on the same entity asks
                    ' Auditoria_DAO.Nuevo for a new one.
                    BE.IDAUDITORIA = 0
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' This also catches the exception rethrown by the inner handler and any failure to
            ' open the connection, passing on only the message.
            Throw New Exception(ex.Message)
        End Try
        Return id
    End Function

    ''' <summary>
    ''' Sets flag_facturado on one header and logs movement type 2, using the given audit id or a
    ''' new one. Returns True only when exactly one row was updated and committed. Returns False
    ''' when no row matched, which rolls back the audit entry too, or when the movement could not be
    ''' recorded.
    ''' </summary>
    Function factuedo(ByVal idliquidacion As Integer, ByVal idauditoria As Integer, ByVal flag As String) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim sqlCommand As String = ""
        Dim command As DbCommand
        Dim valor As Boolean
        Try
            Using connection As DbConnection = Db.CreateConnection()
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try
                    If idauditoria = 0 Then idauditoria = Auditoria_DAO.Nuevo("LIQUIDACION_CONSIGNACION_TORTEVEX", transaction)
                    If idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 2, "", transaction) Then
                            ' The flag is stored exactly as passed; traerConsignaciones reports a
                            ' NULL flag as 'N'.
                            sqlCommand = "update LIQUIDACION_CONSIGNACION_TORTEVEX set flag_facturado=@1 where idliqconripley=@2"
                            command = Db.GetSqlStringCommand(sqlCommand)
                            command.CommandTimeout = 100000000
                            command.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                            command.Parameters("@1").Value = flag
                            command.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            command.Parameters("@2").Value = idliquidacion

                            If Db.ExecuteNonQuery(command, transaction) = 1 Then
                                transaction.Commit()
                                valor = True
                            Else
                                valor = False
                                transaction.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    valor = False
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return valor
    End Function

    ''' <summary>
    ''' Runs the command in sqlCommand under a new movement of type 2, creating an audit id when BE
    ''' has none. It commits and returns True only when exactly one row is affected.
    ''' </summary>
    Function actualizar(ByVal BE As ConsignacionTortevex_BE) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim sqlCommand As String = ""
        Dim command As DbCommand

        Try
            Using connection As DbConnection = Db.CreateConnection()
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try
                    If BE.IDAUDITORIA = 0 Then BE.IDAUDITORIA = Auditoria_DAO.Nuevo(" ", transaction)
                    If BE.IDAUDITORIA > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IDAUDITORIA, 2, "", transaction) Then
                            sqlCommand = " "
                            command = Db.GetSqlStringCommand(sqlCommand)
                            command.CommandTimeout = 100000000

                            If Db.ExecuteNonQuery(command, transaction) = 1 Then
                                transaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit id, the movement or the one-row check fails;
                    ' returning inside Using still disposes the connection.
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns headers whose fecha_inicio lies between the eight-character forms of desde and
    ''' hasta, both ends included. fecha_final is not checked, so a header starting the day before
    ''' desde is excluded even if it ends inside the range.
    ''' </summary>
    Function traerConsignaciones(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim Db As New SqlDatabase(General.Conexion)
        Dim sqlCommand As String = "select idliqconripley,numero,glosa,fecha_inicio,fecha_final,flag_facturado=isnull(flag_facturado,'N') from LIQUIDACION_CONSIGNACION_TORTEVEX where fecha_inicio between @1 and @2 "
        Dim command As DbCommand = Db.GetSqlStringCommand(sqlCommand)
        Try
            command.CommandTimeout = 100000000
            command.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            command.Parameters("@1").Value = Left(BusinessEntities.Definiciones.MiFecha(desde), 8)
            command.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            command.Parameters("@2").Value = Left(BusinessEntities.Definiciones.MiFecha(hasta), 8)
            Return Db.ExecuteDataSet(command).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a new, empty ConsignacionTortevex_BE when no row matches the id. If several rows
    ''' match, the last row read wins.
    ''' </summary>
    Function traerConsignacionPorID(ByVal id As Integer) As ConsignacionTortevex_BE
        Dim Db As New SqlDatabase(General.Conexion)
        Dim sqlCommand As String = "select idliqconripley,numero,glosa,fecha_inicio,fecha_final from LIQUIDACION_CONSIGNACION_TORTEVEX where idliqconripley=@1 "
        Dim command As DbCommand = Db.GetSqlStringCommand(sqlCommand)
        Dim BE As New ConsignacionTortevex_BE
        Try
            command.CommandTimeout = 100000000
            command.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            command.Parameters("@1").Value = id
            Using dr As DbDataReader = Db.ExecuteReader(command)
                ' Each column falls back on DBNull: the id to 0, numero to an empty string and
                ' both dates to Nothing.
                If dr.HasRows Then
                    Do While dr.Read
                        BE.IDLIQCONRIPLEY = IIf(IsDBNull(dr("idliqconripley")), 0, dr("idliqconripley"))
                        BE.NUMERO = IIf(IsDBNull(dr("numero")), "", dr("numero"))
                        BE.GLOSA = IIf(IsDBNull(dr("glosa")), 0, dr("glosa"))
                        BE.FECHA_INICIO = IIf(IsDBNull(dr("fecha_inicio")), Nothing, dr("fecha_inicio"))
                        BE.FECHA_FINAL = IIf(IsDBNull(dr("fecha_final")), Nothing, dr("fecha_final"))
                    Loop
                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return BE
    End Function

    ''' <summary>
    ''' Returns every detail row stored under the header id, or an empty table when there are none.
    ''' The query has no ORDER BY, so callers needing insertion order must sort by secuencia.
    ''' </summary>
    Function traerDetalleConsignacionPorID(ByVal id As Integer) As DataTable
        Dim Db As New SqlDatabase(General.Conexion)
        Dim sqlCommand As String = "select idliqconripley, fecha, sucursal_tortevex, sku, cantidad, venta_tortevex, dscto_item_tortevex, dscto_ticket_tortevex, dscto_total_tortevex, valor_venta,markup,tipodoc_tortevex,codigo_marca,codigo_producto,secuencia,descripcion_tortevex,caja_tortevex,ticket_tortevex,vendedor_tortevex,idlocal from LIQUIDACION_CONSIGNACION_TORTEVEX_DETALLE where idliqconripley=@1 "
        Dim command As DbCommand = Db.GetSqlStringCommand(sqlCommand)
        Try
            command.CommandTimeout = 100000000
            command.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            command.Parameters("@1").Value = id

            Return Db.ExecuteDataSet(command).Tables(0)


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs a single command in its own transaction with no audit step. It commits and returns True
    ''' only when exactly one row is affected; otherwise it rolls back and returns False.
    ''' </summary>
    Function eliminar(ByVal id As Integer) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim sqlCommand As String
        Dim command As DbCommand

        Try
            Using connection As DbConnection = Db.CreateConnection()
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try
                    sqlCommand = " "
                    command = Db.GetSqlStringCommand(sqlCommand)
                    command.CommandTimeout = 100000000

                    If Db.ExecuteNonQuery(command, transaction) = 1 Then
                        transaction.Commit()
                        Return True
                    End If
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
