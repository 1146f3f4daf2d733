' Builds the data for printing an electronic invoice (a SUNAT document) from a sales transaction,
' and binds header fields to stored-procedure parameters. ImprimirFacturaElectronica starts from
' the DataSet returned by SPM.Helper.DefineDatasetSUNAT. It adds one header row to table 0 and one
' row per transaction detail to table 1. While doing so it fills HDocumentoBE and DDocumentoBE
' objects with the same values. GetPropiedades maps every HDocumentoBE field onto named input
' parameters of a command the caller supplies.
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.SqlClient
Imports Utilitarios
Imports Newtonsoft.Json
Imports System.Configuration
Imports System.Windows.Forms
Imports Microsoft.VisualBasic

Partial Public Class Documento_Transaccion_DAO
    ''' <summary>
    ''' Adds input parameters to cmd and returns that same command, so the call can be chained. The
    ''' names must match the stored procedure behind cmd. Nothing is cleared first, so a fresh
    ''' command is expected. Amounts go as strings; only the three dates (DateTime) and the exchange
    ''' rate (Decimal) use other types.
    ''' </summary>
    Public Shared Function GetPropiedades(dbCPE As SqlDatabase, cmd As DbCommand, oEntity As HDocumentoBE) As DbCommand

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

        dbCPE.AddInParameter(cmd, "@nTipCam", DbType.Decimal, oEntity.nTipCam)

        ' The @Tipo parameter is fed from TipoConsulta, so the procedure's query mode comes from
        ' that property.
        dbCPE.AddInParameter(cmd, "@Tipo", DbType.String, oEntity.TipoConsulta)

        dbCPE.AddInParameter(cmd, "@Porc_Impuesto", DbType.String, oEntity.Porc_Impuesto)
        dbCPE.AddInParameter(cmd, "@vcOrdenCompra", DbType.String, oEntity.vcOrdenCompra)

        Return cmd
    End Function

    ''' <summary>
    ''' Turns a transaction entity into a two-table DataSet for printing. The header fields come
    ''' from BE and from the emitter settings in the app config. Credit and debit notes also get the
    ''' data of the document they modify.
    ''' </summary>
    Public Shared Function ImprimirFacturaElectronica(BE As Documento_Transaccion_BE) As DataSet
        Dim ds As New DataSet()
        Dim item As Documento_Transaccion_BE.DetalleBE
        Dim helper As New SPM.Helper
        Dim importe As Decimal
        Dim _moneda As String = BE.Codigo_Moneda_SUNAT
        ' The DataSet from the helper replaces the empty one. Table 0 is used as the header table
        ' and table 1 as the detail table, so their column names must match the ones written
        ' below.
        ds = helper.DefineDatasetSUNAT

        Dim strTipoDocumentoSunat As String = BE.Codigo_Documento_SUNAT
        Dim hd As New HDocumentoBE()
        Dim hdDAO As New HDocumento_DAO()
        Dim dd As New DDocumentoBE()
        Dim ddDAO As New DDocumento_DAO()
        Dim fila, pos As Integer

        Dim ENDocumento As String = String.Empty
        ' Built once from the document type, series, number and reference, then reused in the
        ' header, the file name and every detail.
        Dim _numero_documento As String = SetNumeroDocumento(BE.Codigo_Documento_SUNAT, BE.Numero_Serie, BE.Numero_Documento, BE.Documento_Referencia)
        Dim RazonSocialEmisor As String = ConfigurationManager.AppSettings("RazonSocialEmisor")
        Dim NombreComercialEmisor As String = ConfigurationManager.AppSettings("NombreComercialEmisor")
        Dim RucEmisor As String = ConfigurationManager.AppSettings("RucEmisor")
        ' Joins the emitter RUC, the document type and the number with hyphens. For example,
        ' RucEmisor "20100000001", type "01" and number N give "20100000001-01-N".
        Dim vcNomArchivo As String = RucEmisor & "-" & strTipoDocumentoSunat & "-" & _numero_documento

        'cabecera
        hd.IDDocumento = BE.IdTransaccion
        hd.cNumeroDocumento = _numero_documento
        hd.dtFechaCreacion = BE.Fecha_Documento
        hd.dtFechaEnvioEMail = BE.Fecha_Documento
        hd.dtFechaProceso = BE.Fecha_Documento
        hd.cFechaEmision = Definiciones.MiFechaYYYYMMDD(BE.Fecha_Documento)
        hd.vcRazonSocialEmisor = RazonSocialEmisor
        hd.vcNombreComercialEmisor = NombreComercialEmisor
        hd.cRucEmisor = RucEmisor
        hd.cTipoDocumentoEmisor = strTipoDocumentoSunat
        hd.cVersionUBL = "2.0"
        hd.vcNomArchivo = vcNomArchivo
        hd.cCorreo = BE.Correo_Electronico
        hd.Porc_Impuesto = BE.Porc_Impuesto
        hd.cTipoDocumentoAdquiriente = BE.Tipo_Identidad_Sunat
        hd.cTipoMoneda = _moneda
        hd.nTipCam = BE.Tipo_Cambio

        hd.vcImporteTotal = BE.Importe_Total
        hd.vcMontoDescuento = BE.Importe_Descuento
        hd.vcMontoGravado = BE.Importe_SubTotal


        hd.vcNombreComercialEmisor = RazonSocialEmisor
        ' Removes the "RUC - " prefix from the customer name. With RucCliente "20100" and Nombre
        ' "20100 - ACME" the result is "ACME". A name without that prefix is kept unchanged.
        hd.vcRazonSocialAdquiriente = BE.Nombre.Replace(BE.RucCliente & " - ", "")

        hd.vcRucAdquiriente = BE.RucCliente

        hd.vcOrdenCompra = BE.Referencia
        hd.observaciones = BE.Glosa


        ' A customer whose RUC equals the doc_auxiliar_pos setting is written as anonymous: type
        ' "0" and an empty ID. This replaces the values set earlier from Tipo_Identidad_Sunat. The
        ' header row repeats the same test further down.
        If (BE.RucCliente = ConfigurationManager.AppSettings("doc_auxiliar_pos")) Then
            hd.cTipoDocumentoAdquiriente = "0"
            hd.vcRucAdquiriente = ""
        Else
            hd.cTipoDocumentoAdquiriente = BE.Tipo_Identidad_Sunat
            hd.vcRucAdquiriente = BE.RucCliente
        End If

        hd.cVersionEstructuraDocumento = "1.0"

        ' Document types "07" and "08" are the SUNAT credit and debit notes. Only these carry the
        ' reference, note type and reason of the modified document.
        If (strTipoDocumentoSunat = "07" Or strTipoDocumentoSunat = "08") Then

            ' A reference of three characters or fewer is left unset on the entity. Spaces are
            ' removed, so "F001 - 45" becomes "F001-45".
            If (BE.Documento_Referencia.Length > 3) Then
                hd.vcSerieNumeroDocumentoModifica = BE.Documento_Referencia.Replace(" ", "")
            End If

            hd.cCodigoTipoNota = BE.CodigoTipoNota
            hd.vcTipoDocumentoModifica = BE.Codigo_Documento_Referencia_SUNAT

            hd.vcMotivoSustento = BE.Glosa_SUNAT

        End If


        hd.vcMontoInafecto = BE.Importe_Inafecto
        ' Each amount is paired with its fixed type code: "1001" for the taxed subtotal and, in
        ' the row below, "1002" for the inafecto amount.
        hd.cCodigoTipoMontoGravado = "1001"
        hd.vcMontoGravado = BE.Importe_SubTotal

        ' For strings, comparing with = Nothing is true for both Nothing and "", so either one
        ' becomes an empty address.
        hd.vcDireccionAdquiriente = IIf(BE.Direccion_Entrega = Nothing, "", BE.Direccion_Entrega)

        hd.cUbigeo = "150103"


        'Cabecera
        Dim hfila = ds.Tables(0).NewRow

        hfila("IDDocumento") = BE.IdTransaccion
        hfila("cFechaEmision") = BE.Fecha_Documento
        hfila("vcRazonSocialEmisor") = RazonSocialEmisor
        hfila("vcNombreComercialEmisor") = NombreComercialEmisor
        hfila("cRucEmisor") = RucEmisor
        hfila("cTipoDocumentoEmisor") = strTipoDocumentoSunat
        hfila("cNumeroDocumento") = _numero_documento
        hfila("Porc_Impuesto") = BE.Porc_Impuesto
        hfila("vcRazonSocialAdquiriente") = BE.Nombre.Replace(BE.RucCliente & " - ", "")

        hfila("observaciones") = BE.Glosa
        hfila("vcOrdenCompra") = BE.Referencia

        hfila("vcImporteTotal") = BE.Importe_Total
        If (BE.RucCliente = ConfigurationManager.AppSettings("doc_auxiliar_pos")) Then
            hfila("cTipoDocumentoAdquiriente") = "0"
            hfila("vcRucAdquiriente") = ""
        Else
            hfila("cTipoDocumentoAdquiriente") = BE.Tipo_Identidad_Sunat
            hfila("vcRucAdquiriente") = BE.RucCliente
        End If


        If (strTipoDocumentoSunat = "07" Or strTipoDocumentoSunat = "08") Then
            ' Unlike the entity, the row copies the reference without a length check. Short
            ' references are written too, with spaces removed.
            hfila("vcSerieNumeroDocumentoModifica") = BE.Documento_Referencia.Replace(" ", "")
            hfila("cCodigoTipoNota") = BE.CodigoTipoNota
            hfila("vcTipoDocumentoModifica") = BE.Codigo_Documento_Referencia_SUNAT
            hfila("vcMotivoSustento") = BE.Glosa_SUNAT
        End If


        hfila("cCodigoTipoMontoInafecto") = "1002"
        hfila("vcMontoInafecto") = BE.Importe_Inafecto
        hfila("cCodigoTipoMontoGravado") = "1001"
        hfila("vcMontoGravado") = BE.Importe_SubTotal
        hfila("cTipoMoneda") = _moneda
        hfila("cVersionUBL") = "2.0"
        ' This value is overwritten a few lines later by Direccion_Entrega, so the delivery
        ' address is the one the row keeps.
        hfila("vcDireccionAdquiriente") = IIf(BE.Direccion = Nothing, "", BE.Direccion)
        hfila("vcMontoDescuento") = BE.Importe_Descuento

        hfila("nTipCam") = BE.Tipo_Cambio
        hfila("cVersionEstructuraDocumento") = "1.0"
        hfila("vcNomArchivo") = vcNomArchivo

        hfila("vcDireccionAdquiriente") = IIf(BE.Direccion_Entrega = Nothing, "", BE.Direccion_Entrega)


        hfila("cUbigeo") = "150103"

        'al ser facturacion gratuita ahora
        hfila("cCodigoTipoMontoGratuito") = "1004"
        ' Every document gets code "1004" with the full total as its free amount, whatever its
        ' type.
        hfila("vcMontoGratuito") = BE.Importe_Total
        hfila("vcIGV") = BE.Importe_IGV


        ds.Tables(0).Rows.Add(hfila)
        ' The counter is incremented before use, so IDDetalle starts at 1. The third item gets 3.
        fila = 0
        For Each item In BE.Detalles

            fila = 1 + fila
            ' importe holds the item quantity, not a money value. It is formatted with "{0:n}" in
            ' the current culture, so a quantity of 3 shows as "3.00" under en-US settings.
            importe = item.Cantidad
            '-----------detalles

            dd.cNumeroDocumento = _numero_documento
            dd.IDDetalle = fila
            dd.cOrdenItem = item.Codigo_Producto
            dd.vcDescripcionItem = item.Producto

            dd.cUnidadMedida = item.Codigo_UniMed_SUNAT
            dd.vcCantidadItem = String.Format("{0:n}", importe)
            dd.vcValorUnitario = item.Precio_Unitario
            dd.cTipoPrecio = "01"
            dd.cTipoDocumentoEmisor = strTipoDocumentoSunat
            dd.vcValorVentaItemCigv = item.Importe_Total
            dd.vcValorVentaUnitarioSigv = item.Importe_SubTotal

            dd.cNombreTributo = "IGV"
            dd.cCodigoTributoInternacional = "VAT"
            dd.cCodigoRazonTributo = "10"
            dd.cCodigoTributo = "1000"

            ' The item discount is quantity × unit price × percentage / 100. For example, 4 × 25 ×
            ' 10/100 = 10. The same formula is repeated for the detail row.
            dd.vcMontoDescuentoItem = item.Cantidad * (item.Precio_Unitario * (item.Porc_Descuento / 100))
            dd.IDDocumento = BE.IdTransaccion


            '------------------------DETALLE------------------------
            Dim fila2 = ds.Tables(1).NewRow
            ' The detail row mirrors the values just set on dd, including the fixed tax fields:
            ' IGV, VAT, reason "10" and tax code "1000".
            fila2("IDDetalle") = fila
            fila2("cOrdenItem") = item.Codigo_Producto
            fila2("vcDescripcionItem") = item.Producto
            fila2("cUnidadMedida") = item.Codigo_UniMed_SUNAT
            fila2("vcCantidadItem") = String.Format("{0:n}", importe)
            fila2("vcValorVentaUnitarioSigv") = item.Importe_SubTotal

            fila2("cTipoPrecio") = "01"

            fila2("vcValorUnitario") = item.Precio_Unitario
            fila2("vcValorVentaItemCigv") = item.Importe_Total
            fila2("vcMontoDescuentoItem") = item.Cantidad * (item.Precio_Unitario * (item.Porc_Descuento / 100))

            fila2("cNombreTributo") = "IGV"
            fila2("cCodigoTributoInternacional") = "VAT"
            fila2("cCodigoRazonTributo") = "10"
            fila2("cCodigoTributo") = "1000"

            ' Rows are added in the order of BE.Detalles, so the table keeps that order and the
            ' same 1-based numbering.
            ds.Tables(1).Rows.Add(fila2)
        Next
        ' The caller gets one header row and as many detail rows as BE.Detalles has. An empty
        ' detail list leaves table 1 empty.
        Return ds

    End Function

    Public Shared Function GeneratePDF(filename As String, dsFactura As DataSet)

    End Function


End Class
