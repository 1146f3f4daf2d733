Imports System.Configuration
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Branches of the company with the connection data of their own database (m_sucursales_empresa):
''' server, database, user and password, kept encoded.
''' </summary>
Public Class Sucursal_Empresa_DAO

    ''' <summary>
    ''' The branch with its connection data, read from the head office ("conexion_central") when
    ''' Flag_SC is True; empty values when it is not found.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Sucursal As Integer, ByVal Flag_SC As Boolean) As Sucursal_Empresa_BE
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT sucursal,server,db,usuario,pwd FROM m_sucursales_empresa WITH (nolock) " &
                                                     "WHERE codigo_empresa=@codigo_empresa AND codigo_sucursal=@codigo_sucursal")
        db.AddInParameter(cmd, "@codigo_empresa", DbType.String, If(ConfigurationManager.AppSettings(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")), ""))
        db.AddInParameter(cmd, "@codigo_sucursal", DbType.Int32, Codigo_Sucursal)
        Dim BE As New Sucursal_Empresa_BE
        BE.Sucursal = ""
        BE.Server = ""
        BE.DB = ""
        BE.Usuario = ""
        BE.PWD = ""
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                While dr.Read
                    BE.Sucursal = IIf(IsDBNull(dr("sucursal")), "", dr("sucursal"))
                    BE.Server = IIf(IsDBNull(dr("server")), "", dr("server"))
                    BE.DB = IIf(IsDBNull(dr("db")), "", dr("db"))
                    BE.Usuario = IIf(IsDBNull(dr("usuario")), "", dr("usuario"))
                    BE.PWD = IIf(IsDBNull(dr("pwd")), "", dr("pwd"))
                End While
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
