Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.Sql
Imports System.Data
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities.General
Imports libSPM
Imports TelviZo.DataAccess.Docuemnto_Transaccion_DAO.api.Facturaxpress.json

Partial Public Class Documento_Transaccion_DAO

    ''' <summary>
    ''' Returns one row per document dated in the range that has at least one payment movement with
    ''' code '013'. Columns are named by the SQL aliases, spaces included (for example 'IMPORTE
    ''' TOTAL').
    ''' </summary>
    Public Shared Function ListaMillasBenefit(ByVal fechainicio As Date, ByVal fechafin As Date) As DataTable

        ' Both are locals, so each call builds its own command and database object. The Shared
        ' method keeps no state between calls, and concurrent callers never share a command or its
        ' parameters.
        Dim cmd As DbCommand
        ' SqlDatabase is the Enterprise Library wrapper around the connection string.
        ' ExecuteDataSet called without a transaction opens a connection for the call and releases
        ' it afterwards, so nothing stays open once the method returns.
        Dim db As SqlDatabase

        ' DOCUMENTO is built from a prefix, the series and the number, using dbo.formatnum with
        ' masks '000' and '000000'. Codes 024, 025 and 026 take their prefix from
        ' DOCUMENTOS.abreviado. Any code not listed has no ELSE branch, so it yields NULL.
        Dim constr As String = "SELECT 'TIENDA' = B.SUCURSAL,
'FECHA' = A.FECHA_DOCUMENTO,
'DOCUMENTO' =        case when a.codigo_documento='001' then
                'FT '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')

           when a.codigo_documento='002' then
                'BV '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')

           when a.codigo_documento='003' then
                'NC '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')

           when a.codigo_documento='067' then
                'FE '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')

           when a.codigo_documento='068' then
                'BE '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')

              when a.codigo_documento='069' then
                'NE '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')

              when a.codigo_documento='062' then
                'NV '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')
                
                when a.codigo_documento='025' then
                C.abreviado +' '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')
                
                 when a.codigo_documento='024' then
                C.abreviado +' '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')       
                    
                    when a.codigo_documento='026' then
                C.abreviado +' '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')
                    
                        
                        end,
                    'IMPORTE SUB-TOTAL' = A.IMPORTE_SUBTOTAL,
                    'IMPORTE IGV' = A.IMPORTE_IGV,
                    'IMPORTE TOTAL' = A.IMPORTE_TOTAL,
                    'T.C.' = A.TIPO_CAMBIO,
                    'ESTADO' = (SELECT EX1.ESTADO FROM M_ESTADOS EX1 WITH(NOLOCK) WHERE EX1.CODIGO_ESTADO = A.CODIGO_ESTADO),
                    'EFECTIVO SOLES' = (
                                           SELECT E.IMPORTE
                                           FROM MOVIMIENTO_DOCUMENTO E WITH(NOLOCK)
                                           WHERE E.CODIGO_MONEDA='01'
                                             AND E.CODIGO_FORMA_PAGOVENTA='001'
                                             AND E.IDTRANSACCION=A.IDTRANSACCION
                                       ),
                    'EFECTIVO DOLARES' = (
                                             SELECT E.IMPORTE
                                             FROM MOVIMIENTO_DOCUMENTO E WITH(NOLOCK)
                                             WHERE E.CODIGO_MONEDA='02'
                                               AND E.CODIGO_FORMA_PAGOVENTA='001'
                                               AND E.IDTRANSACCION=A.IDTRANSACCION
                                         ),
                    VUELTO = (
                                 SELECT VX2.IMPORTE
                                 FROM MOVIMIENTO_DOCUMENTO VX2 WITH(NOLOCK)
                                 WHERE VX2.CODIGO_FORMA_PAGOVENTA='000'
                                   AND VX2.IDTRANSACCION=A.IDTRANSACCION
                             ),
                    VISA = (
                               SELECT SUM(V.IMPORTE)
                               FROM MOVIMIENTO_DOCUMENTO V WITH(NOLOCK)
                               WHERE V.CODIGO_FORMA_PAGOVENTA='007'
                                 AND V.IDTRANSACCION=A.IDTRANSACCION
                           ),
                    MASTERCARDS = (
                                      SELECT SUM(M.IMPORTE)
                                      FROM MOVIMIENTO_DOCUMENTO M WITH(NOLOCK)
                                      WHERE M.CODIGO_FORMA_PAGOVENTA='003'
                                        AND M.IDTRANSACCION=A.IDTRANSACCION
                                  ),
                    AMEX = (
                               SELECT SUM(AX.IMPORTE)
                               FROM MOVIMIENTO_DOCUMENTO AX WITH(NOLOCK)
                               WHERE AX.CODIGO_FORMA_PAGOVENTA='005'
                                 AND AX.IDTRANSACCION=A.IDTRANSACCION
                           ),
                    DINERS = (
                                 SELECT SUM(D.IMPORTE)
                                 FROM MOVIMIENTO_DOCUMENTO D WITH(NOLOCK)
                                 WHERE D.CODIGO_FORMA_PAGOVENTA='009'
                                   AND D.IDTRANSACCION=A.IDTRANSACCION
                             ),
                    BENEFIT = (
                                  SELECT SUM(BX.IMPORTE)
                                  FROM MOVIMIENTO_DOCUMENTO BX WITH(NOLOCK)
                                  WHERE BX.CODIGO_FORMA_PAGOVENTA='013'
                                    AND BX.IDTRANSACCION=A.IDTRANSACCION
                              ),
                    CONCESIONARIO = (
                                        SELECT CX.IMPORTE
                                        FROM MOVIMIENTO_DOCUMENTO CX WITH(NOLOCK)
                                        WHERE CX.CODIGO_FORMA_PAGOVENTA='014'
                                          AND CX.IDTRANSACCION=A.IDTRANSACCION
                                    ),
                    VALES = (
                                SELECT SUM(V1.IMPORTE)
                                FROM MOVIMIENTO_DOCUMENTO V1 WITH(NOLOCK)
                                WHERE V1.CODIGO_FORMA_PAGOVENTA='011'
                                  AND V1.IDTRANSACCION=A.IDTRANSACCION
                            ),
                    'GIFT CARD' = (
                                      SELECT SUM(G.IMPORTE)
                                      FROM MOVIMIENTO_DOCUMENTO G WITH(NOLOCK)
                                      WHERE G.CODIGO_FORMA_PAGOVENTA='012'
                                        AND G.IDTRANSACCION=A.IDTRANSACCION
                                  ),
                    'ES NC' = (
                                  SELECT SUM(P.IMPORTE)
                                  FROM MOVIMIENTO_DOCUMENTO P WITH(NOLOCK)
                                  WHERE P.CODIGO_FORMA_PAGOVENTA='006'
                                    AND P.IDTRANSACCION=A.IDTRANSACCION
                              ),
                    'PAGO CON NC' = (
                                        SELECT SUM(N.IMPORTE)
                                        FROM MOVIMIENTO_DOCUMENTO N WITH(NOLOCK)
                                        WHERE N.CODIGO_FORMA_PAGOVENTA='004'
                                          AND N.IDTRANSACCION=A.IDTRANSACCION
                                    ),
                    'TARJETA PUNTOS VIDA BBVA' = (
                                                     SELECT SUM(TPV.IMPORTE)
                                                     FROM MOVIMIENTO_DOCUMENTO TPV WITH(NOLOCK)
                                                     WHERE TPV.CODIGO_FORMA_PAGOVENTA='015'
                                                       AND TPV.IDTRANSACCION=A.IDTRANSACCION
                                                 ),
                    'TARJETA SCOTIA PUNTOS' = (
                                                  SELECT SUM(TSP.IMPORTE)
                                                  FROM MOVIMIENTO_DOCUMENTO TSP WITH(NOLOCK)
                                                  WHERE TSP.CODIGO_FORMA_PAGOVENTA='016'
                                                    AND TSP.IDTRANSACCION=A.IDTRANSACCION
                                              ),
                    'GIFT CARD CORPORATIVO' = (
                                                  SELECT SUM(GCC.IMPORTE)
                                                  FROM MOVIMIENTO_DOCUMENTO GCC WITH(NOLOCK)
                                                  WHERE GCC.CODIGO_FORMA_PAGOVENTA='017'
                                                    AND GCC.IDTRANSACCION=A.IDTRANSACCION
                                              ),
                'TARJETA MERCADO PAGO' = (
                                                  SELECT SUM(TMP.IMPORTE)
                                                  FROM MOVIMIENTO_DOCUMENTO TMP WITH(NOLOCK)
                                                  WHERE TMP.CODIGO_FORMA_PAGOVENTA='018'
                                                    AND TMP.IDTRANSACCION=A.IDTRANSACCION
                                              )        
                                            FROM CABECERA_DOCUMENTO A WITH(NOLOCK)
                INNER JOIN M_SUCURSALES B WITH(NOLOCK) ON A.IDSUCURSAL=B.IDSUCURSAL 
                INNER JOIN DOCUMENTOS C WITH(NOLOCK) ON A.CODIGO_DOCUMENTO=C.CODIGO_DOCUMENTO 
                WHERE A.IDTRANSACCION IN (
                    SELECT IDTRANSACCION 
                    FROM MOVIMIENTO_DOCUMENTO WITH(NOLOCK)
                    WHERE CODIGO_FORMA_PAGOVENTA = '013'
                )
                AND A.FECHA_DOCUMENTO BETWEEN @1 AND @2
                ORDER BY B.SUCURSAL, A.FECHA_DOCUMENTO"

        ' General.Conexion is read at call time, so the report runs against whatever database that
        ' setting points to. Every table in the query is read WITH(NOLOCK), so rows from
        ' uncommitted transactions can show up in the result, and a row being moved by another
        ' session can be read twice or missed.
        db = New SqlDatabase(General.Conexion)
        ' GetSqlStringCommand makes a text command, and the @1 and @2 inside constr bind by name
        ' to the parameters added below. The payment columns here have no ISNULL, so a document
        ' with no movement of a given code gets DBNull.Value, not 0. For example, a sale paid only
        ' with code '013' returns DBNull in VISA, AMEX and the other card columns, so callers must
        ' test for DBNull before converting or adding.
        cmd = db.GetSqlStringCommand(constr)
        ' The timeout is in seconds: 100000000 s is about 1157 days, so in practice the query is
        ' never cut off by the client.
        cmd.CommandTimeout = 100000000


        ' GetType(System.DateTime) is a Type, so this binds to the (name, value) constructor
        ' rather than the SqlDbType one. The Type becomes the initial value, is replaced on the
        ' next line, and the parameter type is then inferred from the Date.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", GetType(System.DateTime)))
        ' BETWEEN includes both bounds and compares full date-times. If FECHA_DOCUMENTO carries a
        ' time and fechafin is passed as a bare date (midnight), a document stamped at 15:00 on
        ' that last day falls outside the range. A document stamped exactly at midnight on that
        ' day is inside it.
        cmd.Parameters("@1").Value = fechainicio

        ' The only filter besides the dates is the existence of a '013' movement. No branch-type
        ' or status condition applies, so documents of any status and any branch type are listed.
        ' The same range can therefore return a different set of documents here than in
        ' VentasFormasPago.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", GetType(System.DateTime)))
        ' Nothing checks that fechainicio is not after fechafin. With the dates reversed, BETWEEN
        ' matches no row, and the caller gets an empty table with the full column set rather than
        ' an error.
        cmd.Parameters("@2").Value = fechafin

        ' Only the message survives the rethrow. Callers receive a plain Exception, without the
        ' SqlException type, its error number or the original stack trace.
        Try
            ' The statement is a single SELECT, so the result DataSet holds exactly one table.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Errors raised by SQL Server during execution also arrive here. The non-summed
            ' subqueries (EFECTIVO SOLES, EFECTIVO DOLARES, VUELTO, CONCESIONARIO, ESTADO) expect
            ' at most one matching row per transaction. If a transaction holds, for example, two
            ' cash movements in currency '01', SQL Server stops the statement with a
            ' more-than-one-value error and no rows at all are returned.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns every document in the range, not only those paid with code '013'. Rows are limited
    ''' to branch types 1 to 4 and exclude status '05'. Every payment column falls back to 0 when
    ''' there is no movement, so the columns can be summed without NULL checks.
    ''' </summary>
    Public Shared Function VentasFormasPago(ByVal fechainicio As Date, ByVal fechafin As Date) As DataTable

        ' Per-call locals, as in ListaMillasBenefit. Nothing is cached between calls, so each
        ' report run re-reads the current data.
        Dim cmd As DbCommand
        ' Both reports INNER JOIN to DOCUMENTOS and M_SUCURSALES. A header whose document code or
        ' branch id has no match in those tables does not appear in either report, and its amounts
        ' are absent from any totals the caller builds.
        Dim db As SqlDatabase

        ' The DOCUMENTO label follows the same code-to-prefix mapping as ListaMillasBenefit. A
        ' document code added to one query must be added to the other, or the label comes out NULL
        ' in one report only.
        Dim constr As String = " SELECT 
                'TIENDA' = B.SUCURSAL,
                'FECHA' = A.FECHA_DOCUMENTO,
                'DOCUMENTO' =  
                case when a.codigo_documento='001' then
                'FT '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')

           when a.codigo_documento='002' then
                'BV '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')

           when a.codigo_documento='003' then
                'NC '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')

           when a.codigo_documento='067' then
                'FE '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')

           when a.codigo_documento='068' then
                'BE '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')

              when a.codigo_documento='069' then
                'NE '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')

              when a.codigo_documento='062' then
                'NV '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')
                
                when a.codigo_documento='025' then
                C.abreviado +' '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000') 
                
                when a.codigo_documento='024' then
                C.abreviado +' '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')
                
                when a.codigo_documento='026' then
                C.abreviado +' '
                +dbo.formatnum(a.numero_serie,'000')+'-'+
                    dbo.formatnum(a.numero_documento,'000000')
                        
                        end,
                    'IMPORTE SUB-TOTAL' = A.IMPORTE_SUBTOTAL,
                    'IMPORTE IGV' = A.IMPORTE_IGV,
                    'IMPORTE TOTAL' = A.IMPORTE_TOTAL,
                                        'T.C.' = ISNULL((
                                                    SELECT TOP 1 TC.TIPO_CAMBIO                                                            
                                                       FROM MOVIMIENTO_DOCUMENTO TC WITH(NOLOCK)                                                        
                                                       WHERE TC.IDTRANSACCION = A.IDTRANSACCION
                                                 ),A.TIPO_CAMBIO),
                                                
                                        'ESTADO' = (SELECT EX1.ESTADO FROM M_ESTADOS EX1 WITH(NOLOCK) WHERE EX1.CODIGO_ESTADO = A.CODIGO_ESTADO),                                                                       
                                        'EFECTIVO SOLES' = ISNULL((
                                                       SELECT E.IMPORTE_MN
                                                       FROM MOVIMIENTO_DOCUMENTO E WITH(NOLOCK)
                                                       WHERE E.CODIGO_MONEDA='01' 
                                                         AND E.CODIGO_FORMA_PAGOVENTA='001'
                                                         AND E.IDTRANSACCION=A.IDTRANSACCION
                                                 ),0),                                                           
                    'EFECTIVO DOLARES' = ISNULL((                          
                                         SELECT E.IMPORTE_ME
                                         FROM MOVIMIENTO_DOCUMENTO E WITH(NOLOCK)
                                         WHERE E.CODIGO_MONEDA='02'
                                           AND E.CODIGO_FORMA_PAGOVENTA='001'
                                           AND E.IDTRANSACCION=A.IDTRANSACCION
                                     ),0),
                    'DOLARES A SOLES' = ISNULL((                          
                                         SELECT E.IMPORTE_ME * E.TIPO_CAMBIO
                                         FROM MOVIMIENTO_DOCUMENTO E WITH(NOLOCK)
                                         WHERE E.CODIGO_MONEDA='02'
                                           AND E.CODIGO_FORMA_PAGOVENTA='001'
                                           AND E.IDTRANSACCION=A.IDTRANSACCION
                                     ),0),
                    VUELTO = ISNULL(( 
                             SELECT VX2.IMPORTE
                                 FROM MOVIMIENTO_DOCUMENTO VX2 WITH(NOLOCK)
                                 WHERE VX2.CODIGO_FORMA_PAGOVENTA='000'
                                   AND VX2.IDTRANSACCION=A.IDTRANSACCION
                             ),0),
                    VISA = ISNULL((
                               SELECT SUM(V.IMPORTE)
                               FROM MOVIMIENTO_DOCUMENTO V WITH(NOLOCK)
                               WHERE V.CODIGO_FORMA_PAGOVENTA='007'
                                 AND V.IDTRANSACCION=A.IDTRANSACCION
                           ),0),
                    MASTERCARDS = ISNULL((
                                      SELECT SUM(M.IMPORTE)
                                      FROM MOVIMIENTO_DOCUMENTO M WITH(NOLOCK)
                                      WHERE M.CODIGO_FORMA_PAGOVENTA='003'
                                        AND M.IDTRANSACCION=A.IDTRANSACCION
                                  ),0),
                    AMEX = ISNULL((
                               SELECT SUM(AX.IMPORTE)
                               FROM MOVIMIENTO_DOCUMENTO AX WITH(NOLOCK)
                               WHERE AX.CODIGO_FORMA_PAGOVENTA='005'
                                 AND AX.IDTRANSACCION=A.IDTRANSACCION
                           ),0), 
                    DINERS = ISNULL((
                                 SELECT SUM(D.IMPORTE)
                                 FROM MOVIMIENTO_DOCUMENTO D WITH(NOLOCK)
                                 WHERE D.CODIGO_FORMA_PAGOVENTA='009'
                                   AND D.IDTRANSACCION=A.IDTRANSACCION
                             ),0), 
                    BENEFIT = ISNULL((
                                  SELECT SUM(BX.IMPORTE)
                                  FROM MOVIMIENTO_DOCUMENTO BX WITH(NOLOCK)
                                  WHERE BX.CODIGO_FORMA_PAGOVENTA='013'
                                    AND BX.IDTRANSACCION=A.IDTRANSACCION
                              ),0),
                    CONCESIONARIO = ISNULL(( 
                                        SELECT SUM(CX.IMPORTE)
                                        FROM MOVIMIENTO_DOCUMENTO CX WITH(NOLOCK)
                                        WHERE CX.CODIGO_FORMA_PAGOVENTA='014'
                                          AND CX.IDTRANSACCION=A.IDTRANSACCION
                                    ),0),
                    VALES = ISNULL((
                                SELECT SUM(V1.IMPORTE)
                                FROM MOVIMIENTO_DOCUMENTO V1 WITH(NOLOCK)
                                WHERE V1.CODIGO_FORMA_PAGOVENTA='011'
                                  AND V1.IDTRANSACCION=A.IDTRANSACCION
                            ),0),
                    'GIFT CARD' = ISNULL((
                                      SELECT SUM(G.IMPORTE)
                                      FROM MOVIMIENTO_DOCUMENTO G WITH(NOLOCK)
                                      WHERE G.CODIGO_FORMA_PAGOVENTA='012'
                                        AND G.IDTRANSACCION=A.IDTRANSACCION
                                  ),0),                                                             
                    'ES NC' = CASE
								WHEN	A.CODIGO_DOCUMENTO IN ( '003', '026', '069' ) 
								THEN A.IMPORTE_TOTAL
								ELSE 0
							  END ,
                    'PAGO CON NC' = ISNULL((                        
                                        SELECT SUM(N.IMPORTE)
                                        FROM MOVIMIENTO_DOCUMENTO N WITH(NOLOCK)                                             
                                        WHERE N.CODIGO_FORMA_PAGOVENTA='004'
                                          AND N.IDTRANSACCION=A.IDTRANSACCION
                                    ),0),
                    'TARJETA PUNTOS VIDA BBVA' = ISNULL((
                                                     SELECT SUM(TPV.IMPORTE)
                                                     FROM MOVIMIENTO_DOCUMENTO TPV WITH(NOLOCK)
                                                     WHERE TPV.CODIGO_FORMA_PAGOVENTA='015'
                                                       AND TPV.IDTRANSACCION=A.IDTRANSACCION
                                                 ),0),
                    'TARJETA SCOTIA PUNTOS' = ISNULL((
                                                  SELECT SUM(TSP.IMPORTE)
                                                  FROM MOVIMIENTO_DOCUMENTO TSP WITH(NOLOCK)
                                                  WHERE TSP.CODIGO_FORMA_PAGOVENTA='016'
                                                    AND TSP.IDTRANSACCION=A.IDTRANSACCION
                                              ),0),
                    'GIFT CARD CORPORATIVO' = ISNULL((
                                                  SELECT SUM(GCC.IMPORTE)
                                                  FROM MOVIMIENTO_DOCUMENTO GCC WITH(NOLOCK)
                                                  WHERE GCC.CODIGO_FORMA_PAGOVENTA='017'
                                                    AND GCC.IDTRANSACCION=A.IDTRANSACCION
                                              ),0),
                'TARJETA MERCADO PAGO' = ISNULL((
                                                  SELECT SUM(TMP.IMPORTE)
                                                  FROM MOVIMIENTO_DOCUMENTO TMP WITH(NOLOCK)
                                                  WHERE TMP.CODIGO_FORMA_PAGOVENTA='018'
                                                    AND TMP.IDTRANSACCION=A.IDTRANSACCION
                                              ),0), 
                'MERCADO PAGO EC' = ISNULL((
                                                  SELECT SUM(MPEC.IMPORTE)
                                                  FROM MOVIMIENTO_DOCUMENTO MPEC WITH(NOLOCK)
                                                  WHERE MPEC.CODIGO_FORMA_PAGOVENTA='019'
                                                    AND MPEC.IDTRANSACCION=A.IDTRANSACCION
                                              ),0),
                'DEVOLUCION DE DINERO' = ISNULL((
                                                  SELECT SUM(DD.IMPORTE)
                                                  FROM MOVIMIENTO_DOCUMENTO DD WITH(NOLOCK)
                                                  WHERE DD.CODIGO_FORMA_PAGOVENTA='020'
                                                    AND DD.IDTRANSACCION=A.IDTRANSACCION
                                              ),0),
                'REDONDEO' = ISNULL((
                                                  SELECT SUM(RD.IMPORTE)
                                                  FROM MOVIMIENTO_DOCUMENTO RD WITH(NOLOCK)
                                                  WHERE RD.CODIGO_FORMA_PAGOVENTA='021'
                                                    AND RD.IDTRANSACCION=A.IDTRANSACCION
                                              ),0)
                                            FROM CABECERA_DOCUMENTO A WITH(NOLOCK)
                INNER JOIN M_SUCURSALES B WITH(NOLOCK) ON A.IDSUCURSAL=B.IDSUCURSAL 
                INNER JOIN DOCUMENTOS C WITH(NOLOCK) ON A.CODIGO_DOCUMENTO=C.CODIGO_DOCUMENTO AND A.FECHA_DOCUMENTO BETWEEN @1 AND @2
                                                        AND B.IDTIPO_SUCURSAL IN (1,2,3,4) 
                                                        AND A.CODIGO_ESTADO <> '05'                                                    
                ORDER BY B.SUCURSAL, A.FECHA_DOCUMENTO
                "

        ' The date, branch-type and status filters sit in the ON clause of an INNER JOIN. For an
        ' inner join this returns the same rows as a WHERE clause would. Turning the join into a
        ' LEFT JOIN would stop these conditions from filtering headers.
        db = New SqlDatabase(General.Conexion)
        ' The result differs from ListaMillasBenefit in several ways. The cash columns read
        ' IMPORTE_MN and IMPORTE_ME rather than IMPORTE. CONCESIONARIO is summed. DOLARES A SOLES,
        ' MERCADO PAGO EC, DEVOLUCION DE DINERO and REDONDEO exist only here. Code that reads both
        ' tables by column name cannot assume the two have the same columns.
        cmd = db.GetSqlStringCommand(constr)

        ' Seconds, about 1157 days, so the client effectively never times out.
        cmd.CommandTimeout = 100000000

        ' The Type argument lands in the (name, value) overload and is overwritten by the next
        ' line. SqlDbType ends up inferred from the Date value.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", GetType(System.DateTime)))
        ' BETWEEN includes both ends, so with a bare fechafin only documents stamped at exactly
        ' midnight on that day are included. Reversed dates yield an empty table.
        cmd.Parameters("@1").Value = fechainicio

        ' 'T.C.' takes TIPO_CAMBIO from one movement of the transaction, chosen by TOP 1 without
        ' ORDER BY. With several movements at different rates, the rate shown is whichever row the
        ' server returns first. ISNULL falls back to the header's A.TIPO_CAMBIO when the
        ' transaction has no movement or the chosen row's rate is NULL.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", GetType(System.DateTime)))
        ' 'DOLARES A SOLES' converts at the movement's own rate, not at 'T.C.'. A currency '02'
        ' cash movement with IMPORTE_ME 100 and TIPO_CAMBIO 3.75 gives 375 here, while 'EFECTIVO
        ' DOLARES' shows 100. With no such movement, or a NULL rate on it, ISNULL turns the
        ' product into 0.
        cmd.Parameters("@2").Value = fechafin

        ' The rethrow keeps only ex.Message, so callers cannot tell SQL errors from other failures
        ' by exception type.
        Try
            ' 'ES NC' is derived from the document code, not from movement code '006' as in
            ' ListaMillasBenefit. A document with code '003', '026' or '069' and IMPORTE_TOTAL 50
            ' shows 50 here. Any other document shows 0, whatever its movements. The single SELECT
            ' in constr means Tables(0) is the only table.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception

            ' The ISNULL wrappers turn missing movements into 0, but they do not protect the
            ' non-summed subqueries. Two currency '01' cash movements, or two '000' change
            ' movements, on one transaction still make the statement fail. That failure reaches
            ' the caller here as a plain Exception carrying only the SQL message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes one discount row for a product inside the caller's transaction. It commits or rolls
    ''' back only with that transaction; this method never commits. Returns the affected-row count,
    ''' which is 1 when the insert succeeds.
    ''' </summary>
    Private Function InsertCabeceraDocumentoDetalleDsto(ByVal DescuentoDet As DocumentoVenta_BE.CabeceraDocumentoDetalleDescuento, ByVal transaction As DbTransaction) As Integer
        ' The database object is only used to build the command. Execution runs on the connection
        ' owned by the passed transaction.
        Dim db As New SqlDatabase(General.Conexion)
        ' If ExecuteNonQuery throws, res is never returned. Unlike the two report methods, there
        ' is no Try here, so the exception reaches the caller with its original type. The caller
        ' is then responsible for rolling back the transaction it passed in.
        Dim res As Integer = 0

        ' Built later from constr by the database object. The command is never attached to a
        ' connection here; ExecuteNonQuery with a transaction assigns it the transaction's
        ' connection.
        Dim cmd As DbCommand

        ' The SQL is assembled only from fixed text. No entity value is concatenated into it, and
        ' every value travels through @1 to @11, so product codes containing quotes are stored as
        ' written.
        Dim constr As String = ""
        ' The column list and @1..@11 are positional. PROCENTAJE1/PROCENTAJE2 map to @8/@9, and
        ' IMPORTE_DESCUENTO1/IMPORTE_DESCUENTO2 map to @10/@11. Reordering either side without the
        ' other stores values in the wrong columns.
        constr &= "insert into cabecera_documento_detalle_descuento " _
               & "(idtransaccion,idcampania,importe_descuento, codigo_producto, idmotor, cantidad, idmotor2,PROCENTAJE1,PROCENTAJE2,IMPORTE_DESCUENTO1,IMPORTE_DESCUENTO2) values(" _
               & "@1,@2," _
               & "@3, @4, @5" _
               & ", @6, @7, @8, @9, @10, @11 );"
        ' A text command holding one INSERT, so ExecuteNonQuery reports the rows written by that
        ' single statement.
        cmd = db.GetSqlStringCommand(constr)
        ' Seconds, about 1157 days. The wait is bounded in practice only by the transaction's own
        ' locks.
        cmd.CommandTimeout = 100000000

        ' These parameters carry no explicit SqlDbType. Each one's type is inferred from the
        ' runtime type of its .Value, so changing a property's type on the entity changes what is
        ' sent.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter() With {.ParameterName = "@1", .Value = DescuentoDet.idtransaccion})
        ' If any of these entity properties holds Nothing rather than DBNull.Value, SqlClient
        ' treats that parameter as not supplied, and the INSERT fails with a missing-parameter
        ' error. Only @4 is guarded against this with If(..., "").
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter() With {.ParameterName = "@2", .Value = DescuentoDet.idcampania})
        ' @3 is stored as given. The method does not derive it from @10 and @11 or compare the
        ' three amounts, so keeping importe_descuento consistent with importe_descuento1 and
        ' importe_descuento2 is the caller's job.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter() With {.ParameterName = "@3", .Value = DescuentoDet.importe_descuento})
        ' A missing product code is stored as an empty string rather than NULL, so queries on this
        ' table should test for '' rather than IS NULL.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter() With {.ParameterName = "@4", .Value = If(DescuentoDet.codigo_producto, "")})
        ' idmotor and idmotor2 go to separate columns, @5 and @7, with cantidad between them.
        ' Swapping which property feeds which parameter swaps the stored columns without any
        ' error, since both are sent with an inferred type.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter() With {.ParameterName = "@5", .Value = DescuentoDet.idmotor})
        ' cantidad is written unchanged. No range check applies here, so zero or negative
        ' quantities reach the table as they arrive, and only a database constraint could reject
        ' them.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter() With {.ParameterName = "@6", .Value = DescuentoDet.cantidad})
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter() With {.ParameterName = "@7", .Value = DescuentoDet.idmotor2})
        ' PROCENTAJE1 and PROCENTAJE2 are passed as raw values. This method does no scaling or
        ' rounding, so the stored number is exactly what the entity holds.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter() With {.ParameterName = "@8", .Value = DescuentoDet.PROCENTAJE1})
        ' @9 goes to the PROCENTAJE2 column, the ninth name in the column list. Adding a column
        ' anywhere before it means renumbering this and every later parameter together with the
        ' list.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter() With {.ParameterName = "@9", .Value = DescuentoDet.PROCENTAJE2})
        ' importe_descuento1 fills the IMPORTE_DESCUENTO1 column as the tenth value. Like @3, it
        ' is not recomputed from a percentage here.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter() With {.ParameterName = "@10", .Value = DescuentoDet.importe_descuento1})
        ' The last parameter must stay the eleventh name in the column list. An extra parameter
        ' with no matching placeholder is ignored by the SQL, while a placeholder with no
        ' parameter makes the insert fail.
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter() With {.ParameterName = "@11", .Value = DescuentoDet.importe_descuento2})

        ' Passing the transaction makes the insert part of the caller's unit of work. Its locks
        ' are held until the caller commits or rolls back.
        res = db.ExecuteNonQuery(cmd, transaction)

        ' Disposing the command does not end the transaction or close its connection. The caller
        ' can keep issuing commands in the same transaction and remains the one that commits or
        ' rolls back.
        cmd.Dispose()

        ' Number of rows inserted, as reported by ExecuteNonQuery.
        Return res

    End Function

End Class
