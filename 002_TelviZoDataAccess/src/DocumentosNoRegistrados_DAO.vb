' Looks up the sales documents in which one client bought one product and returns them as a
' DataTable.
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class DocumentosNoRegistrados_DAO


    Public Shared Function ventasPorClienteProducto(ByVal codigo_producto As String, ByVal codigo_cliente As Integer) As DataTable
        ' The discounted price is PU minus PU times PORC_DESCUENTO/100, cast to three decimals; PU
        ' 10 with discount 15 gives 8.500. Nulls read as 0 everywhere except the raw PU column.
        Dim strSQl As String = "select doc.abreviado,numero_documento,c.fecha_documento,isnull(d.cantidad,0) as cantidad,isnull(d.PORC_DESCUENTO,0) as porc_descuento ,d.PRECIO_UNITARIO as PU, cast((isnull(d.PRECIO_UNITARIO,0)-(isnull(d.PRECIO_UNITARIO,0) * (isnull(d.PORC_DESCUENTO,0)/100))) as decimal(12,3))  as precio_unitario,isnull(d.IMPORTE_SUBTOTAL,0) as importe_subtotal" &
                                 " from cabecera_documento c left join  detalle_documento d on c.idtransaccion = d.idtransaccion left join documentos doc on c.codigo_documento = doc.codigo_documento" &
                                 " where d.codigo_producto = @codigo_producto and c.idpersona=" & codigo_cliente
        Dim bd As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim dbcomand As DbCommand = bd.GetSqlStringCommand(strSQl)
        ' Only the product code is bound as a parameter; the client code is already in the SQL
        ' text.
        bd.AddInParameter(dbcomand, "@codigo_producto", DbType.String, codigo_producto)
        Try
            dbcomand.CommandTimeout = 100000000
            Return bd.ExecuteDataSet(dbcomand).Tables(0)
        Catch ex As Exception
            ' The new exception keeps just the message, so callers lose the original exception
            ' type and stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
