' Builds and runs the SQL commands used to print electronic invoices and tickets. GetPropiedades
' only loads input parameters from an HDocumentoBE into a command the caller supplies, and hands
' that same command back for the caller to execute. Validar_Enviado_Sunat and Listar_Motivo each
' create their own database object per call, from General.ConexionFacturaElectronica and
' General.Conexion respectively, and return the first table of the result.
' InsertCabeceraDocumentoDetalleDsto writes one discount row through a transaction that the caller
' opens, commits or rolls back.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.Enums
Imports System.Globalization.CultureInfo


Partial Public Class DocumentoVentaDAO

#Region "PROCESOS IMPRESION FACTURA ELECTRONICA"

    ''' <summary>
    ''' Adds one input parameter per HDocumentoBE property and returns the same cmd instance.
    ''' Nothing is executed here, so the command text or procedure already set on cmd must accept
    ''' these exact parameter names. Most amounts, such as the taxed, exempt, free and total
    ''' amounts, travel as strings rather than numbers.
    ''' </summary>
    Public Shared Function GetPropiedades(ByVal dbCPE As Sql.SqlDatabase, ByVal cmd As DbCommand, ByVal oEntity As HDocumentoBE) As DbCommand

        'Lista de Parametros 
        dbCPE.AddInParameter(cmd, "@IDDocumento", DbType.Int32, oEntity.IDDocumento)
        dbCPE.AddInParameter(cmd, "@cFechaEmision", DbType.String, oEntity.cFechaEmision)
        dbCPE.AddInParameter(cmd, "@vcFirmaDigital", DbType.String, oEntity.vcFirmaDigital)

        dbCPE.AddInParameter(cmd, "@vcFR_SIG", DbType.String, oEntity.vcFR_SIG)
        dbCPE.AddInParameter(cmd, "@vcRazonSocialEmisor", DbType.String, oEntity.vcRazonSocialEmisor)
        dbCPE.AddInParameter(cmd, "@vcNombreComercialEmisor", DbType.String, oEntity.vcNombreComercialEmisor)
        dbCPE.AddInParameter(cmd, "@cRucEmisor", DbType.String, oEntity.cRucEmisor)

        dbCPE.AddInParameter(cmd, "@cTipoDocumentoEmisor", DbType.String, oEntity.cTipoDocumentoEmisor)
        dbCPE.AddInParameter(cmd, "@cNumeroDocumento", DbType.String, oEntity.cNumeroDocumento)
        dbCPE.AddInParameter(cmd, "@cCodigoTipoNota", DbType.String, oEntity.cCodigoTipoNota)
        dbCPE.AddInParameter(cmd, "@vcRucAdquiriente", DbType.String, oEntity.vcRucAdquiriente)

        dbCPE.AddInParameter(cmd, "@cTipoDocumentoAdquiriente", DbType.String, oEntity.cTipoDocumentoAdquiriente)
        dbCPE.AddInParameter(cmd, "@vcRazonSocialAdquiriente", DbType.String, oEntity.vcRazonSocialAdquiriente)
        dbCPE.AddInParameter(cmd, "@vcMotivoSustento", DbType.String, oEntity.vcMotivoSustento)
        dbCPE.AddInParameter(cmd, "@cCodigoTipoMontoGravado", DbType.String, oEntity.cCodigoTipoMontoGravado)

        dbCPE.AddInParameter(cmd, "@vcMontoGravado", DbType.String, oEntity.vcMontoGravado)
        dbCPE.AddInParameter(cmd, "@cCodigoTipoMontoInafecto", DbType.String, oEntity.cCodigoTipoMontoInafecto)
        dbCPE.AddInParameter(cmd, "@vcMontoInafecto", DbType.String, oEntity.vcMontoInafecto)
        dbCPE.AddInParameter(cmd, "@cCodigoTipoMontoExonerado", DbType.String, oEntity.cCodigoTipoMontoExonerado)

        dbCPE.AddInParameter(cmd, "@vcMontoExonerado", DbType.String, oEntity.vcMontoExonerado)
        dbCPE.AddInParameter(cmd, "@cCodigoTipoMontoGratuito", DbType.String, oEntity.cCodigoTipoMontoGratuito)
        dbCPE.AddInParameter(cmd, "@vcMontoGratuito", DbType.String, oEntity.vcMontoGratuito)
        dbCPE.AddInParameter(cmd, "@vcImporteTotal", DbType.String, oEntity.vcImporteTotal)

        dbCPE.AddInParameter(cmd, "@vcSerieNumeroDocumentoModifica", DbType.String, oEntity.vcSerieNumeroDocumentoModifica)
        dbCPE.AddInParameter(cmd, "@vcTipoDocumentoModifica", DbType.String, oEntity.vcTipoDocumentoModifica)
        dbCPE.AddInParameter(cmd, "@cTipoMoneda", DbType.String, oEntity.cTipoMoneda)
        dbCPE.AddInParameter(cmd, "@cVersionUBL", DbType.String, oEntity.cVersionUBL)

        dbCPE.AddInParameter(cmd, "@cVersionEstructuraDocumento", DbType.String, oEntity.cVersionEstructuraDocumento)
        dbCPE.AddInParameter(cmd, "@cEstado", DbType.String, oEntity.cEstado)
        dbCPE.AddInParameter(cmd, "@cCodigoRespuesta", DbType.String, oEntity.cCodigoRespuesta)
        dbCPE.AddInParameter(cmd, "@vcMensajeRespuesta", DbType.String, oEntity.vcMensajeRespuesta)

        ' The three dates are the only DateTime parameters, and the entity values are passed
        ' through unchanged.
        dbCPE.AddInParameter(cmd, "@dtFechaCreacion", DbType.DateTime, oEntity.dtFechaCreacion)
        dbCPE.AddInParameter(cmd, "@dtFechaProceso", DbType.DateTime, oEntity.dtFechaProceso)
        dbCPE.AddInParameter(cmd, "@dtFechaEnvioEMail", DbType.DateTime, oEntity.dtFechaEnvioEMail)
        dbCPE.AddInParameter(cmd, "@vcNomArchivo", DbType.String, oEntity.vcNomArchivo)
        dbCPE.AddInParameter(cmd, "@cEstadoArchivo", DbType.String, oEntity.cEstadoArchivo)

        dbCPE.AddInParameter(cmd, "@cCodigoResultado", DbType.String, oEntity.cCodigoResultado)
        dbCPE.AddInParameter(cmd, "@vcDetalleResultado", DbType.String, oEntity.vcDetalleResultado)
        dbCPE.AddInParameter(cmd, "@vcDireccionAdquiriente", DbType.String, oEntity.vcDireccionAdquiriente)

        dbCPE.AddInParameter(cmd, "@vcOtrosCargos", DbType.String, oEntity.vcOtrosCargos)

        dbCPE.AddInParameter(cmd, "@cCodigoTipoMontoDescuento", DbType.String, oEntity.cCodigoTipoMontoDescuento)
        dbCPE.AddInParameter(cmd, "@vcMontoDescuento", DbType.String, oEntity.vcMontoDescuento)

        dbCPE.AddInParameter(cmd, "@cUbigeo", DbType.String, oEntity.cUbigeo)
        dbCPE.AddInParameter(cmd, "@cCorreo", DbType.String, oEntity.cCorreo)

        dbCPE.AddInParameter(cmd, "@cResumen", DbType.String, oEntity.cResumen)
        dbCPE.AddInParameter(cmd, "@cAnulado", DbType.String, oEntity.cAnulado)
        ' The exchange rate is the only Decimal parameter; the ID is the only Int32.
        dbCPE.AddInParameter(cmd, "@nTipCam", DbType.Decimal, oEntity.nTipCam)

        ' The parameter name and the property differ: @Tipo carries TipoConsulta.
        dbCPE.AddInParameter(cmd, "@Tipo", DbType.String, oEntity.TipoConsulta)

        ' The tax percentage is sent as a string, like the amounts above.
        dbCPE.AddInParameter(cmd, "@Porc_Impuesto", DbType.String, oEntity.Porc_Impuesto)

        Return cmd

    End Function
    ''' <summary>
    ''' Returns a one-row table with the server's current year and month, plus cCodigoResultado for
    ''' the hdocumento row whose iddocumento equals idtransaccion. isnull turns a missing row or a
    ''' NULL code into 1, so an id of 500 with no matching row still yields anio, mes and
    ''' cCodigoResultado = 1.
    ''' </summary>
    Public Shared Function Validar_Enviado_Sunat(ByVal idtransaccion As Object) As DataTable
        Dim cmd As DbCommand
        Dim strsql As String
        strsql = "select year(GETDATE()) as 'anio', month(getdate()) as 'mes'," &
                 "cCodigoResultado = isnull(( select cCodigoResultado from hdocumento where iddocumento = @1 ),1)"
        Dim db As New Sql.SqlDatabase(General.ConexionFacturaElectronica)
        cmd = db.GetSqlStringCommand(strsql)
        Try
            ' CommandTimeout is in seconds, so this value sets no practical time limit.
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            ' idtransaccion is an Object assigned to an Int parameter, so its conversion to an
            ' integer happens when the command runs.
            cmd.Parameters("@1").Value = idtransaccion
            Dim ds As DataSet
            ds = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            ' Only the message is carried over. Callers see a plain Exception, without the
            ' original type or stack.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "IMPRESION TICKET"

    ''' <summary>
    ''' With the default 0, all manual reasons are returned. Any other value filters on
    ''' IDMOTIVO_MANUAL; for example, Listar_Motivo(3) appends "WHERE IDMOTIVO_MANUAL = 3". NOLOCK
    ''' lets the read see uncommitted rows.
    ''' </summary>
    Public Shared Function Listar_Motivo(Optional ByVal idtransaccion As Int32 = 0) As DataTable
        Dim cmd As DbCommand
        Dim strSql As String = "SELECT IDMOTIVO_MANUAL, MOTIVO_MANUAL FROM MOTIVO_DOCUMENTO_MANUAL WITH (NOLOCK) "
        If idtransaccion <> 0 Then
            ' The trailing space at the end of the base query keeps WHERE apart from the NOLOCK
            ' hint.
            strSql = strSql & "WHERE IDMOTIVO_MANUAL = " & idtransaccion
        End If
        Dim db As New Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Dim ds As DataSet
            ds = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row and returns the affected-row count from ExecuteNonQuery, normally 1. The
    ''' command runs on the caller's transaction. There is no Try block, so any error reaches the
    ''' caller, who decides whether to roll back.
    ''' </summary>
    Public Shared Function InsertCabeceraDocumentoDetalleDsto(ByVal DescuentoDet As DocumentoVenta_BE.CabeceraDocumentoDetalleDescuento, ByVal transaction As DbTransaction) As Integer
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim rpta As Integer = 0
        Dim strSQL As String = ""
        ' Numbers are written into the SQL text with InvariantCulture, so the decimal separator is
        ' always a period. Under a comma-decimal culture, 12.5 would otherwise become "12,5" and
        ' split into two VALUES items. Only codigo_producto goes in as a parameter.
        strSQL = strSQL & "insert into cabecera_documento_detalle_descuento (idtransaccion,idcampania,importe_descuento, codigo_producto, idmotor, cantidad, idmotor2,PROCENTAJE1,PROCENTAJE2,IMPORTE_DESCUENTO1,IMPORTE_DESCUENTO2) values(" & DescuentoDet.idtransaccion & "," & DescuentoDet.idcampania & "," & Convert.ToString(DescuentoDet.importe_descuento, InvariantCulture) & ", @codigo_producto, " & DescuentoDet.idmotor & ", " & Convert.ToString(DescuentoDet.cantidad, InvariantCulture) & ", " & DescuentoDet.idmotor2 & ", " & Convert.ToString(DescuentoDet.PROCENTAJE1, InvariantCulture) & ", " & Convert.ToString(DescuentoDet.PROCENTAJE2, InvariantCulture) & ", " & Convert.ToString(DescuentoDet.importe_descuento1, InvariantCulture) & ", " & Convert.ToString(DescuentoDet.importe_descuento2, InvariantCulture) & " );"
        cmd = db.GetSqlStringCommand(strSQL)
        ' A Nothing product code is stored as an empty string, not NULL.
        db.AddInParameter(cmd, "@codigo_producto", DbType.String, If(DescuentoDet.codigo_producto, ""))
        cmd.CommandTimeout = 100000000
        rpta = db.ExecuteNonQuery(cmd, transaction)
        ' The command is disposed only after a successful execute.
        cmd.Dispose()
        Return rpta
    End Function
#End Region

End Class
