' Stand-in for SQL Server: the data folder, one SQLite file per database name. A database that
' does not exist yet is created on first use and gets the schema script run on it.

Friend Module Catalogo
    Public Carpeta As String
    Public RutaEsquema As String
    ''' <summary>Bumped by every DDL statement so sessions reread column types.</summary>
    Public VersionEsquema As Integer
    Private ReadOnly candado As New Object()

    Public Sub Iniciar(carpetaDatos As String, esquema As String)
        Carpeta = Path.GetFullPath(carpetaDatos)
        Directory.CreateDirectory(Carpeta)
        If Not String.IsNullOrEmpty(esquema) Then RutaEsquema = Path.GetFullPath(esquema)
        FuncionesTSql.Registrar()
    End Sub

    Public Function Ruta(nombre As String) As String
        Dim limpio As New StringBuilder()
        For Each c As Char In nombre.ToLowerInvariant()
            limpio.Append(If(Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "-"c, c, "_"c))
        Next
        Return Path.Combine(Carpeta, limpio.ToString() & ".db")
    End Function

    Public Function Existe(nombre As String) As Boolean
        Return File.Exists(Ruta(nombre))
    End Function

    Public Function Bases() As List(Of String)
        Return Directory.GetFiles(Carpeta, "*.db").Select(Function(f) Path.GetFileNameWithoutExtension(f)).ToList()
    End Function

    ''' <summary>Creates the database (running the schema script on it) if it does not exist.</summary>
    Public Sub Asegurar(nombre As String)
        SyncLock candado
            If Existe(nombre) Then Return
            Using sesion As New SesionSql(nombre, True)
                If RutaEsquema IsNot Nothing AndAlso Not nombre.Equals("master", StringComparison.OrdinalIgnoreCase) Then
                    EjecutarScript(sesion, File.ReadAllText(RutaEsquema))
                End If
            End Using
        End SyncLock
    End Sub

    ''' <summary>Runs a script of batches separated by GO lines, as sqlcmd does.</summary>
    Public Sub EjecutarScript(sesion As SesionSql, texto As String)
        Dim lotes As String() = Text.RegularExpressions.Regex.Split(texto, "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
        For Each lote In lotes
            If lote.Trim() = "" Then Continue For
            Try
                sesion.EjecutarLote(lote, Nothing, New List(Of Resultado))
            Catch ex As ErrorSql
                Console.Error.WriteLine("SqlServer (stand-in): error en el script de esquema de " & sesion.BaseDatos & ": " & ex.Message)
            End Try
        Next
    End Sub
End Module
