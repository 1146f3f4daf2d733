' Reads a product-load workbook through Excel automation and returns a table of product rows. In
' that table, text values have been resolved to catalogue codes, and each row carries an error
' message listing what could not be resolved. ImportarPlantillaProd first builds empty in-memory
' tables, then fills them in a fixed order: product rows from the first sheet and lookup
' catalogues from sheets 2 through 20, where most attribute sheets are merged into one table
' tagged by a numeric attribute id. Only after every sheet has been read does it walk the product
' rows, match each value against the catalogues with DataTable.Select, and write codes,
' abbreviations and messages into an empty copy of the product table. The supplier table passed in
' by the caller is matched against each row's tax id, and TipoCarga decides whether two of the
' lookups are mandatory. The Excel instance is told to quit in a Finally block whether or not
' reading succeeds.
Imports System.Data.OleDb
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Office.Interop

Partial Public Class Excel_DAO


    ''' <summary>
    ''' Returns one row per product line found on the first sheet, with code and abbreviation
    ''' columns filled where lookups succeeded and the Error column naming the rest. NombreArchivo
    ''' is the workbook path. TB_Proveedor must expose numero_identidad and idpersona columns.
    ''' TipoCarga = 1 makes the made-in and purchase-type columns mandatory. Rows with lookup errors
    ''' are still returned rather than raising an exception, so callers must inspect the Error
    ''' column of each row.
    ''' </summary>
    Public Shared Function ImportarPlantillaProd(NombreArchivo As String, TB_Proveedor As DataTable, TipoCarga As Integer) As DataTable

        ' Replaced by a column-for-column copy of dtProductos just before validation; every row
        ' returned by the function is built in that copy.
        Dim TB_Lista As New DataTable
        Dim dr As DataRow
        ' Holds each explicitly built column in turn; it is reassigned with New before every use
        ' so that no single instance is ever added twice.
        Dim dc As New DataColumn


        Dim r As DataRow
        ' In VB, one As New clause on several names gives each variable its own new instance, so
        ' dtProductos, dtCategoria and dtLinea are three separate tables.
        Dim dtProductos, dtCategoria, dtLinea As New DataTable
        Dim dtSublinea As New DataTable
        Dim TB_TipoProducto As New DataTable
        Dim TB_Unidad As New DataTable
        Dim TB_Marca As New DataTable
        Dim TB_Caracteristica As New DataTable
        Dim dtPrecios As New DataTable

        ' Row counter reported in messages. It starts at 2 and is incremented once per product
        ' before that product is validated, so the first product reports 3, its row number on the
        ' sheet. It is declared outside the Try so the outer Catch can append it; a failure while
        ' the sheets are still being read therefore reports 2.
        Dim am As Integer = 2


        Try

            ' Staging table for the raw product values from the first sheet. Its text columns hold
            ' the uppercased cell values, while the code, id and abbreviation columns stay empty
            ' here and are only filled in the validated copy.
            With dtProductos

                .Columns.Add("idtemporada", GetType(Integer))
                .Columns.Add("temporada", GetType(String))

                ' A fresh DataColumn is needed for each column because an instance can belong to
                ' only one table and adding it twice throws. Columns built this way get a Caption
                ' that differs from the ColumnName, and the caption is what appears in the Error
                ' text; for example, a failed brand lookup adds Marca, not marca.
                dc = New DataColumn
                With dc
                    .DataType = System.Type.GetType("System.String")
                    .ColumnName = "marca"
                    .Caption = "Marca"
                End With
                dtProductos.Columns.Add(dc)


                dc = New DataColumn
                With dc
                    .DataType = System.Type.GetType("System.String")
                    .ColumnName = "categoria"
                    .Caption = "Categoria"
                End With
                dtProductos.Columns.Add(dc)


                dc = New DataColumn
                With dc
                    .DataType = System.Type.GetType("System.String")
                    .ColumnName = "linea"
                    .Caption = "Linea"
                End With
                dtProductos.Columns.Add(dc)


                dc = New DataColumn
                With dc
                    .DataType = System.Type.GetType("System.String")
                    .ColumnName = "sublinea"
                    .Caption = "Sub_Linea"
                End With
                dtProductos.Columns.Add(dc)

                dc = New DataColumn
                With dc
                    .DataType = System.Type.GetType("System.String")
                    .ColumnName = "unidad_minima"
                    .Caption = "Unidad_Minima"
                End With
                dtProductos.Columns.Add(dc)

                .Columns.Add("nombre_producto", GetType(String))
                .Columns.Add("linea_contable", GetType(String))

                .Columns.Add("codigo_padre", GetType(String))
                .Columns.Add("codigo_hijo", GetType(String))
                .Columns.Add("desc_padre", GetType(String))
                .Columns.Add("descripcion", GetType(String))

                .Columns.Add("talla", GetType(String))
                .Columns.Add("color", GetType(String))
                ' The only numeric raw value; during validation its zero or non-zero value decides
                ' whether a price error is reported.
                .Columns.Add("precio", GetType(Decimal))

                .Columns.Add("lista", GetType(String))

                .Columns.Add("codigo_barra", GetType(String))
                .Columns.Add("codigo_compra", GetType(String))
                .Columns.Add("hecho_en", GetType(String))

                .Columns.Add("genero", GetType(String))

                .Columns.Add("empaques", GetType(String))
                .Columns.Add("tejido", GetType(String))
                .Columns.Add("coleccion", GetType(String))

                dc = New DataColumn
                With dc
                    .DataType = System.Type.GetType("System.String")
                    .ColumnName = "tipo_producto"
                    .Caption = "Tipo_Producto"
                End With
                dtProductos.Columns.Add(dc)

                ' From here on the columns receive keys and abbreviations copied from the
                ' catalogue tables; they remain DBNull in dtProductos and are written only into
                ' the rows of the result copy.
                .Columns.Add("codigo_linea", GetType(Integer))
                .Columns.Add("codigo_categoria", GetType(Integer))
                .Columns.Add("codigo_marca", GetType(Integer))
                .Columns.Add("temporada_abreviado", GetType(String))
                .Columns.Add("marca_abreviado", GetType(String))
                .Columns.Add("linea_abreviado", GetType(String))
                .Columns.Add("codigo_color", GetType(Integer))
                .Columns.Add("color_abreviado", GetType(String))
                .Columns.Add("codigo_talla", GetType(Integer))
                .Columns.Add("talla_abreviado", GetType(String))
                .Columns.Add("codigo_lista", GetType(Integer))
                .Columns.Add("codigo_lineac", GetType(Integer))
                .Columns.Add("lineac_abreviado", GetType(String))

                ' Typed String, unlike the other code columns, because the unit catalogue key
                ' codigo_unimed is read and stored as text.
                .Columns.Add("codigo_unidad", GetType(String))
                .Columns.Add("codigo_sublinea", GetType(Integer))

                .Columns.Add("codigo_hecho", GetType(Integer))
                .Columns.Add("codigo_genero", GetType(Integer))
                .Columns.Add("codigo_empaque", GetType(Integer))
                .Columns.Add("codigo_tejido", GetType(Integer))
                .Columns.Add("codigo_coleccion", GetType(Integer))
                .Columns.Add("codigo_tiproducto", GetType(Integer))
                .Columns.Add("tiproducto_abreviado", GetType(String))

                .Columns.Add("idtipcompra", GetType(Integer))
                .Columns.Add("dstipcompra", GetType(String))

                ' ruc keeps the sheet value as read; idpersona receives the key of the matching
                ' row in the caller's supplier table.
                .Columns.Add("ruc", GetType(String))
                .Columns.Add("idpersona", GetType(String))
                .Columns.Add("cod_subCaracteristica", GetType(String))
                .Columns.Add("dsSubCaracteristica", GetType(String))
                .Columns.Add("codMaterial", GetType(String))
                .Columns.Add("dsMaterial", GetType(String))

                ' Set only when at least one check for the row failed. The text is "Fila", the row
                ' number, "Columna", then the captions of the failed columns.
                .Columns.Add("Error", GetType(String))

            End With


            ' Category catalogue from sheet 2: column A id, B name, C abbreviation.
            With dtCategoria

                .Columns.Add("idcategoria", GetType(Integer))
                .Columns.Add("categoria", GetType(String))
                .Columns.Add("abreviado", GetType(String))

            End With

            ' Line catalogue from sheet 3, with the owning category id in column D; a product's
            ' line name is accepted only under its own category.
            With dtLinea

                .Columns.Add("idlinea", GetType(Integer))
                .Columns.Add("linea", GetType(String))
                .Columns.Add("abreviado", GetType(String))
                .Columns.Add("idcategoria", GetType(Integer))

            End With

            ' Sub-line catalogue from sheet 4: A id, B name, C abbreviation, D category id, E line
            ' id. Both ids take part in the product lookup.
            With dtSublinea

                .Columns.Add("idsublinea", GetType(Integer))
                .Columns.Add("sublinea", GetType(String))
                .Columns.Add("abreviado", GetType(String))
                .Columns.Add("idlinea", GetType(Integer))
                .Columns.Add("idcategoria", GetType(Integer))

            End With

            ' Catalogue from sheet 5. It is matched against the product's linea_contable value
            ' (column H), not against its tipo_producto column.
            With TB_TipoProducto

                .Columns.Add("idtipoproducto", GetType(Integer))
                .Columns.Add("tipoproducto", GetType(String))
                .Columns.Add("abreviado", GetType(String))

            End With

            ' Unit catalogue from sheet 6. Products are matched on its unidad_medida text (column
            ' B), and the string key codigo_unimed is copied to codigo_unidad.
            With TB_Unidad

                .Columns.Add("codigo_unimed", GetType(String))
                .Columns.Add("unidad_medida", GetType(String))
                .Columns.Add("abreviado", GetType(String))

            End With


            ' Brand catalogue from sheet 7; the brand key matched here also decides later whether
            ' the supplier check runs.
            With TB_Marca 'Codigo_marca	Marca	Abreviado

                .Columns.Add("codigo_marca", GetType(Integer))
                .Columns.Add("marca", GetType(String))
                .Columns.Add("abreviado", GetType(String))

            End With

            ' Shared catalogue for sheets 8 to 16 and 18 to 20. Each loading loop tags its rows
            ' with a fixed idcaracteristica, and every lookup filters on that same tag, so a
            ' description only has to be unique within its own tag. Sheets 18 to 20 supply no
            ' abbreviation, so those rows keep it DBNull.
            With TB_Caracteristica

                .Columns.Add("id", GetType(Integer))
                .Columns.Add("descripcion", GetType(String))
                .Columns.Add("abreviado", GetType(String))
                .Columns.Add("idcaracteristica", GetType(Integer))

            End With

            ' Price-list catalogue from sheet 17; a product's lista text is matched against
            ' dsprecio.
            With dtPrecios
                .Columns.Add("idprecio", GetType(Integer))
                .Columns.Add("dsprecio", GetType(String))

            End With

            ' The tables have no rows yet, so these calls only reset change tracking; row state
            ' plays no part in the Select filters used later.
            dtProductos.AcceptChanges()
            dtCategoria.AcceptChanges()
            dtLinea.AcceptChanges()
            dtSublinea.AcceptChanges()
            TB_TipoProducto.AcceptChanges()
            TB_Unidad.AcceptChanges()
            TB_Marca.AcceptChanges()
            TB_Caracteristica.AcceptChanges()
            dtPrecios.AcceptChanges()

            ' Starts a new Excel instance through COM interop. The inner Try/Finally makes sure
            ' Quit is requested even when opening or reading the workbook throws.
            With New Excel.Application
                Try
                With .Workbooks
                    ' Opens the file with UpdateLinks passed as DBNull and ReadOnly set to True,
                    ' so nothing is written back to it. The workbook is then reached as .Item(1),
                    ' which relies on it being the only workbook in this new instance.
                    .Open(NombreArchivo, DBNull.Value, True)
                    ' Sheets are taken by position, not by name. The workbook must keep this order
                    ' of twenty sheets: moving or inserting a sheet feeds the wrong data to the
                    ' loops below, and a workbook with fewer sheets makes one of these lines
                    ' throw.
                    Dim sheetProducto As Excel.Worksheet = .Item(1).Sheets(1)
                    Dim sheetCategoria As Excel.Worksheet = .Item(1).Sheets(2)
                    Dim sheetLinea As Excel.Worksheet = .Item(1).Sheets(3)
                    Dim sheetSublinea As Excel.Worksheet = .Item(1).Sheets(4)
                    Dim sheetTipoProducto As Excel.Worksheet = .Item(1).Sheets(5)
                    Dim sheetUnidad As Excel.Worksheet = .Item(1).Sheets(6)
                    Dim sheetMarca As Excel.Worksheet = .Item(1).Sheets(7)
                    Dim sheetTemporada As Excel.Worksheet = .Item(1).Sheets(8)

                    Dim sheetColor As Excel.Worksheet = .Item(1).Sheets(9)
                    Dim sheetTalla As Excel.Worksheet = .Item(1).Sheets(10)

                    Dim sheetCaracteristica As Excel.Worksheet = .Item(1).Sheets(11)

                    Dim sheetHechoEn As Excel.Worksheet = .Item(1).Sheets(12)
                    Dim sheetGeneros As Excel.Worksheet = .Item(1).Sheets(13)
                    Dim sheetEmpaques As Excel.Worksheet = .Item(1).Sheets(14)
                    Dim sheetTejidos As Excel.Worksheet = .Item(1).Sheets(15)
                    Dim sheetColecciones As Excel.Worksheet = .Item(1).Sheets(16)
                    Dim sheetListaPrecios As Excel.Worksheet = .Item(1).Sheets(17)
                    Dim sheetTipCompras As Excel.Worksheet = .Item(1).Sheets(18)

                    Dim sheetSubCaracteristica As Excel.Worksheet = .Item(1).Sheets(19)

                    Dim sheetMateriales As Excel.Worksheet = .Item(1).Sheets(20)


                    ' ''Leer Producto
                    Dim continuar As Boolean = True
                    ' i begins at 2 and is incremented before the first read, so products are read
                    ' from row 3 onward, leaving two header rows. The catalogue loops below reset
                    ' i to 1 and so start at row 2.
                    Dim i As Integer = 2
                    Dim a1 As Integer = 1


                    ' continuar is never set to False, so this loop and each catalogue loop end
                    ' only through Exit While at the first row whose column A is empty. A blank
                    ' row in the middle of a sheet therefore cuts off every row after it.
                    While continuar = True

                        i = i + 1

                        ' The late-bound comparison with Nothing is true for an empty cell. Under
                        ' VB's rules it is also true for a cell holding an empty string or the
                        ' number 0, which likewise ends the read.
                        If sheetProducto.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If
                        ' Assigning the cell's Object value to a String turns a numeric cell into
                        ' its text form, and turns an empty cell into Nothing.
                        Dim temporada As String = sheetProducto.Range("A" & i).Value
                        Dim marca As String = sheetProducto.Range("B" & i).Value
                        Dim categoria As String = sheetProducto.Range("C" & i).Value
                        Dim linea As String = sheetProducto.Range("D" & i).Value
                        Dim sublinea As String = sheetProducto.Range("E" & i).Value
                        Dim unidad_minima As String = sheetProducto.Range("F" & i).Value
                        Dim nombre_producto As String = sheetProducto.Range("G" & i).Value
                        Dim linea_contable As String = sheetProducto.Range("H" & i).Value
                        Dim codigo_padre As String = sheetProducto.Range("I" & i).Value
                        Dim codigo_hijo As String = sheetProducto.Range("J" & i).Value
                        Dim desc_padre As String = sheetProducto.Range("K" & i).Value
                        Dim descripcion As String = sheetProducto.Range("L" & i).Value
                        Dim talla As String = sheetProducto.Range("M" & i).Value
                        Dim color As String = sheetProducto.Range("N" & i).Value
                        ' An empty price cell converts to 0, while a text cell that is not a
                        ' number throws here. That error reaches the outer Catch, which reports it
                        ' with am still at 2.
                        Dim precio As Decimal = sheetProducto.Range("O" & i).Value
                        Dim lista As String = sheetProducto.Range("P" & i).Value
                        Dim codigo_barra As String = sheetProducto.Range("Q" & i).Value
                        Dim codigo_compra As String = sheetProducto.Range("R" & i).Value
                        Dim hecho_en As String = sheetProducto.Range("S" & i).Value
                        ' Column T holds the purchase type, placed between made-in (S) and gender
                        ' (U). Columns Z, AA and AB hold the supplier tax id, the
                        ' sub-characteristic and the material.
                        Dim dstipcompra As String = sheetProducto.Range("T" & i).Value

                        Dim genero As String = sheetProducto.Range("U" & i).Value
                        Dim empaques As String = sheetProducto.Range("V" & i).Value
                        Dim tejido As String = sheetProducto.Range("W" & i).Value
                        Dim coleccion As String = sheetProducto.Range("X" & i).Value

                        Dim tipo_producto As String = sheetProducto.Range("Y" & i).Value


                        Dim ruc As String = sheetProducto.Range("Z" & i).Value
                        Dim dsSubCaracteristica As String = sheetProducto.Range("AA" & i).Value
                        Dim dsMaterial As String = sheetProducto.Range("AB" & i).Value


                        ' The staging row is filled in sheet column order; each text value is
                        ' written only when non-empty.
                        dr = dtProductos.NewRow


                        ' An empty cell leaves the column DBNull, and non-empty text is
                        ' uppercased. Matching does not depend on the case, because
                        ' DataTable.Select compares strings case-insensitively by default, but the
                        ' uppercased form is what gets copied into the result.
                        If temporada <> "" Then
                            dr("temporada") = temporada.ToUpper
                        End If

                        If marca <> "" Then
                            dr("marca") = marca.ToUpper
                        End If

                        If categoria <> "" Then
                            dr("categoria") = categoria.ToUpper
                        End If

                        If linea <> "" Then
                            dr("linea") = linea.ToUpper
                        End If

                        If sublinea <> "" Then
                            dr("sublinea") = sublinea.ToUpper
                        End If


                        If unidad_minima <> "" Then
                            dr("unidad_minima") = unidad_minima.ToUpper
                        End If


                        If nombre_producto <> "" Then
                            dr("nombre_producto") = nombre_producto.ToUpper
                        End If


                        If linea_contable <> "" Then
                            dr("linea_contable") = linea_contable.ToUpper
                        End If


                        If codigo_padre <> "" Then
                            dr("codigo_padre") = codigo_padre.ToUpper
                        End If

                        If codigo_hijo <> "" Then
                            dr("codigo_hijo") = codigo_hijo.ToUpper
                        End If

                        If desc_padre <> "" Then
                            dr("desc_padre") = desc_padre.ToUpper
                        End If


                        If descripcion <> "" Then
                            dr("descripcion") = descripcion.ToUpper
                        End If


                        If talla <> "" Then
                            dr("talla") = talla.ToUpper
                        End If

                        If color <> "" Then
                            dr("color") = color.ToUpper
                        End If

                        ' Always assigned, so an empty price cell is stored as 0 rather than
                        ' DBNull.
                        dr("precio") = precio

                        If lista <> "" Then
                            dr("lista") = lista.ToUpper
                        End If

                        If codigo_barra <> "" Then
                            dr("codigo_barra") = codigo_barra.ToUpper
                        End If

                        If codigo_compra <> "" Then
                            dr("codigo_compra") = codigo_compra.ToUpper
                        End If

                        If hecho_en <> "" Then
                            dr("hecho_en") = hecho_en.ToUpper
                        End If

                        If dstipcompra <> "" Then
                            dr("dstipcompra") = dstipcompra.ToUpper
                        End If

                        If genero <> "" Then
                            dr("genero") = genero.ToUpper
                        End If


                        If empaques <> "" Then
                            dr("empaques") = empaques.ToUpper
                        End If

                        If tejido <> "" Then
                            dr("tejido") = tejido.ToUpper
                        End If

                        If coleccion <> "" Then
                            dr("coleccion") = coleccion.ToUpper
                        End If

                        If tipo_producto <> "" Then
                            dr("tipo_producto") = tipo_producto.ToUpper
                        End If


                        ' The tax id is copied without uppercasing and without the emptiness check
                        ' the other columns get.
                        dr("ruc") = ruc

                        If dsSubCaracteristica <> "" Then
                            dr("dsSubCaracteristica") = dsSubCaracteristica.ToUpper
                        End If


                        If dsMaterial <> "" Then
                            dr("dsMaterial") = dsMaterial.ToUpper
                        End If

                        ' Every non-blank sheet row becomes a staging row; no validation happens
                        ' at this stage.
                        dtProductos.Rows.Add(dr)

                    End While


                    '****************************************************************
                    i = 1

                    ' Each catalogue loop starts at row 2 (one header row). Ids are read as
                    ' strings and converted when stored in the integer columns, so an id that is
                    ' not a number throws and aborts the whole import.
                    While continuar = True
                        i = i + 1

                        If sheetCategoria.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim idcategoria As String = sheetCategoria.Range("A" & i).Value
                        Dim categoria As String = sheetCategoria.Range("B" & i).Value
                        ' Excel range addresses are not case-sensitive, so the lowercase "c" reads
                        ' column C.
                        Dim abreviado As String = sheetCategoria.Range("c" & i).Value

                        dr = dtCategoria.NewRow
                        dr("idcategoria") = idcategoria
                        dr("categoria") = categoria
                        dr("abreviado") = abreviado

                        dtCategoria.Rows.Add(dr)

                    End While
                    '****************************************************************


                    '****************************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetLinea.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim idlinea As String = sheetLinea.Range("A" & i).Value
                        Dim linea As String = sheetLinea.Range("B" & i).Value
                        Dim abreviado As String = sheetLinea.Range("c" & i).Value
                        ' The category id in column D ties each line to a category; the validation
                        ' step filters lines by the product's own category id.
                        Dim categoria As Integer = sheetLinea.Range("D" & i).Value

                        dr = dtLinea.NewRow
                        dr("idlinea") = idlinea
                        dr("linea") = linea
                        dr("abreviado") = abreviado
                        dr("idcategoria") = categoria

                        dtLinea.Rows.Add(dr)

                    End While
                    '****************************************************************


                    '****************************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetSublinea.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim idsublinea As String = sheetSublinea.Range("A" & i).Value
                        Dim sublinea As String = sheetSublinea.Range("B" & i).Value
                        Dim abreviado As String = sheetSublinea.Range("c" & i).Value
                        ' Column D is stored as idcategoria and column E as idlinea, as the
                        ' assignments below show, whatever the variable names suggest.
                        Dim categoria As Integer = sheetSublinea.Range("D" & i).Value
                        Dim linea As String = sheetSublinea.Range("E" & i).Value

                        dr = dtSublinea.NewRow
                        dr("idsublinea") = idsublinea
                        dr("sublinea") = sublinea
                        dr("abreviado") = abreviado
                        dr("idcategoria") = categoria
                        dr("idlinea") = linea

                        dtSublinea.Rows.Add(dr)

                    End While
                    '****************************************************************
                    'tipo de producto
                    '****************************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetTipoProducto.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        ' Catalogue from sheet 5, read as A id, B name, C abbreviation; it later
                        ' resolves the product's linea_contable value.
                        Dim idtipoproducto As String = sheetTipoProducto.Range("A" & i).Value
                        Dim tipoproducto As String = sheetTipoProducto.Range("B" & i).Value
                        Dim abreviado As String = sheetTipoProducto.Range("C" & i).Value

                        dr = TB_TipoProducto.NewRow
                        dr("idtipoproducto") = idtipoproducto
                        dr("tipoproducto") = tipoproducto
                        dr("abreviado") = abreviado

                        TB_TipoProducto.Rows.Add(dr)

                    End While
                    '*********************************************************************

                    'Unidad de medida
                    '****************************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetUnidad.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        ' Unit keys stay strings end to end; the name in column B is what product
                        ' rows must match.
                        Dim codigo_unimed As String = sheetUnidad.Range("A" & i).Value
                        Dim unidad_medida As String = sheetUnidad.Range("B" & i).Value
                        Dim abreviado As String = sheetUnidad.Range("C" & i).Value

                        dr = TB_Unidad.NewRow
                        dr("codigo_unimed") = codigo_unimed
                        dr("unidad_medida") = unidad_medida
                        dr("abreviado") = abreviado

                        TB_Unidad.Rows.Add(dr)

                    End While
                    '****************************************************************



                    'Marcas
                    '****************************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetMarca.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim codigo_marca As String = sheetMarca.Range("A" & i).Value
                        Dim marca As String = sheetMarca.Range("B" & i).Value
                        Dim abreviado As String = sheetMarca.Range("C" & i).Value

                        dr = TB_Marca.NewRow
                        dr("codigo_marca") = codigo_marca
                        dr("marca") = marca
                        dr("abreviado") = abreviado

                        TB_Marca.Rows.Add(dr)

                    End While


                    '****************************************************************

                    'sheetTemporada
                    '****************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetTemporada.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim id As String = sheetTemporada.Range("A" & i).Value
                        Dim desc As String = sheetTemporada.Range("B" & i).Value
                        Dim abreviado As String = sheetTemporada.Range("C" & i).Value

                        ' Season rows are tagged 1 in the shared catalogue, and the season lookup
                        ' filters on idcaracteristica = 1 by description.
                        dr = TB_Caracteristica.NewRow
                        dr("id") = id
                        dr("descripcion") = desc
                        dr("abreviado") = abreviado
                        dr("idcaracteristica") = 1 'temporada
                        TB_Caracteristica.Rows.Add(dr)
                    End While


                    'Colores
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetColor.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim id As String = sheetColor.Range("A" & i).Value
                        Dim desc As String = sheetColor.Range("B" & i).Value
                        Dim abreviado As String = sheetColor.Range("C" & i).Value

                        ' Color rows are tagged 17, the tag the color lookup filters on.
                        dr = TB_Caracteristica.NewRow
                        dr("id") = id
                        dr("descripcion") = desc
                        dr("abreviado") = abreviado
                        dr("idcaracteristica") = 17
                        TB_Caracteristica.Rows.Add(dr)
                    End While

                    'Tallas
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetTalla.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim id As String = sheetTalla.Range("A" & i).Value
                        Dim descripcion As String = sheetTalla.Range("B" & i).Value
                        Dim abreviado As String = sheetTalla.Range("C" & i).Value

                        ' Size rows are tagged 18, the tag the size lookup filters on.
                        dr = TB_Caracteristica.NewRow
                        dr("id") = id
                        dr("descripcion") = descripcion
                        dr("abreviado") = abreviado
                        dr("idcaracteristica") = 18
                        TB_Caracteristica.Rows.Add(dr)

                    End While


                    'Tipos de producto
                    ''*********************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetCaracteristica.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim id As String = sheetCaracteristica.Range("A" & i).Value
                        Dim desc As String = sheetCaracteristica.Range("B" & i).Value
                        Dim abreviado As String = sheetCaracteristica.Range("C" & i).Value

                        ' Sheet 11 rows are tagged 21. The product's tipo_producto column is
                        ' resolved against this tag, while linea_contable is resolved against the
                        ' sheet 5 table.
                        dr = TB_Caracteristica.NewRow
                        dr("id") = id
                        dr("descripcion") = desc
                        dr("abreviado") = abreviado
                        dr("idcaracteristica") = 21
                        TB_Caracteristica.Rows.Add(dr)
                    End While


                    'sheetHechoEn
                    ''*********************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetHechoEn.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim id As String = sheetHechoEn.Range("A" & i).Value
                        Dim desc As String = sheetHechoEn.Range("B" & i).Value
                        Dim abreviado As String = sheetHechoEn.Range("C" & i).Value

                        ' Made-in rows are tagged 20; whether a failed match is reported depends
                        ' on TipoCarga.
                        dr = TB_Caracteristica.NewRow
                        dr("id") = id
                        dr("descripcion") = desc
                        dr("abreviado") = abreviado
                        dr("idcaracteristica") = 20
                        TB_Caracteristica.Rows.Add(dr)
                    End While

                    'sheetGeneros
                    ''*********************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetGeneros.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim id As String = sheetGeneros.Range("A" & i).Value
                        Dim desc As String = sheetGeneros.Range("B" & i).Value
                        Dim abreviado As String = sheetGeneros.Range("C" & i).Value

                        ' Gender rows are tagged 27; the gender lookup is optional and reports
                        ' only non-empty values that do not match.
                        dr = TB_Caracteristica.NewRow
                        dr("id") = id
                        dr("descripcion") = desc
                        dr("abreviado") = abreviado
                        dr("idcaracteristica") = 27
                        TB_Caracteristica.Rows.Add(dr)
                    End While

                    'sheetEmpaques
                    ''*********************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetEmpaques.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim id As String = sheetEmpaques.Range("A" & i).Value
                        Dim desc As String = sheetEmpaques.Range("B" & i).Value
                        Dim abreviado As String = sheetEmpaques.Range("C" & i).Value

                        ' Packaging rows are tagged 3, matched against the product's empaques
                        ' column.
                        dr = TB_Caracteristica.NewRow
                        dr("id") = id
                        dr("descripcion") = desc
                        dr("abreviado") = abreviado
                        dr("idcaracteristica") = 3
                        TB_Caracteristica.Rows.Add(dr)
                    End While

                    'sheetTejidos
                    ''*********************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetTejidos.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim id As String = sheetTejidos.Range("A" & i).Value
                        Dim desc As String = sheetTejidos.Range("B" & i).Value
                        Dim abreviado As String = sheetTejidos.Range("C" & i).Value

                        ' Fabric rows are tagged 8, matched against the product's tejido column.
                        dr = TB_Caracteristica.NewRow
                        dr("id") = id
                        dr("descripcion") = desc
                        dr("abreviado") = abreviado
                        dr("idcaracteristica") = 8
                        TB_Caracteristica.Rows.Add(dr)
                    End While


                    'sheetColecciones
                    ''*********************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetColecciones.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim id As String = sheetColecciones.Range("A" & i).Value
                        Dim desc As String = sheetColecciones.Range("B" & i).Value
                        Dim abreviado As String = sheetColecciones.Range("C" & i).Value

                        ' No lookup in this method filters on tag 28, so these rows are loaded but
                        ' the product's coleccion is copied as plain text and codigo_coleccion
                        ' stays empty.
                        dr = TB_Caracteristica.NewRow
                        dr("id") = id
                        dr("descripcion") = desc
                        dr("abreviado") = abreviado
                        dr("idcaracteristica") = 28
                        TB_Caracteristica.Rows.Add(dr)
                    End While

                    'sheetTipCompras
                    ''*********************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetTipCompras.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim id As String = sheetTipCompras.Range("A" & i).Value
                        Dim desc As String = sheetTipCompras.Range("B" & i).Value

                        ' Purchase-type rows are tagged 26 and carry only id and description; like
                        ' made-in, a failed match is reported only when TipoCarga is 1.
                        dr = TB_Caracteristica.NewRow
                        dr("id") = id
                        dr("descripcion") = desc
                        dr("idcaracteristica") = 26
                        TB_Caracteristica.Rows.Add(dr)
                    End While

                    'sheetSubCaracteristica
                    ''*********************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetSubCaracteristica.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim id As String = sheetSubCaracteristica.Range("A" & i).Value
                        Dim desc As String = sheetSubCaracteristica.Range("B" & i).Value
                        ' Sub-characteristic rows are tagged 31, with id and description only.
                        dr = TB_Caracteristica.NewRow
                        dr("id") = id
                        dr("descripcion") = desc
                        dr("idcaracteristica") = 31
                        TB_Caracteristica.Rows.Add(dr)
                    End While


                    'sheetMateriales
                    ''*********************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetMateriales.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim id As String = sheetMateriales.Range("A" & i).Value
                        Dim desc As String = sheetMateriales.Range("B" & i).Value
                        ' Material rows are tagged 32, with id and description only.
                        dr = TB_Caracteristica.NewRow
                        dr("id") = id
                        dr("descripcion") = desc
                        dr("idcaracteristica") = 32
                        TB_Caracteristica.Rows.Add(dr)
                    End While


                    'sheetListaPrecios
                    ''*********************************************************
                    i = 1
                    While continuar = True
                        i = i + 1

                        If sheetListaPrecios.Range("A" & i).Value = Nothing Then
                            Exit While
                        End If

                        Dim id As String = sheetListaPrecios.Range("A" & i).Value
                        Dim desc As String = sheetListaPrecios.Range("B" & i).Value
                        ' Price lists go to their own table instead of the shared catalogue;
                        ' idprecio becomes the product's codigo_lista.
                        dr = dtPrecios.NewRow
                        dr("idprecio") = id
                        dr("dsprecio") = desc
                        dtPrecios.Rows.Add(dr)
                    End While

                    dtProductos.AcceptChanges()
                    dtCategoria.AcceptChanges()
                    dtLinea.AcceptChanges()
                    dtSublinea.AcceptChanges()
                    TB_TipoProducto.AcceptChanges()
                    TB_Marca.AcceptChanges()
                    TB_Caracteristica.AcceptChanges()
                    dtPrecios.AcceptChanges()

                    ' Clone copies the columns, types and captions but no rows, so the result
                    ' starts empty with the same schema as the staging table.
                    TB_Lista = dtProductos.Clone

                    ' These hold the matched category id, the category id of the matched line, and
                    ' the matched line id. Each stays 0 when its lookup fails, and that 0 is then
                    ' used in the next filter, so a failed category makes the line and sub-line
                    ' lookups fail too unless a catalogue row carries id 0.
                    Dim lcp, lcc, lcl As Integer

                    lcp = 0 'categoriaproducto
                    lcc = 0 'categoriaen categoriaproducto
                    lcl = 0 'si dio con la categoria pone la linea

                    ' Starts as Nothing. Concatenating onto Nothing behaves like concatenating
                    ' onto an empty string, and the variable is reset after each product so
                    ' messages never carry over between rows.
                    Dim mensajeGeneral As String
                    Try


                        ' Validation runs only after all sheets are loaded, because each product
                        ' needs every catalogue. Each staging row produces exactly one result row,
                        ' whether its lookups succeed or not.
                        For Each r In dtProductos.Rows

                            ' The first iteration gives 3, the sheet row of the first product. The
                            ' count stays aligned with the sheet because reading stops at the
                            ' first blank row, so no rows are skipped in between.
                            am = am + 1

                            dr = TB_Lista.NewRow
                            ' The three category/line ids are reset per product so one row's match
                            ' never feeds the next row's filters.
                            lcp = 0
                            lcc = 0
                            lcl = 0

                            ' Every lookup doubles single quotes so the value stays inside the
                            ' filter literal; for example A'B becomes 'A''B'. When a catalogue has
                            ' duplicate descriptions under a tag, only the first returned row
                            ' ([0]) is used.
                            Dim rTemporada() As DataRow = TB_Caracteristica.Select("idcaracteristica = 1 and  descripcion='" & r("temporada").ToString.Replace("'", "''") & "'")
                            If rTemporada.Length > 0 Then
                                dr("temporada") = r("temporada")
                                dr("idtemporada") = rTemporada(0)("id")
                                dr("temporada_abreviado") = rTemporada(0)("abreviado")
                            Else
                                ' The error name comes from the column caption. This column was
                                ' added with Columns.Add, so its caption is its name, temporada.
                                ' Asking for "Temporada" still finds it because column lookup by
                                ' name falls back to a case-insensitive match when the name is
                                ' unique.
                                mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("Temporada").Caption

                            End If

                            ' The brand is mandatory. The codigo_marca written here is read again
                            ' at the end of the row to decide whether the supplier check applies.
                            Dim rmarca() As DataRow = TB_Marca.Select("marca='" & r("marca").ToString.Replace("'", "''") & "'")
                            If rmarca.Length > 0 Then
                                dr("marca") = r("marca")
                                dr("codigo_marca") = rmarca(0)("codigo_marca")
                                dr("marca_abreviado") = rmarca(0)("abreviado")
                            Else
                                mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("Marca").Caption

                            End If

                            ' On a match, lcp takes the category id and scopes the line lookup;
                            ' otherwise it stays 0.
                            Dim rCategoria() As DataRow = dtCategoria.Select("categoria='" & r("categoria").ToString.Replace("'", "''") & "'")
                            If rCategoria.Length > 0 Then
                                lcp = rCategoria(0)("idcategoria")
                                dr("categoria") = r("categoria")
                                dr("codigo_categoria") = lcp
                            Else
                                mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("categoria").Caption
                            End If

                            ' Lines are filtered by name and by the category found above. For
                            ' example, a category with id 4 produces the filter linea='X' and
                            ' idcategoria =4; with lcp at 0 it becomes idcategoria =0.
                            Dim rLinea() As DataRow = dtLinea.Select("linea='" & r("linea").ToString.Replace("'", "''") & "' and idcategoria =" & lcp)
                            If rLinea.Length > 0 Then
                                lcc = rLinea(0)("idcategoria")
                            End If

                            ' The filter already requires idcategoria = lcp, so a line that was
                            ' found always satisfies lcp = lcc. And, unlike AndAlso, evaluates
                            ' both sides, which has no effect here.
                            If rLinea.Length > 0 And lcp = lcc Then
                                lcl = rLinea(0)("idlinea")
                                dr("linea") = r("linea")
                                dr("codigo_linea") = lcl
                                dr("linea_abreviado") = rLinea(0)("abreviado")
                            Else
                                mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("linea").Caption
                            End If


                            ' This filter uses lcc and lcl, which are both 0 when the line was not
                            ' found. If a sub-line is found but the category check below fails,
                            ' for instance because the category lookup failed, the sub-line
                            ' columns stay empty and no message is added.
                            Dim rSublinea() As DataRow = dtSublinea.Select("sublinea='" & r("sublinea").ToString.Replace("'", "''") & "' and idcategoria=" & lcc & " and idlinea=" & lcl)
                            If rSublinea.Length > 0 Then
                                If rCategoria.Length > 0 AndAlso rCategoria(0)("idcategoria") = rSublinea(0)("idcategoria") Then
                                    dr("sublinea") = r("sublinea")
                                    dr("codigo_sublinea") = rSublinea(0)("idsublinea")
                                End If

                            Else
                                mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("sublinea").Caption
                            End If


                            ' The product's unidad_minima text is matched on the catalogue's unit
                            ' name, and the string unit key is copied.
                            Dim rUnidadMedida() As DataRow = TB_Unidad.Select("unidad_medida='" & r("unidad_minima").ToString.Replace("'", "''") & "'")
                            If rUnidadMedida.Length > 0 Then
                                dr("unidad_minima") = r("unidad_minima")
                                dr("codigo_unidad") = rUnidadMedida(0)("codigo_unimed")
                            Else
                                mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("unidad_minima").Caption
                            End If

                            ' Tag 21 resolves the product type to its id and abbreviation.
                            Dim rTipoProducto() As DataRow = TB_Caracteristica.Select("idcaracteristica=21 and descripcion='" & r("tipo_producto").ToString.Replace("'", "''") & "'")
                            If rTipoProducto.Length > 0 Then
                                dr("tipo_producto") = r("tipo_producto")
                                dr("codigo_tiproducto") = rTipoProducto(0)("id")
                                dr("tiproducto_abreviado") = rTipoProducto(0)("abreviado")
                            Else
                                ' An empty tipo_producto is accepted without a message; only a
                                ' non-empty value with no tag-21 match is reported.
                                If r("tipo_producto").ToString <> "" Then
                                    mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("tipo_producto").Caption
                                End If
                            End If

                            ' Copied without any lookup, so an empty product name is not reported.
                            dr("nombre_producto") = r("nombre_producto")

                            ' linea_contable is resolved against the sheet 5 catalogue and is
                            ' mandatory: an empty value also fails to match and is reported.
                            Dim rlineac() As DataRow = TB_TipoProducto.Select("tipoproducto='" & r("linea_contable").ToString.Replace("'", "''") & "'")
                            If rlineac.Length > 0 Then
                                dr("linea_contable") = r("linea_contable")
                                dr("codigo_lineac") = rlineac(0)("idtipoproducto")
                                dr("lineac_abreviado") = rlineac(0)("abreviado")
                            Else
                                mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("linea_contable").Caption
                            End If

                            ' Parent and child codes and descriptions are copied as read, with no
                            ' lookup or check.
                            dr("codigo_padre") = r("codigo_padre")
                            dr("codigo_hijo") = r("codigo_hijo")
                            dr("desc_padre") = r("desc_padre")
                            dr("descripcion") = r("descripcion")


                            ' Size is mandatory and is resolved against tag 18.
                            Dim rTalla() As DataRow = TB_Caracteristica.Select("idcaracteristica = 18 and descripcion='" & r("talla").ToString.Replace("'", "''") & "'")
                            If rTalla.Length > 0 Then
                                dr("talla") = r("talla")
                                dr("codigo_talla") = rTalla(0)("id")
                                dr("talla_abreviado") = rTalla(0)("abreviado")
                            Else
                                mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("talla").Caption
                            End If


                            ' Color is mandatory and is resolved against tag 17.
                            Dim rColor() As DataRow = TB_Caracteristica.Select("idcaracteristica = 17 and descripcion='" & r("color").ToString.Replace("'", "''") & "'")
                            If rColor.Length > 0 Then
                                dr("color") = r("color")
                                dr("codigo_color") = rColor(0)("id")
                                dr("color_abreviado") = rColor(0)("abreviado")
                            Else
                                mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("color").Caption
                            End If

                            ' The Decimal is converted to Boolean, so any non-zero price passes,
                            ' including a negative one. A price of 0, which is also what an empty
                            ' price cell became, adds precio to the message.
                            If r("precio") Then
                                dr("precio") = r("precio")
                            Else
                                mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("precio").Caption
                            End If


                            ' The price list is mandatory; it is matched on the list name and its
                            ' idprecio is copied.
                            Dim rLista() As DataRow = dtPrecios.Select("dsprecio='" & r("lista").ToString.Replace("'", "''") & "'")
                            If rLista.Length > 0 Then
                                dr("lista") = r("lista")
                                dr("codigo_lista") = rLista(0)("idprecio")
                            Else
                                mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("lista").Caption
                            End If


                            ' Bar code and purchase code are copied as read, with no lookup or
                            ' check.
                            dr("codigo_barra") = r("codigo_barra")
                            dr("codigo_compra") = r("codigo_compra")


                            Dim rhechoen() As DataRow = TB_Caracteristica.Select("idcaracteristica = 20 and descripcion='" & r("hecho_en").ToString.Replace("'", "''") & "'")
                            If rhechoen.Length > 0 Then
                                dr("hecho_en") = r("hecho_en")
                                dr("codigo_hecho") = rhechoen(0)("id")

                            Else

                                ' Made-in is mandatory only when TipoCarga is 1. For any other
                                ' value, a missing or unknown country is left blank without a
                                ' message.
                                If TipoCarga = 1 Then
                                    mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("hecho_en").Caption
                                End If

                            End If

                            Dim rgenero() As DataRow = TB_Caracteristica.Select("idcaracteristica = 27 and descripcion='" & r("genero").ToString.Replace("'", "''") & "'")
                            If rgenero.Length > 0 Then
                                dr("genero") = r("genero")
                                dr("codigo_genero") = rgenero(0)("id")
                            Else
                                ' Gender follows the optional pattern: an empty value is accepted,
                                ' and only a non-empty value with no tag-27 match is reported.
                                If r("genero").ToString <> "" Then
                                    mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("genero").Caption
                                End If
                            End If


                            ' Packaging is optional in the same way: only a non-empty value with
                            ' no tag-3 match is reported.
                            Dim rempaque() As DataRow = TB_Caracteristica.Select("idcaracteristica = 3 and descripcion='" & r("empaques").ToString.Replace("'", "''") & "'")
                            If rempaque.Length > 0 Then
                                dr("empaques") = r("empaques")
                                dr("codigo_empaque") = rempaque(0)("id")
                            Else
                                If r("empaques").ToString <> "" Then
                                    mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("empaques").Caption
                                End If
                            End If


                            ' Fabric is optional in the same way, checked against tag 8.
                            Dim rTejido() As DataRow = TB_Caracteristica.Select("idcaracteristica = 8 and descripcion='" & r("tejido").ToString.Replace("'", "''") & "'")
                            If rTejido.Length > 0 Then
                                dr("tejido") = r("tejido")
                                dr("codigo_tejido") = rTejido(0)("id")
                            Else
                                If r("tejido").ToString <> "" Then
                                    mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("tejido").Caption
                                End If
                            End If

                            ' The collection is copied as text without a lookup, so
                            ' codigo_coleccion is never filled.
                            dr("coleccion") = r("coleccion")

                            Dim rtipocompra() As DataRow = TB_Caracteristica.Select("idcaracteristica = 26 and descripcion='" & r("dstipcompra").ToString.Replace("'", "''") & "'")
                            If rtipocompra.Length > 0 Then
                                dr("dstipcompra") = r("dstipcompra")
                                dr("idtipcompra") = rtipocompra(0)("id")
                            Else
                                ' As with made-in, an unmatched purchase type is reported only
                                ' when TipoCarga is 1; otherwise idtipcompra stays empty.
                                If TipoCarga = 1 Then
                                    mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("dstipcompra").Caption
                                End If
                            End If


                            ' The sub-characteristic is optional: only a non-empty value with no
                            ' tag-31 match is reported.
                            Dim rsubcarac() As DataRow = TB_Caracteristica.Select("idcaracteristica = 31 and descripcion='" & r("dsSubCaracteristica").ToString.Replace("'", "''") & "'")
                            If rsubcarac.Length > 0 Then
                                dr("dsSubCaracteristica") = r("dsSubCaracteristica")
                                dr("cod_subCaracteristica") = rsubcarac(0)("id")
                            Else
                                If r("dsSubCaracteristica").ToString <> "" Then
                                    mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("dsSubCaracteristica").Caption
                                End If
                            End If

                            ' The material is optional: only a non-empty value with no tag-32
                            ' match is reported.
                            Dim rmaterial() As DataRow = TB_Caracteristica.Select("idcaracteristica = 32 and descripcion='" & r("dsMaterial").ToString.Replace("'", "''") & "'")
                            If rmaterial.Length > 0 Then
                                dr("dsMaterial") = r("dsMaterial")
                                dr("codMaterial") = rmaterial(0)("id")
                            Else
                                If r("dsMaterial").ToString <> "" Then
                                    mensajeGeneral = mensajeGeneral & " " & dtProductos.Columns("dsMaterial").Caption
                                End If
                            End If


                            ' The supplier is matched by tax id against numero_identidad in the
                            ' caller's table. This Select runs for every row, even when the brand
                            ' check below makes its result unused.
                            Dim r3() As DataRow = TB_Proveedor.Select("numero_identidad ='" & r("ruc").ToString.Replace("'", "''") & "'")
                            ' The supplier check is skipped only when the resolved codigo_marca is
                            ' 26. A brand that failed its lookup leaves codigo_marca DBNull, which
                            ' IIf turns into 0, so those rows are still checked. IIf evaluates
                            ' both branches, which has no effect here because reading the column
                            ' never throws.
                            If IIf(IsDBNull(dr("codigo_marca")), 0, dr("codigo_marca")) <> 26 Then
                                If r3.Length > 0 Then
                                    dr("ruc") = r("ruc")
                                    dr("idpersona") = r3(0)("idpersona")
                                Else
                                    ' This fixed text is appended instead of a column caption, so
                                    ' the message reads "NO EXISTE RUC" for a tax id not found in
                                    ' TB_Proveedor.
                                    mensajeGeneral = mensajeGeneral & " " & "NO EXISTE RUC"
                                End If
                            End If

                            ' Example: row 4 with an unknown brand and size builds " Marca talla".
                            ' Error then becomes "Fila 4 Columna  Marca talla", with two spaces,
                            ' because every fragment starts with one.
                            If mensajeGeneral <> "" Then
                                dr("Error") = "Fila " & am & " " & "Columna " & mensajeGeneral
                            End If

                            ' The row is added whether or not it collected errors; filtering on
                            ' the Error column is left to the caller.
                            TB_Lista.Rows.Add(dr)

                            mensajeGeneral = ""

                        Next
                    Catch ex As Exception
                        ' Rethrows unchanged, so the outer Catch is the single place where a
                        ' failure is turned into the returned message.
                        Throw
                    End Try

                    ' Drops the local worksheet references before the Finally block tells Excel to
                    ' quit.
                    sheetProducto = Nothing
                    sheetCategoria = Nothing
                    sheetLinea = Nothing
                    sheetSublinea = Nothing
                    sheetTipoProducto = Nothing
                    sheetUnidad = Nothing
                    sheetMarca = Nothing
                    sheetTemporada = Nothing
                    sheetColor = Nothing
                    sheetTalla = Nothing
                    sheetCaracteristica = Nothing
                    sheetHechoEn = Nothing
                    sheetGeneros = Nothing
                    sheetEmpaques = Nothing
                    sheetTejidos = Nothing
                    sheetColecciones = Nothing
                    sheetListaPrecios = Nothing
                    sheetTipCompras = Nothing

                    sheetSubCaracteristica = Nothing
                    sheetMateriales = Nothing


                End With

                Finally
                ' Runs on success and on failure alike, asking the Excel instance started above to
                ' close.
                .Quit()
                End Try

            End With

        Catch ex As Exception
            ' Any failure surfaces as a plain Exception whose message is the original text
            ' followed directly by "Nro: línea: " and am. For example, a failure while validating
            ' the product on sheet row 7 ends in "Nro: línea: 7". The original exception is not
            ' attached as InnerException, so its type and stack do not reach the caller.
            Throw New Exception(ex.Message & "Nro: línea: " & am)
        End Try


        ' Reached only when no exception was thrown, so the returned table is always the validated
        ' copy, possibly with no rows if the first product row was blank.
        Return TB_Lista

    End Function

End Class
