' Maintains the m_ubicaciones table, whose rows carry a name, an abbreviation, a status and a
' puerto_impresion value, through create, read, update and list functions. Each shared function
' opens its own SqlDatabase from General.Conexion() and keeps no state between calls. Nuevo alone
' manages a connection and a transaction by hand. It reads the highest integer code and inserts
' the next one inside that same transaction. Obtener returns an entity whose code is 0 when
' nothing matched.
Imports TelviZo.BusinessEntities
Imports SPM.Utilitarios
Public Class Ubicacion_DAO

    ''' <summary>
    ''' Returns every location, active or not, as the first table of the result.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable

        Dim oDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim oDbCommand As System.Data.Common.DbCommand

        Dim strSQL As String
        strSQL = "SELECT codigo_ubicacion,ubicacion,abreviado,codigo_estado,puerto_impresion FROM m_ubicaciones "

        oDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        oDbCommand = oDatabase.GetSqlStringCommand(strSQL)

        Try

            oDbCommand.CommandTimeout = 100000000

            Return oDatabase.ExecuteDataSet(oDbCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts a location under the next integer code and returns True when exactly one row was
    ''' inserted.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As TelviZo.BusinessEntities.Ubicacion_BE) As Boolean

        Dim oDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim oDbCommand As System.Data.Common.DbCommand
        Dim oDbDataReader As System.Data.Common.DbDataReader

        Dim strSQL As String

        ' UPDLOCK with HOLDLOCK keeps the lock on the rows read until the transaction ends, so
        ' another Nuevo running the same read waits instead of computing the same next code.
        strSQL = "SELECT TOP 1 codigo_ubicacion FROM m_ubicaciones WITH (UPDLOCK, HOLDLOCK) ORDER BY codigo_ubicacion DESC"

        oDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        oDbCommand = oDatabase.GetSqlStringCommand(strSQL)

        Dim codigo As Integer = 0
        Dim oDbConnection As System.Data.Common.DbConnection = Nothing
        Dim oDbTransaction As System.Data.Common.DbTransaction

        Try

            oDbCommand.CommandTimeout = 100000000

            ' The connection is opened here rather than left to ExecuteReader so that the read and
            ' the insert share one transaction.
            oDbConnection = oDatabase.CreateConnection()
            oDbConnection.Open()
            oDbTransaction = oDbConnection.BeginTransaction()
            oDbDataReader = oDatabase.ExecuteReader(oDbCommand, oDbTransaction)
            Using (oDbDataReader)
                If (oDbDataReader.HasRows) Then
                    While oDbDataReader.Read()
                        ' The highest code plus one becomes the new code; a highest code of 12
                        ' gives 13.
                        codigo = oDbDataReader("codigo_ubicacion") + 1
                    End While
                Else
                    ' With no rows, the first location gets code 1.
                    codigo = 1
                End If
            End Using

            strSQL = ""

            oDbCommand.Dispose()

            ' The integer code is placed in the text as a quoted literal, and the other values are
            ' parameters that default to empty strings.
            strSQL = "INSERT INTO m_ubicaciones (codigo_ubicacion,ubicacion,abreviado,codigo_estado,puerto_impresion) " & _
                                     "VALUES ('" & codigo & "',@ubicacion,@abreviado," & _
                                                   "@codigo_estado,@puerto_impresion)"

            oDbCommand = oDatabase.GetSqlStringCommand(strSQL)
            oDatabase.AddInParameter(oDbCommand, "@ubicacion", DbType.String, If(BE.Ubicacion, ""))
            oDatabase.AddInParameter(oDbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
            oDatabase.AddInParameter(oDbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
            oDatabase.AddInParameter(oDbCommand, "@puerto_impresion", DbType.String, If(BE.Puerto_Impresion, ""))
            oDbCommand.CommandTimeout = 100000000
            ' Passing the transaction keeps the insert under the lock taken by the read.
            Dim filas As Integer = oDatabase.ExecuteNonQuery(oDbCommand, oDbTransaction)
            ' Commit runs before the row count is checked, so the insert is kept whatever the
            ' count.
            oDbTransaction.Commit()
            Return filas = 1


        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' The connection is disposed on both success and failure; after an exception Commit
            ' has not run, so the insert is not kept.
            If oDbConnection IsNot Nothing Then oDbConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Looks up one location by its integer code.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Ubicacion As Integer) As TelviZo.BusinessEntities.Ubicacion_BE

        Dim oDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim oDbCommand As System.Data.Common.DbCommand
        Dim oDbDataReader As System.Data.Common.DbDataReader

        Dim strSQL As String
        strSQL = "SELECT codigo_ubicacion,ubicacion,abreviado,codigo_estado,puerto_impresion " & _
                    "FROM m_ubicaciones WHERE codigo_ubicacion='" & Codigo_Ubicacion & "' "
        oDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        oDbCommand = oDatabase.GetSqlStringCommand(strSQL)

        Dim BE As New TelviZo.BusinessEntities.Ubicacion_BE

        Try

            oDbCommand.CommandTimeout = 100000000

            oDbDataReader = oDatabase.ExecuteReader(oDbCommand)
            Using (oDbDataReader)
                If (oDbDataReader.HasRows) Then
                    While oDbDataReader.Read()

                        ' DBNull becomes 0 for the code and an empty string for the text columns.
                        BE.Codigo_Ubicacion = IIf(IsDBNull(oDbDataReader("codigo_ubicacion")), 0, oDbDataReader("codigo_ubicacion"))
                        BE.Ubicacion = IIf(IsDBNull(oDbDataReader("ubicacion")), "", oDbDataReader("ubicacion"))
                        BE.Abreviado = IIf(IsDBNull(oDbDataReader("abreviado")), "", oDbDataReader("abreviado"))
                        BE.Codigo_Estado = IIf(IsDBNull(oDbDataReader("codigo_estado")), "", oDbDataReader("codigo_estado"))
                        BE.Puerto_Impresion = IIf(IsDBNull(oDbDataReader("puerto_impresion")), "", oDbDataReader("puerto_impresion"))

                    End While

                    Return BE

                End If
            End Using

            ' No row matched: a code of 0 tells the caller that the location was not found.
            BE.Codigo_Ubicacion = 0
            Return BE

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Overwrites the name, abbreviation, status and puerto_impresion of the row with
    ''' BE.Codigo_Ubicacion and touches no audit columns. A code with no row returns False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As TelviZo.BusinessEntities.Ubicacion_BE) As Boolean

        Dim strSQL As String
        strSQL = "UPDATE m_ubicaciones SET ubicacion=@ubicacion,abreviado=@abreviado," & _
                 "codigo_estado=@codigo_estado,puerto_impresion=@puerto_impresion" & _
                 " WHERE codigo_ubicacion='" & BE.Codigo_Ubicacion & "'"

        Dim oDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim oDbCommand As System.Data.Common.DbCommand

        oDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        oDbCommand = oDatabase.GetSqlStringCommand(strSQL)
        oDatabase.AddInParameter(oDbCommand, "@ubicacion", DbType.String, If(BE.Ubicacion, ""))
        oDatabase.AddInParameter(oDbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
        oDatabase.AddInParameter(oDbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        oDatabase.AddInParameter(oDbCommand, "@puerto_impresion", DbType.String, If(BE.Puerto_Impresion, ""))

        Try

            oDbCommand.CommandTimeout = 100000000

            Return oDatabase.ExecuteNonQuery(oDbCommand) = 1

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns code and name of the active locations (codigo_estado '01'), sorted by name.
    ''' </summary>
    Public Shared Function Lista_CB()
        Dim oDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim oDbCommand As System.Data.Common.DbCommand

        Dim strSQL As String
        strSQL = "SELECT codigo_ubicacion,ubicacion FROM m_ubicaciones" & _
                 " WHERE codigo_estado='01' ORDER BY ubicacion"

        oDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        oDbCommand = oDatabase.GetSqlStringCommand(strSQL)

        Try

            oDbCommand.CommandTimeout = 100000000

            Return oDatabase.ExecuteDataSet(oDbCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
