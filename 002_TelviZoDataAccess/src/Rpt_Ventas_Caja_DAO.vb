' Builds a flat DataTable laid out for an invoice report, with fourteen typed columns: header
' fields (document, date, customer name, identity, address, subtotal, tax, total), detail-line
' fields (quantity, product code, product name, unit price, line total) and an amount-in-words
' text. Each row stands for one detail line, and the header values are repeated on every row of
' the same document. With the flag off, the table comes back with the schema and no rows. With it
' on, two sample lines of one document are filled in so the layout has data to show.
Imports System.Data.SqlServerCe
Imports TelviZo.BusinessEntities

Public Class Rpt_Ventas_Caja_DAO

#Region "Funciones Tipo Reporte"

    ''' <summary>
    ''' Builds a new table on each call and returns it to the caller. Flag_Vista_Diseno decides only
    ''' whether the two sample rows are added; the columns are the same either way.
    ''' </summary>
    Public Shared Function Listar_Todos_Factura(ByVal Flag_Vista_Diseno As Boolean) As DataTable
        Dim Cl_Tab_Permiso As New DataTable
        Dim Fila As DataRow

        Dim dcDocumento As New DataColumn
        dcDocumento = New DataColumn
        ' Column types come from type-name strings, and the order of the Add calls below sets the
        ' column order of the returned table.
        dcDocumento.DataType = System.Type.GetType("System.String")
        dcDocumento.ColumnName = "documento"
        Cl_Tab_Permiso.Columns.Add(dcDocumento)

        Dim dcFecha As DataColumn
        dcFecha = New DataColumn
        dcFecha.DataType = System.Type.GetType("System.DateTime")
        dcFecha.ColumnName = "fecha"
        Cl_Tab_Permiso.Columns.Add(dcFecha)

        Dim dcDescripcion_Auxiliar As DataColumn
        dcDescripcion_Auxiliar = New DataColumn
        dcDescripcion_Auxiliar.DataType = System.Type.GetType("System.String")
        dcDescripcion_Auxiliar.ColumnName = "descripcion_auxiliar"
        Cl_Tab_Permiso.Columns.Add(dcDescripcion_Auxiliar)

        Dim dcIdentidad_Auxiliar As DataColumn
        dcIdentidad_Auxiliar = New DataColumn
        dcIdentidad_Auxiliar.DataType = System.Type.GetType("System.String")
        dcIdentidad_Auxiliar.ColumnName = "identidad_auxiliar"
        Cl_Tab_Permiso.Columns.Add(dcIdentidad_Auxiliar)

        Dim dcdireccion_auxiliar As DataColumn
        dcdireccion_auxiliar = New DataColumn
        dcdireccion_auxiliar.DataType = System.Type.GetType("System.String")
        dcdireccion_auxiliar.ColumnName = "direccion_auxiliar"
        Cl_Tab_Permiso.Columns.Add(dcdireccion_auxiliar)

        ' The cab_ columns hold values for the whole document, so every row of one document
        ' carries the same subtotal, tax and total.
        Dim dcCab_Importe_Subtotal As DataColumn
        dcCab_Importe_Subtotal = New DataColumn
        dcCab_Importe_Subtotal.DataType = System.Type.GetType("System.Decimal")
        dcCab_Importe_Subtotal.ColumnName = "cab_importe_subtotal"
        Cl_Tab_Permiso.Columns.Add(dcCab_Importe_Subtotal)

        Dim dcCab_Importe_Impuesto As DataColumn
        dcCab_Importe_Impuesto = New DataColumn
        dcCab_Importe_Impuesto.DataType = System.Type.GetType("System.Decimal")
        dcCab_Importe_Impuesto.ColumnName = "cab_importe_impuesto"
        Cl_Tab_Permiso.Columns.Add(dcCab_Importe_Impuesto)

        Dim dcCab_Importe_Total As DataColumn
        dcCab_Importe_Total = New DataColumn
        dcCab_Importe_Total.DataType = System.Type.GetType("System.Decimal")
        dcCab_Importe_Total.ColumnName = "cab_importe_total"
        Cl_Tab_Permiso.Columns.Add(dcCab_Importe_Total)

        ' From here on the columns differ per row, one detail line each, except numeros_letras.
        Dim dcDet_Cantidad As DataColumn
        dcDet_Cantidad = New DataColumn
        dcDet_Cantidad.DataType = System.Type.GetType("System.Decimal")
        dcDet_Cantidad.ColumnName = "cantidad"
        Cl_Tab_Permiso.Columns.Add(dcDet_Cantidad)

        Dim dcDet_Codigo_Producto As DataColumn
        dcDet_Codigo_Producto = New DataColumn
        dcDet_Codigo_Producto.DataType = System.Type.GetType("System.String")
        dcDet_Codigo_Producto.ColumnName = "codigo_producto"
        Cl_Tab_Permiso.Columns.Add(dcDet_Codigo_Producto)

        Dim dcDet_Producto As DataColumn
        dcDet_Producto = New DataColumn
        dcDet_Producto.DataType = System.Type.GetType("System.String")
        dcDet_Producto.ColumnName = "producto"
        Cl_Tab_Permiso.Columns.Add(dcDet_Producto)

        Dim dcDet_Precio_Unitario As DataColumn
        dcDet_Precio_Unitario = New DataColumn
        dcDet_Precio_Unitario.DataType = System.Type.GetType("System.Decimal")
        dcDet_Precio_Unitario.ColumnName = "precio_unitario"
        Cl_Tab_Permiso.Columns.Add(dcDet_Precio_Unitario)

        Dim dcDet_Importe_Total As DataColumn
        dcDet_Importe_Total = New DataColumn
        dcDet_Importe_Total.DataType = System.Type.GetType("System.Decimal")
        dcDet_Importe_Total.ColumnName = "det_importe_total"
        Cl_Tab_Permiso.Columns.Add(dcDet_Importe_Total)

        ' Typed as plain text; it is filled with the amount written out in words.
        Dim dcNumeros_Letras As DataColumn
        dcNumeros_Letras = New DataColumn
        dcNumeros_Letras.DataType = System.Type.GetType("System.String")
        dcNumeros_Letras.ColumnName = "numeros_letras"
        Cl_Tab_Permiso.Columns.Add(dcNumeros_Letras)

        ' Commits the schema while the table is still empty; with the flag off, the table is
        ' returned in this state.
        Cl_Tab_Permiso.AcceptChanges()
        If Flag_Vista_Diseno = True Then

            ' First sample line: quantity 2 at unit price 50 gives the line total 100.
            Fila = Cl_Tab_Permiso.NewRow()
            Fila.Item("documento") = "001-00002578"
            ' Now gives a different date on each preview. The second row copies it.
            Fila.Item("fecha") = Now
            Fila.Item("descripcion_auxiliar") = "CARLOS RAMIREZ SOTO"
            Fila.Item("identidad_auxiliar") = "12345678901"
            Fila.Item("direccion_auxiliar") = "AV. Los Pinos 123"
            ' The values are given as strings, and the DataRow converts them to the Decimal type
            ' of each column when they are assigned. Subtotal 168 plus tax 32 equals the total
            ' 200, which also matches the two line totals of 100 each.
            Fila.Item("cab_importe_subtotal") = "168"
            Fila.Item("cab_importe_impuesto") = "32"
            Fila.Item("cab_importe_total") = "200"

            Fila.Item("cantidad") = "2"
            Fila.Item("codigo_producto") = "0001"
            Fila.Item("producto") = "AAAAAAAAAAAAAAAAAAAAA"
            Fila.Item("precio_unitario") = "50"
            Fila.Item("det_importe_total") = "100"
            ' The words come from Definiciones.Numeros_Letras applied to the text "100", with "
            ' PESOS" appended.
            Fila.Item("numeros_letras") = Definiciones.Numeros_Letras(CStr(100)) + " PESOS"
            Cl_Tab_Permiso.Rows.Add(Fila)

            ' Second sample line. It repeats the document number and every header value so that
            ' both rows read as one document.
            Fila = Cl_Tab_Permiso.NewRow()
            Fila.Item("documento") = "001-00002578"
            Fila.Item("fecha") = Cl_Tab_Permiso.Rows(0).Item("fecha")
            Fila.Item("descripcion_auxiliar") = "CARLOS RAMIREZ SOTO"
            Fila.Item("identidad_auxiliar") = "12345678901"
            Fila.Item("direccion_auxiliar") = "AV. Los Pinos 123"
            Fila.Item("cab_importe_subtotal") = "168"
            Fila.Item("cab_importe_impuesto") = "32"
            Fila.Item("cab_importe_total") = "200"

            ' Quantity 1 at unit price 100 gives the line total 100.
            Fila.Item("cantidad") = "1"
            Fila.Item("codigo_producto") = "0002"
            Fila.Item("producto") = "BBBBBBBBBBBBBBBBBBBBBBBBBBBBBBB"
            Fila.Item("precio_unitario") = "100"
            Fila.Item("det_importe_total") = "100"
            Fila.Item("numeros_letras") = Definiciones.Numeros_Letras(CStr(100)) + " PESOS"
            Cl_Tab_Permiso.Rows.Add(Fila)

            ' Marks both sample rows as Unchanged, so the returned table holds no pending Added
            ' rows.
            Cl_Tab_Permiso.AcceptChanges()
        End If

        ' In either mode the caller gets the same fourteen-column schema.
        Return Cl_Tab_Permiso
    End Function

#End Region

End Class
