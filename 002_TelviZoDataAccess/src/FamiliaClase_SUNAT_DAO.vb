' Reads the SUNAT product classification (segment, family, class) from SQL Server and returns it
' as DataTables. Each shared function builds its SQL text, opens an Enterprise Library SqlDatabase
' on a connection string, runs ExecuteDataSet and returns the first table. The functions share no
' state and can be called in any order.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Public Class FamiliaClase_SUNAT_DAO


    Public Shared Function ListarTodosNuevo(idcategoria As Integer, idlinea As Integer, ByVal Flag_SC As Boolean) As System.Data.DataTable
        ' Flag_SC selects the connection string: True uses the "conexion_central" app setting,
        ' False uses General.Conexion.
        Dim oData As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), TelviZo.BusinessEntities.General.Conexion))
        ' Aliases map segment, family and class to the category, line and subline column names.
        ' Empty-string columns are placeholders for fields that SUNAT classes do not carry.
        ' WITH(nolock) reads without taking shared locks, so uncommitted rows may appear.
        Dim sql As String = "SELECT c.idsegmento_sunat       AS idcategoria," & _
                                    "        a.idfamilia_sunat        AS idlinea," & _
                                    "        a.idclase_sunat          AS idsublinea," & _
                                    "        a.clase_sunat            AS sublinea," & _
                                    "        a.codigo_estado," & _
                                    "        Isnull(a.idauditoria, 0) AS idauditoria," & _
                                    "        ''                       AS abreviado," & _
                                    "        c.segmento_sunat         AS categoria," & _
                                    "        b.familia_sunat          AS linea," & _
                                    "        comprador=''," & _
                                    "        ''                       AS cuenta_venta," & _
                                    "        ''                       AS cuenta_compra," & _
                                    "        ''                       AS cuenta_activo," & _
                                    "        ''                       AS cuenta_gasto," & _
                                    "        ''                       AS cuenta_costo," & _
                                    "        a.secuencia_clase        AS secuencia_sublinea," & _
                                    "        secuencia_segmento       AS secuencia_categoria," & _
                                    "        secuencia_familia        AS secuencia_linea" & _
                                    " FROM   familia_clase_sunat a WITH(nolock)" & _
                                    "        INNER JOIN familia_familia_sunat b WITH(nolock)" & _
                                    "                ON b.idfamilia_sunat = a.idfamilia_sunat" & _
                                    "        INNER JOIN familia_segmento_sunat c WITH(nolock)" & _
                                    "                ON c.idsegmento_sunat = b.idsegmento_sunat "
        ' The filter applies only when both ids are nonzero. For example, idcategoria 5 with
        ' idlinea 0 adds no WHERE clause and returns every class.
        If idcategoria <> 0 And idlinea <> 0 Then
            sql = sql + " WHERE a.idsegmento_sunat='" + idcategoria.ToString + "'" & _
                                     " AND a.idfamilia_sunat='" & idlinea.ToString & "'"
        End If

        Dim oComm As System.Data.Common.DbCommand = oData.GetSqlStringCommand(sql)

        Try
            oComm.CommandTimeout = 100000000
            Return oData.ExecuteDataSet(oComm).Tables(0)

        Catch ex As Exception
            ' Only the message is carried over, so the original exception type and stack trace are
            ' lost to callers.
            Throw New Exception(ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' No return type is declared, so the result is typed Object, though it holds a DataTable. Rows
    ''' are active classes, where a NULL codigo_estado counts as '01', sorted by name.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal IdFamilia_SUNAT As String)
        Dim oData As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim sql As String = "SELECT IdClase_SUNAT,Clase_SUNAT FROM familia_clase_sunat WHERE ISNULL(codigo_estado,'01')='01' "
        ' In VB, Nothing <> "" is False, so a Nothing id behaves like "" and returns classes from
        ' all families.
        If IdFamilia_SUNAT <> "" Then
            sql = sql + " and idfamilia_sunat=@idfamilia_sunat "
        End If
        sql = sql + "ORDER BY Clase_SUNAT"
        Dim oComm As System.Data.Common.DbCommand = oData.GetSqlStringCommand(sql)
        ' This check must match the one above, so the @idfamilia_sunat placeholder is present
        ' exactly when its value is supplied.
        If IdFamilia_SUNAT <> "" Then
            oData.AddInParameter(oComm, "@idfamilia_sunat", DbType.AnsiString, IdFamilia_SUNAT)
        End If

        Try
            oComm.CommandTimeout = 100000000
            Return oData.ExecuteDataSet(oComm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function
End Class
