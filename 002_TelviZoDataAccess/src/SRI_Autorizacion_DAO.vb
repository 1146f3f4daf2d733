' Reads and writes rows of the sri_autorizaciones table through Enterprise Library's SqlDatabase,
' each shared method building its own database object from General.Conexion and its own SQL text.
' Most lookups filter on document code, identity type and identity number, usually together with
' the authorization, and return a DataTable, a count, a filled SRI_Autorizacion_BE or a single
' column value. The insert and update paths first reuse or obtain an audit id from Auditoria_DAO,
' record a movement, then run one statement and succeed only when exactly one row is affected. Two
' of them own their connection and transaction, while the numero_actual update runs inside a
' transaction the caller supplies and never ends it.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports System.Data.Common

''' <summary>
''' Has no fields, so nothing is shared between calls and every method opens fresh database objects.
''' </summary>
Public Class SRI_Autorizacion_DAO
    ''' <summary>
    ''' Returns the first table of the result with the joined document name, identity name and
    ''' branch name. The LEFT JOINs keep authorizations whose codes or branch have no match, leaving
    ''' those joined columns null. The branch name is aliased as referencia, so the stored
    ''' referencia column is not part of this result.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Flag_Empresa As Boolean) As DataTable
        Dim sql As String = "SELECT a.codigo_documento,a.tipo_identidad,a.numero_identidad,a.autorizacion,a.establecimiento,a.punto_emision,a.desde,a.hasta,a.numero_actual,a.idauditoria,d.sucursal as referencia," & _
                            "b.documento,c.identidad " & _
                            "FROM sri_autorizaciones a " & _
                            "LEFT JOIN documentos b ON a.codigo_documento=b.codigo_documento " & _
                            "LEFT JOIN m_tipoidentidad c ON a.tipo_identidad=c.tipo_identidad " & _
                            "left join m_sucursales d on d.idsucursal = a.idsucursal " & _
                            "WHERE "
        ' The text already ends in WHERE, so one of the two branches must always append a
        ' condition. True keeps only rows with identity type '01' and the ruc_empresa number;
        ' False keeps every row whose number differs, whatever its identity type.
        If Flag_Empresa Then
            sql += "a.tipo_identidad='01' AND a.numero_identidad=@ruc_empresa"
        Else
            sql += "a.numero_identidad<>@ruc_empresa"
        End If
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        ' Both branches bind the same @ruc_empresa parameter, so the comparison value always comes
        ' from the ruc_empresa key in the application's appSettings, read on each call.
        db.AddInParameter(cmd, "@ruc_empresa", DbType.String, ConfigurationManager.AppSettings("ruc_empresa"))
        Try
            ' CommandTimeout is in seconds; the same large value is set before every command in
            ' this class.
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message, without
            ' its type or an inner exception; every method in this class wraps errors this way.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts rows matching all four key columns. COUNT always yields exactly one row, so
    ''' ExecuteScalar gives 0 rather than Nothing when nothing matches, and the Object result is
    ''' converted to Integer on return.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Documento As String, ByVal Tipo_Identidad As String, ByVal Numero_Identidad As String, ByVal Autorizacion As String) As Integer
        Dim sql As String = "SELECT COUNT(autorizacion) FROM sri_autorizaciones " & _
                            "WHERE codigo_documento=@codigo_documento AND tipo_identidad=@tipo_identidad " & _
                            "AND numero_identidad=@numero_identidad AND autorizacion=@autorizacion"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_documento", DbType.String, Codigo_Documento)
        db.AddInParameter(cmd, "@tipo_identidad", DbType.String, Tipo_Identidad)
        db.AddInParameter(cmd, "@numero_identidad", DbType.String, Numero_Identidad)
        db.AddInParameter(cmd, "@autorizacion", DbType.String, Autorizacion)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one authorization inside a transaction opened here. When BE.IdAuditoria is 0 a new
    ''' audit id is requested first and written into BE.IdAuditoria. Returns True only after the
    ''' audit movement call with the value 1 succeeds and the INSERT affects exactly one row; every
    ''' other outcome rolls back and returns False, and an exception rolls back and rethrows.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As SRI_Autorizacion_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                ' This transaction is handed to both Auditoria_DAO calls and to the INSERT, and
                ' each path below calls either Commit or Rollback on it exactly once.
                Dim transaction As DbTransaction = cn.BeginTransaction()
                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("SRI_AUTORIZACIONES", transaction)
                    ' A zero or negative id from Auditoria_DAO.Nuevo skips the insert and reaches
                    ' the rollback below.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Autorizacion, transaction) Then
                            ' Only the four key columns and referencia are bound as parameters;
                            ' the other values are written into the text, each quoted except
                            ' idsucursal. Dates are cut to their date part and formatted by
                            ' Definiciones.MiFecha. IdPlantilla 0 becomes the literal NULL, so
                            ' IdPlantilla 0 with IdSucursal 3 ends the VALUES list with NULL,3.
                            sql = "INSERT INTO sri_autorizaciones " & _
                                  "(codigo_documento,tipo_identidad,numero_identidad,autorizacion,establecimiento,punto_emision,desde,hasta,fecha_emision,fecha_caducidad,idauditoria,numero_actual,referencia,idplantilla,idsucursal) " & _
                                  "VALUES " & _
                                  "(@codigo_documento,@tipo_identidad," & _
                                  "@numero_identidad,@autorizacion," & _
                                  "'" & BE.Establecimiento & "','" & BE.Punto_Emision & "'," & _
                                  "'" & BE.Desde & "','" & BE.Hasta & "','" & Definiciones.MiFecha(BE.Fecha_Emision.Date) & "'," & _
                                  "'" & Definiciones.MiFecha(BE.Fecha_Caducidad.Date) & "','" & BE.IdAuditoria & "'," & _
                                  "'" & BE.Numero_Actual & "',@referencia," & _
                                  "" & IIf(BE.IdPlantilla = 0, "NULL", "'" & BE.IdPlantilla & "'") & "," & BE.IdSucursal & ") "
                            cmd = db.GetSqlStringCommand(sql)
                            db.AddInParameter(cmd, "@codigo_documento", DbType.String, BE.Codigo_Documento)
                            db.AddInParameter(cmd, "@tipo_identidad", DbType.String, BE.Tipo_Identidad)
                            db.AddInParameter(cmd, "@numero_identidad", DbType.String, BE.Numero_Identidad)
                            db.AddInParameter(cmd, "@autorizacion", DbType.String, BE.Autorizacion)
                            db.AddInParameter(cmd, "@referencia", DbType.String, BE.Referencia)
                            cmd.CommandTimeout = 100000000
                            ' A row count other than 1 leaves the transaction open here and falls
                            ' through to the rollback.
                            If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                                transaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolls back before rethrowing; the outer Catch then wraps the message a
                    ' second time.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one authorization into a new SRI_Autorizacion_BE. An empty Autorizacion drops that
    ''' filter, so several rows can match; the loop overwrites the same object for each row and the
    ''' last row read wins. Null text columns become "", null numbers 0, null dates Nothing.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Documento As String, ByVal Tipo_Identidad As String, ByVal Numero_Identidad As String, ByVal Autorizacion As String) As SRI_Autorizacion_BE
        Dim sql As String = "SELECT codigo_documento,tipo_identidad,numero_identidad,autorizacion,establecimiento,punto_emision,desde,hasta,fecha_emision,fecha_caducidad,idauditoria,numero_actual,referencia,idplantilla,idsucursal " & _
                            "FROM sri_autorizaciones WHERE codigo_documento=@codigo_documento AND tipo_identidad=@tipo_identidad " & _
                            "AND numero_identidad=@numero_identidad "
        ' The condition and its parameter are added under the same test, so the SQL text and the
        ' parameter list always agree.
        If Autorizacion <> "" Then
            sql += "AND autorizacion=@autorizacion"
        End If
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_documento", DbType.String, Codigo_Documento)
        db.AddInParameter(cmd, "@tipo_identidad", DbType.String, Tipo_Identidad)
        db.AddInParameter(cmd, "@numero_identidad", DbType.String, Numero_Identidad)
        If Autorizacion <> "" Then
            db.AddInParameter(cmd, "@autorizacion", DbType.String, Autorizacion)
        End If
        Dim BE As New SRI_Autorizacion_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                ' With no rows, control skips to the end and returns an object whose Autorizacion
                ' is empty and whose other fields keep their initial values.
                If dr.HasRows Then
                    While dr.Read
                        BE.Codigo_Documento = IIf(IsDBNull(dr("codigo_documento")), "", dr("codigo_documento"))
                        BE.Tipo_Identidad = IIf(IsDBNull(dr("tipo_identidad")), "", dr("tipo_identidad"))
                        BE.Numero_Identidad = IIf(IsDBNull(dr("numero_identidad")), "", dr("numero_identidad"))
                        BE.Autorizacion = IIf(IsDBNull(dr("autorizacion")), "", dr("autorizacion"))
                        BE.Establecimiento = IIf(IsDBNull(dr("establecimiento")), 0, dr("establecimiento"))
                        BE.Punto_Emision = IIf(IsDBNull(dr("punto_emision")), 0, dr("punto_emision"))
                        BE.Desde = IIf(IsDBNull(dr("desde")), 0, dr("desde"))
                        BE.Hasta = IIf(IsDBNull(dr("hasta")), 0, dr("hasta"))
                        ' IIf returns Object, so Nothing here converts to the Date type's default
                        ' value when assigned.
                        BE.Fecha_Emision = IIf(IsDBNull(dr("fecha_emision")), Nothing, dr("fecha_emision"))
                        BE.Fecha_Caducidad = IIf(IsDBNull(dr("fecha_caducidad")), Nothing, dr("fecha_caducidad"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Numero_Actual = IIf(IsDBNull(dr("numero_actual")), 0, dr("numero_actual"))
                        BE.Referencia = IIf(IsDBNull(dr("referencia")), "", dr("referencia"))
                        BE.IdPlantilla = IIf(IsDBNull(dr("idplantilla")), 0, dr("idplantilla"))
                        BE.IdSucursal = IIf(IsDBNull(dr("idsucursal")), 0, dr("idsucursal"))
                    End While
                    Return BE
                End If
            End Using
            ' Reached only when no row matched.
            BE.Autorizacion = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Finds the authorization whose desde to hasta range contains Numero for the given
    ''' establishment and emission point; for example Numero 150 selects a row with desde 101 and
    ''' hasta 200. These three integers are quoted into the text while the other keys are
    ''' parameters. If several ranges contain the number the last row read is returned, and no match
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function Obtener_Autorizacion(ByVal Codigo_Documento As String, ByVal Tipo_Identidad As String, ByVal Numero_Identidad As String, ByVal Establecimiento As Integer, ByVal Punto_Emision As Integer, ByVal Numero As Integer) As String
        Dim sql As String = "SELECT autorizacion FROM sri_autorizaciones WHERE codigo_documento=@codigo_documento AND tipo_identidad=@tipo_identidad " & _
                            "AND numero_identidad=@numero_identidad " & _
                            "AND establecimiento='" & Establecimiento & "' AND punto_emision='" & Punto_Emision & "' " & _
                            "AND '" & Numero & "'>=desde AND '" & Numero & "'<=hasta"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_documento", DbType.String, Codigo_Documento)
        db.AddInParameter(cmd, "@tipo_identidad", DbType.String, Tipo_Identidad)
        db.AddInParameter(cmd, "@numero_identidad", DbType.String, Numero_Identidad)
        Dim Cadena As String = ""
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read
                        Cadena = IIf(IsDBNull(dr("autorizacion")), "", dr("autorizacion"))
                    End While
                    Return Cadena
                End If
            End Using
            Cadena = ""
            Return Cadena
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the idauditoria of the row matching all four key columns; 0 comes back both when no
    ''' row matches and when the column is null. With duplicate rows the last one read is kept.
    ''' </summary>
    Public Shared Function Obtener_IdAuditoria(ByVal Codigo_Documento As String, ByVal Tipo_Identidad As String, ByVal Numero_Identidad As String, ByVal Autorizacion As String) As Integer
        Dim sql As String = "SELECT idauditoria FROM sri_autorizaciones " & _
                            "WHERE codigo_documento=@codigo_documento AND tipo_identidad=@tipo_identidad " & _
                            "AND numero_identidad=@numero_identidad AND autorizacion=@autorizacion"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_documento", DbType.String, Codigo_Documento)
        db.AddInParameter(cmd, "@tipo_identidad", DbType.String, Tipo_Identidad)
        db.AddInParameter(cmd, "@numero_identidad", DbType.String, Numero_Identidad)
        db.AddInParameter(cmd, "@autorizacion", DbType.String, Autorizacion)
        Dim Id As Integer = 0
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read
                        Id = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                    End While
                    Return Id
                End If
            End Using
            Id = 0
            Return Id
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the archivo column of the plantillas row linked through idplantilla. Because the
    ''' join is LEFT, an authorization without a template still yields a row with a null archivo,
    ''' which becomes an empty string exactly as a missing authorization does.
    ''' </summary>
    Public Shared Function Obtener_Archivo(ByVal Codigo_Documento As String, ByVal Tipo_Identidad As String, ByVal Numero_Identidad As String, ByVal Autorizacion As String) As String
        Dim sql As String = "SELECT b.archivo FROM sri_autorizaciones a LEFT JOIN plantillas b ON a.idplantilla=b.idplantilla " & _
                            "WHERE a.codigo_documento=@codigo_documento AND a.tipo_identidad=@tipo_identidad " & _
                            "AND a.numero_identidad=@numero_identidad AND a.autorizacion=@autorizacion"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_documento", DbType.String, Codigo_Documento)
        db.AddInParameter(cmd, "@tipo_identidad", DbType.String, Tipo_Identidad)
        db.AddInParameter(cmd, "@numero_identidad", DbType.String, Numero_Identidad)
        db.AddInParameter(cmd, "@autorizacion", DbType.String, Autorizacion)
        Dim Cadena As String = ""
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read
                        Cadena = IIf(IsDBNull(dr("archivo")), "", dr("archivo"))
                    End While
                    Return Cadena
                End If
            End Using
            Cadena = ""
            Return Cadena
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the row found by the four key columns, which are never changed here, nor is
    ''' numero_actual. Uses the same audit sequence as Nuevo but passes the value 2 to the movement
    ''' call. A key that matches no row affects 0 rows, so the transaction rolls back and False is
    ''' returned.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As SRI_Autorizacion_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim transaction As DbTransaction = cn.BeginTransaction()
                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("SRI_AUTORIZACIONES", transaction)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Autorizacion, transaction) Then
                            ' Values are formatted as in Nuevo: dates through
                            ' Definiciones.MiFecha, idplantilla 0 as NULL and idsucursal unquoted.
                            sql = "UPDATE sri_autorizaciones SET establecimiento='" & BE.Establecimiento & "'," & _
                                    "punto_emision='" & BE.Punto_Emision & "'," & _
                                    "desde='" & BE.Desde & "'," & _
                                    "hasta='" & BE.Hasta & "'," & _
                                    "fecha_emision='" & Definiciones.MiFecha(BE.Fecha_Emision.Date) & "'," & _
                                    "fecha_caducidad='" & Definiciones.MiFecha(BE.Fecha_Caducidad.Date) & "'," & _
                                    "idauditoria='" & BE.IdAuditoria & "'," & _
                                    "referencia=@referencia," & _
                                    "idplantilla=" & IIf(BE.IdPlantilla = 0, "NULL", "'" & BE.IdPlantilla & "'") & ", " & _
                                    "idsucursal=" & BE.IdSucursal & " " & _
                                  "WHERE codigo_documento=@codigo_documento AND tipo_identidad=@tipo_identidad AND " & _
                                  "numero_identidad=@numero_identidad AND autorizacion=@autorizacion"
                            cmd = db.GetSqlStringCommand(sql)
                            db.AddInParameter(cmd, "@referencia", DbType.String, BE.Referencia)
                            db.AddInParameter(cmd, "@codigo_documento", DbType.String, BE.Codigo_Documento)
                            db.AddInParameter(cmd, "@tipo_identidad", DbType.String, BE.Tipo_Identidad)
                            db.AddInParameter(cmd, "@numero_identidad", DbType.String, BE.Numero_Identidad)
                            db.AddInParameter(cmd, "@autorizacion", DbType.String, BE.Autorizacion)
                            cmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                                transaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates numero_actual and idauditoria for one authorization inside the caller's transaction.
    ''' This method never commits or rolls back, so the caller must end the transaction after
    ''' reading the Boolean; on False, whatever the audit calls already did is still pending in that
    ''' transaction.
    ''' </summary>
    Public Shared Function Actualiza_Numero_Actual(ByVal Codigo_Documento As String, ByVal Tipo_Identidad As String, ByVal Numero_Identidad As String, ByVal Autorizacion As String, ByVal Numero_Actual As Integer, ByVal IdAuditoria As Integer, ByVal transaction As DbTransaction) As Boolean
        ' db only builds the command here; ExecuteNonQuery with a transaction runs it on that
        ' transaction's connection.
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String
        Try
            ' IdAuditoria is passed ByVal, so an audit id created here is used for this update but
            ' is not returned to the caller.
            If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("SRI_AUTORIZACIONES", transaction)
            If IdAuditoria > 0 Then
                ' Records a fixed description instead of the authorization number, with the same
                ' value 2 as Actualiza.
                If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 2, "MODIFICACION DEL NUMERO ACTUAL", transaction) Then
                    sql = "UPDATE sri_autorizaciones SET numero_actual='" & Numero_Actual & "',idauditoria='" & IdAuditoria & "' " & _
                          "WHERE codigo_documento=@codigo_documento AND tipo_identidad=@tipo_identidad AND " & _
                          "numero_identidad=@numero_identidad AND autorizacion=@autorizacion"
                    cmd = db.GetSqlStringCommand(sql)
                    db.AddInParameter(cmd, "@codigo_documento", DbType.String, Codigo_Documento)
                    db.AddInParameter(cmd, "@tipo_identidad", DbType.String, Tipo_Identidad)
                    db.AddInParameter(cmd, "@numero_identidad", DbType.String, Numero_Identidad)
                    db.AddInParameter(cmd, "@autorizacion", DbType.String, Autorizacion)
                    cmd.CommandTimeout = 100000000
                    ' Success requires exactly one updated row; 0 or several rows return False
                    ' without touching the transaction.
                    If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                        Return True
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            ' No rollback happens here, unlike Nuevo and Actualiza; the exception propagates and
            ' the caller's transaction decides the outcome.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Declared without As, so it returns Object; the value is the DataTable of authorizations for
    ''' the document code with identity type '01' and the ruc_empresa number. ISNULL turns missing
    ''' numbers into 0 and a missing cost center into an empty string. The branch is reached through
    ''' almacenes_sucursal, so a branch with no such row yields a null referencia and idalmacen 0,
    ''' while a branch with two rows there repeats the authorization twice.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Codigo_Documento As String)
        Dim sql As String = "SELECT a.autorizacion,s.sucursal AS referencia,ISNULL(a.establecimiento,0) AS establecimiento,ISNULL(a.punto_emision,0) AS punto_emision,ISNULL(a.numero_actual,0) AS numero_actual,ISNULL(b.idalmacen,0) as idalmacen,ISNULL(s.centro_costo,'') as centro_costo,a.idsucursal FROM sri_autorizaciones a Left join almacenes_sucursal b on a.idsucursal = b.idsucursal left join m_sucursales s on s.idsucursal = b.idsucursal WHERE a.tipo_identidad='01' AND a.codigo_documento=@codigo_documento AND a.numero_identidad=@ruc_empresa"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_documento", DbType.String, Codigo_Documento)
        db.AddInParameter(cmd, "@ruc_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("ruc_empresa"))
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
