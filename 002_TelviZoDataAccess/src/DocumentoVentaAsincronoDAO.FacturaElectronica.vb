' Records one electronic sales document (factura, boleta or credit note) as a header row and its
' detail rows, inside a transaction the caller supplies. NuevoFacturaElectronica maps the incoming
' document and currency codes to tax-authority codes and a series prefix, then builds the document
' number and file name. It fills an HDocumentoBE with the header values and, separately, a local
' DataSet from SPM.Helper with one head row and one row per item. It then inserts the header with
' named parameters. Only when that insert reports affected rows does it insert every item with one
' multi-row statement. The caller owns the database object, the open transaction, and its commit
' or rollback.
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities.Definiciones
Imports System.Configuration

Partial	Public Class DocumentoVentaAsincronoDAO

#Region "NuevoFacturaElectronica para informix"
    ''' <summary>
    ''' Returns True whenever no exception occurs, even when the header insert affects no rows and
    ''' the details are skipped. BE is modified: credit notes get Motivo_Anulacion from
    ''' configuration, and items with a null flag_icbper get "N".
    ''' </summary>
    Public Function NuevoFacturaElectronica(ByVal BE As DocumentoVentaAsincrono_BE, ByVal db As SqlDatabase, ByVal transaction As DbTransaction) As Boolean
        ' Any Codigo_Moneda other than "01", "02" or "03" keeps this PEN default. The chosen ISO
        ' code feeds the header, the head row and the amount-in-words conversion.
        Dim vcCodigoMoneda As String = "PEN"
        Dim objHelper As New SPM.Helper
        Dim ruc As String
        Dim dsDocsElec As New DataSet
        dsDocsElec = objHelper.DefineDatasetSUNAT()
        Dim Flag_serie As String = String.Empty
        ' Starts as the incoming code. A code that no Case below matches, such as a literal "07"
        ' or "08", passes through unchanged with an empty Flag_serie, so its number has no prefix.
        Dim vcCodigoDocumento As String = BE.Codigo_Documento

        'Moneda
        Select Case BE.Codigo_Moneda
            Case "01"
                vcCodigoMoneda = "PEN"
            Case "02"
                vcCodigoMoneda = "USD"
            Case "03"
                vcCodigoMoneda = "EUR"

        End Select

        '10 nuevos codigos documentos: Lista32 catalogo12 sunat
        '19-nov-2019
        Select Case vcCodigoDocumento
            ' The first matching Case wins. "068" is taken by the Boletas branch above, so
            ' the credit-note branch below is reached by "026", "003" and "069".
            Case "024", "067" '    Facturas
                Flag_serie = "F"
                vcCodigoDocumento = "01"
            Case "025", "068" '    Boletas
                Flag_serie = "B"
                vcCodigoDocumento = "03"
            Case "068" '    Nota de credito
                Flag_serie = "F"
                vcCodigoDocumento = "07"
            Case "001" '    Facturas
                ' Codes "001" and "002" use the digit "0" as their prefix, so series 1, number 45
                ' becomes "0001-0000045".
                Flag_serie = "0"
                vcCodigoDocumento = "01"
            Case "002" '    Boletas
                Flag_serie = "0"
                vcCodigoDocumento = "03"
            Case "026", "003", "069" '    Nota de credito
                ' Credit notes take their prefix from the referenced document: "001" or "002" give
                ' "0", "024"/"067" give "F", and "025"/"068" give "B". Any other reference,
                ' including an empty one, leaves the prefix empty, e.g. "001-0000045".
                vcCodigoDocumento = "07"

                If (BE.Codigo_Documento_Ref = "001") Then
                    Flag_serie = "0"
                End If

                If (BE.Codigo_Documento_Ref = "024" Or BE.Codigo_Documento_Ref = "067") Then
                    Flag_serie = "F"
                End If

                If (BE.Codigo_Documento_Ref = "002") Then
                    Flag_serie = "0"
                End If

                If (BE.Codigo_Documento_Ref = "025" Or BE.Codigo_Documento_Ref = "068") Then
                    Flag_serie = "B"
                End If
                BE.Motivo_Anulacion = ConfigurationManager.AppSettings("motivo_anulacion_pos")

        End Select
        '19-nov-2019
        'DAOs
        Dim hDocB As New HDocumentoBE
        Dim hDocDao As New HDocumento_DAO
        Dim dDocB As New DDocumentoBE
        Dim dDocDao As New DDocumento_DAO
        ' The ToString formats pad the series to three digits and the number to seven, e.g. prefix
        ' "F", series 1, number 45 gives "F001-0000045". Values wider than the pattern keep all
        ' their digits.
        Dim Cnumero_documento As String
        '19-nov-2019
        Cnumero_documento = Flag_serie & BE.Numero_Serie.ToString("000") & "-" & BE.Numero_Documento.ToString("0000000")
        '19-nov-2019
        Dim nombre_emisor As String = ConfigurationManager.AppSettings("RazonSocialEmisor")
        Dim nombre_comercial As String = ConfigurationManager.AppSettings("NombreComercialEmisor")
        Dim vcNombreArchivo As String
        ruc = ConfigurationManager.AppSettings("RucEmisor")
        ' Joins the RucEmisor setting, the mapped type code and the number. RUC r, type "01" and
        ' "F001-0000045" give "r-01-F001-0000045", and this name goes to both the header and the
        ' head row.
        vcNombreArchivo = ruc & "-" & vcCodigoDocumento & "-" & Cnumero_documento

        'Segun modelo SUNAT
        hDocB.IDDocumento = BE.Idtransaccion
        hDocB.cNumeroDocumento = Cnumero_documento
        ' These three dates stay on the object only, because the header insert writes GETDATE()
        ' into the creation, process and e-mail columns.
        hDocB.dtFechaCreacion = BE.Fecha
        hDocB.dtFechaEnvioEMail = BE.Fecha
        hDocB.dtFechaProceso = BE.Fecha
        hDocB.cFechaEmision = MiFechaYYYYMMDD(BE.Fecha)
        hDocB.vcRazonSocialEmisor = nombre_emisor
        hDocB.vcNombreComercialEmisor = nombre_comercial
        hDocB.cRucEmisor = ruc
        hDocB.cTipoDocumentoEmisor = vcCodigoDocumento
        hDocB.cVersionUBL = "2.0"
        hDocB.vcNomArchivo = vcNombreArchivo
        hDocB.Porc_Impuesto = BE.Porc_impuesto
        '19-nov-2019
        '' FACTURA ELECTRONICA//
        If (BE.Codigo_Documento = "002" Or BE.Codigo_Documento = "068" Or BE.Codigo_Documento = "025" Or (vcCodigoDocumento = "07" And (BE.Codigo_Documento_Ref = "002" Or BE.Codigo_Documento_Ref = "025" Or BE.Codigo_Documento_Ref = "068"))) Then
            ' Buyer identity type is "1" for boleta-type codes and "6" for factura-type codes,
            ' with credit notes judged by their reference. For any other code the field keeps
            ' whatever HDocumentoBE holds.
            hDocB.cTipoDocumentoAdquiriente = "1"
        End If

        If (BE.Codigo_Documento = "001" Or BE.Codigo_Documento = "067" Or BE.Codigo_Documento = "024" Or (vcCodigoDocumento = "07" And (BE.Codigo_Documento_Ref = "001" Or BE.Codigo_Documento_Ref = "024" Or BE.Codigo_Documento_Ref = "067"))) Then
            hDocB.cTipoDocumentoAdquiriente = "6"
        End If
        '19-nov-2019

        hDocB.cTipoMoneda = vcCodigoMoneda
        hDocB.nTipCam = BE.Tipo_Cambio
        hDocB.vcImporteTotal = BE.Importe_Total
        hDocB.vcMontoDescuento = BE.Importe_Descuento
        hDocB.vcMontoGravado = BE.Importe_SubTotal
        hDocB.vcIGV = BE.Importe_Impuesto
        ' This and the later repeat overwrite the NombreComercialEmisor value set above. The
        ' inserted header therefore carries the RazonSocialEmisor setting in its comercial name
        ' column as well.
        hDocB.vcNombreComercialEmisor = nombre_emisor
        hDocB.vcRazonSocialAdquiriente = BE.Nombre
        hDocB.vcRucAdquiriente = BE.Identidad
        hDocB.vcDireccionAdquiriente = BE.Direccion
        hDocB.vcMontoGravado = BE.Importe_SubTotal
        hDocB.vcNombreComercialEmisor = nombre_emisor
        hDocB.vcRazonSocialAdquiriente = BE.Nombre

        hDocB.Impuesto_Residuo = BE.Importe_Redondeo
        hDocB.Impuesto_ICBPER = BE.IMPORTE_ICBPER

        'NOTA DE CREDITO//29-oct-2019
        If (vcCodigoDocumento = "07" Or vcCodigoDocumento = "08") Then
            'serie ref cuando es la misma serie
            If (Flag_serie = "F") Then
                If (BE.Codigo_Documento_Ref = "024" Or BE.Codigo_Documento_Ref = "067") Then
                    ' Right keeps the last seven characters. Reference series 1 and document 123
                    ' give "F001-0000123", and longer numbers are truncated. Only "024" and "067"
                    ' references get the letter prefix; other references are stored without it.
                    hDocB.vcSerieNumeroDocumentoModifica = Flag_serie & BE.Numero_Serie_ref.ToString("000") & "-" & Right("0000000" & BE.Documento_Ref.ToString, 7)
                Else
                    hDocB.vcSerieNumeroDocumentoModifica = BE.Numero_Serie_ref.ToString("000") & "-" & Right("0000000" & BE.Documento_Ref.ToString, 7)
                End If
            End If

            ' The "0" prefix is always written here, giving e.g. "0002-0000010" for a "002"
            ' reference with series 2 and document 10.
            If (Flag_serie = "0") Then
                hDocB.vcSerieNumeroDocumentoModifica = Flag_serie & BE.Numero_Serie_ref.ToString("000") & "-" & Right("0000000" & BE.Documento_Ref.ToString, 7)
            End If

            ' Only a "068" reference keeps the "B" prefix. A "025" reference with series 2 and
            ' document 10 is stored as "002-0000010".
            If (Flag_serie = "B") Then
                If (BE.Codigo_Documento_Ref = "068") Then
                    hDocB.vcSerieNumeroDocumentoModifica = Flag_serie & BE.Numero_Serie_ref.ToString("000") & "-" & Right("0000000" & BE.Documento_Ref.ToString, 7)
                Else
                    hDocB.vcSerieNumeroDocumentoModifica = BE.Numero_Serie_ref.ToString("000") & "-" & Right("0000000" & BE.Documento_Ref.ToString, 7)
                End If
            End If

            ' The note type and the motive are fixed for every note. Both are copied again into
            ' the head row further down, together with the reference number built above.
            hDocB.cCodigoTipoNota = "07"
            ' A "F" series or a "001" reference is a factura reference; any other, including a
            ' "0" series for "002" or an empty one, is treated as a boleta reference.
            If (Flag_serie = "F" Or BE.Codigo_Documento_Ref = "001") Then
                hDocB.vcTipoDocumentoModifica = "01"
            Else
                hDocB.vcTipoDocumentoModifica = "03"
            End If
            hDocB.vcMotivoSustento = "DEVOLUCION POR ITEM"
        End If '29-oct-2019


        '0 VALES
        If (vcCodigoDocumento = "01") Then
            ' cResumen is 0 for facturas and 1 for boletas. Notes follow their prefix: 0 for "F",
            ' and 1 for "0", "B" or an empty prefix.
            hDocB.cResumen = 0
        End If

        If (vcCodigoDocumento = "03") Then
            hDocB.cResumen = 1
        End If

        If (vcCodigoDocumento = "07" Or vcCodigoDocumento = "08") Then
            If (Flag_serie = "F") Then
                hDocB.cResumen = 0
            Else
                hDocB.cResumen = 1
            End If

        End If


        'TOTAL VALORES EN CERO PORQUE SE USAN LOS TOTALES
        hDocB.vcMontoInafecto = "0.00"
        ' Zero defaults come first. The inafecto and gravado amounts are then overwritten from BE
        ' for every type, while otros cargos, exonerado and gratuito stay "0.00".
        hDocB.vcMontoGravado = "0.00"
        hDocB.vcOtrosCargos = "0.00"
        hDocB.vcMontoExonerado = "0.00"
        hDocB.vcMontoGratuito = "0.00"

        If (vcCodigoDocumento = "01" Or vcCodigoDocumento = "03") Then 'SE MOVIO A LA LISTA 20
            hDocB.cCodigoTipoMontoGravado = "1000"
            hDocB.vcMontoInafecto = BE.Importe_InAfecto
        End If

        'tambien replicamos para estos caso
        hDocB.cCodigoTipoMontoInafecto = "1002"
        hDocB.vcMontoInafecto = BE.Importe_InAfecto

        hDocB.cCodigoTipoMontoGravado = "1001"

        hDocB.vcMontoGravado = BE.Importe_SubTotal
        hDocB.cVersionEstructuraDocumento = "2.0"

        ' Replaces the BE.Direccion value set earlier. It uses the delivery address when present
        ' and otherwise an empty string, never falling back to the fiscal address.
        If (String.IsNullOrEmpty(BE.Direccion_Entrega)) Then
            hDocB.vcDireccionAdquiriente = ""
        Else
            hDocB.vcDireccionAdquiriente = BE.Direccion_Entrega
        End If

        hDocB.cUbigeo = "150103"

        'Cargando campos al store//4 
        Dim rowHead As DataRow = dsDocsElec.Tables(0).NewRow

        ' Head-row columns mirror the header object but are filled by separate code. A change to
        ' one mapping must be repeated in the other to keep the two in step.
        rowHead("NUMERO_RESOLUCION_SUNAT") = "0340050004223/SUNAT"
        rowHead("IDDocumento") = BE.Idtransaccion
        rowHead("cFechaEmision") = MiFechaYYYYMMDD(BE.Fecha)
        rowHead("vcRazonSocialEmisor") = nombre_emisor 'razon social del EMISOR
        rowHead("vcNombreComercialEmisor") = nombre_comercial
        rowHead("cRucEmisor") = ruc
        ' Holds the mapped type code such as "01", "03" or "07", not a series letter.
        rowHead("cTipoDocumentoEmisor") = vcCodigoDocumento 'F o B
        rowHead("cNumeroDocumento") = Cnumero_documento
        rowHead("Porc_Impuesto") = BE.Porc_impuesto
        ' The head row takes Importe_igv here, while the header object takes Importe_Impuesto for
        ' the same vcIGV name.
        rowHead("vcIGV") = BE.Importe_igv
        rowHead("vcRazonSocialAdquiriente") = BE.Nombre
        rowHead("vcImporteTotal") = BE.Importe_Total
        rowHead("Impuesto_Residuo") = BE.Importe_Redondeo
        rowHead("IMPORTE_ICBPER") = BE.IMPORTE_ICBPER
        
        Dim ob As New SPM.NumLetra
        ' Passes the total as text, with the currency code, to SPM.NumLetra and stores the result
        ' in MontoLetra.
        rowHead("MontoLetra") = ob.Convertir(BE.Importe_Total.ToString, True, vcCodigoMoneda)
        rowHead("vcRucAdquiriente") = BE.Identidad

        '19-nov-2019
        '' FACTURA ELECTRONICA//
        If (BE.Codigo_Documento = "002" Or BE.Codigo_Documento = "068") Then
            ' Unlike the header, only the four direct codes "001", "067", "002" and "068" set the
            ' buyer type here. For "024", "025" and credit notes the column stays unset, and that
            ' unset value also feeds the pipe summary below.
            rowHead("cTipoDocumentoAdquiriente") = "1"
        End If

        If (BE.Codigo_Documento = "001" Or BE.Codigo_Documento = "067") Then
            rowHead("cTipoDocumentoAdquiriente") = "6"
        End If
        '19-nov-2019

        'MODIFICAR NOTA DE CREDITO
        If (vcCodigoDocumento = "07" Or vcCodigoDocumento = "08") Then
            ' Copies the reference number and note type already computed on hDocB, so those
            ' assignments must run before this block.
            rowHead("vcSerieNumeroDocumentoModifica") = hDocB.vcSerieNumeroDocumentoModifica
            rowHead("cCodigoTipoNota") = hDocB.cCodigoTipoNota
            If (Flag_serie = "F" Or BE.Codigo_Documento_Ref = "001") Then
                rowHead("vcTipoDocumentoModifica") = "01"
            Else
                rowHead("vcTipoDocumentoModifica") = "03"
            End If
            rowHead("vcMotivoSustento") = "DEVOLUCION POR ITEM"

        End If

        'Modif
        rowHead("cCodigoTipoMontoInafecto") = "1002"
        rowHead("vcMontoInafecto") = BE.Importe_InAfecto

        rowHead("cCodigoTipoMontoGravado") = "1001"
        rowHead("vcMontoGravado") = BE.Importe_SubTotal

        rowHead("cTipoMoneda") = vcCodigoMoneda
        ' The head row states UBL "2.1", while the header object that is inserted keeps "2.0".
        rowHead("cVersionUBL") = "2.1"
        rowHead("vcDireccionAdquiriente") = BE.Direccion

        'DESCUENTO
        rowHead("vcMontoDescuento") = BE.Importe_Redondeo
        ' Only Flag_Descuento "S" sets the discount code "1003" and the amount from
        ' BE.Importe_Descuento. Any other value writes "0.00" and leaves the code column unset.
        If (BE.Flag_Descuento = "S") Then
            rowHead("cCodigoTipoMontoDescuento") = "1003"
            rowHead("vcMontoDescuento") = BE.Importe_Descuento
        Else
            rowHead("vcMontoDescuento") = "0.00"
        End If


        rowHead("nTipCam") = BE.Tipo_Cambio
        rowHead("cVersionEstructuraDocumento") = "2.0"
        rowHead("vcNomArchivo") = vcNombreArchivo

        ' Replaces the BE.Direccion value set above. In Visual Basic, a string compared with
        ' Nothing is also equal when it is empty, so both null and "" delivery addresses give "".
        rowHead("vcDireccionAdquiriente") = IIf(BE.Direccion_Entrega = Nothing Or IsDBNull(BE.Direccion_Entrega), "", BE.Direccion_Entrega)
                rowHead("cUbigeo") = "150103"
            ' Pipe-joined summary of fields already in the row, so it must stay after them. The
            ' hyphen in the number becomes a separator, e.g.
            ' "<ruc>|01|F001|0000045|<igv>|<total>|<date>|<type>|<buyer>|".
            rowHead("vcFirmaDigital") = (rowHead("cRucEmisor").ToString & "|" & rowHead("cTipoDocumentoEmisor").ToString & "|" & rowHead("cNumeroDocumento").ToString.Replace("-", "|").ToString &
                  "|" & rowHead("vcIGV").ToString & "|" & rowHead("vcImporteTotal").ToString & "|" & MiFechaYYYYMMDD(BE.Fecha) & "|" &
                    rowHead("cTipoDocumentoAdquiriente").ToString & "|" & rowHead("vcRucAdquiriente").ToString & "|").ToString

            ' Table 0 gets exactly one row per call. Tables(1) below gets one row per item, with
            ' IDDetalle equal to the item number used in the insert.
            dsDocsElec.Tables(0).Rows.Add(rowHead)

            '' obtener los items 
            'adicionando detalles
            Try
                ' This 1-based item counter is both the IDDetalle value and the suffix that keeps
                ' each item's parameter names distinct, e.g. @cOrdenItem2 for the second item.
                Dim i As Integer = 0

                Dim cmdStrDDetail As String = ""
                ' A fixed column list ending in VALUES. Each item appends one tuple plus a comma,
                ' so the order of values in each tuple must match this column order exactly.
                cmdStrDDetail = "	Insert Into	torberio_cpe.dbo.DDocumento						(IDDetalle,						cTipoDocumentoEmisor,						cNumeroDocumento,						cOrdenItem,						vcDescripcionItem,						cUnidadMedida,						vcValorUnitario,						vcCantidadItem,						vcValorVentaUnitarioSigv,						cTipoPrecio,						vcValorVentaItemCigv,						vcMontoTributoLinea,						vcMontoTributoLinea2,						cCodigoRazonTributo,						cCodigoTributo,						cNombreTributo,						cCodigoTributoInternacional,						bIndicaDescuentoItem,						vcMontoDescuentoItem,						cCodigoTributo2,						cNombreTributo2,						cCodigoTributo3,						cNombreTributo3,						cCodigoTributoInternacional2,						vcMontoTributo2,						cCodigoTributoInternacional3,						vcMontoTributo3,						IDDocumento,											IMPORTE_ICBPER											)	VALUES		"
                Dim parametrosDetalle As New List(Of SqlParameter)

                For Each item As DocumentoVentaAsincrono_BE.DetalleDocumentoBE In BE.DetallesDocumento
                    i = i + 1

                    Dim cTributo As String = ""
                    Dim cNTributo As String = ""
                    Dim cORTributo As String = ""
                    Dim cMTributo As String = ""

                    'MODIFICANDO
                    If (item.flag_icbper Is Nothing) Then
                        item.flag_icbper = "N"
                    End If

                    'solo igv
                    If (item.flag_inafecto = "N" And item.flag_icbper = "N") Then
                        cTributo = "IGV"
                        cNTributo = "VAT"
                        cORTributo = "10"
                        cMTributo = "1000"
                    End If
                    'solo ina
                    If (item.flag_inafecto = "S" And item.flag_icbper = "N") Then
                        cTributo = "INA"
                        cNTributo = "FRE"
                        cORTributo = "30"
                        cMTributo = "9998"
                    End If

                    ' Product code, description and unit are sent as parameters, while the amounts
                    ' are written into the text. The discount is quantity × unit price ×
                    ' percentage / 100, so 2 units at 50 with 10 gives 10. The shared type and
                    ' number parameters are added once, after the loop.
                    cmdStrDDetail += "(" & i.ToString & ",@cTipoDocumentoEmisor,@cNumeroDocumento,@cOrdenItem" & i.ToString & ",@vcDescripcionItem" & i.ToString & ",@cUnidadMedida" & i.ToString & "," & item.Precio_Unitario & "," & item.Cantidad & "," & item.Importe_SubTotal & ",'01'," & item.Importe_Total & ",0,0,'" & cORTributo & "','" & cMTributo & "','" & cTributo & "','" & cNTributo & "',0," & (item.Cantidad * (item.Precio_Unitario * (item.Porcentaje_Descuento / 100))) & ",'','','','','',0,'',0," & BE.Idtransaccion & "," & item.IMPORTE_ICBPER & "),"
                    parametrosDetalle.Add(New SqlParameter("@cOrdenItem" & i.ToString, item.Codigo_Producto.ToString))
                    ' If(x, "") turns a null description or unit code into an empty string before
                    ' it becomes a parameter.
                    parametrosDetalle.Add(New SqlParameter("@vcDescripcionItem" & i.ToString, If(item.Producto, "")))
                    parametrosDetalle.Add(New SqlParameter("@cUnidadMedida" & i.ToString, If(item.codigo_unimed_sunat, "")))

                    ' The dataset row always uses the fixed unit "NIU", whereas the insert uses
                    ' the item's codigo_unimed_sunat.
                    Dim rowDetail As DataRow = dsDocsElec.Tables(1).NewRow
                    'Table 1 Detail
                    rowDetail("IDDetalle") = i
                    rowDetail("cOrdenItem") = item.Codigo_Producto.ToString
                    rowDetail("vcDescripcionItem") = item.Producto
                    rowDetail("cUnidadMedida") = "NIU"
                    rowDetail("vcCantidadItem") = item.Cantidad
                    rowDetail("vcValorVentaUnitarioSigv") = item.Importe_SubTotal
                    rowDetail("cTipoPrecio") = "01"
                    rowDetail("vcValorUnitario") = item.Precio_Unitario
                    rowDetail("vcValorVentaItemCigv") = item.Importe_Total
                    'MODIFICCION
                    '19P0722
                    'MODIFICACION DESCUENTO A PORCENTAJE
                    If (item.Porcentaje_Descuento = 0) Then
                        rowDetail("vcMontoDescuentoItem") = "0"
                    Else
                        rowDetail("vcMontoDescuentoItem") = (item.Cantidad * (item.Precio_Unitario * (item.Porcentaje_Descuento / 100)))
                    End If
                    'MODIFICACION DESCUENTO A PORCENTAJE

                    'IGV
                    If (item.flag_inafecto = "N" And item.flag_icbper = "N") Then
                        rowDetail("cNombreTributo") = "IGV"
                        rowDetail("cCodigoTributoInternacional") = "VAT"
                        rowDetail("cCodigoRazonTributo") = "10"
                        rowDetail("cCodigoTributo") = "1000"
                    End If

                    If (item.flag_inafecto = "S" And item.flag_icbper = "N") Then
                        rowDetail("cNombreTributo") = "INA"
                        rowDetail("cCodigoTributoInternacional") = "FRE"
                        rowDetail("cCodigoRazonTributo") = "30"
                        rowDetail("cCodigoTributo") = "9998"
                        rowDetail("vcValorVentaUnitarioSigv") = item.Importe_SubTotal
                    End If

                    rowDetail("flag_inafecto") = item.flag_inafecto
                    rowDetail("IMPORTE_ICBPER") = item.IMPORTE_ICBPER
                    rowDetail("codigoGS1") = item.codigoGS1
                    'END
                    dsDocsElec.Tables(1).Rows.Add(rowDetail)
                    'END Table 1 Detail
                Next

                ' Drops the comma after the last tuple. This expects at least one item to have
                ' been appended.
                cmdStrDDetail = cmdStrDDetail.Substring(0, cmdStrDDetail.Length - 1)

                ' Values are matched by position: vcFirmaDigital gets an empty string, and
                ' vcFR_SIG and vcRazonSocialEmisor both get @vcRazonSocialEmisor. The three date
                ' columns take GETDATE(), and cFechaEmision is converted to DATE from the string
                ' built earlier.
                Dim cmdStrHead As String = "Insert Into torberio_cpe.dbo.HDocumento   	(IDDocumento,   	cFechaEmision,   	vcFirmaDigital, 	    vcFR_SIG, 	    vcRazonSocialEmisor,  	    vcNombreComercialEmisor, 	    cRucEmisor,  	    cTipoDocumentoEmisor,  	    cNumeroDocumento, 	    cCodigoTipoNota, 	    vcRucAdquiriente, 	    cTipoDocumentoAdquiriente,	    vcRazonSocialAdquiriente,	    vcMotivoSustento,	    cCodigoTipoMontoGravado,	    vcMontoGravado,	    cCodigoTipoMontoInafecto,	    vcMontoInafecto,	    cCodigoTipoMontoExonerado,	    vcMontoExonerado,	    cCodigoTipoMontoGratuito,	    vcMontoGratuito,	    vcImporteTotal,	    vcSerieNumeroDocumentoModifica,	    vcTipoDocumentoModifica,	    cTipoMoneda,	    cVersionUBL,	    cVersionEstructuraDocumento, 	    cEstado,							    dtFechaCreacion,	    dtFechaProceso,	    dtFechaEnvioEMail,	    vcNomArchivo,	    vcDireccionAdquiriente, 	    vcOtrosCargos, 	    cCodigoTipoMontoDescuento,	    vcMontoDescuento,	    cUbigeo,	    cResumen,	    cAnulado,	    nTipCam,	    Impuesto_Residuo,	    IMPORTE_ICBPER,	    Porc_Impuesto)	Values	(@IDDocumento,		CONVERT(DATE,@cFechaEmision),	'',	@vcRazonSocialEmisor,	@vcRazonSocialEmisor,	@vcNombreComercialEmisor,	@cRucEmisor,	@cTipoDocumentoEmisor,	@cNumeroDocumento,	@cCodigoTipoNota,	@vcRucAdquiriente,	@cTipoDocumentoAdquiriente,	@vcRazonSocialAdquiriente,	@vcMotivoSustento,	@cCodigoTipoMontoGravado,	@vcMontoGravado,	@cCodigoTipoMontoInafecto,	@vcMontoInafecto,	@cCodigoTipoMontoExonerado,	@vcMontoExonerado,	@cCodigoTipoMontoGratuito,	@vcMontoGratuito,	@vcImporteTotal,	@vcSerieNumeroDocumentoModifica,	@vcTipoDocumentoModifica,	@cTipoMoneda,	@cVersionUBL,	@cVersionEstructuraDocumento,	@cEstado,	GETDATE(),	GETDATE(),	GETDATE(),	@vcNomArchivo,	@vcDireccionAdquiriente,	@vcOtrosCargos,	@cCodigoTipoMontoDescuento,	@vcMontoDescuento,	@cUbigeo,	@cResumen,	@cAnulado,	@nTipCam,	@Impuesto_Residuo,	@IMPORTE_ICBPER,	@Porc_Impuesto)"

                Dim oHeadCommand As DbCommand = db.GetSqlStringCommand(cmdStrHead.Trim)
                ' Every string field except the address is trimmed, so each must be non-null.
                ' cEstado, cAnulado and the exonerado, gratuito and descuento type codes are not
                ' assigned in this method. Outside notes, the same holds for the note type,
                ' reference and motive, which rely on what HDocumentoBE gives them.
                db.AddInParameter(oHeadCommand, "@IDDocumento", DbType.Decimal, hDocB.IDDocumento)
                db.AddInParameter(oHeadCommand, "@cFechaEmision", DbType.String, hDocB.cFechaEmision)
                db.AddInParameter(oHeadCommand, "@vcRazonSocialEmisor", DbType.String, hDocB.vcRazonSocialEmisor.Trim)
                db.AddInParameter(oHeadCommand, "@vcNombreComercialEmisor", DbType.String, hDocB.vcNombreComercialEmisor.Trim)
                db.AddInParameter(oHeadCommand, "@cRucEmisor", DbType.String, hDocB.cRucEmisor.Trim)
                db.AddInParameter(oHeadCommand, "@cTipoDocumentoEmisor", DbType.String, hDocB.cTipoDocumentoEmisor.Trim)
                db.AddInParameter(oHeadCommand, "@cNumeroDocumento", DbType.String, hDocB.cNumeroDocumento.Trim)
                db.AddInParameter(oHeadCommand, "@cCodigoTipoNota", DbType.String, hDocB.cCodigoTipoNota.Trim)
                db.AddInParameter(oHeadCommand, "@vcRucAdquiriente", DbType.String, hDocB.vcRucAdquiriente.Trim)
                db.AddInParameter(oHeadCommand, "@cTipoDocumentoAdquiriente", DbType.String, hDocB.cTipoDocumentoAdquiriente.Trim)
                db.AddInParameter(oHeadCommand, "@vcRazonSocialAdquiriente", DbType.String, hDocB.vcRazonSocialAdquiriente.Trim)
                db.AddInParameter(oHeadCommand, "@vcMotivoSustento", DbType.String, hDocB.vcMotivoSustento.Trim)
                db.AddInParameter(oHeadCommand, "@cCodigoTipoMontoGravado", DbType.String, hDocB.cCodigoTipoMontoGravado.Trim)
                db.AddInParameter(oHeadCommand, "@vcMontoGravado", DbType.String, hDocB.vcMontoGravado.Trim)
                db.AddInParameter(oHeadCommand, "@cCodigoTipoMontoInafecto", DbType.String, hDocB.cCodigoTipoMontoInafecto.Trim)
                db.AddInParameter(oHeadCommand, "@vcMontoInafecto", DbType.String, hDocB.vcMontoInafecto.Trim)
                db.AddInParameter(oHeadCommand, "@cCodigoTipoMontoExonerado", DbType.String, hDocB.cCodigoTipoMontoExonerado.Trim)
                db.AddInParameter(oHeadCommand, "@vcMontoExonerado", DbType.String, hDocB.vcMontoExonerado.Trim)
                db.AddInParameter(oHeadCommand, "@cCodigoTipoMontoGratuito", DbType.String, hDocB.cCodigoTipoMontoGratuito.Trim)
                db.AddInParameter(oHeadCommand, "@vcMontoGratuito", DbType.String, hDocB.vcMontoGratuito.Trim)
                db.AddInParameter(oHeadCommand, "@vcImporteTotal", DbType.String, hDocB.vcImporteTotal.Trim)
                db.AddInParameter(oHeadCommand, "@vcSerieNumeroDocumentoModifica", DbType.String, hDocB.vcSerieNumeroDocumentoModifica.Trim)
                db.AddInParameter(oHeadCommand, "@vcTipoDocumentoModifica", DbType.String, hDocB.vcTipoDocumentoModifica.Trim)
                db.AddInParameter(oHeadCommand, "@cTipoMoneda", DbType.String, hDocB.cTipoMoneda.Trim)
                db.AddInParameter(oHeadCommand, "@cVersionUBL", DbType.String, hDocB.cVersionUBL.Trim)
                db.AddInParameter(oHeadCommand, "@cVersionEstructuraDocumento", DbType.String, hDocB.cVersionEstructuraDocumento.Trim)
                db.AddInParameter(oHeadCommand, "@cEstado", DbType.String, hDocB.cEstado.Trim)
                db.AddInParameter(oHeadCommand, "@vcNomArchivo", DbType.String, hDocB.vcNomArchivo.Trim)
                ' Uses Convert.ToString instead of Trim, so the address is passed untrimmed.
                db.AddInParameter(oHeadCommand, "@vcDireccionAdquiriente", DbType.String, Convert.ToString(hDocB.vcDireccionAdquiriente).ToString)
                db.AddInParameter(oHeadCommand, "@vcOtrosCargos", DbType.String, hDocB.vcOtrosCargos.Trim)
                db.AddInParameter(oHeadCommand, "@cCodigoTipoMontoDescuento", DbType.String, hDocB.cCodigoTipoMontoDescuento.Trim)
                db.AddInParameter(oHeadCommand, "@vcMontoDescuento", DbType.String, hDocB.vcMontoDescuento.Trim)
                db.AddInParameter(oHeadCommand, "@cUbigeo", DbType.String, hDocB.cUbigeo.Trim)
                db.AddInParameter(oHeadCommand, "@cResumen", DbType.String, hDocB.cResumen.Trim)
                db.AddInParameter(oHeadCommand, "@cAnulado", DbType.String, hDocB.cAnulado.Trim)
                db.AddInParameter(oHeadCommand, "@nTipCam", DbType.Decimal, hDocB.nTipCam)
                db.AddInParameter(oHeadCommand, "@Impuesto_Residuo", DbType.Decimal, hDocB.Impuesto_Residuo)
                db.AddInParameter(oHeadCommand, "@IMPORTE_ICBPER", DbType.Decimal, hDocB.Impuesto_ICBPER)
                db.AddInParameter(oHeadCommand, "@Porc_Impuesto", DbType.Decimal, hDocB.Porc_Impuesto)

                ' Both commands run on the caller's transaction, and nothing in this method
                ' commits or rolls it back.
                oHeadCommand.Transaction = transaction
                oHeadCommand.CommandTimeout = 100000000
                Dim ntx As Integer = 0
                ntx = db.ExecuteNonQuery(oHeadCommand, transaction)
                oHeadCommand.Dispose()

                ' ntx is the header's affected-row count. Details are inserted only when it is
                ' positive, yet the method still returns True when it is not.
                If (ntx > 0) Then
                    Dim oDetCommand As DbCommand = db.GetSqlStringCommand(cmdStrDDetail)
                    ' These two parameters are shared by every tuple, so all items get the mapped
                    ' type code and the same document number. The per-item parameters collected in
                    ' the loop are attached next.
                    db.AddInParameter(oDetCommand, "@cTipoDocumentoEmisor", DbType.String, If(vcCodigoDocumento, ""))
                    db.AddInParameter(oDetCommand, "@cNumeroDocumento", DbType.String, Cnumero_documento)
                    For Each parametro As SqlParameter In parametrosDetalle
                        oDetCommand.Parameters.Add(parametro)
                    Next
                    oDetCommand.Transaction = transaction
                    oDetCommand.CommandTimeout = 100000000
                    db.ExecuteNonQuery(oDetCommand, transaction)
                    oDetCommand.Dispose()
                End If

            Catch ex As Exception
                ' Any failure while building or executing either insert reaches the caller, and
                ' rolling back the transaction is left to the caller.
                Throw ex
            End Try
            Return True
        End Function
#End Region

End Class
