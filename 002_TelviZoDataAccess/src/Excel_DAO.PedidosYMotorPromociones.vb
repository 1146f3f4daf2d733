' Reads the first worksheet of an Excel workbook through Office interop and copies selected cells
' into a new DataTable, with one shared method for each sheet layout. Each method starts its own
' Excel instance and opens the file read-only. It walks rows up to the used-range row count, skips
' rows whose key cells are blank, and quits Excel before returning. The order reader is the
' exception: it treats columns M to Z as branches and emits one row per branch and product. The
' methods share no state.
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports Microsoft.Office.Interop
Imports Excel = Microsoft.Office.Interop.Excel



Partial Public Class Excel_DAO


    ''' <summary>
    ''' Builds one row per branch column and product row, so a sheet with three branch headers and
    ''' forty products yields up to 120 rows. Returns Nothing if any cell read or conversion fails,
    ''' so callers must check for Nothing before using the table.
    ''' </summary>
    Public Shared Function pedidosTortevex(ByVal NombreArchivo As String) As DataTable
        'carga los detalles del archivo excel
        Dim dt As New DataTable
        Dim ResultadosPosSaldo As DataColumn = New DataColumn()
        Dim obj_Application As Excel.Application
        Dim obj_WorkSheet As Excel.Worksheet
        Dim obj_WorkBooks As Excel.Workbooks
        Dim columnas() As String
        Dim FilaVacia As Boolean
        Dim columna As String
        Dim filas As Integer
        Dim FilaFinal As Integer
        Dim Cantidad As Integer
        Dim nombre_producto As String

        Try
            ' Quantity and the three money columns are Decimal, so each cell value stored here is
            ' converted when it is assigned to the row.
            dt.Columns.Add("sucursal_tortevex", GetType(String))
            dt.Columns.Add("sku", GetType(String))
            dt.Columns.Add("descripcion", GetType(String))
            dt.Columns.Add("cantidad", GetType(Decimal))
            dt.Columns.Add("precio_unitario", GetType(Decimal))
            dt.Columns.Add("precio_publico", GetType(Decimal))
            dt.Columns.Add("importe", GetType(Decimal))
            dt.AcceptChanges()
            ' A new Excel instance is created on every call. Quitting it on both the success and
            ' error paths keeps the process from staying open.
            obj_Application = New Microsoft.Office.Interop.Excel.Application
            obj_WorkBooks = obj_Application.Workbooks
            ' The third argument opens the workbook read-only, so the source file is never
            ' modified. Because the instance is new, Item(1) below is the workbook just opened.
            obj_WorkBooks.Open(NombreArchivo, DBNull.Value, True)
            obj_WorkSheet = obj_WorkBooks.Item(1).Sheets(1)
            Dim sku_pedido_tortevex As String
            Dim precio_unitario As Decimal
            Dim precio_publico As Decimal
            Dim precio_final As Decimal
            Dim sucursal_tortevex As String
            FilaVacia = True

            filas = 1
            ' Fourteen fixed branch columns are scanned; a branch placed past column Z is never
            ' read.
            columnas = "M,N,O,P,Q,R,S,T,U,V,W,X,Y,Z".Split(",")
            ' UsedRange.Rows.Count is a count of rows, which matches the last row number only when
            ' the used range starts at row 1.
            FilaFinal = obj_WorkSheet.UsedRange.Rows.Count
            ' The last ten used rows are excluded from the product scan. For example, 60 used rows
            ' gives a scan of rows 14 to 50. With 23 or fewer used rows, the loop below does not
            ' run and the table stays empty.
            FilaFinal = FilaFinal - 10

            For Each columna In columnas
                ' Row 13 holds the branch header for each column. An empty cell yields Nothing,
                ' which VB compares equal to "", so that column is skipped.
                sucursal_tortevex = obj_WorkSheet.Range(columna & 13).Value

                If sucursal_tortevex = "" Then
                Else
                    sucursal_tortevex = obj_WorkSheet.Range(columna & 13).Value
                    ' Only the first five characters of the header are kept as the branch code, so
                    ' "ABCDE Norte" becomes "ABCDE". A header shorter than five characters throws
                    ' here, and the whole method returns Nothing.
                    sucursal_tortevex = sucursal_tortevex.Substring(0, 5)
                    If sucursal_tortevex = "" Then
                    Else
                        ' Product rows start at row 14, directly under the branch header row.
                        For filas = 14 To FilaFinal
                            ' Column B is the SKU and decides whether the row is a product. Rows
                            ' with a blank SKU produce nothing for any branch.
                            sku_pedido_tortevex = obj_WorkSheet.Range("B" & filas).Value
                            If sku_pedido_tortevex = "" Then
                            Else
                                nombre_producto = obj_WorkSheet.Range("C" & filas).Value
                                precio_unitario = obj_WorkSheet.Range("H" & filas).Value

                                precio_final = obj_WorkSheet.Range("I" & filas).Value
                                precio_publico = obj_WorkSheet.Range("L" & filas).Value
                                ' A blank quantity cell converts to 0, and the row is still added
                                ' with quantity 0. A fractional value is rounded to a whole
                                ' Integer. Text that isn't numeric throws and makes the method
                                ' return Nothing.
                                Cantidad = obj_WorkSheet.Range(columna & filas).Value

                                Dim row As DataRow

                                row = dt.NewRow()
                                row("sku") = sku_pedido_tortevex.Trim
                                row("descripcion") = nombre_producto
                                row("cantidad") = Cantidad
                                row("sucursal_tortevex") = sucursal_tortevex
                                row("precio_unitario") = precio_unitario
                                row("precio_publico") = precio_publico
                                row("importe") = precio_final
                                dt.Rows.Add(row)
                            End If
                        Next
                    End If

                End If
            Next
            ' AcceptChanges marks every added row as Unchanged, so the table reports no pending
            ' changes to a later adapter or GetChanges call.
            dt.AcceptChanges()
            obj_WorkSheet = Nothing
            obj_WorkBooks = Nothing
            obj_Application.Quit()
            Return dt
        Catch ex As Exception
            ' Quits Excel only if it was created, since the failure may come before or during the
            ' interop startup.
            If obj_Application IsNot Nothing Then obj_Application.Quit()
            Return Nothing
        Finally
            obj_Application = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a single-column list of the trimmed non-blank values in column A, starting at row 1.
    ''' A non-blank header in row 1 is therefore included, and duplicates are kept.
    ''' </summary>
    Public Shared Function MotorPromocionesDNI(ByVal NombreArchivo As String) As DataTable
        'carga los detalles del archivo excel
        Dim dt As New DataTable
        Dim ResultadosPosSaldo As DataColumn = New DataColumn()
        Dim obj_Application As Excel.Application
        Dim DNI As String
        Dim obj_WorkSheet As Excel.Worksheet
        Dim obj_WorkBooks As Excel.Workbooks
        Dim Filaini As Integer = 1
        Dim FilaFinal As Integer
        Dim k As Integer
        Try
            dt.Columns.Add("DNI", GetType(String))
            dt.AcceptChanges()
            obj_Application = New Microsoft.Office.Interop.Excel.Application
            obj_WorkBooks = obj_Application.Workbooks
            obj_WorkBooks.Open(NombreArchivo, DBNull.Value, True)
            obj_WorkSheet = obj_WorkBooks.Item(1).Sheets(1)
            FilaFinal = obj_WorkSheet.UsedRange.Rows.Count
            For k = Filaini To FilaFinal
                ' A numeric cell is converted to its string form by late binding, so a numeric DNI
                ' is read as text.
                DNI = obj_WorkSheet.Range("A" & k).Value
                If DNI = "" Then
                Else
                    Dim row As DataRow
                    row = dt.NewRow()
                    row("DNI") = DNI.Trim
                    dt.Rows.Add(row)
                End If
            Next
            dt.AcceptChanges()
            obj_WorkSheet = Nothing
            obj_WorkBooks = Nothing
            obj_Application.Quit()
            Return dt
        Catch ex As Exception
            If obj_Application IsNot Nothing Then obj_Application.Quit()
            Return Nothing
        Finally
            obj_Application = Nothing
        End Try
    End Function


    ''' <summary>
    ''' A row is added only when the product code (A), discount (B) and offer price (C) are all
    ''' non-blank. A row missing any one of them is dropped silently.
    ''' </summary>
    Public Shared Function MotorPromocionesProducto(ByVal NombreArchivo As String) As DataTable
        'carga los detalles del archivo excel
        Dim dt As New DataTable
        Dim ResultadosPosSaldo As DataColumn = New DataColumn()
        Dim obj_Application As Excel.Application
        Dim Descuento As String
        Dim ProductoCodigo As String
        Dim obj_WorkSheet As Excel.Worksheet
        Dim obj_WorkBooks As Excel.Workbooks
        Dim PrecioOferta As String
        Dim Filaini As Integer = 1
        Dim FilaFinal As Integer
        Dim k As Integer
        Try
            dt.Columns.Add("CODIGO_PRODUCTO", GetType(String))
            dt.Columns.Add("DESCUENTO", GetType(Integer))
            dt.Columns.Add("PRECIO_OFERTA", GetType(Decimal))

            dt.AcceptChanges()
            obj_Application = New Microsoft.Office.Interop.Excel.Application
            obj_WorkBooks = obj_Application.Workbooks
            obj_WorkBooks.Open(NombreArchivo, DBNull.Value, True)
            obj_WorkSheet = obj_WorkBooks.Item(1).Sheets(1)
            FilaFinal = obj_WorkSheet.UsedRange.Rows.Count
            For k = Filaini To FilaFinal
                ProductoCodigo = obj_WorkSheet.Range("A" & k).Value
                Descuento = obj_WorkSheet.Range("B" & k).Value
                PrecioOferta = obj_WorkSheet.Range("C" & k).Value
                If ProductoCodigo = "" Then
                Else

                    If Descuento = "" Then
                    Else
                        If PrecioOferta = "" Then

                        Else
                            Dim row As DataRow
                            row = dt.NewRow()
                            row("CODIGO_PRODUCTO") = ProductoCodigo.Trim
                            ' The trimmed text is converted when stored in the Integer column, so
                            ' "15" is accepted. Text that isn't a whole number, such as a text
                            ' header in row 1, throws, and the method returns Nothing.
                            row("DESCUENTO") = Descuento.Trim
                            ' The offer price is converted to Decimal on assignment. The same
                            ' all-or-nothing failure applies if it isn't numeric.
                            row("PRECIO_OFERTA") = PrecioOferta.Trim
                            dt.Rows.Add(row)
                        End If
                    End If

                End If

            Next
            dt.AcceptChanges()
            obj_WorkSheet = Nothing
            obj_WorkBooks = Nothing
            obj_Application.Quit()
            Return dt
        Catch ex As Exception
            If obj_Application IsNot Nothing Then obj_Application.Quit()
            Return Nothing
        Finally
            obj_Application = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads combo definitions: codes 1 and 2 (A, B) and the offer price (E) are required, while
    ''' codes 3 and 4 (C, D) may be blank.
    ''' </summary>
    Public Shared Function MotorPromocionesProductoCombos(ByVal NombreArchivo As String) As DataTable
        'carga los detalles del archivo excel
        Dim dt As New DataTable
        Dim ResultadosPosSaldo As DataColumn = New DataColumn()
        Dim obj_Application As Excel.Application
        Dim ProductoCodigo1 As String
        Dim ProductoCodigo2 As String
        Dim ProductoCodigo3 As String
        Dim ProductoCodigo4 As String

        Dim obj_WorkSheet As Excel.Worksheet
        Dim obj_WorkBooks As Excel.Workbooks
        Dim PrecioOferta As String
        Dim Filaini As Integer = 1
        Dim FilaFinal As Integer
        Dim k As Integer
        Try
            dt.Columns.Add("CODIGO_PRODUCTO1", GetType(String))
            dt.Columns.Add("CODIGO_PRODUCTO2", GetType(String))
            dt.Columns.Add("CODIGO_PRODUCTO3", GetType(String))
            dt.Columns.Add("CODIGO_PRODUCTO4", GetType(String))
            dt.Columns.Add("PRECIO_OFERTA", GetType(Decimal))

            dt.AcceptChanges()
            obj_Application = New Microsoft.Office.Interop.Excel.Application
            obj_WorkBooks = obj_Application.Workbooks
            obj_WorkBooks.Open(NombreArchivo, DBNull.Value, True)
            obj_WorkSheet = obj_WorkBooks.Item(1).Sheets(1)
            FilaFinal = obj_WorkSheet.UsedRange.Rows.Count
            For k = Filaini To FilaFinal
                ProductoCodigo1 = obj_WorkSheet.Range("A" & k).Value
                ProductoCodigo2 = obj_WorkSheet.Range("B" & k).Value
                ProductoCodigo3 = obj_WorkSheet.Range("C" & k).Value
                ProductoCodigo4 = obj_WorkSheet.Range("D" & k).Value
                PrecioOferta = obj_WorkSheet.Range("E" & k).Value
                ' Rows without a first code, a second code or a price are skipped. A combo
                ' therefore needs at least two products.
                If ProductoCodigo1 = "" Then
                Else

                    If ProductoCodigo2 = "" Then
                    Else
                        If PrecioOferta = "" Then

                        Else
                            Dim row As DataRow
                            row = dt.NewRow()
                            row("CODIGO_PRODUCTO1") = ProductoCodigo1.Trim
                            row("CODIGO_PRODUCTO2") = ProductoCodigo2.Trim
                            ' The VB Trim function returns "" for Nothing, so blank optional codes
                            ' become empty strings. Calling .Trim on Nothing, as done for the
                            ' required codes, would throw.
                            row("CODIGO_PRODUCTO3") = Trim(ProductoCodigo3)
                            row("CODIGO_PRODUCTO4") = Trim(ProductoCodigo4)
                            row("PRECIO_OFERTA") = PrecioOferta.Trim
                            dt.Rows.Add(row)
                        End If
                    End If

                End If

            Next
            dt.AcceptChanges()
            obj_WorkSheet = Nothing
            obj_WorkBooks = Nothing
            obj_Application.Quit()
            Return dt
        Catch ex As Exception
            If obj_Application IsNot Nothing Then obj_Application.Quit()
            Return Nothing
        Finally
            obj_Application = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects every non-blank, trimmed product code from column A, from row 1 to the used-row
    ''' count, in sheet order with duplicates kept.
    ''' </summary>
    Public Shared Function DetalleProductos(ByVal NombreArchivo As String) As DataTable
        'carga los detalles del archivo excel
        Dim dt As New DataTable
        Dim ResultadosPosSaldo As DataColumn = New DataColumn()
        Dim obj_Application As Excel.Application
        Dim codigo As String
        Dim obj_WorkSheet As Excel.Worksheet
        Dim obj_WorkBooks As Excel.Workbooks
        Dim Filaini As Integer = 1
        Dim FilaFinal As Integer
        Dim k As Integer
        Try
            dt.Columns.Add("CODIGO_PRODUCTO", GetType(String))
            dt.AcceptChanges()
            obj_Application = New Microsoft.Office.Interop.Excel.Application
            obj_WorkBooks = obj_Application.Workbooks
            obj_WorkBooks.Open(NombreArchivo, DBNull.Value, True)
            obj_WorkSheet = obj_WorkBooks.Item(1).Sheets(1)
            FilaFinal = obj_WorkSheet.UsedRange.Rows.Count
            For k = Filaini To FilaFinal
                codigo = obj_WorkSheet.Range("A" & k).Value
                If codigo = "" Then
                Else
                    Dim row As DataRow
                    row = dt.NewRow()
                    row("CODIGO_PRODUCTO") = codigo.Trim
                    dt.Rows.Add(row)
                End If
            Next
            dt.AcceptChanges()
            obj_WorkSheet = Nothing
            obj_WorkBooks = Nothing
            obj_Application.Quit()
            Return dt
        Catch ex As Exception
            If obj_Application IsNot Nothing Then obj_Application.Quit()
            Return Nothing
        Finally
            obj_Application = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps product codes in A to customer SKUs in B. A row is added only when both cells are
    ''' non-blank.
    ''' </summary>
    Public Shared Function skuClientes(ByVal NombreArchivo As String) As DataTable
        'carga los detalles del archivo excel
        Dim dt As New DataTable
        Dim ResultadosPosSaldo As DataColumn = New DataColumn()
        Dim codigo_producto As String
        Dim sku_cliente As String
        Dim obj_Application As Excel.Application
        Dim obj_WorkSheet As Excel.Worksheet
        Dim obj_WorkBooks As Excel.Workbooks
        Dim Filaini As Integer = 1
        Dim FilaFinal As Integer
        Dim k As Integer
        Try
            dt.Columns.Add("codigo_producto", GetType(String))
            dt.Columns.Add("sku_cliente", GetType(String))
            dt.Columns.Add("producto", GetType(String))
            dt.AcceptChanges()
            obj_Application = New Microsoft.Office.Interop.Excel.Application
            obj_WorkBooks = obj_Application.Workbooks
            obj_WorkBooks.Open(NombreArchivo, DBNull.Value, True)
            obj_WorkSheet = obj_WorkBooks.Item(1).Sheets(1)
            FilaFinal = obj_WorkSheet.UsedRange.Rows.Count
            For k = Filaini To FilaFinal
                sku_cliente = obj_WorkSheet.Range("B" & k).Value
                codigo_producto = obj_WorkSheet.Range("A" & k).Value

                ' Or evaluates both comparisons, and each variable may hold Nothing. A blank cell
                ' still compares equal to "" without throwing.
                If sku_cliente = "" Or codigo_producto = "" Then
                Else
                    Dim row As DataRow
                    row = dt.NewRow()
                    row("sku_cliente") = sku_cliente.Trim
                    ' Only the SKU is trimmed; the product code is stored as read. The producto
                    ' column is never filled here and stays DBNull.
                    row("codigo_producto") = codigo_producto
                    dt.Rows.Add(row)
                End If
            Next
            dt.AcceptChanges()
            obj_WorkSheet = Nothing
            obj_WorkBooks = Nothing
            obj_Application.Quit()
            Return dt
        Catch ex As Exception
            If obj_Application IsNot Nothing Then obj_Application.Quit()
            Return Nothing
        Finally
            obj_Application = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Imports product rows from row 2 onward, treating row 1 as a header, for each row whose
    ''' column A is non-blank. Unlike the other readers, failures are raised to the caller rather
    ''' than returned as Nothing.
    ''' </summary>
    Public Shared Function importacionTelasSylelix(ByVal NombreArchivo As String) As DataTable
        'carga los detalles del archivo excel
        Dim dt As New DataTable
        Dim ResultadosPosSaldo As DataColumn = New DataColumn()
        Dim obj_Application As Excel.Application
        Dim obj_WorkSheet As Excel.Worksheet
        Dim obj_WorkBooks As Excel.Workbooks

        Try
            dt.Columns.Add("codigo_producto", GetType(String))
            dt.Columns.Add("descripcion", GetType(String))
            dt.Columns.Add("categoria", GetType(String))
            dt.Columns.Add("unidad_medida", GetType(String))
            dt.Columns.Add("cantidad", GetType(Decimal))
            dt.Columns.Add("costo", GetType(Decimal))
            dt.Columns.Add("precio_venta", GetType(Decimal))

            dt.AcceptChanges()
            obj_Application = New Microsoft.Office.Interop.Excel.Application
            obj_WorkBooks = obj_Application.Workbooks
            obj_WorkBooks.Open(NombreArchivo, DBNull.Value, True)
            obj_WorkSheet = obj_WorkBooks.Item(1).Sheets(1)

            Dim row As DataRow
            Dim FilaFinal As Integer = obj_WorkSheet.UsedRange.Rows.Count

            ' The loop counter k is not declared, so it is implicitly declared by the For
            ' statement.
            For k = 2 To FilaFinal
                ' The new row is created before the blank check. When column A is blank, it is
                ' never added and is simply discarded.
                row = dt.NewRow()
                ' Under late binding, Nothing equals the default value of the other operand. A
                ' cell holding 0 or an empty string is therefore skipped just like an empty cell.
                If obj_WorkSheet.Range("A" & k).Value = Nothing Then

                Else

                    ' Cell values are assigned as raw objects, so each column's type conversion
                    ' happens inside the DataRow. A non-numeric quantity, cost or price throws and
                    ' ends the import.
                    row("codigo_producto") = obj_WorkSheet.Range("A" & k).Value
                    row("descripcion") = obj_WorkSheet.Range("B" & k).Value
                    row("categoria") = obj_WorkSheet.Range("C" & k).Value
                    row("unidad_medida") = obj_WorkSheet.Range("D" & k).Value
                    row("cantidad") = obj_WorkSheet.Range("E" & k).Value
                    row("costo") = obj_WorkSheet.Range("F" & k).Value
                    row("precio_venta") = obj_WorkSheet.Range("G" & k).Value

                    dt.Rows.Add(row)
                End If
            Next
            ' AcceptChanges is not called here, so the returned rows keep the Added state.
            obj_WorkSheet = Nothing
            obj_WorkBooks = Nothing
            obj_Application.Quit()

        Catch ex As Exception
            If obj_Application IsNot Nothing Then obj_Application.Quit()
            ' Only the message is carried over, so the caller sees a plain Exception without the
            ' original type or stack trace.
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function


End Class
