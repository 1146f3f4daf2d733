' Reads dispatch and stock totals from a SQL Server database, one figure per public method, with
' each method's name keyed to a numbered cell or figure. Every query method repeats the same
' steps: build a `SqlDatabase` from `General.Conexion`, write an inline SQL text, bind a date
' range or a company id as typed parameters, run `ExecuteScalar`, and turn the single result into
' a `Decimal` with 0 for no value. The methods share no state and need no call order, so each call
' opens its own database object and can run alone. Warehouse ids are never hard-coded but read
' inside each query from `SYS_PARAMETRO_NET` by parameter name, which ties the results to that
' table's contents. Three methods return an empty `DataTable` without touching the database.
Imports System
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data

Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Each method is independent and holds nothing between calls, so one instance can serve any number
''' of calls in any order.
''' </summary>
Public Class DespachoDistribucion_DAO

    ''' <summary>
    ''' Sums `DETALLE_KARDEX.CANTIDAD` for kardex headers created by the user 'JOB' with movement
    ''' '1' or '58' in either distribution warehouse, dated within [inicio, fin], counting only
    ''' detail lines that carry a non-zero `IDORDEN`.
    ''' </summary>
    Public Function LlenarCelda1(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String

        ' The headers are picked in an IN subquery and then joined to their details, so the date,
        ' warehouse and status filters apply to the header while the `IDORDEN` test applies per
        ' detail line. `WITH (NOLOCK)` reads without shared locks, so uncommitted rows may be
        ' counted. Each warehouse lookup is a scalar subquery: if `SYS_PARAMETRO_NET` has no row
        ' for that name the comparison is NULL and matches nothing, and if it has two rows SQL
        ' Server raises an error.
        strSQL = "SELECT  SUM(CANTIDAD) FROM [DETALLE_KARDEX] D WITH (NOLOCK) " & _
                    "INNER JOIN [CABECERA_KARDEX] C with (nolock) ON D.IDKARDEX = C.IDKARDEX " & _
                    "WHERE C.IDKARDEX IN ( SELECT IDKARDEX FROM [CABECERA_KARDEX] WITH (NOLOCK) " & _
                    "WHERE IDEMPRESA<>'2' " & _
                    "AND CODIGO_DOCUMENTO='007' " & _
                    "AND CODIGO_ESTADO<>'05' " & _
                    "AND IDMOVIMIENTO IN ( '1', '58' ) and usuario_creacion = 'JOB' " & _
                    "AND ( IDALMACEN=(select DATO FROM SYS_PARAMETRO_NET WITH (NOLOCK) WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION' ) " & _
                    "OR IDALMACEN=(select DATO FROM SYS_PARAMETRO_NET WITH (NOLOCK) WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION MAYORISTA' ) )" & _
                    "AND FECHA BETWEEN @FechaInicio AND  @FechaFinal ) " & _
                    "AND D.IDORDEN IS NOT NULL AND D.IDORDEN <> 0"

        ' `GetSqlStringCommand` wraps the text as a plain SQL command. The values travel as
        ' parameters below, never spliced into the string.
        dbcr = dbo.GetSqlStringCommand(strSQL)

        ' `@FechaInicio` and `@FechaFinal` are typed `DateTime`. `BETWEEN` includes both ends. If
        ' `FECHA` holds a time of day and fin is a midnight value, rows later on that last day
        ' fall outside the range.
        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin


        Try
            ' `CommandTimeout` counts seconds. 100000000 s is more than three years, so in
            ' practice the query runs until the server finishes it.
            dbcr.CommandTimeout = 100000000
            ' `SUM` with no `GROUP BY` always returns one row. When nothing matches, that row
            ' holds NULL, which arrives here as `DBNull.Value`, not `Nothing`.
            Dim varDato = dbo.ExecuteScalar(dbcr)

            ' `Nothing` only comes back when the result set has no rows at all. It is mapped to 0
            ' like the NULL case below.
            If IsNothing(varDato) Then
                Return 0
            Else
                ' `IIf` evaluates both branches before choosing one. That is harmless here because
                ' neither branch has side effects. Example: a NULL sum gives `DBNull`, `IIf` picks
                ' 0, and the method returns 0D. A sum of 1250 returns 1250D.
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            ' Any failure, from connection to conversion, is rethrown as a plain `Exception`
            ' holding only the original message. Callers cannot tell a SQL error from a cast error
            ' by type, and the inner exception and its stack are not kept.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sums kardex detail quantities for document '007' headers in either distribution warehouse
    ''' whose origin request (`IDREPOSICION_ORIGEN`) is a type '6' request not in state '05' or
    ''' '15'. Only the header's `FECHA` is limited to [inicio, fin].
    ''' </summary>
    Public Function LlenarCelda2(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String

        ' `ISNULL(IDINTERFACE,1)=1` lets requests with a NULL `IDINTERFACE` pass as if it were 1.
        ' The header filters `CODIGO_ESTADO<>'05'` and `IDEMPRESA<>'2'` are checked on the kardex
        ' header, separately from the request's own state filter.
        strSQL = "SELECT SUM(cantidad) from DETALLE_KARDEX a  WITH(NOLOCK) " & _
                    "INNER JOIN CABECERA_KARDEX B WITH(NOLOCK) ON A.IDKARDEX=B.IDKARDEX" & _
                    " WHERE B.IDREPOSICION_ORIGEN IN  (SELECT IDREPOSICION " & _
                    "           FROM [REPOSICIONES_CABECERA] WITH (NOLOCK) " & _
                    "           WHERE CODIGO_ESTADO not in ('05','15') " & _
                    "           and IDTIPO ='6' " & _
                    "           and ISNULL(IDINTERFACE,1)=1 " & _
                    "           ) AND ( B.IDALMACEN=(select DATO FROM SYS_PARAMETRO_NET WITH (NOLOCK) WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION' ) " & _
                    "OR B.IDALMACEN=(select DATO FROM SYS_PARAMETRO_NET WITH (NOLOCK) WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION MAYORISTA' ) )" & _
                    "AND B.CODIGO_ESTADO<>'05' and b.IDEMPRESA<>'2' AND B.CODIGO_DOCUMENTO='007' AND B.FECHA BETWEEN @FechaInicio  AND  @FechaFinal "

        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin


        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            ' The no-row and NULL-sum cases both yield 0, so a caller cannot tell "no data" from a
            ' real zero.
            If IsNothing(varDato) Then
                Return 0
            Else
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Counts the distinct origin requests behind the rows `LlenarCelda2` sums, using the same
    ''' filters, so the two figures describe the same set of type '6' movements.
    ''' </summary>
    Public Function LlenarCelda3(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String

        ' The inner join to `DETALLE_KARDEX` means a header with no detail lines is not counted.
        ' `COUNT(DISTINCT ...)` counts a request once even when several kardex headers or lines
        ' point to it: a request with three headers and ten lines counts as 1. `COUNT` ignores
        ' NULL and returns 0, never NULL, on no match.
        strSQL = "select count(DISTINCT IDREPOSICION_ORIGEN) from DETALLE_KARDEX a  WITH(NOLOCK) " & _
                    "INNER JOIN CABECERA_KARDEX B WITH(NOLOCK) ON A.IDKARDEX=B.IDKARDEX " & _
                    "WHERE B.IDREPOSICION_ORIGEN IN (SELECT IDREPOSICION " & _
                    "                         FROM [REPOSICIONES_CABECERA] WITH (NOLOCK) " & _
                    "                          WHERE  CODIGO_ESTADO not in ('05','15') " & _
                    "                         and IDTIPO ='6' " & _
                    "                         and ISNULL(IDINTERFACE,1)=1 " & _
                    "                         ) AND ( B.IDALMACEN=(select DATO FROM SYS_PARAMETRO_NET WITH (NOLOCK) WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION' ) " & _
                    "OR B.IDALMACEN=(select DATO FROM SYS_PARAMETRO_NET WITH (NOLOCK) WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION MAYORISTA' ) )" & _
                    "AND B.CODIGO_ESTADO<>'05'	AND B.CODIGO_DOCUMENTO='007' and b.IDEMPRESA<>'2'" & _
                    " AND B.FECHA BETWEEN @FechaInicio AND @FechaFinal "

        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin


        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                ' The count comes back as an integer and becomes a whole `Decimal`. For example,
                ' 17 becomes 17D.
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same as `LlenarCelda2` but for origin requests of type '5' or '8'. It sums detail quantities
    ''' of qualifying document '007' headers in either distribution warehouse within the date range.
    ''' </summary>
    Public Function LlenarCelda4(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String

        ' `IDTIPO IN ('5','8')` is the only difference from `LlenarCelda2`'s query. Warehouse,
        ' state, company and date filters are identical, so any change to the shared filters must
        ' be repeated in each copy.
        strSQL = " select sum(cantidad)     from DETALLE_KARDEX a  WITH(NOLOCK) " & _
                "    INNER JOIN CABECERA_KARDEX B WITH(NOLOCK) ON A.IDKARDEX=B.IDKARDEX " & _
                "    WHERE B.IDREPOSICION_ORIGEN IN  (SELECT IDREPOSICION " & _
                "                               FROM [REPOSICIONES_CABECERA] WITH (NOLOCK) " & _
                "                               WHERE  CODIGO_ESTADO not in ('05','15') " & _
                "                              and IDTIPO  in ('5','8') " & _
                "                              and ISNULL(IDINTERFACE,1)=1 " & _
                "                              ) AND ( B.IDALMACEN=(select DATO FROM SYS_PARAMETRO_NET WITH (NOLOCK) WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION' ) " & _
                    "OR B.IDALMACEN=(select DATO FROM SYS_PARAMETRO_NET WITH (NOLOCK) WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION MAYORISTA' ) )" & _
                "    AND B.CODIGO_ESTADO<>'05' " & _
                "    AND B.CODIGO_DOCUMENTO='007' " & _
                "    and b.IDEMPRESA<>'2' " & _
                "    AND B.FECHA BETWEEN @FechaInicio AND @FechaFinal  "

        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin


        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Counts the distinct type '5'/'8' origin requests that match `LlenarCelda4`'s filters.
    ''' </summary>
    Public Function LlenarCelda5(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String

        ' It reads `CABECERA_KARDEX` alone, without the detail join that `LlenarCelda3` uses. A
        ' qualifying header with no detail lines still adds its request here, so this count can
        ' exceed a count taken through the details.
        strSQL = "select count( DISTINCT idreposicion_origen) from CABECERA_KARDEX B WITH(NOLOCK) WHERE B.IDREPOSICION_ORIGEN IN  (SELECT IDREPOSICION " & _
                "                          FROM [REPOSICIONES_CABECERA] WITH (NOLOCK) " & _
                "                           WHERE CODIGO_ESTADO not in ('05','15') " & _
                "                          and IDTIPO  in ('5','8') " & _
                "                          and ISNULL(IDINTERFACE,1)=1 " & _
                "                          ) AND ( B.IDALMACEN=(select DATO FROM SYS_PARAMETRO_NET WITH (NOLOCK) WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION' ) " & _
                    "OR B.IDALMACEN=(select DATO FROM SYS_PARAMETRO_NET WITH (NOLOCK) WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION MAYORISTA' ) )" & _
                "AND B.CODIGO_ESTADO<>'05' AND B.CODIGO_DOCUMENTO='007' and b.IDEMPRESA<>'2'" & _
                " AND B.FECHA BETWEEN @FechaInicio AND @FechaFinal "

        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin


        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns total `stock_fecha` in the warehouse named by the 'ALMACEN CENTRO DE DISTRIBUCION'
    ''' parameter, for the company id set in configuration. There is no date argument: it reads
    ''' whatever the saldo rows hold when the query runs.
    ''' </summary>
    Public Function LlenarCelda6() As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String

        ' Only the main distribution warehouse is read here, unlike the movement queries that also
        ' accept the wholesale one. A missing parameter row makes the sum NULL, and the method
        ' returns 0.
        strSQL = "select SUM(stock_fecha) from ALMACENES_SALDOS with(nolock) where IDALMACEN=(SELECT dato from sys_parametro_net with(nolock) where parametro = 'ALMACEN CENTRO DE DISTRIBUCION') and IDEMPRESA=@IdEmpresa"

        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@IdEmpresa", SqlDbType.Int))
        ' The `idempresa` app setting is a string. It is converted to `Int` only when the command
        ' executes, so a value that is not an integer makes the call fail and surface through the
        ' catch below.
        dbcr.Parameters("@IdEmpresa").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")


        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same stock total as `LlenarCelda6`, for the warehouse named by the 'ALMACEN CENTRO DE
    ''' DISTRIBUCION TELAS' parameter and the same configured company.
    ''' </summary>
    Public Function LlenarCelda7() As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String

        ' Only the parameter name differs from `LlenarCelda6`. The `IDEMPRESA` test uses the
        ' configured id, unlike the movement queries, which exclude company '2' by literal.
        strSQL = "select SUM(stock_fecha) " & _
                 "from ALMACENES_SALDOS with(nolock) " & _
                 "where IDALMACEN=(SELECT dato from sys_parametro_net with(nolock) " & _
                 "where parametro = 'ALMACEN CENTRO DE DISTRIBUCION TELAS') and IDEMPRESA=@IdEmpresa"

        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@IdEmpresa", SqlDbType.Int))
        dbcr.Parameters("@IdEmpresa").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")


        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Sums kardex detail quantities of document '005' headers leaving the main distribution
    ''' warehouse. The headers must be tied by `IDREPOSICION` to type '1', '3' or '9' requests from
    ''' channel 1 stores with `FLAG_CORNER='N'`, issued within [inicio, fin], and sent to warehouses
    ''' of sucursal types 1 to 4.
    ''' </summary>
    Public Function Llenar8Boutiques(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String


        ' Here the date range limits the request's `FECHA_EMISION`, not the kardex `FECHA`. A
        ' dispatch posted after fin still counts if its request was issued inside the range.
        ' `CONVERT(DATE, ...)` drops the time part, so every request issued on the fin day is
        ' included.
        strSQL = "select sum(cantidad) from DETALLE_KARDEX a  WITH(NOLOCK) " & _
                "INNER JOIN CABECERA_KARDEX B WITH(NOLOCK) ON A.IDKARDEX=B.IDKARDEX " & _
                "WHERE B.IDREPOSICION IN  (SELECT IDREPOSICION " & _
                "                          FROM [REPOSICIONES_CABECERA] ax WITH (NOLOCK) " & _
                "                          inner join reposiciones_local bx with(nolock) " & _
                "                          on ax.idlocal=bx.idlocal" & _
                "                          WHERE ax.CODIGO_ESTADO not in ('05','15') " & _
                "                          and IDTIPO in ('1','3','9') and FLAG_CORNER='N' " & _
                "                          and ISNULL(IDINTERFACE,1)=1 AND BX.IDCANAL = 1 " & _
                "                          AND CONVERT(DATE,AX.FECHA_EMISION,112) BETWEEN @FechaInicio AND @FechaFinal " & _
                "                          ) AND B.IDALMACEN = (SELECT DATO FROM " & _
                "                          SYS_PARAMETRO_NET WITH(NOLOCK) " & _
                "WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION') " & _
                "AND B.CODIGO_ESTADO<>'05' AND B.CODIGO_DOCUMENTO='005' AND B.IDEMPRESA<>'2' " & _
                "AND B.IDALMACEN_DESTINO IN ( SELECT IDALMACEN FROM M_SUCURSALES WITH (NOLOCK) " & _
                "                             WHERE IDTIPO_SUCURSAL IN ( 1, 2, 3, 4 ) )"


        ' The date parameters are used only inside the request subquery. The kardex headers
        ' themselves have no date bound.
        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin

        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts distinct requests among the document '005' headers selected by the same filters as
    ''' `Llenar8Boutiques`. A request dispatched in several kardex headers counts once.
    ''' </summary>
    Public Function Llenar9Trx(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String


        ' This filter set appears in `Llenar8Boutiques`, `Llenar9Trx` and
        ' `LLenar11TotalCantSolicitada`. The three figures only line up if the copies stay
        ' identical.
        strSQL = "select count(distinct idreposicion) from CABECERA_KARDEX B WITH(NOLOCK) " & _
                "WHERE B.IDREPOSICION IN  (SELECT IDREPOSICION " & _
                "                          FROM [REPOSICIONES_CABECERA] ax WITH (NOLOCK) " & _
                "                          inner join reposiciones_local bx with(nolock) " & _
                "                          on ax.idlocal=bx.idlocal" & _
                "                          WHERE ax.CODIGO_ESTADO not in ('05','15') " & _
                "                          and IDTIPO in ('1','3','9') and FLAG_CORNER='N' " & _
                "                          and ISNULL(IDINTERFACE,1)=1 and BX.IDCANAL = 1 " & _
                "                          AND CONVERT(DATE, AX.FECHA_EMISION,112) BETWEEN @FechaInicio AND @FechaFinal " & _
                "                          ) AND B.IDALMACEN = (SELECT DATO FROM SYS_PARAMETRO_NET  with(nolock) " & _
                "WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION') " & _
                "AND B.CODIGO_ESTADO<>'05' AND B.CODIGO_DOCUMENTO='005' AND B.IDEMPRESA<>'2' " & _
                "AND B.IDALMACEN_DESTINO IN ( SELECT IDALMACEN FROM M_SUCURSALES WITH (NOLOCK) " & _
                "                             WHERE IDTIPO_SUCURSAL IN ( 1, 2, 3, 4 ) )"


        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin

        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns a new `DataTable` with no columns and no rows. The query is not run and the database
    ''' is not touched.
    ''' </summary>
    Public Function LLenar10NSTiempos() As Data.DataTable
        Dim vdt As New Data.DataTable
        Return vdt

    End Function


    ''' <summary>
    ''' Totals the quantity requested in `reposiciones_detalle` for the requests that `Llenar9Trx`
    ''' counts. Each request's requested quantity is taken once, however many kardex headers
    ''' dispatched it.
    ''' </summary>
    Public Function LLenar11TotalCantSolicitada(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String


        ' The derived table has one row per `idreposicion`. The correlated subquery sums that
        ' request's detail lines, and the `GROUP BY` collapses repeated kardex headers. Example:
        ' request 40 with two headers and detail lines of 10 and 5 adds 15, not 30. The correlated
        ' read of `reposiciones_detalle` has no `NOLOCK` hint, unlike the other tables here.
        strSQL = "SELECT SUM(CANTIDAD_SOLICITADA) " & _
                "FROM (select  idreposicion,cantidad_solicitada=(select sum(cantidad) " & _
                "from reposiciones_detalle where idreposicion=b.idreposicion) " & _
                "from CABECERA_KARDEX B WITH(NOLOCK) " & _
                "WHERE B.IDREPOSICION IN  (SELECT IDREPOSICION " & _
                "                          FROM [REPOSICIONES_CABECERA] ax WITH (NOLOCK) " & _
                "                          inner join reposiciones_local bx with(nolock) " & _
                "                          on ax.idlocal=bx.idlocal" & _
                "                          WHERE ax.CODIGO_ESTADO not in ('05','15') " & _
                "                          and IDTIPO in ('1','3','9') and FLAG_CORNER='N' " & _
                "                          and ISNULL(IDINTERFACE,1)=1 and BX.IDCANAL = 1 " & _
                "                          AND CONVERT(DATE, AX.FECHA_EMISION, 112) BETWEEN @FechaInicio AND @FechaFinal " & _
                "                           ) AND B.IDALMACEN = (SELECT DATO FROM " & _
                "                          SYS_PARAMETRO_NET with(nolock) " & _
                "WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION') " & _
                "AND B.CODIGO_ESTADO<>'05' AND B.CODIGO_DOCUMENTO='005' " & _
                "and b.IDEMPRESA<>'2' AND B.IDALMACEN_DESTINO IN ( SELECT IDALMACEN FROM M_SUCURSALES WITH (NOLOCK) " & _
                "                             WHERE IDTIPO_SUCURSAL IN ( 1, 2, 3, 4 ) ) group by idreposicion) AS trf"


        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin

        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                ' If no request qualifies, the outer `SUM` over an empty derived table is NULL,
                ' and the method returns 0.
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sums detail quantities of document '005' headers from the main distribution warehouse for
    ''' type '1', '3' or '9' requests with `FLAG_CORNER='S'` whose `GLOSA` does not contain
    ''' 'MAYORISTA'. The range applies to the kardex header's `FECHA`.
    ''' </summary>
    Public Function Llenar12TDUnidades(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String


        ' Unlike the `FLAG_CORNER='N'` queries, there is no channel, store-type or destination
        ' filter, and the date bounds the kardex `FECHA` rather than the request's issue date. A
        ' request whose `GLOSA` is NULL fails both `LIKE` and `NOT LIKE`, so it falls into neither
        ' this group nor the one in `Llenar16AbiertoUnidades`.
        strSQL = "select sum(cantidad) from DETALLE_KARDEX a  WITH(NOLOCK) " & _
                    "INNER JOIN CABECERA_KARDEX B WITH(NOLOCK) ON A.IDKARDEX=B.IDKARDEX " & _
                    "WHERE B.IDREPOSICION IN  (SELECT IDREPOSICION " & _
                    "                          FROM [REPOSICIONES_CABECERA] ax WITH (NOLOCK) " & _
                    "                          inner join reposiciones_local bx with(nolock) " & _
                    "                          on ax.idlocal=bx.idlocal" & _
                    "                          WHERE ax.CODIGO_ESTADO not in ('05','15') " & _
                    "                          and IDTIPO in ('1','3','9') and FLAG_CORNER='S' and GLOSA not like '%MAYORISTA%' " & _
                    "                          and ISNULL(IDINTERFACE,1)=1 " & _
                    "                          ) AND B.IDALMACEN = (SELECT DATO FROM " & _
                    "                          SYS_PARAMETRO_NET WITH(NOLOCK) " & _
                    "WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION') " & _
                    "AND B.CODIGO_ESTADO<>'05' AND B.CODIGO_DOCUMENTO='005' " & _
                    "and b.IDEMPRESA<>'2' AND B.FECHA BETWEEN @FechaInicio AND @FechaFinal "

        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin

        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts distinct requests behind the rows `Llenar12TDUnidades` sums, with the same corner and
    ''' non-'MAYORISTA' filters and the kardex `FECHA` in [inicio, fin].
    ''' </summary>
    Public Function LLenar13Trx(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String


        ' This query reads `SYS_PARAMETRO_NET` without `NOLOCK`, so only that lookup takes normal
        ' shared locks. The other tables are read as in the companion queries.
        strSQL = "select count(distinct idreposicion) from CABECERA_KARDEX B WITH(NOLOCK) " & _
                "WHERE B.IDREPOSICION IN  (SELECT IDREPOSICION " & _
                "                          FROM [REPOSICIONES_CABECERA] ax WITH (NOLOCK) " & _
                "                          inner join reposiciones_local bx with(nolock) " & _
                "                          on ax.idlocal=bx.idlocal" & _
                "                          WHERE ax.CODIGO_ESTADO not in ('05','15') " & _
                "                         and IDTIPO in ('1','3','9') " & _
                "                          and FLAG_CORNER='S' " & _
                "                          and GLOSA not like '%MAYORISTA%' " & _
                "                          and ISNULL(IDINTERFACE,1)=1 " & _
                "                          ) AND B.IDALMACEN = (SELECT DATO FROM " & _
                "                          SYS_PARAMETRO_NET WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION') " & _
                "AND B.CODIGO_ESTADO<>'05' AND B.CODIGO_DOCUMENTO='005' " & _
                "and b.IDEMPRESA<>'2' AND B.FECHA BETWEEN @FechaInicio  AND  @FechaFinal "

        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin

        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a new, empty `DataTable` without running any query.
    ''' </summary>
    Public Function Llenar14NSTiempos() As Data.DataTable
        Dim vdt As New Data.DataTable
        Return vdt
    End Function

    ''' <summary>
    ''' Totals the requested quantity once per request for the corner, non-'MAYORISTA' group counted
    ''' by `LLenar13Trx`.
    ''' </summary>
    Public Function Llenar15TotalCantSolicitada(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String


        ' The date filter sits on the kardex `FECHA` inside the derived table. A request enters
        ' the total if any of its qualifying headers falls in range, and then its full requested
        ' quantity is added once.
        strSQL = "SELECT SUM(CANTIDAD_SOLICITADA) " & _
                "FROM (select  idreposicion,cantidad_solicitada=(select sum(cantidad) " & _
                "from reposiciones_detalle with (nolock) where idreposicion=b.idreposicion) " & _
                "from CABECERA_KARDEX B WITH(NOLOCK) " & _
                "WHERE B.IDREPOSICION IN  (SELECT IDREPOSICION " & _
                "                          FROM [REPOSICIONES_CABECERA] ax WITH (NOLOCK) " & _
                "                          inner join reposiciones_local bx with (nolock) " & _
                "                          on ax.idlocal=bx.idlocal" & _
                "                          WHERE ax.CODIGO_ESTADO not in ('05','15') " & _
                "                          and IDTIPO in ('1','3','9') " & _
                "                          and FLAG_CORNER='S' " & _
                "                          and GLOSA not like '%MAYORISTA%' " & _
                "                          and ISNULL(IDINTERFACE,1)=1 " & _
                "                          ) AND B.IDALMACEN = (SELECT DATO FROM " & _
                "                          SYS_PARAMETRO_NET with (nolock) " & _
                "WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION') " & _
                "AND B.CODIGO_ESTADO<>'05' AND B.CODIGO_DOCUMENTO='005' " & _
                "and b.IDEMPRESA<>'2' AND B.FECHA BETWEEN @FechaInicio  AND  @FechaFinal group by idreposicion) AS trf"

        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin

        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sums detail quantities of document '005' headers from the wholesale distribution warehouse,
    ''' for corner type '1', '3' or '9' requests whose `GLOSA` contains 'MAYORISTA' and whose store
    ''' has `FORMA_VENTA = 1`, with the kardex `FECHA` in [inicio, fin].
    ''' </summary>
    Public Function Llenar16AbiertoUnidades(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String


        ' Three filters separate this group from `Llenar12TDUnidades`: the `GLOSA` test, the added
        ' `BX.FORMA_VENTA = 1`, and the warehouse lookup by the 'ALMACEN CENTRO DE DISTRIBUCION
        ' MAYORISTA' parameter. `LIKE '%MAYORISTA%'` matches the word anywhere in the text, and
        ' whether letter case matters follows the column's collation.
        strSQL = "select sum(cantidad) from DETALLE_KARDEX a  WITH(NOLOCK) " & _
                    "INNER JOIN CABECERA_KARDEX B WITH(NOLOCK) ON A.IDKARDEX=B.IDKARDEX " & _
                    "WHERE B.IDREPOSICION IN  (SELECT IDREPOSICION " & _
                    "                          FROM [REPOSICIONES_CABECERA] ax WITH (NOLOCK) " & _
                    "                          inner join reposiciones_local bx with(nolock) " & _
                    "                          on ax.idlocal=bx.idlocal" & _
                    "                          WHERE ax.CODIGO_ESTADO not in ('05','15') " & _
                    "                         and IDTIPO in ('1','3','9') " & _
                    "                          and FLAG_CORNER='S' " & _
                    "                          and GLOSA like '%MAYORISTA%' " & _
                    "                          and ISNULL(IDINTERFACE,1)=1 " & _
                "                          and BX.FORMA_VENTA = 1 " & _
                    "                          ) AND B.IDALMACEN = (SELECT DATO FROM " & _
                    "                          SYS_PARAMETRO_NET with (nolock) " & _
                "WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION MAYORISTA') " & _
                    "AND B.CODIGO_ESTADO<>'05' AND B.CODIGO_DOCUMENTO='005' " & _
                    "and b.IDEMPRESA<>'2' AND B.FECHA BETWEEN @FechaInicio  AND  @FechaFinal "

        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin

        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts distinct requests behind the rows `Llenar16AbiertoUnidades` sums, using the same
    ''' wholesale warehouse, `GLOSA`, `FORMA_VENTA` and date filters.
    ''' </summary>
    Public Function Llenar17Trx(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String


        ' The headers are read without the detail join. A qualifying header with no lines still
        ' adds its request here but adds nothing to `Llenar16AbiertoUnidades`.
        strSQL = "select count(distinct idreposicion) from CABECERA_KARDEX B WITH(NOLOCK) " & _
                    "WHERE B.IDREPOSICION IN  (SELECT IDREPOSICION " & _
                    "                          FROM [REPOSICIONES_CABECERA] ax WITH (NOLOCK) " & _
                    "                          inner join reposiciones_local bx with(nolock) " & _
                    "                          on ax.idlocal=bx.idlocal" & _
                    "                          WHERE ax.CODIGO_ESTADO not in ('05','15') " & _
                "                          and IDTIPO in ('1','3','9') " & _
                    "                          and FLAG_CORNER='S' " & _
                    "                          and GLOSA  like '%MAYORISTA%' " & _
                    "                          and ISNULL(IDINTERFACE,1)=1 " & _
                "                          and BX.FORMA_VENTA = 1 " & _
                    "                          ) AND B.IDALMACEN = (SELECT DATO FROM " & _
                    "                          SYS_PARAMETRO_NET with (nolock) " & _
                "WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION MAYORISTA') " & _
                    "AND B.CODIGO_ESTADO<>'05' AND B.CODIGO_DOCUMENTO='005' " & _
                    "and b.IDEMPRESA<>'2' AND B.FECHA BETWEEN @FechaInicio  AND  @FechaFinal  "

        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin

        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a new, empty `DataTable` without running any query.
    ''' </summary>
    Public Function Llenar18NSTiempos() As Data.DataTable
        Dim vdt As New Data.DataTable
        Return vdt
    End Function

    ''' <summary>
    ''' Totals the requested quantity once per request for the wholesale corner group counted by
    ''' `Llenar17Trx`.
    ''' </summary>
    Public Function Llenar19TotalCantSolicitada(ByVal inicio As Date, ByVal fin As Date) As Decimal
        Dim dbo As New SqlDatabase(General.Conexion)
        Dim dbcr As DbCommand
        Dim strSQL As String


        ' This is the same per-request derived table as in `Llenar15TotalCantSolicitada`, with the
        ' wholesale filters. A request with no `reposiciones_detalle` lines gets a NULL
        ' `cantidad_solicitada`, which the outer `SUM` skips.
        strSQL = "SELECT SUM(CANTIDAD_SOLICITADA) " & _
                "FROM (select  idreposicion,cantidad_solicitada=(select sum(cantidad) " & _
                "from reposiciones_detalle with (nolock) where idreposicion=b.idreposicion) " & _
                "from CABECERA_KARDEX B WITH(NOLOCK) " & _
                "WHERE B.IDREPOSICION IN  (SELECT IDREPOSICION " & _
                "                          FROM [REPOSICIONES_CABECERA] ax WITH (NOLOCK) " & _
                "                          inner join reposiciones_local bx with(nolock) " & _
                "                          on ax.idlocal=bx.idlocal" & _
                "                          WHERE ax.CODIGO_ESTADO not in ('05','15') " & _
                "                          and IDTIPO in ('1','3','9') " & _
                "                          and FLAG_CORNER='S' " & _
                "                          and GLOSA like '%MAYORISTA%' " & _
                "                          and ISNULL(IDINTERFACE,1)=1 " & _
                "                          and BX.FORMA_VENTA = 1 " & _
                "                          ) AND B.IDALMACEN = (SELECT DATO FROM " & _
                "                          SYS_PARAMETRO_NET with (nolock) " & _
                "WHERE PARAMETRO='ALMACEN CENTRO DE DISTRIBUCION MAYORISTA') " & _
                "AND B.CODIGO_ESTADO<>'05' AND B.CODIGO_DOCUMENTO='005' " & _
                "and b.IDEMPRESA<>'2' AND B.FECHA BETWEEN @FechaInicio  AND  @FechaFinal group by idreposicion) AS trf"

        dbcr = dbo.GetSqlStringCommand(strSQL)

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaInicio", SqlDbType.DateTime))
        dbcr.Parameters("@FechaInicio").Value = inicio

        dbcr.Parameters.Add(New SqlClient.SqlParameter("@FechaFinal", SqlDbType.DateTime))
        dbcr.Parameters("@FechaFinal").Value = fin

        Try
            dbcr.CommandTimeout = 100000000
            Dim varDato = dbo.ExecuteScalar(dbcr)

            If IsNothing(varDato) Then
                Return 0
            Else
                Return Convert.ToDecimal(IIf(IsDBNull(varDato), 0, varDato))
            End If

        Catch ex As Exception
            ' As in every method here, only the message text of the failure reaches the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
