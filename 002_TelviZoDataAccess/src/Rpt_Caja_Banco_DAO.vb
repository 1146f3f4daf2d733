' Builds empty, typed DataSets used as report data sources for bank and cash transfers and
' movements. Each method runs a SELECT with no FROM that returns one row of literal values, cast
' to fix each column's name and SQL type. It then clears that row, so the caller gets the column
' layout with no data and fills it itself. The table is renamed so code that looks it up by name
' finds TB_TRANSFERENCIA or TB_MOVIMIENTO.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data.Common

Public Class Rpt_Caja_Banco_DAO
    Public Shared Function Listar_Transferencia() As DataSet
        Dim dr As Common.DbCommand
        Dim db As SqlDatabase
        Dim ds As DataSet
        Dim cad As String
        ' CAST to VARCHAR without a length gives SQL Server's default width of 30. The literal
        ' values only set column types and are thrown away below.
        cad = "SELECT CAST('' AS VARCHAR) AS empresa,"
        cad += "CAST('' AS VARCHAR) AS ruc,"
        cad += "GETDATE() AS fecha,"
        cad += "CAST('' AS VARCHAR) AS documento,"
        cad += "CAST('' AS VARCHAR) AS concepto,"
        cad += "CAST(0 AS DECIMAL) AS tipo_cambio,"
        cad += "CAST('' AS VARCHAR) AS origen_destino,"
        cad += "CAST('' AS VARCHAR) AS origen_destino_desc,"
        cad += "CAST('' AS VARCHAR) AS banco,"
        cad += "CAST('' AS VARCHAR) AS cuenta,"
        cad += "CAST('' AS VARCHAR) AS moneda,"
        cad += "CAST(0.0 AS DECIMAL) AS importe"

        db = New SqlDatabase(General.Conexion)
        dr = db.GetSqlStringCommand(cad)
        ' This empty DataSet is replaced by the one ExecuteDataSet returns.
        ds = New DataSet

        Try
            dr.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(dr)
            ' Removing the single placeholder row and accepting changes leaves a zero-row table
            ' with no pending row states, ready for the caller to add rows.
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()
            ' The table is renamed from the provider's default name so the report can bind it by
            ' this name.
            ds.Tables(0).TableName = "TB_TRANSFERENCIA"
            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Listar_Movimiento() As DataSet
        Dim dr As Common.DbCommand
        Dim db As SqlDatabase
        Dim ds As DataSet
        Dim cad As String
        cad = "SELECT CAST('' AS VARCHAR) AS empresa,"
        cad += "CAST('' AS VARCHAR) AS ruc,"
        cad += "CAST('' AS VARCHAR) AS banco,"
        cad += " CAST('' AS VARCHAR) AS cuenta,"
        cad += "CAST('' AS VARCHAR) AS tipo_movimiento,"
        cad += "CAST('' AS VARCHAR) AS responsable,"
        cad += "CAST('' AS VARCHAR) AS concepto,"
        cad += "GETDATE() AS fecha,"
        cad += "CAST(0.0 AS DECIMAL) AS importe_total,"
        cad += "CAST(0.0 AS DECIMAL) AS tipo_cambio,"
        cad += "CAST('' AS VARCHAR) AS doc_det,"
        cad += "CAST('' AS VARCHAR) AS auxiliar_det,"
        cad += "CAST('' AS VARCHAR) AS glosa_det,"
        cad += "CAST(0.0 AS DECIMAL) AS importe_det,"
        cad += "CAST('' AS VARCHAR) AS proyecto,"
        ' item is the only integer column. The other numeric columns come out as Decimal and the
        ' text columns as String.
        cad += "CAST(0 AS INT) AS item,"
        cad += "CAST('' AS VARCHAR) AS moneda,"
        cad += "CAST('' AS VARCHAR) AS desc_cuenta_partida_concepto"
        db = New SqlDatabase(General.Conexion)
        dr = db.GetSqlStringCommand(cad)
        ds = New DataSet

        Try
            dr.CommandTimeout = 100000000
            ds = db.ExecuteDataSet(dr)
            ' Clearing the placeholder row keeps only the schema that the casts defined.
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()
            ds.Tables(0).TableName = "TB_MOVIMIENTO"
            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
