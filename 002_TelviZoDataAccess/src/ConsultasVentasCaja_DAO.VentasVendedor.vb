' Builds two per-seller sales reports by assembling one SQL Server query string each, running it
' through Enterprise Library's SqlDatabase and returning the first result table. Both queries take
' the company and branch from the AppSettings keys "idempresa" and "idsucursal". Both stretch the
' end date to 23:59 of its day and drop headers with codigo_estado '05' or FLAG_SALDO_ANTERIOR
' set. Both join per-seller subqueries XX (document count), YY (total amount) and ZZ (units),
' where documents with codigo_documento '003', '026' or '069' are subtracted from the counts and
' units instead of added. VentasVendedor returns document-line rows and then appends one DESCUENTO
' row per discounted document. VentasVendedorDetalle returns one aggregated row per branch, seller
' and document date.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common

Imports System.Data.SqlClient


Partial Public Class ConsultasVentasCaja_DAO


#Region "REPORTE_VENTAS_ASESOR"

    ''' <summary>
    ''' Returns one row per document line in the period, with the seller's period-wide XX/YY/ZZ
    ''' figures repeated on every line of that seller and branch. A seller id of 0 means all
    ''' sellers. After the query, one synthetic row per discounted document is added so the discount
    ''' shows as its own amount.
    ''' </summary>
    Public Shared Function VentasVendedor(ByVal Fecha_Incio As DateTime, ByVal Fecha_Fin As DateTime,
                                          ByVal idvendedor As Integer) As DataTable
        Dim oSqlCommand As Common.DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim str_sql As String

        ' cantidad is negated when flag_notacredito is 'S'. documento is the type abbreviation
        ' plus serie and number formatted with the masks '000' and '0000000'. The sucursal and
        ' Marcasucursal lookups use branch 1 when idsucursal is null. tprom is YY/XX and uticket
        ' is ZZ/XX, each 0 when either side is 0. For example, 5 ordinary documents and 2 of the
        ' listed codes give xx.cant = 5 - 2 = 3, and YY = 900 then gives tprom = 300. YY sums
        ' IMPORTE_TOTAL with no sign change. MSCP joins on branch and the whole period, so each
        ' line picks up every counter row of its branch, and the GROUP BY sums them into
        ' Potenciales and Visitantes. The final filter keeps only branches sharing codigo_marca
        ' with the configured branch, and lines with an empty product code.
        str_sql = "SELECT  a.IDTRANSACCION,c.SECUENCIA,c.IDMOTOR1,c.IDMOTOR2, dni = isnull(b.documento_identidad,'NO DEFINIDO'), " & vbCrLf &
                "imp=(c.importe_total) " & vbCrLf &
                ",cantidad=(case when e.flag_notacredito='S' then (c.cantidad* -1) else (c.cantidad) end) " & vbCrLf &
                ",a.fecha_documento" & vbCrLf &
                ",vendedor = ISNULL(b.vendedor,'NO DEFINIDO') " & vbCrLf &
                ",d.codigo_unimed " & vbCrLf &
                ",numero_documento " & vbCrLf &
                ",numero_serie " & vbCrLf &
                ",tipo_documento=e.abreviado " & vbCrLf &
                ",cliente=f.persona " & vbCrLf &
                ",categoria" & vbCrLf &
                ",linea " & vbCrLf &
                ",documento=e.abreviado +' '+ dbo.formatnum(a.numero_serie,'000') +'-'+ dbo.formatnum(a.numero_documento,'0000000') " & vbCrLf &
                ",c.codigo_producto " & vbCrLf &
                ",d.producto " & vbCrLf &
                ",sucursal=(select sucursal from m_sucursales  with(nolock) where  idempresa ='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and idsucursal=isnull(a.idsucursal,1) ) " & vbCrLf &
                ",Marcasucursal=(select marca from M_MARCAS m with(nolock) inner join m_sucursales s with(nolock) on m.CODIGO_MARCA = s.CODIGO_MARCA  where  s.idempresa ='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and s.idsucursal=isnull(a.idsucursal,1) ) " & vbCrLf &
                ",a.importe_descuento " & vbCrLf &
                ",e.flag_notacredito, " & vbCrLf &
                " xx.cant as trx, " & vbCrLf &
                " CASE WHEN yy.IMPORTE_TOTAL= 0    " & vbCrLf &
                " THEN 0 ELSE   " & vbCrLf &
                " CASE WHEN xx.cant=0  " & vbCrLf &
                " THEN 0 ELSE (   " & vbCrLf &
                " yy.IMPORTE_TOTAL    " & vbCrLf &
                " /  xx.cant ) END END  as tprom,    " & vbCrLf &
                " (CASE WHEN zz.CANTIDAD=0 THEN 0 ELSE   " & vbCrLf &
                " CASE WHEN xx.cant=0 THEN 0  ELSE (   " & vbCrLf &
                " zz.CANTIDAD " & vbCrLf &
                " /   " & vbCrLf &
                " xx.cant) END END) as uticket  " & vbCrLf &
                ",ISNULL(SUM(MSCP.POTENCIALES),0) AS 'Potenciales', ISNULL(SUM(MSCP.VISITANTES),0) AS 'Visitantes' " & vbCrLf &
                "FROM detalle_documento c  with(nolock) " & vbCrLf &
                "INNER join cabecera_documento a  with(nolock) on a.idtransaccion = c.idtransaccion " & vbCrLf &
                "INNER join productos d  with(nolock) on c.codigo_producto = d.codigo_producto " & vbCrLf &
                "INNER join documentos e  with(nolock) on a.codigo_documento = e.codigo_documento " & vbCrLf &
                "LEFT JOIN M_SUCURSALES_CONTADOR_PERSONAS MSCP WITH (NOLOCK) ON A.idsucursal = MSCP.IDSUCURSAL AND CAST(FECHA AS DATETIME) BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " & vbCrLf &
                " left join (select idsucursal,IDVENDEDOR,sum(cant) as cant from ( " & vbCrLf &
                " 	   select idsucursal,idvendedor, SUM(1) cant  from cabecera_documento with(nolock)  where  " & vbCrLf &
                "	   fecha_documento BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N' AND CODIGO_DOCUMENTO NOT IN ('003','026','069')  " & vbCrLf &
                "	   group by idvendedor,idsucursal " & vbCrLf &
                "	   union all " & vbCrLf &
                "	   select idsucursal,idvendedor,SUM(-1) cant  from cabecera_documento with(nolock)  where  " & vbCrLf &
                "	   fecha_documento BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N' AND CODIGO_DOCUMENTO IN ('003','026','069')  " & vbCrLf &
                "	   group by idvendedor,idsucursal) x " & vbCrLf &
                "	   group by IDVENDEDOR,idsucursal) XX on a.IDVENDEDOR=xx.IDVENDEDOR and a.idsucursal=xx.idsucursal " & vbCrLf &
                " left join (select idsucursal,IDVENDEDOR,sum(IMPORTE_TOTAL)IMPORTE_TOTAL  from cabecera_documento with(nolock)    " & vbCrLf &
                "		  where fecha_documento BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N'   " & vbCrLf &
                "		  group by idsucursal,IDVENDEDOR) YY on a.idsucursal=yy.idsucursal and a.IDVENDEDOR=yy.IDVENDEDOR " & vbCrLf &
                " left  join ( " & vbCrLf &
                "	   select idsucursal,IDVENDEDOR,sum(CANTIDAD) as CANTIDAD from ( " & vbCrLf &
                "	   select idsucursal,IDVENDEDOR,isnull(sum(CANTIDAD),0) CANTIDAD from DETALLE_DOCUMENTO x1 with(nolock)   " & vbCrLf &
                "	   inner join cabecera_documento x2 with(nolock)   on x1.IDTRANSACCION=x2.IDTRANSACCION " & vbCrLf &
                "	   where  " & vbCrLf &
                "	   x2.fecha_documento BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "'  and x2.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND x2.codigo_estado<>'05' AND isnull(x2.FLAG_SALDO_ANTERIOR,'N')='N' AND x2.CODIGO_DOCUMENTO NOT IN ('003','026','069') " & vbCrLf &
                "	   group by idsucursal,IDVENDEDOR " & vbCrLf &
                "	   union all " & vbCrLf &
                "	   select idsucursal,IDVENDEDOR,isnull(sum(CANTIDAD)*-1,0) CANTIDAD from DETALLE_DOCUMENTO x1 with(nolock)   " & vbCrLf &
                "	   inner join cabecera_documento x2 with(nolock)   on x1.IDTRANSACCION=x2.IDTRANSACCION " & vbCrLf &
                "	   where  " & vbCrLf &
                "	   x2.fecha_documento BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "'  and x2.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND x2.codigo_estado<>'05' AND isnull(x2.FLAG_SALDO_ANTERIOR,'N')='N' AND x2.CODIGO_DOCUMENTO IN ('003','026','069')  " & vbCrLf &
                "	   group by idsucursal,IDVENDEDOR) Y " & vbCrLf &
                "	   group by idsucursal,IDVENDEDOR) ZZ on a.idsucursal=zz.idsucursal and a.IDVENDEDOR=zz.IDVENDEDOR " & vbCrLf &
                "LEFT JOIN clientes_vendedores b  with(nolock) on a.idvendedor=b.idvendedor " & vbCrLf &
                "left join m_personas f  with(nolock) on a.idpersona =f.idpersona " & vbCrLf &
                "left join familia_categorias j  with(nolock) on d.idcategoria=j.idcategoria " & vbCrLf &
                "left join familia_lineas i  with(nolock) on d.idcategoria=i.idcategoria and d.idlinea=i.idlinea " & vbCrLf &
                "left join m_formapago h  with(nolock) on a.codigo_forpag=h.codigo_forpag " & vbCrLf &
                "WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' " +
                "AND a.codigo_estado<>'05' " & vbCrLf &
                "AND isnull(a.FLAG_SALDO_ANTERIOR,'N')='N' and a.fecha_documento BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " & vbCrLf &
                "and c.codigo_producto<>'' and a.idsucursal in ( select s1.idsucursal from m_sucursales s1 with (nolock) where s1.codigo_marca in ( select s2.codigo_marca from m_sucursales s2 with (nolock) where s2.idsucursal = '" & System.Configuration.ConfigurationManager.AppSettings("idsucursal") & "') ) "

        ' Zero is the "no filter" value, so the seller condition is only appended for a real id.
        If (idvendedor <> 0) Then
            str_sql &= vbCrLf & " and a.idvendedor = '" & CType(idvendedor, String) & " '"
        End If

        ' Every selected non-aggregated column must appear here because of the SUM over MSCP.
        ' H.FORMA_PAGO and A.idsucursal are grouped without being selected, so lines that differ
        ' only there stay separate rows.
        str_sql &= "GROUP BY " & vbCrLf &
                  "A.IDTRANSACCION, C.SECUENCIA, C.IDMOTOR1, C.IDMOTOR2, B.DOCUMENTO_IDENTIDAD, C.IMPORTE_TOTAL, E.FLAG_NOTACREDITO, C.CANTIDAD, " & vbCrLf &
                  "A.FECHA_DOCUMENTO, B.VENDEDOR, D.CODIGO_UNIMED, A.NUMERO_DOCUMENTO, A.NUMERO_SERIE, E.ABREVIADO, F.PERSONA, J.CATEGORIA, " & vbCrLf &
                  "I.LINEA, C.CODIGO_PRODUCTO, D.PRODUCTO, H.FORMA_PAGO, A.idsucursal, A.IMPORTE_DESCUENTO, XX.cant, YY.IMPORTE_TOTAL, ZZ.CANTIDAD "

        ' The timeout on DbCommand is in seconds, so this value effectively removes the limit for
        ' this long-running query.
        oSqlDatabase = New SqlDatabase(General.Conexion)
        oSqlCommand = oSqlDatabase.GetSqlStringCommand(str_sql)
        oSqlCommand.CommandTimeout = 100000000

        Dim oDataTable As New DataTable
        Dim oDatosClonados As New DataTable
        Dim dr_nuevo As DataRow

        Try
            ' The query returns a single result set, so only the first table of the DataSet is
            ' used.
            oDataTable = oSqlDatabase.ExecuteDataSet(oSqlCommand).Tables(0)
            oDatosClonados = oDataTable.Copy
            ' docs holds the documento strings that already received a DESCUENTO row.
            ' importe_descuento comes from the header and is repeated on every line of a document,
            ' so without this list a three-line document would get three discount rows.
            Dim docs As New ArrayList
            Dim docBool As Boolean = False

            ' Select() returns a snapshot array of the rows, so rows added inside the loop are
            ' neither visited again nor able to break the enumeration. Iterating Rows directly
            ' while adding to it would throw.
            For Each dr As DataRow In oDataTable.Select()
                ' A null header discount is treated as 0 and skipped. Any non-zero value, positive
                ' or negative, produces a discount row.
                Dim imp As Decimal = IIf(IsDBNull(dr.Item("importe_descuento")), 0, dr.Item("importe_descuento"))
                If Math.Abs(imp) > 0 Then
                    'revisamos si existe ya en la tabla 
                    For Each doc As String In docs
                        ' This is a linear scan over documents already handled; a match sets
                        ' docBool so no second row is created.
                        If doc = dr.Item("documento") Then
                            docBool = True
                            Exit For
                        End If
                    Next
                    ' docBool is shared across iterations, so it must be cleared here or the next
                    ' discounted document would be skipped as well.
                    If docBool Then
                        docBool = False
                    Else
                        ' The new row has the query's schema. Columns not assigned below, such as
                        ' tprom, uticket, Potenciales or codigo_unimed, stay DBNull.
                        dr_nuevo = oDataTable.NewRow
                        dr_nuevo("dni") = dr.Item("dni")
                        dr_nuevo("sucursal") = dr.Item("sucursal")
                        dr_nuevo("producto") = "DESCUENTO"
                        dr_nuevo("codigo_producto") = "DESCUENTO"
                        dr_nuevo("fecha_documento") = dr.Item("fecha_documento")
                        dr_nuevo("numero_documento") = dr.Item("numero_documento")
                        dr_nuevo("numero_serie") = dr.Item("numero_serie")
                        dr_nuevo("tipo_documento") = dr.Item("tipo_documento")
                        dr_nuevo("vendedor") = dr.Item("vendedor")
                        dr_nuevo("documento") = dr.Item("documento")
                        ' cantidad and trx are zeroed so the discount row adds money but no units
                        ' or documents when callers sum these columns.
                        dr_nuevo("cantidad") = 0
                        dr_nuevo("trx") = 0
                        ' The sign makes the discount reduce the sale: for example, 20 on an
                        ' ordinary document becomes imp -20. On a flag_notacredito 'S' document,
                        ' whose lines are counted negatively, it becomes +20.
                        dr_nuevo("imp") = dr.Item("importe_descuento") * IIf(dr.Item("flag_notacredito") = "S", 1, -1)

                        oDataTable.Rows.Add(dr_nuevo)
                        ' The document is recorded only after its row is added, so later lines of
                        ' the same document find it in docs.
                        docs.Add(dr.Item("documento"))
                    End If
                End If

            Next
            ' This marks the appended rows as Unchanged, so callers receive a table with no
            ' pending row states.
            oDataTable.AcceptChanges()
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message, not the
            ' original exception type.
            Throw New Exception(ex.Message)
        End Try
        Return oDataTable

    End Function

    ''' <summary>
    ''' Returns one row per branch, seller and document date with that day's totals, ticket count,
    ''' average ticket and units. XX, YY and ZZ are additionally keyed on fecha_documento, so the
    ''' metrics are per day rather than per period. miTienda "N" covers every branch of the
    ''' configured branch's brand; any other value restricts the report to the configured branch
    ''' itself.
    ''' </summary>
    Public Shared Function VentasVendedorDetalle(ByVal Fecha_Incio As DateTime, ByVal Fecha_Fin As DateTime,
                                                 ByVal miTienda As String) As DataTable


        Dim oSqlCommand As Common.DbCommand
        Dim oSqlDatabase As SqlDatabase
        Dim str_sql As String

        ' In this query XX only counts documents outside '003', '026' and '069', with no negative
        ' part, while ZZ still subtracts their units. TicketPromedio is YY/Tickets rounded to 2
        ' decimals and is 0 when either is 0. Und/Ticket divides by 1 when there are no tickets,
        ' so it then equals the unit count, and it is null when ZZ found nothing. For example, YY
        ' 1000, 4 tickets and 10 units give 250.00 and 2.50.
        str_sql = "SELECT " & vbCrLf &
                "Sucursal=(select sucursal from m_sucursales with(nolock) where idempresa ='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and idsucursal=isnull(a.idsucursal,1) ), " & vbCrLf &
                "Asesor = ISNULL(b.vendedor,'NO DEFINIDO'), " & vbCrLf &
                "'CodigoAsesor' = b.idvendedor, " & vbCrLf &
                "'FechaDocumento'=A.FECHA_DOCUMENTO,  " & vbCrLf &
                "'ImporteSubtotal' = SUM(a.importe_subtotal), " & vbCrLf &
                "'ImporteTotal'=SUM(a.importe_total), " & vbCrLf &
                " isnull(xx.cant,0) as 'Tickets', " & vbCrLf &
                "CASE WHEN yy.IMPORTE_TOTAL= 0 THEN 0 ELSE CASE WHEN isnull(xx.cant,0)=0 THEN 0 ELSE ROUND(CAST (( yy.IMPORTE_TOTAL / (case when isnull(xx.cant,0) = 0 then 1 else xx.cant end)) AS decimal (10,2)),2) END END as 'TicketPromedio', " & vbCrLf &
                "isnull(CAST (ZZ.CANTIDAD AS int),0) as 'UnidadesVendidas', " & vbCrLf &
                " ROUND(CAST ((zz.cantidad/(case when isnull(xx.cant,0) = 0 then 1 else xx.cant end) ) AS decimal (10,2)),2) as  'Und/Ticket'  " & vbCrLf &
                "FROM cabecera_documento a with(nolock) " & vbCrLf &
                "Left Join " & vbCrLf &
                "(select fecha_documento,idsucursal,IDVENDEDOR,sum(cant) as cant from ( " & vbCrLf &
                "select fecha_documento,idsucursal,idvendedor, SUM(1) cant from cabecera_documento with(nolock) where fecha_documento BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N' AND CODIGO_DOCUMENTO NOT IN ('003','026','069') group by fecha_documento,idvendedor,idsucursal " & vbCrLf &
                ") x " & vbCrLf &
                "group by fecha_documento,IDVENDEDOR,idsucursal) XX on a.IDVENDEDOR=xx.IDVENDEDOR and a.idsucursal=xx.idsucursal  and a.fecha_documento = xx.fecha_documento " & vbCrLf &
                "Left Join " & vbCrLf &
                "(select fecha_documento,idsucursal,IDVENDEDOR,sum(IMPORTE_TOTAL) IMPORTE_TOTAL from cabecera_documento with(nolock) where fecha_documento BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N' group by fecha_documento,idsucursal,IDVENDEDOR) YY on a.idsucursal=yy.idsucursal and a.IDVENDEDOR=yy.IDVENDEDOR and a.fecha_documento = yy.fecha_documento " & vbCrLf &
                "Left Join " & vbCrLf &
                "(select fecha_documento,idsucursal,IDVENDEDOR,sum(CANTIDAD) as CANTIDAD from ( " & vbCrLf &
                "select fecha_documento,idsucursal,IDVENDEDOR,isnull(sum(CANTIDAD),0) CANTIDAD from DETALLE_DOCUMENTO x1 with(nolock) inner join cabecera_documento x2 with(nolock) on x1.IDTRANSACCION=x2.IDTRANSACCION where x2.fecha_documento BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and x2.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND x2.codigo_estado<>'05' AND isnull(x2.FLAG_SALDO_ANTERIOR,'N')='N' AND x2.CODIGO_DOCUMENTO NOT IN ('003','026','069') group by fecha_documento, idsucursal,IDVENDEDOR " & vbCrLf &
                " union all " & vbCrLf &
                " 	select fecha_documento,idsucursal,IDVENDEDOR,isnull(sum(CANTIDAD)*-1,0) CANTIDAD " & vbCrLf &
                " 	from DETALLE_DOCUMENTO x1 with(nolock) " & vbCrLf &
                " 	inner join cabecera_documento x2 with(nolock) on x1.IDTRANSACCION=x2.IDTRANSACCION " & vbCrLf &
                " 	where x2.fecha_documento BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and x2.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND x2.codigo_estado<>'05' " & vbCrLf &
                " 	AND isnull(x2.FLAG_SALDO_ANTERIOR,'N')='N' AND x2.CODIGO_DOCUMENTO IN ('003','026','069') " & vbCrLf &
                " 	group by fecha_documento,idsucursal,IDVENDEDOR " & vbCrLf &
                ") Y " & vbCrLf &
                "group by fecha_documento,idsucursal,IDVENDEDOR) ZZ on a.idsucursal=zz.idsucursal and a.IDVENDEDOR=zz.IDVENDEDOR  and a.fecha_documento = zz.fecha_documento  " & vbCrLf &
                "LEFT JOIN clientes_vendedores b  with(nolock) on a.idvendedor=b.idvendedor " & vbCrLf &
                "WHERE " & vbCrLf &
                "a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' AND " & vbCrLf &
                "a.codigo_estado<>'05' AND " & vbCrLf &
                "isnull(a.FLAG_SALDO_ANTERIOR,'N')='N' and " & vbCrLf &
                "a.fecha_documento BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' and '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "

        ' Only the exact value "N" selects the brand-wide branch list; every other value,
        ' including Nothing, takes the single-branch filter.
        If miTienda = "N" Then
            str_sql &= vbCrLf & " and a.idsucursal in ( select s1.idsucursal from m_sucursales s1 with (nolock) where s1.codigo_marca in ( select s2.codigo_marca from m_sucursales s2 with (nolock) where s2.idsucursal = '" & System.Configuration.ConfigurationManager.AppSettings("idsucursal") & "' ) ) "
        Else
            str_sql &= vbCrLf & " and a.idsucursal = '" & System.Configuration.ConfigurationManager.AppSettings("idsucursal") & "'  "
        End If

        ' The grouping includes the subquery values because they are selected unaggregated. ORDER
        ' BY 1, 2 sorts by the Sucursal name, then by Asesor.
        str_sql &= vbCrLf & "GROUP BY B.DOCUMENTO_IDENTIDAD, A.FECHA_DOCUMENTO, B.VENDEDOR, A.idsucursal, XX.cant, YY.IMPORTE_TOTAL, ZZ.CANTIDAD, B.IDVENDEDOR ORDER BY 1, 2 "

        oSqlDatabase = New SqlDatabase(General.Conexion)
        oSqlCommand = oSqlDatabase.GetSqlStringCommand(str_sql)
        ' As in VentasVendedor, the timeout is in seconds, which leaves the query effectively
        ' unbounded.
        oSqlCommand.CommandTimeout = 100000000
        Dim oDataTable As New DataTable
        Try
            oDataTable = oSqlDatabase.ExecuteDataSet(oSqlCommand).Tables(0)
            ' No rows are added here, so this only leaves the freshly loaded rows in the Unchanged
            ' state.
            oDataTable.AcceptChanges()

        Catch ex As Exception
            ' As above, only the message is kept when the error is rethrown.
            Throw New Exception(ex.Message)
        End Try
        Return oDataTable
    End Function

#End Region


End Class
