Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

''' <summary>
''' Reads and writes waiter rows in the m_mozos table, always filtered by the company code from the
''' codigo_empresa app setting, which becomes an empty string when the setting is missing. Each
''' shared method opens its own SqlDatabase on General.Conexion, binds named parameters and runs one
''' command; Nuevo runs two commands in a row. No state is kept between calls. Nuevo and Actualiza
''' fill audit columns from Definiciones.MiFecha(Now), the usuario_id setting and
''' Definiciones.Maquina. Every Catch throws a new base Exception that carries only the original
''' message, so callers cannot tell a SQL error from any other failure by its type.
''' </summary>
Public Class Mozo_DAO


    ''' <summary>
    ''' Returns every waiter of the company without the clave column, taken from the first table of
    ''' the returned DataSet; when nothing matches, the table is empty rather than Nothing.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable

        Dim sql As String = "SELECT codigo_mozo,mozo,documento_identidad,codigo_estado FROM m_mozos WHERE codigo_empresa=@codigo_empresa "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"), ""))
        Try
            ' CommandTimeout is measured in seconds.
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Nuevo(ByVal BE As Mozo_BE) As Boolean
        ' The new code is the company's highest codigo_mozo plus one, so if the highest is 7 the
        ' new row gets 8. TOP 1 with a descending order means the loop below reads at most one
        ' row.
        Dim sql As String = "SELECT TOP 1 codigo_mozo FROM m_mozos WHERE codigo_empresa=@codigo_empresa ORDER BY codigo_mozo DESC"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"), ""))
        Dim codigo As Integer = 0
        Try
            dbCommand.CommandTimeout = 100000000
            Using reader As DbDataReader = db.ExecuteReader(dbCommand)
                If reader.HasRows Then
                    Do While reader.Read
                        ' reader.Item returns Object, so the addition depends on late-bound
                        ' conversion of the column value to a number.
                        codigo = reader.Item("codigo_mozo") + 1
                    Loop
                Else
                    ' A company with no waiters yet starts numbering at 1.
                    codigo = 1
                End If
            End Using
            sql = ""
            ' The reader is already closed by the Using block, and the same db object is reused to
            ' build the INSERT command.
            dbCommand.Dispose()
            sql = "INSERT INTO m_mozos (codigo_empresa,codigo_mozo,mozo,codigo_estado,documento_identidad,clave,fecha_creacion,usuario_creacion,maquina_creacion)" & _
                  " VALUES (@codigo_empresa,@codigo_mozo,@mozo,@codigo_estado,@documento_identidad,@clave,@fecha_creacion,@usuario_creacion,@maquina_creacion)"
            dbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"), ""))
            db.AddInParameter(dbCommand, "@codigo_mozo", DbType.Int32, codigo)
            db.AddInParameter(dbCommand, "@mozo", DbType.String, If(BE.Mozo, ""))
            db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
            db.AddInParameter(dbCommand, "@documento_identidad", DbType.String, If(BE.Documento_Identidad, ""))
            db.AddInParameter(dbCommand, "@clave", DbType.String, If(BE.Clave, ""))
            ' The creation date is stored as whatever string Definiciones.MiFecha produces for the
            ' current time, not as a typed date parameter.
            db.AddInParameter(dbCommand, "@fecha_creacion", DbType.String, If(Definiciones.MiFecha(Now), ""))
            db.AddInParameter(dbCommand, "@usuario_creacion", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("usuario_id"), ""))
            db.AddInParameter(dbCommand, "@maquina_creacion", DbType.String, If(Definiciones.Maquina, ""))
            dbCommand.CommandTimeout = 100000000
            ' Returns True only when exactly one row was inserted.
            Return db.ExecuteNonQuery(dbCommand) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one waiter, including clave, by code within the company. Callers detect "not found"
    ''' through Codigo_Mozo = 0, because the method never returns Nothing.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Mozo As Integer) As Mozo_BE
        Dim sql As String = "SELECT codigo_mozo,mozo,documento_identidad,codigo_estado,clave FROM m_mozos WHERE codigo_empresa=@codigo_empresa AND codigo_mozo=@codigo_mozo "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"), ""))
        db.AddInParameter(dbCommand, "@codigo_mozo", DbType.Int32, Codigo_Mozo)
        Dim oBE As New Mozo_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using Reader As DbDataReader = db.ExecuteReader(dbCommand)
                If Reader.HasRows Then
                    Do While Reader.Read
                        ' IIf evaluates both branches, so the column is read even when it is null.
                        ' DBNull values become 0 or an empty string instead of reaching the
                        ' entity.
                        oBE.Codigo_Mozo = IIf(IsDBNull(Reader("codigo_mozo")) = True, 0, Reader("codigo_mozo"))
                        oBE.Mozo = IIf(IsDBNull(Reader("mozo")) = True, "", Reader("mozo"))
                        oBE.Documento_Identidad = IIf(IsDBNull(Reader("documento_identidad")) = True, "", Reader("documento_identidad"))
                        oBE.Codigo_Estado = IIf(IsDBNull(Reader("codigo_estado")) = True, "", Reader("codigo_estado"))
                        oBE.Clave = IIf(IsDBNull(Reader("clave")) = True, "", Reader("clave"))
                    Loop
                    Return oBE
                End If
            End Using
            ' This point is reached only when no row matched.
            oBE.Codigo_Mozo = 0
            Return oBE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Finds a waiter by clave and returns its codigo_mozo, or 0 when no row matches. With no ORDER
    ''' BY, if several waiters share a clave, the one returned is whichever row the server sends
    ''' first.
    ''' </summary>
    Public Shared Function Obtener_Clave(ByVal Clave As String) As Integer
        Dim sql As String = "SELECT codigo_mozo FROM m_mozos WHERE codigo_empresa=@codigo_empresa AND clave=@clave "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"), ""))
        db.AddInParameter(dbCommand, "@clave", DbType.String, If(Clave, ""))
        Dim codigo As Integer = 0
        Try
            dbCommand.CommandTimeout = 100000000
            Using reader As DbDataReader = db.ExecuteReader(dbCommand)
                If reader.HasRows Then
                    Do While reader.Read
                        codigo = IIf(IsDBNull(reader.Item("codigo_mozo")) = True, 0, reader.Item("codigo_mozo"))
                        ' Returning inside the loop stops the read after the first row; the Using
                        ' block still closes the reader.
                        Return codigo
                    Loop
                End If
            End Using
            Return codigo
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Overwrites name, identity document, status, clave and the update audit columns for one code
    ''' within the company, and leaves the creation columns unchanged. The result is False when the
    ''' code does not exist, because no row is affected.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Mozo_BE) As Boolean
        Dim sql As String = "UPDATE m_mozos SET mozo=@mozo,documento_identidad=@documento_identidad,codigo_estado=@codigo_estado,clave=@clave,fecha_actualiza=@fecha_actualiza,usuario_actualiza=@usuario_actualiza,maquina_actualiza=@maquina_actualiza WHERE codigo_mozo=@codigo_mozo AND codigo_empresa=@codigo_empresa"
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(dbCommand, "@mozo", DbType.String, If(BE.Mozo, ""))
        db.AddInParameter(dbCommand, "@documento_identidad", DbType.String, If(BE.Documento_Identidad, ""))
        db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        db.AddInParameter(dbCommand, "@clave", DbType.String, If(BE.Clave, ""))
        db.AddInParameter(dbCommand, "@fecha_actualiza", DbType.String, If(Definiciones.MiFecha(Now), ""))
        db.AddInParameter(dbCommand, "@usuario_actualiza", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("usuario_id"), ""))
        db.AddInParameter(dbCommand, "@maquina_actualiza", DbType.String, If(Definiciones.Maquina, ""))
        ' Parameters are added in a different order from the SQL text, which does not matter
        ' because SqlClient binds them by name.
        db.AddInParameter(dbCommand, "@codigo_mozo", DbType.Int32, BE.Codigo_Mozo)
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"), ""))
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
