' Loads companies from m_empresas for the point of sale. Lista_CB returns a combo-box list of
' companies with state '01', and can narrow it to companies that have projects. Obtener reads the
' address, phone, report header and RUC of the one company named in the app setting
' codigo_empresa. Both methods build a SqlDatabase from General.Conexion() and rethrow any error
' as a new Exception that carries only the message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports SPM

Public Class Empresa_POS_DAO
    Public Shared Function Lista_CB()
        Dim dr As DataRow
        Dim strSQL As String
        ' The label joins name and RUC, so a company "ACME" with ruc "123" shows as "ACME (123)".
        ' A null flag_default comes back as 'N'.
        strSQL = "SELECT codigo_empresa,(empresa + ' (' + ruc + ')') AS empresa,ISNULL(flag_default,'N') AS flag_default FROM m_empresas where codigo_estado='01' ORDER BY empresa"
        Dim BD As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim sqlCommand As DbCommand = BD.GetSqlStringCommand(strSQL)
        Dim dt As New DataTable
        Try
            dt = BD.ExecuteDataSet(sqlCommand).Tables(0)
            ' When flag_elige_proyecto is "S", a company is dropped if no General.TBProyectos row
            ' has its code in idempresa. AcceptChanges then removes the marked rows from the
            ' returned table.
            If ConfigurationManager.AppSettings("flag_elige_proyecto") = "S" Then
                For Each dr In dt.Rows
                    If BusinessEntities.General.TBProyectos.Select("idempresa='" & dr("codigo_empresa") & "'").Length = 0 Then
                        ' Rows filled from the query are Unchanged, so Delete only marks them.
                        ' This keeps the For Each enumeration intact until AcceptChanges runs.
                        dr.Delete()
                    End If
                Next
                dt.AcceptChanges()
            End If


            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Obtener() As Empresa_POS_BE
        Dim BE As Empresa_POS_BE
        Dim strSQL As String = "SELECT direccion,telefono,cabecera_reporte,ruc FROM m_empresas WHERE codigo_empresa=@codigo_empresa"

        Dim database As New SqlDatabase(General.Conexion())
        Dim Command As DbCommand = database.GetSqlStringCommand(strSQL)
        ' A missing codigo_empresa setting binds an empty string.
        database.AddInParameter(Command, "@codigo_empresa", DbType.String, If(ConfigurationManager.AppSettings("codigo_empresa"), ""))
        BE = New Empresa_POS_BE
        Dim dr As DbDataReader
        Try
            Command.CommandTimeout = 100000000
            dr = DirectCast(database.ExecuteReader(Command), DbDataReader)
            Try
                If dr.HasRows Then
                    ' If several rows matched, the values of the last row read would remain.
                    While dr.Read

                        BE.Direccion = IIf(IsDBNull(dr.Item("direccion")), "", dr.Item("direccion"))
                        BE.Telefono = IIf(IsDBNull(dr.Item("telefono")), "", dr.Item("telefono"))
                        BE.Cabecera_Reporte = IIf(IsDBNull(dr.Item("cabecera_reporte")), "", dr.Item("cabecera_reporte"))
                        BE.RUC = IIf(IsDBNull(dr.Item("ruc")), "", dr.Item("ruc"))
                    End While
                    Return BE
                End If
            Finally
                If Not dr Is Nothing Then
                    DirectCast(dr, IDisposable).Dispose()
                End If
            End Try
            ' When no row matches, the entity comes back with an empty Cabecera_Reporte and its
            ' other fields left at their defaults.
            BE.Cabecera_Reporte = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
