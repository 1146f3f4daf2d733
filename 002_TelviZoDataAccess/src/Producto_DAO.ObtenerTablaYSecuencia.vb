Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Text
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


Partial Public Class Producto_DAO




    ''' <summary>
    ''' Splits a comma-separated list of product codes into separate values. It accepts bare tokens
    ''' and SQL-style literals ('abc' or N'abc'), where a doubled quote stands for one quote.
    ''' Outside quotes whitespace is dropped; inside quotes it is kept, and commas inside quotes do
    ''' not split. Example: "'A1', N'B''2' , C 3" gives A1, B'2 and C3.
    ''' </summary>
    Private Shared Function ParsearCodigos(codigos As String) As List(Of String)
        Dim valores As New List(Of String)
        ' A null argument is handled as empty input.
        Dim texto As String = If(codigos, "")
        Dim actual As New StringBuilder()
        Dim enComillas As Boolean = False
        Dim i As Integer = 0
        While i < texto.Length
            Dim c As Char = texto(i)
            If enComillas Then
                If c = "'"c Then
                    ' Inside a literal, two quotes in a row add one quote and skip the second; a
                    ' single quote ends the literal.
                    If i + 1 < texto.Length AndAlso texto(i + 1) = "'"c Then
                        actual.Append(c)
                        i += 1
                    Else
                        enComillas = False
                    End If
                Else
                    actual.Append(c)
                End If
            ElseIf c = "'"c Then
                enComillas = True
            ElseIf (c = "N"c OrElse c = "n"c) AndAlso actual.Length = 0 AndAlso i + 1 < texto.Length AndAlso texto(i + 1) = "'"c Then
                enComillas = True
                i += 1
            ElseIf c = ","c Then
                ' Empty tokens are kept, so "a,,b" yields three values, the middle one empty.
                valores.Add(actual.ToString())
                actual.Clear()
            ElseIf Not Char.IsWhiteSpace(c) Then
                actual.Append(c)
            End If
            i += 1
        End While
        ' The last token is added unless the input is empty or only whitespace, which yields an
        ' empty list. A trailing comma, as in "a,", yields a second, empty value.
        If valores.Count > 0 OrElse texto.Trim() <> "" Then valores.Add(actual.ToString())
        Return valores
    End Function

    Private Shared Function NombresParametros(cantidad As Integer) As String
        Dim nombres As New List(Of String)
        For i As Integer = 0 To cantidad - 1
            nombres.Add("@codigo" & i.ToString())
        Next
        Return String.Join(",", nombres)
    End Function

    ''' <summary>
    ''' Returns active products (codigo_estado '01') whose code is in the parsed list, binding each
    ''' value as its own string parameter. The unit's SUNAT code and abbreviation come from
    ''' correlated subqueries through the product's own row.
    ''' </summary>
    Public Shared Function ObtenerLightTB(codigos As String) As DataTable
        Try

            Dim valores As List(Of String) = ParsearCodigos(codigos)
            ' IN (NULL) matches no row. So an empty or whitespace-only list returns an empty table
            ' with the selected columns, instead of producing invalid "IN ()" text.
            Dim sql As String = "SELECT codigo_producto,producto,producto2,codigo_unimed,idcategoria,idlinea,idsublinea,isnull(codigo_marca,0) as codigo_marca " + _
                ",isnull(flag_no_kardex,'N') flag_no_kardex" + _
                ", codigo_unimed_sunat=(select x1.codigo_sunat from m_unidadmedida x1 with(nolock) " + _
               "where x1.codigo_unimed in ( select x2.codigo_unimed from productos x2 where x2.codigo_producto = a.codigo_producto ) ), " + _
                "unidad_medida = ( select x3.abreviado from m_unidadmedida x3 with(nolock) " + _
               "where x3.codigo_unimed = ( select x4.codigo_unimed from productos x4 with(nolock) where x4.codigo_producto = a.codigo_producto ) )," + _
                "idauditoria=isnull(a.idauditoria,0),abreviado " + _
                "FROM productos a with (nolock)" + _
                "WHERE codigo_estado='01' and codigo_producto in (" + If(valores.Count = 0, "NULL", NombresParametros(valores.Count)) + ")"
            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
            For i As Integer = 0 To valores.Count - 1
                ' Value i is bound to @codigo i, which keeps each value paired with the
                ' placeholder generated at the same index.
                db.AddInParameter(dbCommand, "@codigo" & i.ToString(), DbType.String, valores(i))
            Next
            dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(dbCommand)
            Dim dt As DataTable = ds.Tables(0)
            Return dt

        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message text; every
            ' method in this class uses the same pattern.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Takes a single parent code and returns its active children by equality on codigo_padre; a
    ''' null argument is sent as an empty string.
    ''' </summary>
    Public Shared Function ObtenerLightTBHijos(codigos As String) As DataTable
        Try

            Dim sql As String = "SELECT a.codigo_producto, a.producto, a.codigo_unimed, a.idcategoria, a.idlinea, a.idsublinea, a.codigo_marca  " + _
                ",flag_no_kardex " + _
                " FROM productos a with (nolock)" + _
                " WHERE a.codigo_estado='01' " + _
                " and a.codigo_padre = @codigo_padre"
            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
            db.AddInParameter(dbCommand, "@codigo_padre", DbType.String, If(codigos, ""))
            dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(dbCommand)
            Dim dt As DataTable = ds.Tables(0)
            Return dt

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function



    ''' <summary>
    ''' Same columns and filter as ObtenerLightTBHijos, but for every parent code in the parsed
    ''' list; an empty list matches nothing.
    ''' </summary>
    Public Shared Function ObtenerLightTBHijos2(codigos As String) As DataTable
        Try

            Dim valores As List(Of String) = ParsearCodigos(codigos)
            Dim sql As String = "SELECT a.codigo_producto, a.producto, a.codigo_unimed, a.idcategoria, a.idlinea, a.idsublinea, a.codigo_marca  " + _
                ",flag_no_kardex " + _
                " FROM productos a with (nolock)" + _
                " WHERE a.codigo_estado='01' " + _
                " and a.codigo_padre  in (" + If(valores.Count = 0, "NULL", NombresParametros(valores.Count)) + ")"
            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
            For i As Integer = 0 To valores.Count - 1
                db.AddInParameter(dbCommand, "@codigo" & i.ToString(), DbType.String, valores(i))
            Next
            dbCommand.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(dbCommand)
            Dim dt As DataTable = ds.Tables(0)
            Return dt

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns the next product sequence: the highest secuencia_producto plus one, so 41 gives 42.
    ''' A non-empty Filtro is inserted as raw SQL after AND, so it must be a complete predicate. No
    ''' matching row gives 1, and a null sequence counts as 0.
    ''' </summary>
    Public Shared Function Obtener_Codigo_Top(ByVal Filtro As String) As Integer
        Dim oCmd As DbCommand
        Dim Sql As String = "SELECT TOP 1 ISNULL(secuencia_producto,0) AS secuencia_producto FROM productos with (nolock) WHERE NOT codigo_producto IS NULL "
        Dim dr As DbDataReader
        If Filtro <> "" Then Sql &= "AND " & Filtro & " "
        Sql &= "ORDER BY secuencia_producto DESC"
        Dim db As New SqlDatabase(General.Conexion)
        oCmd = db.GetSqlStringCommand(Sql)
        Dim Numero As Integer = 0
        Try
            oCmd.CommandTimeout = 100000000

            dr = db.ExecuteReader(oCmd)
            Using dr
                If dr.HasRows Then
                    ' TOP 1 ordered descending returns at most one row, so this loop runs once at
                    ' most.
                    While dr.Read  'Al elemento leido
                        Numero = dr.Item("secuencia_producto") + 1
                    End While
                Else
                    Numero = 1
                End If
                dr.Close()
            End Using
            Return Numero

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' campo is placed as-is in the SELECT list, so it may be an expression such as an aggregate.
    ''' ExecuteScalar keeps the first column of the first row, and Val reads its leading number, so
    ''' 17 gives 18. Filtro is appended after AND as raw SQL.
    ''' </summary>
    Public Shared Function ObtenerSecuencia(ByVal campo As String, ByVal Filtro As String) As Integer
        Dim oCmd As DbCommand
        Dim Sql As String = "SELECT " & campo & " FROM productos WHERE NOT codigo_producto IS NULL "
        If Filtro <> "" Then Sql &= "AND " & Filtro & " "
        Dim db As New SqlDatabase(General.Conexion)
        oCmd = db.GetSqlStringCommand(Sql)
        Dim Numero As Integer = 0
        Try
            oCmd.CommandTimeout = 100000000

            Numero = Val(db.ExecuteScalar(oCmd)) + 1
            Return Numero

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Looks up the purchase code linked to a product. With several rows the last one read wins; a
    ''' null value or no row gives an empty Codigo_Compra.
    ''' </summary>
    Public Shared Function Obtener_Compra(ByVal Codigo_Producto As String) As Producto_BE.CompraBE
        Dim oCmd As DbCommand
        Dim Sql As String = "SELECT codigo_compra FROM productos_compras WHERE codigo_producto=@codigo_producto"
        Dim db As New SqlDatabase(General.Conexion)
        oCmd = db.GetSqlStringCommand(Sql)
        db.AddInParameter(oCmd, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
        Dim item As New Producto_BE.CompraBE
        Try
            oCmd.CommandTimeout = 100000000

            Dim dr As DbDataReader
            dr = db.ExecuteReader(oCmd)
            Using dr
                If dr.HasRows Then
                    While dr.Read  'Al elemento leido
                        item.Codigo_Compra = IIf(IsDBNull(dr("codigo_compra")), "", dr("codigo_compra"))
                    End While
                    Return item
                End If
            End Using
            ' Reached only when the reader returned no rows.
            item.Codigo_Compra = ""
            Return item
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
