Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Document types (documentos): the list and the flags that say what each type is (flag_compra,
''' flag_venta, flag_letra, flag_opago, ...).
''' </summary>
Public Class Documento_DAO

    ''' <summary>Active document types; Filtro, when given, is a further SQL condition.</summary>
    Public Shared Function Listar_Todos(ByVal Filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "SELECT * FROM documentos WITH (nolock) WHERE ISNULL(codigo_estado,'01')='01'"
        If Filtro <> "" Then sql &= " AND " & Filtro
        sql &= " ORDER BY codigo_documento"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>The value of the flag column named Flag for the document type, "N" when empty.</summary>
    Public Shared Function Obtener_Flag(ByVal Codigo_Documento As String, ByVal Flag As String) As String
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT ISNULL(" & Flag & ",'N') FROM documentos WITH (nolock) WHERE codigo_documento=@codigo_documento")
        db.AddInParameter(cmd, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
        Try
            cmd.CommandTimeout = 100000000
            Dim valor As Object = db.ExecuteScalar(cmd)
            Return IIf(valor Is Nothing OrElse IsDBNull(valor), "N", valor)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>The first active document type whose flag column named Flag is "S", "" when none.</summary>
    Public Shared Function Obtener_Codigo_Documento(ByVal Flag As String) As String
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT TOP 1 codigo_documento FROM documentos WITH (nolock) WHERE " & Flag & "=@valor AND ISNULL(codigo_estado,'01')='01' ORDER BY codigo_documento")
        db.AddInParameter(cmd, "@valor", DbType.String, "S")
        Try
            cmd.CommandTimeout = 100000000
            Dim valor As Object = db.ExecuteScalar(cmd)
            Return IIf(valor Is Nothing OrElse IsDBNull(valor), "", valor)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
