Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Public Class FamiliaLinea_DAO
    ''' <summary>
    ''' Returns one row per line (rows of familia_lineas with a category) as the first table of the
    ''' result. When Flag_SC is True, the query runs against the connection string in the
    ''' "conexion_central" app setting; otherwise it uses General.Conexion. The optional category
    ''' filter is bound as a parameter, while the idlinea array is turned into SQL text by
    ''' Definiciones.Concatenar.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal idcategoria As String, ByVal idlinea() As String, ByVal Flag_SC As Boolean) As DataTable
        ' IIf is an ordinary function, so both the app setting and General.Conexion are read
        ' before one is chosen, whatever Flag_SC is.
        Dim db As New SqlDatabase(IIf(Flag_SC = True, Configuration.ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim dbCommand As DbCommand

        ' The categories join is a LEFT JOIN, so a line whose category has no row still comes back
        ' with a NULL categoria. The comprador subquery yields the buyer's name, or NULL when
        ' usuario_comprador matches no sys_usuarios row. idauditoria is reported as 0 instead of
        ' NULL.
        Dim strQuery As String = "SELECT a.idcategoria,a.idlinea,a.linea,b.categoria,a.codigo_estado,ISNULL(a.idauditoria,0) AS idauditoria,a.abreviado, comprador=(select nombre from sys_usuarios where codigo_usuario = a.usuario_comprador)  " & _
                                "FROM familia_lineas a with(nolock) " & _
                                    "LEFT JOIN m_familia_categorias b with(nolock) ON a.idcategoria=b.idcategoria " & _
                                 "WHERE a.idcategoria IS NOT NULL "


        ' In VB a Nothing string compares equal to "", so both Nothing and "" skip the category
        ' filter and return lines of every category.
        If idcategoria <> "" Then
            strQuery += "AND a.idcategoria=@idcategoria "
        End If

        ' Whatever Concatenar returns is appended after the optional category condition, so it has
        ' to fit directly after a WHERE/AND chain.
        strQuery += Definiciones.Concatenar(idlinea, "a", "idlinea", True, "S") & " "

        dbCommand = db.GetSqlStringCommand(strQuery)
        ' The parameter is added even when the text has no @idcategoria. SQL Server accepts an
        ' unused parameter, so both shapes of the query share this setup.
        dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idcategoria", SqlDbType.VarChar))
        dbCommand.Parameters("@idcategoria").Value = If(idcategoria, "")

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the message text. The original
            ' exception type and its stack trace are not attached.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Same listing as Listar_Todos, widened with the line's accounts from
    ''' FAMILIA_LINEAS_PLANCONTABLE, the line and category sequence numbers, and the SUNAT family
    ''' and segment. The category is an Integer here, and 0 means no category filter.
    ''' </summary>
    Public Shared Function ListarTodosNuevos(ByVal idcategoria As Integer, ByVal idlinea() As String, ByVal Flag_SC As Boolean) As DataTable
        Dim db As New SqlDatabase(IIf(Flag_SC = True, Configuration.ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim dbCommand As DbCommand

        ' The plan contable join matches on both idlinea and idcategoria. A line with no
        ' accounting row gets '' for every cuenta_* column. categoria is read from
        ' familia_categorias, not from the m_familia_categorias table used by Listar_Todos.
        ' familia_sunat appears twice: raw, where it can be NULL, and as SUNAT with NULL turned
        ' into ''.
        Dim strQuery As String = "SELECT a.idcategoria,a.idlinea,a.linea,b.categoria,a.codigo_estado,ISNULL(a.idauditoria,0) AS idauditoria,a.abreviado, comprador=(select nombre from sys_usuarios where codigo_usuario = a.usuario_comprador)  " & _
                                        ",isnull(c.cuenta_venta,'') as cuenta_venta,isnull(c.cuenta_compra,'') as cuenta_compra,isnull(c.cuenta_activo,'') as cuenta_activo,isnull(c.cuenta_gasto,'') as cuenta_gasto,isnull(c.cuenta_costo,'') as cuenta_costo " & _
                                        " ,secuencia_linea=isnull(a.secuencia_linea,0),secuencia_categoria=isnull(b.secuencia_categoria,0),IsNull(e.idsegmento_sunat,'') as idsegmento_sunat, IsNull(d.idfamilia_sunat,'') as idfamilia_sunat,IsNull(e.segmento_sunat,'') as segmento_sunat,d.familia_sunat, IsNull(d.familia_sunat,'') as SUNAT " & _
                                "FROM familia_lineas a with(nolock) " & _
                                        "LEFT JOIN familia_categorias b  with(nolock) ON a.idcategoria=b.idcategoria " & _
                                        "left join FAMILIA_LINEAS_PLANCONTABLE c  with(nolock) on a.idlinea=c.idlinea and a.idcategoria=c.idcategoria " & _
                                        " left join familia_familia_sunat d with(nolock) on d.idfamilia_sunat = a.idfamilia_sunat left join familia_segmento_sunat e with(nolock) on e.idsegmento_sunat = b.idsegmento_sunat WHERE a.idcategoria IS NOT NULL "


        ' The category is written into the SQL text as a quoted literal, not as a parameter. For
        ' example, idcategoria 5 appends "AND a.idcategoria='5' ".
        If idcategoria <> 0 Then
            strQuery += "AND a.idcategoria='" & idcategoria & "' "
        End If

        strQuery += Definiciones.Concatenar(idlinea, "a", "idlinea", True, "S") & " "

        dbCommand = db.GetSqlStringCommand(strQuery)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when some line of the category already uses the given secuencia_linea. For
    ''' example, if category 3 has lines with sequences 1 and 2, then secuencia 2 counts 1 and gives
    ''' True, while secuencia 4 counts 0 and gives False.
    ''' </summary>
    Public Shared Function buscaSecuencia(ByVal idcategoria As Integer, ByVal secuencia As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim bandera As Boolean
        Dim dbCommand As DbCommand
        Dim strQuery As String = "select count(secuencia_linea) from familia_lineas  with(nolock) where idcategoria=@1  and secuencia_linea=@2"
        dbCommand = db.GetSqlStringCommand(strQuery)
        Try
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            dbCommand.Parameters("@1").Value = idcategoria
            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.Int))
            dbCommand.Parameters("@2").Value = secuencia
            ' ExecuteScalar returns a boxed COUNT result, and the comparison with 0 relies on VB
            ' late-bound conversion. COUNT gives a row even when nothing matches, so the result is
            ' never Nothing here.
            If db.ExecuteScalar(dbCommand) > 0 Then
                bandera = True
            Else
                bandera = False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return bandera
    End Function

    ''' <summary>
    ''' Copies the line's buyer onto all familia_sublineas rows of the same category and line. It
    ''' runs on the caller's transaction, so the change commits or rolls back together with the
    ''' caller's other statements. Nuevo, Actualiza and actualizaCompradorSubLineas all call it
    ''' after their own work.
    ''' </summary>
    Private Shared Function actualizaCompradorSubLineasTX(ByVal db As SqlDatabase, ByVal idcategoria As String, ByVal idlinea As String, ByVal comprador As String, ByVal tx As DbTransaction) As Boolean
        Dim dbCommand As DbCommand = db.GetSqlStringCommand("update familia_sublineas set usuario_comprador = @comprador where idcategoria = @idcategoria and idlinea = @idlinea")
        dbCommand.CommandTimeout = 100000000
        dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@comprador", SqlDbType.VarChar))
        ' A Nothing buyer is stored as "", not as NULL.
        dbCommand.Parameters("@comprador").Value = If(comprador, "")
        dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idcategoria", SqlDbType.VarChar))
        dbCommand.Parameters("@idcategoria").Value = If(idcategoria, "")
        dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idlinea", SqlDbType.VarChar))
        dbCommand.Parameters("@idlinea").Value = If(idlinea, "")
        ' ">= 0" accepts zero affected rows, so a line with no sublines still counts as success.
        ' Errors reach the caller as exceptions, not as False.
        Return db.ExecuteNonQuery(dbCommand, tx) >= 0
    End Function

    ''' <summary>
    ''' Public entry point for the subline buyer update. It opens its own connection and
    ''' transaction, commits when the helper reports success, and rolls back otherwise.
    ''' </summary>
    Public Shared Function actualizaCompradorSubLineas(ByVal idcategoria As String, ByVal idlinea As String, ByVal comprador As String) As Boolean
        Dim bandera As Boolean = False
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using Conexion As DbConnection = db.CreateConnection
                Conexion.Open()
                ' The transaction belongs to this connection. Every command the helper runs must
                ' be passed tx, or it would execute outside the transaction.
                Dim tx As DbTransaction = Conexion.BeginTransaction()
                Try
                    If actualizaCompradorSubLineasTX(db, idcategoria, idlinea, comprador, tx) Then
                        tx.Commit()
                        bandera = True
                    Else
                        bandera = False
                        tx.Rollback()
                    End If

                Catch ex As Exception
                    bandera = False
                    ' The rollback runs before the exception is rethrown. The outer Catch then
                    ' wraps it again, and only the message survives.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return bandera

    End Function

    ''' <summary>
    ''' Counts lines of a category. When idlinea is given, it counts only rows with that idlinea as
    ''' well. For example, idlinea "" returns the number of lines in the category, while idlinea "7"
    ''' returns how many rows of that category have idlinea 7.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal idcategoria As String, ByVal idlinea As String) As Integer
        Dim db As SqlDatabase
        Dim dbCommand As DbCommand
        Dim strQuery As String = "SELECT COUNT(idlinea) FROM familia_lineas  with(nolock) WHERE idcategoria=@idcategoria "
        ' Nothing and "" both leave out the idlinea condition, as in Listar_Todos.
        If idlinea <> "" Then
            strQuery += "AND idlinea=@idlinea"
        End If

        db = New SqlDatabase(General.Conexion)

        dbCommand = db.GetSqlStringCommand(strQuery)
        dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idcategoria", SqlDbType.VarChar))
        dbCommand.Parameters("@idcategoria").Value = If(idcategoria, "")
        dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idlinea", SqlDbType.VarChar))
        dbCommand.Parameters("@idlinea").Value = If(idlinea, "")
        Try
            dbCommand.CommandTimeout = 100000000
            ' COUNT always produces a single integer row, so CInt receives a number and not
            ' DBNull.
            Return CInt(db.ExecuteScalar(dbCommand))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a line inside one transaction and returns its idlinea, or "" when any step reports
    ''' failure. Steps run in this order: audit header when BE has none, audit movement 1 with the
    ''' line name, choose the id, insert, then copy the buyer to sublines. The commit happens only
    ''' after all of them succeed.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Familia_Linea_BE, ByVal Cod_Def As Boolean) As String
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim strQuery As String = ""
        Dim idlinea As String = ""
        Try
            Using Conexion As DbConnection = db.CreateConnection
                Conexion.Open()
                Dim tx As DbTransaction = Conexion.BeginTransaction()
                Try
                    ' Auditoria_DAO receives the same transaction, and its calls are made before
                    ' the insert. The later insert stores BE.IdAuditoria, so the header id must
                    ' exist first. An id of 0 or less ends the method with a rollback.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("familia_lineas", tx)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Linea, tx) = True Then

                            ' With Cod_Def True, the caller supplies the id in BE.Idlinea and no
                            ' lookup is done. Otherwise the next id is derived from the highest
                            ' existing idlinea.
                            If Cod_Def = True Then
                                idlinea = BE.Idlinea
                            Else
                                ' The query reads across the whole table, not within
                                ' BE.Idcategoria, so computed ids are numbered table-wide. UPDLOCK
                                ' with HOLDLOCK keeps the range locked until commit or rollback,
                                ' so a second Nuevo reading the top id waits until this
                                ' transaction ends.
                                strQuery = "SELECT TOP 1  idlinea FROM familia_lineas  with(updlock, holdlock) ORDER BY idlinea DESC"
                                dbCommand = db.GetSqlStringCommand(strQuery)
                                dbCommand.CommandTimeout = 100000000
                                Using dr As DbDataReader = db.ExecuteReader(dbCommand, tx)
                                    If dr.HasRows Then
                                        While dr.Read
                                            ' Val parses the value as a number, and the sum is
                                            ' converted back into the String idlinea. For example,
                                            ' a top idlinea of 41 gives "42", and an empty table
                                            ' gives "1" on the Else branch.
                                            idlinea = Val(dr("idlinea")) + 1
                                        End While
                                    Else
                                        idlinea = 1
                                    End If
                                End Using
                                ' The reader is closed by its Using block, and the command is
                                ' disposed before the variable is reused for the INSERT.
                                dbCommand.Dispose()
                            End If

                            strQuery = "INSERT INTO familia_lineas (idcategoria,idlinea,linea,codigo_estado,abreviado,idauditoria,usuario_comprador,secuencia_linea,idfamilia_sunat) VALUES (@idcategoria,@idlinea,@linea,@codigo_estado,@abreviado,@idauditoria,@usuario_comprador,@secuencia_linea,@idfamilia_sunat);"
                            dbCommand = db.GetSqlStringCommand(strQuery)
                            dbCommand.CommandTimeout = 100000000
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idcategoria", SqlDbType.VarChar))
                            ' Nothing strings are sent as "". The two integer fields are sent as
                            ' they are, so BE must hold valid numbers for them.
                            dbCommand.Parameters("@idcategoria").Value = If(BE.Idcategoria, "")
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idlinea", SqlDbType.VarChar))
                            dbCommand.Parameters("@idlinea").Value = If(idlinea, "")
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@linea", SqlDbType.VarChar))
                            dbCommand.Parameters("@linea").Value = If(BE.Linea, "")
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@codigo_estado", SqlDbType.VarChar))
                            dbCommand.Parameters("@codigo_estado").Value = If(BE.Codigo_Estado, "")
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@abreviado", SqlDbType.VarChar))
                            dbCommand.Parameters("@abreviado").Value = If(BE.Abreviado, "")
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idauditoria", SqlDbType.Int))
                            dbCommand.Parameters("@idauditoria").Value = BE.IdAuditoria
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@usuario_comprador", SqlDbType.VarChar))
                            dbCommand.Parameters("@usuario_comprador").Value = If(BE.Usuario_comprador, "")
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@secuencia_linea", SqlDbType.Int))
                            dbCommand.Parameters("@secuencia_linea").Value = BE.Secuencia_linea
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idfamilia_sunat", SqlDbType.VarChar))
                            dbCommand.Parameters("@idfamilia_sunat").Value = If(BE.IdFamilia_SUNAT, "")
                            ' The insert has to report at least one row. Otherwise control drops
                            ' to the rollback below and the method returns "".
                            If db.ExecuteNonQuery(dbCommand, tx) >= 1 Then
                                ' A newly created line may have no sublines. The helper still
                                ' returns True in that case, so the commit goes ahead.
                                If actualizaCompradorSubLineasTX(db, BE.Idcategoria, idlinea, BE.Usuario_comprador, tx) Then
                                    tx.Commit()
                                    Return idlinea
                                End If
                            End If
                        End If
                    End If
                    ' Reached whenever an audit step, the insert or the subline update returns a
                    ' failing result. No exception is involved in that case, so the caller only
                    ' sees "".
                    tx.Rollback()
                    Return ""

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
    ''' Loads one line by category and idlinea into a Familia_Linea_BE. When no row matches, it
    ''' returns a fresh object with Idlinea set to "", which is how the caller can tell "not found"
    ''' from a real line.
    ''' </summary>
    Public Shared Function Obtener(ByVal idcategoria As String, ByVal idlinea As String, ByVal Flag_SC As Boolean) As Familia_Linea_BE
        Dim db As New SqlDatabase(IIf(Flag_SC = True, Configuration.ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim dbCommand As DbCommand
        Dim strQuery As String = "SELECT a.idcategoria,a.idlinea,a.linea,a.abreviado,a.codigo_estado,a.idauditoria,a.usuario_comprador,a.secuencia_linea,a.idfamilia_sunat  FROM familia_lineas a  with(nolock) WHERE a.idcategoria=@idcategoria AND a.idlinea=@idlinea"
        dbCommand = db.GetSqlStringCommand(strQuery)
        dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idcategoria", SqlDbType.VarChar))
        dbCommand.Parameters("@idcategoria").Value = If(idcategoria, "")
        dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idlinea", SqlDbType.VarChar))
        dbCommand.Parameters("@idlinea").Value = If(idlinea, "")

        Dim oBE As New Familia_Linea_BE()

        Try
            dbCommand.CommandTimeout = 100000000
            ' This reader is not tied to a transaction. The same connection choice made through
            ' Flag_SC applies as in the listings.
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    ' If several rows matched, the loop overwrites the fields, and the values of
                    ' the last row read are returned.
                    While dr.Read
                        ' Each NULL column is replaced with a default: "" for text, 0 for
                        ' idauditoria and secuencia_linea, and "01" for codigo_estado. The
                        ' assignments rely on late-bound conversion from Object.
                        oBE.Idcategoria = (IIf(IsDBNull(dr("idcategoria")), "", dr("idcategoria")))
                        oBE.Idlinea = (IIf(IsDBNull(dr("idlinea")), "", dr("idlinea")))
                        oBE.Linea = (IIf(IsDBNull(dr("linea")), "", dr("linea")))
                        oBE.Abreviado = (IIf(IsDBNull(dr("abreviado")), "", dr("abreviado")))
                        oBE.Codigo_Estado = (IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado")))
                        oBE.IdAuditoria = (IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria")))
                        oBE.Usuario_comprador = (IIf(IsDBNull(dr("usuario_comprador")), "", dr("usuario_comprador")))
                        oBE.Secuencia_linea = (IIf(IsDBNull(dr("secuencia_linea")), 0, dr("secuencia_linea")))
                        oBE.IdFamilia_SUNAT = (IIf(IsDBNull(dr("idfamilia_sunat")), "", dr("idfamilia_sunat")))
                    End While
                    Return oBE
                End If
            End Using
            ' This is the not-found path. All other properties keep whatever defaults a new
            ' Familia_Linea_BE has.
            oBE.Idlinea = ""
            Return oBE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Updates a line's data under audit in one transaction, then copies the buyer to its sublines.
    ''' It returns True only when all steps succeed. A rollback and False follow otherwise, and
    ''' exceptions are rethrown after a rollback.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Familia_Linea_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim strQuery As String = ""
        Try
            Using Conexion As DbConnection = db.CreateConnection
                Conexion.Open()
                Dim tx As DbTransaction = Conexion.BeginTransaction()
                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("familia_lineas", tx)
                    If BE.IdAuditoria > 0 Then
                        ' Movement type 2 is recorded here, where Nuevo records type 1. The
                        ' movement text is the line name.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Linea, tx) = True Then
                            ' The key columns idcategoria and idlinea appear only in the WHERE
                            ' clause, so this method cannot move a line to another category or id.
                            strQuery = "UPDATE familia_lineas SET linea=@linea,abreviado=@abreviado,codigo_estado=@codigo_estado,usuario_comprador=@usuario_comprador, idauditoria=@idauditoria, secuencia_linea=@secuencia_linea, idfamilia_sunat=@idfamilia_sunat WHERE idcategoria=@idcategoria AND idlinea=@idlinea"

                            dbCommand = db.GetSqlStringCommand(strQuery)
                            dbCommand.CommandTimeout = 100000000
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@linea", SqlDbType.VarChar))
                            dbCommand.Parameters("@linea").Value = If(BE.Linea, "")
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@abreviado", SqlDbType.VarChar))
                            dbCommand.Parameters("@abreviado").Value = If(BE.Abreviado, "")
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@codigo_estado", SqlDbType.VarChar))
                            dbCommand.Parameters("@codigo_estado").Value = If(BE.Codigo_Estado, "")
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@usuario_comprador", SqlDbType.VarChar))
                            dbCommand.Parameters("@usuario_comprador").Value = If(BE.Usuario_comprador, "")
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idauditoria", SqlDbType.Int))
                            dbCommand.Parameters("@idauditoria").Value = BE.IdAuditoria
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@secuencia_linea", SqlDbType.Int))
                            dbCommand.Parameters("@secuencia_linea").Value = BE.Secuencia_linea
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idfamilia_sunat", SqlDbType.VarChar))
                            dbCommand.Parameters("@idfamilia_sunat").Value = If(BE.IdFamilia_SUNAT, "")
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idcategoria", SqlDbType.VarChar))
                            dbCommand.Parameters("@idcategoria").Value = If(BE.Idcategoria, "")
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idlinea", SqlDbType.VarChar))
                            dbCommand.Parameters("@idlinea").Value = If(BE.Idlinea, "")
                            ' The check requires exactly one affected row. A missing key (0 rows)
                            ' or a key shared by several rows (more than 1) leads to a rollback
                            ' and False.
                            If db.ExecuteNonQuery(dbCommand, tx) = 1 Then
                                If actualizaCompradorSubLineasTX(db, BE.Idcategoria, BE.Idlinea, BE.Usuario_comprador, tx) Then
                                    tx.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    tx.Rollback()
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
    ''' Lists active lines for a combo box, ordered by name. A NULL codigo_estado is treated as
    ''' "01", so such lines are included. The function has no declared return type, so callers
    ''' receive the DataTable typed as Object.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal idcategoria As String, ByVal Flag_SC As Boolean)
        Dim db As New SqlDatabase(IIf(Flag_SC = True, Configuration.ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim dbCommand As DbCommand

        Dim strQuery As String = "SELECT idlinea,linea,ISNULL(abreviado,'') AS abreviado,secuencia_linea, IDCATEGORIA FROM familia_lineas  with(nolock) WHERE ISNULL(codigo_estado,'01')='01' "
        If idcategoria <> "" Then
            strQuery += " AND idcategoria=@idcategoria "
        End If
        strQuery += "ORDER BY linea"
        dbCommand = db.GetSqlStringCommand(strQuery)
        dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idcategoria", SqlDbType.VarChar))
        dbCommand.Parameters("@idcategoria").Value = If(idcategoria, "")
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same query as Lista_CB. When Flag_Todos is True, it also appends a "TODAS LAS LINEAS" row
    ''' with idlinea 0.
    ''' </summary>
    Public Shared Function Lista_CB2(ByVal idcategoria As String, ByVal Flag_SC As Boolean, ByVal Flag_Todos As Boolean)
        Dim db As New SqlDatabase(IIf(Flag_SC = True, Configuration.ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim dbCommand As DbCommand
        Dim tbl_temporal As DataTable = New DataTable()
        Dim strQuery As String = "SELECT idlinea,linea,ISNULL(abreviado,'') AS abreviado,secuencia_linea, IDCATEGORIA FROM familia_lineas  with(nolock) WHERE ISNULL(codigo_estado,'01')='01' "
        If idcategoria <> "" Then
            strQuery += " AND idcategoria=@idcategoria "
        End If
        strQuery += "ORDER BY linea"
        dbCommand = db.GetSqlStringCommand(strQuery)
        dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idcategoria", SqlDbType.VarChar))
        dbCommand.Parameters("@idcategoria").Value = If(idcategoria, "")
        Try
            dbCommand.CommandTimeout = 100000000
            tbl_temporal = db.ExecuteDataSet(dbCommand).Tables(0)

            ' The extra row is added after the ORDER BY result is loaded, so it is the last row
            ' and not sorted among the others. Its columns other than idlinea and linea are
            ' DBNull.
            If Flag_Todos = True Then
                Dim nuevarow As DataRow
                nuevarow = tbl_temporal.NewRow
                nuevarow("idlinea") = 0
                nuevarow("linea") = "TODAS LAS LINEAS"
                tbl_temporal.Rows.Add(nuevarow)
                ' AcceptChanges marks the appended row as Unchanged, so the table does not report
                ' it as a pending insert.
                tbl_temporal.AcceptChanges()
            End If
            Return tbl_temporal
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists lines of every state, including codigo_estado, optionally for one category. "WHERE
    ''' 1=1" lets the category condition start with AND in every case.
    ''' </summary>
    Public Shared Function Lista_Todas_CB(ByVal idcategoria As String, ByVal Flag_SC As Boolean)
        Dim db As New SqlDatabase(IIf(Flag_SC = True, Configuration.ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim dbCommand As DbCommand
        Dim strQuery As String = "SELECT idlinea,linea,ISNULL(abreviado,'') AS abreviado,secuencia_linea, IDCATEGORIA, codigo_estado  FROM familia_lineas  with(nolock) WHERE 1=1 "
        If idcategoria <> "" Then
            strQuery += " AND idcategoria=@idcategoria "
        End If
        strQuery += "ORDER BY linea"
        dbCommand = db.GetSqlStringCommand(strQuery)
        dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idcategoria", SqlDbType.VarChar))
        dbCommand.Parameters("@idcategoria").Value = If(idcategoria, "")
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' filtro is appended verbatim right after "WHERE 1=1 " with no connector added. The caller
    ''' must therefore start it with something like "AND ...". An empty filtro lists all lines.
    ''' </summary>
    Public Shared Function Lista_Todas_Lineas(ByVal filtro As String, ByVal Flag_SC As Boolean)
        Dim db As New SqlDatabase(IIf(Flag_SC = True, Configuration.ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim dbCommand As DbCommand
        Dim strQuery As String = "SELECT idlinea,linea,ISNULL(abreviado,'') AS abreviado,secuencia_linea, IDCATEGORIA, codigo_estado  FROM familia_lineas  with(nolock) WHERE 1=1 "
        If filtro <> "" Then strQuery += filtro
        strQuery += " ORDER BY linea"
        dbCommand = db.GetSqlStringCommand(strQuery)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns distinct lines found in the view vw_parametro_surtidos, skipping rows with a NULL
    ''' idlinea.
    ''' </summary>
    Public Shared Function Lista_Todas_Lineas2(ByVal filtro As String, ByVal Flag_SC As Boolean)
        Dim db As New SqlDatabase(IIf(Flag_SC = True, Configuration.ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim dbCommand As DbCommand
        Dim strQuery As String = " select distinct idlinea,linea,IDCATEGORIA from vw_parametro_surtidos with(nolock)  where idlinea is not null "
        ' Unlike Lista_Todas_Lineas, this method inserts " and " itself, so filtro here must be a
        ' bare condition without a leading AND.
        If filtro <> "" Then strQuery &= " and  " & filtro
        strQuery &= " order by linea "
        dbCommand = db.GetSqlStringCommand(strQuery)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a line's accounting rows and the line itself in one batch, without an explicit
    ''' transaction. It returns True when the batch reports at least one affected row. Otherwise no
    ''' Return is reached and the function yields False.
    ''' </summary>
    Public Shared Function Elimina(ByVal idcategoria As String, ByVal idlinea As String) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim strQuery As String = ""
        Try
            strQuery = "delete from FAMILIA_LINEAS_PLANCONTABLE where idcategoria=@idcategoria AND idlinea=@idlinea;" & "DELETE FROM familia_lineas WHERE idcategoria=@idcategoria AND idlinea=@idlinea; delete from FAMILIA_LINEAS_PLANCONTABLE where  idcategoria=@idcategoria AND idlinea=@idlinea"
            dbCommand = db.GetSqlStringCommand(strQuery)
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idcategoria", SqlDbType.VarChar))
            dbCommand.Parameters("@idcategoria").Value = If(idcategoria, "")
            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idlinea", SqlDbType.VarChar))
            dbCommand.Parameters("@idlinea").Value = If(idlinea, "")
            ' For a batch, ExecuteNonQuery reports the rows affected by all its statements
            ' combined. A line that has no plan contable row still counts 1 when its
            ' familia_lineas row is deleted.
            If db.ExecuteNonQuery(dbCommand) >= 1 Then
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes the line's accounts under audit in one transaction. The same statement applies the
    ''' accounts to FAMILIA_LINEAS_PLANCONTABLE and to the FAMILIA_SUBLINEAS_PLANCONTABLE rows of
    ''' the same category and line. The audit header is created against the plan contable table, and
    ''' the movement uses a fixed description instead of the line name.
    ''' </summary>
    Public Shared Function ActualizaCuentaLinea(ByVal BE As Familia_Linea_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim strQuery As String = ""
        Try
            Using Conexion As DbConnection = db.CreateConnection
                Conexion.Open()
                Dim tx As DbTransaction = Conexion.BeginTransaction()
                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("FAMILIA_LINEAS_PLANCONTABLE", tx)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "ACTUALIZACION DE CUENTA CONTABLE", tx) = True Then
                            ' Both UPDATEs share the same parameters, so every subline row of the
                            ' line receives exactly the line's accounts and plan contable id.
                            ' Neither statement inserts a row, so a line without a plan contable
                            ' row is left unchanged.
                            strQuery = "UPDATE FAMILIA_LINEAS_PLANCONTABLE SET cuenta_venta=@1,cuenta_compra=@2,cuenta_activo=@3,cuenta_gasto=@6,cuenta_costo=@7,idplancontable=@4 WHERE idlinea=@5 AND idcategoria=@8; UPDATE FAMILIA_SUBLINEAS_PLANCONTABLE SET cuenta_venta=@1,cuenta_compra=@2,cuenta_activo=@3,cuenta_gasto=@6,cuenta_costo=@7,idplancontable=@4 WHERE idlinea=@5 AND idcategoria=@8 "
                            dbCommand = db.GetSqlStringCommand(strQuery)
                            dbCommand.CommandTimeout = 100000000
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.VarChar))
                            ' In VB, comparing a String with Nothing is True for both Nothing and
                            ' "". An empty account therefore becomes NULL in the database, not ''.
                            dbCommand.Parameters("@1").Value = IIf(BE.Cuenta_venta = Nothing, DBNull.Value, BE.Cuenta_venta)
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            dbCommand.Parameters("@2").Value = IIf(BE.Cuenta_compra = Nothing, DBNull.Value, BE.Cuenta_compra)
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                            dbCommand.Parameters("@3").Value = IIf(BE.Cuenta_activo = Nothing, DBNull.Value, BE.Cuenta_activo)
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@4", SqlDbType.Int))
                            dbCommand.Parameters("@4").Value = BE.Idplancontable
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@5", SqlDbType.Int))
                            ' idlinea is sent as an Int parameter, so BE.Idlinea has to hold a
                            ' numeric text. The category is sent as VarChar.
                            dbCommand.Parameters("@5").Value = BE.Idlinea
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@6", SqlDbType.VarChar))
                            dbCommand.Parameters("@6").Value = IIf(BE.Cuenta_gasto = Nothing, DBNull.Value, BE.Cuenta_gasto)
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@7", SqlDbType.VarChar))
                            dbCommand.Parameters("@7").Value = IIf(BE.Cuenta_costo = Nothing, DBNull.Value, BE.Cuenta_costo)
                            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@8", SqlDbType.VarChar))
                            dbCommand.Parameters("@8").Value = If(BE.Idcategoria, "")

                            ' The affected count is summed over both UPDATEs. The write succeeds
                            ' when the line row or any subline row matched. It rolls back when
                            ' neither table had a row for this category and line.
                            If db.ExecuteNonQuery(dbCommand, tx) >= 1 Then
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
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the accounting row of one line, with NULL accounts shown as ''. idplancontable is
    ''' returned as stored and can be NULL. A line without a row gives an empty table, not an
    ''' exception.
    ''' </summary>
    Public Shared Function traerCuentaLinea(ByVal idcategoria As Integer, ByVal idlinea As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim strQuery As String = "SELECT isnull(cuenta_venta,'') as cuenta_venta,isnull(cuenta_compra,'') as cuenta_compra,isnull(cuenta_activo,'') as cuenta_activo,isnull(cuenta_gasto,'') as cuenta_gasto ,isnull(cuenta_costo,'') as cuenta_costo ,idplancontable from FAMILIA_LINEAS_PLANCONTABLE  with(nolock) where idcategoria=@1 and idlinea=@2"
        dbCommand = db.GetSqlStringCommand(strQuery)
        Dim dtDatos As New DataTable
        Dim columna As New DataColumn
        Try

            dbCommand.CommandTimeout = 100000000
            ' Category and line are sent as Int parameters here, so callers pass integer ids
            ' rather than the strings used by most other methods.
            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            dbCommand.Parameters("@1").Value = idcategoria
            dbCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.Int))
            dbCommand.Parameters("@2").Value = idlinea
            dtDatos = db.ExecuteDataSet(dbCommand).Tables(0)
            Return dtDatos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
