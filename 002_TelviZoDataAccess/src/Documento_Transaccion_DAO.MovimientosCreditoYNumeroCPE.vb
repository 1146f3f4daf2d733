' Records the money movements that cancel documents and removes them again. It also deletes
' document details and headers by credit, and finds the stored ZIP and PDF files for a document.
' Nuevo_Movimiento audits each movement, numbers it per transaction id and sends all inserts as
' one SQL batch. Extorna_Movimiento deletes movements using the same columns those inserts fill.
' All database work runs on the transaction the caller passes and is limited to the company id
' read from the app settings. SetNumeroDocumento builds the series-number text that ObtenerCPE
' turns into file names.
#Region "Imports"

Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlServerCe

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities.Documento_Transaccion_BE
Imports TelviZo.DataAccess.Definiciones
Imports TelviZo.BusinessEntities.Definiciones
Imports Utilitarios.Fecha
Imports TelviZo.BusinessEntities
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.IO


#End Region

Partial Public Class Documento_Transaccion_DAO

    ''' <summary>
    ''' Returns True when BE is Nothing or empty, since no SQL is built. Returns False, before any
    ''' insert has run, as soon as an entry still has no audit id. Otherwise every entry's INSERT is
    ''' appended to one batch that runs once at the end, and True means the affected-row count
    ''' reached the number of entries.
    ''' </summary>
    Public Shared Function Nuevo_Movimiento(ByVal BE As List(Of MovimientoBE), ByVal Cheque As Integer, ByVal IdCompensacion As Integer, ByVal IdLiquidacion As Integer, ByVal IdFinanciamiento As Integer, ByVal Chequera As Boolean, ByVal transaction As DbTransaction, ByVal Secuencia As Integer, ByVal IdCredito As Integer) As Boolean
        Dim db As New SqlDatabase(Conexion)
        Dim dbCommand As DbCommand
        Dim Sql As String
        Dim cantidad_insert As Integer
        cantidad_insert = 0

        Dim movimiento_i As Integer = 0

        '# agrupar los insert de cabecera y detalle por idtransaccion
        Dim idtransaccion_c As Integer
        idtransaccion_c = 0
        Dim oDataReader As DbDataReader
        Dim parametros As New List(Of KeyValuePair(Of String, String))
        ' Passed to Util.SiguienteEnLote with each entry's transaction id, so the numbers handed
        ' out are tracked per id across the whole list.
        Dim ultimoMovimiento As New Dictionary(Of Integer, Integer)

        Try
            Sql = ""
            If Not IsNothing(BE) Then
                For Each d As MovimientoBE In BE
                    '# insertar auditoria a nivel de detalle del documento
                    If d.idauditoria = 0 Then
                        d.idauditoria = Auditoria_DAO.Nuevo("MOVIMIENTO_DOCUMENTO", transaction)
                    End If
                    If d.idauditoria > 0 Then
                        '# asignar auditoria al movimeinto de la tabla detalle cabecera
                        If Not Auditoria_DAO.Nuevo_Movimientos(d.idauditoria, Movimiento_Tipo.A, IIf(Cheque > 0, "CANCELACION CON UN EGRESO Nº " & Cheque, IIf(IdCompensacion > 0, "CANCELACION CON UNA COMPENSACION Nº " & IdCompensacion, IIf(IdLiquidacion > 0, "CANCELACION CON UNA LIQUIDACION Nº " & IdLiquidacion, "CANCELACION CON LETRA(S) POR PAGAR Nº " & IdFinanciamiento))), transaction) Then Return False

                        '# incrementar el movimiento por cada detalle de cabecera
                        cantidad_insert += 1

                        ' The stored maximum is read only when the id changes. If an id comes
                        ' back after another one, the number goes past the last one this batch
                        ' already gave it, as its inserts are still pending.
                        If idtransaccion_c <> d.idtransaccion Then
                            Dim sql_r As String
                            ' Reads the highest stored number through the caller's transaction, so
                            ' rows written earlier in that same transaction are counted. Example:
                            ' a stored maximum of 3 gives 4, and no rows gives 1.
                            sql_r = "SELECT TOP 1 movimiento FROM movimiento_documento WHERE idtransaccion='" & d.idtransaccion & "' ORDER BY movimiento DESC"
                            dbCommand = db.GetSqlStringCommand(sql_r)
                            dbCommand.CommandTimeout = 100000000
                            oDataReader = db.ExecuteReader(dbCommand, transaction)
                            Using oDataReader
                                If oDataReader.HasRows() Then
                                    While oDataReader.Read()
                                        movimiento_i = oDataReader("movimiento") + 1
                                    End While
                                Else
                                    movimiento_i = 1
                                End If
                            End Using
                            dbCommand.Dispose()
                            sql_r = ""
                            idtransaccion_c = d.idtransaccion
                        Else
                            ' Same id as the previous entry, so the count follows on from it. Two
                            ' entries for id 5 after a stored maximum of 3 get 4 and 5.
                            movimiento_i += 1
                        End If
                        movimiento_i = Util.SiguienteEnLote(ultimoMovimiento, d.idtransaccion, movimiento_i)

                        ' The counter makes each parameter name unique within the batch, as
                        ' @codigo_banco_1, @codigo_banco_2. All three parameters are added even
                        ' when a value is empty, in which case the SQL writes NULL for bank code
                        ' or account and that parameter is not referenced.
                        parametros.Add(New KeyValuePair(Of String, String)("@codigo_banco_" & cantidad_insert, "" & d.codigo_banco))
                        parametros.Add(New KeyValuePair(Of String, String)("@cuenta_banco_" & cantidad_insert, "" & d.cuenta_banco))
                        parametros.Add(New KeyValuePair(Of String, String)("@codigo_moneda_" & cantidad_insert, "" & d.codigo_moneda))

                        ' Secuencia is stored only when Chequera is True and cheque only when
                        ' nonzero. Each of the compensation, liquidation, financing and credit ids
                        ' is stored as NULL when zero. These values are the same for every entry,
                        ' while date, amounts, exchange data and flags come from the entry.
                        Sql &= "" _
                        & "INSERT INTO movimiento_documento (" _
                        & "idtransaccion,movimiento," _
                        & "codigo_banco,cuenta_banco,secuencia,cheque,fecha,importe," _
                        & "importe_mn,importe_me," _
                        & "tipo_cambio,dif_tc," _
                        & "codigo_moneda,idauditoria," _
                        & "idcompensacion," _
                        & "idliquidacion," _
                        & "idempresa," _
                        & "idfinanciamiento," _
                        & "idcredito," _
                        & "flag_detraccion,flag_fondo_garantia," _
                        & "redondeo" _
                        & ")" _
                        & "VALUES ('" _
                        & d.idtransaccion & "','" _
                        & movimiento_i & "'," _
                        & "" _
                        & IIf(d.codigo_banco = "", "NULL", "@codigo_banco_" & cantidad_insert) & "," _
                        & "" _
                        & IIf(d.cuenta_banco = "", "NULL", "@cuenta_banco_" & cantidad_insert) & "," _
                        & "" _
                        & IIf(Chequera = False, "NULL", "'" & Secuencia & "'") & "," _
                        & "" _
                        & IIf(Cheque = 0, "NULL", "'" & Cheque & "'") & "," _
                        & "'" _
                        & MiFecha(d.fecha.Date) & "','" _
                        & d.importe & "'," _
                        & "'" _
                        & d.importe_mn & "','" _
                        & d.importe_me & "'," _
                        & "'" _
                        & d.tipo_cambio & "','" _
                        & d.dif_tc & "'," _
                        & "" _
                        & "@codigo_moneda_" & cantidad_insert & ",'" _
                        & d.idauditoria & "'," _
                        & "" _
                        & IIf(IdCompensacion = 0, "NULL", "'" & IdCompensacion & "'") & "," _
                        & "" _
                        & IIf(IdLiquidacion = 0, "NULL", "'" & IdLiquidacion & "'") & "," _
                        & "'" _
                        & System.Configuration.ConfigurationManager.AppSettings.Item("idempresa") & "'," _
                        & "" _
                        & IIf(IdFinanciamiento = 0, "NULL", "'" & IdFinanciamiento & "'") & "," _
                        & "" _
                        & IIf(IdCredito = 0, "NULL", "'" & IdCredito & "'") & "," _
                        & "'" _
                        & d.flag_detraccion & "','" _
                        & d.flag_fondo_garantia & "'," _
                        & "'" _
                        & d.redondeo & "'" _
                        & "); "
                    Else
                        Return False
                    End If
                Next
            End If
            If Sql = "" Then Return True
            dbCommand = db.GetSqlStringCommand(Sql)
            dbCommand.CommandTimeout = 100000000
            For Each p As KeyValuePair(Of String, String) In parametros
                db.AddInParameter(dbCommand, p.Key, DbType.String, p.Value)
            Next
            ' The count covers every statement in the batch, so it is compared with the number of
            ' entries queued.
            Return db.ExecuteNonQuery(dbCommand, transaction) >= cantidad_insert
        Catch ex As Exception
            ' Callers receive a plain Exception holding only the original message. The transaction
            ' is not touched here and stays with the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Details are deleted first because the join needs their headers present to decide which
    ''' details belong to the company and credit. The WHERE on header columns means details without
    ''' a header are never matched. With IdCredito zero or less, every document of the company is
    ''' deleted. Returns True whenever no exception occurs, however many rows went.
    ''' </summary>
    Public Shared Function Extorna(ByVal IdCredito As Integer, ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(Conexion)
        Dim dbCommand As DbCommand
        Dim Sql As String = ""

        Try
            Sql = "DELETE FROM detalle_documento FROM detalle_documento a LEFT JOIN cabecera_documento b ON a.idtransaccion=b.idtransaccion WHERE b.idempresa='" & System.Configuration.ConfigurationManager.AppSettings.Item("idempresa") & "' "
            If IdCredito > 0 Then Sql &= "AND b.idcredito='" & IdCredito & "' "
            Sql &= "; "
            Sql &= "DELETE FROM cabecera_documento WHERE idempresa='" & System.Configuration.ConfigurationManager.AppSettings.Item("idempresa") & "' "
            If IdCredito > 0 Then Sql &= "AND idcredito='" & IdCredito & "' "
            Sql &= "; "
            dbCommand = db.GetSqlStringCommand(Sql)
            dbCommand.CommandTimeout = 100000000
            db.ExecuteNonQuery(dbCommand, transaction)
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds one DELETE per row and sends them all as one batch, so an empty Filas means no
    ''' database call. Each filter is added only when its argument is set, which mirrors how
    ''' Nuevo_Movimiento writes NULL for unset values.
    ''' </summary>
    Public Shared Function Extorna_Movimiento(ByVal Filas() As DataRow, ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia As Integer, ByVal Cheque As Integer, ByVal IdCompensacion As Integer, ByVal IdLiquidacion As Integer, ByVal IdFinanciamiento As Integer, ByVal Chequera As Boolean, ByVal transaction As DbTransaction, ByVal IdCredito As Integer) As Boolean
        Dim db As New SqlDatabase(Conexion)
        Dim dbCommand As DbCommand
        Dim Sql As String = ""
        Dim cantidad_delete As Integer = 0

        Try
            For Each f As DataRow In Filas
                cantidad_delete += 1
                ' The ISNULL comparison matches rows of this company as well as rows whose
                ' idempresa is NULL.
                Sql &= "" _
                & "DELETE FROM movimiento_documento " _
                & "WHERE idtransaccion='" & f("idtransaccion") & "' AND " _
                & "ISNULL(idempresa,'" & System.Configuration.ConfigurationManager.AppSettings.Item("idempresa") & "')='" & System.Configuration.ConfigurationManager.AppSettings.Item("idempresa") & "' "
                If Codigo_Banco <> "" Then Sql &= "AND codigo_banco=@codigo_banco "
                If Cuenta_Banco <> "" Then Sql &= "AND cuenta_banco=@cuenta_banco "
                ' Movements inserted with Chequera False have a NULL secuencia, so that case must
                ' match NULL rather than leave the column unfiltered.
                If Chequera Then Sql &= "AND secuencia='" & Secuencia & "' " Else Sql &= "AND secuencia IS NULL "
                If Cheque > 0 Then Sql &= "AND cheque='" & Cheque & "' "
                If IdCompensacion > 0 Then Sql &= "AND idcompensacion='" & IdCompensacion & "' "
                If IdLiquidacion > 0 Then Sql &= "AND idliquidacion='" & IdLiquidacion & "' "
                If IdFinanciamiento > 0 Then Sql &= "AND idfinanciamiento='" & IdFinanciamiento & "' "
                If IdCredito > 0 Then Sql &= "AND idcredito='" & IdCredito & "' "
                Sql &= "; "
            Next
            If Sql <> "" Then
                dbCommand = db.GetSqlStringCommand(Sql)
                dbCommand.CommandTimeout = 100000000
                ' Bank code and account are shared by every statement in the batch, so each
                ' parameter is added once.
                If Codigo_Banco <> "" Then db.AddInParameter(dbCommand, "@codigo_banco", DbType.String, Codigo_Banco)
                If Cuenta_Banco <> "" Then db.AddInParameter(dbCommand, "@cuenta_banco", DbType.String, Cuenta_Banco)
                db.ExecuteNonQuery(dbCommand, transaction)
                Return True
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds prefix, three-digit series, a dash and a seven-digit number. Example: "01", 1, 123
    ''' gives "F001-0000123".
    ''' </summary>
    Public Shared Function SetNumeroDocumento(ByVal Codigo_Documento_SUNAT As String, ByVal NroSerie As Integer, ByVal NroDocumento As Integer, ByVal Documento_Referencia As String) As String
        Dim Serie_SUNAT As String = Codigo_Documento_SUNAT
        Dim Serie_Cadena As String
        Serie_Cadena = String.Empty
        Select Case Serie_SUNAT
            Case "01"
                Serie_Cadena = "F"
            Case "03"
                Serie_Cadena = "B"
            Case "07"
                ' Codes "07" and "08" take the first letter of the reference, and anything but F
                ' becomes B. An empty reference makes Substring throw. Codes not listed keep an
                ' empty prefix, giving "001-0000123".
                Serie_Cadena = Documento_Referencia.Substring(0, 1)
                If (Serie_Cadena <> "F") Then
                    Serie_Cadena = "B"
                End If

            Case "08"
                Serie_Cadena = Documento_Referencia.Substring(0, 1)
                If (Serie_Cadena <> "F") Then
                    Serie_Cadena = "B"
                End If
            Case "RA"
                Serie_Cadena = "RA"
            Case "RC"
                Serie_Cadena = "RC"
        End Select

        Dim Documento_Referencia_Cadena As String

        Dim HDoc_BE As New HDocumentoBE
        Dim HDoc_DAO As New HDocumento_DAO
        Dim DDoc_BE As New DDocumentoBE
        Dim DDoc_DAO As New DDocumento_DAO

        ' The format strings only pad, so a series of 1234 stays "1234" and is not cut.
        Documento_Referencia_Cadena = Serie_Cadena + NroSerie.ToString("000") + "-" + NroDocumento.ToString("0000000")

        Return Documento_Referencia_Cadena
    End Function

    ''' <summary>
    ''' Looks for files named RucEmisor-code-number in the folders given by the ZIP and PDF
    ''' settings. Example: RucEmisor "123", code "01", series 1, number 123 gives
    ''' "123-01-F001-0000123.zip" and ".pdf". The list holds ZIP bytes, then PDF bytes, each only if
    ''' its file exists. With only the PDF present it sits at index 0, so position alone does not
    ''' tell the two apart.
    ''' </summary>
    Public Shared Function ObtenerCPE(ByVal BE As Documento_Transaccion_BE) As List(Of Byte())
        Dim Lista As New List(Of Byte())

        Dim Serie_SUNAT As String = BE.Codigo_Documento_SUNAT
        Dim Serie_Cadena As String
        Dim RucEmisor As String
        Dim pdfDescargado As Byte()
        Dim xmlDescargado As Byte()
        Dim rutaxml As String
        Dim rutapdf As String
        Dim ar As String

        Serie_Cadena = SetNumeroDocumento(BE.Codigo_Documento_SUNAT, BE.Numero_Serie, BE.Numero_Documento, BE.Documento_Referencia)

        xmlDescargado = Nothing
        pdfDescargado = Nothing
        RucEmisor = ConfigurationManager.AppSettings.Item("RucEmisor")
        ar = RucEmisor + "-" + Serie_SUNAT + "-" + Serie_Cadena
        ' The folder setting is trimmed before the name is appended, and a missing setting key
        ' makes ToString fail on Nothing.
        rutaxml = ConfigurationSettings.AppSettings.Item("ZIP").ToString.Trim + "\\" + ar & ".zip"
        rutapdf = ConfigurationSettings.AppSettings.Item("PDF").ToString.Trim + "\\" + ar & ".pdf"

        If File.Exists(rutaxml) Then
            xmlDescargado = File.ReadAllBytes(rutaxml)
            Lista.Add(xmlDescargado)
        End If

        If File.Exists(rutapdf) Then
            pdfDescargado = File.ReadAllBytes(rutapdf)
            Lista.Add(pdfDescargado)
        End If

        ' An empty list means neither file was found.
        Return Lista

    End Function

End Class
