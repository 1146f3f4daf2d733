Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

Public Class FamiliaFamilia_SUNAT_DAO

    Public Shared Function ListarTodosNuevos(idcategoria As Integer, idlinea() As String, ByVal Flag_SC As Boolean) As System.Data.DataTable
        ' Flag_SC picks the "conexion_central" app setting when True and the local
        ' General.Conexion otherwise. IIf evaluates both arguments, so both are read on every
        ' call.
        Dim oData As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), TelviZo.BusinessEntities.General.Conexion))

        ' The vbTab characters are the only separators between some fragments. Without them
        ' "a.idsegmento_sunat" would run into "where".
        Dim sql As String = vbTab & "Select a.idsegmento_sunat as idcategoria" & vbTab & vbTab & _
                    "      ,a.idfamilia_sunat as idlinea" & vbTab & vbTab & vbTab & _
                    "  ,a.familia_sunat as linea" & vbTab & vbTab & vbTab & _
                    "  ,'' as categoria" & vbTab & vbTab & vbTab & _
                    "  ,a.codigo_estado" & vbTab & vbTab & vbTab & _
                    "  ,Isnull(a.idauditoria, 0)  AS idauditoria" & vbTab & vbTab & vbTab & _
                    "  ,'' as abreviado " & vbTab & vbTab & vbTab & _
                    "  ,comprador = ''" & vbTab & vbTab & vbTab & _
                    "  ,''  AS cuenta_venta " & vbTab & vbTab & vbTab & _
                    "  ,'' AS cuenta_compra " & vbTab & vbTab & vbTab & _
                    "  ,'' AS cuenta_activo " & vbTab & vbTab & vbTab & _
                    "  ,''  AS cuenta_gasto " & vbTab & vbTab & vbTab & _
                    "  ,''  AS cuenta_costo" & vbTab & vbTab & vbTab & _
                    "  ,secuencia_linea=Isnull(a.secuencia_familia, 0), " & vbTab & vbTab & vbTab & _
                    "  secuencia_categoria=Isnull(b.secuencia_segmento, 0)  " & vbTab & vbTab & _
                   "from familia_familia_SUNAT a With(nolock)" & vbTab & vbTab & _
                   "   inner join familia_segmento_sunat b with(nolock) on" & vbTab & vbTab & vbTab & vbTab & _
                            "b.idsegmento_sunat = a.idsegmento_sunat" & vbTab & vbTab & _
                    "where a.idfamilia_sunat is not null "

        ' A value of 0 lists families of every segment.
        If idcategoria <> 0 Then

            ' Convert(int, ...) compares the segment id numerically, so a stored '05' matches 5.
            sql = sql + " AND Convert(int,a.idsegmento_sunat)=" + idcategoria.ToString + " "

        End If

        ' Each requested family id gets its own numbered placeholder. For example, {"A","B"} adds
        ' "IN (@idlinea0,@idlinea1)". A Nothing or empty array adds no family filter, so every
        ' family is listed.
        If idlinea IsNot Nothing AndAlso idlinea.Length > 0 Then
            Dim nombres(idlinea.Length - 1) As String
            For i As Integer = 0 To idlinea.Length - 1
                nombres(i) = "@idlinea" & i.ToString
            Next
            sql = sql + " AND a.idfamilia_sunat IN (" + String.Join(",", nombres) + ") "
        End If

        Dim oComm As System.Data.Common.DbCommand = oData.GetSqlStringCommand(sql)
        ' These names must match the placeholders built above, in the same order. An empty array
        ' runs the loop zero times, which matches the missing IN clause.
        If idlinea IsNot Nothing Then
            For i As Integer = 0 To idlinea.Length - 1
                ' AnsiString sends each id as a varchar value, so the ids are never spliced into
                ' the SQL text.
                oData.AddInParameter(oComm, "@idlinea" & i.ToString, DbType.AnsiString, idlinea(i))
            Next
        End If

        Try
            ' 100,000,000 seconds is about 1,157 days, so in practice there is no time limit.
            oComm.CommandTimeout = 100000000
            ' The query returns a single result set, so the first table holds every row. Its
            ' columns are renamed (idcategoria, idlinea, linea) and padded with blank fields.
            Return oData.ExecuteDataSet(oComm).Tables(0)

        Catch ex As Exception
            ' Callers get a plain Exception with only the message text.
            Throw New Exception(ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' Uses the local connection only. Empty or Nothing lists active families of all segments, and
    ''' a null codigo_estado counts as active.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal IdSegmento_SUNAT As String)
        Dim oData As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        ' The status filter is always present, so the optional segment condition can always start
        ' with AND.
        Dim sql As String = "SELECT IdFamilia_SUNAT,Familia_SUNAT FROM familia_familia_SUNAT  with(nolock) WHERE ISNULL(codigo_estado,'01')='01' "
        If IdSegmento_SUNAT <> "" Then
            sql = sql + " AND IdSegmento_SUNAT=@IdSegmento_SUNAT "
        End If
        ' ORDER BY is appended after the optional condition, because a WHERE term after it would
        ' make the statement invalid.
        sql = sql + "ORDER BY Familia_SUNAT "
        Dim oComm As System.Data.Common.DbCommand = oData.GetSqlStringCommand(sql)
        ' This repeats the test used when building the text, so the parameter is added only when
        ' its placeholder exists.
        If IdSegmento_SUNAT <> "" Then
            oData.AddInParameter(oComm, "@IdSegmento_SUNAT", DbType.AnsiString, IdSegmento_SUNAT)
        End If

        Try
            ' This uses the same effectively unlimited timeout as ListarTodosNuevos.
            oComm.CommandTimeout = 100000000
            ' The function has no declared return type, so callers receive the DataTable typed as
            ' Object.
            Return oData.ExecuteDataSet(oComm).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function
End Class
