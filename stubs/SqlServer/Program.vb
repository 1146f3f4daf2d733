' Stand-in for SQL Server (not the real product): listens on 127.0.0.1, speaks the TDS protocol
' that System.Data.SqlClient uses and runs the statements on SQLite files, one per database name.
' Use: mono SqlServer.exe <port> <data folder> [schema script]
' (the schema script defaults to the schema.sql copied beside SqlServer.exe).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("uso: SqlServer.exe <puerto> <carpeta de datos> [schema.sql]")
            Return 1
        End If
        Dim puerto As Integer = Integer.Parse(args(0))
        Dim esquema As String = If(args.Length > 2, args(2), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))
        Catalogo.Iniciar(args(1), If(File.Exists(esquema), esquema, Nothing))

        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Console.WriteLine("SqlServer (stand-in) escuchando en 127.0.0.1:" & puerto & ", datos en " & Catalogo.Carpeta)
        Do
            Dim cliente As TcpClient = oyente.AcceptTcpClient()
            Dim hilo As New Thread(Sub() Call New SesionTds(cliente).Atender())
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Function

End Module
