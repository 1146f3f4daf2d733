' Reads the first worksheet of an Excel workbook through Office interop and turns its rows into
' DataTables: parameter rows keyed by SKU and store, date/store rows with amount columns, and
' product-count lines with zone data. Each function starts its own Excel instance and opens the
' file read-only. It walks down the sheet until column A is empty, then quits Excel before
' returning or rethrowing. Three of the functions track the column being read in campo_actual, so
' a bad cell is reported by row and column. The inventory import also resolves each zone through
' Zonas_DAO.Obtener and can merge repeated product codes into one row.
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports Utilitarios.EnvioCorreos

Imports System.Net.Mime.MediaTypeNames

Partial Public Class Excel_DAO
    ''' <summary>
    ''' Reads columns A to F from row 2 onward, one DataTable row per sheet row. Row 1 is never read
    ''' because fila starts at 1 and is incremented before the first read. The min and max integer
    ''' columns are declared but left DBNull here; min1 and max1 carry the raw cell values as
    ''' strings.
    ''' </summary>
    Public Shared Function importacionParametrosTRF(NombreArchivo As String) As DataTable

        Dim dt As New DataTable()
        Dim column As New DataColumn()
        Dim fila As Integer
        Dim xlApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Try

            dt.Columns.Add("ok", GetType(Boolean))
            dt.Columns.Add("sku", GetType(String))
            dt.Columns.Add("local", GetType(String))
            dt.Columns.Add("metodo", GetType(String))
            dt.Columns.Add("min1", GetType(String))
            dt.Columns.Add("max1", GetType(String))
            dt.Columns.Add("min", GetType(Integer))
            dt.Columns.Add("max", GetType(Integer))
            dt.Columns.Add("observaciones", GetType(String))
            dt.AcceptChanges()
            '****************************************
            xlApp = New Microsoft.Office.Interop.Excel.Application
            Dim xlWorkbooks As Microsoft.Office.Interop.Excel.Workbooks = xlApp.Workbooks
            ' The third argument opens the workbook read-only, so the file is only read and never
            ' saved back.
            xlWorkbooks.Open(NombreArchivo, DBNull.Value, True)
            ' The Excel instance was created just above, so workbook 1 is the file just opened;
            ' only its first sheet is read.
            Dim xlSheet = CType(xlWorkbooks(1).Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            Dim flag_continuar As Boolean
            flag_continuar = True
            fila = 1
            While (flag_continuar)
                fila = fila + 1
                ' The first blank cell in column A ends the import, so any rows after a gap are
                ' ignored.
                If xlSheet.Range("A" & fila).Value = Nothing Then
                    Exit While
                End If
                Dim dr As DataRow = dt.NewRow()
                Dim local As String
                local = xlSheet.Range("B" & fila).Value
                dr("ok") = True
                ' Column A was checked as non-empty just above, so ToString has a value; codes are
                ' stored upper-cased for matching.
                dr("sku") = xlSheet.Range("A" & fila).Value.ToString.ToUpper
                ' Three-character store codes get a leading zero, except "999": "123" becomes
                ' "0123", while "999" and "45" stay as they are. Len of an empty cell is 0, so a
                ' blank store passes through unchanged.
                dr("local") = IIf(Len(local) = 3 And local <> "999", "0" & local, local)
                dr("metodo") = xlSheet.Range("C" & fila).Value
                dr("min1") = xlSheet.Range("D" & fila).Value
                dr("max1") = xlSheet.Range("E" & fila).Value
                dr("observaciones") = xlSheet.Range("F" & fila).Value
                dt.Rows.Add(dr)
            End While


            xlSheet = Nothing
            xlWorkbooks = Nothing
            ' Quitting ends the Excel process this call started; without it a hidden Excel
            ' instance would stay running after each import.
            xlApp.Quit()
            '****************************************
        Catch ex As Exception
            ' Excel is shut down on failure too. Only the message is carried into the new
            ' exception, so the original exception type and stack trace are not kept.
            If xlApp IsNot Nothing Then xlApp.Quit()
            Throw New Exception(ex.Message)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Reads a date, an integer store id and two decimal amounts from columns A to D, starting at
    ''' row 2.
    ''' </summary>
    Public Shared Function importarReposicionesLocalCuota(NombreArchivo As String) As DataTable

        Dim dt As New DataTable()
        Dim column As New DataColumn()
        ' Holds the name of the column being read so the Catch block can say which field failed.
        Dim campo_actual As String
        campo_actual = "FECHA"
        Dim fila As Integer
        fila = 0
        Dim xlApp As Microsoft.Office.Interop.Excel.Application = Nothing

        Try

            dt.Columns.Add("FECHA", GetType(Date))
            dt.Columns.Add("IDLOCAL", GetType(Integer))
            dt.Columns.Add("IMPORTE", GetType(Decimal))
            dt.Columns.Add("CONTRIBUCION", GetType(Decimal))

            dt.AcceptChanges()
            '****************************************

            xlApp = New Microsoft.Office.Interop.Excel.Application
            Dim xlWorkbooks As Microsoft.Office.Interop.Excel.Workbooks = xlApp.Workbooks
            xlWorkbooks.Open(NombreArchivo, DBNull.Value, True)
            Dim xlSheet = CType(xlWorkbooks(1).Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            Dim flag_continuar As Boolean
            flag_continuar = True
            While (flag_continuar)
                fila = fila + 1
                ' Row 1 is skipped as a header; fila is already 1 on the first pass.
                If fila = 1 Then
                    Continue While
                End If
                Dim dr As DataRow = dt.NewRow()
                ' Reset before the blank check, so a failure while testing column A is reported as
                ' FECHA.
                campo_actual = "FECHA"
                If xlSheet.Range("A" & fila).Value = Nothing Then
                    Exit While
                End If

                ' Cell values are converted to the typed columns when assigned, and a value that
                ' does not convert throws. For example, text "abc" in column C on row 5 fails
                ' after campo_actual is set to IMPORTE, giving "La fila 5 de la columna IMPORTE
                ' ...".
                dr("FECHA") = xlSheet.Range("A" & fila).Value
                campo_actual = "IDLOCAL"
                dr("IDLOCAL") = xlSheet.Range("B" & fila).Value
                campo_actual = "IMPORTE"
                dr("IMPORTE") = xlSheet.Range("C" & fila).Value
                campo_actual = "CONTRIBUCION"
                dr("CONTRIBUCION") = xlSheet.Range("D" & fila).Value
                dt.Rows.Add(dr)
            End While


            xlSheet = Nothing
            xlWorkbooks = Nothing
            xlApp.Quit()
            '****************************************
        Catch ex As Exception
            If xlApp IsNot Nothing Then xlApp.Quit()
            ' Every exception in the block gets this message, including a failure to start Excel
            ' or open the file; that case reports row 0 and column FECHA.
            Throw New Exception("La fila " & fila & " de la columna " & campo_actual & " del archivo seleccionado tiene un dato con formato inválido.")
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Same pattern as the function above, but with six decimal amounts in columns C to H after the
    ''' date in A and the store in B.
    ''' </summary>
    Public Shared Function importarReposicionesLocalCuotaMarcas(NombreArchivo As String) As DataTable
        '******************************************************************
        ' Func       : importarReposicionesLocalCuotaMarcas
        ' Desc       : importar reposiciones por marcas
        '******************************************************************

        Dim dt As New DataTable()
        Dim column As New DataColumn()
        Dim campo_actual As String
        campo_actual = "FECHA"
        Dim fila As Integer
        fila = 0
        Dim xlApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Try

            dt.Columns.Add("FECHA", GetType(Date))
            dt.Columns.Add("IDLOCAL", GetType(Integer))
            ' Sheet columns map in order: C to MCH, D to FINA, E to EXIT, F to MILK, G to BLUES, H
            ' to KORDA.
            dt.Columns.Add("MCH", GetType(Decimal))
            dt.Columns.Add("FINA", GetType(Decimal))
            dt.Columns.Add("EXIT", GetType(Decimal))
            dt.Columns.Add("MILK", GetType(Decimal))
            dt.Columns.Add("BLUES", GetType(Decimal))
            dt.Columns.Add("KORDA", GetType(Decimal))

            dt.AcceptChanges()
            '****************************************

            xlApp = New Microsoft.Office.Interop.Excel.Application
            Dim xlWorkbooks As Microsoft.Office.Interop.Excel.Workbooks = xlApp.Workbooks
            xlWorkbooks.Open(NombreArchivo, DBNull.Value, True)
            Dim xlSheet = CType(xlWorkbooks(1).Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            Dim flag_continuar As Boolean

            flag_continuar = True
            While (flag_continuar)
                fila = fila + 1
                '-- verifica si salta linea
                If fila = 1 Then
                    Continue While
                End If

                Dim dr As DataRow = dt.NewRow()
                campo_actual = "FECHA"
                '-- salida del bucle
                If xlSheet.Range("A" & fila).Value = Nothing Then
                    Exit While
                End If

                ' campo_actual is updated before each read, so an error in column G on row 3 is
                ' reported as "La fila 3 de la columna BLUES".
                dr("FECHA") = xlSheet.Range("A" & fila).Value
                campo_actual = "IDLOCAL"
                dr("IDLOCAL") = xlSheet.Range("B" & fila).Value
                campo_actual = "MCH"
                dr("MCH") = xlSheet.Range("C" & fila).Value
                campo_actual = "FINA"
                dr("FINA") = xlSheet.Range("D" & fila).Value
                campo_actual = "EXIT"
                dr("EXIT") = xlSheet.Range("E" & fila).Value
                campo_actual = "MILK"
                dr("MILK") = xlSheet.Range("F" & fila).Value
                campo_actual = "BLUES"
                dr("BLUES") = xlSheet.Range("G" & fila).Value
                campo_actual = "KORDA"
                dr("KORDA") = xlSheet.Range("H" & fila).Value
                dt.Rows.Add(dr)
            End While


            xlSheet = Nothing
            xlWorkbooks = Nothing
            xlApp.Quit()
            '****************************************
        Catch ex As Exception
            If xlApp IsNot Nothing Then xlApp.Quit()
            ' Excel is quit before the exception is raised so no instance is left running; the
            ' original exception is replaced by this positional message.
            Throw New Exception("La fila " & fila & " de la columna " & campo_actual & " del archivo seleccionado tiene un dato con formato inválido.")
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Reads product lines from row 1 onward (no header row), with columns A to H. When
    ''' flag_suma_cantidades is "S" (the default), repeated product codes are merged into one row
    ''' whose quantity is the sum.
    ''' </summary>
    Public Shared Function ImportacionTomaInventario(NombreArchivo As String, Optional flag_suma_cantidades As String = "S") As DataTable

        Dim dt As New DataTable()
        Dim column As New DataColumn()
        Dim campo_actual As String
        campo_actual = "A"
        Dim fila As Integer
        fila = 1
        ' Declared without a value; the outer Finally clears the reference whether the function
        ' returns or throws.
        Dim xlApp As Microsoft.Office.Interop.Excel.Application
        '* Aqui inicia el programa principal
        Try
            Dim nid_zona As Integer
            Dim nzona As String
            Dim cantidad As Decimal
            Dim codigos_producto As String
            Dim codigo_producto_excel As String
            Dim flag_continuar As Boolean
            Dim nprecio_unitario As Decimal
            Dim ndescuento As Decimal
            Dim ncosto_movimiento As Decimal
            Dim ncosto_movimientod As Decimal
            Dim ncodigo_producto_conversion As String

            '*definimos las filas y columnas del datatable
            Dim drs2() As System.Data.DataRow
            Try

                ' Many of these columns are never read from the sheet and only receive fixed
                ' defaults below. Their names and captions form the table shape that callers of
                ' this function receive.
                column = New DataColumn()
                column.DataType = System.Type.GetType("System.Boolean")
                column.ColumnName = "ok"
                column.Caption = "Ok"
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = System.Type.GetType("System.String")
                column.ColumnName = "codigo_producto"
                column.Caption = "Codigo"
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = System.Type.GetType("System.Decimal")
                column.ColumnName = "cantidad"
                column.Caption = "Cant."
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = System.Type.GetType("System.Int64")
                column.ColumnName = "idzona"
                column.Caption = "IdZona"
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = System.Type.GetType("System.String")
                column.ColumnName = "zona"
                column.Caption = "Zona"
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = System.Type.GetType("System.String")
                column.ColumnName = "producto"
                column.Caption = "Descripcion"
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = System.Type.GetType("System.String")
                column.ColumnName = "codigo_unimed"
                column.Caption = "Cod. U.M."
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = System.Type.GetType("System.Decimal")
                column.ColumnName = "precio_unitario"
                column.Caption = "Precio Unit."
                dt.Columns.Add(column)

                column = New DataColumn()
                column.DataType = System.Type.GetType("System.Decimal")
                column.ColumnName = "porc_descuento"
                column.Caption = "% Dscto"
                dt.Columns.Add(column)

                dt.Columns.Add("costo_movimiento", GetType(Decimal))

                dt.Columns.Add("costo_movimientod", GetType(Decimal))

                dt.Columns.Add("codigo_producto_conversion", GetType(String))

                column = New DataColumn()
                column.DataType = System.Type.GetType("System.Int64")
                column.ColumnName = "codigo_detalle"
                column.Caption = "Cod. Det."
                dt.Columns.Add(column)

                dt.Columns.Add("codigo_padre", GetType(String))
                dt.Columns.Add("idorden", GetType(Integer))
                dt.Columns.Add("idrequerimiento", GetType(Integer))
                dt.Columns.Add("precio_venta", GetType(Decimal))
                dt.Columns.Add("idmaquinaria", GetType(Integer))
                dt.Columns.Add("glosa_detalle", GetType(String))
                dt.Columns.Add("partida", GetType(String))
                dt.Columns.Add("stock_fecha", GetType(String))
                dt.Columns.Add("flag_inafecto", GetType(String))

                dt.AcceptChanges()
                '* inicia codigo excel

                '*definimos el libro
                xlApp = New Microsoft.Office.Interop.Excel.Application
                '*Definimos el Workbook
                Dim xlWorkbooks As Microsoft.Office.Interop.Excel.Workbooks = xlApp.Workbooks

                '*definimos la hoja de excel a utilizar
                '*llenamos el objeto worksheet con el libro y la hoja de excel usada
                xlWorkbooks.Open(NombreArchivo, DBNull.Value, True)

                Dim xlSheet = CType(xlWorkbooks(1).Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

                flag_continuar = True
                While (flag_continuar)
                    ' The late-bound cell value is converted to String, so a numeric code in
                    ' column A becomes its text form. An empty cell gives Nothing, which ends the
                    ' loop below.
                    codigo_producto_excel = xlSheet.Range("A" & fila).Value

                    If Not String.IsNullOrEmpty(codigo_producto_excel) Then
                        campo_actual = "B"

                        ' A blank quantity counts as 1, not 0.
                        If IsNothing(xlSheet.Range("B" & fila).Value) Then
                            cantidad = 1
                        Else
                            cantidad = xlSheet.Range("B" & fila).Value
                        End If

                        campo_actual = "C"

                        ' A blank zone becomes 0. Any exception from the zone lookup is reported
                        ' as a format error in column C, because campo_actual is still "C".
                        If IsNothing(xlSheet.Range("C" & fila).Value) Then
                            nid_zona = 0
                        Else
                            nid_zona = xlSheet.Range("C" & fila).Value
                            Dim oZona As Zonas_BE = Zonas_DAO.Obtener(nid_zona)
                            nzona = oZona.Zona
                        End If
                        campo_actual = "D"
                        If IsNothing(xlSheet.Range("D" & fila).Value) Then
                            nprecio_unitario = 0
                        Else
                            nprecio_unitario = xlSheet.Range("D" & fila).Value
                        End If
                        campo_actual = "E"
                        If IsNothing(xlSheet.Range("E" & fila).Value) Then
                            ndescuento = 0
                        Else
                            ndescuento = xlSheet.Range("E" & fila).Value
                        End If
                        campo_actual = "F"
                        If IsNothing(xlSheet.Range("F" & fila).Value) Then
                            ncosto_movimiento = 0
                        Else
                            ncosto_movimiento = xlSheet.Range("F" & fila).Value
                        End If
                        campo_actual = "G"
                        If IsNothing(xlSheet.Range("G" & fila).Value) Then
                            ncosto_movimientod = 0
                        Else
                            ncosto_movimientod = xlSheet.Range("G" & fila).Value
                        End If
                        campo_actual = "H"
                        If IsNothing(xlSheet.Range("H" & fila).Value) Then
                            ' A blank conversion code is stored as an empty string rather than
                            ' DBNull.
                            ncodigo_producto_conversion = ""
                        Else
                            ncodigo_producto_conversion = xlSheet.Range("H" & fila).Value
                        End If

                        If flag_suma_cantidades = "S" Then
                            ' The code is built into a DataTable.Select filter. Single quotes are
                            ' replaced with spaces so they cannot end the quoted literal early.
                            drs2 = dt.Select("codigo_producto='" & Replace(codigo_producto_excel, "'", " ") & "'")

                        End If

                        If Not IsNothing(drs2) AndAlso drs2.Length > 0 Then
                            ' The quantity is added to the first matching row. For example, code X
                            ' on row 1 with quantity 2 and again on row 4 with a blank quantity
                            ' gives 2 + 1 = 3. Price and zone are overwritten with the later row's
                            ' values, while discount, costs and conversion code keep the first
                            ' row's values.
                            drs2(0)("cantidad") = IIf(IsDBNull(drs2(0)("cantidad")), 0, drs2(0)("cantidad")) + cantidad
                            drs2(0)("precio_unitario") = nprecio_unitario
                            drs2(0)("codigo_detalle") = 1
                            drs2(0)("idzona") = nid_zona
                            ' The zone is looked up again for the merged row, even when nid_zona
                            ' is 0.
                            Dim oZona As Zonas_BE = Zonas_DAO.Obtener(nid_zona)
                            drs2(0)("zona") = oZona.Zona

                        Else
                            ' New rows get explicit defaults for fields the sheet does not supply.
                            ' codigo_padre and flag_inafecto are not set and stay DBNull.
                            Dim dr As DataRow = dt.NewRow()
                            dr("codigo_producto") = codigo_producto_excel
                            dr("precio_unitario") = nprecio_unitario
                            dr("porc_descuento") = ndescuento
                            dr("cantidad") = cantidad
                            dr("producto") = ""
                            dr("codigo_unimed") = ""
                            dr("idzona") = CDbl(0)
                            dr("codigo_detalle") = 1
                            dr("idzona") = nid_zona
                            Dim oZona As Zonas_BE = Zonas_DAO.Obtener(nid_zona)
                            dr("zona") = oZona.Zona
                            dr("ok") = True
                            dr("costo_movimiento") = ncosto_movimiento
                            dr("costo_movimientod") = ncosto_movimientod
                            dr("codigo_producto_conversion") = ncodigo_producto_conversion
                            dr("idorden") = 0
                            dr("idrequerimiento") = 0
                            dr("precio_venta") = CDbl(0)
                            dr("idmaquinaria") = 0
                            dr("glosa_detalle") = ""
                            dr("partida") = ""
                            ' The column is a String, so the number 0 is stored as the text "0".
                            dr("stock_fecha") = 0

                            dt.Rows.Add(dr)

                        End If
                        ' The row counter only advances after a non-empty code, so fila also gives
                        ' the row number used in error messages.
                        fila = fila + 1

                    Else
                        flag_continuar = False
                    End If

                End While
                ' Marks every added or merged row as Unchanged, so callers see the table with no
                ' pending changes.
                dt.AcceptChanges()


                '* fin codigo excel
                '*liberamos la hoja de excel
                xlSheet = Nothing
                ' Workbooks are closed before quitting, which releases the file before Excel
                ' exits.
                xlWorkbooks.Close()
                xlApp.Quit()

                Return dt

            Catch ex As Exception
                If xlApp IsNot Nothing Then xlApp.Quit()
                ' Excel is quit if it was started, and any failure is reported by row and column
                ' letter (A to H) rather than by field name.
                Throw New Exception("La fila " & fila & " de la columna " & campo_actual & " del archivo seleccionado tiene un dato con formato inválido.")
            End Try
        Finally
            ' Runs after both the Return and the rethrow, dropping this method's reference to the
            ' Excel application object.
            xlApp = Nothing
        End Try
    End Function


End Class
