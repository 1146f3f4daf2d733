Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Public Class Rpt_Matricula_DAO
    ''' <summary>
    ''' Returns an empty DataSet that carries only the column layout of the enrollment form. The
    ''' query builds one row of typed placeholder values, and that row is then discarded.
    ''' </summary>
    Public Shared Function Listar_Ficha_Matricula() As DataSet

        Dim rpt_listar As String

        ' The column types come from the casts: text from CAST('' AS VARCHAR), dates from
        ' GETDATE(), and amounts from CAST(0.0 AS DECIMAL).
        rpt_listar = "SELECT CAST('' AS VARCHAR) AS empresa,CAST('' AS VARCHAR) AS ruc,CAST('' AS VARCHAR) AS empresa_direccion,CAST('' AS VARCHAR) AS empresa_telefono,CAST('' AS VARCHAR) AS empresa_email1,CAST('' AS VARCHAR) AS empresa_email2,CAST('' AS VARCHAR) AS alumno,CAST('' AS VARCHAR) AS codigo_alumno,CAST('' AS VARCHAR) AS direccion,CAST('' AS VARCHAR) AS telefono,CAST('' AS VARCHAR) AS celular,CAST('' AS VARCHAR) AS email,CAST('' AS VARCHAR) AS dni,GETDATE() AS fecha_nacimiento,CAST('' AS VARCHAR) AS matricula,CAST('' AS VARCHAR) AS duracion,CAST('' AS VARCHAR) AS horario,GETDATE() AS fecha_inicio,GETDATE() AS fecha_fin,GETDATE() AS fecha,CAST(0.0 AS DECIMAL) AS costo,CAST(0.0 AS DECIMAL) AS monto_pagado,CAST(0.0 AS DECIMAL) AS saldo"

        Dim bd As SqlDatabase = New SqlDatabase(General.Conexion)            'Establece la conexión.
        Dim cmd As DbCommand = bd.GetSqlStringCommand(rpt_listar)
        Dim ds As New DataSet

        Try
            cmd.CommandTimeout = 100000000
            ds = bd.ExecuteDataSet(cmd)
            ' Clearing the rows and then calling AcceptChanges leaves a table with zero rows and
            ' no pending deletions.
            ds.Tables(0).Rows.Clear()
            ds.Tables(0).AcceptChanges()
            ' Callers find the table under the name TB_FICHA_MATRICULA instead of the default
            ' name.
            ds.Tables(0).TableName = "TB_FICHA_MATRICULA"
            Return ds
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function


End Class
