Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.General
Imports System.Text

Public Class RPTComercial_DAO

    ''' <summary>
    ''' Returns a DataSet that holds only a table layout. The SELECT reads no table. It yields one
    ''' row of literal values whose types fix each column: text from empty strings, datetimes from
    ''' GETDATE(), decimals from 0.0, and an image column from the cast.
    ''' </summary>
    Public Function analisisVentas() As DataSet
        Dim strQuery As String = "SELECT empresa_nombre='',empresa_ruc='',empresa_direccion='',empresa_ruc='',cast('' as image) as empresa_logo ,documento='',producto='',GETDATE() AS fecha_emision,GETDATE() AS fecha_inicio,GETDATE() AS fecha_fin,cliente='',cantidad=0.0,cajas=0.0,botellas=0.0,importe_total=0.0"

        Dim oDatabase As New SqlDatabase(Conexion)
        Dim oDbCommand As DbCommand = oDatabase.GetSqlStringCommand(strQuery)
        Dim oDataSet As New DataSet

        Try
            oDbCommand.CommandTimeout = 100000000
            oDataSet = oDatabase.ExecuteDataSet(oDbCommand)

            ' Clear drops that one literal row, and AcceptChanges leaves no pending row changes.
            ' The caller gets named, typed columns with zero rows, and any rows it adds later are
            ' the only ones marked Added.
            oDataSet.Tables(0).Rows.Clear()
            oDataSet.Tables(0).AcceptChanges()
            ' Replaces the default table name given by the fill, so consumers can find the table
            ' by this name.
            oDataSet.Tables(0).TableName = "ANALISIS_VENTAS"

            Return oDataSet
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the message text. The original
            ' exception type and stack trace are not attached as an inner exception, and every
            ' method below does the same.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Only four IdSucursal values add a filter. 221, 223 or 236 keep that single branch, and 1
    ''' keeps all three. Any other value leaves only "Where 1=1", so every row of M_SUCURSALES is
    ''' returned. Example: 223 makes the query end in " AND IDSUCURSAL IN(223) ".
    ''' </summary>
    Public Function lista_cajasConcesionario(ByVal IdSucursal As Integer) As DataTable
        Dim strQuery As String = "Select IDSUCURSAL,SUCURSAL From M_SUCURSALES Where 1=1 "
        If IdSucursal = 221 Then
            strQuery += " AND IDSUCURSAL IN(221) "
        ElseIf IdSucursal = 223 Then
            strQuery += " AND IDSUCURSAL IN(223) "
        ElseIf IdSucursal = 236 Then
            strQuery += " AND IDSUCURSAL IN(236) "
        End If
        ' This If is separate from the chain above, but 1 never matches 221, 223 or 236, so at
        ' most one condition is ever appended.
        If IdSucursal = 1 Then
            strQuery += " AND IDSUCURSAL IN(223,221,236) "
        End If
        Dim oDatabase As New SqlDatabase(Conexion)
        Dim oDbCommand As DbCommand = oDatabase.GetSqlStringCommand(strQuery.ToString)

        Try
            oDbCommand.CommandTimeout = 100000000
            ' Assigning to the function name sets the return value, and AcceptChanges marks the
            ' fetched rows as unchanged.
            lista_cajasConcesionario = oDatabase.ExecuteDataSet(oDbCommand).Tables(0)
            lista_cajasConcesionario.AcceptChanges()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Returns one row per payment line. Derived table T numbers and describes document headers,
    ''' then the inner join to MOVIMIENTO_DOCUMENTO on IDTRANSACCION repeats a header once for each
    ''' payment it has and drops headers with none. ITEM comes from ROW_NUMBER before the join, so
    ''' every payment row of one document shares its ITEM. The outer query takes FORMA_PAGOVENTA, AP
    ''' and IMPORTE from T2, not from T's empty placeholders.
    ''' </summary>
    Public Function RptPagoTienda(ByVal filtro As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        ' DOCUMENTO is built as a prefix plus the series padded to 3 digits, a dash, and the
        ' number padded to 8. The prefix is '0' for 001/002, 'F' for 067, 'B' for 068 and empty
        ' otherwise. Example: code 067, series 1, number 123 gives F001-00000123. Code 069 passes
        ' the filter below but has no prefix, so series 1, number 45 gives 001-00000045.
        Dim strQuery As String = "SELECT 	T.Fila AS ITEM, 	T.IDTRANSACCION, 	T.CODIGO_ESTADO,T.CODIGO_DOCUMENTO," _
          & " 	T.idsucursal, 	T.SUCURSAL, 	T.FECHA_DOCUMENTO, 	T.DOCUMENTO, 	T.IMPORTE_SUBTOTAL, 	T.IMPORTE_IGV," _
          & " 	T.IMPORTE_TOTAL, 	T.TIPO_CAMBIO, 	T.CODIGO_ESTADO, 	T.ESTADO, 	T2.CODIGO_FORMA_PAGOVENTA, 	(SELECT 		FORMA_PAGOVENTA 	  FROM M_FORMA_PAGOVENTA WITH (NOLOCK) 	  WHERE CODIGO_FORMA_PAGOVENTA = T2.CODIGO_FORMA_PAGOVENTA) 	  AS FORMA_PAGOVENTA, 	   ISNULL(T2.CODIGO_AP, '') AS AP, 	 T2.IMPORTE FROM (SELECT   ROW_NUMBER() OVER(ORDER BY T1.IDTRANSACCION) As Fila,  T1.IDTRANSACCION,  T1.CODIGO_DOCUMENTO,   " _
          & " 			  T1.idsucursal,  (SELECT    SUCURSAL  FROM M_SUCURSALES WITH (NOLOCK)  WHERE IDSUCURSAL = T1.idsucursal) " _
          & " AS SUCURSAL, " _
          & " CONVERT(varchar(10), T1.FECHA_DOCUMENTO, 103) AS FECHA_DOCUMENTO, " _
          & " (CASE T1.CODIGO_DOCUMENTO " _
          & "    WHEN '001' THEN '0' " _
          & "    WHEN '002' THEN '0' " _
          & "    WHEN '067' THEN 'F' " _
          & "    WHEN '068' THEN 'B' " _
          & "    ELSE '' " _
          & "  END + RIGHT('000' + LTRIM(RTRIM(T1.NUMERO_SERIE)), 3) + '-' + RIGHT('00000000' + LTRIM(RTRIM(T1.NUMERO_DOCUMENTO)), 8)) AS DOCUMENTO, " _
          & " T1.IMPORTE_SUBTOTAL, " _
          & " T1.IMPORTE_IGV, " _
          & " T1.IMPORTE_TOTAL, " _
          & "   T1.TIPO_CAMBIO, " _
          & "   T1.CODIGO_ESTADO, " _
          & "   " _
          & "   (SELECT " _
          & "   ESTADO " _
          & " FROM M_ESTADOS WITH (NOLOCK) " _
          & " WHERE CODIGO_ESTADO = T1.CODIGO_ESTADO) " _
          & "   " _
          & " AS ESTADO, " _
          & "    " _
          & "   '' AS FORMA_PAGOVENTA, " _
          & "   '' AS AP, " _
          & "   0 IMPORTE " _
          & " " _
          & " FROM CABECERA_DOCUMENTO T1 WITH (NOLOCK) " _
          & " WHERE 1 = 1 "
        ' Style 112 turns both sides into eight-digit year-month-day text with no time. That text
        ' sorts like the date, so BETWEEN includes every document on the first and the last day.
        strQuery += "	AND T1.CODIGO_DOCUMENTO IN ('001', '002', '067', '068','069')" _
       & "	AND T1.CODIGO_ESTADO IN ('03', '12')" _
       & "	AND CONVERT(varchar(10), T1.FECHA_DOCUMENTO, 112) BETWEEN convert(varchar(10),Convert(DATE,'" & BusinessEntities.Definiciones.MiFecha(Fecha_Incio.Date) & "'),112) AND convert(varchar(10),Convert(DATE,'" & BusinessEntities.Definiciones.MiFecha(Fecha_Fin.Date) & "'),112)"

        ' filtro is pasted as raw SQL inside T's WHERE, before the derived table's closing
        ' parenthesis. It must therefore start with a conjunction such as " AND " and can only
        ' refer to T1 columns. An empty string adds nothing.
        If filtro <> "" Then
            strQuery += filtro
        End If

        ' ORDER BY uses column positions in the outer select list. Position 1 is ITEM and position
        ' 16 is FORMA_PAGOVENTA, so rows sort by document and then by payment-method name. Adding
        ' or removing a column before position 16 changes the sort.
        strQuery += "	) T INNER JOIN MOVIMIENTO_DOCUMENTO T2 WITH (NOLOCK) ON " _
                 & "			T.IDTRANSACCION = T2.IDTRANSACCION ORDER BY 1,16 ASC"

        Dim oDatabase As New SqlDatabase(Conexion)
        Dim oDbCommand As DbCommand = oDatabase.GetSqlStringCommand(strQuery.ToString)

        Try
            oDbCommand.CommandTimeout = 100000000
            RptPagoTienda = oDatabase.ExecuteDataSet(oDbCommand).Tables(0)
            RptPagoTienda.AcceptChanges()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds one row per branch per day. It compares the branch's own IMPORTE_TOTAL sum with the
    ''' reporteconcesionario sum for the mapped branch code (223→25, 221→30, 236→27, anything else
    ''' 0). In that sum, rows with docanulado ≠ 0 count as negative. Diferencia is own minus mapped.
    ''' Example: own sales 1,500; mapped rows 1,000 plus a 200 row with docanulado set, giving 800;
    ''' Diferencia is 700.00. All amounts come back as FORMAT text, not numbers. Because the WHERE
    ''' tests T1 columns, a branch with no documents in range yields no row despite the RIGHT JOIN.
    ''' Dia uses DATENAME, whose language follows the server session.
    ''' </summary>
    Public Function RptConcesionario(ByVal IdSucursal As Integer, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim strQuery As String = "Select  " _
                                & "  T2.IDSUCURSAL, " _
                                & " 	CONVERT(VARCHAR(10),T1.FECHA_DOCUMENTO,103) as 'Fecha', " _
                                & " 		UPPER(DATENAME(dw, CONVERT(DATE,T1.FECHA_DOCUMENTO))) as Dia, " _
                                & "	T2.SUCURSAL As TiendaSB, " _
                                & " 			FORMAT(SUM(T1.IMPORTE_TOTAL), '#,##.00') As 'Venta PriroRio', " _
                                & " 			Case T2.IDSUCURSAL " _
                                & "		When 223 Then 'TORTEVEX JOCKEY PLAZA'  " _
                                & "		When 221 Then 'TORTEVEX MIRAFLORES'  " _
                                & "		When 236 Then 'TORTEVEX SAN ISIDRO'  " _
                                & "		End As Tortevex,  " _
                                & "	(Select FORMAT(IsNull(SUM(case when T3.docanulado = 0 then t3.monto else (-1 * T3.monto) end),0),'#,##.00')" _
                                & " From reporteconcesionario T3 With(NoLock) " _
                                & " 			Where Convert(Varchar(10),T3.fechatrunc,103) = CONVERT(VARCHAR(10),T1.FECHA_DOCUMENTO,103) " _
                                & " 			And T3.sucursal = " _
                                & " Case When T2.idsucursal = 223 Then 25  " _
                                & "							Else " _
                                & " Case When T2.idsucursal = 221 Then 30 " _
                                & " Else " _
                                & " Case When T2.idsucursal = 236 Then 27 " _
                                & " Else 0 End " _
                                & " End End End) As 'Venta Tortevex', " _
                                & "		FORMAT((SUM(T1.IMPORTE_TOTAL) " _
                                & " - (Select IsNull(SUM(case when T3.docanulado = 0 then t3.monto else (-1 * T3.monto) end),0) " _
                                & " From reporteconcesionario T3 With(NoLock)  " _
                                & "			   Where Convert(Varchar(10), T3.fechatrunc, 103) =   " _
                                & " Convert(VARCHAR(10), T1.FECHA_DOCUMENTO, 103)    And T3.sucursal = " _
                                & " Case When T2.idsucursal = 223 Then 25 Else " _
                                & " Case When T2.idsucursal = 221 Then 30 Else " _
                                & " Case When T2.idsucursal = 236 Then 27 Else 0 End End End)), '#,##.00')  " _
                                & "as Diferencia   " _
                                & "  FROM CABECERA_DOCUMENTO T1 WITH(NoLock) " _
                                & " 	    RIGHT JOIN M_SUCURSALES T2 WITH(NoLock) ON " _
                                & " 		T1.IDSUCURSAL = T2.IDSUCURSAL" _
                                & "	WHERE 1=1 AND T1.CODIGO_ESTADO IN('03','12') And convert(varchar(10),T1.FECHA_DOCUMENTO,112) BETWEEN convert(varchar(10),Convert(DATE,'" & BusinessEntities.Definiciones.MiFecha(Fecha_Incio.Date) & "'),112) AND convert(varchar(10),Convert(DATE,'" & BusinessEntities.Definiciones.MiFecha(Fecha_Fin.Date) & "'),112) "

        ' IdSucursal 0 selects the three branches, whereas lista_cajasConcesionario uses 1 for
        ' that. Any other value is inserted as a single id.
        If IdSucursal = 0 Then 'Todos las tiendas
            strQuery += " And T1.IdSucursal In(223,221,236) "
        Else
            strQuery += " And T1.IdSucursal In(" & Convert.ToString(IdSucursal) & ") "
        End If
        ' The GROUP BY repeats the exact Fecha and Dia expressions. The correlated subqueries
        ' reach T1.FECHA_DOCUMENTO only through the same style-103 expression, so editing any one
        ' copy means editing them all. The ORDER BY converts the dd/mm/yyyy text back to DATE,
        ' because ordering the text itself would sort by day of month first.
        strQuery += " GROUP BY " _
                & "CONVERT(VARCHAR(10),T1.FECHA_DOCUMENTO,103), UPPER(DATENAME(dw, CONVERT(DATE,T1.FECHA_DOCUMENTO))), T2.SUCURSAL, T2.IDSUCURSAL ORDER BY " _
                & "CONVERT(DATE,CONVERT(VARCHAR(10),T1.FECHA_DOCUMENTO,103),103) "
        Dim oDatabase As New SqlDatabase(Conexion)
        Dim oDbCommand As DbCommand = oDatabase.GetSqlStringCommand(strQuery.ToString)

        Try
            oDbCommand.CommandTimeout = 100000000
            RptConcesionario = oDatabase.ExecuteDataSet(oDbCommand).Tables(0)
            RptConcesionario.AcceptChanges()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists collection tickets with CODIGO_ESTADO '12' whose document is in state 03 or 12 and
    ''' falls on the given day. Each ticket is matched to reporteconcesionario by transaction
    ''' number, cash register and the same day. Thanks to the LEFT JOIN, an unmatched ticket stays
    ''' in the result with MontoTortevex 0, TiendaRP '-' and 0 for the other register's transaction
    ''' and cash register. A ticket matching several rows appears once per match.
    ''' </summary>
    Public Function RptConcesionarioDet(ByVal IdSucursal As Integer, ByVal Fecha_Incio As String) As DataTable
        Dim strQuery As New StringBuilder
        strQuery.Append("SELECT Convert(Varchar(10),T1.FECHA,103) AS Fecha,  ")
        strQuery.Append("	T1.IMPORTE AS 'MontoSB',  ")
        strQuery.Append("	T1.NRO_CAJA AS 'CajaTortevexReg', ")
        strQuery.Append("	T1.NRO_TRX AS 'TransaccionTortevexReg',  ")
        strQuery.Append("	IsNull(Convert(Decimal(18,2), CASE T2.docanulado WHEN 0 THEN T2.monto ELSE (-1 * T2.monto) END),0) As 'MontoTortevex', ")
        strQuery.Append("	IsNull(Case T2.sucursal ")
        strQuery.Append("	When 30 Then 'TORTANIA TORTEVEX MIRAFLORES' ")
        strQuery.Append("	When 25 Then 'TORTANIA TORTEVEX JOCKEY' ")
        strQuery.Append("	When 27 Then 'TORTANIA TORTEVEX SAN ISIDRO' ")
        strQuery.Append("	End,'-') TiendaRP, ")
        strQuery.Append("	IsNuLL(T2.numerotrx,0) as 'TransaccionTortevex',  ")
        strQuery.Append("	IsNull(T2.nrocaja,0) as 'CajaTortevex'  ")
        strQuery.Append("FROM TICKET_RECAUDACION_CABECERA T1 With(NoLock)  ")
        strQuery.Append("INNER JOIN CABECERA_DOCUMENTO T3 WITH (NOLOCK) ON T1.IDTRANSACCION = T3.IDTRANSACCION AND T3.CODIGO_ESTADO IN ( '03', '12' ) ")
        strQuery.Append("	LEFT JOIN reporteconcesionario T2 With(NoLock) ON  ")
        strQuery.Append("		T1.NRO_TRX = T2.numerotrx ")
        strQuery.Append("	AND T1.NRO_CAJA = T2.nrocaja ")
        strQuery.Append("	And Convert(varchar(10),T1.FECHA,103) = Convert(Varchar(10),t2.fechatrunc,103)	  ")
        strQuery.Append("	Where 1=1  ")
        ' The parameter is compared with style-103 text, so Fecha_Incio has to be passed as
        ' dd/mm/yyyy text with two-digit day and month. Any other form simply matches nothing.
        strQuery.Append("	AND Convert(Varchar(10),T3.FECHA_DOCUMENTO,103) = @Fecha_Incio	 ")
        strQuery.Append("	AND T1.IdSucursal In(" & Convert.ToString(IdSucursal) & ")")
        strQuery.Append("	And T1.CODIGO_ESTADO = '12'	")
        strQuery.Append("Order By  ")
        ' Sorting uses the raw T2.monto, not the sign-adjusted MontoTortevex shown above.
        ' Unmatched tickets (0) therefore come before matched ones, and voided rows sort by their
        ' unsigned amount.
        strQuery.Append("	IsNull(Convert(Decimal(18,2),T2.monto),0) ")

        Dim oDatabase As New SqlDatabase(Conexion)
        Dim oDbCommand As DbCommand = oDatabase.GetSqlStringCommand(strQuery.ToString)
        oDatabase.AddInParameter(oDbCommand, "@Fecha_Incio", DbType.String, Fecha_Incio)

        Try
            oDbCommand.CommandTimeout = 100000000
            RptConcesionarioDet = oDatabase.ExecuteDataSet(oDbCommand).Tables(0)
            RptConcesionarioDet.AcceptChanges()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
