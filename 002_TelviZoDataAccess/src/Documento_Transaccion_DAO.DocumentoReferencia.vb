' Three shared lookups read document data by transaction id, each building its own SQL text and
' opening a SqlDatabase on General.Conexion. Two of them return a document label built from the
' type abbreviation, the series and the number, and the third returns a movement amount. Each
' reads every returned row and keeps the last value. A missing row or a null column comes back as
' an empty string, so callers cannot tell these cases apart.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common

Partial Public Class Documento_Transaccion_DAO


    Public Shared Function Obener_Documento_Referencia_de_un_Documento(ByVal iddocumento As Integer) As String
        ' Finds a header that cites iddocumento in idtransaccion_referencia, skipping state '05'.
        ' It returns the abbreviation plus the series and number, each passed through
        ' dbo.formatnum with the masks '000' and '000000'.
        Dim sSQLCommand As String = "SELECT top 1 documento_ref=(e.abreviado +' '+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000')) FROM cabecera_documento a with (nolock) inner join documentos e with (nolock) on a.codigo_documento = e.codigo_documento WHERE a.idtransaccion_referencia='" & iddocumento & "' and a.codigo_estado <> '05' "
        Dim _Database As New SqlDatabase(General.Conexion)
        Dim _Command As DbCommand = _Database.GetSqlStringCommand(sSQLCommand)
        Dim _documentoRef As String = ""

        Try
            _Command.CommandTimeout = 100000000

            Using _DataReader As DbDataReader = _Database.ExecuteReader(_Command)
                If _DataReader.HasRows Then
                    ' With top 1 at most one row arrives, so the loop runs once at most.
                    While _DataReader.Read()
                        ' IIf evaluates both branches, so the column is read twice; a DBNull
                        ' becomes "".
                        _documentoRef = IIf(IsDBNull(_DataReader("documento_ref")) = True, "", _DataReader("documento_ref"))
                    End While
                    ' Returning inside Using still disposes the reader before the value leaves the
                    ' method.
                    Return _documentoRef
                End If
            End Using
            _documentoRef = ""
            Return _documentoRef
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Verificar_Documento_en_Movimiento_documento(ByVal iddocumento As Integer) As String
        ' Reads importe rows for the transaction. An empty result means there were no rows or the
        ' last importe was null.
        Dim sSQLCommand As String = "SELECT a.importe FROM movimiento_documento a with (nolock) WHERE a.idtransaccion='" & iddocumento & "' "
        Dim _Database As New SqlDatabase(General.Conexion)
        Dim _Command As DbCommand = _Database.GetSqlStringCommand(sSQLCommand)
        Dim _DatosDocumento As String = ""

        Try
            _Command.CommandTimeout = 100000000

            Using _DataReader As DbDataReader = _Database.ExecuteReader(_Command)
                If _DataReader.HasRows Then
                    While _DataReader.Read()
                        ' When several movement rows exist, each read overwrites the value, so the
                        ' last row's amount is returned, converted to String.
                        _DatosDocumento = IIf(IsDBNull(_DataReader("importe")) = True, "", _DataReader("importe"))
                    End While
                    Return _DatosDocumento
                End If
            End Using
            _DatosDocumento = ""
            Return _DatosDocumento
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Obener_Documento_Referencia(ByVal idref As Integer) As String
        ' Matches the document's own idtransaccion, without top 1 or a state filter, so the last
        ' matching row wins.
        Dim sSQLCommand As String = "SELECT documento_ref=(e.abreviado +' '+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000')) FROM cabecera_documento a with (nolock) inner join documentos e with (nolock) on a.codigo_documento = e.codigo_documento WHERE a.idtransaccion='" & idref & "' "
        Dim _Database As New SqlDatabase(General.Conexion)
        Dim _Command As DbCommand = _Database.GetSqlStringCommand(sSQLCommand)
        Dim _documentoRef As String = ""

        Try
            _Command.CommandTimeout = 100000000

            Using _DataReader As DbDataReader = _Database.ExecuteReader(_Command)
                If _DataReader.HasRows Then
                    While _DataReader.Read()
                        _documentoRef = IIf(IsDBNull(_DataReader("documento_ref")) = True, "", _DataReader("documento_ref"))
                    End While
                    Return _documentoRef
                End If
            End Using
            _documentoRef = ""
            Return _documentoRef
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
