' Stand-in for Microsoft.Practices.EnterpriseLibrary.Data (Enterprise Library Data Access Block),
' which is not served here. Only the members TelviZoDataAccess calls, handing on to ADO.NET.
Imports System.Data.Common

Namespace Microsoft.Practices.EnterpriseLibrary.Data

    Public MustInherit Class Database

        Private ReadOnly _connectionString As String
        Private ReadOnly _factory As DbProviderFactory

        ''' <summary>
        ''' A null provider factory is accepted here and fails only on first use, unlike the
        ''' Enterprise Library constructor, which throws ArgumentNullException for it at once.
        ''' </summary>
        Protected Sub New(connectionString As String, dbProviderFactory As DbProviderFactory)
            If String.IsNullOrEmpty(connectionString) Then Throw New ArgumentException("connectionString")
            _connectionString = connectionString
            _factory = dbProviderFactory
        End Sub

        Public ReadOnly Property DbProviderFactory As DbProviderFactory
            Get
                Return _factory
            End Get
        End Property

        Public Function CreateConnection() As DbConnection
            Dim connection As DbConnection = _factory.CreateConnection()
            connection.ConnectionString = _connectionString
            Return connection
        End Function

        Public Function GetSqlStringCommand(query As String) As DbCommand
            Return CreateCommand(CommandType.Text, query)
        End Function

        Public Function GetStoredProcCommand(storedProcedureName As String) As DbCommand
            Return CreateCommand(CommandType.StoredProcedure, storedProcedureName)
        End Function

        Private Function CreateCommand(commandType As CommandType, commandText As String) As DbCommand
            Dim command As DbCommand = _factory.CreateCommand()
            command.CommandType = commandType
            command.CommandText = commandText
            Return command
        End Function

        ''' <summary>
        ''' The parameter name is used exactly as given, here and in AddOutParameter and
        ''' GetParameterValue, unlike SqlDatabase in Enterprise Library, which puts "@" in front of
        ''' a name that lacks it; a name passed without "@" therefore reaches SQL Server unchanged
        ''' in this stub.
        ''' </summary>
        Public Sub AddInParameter(command As DbCommand, name As String, dbType As DbType, value As Object)
            Dim parameter As DbParameter = command.CreateParameter()
            parameter.ParameterName = name
            parameter.DbType = dbType
            parameter.Direction = ParameterDirection.Input
            parameter.Value = If(value, DBNull.Value)
            command.Parameters.Add(parameter)
        End Sub

        Public Sub AddOutParameter(command As DbCommand, name As String, dbType As DbType, size As Integer)
            Dim parameter As DbParameter = command.CreateParameter()
            parameter.ParameterName = name
            parameter.DbType = dbType
            parameter.Size = size
            parameter.Direction = ParameterDirection.Output
            command.Parameters.Add(parameter)
        End Sub

        Public Function GetParameterValue(command As DbCommand, name As String) As Object
            Return command.Parameters(name).Value
        End Function

        Public Function ExecuteNonQuery(command As DbCommand) As Integer
            Using connection As DbConnection = OpenConnection(command)
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteNonQuery(command As DbCommand, transaction As DbTransaction) As Integer
            PrepareCommand(command, transaction)
            Return command.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar(command As DbCommand) As Object
            Using connection As DbConnection = OpenConnection(command)
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteScalar(command As DbCommand, transaction As DbTransaction) As Object
            PrepareCommand(command, transaction)
            Return command.ExecuteScalar()
        End Function

        ''' <summary>The reader closes its own connection when it is closed or disposed.</summary>
        Public Function ExecuteReader(command As DbCommand) As DbDataReader
            Dim connection As DbConnection = OpenConnection(command)
            Try
                Return command.ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                connection.Close()
                Throw
            End Try
        End Function

        Public Function ExecuteReader(command As DbCommand, transaction As DbTransaction) As DbDataReader
            PrepareCommand(command, transaction)
            Return command.ExecuteReader()
        End Function

        Public Function ExecuteDataSet(command As DbCommand) As DataSet
            Using connection As DbConnection = OpenConnection(command)
                Return FillDataSet(command)
            End Using
        End Function

        Public Function ExecuteDataSet(command As DbCommand, transaction As DbTransaction) As DataSet
            PrepareCommand(command, transaction)
            Return FillDataSet(command)
        End Function

        Private Function FillDataSet(command As DbCommand) As DataSet
            Dim dataSet As New DataSet()
            Using adapter As DbDataAdapter = _factory.CreateDataAdapter()
                adapter.SelectCommand = command
                adapter.Fill(dataSet)
            End Using
            Return dataSet
        End Function

        Private Function OpenConnection(command As DbCommand) As DbConnection
            Dim connection As DbConnection = CreateConnection()
            connection.Open()
            command.Connection = connection
            Return connection
        End Function

        Private Shared Sub PrepareCommand(command As DbCommand, transaction As DbTransaction)
            If transaction Is Nothing Then Throw New ArgumentNullException("transaction")
            command.Connection = transaction.Connection
            command.Transaction = transaction
        End Sub

    End Class

End Namespace

Namespace Microsoft.Practices.EnterpriseLibrary.Data.Sql

    Public Class SqlDatabase
        Inherits Global.Microsoft.Practices.EnterpriseLibrary.Data.Database

        Public Sub New(connectionString As String)
            MyBase.New(connectionString, System.Data.SqlClient.SqlClientFactory.Instance)
        End Sub

    End Class

End Namespace
