' Reads and writes the model catalogue table m_modelos. Listar_Todos and Lista_CB return
' DataTables, and Obtener maps a single row into a Modelo_BE. Nuevo assigns the next numeric code
' and inserts a row. Actualiza rewrites an existing row by its code. Both writes fill the audit
' columns from Definiciones.MiFecha(Now()), the usuario_id app setting and Definiciones.Maquina().
' A Nothing value is bound as an empty string, and any error is rethrown carrying only its
' message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports System.Configuration

Public Class Modelo_DAO
    ''' <summary>
    ''' Returns every model whatever its state, in no particular order.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable
        Dim strSQL As String = "SELECT codigo_modelo,modelo,abreviado,codigo_estado FROM m_modelos"
        Dim database As New SqlDatabase(General.Conexion())
        Dim Command As DbCommand = database.GetSqlStringCommand(strSQL)
        Try
            Command.CommandTimeout = 100000000
            Return database.ExecuteDataSet(Command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Takes two round trips on the same database object: it reads the highest existing code, then
    ''' inserts the new row with that code plus one. It returns True only when exactly one row was
    ''' inserted.
    ''' </summary>
    Public Shared Function Nuevo(BE As Modelo_BE) As Boolean
        Dim strSQL As String
        strSQL = "SELECT TOP 1 codigo_modelo FROM m_modelos ORDER BY codigo_modelo DESC"
        Dim database As New SqlDatabase(General.Conexion())
        Dim Command As DbCommand = database.GetSqlStringCommand(strSQL)
        Dim correlativo As Integer = 0
        Dim dr As DbDataReader
        Try
            Command.CommandTimeout = 100000000
            dr = DirectCast(database.ExecuteReader(Command), DbDataReader)
            Try
                If dr.HasRows Then
                    While dr.Read
                        ' dr.Item returns Object, so the addition is resolved at run time. A
                        ' highest code of 7 gives correlativo 8, and an empty table takes the Else
                        ' branch and starts at 1.
                        correlativo = dr.Item("codigo_modelo") + 1
                    End While
                Else
                    correlativo = 1
                End If
            Finally
                If Not dr Is Nothing Then
                    DirectCast(dr, IDisposable).Dispose()
                End If
            End Try

            ' The reader is already disposed by the Finally block. The first command is released
            ' here before a new command is built for the insert.
            strSQL = ""
            Command.Dispose()
            ' The computed code is written into the SQL text as a quoted literal. flag_sincroniza
            ' is always 'N' for a new model, while the other values travel as parameters.
            strSQL += "INSERT INTO m_modelos (codigo_modelo,modelo,abreviado,codigo_estado,flag_sincroniza,fecha_creacion,usuario_creacion,maquina_creacion) VALUES ('"
            strSQL += correlativo & "',"
            strSQL += "@modelo,"
            strSQL += "@abreviado,"
            strSQL += "@codigo_estado,"
            strSQL += "'N',"
            strSQL += "@fecha_creacion,"
            strSQL += "@usuario_creacion,"
            strSQL += "@maquina_creacion"
            strSQL += ")"


            Command = database.GetSqlStringCommand(strSQL)
            database.AddInParameter(Command, "@modelo", DbType.String, If(BE.Modelo, ""))
            database.AddInParameter(Command, "@abreviado", DbType.String, If(BE.Abreviado, ""))
            database.AddInParameter(Command, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
            ' The creation date is sent as the string MiFecha produces, not as a typed date.
            database.AddInParameter(Command, "@fecha_creacion", DbType.String, If(Definiciones.MiFecha(Now()), ""))
            database.AddInParameter(Command, "@usuario_creacion", DbType.String, If(ConfigurationManager.AppSettings("usuario_id"), ""))
            database.AddInParameter(Command, "@maquina_creacion", DbType.String, If(Definiciones.Maquina(), ""))
            Command.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(Command) = 1

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' For a found row, a null code becomes 0, null text becomes "" and a null state defaults to
    ''' "01".
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Modelo As Integer) As Modelo_BE
        Dim BE As Modelo_BE
        Dim strSQL As String = "SELECT codigo_modelo,modelo,abreviado,codigo_estado FROM m_modelos WHERE codigo_modelo='" & Codigo_Modelo & "' "


        Dim database As New SqlDatabase(General.Conexion())
        Dim Command As DbCommand = database.GetSqlStringCommand(strSQL)
        BE = New Modelo_BE
        Dim dr As DbDataReader
        Try
            Command.CommandTimeout = 100000000
            dr = DirectCast(database.ExecuteReader(Command), DbDataReader)
            Try
                If dr.HasRows Then
                    While dr.Read
                        BE.Codigo_Modelo = IIf(IsDBNull(dr.Item("codigo_modelo")), 0, dr.Item("codigo_modelo"))
                        BE.Modelo = IIf(IsDBNull(dr.Item("modelo")), "", dr.Item("modelo"))
                        BE.Abreviado = IIf(IsDBNull(dr.Item("abreviado")), "", dr.Item("abreviado"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr.Item("codigo_estado")), "01", dr.Item("codigo_estado"))
                    End While
                    ' An early return hands back the filled entity. The Finally block still
                    ' disposes the reader first.
                    Return BE
                End If
            Finally
                If Not dr Is Nothing Then
                    DirectCast(dr, IDisposable).Dispose()
                End If
            End Try
            ' A Codigo_Modelo of 0 is how callers can tell that no model had the requested code.
            BE.Codigo_Modelo = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Changes only the name, abbreviation, state and update-audit columns. The creation columns
    ''' and flag_sincroniza keep their values.
    ''' </summary>
    Public Shared Function Actualiza(BE As Modelo_BE) As Boolean
        Dim strSQL As String
        strSQL = "UPDATE m_modelos SET "
        strSQL += "modelo=@modelo,"
        strSQL += "abreviado=@abreviado,"
        strSQL += "codigo_estado=@codigo_estado,"

        strSQL += "fecha_actualiza=@fecha_actualiza,"
        strSQL += "usuario_actualiza=@usuario_actualiza,"
        strSQL += "maquina_actualiza=@maquina_actualiza"
        strSQL += " WHERE codigo_modelo='" & BE.Codigo_Modelo & "'"

        Dim database As New SqlDatabase(General.Conexion())
        Dim Command As DbCommand = database.GetSqlStringCommand(strSQL)
        database.AddInParameter(Command, "@modelo", DbType.String, If(BE.Modelo, ""))
        database.AddInParameter(Command, "@abreviado", DbType.String, If(BE.Abreviado, ""))
        database.AddInParameter(Command, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        database.AddInParameter(Command, "@fecha_actualiza", DbType.String, If(Definiciones.MiFecha(Now()), ""))
        database.AddInParameter(Command, "@usuario_actualiza", DbType.String, If(ConfigurationManager.AppSettings("usuario_id"), ""))
        database.AddInParameter(Command, "@maquina_actualiza", DbType.String, If(Definiciones.Maquina(), ""))
        Try
            Command.CommandTimeout = 100000000
            ' A code that matches no row affects zero rows, so the method returns False rather
            ' than raising an error.
            Return database.ExecuteNonQuery(Command) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists only models in state '01', ordered by name, with just the code and name columns that a
    ''' combo box binds to.
    ''' </summary>
    Public Shared Function Lista_CB()
        Dim strSQL As String = "SELECT codigo_modelo,modelo FROM m_modelos WHERE codigo_estado='01' ORDER BY modelo"
        Dim BD As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim sqlCommand As DbCommand = BD.GetSqlStringCommand(strSQL)
        Try
            sqlCommand.CommandTimeout = 100000000
            Return BD.ExecuteDataSet(sqlCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
