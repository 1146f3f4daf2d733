Imports System.Data.SqlServerCe
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration

Partial Public Class Provision_DAO
    ''' <summary>
    ''' Reads the SRI reference row for one provision and document code into a SriReferenciaBE. If
    ''' several rows match, each pass of the loop overwrites every field, so the last row read wins.
    ''' When nothing matches, a fresh object is returned with Codigo_Documento set to "", which
    ''' callers can test for as "not found".
    ''' </summary>
    Public Shared Function Obtener_Sri_Referencia(ByVal IdProvision As Integer, ByVal Codigo_Documento As String) As TelviZo.BusinessEntities.Provision_BE.SriReferenciaBE
        ' IdProvision is joined into the text as a quoted literal, so SQL Server converts it for
        ' the comparison. The document code is bound as a parameter instead.
        Dim sql As String = "SELECT codigo_documento,establecimiento,punto_emision,numero,autorizacion,idprovision_ref " & _
                                    "FROM cabecera_provision_sri_referencia " & _
                                    "WHERE idprovision='" & IdProvision & "' AND codigo_documento=@codigo_documento"

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        ' A Nothing document code is sent as an empty string, so the query then matches only rows
        ' whose codigo_documento is empty.
        db.AddInParameter(dbCommand, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
        Dim Sri As New TelviZo.BusinessEntities.Provision_BE.SriReferenciaBE

        Try
            ' CommandTimeout is measured in seconds, so this value lets the query run with no
            ' practical limit.
            dbCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    While dr.Read
                        ' IIf evaluates both branches and returns Object. Each assignment relies
                        ' on late-bound conversion to the property's type, so a NULL column
                        ' becomes "" for text fields or 0 for numeric ones.
                        Sri.Codigo_Documento = IIf(IsDBNull(dr.Item("codigo_documento")), "", dr.Item("codigo_documento"))
                        Sri.Establecimiento = IIf(IsDBNull(dr.Item("establecimiento")), 0, dr.Item("establecimiento"))
                        Sri.Punto_Emision = IIf(IsDBNull(dr.Item("punto_emision")), 0, dr.Item("punto_emision"))
                        Sri.Numero = IIf(IsDBNull(dr.Item("numero")), 0, dr.Item("numero"))
                        Sri.Autorizacion = IIf(IsDBNull(dr.Item("autorizacion")), "", dr.Item("autorizacion"))
                        Sri.IdProvision_Ref = IIf(IsDBNull(dr.Item("idprovision_ref")), 0, dr.Item("idprovision_ref"))
                    End While
                    ' Returning inside the Using block still disposes the reader before the method
                    ' exits.
                    Return Sri
                End If
            End Using

            ' Reached only when the query returned no rows.
            Sri.Codigo_Documento = ""
            Return Sri
        Catch ex As Exception
            ' The rethrow is a plain Exception carrying only the message text, so the original
            ' exception type and stack trace do not reach the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same read-and-overwrite pattern for the retention data of a provision. When
    ''' nothing is found, the returned object has Autorizacion set to "".
    ''' </summary>
    Public Shared Function Obtener_Sri_Retencion(ByVal IdProvision As Integer) As TelviZo.BusinessEntities.Provision_BE.SriRetencionBE
        Dim sql As String = "SELECT establecimiento,punto_emision,numero,autorizacion " & _
                                    "FROM cabecera_provision_sri_retenciones " & _
                                    "WHERE idprovision='" & IdProvision & "'"

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        Dim sri As New TelviZo.BusinessEntities.Provision_BE.SriRetencionBE

        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    While dr.Read

                        sri.Establecimiento = IIf(IsDBNull(dr.Item("establecimiento")), 0, dr.Item("establecimiento"))
                        sri.Punto_Emision = IIf(IsDBNull(dr.Item("punto_emision")), 0, dr.Item("punto_emision"))
                        sri.Numero = IIf(IsDBNull(dr.Item("numero")), 0, dr.Item("numero"))
                        sri.Autorizacion = IIf(IsDBNull(dr.Item("autorizacion")), "", dr.Item("autorizacion"))

                    End While
                    Return sri
                End If
            End Using

            sri.Autorizacion = ""
            Return sri
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Obener_Id_Provision(ByVal Tipo_Persona As Integer, ByVal IdPersona As Integer, ByVal Codigo_Documento As String, ByVal Documento As String, ByVal Filtro As String) As Integer
        Dim sql As String = "SELECT TOP 1 a.idprovision " & _
                            "FROM cabecera_provision a " & _
                            "LEFT JOIN documentos b ON a.codigo_documento=b.codigo_documento " & _
                            "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

        If Tipo_Persona > 0 Then sql += "AND a.tipo_persona='" & Tipo_Persona & "' "
        If IdPersona > 0 Then sql += "AND a.idpersona='" & IdPersona & "' "
        ' In VB a Nothing string compares equal to "", so Nothing also skips this filter and its
        ' parameter.
        If Codigo_Documento <> "" Then sql += "AND a.codigo_documento=@codigo_documento "
        If Documento <> "" Then sql += "AND a.documento=@documento "
        ' Filtro is appended verbatim and must be a complete SQL condition. It may refer to alias
        ' a (cabecera_provision) or alias b (documentos).
        If Filtro <> "" Then sql += "AND " & Filtro & " "
        sql += "ORDER BY a.idprovision DESC"

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        ' Parameters are added under exactly the same conditions as their placeholders, so every
        ' placeholder in the text has a matching value.
        If Codigo_Documento <> "" Then db.AddInParameter(dbCommand, "@codigo_documento", DbType.String, Codigo_Documento)
        If Documento <> "" Then db.AddInParameter(dbCommand, "@documento", DbType.String, Documento)
        Dim Idprovision As Integer = 0

        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    ' Because of TOP 1, this loop runs at most once.
                    While dr.Read
                        Idprovision = IIf(IsDBNull(dr.Item("idprovision")), 0, dr.Item("idprovision"))
                    End While
                    Return Idprovision
                End If
            End Using

            Idprovision = 0
            Return Idprovision
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Finds the newest provision whose retention document matches the given establishment,
    ''' emission point, number and authorization. A zero or empty argument drops its filter. Because
    ''' the WHERE clause tests columns of b, retention rows that have no provision header are
    ''' excluded despite the LEFT JOIN. Provisions with codigo_estado '05' are skipped. Returns 0
    ''' when no row qualifies.
    ''' </summary>
    Public Shared Function Obener_Id_Provision_Retencion(ByVal Establecimiento As Integer, ByVal Punto_Emision As Integer, ByVal Numero As Integer, ByVal Autorizacion As String) As Integer
        Dim sql As String = "SELECT TOP 1 a.idprovision " & _
                            "FROM cabecera_provision_sri_retenciones a " & _
                            "LEFT JOIN cabecera_provision b ON a.idprovision=b.idprovision " & _
                            "WHERE b.codigo_estado<>'05' AND b.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

        If Establecimiento > 0 Then sql += "AND a.establecimiento='" & Establecimiento & "' "
        If Punto_Emision > 0 Then sql += "AND a.punto_emision='" & Punto_Emision & "' "
        If Numero > 0 Then sql += "AND a.numero='" & Numero & "' "
        If Autorizacion <> "" Then sql += "AND a.autorizacion=@autorizacion "
        sql += "ORDER BY a.idprovision DESC"

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        If Autorizacion <> "" Then db.AddInParameter(dbCommand, "@autorizacion", DbType.String, Autorizacion)
        Dim Idprovision As Integer = 0

        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    While dr.Read
                        Idprovision = IIf(IsDBNull(dr.Item("idprovision")), 0, dr.Item("idprovision"))
                    End While
                    Return Idprovision
                End If
            End Using

            Idprovision = 0
            Return Idprovision
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds up the absolute value of total over all rows of the named table for the provision, so
    ''' negative amounts count as positive: rows of 10 and -4 give 14. Tabla is inserted as the
    ''' table name and must have idprovision and total columns.
    ''' </summary>
    Public Shared Function Obener_Total(ByVal IdProvision As Integer, ByVal Tabla As String) As Decimal
        Dim sql As String = "SELECT SUM(ABS(total)) AS total " & _
                            "FROM " & Tabla & " WHERE idprovision='" & IdProvision & "'"
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        Dim total As Decimal

        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
                ' SUM over no rows still yields one row holding NULL, so this branch runs even
                ' with no matches, and the NULL maps to 0.
                If dr.HasRows Then
                    While dr.Read
                        ' 0.0 is a Double, but IIf returns Object, and the value is then converted
                        ' to Decimal on assignment.
                        total = IIf(IsDBNull(dr.Item("total")), 0.0, dr.Item("total"))
                    End While
                    Return total
                End If
            End Using

            total = 0
            Return total
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Takes the detail line with the highest secuencia and returns its code by priority. It uses
    ''' partida if that is non-empty, otherwise codigo_concepto as text if non-zero, otherwise
    ''' cuenta. For example, partida '' and codigo_concepto 12 give "12". Returns "" when the
    ''' provision has no detail lines.
    ''' </summary>
    Public Shared Function Obener_Codigo_Top(ByVal IdProvision As Integer) As String
        Dim sql As String = "SELECT TOP 1 codigo=CASE WHEN ISNULL(partida,'')='' THEN CASE WHEN ISNULL(codigo_concepto,0)=0 THEN ISNULL(cuenta,'') ELSE CAST(codigo_concepto AS VARCHAR) END ELSE partida END " & _
                            "FROM detalle_provision a " & _
                            "WHERE idprovision='" & IdProvision & "' ORDER BY secuencia DESC"

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        Dim codigo As String = ""

        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    While dr.Read
                        codigo = IIf(IsDBNull(dr.Item("codigo")), "", dr.Item("codigo"))
                    End While
                    Return codigo
                End If
            End Using

            codigo = ""
            Return codigo
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same CASE order as Obener_Codigo_Top, so for the same IdProvision it names the
    ''' column that supplied that code: 'PARTIDA', 'CONCEPTO' or 'CUENTA'.
    ''' </summary>
    Public Shared Function Obener_Tipo_Top(ByVal IdProvision As Integer) As String
        Dim sql As String = "SELECT TOP 1 tipo=CASE WHEN ISNULL(partida,'')='' THEN CASE WHEN ISNULL(codigo_concepto,0)=0 THEN 'CUENTA' ELSE 'CONCEPTO' END ELSE 'PARTIDA' END " & _
                            "FROM detalle_provision a " & _
                            "WHERE idprovision='" & IdProvision & "' ORDER BY secuencia DESC"

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        Dim tipo As String = ""

        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    While dr.Read
                        ' The CASE always yields a value for an existing row, so the "" fallback
                        ' matters only when no detail line exists.
                        tipo = IIf(IsDBNull(dr.Item("tipo")), "", dr.Item("tipo"))
                    End While
                    Return tipo
                End If
            End Using

            tipo = ""
            Return tipo
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
