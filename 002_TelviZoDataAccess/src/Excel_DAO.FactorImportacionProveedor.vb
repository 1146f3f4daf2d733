' Reads a supplier import-factor list from an Excel workbook through COM interop and returns it as
' a DataTable. The function opens the file read-only in a new Excel instance and takes the first
' sheet. It walks rows from 2 downward and stops at the first row whose column A is empty. For
' each row it copies columns A to D, as uppercase text, into proveedor, embarque, puerto and
' factor, and marks ok as True. The id columns are left unset. The letras enum numbers the letters
' from 1, like Excel columns.
Option Explicit On
Imports TelviZo.BusinessEntities
Imports Microsoft.Office.Interop
Partial Public Class Excel_DAO

    ''' <summary>
    ''' A is 1 and each following letter adds one, so Z is 26.
    ''' </summary>
    Public Enum letras
        A = 1
        B
        C
        D
        E
        F
        G
        H
        I
        J
        K
        L
        M
        N
        O
        P
        Q
        R
        S
        T
        U
        V
        W
        X
        Y
        Z
    End Enum

    Public Shared Function importarFactorImportacionProveedor(ByVal NombreArchivo As String) As DataTable

        Dim dt As New DataTable
        Dim Col As New DataColumn
        Dim dr As DataRow
        Try


            dt.Columns.Add("ok", GetType(Boolean))
            dt.Columns.Add("proveedor", GetType(String))
            dt.Columns.Add("embarque", GetType(String))
            dt.Columns.Add("puerto", GetType(String))
            dt.Columns.Add("factor", GetType(String))

            ' The function never assigns these three id columns, so they stay DBNull in every
            ' returned row.
            dt.Columns.Add("idproveedor", GetType(String))
            dt.Columns.Add("idembarque", GetType(String))
            dt.Columns.Add("idpuerto", GetType(String))
            ' Accepting here leaves the empty schema in a committed state before any rows are
            ' added.
            dt.AcceptChanges()

            Dim xlA As New Excel.Application
            Dim wb As Excel.Workbooks = xlA.Workbooks

            ' The third argument opens the workbook read-only, so the source file is never
            ' modified by this import.
            wb.Open(NombreArchivo, DBNull.Value, True)

            ' The Excel instance was just created, so the first workbook in its collection is the
            ' file opened above.
            Dim hoja As Excel.Worksheet = wb(1).Sheets(1)

            Dim ok As Boolean = True
            ' The counter is incremented before the first read, so reading starts at row 2, and
            ' row 1 is skipped as a header.
            Dim fila As Integer = 1
            Do While ok
                fila = fila + 1

                ' An empty cell in column A ends the import, so any rows after a blank one are not
                ' read.
                If hoja.Range("A" & fila).Value = Nothing Then Exit Do

                'llenamos el dt
                dr = dt.NewRow

                dr.Item("ok") = True


                If Not hoja.Range("A" & fila).Value Is Nothing Then
                    dr.Item("proveedor") = hoja.Range("A" & fila).Value.ToString.ToUpper
                End If

                If Not hoja.Range("B" & fila).Value Is Nothing Then
                    dr.Item("embarque") = hoja.Range("B" & fila).Value.ToString.ToUpper
                End If


                ' When a cell in B, C or D is empty, its field is left as DBNull rather than an
                ' empty string.
                If Not hoja.Range("C" & fila).Value Is Nothing Then
                    dr.Item("puerto") = hoja.Range("C" & fila).Value.ToString.ToUpper
                End If

                If Not hoja.Range("D" & fila).Value Is Nothing Then
                    ' The factor is kept as text, not as a number, so a cell holding 1.25 is
                    ' stored as its ToString form, such as "1.25".
                    dr.Item("factor") = hoja.Range("D" & fila).Value.ToString.ToUpper
                End If

                dt.Rows.Add(dr)

            Loop
            ' This marks every added row as Unchanged, so callers see no pending inserts on the
            ' table.
            dt.AcceptChanges()

            'limpiamos el libro de excel
            hoja = Nothing
            wb = Nothing
            xlA.Quit()
            Return dt

        Catch ex As Exception
            ' Only the message is passed on; the original exception type and stack trace are lost.
            Throw New Exception(ex.Message)
        End Try

    End Function
End Class
