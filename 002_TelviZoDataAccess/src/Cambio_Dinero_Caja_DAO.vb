' Reads and writes cash currency-exchange records in the cambio_dinero_caja table, each scoped by
' company code, bank code and bank account. Every shared method builds a parameterized SQL command
' through SqlDatabase on General.Conexion and binds all values through AgregarParametro as
' strings. Rows come back as a DataTable or a Cambio_Dinero_Caja_BE. The company code is always
' "0" followed by the idempresa app setting. Nuevo picks the next codigo_cambio for the bank and
' account and inserts it, while Obtener, Actualiza and Elimina address one row by those keys plus
' codigo_cambio, and any failure is rethrown as a new Exception carrying only the original
' message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.Sql

Public Class Cambio_Dinero_Caja_DAO

    ''' <summary>
    ''' Every parameter is an input of DbType.String. A Nothing value is sent as an empty string,
    ''' never as null. Dates and numbers must therefore be formatted into text by the caller, and
    ''' SQL Server converts that text to the column types.
    ''' </summary>
    Private Shared Sub AgregarParametro(ByVal db As Database, ByVal cmd As DbCommand, ByVal Nombre As String, ByVal Valor As String)
        db.AddInParameter(cmd, Nombre, DbType.String, If(Valor, ""))
    End Sub

    ''' <summary>
    ''' Returns the exchange rows of one bank account within a date range, adding the origin
    ''' currency's description from m_moneda. The LEFT JOIN keeps rows whose moneda_origen has no
    ''' match in m_moneda, and moneda is then null.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date) As DataTable
        Dim Sql As String = "SELECT a.codigo_cambio,a.glosa,a.fecha,b.moneda,a.importe_origen,a.importe_cambio,a.moneda_origen,a.moneda_cambio,a.tipo_cambio " & _
                            "FROM cambio_dinero_caja a LEFT JOIN m_moneda b ON a.moneda_origen=b.codigo_moneda WHERE a.codigo_empresa=@codigo_empresa AND a.codigo_banco=@codigo_banco AND a.cuenta_banco=@cuenta_banco " & _
                            "AND a.fecha between @fecha_inicio AND @fecha_fin "

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        ' The company key is the setting with "0" in front, so a setting of "5" gives "05", and a
        ' missing setting gives just "0".
        AgregarParametro(db, cmd, "@codigo_empresa", "0" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        AgregarParametro(db, cmd, "@codigo_banco", Codigo_Banco)
        AgregarParametro(db, cmd, "@cuenta_banco", Cuenta_Banco)
        ' The start is cut to midnight and the end is pushed to 23:59 of its own day before
        ' MiFecha formats them. The BETWEEN therefore reaches across the last day rather than
        ' stopping at its first instant.
        AgregarParametro(db, cmd, "@fecha_inicio", MiFecha(Fecha_Incio.Date))
        AgregarParametro(db, cmd, "@fecha_fin", MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))

        Try
            ' A timeout this large in seconds means the query is in practice never cut off by the
            ' client.
            cmd.CommandTimeout = 100000000
            Dim ds As DataSet = db.ExecuteDataSet(cmd)
            ' With no matching rows the first table is still returned, just empty.
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new record with a codigo_cambio one above the current highest for the same
    ''' company, bank and account. It returns True only when exactly one row was inserted.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Cambio_Dinero_Caja_BE) As Boolean
        ' UPDLOCK with HOLDLOCK holds the lock on the read range until the transaction ends. A
        ' second caller for the same bank and account then waits here instead of reading the same
        ' highest code and producing a duplicate.
        Dim Sql As String = "SELECT TOP 1 codigo_cambio FROM cambio_dinero_caja WITH (UPDLOCK, HOLDLOCK) WHERE codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco ORDER BY Codigo_Cambio DESC"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        AgregarParametro(db, cmd, "@codigo_empresa", "0" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        AgregarParametro(db, cmd, "@codigo_banco", BE.Codigo_Banco)
        AgregarParametro(db, cmd, "@cuenta_banco", BE.Cuenta_Banco)
        Dim correlativo1 As Integer = 0
        Dim cn As DbConnection = db.CreateConnection()
        Try
            cn.Open()
            ' Both the read and the insert run on this one transaction. The lock taken by the
            ' SELECT lasts only while the transaction is open.
            Dim tx As DbTransaction = cn.BeginTransaction()
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd, tx)
                If dr.HasRows Then
                    Do While (dr.Read())
                        ' The next code is the highest plus one, so an account whose last record
                        ' is 7 gets 8. An account with no records takes the Else branch and starts
                        ' at 1.
                        correlativo1 = dr("codigo_cambio") + 1
                    Loop
                Else
                    correlativo1 = 1
                End If
            End Using
            Sql = ""
            cmd.Dispose()
            ' codigo_estado is always written as '01'. The raw idempresa setting goes into
            ' idempresa, while codigo_empresa gets the "0"-prefixed form.
            Sql = "INSERT INTO cambio_dinero_caja (codigo_empresa,codigo_cambio,codigo_banco,cuenta_banco,glosa,fecha,moneda_origen,moneda_cambio,tipo_cambio,importe_origen,importe_cambio,codigo_estado,fecha_creacion,usuario_creacion,maquina_creacion,idempresa) " & _
                  "VALUES (@codigo_empresa,@codigo_cambio,@codigo_banco,@cuenta_banco,@glosa,@fecha,@moneda_origen,@moneda_cambio,@tipo_cambio,@importe_origen,@importe_cambio,'01',@fecha_creacion,@usuario_creacion,@maquina_creacion,@idempresa)"
            cmd = db.GetSqlStringCommand(Sql)
            AgregarParametro(db, cmd, "@codigo_empresa", "0" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            AgregarParametro(db, cmd, "@codigo_cambio", CStr(correlativo1))
            AgregarParametro(db, cmd, "@codigo_banco", BE.Codigo_Banco)
            AgregarParametro(db, cmd, "@cuenta_banco", BE.Cuenta_Banco)
            AgregarParametro(db, cmd, "@glosa", BE.Glosa)
            AgregarParametro(db, cmd, "@fecha", MiFecha(BE.Fecha.Date))
            AgregarParametro(db, cmd, "@moneda_origen", BE.Moneda_Origen)
            AgregarParametro(db, cmd, "@moneda_cambio", BE.Moneda_Cambio)
            ' InvariantCulture keeps a dot as the decimal separator whatever the machine's
            ' regional settings are, so 3.75 is never sent as "3,75" for the server to convert.
            AgregarParametro(db, cmd, "@tipo_cambio", BE.Tipo_Cambio.ToString(System.Globalization.CultureInfo.InvariantCulture))
            AgregarParametro(db, cmd, "@importe_origen", BE.Importe_Origen.ToString(System.Globalization.CultureInfo.InvariantCulture))
            AgregarParametro(db, cmd, "@importe_cambio", BE.Importe_Cambio.ToString(System.Globalization.CultureInfo.InvariantCulture))
            AgregarParametro(db, cmd, "@fecha_creacion", MiFecha(Now))
            AgregarParametro(db, cmd, "@usuario_creacion", System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
            AgregarParametro(db, cmd, "@maquina_creacion", Maquina())
            AgregarParametro(db, cmd, "@idempresa", System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            cmd.CommandTimeout = 100000000
            ' The commit comes after the count is taken, so a zero-row insert still commits and
            ' returns False.
            Dim Insertado As Boolean = db.ExecuteNonQuery(cmd, tx) = 1
            tx.Commit()
            Return Insertado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' The connection is closed whether the insert succeeded or failed.
            cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads one record by bank, account and code. When nothing matches it returns an entity whose
    ''' Codigo_Cambio is 0, which callers can test as "not found".
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Codigo_Cambio As Integer) As Cambio_Dinero_Caja_BE
        Dim Sql As String = "SELECT codigo_cambio,glosa,fecha,moneda_origen,moneda_cambio,tipo_cambio,importe_origen,importe_cambio FROM cambio_dinero_caja a WHERE codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_cambio=@codigo_cambio"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        AgregarParametro(db, cmd, "@codigo_empresa", "0" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        AgregarParametro(db, cmd, "@codigo_banco", Codigo_Banco)
        AgregarParametro(db, cmd, "@cuenta_banco", Cuenta_Banco)
        AgregarParametro(db, cmd, "@codigo_cambio", CStr(Codigo_Cambio))
        Dim be As New Cambio_Dinero_Caja_BE
        
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If (dr.HasRows) Then
                    Do While (dr.Read())
                        ' Each column is null-checked so that database nulls become 0, 0.0, an
                        ' empty string or Nothing instead of failing the assignment. The key fixes
                        ' at most one row, and if several came back the last one read would win.
                        be.Codigo_Cambio = IIf(IsDBNull(dr("codigo_cambio")), 0, dr("codigo_cambio"))
                        be.Glosa = IIf(IsDBNull(dr("glosa")), "", dr("glosa"))
                        be.Fecha = IIf(IsDBNull(dr("fecha")), Nothing, dr("fecha"))
                        be.Tipo_Cambio = IIf(IsDBNull(dr("tipo_cambio")), 0.0, dr("tipo_cambio"))
                        be.Moneda_Origen = IIf(IsDBNull(dr("moneda_origen")), "", dr("moneda_origen"))
                        be.Moneda_Cambio = IIf(IsDBNull(dr("moneda_cambio")), "", dr("moneda_cambio"))
                        be.Importe_Origen = IIf(IsDBNull(dr("importe_origen")), 0.0, dr("importe_origen"))
                        be.Importe_Cambio = IIf(IsDBNull(dr("importe_cambio")), 0.0, dr("importe_cambio"))
                    Loop
                    Return be
                End If
            End Using
            ' Reached only when the reader had no rows; the explicit 0 marks the record as
            ' missing.
            be.Codigo_Cambio = 0
            Return be
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Overwrites the descriptive fields, amounts and audit columns of one record. The key columns
    ''' are used only in the WHERE clause and never change. It returns True only when exactly one
    ''' row matched, and False when the record no longer exists.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Cambio_Dinero_Caja_BE) As Boolean
        Dim Sql As String = "UPDATE cambio_dinero_caja " & _
                            "SET glosa=@glosa,fecha=@fecha,tipo_cambio=@tipo_cambio,moneda_origen=@moneda_origen,moneda_cambio=@moneda_cambio,importe_origen=@importe_origen,importe_cambio=@importe_cambio,fecha_actualizacion=@fecha_actualizacion,usuario_actualizacion=@usuario_actualizacion,maquina_actualizacion=@maquina_actualizacion, idempresa=@idempresa " & _
                            "WHERE codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_cambio=@codigo_cambio"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        AgregarParametro(db, cmd, "@glosa", BE.Glosa)
        AgregarParametro(db, cmd, "@fecha", MiFecha(BE.Fecha.Date))
        AgregarParametro(db, cmd, "@tipo_cambio", BE.Tipo_Cambio.ToString(System.Globalization.CultureInfo.InvariantCulture))
        AgregarParametro(db, cmd, "@moneda_origen", BE.Moneda_Origen)
        AgregarParametro(db, cmd, "@moneda_cambio", BE.Moneda_Cambio)
        AgregarParametro(db, cmd, "@importe_origen", BE.Importe_Origen.ToString(System.Globalization.CultureInfo.InvariantCulture))
        AgregarParametro(db, cmd, "@importe_cambio", BE.Importe_Cambio.ToString(System.Globalization.CultureInfo.InvariantCulture))
        ' The update audit fields take the current time, the configured usuario_id and the Maquina
        ' value. The creation audit fields written by Nuevo are left as they were.
        AgregarParametro(db, cmd, "@fecha_actualizacion", MiFecha(Now))
        AgregarParametro(db, cmd, "@usuario_actualizacion", System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
        AgregarParametro(db, cmd, "@maquina_actualizacion", Maquina())
        AgregarParametro(db, cmd, "@idempresa", System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        AgregarParametro(db, cmd, "@codigo_empresa", "0" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        AgregarParametro(db, cmd, "@codigo_banco", BE.Codigo_Banco)
        AgregarParametro(db, cmd, "@cuenta_banco", BE.Cuenta_Banco)
        ' The Integer code goes through the String-typed helper and is converted implicitly, as
        ' the other methods do explicitly with CStr.
        AgregarParametro(db, cmd, "@codigo_cambio", BE.Codigo_Cambio)

        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Deletes one record by its full key. It returns False when no row matched, so a second delete
    ''' of the same code reports False rather than failing.
    ''' </summary>
    Public Shared Function Elimina(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Codigo_Cambio As Integer) As Boolean
        Dim Sql As String = "DELETE FROM cambio_dinero_caja WHERE codigo_empresa=@codigo_empresa AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND codigo_cambio=@codigo_cambio"
       
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(Sql)
        AgregarParametro(db, cmd, "@codigo_empresa", "0" & System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        AgregarParametro(db, cmd, "@codigo_banco", Codigo_Banco)
        AgregarParametro(db, cmd, "@cuenta_banco", Cuenta_Banco)
        AgregarParametro(db, cmd, "@codigo_cambio", CStr(Codigo_Cambio))

        Try
            ' Uses the same effectively unlimited timeout as the other commands.
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
