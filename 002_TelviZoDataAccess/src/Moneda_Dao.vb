Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

''' <summary>
''' Reads currencies from m_moneda, either a single one by code or the full list ordered by code.
''' Both are instance methods, and each creates its own SqlDatabase from General.Conexion.
''' </summary>
Public Class Moneda_Dao
    Function traerMonedaPorID(ByVal codigo_moneda) As Moneda_BE
        Dim beMoneda As New Moneda_BE
        Dim monedaCommand As DbCommand
        Dim db As SqlDatabase

        Dim sql As String
        sql = "select codigo_moneda,moneda,abreviado,moneda_reporte" & _
                " from m_moneda where codigo_moneda=@1"

        Try
            db = New SqlDatabase(General.Conexion)
            monedaCommand = db.GetSqlStringCommand(sql)
            monedaCommand = db.GetSqlStringCommand(sql)
            monedaCommand.CommandTimeout = 100000000
            monedaCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            monedaCommand.Parameters("@1").Value = codigo_moneda

            Using dr As SqlDataReader = db.ExecuteReader(monedaCommand)
                If dr.HasRows Then
                    While dr.Read()

                        beMoneda.Codigo_moneda = IIf(IsDBNull(dr("codigo_moneda")), "", dr("codigo_moneda"))
                        beMoneda.Moneda = IIf(IsDBNull(dr("moneda")), "", dr("moneda"))
                        beMoneda.Abreviado = IIf(IsDBNull(dr("abreviado")), "", dr("abreviado"))
                        beMoneda.Moneda_reporte = IIf(IsDBNull(dr("moneda_reporte")), "", dr("moneda_reporte"))
                    End While
                Else
                    ' No matching row makes the method return Nothing, so callers must check for
                    ' it before use.
                    beMoneda = Nothing
                End If
                dr.Close()
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return beMoneda
    End Function
    ''' <summary>
    ''' Metodo trae las monedas
    ''' </summary>
    ''' <returns>Data_Table</returns>
    Function traerMonedas() As DataTable
        Dim monedaCommand As DbCommand
        Dim db As SqlDatabase

        Dim sql As String
        ' NOLOCK reads without taking shared locks, so the list can include uncommitted changes.
        sql = "select codigo_moneda,moneda,abreviado, moneda_reporte from m_moneda WITH (NOLOCK) "
        sql = sql & "ORDER BY codigo_moneda "
        db = New SqlDatabase(General.Conexion)
        monedaCommand = db.GetSqlStringCommand(sql)

        Try
            ' No CommandTimeout is set here, so the provider default applies, unlike the other
            ' queries in this class.
            Return db.ExecuteDataSet(monedaCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
