' Builds two sales-report queries as SQL text, runs each through an Enterprise Library SqlDatabase
' on General.Conexion, and returns the first result table. VentasVendedorSucursal gives one row
' per branch and day with amounts, ticket and unit figures, people-counter totals and a conversion
' percentage. VentasVendedorCentral gives one row per sold line item with per-seller ticket,
' amount and unit aggregates. It then appends one synthetic DESCUENTO row for each document that
' carries a discount. Both read the company id from appSettings, pass the dates through MiFecha as
' AnsiString parameters, and extend the end date to 23:59 of its day.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports System.Configuration

Partial Public Class ConsultasVentasCaja_DAO

    ''' <summary>
    ''' Returns daily figures per branch for the given range; miTienda "N" widens the scope to every
    ''' branch sharing the configured branch's brand, while any other value limits it to the
    ''' configured branch alone.
    ''' </summary>
    Public Shared Function VentasVendedorSucursal(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal miTienda As String) As DataTable
        Dim mySql As String

        mySql = "SELECT " & vbCrLf
        ' Branch name is looked up per row; a null idsucursal falls back to branch 1.
        mySql += "Sucursal=(select sucursal from m_sucursales with(nolock) where idempresa =@idempresa and idsucursal=isnull(a.idsucursal,1) ), " & vbCrLf
        mySql += "'FechaDocumento'=A.FECHA_DOCUMENTO, " & vbCrLf
        mySql += "'ImporteSubtotal' = SUM(a.importe_subtotal), " & vbCrLf
        mySql += "'ImporteTotal'=SUM(a.importe_total), " & vbCrLf
        ' Tickets comes from XX, which counts header documents per day and branch but leaves out
        ' codes 003, 026 and 069, the same codes whose quantities ZZ subtracts; days with no
        ' counted documents show 0.
        mySql += "isnull(xx.cant,0) as 'Tickets', " & vbCrLf
        mySql += "CASE WHEN yy.IMPORTE_TOTAL= 0 THEN 0 ELSE "
        ' TicketPromedio is zero when the day's YY total is zero or there are no tickets,
        ' otherwise total divided by tickets rounded to two decimals, e.g. 1500 over 12 tickets
        ' gives 125.00.
        mySql += "CASE WHEN isnull(xx.cant,0)=0 THEN 0 ELSE ROUND(CAST (( SUM(a.importe_total) / (case when isnull(xx.cant,0) = 0 then 1 else xx.cant end)) AS decimal (10,2)),2) END END as 'TicketPromedio', " & vbCrLf
        ' Net units for the day: CAST to int drops any fractional part of the summed quantity.
        mySql += "CAST (ZZ.CANTIDAD AS int) as 'UnidadesVendidas', " & vbCrLf
        ' Units per ticket divides by 1 when there are no tickets, so the column then equals the
        ' unit count; 30 units over 12 tickets gives 2.50.
        mySql += "ROUND(CAST ((zz.cantidad/(case when isnull(xx.cant,0) = 0 then 1 else xx.cant end) ) AS decimal (10,2)),2) as  'Und/Ticket' , " & vbCrLf
        ' Potencial and Visitantes sum the people-counter rows whose FECHA equals the document
        ' date exactly and whose branch matches, yielding 0 when no counter rows exist.
        mySql += "(SELECT ISNULL(SUM(POTENCIALES),0) " & vbCrLf
        mySql += "   FROM M_SUCURSALES_CONTADOR_PERSONAS " & vbCrLf
        mySql += "   WHERE FECHA = A.FECHA_DOCUMENTO " & vbCrLf
        mySql += "   AND IDSUCURSAL = A.idsucursal) AS 'Potencial' ," & vbCrLf

        mySql += "(SELECT ISNULL(SUM(VISITANTES),0) " & vbCrLf
        mySql += "   FROM M_SUCURSALES_CONTADOR_PERSONAS " & vbCrLf
        mySql += "   WHERE FECHA = A.FECHA_DOCUMENTO " & vbCrLf
        mySql += "   AND IDSUCURSAL = A.idsucursal) AS 'Visitantes' , " & vbCrLf

        ' Conversion is tickets over visitors times 100, rendered by FORMAT 'N2' so the column is
        ' text; zero visitors yields 0, and 45 tickets over 300 visitors gives 0.1500 and then
        ' 15.00.
        mySql += " format( (case when (SELECT ISNULL(SUM(VISITANTES),0) FROM M_SUCURSALES_CONTADOR_PERSONAS  " & vbCrLf
        mySql += "										WHERE FECHA = A.FECHA_DOCUMENTO  AND IDSUCURSAL = A.idsucursal) =0 then 0  else " & vbCrLf
        mySql += "															ROUND( CAST(( cast(xx.cant as decimal(8,3)) / cast( (  SELECT ISNULL(SUM(VISITANTES),1)  " & vbCrLf
        mySql += "                                                                                                                   FROM M_SUCURSALES_CONTADOR_PERSONAS " & vbCrLf
        mySql += "                                                                                                                   WHERE FECHA = A.FECHA_DOCUMENTO " & vbCrLf
        mySql += "																						AND IDSUCURSAL = A.idsucursal) as decimal(8,3))) as decimal(8,4)),4) " & vbCrLf
        mySql += " end )*100,'N2') as 'Conversion' " & vbCrLf

        ' Amounts are summed over every qualifying header row of the day and branch, including
        ' codes 003, 026 and 069, unlike the ticket count.
        mySql += "FROM cabecera_documento a with(nolock) " & vbCrLf
        mySql += "Left Join " & vbCrLf
        mySql += "(select fecha_documento,idsucursal,sum(cant) as cant from ( " & vbCrLf
        mySql += "select fecha_documento,idsucursal, SUM(1) cant from cabecera_documento with(nolock) where fecha_documento BETWEEN @FechaInicio and @FechaFin and idempresa=@idempresa AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N' AND CODIGO_DOCUMENTO NOT IN ('003','026','069') group by fecha_documento,idsucursal " & vbCrLf
        mySql += ") x " & vbCrLf
        mySql += "group by fecha_documento,idsucursal) XX on a.idsucursal=xx.idsucursal  and a.fecha_documento = XX.fecha_documento  " & vbCrLf
        mySql += "Left Join " & vbCrLf
        ' YY totals every document code for the day and branch and is used only to force
        ' TicketPromedio to zero on days whose total is zero.
        mySql += "(select fecha_documento,idsucursal,sum(IMPORTE_TOTAL) IMPORTE_TOTAL from cabecera_documento with(nolock) where fecha_documento BETWEEN @FechaInicio and @FechaFin and idempresa=@idempresa AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N' group by fecha_documento,idsucursal) YY on a.idsucursal=yy.idsucursal and a.fecha_documento = yy.fecha_documento " & vbCrLf
        mySql += "Left Join " & vbCrLf
        mySql += "(select fecha_documento,idsucursal,sum(CANTIDAD) as CANTIDAD from ( " & vbCrLf
        ' First half of the union adds the quantities of regular documents; the second half adds
        ' the negated quantities of codes 003, 026 and 069, so the outer sum nets them per day and
        ' branch.
        mySql += "select fecha_documento,idsucursal,isnull(sum(CANTIDAD),0) CANTIDAD from DETALLE_DOCUMENTO x1 with(nolock) inner join cabecera_documento x2 with(nolock) on x1.IDTRANSACCION=x2.IDTRANSACCION where x2.fecha_documento BETWEEN @FechaInicio and @FechaFin and x2.idempresa=@idempresa AND x2.codigo_estado<>'05' AND isnull(x2.FLAG_SALDO_ANTERIOR,'N')='N' AND x2.CODIGO_DOCUMENTO NOT IN ('003','026','069') group by fecha_documento,idsucursal " & vbCrLf
        mySql += " union all " & vbCrLf
        mySql += " 	select fecha_documento,idsucursal, isnull(sum(CANTIDAD)*-1,0) CANTIDAD " & vbCrLf
        mySql += " 	from DETALLE_DOCUMENTO x1 with(nolock) " & vbCrLf
        mySql += " 	inner join cabecera_documento x2 with(nolock) on x1.IDTRANSACCION=x2.IDTRANSACCION " & vbCrLf
        mySql += " 	where x2.fecha_documento BETWEEN @FechaInicio and @FechaFin and x2.idempresa=@idempresa AND x2.codigo_estado<>'05' " & vbCrLf
        mySql += " 	AND isnull(x2.FLAG_SALDO_ANTERIOR,'N')='N' AND x2.CODIGO_DOCUMENTO IN ('003','026','069') " & vbCrLf
        ' Grouping this half by seller splits its rows, but the outer regroup by date and branch
        ' merges them back before the join.
        mySql += " 	group by fecha_documento,idsucursal,IDVENDEDOR " & vbCrLf
        mySql += ") Y " & vbCrLf
        mySql += "group by fecha_documento,idsucursal) ZZ on a.idsucursal=zz.idsucursal and a.fecha_documento = zz.fecha_documento " & vbCrLf
        ' The outer filters mirror the subqueries: status '05' is excluded and FLAG_SALDO_ANTERIOR
        ' must be 'N' or null, so joined aggregates and summed rows cover the same documents.
        mySql += "WHERE " & vbCrLf
        mySql += "a.idempresa=@idempresa AND " & vbCrLf
        mySql += "a.codigo_estado<>'05' AND " & vbCrLf
        mySql += "isnull(a.FLAG_SALDO_ANTERIOR,'N')='N' and " & vbCrLf
        mySql += "a.fecha_documento BETWEEN @FechaInicio and @FechaFin "

        ' With "N", the branch list is every branch whose codigo_marca matches that of the
        ' configured @idsucursal.
        If miTienda = "N" Then
            mySql += vbCrLf & " and a.idsucursal in ( select s1.idsucursal from m_sucursales s1 with (nolock) where s1.codigo_marca in ( select s2.codigo_marca from m_sucursales s2 with (nolock) where s2.idsucursal = @idsucursal ) ) "
        Else
            mySql += vbCrLf & " and a.idsucursal =@idsucursal "
        End If

        ' The joined aggregate columns must appear in GROUP BY because they are selected
        ' ungrouped; each has one value per date and branch, so they do not split groups.
        mySql += vbCrLf & " GROUP BY " & vbCrLf
        mySql += "A.FECHA_DOCUMENTO, " & vbCrLf
        mySql += "A.idsucursal, " & vbCrLf
        mySql += "XX.cant, " & vbCrLf
        mySql += "YY.IMPORTE_TOTAL, " & vbCrLf
        mySql += "ZZ.CANTIDAD " & vbCrLf

        ' Sorts by the first two select columns, branch name and then document date.
        mySql += "ORDER BY 1, 2 "

        Dim ObjSqldb As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = ObjSqldb.GetSqlStringCommand(mySql)
        ' A missing appSettings key is passed as an empty string rather than null.
        ObjSqldb.AddInParameter(cmd, "@idempresa", DbType.AnsiString, If(ConfigurationManager.AppSettings("idempresa"), ""))
        ObjSqldb.AddInParameter(cmd, "@idsucursal", DbType.AnsiString, If(ConfigurationManager.AppSettings("idsucursal"), ""))
        ObjSqldb.AddInParameter(cmd, "@FechaInicio", DbType.AnsiString, MiFecha(Fecha_Incio.Date))
        ' Fecha_Fin is moved to 23:59 of its own day so BETWEEN includes that day's documents up
        ' to that minute.
        ObjSqldb.AddInParameter(cmd, "@FechaFin", DbType.AnsiString, MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))
        ' CommandTimeout is in seconds; this value leaves the query practically unbounded.
        cmd.CommandTimeout = 100000000
        Dim DTDatos As New DataTable
        Try

            DTDatos = ObjSqldb.ExecuteDataSet(cmd).Tables(0)

            DTDatos.AcceptChanges()
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message.
            Throw New Exception(ex.Message)
        End Try

        Return DTDatos
    End Function

    ''' <summary>
    ''' Returns line-item detail for every seller and branch of the company within the range, then
    ''' appends discount rows.
    ''' </summary>
    Public Shared Function VentasVendedorCentral(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal idvendedor As Integer) As DataTable
        Dim mySql As String

        mySql = "SELECT  a.IDTRANSACCION,c.SECUENCIA,c.IDMOTOR1,c.IDMOTOR2, dni = isnull(b.documento_identidad,'NO DEFINIDO'), " & vbCrLf
        mySql += "imp=(c.importe_total) " & vbCrLf
        ' Quantities of documents whose type is flagged as a credit note are negated so totals net
        ' out.
        mySql += ",cantidad=(case when e.flag_notacredito='S' then (c.cantidad* -1) else (c.cantidad) end) " & vbCrLf
        mySql += ",a.fecha_documento" & vbCrLf

        mySql += ",vendedor = ISNULL(b.vendedor,'NO DEFINIDO') " & vbCrLf
        mySql += ",d.codigo_unimed " & vbCrLf
        mySql += ",numero_documento " & vbCrLf
        mySql += ",numero_serie " & vbCrLf
        mySql += ",tipo_documento=e.abreviado " & vbCrLf

        mySql += ",cliente=f.persona " & vbCrLf
        mySql += ",categoria" & vbCrLf
        mySql += ",linea " & vbCrLf
        ' documento joins the type abbreviation with series and number padded by dbo.formatnum;
        ' this string is the key used below to emit one discount row per document.
        mySql += ",documento=e.abreviado +' '+ dbo.formatnum(a.numero_serie,'000') +'-'+ dbo.formatnum(a.numero_documento,'0000000') " & vbCrLf

        mySql += ",c.codigo_producto " & vbCrLf
        mySql += ",d.producto " & vbCrLf
        mySql += ",h.forma_pago " & vbCrLf
        mySql += ",sucursal=(select sucursal from m_sucursales  with(nolock) where  idempresa =@idempresa and idsucursal=isnull(a.idsucursal,1) ) " & vbCrLf
        mySql += ",Marcasucursal=(select marca from M_MARCAS m with(nolock) inner join m_sucursales s with(nolock) on m.CODIGO_MARCA = s.CODIGO_MARCA  where  s.idempresa =@idempresa and s.idsucursal=isnull(a.idsucursal,1) )  " & vbCrLf
        mySql += ",a.importe_descuento " & vbCrLf
        mySql += ",e.flag_notacredito, " & vbCrLf
        ' trx is the seller's net ticket count in the branch over the whole range: +1 per regular
        ' document and -1 per code 003, 026 or 069, so 20 regular and 2 of those gives 18.
        mySql += " xx.cant as trx, " & vbCrLf
        ' tprom divides the seller's total amount by trx and uticket divides net units by trx;
        ' both return 0 when the numerator or trx is zero.
        mySql += " CASE WHEN yy.IMPORTE_TOTAL= 0    " & vbCrLf
        mySql += " THEN 0 ELSE   " & vbCrLf
        mySql += " CASE WHEN xx.cant=0  " & vbCrLf
        mySql += " THEN 0 ELSE (   " & vbCrLf
        mySql += " yy.IMPORTE_TOTAL    " & vbCrLf
        mySql += " /  xx.cant ) END END  as tprom,    " & vbCrLf
        mySql += " (CASE WHEN zz.CANTIDAD=0 THEN 0 ELSE   " & vbCrLf
        mySql += " CASE WHEN xx.cant=0 THEN 0  ELSE (   " & vbCrLf
        mySql += " zz.CANTIDAD " & vbCrLf
        mySql += " /   " & vbCrLf
        mySql += " xx.cant) END END) as uticket  " & vbCrLf
        mySql += "FROM detalle_documento c  with(nolock) " & vbCrLf
        mySql += "INNER join cabecera_documento a  with(nolock) on a.idtransaccion = c.idtransaccion " & vbCrLf
        mySql += "INNER join productos d  with(nolock) on c.codigo_producto = d.codigo_producto " & vbCrLf
        mySql += "INNER join documentos e  with(nolock) on a.codigo_documento = e.codigo_documento " & vbCrLf
        ' These aggregates group by seller and branch but not by date, so each value repeats on
        ' every line-item row of that seller in that branch.
        mySql += " left join (select idsucursal,IDVENDEDOR,sum(cant) as cant from ( " & vbCrLf
        mySql += " 	   select idsucursal,idvendedor, SUM(1) cant  from cabecera_documento with(nolock)  where  " & vbCrLf
        mySql += "	   fecha_documento BETWEEN @FechaInicio and @FechaFin and idempresa=@idempresa AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N' AND CODIGO_DOCUMENTO NOT IN ('003','026','069')  " & vbCrLf
        mySql += "	   group by idvendedor,idsucursal " & vbCrLf
        mySql += "	   union all " & vbCrLf
        mySql += "	   select idsucursal,idvendedor,SUM(-1) cant  from cabecera_documento with(nolock)  where  " & vbCrLf
        mySql += "	   fecha_documento BETWEEN @FechaInicio and @FechaFin and idempresa=@idempresa AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N' AND CODIGO_DOCUMENTO IN ('003','026','069')  " & vbCrLf
        mySql += "	   group by idvendedor,idsucursal) x " & vbCrLf

        mySql += "	   group by IDVENDEDOR,idsucursal) XX on a.IDVENDEDOR=xx.IDVENDEDOR and a.idsucursal=xx.idsucursal " & vbCrLf
        mySql += " left join (select idsucursal,IDVENDEDOR,sum(IMPORTE_TOTAL)IMPORTE_TOTAL  from cabecera_documento with(nolock)    " & vbCrLf
        mySql += "		  where fecha_documento BETWEEN @FechaInicio and @FechaFin and idempresa=@idempresa AND codigo_estado<>'05' AND isnull(FLAG_SALDO_ANTERIOR,'N')='N'   " & vbCrLf
        mySql += "		  group by idsucursal,IDVENDEDOR) YY on a.idsucursal=yy.idsucursal and a.IDVENDEDOR=yy.IDVENDEDOR " & vbCrLf
        mySql += " left  join ( " & vbCrLf
        mySql += "	   select idsucursal,IDVENDEDOR,sum(CANTIDAD) as CANTIDAD from ( " & vbCrLf

        mySql += "	   select idsucursal,IDVENDEDOR,isnull(sum(CANTIDAD),0) CANTIDAD from DETALLE_DOCUMENTO x1 with(nolock)   " & vbCrLf
        mySql += "	   inner join cabecera_documento x2 with(nolock)   on x1.IDTRANSACCION=x2.IDTRANSACCION " & vbCrLf
        mySql += "	   where  " & vbCrLf
        mySql += "	   x2.fecha_documento BETWEEN @FechaInicio and @FechaFin "
        mySql += " and x2.idempresa=@idempresa AND x2.codigo_estado<>'05' AND isnull(x2.FLAG_SALDO_ANTERIOR,'N')='N' AND x2.CODIGO_DOCUMENTO NOT IN ('003','026','069') " & vbCrLf
        mySql += "	   group by idsucursal,IDVENDEDOR " & vbCrLf
        mySql += "	   union all " & vbCrLf
        mySql += "	   select idsucursal,IDVENDEDOR,isnull(sum(CANTIDAD)*-1,0) CANTIDAD from DETALLE_DOCUMENTO x1 with(nolock)   " & vbCrLf
        mySql += "	   inner join cabecera_documento x2 with(nolock)   on x1.IDTRANSACCION=x2.IDTRANSACCION " & vbCrLf
        mySql += "	   where  " & vbCrLf
        mySql += "	   x2.fecha_documento BETWEEN @FechaInicio and @FechaFin "
        mySql += " and x2.idempresa=@idempresa AND x2.codigo_estado<>'05' AND isnull(x2.FLAG_SALDO_ANTERIOR,'N')='N' AND x2.CODIGO_DOCUMENTO IN ('003','026','069')  " & vbCrLf
        mySql += "	   group by idsucursal,IDVENDEDOR) Y " & vbCrLf
        mySql += "	   group by idsucursal,IDVENDEDOR) ZZ on a.idsucursal=zz.idsucursal and a.IDVENDEDOR=zz.IDVENDEDOR " & vbCrLf

        ' Seller name and dni come from clientes_vendedores; sellers without a match show NO
        ' DEFINIDO.
        mySql += "LEFT JOIN clientes_vendedores b  with(nolock) on a.idvendedor=b.idvendedor " & vbCrLf
        mySql += "left join m_personas f  with(nolock) on a.idpersona =f.idpersona " & vbCrLf
        mySql += "left join familia_categorias j  with(nolock) on d.idcategoria=j.idcategoria " & vbCrLf
        mySql += "left join familia_lineas i  with(nolock) on d.idcategoria=i.idcategoria and d.idlinea=i.idlinea " & vbCrLf
        mySql += "left join m_formapago h  with(nolock) on a.codigo_forpag=h.codigo_forpag " & vbCrLf
        mySql += "WHERE a.idempresa=@idempresa AND a.codigo_estado<>'05' " & vbCrLf
        mySql += "AND isnull(a.FLAG_SALDO_ANTERIOR,'N')='N' and a.fecha_documento BETWEEN @FechaInicio and @FechaFin " & vbCrLf
        ' Lines with an empty product code are left out.
        mySql += "and c.codigo_producto<>'' "

        Dim ObjSqldb As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = ObjSqldb.GetSqlStringCommand(mySql)
        ObjSqldb.AddInParameter(cmd, "@idempresa", DbType.AnsiString, If(ConfigurationManager.AppSettings("idempresa"), ""))
        ObjSqldb.AddInParameter(cmd, "@FechaInicio", DbType.AnsiString, MiFecha(Fecha_Incio.Date))
        ObjSqldb.AddInParameter(cmd, "@FechaFin", DbType.AnsiString, MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))
        cmd.CommandTimeout = 100000000
        Dim DTDatos As New DataTable
        Dim DTDatos2 As New DataTable
        Try

            DTDatos = ObjSqldb.ExecuteDataSet(cmd).Tables(0)
            DTDatos2 = DTDatos.Copy

            'cuando existe descuento
            Dim ListDoc As New ArrayList
            ' Flag set when the current document already has a discount row, and cleared right
            ' after being read.
            Dim DescuentoExite As Boolean = False
            ' Select() returns an array snapshot, so the discount rows added inside the loop are
            ' not visited again.
            For Each dr As DataRow In DTDatos.Select
                ' A null header discount counts as 0; the value repeats on every line row of its
                ' document.
                Dim ImporteDescuento As Decimal = IIf(IsDBNull(dr("importe_descuento")), 0, dr("importe_descuento"))
                If Math.Abs(ImporteDescuento) > 0 Then 'si tiene un importe de descuento, entonces valido si existe o no el documento
                    ' Linear search of the documents already handled; a match means this
                    ' document's discount row exists, so only one is added per document.
                    For Each mdoc As String In ListDoc
                        If mdoc = dr("documento") Then
                            DescuentoExite = True
                            Exit For
                        End If
                    Next

                    If DescuentoExite Then
                        DescuentoExite = False
                    Else
                        ' The discount row copies the identifying columns of the line; the columns
                        ' not set here stay DBNull.
                        Dim DrDescuento As DataRow = DTDatos.NewRow
                        DrDescuento("dni") = dr("dni")
                        DrDescuento("sucursal") = dr("sucursal")
                        DrDescuento("producto") = "DESCUENTO"
                        DrDescuento("codigo_producto") = "DESCUENTO"
                        DrDescuento("fecha_documento") = dr("fecha_documento")
                        DrDescuento("numero_documento") = dr("numero_documento")
                        DrDescuento("numero_serie") = dr("numero_serie")
                        DrDescuento("tipo_documento") = dr("tipo_documento")
                        DrDescuento("vendedor") = dr("vendedor")
                        DrDescuento("documento") = dr("documento")
                        DrDescuento("cantidad") = 0
                        ' The discount amount is subtracted on regular documents and added on
                        ' credit notes, e.g. a discount of 10 becomes -10 on a sale and +10 on a
                        ' credit note, offsetting the sign of the line amounts.
                        DrDescuento("imp") = dr("importe_descuento") * IIf(dr("flag_notacredito") = "S", 1, -1)

                        DTDatos.Rows.Add(DrDescuento)

                        'agrego a mi lista de documento para controlar los registros erroneos con descuento
                        ListDoc.Add(dr("documento"))
                    End If

                End If
            Next
            ' Marks the appended discount rows as unchanged along with the queried rows.
            DTDatos.AcceptChanges()

        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message.
            Throw New Exception(ex.Message)
        End Try

        Return DTDatos
    End Function

End Class
