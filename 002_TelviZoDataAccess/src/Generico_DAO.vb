' Reads and writes generic product rows in m_generico_productos through Enterprise Library
' SqlDatabase commands, each scoped to a company code read from the application settings.
' ListarTodos_ListaPrecio builds a filtered list, ContarRegistro counts rows with a given code,
' Obetener_SedeCentral loads one product with its descriptive names, and Nuevo inserts a product.
' Each method first builds its SQL text, then creates the command and adds parameters matching the
' placeholders it just wrote. Database errors are rethrown as a plain Exception carrying only the
' original message.
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.OleDb
Imports System.Data.SqlServerCe
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Configuration
Imports System.Data.Common

''' <summary>
''' Every member is Shared and the class keeps no fields, so calls share no state and need no order
''' between them.
''' </summary>
Public Class Generico_DAO

#Region "Metodo Estatico"

    ''' <summary>
    ''' Returns code, description, category, line and season for products of the configured company,
    ''' narrowed by whichever filters are non-empty. The category and line names come from left
    ''' joins, so a product with a code missing from those tables still appears, with a null name.
    ''' </summary>
    Public Shared Function ListarTodos_ListaPrecio(ByVal Codigo_Categoria As String, ByVal Codigo_Linea() As String, ByVal Codigo_Temporada() As String, ByVal Codigo_Marca() As String, ByVal Filtro As String, ByVal Tipo_Busqueda As eTipoBusqueda) As DataTable
        Dim query As String = "select a.codigo_generico as codigo,a.generico as descripcion,c.categoria,d.linea,i.temporada" & _
        " from m_generico_productos a with (nolock)" & _
        " left join m_familia_categorias c with (nolock) on a.codigo_categoria=c.codigo_categoria" & _
        " left join m_familia_lineas d with (nolock) on a.codigo_categoria=d.codigo_categoria and a.codigo_linea=d.codigo_linea" & _
        " left join m_temporadas i with (nolock) on a.codigotemporada=i.codigotemporada" & _
        " where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "

        ' The clause and its parameter are added under the same test further down; changing one
        ' test without the other leaves a placeholder with no value or a value with no
        ' placeholder.
        If Codigo_Categoria <> "" Then
            query &= "AND a.codigo_categoria=@codigo_categoria "
        End If

        ' The line, season and brand arrays are each turned into an extra clause on the alias "a"
        ' by Concatenar, with the same flags for all three.
        query &= Concatenar(Codigo_Linea, "a", "codigo_linea", True, "S") & " "
        query &= Concatenar(Codigo_Temporada, "a", "codigotemporada", True, "S") & " "
        query &= Concatenar(Codigo_Marca, "a", "codigo_marca", True, "S") & " "

        If Filtro <> "" Then
            If Tipo_Busqueda = eTipoBusqueda.Codigo Then
                query += "AND (a.codigo_generico LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Descripcion Then
                query += "AND (a.generico LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Codigo_Barras Then
                query += "AND (a.codigo_barras LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Todos Then
                query += "AND (a.codigo_generico LIKE '%' + @filtro + '%' OR a.generico LIKE '%' + @filtro + '%' OR a.codigo_barras LIKE '%' + @filtro + '%') "
            End If
        End If

        Dim SQLdb As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = SQLdb.GetSqlStringCommand(query)

        If Codigo_Categoria <> "" Then
            SQLdb.AddInParameter(cmd, "@codigo_categoria", DbType.String, Codigo_Categoria)
        End If
        If Filtro <> "" Then
            SQLdb.AddInParameter(cmd, "@filtro", DbType.String, Filtro)
        End If

        Dim resultado As New DataTable
        Dim columna As New DataColumn

        Try
            ' Only the first table of the returned DataSet is used, since the query yields a
            ' single result set.
            resultado = SQLdb.ExecuteDataSet(cmd).Tables(0)
            Return resultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts rows with this code under the configured company; a result of 0 means the code is not
    ''' registered there. A Nothing code is sent as an empty string.
    ''' </summary>
    Public Shared Function ContarRegistro(ByVal Codigo_Generico As String) As Integer
        Dim query As String = "select count(codigo_generico) from m_generico_productos where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_generico=@codigo_generico "
        Dim SQLdb As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = SQLdb.GetSqlStringCommand(query)
        SQLdb.AddInParameter(cmd, "@codigo_generico", DbType.String, If(Codigo_Generico, ""))

        Try
            ' COUNT always returns one row, so ExecuteScalar yields a number rather than Nothing
            ' and CInt is safe to apply.
            Return CInt(SQLdb.ExecuteScalar(cmd))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Looks up one product under the central company code rather than the local one, using the
    ''' connection string passed in Con instead of General.Conexion.
    ''' </summary>
    Public Shared Function Obetener_SedeCentral(ByVal Codigo_Generico As String, ByVal Con As String) As Generico_BE
        Dim Generico As New Generico_BE

        Dim query As String = "select a.codigo_generico,a.generico,a.codigo_estado,a.codigo_unimed,a.codigo_barras,a.codigo_categoria,a.codigo_linea" & _
            ",a.codigo_sublinea,a.codigo_marca,a.medida_peso,a.codigotemporada,a.stock_minimo" & _
            ",a.stock_maximo,b.unidad_medida,c.categoria,d.linea,e.sublinea,f.marca,i.temporada" & _
            " from m_generico_productos a with (nolock)" & _
            " left join m_unidadmedida b with (nolock) on a.codigo_unimed=b.codigo_unimed" & _
            " left join m_familia_categorias c with (nolock) on a.codigo_categoria=c.codigo_categoria" & _
            " left join m_familia_lineas d with (nolock) on a.codigo_categoria=d.codigo_categoria and a.codigo_linea=d.codigo_linea" & _
            " left join m_familia_sublineas e with (nolock) on a.codigo_categoria=e.codigo_categoria and a.codigo_linea=e.codigo_linea and a.codigo_sublinea=e.codigo_sublinea" & _
            " left join m_marcas f with (nolock) on a.codigo_marca=f.codigo_marca" & _
            " left join m_temporadas i with (nolock) on a.codigotemporada=i.codigotemporada" & _
            " where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "'" & _
            " and a.codigo_generico=@codigo_generico "

        Dim SQLdb As SqlDatabase = New SqlDatabase(Con)
        Dim cmd As DbCommand = SQLdb.GetSqlStringCommand(query)
        SQLdb.AddInParameter(cmd, "@codigo_generico", DbType.String, If(Codigo_Generico, ""))

        Try
            Using dr As DbDataReader = SQLdb.ExecuteReader(cmd)

                ' With no match, an empty entity is returned whose Codigo_Generico is "", which
                ' callers can test for; its other properties keep their defaults.
                If dr.HasRows Then
                    ' The loop overwrites the same object on each row, so if several rows matched,
                    ' the last one read would win.
                    While dr.Read
                        Generico.Codigo_Generico = IIf(IsDBNull(dr("codigo_generico")), "", dr("codigo_generico"))
                        Generico.Generico = IIf(IsDBNull(dr("generico")), "", dr("generico"))
                        Generico.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                        Generico.Codigo_UniMed = IIf(IsDBNull(dr("codigo_unimed")), "", dr("codigo_unimed"))
                        Generico.Codigo_Barras = IIf(IsDBNull(dr("codigo_barras")), "", dr("codigo_barras"))
                        Generico.Codigo_Categoria = IIf(IsDBNull(dr("codigo_categoria")), "", dr("codigo_categoria"))
                        Generico.Codigo_Linea = IIf(IsDBNull(dr("codigo_linea")), "", dr("codigo_linea"))
                        Generico.Codigo_SubLinea = IIf(IsDBNull(dr("codigo_sublinea")), "", dr("codigo_sublinea"))
                        ' Null numeric columns become 0 and null text columns become "", so the
                        ' entity never carries DBNull.
                        Generico.Codigo_Marca = IIf(IsDBNull(dr("codigo_marca")), 0, dr("codigo_marca"))
                        Generico.Medida_Peso = IIf(IsDBNull(dr("medida_peso")), 0.0, dr("medida_peso"))
                        Generico.CodigoTemporada = IIf(IsDBNull(dr("codigotemporada")), 0, dr("codigotemporada"))
                        Generico.Stock_Minimo = IIf(IsDBNull(dr("stock_minimo")), 0.0, dr("stock_minimo"))
                        Generico.Stock_Maximo = IIf(IsDBNull(dr("stock_maximo")), 0.0, dr("stock_maximo"))

                        Generico.UniMed = IIf(IsDBNull(dr("unidad_medida")), "", dr("unidad_medida"))
                        Generico.Categoria = IIf(IsDBNull(dr("categoria")), "", dr("categoria"))
                        Generico.Linea = IIf(IsDBNull(dr("linea")), "", dr("linea"))
                        Generico.SubLinea = IIf(IsDBNull(dr("sublinea")), "", dr("sublinea"))
                        Generico.Marca = IIf(IsDBNull(dr("marca")), "", dr("marca"))
                        Generico.Temporada = IIf(IsDBNull(dr("temporada")), "", dr("temporada"))
                    End While

                    Return Generico
                Else
                    Generico.Codigo_Generico = ""
                    Return Generico
                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Metodos De Instancia"
    ''' <summary>
    ''' Inserts one product for the configured company, stamping the creation date, the user id from
    ''' settings and the machine name. Returns True only when exactly one row was affected.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Generico_BE) As Boolean
        Dim query As String = "insert into m_generico_productos " & _
            "(codigo_empresa,codigo_generico,generico,codigo_estado,codigo_unimed,codigo_barras" & _
            ",codigo_categoria,codigo_linea,codigo_sublinea,codigo_marca" & _
            ",medida_peso,codigotemporada,stock_minimo,stock_maximo,fecha_creacion,usuario_creacion,maquina_creacion) " & _
            "values ('" & ConfigurationManager.AppSettings("codigo_empresa") & "',@codigo_generico," & _
            "@generico,@codigo_estado," & _
            "@codigo_unimed," & _
            "@codigo_barras," & _
            "@codigo_categoria," & _
            "@codigo_linea," & _
            "@codigo_sublinea," & _
            "@codigo_marca," & _
            "@medida_peso," & _
            "@codigotemporada," & _
            "@stock_minimo," & _
            "@stock_maximo," & _
            "@fecha_creacion," & _
            "'" & ConfigurationManager.AppSettings("usuario_id") & "'," & _
            "@maquina_creacion" & _
            ")"

        Dim SQLdb As SqlDatabase = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = SQLdb.GetSqlStringCommand(query)

        SQLdb.AddInParameter(cmd, "@codigo_generico", DbType.String, If(BE.Codigo_Generico, ""))
        SQLdb.AddInParameter(cmd, "@generico", DbType.String, If(BE.Generico, ""))
        SQLdb.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        ' Strings.Trim turns Nothing into "", so a missing or blank unit, category, line or
        ' sublinea code is stored as NULL rather than an empty string; estado and barcode instead
        ' fall back to "".
        SQLdb.AddInParameter(cmd, "@codigo_unimed", DbType.String, IIf(Trim(BE.Codigo_UniMed) = "", DBNull.Value, BE.Codigo_UniMed))
        SQLdb.AddInParameter(cmd, "@codigo_barras", DbType.String, If(BE.Codigo_Barras, ""))
        SQLdb.AddInParameter(cmd, "@codigo_categoria", DbType.String, IIf(Trim(BE.Codigo_Categoria) = "", DBNull.Value, BE.Codigo_Categoria))
        SQLdb.AddInParameter(cmd, "@codigo_linea", DbType.String, IIf(Trim(BE.Codigo_Linea) = "", DBNull.Value, BE.Codigo_Linea))
        SQLdb.AddInParameter(cmd, "@codigo_sublinea", DbType.String, IIf(Trim(BE.Codigo_SubLinea) = "", DBNull.Value, BE.Codigo_SubLinea))
        ' A brand or season of 0 is stored as NULL, mirroring how Obetener_SedeCentral reads NULL
        ' back as 0.
        SQLdb.AddInParameter(cmd, "@codigo_marca", DbType.Int32, IIf(BE.Codigo_Marca = 0, DBNull.Value, BE.Codigo_Marca))
        SQLdb.AddInParameter(cmd, "@medida_peso", DbType.Decimal, BE.Medida_Peso)
        SQLdb.AddInParameter(cmd, "@codigotemporada", DbType.Int32, IIf(BE.CodigoTemporada = 0, DBNull.Value, BE.CodigoTemporada))
        SQLdb.AddInParameter(cmd, "@stock_minimo", DbType.Decimal, BE.Stock_Minimo)
        SQLdb.AddInParameter(cmd, "@stock_maximo", DbType.Decimal, BE.Stock_Maximo)
        ' The creation date is sent as text produced by MiFecha, not as a date-typed parameter.
        SQLdb.AddInParameter(cmd, "@fecha_creacion", DbType.String, If(MiFecha(Now), ""))
        SQLdb.AddInParameter(cmd, "@maquina_creacion", DbType.String, If(Maquina(), ""))

        Try
            ' Any affected-row count other than 1 is reported as False, while SQL errors such as a
            ' duplicate key surface as an exception instead.
            If SQLdb.ExecuteNonQuery(cmd) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
