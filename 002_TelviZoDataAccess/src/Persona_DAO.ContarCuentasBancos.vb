Imports TelviZo.BusinessEntities

Partial Public Class Persona_DAO

#Region " Metodos Publicos "

#Region " Cuentas y Bancos "

    ''' <summary>
    ''' Counts one person's rows in m_personas_cuenta_banco; an empty Filtro counts them all.
    ''' </summary>
    Public Shared Function Contar_Registro_Cuentas_Bancos(ByVal IdPersona As Integer, ByVal Filtro As String) As Integer

        Dim sQuery As String
        Dim cmd As System.Data.Common.DbCommand

        sQuery = "SELECT COUNT(idpersona) FROM m_personas_cuenta_banco WHERE idpersona=" & IdPersona

        ' Filtro is appended verbatim after AND, so it must be a complete SQL condition.
        If Filtro <> "" Then
            sQuery &= " AND " & Filtro
        End If

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sQuery)
        Try
            cmd.CommandTimeout = 100000000
            ' COUNT yields one row even without matches, so this returns zero.
            Return CInt(db.ExecuteScalar(cmd))
        Catch ex As Exception
            ' Callers get a plain Exception carrying only the original message.
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

#End Region

End Class
