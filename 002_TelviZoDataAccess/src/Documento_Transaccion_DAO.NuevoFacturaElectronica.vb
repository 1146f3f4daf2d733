Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Xml
Imports System.Xml.Serialization
Imports SPM

Partial Public Class Documento_Transaccion_DAO

    ''' <summary>
    ''' Builds and stores the electronic-invoice record for a sale document that has already been
    ''' saved, but only when BE.isFacturaElectronica is "1". It fills an HDocumentoBE from BE for
    ''' the database header. In parallel it fills one header row in table 0 and one row per detail
    ''' in table 1 of the dataset from SPM.Helper. SPM.GenerarPDF and SPM.GenerarXML read that
    ''' dataset to produce the files named NOMBREARCHIVO, and ActualizarZIP_BD then returns the ZIP,
    ''' XML and PDF bytes that are stored with the header. The header insert runs first and the
    ''' detail insert second, both on the caller's db and transaction. Any exception inside the Try
    ''' rolls that transaction back and returns False.
    ''' </summary>
    Public Shared Function NuevoFacturaElectronica(ByVal BE As Documento_Transaccion_BE, ByVal db As SqlDatabase, ByVal transaction As DbTransaction) As Boolean
        ' Any other flag value skips all work. The function then reaches End Function without a
        ' Return, so Visual Basic hands back False, the Boolean default.
        If BE.isFacturaElectronica = "1" Then

            Dim ds As New DataSet
            Dim h As New SPM.Helper
            Dim strFROMMONEDA As String = String.Empty
            Dim strMONEDA As String = BE.Codigo_Moneda_SUNAT
            ' DefineDatasetSUNAT supplies the schema: table 0 takes the single header row and
            ' table 1 takes one row per detail. Every column name written below must exist there,
            ' or the DataRow indexer throws.
            ds = h.DefineDatasetSUNAT()
            Dim strTipoDocumento As String = BE.Codigo_Documento_SUNAT
            Dim HDocumento As New HDocumentoBE
            Dim HD As New HDocumento_DAO
            Dim DDocumento As New DDocumentoBE
            Dim DD As New DDocumento_DAO
            ' The returned number is treated as a series and a correlative joined by a dash. The
            ' series is taken from the text before the first '-', and the signature string turns
            ' each '-' into '|'.
            Dim strNumDoc As String = SetNumeroDocumento(BE.Codigo_Documento_SUNAT, BE.Numero_Serie, BE.Numero_Documento, BE.Documento_Referencia)
            Dim strRSEmisor, strNombreComercialEmisor As String
            strRSEmisor = "EMPRESA EJEMPLO"
            strNombreComercialEmisor = "EMPRESA EJEMPLO"
            Dim RucEmisor As String = "20000000001"
            ' With type "01" and number "F001-123" the name is "20000000001-01-F001-123". The same
            ' name is passed to the PDF, XML and ZIP steps and stored in vcNomArchivo, which keeps
            ' the files and the header linked.
            Dim NOMBREARCHIVO As String = RucEmisor & "-" & strTipoDocumento & "-" & strNumDoc
            HDocumento.IDDocumento = BE.IdTransaccion
            HDocumento.cNumeroDocumento = strNumDoc
            HDocumento.dtFechaCreacion = BE.Fecha_Documento
            HDocumento.dtFechaEnvioEMail = BE.Fecha_Documento
            HDocumento.dtFechaProceso = BE.Fecha_Documento
            ' The database copy of the date uses the YYYYMMDD form because the header insert wraps
            ' it in CONVERT(DATE, ...). The dataset row and the signature use the MiFechaDDMMYYY
            ' form instead.
            HDocumento.cFechaEmision = Definiciones.MiFechaYYYYMMDD(BE.Fecha_Documento)
            HDocumento.vcRazonSocialEmisor = strRSEmisor
            HDocumento.vcNombreComercialEmisor = strNombreComercialEmisor
            HDocumento.cRucEmisor = RucEmisor
            HDocumento.cTipoDocumentoEmisor = strTipoDocumento
            HDocumento.cVersionUBL = "2.1"
            HDocumento.vcNomArchivo = NOMBREARCHIVO
            HDocumento.cCorreo = BE.Correo_Electronico

            HDocumento.Porc_Impuesto = BE.Porc_Impuesto
            ' These buyer values are provisional; the doc_auxiliar_pos check below overwrites both
            ' fields.
            HDocumento.cTipoDocumentoAdquiriente = BE.Tipo_Identidad_Sunat
            HDocumento.cTipoMoneda = strMONEDA : HDocumento.nTipCam = BE.Tipo_Cambio
            HDocumento.vcIGV = CStr(BE.Importe_IGV)
            HDocumento.vcImporteTotal = CStr(BE.Importe_Total)
            HDocumento.vcMontoDescuento = CStr(BE.Importe_Descuento)
            HDocumento.vcMontoGravado = CStr(BE.Importe_SubTotal)
            HDocumento.vcNombreComercialEmisor = strRSEmisor
            ' Removes the text RucCliente followed by " - " wherever it appears. With RucCliente
            ' "20100000001", the name "20100000001 - CLIENTE X" becomes "CLIENTE X"; names without
            ' that text pass through unchanged.
            HDocumento.vcRazonSocialAdquiriente = BE.Nombre.Replace(BE.RucCliente + " - ", "")
            HDocumento.vcRucAdquiriente = BE.RucCliente
            ' Split always yields at least one element, so V1(0) exists even without a dash; in
            ' that case the whole number is the series.
            Dim V1() As String = strNumDoc.Split("-"c)
            Dim VseriDoc As String = V1(0).Trim
            HDocumento.formaPagoDias = "001"
            ' The form of payment ends as BE.Codigo_ForPag for every series; the Select below
            ' assigns that same value again for F001 and B001.
            HDocumento.formaPagoDias = BE.Codigo_ForPag

            Select Case VseriDoc
                Case "F001", "B001"
                    HDocumento.formaPagoDias = BE.Codigo_ForPag
            End Select
            ' When the buyer's RUC equals the doc_auxiliar_pos setting, the document is issued
            ' with identity type "0" and an empty buyer number. The dataset row applies the same
            ' rule separately further down.
            If BE.RucCliente = System.Configuration.ConfigurationManager.AppSettings("doc_auxiliar_pos") Then
                HDocumento.cTipoDocumentoAdquiriente = "0"
                HDocumento.vcRucAdquiriente = ""
            Else
                HDocumento.cTipoDocumentoAdquiriente = BE.Tipo_Identidad_Sunat
                HDocumento.vcRucAdquiriente = BE.RucCliente
            End If

            ' Types "07" and "08" carry a reference to a modified document. The Length > 3 guard
            ' protects Substring(0, 2); a shorter reference leaves vcSerieNumeroDocumentoModifica
            ' at its initial value.
            If strTipoDocumento = "07" Or strTipoDocumento = "08" Then
                If BE.Documento_Referencia.Length > 3 Then
                    ' Example: "FT F001-45" loses its spaces to become "FTF001-45", then loses
                    ' every "FT", giving "F001-45". A reference without the prefix has any inner
                    ' "FT" or "BV" shortened to "F" or "B" instead.
                    If BE.Documento_Referencia.Substring(0, 2).Equals("FT") Or BE.Documento_Referencia.Substring(0, 2).Equals("BV") Then
                        HDocumento.vcSerieNumeroDocumentoModifica = BE.Documento_Referencia.Replace(" ", "")
                        HDocumento.vcSerieNumeroDocumentoModifica = HDocumento.vcSerieNumeroDocumentoModifica.Replace("FT", "")
                        HDocumento.vcSerieNumeroDocumentoModifica = HDocumento.vcSerieNumeroDocumentoModifica.Replace("BV", "")
                    Else
                        HDocumento.vcSerieNumeroDocumentoModifica = BE.Documento_Referencia.Replace(" ", "")
                        HDocumento.vcSerieNumeroDocumentoModifica = HDocumento.vcSerieNumeroDocumentoModifica.Replace("FT", "F")
                        HDocumento.vcSerieNumeroDocumentoModifica = HDocumento.vcSerieNumeroDocumentoModifica.Replace("BV", "B")
                    End If
                End If
                HDocumento.cCodigoTipoNota = BE.CodigoTipoNota
                HDocumento.vcTipoDocumentoModifica = BE.Codigo_Documento_Referencia_SUNAT
                HDocumento.vcMotivoSustento = BE.Glosa_SUNAT
            End If

            ' cResumen is 0 for type "01" and 1 for type "03". A note takes 0 when it modifies a
            ' "01" document and 1 otherwise. Other types keep HDocumentoBE's initial value.
            If strTipoDocumento = "01" Then HDocumento.cResumen = 0
            If strTipoDocumento = "03" Then HDocumento.cResumen = 1
            If strTipoDocumento = "07" Or strTipoDocumento = "08" Then
                If HDocumento.vcTipoDocumentoModifica = "01" Then HDocumento.cResumen = 0 Else HDocumento.cResumen = 1
            End If


            '''''''''''''''''''' variables '''''''''''''''''''''''''''''''
            HDocumento.flag_transferencia_gratuita = BE.FlagTransferenciaGratuita
            ' These zero defaults are only a baseline. Inafecto and gravado are overwritten just
            ' below, while otros cargos, exonerado and gratuito stay "0.00" in the database
            ' header, even for a free transfer.
            HDocumento.vcMontoInafecto = "0.00"
            HDocumento.vcMontoGravado = "0.00"
            HDocumento.vcOtrosCargos = "0.00"
            HDocumento.vcMontoExonerado = "0.00"
            HDocumento.vcMontoGratuito = "0.00"
            HDocumento.cCodigoTipoMontoInafecto = "1002"
            ' IIf evaluates both branches and returns Object. A zero amount becomes the literal
            ' "0.00", and any other amount is converted to text as it stands, so 12.5 gives
            ' "12.5".
            HDocumento.vcMontoInafecto = IIf(BE.Importe_Inafecto = 0, "0.00", BE.Importe_Inafecto)
            HDocumento.cCodigoTipoMontoGravado = "1001"
            HDocumento.vcMontoGravado = BE.Importe_SubTotal

            ' The database header gets structure version "1.0" and ubigeo "150140", while the
            ' dataset row used for the PDF and XML gets "2.0" and "150103" further down.
            HDocumento.cVersionEstructuraDocumento = "1.0"
            ' In Visual Basic, a string compared with = Nothing is also True for "", so both a
            ' null address and an empty address store an empty string.
            HDocumento.vcDireccionAdquiriente = IIf(BE.Direccion = Nothing, "", BE.Direccion)
            HDocumento.cUbigeo = "150140"
            HDocumento.vcOrdenCompra = BE.Referencia

            '''''''''''''''''''' variables '''''''''''''''''''''''''''''''

            Dim row As DataRow
            ' The dataset header row is filled independently of HDocumento. NewRow only builds it;
            ' the row joins table 0 just before file generation.
            row = ds.Tables(0).NewRow()
            row("IDDocumento") = BE.IdTransaccion
            row("cFechaEmision") = Definiciones.MiFechaDDMMYYY(BE.Fecha_Documento)
            row("vcRazonSocialEmisor") = strRSEmisor
            row("vcNombreComercialEmisor") = strNombreComercialEmisor
            row("cRucEmisor") = RucEmisor
            row("cTipoDocumentoEmisor") = strTipoDocumento
            row("cNumeroDocumento") = strNumDoc
            row("Porc_Impuesto") = BE.Porc_Impuesto
            row("vcIGV") = BE.Importe_IGV
            row("vcRazonSocialAdquiriente") = BE.Nombre.Replace(BE.RucCliente + " - ", "")
            row("formaPagoDias") = HDocumento.formaPagoDias
            row("vcOrdenCompra") = BE.Referencia


            ' For a free transfer ("S"), the printed total and gravado are zero and the subtotal
            ' moves to gratuito. Any other flag keeps the real total.
            If BE.FlagTransferenciaGratuita = "S" Then
                row("vcImporteTotal") = "0.00"
                row("vcMontoGravado") = "0.00"
                row("vcMontoGratuito") = BE.Importe_SubTotal
            Else
                row("vcImporteTotal") = BE.Importe_Total
            End If
            Dim NLetra As New SPM.NumLetra
            ' The amount in words is built from BE.Importe_Total in strMONEDA, even when the
            ' free-transfer branch printed a zero total.
            row("MontoLetra") = NLetra.Convertir(BE.Importe_Total.ToString, True, strMONEDA)
            If BE.RucCliente = System.Configuration.ConfigurationManager.AppSettings("doc_auxiliar_pos") Then
                row("cTipoDocumentoAdquiriente") = "0"
                row("vcRucAdquiriente") = ""
            Else
                row("cTipoDocumentoAdquiriente") = BE.Tipo_Identidad_Sunat
                row("vcRucAdquiriente") = BE.RucCliente
            End If

            ' Same normalisation as for HDocumento, but tested with ordinal StartsWith and without
            ' a length guard. For example, "BV B001-7" becomes "B001-7".
            If strTipoDocumento = "07" Or strTipoDocumento = "08" Then
                If BE.Documento_Referencia.StartsWith("FT", StringComparison.Ordinal) Or BE.Documento_Referencia.StartsWith("BV", StringComparison.Ordinal) Then
                    row("vcSerieNumeroDocumentoModifica") = BE.Documento_Referencia.Replace(" ", "")
                    row("vcSerieNumeroDocumentoModifica") = row("vcSerieNumeroDocumentoModifica").ToString.Replace("FT", "")
                    row("vcSerieNumeroDocumentoModifica") = row("vcSerieNumeroDocumentoModifica").ToString.Replace("BV", "")
                Else
                    row("vcSerieNumeroDocumentoModifica") = BE.Documento_Referencia.Replace(" ", "")
                    row("vcSerieNumeroDocumentoModifica") = row("vcSerieNumeroDocumentoModifica").ToString.Replace("FT", "F")
                    row("vcSerieNumeroDocumentoModifica") = row("vcSerieNumeroDocumentoModifica").ToString.Replace("BV", "B")
                End If
                row("cCodigoTipoNota") = BE.CodigoTipoNota
                row("vcTipoDocumentoModifica") = BE.Codigo_Documento_Referencia_SUNAT
                row("vcMotivoSustento") = BE.Glosa_SUNAT
            End If
            ' Net effect of this block: the gravado type code ends as "1001" with gravado equal to
            ' the subtotal, because the "1002" set first is overwritten. For a free transfer the
            ' code becomes "1004", gravado returns to "0.00" and gratuito takes the subtotal; the
            ' later free-transfer block then replaces gratuito with the total.
            row("vcMontoGravado") = "0.00"
            row("cCodigoTipoMontoGravado") = "1002"
            row("vcMontoInafecto") = IIf(BE.Importe_Inafecto = 0, "0.00", BE.Importe_Inafecto)
            row("cCodigoTipoMontoGravado") = "1001"
            row("vcMontoGravado") = BE.Importe_SubTotal
            If BE.FlagTransferenciaGratuita = "S" Then
                row("cCodigoTipoMontoGravado") = "1004"
                row("vcMontoGratuito") = BE.Importe_SubTotal
                row("vcMontoGravado") = "0.00"
            End If

            row("cTipoMoneda") = strMONEDA
            row("cVersionUBL") = "2.1"
            row("vcDireccionAdquiriente") = IIf(BE.Direccion = Nothing, "", BE.Direccion)
            ' The discount type code is set only when Flag_Descuento is "S"; otherwise the column
            ' keeps the value the row was created with. vcMontoDescuento is filled in every case.
            If BE.Flag_Descuento = "S" Then row("cCodigoTipoMontoDescuento") = "1003"
            row("vcMontoDescuento") = BE.Importe_Descuento
            row("nTipCam") = BE.Tipo_Cambio
            row("cVersionEstructuraDocumento") = "2.0"
            row("vcNomArchivo") = NOMBREARCHIVO
            ' This overwrites the address set a few steps earlier. The PDF and XML therefore show
            ' the delivery address, while the database header stores BE.Direccion.
            row("vcDireccionAdquiriente") = IIf(BE.Direccion_Entrega = Nothing, "", BE.Direccion_Entrega)
            row("cUbigeo") = "150103"
            ' For a free transfer, gratuito ends as BE.Importe_Total, replacing the subtotal
            ' written earlier.
            If BE.FlagTransferenciaGratuita = "S" Then
                row("cCodigoTipoMontoGratuito") = "1004"
                row("vcMontoGratuito") = BE.Importe_Total
            End If
            row("IMPORTE_ICBPER") = "0.00"
            row("flagAutorizado") = BE.flagAutorizado.ToString
            ' An empty or null flag is stored as "N", by the same = Nothing rule used for the
            ' address.
            row("FlagTransferenciaGratuita") = IIf(BE.FlagTransferenciaGratuita = Nothing, "N", BE.FlagTransferenciaGratuita)
            ' The signature text joins these fields with '|' and ends with a trailing '|': emitter
            ' RUC, document type, series and number, IGV, total, issue date, buyer identity type
            ' and buyer number. For number "F001-123" that part reads "F001|123". Because
            ' vcImporteTotal is already set, a free transfer signs a total of "0.00".
            row("vcFirmaDigital") = String.Concat(row("cRucEmisor").ToString() & "|" & row("cTipoDocumentoEmisor").ToString() & "|" & row("cNumeroDocumento").ToString().Replace("-", "|").ToString() & "|" & row("vcIGV").ToString() & "|" & row("vcImporteTotal").ToString() & "|" & Definiciones.MiFechaDDMMYYY(BE.Fecha_Documento) & "|" & row("cTipoDocumentoAdquiriente").ToString() & "|" & row("vcRucAdquiriente").ToString() & "|")
            ' The row must be in table 0 before fnGeneraPDF and fnXmL read the dataset.
            ds.Tables(0).Rows.Add(row)
            ' Everything from here to the inserts shares one handler. Any exception, including one
            ' from file generation, rolls back the caller's transaction and returns False.
            Try
                Dim c As Integer = 0
                Dim sql As String = ""

                ' One multi-row INSERT is built for all details. Each loop pass appends "(...),",
                ' and the final comma is trimmed after the loop.
                sql = "	Insert Into	torberio_cpe.dbo.DDocumento						(IDDetalle,						cTipoDocumentoEmisor,						cNumeroDocumento,						cOrdenItem,						vcDescripcionItem,						cUnidadMedida,						vcValorUnitario,						vcCantidadItem,						vcValorVentaUnitarioSigv,						cTipoPrecio,						vcValorVentaItemCigv,						vcMontoTributoLinea,						vcMontoTributoLinea2,						cCodigoRazonTributo,						cCodigoTributo,						cNombreTributo,						cCodigoTributoInternacional,						bIndicaDescuentoItem,						vcMontoDescuentoItem,						cCodigoTributo2,						cNombreTributo2,						cCodigoTributo3,						cNombreTributo3,						cCodigoTributoInternacional2,						vcMontoTributo2,						cCodigoTributoInternacional3,						vcMontoTributo3,						IDDocumento											)	VALUES		"
                For Each detalle As Documento_Transaccion_BE.DetalleBE In BE.Detalles
                    c += 1
                    ' The detail counter c starts at 1 and becomes IDDetalle. Apostrophes in the
                    ' product name are doubled for the SQL literal. The discount is Cantidad ×
                    ' Precio_Unitario × Porc_Descuento / 100, so 3 units at 10 with 5% give 1.5.
                    sql &= "(" & (c).ToString & ",'" & strTipoDocumento & "','" & strNumDoc & "','" & detalle.Codigo_Producto.ToString & "','" & Replace(detalle.Producto, "'", "''") & "','" & detalle.Codigo_UniMed_SUNAT & "'," & detalle.Precio_Unitario & "," & detalle.Cantidad & "," & detalle.Importe_SubTotal & ",'01'," & detalle.Importe_Total & ",0,0,'10','1000','IGV','VAT',0," & detalle.Cantidad * (detalle.Precio_Unitario * (detalle.Porc_Descuento / 100)) & ",'','','','','',0,'',0," & BE.IdTransaccion & ""
                    sql &= "),"

                    Dim row1 As DataRow
                    ' The dataset detail row mirrors the SQL values, so the PDF and XML list the
                    ' same items. The discount is written as "0" when Porc_Descuento is zero
                    ' rather than computed.
                    row1 = ds.Tables(1).NewRow()
                    row1("IDDetalle") = c
                    row1("cOrdenItem") = detalle.Codigo_Producto.ToString
                    row1("vcDescripcionItem") = detalle.Producto
                    row1("cUnidadMedida") = detalle.Codigo_UniMed_SUNAT
                    row1("vcCantidadItem") = detalle.Cantidad
                    row1("vcValorVentaUnitarioSigv") = detalle.Importe_SubTotal
                    row1("cTipoPrecio") = "01"
                    row1("vcValorUnitario") = detalle.Precio_Unitario
                    row1("vcValorVentaItemCigv") = detalle.Importe_Total
                    If detalle.Porc_Descuento = 0 Then
                        row1("vcMontoDescuentoItem") = "0"
                    Else
                        row1("vcMontoDescuentoItem") = detalle.Cantidad * (detalle.Precio_Unitario * (detalle.Porc_Descuento / 100))
                    End If
                    row1("cNombreTributo") = "IGV"
                    row1("cCodigoTributoInternacional") = "VAT"
                    row1("cCodigoRazonTributo") = "10"
                    row1("cCodigoTributo") = "1000"
                    ' FlagTransferenciaGratuitaD is taken from the item's Flag_Titulo and defaults
                    ' to "N" when that is empty or null.
                    row1("FlagTransferenciaGratuitaD") = IIf(detalle.Flag_Titulo = Nothing, "N", detalle.Flag_Titulo)
                    row1("flag_inafecto") = IIf(detalle.Flag_Inafecto = Nothing, "N", detalle.Flag_Inafecto)
                    ds.Tables(1).Rows.Add(row1)
                Next
                ' With no details the text ends in "VALUES" and there is no comma to trim, but c
                ' stays 0, so the detail insert below is skipped.
                Dim sqlDetalle As String = sql.TrimEnd(","c)

                Dim _Queja As New SPM.GenerarPDF

                ' The PDF, then the XML, then the ZIP are produced from the same dataset and file
                ' name. ActualizarZIP_BD returns the three file contents, which become the binary
                ' parameters @1 to @3 of the header insert.
                _Queja.fnGeneraPDF(NOMBREARCHIVO, ds)
                Dim _GenerarXML As New SPM.GenerarXML

                Dim _XML As String = System.Configuration.ConfigurationManager.AppSettings("XML").ToString
                _GenerarXML.fnXmL(NOMBREARCHIVO, ds)

                Dim _Resumenes As SPM.cArchivoHDoc = _GenerarXML.ActualizarZIP_BD(NOMBREARCHIVO, ds)
                ' Most header values are inlined with Trim, which needs non-null fields. That
                ' includes fields not assigned in this method, such as vcFR_SIG, cEstado and
                ' cAnulado, which come from HDocumentoBE's initial state. Buyer RUC, name, motivo,
                ' modified document, address and purchase order go through parameters @4 to @9.
                ' The three process dates come from GETDATE() on the server.
                sql = "Insert Into torberio_cpe.dbo.HDocumento   	(IDDocumento,   	cFechaEmision,   	vcFirmaDigital, 	    vcFR_SIG, 	    vcRazonSocialEmisor,  	    vcNombreComercialEmisor, 	    cRucEmisor,  	    cTipoDocumentoEmisor,  	    cNumeroDocumento, 	    cCodigoTipoNota, 	    vcRucAdquiriente, 	    cTipoDocumentoAdquiriente,	    vcRazonSocialAdquiriente,	    vcMotivoSustento,	    cCodigoTipoMontoGravado,	    vcMontoGravado,	    cCodigoTipoMontoInafecto,	    vcMontoInafecto,	    cCodigoTipoMontoExonerado,	    vcMontoExonerado,	    cCodigoTipoMontoGratuito,	    vcMontoGratuito,	    vcImporteTotal,	    vcSerieNumeroDocumentoModifica,	    vcTipoDocumentoModifica,	    cTipoMoneda,	    cVersionUBL,	    cVersionEstructuraDocumento, 	    cEstado,							    dtFechaCreacion,	    dtFechaProceso,	    dtFechaEnvioEMail,	    vcNomArchivo,	    vcDireccionAdquiriente, 	    vcOtrosCargos, 	    cCodigoTipoMontoDescuento,	    vcMontoDescuento,	    cUbigeo,	    cResumen,	    cAnulado,	    nTipCam,	    Porc_Impuesto,ArchivoZIP,ArchivoXML,ArchivoPDF, vcOrdenCompra)	Values	(" & HDocumento.IDDocumento & ",	" & _
                                 "	CONVERT(DATE,'" & HDocumento.cFechaEmision & "'),	" & _
                                 "'" & HDocumento.vcFR_SIG.Trim.Trim & "',	" & _
                                 "'" & HDocumento.vcRazonSocialEmisor.Trim & "',	" & _
                                 "'" & HDocumento.vcRazonSocialEmisor.Trim & "',	" & _
                                 "'" & HDocumento.vcNombreComercialEmisor.Trim & "',	" & _
                                 "'" & HDocumento.cRucEmisor.Trim & "',	" & _
                                 "'" & HDocumento.cTipoDocumentoEmisor.Trim & "',	" & _
                                 "'" & HDocumento.cNumeroDocumento.Trim & "',	" & _
                                 "'" & HDocumento.cCodigoTipoNota.Trim & "',	" & _
                                 "@4,	" & _
                                 "'" & HDocumento.cTipoDocumentoAdquiriente.Trim & "',	" & _
                                 "@5,	" & _
                                 "@6,	" & _
                                 "'" & HDocumento.cCodigoTipoMontoGravado.Trim & "',	" & _
                                 "'" & HDocumento.vcMontoGravado.Trim & "',	" & _
                                 "'" & HDocumento.cCodigoTipoMontoInafecto.Trim & "',	" & _
                                 "'" & HDocumento.vcMontoInafecto.Trim & "',	" & _
                                 "'" & HDocumento.cCodigoTipoMontoExonerado.Trim & "',	" & _
                                 "'" & HDocumento.vcMontoExonerado.Trim & "',	" & _
                                 "'" & HDocumento.cCodigoTipoMontoGratuito.Trim & "',	" & _
                                 "'" & HDocumento.vcMontoGratuito.Trim & "',	" & _
                                 "'" & HDocumento.vcImporteTotal.Trim & "',	" & _
                                 "@7,	" & _
                                 "'" & HDocumento.vcTipoDocumentoModifica.Trim & "',	" & _
                                 "'" & HDocumento.cTipoMoneda.Trim & "',	" & _
                                 "'" & HDocumento.cVersionUBL.Trim & "',	" & _
                                 "'" & HDocumento.cVersionEstructuraDocumento.Trim & "',	" & _
                                 "'" & HDocumento.cEstado.Trim & "',	" & _
                                "GETDATE(),	GETDATE(),	GETDATE(),	'" & HDocumento.vcNomArchivo.Trim & "',	" & _
                                "@8,	" & _
                                "'" & HDocumento.vcOtrosCargos.Trim & "',	" & _
                                "'" & HDocumento.cCodigoTipoMontoDescuento.Trim & "',	" & _
                                "'" & HDocumento.vcMontoDescuento.Trim & "',	" & _
                                "'" & HDocumento.cUbigeo.Trim & "',	" & _
                                "'" & HDocumento.cResumen.Trim & "',	" & _
                                "'" & HDocumento.cAnulado.Trim & "',	" & _
                                HDocumento.nTipCam & ",	" & HDocumento.Porc_Impuesto & ",@1,@2,@3,	@9) "
                Dim command As DbCommand = db.GetSqlStringCommand(sql.Trim)
                command.Transaction = transaction
                ' The command is enlisted in the caller's transaction, so this header commits or
                ' rolls back together with the sale written by Nuevo_Online_EC.
                command.CommandTimeout = 100000000

                db.AddInParameter(command, "@1", DbType.Binary, _Resumenes.ArchivoZIP)
                db.AddInParameter(command, "@2", DbType.Binary, _Resumenes.ArchivoXML)
                db.AddInParameter(command, "@3", DbType.Binary, _Resumenes.ArchivoPDF)
                db.AddInParameter(command, "@4", DbType.String, HDocumento.vcRucAdquiriente.Trim)
                ' The buyer name is stored upper-cased; the dataset copy keeps its original case.
                db.AddInParameter(command, "@5", DbType.String, HDocumento.vcRazonSocialAdquiriente.Trim.ToUpper)
                db.AddInParameter(command, "@6", DbType.String, HDocumento.vcMotivoSustento.Trim)
                db.AddInParameter(command, "@7", DbType.String, HDocumento.vcSerieNumeroDocumentoModifica.Trim)
                db.AddInParameter(command, "@8", DbType.String, HDocumento.vcDireccionAdquiriente.Trim)
                ' If() supplies "" when the purchase order is Nothing, so this parameter is never
                ' null.
                db.AddInParameter(command, "@9", DbType.String, If(HDocumento.vcOrdenCompra, ""))

                Dim c1 As Integer = 0
                c1 = db.ExecuteNonQuery(command, transaction)
                command.Dispose()
                ' Details are inserted only after the header insert affected a row and at least
                ' one detail exists. The ExecuteNonQuery overload that takes the transaction
                ' enlists this second command.
                If c1 > 0 And c > 0 Then
                    command = db.GetSqlStringCommand(sqlDetalle)
                    command.CommandTimeout = 100000000
                    db.ExecuteNonQuery(command, transaction)
                    command.Dispose()
                End If
            Catch ex As Exception
                ' The rollback undoes the caller's entire transaction, not only these two inserts.
                transaction.Rollback()
                transaction = Nothing
                Return False
            End Try
            ' True is returned whenever no exception occurred. That includes the case where the
            ' header insert affected no rows and the details were skipped.
            Return True
        Else
        End If
    End Function

End Class
