' Saves and reads a person's preferential-discount setup: one header row in
' m_personas_descuentos_preferenciales, plus detail rows per brand, per brand and category, and
' per characteristic item. The insert, update and void methods each open their own connection and
' transaction. Inside it they first register an audit record through Auditoria_DAO.Nuevo and
' Nuevo_Movimientos, then write the header and any details, and commit only when the header
' statement reports the expected row count. The read methods run without a transaction, use nolock
' hints, and return DataTables or an entity filled by Util.llenaEntidad. Every method catches
' errors and rethrows a new Exception that carries only the original message. Most parameters go
' through AgregarParametroTexto, which binds them as VarChar text.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities


''' <summary>
''' Keeps no state between calls: each method builds its own SqlDatabase from General.Conexion, so
''' the methods can be called in any order and on any instance.
''' </summary>
Public Class DescuentosPreferenciales_DAO
    ''' <summary>
    ''' Inserts the header and its three detail lists as one unit. Returns True only after commit,
    ''' and False when the audit steps do not succeed or the header insert does not affect exactly
    ''' one row. The idpersona written is the one carried by BE.
    ''' </summary>
    Public Function nuevo(ByVal BE As TelviZo.BusinessEntities.DescuentosPreferenciales_BE) As Boolean
        Dim cmd As Common.DbCommand
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim ok As Integer
        Dim warningMessages As String = ""
        Try
            Using cn As Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As Common.DbTransaction = cn.BeginTransaction()
                Try
                    ' Clearing the audit id means the check below always creates a fresh audit
                    ' record for an insert, whatever id the caller passed in.
                    BE.idauditoria = 0
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("m_personas_descuentos_preferenciales", tx)
                    End If
                    ' A non-positive audit id skips all writes, so the method ends at Return False
                    ' without committing the transaction.
                    If BE.idauditoria > 0 Then
                        ' Movement code 1 marks an insert; actualizar passes 2 and Anula passes 5
                        ' for the same audit record kind.
                        Dim ok2 As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, "", tx)
                        If ok2 Then
                            warningMessages = "SELECT isnull(max(idpersona),0)+1 FROM m_personas_descuentos_preferenciales "
                            cmd = db.GetSqlStringCommand(warningMessages)
                            cmd.CommandTimeout = 100000000
                            ok = db.ExecuteScalar(cmd)
                            cmd.Dispose()
                            ' idpersona, porc_descuento and idauditoria go in as VarChar text, so
                            ' SQL Server converts them to the column types on insert. The two text
                            ' columns are bound directly, with Nothing written as an empty string.
                            warningMessages = "insert into m_personas_descuentos_preferenciales (idpersona,porc_descuento,flag_por_tienda,idauditoria,codigo_estado)" +
                                              " values( @idpersona, @porc_descuento, @flag_por_tienda, @idauditoria, @codigo_estado);"
                            cmd = db.GetSqlStringCommand(warningMessages)
                            cmd.CommandTimeout = 100000000
                            AgregarParametroTexto(cmd, "@idpersona", BE.idpersona)
                            AgregarParametroTexto(cmd, "@porc_descuento", BE.porc_descuento)
                            AgregarParametroTexto(cmd, "@idauditoria", BE.idauditoria)
                            cmd.Parameters.Add(New SqlParameter("@flag_por_tienda", SqlDbType.VarChar))
                            cmd.Parameters("@flag_por_tienda").Value = If(BE.flag_por_tienda, "")
                            cmd.Parameters.Add(New SqlParameter("@codigo_estado", SqlDbType.VarChar))
                            cmd.Parameters("@codigo_estado").Value = If(BE.codigo_estado, "")
                            ' Details are written only when exactly one header row was inserted;
                            ' any other count takes the rollback branch below.
                            ok2 = db.ExecuteNonQuery(cmd, tx) = 1
                            If ok2 Then
                                ' Count is read on each list, so a list left as Nothing throws
                                ' here; the catch below then rolls back the header and audit rows
                                ' too.
                                If BE.marcas.Count > 0 Then
                                    cmd.Dispose()
                                    Dim marcas As New TelviZo.BusinessEntities.DescuentosPreferenciales_BE.MarcasBE

                                    warningMessages = "insert into M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA (idpersona,codigo_marca,porc_descuento) values(@idpersona,@codigo_marca,@porc_descuento); "
                                    ' Each brand gets a fresh command enlisted in tx. A failing
                                    ' insert throws and undoes everything, while its row count is
                                    ' not inspected.
                                    For Each marcas In BE.marcas
                                        cmd = db.GetSqlStringCommand(warningMessages)
                                        cmd.CommandTimeout = 100000000
                                        AgregarParametroTexto(cmd, "@idpersona", BE.idpersona)
                                        AgregarParametroTexto(cmd, "@codigo_marca", marcas.codigo_marca)
                                        AgregarParametroTexto(cmd, "@porc_descuento", marcas.porc_descuento)
                                        db.ExecuteNonQuery(cmd, tx)
                                        cmd.Dispose()
                                    Next
                                End If
                                If BE.marca_categoria.Count > 0 Then
                                    cmd.Dispose()
                                    Dim marca_categoria As New TelviZo.BusinessEntities.DescuentosPreferenciales_BE.MarcaCategoriaBE

                                    warningMessages = "insert into M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA_CATEGORIA (idpersona,codigo_marca,IDCATEGORIA,porc_descuento) values(@idpersona,@codigo_marca,@idcategoria,@porc_descuento); "
                                    ' Same pattern as the brand loop, with the category id added,
                                    ' so each row is keyed by person, brand and category.
                                    For Each marca_categoria In BE.marca_categoria
                                        cmd = db.GetSqlStringCommand(warningMessages)
                                        cmd.CommandTimeout = 100000000
                                        AgregarParametroTexto(cmd, "@idpersona", BE.idpersona)
                                        AgregarParametroTexto(cmd, "@codigo_marca", marca_categoria.codigo_marca)
                                        AgregarParametroTexto(cmd, "@idcategoria", marca_categoria.idcategoria)
                                        AgregarParametroTexto(cmd, "@porc_descuento", marca_categoria.porc_descuento)
                                        db.ExecuteNonQuery(cmd, tx)
                                        cmd.Dispose()
                                    Next
                                End If
                                If BE.marca_categoria_item.Count > 0 Then
                                    cmd.Dispose()
                                    Dim marca_categoria_item As New TelviZo.BusinessEntities.DescuentosPreferenciales_BE.MarcasCategoriaItemBE

                                    ' Characteristic rows carry no percentage, only the
                                    ' characteristic id and item id paired with the person.
                                    warningMessages = "insert into M_PERSONAS_DESCUENTOS_PREFERENCIALES_CARACTERISTICA (IDPERSONA, IDCARACTERISTICA, IDCARACTERISTICA_ITEM) " +
                                                      "values(@idpersona,@idcaracteristica,@iditem); "
                                    For Each marca_categoria_item In BE.marca_categoria_item
                                        cmd = db.GetSqlStringCommand(warningMessages)
                                        cmd.CommandTimeout = 100000000
                                        AgregarParametroTexto(cmd, "@idpersona", BE.idpersona)
                                        AgregarParametroTexto(cmd, "@idcaracteristica", marca_categoria_item.IDCARACTERISTICA)
                                        AgregarParametroTexto(cmd, "@iditem", marca_categoria_item.IDITEM)
                                        db.ExecuteNonQuery(cmd, tx)
                                        cmd.Dispose()
                                    Next
                                End If
                                ' Commit comes after all three lists, so a failure in any detail
                                ' insert also discards the header and the audit movement.
                                tx.Commit()
                                Return True
                            Else
                                nuevo = False
                                tx.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Rolls back and rethrows with only the message, so callers see the text but
                    ' not the original exception type or stack.
                    nuevo = False
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' Reached when the audit id is not positive, when Nuevo_Movimientos returns False, or
        ' after the rollback branch.
        Return False
    End Function

    ''' <summary>
    ''' Updates the header matched by idpersona and then rebuilds every detail table for that person
    ''' from the three lists. Unlike nuevo, a non-zero idauditoria from the caller is reused, so the
    ''' movement is added to that existing audit record. If the audit id is not positive or the
    ''' movement fails, no Return runs and the function yields Visual Basic's default False.
    ''' </summary>
    Public Function actualizar(ByVal BE As TelviZo.BusinessEntities.DescuentosPreferenciales_BE) As Boolean
        Dim cmd As Common.DbCommand
        Dim warningMessages As String = ""
        'usar segun el motor de la base de datos
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Try
            Using cn As Common.DbConnection = db.CreateConnection()
                cn.Open()
                'Usar cuando se controla la transaccionalidad
                Dim tx As Common.DbTransaction = cn.BeginTransaction()
                Try
                    ' Zero means no audit record yet, so one is created here; any positive id is
                    ' kept as it is.
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("m_personas_descuentos_preferenciales", tx)
                    End If
                    If BE.idauditoria > 0 Then
                        Dim ok2 As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, "", tx)
                        If ok2 Then
                            warningMessages = "UPDATE m_personas_descuentos_preferenciales SET idpersona=@idpersona,porc_descuento=@porc_descuento," +
                                              "flag_por_tienda=@flag_por_tienda,idauditoria=@idauditoria,codigo_estado=@codigo_estado " +
                                              "WHERE idpersona=@idpersona"
                            'Ejecucion del comando sql
                            cmd = db.GetSqlStringCommand(warningMessages)
                            cmd.CommandTimeout = 100000000
                            AgregarParametroTexto(cmd, "@idpersona", BE.idpersona)
                            AgregarParametroTexto(cmd, "@porc_descuento", BE.porc_descuento)
                            AgregarParametroTexto(cmd, "@idauditoria", BE.idauditoria)
                            cmd.Parameters.Add(New SqlParameter("@flag_por_tienda", SqlDbType.VarChar))
                            cmd.Parameters("@flag_por_tienda").Value = If(BE.flag_por_tienda, "")
                            cmd.Parameters.Add(New SqlParameter("@codigo_estado", SqlDbType.VarChar))
                            cmd.Parameters("@codigo_estado").Value = If(BE.codigo_estado, "")
                            ' A header update that matches no row rolls back and returns False, so
                            ' this method never creates a missing header.
                            ok2 = db.ExecuteNonQuery(cmd, tx) = 1
                            If ok2 Then
                                ' The detail rows are always replaced by the three lists, so a list
                                ' that comes empty leaves no rows of its kind.
                                cmd.Dispose()
                                Dim marcas As New TelviZo.BusinessEntities.DescuentosPreferenciales_BE.MarcasBE

                                Dim marca_categoria As New TelviZo.BusinessEntities.DescuentosPreferenciales_BE.MarcaCategoriaBE
                                Dim marca_categoria_item As TelviZo.BusinessEntities.DescuentosPreferenciales_BE.MarcasCategoriaItemBE
                                ' The three deletes run as one batch sharing the single @idpersona
                                ' parameter. They all finish inside tx before any insert starts.
                                warningMessages = "delete from M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA where idpersona=@idpersona; " +
                                    " delete from M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA_CATEGORIA where idpersona=@idpersona; " +
                                    " delete from M_PERSONAS_DESCUENTOS_PREFERENCIALES_CARACTERISTICA where idpersona=@idpersona; "
                                cmd = db.GetSqlStringCommand(warningMessages)
                                cmd.CommandTimeout = 100000000
                                AgregarParametroTexto(cmd, "@idpersona", BE.idpersona)
                                db.ExecuteNonQuery(cmd, tx)
                                cmd.Dispose()

                                warningMessages = "insert M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA (idpersona,codigo_marca,porc_descuento) values(@idpersona,@codigo_marca,@porc_descuento); "
                                ' No Count check is made here: an empty list runs zero times and
                                ' leaves its table empty for the person.
                                For Each marcas In BE.marcas
                                    cmd = db.GetSqlStringCommand(warningMessages)
                                    cmd.CommandTimeout = 100000000
                                    AgregarParametroTexto(cmd, "@idpersona", BE.idpersona)
                                    AgregarParametroTexto(cmd, "@codigo_marca", marcas.codigo_marca)
                                    AgregarParametroTexto(cmd, "@porc_descuento", marcas.porc_descuento)
                                    db.ExecuteNonQuery(cmd, tx)
                                    cmd.Dispose()
                                Next
                                warningMessages = "insert into M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA_CATEGORIA (idpersona,codigo_marca,IDCATEGORIA,porc_descuento) values(@idpersona,@codigo_marca,@idcategoria,@porc_descuento); "
                                For Each marca_categoria In BE.marca_categoria
                                    cmd = db.GetSqlStringCommand(warningMessages)
                                    cmd.CommandTimeout = 100000000
                                    AgregarParametroTexto(cmd, "@idpersona", BE.idpersona)
                                    AgregarParametroTexto(cmd, "@codigo_marca", marca_categoria.codigo_marca)
                                    AgregarParametroTexto(cmd, "@idcategoria", marca_categoria.idcategoria)
                                    AgregarParametroTexto(cmd, "@porc_descuento", marca_categoria.porc_descuento)
                                    db.ExecuteNonQuery(cmd, tx)
                                    cmd.Dispose()
                                Next
                                warningMessages = "insert into M_PERSONAS_DESCUENTOS_PREFERENCIALES_CARACTERISTICA (idpersona,IDCARACTERISTICA,IDCARACTERISTICA_ITEM) values(@idpersona,@idcaracteristica,@iditem); "
                                For Each marca_categoria_item In BE.marca_categoria_item
                                    cmd = db.GetSqlStringCommand(warningMessages)
                                    cmd.CommandTimeout = 100000000
                                    AgregarParametroTexto(cmd, "@idpersona", BE.idpersona)
                                    AgregarParametroTexto(cmd, "@idcaracteristica", marca_categoria_item.IDCARACTERISTICA)
                                    AgregarParametroTexto(cmd, "@iditem", marca_categoria_item.IDITEM)
                                    db.ExecuteNonQuery(cmd, tx)
                                    cmd.Dispose()
                                Next
                                ' As in nuevo, one commit covers the header update, the deletes
                                ' and all re-inserts.
                                tx.Commit()
                                Return True
                            Else
                                tx.Rollback()
                                Return False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    actualizar = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Physically deletes the header row for the id, with no audit movement. It commits only when
    ''' exactly one row goes, so an unknown id rolls back and returns False. This statement names
    ''' only the header table.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer) As Boolean
        Dim cmd As Common.DbCommand
        Dim warningMessages As String

        'usar segun el motor de la base de datos
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Try
            Using cn As Common.DbConnection = db.CreateConnection()
                cn.Open()
                'Usar cuando se controla la transaccionalidad
                Dim tx As Common.DbTransaction = cn.BeginTransaction()
                Try

                    warningMessages = "DELETE FROM m_personas_descuentos_preferenciales WHERE idpersona=@1"

                    'Ejecucion del comando sql
                    cmd = db.GetSqlStringCommand(warningMessages)
                    cmd.CommandTimeout = 100000000
                    ' The id is bound as Int here, unlike the VarChar text parameters used by the
                    ' insert and update methods.
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))

                    'Parametros
                    cmd.Parameters("@1").Value = id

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
    ''' Returns True when personas_onomastico holds at least one row in state '01' for the person
    ''' and brand whose fecha, plus 360 days, is still later than now.
    ''' </summary>
    Public Function verificarCumple(ByVal id As Integer, ByVal codigo_marca_sucursal As Integer) As Boolean
        Dim cmd As Common.DbCommand
        Dim warningMessages As String

        'usar segun el motor de la base de datos
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Try
            Using cn As Common.DbConnection = db.CreateConnection()
                cn.Open()
                'Usar cuando se controla la transaccionalidad
                Dim tx As Common.DbTransaction = cn.BeginTransaction()
                Try

                    ' Adding an integer to a datetime in SQL Server adds days. A fecha 100 days
                    ' ago gives a result 260 days ahead, so the row counts. A fecha 400 days ago
                    ' gives a result 40 days past, so it does not count.
                    warningMessages = "Select * from personas_onomastico where codigo_estado = '01' and (fecha + 360) > getdate() and idpersona=@1 and codigo_marca=@2"

                    'Ejecucion del comando sql
                    cmd = db.GetSqlStringCommand(warningMessages)
                    cmd.CommandTimeout = 100000000
                    'Parametros
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = id
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int))
                    cmd.Parameters("@2").Value = codigo_marca_sucursal

                    ' Only the row count of the first result table matters; the column values are
                    ' not read.
                    If db.ExecuteDataSet(cmd, tx).Tables(0).Rows.Count > 0 Then
                        Return True
                    Else
                        Return False
                    End If

                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Voids a header by setting codigo_estado to '02' and stamping the audit id, after logging
    ''' movement 5. The row is kept. IdAuditoria is ByVal, so a newly created audit id is not handed
    ''' back to the caller.
    ''' </summary>
    Public Function Anula(ByVal Id As Integer, ByVal IdAuditoria As Integer) As Boolean
        Dim cmd As Common.DbCommand
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dr As DataTable
        dr = New DataTable

        Dim warningMessages As String
        Try
            Using cn As Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim tx As Common.DbTransaction = cn.BeginTransaction()
                Try

                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("m_personas_descuentos_preferenciales", tx)
                    End If
                    If IdAuditoria > 0 Then
                        Dim ok2 As Boolean = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "", tx)
                        If ok2 Then

                            ' Both values are Integers, so CStr yields only digits and an optional
                            ' minus sign. For example, Id 42 produces WHERE idpersona='42', and
                            ' SQL Server converts the quoted text for the comparison.
                            warningMessages = "UPDATE m_personas_descuentos_preferenciales SET idauditoria='" + CStr(IdAuditoria) + "',codigo_estado='02' " +
                                              "WHERE idpersona='" + CStr(Id) + "'"

                            cmd = db.GetSqlStringCommand(warningMessages)
                            cmd.CommandTimeout = 100000000
                            ' Unlike the other writers, any positive count is accepted here, not
                            ' just exactly one row.
                            ok2 = db.ExecuteNonQuery(cmd, tx) >= 1
                            If ok2 Then
                                tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit id is not positive, the movement fails, or no header
                    ' matched; the transaction is never committed.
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
    ''' Reads the header by id outside any transaction and copies the resulting DataTable into a new
    ''' entity through Util.llenaEntidad. Detail lists are not loaded here; the traerDesctos methods
    ''' read them separately.
    ''' </summary>
    Public Function traerPorID(ByVal id As Integer) As TelviZo.BusinessEntities.DescuentosPreferenciales_BE
        Dim BE As New TelviZo.BusinessEntities.DescuentosPreferenciales_BE
        Dim cmd As Common.DbCommand
        Dim warningMessages As String
        Dim dr As DataTable
        dr = New DataTable

        warningMessages = "select idpersona,porc_descuento,flag_por_tienda,idauditoria,codigo_estado from m_personas_descuentos_preferenciales with (nolock) " +
                          "where idpersona=@1"

        'usar segun el motor de la base de datos
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        'Ejecucion del comando sql
        cmd = db.GetSqlStringCommand(warningMessages)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id
            'Obteniendo el dataset resultado de la ejecución del comando sql
            dr = db.ExecuteDataSet(cmd).Tables(0)
            'Llenando la entidad con data del data set
            BE = Util.llenaEntidad(BE, dr)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return BE
    End Function

    ''' <summary>
    ''' Returns every header row joined to m_personas for the person's name and identity number. The
    ''' left join keeps headers with no matching person, with those two columns left NULL.
    ''' </summary>
    Public Function traerTodos(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim cmd As Common.DbCommand
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim warningMessages As String

        warningMessages = "SELECT a.idpersona,porc_descuento,flag_por_tienda,a.idauditoria,a.codigo_estado,b.persona,b.numero_identidad FROM m_personas_descuentos_preferenciales a with (nolock) left join m_personas b on a.idpersona=b.idpersona "
        cmd = db.GetSqlStringCommand(warningMessages)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the brand-level percentages stored for one person, one row per saved brand entry.
    ''' </summary>
    Public Function traerDesctosPorMarca(ByVal idpersona As Integer) As DataTable
        Dim marcas As New TelviZo.BusinessEntities.DescuentosPreferenciales_BE.MarcasBE
        Dim cmd As Common.DbCommand
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dr As DataTable
        dr = New DataTable
        Dim warningMessages As String
        warningMessages = "SELECT idpersona,porc_descuento,codigo_marca FROM M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA with (nolock) where idpersona=@1"
        cmd = db.GetSqlStringCommand(warningMessages)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            'Parametros
            cmd.Parameters("@1").Value = idpersona
            dr = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Returns the category percentages for one brand of one person, with category abbreviations.
    ''' The two integers are joined into the SQL text as digits. The isnull(...)&gt;0 filter drops
    ''' brands with no category rows, because the left join leaves NULL, which becomes 0. It also
    ''' drops categories saved at 0. A brand with categories at 10 and 0 yields one row.
    ''' </summary>
    Public Function traerDesctosPorMarcaPorCategoria(ByVal idpersona As Integer, ByVal codigo_marca As Integer) As DataTable
        Dim marcas As New TelviZo.BusinessEntities.DescuentosPreferenciales_BE.MarcasBE
        Dim cmd As Common.DbCommand
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dr As DataTable
        dr = New DataTable
        Dim warningMessages As String
        warningMessages = ""
        warningMessages = " SELECT a.idpersona,a.codigo_marca,b.idcategoria,categoria=c.abreviado,porc_descuento_categoria=b.porc_descuento" +
                          " FROM M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA a with (nolock)" +
                          " left join M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA_CATEGORIA b with (nolock) on a.IDPERSONA = b.IDPERSONA " +
                          " and a.CODIGO_MARCA=b.CODIGO_MARCA" +
                          " left join familia_categorias c with (nolock) on b.idcategoria=c.idcategoria" +
                          " where a.codigo_marca=" + CStr(codigo_marca) + " and a.idpersona=" + CStr(idpersona) +
                          "  and isnull(b.PORC_DESCUENTO,0)>0 "

        cmd = db.GetSqlStringCommand(warningMessages)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            'Parametros
            cmd.Parameters("@1").Value = idpersona
            dr = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Returns all brand-category rows of a person with the full category name. The inner join
    ''' leaves out rows whose idcategoria has no match in FAMILIA_CATEGORIAS.
    ''' </summary>
    Public Function traerDesctosPorMarcaCategoria(ByVal idpersona As Integer) As DataTable
        Dim marcas As New TelviZo.BusinessEntities.DescuentosPreferenciales_BE.MarcasBE
        Dim cmd As Common.DbCommand
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dr As DataTable
        dr = New DataTable
        Dim warningMessages As String
        warningMessages = "SELECT DPMC.IDPERSONA, DPMC.CODIGO_MARCA, DPMC.IDCATEGORIA, FC.CATEGORIA, DPMC.PORC_DESCUENTO " +
                          "FROM M_PERSONAS_DESCUENTOS_PREFERENCIALES_MARCA_CATEGORIA DPMC with (nolock) " +
                          "JOIN FAMILIA_CATEGORIAS FC with (nolock) ON DPMC.IDCATEGORIA = FC.IDCATEGORIA " +
                          "WHERE DPMC.IDPERSONA=@1"
        cmd = db.GetSqlStringCommand(warningMessages)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            'Parametros
            cmd.Parameters("@1").Value = idpersona
            dr = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Returns the characteristic items saved for a person with their names. Both inner joins must
    ''' match: the item by characteristic and item id, and the characteristic by id.
    ''' </summary>
    Public Function traerDesctosPorCategoria(ByVal idpersona As Integer) As DataTable
        Dim cmd As Common.DbCommand
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dr As DataTable
        dr = New DataTable
        Dim warningMessages As String
        warningMessages = "select a.IDPERSONA,b.IDITEM,b.ITEM,c.IDCARACTERISTICA,c.CARACTERISTICA" +
                          " from M_PERSONAS_DESCUENTOS_PREFERENCIALES_CARACTERISTICA a with (nolock)" +
                          " inner join CARACTERISTICAS_ITEMS b with (nolock) on a.IDCARACTERISTICA=b.IDCARACTERISTICA " +
                          " and b.IDITEM=a.IDCARACTERISTICA_ITEM" +
                          " inner join CARACTERISTICAS c with (nolock) on c.IDCARACTERISTICA=a.IDCARACTERISTICA " +
                          " where a.IDPERSONA=@1 "

        cmd = db.GetSqlStringCommand(warningMessages)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            'Parametros
            cmd.Parameters("@1").Value = idpersona
            dr = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Binds any value as VarChar text. CStr turns Nothing into Nothing, and the If maps that to an
    ''' empty string. Numbers become text through CStr, which follows the current culture's
    ''' formatting. No size is set, so the length comes from the value.
    ''' </summary>
    Private Shared Sub AgregarParametroTexto(ByVal cmd As Common.DbCommand, ByVal nombre As String, ByVal valor As Object)
        cmd.Parameters.Add(New SqlParameter(nombre, SqlDbType.VarChar))
        cmd.Parameters(nombre).Value = If(CStr(valor), "")
    End Sub

End Class
