' Reads a product spreadsheet into a DataTable through Excel automation. Each sheet row from row 2
' onward becomes one row with nine text columns, and reading stops at the first row whose column A
' is empty.
Imports TelviZo.BusinessEntities
Imports MsExcel = Microsoft.Office.Interop.Excel

Partial Public Class Excel_DAO

#Region "Importar datos excel"
    Public Shared Function ImportarPlantillaProductoVTEX(ByVal NombreArchivo As String) As DataTable
        Dim dt As New DataTable
        Dim dcol As New DataColumn
        ' Incremented before each read, so reading starts at row 2 and the header row is skipped.
        ' If an error occurs, this is the row number reported.
        Dim NroFila As Integer = 1

        Dim App As MsExcel.Application = Nothing
        Dim LibDatos As MsExcel.Workbooks = Nothing
        Dim HojaDatos As MsExcel.Worksheet = Nothing
        Dim drDetalle As DataRow = Nothing

        Try

            dt.Columns.Add("SKU", GetType(String))
            dt.Columns.Add("ALTO", GetType(String))
            dt.Columns.Add("LARGO", GetType(String))
            dt.Columns.Add("ANCHO", GetType(String))
            dt.Columns.Add("PESO", GetType(String))
            dt.Columns.Add("PESO_CAJA", GetType(String))
            dt.Columns.Add("PRECIO", GetType(String))
            dt.Columns.Add("STOCK", GetType(String))
            dt.Columns.Add("URL", GetType(String))
            dt.AcceptChanges()

            App = New MsExcel.Application
            App.DefaultSaveFormat = MsExcel.XlFileFormat.xlOpenXMLWorkbook
            LibDatos = App.Workbooks
            ' The third argument opens the workbook read-only.
            LibDatos.Open(NombreArchivo, , True)
            ' Only the first sheet of the first open workbook is read.
            HojaDatos = LibDatos.Item(1).Sheets(1)

            Do While True

                NroFila = NroFila + 1
                ' A single blank SKU cell ends the import, so any rows below it are ignored.
                If HojaDatos.Range("A" & NroFila).Value = Nothing Then
                    Exit Do
                End If
                drDetalle = dt.NewRow()
                drDetalle("SKU") = HojaDatos.Range("A" & NroFila).Value
                drDetalle("ALTO") = HojaDatos.Range("B" & NroFila).Value
                drDetalle("LARGO") = HojaDatos.Range("C" & NroFila).Value
                drDetalle("ANCHO") = HojaDatos.Range("D" & NroFila).Value
                drDetalle("PESO") = HojaDatos.Range("E" & NroFila).Value
                drDetalle("PESO_CAJA") = HojaDatos.Range("F" & NroFila).Value
                drDetalle("PRECIO") = HojaDatos.Range("G" & NroFila).Value
                drDetalle("STOCK") = HojaDatos.Range("H" & NroFila).Value
                drDetalle("URL") = HojaDatos.Range("I" & NroFila).Value
                dt.Rows.Add(drDetalle)

            Loop

            ' Marks all loaded rows as unchanged.
            dt.AcceptChanges()

            HojaDatos = Nothing

            ' Cerrar el libro de trabajo
            App.Quit()
        Catch ex As Exception
            ' Quits Excel before rethrowing so the automation instance does not stay open.
            If App IsNot Nothing Then App.Quit()
            ' Appends the row being read when the failure happened.
            Throw New Exception(ex.Message & "Nro: línea: " & NroFila)
        Finally
            App = Nothing
        End Try

        Return dt
    End Function

#End Region


End Class
