' Runs the accounting stored procedures for one company, whose id comes from the idempresa app
' setting. Each call opens its own SqlDatabase from BusinessEntities.General.Conexion. Any failure
' is rethrown as a plain Exception that carries only the message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Configuration
Public Class Pro_Contabilidad_DAO

    ''' <summary>
    ''' An empty Codigo_Libro means processing every book in TB_Libro, with one procedure call per
    ''' row whose codigo_libro is non-empty. Otherwise only the given book is processed. The
    ''' function never returns False: it returns True after the calls finish, and failures surface
    ''' as exceptions.
    ''' </summary>
    Public Shared Function Mayorizar(ByVal Anio As Integer, ByVal Mes As Integer, ByVal Codigo_Libro As String, ByVal TB_Libro As DataTable) As Boolean
        Dim dbCommand As Common.DbCommand
        Dim Database As New SqlDatabase(BusinessEntities.General.Conexion)
        Try
            If Codigo_Libro = "" Then
                For Each dato As DataRow In TB_Libro.Rows
                    If dato("codigo_libro") <> "" Then
                        ' A fresh command per row keeps the previous book's parameters from piling
                        ' up on the same command.
                        dbCommand = Database.GetStoredProcCommand("USP_CON_PROCESA_AMARRE")
                        dbCommand.CommandTimeout = 100000000
                        Database.AddInParameter(dbCommand, "@IDEMPRESA", DbType.Int32, ConfigurationManager.AppSettings.Item("idempresa"))
                        Database.AddInParameter(dbCommand, "@P_CODIGO_LIBRO", DbType.String, dato("codigo_libro"))
                        Database.AddInParameter(dbCommand, "@P_ANIO", DbType.Int32, Anio)
                        Database.AddInParameter(dbCommand, "@P_MES", DbType.Int32, Mes)
                        Database.ExecuteNonQuery(dbCommand)
                    End If
                Next
            Else
                dbCommand = Database.GetStoredProcCommand("USP_CON_PROCESA_AMARRE")
                dbCommand.CommandTimeout = 100000000
                Database.AddInParameter(dbCommand, "@IDEMPRESA", DbType.Int32, ConfigurationManager.AppSettings.Item("idempresa"))
                Database.AddInParameter(dbCommand, "@P_CODIGO_LIBRO", DbType.String, Codigo_Libro)
                Database.AddInParameter(dbCommand, "@P_ANIO", DbType.Int32, Anio)
                Database.AddInParameter(dbCommand, "@P_MES", DbType.Int32, Mes)
                Database.ExecuteNonQuery(dbCommand)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the first result set of the procedure for the company and year. If the procedure
    ''' produces no result set, Tables(0) throws.
    ''' </summary>
    Public Shared Function Exportar_Cars(ByVal Anio As Integer) As DataTable
        Dim dbCommand As Common.DbCommand
        Dim Database As New SqlDatabase(BusinessEntities.General.Conexion)
        Try
            dbCommand = Database.GetStoredProcCommand("USP_welrorel_asiento_contable_por_migrar")
            dbCommand.CommandTimeout = 100000000
            Database.AddInParameter(dbCommand, "@idempresa", DbType.Int32, ConfigurationManager.AppSettings.Item("idempresa"))
            Database.AddInParameter(dbCommand, "@anio", DbType.Int32, Anio)
            Return Database.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
