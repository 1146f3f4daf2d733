Imports System.IO
Imports ClosedXML.Excel
Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess
Imports Xunit

Public Class DataAccessTests

    ''' <summary>
    ''' A minimal entity deriving from BaseBe, giving the mappers a string, a decimal, a nullable
    ''' text and a byte-array property to fill.
    ''' </summary>
    Public Class DocumentoPrueba
        Inherits BaseBe
        Public Property Codigo As String
        Public Property Importe As Decimal
        Public Property Glosa As String
        Public Property ArchivoZIP As Byte()
    End Class

    ' Job 30: Excel_DAO.importarBA opens the workbook through Excel's CLSID and reads it from row 5.
    <Fact>
    Public Sub Excel_DAO_lee_el_libro_desde_la_fila_5_ordenado_por_temporada()
        ' A unique temporary name keeps runs from sharing one workbook; the Finally block deletes
        ' it.
        Dim archivo As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsx")
        Using libro As New XLWorkbook()
            Dim hoja = libro.AddWorksheet("BA")
            hoja.Cell("A1").Value = "cabecera"
            ' Row 5 is the first data row, so the header in row 1 must be skipped.
            hoja.Cell("A5").Value = "retail" : hoja.Cell("B5").Value = "cliente uno" : hoja.Cell("D5").Value = "T2"
            ' The month name in column CD is expected back as idmes_activacion "3".
            hoja.Cell("T5").Value = 12.5 : hoja.Cell("CD5").Value = "marzo"
            ' Season T1 sorts before T2, so this later row is expected first in the result.
            hoja.Cell("A6").Value = "mayorista" : hoja.Cell("D6").Value = "T1"
            ' Row 7 stays empty, so this row lies past the end of the data and is not expected
            ' among the results.
            hoja.Cell("A8").Value = "tras la fila vacia"
            libro.SaveAs(archivo)
        End Using
        Try
            Dim tabla As DataTable = Excel_DAO.importarBA(archivo)

            Assert.Equal(2, tabla.Rows.Count)
            ' Channel and client text come back upper-cased.
            Assert.Equal("MAYORISTA", tabla.Rows(0)("canal"))
            Assert.Equal("RETAIL", tabla.Rows(1)("canal"))
            Assert.Equal("CLIENTE UNO", tabla.Rows(1)("Cliente"))
            Assert.Equal(12.5D, tabla.Rows(1)("costo_fob_me_plan"))
            Assert.Equal("3", tabla.Rows(1)("idmes_activacion"))
        Finally
            File.Delete(archivo)
        End Try
    End Sub

    ' Job 16: a reader row, a table row and another entity fill an entity by property name.
    <Fact>
    Public Sub Mapeo_de_entidades_por_nombre_de_columna()
        Dim tabla As New DataTable
        tabla.Columns.Add("Codigo", GetType(String))
        tabla.Columns.Add("importe", GetType(Decimal))
        tabla.Columns.Add("Glosa", GetType(String))
        tabla.Columns.Add("ArchivoZIP", GetType(Byte()))
        ' The lowercase "importe" header and the DBNull in Glosa exercise name matching and null
        ' handling.
        tabla.Rows.Add("F001", 15.5D, DBNull.Value, New Byte() {1})

        Dim leido As New DocumentoPrueba With {.Glosa = "previa"}
        Using lector As DataTableReader = tabla.CreateDataReader()
            lector.Read()
            ' FillEntity returns the instance it was given, and the asserts below show it keeps
            ' Glosa's prior value when the column holds DBNull.
            Assert.Same(leido, New EntityMapper(lector, leido).FillEntity())
        End Using
        Assert.Equal("F001", leido.Codigo)
        Assert.Equal("previa", leido.Glosa)
        Assert.Null(leido.ArchivoZIP)

        ' Unlike the reader mapper, llenaEntidad overwrites Glosa with Nothing from the DBNull
        ' cell; it is given a copy so the original table stays untouched.
        Dim lleno As DocumentoPrueba = Util.llenaEntidad(New DocumentoPrueba With {.Glosa = "previa"}, tabla.Copy())
        Assert.Equal(15.5D, lleno.Importe)
        Assert.Null(lleno.Glosa)

        ' clonaEntidad copies the property values of lleno into the new target.
        Dim copia As DocumentoPrueba = Util.clonaEntidad(lleno, New DocumentoPrueba)
        Assert.Equal("F001", copia.Codigo)
        Assert.Equal(15.5D, copia.Importe)
    End Sub

End Class
