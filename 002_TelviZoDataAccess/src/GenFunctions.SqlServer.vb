''' <summary>
''' Data-access methods for restaurant tables (m_mesas) and the orders and waiters linked to them,
''' each scoped to the company code read from app settings. Every method builds a SQL string, opens
''' a SqlDatabase on BusinessEntities.General.Conexion and runs it. Reads return a DataTable or a
''' filled Mesa_BE, and writes return True only when exactly one row changed. Nuevo must read the
''' highest existing code before it inserts, so it runs two commands in sequence. Text fields are
''' sent as parameters, while the company, codes, audit date, user and machine are concatenated into
''' the SQL.
''' </summary>
Public Class Mesa_DAO
    Public Shared Function Listar_Todos() As DataTable
        ' The left join keeps tables that have no waiter assigned; for those rows mozo comes back
        ' as DBNull.
        Dim SQL As String = "SELECT " & _
                            "a.codigo_mesa,a.mesa,a.abreviado,a.codigo_estado," & _
                            "b.mozo " & _
                            "FROM m_mesas a LEFT JOIN m_mozos b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_mozo=b.codigo_mozo " & _
                            "WHERE a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' "

        Dim DB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = DB.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the provider's message; the
            ' original exception type and its inner details are not kept.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Listar_Todos_Mesas(ByVal Codigo_Mozo As Integer) As DataTable
        ' Each table is joined only to orders in state '09', so a table with no such order still
        ' appears with codigo_pedido_caja 0 and a null importe_total, and a table with two such
        ' orders appears twice. codigo_mozo prefers the order's waiter when it is positive and
        ' otherwise falls back to the table's own waiter. The waiter name, however, joins on the
        ' order's waiter, so a table with no matching order gets a null mozo even when codigo_mozo
        ' is filled.
        Dim SQL As String = "SELECT " & _
                            "a.codigo_mesa,a.mesa," & _
                            "isnull(b.codigo_pedido_caja,0) as codigo_pedido_caja,b.importe_total," & _
                            "codigo_mozo=case when isnull(b.codigo_mozo,0)>0 then b.codigo_mozo else a.codigo_mozo end," & _
                            "c.mozo,b.codigo_estado,d.estado " & _
                            "FROM m_mesas a LEFT JOIN cabecera_pedido_caja b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_mesa=b.codigo_mesa AND b.codigo_estado='09' " & _
                            "LEFT JOIN m_mozos c ON a.codigo_empresa=c.codigo_empresa AND b.codigo_mozo=c.codigo_mozo " & _
                            "LEFT JOIN m_estados d ON b.codigo_estado=d.codigo_estado " & _
                            "WHERE a.codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' "
        ' A value of 0 or below lists every table. A positive value filters on the table's
        ' assigned waiter, not on the order's waiter.
        If Codigo_Mozo > 0 Then
            SQL = SQL + "AND a.codigo_mozo='" & Codigo_Mozo & "'"
        End If
        Dim DB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = DB.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Mesa_BE) As Boolean
        ' Reads only the highest existing code for this company, which becomes the base for the
        ' new code.
        Dim SQL As String = "SELECT TOP 1 codigo_mesa FROM m_mesas WHERE codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' ORDER BY codigo_mesa DESC"
        Dim DB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = DB.GetSqlStringCommand(SQL)
        Dim Codigo As Integer = 0
        Try
            cmd.CommandTimeout = 100000000
            Using Dr As System.Data.Common.DbDataReader = DB.ExecuteReader(cmd)
                ' TOP 1 means the loop runs at most once. If the highest code is 7, the new one is
                ' 8, and a company with no tables starts at 1.
                If Dr.HasRows Then
                    Do While Dr.Read
                        Codigo = Dr("codigo_mesa") + 1
                    Loop
                Else
                    Codigo = 1
                End If
            End Using
            SQL = ""
            ' The reader is already closed here, so the select command can be disposed and the
            ' variable reused for the insert.
            cmd.Dispose()
            SQL = "INSERT INTO m_mesas " & _
                    "(codigo_empresa,codigo_mesa,mesa,abreviado,codigo_estado,codigo_mozo,fecha_creacion,usuario_creacion,maquina_creacion) " & _
                    "VALUES " & _
                    "('" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" & Codigo & "'," & _
                    "@mesa,@abreviado," & _
                    "@codigo_estado," & _
                    "" & IIf(BE.Codigo_Mozo = 0, "" & "NULL" & "", "" & "'" & BE.Codigo_Mozo & "'" & "") & "," & _
                    "" & "'" & BusinessEntities.Definiciones.MiFecha(Now) & "'," & _
                    "" & "'" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & BusinessEntities.Definiciones.Maquina() & "')"
            cmd = DB.GetSqlStringCommand(SQL)
            ' If() replaces Nothing with an empty string, so the three text parameters are never
            ' null.
            DB.AddInParameter(cmd, "@mesa", DbType.String, If(BE.Mesa, ""))
            DB.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
            DB.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
            cmd.CommandTimeout = 100000000
            ' The result is True only when the insert affected exactly one row.
            Return (DB.ExecuteNonQuery(cmd) = 1)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Obtener(ByVal Codigo_Mesa As Integer) As BusinessEntities.Mesa_BE
        Dim SQL As String = "SELECT codigo_mesa,mesa,abreviado,codigo_estado,codigo_mozo FROM m_mesas WHERE codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND codigo_mesa='" & Codigo_Mesa & "' "
        Dim DB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = DB.GetSqlStringCommand(SQL)
        Dim BE As New BusinessEntities.Mesa_BE
        Try
            cmd.CommandTimeout = 100000000
            Using Dr As System.Data.Common.DbDataReader = DB.ExecuteReader(cmd)
                ' When no row matches, execution falls through to the end of the method, which
                ' returns an empty entity with Codigo_Mesa 0 to signal that nothing was found.
                If Dr.HasRows Then
                    Do While Dr.Read()
                        ' Each DBNull column is mapped to 0 or "". IIf evaluates both branches,
                        ' but reading the column twice is harmless.
                        BE.Codigo_Mesa = IIf(IsDBNull(Dr("codigo_mesa")) = True, 0, Dr("codigo_mesa"))
                        BE.Mesa = IIf(IsDBNull(Dr("mesa")) = True, "", Dr("mesa"))
                        BE.Abreviado = IIf(IsDBNull(Dr("abreviado")) = True, "", Dr("abreviado"))
                        BE.Codigo_Estado = IIf(IsDBNull(Dr("codigo_estado")) = True, "", Dr("codigo_estado"))
                        BE.Codigo_Mozo = IIf(IsDBNull(Dr("codigo_mozo")) = True, 0, Dr("codigo_mozo"))
                    Loop
                    Return BE
                End If
            End Using
            BE.Codigo_Mesa = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Mesa_BE) As Boolean
        Dim SQL As String
        ' Uses the same rule as Nuevo for the waiter: setting it to 0 clears the stored waiter to
        ' NULL. The update also stamps the current date, user and machine.
        SQL = "UPDATE m_mesas " & _
              "SET " & _
              "mesa=@mesa," & _
              "abreviado=@abreviado," & _
              "codigo_estado=@codigo_estado," & _
              "codigo_mozo=" & IIf(BE.Codigo_Mozo = 0, "" & "NULL" & "", "" & "'" & BE.Codigo_Mozo & "'" & "") & "," & _
              "fecha_actualiza='" & BusinessEntities.Definiciones.MiFecha(Now) & "'," & _
              "usuario_actualiza='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," & _
              "maquina_actualiza='" & BusinessEntities.Definiciones.Maquina() & "' " & _
              "WHERE codigo_mesa='" & BE.Codigo_Mesa & "' AND " & _
              "codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "'"
        Dim DB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = DB.GetSqlStringCommand(SQL)
        DB.AddInParameter(cmd, "@mesa", DbType.String, If(BE.Mesa, ""))
        DB.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
        DB.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        Try
            cmd.CommandTimeout = 100000000
            ' Returns False when no table with that code exists for the company.
            Return (DB.ExecuteNonQuery(cmd) = 1)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The function has no declared return type, so it returns Object, and callers must cast it to
    ''' DataTable. It lists only tables whose state is '01', sorted by name.
    ''' </summary>
    Public Shared Function Lista_CB()
        Dim SQL As String = "SELECT codigo_mesa,mesa FROM m_mesas WHERE codigo_estado='01' AND " & _
                            "codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' " & _
                            "ORDER BY mesa"
        Dim DB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = DB.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
