' Upgrades a SQL Server schema in place by adding columns and creating tables, each shared
' function guarding its change with Existe_Campo (column name first, then table) or Existe_Tabla.
' When that check returns more than zero the function returns True without touching the database;
' otherwise it builds one T-SQL text batch, wraps it in an Enterprise Library SqlDatabase command
' on General.Conexion and runs it through ExecuteNonQuery. Because of the guard the functions can
' be called on every start, and only a database that lacks the object changes. Call order matters
' for the import tables: some batches add foreign keys to tables that other functions here create.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Partial Public Class Actualizar_BD_DAO

#Region "CAMPOS--------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Adds IDAUDITORIA and ten more columns for welcome-message and SMTP settings to
    ''' puntos_parametros in one batch. Only IDAUDITORIA is tested, so the other ten are added only
    ''' where IDAUDITORIA is also absent. If one of them already exists while IDAUDITORIA does not,
    ''' SQL Server raises an error for that ALTER and the exception reaches the caller.
    ''' </summary>
    Public Shared Function Campo_add_IDAUDITORIA_puntos_PARAMETROS() As Boolean

        ' Any result above zero counts as present, and True is returned without sending SQL, which
        ' makes repeated calls harmless.
        If Existe_Campo("IDAUDITORIA", "puntos_parametros") > 0 Then
            'Indica que la campo YA existe
            Return True
        Else
            Dim sql As String
            ' The eleven ALTER statements are joined with semicolons into a single text batch, so
            ' all of them travel to the server in one ExecuteNonQuery call.
            sql = "alter table puntos_parametros add IDAUDITORIA INT;" & _
    "alter table puntos_parametros add FLAG_MENSAJE_BIENVENIDA CHAR(1);" & _
    "alter table puntos_parametros add BIENVENIDA_REMITENTE VARCHAR(80);" & _
    "alter table puntos_parametros add BIENVENIDA_ASUNTO VARCHAR(80);" & _
    "alter table puntos_parametros add BIENVENIDA_MENSAJE TEXT;" & _
    "alter table puntos_parametros add SMTP_SERVIDOR_SALIENTE VARCHAR(80);" & _
    "alter table puntos_parametros add SMTP_PUERTO INT;" & _
    "alter table puntos_parametros add SMTP_USUARIO VARCHAR(80);" & _
    "alter table puntos_parametros add SMTP_CLAVE VARCHAR(80);" & _
    "alter table puntos_parametros add SMTP_FLAG_AUTENTICACION_SSL CHAR(1);" & _
    "alter table puntos_parametros add SMTP_EMAIL_PRUEBA VARCHAR(80);"

            'ejecutar sentencia--------------------------------------------------------------
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            ' GetSqlStringCommand produces a plain text command with no parameters; every table
            ' and column name in the batch is a fixed literal.
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)

            Try
                ' CommandTimeout is in seconds, so 100000000 is about 1157 days and in practice
                ' the call waits for the server however long the ALTER takes.
                SqlStringCommand.CommandTimeout = 100000000
                ' ExecuteNonQuery returns -1 for DDL statements such as ALTER TABLE, and -1 <> 0
                ' gives True, so a batch that runs without error reports True just like the
                ' already-present branch.
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                ' Only the message is kept: the new Exception has no inner exception and a fresh
                ' stack trace, so callers cannot catch SqlException or read its error number.
                Throw New Exception(ex.Message)
            End Try
            '--------------------------------------------------------------------------------

        End If

    End Function

    ''' <summary>
    ''' Adds GLOSA_DETALLE, a text of up to 250 characters, to detalle_despacho, using the same
    ''' check, timeout and True result as the function above.
    ''' </summary>
    Public Shared Function Campo_add_glosa_detalle_detalle_despacho() As Boolean

        If Existe_Campo("glosa_detalle", "detalle_despacho") > 0 Then
            'Indica que la campo YA existe
            Return True
        Else
            Dim sql As String
            sql = "alter table detalle_despacho add GLOSA_DETALLE VARCHAR(250)"

            'ejecutar sentencia--------------------------------------------------------------
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)

            Try
                SqlStringCommand.CommandTimeout = 100000000
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            '--------------------------------------------------------------------------------

        End If

    End Function

    ''' <summary>
    ''' Adds importe_percepcion as decimal(12,2): ten digits before the point and two after, so the
    ''' largest storable value is 9999999999.99.
    ''' </summary>
    Public Shared Function Campo_add_importe_percepcion_detalle_documento() As Boolean

        If Existe_Campo("importe_percepcion", "detalle_documento") > 0 Then
            'Indica que la campo YA existe
            Return True
        Else
            Dim sql As String
            sql = "alter table detalle_documento add importe_percepcion decimal(12,2)"

            'ejecutar sentencia--------------------------------------------------------------
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)

            Try
                SqlStringCommand.CommandTimeout = 100000000
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            '--------------------------------------------------------------------------------

        End If

    End Function

    ''' <summary>
    ''' porc_percepcion has the same decimal(12,2) range as importe_percepcion; the trailing
    ''' semicolon in its single-statement batch changes nothing.
    ''' </summary>
    Public Shared Function Campo_add_porc_percepcion_detalle_documento() As Boolean

        If Existe_Campo("porc_percepcion", "detalle_documento") > 0 Then
            'Indica que la campo YA existe
            Return True
        Else
            Dim sql As String
            sql = "alter table detalle_documento add porc_percepcion decimal(12,2);"

            'ejecutar sentencia--------------------------------------------------------------
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)

            Try
                SqlStringCommand.CommandTimeout = 100000000
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            '--------------------------------------------------------------------------------

        End If

    End Function

    ''' <summary>
    ''' Adds the one-character FLAG_GRAN_COMPRADOR column to EMPRESAS; the name given to
    ''' Existe_Campo matches the one in the ALTER, so a second call takes the early-return branch.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_GRAN_COMPRADOR_EMPRESAS() As Boolean

        If Existe_Campo("FLAG_GRAN_COMPRADOR", "EMPRESAS") > 0 Then
            'Indica que la campo YA existe
            Return True
        Else
            Dim sql As String
            sql = "alter table EMPRESAS add FLAG_GRAN_COMPRADOR CHAR(1)"

            'ejecutar sentencia--------------------------------------------------------------
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)

            Try
                SqlStringCommand.CommandTimeout = 100000000
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            '--------------------------------------------------------------------------------

        End If

    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA as INT to SYS_PARAMETROS; unlike the new tables further down, no foreign
    ''' key to AUDITORIA_TABLA is created for it.
    ''' </summary>
    Public Shared Function Campo_add_IDAUDITORIA_SYS_PARAMETROS() As Boolean

        If Existe_Campo("IDAUDITORIA", "SYS_PARAMETROS") > 0 Then
            'Indica que la campo YA existe
            Return True
        Else
            Dim sql As String
            sql = "alter table SYS_PARAMETROS add IDAUDITORIA INT"

            'ejecutar sentencia--------------------------------------------------------------
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)

            Try
                SqlStringCommand.CommandTimeout = 100000000
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            '--------------------------------------------------------------------------------

        End If

    End Function

    ''' <summary>
    ''' PORC_RETENCION is decimal(8,2): six integer digits and two decimals, so values run up to
    ''' 999999.99.
    ''' </summary>
    Public Shared Function Campo_add_porc_retencion_COMPRAS_ORDEN_CABECERA() As Boolean

        If Existe_Campo("porc_retencion", "COMPRAS_ORDEN_CABECERA") > 0 Then
            'Indica que la campo YA existe
            Return True
        Else
            Dim sql As String
            sql = "alter table COMPRAS_ORDEN_CABECERA add PORC_RETENCION decimal(8,2)"

            'ejecutar sentencia--------------------------------------------------------------
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)

            Try
                SqlStringCommand.CommandTimeout = 100000000
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            '--------------------------------------------------------------------------------

        End If

    End Function

    ''' <summary>
    ''' IMPORTE_RETENCION is decimal(18,2), leaving sixteen integer digits, a much wider range than
    ''' the decimal(8,2) percentage column beside it.
    ''' </summary>
    Public Shared Function Campo_add_importe_retencion_COMPRAS_ORDEN_CABECERA() As Boolean

        If Existe_Campo("importe_retencion", "COMPRAS_ORDEN_CABECERA") > 0 Then
            'Indica que la campo YA existe
            Return True
        Else
            Dim sql As String
            sql = "alter table COMPRAS_ORDEN_CABECERA add IMPORTE_RETENCION decimal(18,2)"

            'ejecutar sentencia--------------------------------------------------------------
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)

            Try
                SqlStringCommand.CommandTimeout = 100000000
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            '--------------------------------------------------------------------------------

        End If

    End Function

    ''' <summary>
    ''' COSTO_AJUSTE is decimal(18,8): ten integer digits and eight decimals, so 1234567890.12345678
    ''' fits but 12345678901 does not.
    ''' </summary>
    Public Shared Function Campo_add_costo_ajuste_detalle_kardex() As Boolean

        If Existe_Campo("COSTO_AJUSTE", "DETALLE_KARDEX") > 0 Then
            'Indica que la campo YA existe
            Return True
        Else
            Dim sql As String
            sql = "alter table DETALLE_KARDEX add COSTO_AJUSTE decimal(18,8)"

            'ejecutar sentencia--------------------------------------------------------------
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)

            Try
                SqlStringCommand.CommandTimeout = 100000000
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            '--------------------------------------------------------------------------------

        End If

    End Function

    ''' <summary>
    ''' Adds COSTO_AJUSTED with the same decimal(18,8) type; its check is separate from the one for
    ''' COSTO_AJUSTE, so either function may run first.
    ''' </summary>
    Public Shared Function Campo_add_costo_ajusteD_detalle_kardex() As Boolean

        If Existe_Campo("COSTO_AJUSTED", "DETALLE_KARDEX") > 0 Then
            'Indica que la campo YA existe
            Return True
        Else
            Dim sql As String
            sql = "alter table DETALLE_KARDEX add COSTO_AJUSTED decimal(18,8)"

            'ejecutar sentencia--------------------------------------------------------------
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)

            Try
                SqlStringCommand.CommandTimeout = 100000000
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            '--------------------------------------------------------------------------------

        End If

    End Function


#End Region

#Region "TABLAS-NUEVAS-Logistica--------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Creates FAMILIA_GRUPOS with IDGRUPO as its clustered primary key and five foreign keys. The
    ''' batch succeeds only if FAMILIA_LINEAS, FAMILIA_SUBLINEAS, FAMILIA_CATEGORIAS, M_ESTADOS and
    ''' AUDITORIA_TABLA already exist. This is the only function in the class that runs its batch
    ''' inside a transaction.
    ''' </summary>
    Public Shared Function Tabla_Add_FAMILIA_GRUPOS() As Boolean

        If Existe_Tabla("FAMILIA_GRUPOS") > 0 Then
            'Indica que la tabla YA existe
            Return True
        Else
            ' Statements in this batch are separated only by whitespace, which T-SQL accepts. Each
            ' foreign key is added WITH CHECK and then enabled by CHECK CONSTRAINT; because the
            ' table is new and empty, the check finds no rows to reject.
            Dim sql As String
            'comando en sql
            sql = "CREATE TABLE [dbo].[FAMILIA_GRUPOS]( " & _
"	[IDGRUPO] [int] NOT NULL, " & _
"	[GRUPO] [varchar](100) NULL, " & _
"	[ABREVIADO] [varchar](30) NULL, " & _
"	[IDCATEGORIA] [int] NULL, " & _
"	[IDLINEA] [int] NULL, " & _
"	[IDSUBLINEA] [int] NULL, " & _
"	[CODIGO_ESTADO] [char](2) NULL, " & _
"	[IDAUDITORIA] [int] NULL, " & _
"	[USUARIO_COMPRADOR] [varchar](30) NULL, " & _
"	[SECUENCIA_GRUPO] [int] NULL, " & _
" CONSTRAINT [XPKFAMILIA_GRUPOS] PRIMARY KEY CLUSTERED " & _
"( " & _
"	[IDGRUPO] ASC " & _
")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
") ON [PRIMARY] " & _
" " & _
"ALTER TABLE [dbo].[FAMILIA_GRUPOS]  WITH CHECK ADD  CONSTRAINT [R_6101234] FOREIGN KEY([IDLINEA]) " & _
"REFERENCES [dbo].[FAMILIA_LINEAS] ([IDLINEA]) " & _
"ALTER TABLE [dbo].[FAMILIA_GRUPOS] CHECK CONSTRAINT [R_6101234] " & _
" " & _
"ALTER TABLE [dbo].[FAMILIA_GRUPOS]  WITH CHECK ADD  CONSTRAINT [R_6181234] FOREIGN KEY([IDSUBLINEA]) " & _
"REFERENCES [dbo].[FAMILIA_SUBLINEAS] ([IDSUBLINEA]) " & _
" " & _
"ALTER TABLE [dbo].[FAMILIA_GRUPOS] CHECK CONSTRAINT [R_6181234] " & _
" " & _
"ALTER TABLE [dbo].[FAMILIA_GRUPOS]  WITH CHECK ADD  CONSTRAINT [R_6191234] FOREIGN KEY([IDCATEGORIA]) " & _
"REFERENCES [dbo].[FAMILIA_CATEGORIAS] ([IDCATEGORIA]) " & _
" " & _
"ALTER TABLE [dbo].[FAMILIA_GRUPOS] CHECK CONSTRAINT [R_6191234] " & _
" " & _
"ALTER TABLE [dbo].[FAMILIA_GRUPOS]  WITH CHECK ADD  CONSTRAINT [R_6241234] FOREIGN KEY([CODIGO_ESTADO]) " & _
"REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO]) " & _
" " & _
"ALTER TABLE [dbo].[FAMILIA_GRUPOS] CHECK CONSTRAINT [R_6241234] " & _
"ALTER TABLE [dbo].[FAMILIA_GRUPOS]  WITH CHECK ADD  CONSTRAINT [R_631234] FOREIGN KEY([IDAUDITORIA]) " & _
"REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA]) " & _
" " & _
"ALTER TABLE [dbo].[FAMILIA_GRUPOS] CHECK CONSTRAINT [R_631234] "

            'ejecutar sentencia
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)
            ' One transaction, so if a later ALTER fails the created table is rolled back and the
            ' next call creates it again together with its constraints.
            Using connection As System.Data.Common.DbConnection = ObjDatabase.CreateConnection()
                ' The connection has to be open before BeginTransaction. The Using block closes it
                ' on every exit, including the Return inside Try and the rethrow.
                connection.Open()
                Dim transaction As System.Data.Common.DbTransaction = connection.BeginTransaction()
                Try
                    ' The same timeout, about 1157 days, applies here; the transaction stays open
                    ' for as long as the batch runs.
                    SqlStringCommand.CommandTimeout = 100000000
                    'Retorna: True o False
                    Dim result As Boolean = (ObjDatabase.ExecuteNonQuery(SqlStringCommand, transaction) <> 0)
                    ' Commit runs only after the whole batch has returned, so the table and all
                    ' five constraints become visible together or not at all.
                    transaction.Commit()
                    Return result
                Catch ex As Exception
                    ' Rollback is wrapped in its own Try, so that if the rollback itself throws,
                    ' the caller still gets the message of the original failure.
                    Try
                        transaction.Rollback()
                    Catch
                    End Try
                    Throw New Exception(ex.Message)
                End Try
            End Using
        End If

    End Function

    ''' <summary>
    ''' Creates IMPORTACIONES_CABECERA and its clustered primary key only. Its foreign keys are
    ''' added later by Tabla_Add_IMPORTACIONES_DETALLE, so this function must run first. The
    ''' user-defined type dbo.CODIGO2 used for CODIGO_MONEDA must already exist in the database, or
    ''' CREATE TABLE fails.
    ''' </summary>
    Public Shared Function Tabla_Add_IMPORTACIONES_CABECERA() As Boolean

        If Existe_Tabla("IMPORTACIONES_CABECERA") > 0 Then
            'Indica que la tabla YA existe
            Return True
        Else
            ' FLAG_ADMISION_TEMPORAL defaults to 'N' through a named constraint. IDIMPORTACION has
            ' no IDENTITY, so every insert must supply its own value.
            Dim sql As String
            'comando en sql
            sql = "CREATE TABLE IMPORTACIONES_CABECERA ( " & _
"     IDIMPORTACION         integer  NOT NULL , " & _
"     ANIO                  int  NULL , " & _
"     NUMERO_IMPORTACION    int  NULL , " & _
"     FECHA_IMPORTACION     datetime  NULL , " & _
"     CODIGO_MONEDA         dbo.CODIGO2  , " & _
"     IDPERSONA             integer  NULL , " & _
"     FECHA_NUMERACION_DUA  datetime  NULL , " & _
"     FECHA_CANCELACION_DUA  datetime  NULL , " & _
"     FLAG_ADMISION_TEMPORAL  char(1)  NULL      CONSTRAINT DF__MOVIMIENT__FLAG___25F56E9F_1012047276           DEFAULT  'N' , " & _
"     GLOSA                 varchar(200)  NULL , " & _
"     IDAUDITORIA           integer  NULL , " & _
"     CODIGO_ESTADO         char(2)  NULL , " & _
"     IDEMPRESA             integer  NULL " & _
")  " & _
"ALTER TABLE IMPORTACIONES_CABECERA      ADD CONSTRAINT  XPKIMPORTACIONES_CABECERA PRIMARY KEY CLUSTERED  " & _
"(IDIMPORTACION  ASC) "

            'ejecutar sentencia
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)
            ' There is no transaction here. If CREATE TABLE succeeds but the primary-key ALTER
            ' fails, the table stays without its key, and the next call returns True because
            ' Existe_Tabla finds it.
            Try
                SqlStringCommand.CommandTimeout = 100000000
                'Retorna: True o False
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' Creates IMPORTACIONES_DETALLE and its primary key, then adds the five foreign keys of
    ''' IMPORTACIONES_CABECERA (to M_MONEDA, M_PERSONAS, AUDITORIA_TABLA, M_ESTADOS and EMPRESAS)
    ''' and two of its own (to IMPORTACIONES_CABECERA and COMPRAS_ORDEN_CABECERA). All of those
    ''' tables must exist beforehand.
    ''' </summary>
    Public Shared Function Tabla_Add_IMPORTACIONES_DETALLE() As Boolean

        If Existe_Tabla("IMPORTACIONES_DETALLE") > 0 Then
            'Indica que la tabla YA existe
            Return True
        Else
            ' IDIMPORTACION_DETALLE is IDENTITY(1,1), so the server numbers rows 1, 2, 3 and so
            ' on. The decimal(38,30) factor columns keep 30 decimals but only 8 integer digits, so
            ' values up to 99999999.99… fit.
            Dim sql As String
            'comando en sql
            sql = "CREATE TABLE IMPORTACIONES_DETALLE ( " & _
"     IDIMPORTACION         integer  NOT NULL , " & _
"     IDIMPORTACION_DETALLE  integer  IDENTITY (1,1) , " & _
"     CANTIDAD              decimal(18,8)  NULL , " & _
"     TIPO_CAMBIO           decimal(18,8)  NULL , " & _
"     VALOR_FOB             decimal(18,8)  NULL , " & _
"     PRECIO_FOB_UNITARIO   decimal(18,8)  NULL , " & _
"     VALOR_FOB_TOTAL_MN    decimal(18,8)  NULL , " & _
"     VALOR_FOB_TOTAL_ME    decimal(18,8)  NULL , " & _
"     COSTO_UNITARIO_RESULTADO  decimal(18,8)  NULL , " & _
"     IDORDEN               integer  NULL , " & _
"     FACTOR_CANTIDAD       decimal(18,8)  NULL , " & _
"     FACTOR_VALOR_FOB_MN   decimal(38,30)  NULL , " & _
"     TIPO_CAMBIO_DOLARES   decimal(18,8)  NULL , " & _
"     TIPO_CAMBIO_SISTEMA   decimal(18,8)  NULL , " & _
"     FACTOR_FOB_UNITARIO   decimal(38,30)  NULL " & _
")  " & _
"ALTER TABLE IMPORTACIONES_DETALLE      ADD CONSTRAINT  XPKIMPORTACIONES_DETALLE PRIMARY KEY   CLUSTERED  " & _
"(IDIMPORTACION_DETALLE  ASC)  " & _
"ALTER TABLE IMPORTACIONES_CABECERA      ADD CONSTRAINT  R_8521234 FOREIGN KEY (CODIGO_MONEDA) REFERENCES  " & _
"M_MONEDA(CODIGO_MONEDA)          ON DELETE NO ACTION          ON UPDATE NO ACTION  ALTER TABLE IMPORTACIONES_CABECERA      ADD CONSTRAINT  R_8531234 " & _
"FOREIGN KEY (IDPERSONA) REFERENCES  M_PERSONAS(IDPERSONA)          ON DELETE NO ACTION          ON UPDATE NO ACTION  ALTER TABLE IMPORTACIONES_CABECERA    " & _
"  ADD CONSTRAINT  R_8541234 FOREIGN KEY (IDAUDITORIA) REFERENCES  AUDITORIA_TABLA(IDAUDITORIA)          ON DELETE NO ACTION          ON " & _
"UPDATE NO ACTION  ALTER TABLE IMPORTACIONES_CABECERA      ADD CONSTRAINT  R_8551234 FOREIGN KEY (CODIGO_ESTADO) REFERENCES  M_ESTADOS(CODIGO_ESTADO)          " & _
"ON DELETE NO ACTION          ON UPDATE NO ACTION ALTER TABLE IMPORTACIONES_CABECERA      ADD CONSTRAINT  R_8571234 FOREIGN KEY (IDEMPRESA) REFERENCES " & _
" EMPRESAS(IDEMPRESA)          ON DELETE NO ACTION          ON UPDATE NO ACTION  " & _
"ALTER TABLE IMPORTACIONES_DETALLE      ADD CONSTRAINT  R_8561234 FOREIGN KEY (IDIMPORTACION) REFERENCES  " & _
"IMPORTACIONES_CABECERA(IDIMPORTACION)          ON DELETE NO ACTION          ON UPDATE NO ACTION  ALTER TABLE IMPORTACIONES_DETALLE      ADD " & _
"CONSTRAINT  R_8581234 FOREIGN KEY (IDORDEN) REFERENCES  COMPRAS_ORDEN_CABECERA(IDORDEN)          ON DELETE NO ACTION          ON UPDATE NO ACTION "

            'ejecutar sentencia
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)
            ' Statements run one by one without a transaction. If one ALTER fails, the objects
            ' created before it remain; once IMPORTACIONES_DETALLE exists, later calls return True
            ' and the constraints after the failing statement are not retried.
            Try
                SqlStringCommand.CommandTimeout = 100000000
                'Retorna: True o False
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' Creates IMPORTACIONES_CONCEPTOS with a non-identity key IDIMPORTACION_CONCEPTO. Its foreign
    ''' keys to AUDITORIA_TABLA and M_ESTADOS are added by Tabla_Add_IMPORTACIONES_GASTOS, not here.
    ''' </summary>
    Public Shared Function Tabla_Add_IMPORTACIONES_CONCEPTOS() As Boolean

        If Existe_Tabla("IMPORTACIONES_CONCEPTOS") > 0 Then
            'Indica que la tabla YA existe
            Return True
        Else
            Dim sql As String
            'comando en sql
            sql = "CREATE TABLE IMPORTACIONES_CONCEPTOS ( " & _
"     IDIMPORTACION_CONCEPTO  integer  NOT NULL , " & _
"     CONCEPTO              varchar(100)  NULL , " & _
"     ABREVIADO             varchar(50)  NULL , " & _
"     IDAUDITORIA           integer  NULL , " & _
"     CODIGO_ESTADO         char(2)  NULL " & _
")  " & _
"ALTER TABLE IMPORTACIONES_CONCEPTOS      ADD CONSTRAINT  XPKIMPORTACIONES_CONCEPTOS PRIMARY KEY CLUSTERED  " & _
"(IDIMPORTACION_CONCEPTO  ASC) "

            'ejecutar sentencia
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)
            ' Only CREATE TABLE and the primary key run here, so nothing in this batch depends on
            ' another table existing.
            Try
                SqlStringCommand.CommandTimeout = 100000000
                'Retorna: True o False
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' Creates IMPORTACIONES_GASTOS with an IDENTITY key and adds foreign keys for both it and
    ''' IMPORTACIONES_CONCEPTOS. It therefore has to run after Tabla_Add_IMPORTACIONES_CABECERA and
    ''' Tabla_Add_IMPORTACIONES_CONCEPTOS, and CABECERA_PROVISION, M_PERSONAS, M_MONEDA, M_ESTADOS
    ''' and AUDITORIA_TABLA must exist.
    ''' </summary>
    Public Shared Function Tabla_Add_IMPORTACIONES_GASTOS() As Boolean

        If Existe_Tabla("IMPORTACIONES_GASTOS") > 0 Then
            'Indica que la tabla YA existe
            Return True
        Else
            ' FLAG_AUTOMATICO defaults to 'S' through a named constraint, so rows inserted without
            ' it are marked 'S'. IDIMPORTACION is nullable, so an expense row may be stored
            ' without linking to an import.
            Dim sql As String
            'comando en sql
            sql = "CREATE TABLE IMPORTACIONES_GASTOS ( " & _
"     IDIMPORTACION_GASTO   integer  IDENTITY (1,1) , " & _
"     IDIMPORTACION         integer  NULL , " & _
"     FECHA                 datetime  NULL , " & _
"     GLOSA                 varchar(150)  NULL , " & _
"     IDPERSONA             integer  NULL , " & _
"     IDIMPORTACION_CONCEPTO  integer  NULL , " & _
"     CODIGO_MONEDA         dbo.CODIGO2  , " & _
"     IMPORTE_TOTAL         decimal(18,8)  NULL , " & _
"     IMPORTE_TOTAL_MN      decimal(18,8)  NULL , " & _
"     TIPO_CAMBIO           decimal(18,8)  NULL , " & _
"     FLAG_AUTOMATICO       char(1)  NULL      CONSTRAINT DF__SYS_USUAR__FLAG___3517B69E_424758728           DEFAULT  'S' , " & _
"     IMPORTE_TOTAL_ME      decimal(18,8)  NULL , " & _
"     IDPROVISION           integer  NULL , " & _
"     IDAUDITORIA           integer  NULL , " & _
"     CODIGO_ESTADO         char(2)  NULL " & _
")  " & _
"ALTER TABLE IMPORTACIONES_GASTOS      ADD CONSTRAINT  XPKIMPORTACIONES_GASTOS PRIMARY KEY   CLUSTERED  " & _
"(IDIMPORTACION_GASTO  ASC)  " & _
"ALTER TABLE IMPORTACIONES_CONCEPTOS      ADD CONSTRAINT  R_8622345 FOREIGN KEY (IDAUDITORIA) REFERENCES  " & _
"AUDITORIA_TABLA(IDAUDITORIA)          ON DELETE NO ACTION          ON UPDATE NO ACTION  ALTER TABLE IMPORTACIONES_CONCEPTOS      ADD CONSTRAINT  R_8632345 " & _
"FOREIGN KEY (CODIGO_ESTADO) REFERENCES  M_ESTADOS(CODIGO_ESTADO)          ON DELETE NO ACTION          ON UPDATE NO ACTION  " & _
"ALTER TABLE IMPORTACIONES_GASTOS      ADD CONSTRAINT  R_8592345 FOREIGN KEY (IDIMPORTACION) REFERENCES  " & _
"IMPORTACIONES_CABECERA(IDIMPORTACION)          ON DELETE NO ACTION          ON UPDATE NO ACTION  " & _
"ALTER TABLE IMPORTACIONES_GASTOS      ADD CONSTRAINT  R_8602345 FOREIGN KEY (IDPERSONA) REFERENCES  " & _
"M_PERSONAS(IDPERSONA)          ON DELETE NO ACTION          ON UPDATE NO ACTION  " & _
"ALTER TABLE IMPORTACIONES_GASTOS      ADD CONSTRAINT  R_8612345 FOREIGN KEY (IDIMPORTACION_CONCEPTO)  " & _
"REFERENCES IMPORTACIONES_CONCEPTOS(IDIMPORTACION_CONCEPTO)          ON DELETE NO ACTION          ON UPDATE NO ACTION  " & _
"ALTER TABLE IMPORTACIONES_GASTOS      ADD CONSTRAINT  R_8642345 FOREIGN KEY (CODIGO_MONEDA) REFERENCES  " & _
"M_MONEDA(CODIGO_MONEDA)          ON DELETE NO ACTION          ON UPDATE NO ACTION  ALTER TABLE IMPORTACIONES_GASTOS      ADD CONSTRAINT  R_8652345 " & _
"FOREIGN KEY (IDPROVISION) REFERENCES  CABECERA_PROVISION(IDPROVISION)          ON DELETE NO ACTION          ON UPDATE NO ACTION  ALTER TABLE " & _
"IMPORTACIONES_GASTOS      ADD CONSTRAINT  R_8662345 FOREIGN KEY (IDAUDITORIA) REFERENCES  AUDITORIA_TABLA(IDAUDITORIA)          ON DELETE NO ACTION          " & _
"ON UPDATE NO ACTION  ALTER TABLE IMPORTACIONES_GASTOS      ADD CONSTRAINT  R_8672345 FOREIGN KEY (CODIGO_ESTADO) REFERENCES  M_ESTADOS(CODIGO_ESTADO)        " & _
"  ON DELETE NO ACTION          ON UPDATE NO ACTION "

            'ejecutar sentencia
            Dim ObjDatabase As New SqlDatabase(General.Conexion)
            Dim SqlStringCommand = ObjDatabase.GetSqlStringCommand(sql)
            ' As with the other import tables, a failure partway through leaves earlier statements
            ' applied, and the message comes back wrapped in a plain Exception.
            Try
                SqlStringCommand.CommandTimeout = 100000000
                'Retorna: True o False
                Return (ObjDatabase.ExecuteNonQuery(SqlStringCommand) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

#End Region

End Class
