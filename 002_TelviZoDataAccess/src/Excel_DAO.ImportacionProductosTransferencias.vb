' Reads the first worksheet of an Excel workbook through Office automation and turns its rows into
' a DataTable, in five fixed layouts: product lines, labels, two transfer formats and per-store
' minimum/maximum values. Each method defines its column schema, starts its own Excel instance,
' opens the file read-only, and walks rows from row 2 down, mapping fixed sheet columns to table
' columns. It then quits Excel. On any error Excel is quit and the error is rethrown as a plain
' Exception carrying only the original message. The methods share no state, and any of them can be
' called on its own.
Imports Microsoft.Office.Interop

Partial Public Class Excel_DAO

    ''' <summary>
    ''' Reads the whole used range and skips rows whose column B is blank instead of stopping there,
    ''' so gaps between data rows are tolerated.
    ''' </summary>
    Public Shared Function importacionProducto(ByVal NombreArchivo As String) As DataTable
        Dim dtDatos As New DataTable
        Dim column As New DataColumn
        Dim newExcel As Excel.Application = Nothing
        Try
            ' Cell values are assigned straight into typed columns, so a cell in column A, F, G or
            ' H that cannot convert to Boolean or Decimal makes the assignment throw, and the
            ' import fails.
            dtDatos.Columns.Add("ok", GetType(Boolean))
            dtDatos.Columns.Add("codigo_producto", GetType(String))
            dtDatos.Columns.Add("producto", GetType(String))
            dtDatos.Columns.Add("codigo_unimed", GetType(String))
            dtDatos.Columns.Add("cantidad", GetType(String))
            dtDatos.Columns.Add("cantidad_atendida", GetType(Decimal))
            dtDatos.Columns.Add("porRecepcionar", GetType(Decimal))
            dtDatos.Columns.Add("recepcionar", GetType(Decimal))
            dtDatos.Columns.Add("abreviado", GetType(String))
            dtDatos.Columns.Add("codigo_barras", GetType(String))
            dtDatos.Columns.Add("estado", GetType(String))
            dtDatos.Columns.Add("fecha_entrega", GetType(String))
            dtDatos.AcceptChanges()

            newExcel = New Excel.Application
            Dim newBook As Excel.Workbooks = newExcel.Workbooks
            Dim SM As Excel.Worksheet
            ' The third argument opens the workbook read-only.
            newBook.Open(NombreArchivo, DBNull.Value, True)
            ' Because this Excel instance was just created, its first workbook is the file just
            ' opened, and only that workbook's first sheet is read.
            SM = newBook(1).Sheets(1)

            ' UsedRange counts rows from the top of the used area, so a header plus 10 data rows
            ' gives 11, and the loop reads rows 2 to 11, skipping the header.
            Dim rows As Int32 = SM.UsedRange.Rows.Count
            For r As Int32 = 2 To rows
                Dim nr = dtDatos.NewRow()
                ' A blank cell returns Nothing, and comparing an Object to Nothing with = also
                ' matches an empty string, so both kinds of row are skipped.
                If SM.Range("B" & r).Value = Nothing Then
                    'fila vacia, se omite
                Else
                    ' Sheet columns A through L map in order onto the twelve table columns.
                    nr("ok") = SM.Range("A" & r).Value
                    nr("codigo_producto") = SM.Range("B" & r).Value
                    nr("producto") = SM.Range("C" & r).Value
                    nr("codigo_unimed") = SM.Range("D" & r).Value
                    nr("cantidad") = SM.Range("E" & r).Value
                    nr("cantidad_atendida") = SM.Range("F" & r).Value
                    nr("porRecepcionar") = SM.Range("G" & r).Value
                    nr("recepcionar") = SM.Range("H" & r).Value
                    nr("abreviado") = SM.Range("I" & r).Value
                    nr("codigo_barras") = SM.Range("J" & r).Value
                    nr("estado") = SM.Range("K" & r).Value
                    nr("fecha_entrega") = SM.Range("L" & r).Value
                    dtDatos.Rows.Add(nr)
                End If
            Next
            ' Commits the added rows so they are handed back in the Unchanged state rather than
            ' Added.
            dtDatos.AcceptChanges()
            SM = Nothing
            newBook = Nothing
            ' The local references are cleared first, then Quit closes this method's Excel
            ' instance.
            newExcel.Quit()
        Catch ex As Exception
            ' Quits Excel so a failed read does not leave the instance running; only the message
            ' text of the original exception is passed on.
            If newExcel IsNot Nothing Then newExcel.Quit()
            Throw New Exception(ex.Message)
        End Try
        Return dtDatos
    End Function

    ''' <summary>
    ''' Reads label data and stops at the first row whose column A is blank, so rows after a gap are
    ''' never read.
    ''' </summary>
    Public Shared Function importacionEtiquetas(ByVal NombreArchivo As String) As DataTable
        Dim dtDatos As New DataTable
        Dim column As New DataColumn
        Dim newExcel As Excel.Application = Nothing
        Try
            dtDatos.Columns.Add("codigo_producto", GetType(String))
            dtDatos.Columns.Add("cantidad", GetType(Integer))
            dtDatos.Columns.Add("pvp", GetType(Decimal))
            dtDatos.Columns.Add("descripcion", GetType(String))
            dtDatos.Columns.Add("color", GetType(String))
            dtDatos.Columns.Add("talla", GetType(String))
            dtDatos.Columns.Add("empresa", GetType(String))
            dtDatos.Columns.Add("numero_orden", GetType(String))
            dtDatos.Columns.Add("proveedor", GetType(String))

            dtDatos.AcceptChanges()

            newExcel = New Excel.Application
            Dim newBook As Excel.Workbooks = newExcel.Workbooks
            Dim SM As Excel.Worksheet
            newBook.Open(NombreArchivo, DBNull.Value, True)
            SM = newBook(1).Sheets(1)
            ' condicion is never set to False, so the loop ends only through Exit While or an
            ' exception.
            Dim condicion As Boolean = True
            Dim rows As Int32 = 0
            While condicion
                rows += 1
                ' The first pass, with rows = 1, skips the header; the next pass reads row 2.
                If rows = 1 Then
                    Continue While
                Else
                    Dim nr = dtDatos.NewRow()
                    ' For example, with data in rows 2 to 5, a blank row 6 and more data in row 8,
                    ' only rows 2 to 5 are imported.
                    If SM.Range("A" & rows).Value = Nothing Then
                        Exit While
                    End If
                    nr("codigo_producto") = SM.Range("A" & rows).Value
                    ' cantidad is Integer and pvp is Decimal, so a non-numeric cell in column B or
                    ' C makes the import fail.
                    nr("cantidad") = SM.Range("B" & rows).Value
                    nr("pvp") = SM.Range("C" & rows).Value
                    nr("descripcion") = SM.Range("D" & rows).Value
                    nr("color") = SM.Range("E" & rows).Value
                    nr("talla") = SM.Range("F" & rows).Value
                    nr("empresa") = SM.Range("G" & rows).Value
                    nr("numero_orden") = SM.Range("H" & rows).Value
                    nr("proveedor") = SM.Range("I" & rows).Value
                    dtDatos.Rows.Add(nr)
                End If
            End While
            ' No AcceptChanges follows, so these rows reach the caller in the Added state.
            SM = Nothing
            newBook = Nothing
            newExcel.Quit()
        Catch ex As Exception
            If newExcel IsNot Nothing Then newExcel.Quit()
            Throw New Exception(ex.Message)
        End Try
        Return dtDatos
    End Function

    ''' <summary>
    ''' Reads transfer lines until the first blank cell in column A; rows starts at 1 and is
    ''' incremented before each read, so the first row read is row 2.
    ''' </summary>
    Public Shared Function importacionTransferencias(ByVal NombreArchivo As String) As DataTable
        Dim dtDatos As New DataTable
        Dim column As New DataColumn
        Dim newExcel As Excel.Application = Nothing
        Try
            dtDatos.Columns.Add("ok", GetType(Boolean))
            dtDatos.Columns.Add("local_origen", GetType(String))
            dtDatos.Columns.Add("local_destino", GetType(String))
            dtDatos.Columns.Add("sku", GetType(String))
            dtDatos.Columns.Add("cant", GetType(Integer))
            dtDatos.Columns.Add("cantidad", GetType(Integer))
            dtDatos.Columns.Add("idcategoria", GetType(Integer))
            dtDatos.Columns.Add("caja", GetType(String))
            dtDatos.Columns.Add("trf_origen", GetType(String))
            dtDatos.AcceptChanges()

            newExcel = New Excel.Application
            Dim newBook As Excel.Workbooks = newExcel.Workbooks
            Dim SM As Excel.Worksheet
            newBook.Open(NombreArchivo, DBNull.Value, True)
            SM = newBook(1).Sheets(1)
            Dim condicion As Boolean = True
            Dim rows As Int32 = 1
            Dim nr As System.Data.DataRow
            Dim o_ori, o_des As String
            While condicion
                rows += 1
                If SM.Range("A" & rows).Value = Nothing Then
                    Exit While
                End If
                nr = dtDatos.NewRow()
                o_ori = SM.Range("A" & rows).Value
                o_des = SM.Range("B" & rows).Value

                ' Every imported line is marked ok.
                nr("ok") = True
                ' Three-character store codes are zero-padded to four characters, except "999".
                ' For example, "123" becomes "0123", while "45", "999" and "1234" are kept as they
                ' are. A numeric cell is converted to its text first when it is assigned to o_ori.
                nr("local_origen") = IIf(Len(o_ori) = 3 And o_ori <> "999", "0" & o_ori, o_ori)
                nr("local_destino") = IIf(Len(o_des) = 3 And o_des <> "999", "0" & o_des, o_des)
                ' The SKU is upper-cased. A blank C cell has no value to call ToString on, so the
                ' whole import fails with an exception.
                nr("sku") = SM.Range("C" & rows).Value.ToString.ToUpper
                ' The sheet quantity goes into cant; cantidad is left empty and idcategoria is
                ' fixed at 0 for the caller to fill.
                nr("cant") = SM.Range("D" & rows).Value
                nr("idcategoria") = 0
                nr("caja") = SM.Range("E" & rows).Value
                nr("trf_origen") = SM.Range("F" & rows).Value
                dtDatos.Rows.Add(nr)
            End While
            SM = Nothing
            newBook = Nothing
            newExcel.Quit()
        Catch ex As Exception
            If newExcel IsNot Nothing Then newExcel.Quit()
            Throw New Exception(ex.Message)
        End Try
        Return dtDatos
    End Function

    ''' <summary>
    ''' Reads the same kind of transfer layout as importacionTransferencias, but with an optional
    ''' box code in C, the SKU in D, the quantity in E and an optional reference document in F.
    ''' </summary>
    Public Shared Function importacionTransferencias2(ByVal NombreArchivo As String) As DataTable
        Dim dtDatos As New DataTable
        Dim column As New DataColumn
        Dim newExcel As Excel.Application = Nothing
        Try
            dtDatos.Columns.Add("ok", GetType(Boolean))
            dtDatos.Columns.Add("local_origen", GetType(String))
            dtDatos.Columns.Add("local_destino", GetType(String))
            dtDatos.Columns.Add("box", GetType(String))
            dtDatos.Columns.Add("sku", GetType(String))
            dtDatos.Columns.Add("cant", GetType(Integer))
            dtDatos.Columns.Add("cantidad", GetType(Integer))
            dtDatos.Columns.Add("idcategoria", GetType(Integer))
            dtDatos.Columns.Add("doc_referencia", GetType(String))

            dtDatos.AcceptChanges()

            newExcel = New Excel.Application
            Dim newBook As Excel.Workbooks = newExcel.Workbooks
            Dim SM As Excel.Worksheet
            newBook.Open(NombreArchivo, DBNull.Value, True)
            SM = newBook(1).Sheets(1)
            Dim condicion As Boolean = True
            Dim rows As Int32 = 1
            Dim nr As System.Data.DataRow
            Dim o_ori, o_des, ob_sr, ob_th As String
            While condicion
                rows += 1
                If SM.Range("A" & rows).Value = Nothing Then
                    Exit While
                End If
                nr = dtDatos.NewRow()
                o_ori = SM.Range("A" & rows).Value
                o_des = SM.Range("B" & rows).Value

                nr("ok") = True
                ' Pads store codes the same way as importacionTransferencias: three characters
                ' other than "999" get a leading zero.
                nr("local_origen") = IIf(Len(o_ori) = 3 And o_ori <> "999", "0" & o_ori, o_ori)
                nr("local_destino") = IIf(Len(o_des) = 3 And o_des <> "999", "0" & o_des, o_des)
                ' The box code is optional: a blank cell becomes an empty string and any other
                ' value is upper-cased, while the SKU in D must be present.
                If SM.Range("C" & rows).Value = Nothing Then
                    ob_sr = ""
                Else
                    ob_sr = SM.Range("C" & rows).Value.ToString.ToUpper
                End If
                nr("box") = ob_sr
                ' An empty D cell makes ToString fail, which aborts the import.
                nr("sku") = SM.Range("D" & rows).Value.ToString.ToUpper
                nr("cant") = SM.Range("E" & rows).Value
                nr("idcategoria") = 0


                ' The reference document follows the same rule as the box code, so a blank becomes
                ' an empty string and anything else is upper-cased.
                If SM.Range("F" & rows).Value = Nothing Then
                    ob_th = ""
                Else
                    ob_th = SM.Range("F" & rows).Value.ToString.ToUpper
                End If

                nr("doc_referencia") = ob_th

                dtDatos.Rows.Add(nr)
            End While
            SM = Nothing
            newBook = Nothing
            newExcel.Quit()
        Catch ex As Exception
            If newExcel IsNot Nothing Then newExcel.Quit()
            Throw New Exception(ex.Message)
        End Try
        Return dtDatos
    End Function

    ''' <summary>
    ''' Reads per-store SKU rows holding minimum and maximum values until the first blank cell in
    ''' column A.
    ''' </summary>
    Public Shared Function importacionLocalProducto(ByVal NombreArchivo As String) As DataTable
        Dim dtDatos As New DataTable
        Dim column As New DataColumn
        Dim newExcel As Excel.Application = Nothing
        Try
            dtDatos.Columns.Add("ok", GetType(Boolean))
            dtDatos.Columns.Add("local", GetType(String))
            dtDatos.Columns.Add("sku", GetType(String))
            dtDatos.Columns.Add("minimo", GetType(String))
            dtDatos.Columns.Add("maximo", GetType(String))
            dtDatos.AcceptChanges()

            newExcel = New Excel.Application
            Dim newBook As Excel.Workbooks = newExcel.Workbooks
            Dim SM As Excel.Worksheet
            newBook.Open(NombreArchivo, DBNull.Value, True)
            SM = newBook(1).Sheets(1)
            Dim condicion As Boolean = True
            Dim rows As Int32 = 1
            Dim nr As System.Data.DataRow
            Dim o_ori As String
            While condicion
                rows += 1
                If SM.Range("A" & rows).Value = Nothing Then
                    Exit While
                End If
                nr = dtDatos.NewRow()
                o_ori = SM.Range("A" & rows).Value
                nr("ok") = True
                ' Applies the same rule as the transfer imports: a three-character store code
                ' other than "999" gets a leading zero.
                nr("local") = IIf(Len(o_ori) = 3 And o_ori <> "999", "0" & o_ori, o_ori)
                nr("sku") = SM.Range("B" & rows).Value.ToString.ToUpper
                ' minimo and maximo are String columns, so numeric cells are stored as their text
                ' form and no numeric check is made here.
                nr("minimo") = SM.Range("C" & rows).Value
                nr("maximo") = SM.Range("D" & rows).Value
                dtDatos.Rows.Add(nr)
            End While
            SM = Nothing
            newBook = Nothing
            newExcel.Quit()
        Catch ex As Exception
            If newExcel IsNot Nothing Then newExcel.Quit()
            Throw New Exception(ex.Message)
        End Try
        Return dtDatos
    End Function


End Class
