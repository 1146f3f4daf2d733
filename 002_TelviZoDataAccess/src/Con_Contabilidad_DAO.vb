' Runs accounting read queries against SQL Server and returns each result to the caller as a
' DataTable. Every method is Shared and stands alone: it builds a SqlDatabase from
' General.Conexion, prepares one command, adds its parameters, executes it and returns the first
' table of the resulting DataSet. The company id always comes from the idempresa app setting
' rather than from the caller, so every query is limited to the configured company. All but one
' method call a stored procedure; Listar_Gasto_Proyecto sends a parameterized SQL string instead.
' No state is kept between calls and no call order is required.
Imports System.Data.OleDb
Imports TelviZo.BusinessEntities

Public Class Con_Contabilidad_DAO

    Public Shared Function Listar_Analisis_Cuenta(ByVal Anio As Integer,
                                                  ByVal Mes As Integer,
                                                  ByVal Codigo_Moneda As String,
                                                  ByVal Cuenta As String) As DataTable

        ' A new database object is built on every call from General.Conexion, and this class
        ' caches nothing, so each method runs with its own connection handling through Enterprise
        ' Library.
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbcommand As System.Data.Common.DbCommand = db.GetStoredProcCommand("USP_CONTABILIDAD_CONSULTA_ANALISIS_CUENTA")
        Try
            ' CommandTimeout is in seconds, and every method uses this value. 100000000 seconds is
            ' about 3.2 years, so in practice the client waits for the server rather than giving
            ' up on a slow report.
            dbcommand.CommandTimeout = 100000000

            ' The idempresa setting is read as a string but declared Int32 here, so a missing or
            ' non-numeric setting makes the call fail and surfaces through the Catch below.
            db.AddInParameter(dbcommand, "@P_IDEMPRESA", DbType.Int32, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(dbcommand, "@P_ANIO", DbType.Int32, Anio)
            db.AddInParameter(dbcommand, "@P_AL_MES", DbType.Int32, Mes)

            ' Parameter names vary between procedures, such as @P_CODIGO_MONEDA here and @p_moneda
            ' in the range queries. Each name must match the procedure's declared name. The order
            ' of AddInParameter calls does not matter, because stored procedure parameters are
            ' bound by name.
            db.AddInParameter(dbcommand, "@P_CODIGO_MONEDA", DbType.String, Codigo_Moneda)

            db.AddInParameter(dbcommand, "@P_CUENTA", DbType.String, Cuenta)
            ' User and machine are sent only by this method and the two month-range analysis
            ' methods below; the other methods do not pass them.
            db.AddInParameter(dbcommand, "@P_USUARIO", DbType.String, Configuration.ConfigurationManager.AppSettings("usuario_id"))
            db.AddInParameter(dbcommand, "@P_MAQUINA", DbType.String, TelviZo.BusinessEntities.Definiciones.Maquina)

            ' Only the first result set is returned, and any further tables from the procedure are
            ' dropped. If the procedure returns no result set, Tables(0) throws and the Catch
            ' below handles it.
            Return db.ExecuteDataSet(dbcommand).Tables(0)
        Catch ex As Exception
            ' The caller receives a new plain Exception that carries only the original message, so
            ' it can inspect the text but not the original exception type or inner exception.
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Listar_Analisis_Cuenta_Analitico(ByVal Anio As Integer,
                                                              ByVal Mes_Inicio As Integer,
                                                              ByVal Mes_Fin As Integer,
                                                              ByVal Codigo_Moneda As String,
                                                              ByVal Cuenta As String) As DataTable

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbcommand As System.Data.Common.DbCommand = db.GetStoredProcCommand("USP_CONTABILIDAD_CONSULTA_ANALISIS_CUENTA_ANALITICO")
        Try
            dbcommand.CommandTimeout = 100000000

            db.AddInParameter(dbcommand, "@P_IDEMPRESA", DbType.Int32, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(dbcommand, "@P_ANIO", DbType.Int32, Anio)
            db.AddInParameter(dbcommand, "@P_MES_INICIO", DbType.Int32, Mes_Inicio)
            db.AddInParameter(dbcommand, "@P_MES_FIN", DbType.Int32, Mes_Fin)

            db.AddInParameter(dbcommand, "@p_moneda", DbType.String, Codigo_Moneda)

            db.AddInParameter(dbcommand, "@P_CUENTA", DbType.String, Cuenta)
            db.AddInParameter(dbcommand, "@usuario", DbType.String, Configuration.ConfigurationManager.AppSettings("usuario_id"))
            db.AddInParameter(dbcommand, "@maquina", DbType.String, TelviZo.BusinessEntities.Definiciones.Maquina)

            Return db.ExecuteDataSet(dbcommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Takes exactly the same parameters, with the same names, as Listar_Analisis_Cuenta_Analitico;
    ''' only the stored procedure differs. A change to that shared parameter list has to be made in
    ''' both methods.
    ''' </summary>
    Public Shared Function Listar_Analisis_Cuenta_Centro_Costo(ByVal Anio As Integer,
                                                               ByVal Mes_Inicio As Integer,
                                                               ByVal Mes_Fin As Integer,
                                                               ByVal Codigo_Moneda As String,
                                                               ByVal Cuenta As String) As DataTable

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbcommand As System.Data.Common.DbCommand = db.GetStoredProcCommand("USP_CONTABILIDAD_CONSULTA_ANALISIS_CUENTA_CENTROCOSTO")
        Try
            dbcommand.CommandTimeout = 100000000

            db.AddInParameter(dbcommand, "@P_IDEMPRESA", DbType.Int32, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(dbcommand, "@P_ANIO", DbType.Int32, Anio)
            db.AddInParameter(dbcommand, "@P_MES_INICIO", DbType.Int32, Mes_Inicio)
            db.AddInParameter(dbcommand, "@P_MES_FIN", DbType.Int32, Mes_Fin)

            db.AddInParameter(dbcommand, "@p_moneda", DbType.String, Codigo_Moneda)

            db.AddInParameter(dbcommand, "@P_CUENTA", DbType.String, Cuenta)
            db.AddInParameter(dbcommand, "@usuario", DbType.String, Configuration.ConfigurationManager.AppSettings("usuario_id"))
            db.AddInParameter(dbcommand, "@maquina", DbType.String, TelviZo.BusinessEntities.Definiciones.Maquina)

            Return db.ExecuteDataSet(dbcommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Listar_Comprobantes(ByVal Anio As Int32,
                                                 ByVal Mes_Inicio As Int32,
                                                 ByVal Mes_Fin As Int32,
                                                 ByVal Comprobante As Int32,
                                                 ByVal Dia As Int32,
                                                 ByVal Codigo_Libro As String,
                                                 ByVal Codigo_Documento As String,
                                                 ByVal Documento As String,
                                                 ByVal Es_Auditoria As String) As DataTable
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbcommand As System.Data.Common.DbCommand = db.GetStoredProcCommand("USP_CONTABILIDAD_CONSULTA_COMPROBANTES")
        Try
            dbcommand.CommandTimeout = 100000000

            db.AddInParameter(dbcommand, "@idempresa", DbType.Int32, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(dbcommand, "@anio", DbType.Int32, Anio)
            db.AddInParameter(dbcommand, "@mes_i", DbType.Int32, Mes_Inicio)
            db.AddInParameter(dbcommand, "@mes_f", DbType.Int32, Mes_Fin)

            db.AddInParameter(dbcommand, "@comprobante", DbType.Int32, Comprobante)
            db.AddInParameter(dbcommand, "@dia", DbType.Int32, Dia)
            db.AddInParameter(dbcommand, "@codigo_libro", DbType.String, Codigo_Libro)
            db.AddInParameter(dbcommand, "@codigo_documento", DbType.String, Codigo_Documento)
            db.AddInParameter(dbcommand, "@documento", DbType.String, Documento)

            db.AddInParameter(dbcommand, "@es_auditoria", DbType.String, Es_Auditoria)

            Return db.ExecuteDataSet(dbcommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Listar_Cuentas_Amarre(ByVal Anio As Int32,
                                                 ByVal Mes_Inicio As Int32,
                                                 ByVal Mes_Fin As Int32) As DataTable
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbcommand As System.Data.Common.DbCommand = db.GetStoredProcCommand("USP_CONTABILIDAD_AUDITORIA_AMARRES")
        Try
            dbcommand.CommandTimeout = 100000000

            db.AddInParameter(dbcommand, "@idempresa", DbType.Int32, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(dbcommand, "@anio", DbType.Int32, Anio)
            db.AddInParameter(dbcommand, "@mes_i", DbType.Int32, Mes_Inicio)
            db.AddInParameter(dbcommand, "@mes_f", DbType.Int32, Mes_Fin)

            Return db.ExecuteDataSet(dbcommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Listar_Gasto_Proyecto(ByVal IdProyecto As Int32) As DataTable
        ' Selects movements from vista_contabilidad_movimientos for one project and company,
        ' sorted by account. It keeps only accounts whose plan_contable row has a non-empty
        ' debe_auto and a non-empty haber_auto; ISNULL turns NULL into '', so a NULL value and an
        ' empty value are both excluded. fecha_contable is built from the year and month: anio
        ' 2023 and mes 7 give the text '2023-7-01', which is then cast to DATETIME.
        Dim sSQL As String = "SELECT idvoucher,anio,mes,codigo_libro,libro,comprobante,fechaasiento,glosaasiento,cuenta,descripcioncuenta,glosadetalle,td,documento,tipopersona,[Nombre/Razon Social],proyecto,saldo_soles,saldo_dolares,tipo_cambio,monedaabreviado,centro_costo,descripcioncentrocosto,partida,nombrepartida,CAST(CAST(anio AS varchar)+'-'+CAST(mes AS varchar)+'-'+'01' AS DATETIME) AS fecha_contable FROM vista_contabilidad_movimientos WHERE cuenta IN (SELECT cuenta FROM plan_contable WHERE ISNULL(debe_auto,'')<>'' AND ISNULL(haber_auto,'')<>'') AND idproyecto=@idproyecto AND idempresa=@idempresa ORDER BY cuenta"


        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        ' GetSqlStringCommand sends the text as it stands. The project and company values travel
        ' as @idproyecto and @idempresa parameters and are never joined into the SQL text.
        Dim dbcommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbcommand.CommandTimeout = 100000000

            ' Both parameters are typed as strings. IdProyecto 42 becomes "42", and the company
            ' setting is passed unconverted, so matching them against the idproyecto and idempresa
            ' columns relies on SQL Server's implicit conversion.
            db.AddInParameter(dbcommand, "@idproyecto", DbType.String, CStr(IdProyecto))
            db.AddInParameter(dbcommand, "@idempresa", DbType.String, Configuration.ConfigurationManager.AppSettings("idempresa"))

            Return db.ExecuteDataSet(dbcommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Forwards year, currency and Nivel unchanged to the annual procedure. It sends no month and
    ''' no user or machine.
    ''' </summary>
    Public Shared Function Listar_Balance_Comprobacion_Anual(ByVal Anio As Int32, ByVal Codigo_Moneda As String, ByVal Nivel As Int32) As DataTable
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbcommand As System.Data.Common.DbCommand = db.GetStoredProcCommand("USP_BALANCE_COMPROBACION_ANUAL")
        Try
            dbcommand.CommandTimeout = 100000000

            db.AddInParameter(dbcommand, "@idempresa", DbType.Int32, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(dbcommand, "@anio", DbType.Int32, Anio)
            db.AddInParameter(dbcommand, "@moneda", DbType.String, Codigo_Moneda)
            db.AddInParameter(dbcommand, "@nivel", DbType.Int32, Nivel)

            Return db.ExecuteDataSet(dbcommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Listar_Analisis_Cuenta_Analitico_Documento(ByVal Anio As Integer,
                                                                      ByVal Mes As Integer,
                                                                      ByVal Codigo_Moneda As String,
                                                                      ByVal Cuenta As String,
                                                                      ByVal Analitico As String) As DataTable

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbcommand As System.Data.Common.DbCommand = db.GetStoredProcCommand("USP_CONTABILIDAD_CONSULTA_ANALISIS_CUENTA_ANALITICO_DETALLADO")
        Try
            dbcommand.CommandTimeout = 100000000

            db.AddInParameter(dbcommand, "@P_IDEMPRESA", DbType.Int32, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(dbcommand, "@P_ANIO", DbType.Int32, Anio)
            db.AddInParameter(dbcommand, "@P_MES", DbType.Int32, Mes)
            db.AddInParameter(dbcommand, "@p_codigo_moneda", DbType.String, Codigo_Moneda)
            db.AddInParameter(dbcommand, "@P_CUENTA", DbType.String, Cuenta)
            db.AddInParameter(dbcommand, "@P_ANALITICO", DbType.String, Analitico)

            Return db.ExecuteDataSet(dbcommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds a document code and document number to the parameters of
    ''' Listar_Analisis_Cuenta_Analitico_Documento, and every shared parameter keeps the same name.
    ''' A change to the common parameters therefore has to be made in both methods.
    ''' </summary>
    Public Shared Function Listar_Analisis_Cuenta_Analitico_Documento_Movimiento(ByVal Anio As Integer,
                                                                      ByVal Mes As Integer,
                                                                      ByVal Codigo_Moneda As String,
                                                                      ByVal Cuenta As String,
                                                                      ByVal Analitico As String,
                                                                      ByVal Codigo_Documento As String,
                                                                      ByVal Documento As String) As DataTable

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbcommand As System.Data.Common.DbCommand = db.GetStoredProcCommand("USP_CONTABILIDAD_CONSULTA_ANALISIS_CUENTA_ANALITICO_DETALLADO_MOVIMIENTO")
        Try
            dbcommand.CommandTimeout = 100000000

            db.AddInParameter(dbcommand, "@P_IDEMPRESA", DbType.Int32, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
            db.AddInParameter(dbcommand, "@P_ANIO", DbType.Int32, Anio)
            db.AddInParameter(dbcommand, "@P_MES", DbType.Int32, Mes)
            db.AddInParameter(dbcommand, "@p_codigo_moneda", DbType.String, Codigo_Moneda)
            db.AddInParameter(dbcommand, "@P_CUENTA", DbType.String, Cuenta)
            db.AddInParameter(dbcommand, "@P_ANALITICO", DbType.String, Analitico)
            db.AddInParameter(dbcommand, "@p_codigo_documento", DbType.String, Codigo_Documento)
            db.AddInParameter(dbcommand, "@p_documento", DbType.String, Documento)

            Return db.ExecuteDataSet(dbcommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
