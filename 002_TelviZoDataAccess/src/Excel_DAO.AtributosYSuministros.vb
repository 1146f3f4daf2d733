' Each function reads the first worksheet of an Excel workbook through COM automation into a new
' DataTable, one table row per sheet row. Reading starts at sheet row 2 and stops at the first row
' whose column A is empty. The two functions handle different layouts: product attributes in
' columns A–F and supplies in columns A–H. Each one defines its table columns first, then opens
' Excel, walks the rows and quits Excel. On any failure it quits Excel and throws a new exception
' that carries the original message.
Imports TelviZo.Utilitarios
Imports System.Data
Imports System.Data.SqlServerCe
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Office.Interop

Partial Public Class Excel_DAO

    ''' <summary>
    ''' Excel is late-bound here: the objects are declared As Object and created with CreateObject,
    ''' so calls such as Range(...).Value are resolved at run time.
    ''' </summary>
    Public Shared Function ImportarAtributo(ByVal NombreArchivo As String) As DataTable

        Dim dt As New DataTable
        Dim dtread As New DataTable
        Dim col As New DataColumn
        Dim fila As Integer = 1
        Dim nombre As String
        Dim fec As String
        Dim ok As Boolean
        Dim col2, col3, col4, col5, col6 As String

        Dim oApp As Object
        Dim oBooks As Object
        Dim row1 As DataRow
        Dim codigo_producto As String
        Dim anio As String
        Dim codigo_estado As String
        Dim oSheet As Object
        Dim temporada As String
        Dim marca As String
        Dim categoria As String
        Dim linea As String
        Dim sublinea As String
        Try

            ' The schema is built before Excel is opened. The descripcion column is declared, but
            ' the loop never writes to it, so it stays DBNull in every row.
            col = New DataColumn
            col.DataType = Type.GetType("System.Boolean")
            col.ColumnName = "ok"
            col.Caption = "Ok"
            dtread.Columns.Add(col)


            col = New DataColumn
            col.DataType = Type.GetType("System.String")
            col.ColumnName = "codigo_producto"
            col.Caption = "Codigo"
            dtread.Columns.Add(col)

            col = New DataColumn
            col.DataType = Type.GetType("System.String")
            col.ColumnName = "descripcion"
            col.Caption = "Descripción"
            dtread.Columns.Add(col)

            col = New DataColumn
            col.DataType = Type.GetType("System.String")
            col.ColumnName = "temporada"
            col.Caption = "Temporada"
            dtread.Columns.Add(col)

            col = New DataColumn
            col.DataType = Type.GetType("System.String")
            col.ColumnName = "marca"
            col.Caption = "Marca"
            dtread.Columns.Add(col)

            col = New DataColumn
            col.DataType = Type.GetType("System.String")
            col.ColumnName = "categoria"
            col.Caption = "Categoria"
            dtread.Columns.Add(col)

            col = New DataColumn
            col.DataType = Type.GetType("System.String")
            col.ColumnName = "linea"
            col.Caption = "Linea"
            dtread.Columns.Add(col)

            col = New DataColumn
            col.DataType = Type.GetType("System.String")
            col.ColumnName = "sublinea"
            col.Caption = "Sub Linea"
            dtread.Columns.Add(col)

            dtread.AcceptChanges()

            oApp = CreateObject("Excel.Application")
            oBooks = oApp.Workbooks
            oBooks.Open(NombreArchivo)
            oSheet = oBooks(1).Sheets(1)

            ' continuar is never set to False, so the loop ends only through the Exit Do on a
            ' blank column A.
            Dim continuar As Boolean = True
            Do While continuar = True
                ' fila starts at 1 and is incremented before the first read, so sheet row 1 (the
                ' header) is skipped and the first row read is 2.
                fila = fila + 1
                ' A blank cell in column A ends the import, even if rows below it still hold data.
                If oSheet.Range("A" & fila).Value = Nothing Then
                    Exit Do
                End If

                codigo_producto = oSheet.Range("A" & fila).Value
                temporada = oSheet.Range("B" & fila).Value
                marca = oSheet.Range("C" & fila).Value
                categoria = oSheet.Range("D" & fila).Value
                linea = oSheet.Range("E" & fila).Value
                sublinea = oSheet.Range("F" & fila).Value

                row1 = dtread.NewRow()
                ' The product code is stored in upper case. For example, a cell holding "ab12"
                ' becomes "AB12".
                If codigo_producto <> "" Then
                    row1("codigo_producto") = codigo_producto.ToUpper
                End If
                row1("ok") = True

                ' In Visual Basic, a string compared with Nothing is equal when it is empty, so
                ' both a missing cell and an empty text cell get the placeholder. For example, an
                ' empty column C gives "SIN MARCA".
                row1("temporada") = IIf(temporada = Nothing, "SIN TEMPORADA", temporada)
                row1("marca") = IIf(marca = Nothing, "SIN MARCA", marca)
                row1("categoria") = IIf(categoria = Nothing, "SIN CATEGORIA", categoria)
                row1("linea") = IIf(linea = Nothing, "SIN LINEA", linea)
                row1("sublinea") = IIf(sublinea = Nothing, "SIN SUBLINEA", sublinea)

                dtread.Rows.Add(row1)

            Loop

            dtread.AcceptChanges()

            oSheet = Nothing
            oBooks.Close()
            oApp.Quit()

            Return dtread

        Catch exp As Exception
            ' Excel is quit here so that a failed read does not leave the Excel process running.
            If oApp IsNot Nothing Then oApp.Quit()
            ' The sheet row being read is appended to the message with no separator. A failure on
            ' row 5 gives "<message>Nro: línea: 5".
            Throw New Exception(exp.Message & "Nro: línea: " & fila)

        Finally
            oApp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same row walk as ImportarAtributo, but with early-bound interop types. No placeholders are
    ''' used: every cell in columns A–H is converted with ToString and upper-cased.
    ''' </summary>
    Public Shared Function importarSuministros(ByVal NombreArchivo As String) As DataTable
        Dim oApp As Excel.Application
        Dim dtread As New DataTable
        Dim col As New DataColumn
        Dim oSheet As Excel.Worksheet
        Dim oBooks As Excel.Workbooks
        Try
            With dtread.Columns
                .Add("ok", GetType(System.Boolean))
                .Add("codigo_suministro", GetType(System.String))
                .Add("nombre_suministro", GetType(System.String))
                .Add("marca", GetType(System.String))
                .Add("categoria", GetType(System.String))
                .Add("linea", GetType(System.String))
                .Add("sublinea", GetType(System.String))
                .Add("unidad_medida", GetType(System.String))
                .Add("linea_contable", GetType(System.String))
            End With
            dtread.AcceptChanges()

            oApp = New Excel.Application
            oBooks = oApp.Workbooks
            oBooks.Open(NombreArchivo)

            oSheet = oBooks(1).Sheets(1)


            Dim continuar As Boolean = True
            ' nro_linea has the same role as fila above: reading starts at sheet row 2.
            Dim nro_linea As Integer = 1

            Do While continuar = True
                nro_linea = nro_linea + 1
                If oSheet.Range("A" & nro_linea).Value = Nothing Then Exit Do

                Dim row1 As DataRow
                row1 = dtread.NewRow()
                row1("ok") = True

                ' If any cell from A to H is empty, Value is Nothing and ToString throws. That
                ' aborts the whole import through the Catch block.
                row1("codigo_suministro") = oSheet.Range("A" & nro_linea).Value.ToString.ToUpper
                row1("nombre_suministro") = oSheet.Range("B" & nro_linea).Value.ToString.ToUpper
                row1("marca") = oSheet.Range("C" & nro_linea).Value.ToString.ToUpper
                row1("categoria") = oSheet.Range("D" & nro_linea).Value.ToString.ToUpper
                row1("linea") = oSheet.Range("E" & nro_linea).Value.ToString.ToUpper
                row1("sublinea") = oSheet.Range("F" & nro_linea).Value.ToString.ToUpper
                row1("unidad_medida") = oSheet.Range("G" & nro_linea).Value.ToString.ToUpper
                row1("linea_contable") = oSheet.Range("H" & nro_linea).Value.ToString.ToUpper
                dtread.Rows.Add(row1)

            Loop

            oSheet = Nothing
            oBooks = Nothing

            ' Quitting the application ends the Excel instance that New Excel.Application started.
            oApp.Quit()

        Catch ex As Exception
            If oApp IsNot Nothing Then oApp.Quit()
            ' Unlike ImportarAtributo, the rethrown exception does not include the sheet row where
            ' reading failed.
            Throw New Exception(ex.Message)

        End Try
        ' The table is returned only when the loop finishes without an exception. Each row has ok
        ' set to True.
        Return dtread
    End Function

End Class
