Imports System
Imports System.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports Microsoft.Practices.EnterpriseLibrary
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class resumenVentaDAO
    ''' <summary>
    ''' Returns an empty DataSet with a single table named resumenVentas, built the same way as
    ''' analisisVentas. CAST to VARCHAR without a length gives varchar(30). CAST to DECIMAL without
    ''' precision gives decimal(18,0), so the numeric columns carry no fraction digits in this
    ''' layout.
    ''' </summary>
    Public Shared Function resumenVenta() As DataSet

        Dim strQuery As String = "SELECT CAST('' AS VARCHAR) AS empresa,CAST('' AS VARCHAR) AS empresa_ruc,GETDATE() AS fecha_inicio,GETDATE() AS fecha_fin,GETDATE() AS fecha_documento,CAST('' AS VARCHAR) AS tipo_documento,CAST('' AS VARCHAR) AS numero_documento,CAST('' AS VARCHAR) AS cliente,CAST('' AS VARCHAR) AS sucursal,CAST(0.0 AS DECIMAL) AS subtotal,CAST(0.0 AS DECIMAL) AS iva,CAST(0.0 AS DECIMAL) AS total"
        Dim oDatabase As New SqlDatabase(Conexion)
        Dim oDbCommand As DbCommand = oDatabase.GetSqlStringCommand(strQuery)
        Dim oDataSet As New DataSet

        Try
            oDbCommand.CommandTimeout = 100000000
            oDataSet = oDatabase.ExecuteDataSet(oDbCommand)

            oDataSet.Tables(0).Rows.Clear()
            oDataSet.Tables(0).AcceptChanges()
            oDataSet.Tables(0).TableName = "resumenVentas"

            Return oDataSet
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns one row per document header, with its detail lines summed. The LEFT JOINs keep a
    ''' header that has no details, and its sums come back null. The date bounds are the first eight
    ''' characters of MiFecha's text. idSucursal 0 means no branch filter. Any other value is
    ''' compared with codigo_punto_emision, not with an idsucursal column.
    ''' </summary>
    Public Shared Function listaVentasPorFecha(ByVal desde As Date, ByVal hasta As Date, ByVal idempresa As Integer, ByVal idSucursal As Integer) As DataTable
        Dim strQuery As String = "select e.empresa,e.ruc,cd.fecha_documento,d.abreviado,cd.numero_documento,cd.nombre,sum(dd.importe_subtotal) as subtotal,sum(dd.importe_impuesto) as iva,sum(dd.importe_total) as total from cabecera_documento cd left join detalle_documento dd on cd.idtransaccion = dd.idtransaccion left join documentos d on cd.codigo_documento=d.codigo_documento left join empresas e on e.idempresa = cd.idempresa where fecha_documento between '" & Left(MiFecha(desde), 8) & "' and '" & Left(MiFecha(hasta), 8) & "' and cd.idempresa = " & idempresa
        If idSucursal <> 0 Then strQuery += " and cd.codigo_punto_emision = " & idSucursal
        strQuery += " group by e.empresa,e.ruc,cd.fecha_documento,d.abreviado,cd.numero_documento,cd.nombre"
        Dim oDatabase As New SqlDatabase(Conexion)
        Dim oDbCommand As DbCommand = oDatabase.GetSqlStringCommand(strQuery)
        Try
            oDbCommand.CommandTimeout = 100000000
            Return oDatabase.ExecuteDataSet(oDbCommand).Tables(0)
        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function
End Class
