Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient


Imports System.Configuration
Imports System.Data.OleDb
Imports TelviZo.Utilitarios
Imports TelviZo.BusinessEntities.General
Partial Public Class Persona_DAO

    ''' <summary>
    ''' Returns one person's delivery locations as a DataTable. A null idalmacen comes back as 0, so
    ''' callers can read that column as a number without checking for DBNull.
    ''' </summary>
    Public Shared Function traerLocales(IdPersona As Integer) As DataTable
        Dim Sql As String = "SELECT  idpersona,idlocal,direccion,horario_entrega,obs_entrega,codigo,nombre_local,isnull(idalmacen,0) as idalmacen from m_personas_locales  WITH (NOLOCK) WHERE idpersona=" & IdPersona
        Dim Db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim DbCommand As System.Data.Common.DbCommand

        DbCommand = Db.GetSqlStringCommand(Sql)


        Try

            ' The same CommandTimeout value, in seconds, is set before each of the four queries in
            ' this part of the class.
            DbCommand.CommandTimeout = 100000000

            ' Only the first table of the DataSet is returned. When nothing matches, the result is
            ' a table with zero rows, not Nothing.
            Return Db.ExecuteDataSet(DbCommand).Tables(0)

        Catch ex As Exception

            ' The new exception carries only the message, so callers lose the original exception
            ' type and stack trace.
            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Counts linked-person rows for the company set in the idempresa appSetting. If
    ''' Numero_Identidad is non-empty, it matches on the joined person's identity number and ignores
    ''' IdPersona. Nothing compares equal to "" in VB, so a null value takes the id branch, as in
    ''' IdPersona 7 giving a.idpersona='7'.
    ''' </summary>
    Public Shared Function Contar_Registro_Vinculada(IdPersona As Integer, Numero_Identidad As String) As Integer
        Dim Sql As String = "SELECT COUNT(a.idpersona) FROM m_personas_vinculadas a  WITH (NOLOCK) LEFT JOIN m_personas b  WITH (NOLOCK) ON a.idpersona=b.idpersona WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND "
        If Numero_Identidad <> "" Then Sql = Sql & "b.numero_identidad=@numero_identidad " Else Sql = Sql & "a.idpersona='" & IdPersona & "' "
        Dim Db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim DbCommand As System.Data.Common.DbCommand

        DbCommand = Db.GetSqlStringCommand(Sql)
        ' The parameter is added under the same test that put @numero_identidad into the SQL text.
        ' Both tests must stay in step, or the query references an undeclared variable.
        If Numero_Identidad <> "" Then Db.AddInParameter(DbCommand, "@numero_identidad", DbType.String, Numero_Identidad)

        Try
            DbCommand.CommandTimeout = 100000000
            ' COUNT always yields one row, so ExecuteScalar gives 0 rather than null when no rows
            ' match.
            Return CInt(Db.ExecuteScalar(DbCommand))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function traerPersonasVinculadas() As DataTable
        ' Unlike in Contar_Registro_Vinculada, idempresa is placed here without quotes, so the
        ' setting's text must be valid as a bare SQL value.
        Dim Sql As String = "SELECT  idpersona from m_personas_vinculadas  WITH (NOLOCK) WHERE idempresa=" & ConfigurationManager.AppSettings("idempresa")
        Dim Db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim DbCommand As System.Data.Common.DbCommand

        DbCommand = Db.GetSqlStringCommand(Sql)


        Try

            DbCommand.CommandTimeout = 100000000

            Return Db.ExecuteDataSet(DbCommand).Tables(0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    Public Shared Function listaRegAsistencia(filtro As String) As DataTable
        Dim Sql As String
        ' An ENTRADA_SALIDA of 'E' is shown as 'ENTRADA', and any other value, including null, as
        ' 'SALIDA'. The horario subquery takes TOP 1 with no ORDER BY.
        Sql = "select " &
        "A.ID, " &
        "a.FECHA," &
        "a.CODIGO_TRABAJADOR, " &
        "p.PERSONA," &
        "ENTRADA_SALIDA = CASE " &
                            "WHEN a.ENTRADA_SALIDA = 'E' THEN 'ENTRADA' " &
                            "ELSE 'SALIDA' " &
                        "END," &
        "a.HORA," &
        "reloj = (select reloj from reloj_marcador with(nolock) where idreloj = a.reloj) ," &
        "a.idauditoria " &
        ",horario=(select horario from m_horarios with(nolock) where codigo_horario=(select top 1 codigo_horario from m_personas_horarios with(nolock) where idpersona=a.idpersona)) " &
        ",sucursal=(select sucursal from m_sucursales ax with(nolock) where ax.idsucursal = a.idsucursal) " &
        " from INGRESO_SALIDA_TRABAJADOR a with(nolock) " &
        " inner JOIN " &
        "M_PERSONAS p with(nolock) " &
        " ON " &
        "a.IDPERSONA = p.IDPERSONA " &
        " left JOIN " &
        "RELOJ_MARCADOR r with(nolock) " &
        " ON " &
        "a.RELOJ = r.IDRELOJ "
        ' filtro is appended raw after WHERE 1 = 1, so it must begin with AND. For example, " AND
        ' p.IDPERSONA = 5" filters by person, and an empty filter returns every record.
        If filtro <> "" Then Sql &= " WHERE 1 = 1 " & filtro & " "
        Dim Db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim DbCommand As System.Data.Common.DbCommand

        DbCommand = Db.GetSqlStringCommand(Sql)
        Try

            DbCommand.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(DbCommand).Tables(0)


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
