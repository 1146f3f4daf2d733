' Holds shared helpers for filling entity objects and numbering rows. llenaEntidad copies the
' first row of a DataTable into an object's properties by reflection. clonaEntidad copies property
' values between two objects that may be of different types. SiguienteEnLote hands out increasing
' numbers per key during a batch.
Imports TelviZo.BusinessEntities.Definiciones
Imports Microsoft.Practices.EnterpriseLibrary.Common.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Reflection

Public Class Util
    ''' <summary>
    ''' The number for one more row under clave in a batch written after the loop: leido, the next
    ''' number read from the table, or one past the last number this batch gave clave when that is
    ''' higher. The number given is kept in dados for the next row.
    ''' </summary>
    Public Shared Function SiguienteEnLote(Of T)(ByVal dados As Dictionary(Of T, Integer), ByVal clave As T, ByVal leido As Integer) As Integer
        Dim ultimo As Integer
        ' For example, if dados holds 7 for clave and leido is 5, the method returns 8 and stores
        ' 8. If clave is absent, 5 is returned and stored.
        If dados.TryGetValue(clave, ultimo) AndAlso ultimo >= leido Then leido = ultimo + 1
        dados(clave) = leido
        Return leido
    End Function

    ''' <summary>
    ''' Only the first row is read. The method returns the same BE object, or BE unchanged when the
    ''' table has no rows.
    ''' </summary>
    Public Shared Function llenaEntidad(ByVal BE As Object, ByVal TB As DataTable)
        Try
            If TB.Rows.Count = 0 Then
                Return BE
            End If

            Dim pr As PropertyInfo() = BE.GetType().GetProperties()

            Dim p As PropertyInfo
            For Each p In pr

                Dim c As DataColumn
                For Each c In TB.Columns
                    ' The match ignores case, so a column NOMBRE fills a property named Nombre.
                    If p.Name.ToUpper = c.ColumnName.ToUpper Then
                        Try
                            If IsDBNull(TB.Rows(0).Item(c.ColumnName)) Then
                                p.SetValue(BE, Nothing, Nothing)
                            Else
                                p.SetValue(BE, TB.Rows(0).Item(c.ColumnName), Nothing)
                            End If
                        Catch ex As Exception
                            Console.WriteLine(p.Name)
                        End Try
                        Exit For
                    End If
                Next
            Next
            ' The table is disposed only on this path, not when it had no rows.
            TB.Dispose()
        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try
        Return BE
    End Function
    Public Shared Function clonaEntidad(ByVal BE As Object, ByVal BEClone As Object)
        Try
            Dim p As PropertyInfo
            Dim p2 As PropertyInfo
            For Each p In BE.GetType().GetProperties
                For Each p2 In BEClone.GetType().GetProperties
                    ' Unlike llenaEntidad, names must match exactly, including case.
                    If p.Name = p2.Name Then
                        Try
                            If p.GetValue(BE, Nothing) Is Nothing Then
                                p2.SetValue(BEClone, Nothing, Nothing)
                            Else
                                p2.SetValue(BEClone, p.GetValue(BE, Nothing), Nothing)
                            End If
                        Catch ex As Exception
                            Console.WriteLine(p.Name)
                        End Try
                        Exit For
                    End If
                Next
            Next

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

        Return BEClone
    End Function
End Class
