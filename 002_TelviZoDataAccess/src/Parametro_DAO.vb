' Reads and fills the per-year, per-month tax parameter table sys_parametros and reads the
' per-company commercial flags. Each method opens its own SqlDatabase on the shared connection
' string and rethrows any failure as a new Exception that carries only the message.
' Obtener_Variable reads one named column for a year and month. When that month has no row, it
' calls crearTasas to copy the previous year's missing months into the year, then calls itself
' again. The other methods return a DataTable or a Hashtable straight from a single parameterised
' query.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class Parametro_DAO

    ''' <summary>
    ''' Returns the column named by Filtro for the given year and month. The result is 0 when the
    ''' cell is NULL, or when no row exists even after copying. If several rows match, the loop
    ''' overwrites the result each time, so the last row read wins.
    ''' </summary>
    Public Shared Function Obtener_Variable(Anio As Integer, Mes As Integer, Filtro As String) As Decimal
        Dim columna As String
        Using cb As New SqlCommandBuilder()
            ' A column name cannot be sent as a parameter, so QuoteIdentifier brackets it and
            ' doubles any closing bracket. This keeps Filtro a single identifier, e.g. UIT becomes
            ' [UIT].
            columna = cb.QuoteIdentifier(Filtro)
        End Using
        Dim strSQL As String = "SELECT " & columna & " AS variable FROM sys_parametros with(nolock) WHERE anio=@1 AND mes=@2"
        Dim db As Database
        db = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters.Item("@1").Value = Anio

            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters.Item("@2").Value = Mes

            Dim dr As DbDataReader = db.ExecuteReader(cmd)
            Using dr
                If dr.HasRows = True Then
                    While dr.Read
                        ' IIf evaluates both branches before choosing. A NULL cell gives 0.0; any
                        ' other value is converted to Decimal when assigned to the function name.
                        Obtener_Variable = IIf(IsDBNull(dr.Item("variable")), 0.0, dr.Item("variable"))
                    End While
                    ' Only the has-rows path returns here, so reaching the code below means the
                    ' reader was empty.
                    Return Obtener_Variable
                End If
            End Using
            Obtener_Variable = 0
            If Convert.ToDouble(Obtener_Variable) = 0 Then
                ' When the month has no row, copy the previous year's months that the year lacks and
                ' look up again; if nothing is copied, the result stays 0.
                If crearTasas(Anio) Then
                    ' The recursion ends on the next pass, because that pass either finds the row
                    ' or crearTasas has nothing left to copy. Example: 2025 lacks month 3 and 2024
                    ' has it; the first pass copies month 3 and the second pass reads it. If 2024
                    ' also lacks month 3, the second crearTasas returns False and the result is 0.
                    Obtener_Variable = Obtener_Variable(Anio, Mes, Filtro)
                End If
            End If
            Return Obtener_Variable

        Catch ex As Exception
            ' Only the message survives; the original exception type and stack trace are not
            ' passed on.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Copies each row of the previous year whose month anio does not have yet into anio, keeping month and rates, so anio=2025 is
    ''' filled from the 2024 rows. Returns True only when at least one row was inserted.
    ''' </summary>
    Public Shared Function crearTasas(anio As Integer) As Boolean


        ' Stays False when the query finds nothing to copy, because no insert runs.
        Dim resp As Boolean = False
        Dim strSQL As String
        Dim dt As New DataTable
        strSQL = "select ANIO,MES,TASA_IGV,UIT,TASA_RENTA_4TA,TASA_RETENCION_IGV,BASE_RETENCION_IGV,TASA_ITF,BASE_PERCEPCION, PORC_PERCEPCION_NORMAL, PORC_PERCEPCION_AGENTE " & _
        "from sys_parametros p where anio=@1 and not exists (select 1 from sys_parametros s where s.anio=@2 and s.mes=p.mes)"

        Dim db As Database
        db = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            ' @1 is the source year and @2 the target year, so each returned row is a month
            ' present in anio-1 and absent in anio.
            cmd.Parameters.Item("@1").Value = anio - 1

            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters.Item("@2").Value = anio

            dt = db.ExecuteDataSet(cmd).Tables(0)
            strSQL = ""
            ' Builds one batch with an INSERT per row, writing values as SQL literals. A NULL cell
            ' becomes the word NULL. Numbers are formatted with the invariant culture so the
            ' decimal separator is a dot, e.g. 0.18 rather than 0,18 under a comma-decimal
            ' culture.
            For Each r As DataRow In dt.Rows
                strSQL = strSQL & "" _
                & " INSERT INTO sys_parametros (" _
                & "ANIO" _
                & ",MES" _
                & ",TASA_IGV" _
                & ",UIT" _
                & ",TASA_RENTA_4TA" _
                & ",TASA_RETENCION_IGV" _
                & ",BASE_RETENCION_IGV" _
                & ",TASA_ITF" _
                & ",BASE_PERCEPCION" _
                & ",PORC_PERCEPCION_NORMAL" _
                & ",PORC_PERCEPCION_AGENTE) " _
                & "VALUES (" _
                & "" & anio & "" _
                & "," & IIf(IsDBNull(r.Item("MES")), "NULL", r.Item("MES")) _
                & "," & Convert.ToString(IIf(IsDBNull(r.Item("TASA_IGV")), "NULL", r.Item("TASA_IGV")), System.Globalization.CultureInfo.InvariantCulture) _
                & "," & Convert.ToString(IIf(IsDBNull(r.Item("UIT")), "NULL", r.Item("UIT")), System.Globalization.CultureInfo.InvariantCulture) _
                & "," & Convert.ToString(IIf(IsDBNull(r.Item("TASA_RENTA_4TA")), "NULL", r.Item("TASA_RENTA_4TA")), System.Globalization.CultureInfo.InvariantCulture) _
                & "," & Convert.ToString(IIf(IsDBNull(r.Item("TASA_RETENCION_IGV")), "NULL", r.Item("TASA_RETENCION_IGV")), System.Globalization.CultureInfo.InvariantCulture) _
                & "," & Convert.ToString(IIf(IsDBNull(r.Item("BASE_RETENCION_IGV")), "NULL", r.Item("BASE_RETENCION_IGV")), System.Globalization.CultureInfo.InvariantCulture) _
                & "," & Convert.ToString(IIf(IsDBNull(r.Item("TASA_ITF")), "NULL", r.Item("TASA_ITF")), System.Globalization.CultureInfo.InvariantCulture) _
                & "," & Convert.ToString(IIf(IsDBNull(r.Item("BASE_PERCEPCION")), "NULL", r.Item("BASE_PERCEPCION")), System.Globalization.CultureInfo.InvariantCulture) _
                & "," & Convert.ToString(IIf(IsDBNull(r.Item("PORC_PERCEPCION_NORMAL")), "NULL", r.Item("PORC_PERCEPCION_NORMAL")), System.Globalization.CultureInfo.InvariantCulture) _
                & "," & Convert.ToString(IIf(IsDBNull(r.Item("PORC_PERCEPCION_AGENTE")), "NULL", r.Item("PORC_PERCEPCION_AGENTE")), System.Globalization.CultureInfo.InvariantCulture) _
                & ");"
            Next

            ' An empty batch means every month of the previous year already exists in anio.
            If strSQL <> "" Then
                cmd.Dispose()
                ' The batch has no parameters, so a fresh command replaces the select command.
                cmd = db.GetSqlStringCommand(strSQL)
                cmd.CommandTimeout = 100000000
                ' ExecuteNonQuery reports the rows affected across the whole batch, so a single
                ' inserted row is enough to return True.
                If db.ExecuteNonQuery(cmd) >= 1 Then
                    resp = True
                Else
                    resp = False
                End If
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return resp

    End Function


    ''' <summary>
    ''' Returns the current year's distinct tasa_igv, anio and mes combinations, taking the year
    ''' from the local clock. GROUP BY removes duplicate rows, and with no ORDER BY the row order is
    ''' left to the server.
    ''' </summary>
    Public Shared Function Lista_CB_Tasa_IGV() As DataTable

        Dim strSQL As String = "SELECT tasa_igv,anio,mes FROM sys_parametros where anio=@1" _
        & " GROUP BY tasa_igv,anio,mes "

        Dim db As Database
        db = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters.Item("@1").Value = Now.Year

            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the perception percentages and base for one month, with NULLs turned into 0 by the
    ''' query. The month comes before the year here, the reverse of Obtener_Variable. A missing
    ''' month gives an empty table, with no copy from the previous year.
    ''' </summary>
    Public Shared Function traerPercepciones(mes As Integer, anio As Integer) As DataTable

        Dim strSQL As String = "SELECT anio,mes,porc_percepcion_normal=isnull(porc_percepcion_normal,0),porc_percepcion_agente=isnull(porc_percepcion_agente,0),base_percepcion=isnull(base_percepcion,0) FROM sys_parametros  where mes=@1 and anio=@2 "

        Dim db As Database
        db = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters.Item("@1").Value = mes

            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters.Item("@2").Value = anio

            Return db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function parametrosPorEmpresa() As Hashtable

        ' Reads three flags for the company named by the idempresa application setting.
        Dim strSQL As String = "select flag_tiene_pos,flag_tiene_ticket,flag_numerador_caja from sys_parametros_comercial with (nolock) where idempresa=@1"

        Dim db As Database
        db = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        Dim miHash As New Hashtable
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.VarChar))
            ' A missing setting sends an empty string, which leaves the Hashtable empty unless a
            ' row has that id.
            cmd.Parameters.Item("@1").Value = If(System.Configuration.ConfigurationManager.AppSettings("idempresa"), "")

            Dim dr As DbDataReader = db.ExecuteReader(cmd)

            Using dr
                If dr.HasRows = True Then
                    While dr.Read
                        ' NULL flags default to "N". Hashtable.Add throws on a duplicate key, so a
                        ' second matching row raises an error that the Catch rewraps.
                        miHash.Add("flag_tiene_pos", IIf(IsDBNull(dr.Item("flag_tiene_pos")), "N", dr.Item("flag_tiene_pos")))
                        miHash.Add("flag_tiene_ticket", IIf(IsDBNull(dr.Item("flag_tiene_ticket")), "N", dr.Item("flag_tiene_ticket")))
                        miHash.Add("flag_numerador_caja", IIf(IsDBNull(dr.Item("flag_numerador_caja")), "N", dr.Item("flag_numerador_caja")))
                    End While
                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        ' The caller gets an empty Hashtable when no row matched.
        Return miHash

    End Function

End Class
