' Reads the first worksheet of an Excel workbook through Office interop and turns its rows into an
' in-memory DataTable, with one function per import layout. Each function builds a fixed column
' schema and starts its own Excel instance. It then opens the file read-only and walks rows
' downward from row 2 until a key column cell is empty. Excel is closed with Quit both on success
' and in the catch block. The functions share no state; each call owns its Excel instance from
' start to finish.
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Excel_DAO

    ''' <summary>
    ''' Builds the unit-distribution table from columns A to G, with A as the stop column. Cells B,
    ''' E, F and G are upper-cased through ToString, so any of them left blank in a row whose A cell
    ''' is filled makes ToString fail on Nothing and aborts the whole import.
    ''' </summary>
    Public Shared Function importacionDistribucionUnidades(ByVal NombreArchivo As String) As DataTable
        Dim oExcel_remito_desencriptado As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim dt As New DataTable()
        Dim DataColumn As New DataColumn
        Try

            ' ok is set True for every row read here. The other columns are String, so numeric
            ' cells are stored as their text form.
            dt.Columns.Add("ok", GetType(Boolean))
            dt.Columns.Add("codigo_producto", GetType(String))
            dt.Columns.Add("empresa", GetType(String))
            dt.Columns.Add("codigo_marca", GetType(String))
            dt.Columns.Add("cantidad", GetType(String))
            dt.Columns.Add("responsable", GetType(String))
            dt.Columns.Add("categoria", GetType(String))
            dt.Columns.Add("linea", GetType(String))
            ' AcceptChanges here only commits the empty schema; rows added later keep the Added
            ' state.
            dt.AcceptChanges()

            Dim oLibros_remito_desencriptado As Microsoft.Office.Interop.Excel.Workbooks

            Dim oHoja_remito_desencriptado As Microsoft.Office.Interop.Excel.Worksheet

            oExcel_remito_desencriptado = New Microsoft.Office.Interop.Excel.Application()
            oLibros_remito_desencriptado = oExcel_remito_desencriptado.Workbooks
            ' The third argument opens the workbook read-only, so the import never writes to the
            ' source file.
            oLibros_remito_desencriptado.Open(NombreArchivo, DBNull.Value, True)

            ' This instance was just created and has opened one file, so item 1 is that workbook;
            ' only its first sheet is read.
            oHoja_remito_desencriptado = oLibros_remito_desencriptado(1).Sheets(1)
            Dim ok As Boolean = True
            ' r starts at 1 and is incremented before the first read, so row 1 is treated as a
            ' header and data begins at row 2. For example, data in rows 2 to 4 with A5 empty
            ' yields three rows.
            Dim r As Integer = 1
            While ok
                r += 1
                ' This is the only way out of the loop, since ok is never cleared. The first empty
                ' A cell ends the import even if rows further down hold data.
                If oHoja_remito_desencriptado.Range("A" & r).Value = Nothing Then
                    Exit While
                End If
                Dim nuevo As DataRow = dt.NewRow()
                Dim Fecha As String = oHoja_remito_desencriptado.Range("B" & r).Value
                nuevo("ok") = True
                nuevo("codigo_producto") = oHoja_remito_desencriptado.Range("A" & r).Value.ToString.ToUpper
                nuevo("empresa") = oHoja_remito_desencriptado.Range("B" & r).Value.ToString.ToUpper
                ' C and D are stored as read, without upper-casing.
                nuevo("codigo_marca") = oHoja_remito_desencriptado.Range("C" & r).Value
                nuevo("cantidad") = oHoja_remito_desencriptado.Range("D" & r).Value
                nuevo("responsable") = oHoja_remito_desencriptado.Range("E" & r).Value.ToString.ToUpper
                nuevo("categoria") = oHoja_remito_desencriptado.Range("F" & r).Value.ToString.ToUpper
                nuevo("linea") = oHoja_remito_desencriptado.Range("G" & r).Value.ToString.ToUpper
                dt.Rows.Add(nuevo)

            End While


            oHoja_remito_desencriptado = Nothing
            oLibros_remito_desencriptado = Nothing

            ' Quit closes the Excel instance started above.
            oExcel_remito_desencriptado.Quit()

        Catch ex As Exception
            ' Quit also runs on failure, so a failed import does not leave the started Excel
            ' instance running. Only the original message is carried into the new exception.
            If oExcel_remito_desencriptado IsNot Nothing Then
                oExcel_remito_desencriptado.Quit()
            End If
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Builds the bulk-document table from columns C, E, L, N, O, Q, R and S, with C as the stop
    ''' column. idempresa is left DBNull, and ok is set False for every row.
    ''' </summary>
    Public Shared Function GeneraDocMasivosImportar(ByVal NombreArchivo As String) As DataTable
        Dim oExcel_remito_desencriptado As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim dt As New DataTable()
        Dim DataColumn As New DataColumn
        Dim r As Integer
        Dim Fecha2 As String = "FECHA"
        ' r starts at 0. The first pass raises it to 1 and skips that row as the header, so data
        ' again starts at row 2.
        r = 0
        Try

            dt.Columns.Add("idempresa", GetType(Integer))
            dt.Columns.Add("secuencia", GetType(Integer))
            dt.Columns.Add("idpersona_cliente", GetType(Integer))
            dt.Columns.Add("idtransaccion_referencia", GetType(Integer))
            dt.Columns.Add("glosa_cabecera", GetType(String))
            dt.Columns.Add("codigo_producto", GetType(String))
            dt.Columns.Add("cantidad", GetType(Decimal))
            dt.Columns.Add("precio_unitario", GetType(Decimal))
            dt.Columns.Add("importe", GetType(Decimal))
            dt.Columns.Add("ok", GetType(Boolean))
            dt.AcceptChanges()

            Dim oLibros_remito_desencriptado As Microsoft.Office.Interop.Excel.Workbooks

            Dim oHoja_remito_desencriptado As Microsoft.Office.Interop.Excel.Worksheet

            oExcel_remito_desencriptado = New Microsoft.Office.Interop.Excel.Application()
            oLibros_remito_desencriptado = oExcel_remito_desencriptado.Workbooks
            oLibros_remito_desencriptado.Open(NombreArchivo, DBNull.Value, True)

            oHoja_remito_desencriptado = oLibros_remito_desencriptado(1).Sheets(1)

            Dim ok As Boolean = True

            While ok

                r += 1
                If r = 1 Then
                Else
                    Dim nuevo As DataRow = dt.NewRow()
                    ' An empty C cell ends the loop; the row created just above is dropped without
                    ' being added to the table.
                    If oHoja_remito_desencriptado.Range("C" & r).Value = Nothing Then
                        Exit While
                    End If

                    nuevo("secuencia") = oHoja_remito_desencriptado.Range("C" & r).Value
                    ' IIf evaluates both arguments, and a blank E cell gives 0 instead of DBNull
                    ' for idtransaccion_referencia.
                    nuevo("idtransaccion_referencia") = IIf(oHoja_remito_desencriptado.Range("E" & r).Value = Nothing, 0, oHoja_remito_desencriptado.Range("E" & r).Value)
                    nuevo("idpersona_cliente") = oHoja_remito_desencriptado.Range("L" & r).Value
                    nuevo("glosa_cabecera") = oHoja_remito_desencriptado.Range("N" & r).Value
                    nuevo("codigo_producto") = oHoja_remito_desencriptado.Range("O" & r).Value
                    ' The Integer and Decimal columns convert the cell value on assignment. Text
                    ' that cannot convert throws and lands in the catch below; for example, "abc"
                    ' in Q5 produces a message naming row 5.
                    nuevo("cantidad") = oHoja_remito_desencriptado.Range("Q" & r).Value
                    nuevo("precio_unitario") = oHoja_remito_desencriptado.Range("R" & r).Value
                    nuevo("importe") = oHoja_remito_desencriptado.Range("S" & r).Value
                    nuevo("ok") = False
                    dt.Rows.Add(nuevo)

                End If

            End While

            oHoja_remito_desencriptado = Nothing
            oLibros_remito_desencriptado = Nothing

            oExcel_remito_desencriptado.Quit()
        Catch ex As Exception
            If oExcel_remito_desencriptado IsNot Nothing Then
                oExcel_remito_desencriptado.Quit()
            End If
            ' The message carries the row r that was being read when the failure happened,
            ' together with the fixed text in Fecha2. The original exception is not kept as the
            ' inner exception.
            Throw New Exception("La fila " & r & " de la columna " & Fecha2 & " del archivo seleccionado tiene un dato con formato inválido.")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Follows the same layout, stop column and header rule as GeneraDocMasivosImportar. It also
    ''' reads column A of each row into the Integer column Anio.
    ''' </summary>
    Public Shared Function DMVentasEditImportar(ByVal NombreArchivo As String) As DataTable
        Dim oExcel_remito_desencriptado As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim dt As New DataTable()
        Dim DataColumn As New DataColumn
        Dim r As Integer
        Dim Fecha2 As String = "FECHA"
        r = 0
        Try

            dt.Columns.Add("idempresa", GetType(Integer))
            dt.Columns.Add("secuencia", GetType(Integer))
            dt.Columns.Add("idpersona_cliente", GetType(Integer))
            dt.Columns.Add("idtransaccion_referencia", GetType(Integer))
            dt.Columns.Add("glosa_cabecera", GetType(String))
            dt.Columns.Add("codigo_producto", GetType(String))
            dt.Columns.Add("cantidad", GetType(Decimal))
            dt.Columns.Add("precio_unitario", GetType(Decimal))
            dt.Columns.Add("importe", GetType(Decimal))
            dt.Columns.Add("Anio", GetType(Integer))
            dt.Columns.Add("ok", GetType(Boolean))
            dt.AcceptChanges()

            Dim oLibros_remito_desencriptado As Microsoft.Office.Interop.Excel.Workbooks

            Dim oHoja_remito_desencriptado As Microsoft.Office.Interop.Excel.Worksheet

            oExcel_remito_desencriptado = New Microsoft.Office.Interop.Excel.Application()
            oLibros_remito_desencriptado = oExcel_remito_desencriptado.Workbooks
            oLibros_remito_desencriptado.Open(NombreArchivo, DBNull.Value, True)

            oHoja_remito_desencriptado = oLibros_remito_desencriptado(1).Sheets(1)

            Dim ok As Boolean = True

            While ok

                r += 1
                If r = 1 Then
                Else
                    Dim nuevo As DataRow = dt.NewRow()
                    If oHoja_remito_desencriptado.Range("C" & r).Value = Nothing Then
                        Exit While
                    End If

                    nuevo("secuencia") = oHoja_remito_desencriptado.Range("C" & r).Value
                    nuevo("idtransaccion_referencia") = IIf(oHoja_remito_desencriptado.Range("E" & r).Value = Nothing, 0, oHoja_remito_desencriptado.Range("E" & r).Value)
                    nuevo("idpersona_cliente") = oHoja_remito_desencriptado.Range("L" & r).Value
                    nuevo("glosa_cabecera") = oHoja_remito_desencriptado.Range("N" & r).Value
                    nuevo("codigo_producto") = oHoja_remito_desencriptado.Range("O" & r).Value
                    nuevo("cantidad") = oHoja_remito_desencriptado.Range("Q" & r).Value
                    nuevo("precio_unitario") = oHoja_remito_desencriptado.Range("R" & r).Value
                    nuevo("importe") = oHoja_remito_desencriptado.Range("S" & r).Value
                    ' Column A must hold a whole number or text convertible to Integer, or the row
                    ' fails and is reported by the catch below.
                    nuevo("Anio") = oHoja_remito_desencriptado.Range("A" & r).Value
                    nuevo("ok") = False
                    dt.Rows.Add(nuevo)

                End If

            End While

            oHoja_remito_desencriptado = Nothing
            oLibros_remito_desencriptado = Nothing

            ' This Quit is reached only after the loop has met an empty C cell.
            oExcel_remito_desencriptado.Quit()
        Catch ex As Exception
            If oExcel_remito_desencriptado IsNot Nothing Then
                oExcel_remito_desencriptado.Quit()
            End If
            ' Reports the failing row r with the fixed Fecha2 text; idempresa is left DBNull for
            ' callers of this function as well.
            Throw New Exception("La fila " & r & " de la columna " & Fecha2 & " del archivo seleccionado tiene un dato con formato inválido.")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Builds a product cost table from column A (idempresa, also the stop column), B
    ''' (codigo_producto) and C (Costo_Unitario_Cocinado). The producto column is never filled and
    ''' stays DBNull.
    ''' </summary>
    Public Shared Function DMVentasImportar(ByVal NombreArchivo As String) As DataTable
        Dim oExcel_remito_desencriptado As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim dt As New DataTable()
        Dim DataColumn As New DataColumn
        Dim r As Integer
        Dim Fecha2 As String = "FECHA"
        r = 0
        Try

            dt.Columns.Add("idempresa", GetType(Integer))
            dt.Columns.Add("codigo_producto", GetType(String))
            dt.Columns.Add("producto", GetType(String))
            dt.Columns.Add("Costo_Unitario_Cocinado", GetType(Decimal))
            ' ok is a String column here, so the False assigned below is stored as its text form.
            dt.Columns.Add("ok", GetType(String))


            dt.AcceptChanges()

            Dim oLibros_remito_desencriptado As Microsoft.Office.Interop.Excel.Workbooks

            Dim oHoja_remito_desencriptado As Microsoft.Office.Interop.Excel.Worksheet

            oExcel_remito_desencriptado = New Microsoft.Office.Interop.Excel.Application()
            oLibros_remito_desencriptado = oExcel_remito_desencriptado.Workbooks
            oLibros_remito_desencriptado.Open(NombreArchivo, DBNull.Value, True)

            oHoja_remito_desencriptado = oLibros_remito_desencriptado(1).Sheets(1)

            Dim ok As Boolean = True

            While ok

                r += 1
                If r = 1 Then
                Else
                    Dim nuevo As DataRow = dt.NewRow()
                    ' Unlike the two functions above, the stop column here is A, which also feeds
                    ' the Integer idempresa.
                    If oHoja_remito_desencriptado.Range("A" & r).Value = Nothing Then
                        Exit While
                    End If

                    nuevo("idempresa") = oHoja_remito_desencriptado.Range("A" & r).Value

                    nuevo("codigo_producto") = oHoja_remito_desencriptado.Range("B" & r).Value

                    ' A non-numeric C cell fails the Decimal conversion and stops the import at
                    ' row r.
                    nuevo("Costo_Unitario_Cocinado") = oHoja_remito_desencriptado.Range("C" & r).Value
                    nuevo("ok") = False
                    dt.Rows.Add(nuevo)

                End If

            End While

            oHoja_remito_desencriptado = Nothing
            oLibros_remito_desencriptado = Nothing

            oExcel_remito_desencriptado.Quit()
        Catch ex As Exception
            If oExcel_remito_desencriptado IsNot Nothing Then
                oExcel_remito_desencriptado.Quit()
            End If
            ' Reports the failing row r with the fixed Fecha2 text, after Excel has been closed
            ' above.
            Throw New Exception("La fila " & r & " de la columna " & Fecha2 & " del archivo seleccionado tiene un dato con formato inválido.")
        End Try
        Return dt
    End Function
End Class
