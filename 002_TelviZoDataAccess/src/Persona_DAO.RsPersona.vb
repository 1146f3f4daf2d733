' Reads and updates the M_PERSONAS_RS row for one person. The read joins that row with M_PERSONAS
' and M_PERSONAS_RS_CAMPANIA and maps the result into an RsBE through Util.llenaEntidad. The
' update writes the flag, reference, campaign and JSON back inside a transaction. Each method
' builds its own SqlDatabase from BusinessEntities.General.Conexion, so they share no state.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.Utils

Partial Public Class Persona_DAO
#Region "Relaciones Sorteos"
    Public Shared Function traerRsPersonaPorID(ByVal id As String) As TelviZo.BusinessEntities.Persona_BE.RsBE
        Dim BE As New TelviZo.BusinessEntities.Persona_BE.RsBE

        Dim DbCmd As DbCommand
        Dim DB As SqlDatabase
        Dim sQuery As String
        Dim dt As New DataTable
        ' Inner joins return nothing for a person lacking a base or campaign row; a null flag_alta
        ' reads as 'N'.
        sQuery = "select a.idpersona ,b.apellido_paterno ,b.apellido_materno ,b.nombres ,b.persona ,a.fecha_actualizacion ,a.fecha_creacion ,flag_alta=ISNULL(a.flag_alta,'N') ,a.referencia ,a.idcampania ,e.campania ,json from m_personas_rs a with (nolock) inner join m_personas b with (nolock) on b.idpersona=a.idpersona inner join m_personas_rs_campania e with (nolock) on e.idcampania=a.idcampania where a.idpersona=@1"
        DB = New SqlDatabase(BusinessEntities.General.Conexion)
        DbCmd = DB.GetSqlStringCommand(sQuery)

        Try
            DbCmd.CommandTimeout = 100000000
            DbCmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            ' The id arrives as a string but the parameter is Int, so a non-numeric id only fails
            ' when the command executes.
            DbCmd.Parameters("@1").Value = id
            dt = DB.ExecuteDataSet(DbCmd).Tables(0)
            ' Util.llenaEntidad copies the table's columns into BE.
            BE = Util.llenaEntidad(BE, dt)
        Catch ex As Exception
            ' Only the message survives this rethrow; the original exception type and stack trace
            ' are dropped.
            Throw New Exception(ex.Message)
        End Try
        Return BE
    End Function
    Public Shared Function actualizarRsPersona(ByVal BE As BusinessEntities.Persona_BE.RsBE) As Boolean
        Dim Correcto As Boolean
        Dim Consulta As String
        Consulta = ""


        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DbCmd As DbCommand
        Dim DbCon As DbConnection = Nothing
        Dim DbTrans As DbTransaction = Nothing
        Try
            DbCon = DB.CreateConnection
            Try
                DbCon.Open()
                DbTrans = DbCon.BeginTransaction
                Try
                    ' The update time comes from the server clock, not from BE.
                    Consulta = "UPDATE M_PERSONAS_RS SET FECHA_ACTUALIZACION = GETDATE(),"
                    Consulta &= "FLAG_ALTA=@FLAG_ALTA ,"
                    Consulta &= "REFERENCIA=@REFERENCIA ,"
                    Consulta &= "IDCAMPANIA=@IDCAMPANIA ,"
                    Consulta &= "JSON=@JSON "
                    Consulta &= " WHERE IDPERSONA=@IDPERSONA"
                    DbCmd = DB.GetSqlStringCommand(Consulta)
                    DbCmd.CommandTimeout = 100000000
                    DbCmd.Parameters.Add(New SqlClient.SqlParameter("@FLAG_ALTA", SqlDbType.VarChar))
                    ' Null strings are sent as empty strings, so these columns never receive NULL
                    ' from here.
                    DbCmd.Parameters("@FLAG_ALTA").Value = If(BE.Flag_Alta, "")
                    DbCmd.Parameters.Add(New SqlClient.SqlParameter("@REFERENCIA", SqlDbType.VarChar))
                    DbCmd.Parameters("@REFERENCIA").Value = If(BE.Referencia, "")
                    DbCmd.Parameters.Add(New SqlClient.SqlParameter("@IDCAMPANIA", SqlDbType.VarChar))
                    DbCmd.Parameters("@IDCAMPANIA").Value = CStr(BE.IdCampania)
                    DbCmd.Parameters.Add(New SqlClient.SqlParameter("@JSON", SqlDbType.NVarChar))
                    DbCmd.Parameters("@JSON").Value = If(BE.Json, "")
                    DbCmd.Parameters.Add(New SqlClient.SqlParameter("@IDPERSONA", SqlDbType.VarChar))
                    DbCmd.Parameters("@IDPERSONA").Value = CStr(BE.IdPersona)

                    ' Success means exactly one affected row. An unknown id (0 rows) or a
                    ' duplicate IDPERSONA (2 or more rows) rolls back and returns False.
                    Correcto = DB.ExecuteNonQuery(DbCmd, DbTrans) = 1

                    If Correcto Then
                        DbTrans.Commit()
                        Return True
                    Else
                        DbTrans.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' A failed statement is rolled back before the error is rethrown with its
                    ' message only.
                    DbTrans.Rollback()
                    Correcto = False
                    Throw New Exception(ex.Message)
                End Try
            Finally
                ' The connection is disposed on every path, including the early Return after
                ' commit or rollback.
                If Not DbCon Is Nothing Then DbCon.Dispose()
            End Try

        Catch ex As Exception
            ' This also catches failures from Open and BeginTransaction.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region
End Class
