Imports System
Imports System.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports Microsoft.Practices.EnterpriseLibrary
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration

Public Class SeriesDocumento_DAO

    ''' <summary>
    ''' Returns the active ('01') series of a document type. Company and branch come from the
    ''' idempresa and idsucursal application settings, not from parameters, so the result depends on
    ''' the running configuration. The serie column is numero_serie passed through dbo.FormatNum
    ''' with the mask '000'. The raw numero_serie is also returned.
    ''' </summary>
    Public Shared Function listaSeriesPorDocumento(ByVal codigo_documento As String) As DataTable
        Dim strQuery As String = "select dbo.FormatNum(numero_serie,'000') as serie, numero_serie,numero_actual,numero_items from documentos_series with (nolock) where codigo_documento=@codigo_documento and codigo_estado = '01' and idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and idsucursal='" & ConfigurationManager.AppSettings("idsucursal") & "'"

        Dim oDatabase As New SqlDatabase(Conexion)
        Dim oDbCommand As DbCommand = oDatabase.GetSqlStringCommand(strQuery)
        oDatabase.AddInParameter(oDbCommand, "@codigo_documento", DbType.String, codigo_documento)

        Try
            Return oDatabase.ExecuteDataSet(oDbCommand).Tables(0)
        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Reads the current number, item count and transfer flag of one active series. A null flag
    ''' comes back as 'N'. idempresa 0 means the company is taken from the application settings. The
    ''' series number is written into the text, so serie 5 gives numero_serie='5'. The transaction
    ''' belongs to the caller: this method neither commits nor rolls it back.
    ''' </summary>
    Public Shared Function buscaCorrelativoPorDocumentoPorSerie(ByVal codigo_documento As String, ByVal serie As Integer, Optional ByVal idempresa As Integer = 0, Optional ByVal transaction As DbTransaction = Nothing) As DataTable
        ' Inside a transaction the series row is locked until it ends, so two movements of the
        ' same series cannot take the same number.
        Dim strQuery As String = "select numero_actual,numero_items,flag_transferencia_tiendas=isnull(flag_transferencia_tiendas,'N') from documentos_series " & IIf(transaction Is Nothing, "with (nolock)", "with (updlock, holdlock)") & " where codigo_documento=@codigo_documento and numero_serie='" & serie & "' and codigo_estado = '01' and idempresa='" & IIf(idempresa = 0, ConfigurationManager.AppSettings("idempresa"), idempresa) & "' "

        Dim oDatabase As New SqlDatabase(Conexion)
        Dim oDbCommand As DbCommand = oDatabase.GetSqlStringCommand(strQuery)
        oDatabase.AddInParameter(oDbCommand, "@codigo_documento", DbType.String, codigo_documento)

        Try
            ' Runs on the transaction's own connection. The update lock therefore stays until the
            ' caller ends the transaction, and the caller's later update must use that same
            ' transaction.
            If transaction IsNot Nothing Then Return oDatabase.ExecuteDataSet(oDbCommand, transaction).Tables(0)
            Return oDatabase.ExecuteDataSet(oDbCommand).Tables(0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Returns one row for each of four document types: FT counts 067 and takes its series from
    ''' 001, BV uses 068/002, NC uses 069/003, and ND uses 070/004. Total counts documents in the
    ''' last six full calendar months. Promedio is Total/6 rounded to two decimals. Serie Manual is
    ''' the lowest active series of the paired code, or 0 if none exists. Sugerido is
    ''' ceiling(Promedio×0.1), with a floor of 100. Example: 7,000 documents give 1166.67 and then
    ''' 117, while 1,260 give 210.00 and 21, which is raised to 100. The company is fixed at 1 here.
    ''' </summary>
    Public Shared Function PromedioSeries(ByVal idsucursal As Integer) As DataTable

        ' DATEDIFF counts whole months since the base date, and DATEADD turns that count back into
        ' the first day of the current month. Subtracting 6 gives the first day six months
        ' earlier. The window includes that day and excludes the current month.
        Dim strQuery As String = "(SELECT 'FT' AS 'Tipo Doc.', " _
 & "       COUNT(*) as 'Total', " _
 & "       ROUND((CAST(COUNT(*) AS decimal) / 6),2) as 'Promedio', " _
 & "       'Serie Manual' = ISNULL(( " _
 & "                                 SELECT MIN(X1.NUMERO_SERIE) " _
 & "                                   FROM DOCUMENTOS_SERIES X1 WITH (NOLOCK) " _
 & "                                   WHERE X1.CODIGO_DOCUMENTO = '001' " _
 & "                                   AND X1.IDEMPRESA = 1 " _
 & "                                   AND X1.IDSUCURSAL = " & idsucursal _
 & "                                   AND X1.CODIGO_ESTADO = '01' ), " _
 & "                     0 ), " _
 & "       'Sugerido' = CASE WHEN (CEILING((ROUND((CAST(COUNT(*) AS decimal) / 6),2)) * 0.1 )) < 100 THEN 100 ELSE (CEILING((ROUND((CAST(COUNT(*) AS decimal) / 6),2)) * 0.1 )) END " _
 & "  FROM CABECERA_DOCUMENTO WITH (NOLOCK) " _
 & "  WHERE FECHA_DOCUMENTO >= DATEADD([month], DATEDIFF([month], '19000101', GETDATE()) - 6, '19000101') " _
 & "  AND FECHA_DOCUMENTO < DATEADD([month], DATEDIFF([month], '19000101', GETDATE()), '19000101') " _
 & "  AND CODIGO_DOCUMENTO IN ( '067' ) " _
 & "  AND IDSUCURSAL = " & idsucursal & " " _
 & "  AND IDEMPRESA = 1) " _
 & "UNION ALL " _
 & "(SELECT 'BV' AS 'Tipo Doc.', " _
 & "       COUNT(*) as 'Total', " _
 & "       ROUND((CAST(COUNT(*) AS decimal) / 6),2) as 'Promedio', " _
 & "       'Serie Manual' = ISNULL(( " _
 & "                                 SELECT MIN(X1.NUMERO_SERIE) " _
 & "                                   FROM DOCUMENTOS_SERIES X1 WITH (NOLOCK) " _
 & "                                   WHERE X1.CODIGO_DOCUMENTO = '002' " _
 & "                                   AND X1.IDEMPRESA = 1 " _
 & "                                   AND X1.IDSUCURSAL = " & idsucursal _
 & "                                   AND X1.CODIGO_ESTADO = '01' ), " _
 & "                     0 ), " _
 & "       'Sugerido' = CASE WHEN (CEILING((ROUND((CAST(COUNT(*) AS decimal) / 6),2)) * 0.1 )) < 100 THEN 100 ELSE (CEILING((ROUND((CAST(COUNT(*) AS decimal) / 6),2)) * 0.1 )) END " _
 & "  FROM CABECERA_DOCUMENTO WITH (NOLOCK) " _
 & "  WHERE FECHA_DOCUMENTO >= DATEADD([month], DATEDIFF([month], '19000101', GETDATE()) - 6, '19000101') " _
 & "  AND FECHA_DOCUMENTO < DATEADD([month], DATEDIFF([month], '19000101', GETDATE()), '19000101') " _
 & "  AND CODIGO_DOCUMENTO IN ( '068' ) " _
 & "  AND IDSUCURSAL = " & idsucursal & " " _
 & "  AND IDEMPRESA = 1) " _
 & "UNION ALL " _
 & "(SELECT 'NC' AS 'Tipo Doc.', " _
 & "       COUNT(*) as 'Total', " _
 & "       ROUND((CAST(COUNT(*) AS decimal) / 6),2) as 'Promedio', " _
 & "       'Serie Manual' = ISNULL(( " _
 & "                                 SELECT MIN(X1.NUMERO_SERIE) " _
 & "                                   FROM DOCUMENTOS_SERIES X1 WITH (NOLOCK) " _
 & "                                   WHERE X1.CODIGO_DOCUMENTO = '003' " _
 & "                                   AND X1.IDEMPRESA = 1 " _
 & "                                   AND X1.IDSUCURSAL = " & idsucursal _
 & "                                   AND X1.CODIGO_ESTADO = '01' ), " _
 & "                     0 ), " _
 & "       'Sugerido' = CASE WHEN (CEILING((ROUND((CAST(COUNT(*) AS decimal) / 6),2)) * 0.1 )) < 100 THEN 100 ELSE (CEILING((ROUND((CAST(COUNT(*) AS decimal) / 6),2)) * 0.1 )) END " _
 & "  FROM CABECERA_DOCUMENTO WITH (NOLOCK) " _
 & "  WHERE FECHA_DOCUMENTO >= DATEADD([month], DATEDIFF([month], '19000101', GETDATE()) - 6, '19000101') " _
 & "  AND FECHA_DOCUMENTO < DATEADD([month], DATEDIFF([month], '19000101', GETDATE()), '19000101') " _
 & "  AND CODIGO_DOCUMENTO IN ( '069' ) " _
 & "  AND IDSUCURSAL = " & idsucursal & " " _
 & "  AND IDEMPRESA = 1) " _
 & "UNION ALL " _
 & "(SELECT 'ND' AS 'Tipo Doc.', " _
 & "       COUNT(*) as 'Total', " _
 & "       ROUND((CAST(COUNT(*) AS decimal) / 6),2) as 'Promedio', " _
 & "       'Serie Manual' = ISNULL(( " _
 & "                                 SELECT MIN(X1.NUMERO_SERIE) " _
 & "                                   FROM DOCUMENTOS_SERIES X1 WITH (NOLOCK) " _
 & "                                   WHERE X1.CODIGO_DOCUMENTO = '004' " _
 & "                                   AND X1.IDEMPRESA = 1 " _
 & "                                   AND X1.IDSUCURSAL = " & idsucursal _
 & "                                   AND X1.CODIGO_ESTADO = '01' ), " _
 & "                     0 ), " _
 & "       'Sugerido' = CASE WHEN (CEILING((ROUND((CAST(COUNT(*) AS decimal) / 6),2)) * 0.1 )) < 100 THEN 100 ELSE (CEILING((ROUND((CAST(COUNT(*) AS decimal) / 6),2)) * 0.1 )) END " _
 & "  FROM CABECERA_DOCUMENTO WITH (NOLOCK) " _
 & "  WHERE FECHA_DOCUMENTO >= DATEADD([month], DATEDIFF([month], '19000101', GETDATE()) - 6, '19000101') " _
 & "  AND FECHA_DOCUMENTO < DATEADD([month], DATEDIFF([month], '19000101', GETDATE()), '19000101') " _
 & "  AND CODIGO_DOCUMENTO IN ( '070' ) " _
 & "  AND IDSUCURSAL = " & idsucursal & " " _
 & "  AND IDEMPRESA = 1) "

        ' No CommandTimeout is set here, so the provider's default command timeout applies.
        Dim oDatabase As New SqlDatabase(Conexion)
        Dim oDbCommand As DbCommand = oDatabase.GetSqlStringCommand(strQuery)

        Try
            Return oDatabase.ExecuteDataSet(oDbCommand).Tables(0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function
End Class
