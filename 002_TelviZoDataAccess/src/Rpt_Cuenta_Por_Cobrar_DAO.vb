' Builds empty DataSets whose single table carries a fixed column layout, without reading any
' stored data. Each function sends a SELECT of literal values to the database named by
' BusinessEntities.General.Conexion, so the server decides each column's type. It then removes the
' one returned row and renames the table. The two functions share no state and can be called in
' any order.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class Rpt_Cuenta_Por_Cobrar_DAO

#Region "COMPROBANTE VENTA"
    Public Shared Function Listar_Documento_Venta() As System.Data.DataSet

        ' Each alias becomes one column; CAST to VARCHAR or INT fixes its type, and the
        ' alias=value form gives a column typed by its literal.
        Dim strQuery As String = "SELECT GETDATE() AS fecha,CAST('' AS VARCHAR) AS cliente,CAST('' AS VARCHAR) AS cliente_direccion,CAST('' AS VARCHAR) AS cliente_ruc,CAST('' AS VARCHAR) AS cantidad,CAST('' AS VARCHAR) AS descripcion,CAST('' AS VARCHAR)  AS pu,CAST('' AS VARCHAR)  AS pu_con_descuento,CAST('' AS VARCHAR)  AS importe, cast('' as varchar) as unidad_medida,CAST('' AS VARCHAR)  AS total_inafecto,CAST('' AS VARCHAR)  AS total_afecto,CAST('' AS VARCHAR) AS total_igv,CAST('' AS VARCHAR)  AS total,CAST('' AS VARCHAR) AS total_letras,CAST('' AS VARCHAR) AS subtotal_letras,CAST('' AS VARCHAR) AS nro_documento,porc_dscto='',porc_dscto_negativo='',CAST('' AS VARCHAR) AS codigo_producto,CAST('' AS VARCHAR) AS producto,CAST('' AS VARCHAR) AS cliente_contacto,CAST('' AS VARCHAR) AS documento_referencia,CAST('' AS VARCHAR) AS cliente_telefono,CAST('' AS VARCHAR) AS cliente_distrito,CAST('' AS VARCHAR) AS importe_transporte ,CAST('' AS VARCHAR) AS total_detalle,CAST('' AS VARCHAR) AS total_descuento,CAST('' AS VARCHAR) AS importe_subtotal_item ,CAST('' AS VARCHAR) AS importe_item ,CAST('' AS VARCHAR) AS importe_impuesto_item ,CAST('' AS VARCHAR) AS importe_total_item ,CAST(0 AS INT) AS idpersona,CAST(0 AS INT) AS idvendedor,CAST('' AS VARCHAR) AS cliente_ciudad,CAST('' AS VARCHAR) AS vendedor_nombre,cast('' as varchar) as porcentaje_igv,cast('' as varchar) as simbolo_moneda,cast('' as varchar) as glosa,cast('' as varchar) as codigo_padre,marca='',forma_pago='',numero_guia_detalle='',producto2='' ,codigo_color='' ,color='' ,talla='',porcentaje_percepcion='' ,importe_percepcion='' ,glosa_det='' ,importe_descuento_item='' ,nro_serie='',tipo_documento=''"

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbComando As Common.DbCommand = db.GetSqlStringCommand(strQuery)

        Dim dt As New DataSet
        Try
            dbComando.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(dbComando)

            ' The query always yields exactly one row of placeholder values, so clearing it leaves
            ' a table with columns but zero rows.
            dt.Tables(0).Rows.Clear()
            ' Accepting changes commits the removal, so the empty table has no pending deleted
            ' rows for a consumer to see.
            dt.Tables(0).AcceptChanges()

            ' The table is renamed so callers can find it by this name instead of the default name
            ' the adapter assigns.
            dt.Tables(0).TableName = "TB_DOCUMENTO_VENTA"

            Return dt
        Catch ex As Exception
            ' Callers receive a general Exception that carries only the original message.
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

#Region "COBRANZA"
    Public Shared Function Listar_Cobranza() As System.Data.DataSet

        ' Money-like columns are cast to DECIMAL and item to INT, so later rows keep numeric
        ' types.
        Dim strQuery As String = "SELECT CAST('' AS VARCHAR) AS empresa,CAST('' AS VARCHAR) AS ruc,CAST('' AS VARCHAR) AS banco,CAST('' AS VARCHAR) AS cuenta,CAST('' AS VARCHAR) AS cheque,CAST('' AS VARCHAR) AS glosa,GETDATE() AS fecha,CAST(0.0 AS DECIMAL) AS importe_total,CAST(0.0 AS DECIMAL) AS tipo_cambio,CAST('' AS VARCHAR) AS doc_det,CAST('' AS VARCHAR) AS auxiliar_det,CAST('' AS VARCHAR) AS glosa_det,CAST(0.0 AS DECIMAL) AS importe_det,CAST('' AS VARCHAR) AS proyecto,CAST(0 AS INT) AS item,CAST('' AS VARCHAR) AS moneda,CAST('' AS VARCHAR) AS partida_cuenta_concepto"

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbComando As Common.DbCommand = db.GetSqlStringCommand(strQuery)

        Dim dt As New DataSet
        Try
            dbComando.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(dbComando)

            dt.Tables(0).Rows.Clear()
            dt.Tables(0).AcceptChanges()

            ' The table is returned empty, so callers must add any rows themselves.
            dt.Tables(0).TableName = "TB_COBRANZA"

            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

End Class
