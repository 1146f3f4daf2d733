' Turns a sale document into an electronic invoice, credit note or receipt record, with its XML
' and PDF files, inside the caller's database transaction. NuevoFacturaElectronica maps the sale's
' document and currency codes to the electronic type, series-number and file name. It fills two
' parallel views: a header entity used for the database insert, and the first table of a dataset
' used for the XML and PDF. Detail lines go into the dataset's second table and into one multi-row
' INSERT. The files are generated, then the header row is inserted, then the detail rows, all on
' the transaction passed in.
Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Utilitarios
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports SPM
Imports System.Data.SqlServerCe

Partial Public Class DocumentoVentaDAO
#Region "facturacion electronica"
    ''' <summary>
    ''' Returns True whenever it finishes, and lets any exception reach the caller. It never commits
    ''' or rolls back, so the caller must own db and transaction and decide the outcome.
    ''' BE.Detalles, BE.Numero_Serie and BE.Numero_Documento must be set before the call.
    ''' </summary>
    Public Shared Function NuevoFacturaElectronica(ByVal BE As DocumentoVenta_BE, ByVal db As SqlDatabase, transaction As System.Data.Common.DbTransaction) As Boolean
        Dim datasetXML As New DataSet
        Dim helper As New SPM.Helper
        Dim ModoC As String
        Dim ObjDOC As New TelviZo.BusinessEntities.HDocumentoBE
        Dim ObjToHDOC As New HDocumento_DAO
        Dim ObjDDOC As New TelviZo.BusinessEntities.DDocumentoBE
        Dim ObjToDDOC As New DDocumento_DAO
        Dim TipoDoc As String = String.Empty

        ' PEN is also the default for any currency code other than "01", "02" or "03", because the
        ' Select below has no Case Else.
        ModoC = "PEN"
        datasetXML = helper.DefineDatasetSUNAT()
        Dim cNumeroDocumentoAdquiriente, cNroDocumento As String
        cNroDocumento = BE.Codigo_Documento

        Dim NumLetra As New SPM.NumLetra
        Dim transaction1 As DbTransaction

        Select Case BE.Codigo_Moneda
            Case "01"
                ModoC = "PEN"
            Case "02"
                ModoC = "USD"
            Case "03"
                ModoC = "EUR"
        End Select

        ' Maps the sale's document code to a one-character prefix (TipoDoc) and a two-character
        ' electronic type (cNroDocumento). For example, "067" gives "F" and "01", and "002" gives
        ' "0" and "03". Codes that no branch matches keep an empty prefix and their original code
        ' as the type.
        Select Case cNroDocumento
            Case "024", "067"
                TipoDoc = "F"
                cNroDocumento = "01"
            Case "025", "068"
                TipoDoc = "B"
                cNroDocumento = "03"
            Case "068"
                TipoDoc = "F"
                cNroDocumento = "07"
            Case "001"
                TipoDoc = "0"
                cNroDocumento = "01"
            Case "002"
                TipoDoc = "0"
                cNroDocumento = "03"
            ' For notes, the prefix comes from the referenced document rather than the note
            ' itself. A note with reference "024" becomes "F". A reference outside the four checks
            ' leaves TipoDoc empty, and then none of the prefix-based branches below apply.
            Case "026", "003", "069"
                cNroDocumento = "07"

                If BE.Codigo_Documento_Ref = "001" Then
                    TipoDoc = "0"
                End If

                If BE.Codigo_Documento_Ref = "024" Or BE.Codigo_Documento_Ref = "067" Then
                    TipoDoc = "F"
                End If

                If BE.Codigo_Documento_Ref = "002" Then
                    TipoDoc = "0"
                End If

                If BE.Codigo_Documento_Ref = "025" Or BE.Codigo_Documento_Ref = "068" Then
                    TipoDoc = "B"
                End If

                BE.Motivo_Anulacion = ConfigurationManager.AppSettings("motivo_anulacion_pos")
        End Select


        ' Series and number are zero-padded. For example, prefix "F", series 1 and number 45 give
        ' "F001-0000045", and prefix "0" gives "0001-0000045". ToString("000") pads but never
        ' cuts, so a series of 1234 keeps all four digits.
        cNumeroDocumentoAdquiriente = TipoDoc & BE.Numero_Serie.ToString("000") & "-" & BE.Numero_Documento.ToString("0000000")
        Dim RazonSocialEmisor As String = ConfigurationManager.AppSettings("RazonSocialEmisor")
        Dim NombreComercialEmisor As String = ConfigurationManager.AppSettings("NombreComercialEmisor")
        Dim RucEmisor As String = ConfigurationManager.AppSettings("RucEmisor")
        Dim NombreArchivo As String = ""
        ' The file name is the issuer id, the electronic type and the series-number joined by
        ' dashes, for example "<ruc>-01-F001-0000045". The same name is passed to the PDF, XML and
        ' ZIP generators and is stored in vcNomArchivo.
        NombreArchivo = RucEmisor & "-" & cNroDocumento & "-" & cNumeroDocumentoAdquiriente

        ' ObjDOC holds the values later written to the HDocumento table. Several members are
        ' assigned more than once in this block, and only the last assignment counts. For example,
        ' vcMontoGravado ends as BE.Importe_SubTotal and vcMontoInafecto ends as "0.00" unless the
        ' unaffected amount is positive.
        With ObjDOC
            .IDDocumento = BE.Idtransaccion
            .cNumeroDocumento = cNumeroDocumentoAdquiriente
            .dtFechaCreacion = BE.Fecha
            .dtFechaEnvioEMail = BE.Fecha
            .dtFechaProceso = BE.Fecha
            .cFechaEmision = Definiciones.MiFechaYYYYMMDD(BE.Fecha)
            .vcRazonSocialEmisor = RazonSocialEmisor
            .vcNombreComercialEmisor = NombreComercialEmisor
            .cRucEmisor = RucEmisor
            .cTipoDocumentoEmisor = cNroDocumento
            .cVersionUBL = "2.0"
            .vcNomArchivo = NombreArchivo
            .Porc_Impuesto = BE.Porc_impuesto

            ' The buyer document type is set here from the sale's own code only. Codes "024",
            ' "025", "003" and "026" leave it unassigned, and "069" takes it from the prefix
            ' derived above.
            If BE.Codigo_Documento = "002" Or BE.Codigo_Documento = "068" Then
                .cTipoDocumentoAdquiriente = "1"
            End If

            If BE.Codigo_Documento = "001" Or BE.Codigo_Documento = "067" Then
                .cTipoDocumentoAdquiriente = "6"
            End If

            If BE.Codigo_Documento = "069" Then
                If TipoDoc = "F" Then
                    .cTipoDocumentoAdquiriente = "6"
                End If

                If TipoDoc = "B" Then
                    .cTipoDocumentoAdquiriente = "1"
                End If

                ' When the prefix is "B" and the identity equals "00500000", this check runs after
                ' the "1" assignment, so the final value is "0".
                If TipoDoc = "B" And BE.Identidad = "00500000" Then
                    .cTipoDocumentoAdquiriente = "0"
                End If
            End If

            .cTipoMoneda = ModoC
            .nTipCam = BE.Tipo_Cambio
            .vcImporteTotal = BE.Importe_Total
            .vcMontoDescuento = BE.Importe_Descuento
            .vcMontoGravado = BE.Importe_SubTotal
            .vcMontoInafecto = BE.Importe_InAfecto
            .vcIGV = BE.Importe_Impuesto
            .vcNombreComercialEmisor = RazonSocialEmisor

            .vcRazonSocialAdquiriente = BE.Nombre
            .vcRucAdquiriente = BE.Identidad

            .vcDireccionAdquiriente = ""
            .vcMontoGravado = BE.Importe_SubTotal

            .vcNombreComercialEmisor = RazonSocialEmisor

            .vcRazonSocialAdquiriente = BE.Nombre

            .Impuesto_ICBPER = BE.IMPORTE_ICBPER

            .vcOrdenCompra = BE.Referencia

            ' The note fields are filled only for types "07" and "08". For any other type, they
            ' stay at whatever the entity holds by default.
            If cNroDocumento = "07" Or cNroDocumento = "08" Then
                If TipoDoc = "F" Or TipoDoc = "0" Then
                    If BE.Codigo_Documento_Ref = "067" Or TipoDoc = "0" Then
                        ' The referenced number is left-padded to seven digits with PadLeft, so
                        ' longer numbers keep all their digits. For example,
                        ' series 1 and reference 45 give "001-0000045". The prefix is added
                        ' when the reference code is 067 or 068, giving "F001-0000045", and for
                        ' 001 and 002, giving "0001-0000045" as their own numbers are written.
                        .vcSerieNumeroDocumentoModifica = TipoDoc & BE.Numero_Serie_ref.ToString("000") & "-" & BE.Documento_Ref.PadLeft(7, "0"c)
                    Else
                        ' This branch runs for an "F" prefix whose reference is not "067", for
                        ' example reference "024". It gives "001-0000045" with no letter prefix.
                        .vcSerieNumeroDocumentoModifica = BE.Numero_Serie_ref.ToString("000") & "-" & BE.Documento_Ref.PadLeft(7, "0"c)
                    End If

                End If

                If TipoDoc = "B" Then
                    If BE.Codigo_Documento_Ref = "068" Then
                        .vcSerieNumeroDocumentoModifica = TipoDoc & BE.Numero_Serie_ref.ToString("000") & "-" & BE.Documento_Ref.PadLeft(7, "0"c)
                    Else
                        .vcSerieNumeroDocumentoModifica = BE.Numero_Serie_ref.ToString("000") & "-" & BE.Documento_Ref.PadLeft(7, "0"c)
                    End If

                End If

                .cCodigoTipoNota = "07"

                ' A reference of "001" gives "01" even though its prefix is "0". Reference "002"
                ' gives "03", because its prefix is also "0" and it is not "001".
                If TipoDoc = "F" Or BE.Codigo_Documento_Ref = "001" Then
                    .vcTipoDocumentoModifica = "01"
                Else
                    .vcTipoDocumentoModifica = "03"
                End If

                .vcMotivoSustento = "DEVOLUCION POR ITEM"

            End If
            ' cResumen is 0 for type "01" and 1 for type "03". For notes it is 0 only with the "F"
            ' prefix, so notes prefixed "0" or "B" get 1. Unmatched types leave it unassigned.
            If cNroDocumento = "01" Then
                .cResumen = 0
            End If

            If cNroDocumento = "03" Then
                .cResumen = 1
            End If

            If cNroDocumento = "07" Or cNroDocumento = "08" Then
                If TipoDoc = "F" Then
                    .cResumen = 0
                Else
                    .cResumen = 1
                End If
            End If

            ' These zero defaults are set before the conditional overrides that follow.
            ' Exonerated, free and other-charges amounts always stay "0.00".
            .vcMontoInafecto = "0.00"
            .vcMontoGravado = "0.00"
            .vcOtrosCargos = "0.00"
            .vcMontoExonerado = "0.00"
            .vcMontoGratuito = "0.00"

            If BE.Importe_InAfecto > 0 Then
                .cCodigoTipoMontoInafecto = "1002"
                .vcMontoInafecto = BE.Importe_InAfecto
            End If

            .cCodigoTipoMontoGravado = "1001"
            .vcMontoGravado = BE.Importe_SubTotal

            .cVersionEstructuraDocumento = "2.0"

            ' An empty or Nothing delivery address is stored as an empty string, so the later
            ' Trim/ToString calls see a string.
            If String.IsNullOrEmpty(BE.Direccion_Entrega) Then
                .vcDireccionAdquiriente = ""
            Else
                .vcDireccionAdquiriente = BE.Direccion_Entrega
            End If
            .cUbigeo = "150103"

        End With

        '------------------------------------------------------------------------
        Dim newRow As DataRow = datasetXML.Tables(0).NewRow()

        newRow("NUMERO_RESOLUCION_SUNAT") = "0340050004223/SUNAT"

        newRow("IDDocumento") = BE.Idtransaccion
        newRow("cNroReferencia") = BE.Referencia
        newRow("vcOrdenCompra") = BE.Referencia

        newRow("cFechaEmision") = Definiciones.MiFechaYYYYMMDD(BE.Fecha)

        newRow("vcRazonSocialEmisor") = RazonSocialEmisor
        newRow("vcNombreComercialEmisor") = NombreComercialEmisor
        newRow("cRucEmisor") = RucEmisor
        newRow("cTipoDocumentoEmisor") = cNroDocumento
        newRow("cNumeroDocumento") = cNumeroDocumentoAdquiriente
        newRow("Porc_Impuesto") = BE.Porc_impuesto
        ' The tax amount prefers Importe_igv and falls back to Importe_Impuesto only when
        ' Importe_igv is exactly zero.
        newRow("vcIGV") = BE.Importe_igv

        If BE.Importe_igv = 0 Then
            newRow("vcIGV") = BE.Importe_Impuesto
        End If


        newRow("vcRazonSocialAdquiriente") = BE.Nombre
        newRow("vcImporteTotal") = BE.Importe_Total
        newRow("IMPORTE_ICBPER") = BE.IMPORTE_ICBPER

        ' The total is converted to words for the currency chosen above, using the total's default
        ' string form.
        newRow("MontoLetra") = NumLetra.Convertir(BE.Importe_Total.ToString, True, ModoC)
        newRow("vcRucAdquiriente") = BE.Identidad

        ' The same buyer-type rules as on ObjDOC are repeated here, so the dataset and the header
        ' agree on this column.
        If BE.Codigo_Documento = "002" Or BE.Codigo_Documento = "068" Then
            newRow("cTipoDocumentoAdquiriente") = "1"
        End If

        If BE.Codigo_Documento = "001" Or BE.Codigo_Documento = "067" Then
            newRow("cTipoDocumentoAdquiriente") = "6"
        End If

        If BE.Codigo_Documento = "069" Then
            If TipoDoc = "F" Then
                newRow("cTipoDocumentoAdquiriente") = "6"
            End If

            If TipoDoc = "B" Then
                newRow("cTipoDocumentoAdquiriente") = "1"
            End If

            If TipoDoc = "B" And BE.Identidad = "00500000" Then
                newRow("cTipoDocumentoAdquiriente") = "0"
            End If
        End If

        ' The note fields are copied from ObjDOC, so they use the series-number built in the With
        ' block above.
        If cNroDocumento = "07" Or cNroDocumento = "08" Then
            newRow("vcSerieNumeroDocumentoModifica") = ObjDOC.vcSerieNumeroDocumentoModifica
            newRow("cCodigoTipoNota") = ObjDOC.cCodigoTipoNota

            If TipoDoc = "F" Or BE.Codigo_Documento_Ref = "001" Then
                newRow("vcTipoDocumentoModifica") = "01"
            Else
                newRow("vcTipoDocumentoModifica") = "03"
            End If

            newRow("vcMotivoSustento") = "DEVOLUCION POR ITEM"

        End If

        ' Unlike ObjDOC, the dataset always gets the unaffected code "1002", and it gets the
        ' amount only when it is positive.
        newRow("vcMontoInafecto") = "0.00"
        newRow("vcMontoGravado") = "0.00"

        newRow("cCodigoTipoMontoInafecto") = "1002"
        If BE.Importe_InAfecto > 0 Then
            newRow("vcMontoInafecto") = BE.Importe_InAfecto
        End If

        newRow("vcMontoGravado") = BE.Importe_SubTotal
        newRow("cCodigoTipoMontoGravado") = "1001"
        newRow("vcMontoGravado") = BE.Importe_SubTotal
        newRow("cTipoMoneda") = ModoC
        ' The dataset carries "2.1" and a discount of "0.00", while ObjDOC (the header stored in
        ' the table) keeps "2.0" and BE.Importe_Descuento.
        newRow("cVersionUBL") = "2.1"
        newRow("vcDireccionAdquiriente") = ""

        newRow("vcMontoDescuento") = "0.00"
        newRow("nTipCam") = BE.Tipo_Cambio

        newRow("cVersionEstructuraDocumento") = "2.0"
        newRow("vcNomArchivo") = NombreArchivo

        ' In VB, a string compared with Nothing is also equal when it is empty, so both Nothing
        ' and "" produce an empty address.
        newRow("vcDireccionAdquiriente") = IIf(BE.Direccion_Entrega = Nothing Or IsDBNull(BE.Direccion_Entrega) = True, "", BE.Direccion_Entrega)
        newRow("cUbigeo") = "150103"

        '|RUC-EMISOR|TipoDoc|Serie|Numerodoc|IGV|Total|Fecha Emisión|Tipo Doc Adquiriente|Doc adquiriente| 
        newRow("vcFirmaDigital") = String.Concat(newRow("cRucEmisor").ToString, "|", newRow("cTipoDocumentoEmisor").ToString, "|", newRow("cNumeroDocumento").ToString.Replace("-", "|").ToString, "|", newRow("vcIGV").ToString, "|", newRow("vcImporteTotal").ToString, "|", Definiciones.MiFechaYYYYMMDD(BE.Fecha), "|", newRow("cTipoDocumentoAdquiriente").ToString, "|", newRow("vcRucAdquiriente").ToString, "|").ToString

        ' The row is added only after vcFirmaDigital is composed from its own columns. Replace
        ' turns "F001-0000045" into "F001|0000045", which gives
        ' "<ruc>|01|F001|0000045|<igv>|<total>|<date>|<type>|<id>|".
        datasetXML.Tables(0).Rows.Add(newRow)

        Try

            Dim IDDetalle As Integer = 0
            Dim zSql As String = ""

            Dim ctipoAfectacion, ccodigoRazon, ctributo As String
            Dim parametrosDetalle As New Dictionary(Of String, String)

            ' One INSERT statement receives a values tuple per detail line. Text fields go through
            ' @d parameters, while numbers and codes are concatenated straight into the SQL text.
            zSql = "	Insert Into	torberio_cpe.dbo.DDocumento						" & _
                          "(IDDetalle,						" & _
                          "cTipoDocumentoEmisor,						" & _
                          "cNumeroDocumento,						" & _
                          "cOrdenItem,						" & _
                          "vcDescripcionItem,						" & _
                          "cUnidadMedida,						" & _
                          "vcValorUnitario,						" & _
                          "vcCantidadItem,						" & _
                          "vcValorVentaUnitarioSigv,						" & _
                          "cTipoPrecio,						" & _
                          "vcValorVentaItemCigv,						" & _
                          "vcMontoTributoLinea,						" & _
                          "vcMontoTributoLinea2,						" & _
                          "cCodigoRazonTributo,						" & _
                          "cCodigoTributo,						" & _
                          "cNombreTributo,						" & _
                          "cCodigoTributoInternacional,						" & _
                          "bIndicaDescuentoItem,						" & _
                          "vcMontoDescuentoItem,						" & _
                          "cCodigoTributo2,						" & _
                          "cNombreTributo2,						" & _
                          "cCodigoTributo3,						" & _
                          "cNombreTributo3,						" & _
                          "cCodigoTributoInternacional2,						" & _
                          "vcMontoTributo2,						" & _
                          "cCodigoTributoInternacional3,						" & _
                          "vcMontoTributo3,						" & _
                          "IDDocumento											" & _
                          ")	" & _
                          "VALUES		"


            ' IDDetalle numbers the lines from 1, in the order of BE.Detalles. The same number is
            ' used in the SQL row and in the dataset row.
            For Each ObjDD In BE.Detalles
                IDDetalle += 1
                Dim zIGV As String = ""
                ctributo = ""
                ccodigoRazon = "" : ctipoAfectacion = ""
                ' A missing bag-tax flag counts as "N", so the comparisons below never meet
                ' Nothing for that flag.
                If ObjDD.flag_icbper Is Nothing Then ObjDD.flag_icbper = "N"

                ' Lines with both flags "N" get the taxed codes. Lines with flag_icbper "S",
                ' whatever flag_inafecto is, or with flag_inafecto "S", get the unaffected codes.
                ' Any other flag_inafecto value with flag_icbper "N" leaves all four codes empty.
                If ObjDD.flag_inafecto = "N" And ObjDD.flag_icbper = "N" Then
                    zIGV = "IGV"
                    ctributo = "VAT"
                    ccodigoRazon = "10"
                    ctipoAfectacion = "1000"
                End If

                If ObjDD.flag_inafecto = "S" And ObjDD.flag_icbper = "N" Then
                    zIGV = "INA"
                    ctributo = "FRE"
                    ccodigoRazon = "30"
                    ctipoAfectacion = "9998"
                ElseIf ObjDD.flag_icbper = "S" Then
                    zIGV = "INA"
                    ctributo = "FRE"
                    ccodigoRazon = "30"
                    ctipoAfectacion = "9998"
                End If

                ' Each line gets three uniquely named parameters, for example "@d2_1", "@d2_2" and
                ' "@d2_3" for the second line. These are kept in parametrosDetalle until the
                ' detail command is built.
                Dim prefijo As String = "@d" & IDDetalle.ToString & "_"
                parametrosDetalle.Add(prefijo & "1", ObjDD.Codigo_Producto.ToString)
                parametrosDetalle.Add(prefijo & "2", ObjDD.Producto)
                parametrosDetalle.Add(prefijo & "3", ObjDD.codigo_unimed_sunat)

                ' The discount is quantity times unit price times percent over 100. For example, 3
                ' units at 10.00 with 5% give 3 × (10 × 0.05) = 1.5. The trailing comma on each
                ' tuple is removed after the loop.
                zSql = zSql & "(" & IDDetalle.ToString & ",'" & cNroDocumento & "','" & cNumeroDocumentoAdquiriente & "'," & prefijo & "1," & prefijo & "2," & prefijo & "3," & ObjDD.Precio_Unitario & "," & ObjDD.Cantidad & "," & _
                     ObjDD.Importe_SubTotal & ",'01'," & ObjDD.Importe_Total & ",0,0,'" & ccodigoRazon & "','" & ctipoAfectacion & "','" & zIGV & "','" & ctributo & "',0," & ObjDD.Cantidad * (ObjDD.Precio_Unitario * (ObjDD.Porcentaje_Descuento / 100)) & ",'','','','','',0,'',0," & BE.Idtransaccion & "),"

                Dim newRowDetalle As DataRow = datasetXML.Tables(1).NewRow()

                newRowDetalle("IDDetalle") = IDDetalle
                newRowDetalle("cOrdenItem") = ObjDD.Codigo_Producto.ToString
                newRowDetalle("vcDescripcionItem") = ObjDD.Producto
                ' The dataset uses the fixed unit "NIU", while the SQL row uses the product's
                ' codigo_unimed_sunat.
                newRowDetalle("cUnidadMedida") = "NIU"
                newRowDetalle("vcCantidadItem") = ObjDD.Cantidad

                newRowDetalle("vcValorVentaUnitarioSigv") = ObjDD.Importe_SubTotal

                newRowDetalle("cTipoPrecio") = "01"

                newRowDetalle("vcValorUnitario") = ObjDD.Precio_Unitario

                newRowDetalle("vcValorVentaItemCigv") = ObjDD.Importe_Total

                If ObjDD.Porcentaje_Descuento = 0 Then
                    newRowDetalle("vcMontoDescuentoItem") = "0"
                Else
                    ' This is the same discount formula as in the SQL row. A zero percent stores
                    ' the text "0" instead.
                    newRowDetalle("vcMontoDescuentoItem") = ObjDD.Cantidad * (ObjDD.Precio_Unitario * (ObjDD.Porcentaje_Descuento / 100))
                End If


                'IGV
                If ObjDD.flag_inafecto = "N" And ObjDD.flag_icbper = "N" Then
                    newRowDetalle("cNombreTributo") = "IGV"
                    newRowDetalle("cCodigoTributoInternacional") = "VAT"
                    newRowDetalle("cCodigoRazonTributo") = "10"
                    newRowDetalle("cCodigoTributo") = "1000"
                End If

                'Inafecto
                If ObjDD.flag_inafecto = "S" And ObjDD.flag_icbper = "N" Then
                    newRowDetalle("cNombreTributo") = "INA"
                    newRowDetalle("cCodigoTributoInternacional") = "FRE"
                    newRowDetalle("cCodigoRazonTributo") = "30"
                    newRowDetalle("cCodigoTributo") = "9998"
                    newRowDetalle("vcValorVentaUnitarioSigv") = ObjDD.Importe_SubTotal
                ElseIf ObjDD.flag_icbper = "S" Then
                    newRowDetalle("cNombreTributo") = "INA"
                    newRowDetalle("cCodigoTributoInternacional") = "FRE"
                    newRowDetalle("cCodigoRazonTributo") = "30"
                    newRowDetalle("cCodigoTributo") = "9998"
                    newRowDetalle("vcValorVentaUnitarioSigv") = ObjDD.Importe_SubTotal
                End If

                newRowDetalle("flag_inafecto") = ObjDD.flag_inafecto

                newRowDetalle("IMPORTE_ICBPER") = ObjDD.IMPORTE_ICBPER
                newRowDetalle("FlagTransferenciaGratuitaD") = "N"
                newRowDetalle("codigoGS1") = ObjDD.codigoGS1
                datasetXML.Tables(1).Rows.Add(newRowDetalle)

            Next

            ' The trim drops the comma left by the last tuple. With no detail lines, it removes
            ' the last padding character after VALUES instead, and the statement has no rows.
            zSql = zSql.Substring(0, zSql.Length - 1)

            'Generacion de archivos XML y PDF
            Dim ObjGeneraPDF As New SPM.GenerarPDF
            ' The PDF and the XML are both produced from datasetXML. They must come after both
            ' tables are filled and before ActualizarZIP_BD, which returns the hash and the ZIP,
            ' XML and PDF contents stored below.
            ObjGeneraPDF.fnGeneraPDF(NombreArchivo, datasetXML)

            Dim ObjGeneraXML As New SPM.GenerarXML

            Dim cRutaXML As String = ConfigurationManager.AppSettings("XML").ToString
            ObjGeneraXML.fnXmL(NombreArchivo, datasetXML)

            'Obtiene valores a insertar en HDocumento
            Dim ObjArchiDOC As SPM.cArchivoHDoc
            ObjArchiDOC = ObjGeneraXML.ActualizarZIP_BD(NombreArchivo, datasetXML)
            '---------------------------------------------------------------------------------------

            Dim valoresDOC As String() = {If(ObjDOC.cFechaEmision, ""), If(ObjArchiDOC.vcFirmaDigitalHash, ""), _
                ObjDOC.vcRazonSocialEmisor.Trim, ObjDOC.vcRazonSocialEmisor.Trim, ObjDOC.vcNombreComercialEmisor.Trim, ObjDOC.cRucEmisor.Trim, ObjDOC.cTipoDocumentoEmisor.Trim, ObjDOC.cNumeroDocumento.Trim, ObjDOC.cCodigoTipoNota.Trim, _
                ObjDOC.vcRucAdquiriente.Trim, ObjDOC.cTipoDocumentoAdquiriente.Trim, ObjDOC.vcRazonSocialAdquiriente.Trim, ObjDOC.vcMotivoSustento.Trim, ObjDOC.cCodigoTipoMontoGravado.Trim, ObjDOC.vcMontoGravado.Trim, ObjDOC.cCodigoTipoMontoInafecto.Trim, _
                ObjDOC.vcMontoInafecto.Trim, ObjDOC.cCodigoTipoMontoExonerado.Trim, ObjDOC.vcMontoExonerado.Trim, ObjDOC.cCodigoTipoMontoGratuito.Trim, ObjDOC.vcMontoGratuito.Trim, ObjDOC.vcImporteTotal.Trim, ObjDOC.vcSerieNumeroDocumentoModifica.Trim, ObjDOC.vcTipoDocumentoModifica.Trim, ObjDOC.cTipoMoneda.Trim, ObjDOC.cVersionUBL.Trim, _
                ObjDOC.cVersionEstructuraDocumento.Trim, ObjDOC.cEstado.Trim, ObjDOC.vcNomArchivo.Trim, ObjDOC.vcDireccionAdquiriente.ToString, ObjDOC.vcOtrosCargos.Trim, ObjDOC.cCodigoTipoMontoDescuento.Trim, ObjDOC.vcMontoDescuento.Trim, ObjDOC.cUbigeo.Trim, ObjDOC.cResumen.Trim, ObjDOC.cAnulado.Trim, _
                If(ObjDOC.vcOrdenCompra, "")}

            ' The array above is bound by position to @v0…@v36 in this column list. The issuer
            ' name appears twice, so index 2 fills vcFR_SIG and index 3 fills vcRazonSocialEmisor.
            ' Inserting or removing an array element shifts every later column. Trim is called on
            ' most members, including some not assigned in this method, so each must already hold
            ' a string.
            Dim sSQL As String = "Insert Into torberio_cpe.dbo.HDocumento " & _
            "  	(IDDocumento, " & _
            "  	cFechaEmision, " & _
            "  	vcFirmaDigital, " & _
            "	    vcFR_SIG, " & _
            "	    vcRazonSocialEmisor,  " & _
            "	    vcNombreComercialEmisor, " & _
            "	    cRucEmisor,  " & _
            "	    cTipoDocumentoEmisor,  " & _
            "	    cNumeroDocumento, " & _
            "	    cCodigoTipoNota, " & _
            "	    vcRucAdquiriente, " & _
            "	    cTipoDocumentoAdquiriente," & _
            "	    vcRazonSocialAdquiriente," & _
            "	    vcMotivoSustento," & _
            "	    cCodigoTipoMontoGravado," & _
            "	    vcMontoGravado," & _
            "	    cCodigoTipoMontoInafecto," & _
            "	    vcMontoInafecto," & _
            "	    cCodigoTipoMontoExonerado," & _
            "	    vcMontoExonerado," & _
            "	    cCodigoTipoMontoGratuito," & _
            "	    vcMontoGratuito," & _
            "	    vcImporteTotal," & _
            "	    vcSerieNumeroDocumentoModifica," & _
            "	    vcTipoDocumentoModifica," & _
            "	    cTipoMoneda," & _
            "	    cVersionUBL," & _
            "	    cVersionEstructuraDocumento, " & _
            "	    cEstado,						" & _
            "	    dtFechaCreacion," & _
            "	    dtFechaProceso," & _
            "	    dtFechaEnvioEMail," & _
            "	    vcNomArchivo," & _
            "	    vcDireccionAdquiriente, " & _
            "	    vcOtrosCargos, " & _
            "	    cCodigoTipoMontoDescuento," & _
            "	    vcMontoDescuento," & _
            "	    cUbigeo," & _
            "	    cResumen," & _
            "	    cAnulado," & _
            "	    nTipCam," & _
            "	    IMPORTE_ICBPER, vcOrdenCompra," & _
            "	    Porc_Impuesto, ArchivoZIP,ArchivoXML,ArchivoPDF)" & _
            "	Values	(" & ObjDOC.IDDocumento & "," & _
            "		CONVERT(DATE,@v0),	@v1,	" & _
            "	@v2,	@v3,	@v4,	@v5,	@v6,	@v7,	@v8,	" & _
            "	@v9,	@v10,	@v11,	@v12,	@v13,	@v14,	@v15,	" & _
            "	@v16,	@v17,	@v18,	@v19,	@v20,	@v21,	@v22,	@v23,	@v24,	@v25,	" & _
            "	@v26,	@v27,	GETDATE(),	GETDATE(),	GETDATE(),	@v28,	@v29,	@v30,	@v31,	@v32,	@v33,	@v34,	@v35,	" & ObjDOC.nTipCam & ",	" & ObjDOC.Impuesto_ICBPER & ",	@v36,	" & ObjDOC.Porc_Impuesto & ",@1,@2,@3) "


            Dim cmdInsertDOC As DbCommand
            cmdInsertDOC = db.GetSqlStringCommand(sSQL.Trim)
            cmdInsertDOC.Transaction = transaction
            ' The timeout is set very high, so a slow insert waits instead of aborting the
            ' caller's transaction.
            cmdInsertDOC.CommandTimeout = 100000000

            ' Every header value is sent as a string. The date is converted on the server by
            ' CONVERT(DATE, @v0).
            For i As Integer = 0 To valoresDOC.Length - 1
                db.AddInParameter(cmdInsertDOC, "@v" & i.ToString, DbType.String, valoresDOC(i))
            Next

            ' The three binary parameters carry the generated ZIP, XML and PDF contents.
            db.AddInParameter(cmdInsertDOC, "@1", DbType.Binary, ObjArchiDOC.ArchivoZIP)
            db.AddInParameter(cmdInsertDOC, "@2", DbType.Binary, ObjArchiDOC.ArchivoXML)
            db.AddInParameter(cmdInsertDOC, "@3", DbType.Binary, ObjArchiDOC.ArchivoPDF)

            Dim confirm As Integer = 0
            confirm = db.ExecuteNonQuery(cmdInsertDOC, transaction)
            cmdInsertDOC.Dispose()

            ' Detail rows are inserted only when the header insert reports at least one affected
            ' row. They run on the same transaction, so both succeed or fail together when the
            ' caller commits or rolls back.
            If confirm > 0 Then
                cmdInsertDOC = db.GetSqlStringCommand(zSql)
                cmdInsertDOC.Transaction = transaction
                cmdInsertDOC.CommandTimeout = 100000000

                ' A Nothing value from a product field is sent as an empty string.
                For Each parametro In parametrosDetalle
                    db.AddInParameter(cmdInsertDOC, parametro.Key, DbType.String, If(parametro.Value, ""))
                Next

                db.ExecuteNonQuery(cmdInsertDOC, transaction)
                cmdInsertDOC.Dispose()
            End If

        Catch er As Exception
            Throw (er)
        End Try

        Return True

    End Function

#End Region


End Class
