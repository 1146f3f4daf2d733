' Turns the first worksheet of an Excel workbook into a DataTable whose columns depend on a
' template code from "1" to "4". The single shared function first builds the column set for that
' code. It then starts an Excel instance through COM Interop, opens the file and walks the sheet
' from row 2 downward, copying fixed cell letters into named columns until column A is blank. Date
' cells are normalised through Definiciones.MiFechaDDMMYYY from the business-entities namespace.
' On any failure Excel is shut down and the error is rethrown with the sheet row that was being
' read.
Imports TelviZo.BusinessEntities
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class Excel_DAO

    ''' <summary>
    ''' Returns the rows of the workbook at NombreArchivo as a DataTable shaped by tipo, with every
    ''' row already accepted, or throws an exception that names the failing row. A tipo outside "1"
    ''' to "4" adds no columns and runs no loop, so Excel is still opened and closed and an empty
    ''' table with no columns comes back.
    ''' </summary>
    Public Shared Function ImportarPlantillaTXD(ByVal NombreArchivo As String, ByVal tipo As String) As DataTable

        ' Stays unassigned until the Try creates it, so the Catch must test it for Nothing before
        ' calling Quit when a failure happens earlier, for example while adding columns.
        Dim excel_app As Excel.Application
        Dim dt As New DataTable()
        Dim dc As New DataColumn()
        Dim sheet As Excel.Worksheet
        ' Despite the name this is the sheet row number, not a column. It starts at 1 (the header
        ' row) and is incremented before each read, so the first data row read is 2. It is also
        ' the number reported in the error message.
        Dim starCol As Integer = 1
        Dim l_oExcelBooks As Excel.Workbooks

        Try

            ' Template "1" has 18 text columns. ID is not in the sheet and is filled with 0 for
            ' each row. The rest come from columns A to Q, though not in the order listed here
            ' (see the reading loop).
            If tipo = "1" Then
                ''LE COLUMN NAMES
                dt.Columns.Add("ID", GetType(String))
                dt.Columns.Add("PERIODO", GetType(String))
                dt.Columns.Add("COD_OESCHLE", GetType(String))
                dt.Columns.Add("DESRIPCION_PRODUCTO", GetType(String))
                dt.Columns.Add("COD_OESCHLE_PADRE", GetType(String))
                dt.Columns.Add("DESCRIPCION_PRODUCTO_PADRE", GetType(String))
                dt.Columns.Add("MARCA", GetType(String))
                dt.Columns.Add("TEMPORADA_TXD", GetType(String))
                dt.Columns.Add("ESTADO_PRODUCTO", GetType(String))
                dt.Columns.Add("COD_LOCAL", GetType(String))
                dt.Columns.Add("DESCRIPCION_LOCAL", GetType(String))
                dt.Columns.Add("ESTADO_LOCAL", GetType(String))
                dt.Columns.Add("TIPO_LOCAL", GetType(String))
                dt.Columns.Add("REGION", GetType(String))
                dt.Columns.Add("VTA_PERIODO_S", GetType(String))
                dt.Columns.Add("VTA_PERIODO_UNID", GetType(String))
                dt.Columns.Add("INVENTARIO_S", GetType(String))
                dt.Columns.Add("INVENTARIO_UNID", GetType(String))
            End If


            If tipo = "2" Then

                dt.Columns.Add("CODIGO_PRODUCTO", GetType(String))
                ' This is the only non-string column in any template. The loop converts the cell
                ' with Convert.ToInt32, so a non-numeric cell in column B fails the whole import.
                dt.Columns.Add("IDPERSONA", GetType(Integer))
                dt.Columns.Add("RUC", GetType(String))
                dt.Columns.Add("SKU_TXD", GetType(String))
                dt.Columns.Add("TEMPORADA_TXD", GetType(String))

            End If

            ' Template "3" has ID plus 58 columns read straight across from A to BF in the order
            ' they are added here. Inserting a column in the middle of this list means shifting
            ' every cell letter after it in the loop below.
            If tipo = "3" Then

                dt.Columns.Add("ID", GetType(String))
                dt.Columns.Add("FECHA", GetType(String))
                dt.Columns.Add("MARCA", GetType(String))
                dt.Columns.Add("RANGO", GetType(String))
                dt.Columns.Add("TEMPORADA", GetType(String))
                dt.Columns.Add("TIPONEGOCIACION", GetType(String))
                dt.Columns.Add("SUCURSAL", GetType(String))
                dt.Columns.Add("TIPOTIENDA", GetType(String))
                dt.Columns.Add("CODIGOAREA", GetType(String))
                dt.Columns.Add("NOMBREAREA", GetType(String))
                dt.Columns.Add("COSTOVENTAVCTUAL", GetType(String))
                dt.Columns.Add("COSTOVENTAHISTORICO", GetType(String))
                dt.Columns.Add("CODIGODEPARTAMENTO", GetType(String))
                dt.Columns.Add("CODIGOLINEA", GetType(String))
                dt.Columns.Add("CODIGOMARCA", GetType(String))
                dt.Columns.Add("MESESANTIGUEDAD", GetType(String))
                dt.Columns.Add("METACONTRIBUCION", GetType(String))
                dt.Columns.Add("METAVENTA", GetType(String))
                dt.Columns.Add("CODIGOMODELO", GetType(String))
                dt.Columns.Add("NOMBREMODELO", GetType(String))
                dt.Columns.Add("NROOC", GetType(String))
                dt.Columns.Add("PRECIOMASTERVARIACION", GetType(String))
                dt.Columns.Add("PRECIOVIGENTEVARIACION", GetType(String))
                dt.Columns.Add("CODIGOPROVEEDOR", GetType(String))
                dt.Columns.Add("NOMBREPROVEEDOR", GetType(String))
                dt.Columns.Add("CODIGORANGO", GetType(String))
                dt.Columns.Add("REBATESACTUAL", GetType(String))
                dt.Columns.Add("REBATESHISTORICO", GetType(String))
                dt.Columns.Add("COSTORECEPCION", GetType(String))
                dt.Columns.Add("COSTOSOLICITADO", GetType(String))
                dt.Columns.Add("CODIGOSUBLINEA", GetType(String))
                dt.Columns.Add("NOMBRESUBLINEA", GetType(String))
                dt.Columns.Add("CODIGOSUCURSAL", GetType(String))
                dt.Columns.Add("CODIGOVARIACION", GetType(String))
                dt.Columns.Add("NOMBREVARIACION", GetType(String))

                dt.Columns.Add("VENTA_SOLES", GetType(String))
                dt.Columns.Add("VENTAHSTSOLES", GetType(String))
                dt.Columns.Add("PORCVARVENTAHST", GetType(String))
                dt.Columns.Add("PORCVARVENTAMETA", GetType(String))
                dt.Columns.Add("VENTAUNID", GetType(String))
                dt.Columns.Add("VENTAUNIDHST", GetType(String))
                dt.Columns.Add("PORCVARVENTAUNDHST", GetType(String))
                dt.Columns.Add("PRECIOPROMSOLES", GetType(String))
                dt.Columns.Add("PRECIOPROMHSTSOLES", GetType(String))
                dt.Columns.Add("PRECIOMASTERPROM", GetType(String))
                dt.Columns.Add("PRECIOVIGENTEPROM", GetType(String))
                dt.Columns.Add("CONTRSOLES", GetType(String))
                dt.Columns.Add("CONTRHSTSOLES", GetType(String))
                dt.Columns.Add("PORCVARCONTRIBHST", GetType(String))
                dt.Columns.Add("PORCVARCONTRIBMETA", GetType(String))
                dt.Columns.Add("PORCGMACTUAL", GetType(String))
                dt.Columns.Add("PORCGMHST", GetType(String))
                dt.Columns.Add("PORCGMMETA", GetType(String))
                dt.Columns.Add("STOCKSOLES", GetType(String))
                dt.Columns.Add("STOCKUND", GetType(String))
                dt.Columns.Add("PORCSELLTHROUGH", GetType(String))
                dt.Columns.Add("UNIDSOLICITADAS", GetType(String))
                dt.Columns.Add("UNIDRECIBIDAS", GetType(String))
                dt.Columns.Add("PORCFILLRATE", GetType(String))


            End If

            ' Template "4" has 18 columns read from A to R in order. Only DATEINFO (column K) goes
            ' through the date conversion.
            If tipo = "4" Then
                dt.Columns.Add("UPC", GetType(String))
                dt.Columns.Add("SKU", GetType(String))
                dt.Columns.Add("ESTILO", GetType(String))
                dt.Columns.Add("DESCRIPCION_LARGA", GetType(String))
                dt.Columns.Add("SUBCLASE", GetType(String))
                dt.Columns.Add("DESC_SUBCLASE", GetType(String))
                dt.Columns.Add("MARCA", GetType(String))
                dt.Columns.Add("MODELO", GetType(String))
                dt.Columns.Add("NRO_LOCAL", GetType(String))
                dt.Columns.Add("LOCALINFO", GetType(String))
                dt.Columns.Add("DATEINFO", GetType(String))
                dt.Columns.Add("AMOUNT_OF_DATE", GetType(String))
                dt.Columns.Add("VENTA_UNIDADES", GetType(String))
                dt.Columns.Add("VENTA_SOLES", GetType(String))
                dt.Columns.Add("STOCK", GetType(String))
                dt.Columns.Add("OC_PENDIENTES", GetType(String))
                dt.Columns.Add("TRF_POR_RECIBIR", GetType(String))
                dt.Columns.Add("TRF_ENVIADAS", GetType(String))
            End If


            ' With no rows yet, this only settles the new schema. The second AcceptChanges, after
            ' reading, is the one that changes row states.
            dt.AcceptChanges()

            ''CREAR APLICACION
            excel_app = New Excel.Application
            ' This setting only affects workbooks saved by this instance. The file below is opened
            ' read-only and nothing is saved.
            excel_app.DefaultSaveFormat = Excel.XlFileFormat.xlOpenXMLWorkbook
            l_oExcelBooks = excel_app.Workbooks
            ' The third argument opens the workbook read-only, so the source file is not modified
            ' by this import.
            l_oExcelBooks.Open(NombreArchivo, DBNull.Value, True)
            ' Only the first sheet of the first workbook in this new Excel instance is read. Other
            ' sheets are ignored, so the data must be on the leftmost tab.
            sheet = l_oExcelBooks.Item(1).Sheets(1)

            ' This flag never changes. Each loop ends only through the Exit While on a blank
            ' column A.
            Dim fila As Boolean = True
            ' recorre la hoja 1
            If tipo = "1" Then
                ' Each pass reads one sheet row. The loop ends at the first row with an empty
                ' column A, so a blank row in the middle of the data drops every row below it
                ' without any error.
                While fila

                    starCol = starCol + 1
                    ' Column A is the stop marker for every template, so it must be filled on each
                    ' data row. For example, with data in rows 2 to 10 and row 11 blank, the loop
                    ' ends having added 9 rows.
                    If sheet.Range("A" & starCol).Value = Nothing Then Exit While
                    Dim row As DataRow

                    row = dt.NewRow()
                    ' ID is a String column, so the stored value is "0". No key is taken from the
                    ' sheet.
                    row("ID") = 0
                    ' The cell is converted to a DateTime and formatted with the current culture's
                    ' short date. It then goes through MiFechaDDMMYYY, after which any "00:00"
                    ' time part is removed, slashes become dashes and the text is trimmed. A
                    ' helper result shaped like "dd/mm/yyyy 00:00" ends up as "dd-mm-yyyy". A cell
                    ' that is not a date makes Convert.ToDateTime throw and aborts the import.
                    row("PERIODO") = Definiciones.MiFechaDDMMYYY(Convert.ToDateTime(sheet.Range("A" & starCol).Value).ToShortDateString).Replace("00:00", "").Replace("/", "-").Trim
                    row("COD_OESCHLE") = sheet.Range("B" & starCol).Value
                    row("DESRIPCION_PRODUCTO") = sheet.Range("C" & starCol).Value
                    row("COD_OESCHLE_PADRE") = sheet.Range("D" & starCol).Value
                    row("DESCRIPCION_PRODUCTO_PADRE") = sheet.Range("E" & starCol).Value
                    row("MARCA") = sheet.Range("F" & starCol).Value
                    ' TEMPORADA_TXD comes from column M, after the store columns G to L. The sheet
                    ' order is therefore A–F, G–L, M, N–Q, while the table lists this column
                    ' before ESTADO_PRODUCTO.
                    row("TEMPORADA_TXD") = sheet.Range("M" & starCol).Value
                    row("ESTADO_PRODUCTO") = sheet.Range("G" & starCol).Value
                    row("COD_LOCAL") = sheet.Range("H" & starCol).Value
                    row("DESCRIPCION_LOCAL") = sheet.Range("I" & starCol).Value
                    row("ESTADO_LOCAL") = sheet.Range("J" & starCol).Value
                    row("TIPO_LOCAL") = sheet.Range("K" & starCol).Value
                    row("REGION") = sheet.Range("L" & starCol).Value
                    row("VTA_PERIODO_S") = sheet.Range("N" & starCol).Value
                    row("VTA_PERIODO_UNID") = sheet.Range("O" & starCol).Value
                    row("INVENTARIO_S") = sheet.Range("P" & starCol).Value
                    row("INVENTARIO_UNID") = sheet.Range("Q" & starCol).Value
                    dt.Rows.Add(row)


                End While
            End If


            ' Template "2" has no date column and no ID. Columns A to E map one-to-one onto the
            ' table.
            If tipo = "2" Then
                While fila

                    starCol = starCol + 1
                    If sheet.Range("A" & starCol).Value = Nothing Then Exit While
                    Dim row As DataRow

                    row = dt.NewRow()
                    row("CODIGO_PRODUCTO") = sheet.Range("A" & starCol).Value
                    ' Cell values arrive as Object, and numeric cells usually come back as Double.
                    ' Convert.ToInt32 rounds a Double to the nearest integer with ties to even, so
                    ' 12.5 becomes 12 and 13.5 becomes 14.
                    row("IDPERSONA") = Convert.ToInt32(sheet.Range("B" & starCol).Value)
                    row("RUC") = sheet.Range("C" & starCol).Value
                    row("SKU_TXD") = sheet.Range("D" & starCol).Value
                    row("TEMPORADA_TXD") = sheet.Range("E" & starCol).Value
                    dt.Rows.Add(row)

                End While
            End If

            ''inicio Maestro
            If tipo = "3" Then
                ' This is the same row walk as template "1". FECHA in column A takes the date
                ' conversion and also acts as the stop marker.
                While fila

                    starCol = starCol + 1
                    If sheet.Range("A" & starCol).Value = Nothing Then Exit While
                    Dim row As DataRow

                    row = dt.NewRow()
                    ' As in template "1", ID is not read from the sheet and is stored as the text
                    ' "0".
                    row("ID") = 0
                    row("FECHA") = Definiciones.MiFechaDDMMYYY(Convert.ToDateTime(sheet.Range("A" & starCol).Value).ToShortDateString).Replace("00:00", "").Replace("/", "-").Trim
                    row("MARCA") = sheet.Range("B" & starCol).Value
                    row("RANGO") = sheet.Range("C" & starCol).Value
                    row("TEMPORADA") = sheet.Range("D" & starCol).Value
                    row("TIPONEGOCIACION") = sheet.Range("E" & starCol).Value
                    row("SUCURSAL") = sheet.Range("F" & starCol).Value
                    row("TIPOTIENDA") = sheet.Range("G" & starCol).Value
                    row("CODIGOAREA") = sheet.Range("H" & starCol).Value
                    row("NOMBREAREA") = sheet.Range("I" & starCol).Value
                    row("COSTOVENTAVCTUAL") = sheet.Range("J" & starCol).Value
                    row("COSTOVENTAHISTORICO") = sheet.Range("K" & starCol).Value
                    row("CODIGODEPARTAMENTO") = sheet.Range("L" & starCol).Value
                    row("CODIGOLINEA") = sheet.Range("M" & starCol).Value
                    row("CODIGOMARCA") = sheet.Range("N" & starCol).Value
                    row("MESESANTIGUEDAD") = sheet.Range("O" & starCol).Value
                    row("METACONTRIBUCION") = sheet.Range("P" & starCol).Value
                    row("METAVENTA") = sheet.Range("Q" & starCol).Value
                    row("CODIGOMODELO") = sheet.Range("R" & starCol).Value
                    row("NOMBREMODELO") = sheet.Range("S" & starCol).Value
                    row("NROOC") = sheet.Range("T" & starCol).Value
                    row("PRECIOMASTERVARIACION") = sheet.Range("U" & starCol).Value
                    row("PRECIOVIGENTEVARIACION") = sheet.Range("V" & starCol).Value
                    row("CODIGOPROVEEDOR") = sheet.Range("W" & starCol).Value
                    row("NOMBREPROVEEDOR") = sheet.Range("X" & starCol).Value
                    row("CODIGORANGO") = sheet.Range("Y" & starCol).Value
                    row("REBATESACTUAL") = sheet.Range("Z" & starCol).Value
                    row("REBATESHISTORICO") = sheet.Range("AA" & starCol).Value
                    row("COSTORECEPCION") = sheet.Range("AB" & starCol).Value
                    row("COSTOSOLICITADO") = sheet.Range("AC" & starCol).Value
                    row("CODIGOSUBLINEA") = sheet.Range("AD" & starCol).Value
                    row("NOMBRESUBLINEA") = sheet.Range("AE" & starCol).Value
                    row("CODIGOSUCURSAL") = sheet.Range("AF" & starCol).Value
                    row("CODIGOVARIACION") = sheet.Range("AG" & starCol).Value
                    row("NOMBREVARIACION") = sheet.Range("AH" & starCol).Value
                    row("VENTA_SOLES") = sheet.Range("AI" & starCol).Value
                    row("VENTAHSTSOLES") = sheet.Range("AJ" & starCol).Value
                    row("PORCVARVENTAHST") = sheet.Range("AK" & starCol).Value
                    row("PORCVARVENTAMETA") = sheet.Range("AL" & starCol).Value
                    row("VENTAUNID") = sheet.Range("AM" & starCol).Value
                    row("VENTAUNIDHST") = sheet.Range("AN" & starCol).Value
                    row("PORCVARVENTAUNDHST") = sheet.Range("AO" & starCol).Value
                    row("PRECIOPROMSOLES") = sheet.Range("AP" & starCol).Value
                    row("PRECIOPROMHSTSOLES") = sheet.Range("AQ" & starCol).Value
                    row("PRECIOMASTERPROM") = sheet.Range("AR" & starCol).Value
                    row("PRECIOVIGENTEPROM") = sheet.Range("AS" & starCol).Value
                    row("CONTRSOLES") = sheet.Range("AT" & starCol).Value
                    row("CONTRHSTSOLES") = sheet.Range("AU" & starCol).Value
                    row("PORCVARCONTRIBHST") = sheet.Range("AV" & starCol).Value
                    row("PORCVARCONTRIBMETA") = sheet.Range("AW" & starCol).Value
                    row("PORCGMACTUAL") = sheet.Range("AX" & starCol).Value
                    row("PORCGMHST") = sheet.Range("AY" & starCol).Value
                    row("PORCGMMETA") = sheet.Range("AZ" & starCol).Value
                    row("STOCKSOLES") = sheet.Range("BA" & starCol).Value
                    row("STOCKUND") = sheet.Range("BB" & starCol).Value
                    row("PORCSELLTHROUGH") = sheet.Range("BC" & starCol).Value
                    row("UNIDSOLICITADAS") = sheet.Range("BD" & starCol).Value
                    row("UNIDRECIBIDAS") = sheet.Range("BE" & starCol).Value
                    row("PORCFILLRATE") = sheet.Range("BF" & starCol).Value

                    dt.Rows.Add(row)


                End While
            End If
            ''FIN Maestro


            If tipo = "4" Then
                ' In this template column A holds the UPC, so a row without a UPC ends the read.
                While fila

                    starCol = starCol + 1
                    If sheet.Range("A" & starCol).Value = Nothing Then Exit While
                    Dim row As DataRow

                    row = dt.NewRow()
                    row("UPC") = sheet.Range("A" & starCol).Value
                    row("SKU") = sheet.Range("B" & starCol).Value
                    row("ESTILO") = sheet.Range("C" & starCol).Value
                    row("DESCRIPCION_LARGA") = sheet.Range("D" & starCol).Value
                    row("SUBCLASE") = sheet.Range("E" & starCol).Value
                    row("DESC_SUBCLASE") = sheet.Range("F" & starCol).Value
                    row("MARCA") = sheet.Range("G" & starCol).Value
                    row("MODELO") = sheet.Range("H" & starCol).Value
                    row("NRO_LOCAL") = sheet.Range("I" & starCol).Value
                    row("LOCALINFO") = sheet.Range("J" & starCol).Value
                    ' This is the same date normalisation as template "1", but taken from column
                    ' K. Column A is not converted here, so it can hold any non-blank value.
                    row("DATEINFO") = Definiciones.MiFechaDDMMYYY(Convert.ToDateTime(sheet.Range("K" & starCol).Value).ToShortDateString).Replace("00:00", "").Replace("/", "-").Trim
                    row("AMOUNT_OF_DATE") = sheet.Range("L" & starCol).Value
                    row("VENTA_UNIDADES") = sheet.Range("M" & starCol).Value
                    row("VENTA_SOLES") = sheet.Range("N" & starCol).Value
                    row("STOCK") = sheet.Range("O" & starCol).Value
                    row("OC_PENDIENTES") = sheet.Range("P" & starCol).Value
                    row("TRF_POR_RECIBIR") = sheet.Range("Q" & starCol).Value
                    row("TRF_ENVIADAS") = sheet.Range("R" & starCol).Value
                    dt.Rows.Add(row)


                End While
            End If

            ' Marks every added row Unchanged, so the returned table reports no pending inserts
            ' through RowState or GetChanges.
            dt.AcceptChanges()

            'LIBERANDO MEMORIA
            sheet = Nothing
            ' This is reached only when every row was read. The Catch below does the same shutdown
            ' on failure.
            excel_app.Quit()

        Catch ex As Exception
            ' Shuts Excel down on failure too, so a bad cell does not leave the instance opened by
            ' this call running.
            If excel_app IsNot Nothing Then excel_app.Quit()

            ' The new message is the original text followed directly by "Nro: línea: " and the
            ' sheet row. For example, a bad date in the third data row reports 4. A failure before
            ' reading starts, such as a file that cannot be opened, reports 1.
            Throw New Exception(ex.Message & "Nro: línea: " & starCol)

        Finally
            ' Drops this method's reference to the Excel object on both the success and the
            ' failure path.
            excel_app = Nothing
        End Try
        ' This is only reached when the Try completes, because the Catch always rethrows.
        Return dt
    End Function



End Class
