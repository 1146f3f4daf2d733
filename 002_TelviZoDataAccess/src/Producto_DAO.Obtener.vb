' Reads rows of the productos table into a BusinessEntities.Producto_BE in three ways: a full
' record by one code, a reduced record limited to codigo_estado '01', and a reduced record looked
' up by a comma-separated list of codes. For the list, ListaCodigos first splits the codes into
' separate SQL parameters. Each function builds a SqlDatabase from
' BusinessEntities.General.Conexion(), runs a parameterized text query with a nolock hint, and
' copies the columns with DBNull replaced by fixed defaults. When no row matches, the result is a
' fresh entity whose Codigo_Producto is "", not Nothing. Any failure reaches the caller as a new
' System.Exception that carries only the original message.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Collections.Generic

Partial Public Class Producto_DAO

    ''' <summary>
    ''' Obtener un Producto
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Producto As String) As BusinessEntities.Producto_BE
        ' idproducto, flag_donacion, FLAG_ICBPER and codigo_amarre are coalesced with ISNULL in
        ' the query, so the IsDBNull checks for them below never fire; the SQL defaults match the
        ' VB ones.
        Dim strSQL As String = "SELECT codigo_producto,producto,codigo_barras,codigo_estado,codigo_unimed," & _
        "idcategoria,idlinea,idsublinea,codigo_padre,codigo_marca,tipo_producto,flag_inafecto,flag_percepcion," & _
        "flag_no_kardex,idauditoria,producto2,flag_planificacion,codigo_botella,codigo_caja,flag_retornable," & _
        "factor ,flag_maquinaria,isnull(idproducto,0) as idproducto ,flag_padre,comision,idpersona,idgrupo " & _
        ",tolerancia_ingreso ,flag_requiere_lote ,flag_padre ,peso_bruto ,peso_neto ,coleccion ,nombre_producto " & _
        ",isnull(flag_donacion,'N') As flag_donacion ,isnull(FLAG_ICBPER,'N') As FLAG_ICBPER ,isnull(codigo_amarre,'') As codigo_amarre" & _
        " FROM productos with(nolock) WHERE codigo_producto = @codigo_producto"

         Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
            ' A Nothing code is sent as "", so the query still runs and matches only a product
            ' whose code is empty.
            db.AddInParameter(dbCommand, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
            Dim oProducto_BE As New BusinessEntities.Producto_BE()
            Dim oreturnvalue As String = ""
            Dim x As Integer = 0
            Try
                ' CommandTimeout is in seconds; 100000000 seconds is about 1157 days, so in
                ' practice the query is never cut off.
                dbCommand.CommandTimeout = 100000000
                Using dr As IDataReader = db.ExecuteReader(dbCommand)
                    ' With no rows, control falls past the Using block to the not-found return.
                    If CType(dr, DbDataReader).HasRows Then
                        ' Each row overwrites every field. If several rows share the code, the
                        ' entity ends with the values of the last row read.
                        Do While dr.Read
                            oProducto_BE.Codigo_Producto = IIf(IsDBNull(dr.Item("codigo_producto")) = True, "", dr.Item("codigo_producto"))
                            ' secuencia is not a column, so it is always reset to "".
                            oProducto_BE.secuencia = ""
                            oProducto_BE.Codigo_Padre = IIf(IsDBNull(dr.Item("codigo_padre")) = True, "", dr.Item("codigo_padre"))
                            oProducto_BE.Producto = Trim(IIf(IsDBNull(dr.Item("producto")) = True, "", dr.Item("producto")))
                            oProducto_BE.Codigo_Barras = Trim(IIf(IsDBNull(dr.Item("codigo_barras")) = True, "", dr.Item("codigo_barras")))
                            ' A null state defaults to "01", the same state that ObtenerLight and
                            ' ObtenerLight2do filter on.
                            oProducto_BE.Codigo_Estado = Trim(IIf(IsDBNull(dr.Item("codigo_estado")) = True, "01", dr.Item("codigo_estado")))
                            oProducto_BE.Codigo_UniMed = Trim(IIf(IsDBNull(dr.Item("codigo_unimed")) = True, "", dr.Item("codigo_unimed")))
                            ' The value is turned into text, trimmed, then converted by CInt. For
                            ' example, " 12" becomes 12, and non-numeric text throws, which the
                            ' Catch below rewraps.
                            oProducto_BE.Idcategoria = CInt(Trim(IIf(IsDBNull(dr.Item("idcategoria")) = True, 0, dr.Item("idcategoria"))))
                            oProducto_BE.Idlinea = IIf(IsDBNull(dr.Item("idlinea")) = True, 0, dr.Item("idlinea"))
                            oProducto_BE.Idsublinea = IIf(IsDBNull(dr.Item("idsublinea")) = True, 0, dr.Item("idsublinea"))
                            oProducto_BE.Codigo_Marca = IIf(IsDBNull(dr.Item("codigo_marca")) = True, 0, dr.Item("codigo_marca"))
                            oProducto_BE.Tipo_Producto = IIf(IsDBNull(dr.Item("tipo_producto")) = True, 0, dr.Item("tipo_producto"))
                            ' Flags default to "N" when null. Trim drops leading and trailing
                            ' spaces, so a padded "S " is stored as "S".
                            oProducto_BE.Flag_Inafecto = Trim(IIf(IsDBNull(dr.Item("flag_inafecto")) = True, "N", dr.Item("flag_inafecto")))
                            oProducto_BE.flag_donacion = Trim(IIf(IsDBNull(dr.Item("flag_donacion")) = True, "N", dr.Item("flag_donacion")))
                            oProducto_BE.flag_icbper = Trim(IIf(IsDBNull(dr.Item("FLAG_ICBPER")) = True, "N", dr.Item("FLAG_ICBPER")))
                            oProducto_BE.Flag_Percepcion = Trim(IIf(IsDBNull(dr.Item("flag_percepcion")) = True, "N", dr.Item("flag_percepcion")))
                            oProducto_BE.Flag_No_Kardex = IIf(IsDBNull(dr.Item("flag_no_kardex")) = True, "N", dr.Item("flag_no_kardex"))
                            oProducto_BE.IdAuditoria = IIf(IsDBNull(dr.Item("idauditoria")) = True, 0, dr.Item("idauditoria"))
                            oProducto_BE.Producto2 = Trim(IIf(IsDBNull(dr.Item("producto2")) = True, "", dr.Item("producto2")))
                            oProducto_BE.Codigo_botella = Trim(IIf(IsDBNull(dr.Item("codigo_botella")) = True, "", dr.Item("codigo_botella")))
                            oProducto_BE.Codigo_caja = Trim(IIf(IsDBNull(dr.Item("codigo_caja")) = True, "", dr.Item("codigo_caja")))
                            oProducto_BE.Flag_retornable = Trim(IIf(IsDBNull(dr.Item("flag_retornable")) = True, "N", dr.Item("flag_retornable")))
                            ' Trim turns a numeric value into text, so the assignment relies on
                            ' Visual Basic's implicit conversion back to the property's type.
                            oProducto_BE.Factor = Trim(IIf(IsDBNull(dr.Item("factor")) = True, 0, dr.Item("factor")))
                            oProducto_BE.Flag_planificacion = Trim(IIf(IsDBNull(dr.Item("flag_planificacion")) = True, "N", dr.Item("flag_planificacion")))
                            oProducto_BE.Flag_maquinaria = Trim(IIf(IsDBNull(dr.Item("flag_maquinaria")) = True, "N", dr.Item("flag_maquinaria")))
                            oProducto_BE.Idproducto = Trim(IIf(IsDBNull(dr.Item("idproducto")) = True, 0, dr.Item("idproducto")))
                            oProducto_BE.Flag_Padre = Trim(IIf(IsDBNull(dr.Item("flag_padre")) = True, "N", dr.Item("flag_padre")))
                            oProducto_BE.Comision = Trim(IIf(IsDBNull(dr.Item("comision")) = True, 0, dr.Item("comision")))
                            oProducto_BE.Idpersona = Trim(IIf(IsDBNull(dr.Item("idpersona")) = True, 0, dr.Item("idpersona")))
                            oProducto_BE.Tolerancia_ingreso = Trim(IIf(IsDBNull(dr.Item("tolerancia_ingreso")) = True, 0, dr.Item("tolerancia_ingreso")))
                            oProducto_BE.Idgrupo = Trim(IIf(IsDBNull(dr.Item("idgrupo")) = True, 0, dr.Item("idgrupo")))
                            oProducto_BE.flag_requiere_lote = Trim(IIf(IsDBNull(dr.Item("flag_requiere_lote")) = True, "N", dr.Item("flag_requiere_lote")))

                            oProducto_BE.Codigo_Padre = IIf(IsDBNull(dr.Item("codigo_padre")) = True, "", dr.Item("codigo_padre"))
                            ' From here on, values are copied without Trim, so any padding in
                            ' these columns is kept.
                            oProducto_BE.peso_bruto = IIf(IsDBNull(dr.Item("peso_bruto")) = True, 0, dr.Item("peso_bruto"))
                            oProducto_BE.peso_neto = IIf(IsDBNull(dr.Item("peso_neto")) = True, 0, dr.Item("peso_neto"))
                            oProducto_BE.nombre_producto = IIf(IsDBNull(dr.Item("nombre_producto")) = True, "", dr.Item("nombre_producto"))
                            oProducto_BE.Coleccion = IIf(IsDBNull(dr.Item("coleccion")) = True, "", dr.Item("coleccion"))
                            oProducto_BE.codigo_amarre = IIf(IsDBNull(dr.Item("codigo_amarre")) = True, "", dr.Item("codigo_amarre"))

                        Loop
                        ' The return sits inside Using, so the reader is disposed before the
                        ' entity leaves.
                        Return oProducto_BE
                    End If
                End Using
                ' Reached only when the query returned nothing. The empty Codigo_Producto marks
                ' "not found", and every other field keeps the value a new Producto_BE starts
                ' with.
                oProducto_BE.Codigo_Producto = ""
                Return oProducto_BE
            Catch ex As Exception
                ' The new exception keeps the message text but not the original exception type or
                ' the inner exception.
                Throw New System.Exception(ex.Message)
            End Try
    End Function
   
    ''' <summary>
    ''' Same single-code lookup with fewer columns. Only products with codigo_estado '01' are found;
    ''' a product in any other state gets the not-found result.
    ''' </summary>
    Public Shared Function ObtenerLight(ByVal Codigo_Producto As String) As BusinessEntities.Producto_BE
        Dim strSQL As String = "SELECT codigo_producto,producto,codigo_unimed," & _
    "idcategoria,idlinea,idsublinea,codigo_marca ,flag_no_kardex, coleccion" & _
        " FROM productos with (nolock)WHERE codigo_producto=@codigo_producto and codigo_estado='01' "

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(dbCommand, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
        Dim oProducto_BE As New BusinessEntities.Producto_BE()

        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                If CType(dr, DbDataReader).HasRows Then
                    Do While dr.Read
                        oProducto_BE.Codigo_Producto = IIf(IsDBNull(dr.Item("codigo_producto")) = True, "", dr.Item("codigo_producto"))
                        oProducto_BE.Producto = Trim(IIf(IsDBNull(dr.Item("producto")) = True, "", dr.Item("producto")))
                        oProducto_BE.Codigo_UniMed = Trim(IIf(IsDBNull(dr.Item("codigo_unimed")) = True, "", dr.Item("codigo_unimed")))
                        oProducto_BE.Idcategoria = CInt(Trim(IIf(IsDBNull(dr.Item("idcategoria")) = True, 0, dr.Item("idcategoria"))))
                        oProducto_BE.Idlinea = CInt(IIf(IsDBNull(dr.Item("idlinea")) = True, 0, dr.Item("idlinea")))
                        oProducto_BE.Idsublinea = CInt(IIf(IsDBNull(dr.Item("idsublinea")) = True, 0, dr.Item("idsublinea")))
                        oProducto_BE.Codigo_Marca = CInt(IIf(IsDBNull(dr.Item("codigo_marca")) = True, 0, dr.Item("codigo_marca")))
                        ' A null flag_no_kardex becomes "0" through CStr(0), not "N" as in
                        ' Obtener. Likewise, a null coleccion becomes "0" rather than "".
                        oProducto_BE.Flag_No_Kardex = CStr(IIf(IsDBNull(dr.Item("flag_no_kardex")) = True, 0, dr.Item("flag_no_kardex")))
                        oProducto_BE.Coleccion = CStr(IIf(IsDBNull(dr.Item("coleccion")) = True, 0, dr.Item("coleccion")))
                    Loop
                    Return oProducto_BE
                End If
            End Using
            ' Same not-found marker as in Obtener.
            oProducto_BE.Codigo_Producto = ""
            Return oProducto_BE
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Takes one or more codes in a single string but returns one entity. The codigo_estado '01'
    ''' filter applies to every code.
    ''' </summary>
    Public Shared Function ObtenerLight2do(ByVal Codigo_Producto As String) As BusinessEntities.Producto_BE
        ' A Nothing argument is treated as "", which yields a list holding one empty code.
        Dim codigos As List(Of String) = ListaCodigos(Codigo_Producto)
        Dim nombres As New List(Of String)()
        For i As Integer = 0 To codigos.Count - 1
            ' Parameter names are numbered by position. For example, three codes give
            ' @codigo_producto0, @codigo_producto1 and @codigo_producto2, joined into IN (...).
            nombres.Add("@codigo_producto" & i.ToString())
        Next
        Dim strSQL As String = "SELECT codigo_producto,producto,codigo_unimed," & _
    "idcategoria,idlinea,idsublinea,codigo_marca ,flag_no_kardex" & _
        " FROM productos with (nolock)WHERE codigo_producto in (" & String.Join(",", nombres) & ") and codigo_estado='01' "

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        ' Names and values share index i, so both lists must stay the same length and order. Each
        ' code is sent as a parameter value, never as SQL text.
        For i As Integer = 0 To codigos.Count - 1
            db.AddInParameter(dbCommand, nombres(i), DbType.String, codigos(i))
        Next
        Dim oProducto_BE As New BusinessEntities.Producto_BE()

        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                If CType(dr, DbDataReader).HasRows Then
                    ' Several codes may match, and each row overwrites the last. The query has no
                    ' ORDER BY, so it does not fix which product ends up returned.
                    Do While dr.Read
                        oProducto_BE.Codigo_Producto = IIf(IsDBNull(dr.Item("codigo_producto")) = True, "", dr.Item("codigo_producto"))
                        oProducto_BE.Producto = Trim(IIf(IsDBNull(dr.Item("producto")) = True, "", dr.Item("producto")))
                        oProducto_BE.Codigo_UniMed = Trim(IIf(IsDBNull(dr.Item("codigo_unimed")) = True, "", dr.Item("codigo_unimed")))
                        oProducto_BE.Idcategoria = CInt(Trim(IIf(IsDBNull(dr.Item("idcategoria")) = True, 0, dr.Item("idcategoria"))))
                        oProducto_BE.Idlinea = CInt(IIf(IsDBNull(dr.Item("idlinea")) = True, 0, dr.Item("idlinea")))
                        oProducto_BE.Idsublinea = CInt(IIf(IsDBNull(dr.Item("idsublinea")) = True, 0, dr.Item("idsublinea")))
                        oProducto_BE.Codigo_Marca = CInt(IIf(IsDBNull(dr.Item("codigo_marca")) = True, 0, dr.Item("codigo_marca")))
                        ' coleccion is not selected here, so Coleccion keeps the value a new
                        ' entity starts with.
                        oProducto_BE.Flag_No_Kardex = CStr(IIf(IsDBNull(dr.Item("flag_no_kardex")) = True, 0, dr.Item("flag_no_kardex")))
                    Loop
                    Return oProducto_BE
                End If
            End Using
            oProducto_BE.Codigo_Producto = ""
            Return oProducto_BE
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Splits text into codes at commas that lie outside single quotes. Quote characters are
    ''' removed, and a doubled quote inside quotes yields one literal quote.
    ''' </summary>
    Private Shared Function ListaCodigos(ByVal valor As String) As List(Of String)
        Dim codigos As New List(Of String)()
        Dim actual As New System.Text.StringBuilder()
        Dim enComillas As Boolean = False
        Dim texto As String = If(valor, "")
        Dim i As Integer = 0
        ' Worked example: "'A1', 'B''2' , C 3" gives A1, B'2 and C3.
        While i < texto.Length
            Dim c As Char = texto(i)
            If c = "'"c Then
                ' The bound check comes before texto(i + 1), so a quote in the last position just
                ' toggles the state. The i += 1 here skips the second quote of the pair.
                If enComillas AndAlso i + 1 < texto.Length AndAlso texto(i + 1) = "'"c Then
                    actual.Append("'"c)
                    i += 1
                Else
                    ' Quote characters themselves are never appended. An unclosed quote keeps
                    ' enComillas set to the end, so later commas stay inside one code.
                    enComillas = Not enComillas
                End If
            ElseIf c = ","c AndAlso Not enComillas Then
                ' Empty items are kept, so "A,,B" gives A, "" and B.
                codigos.Add(actual.ToString())
                actual.Clear()
            ElseIf enComillas OrElse Not Char.IsWhiteSpace(c) Then
                actual.Append(c)
            End If
            i += 1
        End While
        ' The final item is always added, so "" gives one empty code and a trailing comma adds an
        ' empty last code.
        codigos.Add(actual.ToString())
        Return codigos
    End Function

End Class
