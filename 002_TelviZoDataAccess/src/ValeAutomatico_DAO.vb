' Reads and writes automatic voucher campaigns kept in promocion_vale_automatico and its three
' child tables for marcas, temporadas and categorias. Every call opens a fresh SqlDatabase from
' General.Conexion. The write methods nuevo, actualizar and Anula follow one pattern inside a
' single transaction: get or create an audit record through Auditoria_DAO, log a movement for the
' action, write the header row, then write the child rows. They commit only when the header write
' affects the expected row count. The read methods return DataTables or a filled entity, and the
' Vigentes, Aplicacion and Siembra queries pick active campaigns whose marca matches the branch's
' marca and whose date window contains today.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Collections.Generic

''' <summary>
''' The class keeps no state between calls; each method builds its own database object and, for
''' writes, its own connection and transaction, so calls do not depend on one another.
''' </summary>
Public Class ValeAutomatico_DAO

    Private Shared Sub AgregarParametros(ByVal cmd As Common.DbCommand, ByVal prefijo As String, ByVal valores As List(Of String))
        For i As Integer = 0 To valores.Count - 1
            cmd.Parameters.Add(New SqlParameter(prefijo & i, SqlDbType.VarChar))
            cmd.Parameters(prefijo & i).Value = valores(i)
        Next
    End Sub

    ''' <summary>
    ''' Inserts a new campaign with its marca, temporada and categoria rows, returning True after
    ''' commit and False when the header insert does not affect exactly one row.
    ''' </summary>
    Public Function nuevo(ByVal BE As ValeAutomatico_BE) As Boolean
        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        Dim cmdEscritura As Common.DbCommand
        Dim idvale As Integer
        Dim Strsql As String = ""

        Try
            ' The Using block closes the connection on every exit path, including the Return
            ' statements inside the transaction.
            Using Con As Common.DbConnection = BaseDeDatos.CreateConnection
                Dim Trans As Common.DbTransaction
                Con.Open()
                Trans = Con.BeginTransaction
                Try
                    ' Resetting idauditoria first means every insert creates a fresh audit record,
                    ' whatever value the caller passed in.
                    BE.idauditoria = 0
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("promocion_vale_automatico", Trans)
                    End If
                    ' When the audit id is not positive or the Alta movement is not recorded, no
                    ' branch returns, so the function ends with the default False and the
                    ' transaction is never committed.
                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, Enumeradores.Accion.Alta, "", Trans) Then
                            ' The new key is the current maximum plus one, for instance 42 when
                            ' the highest stored idvaleauto is 41, and 1 for an empty table
                            ' because isnull turns the null max into 0.
                            Strsql = "SELECT isnull(max(idvaleauto),0)+1 FROM promocion_vale_automatico  "
                            cmdEscritura = BaseDeDatos.GetSqlStringCommand(Strsql)
                            cmdEscritura.CommandTimeout = 100000000
                            idvale = BaseDeDatos.ExecuteScalar(cmdEscritura)
                            cmdEscritura.Dispose()
                            ' The descriptive texts and the status go through parameters, while
                            ' the key, amounts, quantities and audit id are concatenated as text.
                            ' Each date keeps only the first eight characters of
                            ' Definiciones.MiFecha, and the later date filters compare these
                            ' columns as text against today's date in SQL Server style 112
                            ' (yyyymmdd).
                            Strsql = "insert into promocion_vale_automatico (idvaleauto,descripcion,abreviado,fecha_inicio,fecha_fin,importe_consumo,importe_vale,fecha_emision_vale,fecha_caducidad_vale,idauditoria,codigo_estado,idmotivo,cant_min_siembra,importe_redencion,cant_min_redencion) values( '" & idvale & "', @descripcion, @abreviado, '" & Left(Definiciones.MiFecha(BE.fecha_inicio), 8) & "', '" & Left(Definiciones.MiFecha(BE.fecha_fin), 8) & "', '" & BE.importe_consumo & "', '" & BE.importe_vale & "', '" & Left(Definiciones.MiFecha(BE.fecha_emision_vale), 8) & "', '" & Left(Definiciones.MiFecha(BE.fecha_caducidad_vale), 8) & "', '" & BE.idauditoria & "', @codigo_estado,@idmotivo," & BE.cant_min_siembra & "," & BE.importe_redencion & "," & BE.cant_min_redencion & " );"
                            cmdEscritura = BaseDeDatos.GetSqlStringCommand(Strsql)
                            cmdEscritura.CommandTimeout = 100000000
                            cmdEscritura.Parameters.Add(New SqlParameter("@idmotivo", SqlDbType.VarChar))
                            ' Concatenating with an empty string turns a Nothing idmotivo into ""
                            ' and any other value into its text form, so the parameter always
                            ' carries a value.
                            cmdEscritura.Parameters("@idmotivo").Value = "" & BE.idmotivo
                            cmdEscritura.Parameters.Add(New SqlParameter("@descripcion", SqlDbType.VarChar))
                            ' If(…, "") substitutes an empty string for Nothing, because a
                            ' SqlParameter whose Value is Nothing makes SQL Server report the
                            ' parameter as not supplied.
                            cmdEscritura.Parameters("@descripcion").Value = If(BE.descripcion, "")
                            cmdEscritura.Parameters.Add(New SqlParameter("@abreviado", SqlDbType.VarChar))
                            cmdEscritura.Parameters("@abreviado").Value = If(BE.abreviado, "")
                            cmdEscritura.Parameters.Add(New SqlParameter("@codigo_estado", SqlDbType.VarChar))
                            cmdEscritura.Parameters("@codigo_estado").Value = If(BE.codigo_estado, "")
                            ' Exactly one inserted header row is the condition for going on to the
                            ' child tables; any other count rolls back the audit work as well.
                            If BaseDeDatos.ExecuteNonQuery(cmdEscritura, Trans) = 1 Then
                                cmdEscritura.Dispose()
                                Dim x As New ValeAutomatico_BE.MarcasBE
                                Dim valoresMarca As New List(Of String)
                                Strsql = ""
                                ' Each marca adds one insert to a single batch, numbered by the
                                ' count of values already collected; with two marcas the text
                                ' holds two inserts using @codigo_marca0 and @codigo_marca1, and
                                ' AgregarParametros later binds the two codes to them in the same
                                ' order.
                                For Each x In BE.marcas
                                    Strsql = Strsql & "insert into promocion_vale_automatico_marca (idvaleauto,codigo_marca) values('" & idvale & "',@codigo_marca" & valoresMarca.Count & ");"
                                    valoresMarca.Add("" & x.codigo_marca)
                                Next
                                ' Comparing a String with Nothing in Visual Basic treats Nothing
                                ' as "", so this skips execution when the marca list is empty and
                                ' the batch stays blank.
                                If Strsql <> Nothing Then
                                    cmdEscritura = BaseDeDatos.GetSqlStringCommand(Strsql)
                                    cmdEscritura.CommandTimeout = 100000000
                                    AgregarParametros(cmdEscritura, "@codigo_marca", valoresMarca)
                                    ' The affected row count of the child batches is not checked;
                                    ' only an exception stops the commit.
                                    BaseDeDatos.ExecuteNonQuery(cmdEscritura, Trans)
                                End If
                                cmdEscritura.Dispose()

                                Dim t As New ValeAutomatico_BE.TemporadasBE
                                Dim valoresTemporada As New List(Of String)
                                Strsql = ""
                                ' Same batching as for marcas, producing @idtemporada0,
                                ' @idtemporada1 and so on.
                                For Each t In BE.temporadas
                                    Strsql = Strsql & "insert into promocion_vale_automatico_temporada (idvaleauto,idtemporada) values('" & idvale & "',@idtemporada" & valoresTemporada.Count & ");"
                                    valoresTemporada.Add("" & t.idtemporada)
                                Next
                                If Strsql <> Nothing Then
                                    cmdEscritura = BaseDeDatos.GetSqlStringCommand(Strsql)
                                    cmdEscritura.CommandTimeout = 100000000
                                    AgregarParametros(cmdEscritura, "@idtemporada", valoresTemporada)
                                    BaseDeDatos.ExecuteNonQuery(cmdEscritura, Trans)
                                End If
                                cmdEscritura.Dispose()

                                Dim c As New ValeAutomatico_BE.CategoriasBE
                                Dim valoresCategoria As New List(Of String)
                                Strsql = ""
                                ' Same batching for categorias; after this last batch the header
                                ' and all child rows are committed together or not at all.
                                For Each c In BE.categorias
                                    Strsql = Strsql & "insert into promocion_vale_automatico_categoria (idvaleauto,idcategoria) values('" & idvale & "',@idcategoria" & valoresCategoria.Count & ");"
                                    valoresCategoria.Add("" & c.idcategoria)
                                Next
                                If Strsql <> Nothing Then
                                    cmdEscritura = BaseDeDatos.GetSqlStringCommand(Strsql)
                                    cmdEscritura.CommandTimeout = 100000000
                                    AgregarParametros(cmdEscritura, "@idcategoria", valoresCategoria)
                                    BaseDeDatos.ExecuteNonQuery(cmdEscritura, Trans)
                                End If

                                Trans.Commit()
                                Return True
                            Else
                                Trans.Rollback()
                                Return False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Rolling back here undoes the audit record, the movement and any rows already
                    ' written. The new exception keeps only the message, so callers lose the
                    ' original exception type and stack trace.
                    Trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' The outer handler also receives the exception rethrown by the inner one and wraps it
            ' again with the same message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites an existing campaign identified by BE.idvaleauto and replaces its child rows,
    ''' returning True after commit and False when the update does not touch exactly one row.
    ''' </summary>
    Public Function actualizar(ByVal BE As ValeAutomatico_BE) As Boolean
        Dim Strsql As String = ""
        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        Dim cmdEscritura As Common.DbCommand

        Try
            Using Con As Common.DbConnection = BaseDeDatos.CreateConnection
                Dim Trans As Common.DbTransaction
                Con.Open()
                Trans = Con.BeginTransaction
                Try
                    ' Unlike nuevo, an existing audit id is kept and only a Modificacion movement
                    ' is added to it; a new audit record is created only when the entity carries
                    ' zero.
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("promocion_vale_automatico", Trans)
                    End If
                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, Enumeradores.Accion.Modificacion, "", Trans) Then
                            ' Sets idvaleauto to its own value and matches on it in the WHERE
                            ' clause, so the key never changes; the other columns follow the same
                            ' text and parameter rules as the insert in nuevo.
                            Strsql = "UPDATE promocion_vale_automatico SET idvaleauto='" & BE.idvaleauto & "',descripcion=@descripcion,abreviado=@abreviado,fecha_inicio='" & Left(Definiciones.MiFecha(BE.fecha_inicio), 8) & "',fecha_fin='" & Left(Definiciones.MiFecha(BE.fecha_fin), 8) & "',importe_consumo='" & BE.importe_consumo & "',importe_vale='" & BE.importe_vale & "',fecha_emision_vale='" & Left(Definiciones.MiFecha(BE.fecha_emision_vale), 8) & "',fecha_caducidad_vale='" & Left(Definiciones.MiFecha(BE.fecha_caducidad_vale), 8) & "',idauditoria='" & BE.idauditoria & "',codigo_estado=@codigo_estado,idmotivo=@idmotivo,cant_min_siembra=" & BE.cant_min_siembra & ",importe_redencion=" & BE.importe_redencion & ",cant_min_redencion=" & BE.cant_min_redencion & " WHERE idvaleauto='" & BE.idvaleauto & "'"
                            cmdEscritura = BaseDeDatos.GetSqlStringCommand(Strsql)
                            cmdEscritura.CommandTimeout = 100000000
                            cmdEscritura.Parameters.Add(New SqlParameter("@idmotivo", SqlDbType.VarChar))
                            cmdEscritura.Parameters("@idmotivo").Value = "" & BE.idmotivo
                            cmdEscritura.Parameters.Add(New SqlParameter("@descripcion", SqlDbType.VarChar))
                            cmdEscritura.Parameters("@descripcion").Value = If(BE.descripcion, "")
                            cmdEscritura.Parameters.Add(New SqlParameter("@abreviado", SqlDbType.VarChar))
                            cmdEscritura.Parameters("@abreviado").Value = If(BE.abreviado, "")
                            cmdEscritura.Parameters.Add(New SqlParameter("@codigo_estado", SqlDbType.VarChar))
                            cmdEscritura.Parameters("@codigo_estado").Value = If(BE.codigo_estado, "")
                            ' A count other than one, for example zero when no campaign has that
                            ' id, rolls back and returns False.
                            If BaseDeDatos.ExecuteNonQuery(cmdEscritura, Trans) = 1 Then
                                cmdEscritura.Dispose()
                                Dim x As New ValeAutomatico_BE.MarcasBE

                                Dim valoresMarca As New List(Of String)
                                ' Child rows are replaced wholesale: the batch first deletes every
                                ' marca row of the campaign and then inserts the current list, so
                                ' an empty list leaves the campaign without marcas. Because the
                                ' text starts with the delete, the check below is always true and
                                ' the batch always runs.
                                Strsql = "delete from promocion_vale_automatico_marca where idvaleauto='" & BE.idvaleauto & "';"
                                For Each x In BE.marcas
                                    Strsql = Strsql & "insert into promocion_vale_automatico_marca (idvaleauto,codigo_marca) values('" & BE.idvaleauto & "',@codigo_marca" & valoresMarca.Count & ");"
                                    valoresMarca.Add("" & x.codigo_marca)
                                Next
                                If Strsql <> Nothing Then
                                    cmdEscritura = BaseDeDatos.GetSqlStringCommand(Strsql)
                                    cmdEscritura.CommandTimeout = 100000000
                                    AgregarParametros(cmdEscritura, "@codigo_marca", valoresMarca)
                                    BaseDeDatos.ExecuteNonQuery(cmdEscritura, Trans)
                                End If
                                cmdEscritura.Dispose()

                                Dim t As New ValeAutomatico_BE.TemporadasBE
                                Dim valoresTemporada As New List(Of String)
                                ' Same delete-then-insert replacement for temporadas.
                                Strsql = "delete from promocion_vale_automatico_temporada where idvaleauto='" & BE.idvaleauto & "';"
                                For Each t In BE.temporadas
                                    Strsql = Strsql & "insert into promocion_vale_automatico_temporada (idvaleauto,idtemporada) values('" & BE.idvaleauto & "',@idtemporada" & valoresTemporada.Count & ");"
                                    valoresTemporada.Add("" & t.idtemporada)
                                Next
                                If Strsql <> Nothing Then
                                    cmdEscritura = BaseDeDatos.GetSqlStringCommand(Strsql)
                                    cmdEscritura.CommandTimeout = 100000000
                                    AgregarParametros(cmdEscritura, "@idtemporada", valoresTemporada)
                                    BaseDeDatos.ExecuteNonQuery(cmdEscritura, Trans)
                                End If
                                cmdEscritura.Dispose()

                                Dim c As New ValeAutomatico_BE.CategoriasBE
                                Dim valoresCategoria As New List(Of String)
                                ' Same replacement for categorias; all three replacements commit
                                ' or roll back together with the header update.
                                Strsql = "delete from promocion_vale_automatico_categoria where idvaleauto='" & BE.idvaleauto & "';"
                                For Each c In BE.categorias
                                    Strsql = Strsql & "insert into promocion_vale_automatico_categoria (idvaleauto,idcategoria) values('" & BE.idvaleauto & "',@idcategoria" & valoresCategoria.Count & ");"
                                    valoresCategoria.Add("" & c.idcategoria)
                                Next
                                If Strsql <> Nothing Then
                                    cmdEscritura = BaseDeDatos.GetSqlStringCommand(Strsql)
                                    cmdEscritura.CommandTimeout = 100000000
                                    AgregarParametros(cmdEscritura, "@idcategoria", valoresCategoria)
                                    BaseDeDatos.ExecuteNonQuery(cmdEscritura, Trans)
                                End If

                                Trans.Commit()
                                Return True
                            Else
                                Trans.Rollback()
                                Return False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the header row for id through an Int parameter, committing only when exactly one row
    ''' was removed. No audit movement is written, and this statement touches only
    ''' promocion_vale_automatico, not the marca, temporada or categoria tables.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer) As Boolean
        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        Dim cmdEscritura As Common.DbCommand
        Dim Strsql As String
        Try
            Using Con As Common.DbConnection = BaseDeDatos.CreateConnection
                Dim Trans As Common.DbTransaction
                Con.Open()
                Trans = Con.BeginTransaction
                Try
                    Strsql = "DELETE FROM promocion_vale_automatico WHERE idvaleauto=@1"
                    cmdEscritura = BaseDeDatos.GetSqlStringCommand(Strsql)
                    cmdEscritura.CommandTimeout = 100000000
                    cmdEscritura.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmdEscritura.Parameters("@1").Value = id
                    If BaseDeDatos.ExecuteNonQuery(cmdEscritura, Trans) = 1 Then
                        Trans.Commit()
                        Return True
                    Else
                        Trans.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    Trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Cancels a campaign without deleting it. It records a Baja movement and sets codigo_estado to
    ''' '02', which drops the campaign from every query here that requires codigo_estado '01'.
    ''' </summary>
    Function Anula(ByVal Id As Integer, ByVal IdAuditoria As Integer) As Boolean
        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        Dim cmdEscritura As Common.DbCommand
        Dim strsql As String
        Dim dtdatos As New DataTable

        Try
            Using Con As Common.DbConnection = BaseDeDatos.CreateConnection
                Dim Trans As Common.DbTransaction

                Con.Open()
                Trans = Con.BeginTransaction

                Try
                    ' A zero IdAuditoria gets a new audit record; the parameter is passed ByVal,
                    ' so the caller does not receive the new id.
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("promocion_vale_automatico", Trans)
                    End If
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Enumeradores.Accion.Baja, "", Trans) Then
                            strsql = "UPDATE promocion_vale_automatico SET idauditoria='" & IdAuditoria & "',codigo_estado='02' WHERE idvaleauto='" & Id & "'"

                            cmdEscritura = BaseDeDatos.GetSqlStringCommand(strsql)
                            cmdEscritura.CommandTimeout = 100000000
                            ' Any count of at least one updated row counts as success, unlike the
                            ' exact-one checks in nuevo and actualizar.
                            If BaseDeDatos.ExecuteNonQuery(cmdEscritura, Trans) >= 1 Then
                                Trans.Commit()
                                Return True
                            End If
                        End If
                    End If

                    ' Reached when no row matched or the audit steps failed; it returns False
                    ' without committing, so nothing written in this transaction is kept.
                    Return False
                Catch ex As Exception
                    Trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the entity filled by Util.llenaEntidad from the matching row. A null
    ''' cant_min_siembra or cant_min_redencion comes back as 1 and a null importe_redencion as 0,
    ''' the same defaults used by the other campaign queries.
    ''' </summary>
    Function traerPorID(ByVal id As Integer) As ValeAutomatico_BE
        Dim BE As New ValeAutomatico_BE()
        Dim cmdTraer As Common.DbCommand
        Dim strsql As String
        Dim dtdatos As New DataTable
        strsql = "select idvaleauto,descripcion,abreviado,fecha_inicio,fecha_fin,importe_consumo,importe_vale,fecha_emision_vale,fecha_caducidad_vale,idauditoria,codigo_estado,idmotivo,isnull(cant_min_siembra,1) as cant_min_siembra,isnull(importe_redencion,0) as importe_redencion,isnull(cant_min_redencion,1) as cant_min_redencion from promocion_vale_automatico  where idvaleauto=@1"

        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        cmdTraer = BaseDeDatos.GetSqlStringCommand(strsql)
        Try
            cmdTraer.CommandTimeout = 100000000
            cmdTraer.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmdTraer.Parameters("@1").Value = id
            dtdatos = BaseDeDatos.ExecuteDataSet(cmdTraer).Tables(0)
            BE = Util.llenaEntidad(BE, dtdatos)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return BE
    End Function

    ''' <summary>
    ''' Returns every campaign row with the same null defaults as traerPorID; idmotivo is not among
    ''' the selected columns.
    ''' </summary>
    Public Function traerTodos(ByVal desde As DateTime, ByVal hasta As DateTime) As DataTable
        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        Dim cmdTraer As Common.DbCommand
        Dim strsql As String = "SELECT idvaleauto,descripcion,abreviado,fecha_inicio,fecha_fin,importe_consumo,importe_vale,fecha_emision_vale,fecha_caducidad_vale,idauditoria,codigo_estado,isnull(cant_min_siembra,1) as cant_min_siembra,isnull(importe_redencion,0) as importe_redencion,isnull(cant_min_redencion,1) as cant_min_redencion FROM promocion_vale_automatico"
        cmdTraer = BaseDeDatos.GetSqlStringCommand(strsql)
        Try
            cmdTraer.CommandTimeout = 100000000
            Return BaseDeDatos.ExecuteDataSet(cmdTraer).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the marca rows of one campaign, the same set that nuevo inserts and actualizar
    ''' replaces.
    ''' </summary>
    Function traerMarcasPorID(ByVal id As Integer) As DataTable
        Dim BE As New ValeAutomatico_BE()
        Dim cmdTraer As Common.DbCommand
        Dim strsql As String
        Dim dtdatos As New DataTable
        strsql = "select idvaleauto,codigo_marca from promocion_vale_automatico_marca  where idvaleauto=@1"
        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        cmdTraer = BaseDeDatos.GetSqlStringCommand(strsql)
        Try
            cmdTraer.CommandTimeout = 100000000
            cmdTraer.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmdTraer.Parameters("@1").Value = id
            Return BaseDeDatos.ExecuteDataSet(cmdTraer).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the temporada rows of one campaign.
    ''' </summary>
    Function traerTemporadasPorID(ByVal id As Integer) As DataTable
        Dim BE As New ValeAutomatico_BE()
        Dim cmdTraer As Common.DbCommand
        Dim strsql As String
        Dim dtdatos As New DataTable
        strsql = "select idvaleauto,idtemporada from promocion_vale_automatico_temporada  where idvaleauto=@1"
        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        cmdTraer = BaseDeDatos.GetSqlStringCommand(strsql)
        Try
            cmdTraer.CommandTimeout = 100000000
            cmdTraer.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmdTraer.Parameters("@1").Value = id
            Return BaseDeDatos.ExecuteDataSet(cmdTraer).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the categoria rows of one campaign.
    ''' </summary>
    Function traerCategoriasPorID(ByVal id As Integer) As DataTable
        Dim BE As New ValeAutomatico_BE()
        Dim cmdTraer As Common.DbCommand
        Dim strsql As String
        Dim dtdatos As New DataTable
        strsql = "select idvaleauto,idcategoria from promocion_vale_automatico_categoria  where idvaleauto=@1"
        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        cmdTraer = BaseDeDatos.GetSqlStringCommand(strsql)
        Try
            cmdTraer.CommandTimeout = 100000000
            cmdTraer.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmdTraer.Parameters("@1").Value = id
            Return BaseDeDatos.ExecuteDataSet(cmdTraer).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns at most one row: the campaign with status '01' and the highest idvaleauto whose
    ''' fecha_inicio..fecha_fin window contains today, both ends included, and whose marca rows
    ''' include the marca of the branch.
    ''' </summary>
    Function ValesAutomaticosVigentes(ByVal idsucursal As Integer) As DataTable
        Dim BE As New ValeAutomatico_BE()
        Dim cmdTraer As Common.DbCommand
        Dim strsql As String
        Dim dtdatos As New DataTable
        ' Although b is left-joined, the condition on b.codigo_marca discards campaigns that have
        ' no marca rows, so a campaign must list the branch's marca to qualify. Today's style-112
        ' text is compared as a string, which works as a date comparison when the stored columns
        ' hold the same year-month-day digits.
        strsql = "select top 1 a.idvaleauto,importe_consumo,importe_vale,fecha_emision_vale,fecha_caducidad_vale,fecha_inicio,fecha_fin,a.idmotivo, a.restricciones, isnull(a.cant_min_siembra,1) as cant_min_siembra,isnull(a.importe_redencion,0) as importe_redencion,isnull(a.cant_min_redencion,1) as cant_min_redencion from promocion_vale_automatico a with (nolock) left join promocion_vale_automatico_marca b with (nolock) on a.idvaleauto = b.idvaleauto where CONVERT (char(10), getdate(), 112) >=fecha_inicio and CONVERT (char(10), getdate(), 112)<=fecha_fin and codigo_estado='01' and b.codigo_marca=(select codigo_marca from m_sucursales with (nolock) where idsucursal=@idsucursal) order by  a.idvaleauto desc" 'filtrar por sucursal-marca

        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        cmdTraer = BaseDeDatos.GetSqlStringCommand(strsql)
        Try
            cmdTraer.CommandTimeout = 100000000
            cmdTraer.Parameters.Add(New SqlClient.SqlParameter("@idsucursal", SqlDbType.VarChar))
            ' The branch id bound to the subquery is read from the idsucursal key of appSettings,
            ' or an empty string when the key is missing.
            cmdTraer.Parameters("@idsucursal").Value = If(ConfigurationManager.AppSettings("idsucursal"), "")
            Return BaseDeDatos.ExecuteDataSet(cmdTraer).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'CUANDO SE QUIERE APLICAR EL VALE
    Function ValesAutomaticosAplicacion(ByVal idsucursal As Integer) As DataTable
        ' Same single-row selection as ValesAutomaticosVigentes, but today must fall inside
        ' fecha_emision_vale..fecha_caducidad_vale. A campaign can still be returned here after
        ' its fecha_fin has passed, as long as today is within its emission and expiry dates.
        Dim BE As New ValeAutomatico_BE()
        Dim cmdTraer As Common.DbCommand
        Dim strsql As String
        Dim dtdatos As New DataTable
        strsql = "select top 1 a.idvaleauto,importe_consumo,importe_vale,fecha_emision_vale,fecha_caducidad_vale,fecha_inicio,fecha_fin,a.idmotivo, a.restricciones,isnull(a.cant_min_siembra,1) as cant_min_siembra, isnull(a.importe_redencion,0) as importe_redencion,isnull(a.cant_min_redencion,1) as cant_min_redencion from promocion_vale_automatico a with (nolock) left join promocion_vale_automatico_marca b with (nolock) on a.idvaleauto = b.idvaleauto where CONVERT (char(10), getdate(), 112) >=fecha_emision_vale and CONVERT (char(10), getdate(), 112)<=fecha_caducidad_vale and codigo_estado='01' and b.codigo_marca=(select codigo_marca from m_sucursales with (nolock) where idsucursal=@idsucursal) order by  a.idvaleauto desc" 'filtrar por sucursal-marca

        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        cmdTraer = BaseDeDatos.GetSqlStringCommand(strsql)
        Try
            cmdTraer.CommandTimeout = 100000000
            cmdTraer.Parameters.Add(New SqlClient.SqlParameter("@idsucursal", SqlDbType.VarChar))
            ' Same appSettings source for the branch id as in ValesAutomaticosVigentes.
            cmdTraer.Parameters("@idsucursal").Value = If(ConfigurationManager.AppSettings("idsucursal"), "")
            Return BaseDeDatos.ExecuteDataSet(cmdTraer).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per categoria of every matching campaign, not just the newest, ordered by
    ''' idvaleauto descending. A campaign with no categoria rows still yields one row with a null
    ''' idcategoria, because that join stays a left join.
    ''' </summary>
    Function ValesAutomaticosAplicacionCategoria(ByVal idsucursal As Integer) As DataTable
        Dim BE As New ValeAutomatico_BE()
        Dim cmdTraer As Common.DbCommand
        Dim strsql As String
        Dim dtdatos As New DataTable
        'trae la marca del vale nuevo vigente y de salir válidas, trae las categorías
        strsql = "select a.idvaleauto,c.idcategoria from promocion_vale_automatico a with (nolock) left join promocion_vale_automatico_marca b with (nolock) on a.idvaleauto = b.idvaleauto left join promocion_vale_automatico_categoria c with (nolock) on a.idvaleauto = c.idvaleauto where CONVERT (char(10), getdate(), 112) >=fecha_emision_vale and CONVERT (char(10), getdate(), 112)<=fecha_caducidad_vale and codigo_estado='01' and b.codigo_marca=(select codigo_marca from m_sucursales with (nolock) where idsucursal=@idsucursal) order by  a.idvaleauto desc" 'filtrar por sucursal-marca

        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        cmdTraer = BaseDeDatos.GetSqlStringCommand(strsql)
        Try
            cmdTraer.CommandTimeout = 100000000
            cmdTraer.Parameters.Add(New SqlClient.SqlParameter("@idsucursal", SqlDbType.VarChar))
            cmdTraer.Parameters("@idsucursal").Value = If(ConfigurationManager.AppSettings("idsucursal"), "")
            Return BaseDeDatos.ExecuteDataSet(cmdTraer).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same shape as ValesAutomaticosAplicacionCategoria for temporadas: one row per idtemporada of
    ''' each matching campaign, newest campaign first, and a null idtemporada for a campaign without
    ''' temporadas.
    ''' </summary>
    Function ValesAutomaticosAplicacionTemporada(ByVal idsucursal As Integer) As DataTable
        Dim BE As New ValeAutomatico_BE()
        Dim cmdTraer As Common.DbCommand
        Dim strsql As String
        Dim dtdatos As New DataTable
        'trae la marca y temporada del vale nuevo vigente y de salir válidas, trae las temporadas
        strsql = "select a.idvaleauto,c.idtemporada from promocion_vale_automatico a with (nolock) left join promocion_vale_automatico_marca b with (nolock) on a.idvaleauto = b.idvaleauto left join promocion_vale_automatico_temporada c with (nolock) on a.idvaleauto = c.idvaleauto where CONVERT (char(10), getdate(), 112) >=fecha_emision_vale and CONVERT (char(10), getdate(), 112)<=fecha_caducidad_vale and codigo_estado='01' and b.codigo_marca=(select codigo_marca from m_sucursales with (nolock) where idsucursal=@idsucursal) order by  a.idvaleauto desc"

        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        cmdTraer = BaseDeDatos.GetSqlStringCommand(strsql)
        Try
            cmdTraer.CommandTimeout = 100000000
            cmdTraer.Parameters.Add(New SqlClient.SqlParameter("@idsucursal", SqlDbType.VarChar))
            cmdTraer.Parameters("@idsucursal").Value = If(ConfigurationManager.AppSettings("idsucursal"), "")
            Return BaseDeDatos.ExecuteDataSet(cmdTraer).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'CUANDO EL VALE ESTA EN SIEMBRA
    Function ValesAutomaticosSiembraCategoria(ByVal idsucursal As Integer) As DataTable
        Dim cmdTraer As Common.DbCommand
        Dim strsql As String
        ' Same rows as ValesAutomaticosAplicacionCategoria, for the campaigns in their seeding
        ' window fecha_inicio..fecha_fin (the window of ValesAutomaticosVigentes) instead of the
        ' redemption window.
        strsql = "select a.idvaleauto,c.idcategoria from promocion_vale_automatico a with (nolock) left join promocion_vale_automatico_marca b with (nolock) on a.idvaleauto = b.idvaleauto left join promocion_vale_automatico_categoria c with (nolock) on a.idvaleauto = c.idvaleauto where CONVERT (char(10), getdate(), 112) >=fecha_inicio and CONVERT (char(10), getdate(), 112)<=fecha_fin and codigo_estado='01' and b.codigo_marca=(select codigo_marca from m_sucursales with (nolock) where idsucursal=@idsucursal) order by  a.idvaleauto desc"

        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        cmdTraer = BaseDeDatos.GetSqlStringCommand(strsql)
        Try
            cmdTraer.CommandTimeout = 100000000
            ' Unlike the Vigentes and Aplicacion queries, the branch id comes from the idsucursal
            ' argument and is bound as Int.
            cmdTraer.Parameters.Add(New SqlClient.SqlParameter("@idsucursal", SqlDbType.Int))
            cmdTraer.Parameters("@idsucursal").Value = idsucursal
            Return BaseDeDatos.ExecuteDataSet(cmdTraer).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Each campaign in its seeding window yields one row per temporada, or one row with a null
    ''' idtemporada when it has none.
    ''' </summary>
    Function ValesAutomaticosSiembraTemporada(ByVal idsucursal As Integer) As DataTable
        Dim cmdTraer As Common.DbCommand
        Dim strsql As String
        ' Same rows as ValesAutomaticosAplicacionTemporada, for the campaigns in their seeding
        ' window fecha_inicio..fecha_fin.
        strsql = "select a.idvaleauto,c.idtemporada from promocion_vale_automatico a with (nolock) left join promocion_vale_automatico_marca b with (nolock) on a.idvaleauto = b.idvaleauto left join promocion_vale_automatico_temporada c with (nolock) on a.idvaleauto = c.idvaleauto where CONVERT (char(10), getdate(), 112) >=fecha_inicio and CONVERT (char(10), getdate(), 112)<=fecha_fin and codigo_estado='01' and b.codigo_marca=(select codigo_marca from m_sucursales with (nolock) where idsucursal=@idsucursal) order by  a.idvaleauto desc"

        Dim BaseDeDatos As New SqlDatabase(General.Conexion)
        cmdTraer = BaseDeDatos.GetSqlStringCommand(strsql)
        Try
            cmdTraer.CommandTimeout = 100000000
            ' The branch id is bound from the argument as Int, as in
            ' ValesAutomaticosSiembraCategoria.
            cmdTraer.Parameters.Add(New SqlClient.SqlParameter("@idsucursal", SqlDbType.Int))
            cmdTraer.Parameters("@idsucursal").Value = idsucursal
            Return BaseDeDatos.ExecuteDataSet(cmdTraer).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
