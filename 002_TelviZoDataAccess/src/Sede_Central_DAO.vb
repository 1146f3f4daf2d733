Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' The head office record (m_sede_central): the server, user and password, kept encoded, that the
''' linked server and the head office connections are built from.
''' </summary>
Public Class Sede_Central_DAO

    ''' <summary>The head office record; empty values when there is none.</summary>
    Public Shared Function Obtener() As Sede_Central_BE
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT TOP 1 server,usuario,pwd FROM m_sede_central WITH (nolock)")
        Dim BE As New Sede_Central_BE
        BE.Server = ""
        BE.Usuario = ""
        BE.PWD = ""
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                While dr.Read
                    BE.Server = IIf(IsDBNull(dr("server")), "", dr("server"))
                    BE.Usuario = IIf(IsDBNull(dr("usuario")), "", dr("usuario"))
                    BE.PWD = IIf(IsDBNull(dr("pwd")), "", dr("pwd"))
                End While
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>Saves the head office record inside the caller's transaction, adding it when missing.</summary>
    Public Shared Function Actualiza(ByVal BE As Sede_Central_BE, ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Try
            For Each sql As String In {"UPDATE m_sede_central SET server=@server,usuario=@usuario,pwd=@pwd",
                                       "INSERT INTO m_sede_central (server,usuario,pwd) VALUES (@server,@usuario,@pwd)"}
                Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                db.AddInParameter(cmd, "@server", DbType.String, If(BE.Server, ""))
                db.AddInParameter(cmd, "@usuario", DbType.String, If(BE.Usuario, ""))
                db.AddInParameter(cmd, "@pwd", DbType.String, If(BE.PWD, ""))
                cmd.CommandTimeout = 100000000
                If db.ExecuteNonQuery(cmd, transaction) >= 1 Then Return True
            Next
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
