' Reads and maintains the document series rows in m_caja_banco_documento for one bank account: it
' lists them, creates them, loads and updates one, voids one, and clears the default flag on the
' others. Each public method opens a new SqlDatabase on General.Conexion and builds a
' parameterized SQL command. Each one limits rows by the company code from AppSettings together
' with the bank and account codes, and binds every value as a string through Agregar_Parametro.
' Nuevo must read the highest existing series code before it inserts, because the new code comes
' from that number. Every method rethrows database errors as a plain Exception that carries only
' the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration

Public Class Caja_Banco_Documento_DAO

    ''' <summary>
    ''' Binds every parameter as DbType.String. A Nothing value becomes an empty string, so a
    ''' missing app setting or an unset property binds '' and not DBNull, and it matches only rows
    ''' whose column is empty.
    ''' </summary>
    Private Shared Sub Agregar_Parametro(db As Database, dbCommand As DbCommand, Nombre As String, Valor As String)
        db.AddInParameter(dbCommand, Nombre, DbType.String, If(Valor, ""))
    End Sub

    ''' <summary>
    ''' Returns every series row of one bank account for the configured company, with the document
    ''' name, comment and status text added. The LEFT JOINs keep series whose status or document
    ''' code has no match; those description columns then come back as DBNull.
    ''' </summary>
    Public Shared Function Listar_Todos(Codigo_Banco As String, Cuenta_Banco As String) As DataTable
        Dim sql As String

        sql = "SELECT a.codigo_documento,c.documento,a.codigo_serie,a.serie,a.numero_actual,b.estado,c.comentario,a.codigo_estado " &
              "FROM m_caja_banco_documento a LEFT JOIN " &
              "m_estados b ON a.codigo_estado=b.codigo_estado LEFT JOIN " &
              "documentos c ON a.codigo_documento=c.codigo_documento " &
              "WHERE a.codigo_empresa=@codigo_empresa AND a.codigo_banco=@codigo_banco AND a.Cuenta_Banco=@cuenta_banco"

        Dim db As Database = New SqlDatabase(General.Conexion)

        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        ' If the codigo_empresa key is absent from AppSettings, the empty string is bound and the
        ' query most likely returns no rows.
        Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(db, dbCommand, "@codigo_banco", Codigo_Banco)
        Agregar_Parametro(db, dbCommand, "@cuenta_banco", Cuenta_Banco)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Callers receive a new Exception that holds only the message text; the original
            ' exception type and its stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts a new series for a document on a bank account. Its codigo_serie is one above the
    ''' highest existing numeric code, padded to three digits. Returns that code, or "" when the
    ''' insert did not affect exactly one row.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Caja_Banco_Documento_BE) As String

        Dim Serie As String
        Dim sql As String

        Dim db As Database = New SqlDatabase(General.Conexion)

        Dim dbCommand As DbCommand

        ' Casting to INT makes the order numeric, so "010" ranks above "009" as it should. Any
        ' non-numeric codigo_serie in this scope makes the cast fail, and the error is rethrown.
        sql = "SELECT TOP 1 CAST(codigo_serie AS INT) AS codigo_serie FROM m_caja_banco_documento WHERE codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_documento=@codigo_documento ORDER BY CAST(codigo_serie AS INT) DESC"
        dbCommand = db.GetSqlStringCommand(sql)
        Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(db, dbCommand, "@codigo_banco", BE.Codigo_Banco)
        Agregar_Parametro(db, dbCommand, "@cuenta_banco", BE.Cuenta_Banco)
        Agregar_Parametro(db, dbCommand, "@codigo_documento", BE.Codigo_Documento)
        Serie = ""
        Try
            dbCommand.CommandTimeout = 100000000
            Using Reader As DbDataReader = db.ExecuteReader(dbCommand)
                If Reader.HasRows Then
                    Dim num_actual As Double
                    While Reader.Read()
                        ' TOP 1 returns a single row, so the loop runs once. For example, a
                        ' highest code of 7 gives 8 and then "008". A highest code of 999 gives
                        ' "1000", because the "000" format sets only the minimum number of digits.
                        num_actual = Val(Reader("codigo_serie")) + 1
                        Serie = num_actual.ToString("000")
                    End While
                Else
                    ' No existing rows means this is the first series for this document on the
                    ' account, so numbering starts at "001".
                    Serie = "001"
                End If
            End Using

            sql = ""
            ' The reader is already closed by the Using block, so the first command can be
            ' disposed before the variable is reused for the insert.
            dbCommand.Dispose()

            ' New series always start with codigo_estado '01', written here as a literal. The
            ' caller's Codigo_Estado is ignored on insert.
            sql = "INSERT INTO m_caja_banco_documento (codigo_empresa,codigo_banco,cuenta_banco,codigo_documento,codigo_serie,serie,numero_actual,renglones,predeterminado,codigo_estado,fecha_creacion,usuario_creacion,maquina_creacion) VALUES (@codigo_empresa,@codigo_banco,@cuenta_banco,@codigo_documento,@codigo_serie,@serie,@numero_actual,@renglones,@predeterminado,'01',@fecha_creacion,@usuario_creacion,@maquina_creacion)"
            dbCommand = db.GetSqlStringCommand(sql)
            Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
            Agregar_Parametro(db, dbCommand, "@codigo_banco", BE.Codigo_Banco)
            Agregar_Parametro(db, dbCommand, "@cuenta_banco", BE.Cuenta_Banco)
            Agregar_Parametro(db, dbCommand, "@codigo_documento", BE.Codigo_Documento)
            Agregar_Parametro(db, dbCommand, "@codigo_serie", Serie)
            Agregar_Parametro(db, dbCommand, "@serie", BE.Serie)
            ' Numeric properties go through CStr and are bound as strings, like every other value
            ' in this class.
            Agregar_Parametro(db, dbCommand, "@numero_actual", CStr(BE.Numero_Actual))
            Agregar_Parametro(db, dbCommand, "@renglones", CStr(BE.Renglones))
            Agregar_Parametro(db, dbCommand, "@predeterminado", BE.Predeterminado)
            ' The creation audit fields take the current time, the configured usuario_id and the
            ' machine name from Definiciones.
            Agregar_Parametro(db, dbCommand, "@fecha_creacion", Definiciones.MiFecha(Now))
            Agregar_Parametro(db, dbCommand, "@usuario_creacion", ConfigurationManager.AppSettings("usuario_id"))
            Agregar_Parametro(db, dbCommand, "@maquina_creacion", Definiciones.Maquina)
            dbCommand.CommandTimeout = 100000000

            ' The generated series code is returned only on a single-row insert, so callers can
            ' treat "" as a failed insert.
            If db.ExecuteNonQuery(dbCommand) = 1 Then
                Return Serie
            Else
                Return ""
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one series by its full key. DBNull columns are replaced with "" or 0. When no row
    ''' matches, a new BE is returned with Codigo_Serie set to "", which callers can test to see
    ''' that the row was not found.
    ''' </summary>
    Public Shared Function Obtener(Codigo_Banco As String, Cuenta_Banco As String, Codigo_Documento As String, Codigo_Serie As String) As Caja_Banco_Documento_BE
        Dim sql As String

        sql = "SELECT codigo_serie,serie,numero_actual,renglones,predeterminado from m_caja_banco_documento WHERE codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_documento=@codigo_documento AND codigo_serie=@codigo_serie"

        Dim db As Database = New SqlDatabase(General.Conexion)

        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(db, dbCommand, "@codigo_banco", Codigo_Banco)
        Agregar_Parametro(db, dbCommand, "@cuenta_banco", Cuenta_Banco)
        Agregar_Parametro(db, dbCommand, "@codigo_documento", Codigo_Documento)
        Agregar_Parametro(db, dbCommand, "@codigo_serie", Codigo_Serie)

        Dim BE As New Caja_Banco_Documento_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using Reader As DbDataReader = db.ExecuteReader(dbCommand)
                If Reader.HasRows Then
                    While Reader.Read()
                        ' IIf evaluates both branches, so the reader value is fetched even when it
                        ' is DBNull. The Object result is then converted implicitly into the
                        ' property type.
                        BE.Codigo_Serie = IIf(IsDBNull(Reader("codigo_serie")), "", Reader("codigo_serie"))
                        BE.Serie = IIf(IsDBNull(Reader("serie")), "", Reader("serie"))
                        BE.Numero_Actual = IIf(IsDBNull(Reader("numero_actual")), 0, Reader("numero_actual"))
                        BE.Renglones = IIf(IsDBNull(Reader("renglones")), 0, Reader("renglones"))
                        BE.Predeterminado = IIf(IsDBNull(Reader("predeterminado")), "", Reader("predeterminado"))
                    End While
                    ' If more than one row matched, the values of the last row read are the ones
                    ' returned.
                    Return BE
                End If
            End Using

            ' The empty Codigo_Serie marks a not-found result. The other properties keep whatever
            ' defaults the new BE has.
            BE.Codigo_Serie = ""
            Return BE 'Devuelve un maestro vacío
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the editable fields and the status of one series found by company, bank, account,
    ''' document and series code. Returns True only when exactly one row changed, so a key that
    ''' matches nothing gives False. Codigo_Serie appears only in the WHERE clause and so never
    ''' changes here.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Caja_Banco_Documento_BE) As Boolean
        Dim sql As String

        sql = "UPDATE m_caja_banco_documento SET serie=@serie,numero_actual=@numero_actual,renglones=@renglones,predeterminado=@predeterminado,codigo_estado=@codigo_estado,fecha_actualiza=@fecha_actualiza,usuario_actualiza=@usuario_actualiza,maquina_actualiza=@maquina_actualiza WHERE codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_documento=@codigo_documento AND codigo_serie=@codigo_serie"

        Dim db As Database = New SqlDatabase(General.Conexion)

        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        ' SqlClient matches parameters by name, so the order of these calls does not have to
        ' follow the order of the placeholders in the SQL.
        Agregar_Parametro(db, dbCommand, "@serie", BE.Serie)
        Agregar_Parametro(db, dbCommand, "@numero_actual", CStr(BE.Numero_Actual))
        Agregar_Parametro(db, dbCommand, "@renglones", CStr(BE.Renglones))
        Agregar_Parametro(db, dbCommand, "@predeterminado", BE.Predeterminado)
        Agregar_Parametro(db, dbCommand, "@codigo_estado", BE.Codigo_Estado)
        Agregar_Parametro(db, dbCommand, "@fecha_actualiza", Definiciones.MiFecha(Now))
        Agregar_Parametro(db, dbCommand, "@usuario_actualiza", ConfigurationManager.AppSettings("usuario_id"))
        Agregar_Parametro(db, dbCommand, "@maquina_actualiza", Definiciones.Maquina())
        Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(db, dbCommand, "@codigo_banco", BE.Codigo_Banco)
        Agregar_Parametro(db, dbCommand, "@cuenta_banco", BE.Cuenta_Banco)
        Agregar_Parametro(db, dbCommand, "@codigo_documento", BE.Codigo_Documento)
        Agregar_Parametro(db, dbCommand, "@codigo_serie", BE.Codigo_Serie)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Voids a series by setting codigo_estado to '05' and stamping the update audit fields. The
    ''' row stays in the table. Returns True only when exactly one row matched the full key.
    ''' </summary>
    Public Shared Function Anula(ByVal BE As Caja_Banco_Documento_BE) As Boolean
        Dim sql As String

        sql = "UPDATE m_caja_banco_documento SET codigo_estado='05',fecha_actualiza=@fecha_actualiza,usuario_actualiza=@usuario_actualiza,maquina_actualiza=@maquina_actualiza WHERE codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_documento=@codigo_documento AND codigo_serie=@codigo_serie"
        Dim db As Database = New SqlDatabase(General.Conexion)

        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        Agregar_Parametro(db, dbCommand, "@fecha_actualiza", Definiciones.MiFecha(Now))
        Agregar_Parametro(db, dbCommand, "@usuario_actualiza", ConfigurationManager.AppSettings("usuario_id"))
        Agregar_Parametro(db, dbCommand, "@maquina_actualiza", Definiciones.Maquina())
        Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(db, dbCommand, "@codigo_banco", BE.Codigo_Banco)
        Agregar_Parametro(db, dbCommand, "@cuenta_banco", BE.Cuenta_Banco)
        Agregar_Parametro(db, dbCommand, "@codigo_documento", BE.Codigo_Documento)
        Agregar_Parametro(db, dbCommand, "@codigo_serie", BE.Codigo_Serie)

        Try
            dbCommand.CommandTimeout = 100000000

            Return db.ExecuteNonQuery(dbCommand) = 1

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets predeterminado to 'N' on every other series of the same document on the account
    ''' (codigo_serie &lt;&gt; the one given), so the given series can stay the only default. It
    ''' does not change the given series itself, so the caller sets that one's flag separately, for
    ''' example through Actualiza.
    ''' </summary>
    Public Shared Function Desactivar(Codigo_Banco As String, Cuenta_Banco As String, Codigo_Documento As String, Codigo_Serie As String) As Boolean
        Dim sql As String

        sql = "UPDATE m_caja_banco_documento SET predeterminado='N',fecha_actualiza=@fecha_actualiza,usuario_actualiza=@usuario_actualiza,maquina_actualiza=@maquina_actualiza " &
        "WHERE codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_documento=@codigo_documento AND codigo_serie<>@codigo_serie"

        Dim db As Database = New SqlDatabase(General.Conexion)

        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sql)
        Agregar_Parametro(db, dbCommand, "@fecha_actualiza", Definiciones.MiFecha(Now))
        Agregar_Parametro(db, dbCommand, "@usuario_actualiza", ConfigurationManager.AppSettings("usuario_id"))
        Agregar_Parametro(db, dbCommand, "@maquina_actualiza", Definiciones.Maquina())
        Agregar_Parametro(db, dbCommand, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(db, dbCommand, "@codigo_banco", Codigo_Banco)
        Agregar_Parametro(db, dbCommand, "@cuenta_banco", Cuenta_Banco)
        Agregar_Parametro(db, dbCommand, "@codigo_documento", Codigo_Documento)
        Agregar_Parametro(db, dbCommand, "@codigo_serie", Codigo_Serie)

        Try
            dbCommand.CommandTimeout = 100000000
            ' The affected-row count is ignored. The method returns True even when nothing
            ' changed, such as when the account has only this one series for the document.
            db.ExecuteNonQuery(dbCommand)
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
