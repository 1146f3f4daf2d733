Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data
Imports System.Configuration
Imports System.Windows.Forms

''' <summary>
''' Builds reporting queries and stored-procedure calls against the SQL Server database whose
''' connection string comes from General.Conexion(). Each Shared function creates its own
''' SqlDatabase and command and keeps no state, so calls can come in any order. Query functions
''' return the first table of the DataSet from ExecuteDataSet, using Spanish captions as column
''' aliases so the table can go straight to a grid. Several queries share a CASE that turns a
''' document code, series and number into one label through dbo.formatnum. Most functions rethrow
''' failures as a plain Exception carrying only the message; the procedure callers report failures
''' through a MessageBox.
''' </summary>
Public Class Help_Desk_DAO

    ''' <summary>
    ''' Returns one row per document header dated within the range, with its branch, label, amounts,
    ''' exchange rate, state and one column per payment type. The payment columns are correlated
    ''' subqueries on MOVIMIENTO_DOCUMENTO keyed by A.IDTRANSACCION. Rows can be narrowed by person
    ''' and by caller-supplied SQL, and come back ordered by branch and then by date.
    ''' </summary>
    Public Shared Function ListaCabecera(Fecha_Incio As Date, Fecha_Fin As Date, filtro As String, idpersona As Int32) As DataTable

        Dim cmd As DbCommand
        ' A new SqlDatabase is built on every call, so nothing is shared with the other functions.
        Dim db As New SqlDatabase(General.Conexion())
        ' sSQL grows in three stages: the fixed SELECT with its WHERE on the date range, the
        ' optional person and caller filters, and finally ORDER BY. Any new condition must be
        ' appended before the ORDER BY text.
        Dim sSQL As String

        ' Codes 024, 025 and 026 take their label prefix from DOCUMENTOS.abreviado through join C.
        ' The other listed codes use fixed prefixes, and an unlisted code gives a NULL label. The
        ' inner joins drop headers with no branch, DOCUMENTOS or state row. T.C. comes from
        ' TIPO_CAMBIO by document date for codes 003, 026 and 069, and from the transaction's own
        ' movement otherwise. Unsummed payment subqueries expect at most one matching movement,
        ' because a second match makes SQL Server reject the whole query. VISA adds three payment
        ' codes through ISNULL, so it shows 0 rather than NULL when none exist.
        sSQL = "SELECT A.idtransaccion," +
        "B.SUCURSAL, " +
        "FECHA=A.FECHA_DOCUMENTO, " +
        "DOCUMENTO= case    when a.codigo_documento='001' then 'FT ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000')    when a.codigo_documento='002' then 'BV ' +dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000')    when a.codigo_documento='003' then 'NC ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000')    when a.codigo_documento='067' then 'FE ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000')    when a.codigo_documento='068' then 'BE ' +dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000')    when a.codigo_documento='069' then 'NE ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000')    when a.codigo_documento='062' then 'NV ' +dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000')    when a.codigo_documento='025' then C.abreviado +' '+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000')    when a.codigo_documento='024' then C.abreviado +' '+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000')    when a.codigo_documento='026' then C.abreviado +' '+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000') END, " +
        "'IMPORTE SUBTOTAL'=A.IMPORTE_SUBTOTAL, " +
        "'IMPORTE IGV'=A.IMPORTE_IGV, " +
        "'IMPORTE TOTAL'=A.IMPORTE_TOTAL, " +
        "'T.C.' = " +
        "( CASE " +
            "WHEN A.CODIGO_DOCUMENTO IN ( '003', '026', '069' ) " +
            "THEN (SELECT TOP 1 T1.TIPO_CAMBIO_COMERCIAL " +
                  "FROM TIPO_CAMBIO T1 WITH (NOLOCK) " +
                  "WHERE T1.FECHA = A.FECHA_DOCUMENTO ) " +
            "ELSE ( SELECT TOP 1 T.TIPO_CAMBIO " +
                   "FROM MOVIMIENTO_DOCUMENTO T WITH (NOLOCK) " +
                   "WHERE T.IDTRANSACCION = A.IDTRANSACCION ) " +
        "END ), " +
        "E.ESTADO, " +
        "'EFECTIVO SOLES' = ( SELECT E1.IMPORTE " +
             "FROM MOVIMIENTO_DOCUMENTO E1 WITH (NOLOCK) " +
             "WHERE E1.CODIGO_MONEDA = '01' " +
             "AND E1.CODIGO_FORMA_PAGOVENTA = '001' " +
             "AND E1.IDTRANSACCION = A.IDTRANSACCION ), " +
        "'EFECTIVO DÓLARES' = ( SELECT E2.IMPORTE " +
             "FROM MOVIMIENTO_DOCUMENTO E2 WITH (NOLOCK) " +
             "WHERE E2.CODIGO_MONEDA = '02' " +
             "AND E2.CODIGO_FORMA_PAGOVENTA = '001' " +
             "AND E2.IDTRANSACCION = A.IDTRANSACCION ), VUELTO = ( SELECT VX2.IMPORTE " +
                        "FROM MOVIMIENTO_DOCUMENTO VX2 WITH (NOLOCK) " +
                        "WHERE VX2.CODIGO_FORMA_PAGOVENTA = '000' " +
                        "AND VX2.IDTRANSACCION = A.IDTRANSACCION ), " +
        "VISA = ISNULL(( SELECT V1.IMPORTE " +
             "FROM MOVIMIENTO_DOCUMENTO V1 WITH (NOLOCK) " +
             "WHERE V1.CODIGO_FORMA_PAGOVENTA = '002' " +
             "AND V1.IDTRANSACCION = A.IDTRANSACCION ),0) + " +
        "ISNULL(( SELECT V2.IMPORTE " +
             "FROM MOVIMIENTO_DOCUMENTO V2 WITH (NOLOCK) " +
             "WHERE V2.CODIGO_FORMA_PAGOVENTA = '007' " +
             "AND V2.IDTRANSACCION = A.IDTRANSACCION ),0) + " +
        "ISNULL(( SELECT V3.IMPORTE " +
             "FROM MOVIMIENTO_DOCUMENTO V3 WITH (NOLOCK) " +
             "WHERE V3.CODIGO_FORMA_PAGOVENTA = '008' " +
             "AND V3.IDTRANSACCION = A.IDTRANSACCION ),0), " +
        "MASTERCARD = ( SELECT M.IMPORTE " +
             "FROM MOVIMIENTO_DOCUMENTO M WITH (NOLOCK) " +
             "WHERE M.CODIGO_FORMA_PAGOVENTA = '003' " +
             "AND M.IDTRANSACCION = A.IDTRANSACCION ), " +
        "AMEX = ( SELECT AX.IMPORTE " +
             "FROM MOVIMIENTO_DOCUMENTO AX WITH (NOLOCK) " +
             "WHERE AX.CODIGO_FORMA_PAGOVENTA = '005' " +
             "AND AX.IDTRANSACCION = A.IDTRANSACCION ), " +
        "DINERS = ( SELECT D.IMPORTE " +
             "FROM MOVIMIENTO_DOCUMENTO D WITH (NOLOCK) " +
             "WHERE D.CODIGO_FORMA_PAGOVENTA = '009' " +
             "AND D.IDTRANSACCION = A.IDTRANSACCION ), " +
        "BENEFIT = ( SELECT BX.IMPORTE " +
             "FROM MOVIMIENTO_DOCUMENTO BX WITH (NOLOCK) " +
             "WHERE BX.CODIGO_FORMA_PAGOVENTA = '013' " +
             "AND BX.IDTRANSACCION = A.IDTRANSACCION ), " +
        "CONCESIONARIO = ( SELECT CX.IMPORTE FROM MOVIMIENTO_DOCUMENTO CX WITH (NOLOCK) " +
             "WHERE CX.CODIGO_FORMA_PAGOVENTA = '014' " +
             "AND CX.IDTRANSACCION = A.IDTRANSACCION ), " +
        "VALES = ( SELECT SUM(V1.IMPORTE) " +
             "FROM MOVIMIENTO_DOCUMENTO V1 WITH (NOLOCK) " +
             "WHERE V1.CODIGO_FORMA_PAGOVENTA = '011' " +
             "AND V1.IDTRANSACCION = A.IDTRANSACCION ), " +
        "'GIFT CARD' = ( SELECT SUM(G.IMPORTE) " +
             "FROM MOVIMIENTO_DOCUMENTO G WITH (NOLOCK) " +
             "WHERE G.CODIGO_FORMA_PAGOVENTA = '012' " +
             "AND G.IDTRANSACCION = A.IDTRANSACCION ), " +
        "'PAGO CON NC' = ( SELECT SUM(N.IMPORTE) " +
             "FROM MOVIMIENTO_DOCUMENTO N WITH (NOLOCK) " +
             "WHERE N.CODIGO_FORMA_PAGOVENTA = '004' " +
             "AND N.IDTRANSACCION = A.IDTRANSACCION ) " +
        "FROM CABECERA_DOCUMENTO A WITH (NOLOCK) INNER JOIN M_SUCURSALES B WITH (NOLOCK) " +
        "ON A.IDSUCURSAL = B.IDSUCURSAL INNER JOIN DOCUMENTOS C WITH (NOLOCK) ON A.CODIGO_DOCUMENTO = C.CODIGO_DOCUMENTO " +
        "INNER JOIN M_ESTADOS E WITH (NOLOCK) ON A.CODIGO_ESTADO = E.CODIGO_ESTADO " +
        "WHERE A.FECHA_DOCUMENTO BETWEEN '" + Microsoft.VisualBasic.Left(Definiciones.MiFecha(Fecha_Incio.Date), 8) + "' AND '" + Microsoft.VisualBasic.Left(Definiciones.MiFecha(Fecha_Fin), 8) + "' "


        ' Because idpersona is an Int32, comparing it with Nothing compares it with 0. A value of
        ' 0 therefore skips the person filter, while 57 appends " AND A.IDPERSONA IN (57) ".
        If Not idpersona = Nothing Then
            sSQL = sSQL + " AND A.IDPERSONA IN (" + CStr(idpersona) + ") "
        End If

        ' filtro is inserted verbatim between the WHERE conditions and ORDER BY. It must begin
        ' with a space and a connector such as AND, and it may refer to aliases A, B, C and E.
        If Not filtro = "" Then
            sSQL = sSQL + filtro
        End If

        sSQL = sSQL + " order by B.Sucursal, a.fecha_documento "

        cmd = db.GetSqlStringCommand(sSQL)
        Try
            ' CommandTimeout is in seconds, so this value lets the report wait practically without
            ' limit.
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Only the message survives. Callers see a plain Exception without the original
            ' exception type or stack trace.
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Lists the line items of a single transaction, with the product name taken from PRODUCTOS.
    ''' The inner join drops any line whose product code has no PRODUCTOS row.
    ''' </summary>
    Public Shared Function ListarDetalleVenta(idtransaccion As String, filtro As String) As DataTable

        Dim db As New SqlDatabase(General.Conexion())

        Dim sSQL As String = "SELECT " +
        "A.idtransaccion " +
        ",'CODIGO'=A.CODIGO_PRODUCTO " +
        ",'PRODUCTO'=B.PRODUCTO " +
        ",A.CANTIDAD " +
        ",'P.U.'=A.PRECIO_UNITARIO " +
        ",'% DESC.'=A.PORC_DESCUENTO " +
        ",'IMPORTE SUBTOTAL'=A.IMPORTE_SUBTOTAL " +
        ",'IMPUESTO'=A.IMPORTE_IMPUESTO " +
        ",'IMPORTE TOTAL'=A.IMPORTE_TOTAL " +
        ",'MOTIVO DESCUENTO'=A.glosa_descuento " +
        "FROM DETALLE_DOCUMENTO A WITH (NOLOCK) INNER JOIN PRODUCTOS B WITH (NOLOCK) ON A.CODIGO_PRODUCTO=B.CODIGO_PRODUCTO " +
         "WHERE A.IDTRANSACCION=@idtransaccion "

        ' filtro follows the parameterised condition directly. No ORDER BY is added, so row order
        ' is left to the server unless filtro supplies one.
        If Not filtro = String.Empty Then
            sSQL = sSQL + filtro
        End If

        Try
            Dim cmd As DbCommand = db.GetSqlStringCommand(sSQL)
            ' The transaction id is bound as a string parameter, so the rest of the command text
            ' does not depend on its value.
            db.AddInParameter(cmd, "@idtransaccion", DbType.String, idtransaccion)
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists documents with codes 003, 026 and 069 for the company set by the idempresa app setting
    ''' that are in state 03, have a negative total, and still have an unapplied balance.
    ''' Transactions already recorded in VALES_CONSUMO are left out.
    ''' </summary>
    Public Shared Function ListaNCPendientes() As DataTable
        Dim sSQL As String
        Dim db As New SqlDatabase(General.Conexion())
        Dim dt As New DataTable

        ' Amounts are stored as negatives and shown sign-flipped. For a total of -100 with -40 on
        ' account, -100 < -40 passes the filter, IMPORTE TOTAL shows 100 and SALDO shows (-100 -
        ' -40) * -1 = 60. A NULL on-account amount counts as 0. ISNULL inside the NOT IN subquery
        ' prevents a NULL IDTRANSACCION in VALES_CONSUMO from making NOT IN reject every row.
        sSQL = "SELECT B.SUCURSAL, " +
        "CASE C.TIPO_IDENTIDAD WHEN '01' THEN 'RUC' WHEN '02' THEN 'DNI' WHEN '03' THEN 'RUT' ELSE 'ERROR' END AS 'TIPO. DOC.', " +
        "C.NUMERO_IDENTIDAD AS 'NUM. IDENTIDAD', " +
        "C.PERSONA AS 'CLIENTE', " +
        "'DOCUMENTO' = case " +
            "when a.codigo_documento='001' then 'FT ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " +
            "when a.codigo_documento='002' then 'BV ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " +
            "when a.codigo_documento='003' then 'NC ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " +
            "when a.codigo_documento='067' then 'FE ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " +
            "when a.codigo_documento='068' then 'BE ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " +
            "when a.codigo_documento='069' then 'NE ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " +
            "when a.codigo_documento='024' then 'TF ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " +
            "when a.codigo_documento='025' then 'TB ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " +
            "when a.codigo_documento='026' then 'TN ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " +
        "END, " +
        "A.FECHA_DOCUMENTO AS 'FECHA DOCUMENTO', " +
        "A.IMPORTE_TOTAL * - 1 AS 'IMPORTE TOTAL', " +
        "(A.IMPORTE_TOTAL - ISNULL(A.IMPORTE_ACUENTA,0)) * -1 AS 'SALDO' " +
        "FROM CABECERA_DOCUMENTO A WITH (NOLOCK) " +
        "INNER JOIN M_SUCURSALES B WITH (NOLOCK) ON A.IDSUCURSAL = B.IDSUCURSAL " +
        "INNER JOIN M_PERSONAS C WITH (NOLOCK) ON A.IDPERSONA = C.IDPERSONA " +
        "WHERE A.IDEMPRESA = '" & ConfigurationManager.AppSettings("idempresa") & "' AND " +
        "A.CODIGO_DOCUMENTO IN ( '003', '026', '069' )AND " +
        "A.IMPORTE_TOTAL < ISNULL(A.IMPORTE_ACUENTA,0) AND A.IMPORTE_TOTAL - ISNULL(A.IMPORTE_ACUENTA,0) < 0 AND " +
        "A.IMPORTE_TOTAL < 0 AND A.CODIGO_ESTADO = '03' " +
        "AND A.IDTRANSACCION NOT IN ( SELECT ISNULL(X1.IDTRANSACCION,0) FROM VALES_CONSUMO X1 WITH (NOLOCK) ) " +
        "ORDER BY A.IDSUCURSAL, A.FECHA_DOCUMENTO "

        Try
            Dim cmd As DbCommand = db.GetSqlStringCommand(sSQL)
            dt = db.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Returns the payment-form catalogue of code, name and abbreviation, ordered by name. With no
    ''' As clause the function's declared type is Object, so callers receive the DataTable boxed.
    ''' </summary>
    Public Shared Function Lista_FPV_HD()

        Dim sql As String
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        sql = "SELECT codigo_forma_pagoventa,forma_pagoventa,abreviado FROM m_forma_pagoventa with (nolock) ORDER BY forma_pagoventa"
        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists logged TXT files of types RM, DM and CE that have at least one LOG_TXT_DETALLE row,
    ''' ordered by the third column, FECHA DESCARGA. The download date is compared as yyyymmdd text
    ''' against a fixed cutoff.
    ''' </summary>
    Public Shared Function Lista_Txt_Dinet_HD()

        Dim sql As String
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' The kardex and warehouse conditions sit in the LEFT JOIN ON clauses rather than in
        ' WHERE. An excluded kardex or warehouse therefore leaves ALMACEN and DOC NULL without
        ' dropping the log row. A kardex code other than 005, 007 or 008 also makes DOC NULL,
        ' because the CASE has no ELSE.
        sql = "SELECT 'TIPO' = A.TIPO, 'TXT' = A.file_name, 'FECHA DESCARGA' = A.fecha_recepcion_torberio, 'PROCESADO' = A.FLAG_PROCESADO, 'ALMACEN' = C.ALMACEN, 'DOC' =  ( CASE B.CODIGO_DOCUMENTO WHEN '005' THEN 'GR ' WHEN '007' THEN 'PE ' WHEN '008' THEN 'PS ' END + dbo.formatnum(B.NUMERO_SERIE,'000') + '-' + dbo.formatnum(B.NUMERO_DOCUMENTO,'0000000') ) FROM LOG_TXT_CABECERA A WITH (NOLOCK) LEFT JOIN CABECERA_KARDEX B WITH (NOLOCK) ON A.IDKARDEX = B.IDKARDEX AND B.CODIGO_ESTADO <> '05' AND B.IDALMACEN NOT IN ( 16, 143 ) LEFT JOIN ALMACENES C WITH (NOLOCK) ON B.IDALMACEN = C.IDALMACEN AND C.IDALMACEN NOT IN ( 16, 143 ) WHERE A.FILE_NAME LIKE '%.TXT' AND A.TIPO IN ( 'RM', 'DM', 'CE' ) AND CONVERT(VARCHAR, A.fecha_descarga, 112) >= '20190901' AND A.IDTXT IN ( SELECT IDTXT FROM LOG_TXT_DETALLE WITH (NOLOCK) ) ORDER BY 3 "
        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists documents with codes 003 and 069 in the date range next to the document they reference
    ''' and every later document whose payment movement points back to them. The function is
    ''' declared without As, so it returns Object.
    ''' </summary>
    Public Shared Function Lista_NC_HD(fecha_inicio As Date, fecha_fin As Date)

        ' Both dates are written as yyyyMMdd with the invariant culture, so the SQL text does not
        ' change with the machine's regional settings. ORDER BY 3, 12 refers to columns by
        ' position (NC and TIENDA CANJE), so inserting or moving a column changes the sort.
        Dim sql As String
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' B is joined through IDTRANSACCION_REFERENCIA with an inner join, so a document without a
        ' referenced origin is excluded. D and E are left joins, so a document never used as
        ' payment appears once with NULL redemption columns. One used in two movements appears
        ' twice with the same left-hand columns. State 05 is excluded for A and B, while for E it
        ' only blanks the redemption columns. TIPO_NOTACREDITO values outside 1–4 show 'ERROR'.
        sql = "SELECT " +
                             "'FECHA NC' = A.FECHA_DOCUMENTO, " +
                             "'TIENDA' = C.SUCURSAL, " +
                             "'NC' = case " +
                                        "when a.codigo_documento='001' then 'FT ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " +
                                        "when a.codigo_documento='002' then 'BV ' +dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000') " +
                                        "when a.codigo_documento='003' then 'NC ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " +
                                        "when a.codigo_documento='067' then 'FE ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " +
                                        "when a.codigo_documento='068' then 'BE ' +dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000') " +
                                        "when a.codigo_documento='069' then 'NE ' +dbo.formatnum(a.numero_serie,'000')+'-'+ dbo.formatnum(a.numero_documento,'000000') " +
                                   "END, " +
                             "'ESTADO' = ( SELECT ESTADO FROM M_ESTADOS WITH (NOLOCK) WHERE CODIGO_ESTADO = A.CODIGO_ESTADO ), " +
                             "'IMPORTE NC' = A.IMPORTE_TOTAL, " +
                             "'TIPO NC' = " +
                                   "CASE A.TIPO_NOTACREDITO " +
                                       "WHEN 1 THEN 'CAMBIO PRENDA' " +
                                       "WHEN 2 THEN 'DEV. DINERO' " +
                                       "WHEN 3 THEN 'ACRED. BANCARIA' " +
                                       "WHEN 4 THEN 'CAMBIO TALLA/COLOR' " +
                                       "ELSE 'ERROR' " +
                                   "END, " +
                             "'FECHA DOC. ORIGEN' = B.FECHA_DOCUMENTO, " +
                             "'TIENDA ORIGEN' = F.SUCURSAL, " +
                             "'DOC. ORIGEN' = case " +
                                                  "when b.codigo_documento='001' then 'FT ' +dbo.formatnum(b.numero_serie,'000')+'-'+ dbo.formatnum(b.numero_documento,'000000') " +
                                                  "when b.codigo_documento='002' then 'BV ' +dbo.formatnum(b.numero_serie,'000')+'-'+dbo.formatnum(b.numero_documento,'000000') " +
                                                  "when b.codigo_documento='003' then 'NC ' +dbo.formatnum(b.numero_serie,'000')+'-'+ dbo.formatnum(b.numero_documento,'000000') " +
                                                  "when b.codigo_documento='067' then 'FE ' +dbo.formatnum(b.numero_serie,'000')+'-'+ dbo.formatnum(b.numero_documento,'000000') " +
                                                  "when b.codigo_documento='068' then 'BE ' +dbo.formatnum(b.numero_serie,'000')+'-'+dbo.formatnum(b.numero_documento,'000000') " +
                                                  "when b.codigo_documento='069' then 'NE ' +dbo.formatnum(b.numero_serie,'000')+'-'+ dbo.formatnum(b.numero_documento,'000000') " +
                                             "END, " +
                             "'IMPORTE ORIGEN' = B.IMPORTE_TOTAL, " +
                             "'FECHA DOC. CANJE' = E.FECHA_DOCUMENTO, " +
                             "'TIENDA CANJE' = G.SUCURSAL, " +
                             "'DOC. CANJE' = case " +
                                                  "when e.codigo_documento='001' then 'FT ' +dbo.formatnum(e.numero_serie,'000')+'-'+ dbo.formatnum(e.numero_documento,'000000') " +
                                                  "when e.codigo_documento='002' then 'BV ' +dbo.formatnum(e.numero_serie,'000')+'-'+dbo.formatnum(e.numero_documento,'000000') " +
                                                  "when e.codigo_documento='003' then 'NC ' +dbo.formatnum(e.numero_serie,'000')+'-'+ dbo.formatnum(e.numero_documento,'000000') " +
                                                  "when e.codigo_documento='067' then 'FE ' +dbo.formatnum(e.numero_serie,'000')+'-'+ dbo.formatnum(e.numero_documento,'000000') " +
                                                  "when e.codigo_documento='068' then 'BE ' +dbo.formatnum(e.numero_serie,'000')+'-'+dbo.formatnum(e.numero_documento,'000000') " +
                                                  "when e.codigo_documento='069' then 'NE ' +dbo.formatnum(e.numero_serie,'000')+'-'+ dbo.formatnum(e.numero_documento,'000000') " +
                                              "END, " +
                             "'IMPORTE CANJE' = D.IMPORTE " +
                          "FROM CABECERA_DOCUMENTO A WITH (NOLOCK) " +
                                "INNER JOIN CABECERA_DOCUMENTO B WITH (NOLOCK) ON A.IDTRANSACCION_REFERENCIA = B.IDTRANSACCION " +
                                "INNER JOIN M_SUCURSALES C WITH (NOLOCK) ON A.IDSUCURSAL = C.IDSUCURSAL " +
                                "INNER JOIN M_SUCURSALES F WITH (NOLOCK) ON B.IDSUCURSAL = F.IDSUCURSAL " +
                                "LEFT JOIN MOVIMIENTO_DOCUMENTO D WITH (NOLOCK) ON A.IDTRANSACCION = D.CODIGO_MOVIMIENTO_CAJA_REF " +
                                "LEFT JOIN CABECERA_DOCUMENTO E WITH (NOLOCK) ON D.IDTRANSACCION = E.IDTRANSACCION AND E.CODIGO_ESTADO <> '05' " +
                                "LEFT JOIN M_SUCURSALES G WITH (NOLOCK) ON E.IDSUCURSAL = G.IDSUCURSAL " +
                          "WHERE A.CODIGO_DOCUMENTO IN ( '003', '069' ) " +
                                "AND A.CODIGO_ESTADO <> '05' " +
                                "AND B.CODIGO_ESTADO <> '05' " +
                                "AND A.FECHA_DOCUMENTO BETWEEN CONVERT(VARCHAR,'" & fecha_inicio.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "',112) AND CONVERT(VARCHAR,'" & fecha_fin.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "',112) " +
                          "ORDER BY A.FECHA_DOCUMENTO, C.SUCURSAL, 3, 12 "

        db = New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts queue messages grouped by queue, branch, store IP and state description, reading
    ''' tables in two other databases by three-part names. idmessage is matched against the branch
    ''' id.
    ''' </summary>
    Public Shared Function Listar_Colas(filtro As String) As DataTable
        Dim sql As String

        ' filtro is the entire WHERE condition, inserted verbatim, so it must not be empty. An
        ' empty value leaves WHERE directly before GROUP BY, which the server rejects.
        sql = "select queue,idmessage,SUCURSAL,IPTIENDA,d.descripcion as estado,count(*) as cantidad " +
              "from [torberio_queue].[dbo].[QUEUE_MQ] A with(nolock)  " +
              "INNER JOIN [torberio_faro].[dbo].[M_SUCURSALES] B with(nolock) ON A.idmessage=b.IDSUCURSAL  " +
              "inner join [torberio_faro].[dbo].[IPTIENDAS] C with(nolock) on b.IDSUCURSAL=c.IDSUCURSAL  " +
              "inner join [torberio_queue].[dbo].[QUEUE_ESTADOS] D with(nolock) on a.estado=d.estado  " +
              "WHERE  " + filtro + " " +
              "group by queue,idmessage,SUCURSAL,IPTIENDA,d.descripcion   "

        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            ' A CommandTimeout of 0 means the command waits with no time limit.
            cmd.CommandTimeout = 0
            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            ' Unlike the other functions, the rethrown message here is prefixed so the caller can
            ' tell which listing failed.
            Throw New Exception("Error al listar colas: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns each distinct MARCA twice, as IDMARCA and MARCA, so a list control can use the same
    ''' text as both value and display.
    ''' </summary>
    Public Shared Function CargarMarcas() As DataTable
        Dim sql As String
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand

        sql = "SELECT DISTINCT MARCA AS IDMARCA, MARCA FROM IPTIENDAS"

        cmd = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 0
            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function CargarTiendas(valor As String) As DataTable
        Dim sql As String
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand

        sql = "SELECT IPTIENDA, UPPER(TIENDA) AS TIENDA FROM IPTIENDAS WHERE MARCA = @MARCA AND PROCESO = 'OK'"

        cmd = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@MARCA", DbType.String, valor)

        Try
            cmd.CommandTimeout = 0
            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' valor is a String compared with numbers, so Visual Basic converts it numerically. "0" lists
    ''' all rows, "1" lists FALTA ENVIAR and "2" lists ENVIADO. Non-numeric text throws the
    ''' conversion error before the Try.
    ''' </summary>
    Public Shared Function EstadoEnvioTIendas(valor As String) As DataTable
        Dim sql As String
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand

        sql = ""
        If valor = 0 Then
            sql = "SELECT * FROM VW_IPTIENDAS_ESTADOS"
        ElseIf valor = 1 Then
            sql = "SELECT * FROM VW_IPTIENDAS_ESTADOS where ESTADO='FALTA ENVIAR'"
        ElseIf valor = 2 Then
            sql = "SELECT * FROM VW_IPTIENDAS_ESTADOS where ESTADO='ENVIADO'"
        End If

        ' Any other numeric value leaves sql empty, so the command has no text to run and the
        ' failure arrives through the Catch below.
        cmd = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 0
            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Compares two counts for one date: every header on the store's own server, reached by a
    ''' four-part name built from ip, against the central headers of that branch with codes 001,
    ''' 002, 067 and 068. The two counts differ in scope, since the local one has no branch or code
    ''' filter. ip must name a linked server known to the central database.
    ''' </summary>
    Public Shared Function ConsultarColasPorTiendas(ip As String, idsucursal As String, fecha As String) As DataTable
        Dim sql As String
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand

        ' A server name cannot be a parameter, so ip is placed inside square brackets with any ]
        ' doubled. This keeps the bracketed name intact.
        sql = "SELECT  " &
              "(SELECT COUNT(*) ventas   " &
              "FROM [" & ip.Replace("]", "]]") & "].TORBERIO_FARO.DBO.cabecera_documento   " &
              "WHERE fecha_documento = @fecha ) AS Local,  " &
              "(SELECT COUNT(*) ventas   " &
              "FROM cabecera_documento   " &
              "WHERE CODIGO_DOCUMENTO <> '069'   " &
              "AND fecha_documento = @fecha   " &
              "AND idsucursal = @idsucursal   " &
              "AND CODIGO_DOCUMENTO IN ('002','067','068','001') ) AS Server"


        cmd = db.GetSqlStringCommand(sql)
        ' Date and branch are both bound as strings, so fecha must already be in a form SQL Server
        ' converts when comparing it with fecha_documento.
        db.AddInParameter(cmd, "@fecha", DbType.String, fecha)
        db.AddInParameter(cmd, "@idsucursal", DbType.String, idsucursal)

        Try
            cmd.CommandTimeout = 0
            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs ASINCRONO_ENVIAR_INFO_TIENDAS with no time limit. The function has no As clause and no
    ''' Return, so it always returns Nothing.
    ''' </summary>
    Public Shared Function EnviarInfoTienda()
        Dim db As New SqlDatabase(General.Conexion())
        Try
            Dim cmd As DbCommand = db.GetStoredProcCommand("ASINCRONO_ENVIAR_INFO_TIENDAS")
            cmd.CommandTimeout = 0
            db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            ' The message box appears before the rethrow, so the user sees a dialog even when the
            ' caller also handles the exception. This also means the call needs a Windows Forms
            ' context.
            MessageBox.Show("NO SE PUEDE CONECTAR CON LA TIENDA", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Does the same as EnviarInfoTienda but for one brand, passing MARCA to
    ''' ASINCRONO_ENVIAR_INFO_TIENDAS_X_MARCA.
    ''' </summary>
    Public Shared Function EnviarInfoTiendaxMarca(MARCA As String)
        Dim db As New SqlDatabase(General.Conexion())
        Try
            Dim cmd As DbCommand = db.GetStoredProcCommand("ASINCRONO_ENVIAR_INFO_TIENDAS_X_MARCA")
            db.AddInParameter(cmd, "@MARCA", DbType.String, MARCA)
            cmd.CommandTimeout = 0
            db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            MessageBox.Show("NO SE PUEDE CONECTAR CON LA TIENDA", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs ASINCRONO_RPT_ACTUALIZACION_INFO with no time limit. Although typed As DataTable, it
    ''' never returns a table, so the result is always Nothing.
    ''' </summary>
    Public Shared Function TraerInfoTienda() As DataTable
        Try
            Dim db As New SqlDatabase(General.Conexion())
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim cmd As DbCommand = db.GetStoredProcCommand("ASINCRONO_RPT_ACTUALIZACION_INFO")
                cmd.CommandTimeout = 0
                db.ExecuteNonQuery(cmd)
            End Using
        Catch ex As Exception
            ' The error is shown and then swallowed, so the caller continues as if the procedure
            ' had run and cannot detect the failure.
            MessageBox.Show("NO SE PUEDE CONECTAR CON LA TIENDA : " & ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    ''' <summary>
    ''' Returns every row and column of VW_RPT_TIENDAS, so the table's columns follow the view's
    ''' definition.
    ''' </summary>
    Public Shared Function VerRptTiendas() As DataTable
        Dim sql As String
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand

        sql = "SELECT * FROM VW_RPT_TIENDAS"


        cmd = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 0
            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Runs TRAERVERSIONTIENDA with no time limit, returns Nothing, and reports a failure only
    ''' through a MessageBox without rethrowing.
    ''' </summary>
    Public Shared Function TraerVersionesTiendas()
        Try
            Dim db As New SqlDatabase(General.Conexion())
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim cmd As DbCommand = db.GetStoredProcCommand("TRAERVERSIONTIENDA")
                cmd.CommandTimeout = 0
                db.ExecuteNonQuery(cmd)
            End Using
        Catch ex As Exception
            MessageBox.Show("NO SE PUEDE CONECTAR CON LA TIENDA: " & ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    ''' <summary>
    ''' Lists the version rows with each store's brand and name placed first. The remaining columns
    ''' come from a.*, so they follow the table's definition.
    ''' </summary>
    Public Shared Function VerVersionTiendas() As DataTable
        Dim sql As String
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand

        ' The inner join on IPTIENDA drops version rows whose IP has no IPTIENDAS entry.
        sql = "select b.MARCA,b.TIENDA, a.* from EXPORT_DATA_USUARIOS_VERSIONES a with(nolock) " &
              " inner join IPTIENDAS b with(nolock) on a.IPTIENDA=b.IPTIENDA "


        cmd = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 0
            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
