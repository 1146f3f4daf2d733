Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Configuration

''' <summary>
''' Shared functions read and write rows of m_marcas. Nuevo and Actualiza record an audit header and
''' movement through Auditoria_DAO on the same transaction before writing, so the audit and the
''' brand row commit or roll back together. Obtener and Lista_CB can instead use the connection
''' string in the appSettings key "conexion_central" when Flag_SC is True.
''' </summary>
Public Class Marca_DAO

    ''' <summary>
    ''' filtro is appended as raw SQL after "and", so the caller supplies a complete condition such
    ''' as "codigo_estado='01'". An empty filtro returns all brands ordered by name, with a NULL
    ''' idauditoria returned as 0.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        ' The always-true "1=1" lets the optional filter always be joined with "and" without
        ' checking whether a WHERE clause already exists.
        Dim sql As String = "SELECT codigo_marca,marca,codigo_estado,ISNULL(idauditoria,0) AS idauditoria FROM m_marcas where 1=1 "
        If filtro <> "" Then sql &= " and  " & filtro
        sql &= " order by marca"
        Dim dbcmd As Common.DbCommand = db.GetSqlStringCommand(sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbcmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists each distinct code and name pair from vw_parametro_surtidos, skipping rows without a
    ''' brand code. filtro follows the same raw-condition rule as Listar_Todos.
    ''' </summary>
    Public Shared Function Listar_Todos2(ByVal filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "select distinct codigo_marca ,marca from vw_parametro_surtidos  where codigo_marca is  not null "
        If filtro <> "" Then sql &= " and  " & filtro
        sql &= " order by marca"

        Dim dbcmd As Common.DbCommand = db.GetSqlStringCommand(sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbcmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns how many m_marcas rows have the given code, which is 0 when the code is free. The
    ''' integer is placed inside quotes, so SQL Server converts it when comparing with codigo_marca,
    ''' and the scalar result is converted to Integer on return.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Marca As Integer) As Integer
        Dim dbcmd As Common.DbCommand
        Dim sql As String = "SELECT COUNT(codigo_marca) FROM m_marcas WHERE codigo_marca='" & Codigo_Marca & "' "
        Dim db As New SqlDatabase(General.Conexion)
        dbcmd = db.GetSqlStringCommand(sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteScalar(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs in this order: ensure an audit header exists, record movement 1 with the brand name,
    ''' choose the code, then insert. A failure at any step falls through to the rollback and
    ''' returns False. With Cod_Def True, the caller's Codigo_Marca is used as given; otherwise the
    ''' next code is the maximum plus one.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Marca_BE, ByVal Cod_Def As Boolean) As Boolean
        Dim dbcmd As Common.DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Dim codigo As Integer = 0

        Try
            Using dbcon As Common.DbConnection = db.CreateConnection
                dbcon.Open()
                Dim dbtx As Common.DbTransaction = dbcon.BeginTransaction()
                Try
                    ' A brand without an audit header gets a new one for table "M_MARCAS", created
                    ' on dbtx so it disappears if the insert is rolled back.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_MARCAS", dbtx)

                    ' An audit id of 0 or less means no header was obtained, which skips the
                    ' insert and leads to the rollback below.
                    If BE.IdAuditoria > 0 Then
                        ' Movement type 1 is passed here and 2 in Actualiza. A False result from
                        ' Nuevo_Movimientos aborts the whole insert.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Marca, dbtx) = True Then
                            If Cod_Def = True Then
                                codigo = BE.Codigo_Marca
                            Else
                                ' UPDLOCK with HOLDLOCK holds the read lock until commit or
                                ' rollback, so concurrent Nuevo calls cannot both read the same
                                ' maximum code.
                                sql = "SELECT TOP 1 codigo_marca FROM m_marcas WITH (UPDLOCK, HOLDLOCK) ORDER BY codigo_marca DESC"
                                dbcmd = db.GetSqlStringCommand(sql)
                                dbcmd.CommandTimeout = 100000000
                                Using dr As Common.DbDataReader = db.ExecuteReader(dbcmd, dbtx)
                                    If dr.HasRows = True Then
                                        Do While dr.Read
                                            ' With a highest existing code of 41, the new brand
                                            ' gets 42; an empty table gives 1.
                                            codigo = dr("codigo_marca") + 1
                                        Loop
                                    Else
                                        codigo = 1
                                    End If
                                End Using
                                dbcmd.Dispose()
                                sql = ""
                            End If

                            ' Every new row is stored with flag_sincroniza 'N' and linked to the
                            ' audit header through idauditoria.
                            sql = "INSERT INTO m_marcas (codigo_marca,marca,abreviado,codigo_estado,flag_sincroniza,idauditoria) " & _
                                 "VALUES (@1,@2,@3,@4,'N',@5)"
                            dbcmd = db.GetSqlStringCommand(sql)
                            dbcmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                            dbcmd.Parameters("@1").Value = codigo
                            dbcmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            dbcmd.Parameters("@2").Value = If(BE.Marca, "")
                            dbcmd.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                            dbcmd.Parameters("@3").Value = If(BE.Abreviado, "")
                            dbcmd.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.VarChar))
                            dbcmd.Parameters("@4").Value = If(BE.Codigo_Estado, "")
                            dbcmd.Parameters.Add(New SqlClient.SqlParameter("@5", SqlDbType.Int))
                            dbcmd.Parameters("@5").Value = BE.IdAuditoria
                            dbcmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(dbcmd, dbtx) = 1 Then
                                dbtx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit header or movement could not be written, or when the
                    ' insert did not affect exactly one row.
                    dbtx.Rollback()
                    Return False
                Catch ex As Exception
                    dbtx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns the idpersona and idmarca pairs assigned to one person, with the integer id written
    ''' directly into the SQL text.
    ''' </summary>
    Public Shared Function TraerMarcasPorPersona(ByVal IdPersona As Integer) As DataTable
        Dim dbcmd As Common.DbCommand
        Dim sql As String = "SELECT  idpersona, idmarca from m_personas_trabajador_marca WHERE idpersona=" & IdPersona & " "
        Dim db As New SqlDatabase(General.Conexion)
        dbcmd = db.GetSqlStringCommand(sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbcmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Flag_SC picks the central connection or General.Conexion. A missing brand is reported by
    ''' returning an entity whose Codigo_Marca is 0 rather than Nothing, so callers must test that
    ''' value.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Marca As Integer, ByVal Flag_SC As Boolean) As Marca_BE
        Dim dbcmd As Common.DbCommand
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings.Item("conexion_central"), General.Conexion))
        Dim sql As String = "SELECT codigo_marca,marca,abreviado,codigo_estado,idauditoria FROM m_marcas WHERE codigo_marca='" & Codigo_Marca & "' "
        dbcmd = db.GetSqlStringCommand(sql)

        Dim be As New Marca_BE
        Try
            dbcmd.CommandTimeout = 100000000
            Using dr As Common.DbDataReader = db.ExecuteReader(dbcmd)
                If dr.HasRows = True Then
                    Do While dr.Read
                        be.Codigo_Marca = IIf(IsDBNull(dr("codigo_marca")) = True, 0, dr("codigo_marca"))
                        be.Marca = IIf(IsDBNull(dr("marca")) = True, "", dr("marca"))
                        be.Abreviado = IIf(IsDBNull(dr("abreviado")) = True, "", dr("abreviado"))
                        ' A NULL state is read as "01", which matches the
                        ' ISNULL(codigo_estado,'01')='01' test in Lista_CB, so such a brand also
                        ' appears in that list.
                        be.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")) = True, "01", dr("codigo_estado"))
                        be.IdAuditoria = IIf(IsDBNull(dr("idauditoria")) = True, 0, dr("idauditoria"))
                    Loop
                    ' Only reached when at least one row matched; if several rows shared the code,
                    ' the values of the last one read win.
                    Return be
                End If
            End Using
            ' Forces the not-found marker even if the entity's default code were different.
            be.Codigo_Marca = 0
            Return be
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same audit sequence as Nuevo but with movement type 2, then rewrites the brand
    ''' whose code is BE.Codigo_Marca. It returns False and rolls back, including the new audit
    ''' rows, when no row matches.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Marca_BE) As Boolean
        Dim dbcmd As Common.DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Try
            Using dbcon As Common.DbConnection = db.CreateConnection
                dbcon.Open()
                Dim dbtx As Common.DbTransaction = dbcon.BeginTransaction()
                Try
                    ' A brand that had no audit header gets one here, and the update below stores
                    ' its id in idauditoria.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_MARCAS", dbtx)

                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Marca, dbtx) = True Then
                            sql = "UPDATE m_marcas SET marca=@1,abreviado=@2,codigo_estado=@3,idauditoria=@4" & _
                                " WHERE codigo_marca=@5"
                            dbcmd = db.GetSqlStringCommand(sql)
                            dbcmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
                            dbcmd.Parameters("@1").Value = If(BE.Marca, "")
                            dbcmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            dbcmd.Parameters("@2").Value = If(BE.Abreviado, "")
                            dbcmd.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                            dbcmd.Parameters("@3").Value = If(BE.Codigo_Estado, "")
                            dbcmd.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Int))
                            dbcmd.Parameters("@4").Value = BE.IdAuditoria
                            dbcmd.Parameters.Add(New SqlClient.SqlParameter("@5", SqlDbType.Int))
                            dbcmd.Parameters("@5").Value = BE.Codigo_Marca
                            dbcmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(dbcmd, dbtx) = 1 Then
                                dbtx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    dbtx.Rollback()
                    Return False
                Catch ex As Exception
                    dbtx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns only brands whose state is '01' or NULL, ordered by name. The declared return type
    ''' is Object, so callers receive the DataTable untyped. The NOLOCK hint lets the read proceed
    ''' without waiting for the locks held by Nuevo or Actualiza, so it can include changes that are
    ''' not yet committed.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Flag_SC As Boolean, ByVal Flag_Todos As Boolean)
        Dim dbcmd As Common.DbCommand
        Dim sql As String = "SELECT codigo_marca,marca,abreviado FROM m_marcas with (nolock) WHERE ISNULL(codigo_estado,'01')='01' ORDER BY marca"
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings.Item("conexion_central"), General.Conexion))
        dbcmd = db.GetSqlStringCommand(sql)
        Dim Datos As New DataTable
        Try
            dbcmd.CommandTimeout = 100000000
            Datos = db.ExecuteDataSet(dbcmd).Tables(0)
            ' The extra choice is appended after the sorted rows, so it appears last with code 0
            ' and a NULL abreviado.
            If Flag_Todos = True Then
                Dim Datarow As DataRow
                Datarow = Datos.NewRow()
                Datarow.Item("codigo_marca") = 0
                Datarow.Item("marca") = "TODAS LAS MARCAS"
                Datos.Rows.Add(Datarow)
                ' AcceptChanges marks the added row as unchanged, so the table shows no pending
                ' additions to later code.
                Datos.AcceptChanges()
            End If
            Return Datos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function GetFromCache()
        Return GetFromCache(String.Empty)
    End Function

    Public Shared Function GetFromCache(ByVal conexion As String)
        Dim be As Object
        Return be
    End Function

    Public Shared Sub RefreshCache()
    End Sub

End Class
