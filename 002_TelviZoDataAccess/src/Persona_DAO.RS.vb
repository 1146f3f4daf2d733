Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Persons that arrive as social-network leads (ProcesoPersonasRs): the person created or
''' updated from the lead, and the campaigns of a lead.
''' </summary>
Partial Public Class Persona_DAO

    ''' <summary>
    ''' A natural person created from the lead inside the caller's transaction, identified by its
    ''' document (DNI, the first 15 characters as ProcesoPersonasRs looks it up). Returns the new
    ''' idpersona.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Persona_BE.RsBE, ByVal transaction As IDbTransaction) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT ISNULL(MAX(idpersona),0)+1 FROM m_personas WITH (UPDLOCK, HOLDLOCK)")
        cmd.CommandTimeout = 100000000
        Dim idpersona As Integer = db.ExecuteScalar(cmd, transaction)
        Dim Nombres As String = Trim(If(BE.Nombres, "")).ToUpper()
        Dim Paterno As String = Trim(If(BE.Apellido_Paterno, "")).ToUpper()
        Dim Materno As String = Trim(If(BE.Apellido_Materno, "")).ToUpper()
        cmd = db.GetSqlStringCommand("INSERT INTO m_personas (idpersona,persona,apellido_paterno,apellido_materno,nombres,flag_pnatural,tipo_identidad,numero_identidad," &
                                     "telefono,email1,flag_multiple,flag_enviado,codigo_estado,usuario_creacion,maquina_creacion,fecha_creacion) " &
                                     "VALUES (@idpersona,@persona,@apellido_paterno,@apellido_materno,@nombres,'S','01',@numero_identidad," &
                                     "@telefono,@email1,'N','N','01',@usuario,@maquina,GETDATE())")
        db.AddInParameter(cmd, "@idpersona", DbType.Int32, idpersona)
        db.AddInParameter(cmd, "@persona", DbType.String, Trim(Paterno & " " & Materno & " " & Nombres))
        db.AddInParameter(cmd, "@apellido_paterno", DbType.String, Paterno)
        db.AddInParameter(cmd, "@apellido_materno", DbType.String, Materno)
        db.AddInParameter(cmd, "@nombres", DbType.String, Nombres)
        db.AddInParameter(cmd, "@numero_identidad", DbType.String, Left(Trim(If(BE.Numero_Identidad, "")), 15))
        db.AddInParameter(cmd, "@telefono", DbType.String, If(BE.Telefono, ""))
        db.AddInParameter(cmd, "@email1", DbType.String, If(BE.EMail1, ""))
        db.AddInParameter(cmd, "@usuario", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("usuario_id"), ""))
        db.AddInParameter(cmd, "@maquina", DbType.String, Definiciones.Maquina)
        cmd.CommandTimeout = 100000000
        If db.ExecuteNonQuery(cmd, transaction) <> 1 Then Return 0
        BE.IdPersona = idpersona
        Return idpersona
    End Function

    ''' <summary>
    ''' The lead's phone and e-mail on the existing person BE.IdPersona, inside the caller's
    ''' transaction; an empty value in the lead keeps the stored one.
    ''' </summary>
    Public Shared Function ActualizaPersonaContactoRS(ByVal BE As Persona_BE.RsBE, ByVal transaction As IDbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand("UPDATE m_personas SET telefono=ISNULL(NULLIF(@telefono,''),telefono),email1=ISNULL(NULLIF(@email1,''),email1) WHERE idpersona=@idpersona")
        db.AddInParameter(cmd, "@telefono", DbType.String, If(BE.Telefono, ""))
        db.AddInParameter(cmd, "@email1", DbType.String, If(BE.EMail1, ""))
        db.AddInParameter(cmd, "@idpersona", DbType.Int32, BE.IdPersona)
        cmd.CommandTimeout = 100000000
        Return db.ExecuteNonQuery(cmd, transaction) = 1
    End Function

    ''' <summary>The lead campaigns (m_personas_rs_campania) that meet the condition Filtro.</summary>
    Public Shared Function ListarRsCampania(ByVal Filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT * FROM m_personas_rs_campania WITH (NOLOCK) WHERE " & Filtro)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
