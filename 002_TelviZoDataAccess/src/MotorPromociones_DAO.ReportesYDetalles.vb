Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Configuration

Partial Public Class MotorPromociones_DAO

    ''' <summary>
    ''' Builds one MotorPromociones_BE per row of promData.Tables(0) and fills its PARAMETROS from
    ''' the first row of Tables(1) that has the same IDMOTOR. Both tables must exist and carry the
    ''' column names read below. A header table with no rows yields an empty list. promData is never
    ''' reassigned here, so ByRef changes nothing for the caller.
    ''' </summary>
    Public Function MapToMotorPromociones_BE2(ByRef promData As DataSet) As List(Of MotorPromociones_BE)
        Dim dtCabecera, dtDetalleCombo As DataTable
        Dim listBE As New List(Of MotorPromociones_BE)

        ' Reducir las consultas a la base de datos, una sola vez traer los 
        ' productos de la promocion y los dtos fueran a utilizar el dataset completo   -[inicio]-
        dtCabecera = promData.Tables(0)
        ' Parameter rows are keyed by IDMOTOR. Only the first match for each header is used, so
        ' any later rows with the same IDMOTOR are ignored.
        dtDetalleCombo = promData.Tables(1)

        ' Both General fields are set before the row-count check. They are therefore replaced by
        ' the new tables even when the header table is empty, and they hold the very DataTable
        ' objects of promData, which are shared rather than copied.
        General.CantidadTickes_promTable = promData.Tables(0)
        General.CantidadTickes_promParamTable = promData.Tables(1)
        ' FIN ********************************************************************************************

        If dtCabecera.Rows.Count > 0 Then

            For Each row As DataRow In dtCabecera.Rows
                Dim mp As New MotorPromociones_BE
                ' Unlike the two date columns below, these header columns get no DBNull check.
                ' Each must hold a value that converts to its property's type, or the assignment
                ' throws.
                mp.IDMOTOR = row.Item("IDMOTOR")
                ' This mapping always sets IDMOTOR2 to 0; nothing in the header row feeds it.
                mp.IDMOTOR2 = 0
                mp.IDTIPO_PROMOCION = row.Item("IDTIPO_PROMOCION")
                mp.TIPO_PROMOCION = row.Item("TIPO_PROMOCION")
                mp.GLOSA = row.Item("GLOSA")
                mp.PORC_DESCUENTO_MINIMO = row.Item("PORC_DESCUENTO_MINIMO")
                mp.PRECIO_OFERTA = row.Item("PRECIO_OFERTA")
                mp.CANTIDAD_MINIMA_UNIDADES = row.Item("CANTIDAD_MINIMA_UNIDADES")
                mp.ONOMASTICO_CANTIDAD_ITEMS_MAXIMO = row.Item("ONOMASTICO_CANTIDAD_ITEMS_MAXIMO")
                mp.CANTIDAD_TICKET_MAXIMO = row.Item("CANTIDAD_TICKET_MAXIMO")
                mp.CANTIDAD_TICKET = row.Item("CANTIDAD_TICKET")
                ' IIf evaluates both branches and returns Object. When FECHA_INICIO (or FECHA_FIN
                ' on the next line) is DBNull, the fixed date literal is converted to the
                ' property's type, so a missing date becomes that literal's value rather than
                ' Nothing.
                mp.FECHA_INICIO = IIf(IsDBNull(row.Item("FECHA_INICIO")), "01/01/1900", row.Item("FECHA_INICIO"))
                mp.FECHA_FIN = IIf(IsDBNull(row.Item("FECHA_FIN")), "01/01/1900", row.Item("FECHA_FIN"))

                ' The query scans dtDetalleCombo once per header row, so the work grows as header
                ' rows times parameter rows. For example, 3 headers against 10 parameter rows cost
                ' up to 30 comparisons. The IDMOTOR values are compared as Object with late-bound
                ' equality.
                Dim rw As DataRow = (From r In dtDetalleCombo
                                     Where r.Item("IDMOTOR") = row.Item("IDMOTOR")
                                     Select r).FirstOrDefault()


                ' Reducir las consultas a la base de datos, una sola vez traer los 
                ' productos de la promocion y los dtos fueran a utilizar el dataset completo   -[inicio]-

                'se modifica para mintraer todoos los parametros.
                mp.PARAMETROS.IDMOTOR_PARAMETRO = rw.Item("IDMOTOR_PARAMETRO")
                ' The flag values are copied exactly as stored. The report query below selects
                ' promotions by comparing FLAG_LISTA_PRODUCTOS with 'S', so the stored text, not a
                ' Boolean, is what matters.
                mp.PARAMETROS.FLAG_CATEGORIAS = rw.Item("FLAG_CATEGORIAS")
                mp.PARAMETROS.FLAG_ACUMULA_PUNTOS = rw.Item("FLAG_ACUMULA_PUNTOS")
                mp.PARAMETROS.FLAG_LISTA_PRODUCTOS = rw.Item("FLAG_LISTA_PRODUCTOS")
                mp.PARAMETROS.FLAG_MARCA = rw.Item("FLAG_MARCA")
                mp.PARAMETROS.FLAG_TEMPORADAS = rw.Item("FLAG_TEMPORADAS")
                mp.PARAMETROS.FLAG_TIPOCOMPRA = rw.Item("FLAG_TIPOCOMPRA")
                mp.PARAMETROS.FLAG_LISTA_NEGRA = rw.Item("FLAG_LISTA_NEGRA")
                mp.PARAMETROS.FLAG_CONVENIOS = rw.Item("FLAG_CONVENIOS")
                mp.PARAMETROS.FLAG_GLOBAL = rw.Item("FLAG_GLOBAL")
                mp.PARAMETROS.FLAG_DNI = rw.Item("FLAG_DNI")

                ' listBE keeps the row order of the header table.
                listBE.Add(mp)
                ' FIN ********************************************************************************************
            Next

        End If

        ' Returns an empty list, never Nothing, when there are no header rows.
        Return listBE
    End Function

    ''' <summary>
    ''' Returns one row per promotion, product and branch combination for company 1 promotions whose
    ''' FLAG_LISTA_PRODUCTOS is 'S'. filtro is appended verbatim after that WHERE, so it must begin
    ''' with a connector and use the query's aliases, for example " and a.IDMOTOR=5". The ORDER BY
    ''' is added afterwards.
    ''' </summary>
    Public Function TraerDatosReporte(Optional ByVal filtro As String = "") As DataTable
        Dim db1 As New SqlDatabase(General.Conexion())
        Dim query As String
        ' The inner joins drop any promotion that lacks parameters, products, branches, a matching
        ' product, branch, brand or state row. The left joins keep products without a category,
        ' line, sub-line, a price in list 27 or characteristic items. ISNULL turns a missing
        ' price, offer or discount into 0.0. Subqueries P and T each take items of a single
        ' characteristic id and expose them as TEMPORADA and SUBCATEGORIA. A product with several
        ' items for one of those ids repeats once per item.
        query = "select a.IDMOTOR,a.DESCRIPCION,a.FECHA_INICIO,a.FECHA_FIN,e.FLAG_TEMPORADAS, e.FLAG_TIPOCOMPRA, e.FLAG_LISTA_NEGRA, g.CODIGO_PRODUCTO, j.PRODUCTO, h.IDEMPRESA, h.IDSUCURSAL, k.SUCURSAL, l.CODIGO_MARCA, l.MARCA, m.IDCATEGORIA, m.CATEGORIA, n.IDLINEA, n.LINEA, o.IDSUBLINEA, o.SUBLINEA,p.ITEM as TEMPORADA,j.COLECCION,t.ITEM as SUBCATEGORIA, PVP = ISNULL(q.PRECIO, 0.0), P_OFERTA = ISNULL(g.PRECIO_OFERTA, 0.0), Descuento = ISNULL(g.DESCUENTO, 0.0), " & _
            " A.CODIGO_ESTADO,W.ESTADO " & _
            "from PROMOCION_MOTOR_CABECERA a with (nolock) " & _
            " inner join PROMOCION_MOTOR_PARAMETROS e with (nolock) " & _
            " on a.IDMOTOR=e.IDMOTOR " & _
            " inner join PROMOCION_MOTOR_PRODUCTOS g with (nolock) " & _
            " on a.IDMOTOR=g.IDMOTOR " & _
            " inner join PROMOCION_MOTOR_SUCURSALES h with (nolock) " & _
            " on a.IDMOTOR=h.IDMOTOR " & _
            " inner join PRODUCTOS j with (nolock) " & _
            " on g.CODIGO_PRODUCTO=j.CODIGO_PRODUCTO " & _
            " inner join M_SUCURSALES k with (nolock) " & _
            " on h.IDSUCURSAL=k.IDSUCURSAL and h.IDEMPRESA=k.IDEMPRESA " & _
            " inner join M_MARCAS l with (nolock) " & _
            " on j.CODIGO_MARCA=l.CODIGO_MARCA " & _
            " inner join M_ESTADOS W with (nolock) " & _
            " on  A.CODIGO_ESTADO=W.CODIGO_ESTADO " & _
            "left join FAMILIA_CATEGORIAS m with (nolock) " & _
            " on j.IDCATEGORIA=m.IDCATEGORIA " & _
            " left join FAMILIA_LINEAS n with (nolock) " & _
            " on j.IDLINEA=n.IDLINEA and m.IDCATEGORIA=n.IDCATEGORIA " & _
            " left join FAMILIA_SUBLINEAS o with (nolock) " & _
            " on j.IDSUBLINEA=o.IDSUBLINEA and n.IDLINEA=o.IDLINEA and o.IDCATEGORIA=m.IDCATEGORIA " & _
            " left join LISTA_PRECIOS_DETALLE_ITEM q with (nolock) on j.CODIGO_PRODUCTO=q.CODIGO_PRODUCTO AND q.IDLISTA=27 " & _
            "LEFT JOIN (select a.CODIGO_PRODUCTO,b.* from PRODUCTOS_CARACTERISTICAS a with(nolock)  " & _
            vbTab & vbTab & vbTab & "inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (1) " & _
            ") P " & vbTab & vbTab & "   " & _
            "ON j.CODIGO_PRODUCTO=p.CODIGO_PRODUCTO " & _
            "LEFT JOIN (select a.CODIGO_PRODUCTO,b.* from PRODUCTOS_CARACTERISTICAS a with(nolock)  " & _
            vbTab & vbTab & vbTab & "inner JOIN CARACTERISTICAS_ITEMS b with(nolock) ON b.IDITEM=a.IDITEM AND b.IDCARACTERISTICA in (31) " & _
            ") T " & vbTab & vbTab & "   " & _
            "ON j.CODIGO_PRODUCTO=T.CODIGO_PRODUCTO " & _
            "where h.IDEMPRESA=1 and e.FLAG_LISTA_PRODUCTOS='S'  "
        ' filtro is inserted before the ORDER BY that follows, so it cannot carry its own ORDER BY
        ' clause.
        If filtro <> "" Then
            query = query & filtro
        End If
        query = query & " order by  k.SUCURSAL,l.MARCA,g.CODIGO_PRODUCTO  "

        Dim sqlStringCommand1 As System.Data.Common.DbCommand
        sqlStringCommand1 = db1.GetSqlStringCommand(query)

        Try
            ' CommandTimeout is measured in seconds. Every method in this class sets the same
            ' value.
            sqlStringCommand1.CommandTimeout = 100000000
            ' Only the first result table of the returned DataSet is passed back.
            Dim ds As DataSet = db1.ExecuteDataSet(sqlStringCommand1)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ew As Exception
            ' Rethrowing as a new Exception keeps only the message text. The original exception
            ' type, inner exception and stack trace do not reach the caller; the same pattern is
            ' used in every method here.
            Throw New Exception(ew.Message)
        End Try

    End Function

    ''' <summary>
    ''' The vouchers the promotion engine answers for (view VW_VALES_ARROW_ON: NUMERO_VALE,
    ''' IDMOTOR, FLAG_GENERICO, PORC_VALE), with the further condition filtro when given.
    ''' </summary>
    Public Function TraerDatosVistaValesArrowON(Optional ByVal filtro As String = "") As DataTable
        Dim db1 As New SqlDatabase(General.Conexion())
        ' With the constant WHERE 1=1, filtro can always start with " AND ...". No ORDER BY is
        ' added, so row order is whatever the server returns.
        Dim query As String = "select * from VW_VALES_ARROW_ON (NOLOCK) WHERE 1=1 "
        If filtro <> "" Then
            query = query & filtro
        End If
        Dim sqlStringCommand1 As System.Data.Common.DbCommand = db1.GetSqlStringCommand(query)
        Try
            sqlStringCommand1.CommandTimeout = 100000000
            Return db1.ExecuteDataSet(sqlStringCommand1).Tables(0)
        Catch ew As Exception
            Throw New Exception(ew.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads the sales view with the optional filtro appended after WHERE 1=1 and sorts by
    ''' IDTRANSACCION. A filtro may use only columns that the view exposes.
    ''' </summary>
    Public Function TraerDatosReporteMotorVentas(Optional ByVal filtro As String = "") As DataTable
        Dim db1 As New SqlDatabase(General.Conexion())
        Dim query As String
        query = "select * from VW_MOTOR_VENTAS_JM  (NOLOCK) " & _
            " WHERE 1=1 "
        If filtro <> "" Then
            query = query & filtro
        End If
        query = query & " ORDER BY IDTRANSACCION "

        Dim sqlStringCommand1 As System.Data.Common.DbCommand
        sqlStringCommand1 = db1.GetSqlStringCommand(query)

        Try
            sqlStringCommand1.CommandTimeout = 100000000
            Dim ds As DataSet = db1.ExecuteDataSet(sqlStringCommand1)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ew As Exception
            Throw New Exception(ew.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists documents that have a manual-discount history row. The history row must match the
    ''' document on transaction, branch and seller, and is joined to the access record whose
    ''' NUMERO_DOCUMENTO equals its IDPERSONA. Documents of the three excluded codes are left out. A
    ''' transaction with several matching history rows appears once per row.
    ''' </summary>
    Public Function TraerDatosReporteMotorVentasDescuentosManuales(Optional ByVal filtro As String = "") As DataTable
        Dim db1 As New SqlDatabase(General.Conexion())
        Dim query As String
        ' NUMERO_DOCUMENTO is built from the document abbreviation, the series padded to 3 digits,
        ' a dash and the number padded to 7 digits. For example, 'F', series 12 and number 245
        ' give 'F012-0000245'. RIGHT keeps only the last characters, so series 1234 would show as
        ' '234'.
        query = "select  c.SUCURSAL,b.VENDEDOR,f.NOMBRES ,a.FECHA_DOCUMENTO,g.ABREVIADO + RIGHT('000' + LTRIM(RTRIM(CONVERT(varchar, a.NUMERO_SERIE))), 3) + '-' + RIGHT('0000000' + LTRIM(RTRIM(CONVERT(varchar, a.NUMERO_DOCUMENTO))), 7) AS NUMERO_DOCUMENTO," &
                "A.IMPORTE_SUBTOTAL,A.IMPORTE_IGV,a.IMPORTE_TOTAL, A.IDTRANSACCION,A.FECHA_CREACION " &
                "from cabecera_DOCUMENTO a " &
                "inner join CLIENTES_VENDEDORES b " &
                " WITH (NOLOCK)" &
                "on a.IDVENDEDOR=b.IDVENDEDOR " &
                "inner join M_SUCURSALES c " &
                " WITH (NOLOCK)" &
                "on a.idsucursal=c.IDSUCURSAL " &
                "inner join DESCUENTOS_MANUALES_HISTORIAL d" &
                " WITH (NOLOCK)" &
                " on a.IDTRANSACCION=d.IDTRANSACCION and c.IDSUCURSAL=d.IDSUCURSAL and b.IDVENDEDOR=d.IDVENDEDOR " &
                "inner join DESCUENTOS_MANUALES_ACCESO f " &
                " WITH (NOLOCK)" &
                "on d.IDPERSONA=f.NUMERO_DOCUMENTO " &
                 "inner join DOCUMENTOS g WITH (NOLOCK) ON a.CODIGO_DOCUMENTO = g.CODIGO_DOCUMENTO AND g.CODIGO_DOCUMENTO NOT IN ('003', '026', '069') " &
            "WHERE 1=1 "

        ' filtro may refer to the aliases a, b, c, d, f and g defined above and must start with
        ' AND.
        If filtro <> "" Then
            query = query & filtro
        End If
        query = query & " ORDER BY a.IDTRANSACCION "

        Dim sqlStringCommand1 As System.Data.Common.DbCommand
        sqlStringCommand1 = db1.GetSqlStringCommand(query)

        Try
            sqlStringCommand1.CommandTimeout = 100000000
            Dim ds As DataSet = db1.ExecuteDataSet(sqlStringCommand1)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ew As Exception
            Throw New Exception(ew.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the detail lines of one document ordered by SECUENCIA, including the IDMOTOR1 and
    ''' glosa_descuento columns. IdTransaccion is an Integer, so its concatenation inserts only a
    ''' number. The inner join to PRODUCTOS drops lines whose code has no product row.
    ''' </summary>
    Public Function TraerDatosReporteMotorDescuentosManuales(IdTransaccion As Integer) As DataTable
        Dim db1 As New SqlDatabase(General.Conexion())
        Dim query As String
        query = "select SECUENCIA,A.CODIGO_PRODUCTO,B.PRODUCTO,CANTIDAD,PRECIO_UNITARIO,PORC_DESCUENTO,IMPORTE_SUBTOTAL,IMPORTE_IMPUESTO,IMPORTE_TOTAL,IDMOTOR1,glosa_descuento " & _
                " from detalle_DOCUMENTO a " & _
                " WITH (NOLOCK) " & _
                "INNER JOIN PRODUCTOS B" & _
                " WITH (NOLOCK)" & _
                " ON A.CODIGO_PRODUCTO=B.CODIGO_PRODUCTO " & _
                "WHERE idtransaccion=" & IdTransaccion & " ORDER BY SECUENCIA "

        Dim sqlStringCommand1 As System.Data.Common.DbCommand
        sqlStringCommand1 = db1.GetSqlStringCommand(query)

        Try
            sqlStringCommand1.CommandTimeout = 100000000
            Dim ds As DataSet = db1.ExecuteDataSet(sqlStringCommand1)
            Dim dt As DataTable
            dt = ds.Tables(0)
            Return dt
        Catch ew As Exception
            Throw New Exception(ew.Message)
        End Try

    End Function


    ''' <summary>
    ''' Builds a selection list. The first row is a fixed placeholder with IDMOTOR 0, DESCUENTO 0
    ''' and TIPO 'N'. It is followed by TIPO 'D' rows for agreement promotions in state '01'
    ''' assigned to the given company and branch, with FLAG_CONVENIOS 'S' and a type other than
    ''' 'Descuento Global'.
    ''' </summary>
    Public Function TraerListadoConvenios(IdEmpresa As Integer, IdSucursal As Integer) As DataTable
        Dim dtConvenios As New DataTable
        Dim query As String

        ' A NULL FECHA_INICIO or FECHA_FIN leaves that side open. Because GETDATE() includes the
        ' time, a FECHA_FIN stored at midnight excludes the promotion from 00:00 of that day
        ' onward. A promotion with several agreement or parameter rows appears once per
        ' combination.
        query = "SELECT 0 AS IDMOTOR, '[----------SELECCIONAR CONVENIO----------]' AS DESCRIPCION, 0 AS DESCUENTO,'N' as TIPO  " & vbNewLine &
                    "UNION ALL" & vbNewLine &
                    "SELECT pmc.IDMOTOR,pmc.DESCRIPCION,pm.DESCUENTO,'D' as TIPO FROM PROMOCION_MOTOR_CABECERA PMC (NOLOCK) " & vbNewLine &
                    "inner JOIN PROMOCION_MOTOR_TIPO_PROMOCION TP (NOLOCK) ON PMC.IDTIPO_PROMOCION = TP.IDTIPO_PROMOCION   " & vbNewLine &
                    "inner join PROMOCION_MOTOR_CONVENIO pm (NOLOCK) ON pmc.IDMOTOR=pm.IDMOTOR  " & vbNewLine &
                    "inner join PROMOCION_MOTOR_SUCURSALES PMS (NOLOCK) on PMS.IDMOTOR = PMC.IDMOTOR    " & vbNewLine &
                    "inner join PROMOCION_MOTOR_PARAMETROS PMP with (NOLOCK) on pmc.IDMOTOR=pmp.IDMOTOR    " & vbNewLine &
                    "WHERE PMC.CODIGO_ESTADO = '01' AND PMS.IDEMPRESA = @1  AND PMS.IDSUCURSAL = @2 " & vbNewLine &
                    "AND (PMC.FECHA_FIN IS NULL OR GETDATE() <= PMC.FECHA_FIN) " & vbNewLine &
                    "AND (PMC.FECHA_INICIO IS NULL OR GETDATE() >= PMC.FECHA_INICIO)  and pmp.FLAG_CONVENIOS='S' " & vbNewLine &
                    "AND TP.TIPO_PROMOCION <> 'Descuento Global'     "

        Dim ds As DataSet
        Dim dt As DataTable
        Dim db As New SqlDatabase(General.Conexion())
        Dim SqlStringCommand1 As System.Data.Common.DbCommand
        SqlStringCommand1 = db.GetSqlStringCommand(query)
        Try
            SqlStringCommand1.CommandTimeout = 100000000
            ' @1 and @2 are typed Int parameters bound to the company and the branch. The query
            ' uses them by name in the PROMOCION_MOTOR_SUCURSALES condition.
            SqlStringCommand1.Parameters.Add(New SqlParameter("@1", System.Data.SqlDbType.Int))
            SqlStringCommand1.Parameters.Item("@1").Value = IdEmpresa
            SqlStringCommand1.Parameters.Add(New SqlParameter("@2", System.Data.SqlDbType.Int))
            SqlStringCommand1.Parameters.Item("@2").Value = IdSucursal
            ds = db.ExecuteDataSet(SqlStringCommand1)
            dt = ds.Tables(0)
            dtConvenios = dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        ' If the query fails, the rethrow happens first, so this line runs only after dt has been
        ' assigned.
        Return dtConvenios
    End Function

    Public Function TraerDetalleCumpleanios(IdPersona As Integer, IdMotor As Integer) As DataTable
        Dim dtDetalleCumpleanios As New DataTable
        Dim query As String

        ' The appSetting codigo_marca is concatenated as raw SQL text without quotes, so it must
        ' be a literal valid in that comparison. Here series and number are not padded: 'B', 1 and
        ' 245 give 'B1-245'. A document with several detail rows for the motor repeats.
        query = "select a.FECHA_CREACION, b.SUCURSAL, c.ABREVIADO + convert(varchar,NUMERO_SERIE)+'-'+convert(varchar,NUMERO_DOCUMENTO) as NUMERO_DOCUMENTO " &
                    "from CABECERA_DOCUMENTO a (NOLOCK) " &
                    "inner join M_SUCURSALES b (NOLOCK) on a.idsucursal=b.IDSUCURSAL " &
                    "inner join DOCUMENTOS c (NOLOCK) on a.CODIGO_DOCUMENTO=c.CODIGO_DOCUMENTO and c.CODIGO_DOCUMENTO not in ('003','026','069') " &
                    "inner join CABECERA_DOCUMENTO_DETALLE_DESCUENTO d (NOLOCK) on d.IDTRANSACCION =a.IDTRANSACCION and d.IDMOTOR=@2 " &
                    "where  a.codigo_estado='12' and IDPERSONA=@1 and b.codigo_marca = " & System.Configuration.ConfigurationManager.AppSettings(("codigo_marca")) & "order by a.FECHA_CREACION desc "

        Dim ds As DataSet
        Dim dt As DataTable
        Dim db As New SqlDatabase(General.Conexion())
        Dim SqlStringCommand1 As System.Data.Common.DbCommand
        SqlStringCommand1 = db.GetSqlStringCommand(query)
        Try
            SqlStringCommand1.CommandTimeout = 100000000
            SqlStringCommand1.Parameters.Add(New SqlParameter("@1", System.Data.SqlDbType.Int))
            SqlStringCommand1.Parameters.Item("@1").Value = IdPersona
            SqlStringCommand1.Parameters.Add(New SqlParameter("@2", System.Data.SqlDbType.Int))
            SqlStringCommand1.Parameters.Item("@2").Value = IdMotor
            ds = db.ExecuteDataSet(SqlStringCommand1)
            dt = ds.Tables(0)
            dtDetalleCumpleanios = dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return dtDetalleCumpleanios
    End Function

    Public Function TraerDetalleDescuentos(IdPersona As Integer) As DataTable
        Dim dtDetalleDescuentos As New DataTable
        Dim query As String

        ' The inner join on IDMOTOR2 keeps a second row only when a promotion header matches that
        ' id, so a line with just one discount yields one row. The left join to PRODUCTOS keeps
        ' lines whose code has no product, with PRODUCTO null. The final ordering is newest
        ' document first, then product, then TMP, so a line's two slots sit next to each other.
        query = vbTab & vbTab & "select d.IDTRANSACCION, a.FECHA_CREACION, b.SUCURSAL, c.ABREVIADO + RIGHT('000' + Ltrim(Rtrim(convert(varchar,NUMERO_SERIE))),3)+'-'+RIGHT('0000000' + Ltrim(Rtrim(convert(varchar,NUMERO_DOCUMENTO))),7) as NUMERO_DOCUMENTO,  " &
                    "D.CODIGO_PRODUCTO, f.PRODUCTO, e.DESCRIPCION, d.PROCENTAJE1, d.IMPORTE_DESCUENTO1, 1 AS TMP " &
                    "from CABECERA_DOCUMENTO a with (NOLOCK)  " &
                    "inner join M_SUCURSALES b with (NOLOCK) on a.idsucursal=b.IDSUCURSAL  " &
                    "inner join DOCUMENTOS c with (NOLOCK) on a.CODIGO_DOCUMENTO=c.CODIGO_DOCUMENTO and c.CODIGO_DOCUMENTO not in ('003','026','069')  " &
                    "inner join CABECERA_DOCUMENTO_DETALLE_DESCUENTO d with (NOLOCK) on d.IDTRANSACCION =a.IDTRANSACCION inner join PROMOCION_MOTOR_CABECERA e with (NOLOCK) on e.IDMOTOR=d.IDMOTOR left join  PRODUCTOS f with (NOLOCK) on d.CODIGO_PRODUCTO=f.CODIGO_PRODUCTO " &
                    "where  a.codigo_estado='12' and a.IDPERSONA=@1 and b.codigo_marca = " & System.Configuration.ConfigurationManager.AppSettings(("codigo_marca")) & "" &
                    "UNION ALL " &
                    "Select d.IDTRANSACCION, a.FECHA_CREACION,  b.SUCURSAL,  c.ABREVIADO + RIGHT('000' + Ltrim(Rtrim(convert(varchar,NUMERO_SERIE))),3)+'-'+RIGHT('0000000' + Ltrim(Rtrim(convert(varchar,NUMERO_DOCUMENTO))),7) as NUMERO_DOCUMENTO,  " &
                    "D.CODIGO_PRODUCTO, f.PRODUCTO, e.DESCRIPCION, d.PROCENTAJE2,d.IMPORTE_DESCUENTO2, 2 AS TMP from CABECERA_DOCUMENTO a with (NOLOCK)  " &
                    "inner join M_SUCURSALES b with (NOLOCK) on a.idsucursal=b.IDSUCURSAL  " &
                    "inner join DOCUMENTOS c with (NOLOCK) on a.CODIGO_DOCUMENTO=c.CODIGO_DOCUMENTO and c.CODIGO_DOCUMENTO not in ('003','026','069')  inner join CABECERA_DOCUMENTO_DETALLE_DESCUENTO d with (NOLOCK) on d.IDTRANSACCION =a.IDTRANSACCION " &
                    "inner join PROMOCION_MOTOR_CABECERA e with (NOLOCK) on E.IDMOTOR=d.IDMOTOR2 " &
                    "left join  PRODUCTOS f with (NOLOCK) on d.CODIGO_PRODUCTO=f.CODIGO_PRODUCTO " &
                    "where  a.codigo_estado='12' and a.IDPERSONA=@1 and b.codigo_marca = " & System.Configuration.ConfigurationManager.AppSettings(("codigo_marca")) & "order by a.FECHA_CREACION desc, D.CODIGO_PRODUCTO ASC, TMP ASC"

        Dim ds As DataSet
        Dim dt As DataTable
        Dim db As New SqlDatabase(General.Conexion())
        Dim SqlStringCommand1 As System.Data.Common.DbCommand
        SqlStringCommand1 = db.GetSqlStringCommand(query)
        Try
            SqlStringCommand1.CommandTimeout = 100000000
            SqlStringCommand1.Parameters.Add(New SqlParameter("@1", System.Data.SqlDbType.Int))
            SqlStringCommand1.Parameters.Item("@1").Value = IdPersona
            ds = db.ExecuteDataSet(SqlStringCommand1)
            dt = ds.Tables(0)
            dtDetalleDescuentos = dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return dtDetalleDescuentos
    End Function

    ''' <summary>
    ''' Classifies each PROMOCION_MOTOR_COMBO row by how many leading product codes are filled,
    ''' where filled means neither '' nor NULL, and reports 2, 3 or 4 in CANTIDAD_PRODUCTOS. For
    ''' example, codes 'A', 'B', '' and NULL give 2. The three conditions exclude each other, so a
    ''' row appears at most once. Rows with a gap, such as code 2 empty but code 3 filled, or with
    ''' fewer than two codes, appear in none.
    ''' </summary>
    Public Function TraerDetalleCombos(idEmpresa As Integer, idSucursal As Integer) As DataTable
        Dim dtCombosDetalle As New DataTable
        Dim query As String

        ' Combos are limited to motors assigned to the company and branch through IN. Several
        ' branch rows for one motor therefore do not repeat its combos. Without an ORDER BY, the
        ' rows are not sorted by motor or sequence.
        query = "SELECT   " &
                " IDMOTOR, SECUENCIA, 2 AS CANTIDAD_PRODUCTOS, CODIGO_PRODUCTO1,CODIGO_PRODUCTO2,CODIGO_PRODUCTO3,CODIGO_PRODUCTO4,PRECIO_OFERTA  FROM PROMOCION_MOTOR_COMBO" &
                "(NOLOCK)  " &
                "WHERE     CODIGO_PRODUCTO1 <> '' AND CODIGO_PRODUCTO1 IS NOT NULL AND " &
                " CODIGO_PRODUCTO2 <> '' AND CODIGO_PRODUCTO2 IS NOT NULL AND  " &
                " (CODIGO_PRODUCTO3 = '' OR CODIGO_PRODUCTO3 IS NULL) AND " &
                " (CODIGO_PRODUCTO4 = '' OR CODIGO_PRODUCTO4 IS NULL) AND " &
                " IDMOTOR IN (SELECT PMS.IDMOTOR FROM PROMOCION_MOTOR_SUCURSALES PMS (NOLOCK) WHERE PMS.IDEMPRESA = @1 AND PMS.IDSUCURSAL = @2) " &
                " UNION ALL " &
                " SELECT   " &
                " IDMOTOR, SECUENCIA, 3 AS CANTIDAD_PRODUCTOS, CODIGO_PRODUCTO1,CODIGO_PRODUCTO2,CODIGO_PRODUCTO3,CODIGO_PRODUCTO4,PRECIO_OFERTA  FROM     " &
                " PROMOCION_MOTOR_COMBO(NOLOCK)  " &
                "WHERE     CODIGO_PRODUCTO1 <> '' AND CODIGO_PRODUCTO1 IS NOT NULL AND " &
                " CODIGO_PRODUCTO2 <> '' AND CODIGO_PRODUCTO2 IS NOT NULL AND  " &
                " CODIGO_PRODUCTO3 <> '' AND CODIGO_PRODUCTO3 IS NOT NULL AND  " &
                " (CODIGO_PRODUCTO4 = '' OR CODIGO_PRODUCTO4 IS NULL) AND " &
                " IDMOTOR IN (SELECT PMS.IDMOTOR FROM PROMOCION_MOTOR_SUCURSALES PMS (NOLOCK) WHERE PMS.IDEMPRESA = @1 AND PMS.IDSUCURSAL = @2) " &
                " UNION ALL " &
                " SELECT   " &
                " IDMOTOR, SECUENCIA, 4 AS CANTIDAD_PRODUCTOS, CODIGO_PRODUCTO1,CODIGO_PRODUCTO2,CODIGO_PRODUCTO3,CODIGO_PRODUCTO4,PRECIO_OFERTA  FROM     " &
                " PROMOCION_MOTOR_COMBO(NOLOCK)  " &
                "WHERE     CODIGO_PRODUCTO1 <> '' AND CODIGO_PRODUCTO1 IS NOT NULL AND " &
                " CODIGO_PRODUCTO2 <> '' AND CODIGO_PRODUCTO2 IS NOT NULL AND  " &
                " CODIGO_PRODUCTO3 <> '' AND CODIGO_PRODUCTO3 IS NOT NULL AND  " &
                " CODIGO_PRODUCTO4 <> '' AND CODIGO_PRODUCTO4 IS NOT NULL AND " &
                " IDMOTOR IN (SELECT PMS.IDMOTOR FROM PROMOCION_MOTOR_SUCURSALES PMS (NOLOCK) WHERE PMS.IDEMPRESA = @1 AND PMS.IDSUCURSAL = @2)"

        Dim ds As DataSet
        Dim dt As DataTable
        Dim db As New SqlDatabase(General.Conexion())
        Dim SqlStringCommand1 As System.Data.Common.DbCommand
        SqlStringCommand1 = db.GetSqlStringCommand(query)
        Try
            SqlStringCommand1.CommandTimeout = 100000000
            SqlStringCommand1.Parameters.Add(New SqlParameter("@1", System.Data.SqlDbType.Int))
            SqlStringCommand1.Parameters.Item("@1").Value = idEmpresa
            SqlStringCommand1.Parameters.Add(New SqlParameter("@2", System.Data.SqlDbType.Int))
            SqlStringCommand1.Parameters.Item("@2").Value = idSucursal
            ds = db.ExecuteDataSet(SqlStringCommand1)
            dt = ds.Tables(0)
            dtCombosDetalle = dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        ' Returns the first table of the result.
        Return dtCombosDetalle
    End Function


End Class
