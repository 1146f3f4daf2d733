' Stand-in for Microsoft.Office.Interop.Excel (there is no Excel here). Only the members that
' TelviZoDataAccess calls: it opens the workbook file with ClosedXML and answers cell values as
' Excel's Range.Value does (Double, String, Boolean, Date, Nothing for an empty cell, the CVErr
' code for an error). The Application class carries Excel's CLSID and ProgId, so CLSID and
' CreateObject("Excel.Application") activation find it.
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFileFormat
        xlOpenXMLWorkbook = 51
    End Enum

    <Guid("00024500-0000-0000-C000-000000000046"), ProgId("Excel.Application")>
    Public Class Application

        Private ReadOnly _workbooks As New Workbooks()

        Public Property DefaultSaveFormat As XlFileFormat = XlFileFormat.xlOpenXMLWorkbook

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return _workbooks
            End Get
        End Property

        Public Sub Quit()
            _workbooks.Close()
        End Sub

    End Class

    Public Class Workbooks

        Private ReadOnly _abiertos As New List(Of Workbook)

        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing) As Workbook
            Dim libro As New Workbook(New XLWorkbook(Filename))
            _abiertos.Add(libro)
            Return libro
        End Function

        ''' <summary>The workbooks in the order they were opened, from 1.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                Return _abiertos(CInt(Index) - 1)
            End Get
        End Property

        Public Sub Close()
            For Each libro As Workbook In _abiertos
                libro.Libro.Dispose()
            Next
            _abiertos.Clear()
        End Sub

    End Class

    Public Class Workbook

        Friend ReadOnly Libro As XLWorkbook

        Friend Sub New(libro As XLWorkbook)
            Me.Libro = libro
        End Sub

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(Libro)
            End Get
        End Property

    End Class

    Public Class Sheets

        Private ReadOnly _libro As XLWorkbook

        Friend Sub New(libro As XLWorkbook)
            _libro = libro
        End Sub

        ''' <summary>A sheet by its position (from 1) or by its name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If TypeOf Index Is String Then Return New Worksheet(_libro.Worksheet(CStr(Index)))
                Return New Worksheet(_libro.Worksheet(CInt(Index)))
            End Get
        End Property

    End Class

    Public Class Worksheet

        Private ReadOnly _hoja As IXLWorksheet

        Friend Sub New(hoja As IXLWorksheet)
            _hoja = hoja
        End Sub

        ''' <summary>The cell (or block) of an A1 reference such as "B7" or "A1:C9".</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim referencia As String = CStr(Cell1) & If(Cell2 Is Nothing, "", ":" & CStr(Cell2))
                Return New Range(_hoja.Range(referencia), False)
            End Get
        End Property

        ''' <summary>From the first to the last cell in use; A1 on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Return New Range(If(_hoja.RangeUsed(), _hoja.Range("A1")), False)
            End Get
        End Property

    End Class

    Public Class Range

        Private ReadOnly _rango As IXLRange
        Private ReadOnly _porFilas As Boolean

        Friend Sub New(rango As IXLRange, porFilas As Boolean)
            _rango = rango
            _porFilas = porFilas
        End Sub

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(_rango, True)
            End Get
        End Property

        ''' <summary>Rows in a Rows range, cells otherwise.</summary>
        Public ReadOnly Property Count As Integer
            Get
                If _porFilas Then Return _rango.RowCount()
                Return _rango.RowCount() * _rango.ColumnCount()
            End Get
        End Property

        ''' <summary>The value of the first cell of the range, typed as Excel gives it.</summary>
        Public ReadOnly Property Value As Object
            Get
                Dim valor As XLCellValue = _rango.FirstCell().Value
                Select Case valor.Type
                    Case XLDataType.Blank : Return Nothing
                    Case XLDataType.Boolean : Return valor.GetBoolean()
                    Case XLDataType.Number : Return valor.GetNumber()
                    Case XLDataType.Text : Return valor.GetText()
                    Case XLDataType.DateTime : Return valor.GetDateTime()
                    Case XLDataType.TimeSpan : Return valor.GetTimeSpan().TotalDays
                    Case Else : Return CodigoError(valor.GetError())
                End Select
            End Get
        End Property

        ''' <summary>Excel's CVErr value: &amp;H800A0000 plus the xlErr number.</summary>
        Private Shared Function CodigoError(err As XLError) As Integer
            Dim numero As Integer
            Select Case err
                Case XLError.NullValue : numero = 2000
                Case XLError.DivisionByZero : numero = 2007
                Case XLError.IncompatibleValue : numero = 2015
                Case XLError.CellReference : numero = 2023
                Case XLError.NameNotRecognized : numero = 2029
                Case XLError.NumberInvalid : numero = 2036
                Case Else : numero = 2042
            End Select
            Return &H800A0000 Or numero
        End Function

    End Class

End Namespace
