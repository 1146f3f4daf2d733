' Stand-in for System.Data.SqlServerCe (SQL Server Compact, the local store), which is not to be had
' under Mono. Only the members TelviZoDataAccess calls; the store is a SQLite file through
' Mono.Data.Sqlite. "Data Source=queue.sdf;..." opens the SQLite file queue.sdf; a store that does
' not exist yet is created and given the schema script of the same name (queue.sql) found beside it
' or in the program's folder. Table hints such as WITH (NOLOCK) and IDENTITY(n,m) columns of the
' SQL Server Compact dialect are adapted to SQLite.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection
        Implements IDisposable

        Private _connectionString As String = ""
        Friend Inner As SqliteConnection

        Public Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                _connectionString = If(value, "")
            End Set
        End Property

        Public Sub Open()
            Dim archivo As String = RutaArchivo(_connectionString)
            Dim nuevo As Boolean = Not File.Exists(archivo)
            Inner = New SqliteConnection("Data Source=" & archivo & ";Version=3")
            Inner.Open()
            If nuevo Then AplicarEsquema(archivo)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Inner IsNot Nothing Then Inner.Dispose()
        End Sub

        ''' <summary>The file named by "Data Source" (|DataDirectory| is the program's data folder).</summary>
        Private Shared Function RutaArchivo(connectionString As String) As String
            Dim builder As New Common.DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            Dim origen As Object = Nothing
            If Not builder.TryGetValue("Data Source", origen) Then Throw New ArgumentException("Data Source is missing from the connection string.")
            Dim ruta As String = CStr(origen)
            If ruta.StartsWith("|DataDirectory|", StringComparison.OrdinalIgnoreCase) Then
                Dim carpeta As String = TryCast(AppDomain.CurrentDomain.GetData("DataDirectory"), String)
                If String.IsNullOrEmpty(carpeta) Then carpeta = AppDomain.CurrentDomain.BaseDirectory
                ruta = Path.Combine(carpeta, ruta.Substring("|DataDirectory|".Length).TrimStart("\"c, "/"c))
            End If
            Return Path.GetFullPath(ruta.Replace("\"c, Path.DirectorySeparatorChar))
        End Function

        Private Sub AplicarEsquema(archivo As String)
            Dim nombre As String = Path.GetFileNameWithoutExtension(archivo) & ".sql"
            For Each carpeta As String In {Path.GetDirectoryName(archivo), AppDomain.CurrentDomain.BaseDirectory}
                Dim script As String = Path.Combine(carpeta, nombre)
                If File.Exists(script) Then
                    Using command As New SqliteCommand(Adaptar(File.ReadAllText(script)), Inner)
                        command.ExecuteNonQuery()
                    End Using
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>SQL Server Compact text to SQLite: table hints dropped, IDENTITY columns as rowid.</summary>
        Friend Shared Function Adaptar(sql As String) As String
            sql = Regex.Replace(sql, "\s+WITH\s*\(\s*NOLOCK\s*\)", " ", RegexOptions.IgnoreCase)
            Return Regex.Replace(sql, "\b(big)?int(eger)?\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER", RegexOptions.IgnoreCase)
        End Function

    End Class

    Public Class SqlCeCommand
        Implements IDisposable

        Friend ReadOnly Inner As SqliteCommand
        Private ReadOnly _parameters As SqlCeParameterCollection

        Public Sub New(commandText As String, connection As SqlCeConnection)
            Inner = New SqliteCommand(SqlCeConnection.Adaptar(commandText), connection.Inner)
            _parameters = New SqlCeParameterCollection(Inner.Parameters)
        End Sub

        Public ReadOnly Property Parameters As SqlCeParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub

    End Class

    Public Class SqlCeParameterCollection

        Private ReadOnly _inner As SqliteParameterCollection

        Friend Sub New(inner As SqliteParameterCollection)
            _inner = inner
        End Sub

        Public Function AddWithValue(parameterName As String, value As Object) As Common.DbParameter
            Return _inner.AddWithValue(parameterName, value)
        End Function

    End Class

    Public Class SqlCeDataAdapter

        Private ReadOnly _selectCommand As SqlCeCommand

        Public Sub New(selectCommandText As String, selectConnection As SqlCeConnection)
            _selectCommand = New SqlCeCommand(selectCommandText, selectConnection)
        End Sub

        Public ReadOnly Property SelectCommand As SqlCeCommand
            Get
                Return _selectCommand
            End Get
        End Property

        Public Function Fill(dataTable As DataTable) As Integer
            Using adapter As New SqliteDataAdapter(_selectCommand.Inner)
                Return adapter.Fill(dataTable)
            End Using
        End Function

    End Class

End Namespace
