' Reads Excel workbooks through Office interop into ADO.NET DataTables. Each import function
' starts its own Excel instance and opens the file read-only. It then walks a fixed sheet row by
' row until a key column is empty, copying cells into a table whose columns are either declared in
' code or taken from the sheet's header row. A Finally block closes the workbooks and quits Excel
' whether reading succeeded or not. ListarTodos wraps failures in an exception that names the cell
' position, while importarVentas and ConsignacionTortevex return Nothing; Columna is a standalone
' letter-to-number helper.
Imports Microsoft.VisualBasic.CallType
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports TelviZo.BusinessEntities.Definiciones

Partial Public Class Excel_DAO

    ''' <summary>
    ''' Devuelve las filas de datos de la primera hoja del archivo de Excel
    ''' </summary>
    ''' <param name="NombreArchivo">Ruta al archivo de Excel</param>
    ''' <returns>DataTable con todas las filas encontradas en la primera hoja</returns>
    Public Shared Function ListarTodos(ByVal NombreArchivo As String, Optional ByVal flag_suma_cantidades As String = "S") As DataTable

        Dim Col As Microsoft.Office.Interop.Excel.Worksheet
        Dim objApp As Microsoft.Office.Interop.Excel.Application
        ' objBook is the application's Workbooks collection, not a single workbook, so closing it
        ' in Finally closes every workbook this Excel instance opened.
        Dim objBook As Microsoft.Office.Interop.Excel.Workbooks
        Dim dr() As Data.DataRow
        Dim tableS As New DataTable
        Dim column As New DataColumn
        Dim celda As String
        Dim iRow As Integer
        ' celda and iRow are updated while reading so the Catch block can report which cell was
        ' being read when a conversion failed; iRow starts at 1, so row 1 is read as data rather
        ' than as a header.
        celda = "A"
        iRow = 1

        Try
            column = New DataColumn
            'columa ok
            column.DataType = System.Type.GetType("System.Boolean")
            column.ColumnName = "ok"
            column.Caption = "Ok"
            tableS.Columns.Add(column)
            'columna codigo_producto
            column = New DataColumn
            column.DataType = System.Type.GetType("System.String")
            column.ColumnName = "codigo_producto"
            column.Caption = "Codigo"
            tableS.Columns.Add(column)
            'columna cantidad
            column = New DataColumn
            column.DataType = System.Type.GetType("System.Decimal")
            column.ColumnName = "cantidad"
            column.Caption = "Cant."
            tableS.Columns.Add(column)
            'columna producto
            column = New DataColumn
            column.DataType = System.Type.GetType("System.String")
            column.ColumnName = "producto"
            column.Caption = "Descripcion"
            tableS.Columns.Add(column)
            'columna codigo_unimed
            column = New DataColumn
            column.DataType = System.Type.GetType("System.String")
            column.ColumnName = "codigo_unimed"
            column.Caption = "Cod. U.M."
            tableS.Columns.Add(column)
            'columna precio_unitario
            column = New DataColumn
            column.DataType = System.Type.GetType("System.Decimal")
            column.ColumnName = "precio_unitario"
            column.Caption = "Precio Unit."
            tableS.Columns.Add(column)
            'columna porc_descuento
            column = New DataColumn
            column.DataType = System.Type.GetType("System.Decimal")
            column.ColumnName = "porc_descuento"
            column.Caption = "% Dscto"
            tableS.Columns.Add(column)
            tableS.Columns.Add("costo_movimiento", GetType(System.Decimal))
            tableS.Columns.Add("costo_movimientod", GetType(System.Decimal))
            tableS.Columns.Add("codigo_producto_conversion", GetType(System.String))
            'columna codigo_detalle
            column = New DataColumn
            column.DataType = System.Type.GetType("System.Int64")
            column.ColumnName = "codigo_detalle"
            column.Caption = "Cod. Det."
            tableS.Columns.Add(column)
            ' codigo_padre, unidad_medida, codigo_unimed_sunat, flag_inafecto and flag_no_kardex
            ' are never assigned below, so they stay DBNull in every row.
            tableS.Columns.Add("codigo_padre", GetType(System.String))
            tableS.Columns.Add("idorden", GetType(System.Int32))
            tableS.Columns.Add("idrequerimiento", GetType(System.Int32))
            tableS.Columns.Add("precio_venta", GetType(System.Decimal))
            tableS.Columns.Add("idmaquinaria", GetType(System.Int32))
            tableS.Columns.Add("glosa_detalle", GetType(System.String))
            tableS.Columns.Add("partida", GetType(System.String))
            tableS.Columns.Add("stock_fecha", GetType(System.String))
            tableS.Columns.Add("unidad_medida", GetType(System.String))
            tableS.Columns.Add("codigo_unimed_sunat", GetType(System.String))
            tableS.Columns.Add("flag_inafecto", GetType(System.String))
            tableS.Columns.Add("flag_no_kardex", GetType(System.String))
            tableS.AcceptChanges()

            ' A new Excel process is started on each call; the third argument of Open is ReadOnly
            ' = True, so the source file is not modified.
            objApp = New Microsoft.Office.Interop.Excel.Application
            objBook = objApp.Workbooks
            objBook.Open(NombreArchivo, [DBNull].Value, True)
            ' Only the first sheet of the first open workbook is read, which is the first sheet of
            ' the file just opened by this instance.
            Col = objBook.Item(1).Sheets(1)
            Dim flag As Boolean = True
            Dim codigo_producto As String
            Dim cantidad As Decimal
            Dim precio_unitario As Decimal
            Dim porcdscto As Decimal
            Dim costomov As Decimal
            Dim costomovd As Decimal
            Dim codigo_producto_conversion As String

            While flag
                ' The loop ends at the first row whose column A is empty, so rows after a gap are
                ' ignored; assigning the cell to a String turns a numeric code such as 1001 into
                ' "1001".
                codigo_producto = Col.Range("A" & iRow).Value
                If Not String.IsNullOrEmpty(codigo_producto) Then
                    ' An empty quantity counts as 1. An empty cell in C to F counts as 0 and in G as
                    ' "". A text value that cannot convert to Decimal raises the error below.
                    celda = "B" : cantidad = If(IsNothing(Col.Range("B" & iRow).Value()), 1, Col.Range("B" & iRow).Value())
                    celda = "C" : precio_unitario = If(IsDBNull(Col.Range("C" & iRow).Value()), 0, Col.Range("C" & iRow).Value())
                    celda = "D" : porcdscto = If(IsDBNull(Col.Range("D" & iRow).Value()), 0, Col.Range("D" & iRow).Value())
                    celda = "E" : costomov = If(IsDBNull(Col.Range("E" & iRow).Value()), 0, Col.Range("E" & iRow).Value())
                    celda = "F" : costomovd = If(IsDBNull(Col.Range("F" & iRow).Value()), 0, Col.Range("F" & iRow).Value())
                    celda = "G" : codigo_producto_conversion = If(IsNothing(Col.Range("G" & iRow).Value()), "", Col.Range("G" & iRow).Value())
                    Dim newRow As DataRow
                    ' With flag_suma_cantidades "S" (the default), rows with the same product code
                    ' are merged; with any other value dr is never assigned and stays Nothing, so
                    ' each sheet row becomes its own table row.
                    If flag_suma_cantidades = "S" Then
                        ' Apostrophes are replaced with spaces so a code cannot close the quoted
                        ' literal of the filter expression early.
                        dr = tableS.Select("codigo_producto='" + Replace(codigo_producto, "'", " ") + "'")
                    End If
                    'Si existe, se actualiza en la grilla. Caso contrario, se inserta en un nuevo row en la grilla.
                    If Not IsNothing(dr) AndAlso dr.Length > 0 Then
                        ' Merging adds the quantities and lets the later row's price and discount
                        ' win, while the costs and conversion code of the first row are kept.
                        ' Example: P1 qty 2 price 10 followed by P1 qty 3 price 12 gives one row
                        ' with cantidad 5 and precio_unitario 12.
                        dr(0)("cantidad") = IIf(IsDBNull(dr(0)("cantidad")), 0, dr(0)("cantidad")) + cantidad
                        dr(0)("precio_unitario") = precio_unitario
                        dr(0)("porc_descuento") = porcdscto
                    Else
                        newRow = tableS.NewRow
                        newRow("codigo_producto") = codigo_producto
                        newRow("precio_unitario") = precio_unitario
                        newRow("porc_descuento") = porcdscto
                        newRow("cantidad") = cantidad
                        newRow("producto") = ""
                        newRow("codigo_unimed") = ""
                        ' New rows get placeholder values: codigo_detalle 1, empty description and
                        ' unit code, zero order, requirement and machinery ids, and ok True;
                        ' stock_fecha is a String column, so it holds "0".
                        newRow("codigo_detalle") = 1

                        newRow("ok") = True
                        newRow("costo_movimiento") = costomov
                        newRow("costo_movimientod") = costomovd
                        newRow("codigo_producto_conversion") = codigo_producto_conversion

                        newRow("idorden") = 0
                        newRow("idrequerimiento") = 0
                        newRow("precio_venta") = 0.0
                        newRow("idmaquinaria") = 0
                        newRow("glosa_detalle") = ""
                        newRow("partida") = ""
                        newRow("stock_fecha") = 0
                        'se añade el producto a la grilla
                        tableS.Rows.Add(newRow)
                    End If
                    ' iRow only advances on non-empty rows, so the empty row that stops the loop
                    ' is never added.
                    iRow = iRow + 1
                Else
                    flag = False
                End If
            End While
            ' AcceptChanges marks every row Unchanged, so callers receive the loaded data without
            ' pending inserts.
            tableS.AcceptChanges()

            Col = Nothing
            Return tableS
        Catch ex As Exception
            ' The caught exception is kept as InnerException; the message names the current row
            ' and the last column letter stored in celda.
            Throw New Exception("La fila " & iRow & " de la columna " & celda & " del archivo seleccionado tiene un dato con formato inválido.", ex)
        Finally
            ' Runs after both success and failure; the Nothing checks cover the case where Excel
            ' could not be started, leaving objBook and objApp unassigned.
            If objBook IsNot Nothing Then objBook.Close()
            If objApp IsNot Nothing Then objApp.Quit()
            objApp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Imports a sheet whose layout comes from its own header row: row 1, columns A to X, gives the
    ''' column names, and each following row up to the first empty cell in column A becomes a
    ''' DataRow. The columns are added without a type, so they take the DataTable default of String.
    ''' Any exception yields Nothing instead of a partial table.
    ''' </summary>
    Public Shared Function importarVentas(ByVal NombreArchivo As String) As DataTable
        Dim tableS As New DataTable
        Dim column As New DataColumn
        Dim objApp As Microsoft.Office.Interop.Excel.Application
        Try
            objApp = New Microsoft.Office.Interop.Excel.Application
            Dim objSheets As Microsoft.Office.Interop.Excel.Workbooks
            Dim Col As Microsoft.Office.Interop.Excel.Worksheet
            objSheets = objApp.Workbooks
            objSheets.Open(NombreArchivo, [DBNull].Value, True)
            Col = objSheets.Item(1).Sheets(1)
            Dim i As Boolean = True
            Dim iRow As Integer = 1
            Dim iCol As Integer = 1
            Dim letra As String
            Dim valores As Array = System.Enum.GetValues(GetType(BusinessEntities.Definiciones.eMeses))
            While i
                ' The column letter is the name of the letras member whose value equals iCol; the
                ' header loop stops after the member named "X".
                letra = [Enum].GetName(GetType(letras), iCol)
                Dim nombreColumna As String = Col.Range(letra & 1).Value
                ' Header text is normalized by turning dots and spaces into underscores, removing
                ' slashes and percent signs, and lowercasing, e.g. "Precio Unit." becomes
                ' "precio_unit_"; an empty header cell reads as Nothing, Replace fails, and the
                ' method returns Nothing.
                nombreColumna = nombreColumna.Replace(".", "_")
                nombreColumna = nombreColumna.Replace(" ", "_")
                nombreColumna = nombreColumna.Replace(" ", "_")
                nombreColumna = nombreColumna.Replace("/", "")
                nombreColumna = nombreColumna.Replace("%", "")
                nombreColumna = nombreColumna.ToLower()

                ' Column T gets the "_referencia" suffix; Columns.Add throws on a duplicate name,
                ' which would make the method return Nothing.
                If letra = "T" Then
                    nombreColumna = nombreColumna & "_referencia"
                End If

                tableS.Columns.Add(nombreColumna)
                iCol = iCol + 1
                If letra = "X" Then
                    i = False
                End If
            End While

            i = True
            letra = ""
            iRow = 2
            While i
                iCol = 1
                Dim newRow As DataRow = tableS.NewRow
                ' Cells are read in the same letter order as the header pass, so table column n
                ' takes the value from sheet column n.
                For Each columnaActual As DataColumn In tableS.Columns
                    letra = [Enum].GetName(GetType(letras), iCol)
                    Dim xValor As Object = Col.Range(letra & iRow).Value
                    If letra = "A" Then
                        ' An empty column A cell ends the import, because Nothing compares equal
                        ' to "" in Visual Basic; the partly filled row is dropped since i is
                        ' already False when the Add check runs.
                        If xValor = "" Then
                            i = False
                            Exit For
                        End If
                    End If
                    newRow(columnaActual) = xValor
                    iCol = iCol + 1
                Next
                iRow = iRow + 1
                If i Then tableS.Rows.Add(newRow)
            End While
            Return tableS
        Catch ex As Exception
            Return Nothing
        Finally
            If objApp IsNot Nothing Then
                ' Closes every workbook of this Excel instance before quitting it, on both the
                ' success and failure paths.
                objApp.Workbooks.Close()
                objApp.Quit()
            End If
            objApp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts a column name to its 1-based number in base 26. A single letter gives its position
    ''' in the alphabet, and a two-letter name gives the first letter times 26 plus the second.
    ''' Example: "AB" gives 1*26 + 2 = 28, and "c" is uppercased first and gives 3. Characters after
    ''' the second are ignored.
    ''' </summary>
    Public Shared Function Columna(ByVal Nombre As String) As Int16
        Nombre = Nombre.ToUpper
        Dim letras As String
        Dim Suma As Int16 = 0
        If Nombre.Length > 1 Then
            letras = Nombre(0)
            Suma = Columna(letras) * 26
            letras = Nombre(1)
            Return Suma + Columna(letras)
        Else
            ' Offset from Asc("A"), so "A" gives 1 and "Z" gives 26; characters outside A–Z
            ' produce numbers outside that range.
            Return Asc(Nombre) - Asc("A") + 1
        End If
    End Function

    ''' <summary>
    ''' Reads a fixed-layout consignment sales report from the second sheet of the file. Rows 1 to 6
    ''' are skipped, and from row 7 onward columns A to P are read into typed locals until a row has
    ''' an empty column B. Any exception yields Nothing.
    ''' </summary>
    Public Shared Function ConsignacionTortevex(ByVal NombreArchivo As String) As DataTable
        Dim tableS As New DataTable
        Dim column As New DataColumn
        Dim objApp As Microsoft.Office.Interop.Excel.Application
        Try
            tableS.Columns.Add("fecha", GetType(String))
            tableS.Columns.Add("sucursal_tortevex", GetType(String))
            tableS.Columns.Add("sku", GetType(String))
            tableS.Columns.Add("descripcion_tortevex", GetType(String))
            tableS.Columns.Add("cantidad", GetType(Decimal))
            tableS.Columns.Add("venta_tortevex", GetType(Decimal))
            tableS.Columns.Add("dscto_item_tortevex", GetType(Decimal))
            tableS.Columns.Add("dscto_ticket_tortevex", GetType(Decimal))
            tableS.Columns.Add("dscto_total_tortevex", GetType(Decimal))
            tableS.Columns.Add("valor_venta", GetType(Decimal))
            tableS.Columns.Add("markup", GetType(Decimal))
            tableS.Columns.Add("tipodoc_tortevex", GetType(Integer))
            tableS.Columns.Add("caja_tortevex", GetType(Integer))
            tableS.Columns.Add("ticket_tortevex", GetType(Integer))
            tableS.Columns.Add("vendedor_tortevex", GetType(Integer))
            tableS.AcceptChanges()

            objApp = New Microsoft.Office.Interop.Excel.Application
            Dim objSheets As Microsoft.Office.Interop.Excel.Workbooks
            Dim Col As Microsoft.Office.Interop.Excel.Worksheet

            'Se abre el archivo seleccionado
            objSheets = objApp.Workbooks
            objSheets.Open(NombreArchivo, [DBNull].Value, True)
            'Se utiliza el libro 1, la hoja 2.
            Col = objSheets.Item(1).Sheets(2)
            Dim i As Boolean = True
            Dim iRow As Integer = 1
            Dim fecha As String
            Dim sucursal As String
            Dim caja As String
            Dim ticket As Integer
            Dim sku As String
            Dim desc As String
            Dim cant As Integer
            Dim vnt As Decimal
            Dim dsctoit As Decimal
            Dim dsctoticket As Decimal
            Dim dscto As Decimal
            Dim valvnt As Decimal
            Dim markup As Decimal
            Dim tipo As Integer
            Dim valorColumnaO As Integer
            Dim vendedor As Integer
            While i
                ' Rows 1 to 6 are skipped on every pass, while iRow still advances for them
                ' further down.
                If iRow > 6 Then
                    ' Cell values go into typed locals through Visual Basic implicit conversion:
                    ' empty cells become 0 for the numeric variables and Nothing for the strings,
                    ' cant is rounded to a whole number, and text that cannot convert throws, so
                    ' the method returns Nothing.
                    fecha = Col.Range("A" & iRow).Value
                    sucursal = Col.Range("B" & iRow).Value
                    caja = Col.Range("C" & iRow).Value
                    ticket = Col.Range("D" & iRow).Value
                    sku = Col.Range("E" & iRow).Value
                    desc = Col.Range("F" & iRow).Value
                    cant = Col.Range("G" & iRow).Value
                    vnt = Col.Range("H" & iRow).Value
                    dsctoit = Col.Range("I" & iRow).Value
                    dsctoticket = Col.Range("J" & iRow).Value
                    dscto = Col.Range("K" & iRow).Value
                    valvnt = Col.Range("L" & iRow).Value
                    markup = Col.Range("M" & iRow).Value
                    tipo = Col.Range("N" & iRow).Value
                    valorColumnaO = Col.Range("O" & iRow).Value
                    vendedor = Col.Range("P" & iRow).Value
                    ' An empty branch in column B marks the end of the data; a row with a branch
                    ' is kept even when its other cells are empty.
                    If Not String.IsNullOrEmpty(sucursal) Then
                        Dim newRow As DataRow = tableS.NewRow
                        newRow("fecha") = fecha
                        newRow("sucursal_tortevex") = sucursal
                        ' caja is read as text but stored in the Integer column caja_tortevex, so
                        ' the DataRow converts it on assignment.
                        newRow("caja_tortevex") = caja
                        newRow("ticket_tortevex") = ticket
                        ' The SKU is stored without leading or trailing spaces, while the other
                        ' text fields are stored exactly as read.
                        newRow("sku") = sku.Trim
                        newRow("descripcion_tortevex") = desc
                        newRow("cantidad") = cant
                        newRow("venta_tortevex") = vnt
                        newRow("dscto_item_tortevex") = dsctoit
                        newRow("dscto_ticket_tortevex") = dsctoticket
                        newRow("dscto_total_tortevex") = dscto
                        newRow("valor_venta") = valvnt
                        newRow("markup") = markup
                        newRow("tipodoc_tortevex") = tipo
                        newRow("vendedor_tortevex") = vendedor
                        tableS.Rows.Add(newRow)
                    Else
                        i = False
                    End If
                End If
                iRow = iRow + 1
            End While

            ' AcceptChanges leaves every imported row in the Unchanged state before the table is
            ' returned.
            tableS.AcceptChanges()
            Col = Nothing
            objSheets = Nothing
            Return tableS
        Catch ex As Exception
            ' Any failure, from starting Excel to converting a cell, returns Nothing rather than
            ' the rows read so far.
            Return Nothing
        Finally
            If objApp IsNot Nothing Then
                objApp.Workbooks.Close()
                objApp.Quit()
            End If
            objApp = Nothing
        End Try
    End Function
End Class
