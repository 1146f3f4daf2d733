' Stand-in for the SPM electronic-invoice library (SUNAT CPE), which is not to be had. Only the
' members TelviZoDataAccess calls: the CPE dataset (header table and line table), the amount in
' words, the XML and PDF files of a document (folders of the "XML" and "PDF" settings) and the
' ZIP, files and hash stored with it. The XML is the document dataset itself and its hash is a
' SHA-256 digest: no certificate signature is made here. The namespace sits under
' FacturacionElectronica, which TelviZoDataAccess imports project-wide: a root namespace SPM would
' clash with the files that alias SPM to TelviZo.BusinessEntities.
Imports System.Configuration
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

Namespace FacturacionElectronica.SPM

    Public Class Helper

        Private Shared ReadOnly ColumnasCabecera As String() = {
            "IDDocumento", "cFechaEmision", "vcFirmaDigital", "vcRazonSocialEmisor", "vcNombreComercialEmisor", "cRucEmisor",
            "cTipoDocumentoEmisor", "cNumeroDocumento", "cCodigoTipoNota", "vcRucAdquiriente", "cTipoDocumentoAdquiriente",
            "vcRazonSocialAdquiriente", "vcDireccionAdquiriente", "vcMotivoSustento", "cCodigoTipoMontoGravado", "vcMontoGravado",
            "cCodigoTipoMontoInafecto", "vcMontoInafecto", "cCodigoTipoMontoGratuito", "vcMontoGratuito", "cCodigoTipoMontoDescuento",
            "vcMontoDescuento", "vcIGV", "vcImporteTotal", "IMPORTE_ICBPER", "Impuesto_Residuo", "vcSerieNumeroDocumentoModifica",
            "vcTipoDocumentoModifica", "cTipoMoneda", "cVersionUBL", "cVersionEstructuraDocumento", "cUbigeo", "nTipCam",
            "Porc_Impuesto", "vcNomArchivo", "vcOrdenCompra", "cNroReferencia", "NUMERO_RESOLUCION_SUNAT", "MontoLetra",
            "FlagTransferenciaGratuita", "flagAutorizado", "formaPagoDias"}

        Private Shared ReadOnly ColumnasDetalle As String() = {
            "IDDocumento", "IDDetalle", "cOrdenItem", "codigoGS1", "vcDescripcionItem", "cUnidadMedida", "vcCantidadItem",
            "vcValorUnitario", "vcValorVentaUnitarioSigv", "vcValorVentaItemCigv", "vcMontoDescuentoItem", "cTipoPrecio",
            "cNombreTributo", "cCodigoTributoInternacional", "cCodigoRazonTributo", "cCodigoTributo", "IMPORTE_ICBPER",
            "FlagTransferenciaGratuitaD", "flag_inafecto"}

        ''' <summary>The CPE dataset: Tables(0) the document header, Tables(1) its lines, every field as text.</summary>
        Public Function DefineDatasetSUNAT() As DataSet
            Dim ds As New DataSet("CPE")
            Dim cabecera As DataTable = ds.Tables.Add("HDocumento")
            For Each columna As String In ColumnasCabecera
                cabecera.Columns.Add(columna, GetType(String))
            Next
            Dim detalle As DataTable = ds.Tables.Add("DDocumento")
            For Each columna As String In ColumnasDetalle
                detalle.Columns.Add(columna, GetType(String))
            Next
            Return ds
        End Function

    End Class

    Public Class NumLetra

        Private Shared ReadOnly Unidades As String() = {"", "UNO", "DOS", "TRES", "CUATRO", "CINCO", "SEIS", "SIETE", "OCHO", "NUEVE", "DIEZ",
            "ONCE", "DOCE", "TRECE", "CATORCE", "QUINCE", "DIECISEIS", "DIECISIETE", "DIECIOCHO", "DIECINUEVE", "VEINTE",
            "VEINTIUNO", "VEINTIDOS", "VEINTITRES", "VEINTICUATRO", "VEINTICINCO", "VEINTISEIS", "VEINTISIETE", "VEINTIOCHO", "VEINTINUEVE"}
        Private Shared ReadOnly Decenas As String() = {"", "", "", "TREINTA", "CUARENTA", "CINCUENTA", "SESENTA", "SETENTA", "OCHENTA", "NOVENTA"}
        Private Shared ReadOnly Centenas As String() = {"", "CIENTO", "DOSCIENTOS", "TRESCIENTOS", "CUATROCIENTOS", "QUINIENTOS",
            "SEISCIENTOS", "SETECIENTOS", "OCHOCIENTOS", "NOVECIENTOS"}

        ''' <summary>
        ''' The amount in words with its cents and currency, as printed on the invoice: 120.5 in
        ''' PEN gives "CIENTO VEINTE CON 50/100 SOLES". Mayusculas False gives it in lower case.
        ''' </summary>
        Public Function Convertir(ByVal Numero As String, ByVal Mayusculas As Boolean, ByVal Moneda As String) As String
            Dim importe As Decimal = Math.Round(Math.Abs(CDec(Numero)), 2, MidpointRounding.AwayFromZero)
            Dim entero As Long = CLng(Decimal.Truncate(importe))
            Dim centimos As Integer = CInt((importe - entero) * 100)
            Dim nombreMoneda As String
            Select Case Moneda
                Case "USD" : nombreMoneda = "DOLARES AMERICANOS"
                Case "EUR" : nombreMoneda = "EUROS"
                Case Else : nombreMoneda = "SOLES"
            End Select
            Dim texto As String = If(entero = 0, "CERO", EnLetras(entero)) & " CON " & centimos.ToString("00") & "/100 " & nombreMoneda
            Return If(Mayusculas, texto, texto.ToLower())
        End Function

        Private Shared Function EnLetras(ByVal n As Long) As String
            If n >= 1000000 Then
                Dim millones As Long = n \ 1000000
                Return (If(millones = 1, "UN MILLON", Apocope(EnLetras(millones)) & " MILLONES") & " " & EnLetras(n Mod 1000000)).Trim()
            End If
            If n >= 1000 Then
                Dim miles As Long = n \ 1000
                Return (If(miles = 1, "MIL", Apocope(EnLetras(miles)) & " MIL") & " " & EnLetras(n Mod 1000)).Trim()
            End If
            If n = 100 Then Return "CIEN"
            Dim dos As Integer = CInt(n Mod 100)
            Dim decena As String = If(dos < 30, Unidades(dos), Decenas(dos \ 10) & If(dos Mod 10 > 0, " Y " & Unidades(dos Mod 10), ""))
            Return (Centenas(CInt(n \ 100)) & " " & decena).Trim()
        End Function

        ' "VEINTIUN MIL", "UN MILLON": the count before a noun loses its final O.
        Private Shared Function Apocope(ByVal texto As String) As String
            Return If(texto.EndsWith("UNO"), texto.Substring(0, texto.Length - 1), texto)
        End Function

    End Class

    ''' <summary>The files of an electronic document as stored with its header.</summary>
    Public Class cArchivoHDoc
        Public Property ArchivoZIP As Byte()
        Public Property ArchivoXML As Byte()
        Public Property ArchivoPDF As Byte()
        Public Property vcFirmaDigitalHash As String
    End Class

    Public Class GenerarXML

        ''' <summary>Writes the document dataset to NombreArchivo.xml in the "XML" folder.</summary>
        Public Sub fnXmL(ByVal NombreArchivo As String, ByVal ds As DataSet)
            ds.WriteXml(Ruta("XML", NombreArchivo & ".xml"))
        End Sub

        ''' <summary>
        ''' The XML and PDF written for the document (written now when missing), the XML zipped as
        ''' SUNAT receives it, and the digest of the XML.
        ''' </summary>
        Public Function ActualizarZIP_BD(ByVal NombreArchivo As String, ByVal ds As DataSet) As cArchivoHDoc
            Dim archivoXml As String = Ruta("XML", NombreArchivo & ".xml")
            Dim archivoPdf As String = Ruta("PDF", NombreArchivo & ".pdf")
            If Not File.Exists(archivoXml) Then fnXmL(NombreArchivo, ds)
            If Not File.Exists(archivoPdf) Then Call New GenerarPDF().fnGeneraPDF(NombreArchivo, ds)
            Dim archivos As New cArchivoHDoc
            archivos.ArchivoXML = File.ReadAllBytes(archivoXml)
            archivos.ArchivoPDF = File.ReadAllBytes(archivoPdf)
            Using memoria As New MemoryStream()
                Using zip As New ZipArchive(memoria, ZipArchiveMode.Create, True)
                    Using entrada As Stream = zip.CreateEntry(NombreArchivo & ".xml").Open()
                        entrada.Write(archivos.ArchivoXML, 0, archivos.ArchivoXML.Length)
                    End Using
                End Using
                archivos.ArchivoZIP = memoria.ToArray()
            End Using
            Using sha As SHA256 = SHA256.Create()
                archivos.vcFirmaDigitalHash = Convert.ToBase64String(sha.ComputeHash(archivos.ArchivoXML))
            End Using
            Return archivos
        End Function

        ''' <summary>The file in the folder of the setting (relative to the program), created when missing.</summary>
        Friend Shared Function Ruta(ByVal Clave As String, ByVal Archivo As String) As String
            Dim carpeta As String = If(ConfigurationManager.AppSettings(Clave), "")
            carpeta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, carpeta.Replace("\"c, Path.DirectorySeparatorChar))
            Directory.CreateDirectory(carpeta)
            Return Path.Combine(carpeta, Archivo)
        End Function

    End Class

    Public Class GenerarPDF

        ''' <summary>
        ''' Writes NombreArchivo.pdf in the "PDF" folder: one page per 60 lines with the header
        ''' fields of the document and then its lines.
        ''' </summary>
        Public Sub fnGeneraPDF(ByVal NombreArchivo As String, ByVal ds As DataSet)
            Dim lineas As New List(Of String)
            For Each tabla As DataTable In ds.Tables
                For Each fila As DataRow In tabla.Rows
                    For Each columna As DataColumn In tabla.Columns
                        If Not IsDBNull(fila(columna)) AndAlso CStr(fila(columna)) <> "" Then lineas.Add(columna.ColumnName & ": " & CStr(fila(columna)))
                    Next
                    lineas.Add("")
                Next
            Next
            File.WriteAllBytes(GenerarXML.Ruta("PDF", NombreArchivo & ".pdf"), Pdf(lineas))
        End Sub

        ' A plain PDF 1.4 file: Helvetica text in WinAnsi (Latin-1) encoding.
        Private Shared Function Pdf(ByVal lineas As List(Of String)) As Byte()
            Dim latin1 As Encoding = Encoding.GetEncoding(28591)
            Dim objetos As New List(Of String)
            Dim paginas As New List(Of List(Of String))
            For i As Integer = 0 To Math.Max(lineas.Count - 1, 0) Step 60
                paginas.Add(lineas.GetRange(i, Math.Min(60, lineas.Count - i)))
            Next
            objetos.Add("<< /Type /Catalog /Pages 2 0 R >>")
            Dim hijos As New StringBuilder()
            For p As Integer = 0 To paginas.Count - 1
                hijos.Append(4 + p * 2).Append(" 0 R ")
            Next
            objetos.Add("<< /Type /Pages /Kids [" & hijos.ToString() & "] /Count " & paginas.Count & " >>")
            objetos.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            For p As Integer = 0 To paginas.Count - 1
                Dim texto As New StringBuilder("BT /F1 9 Tf 11 TL 40 800 Td")
                For Each linea As String In paginas(p)
                    texto.Append(" (").Append(linea.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")).Append(") '")
                Next
                texto.Append(" ET")
                objetos.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + p * 2) & " 0 R >>")
                objetos.Add("<< /Length " & latin1.GetByteCount(texto.ToString()) & " >>" & vbLf & "stream" & vbLf & texto.ToString() & vbLf & "endstream")
            Next
            Dim salida As New StringBuilder("%PDF-1.4" & vbLf)
            Dim posiciones As New List(Of Integer)
            For i As Integer = 0 To objetos.Count - 1
                posiciones.Add(latin1.GetByteCount(salida.ToString()))
                salida.Append(i + 1).Append(" 0 obj" & vbLf).Append(objetos(i)).Append(vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = latin1.GetByteCount(salida.ToString())
            salida.Append("xref" & vbLf & "0 " & (objetos.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each posicion As Integer In posiciones
                salida.Append(posicion.ToString("0000000000")).Append(" 00000 n " & vbLf)
            Next
            salida.Append("trailer" & vbLf & "<< /Size " & (objetos.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
            Return latin1.GetBytes(salida.ToString())
        End Function

    End Class

End Namespace

Namespace Utilitarios

    ''' <summary>The PDF generator of the Utilitarios package (the documents build their PDF through SPM.GenerarPDF).</summary>
    Public Class GenerarPDF
    End Class

    Public Class Serializar

        ''' <summary>The object's public properties as JSON text.</summary>
        Public Function ConvertToJson(ByVal Objeto As Object) As String
            Return New Web.Script.Serialization.JavaScriptSerializer().Serialize(Objeto)
        End Function

    End Class

End Namespace
