Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports Microsoft.Office.Interop

Imports System
Imports Microsoft.Win32


Partial Public Class Excel_DAO



    ''' <summary>
    ''' Reads the first sheet of the workbook at NombreArchivo into a new DataTable, one row per
    ''' sheet row from row 5 up to the first row whose column A is empty, and returns it sorted by
    ''' temporada, marca, linea and nombre_estilo. Any failure is rethrown with the sheet row number
    ''' attached.
    ''' </summary>
    Public Shared Function importarBA(NombreArchivo As String) As DataTable

        ' The returned table's column order is fixed by the Add calls below and does not follow
        ' the sheet's column order. For example, canal is read from sheet column A but is the last
        ' column in the table, and color from P sits next to it. Callers that read columns by
        ' position depend on this list.
        Dim dt As New DataTable
        Dim preciodetalle As New DataColumn
        ' This holds the Workbooks collection of the Excel instance started below; Open adds the
        ' workbook to it and Item(1) is then taken from the same collection.
        Dim oBoletas As Excel.Workbooks
        ' This is typed as Worksheet, but Sheets(1) returns Object, so the assignment is converted
        ' at run time. If the first sheet is a chart sheet rather than a worksheet, that
        ' conversion fails, lands in the Catch, and is reported with row 4.
        Dim oLibro As Excel.Worksheet
        ' i is declared outside the Try so the Catch can still read it and put the current sheet
        ' row into the rethrown message.
        Dim i As Integer = 4
        ' oXL starts as Nothing so the Catch can tell whether Excel was started before the failure
        ' and only then call Quit.
        Dim oXL As Excel.Application = Nothing
        ' Everything from building the schema to sorting runs inside one Try. Any exception ends
        ' the whole import, and no partial table is returned to the caller.
        Try


            ' Only idmes_activacion is filled among the id columns. idplan_ba, idplan, Error and
            ' the other id columns are returned as DBNull for every row.
            dt.Columns.Add("ok", GetType(Boolean))
            ' Cliente is the only column declared with a capital letter. The later assignment
            ' through "cliente" still reaches it, so renaming either spelling needs care.
            dt.Columns.Add("Cliente", GetType(String))
            dt.Columns.Add("marca", GetType(String))
            dt.Columns.Add("temporada", GetType(String))
            dt.Columns.Add("coleccion", GetType(String))
            dt.Columns.Add("categoria", GetType(String))
            dt.Columns.Add("subcategoria", GetType(String))
            dt.Columns.Add("linea", GetType(String))
            dt.Columns.Add("sublinea", GetType(String))
            dt.Columns.Add("codigo_padre", GetType(String))
            dt.Columns.Add("nombre_estilo", GetType(String))
            dt.Columns.Add("descripcion", GetType(String))
            dt.Columns.Add("material", GetType(String))
            dt.Columns.Add("raya_print_solido", GetType(String))
            dt.Columns.Add("tipo", GetType(String))
            dt.Columns.Add("origen", GetType(String))
            dt.Columns.Add("nro_pi", GetType(String))
            ' The Decimal columns are filled with cell text, not numbers. The DataRow converts
            ' that text when it is assigned, so a cell's text has to read as a number for the row
            ' to load.
            dt.Columns.Add("costo_fob_me_plan", GetType(Decimal))
            dt.Columns.Add("costo_unit_local_plan", GetType(Decimal))
            dt.Columns.Add("costo_unit_me_plan", GetType(Decimal))
            dt.Columns.Add("costo_fob_me_ajus", GetType(Decimal))
            dt.Columns.Add("costo_unit_local_ajus", GetType(Decimal))
            dt.Columns.Add("costo_unit_me_ajus", GetType(Decimal))
            dt.Columns.Add("costo_fob_me_neg", GetType(Decimal))
            dt.Columns.Add("costo_unit_local_neg", GetType(Decimal))
            dt.Columns.Add("costo_unit_me_neg", GetType(Decimal))
            dt.Columns.Add("proveedor", GetType(String))
            dt.Columns.Add("flag_core", GetType(String))
            dt.Columns.Add("lifecycle", GetType(String))
            dt.Columns.Add("ranking_vta_color", GetType(String))
            dt.Columns.Add("mesa", GetType(String))
            dt.Columns.Add("evento", GetType(String))
            dt.Columns.Add("pvp", GetType(Decimal))
            dt.Columns.Add("porcentaje_imu", GetType(Decimal))
            dt.Columns.Add("porcentaje_dscto", GetType(Decimal))
            dt.Columns.Add("porcentaje_prom", GetType(Decimal))
            dt.Columns.Add("porcentaje_gm_sb", GetType(Decimal))
            dt.Columns.Add("vta_retail", GetType(Decimal))
            dt.Columns.Add("vta_neta_sell_out", GetType(Decimal))
            dt.Columns.Add("vta_costo", GetType(Decimal))
            dt.Columns.Add("contribucion", GetType(Decimal))
            dt.Columns.Add("tallas", GetType(String))
            dt.Columns.Add("curva", GetType(String))
            dt.Columns.Add("talla1", GetType(Decimal))
            dt.Columns.Add("talla2", GetType(Decimal))
            dt.Columns.Add("talla3", GetType(Decimal))
            dt.Columns.Add("talla4", GetType(Decimal))
            dt.Columns.Add("talla5", GetType(Decimal))
            dt.Columns.Add("talla6", GetType(Decimal))
            dt.Columns.Add("talla7", GetType(Decimal))
            dt.Columns.Add("unds1", GetType(Decimal))
            dt.Columns.Add("unds2", GetType(Decimal))
            dt.Columns.Add("unds3", GetType(Decimal))
            dt.Columns.Add("unds4", GetType(Decimal))
            dt.Columns.Add("unds5", GetType(Decimal))
            dt.Columns.Add("unds6", GetType(Decimal))
            dt.Columns.Add("unds7", GetType(Decimal))
            dt.Columns.Add("unds_x_curva", GetType(Decimal))
            dt.Columns.Add("curva_cluster_a", GetType(Decimal))
            dt.Columns.Add("curva_cluster_b", GetType(Decimal))
            dt.Columns.Add("curva_cluster_c", GetType(Decimal))
            dt.Columns.Add("curva_tradicional", GetType(Decimal))
            dt.Columns.Add("curva_txd", GetType(Decimal))
            dt.Columns.Add("dist_cluster_a", GetType(Decimal))
            dt.Columns.Add("dist_cluster_b", GetType(Decimal))
            dt.Columns.Add("dist_cluster_c", GetType(Decimal))
            dt.Columns.Add("dist_tradicional", GetType(Decimal))
            dt.Columns.Add("dist_txd", GetType(Decimal))
            dt.Columns.Add("unid_cluster_a", GetType(Decimal))
            dt.Columns.Add("unid_cluster_b", GetType(Decimal))
            dt.Columns.Add("unid_cluster_c", GetType(Decimal))
            dt.Columns.Add("unid_tradicional", GetType(Decimal))
            dt.Columns.Add("unid_txd", GetType(Decimal))
            dt.Columns.Add("unds_totales", GetType(Decimal))
            dt.Columns.Add("boutique_a", GetType(Decimal))
            dt.Columns.Add("boutique_b", GetType(Decimal))
            dt.Columns.Add("boutique_c", GetType(Decimal))
            dt.Columns.Add("txd_a", GetType(Decimal))
            dt.Columns.Add("txd_b", GetType(Decimal))
            ' mes_activacion keeps the month text as written, upper-cased. idmes_activacion,
            ' further down, gets the derived month number.
            dt.Columns.Add("mes_activacion", GetType(String))
            ' The five DateTime columns receive text built from the cell value. A date cell comes
            ' back as a DateTime, its ToString text is upper-cased, and the text is then converted
            ' back to DateTime on assignment.
            dt.Columns.Add("fechatienda", GetType(DateTime))
            dt.Columns.Add("fecha_plan", GetType(DateTime))
            dt.Columns.Add("fecha_ajustada", GetType(DateTime))
            dt.Columns.Add("fecha_compra_oc", GetType(DateTime))
            dt.Columns.Add("fecha_ampliada", GetType(DateTime))
            dt.Columns.Add("embarque", GetType(String))
            dt.Columns.Add("detalle_lote", GetType(String))
            dt.Columns.Add("metros", GetType(Decimal))
            dt.Columns.Add("costo", GetType(Decimal))
            dt.Columns.Add("costo_fob_me_real", GetType(Decimal))
            dt.Columns.Add("costo_unit_mn_real", GetType(Decimal))
            dt.Columns.Add("almacen", GetType(String))
            dt.Columns.Add("Error", GetType(String))
            ' idplan_ba and idplan are Integer, unlike the other id columns, which are strings;
            ' nothing below assigns them.
            dt.Columns.Add("idplan_ba", GetType(Integer))
            dt.Columns.Add("idplan", GetType(Integer))
            dt.Columns.Add("idcanal", GetType(String))
            dt.Columns.Add("idcliente", GetType(String))
            dt.Columns.Add("codigo_marca", GetType(String))
            dt.Columns.Add("idtemporada", GetType(String))
            dt.Columns.Add("idcategoria", GetType(String))
            dt.Columns.Add("idsubcategoria", GetType(String))
            dt.Columns.Add("idsublinea", GetType(String))
            dt.Columns.Add("idmaterial", GetType(String))
            dt.Columns.Add("idcolor", GetType(String))
            dt.Columns.Add("idtipotrabajo", GetType(String))
            dt.Columns.Add("idtalla", GetType(String))
            dt.Columns.Add("idlinea", GetType(String))
            dt.Columns.Add("idproveedor", GetType(String))
            dt.Columns.Add("idalmacen", GetType(String))
            ' This is the only id column that the loop fills, from the month name in sheet column
            ' CD.
            dt.Columns.Add("idmes_activacion", GetType(String))
            dt.Columns.Add("color", GetType(String))
            dt.Columns.Add("canal", GetType(String))
            dt.AcceptChanges()



            ' The class id is turned into a Type by GetTypeFromCLSID below, and Activator then
            ' creates the COM object from that Type. Changing this value changes which COM class
            ' gets started.
            Dim _class As New Guid("00024500-0000-0000-C000-000000000046")
            ' The COM object is created from the class id and typed as Excel.Application. If the
            ' class is not registered or the object cannot be used as that type, the failure lands
            ' in the Catch and is reported with row 4.
            oXL = Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(_class))
            ' The Workbooks collection is fetched once and reused for both Open and Item(1), so
            ' both act on the same Excel instance.
            oBoletas = oXL.Workbooks
            ' The third argument opens the workbook read-only, and nothing in this method writes
            ' back to the file.
            oBoletas.Open(NombreArchivo, System.DBNull.Value, True)
            ' Only the first sheet of the first workbook in the collection is read, whatever its
            ' name.
            oLibro = oBoletas.Item(1).Sheets(1)

            ' The loop has no row limit. It ends only through Exit While when column A is empty,
            ' or through an exception that goes to the Catch.
            While (True)
                ' i starts at 4 and is raised before the read, so the first row loaded is row 5;
                ' rows 1 to 4 are not read. The Catch reports i, so the error message names the
                ' sheet row being read when the failure hit, or 4 if it came before the first row.
                i = i + 1


                ' The loop stops at the first row whose column A is empty. Under VB comparison
                ' rules an empty string also equals Nothing, so a cell holding blank text ends the
                ' import just like an empty cell. Rows below that gap are never read, even if they
                ' hold data.
                If oLibro.Range("A" & i).Value = Nothing Then
                    ' Under the same comparison rules, a cell holding the number 0 or the Boolean
                    ' False also equals Nothing, so a zero in column A ends the import as well.
                    ' Control then goes to AcceptChanges and the sort.
                    Exit While


                Else
                    ' A fresh row is built for each sheet row, and it is added to the table only
                    ' after every column has been read.
                    Dim row As DataRow

                    ' NewRow gives a row with the table's schema and DBNull in every column,
                    ' because no column has a default value. That is why each column whose cell is
                    ' skipped below stays DBNull.
                    row = dt.NewRow()
                    ' Every loaded row starts with ok set to True; nothing in this method clears
                    ' it.
                    row("ok") = True

                    ' Column A has already passed the empty test above by this point, so canal is
                    ' filled for every loaded row. A numeric cell such as 7 is stored as the text
                    ' "7".
                    If oLibro.Range("A" & i).Value IsNot Nothing Then
                        ' Text fields are stored upper-cased. A number in a text column is stored
                        ' as its ToString text, upper-cased as well.
                        row("canal") = oLibro.Range("A" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("B" & i).Value IsNot Nothing Then
                        ' DataRow looks up a column name without regard to case when only one
                        ' column matches, so "cliente" here fills the "Cliente" column. The same
                        ' lookup rule applies to curva_cluster_C and fecha_compra_OC below.
                        row("cliente") = oLibro.Range("B" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("C" & i).Value IsNot Nothing Then
                        ' marca, temporada, linea and nombre_estilo are the keys of the final
                        ' sort. Because they are upper-cased, "verano" and "VERANO" from different
                        ' rows sort as the same value.
                        row("marca") = oLibro.Range("C" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("D" & i).Value IsNot Nothing Then
                        ' temporada is the first sort key, so rows are grouped by this upper-cased
                        ' text before marca is compared.
                        row("temporada") = oLibro.Range("D" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("E" & i).Value IsNot Nothing Then
                        row("coleccion") = oLibro.Range("E" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("F" & i).Value IsNot Nothing Then
                        row("categoria") = oLibro.Range("F" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("G" & i).Value IsNot Nothing Then
                        row("subcategoria") = oLibro.Range("G" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("H" & i).Value IsNot Nothing Then
                        ' linea is the third sort key, which is applied only among rows with equal
                        ' temporada and marca.
                        row("linea") = oLibro.Range("H" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("I" & i).Value IsNot Nothing Then
                        row("sublinea") = oLibro.Range("I" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("J" & i).Value IsNot Nothing Then
                        row("codigo_padre") = oLibro.Range("J" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("K" & i).Value IsNot Nothing Then
                        ' nombre_estilo is the last sort key, so it only orders rows that already
                        ' tie on temporada, marca and linea.
                        row("nombre_estilo") = oLibro.Range("K" & i).Value.ToString.ToUpper

                    End If

                    ' Column L is not read, and descripcion comes from M. Every later column
                    ' letter is tied to a fixed field, so inserting or moving a sheet column
                    ' shifts all of them.
                    If oLibro.Range("M" & i).Value IsNot Nothing Then
                        row("descripcion") = oLibro.Range("M" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("N" & i).Value IsNot Nothing Then
                        ' material holds the name only; the idmaterial column next to it stays
                        ' DBNull.
                        row("material") = oLibro.Range("N" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("O" & i).Value IsNot Nothing Then
                        row("raya_print_solido") = oLibro.Range("O" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("P" & i).Value IsNot Nothing Then
                        ' color comes from column P, which sits in the middle of the sheet, but it
                        ' lands in the color column at the end of the table.
                        row("color") = oLibro.Range("P" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("Q" & i).Value IsNot Nothing Then
                        row("tipo") = oLibro.Range("Q" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("R" & i).Value IsNot Nothing Then
                        row("origen") = oLibro.Range("R" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("S" & i).Value IsNot Nothing Then
                        ' nro_pi is a text column, so a number cell such as 1520 is stored as the
                        ' text "1520" and not as a number.
                        row("nro_pi") = oLibro.Range("S" & i).Value.ToString.ToUpper


                    End If
                    If oLibro.Range("T" & i).Value IsNot Nothing Then
                        ' The cell text goes into a Decimal column, and the DataRow converts it on
                        ' assignment. Text that does not convert throws, and the Catch then aborts
                        ' the whole import rather than skipping the row. Empty text and an empty
                        ' cell both leave DBNull. Every numeric column from here to CC follows the
                        ' same pattern.
                        row("costo_fob_me_plan") = IIf(oLibro.Range("T" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("T" & i).Value.ToString)

                    End If
                    If oLibro.Range("U" & i).Value IsNot Nothing Then
                        ' IIf evaluates all three of its arguments before it picks one, so each of
                        ' these lines reads the cell's Value from Excel more than once. The
                        ' empty-text test and the stored text both come from ToString on the same
                        ' value.
                        row("costo_unit_local_plan") = IIf(oLibro.Range("U" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("U" & i).Value.ToString)

                    End If
                    If oLibro.Range("V" & i).Value IsNot Nothing Then
                        ' Worked example: a cell holding 12.5 is read as a Double, its ToString
                        ' gives "12.5", and the Decimal column stores 12.5. A cell holding the
                        ' text "N/A" instead throws on assignment.
                        row("costo_unit_me_plan") = IIf(oLibro.Range("V" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("V" & i).Value.ToString)

                    End If
                    If oLibro.Range("W" & i).Value IsNot Nothing Then
                        row("costo_fob_me_ajus") = IIf(oLibro.Range("W" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("W" & i).Value.ToString)

                    End If
                    If oLibro.Range("X" & i).Value IsNot Nothing Then
                        row("costo_unit_local_ajus") = IIf(oLibro.Range("X" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("X" & i).Value.ToString)

                    End If
                    If oLibro.Range("Y" & i).Value IsNot Nothing Then
                        row("costo_unit_me_ajus") = IIf(oLibro.Range("Y" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("Y" & i).Value.ToString)

                    End If
                    If oLibro.Range("Z" & i).Value IsNot Nothing Then
                        row("costo_fob_me_neg") = IIf(oLibro.Range("Z" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("Z" & i).Value.ToString)

                    End If
                    If oLibro.Range("AA" & i).Value IsNot Nothing Then
                        row("costo_unit_local_neg") = IIf(oLibro.Range("AA" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AA" & i).Value.ToString)

                    End If
                    If oLibro.Range("AB" & i).Value IsNot Nothing Then
                        row("costo_unit_me_neg") = IIf(oLibro.Range("AB" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AB" & i).Value.ToString)

                    End If
                    If oLibro.Range("AC" & i).Value IsNot Nothing Then
                        ' proveedor holds the supplier text only; idproveedor is not derived from
                        ' it here.
                        row("proveedor") = oLibro.Range("AC" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("AD" & i).Value IsNot Nothing Then
                        row("flag_core") = oLibro.Range("AD" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("AE" & i).Value IsNot Nothing Then
                        row("lifecycle") = oLibro.Range("AE" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("AF" & i).Value IsNot Nothing Then
                        row("ranking_vta_color") = oLibro.Range("AF" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("AG" & i).Value IsNot Nothing Then
                        row("mesa") = oLibro.Range("AG" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("AH" & i).Value IsNot Nothing Then
                        row("evento") = oLibro.Range("AH" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("AI" & i).Value IsNot Nothing Then
                        ' pvp follows the numeric pattern: a cell of 59.9 becomes the text "59.9"
                        ' and is stored as Decimal 59.9, while a cell with empty text stays
                        ' DBNull.
                        row("pvp") = IIf(oLibro.Range("AI" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AI" & i).Value.ToString)

                    End If
                    If oLibro.Range("AJ" & i).Value IsNot Nothing Then
                        ' Value returns the cell's underlying number, not the text Excel shows. A
                        ' cell displayed as 35% arrives as 0.35 and is stored as 0.35 rather than
                        ' 35, and the same holds for the other porcentaje columns.
                        row("porcentaje_imu") = IIf(oLibro.Range("AJ" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AJ" & i).Value.ToString)

                    End If
                    If oLibro.Range("AK" & i).Value IsNot Nothing Then
                        row("porcentaje_dscto") = IIf(oLibro.Range("AK" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AK" & i).Value.ToString)

                    End If
                    If oLibro.Range("AL" & i).Value IsNot Nothing Then
                        row("porcentaje_prom") = IIf(oLibro.Range("AL" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AL" & i).Value.ToString)

                    End If
                    If oLibro.Range("AM" & i).Value IsNot Nothing Then
                        row("porcentaje_gm_sb") = IIf(oLibro.Range("AM" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AM" & i).Value.ToString)

                    End If
                    If oLibro.Range("AN" & i).Value IsNot Nothing Then
                        row("vta_retail") = IIf(oLibro.Range("AN" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AN" & i).Value.ToString)

                    End If
                    If oLibro.Range("AO" & i).Value IsNot Nothing Then
                        row("vta_neta_sell_out") = IIf(oLibro.Range("AO" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AO" & i).Value.ToString)

                    End If
                    If oLibro.Range("AP" & i).Value IsNot Nothing Then
                        row("vta_costo") = IIf(oLibro.Range("AP" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AP" & i).Value.ToString)

                    End If
                    If oLibro.Range("AQ" & i).Value IsNot Nothing Then
                        ' contribucion is taken from the sheet as it stands, and nothing in this
                        ' method computes it from the sales or cost columns.
                        row("contribucion") = IIf(oLibro.Range("AQ" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AQ" & i).Value.ToString)

                    End If
                    If oLibro.Range("AR" & i).Value IsNot Nothing Then
                        ' tallas and curva are text columns, so they keep their cell text
                        ' upper-cased even when it is numeric.
                        row("tallas") = oLibro.Range("AR" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("AS" & i).Value IsNot Nothing Then
                        row("curva") = oLibro.Range("AS" & i).Value.ToString.ToUpper

                    End If
                    If oLibro.Range("AT" & i).Value IsNot Nothing Then
                        ' talla1 to talla7 come from AT to AZ, and unds1 to unds7 come from BA to
                        ' BG. The pairs line up only by position, so talla3 and unds3 belong to
                        ' the same slot.
                        row("talla1") = IIf(oLibro.Range("AT" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AT" & i).Value.ToString)

                    End If
                    If oLibro.Range("AU" & i).Value IsNot Nothing Then
                        row("talla2") = IIf(oLibro.Range("AU" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AU" & i).Value.ToString)

                    End If
                    If oLibro.Range("AV" & i).Value IsNot Nothing Then
                        row("talla3") = IIf(oLibro.Range("AV" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AV" & i).Value.ToString)

                    End If
                    If oLibro.Range("AW" & i).Value IsNot Nothing Then
                        row("talla4") = IIf(oLibro.Range("AW" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AW" & i).Value.ToString)

                    End If
                    If oLibro.Range("AX" & i).Value IsNot Nothing Then
                        row("talla5") = IIf(oLibro.Range("AX" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AX" & i).Value.ToString)

                    End If
                    If oLibro.Range("AY" & i).Value IsNot Nothing Then
                        row("talla6") = IIf(oLibro.Range("AY" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AY" & i).Value.ToString)

                    End If
                    If oLibro.Range("AZ" & i).Value IsNot Nothing Then
                        row("talla7") = IIf(oLibro.Range("AZ" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("AZ" & i).Value.ToString)

                    End If
                    If oLibro.Range("BA" & i).Value IsNot Nothing Then
                        ' unds1 starts the seven unit columns that mirror the seven talla columns
                        ' read just above.
                        row("unds1") = IIf(oLibro.Range("BA" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BA" & i).Value.ToString)

                    End If
                    If oLibro.Range("BB" & i).Value IsNot Nothing Then
                        row("unds2") = IIf(oLibro.Range("BB" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BB" & i).Value.ToString)

                    End If
                    If oLibro.Range("BC" & i).Value IsNot Nothing Then
                        row("unds3") = IIf(oLibro.Range("BC" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BC" & i).Value.ToString)

                    End If
                    If oLibro.Range("BD" & i).Value IsNot Nothing Then
                        row("unds4") = IIf(oLibro.Range("BD" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BD" & i).Value.ToString)

                    End If
                    If oLibro.Range("BE" & i).Value IsNot Nothing Then
                        row("unds5") = IIf(oLibro.Range("BE" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BE" & i).Value.ToString)

                    End If
                    If oLibro.Range("BF" & i).Value IsNot Nothing Then
                        row("unds6") = IIf(oLibro.Range("BF" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BF" & i).Value.ToString)

                    End If
                    If oLibro.Range("BG" & i).Value IsNot Nothing Then
                        row("unds7") = IIf(oLibro.Range("BG" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BG" & i).Value.ToString)

                    End If
                    If oLibro.Range("BH" & i).Value IsNot Nothing Then
                        ' unds_x_curva is read as given, and nothing checks it against the unds1
                        ' to unds7 values.
                        row("unds_x_curva") = IIf(oLibro.Range("BH" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BH" & i).Value.ToString)

                    End If
                    If oLibro.Range("BI" & i).Value IsNot Nothing Then
                        row("curva_cluster_a") = IIf(oLibro.Range("BI" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BI" & i).Value.ToString)

                    End If
                    If oLibro.Range("BJ" & i).Value IsNot Nothing Then
                        row("curva_cluster_b") = IIf(oLibro.Range("BJ" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BJ" & i).Value.ToString)

                    End If
                    If oLibro.Range("BK" & i).Value IsNot Nothing Then
                        ' The column name written here differs only in case from the declared
                        ' curva_cluster_c; it resolves because DataRow matches the name without
                        ' regard to case.
                        row("curva_cluster_C") = IIf(oLibro.Range("BK" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BK" & i).Value.ToString)

                    End If
                    If oLibro.Range("BL" & i).Value IsNot Nothing Then
                        row("curva_tradicional") = IIf(oLibro.Range("BL" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BL" & i).Value.ToString)

                    End If
                    If oLibro.Range("BM" & i).Value IsNot Nothing Then
                        row("curva_txd") = IIf(oLibro.Range("BM" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BM" & i).Value.ToString)

                    End If
                    If oLibro.Range("BN" & i).Value IsNot Nothing Then
                        ' The dist_ columns in BN to BR follow the same order as the curva_
                        ' columns in BI to BM: cluster a, b, c, tradicional, txd.
                        row("dist_cluster_a") = IIf(oLibro.Range("BN" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BN" & i).Value.ToString)

                    End If
                    If oLibro.Range("BO" & i).Value IsNot Nothing Then
                        row("dist_cluster_b") = IIf(oLibro.Range("BO" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BO" & i).Value.ToString)

                    End If
                    If oLibro.Range("BP" & i).Value IsNot Nothing Then
                        row("dist_cluster_c") = IIf(oLibro.Range("BP" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BP" & i).Value.ToString)

                    End If
                    If oLibro.Range("BQ" & i).Value IsNot Nothing Then
                        row("dist_tradicional") = IIf(oLibro.Range("BQ" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BQ" & i).Value.ToString)

                    End If
                    If oLibro.Range("BR" & i).Value IsNot Nothing Then
                        row("dist_txd") = IIf(oLibro.Range("BR" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BR" & i).Value.ToString)

                    End If
                    If oLibro.Range("BS" & i).Value IsNot Nothing Then
                        ' The unid_ columns in BS to BW repeat that same five-way order.
                        row("unid_cluster_a") = IIf(oLibro.Range("BS" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BS" & i).Value.ToString)

                    End If
                    If oLibro.Range("BT" & i).Value IsNot Nothing Then
                        row("unid_cluster_b") = IIf(oLibro.Range("BT" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BT" & i).Value.ToString)

                    End If
                    If oLibro.Range("BU" & i).Value IsNot Nothing Then
                        row("unid_cluster_c") = IIf(oLibro.Range("BU" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BU" & i).Value.ToString)

                    End If
                    If oLibro.Range("BV" & i).Value IsNot Nothing Then
                        row("unid_tradicional") = IIf(oLibro.Range("BV" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BV" & i).Value.ToString)

                    End If
                    If oLibro.Range("BW" & i).Value IsNot Nothing Then
                        row("unid_txd") = IIf(oLibro.Range("BW" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BW" & i).Value.ToString)

                    End If
                    If oLibro.Range("BX" & i).Value IsNot Nothing Then
                        ' unds_totales is stored as read, and nothing sums the unid_ columns to
                        ' check it.
                        row("unds_totales") = IIf(oLibro.Range("BX" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BX" & i).Value.ToString)

                    End If
                    If oLibro.Range("BY" & i).Value IsNot Nothing Then
                        ' boutique_a to boutique_c and txd_a, txd_b close the run of numeric
                        ' columns, which ends at CC.
                        row("boutique_a") = IIf(oLibro.Range("BY" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BY" & i).Value.ToString)

                    End If
                    If oLibro.Range("BZ" & i).Value IsNot Nothing Then
                        row("boutique_b") = IIf(oLibro.Range("BZ" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("BZ" & i).Value.ToString)

                    End If
                    If oLibro.Range("CA" & i).Value IsNot Nothing Then
                        row("boutique_c") = IIf(oLibro.Range("CA" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("CA" & i).Value.ToString)

                    End If
                    If oLibro.Range("CB" & i).Value IsNot Nothing Then
                        row("txd_a") = IIf(oLibro.Range("CB" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("CB" & i).Value.ToString)

                    End If
                    If oLibro.Range("CC" & i).Value IsNot Nothing Then
                        row("txd_b") = IIf(oLibro.Range("CC" & i).Value.ToString = "", System.DBNull.Value, oLibro.Range("CC" & i).Value.ToString)

                    End If
                    If oLibro.Range("CD" & i).Value IsNot Nothing Then
                        ' The stored text keeps any spaces from the cell, so " marzo" is stored as
                        ' " MARZO" and matches none of the month tests below.
                        row("mes_activacion") = oLibro.Range("CD" & i).Value.ToString.ToUpper


                        ' Month names are matched after upper-casing, so "marzo" becomes "MARZO"
                        ' and gives "3". Both spellings of September give "9". Any other text is
                        ' kept in mes_activacion while idmes_activacion stays DBNull.
                        If oLibro.Range("CD" & i).Value.ToString.ToUpper = "ENERO" Then
                            ' Each month test runs on its own, even after an earlier one has
                            ' matched. The twelve texts are all different, so at most one of them
                            ' sets the value.
                            row("idmes_activacion") = "1"
                        End If
                        If oLibro.Range("CD" & i).Value.ToString.ToUpper = "FEBRERO" Then
                            row("idmes_activacion") = "2"
                        End If
                        If oLibro.Range("CD" & i).Value.ToString.ToUpper = "MARZO" Then
                            row("idmes_activacion") = "3"
                        End If
                        If oLibro.Range("CD" & i).Value.ToString.ToUpper = "ABRIL" Then
                            row("idmes_activacion") = "4"
                        End If
                        If oLibro.Range("CD" & i).Value.ToString.ToUpper = "MAYO" Then
                            row("idmes_activacion") = "5"
                        End If
                        If oLibro.Range("CD" & i).Value.ToString.ToUpper = "JUNIO" Then
                            row("idmes_activacion") = "6"
                        End If
                        If oLibro.Range("CD" & i).Value.ToString.ToUpper = "JULIO" Then
                            row("idmes_activacion") = "7"
                        End If
                        If oLibro.Range("CD" & i).Value.ToString.ToUpper = "AGOSTO" Then
                            row("idmes_activacion") = "8"
                        End If
                        If (oLibro.Range("CD" & i).Value.ToString.ToUpper = "SETIEMBRE") Or (oLibro.Range("CD" & i).Value.ToString.ToUpper = "SEPTIEMBRE") Then
                            ' Worked example: "setiembre" and "SEPTIEMBRE" both upper-case to a
                            ' text that this test accepts, and both give "9".
                            row("idmes_activacion") = "9"
                        End If
                        If oLibro.Range("CD" & i).Value.ToString.ToUpper = "OCTUBRE" Then
                            row("idmes_activacion") = "10"
                        End If
                        If oLibro.Range("CD" & i).Value.ToString.ToUpper = "NOVIEMBRE" Then
                            row("idmes_activacion") = "11"
                        End If
                        If oLibro.Range("CD" & i).Value.ToString.ToUpper = "DICIEMBRE" Then
                            ' Month numbers are stored as strings without a leading zero, so "12"
                            ' comes after "1" and before "2" when they are compared as text.
                            row("idmes_activacion") = "12"
                        End If

                    End If
                    If oLibro.Range("CE" & i).Value IsNot Nothing Then
                        ' This date column has no empty-text check, unlike the four that follow,
                        ' so its text must convert to DateTime or the import stops. An empty cell
                        ' still leaves DBNull.
                        row("fechatienda") = oLibro.Range("CE" & i).Value.ToString.ToUpper
                    End If

                    If oLibro.Range("CF" & i).Value IsNot Nothing Then
                        If Not oLibro.Range("CF" & i).Value.ToString = "" Then
                            ' The empty-text check leaves fecha_plan as DBNull instead of letting
                            ' an empty string fail the DateTime conversion. Any non-empty text
                            ' still has to convert to a date.
                            row("fecha_plan") = oLibro.Range("CF" & i).Value.ToString.ToUpper
                        End If
                    End If
                    If oLibro.Range("CG" & i).Value IsNot Nothing Then
                        If Not oLibro.Range("CG" & i).Value.ToString = "" Then
                            row("fecha_ajustada") = oLibro.Range("CG" & i).Value.ToString.ToUpper
                        End If
                    End If
                    If oLibro.Range("CH" & i).Value IsNot Nothing Then
                        If Not oLibro.Range("CH" & i).Value.ToString = "" Then
                            ' The name is written in a different case from the declared
                            ' fecha_compra_oc column, and it still resolves through the same
                            ' case-insensitive lookup.
                            row("fecha_compra_OC") = oLibro.Range("CH" & i).Value.ToString.ToUpper
                        End If
                    End If
                    If oLibro.Range("CI" & i).Value IsNot Nothing Then
                        If Not oLibro.Range("CI" & i).Value.ToString = "" Then
                            ' fecha_ampliada follows the same rule as fecha_plan: empty text is
                            ' skipped, and any other text must read as a date.
                            row("fecha_ampliada") = oLibro.Range("CI" & i).Value.ToString.ToUpper
                        End If
                    End If
                    If oLibro.Range("CJ" & i).Value IsNot Nothing Then
                        If Not oLibro.Range("CJ" & i).Value.ToString = "" Then
                            ' embarque is a text column, but empty text is skipped here, so it
                            ' stays DBNull rather than becoming an empty string.
                            row("embarque") = oLibro.Range("CJ" & i).Value.ToString.ToUpper
                        End If
                    End If
                    If oLibro.Range("CK" & i).Value IsNot Nothing Then
                        ' detalle_lote has no empty-text check, so a cell holding empty text is
                        ' stored as an empty string, while an empty embarque stays DBNull.
                        row("detalle_lote") = oLibro.Range("CK" & i).Value.ToString.ToUpper
                    End If
                    If oLibro.Range("CL" & i).Value IsNot Nothing Then
                        ' metros and costo are Decimal columns read without an empty-text check,
                        ' so any text in them must convert to a number.
                        row("metros") = oLibro.Range("CL" & i).Value.ToString.ToUpper
                    End If
                    If oLibro.Range("CM" & i).Value IsNot Nothing Then
                        ' A cell with empty text here stops the import, because empty text cannot
                        ' become a Decimal.
                        row("costo") = oLibro.Range("CM" & i).Value.ToString.ToUpper
                    End If
                    If oLibro.Range("CN" & i).Value IsNot Nothing Then
                        ' Unlike the other cost columns, empty text here becomes 0 instead of
                        ' DBNull. The raw cell value is stored rather than its text.
                        row("costo_fob_me_real") = IIf(oLibro.Range("CN" & i).Value.ToString.ToUpper = "", "0", oLibro.Range("CN" & i).Value)
                    End If
                    If oLibro.Range("CO" & i).Value IsNot Nothing Then
                        ' Empty text also becomes 0 here, so a cell holding an empty string never
                        ' leaves this column DBNull.
                        row("costo_unit_mn_real") = IIf(oLibro.Range("CO" & i).Value.ToString.ToUpper = "", "0", oLibro.Range("CO" & i).Value.ToString.ToUpper)
                    End If
                    If oLibro.Range("CP" & i).Value IsNot Nothing Then
                        ' almacen, from CP, is the last sheet column read. Any columns to the
                        ' right of CP are ignored.
                        row("almacen") = oLibro.Range("CP" & i).Value.ToString.ToUpper
                    End If
                    ' The row is added only after all columns have been assigned. A conversion
                    ' failure on any column therefore never leaves a half-filled row in the table,
                    ' because the exception ends the import first.
                    dt.Rows.Add(row)
                End If

            End While
            ' This marks the loaded rows Unchanged before the sorted copy is built from the view.
            dt.AcceptChanges()
            ' Keys apply in this order. asc is written only after nombre_estilo, but the first
            ' three keys also sort ascending by default. Rows with DBNull in a key sort before
            ' rows with a value.
            dt.DefaultView.Sort = "temporada, marca, linea, nombre_estilo asc"
            ' ToTable builds a new table in view order, and dt is pointed at it, so the caller
            ' receives the sorted copy rather than the table the rows were added to.
            dt = dt.DefaultView.ToTable

            ' By this point the sorted table no longer depends on the workbook, so the sheet and
            ' collection references can be dropped before Excel is closed.
            oLibro = Nothing
            oBoletas = Nothing
            ' Quit closes the Excel instance that was started above. It is reached only when the
            ' loop and the sort finished without an exception.
            oXL.Quit()

        Catch ex As Exception
            ' If Quit itself throws here, that exception leaves the Catch instead of the wrapped
            ' one, and the row number is lost.
            If oXL IsNot Nothing Then oXL.Quit()
            ' Callers get a plain Exception carrying only the message and the row number. The
            ' original exception is not attached as InnerException, so its type and stack trace
            ' are not passed on.
            Throw New Exception(ex.Message & " Ver fila : " & i)
        End Try
        ' This is reached only on success. It returns the sorted copy built from the view, whose
        ' rows were copied from the table that had just been accepted.
        Return dt

    End Function


End Class
