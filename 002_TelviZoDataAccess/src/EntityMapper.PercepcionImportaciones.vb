' Adds columns to existing SQL Server tables and creates the product-family and import tables,
' each through a shared function that can safely be called again. Every function first calls
' Existe_Campo or Existe_Tabla and returns True at once when the object is already there;
' otherwise it runs one DDL batch through a SqlDatabase built on General.Conexion. Several table
' batches add foreign keys to tables that a different method creates, so callers must keep an
' order: FAMILIA_SUBLINEAS before FAMILIA_GRUPOS, and IMPORTACIONES_CABECERA and
' IMPORTACIONES_CONCEPTOS before IMPORTACIONES_DETALLE and IMPORTACIONES_GASTOS. Any database
' error reaches the caller as a plain System.Exception that carries only the message.
Imports System.Data.Odbc
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports TelviZo.BusinessEntities
Imports Utilitarios


Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data

Partial Public Class EntityMapper


#Region "dbo - Campos"
    ''' <summary>
    ''' Adds a nullable decimal(12,2) column, which holds up to 10 integer digits and 2 decimals, so
    ''' its largest value is 9999999999.99. Existing rows get NULL because the ALTER gives no
    ''' default. Thanks to the Existe_Campo check, a second call returns True before any DDL runs.
    ''' </summary>
    Public Shared Function Campo_add_importe_percepcion_detalle_documento() As Boolean
        If Existe_Campo("importe_percepcion", "detalle_documento") > 0 Then Return True

        Dim strSql As String = "alter table detalle_documento add importe_percepcion decimal(12,2)"
        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        ' A new SqlDatabase is built from General.Conexion on every call, and nothing is kept
        ' between calls or shared with the other methods.
        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(strSql)
        Try
            ' CommandTimeout is counted in seconds, so 100000000 is about 1157 days, and the
            ' client never cuts off the ALTER, even while it waits for locks on a busy table.
            dbCommand.CommandTimeout = 100000000
            ' ExecuteNonQuery reports -1 rows for DDL such as ALTER TABLE, so -1 <> 0 yields True
            ' on success. A failed ALTER throws instead of returning False, so callers should not
            ' treat False as the failure signal.
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            ' Re-raising as System.Exception keeps only the message text, so callers cannot catch
            ' SqlException by type or read its error number, and the stack trace starts here.
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same check-then-ALTER pattern for a rate column. With decimal(12,2), a value such
    ''' as 0.125 cannot be kept exactly because only two decimals are stored.
    ''' </summary>
    Public Shared Function Campo_add_porc_percepcion_detalle_documento() As Boolean
        If Existe_Campo("porc_percepcion", "detalle_documento") > 0 Then Return True

        ' The trailing semicolon only ends the one statement, and the batch still holds a single
        ' ALTER.
        Dim strSql As String = "alter table detalle_documento add porc_percepcion decimal(12,2);"
        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(strSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds a nullable one-character flag with no default and no CHECK constraint, so existing rows
    ''' read NULL and the database accepts any single character.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_GRAN_COMPRADOR_EMPRESAS() As Boolean
        If Existe_Campo("FLAG_GRAN_COMPRADOR", "EMPRESAS") > 0 Then Return True

        Dim strSql As String = "alter table EMPRESAS add FLAG_GRAN_COMPRADOR CHAR(1)"
        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(strSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds a nullable INT to SYS_PARAMETROS. Unlike the table scripts below, it creates no foreign
    ''' key to AUDITORIA_TABLA, so the database does not check values in this column against that
    ''' table.
    ''' </summary>
    Public Shared Function Campo_add_IDAUDITORIA_SYS_PARAMETROS() As Boolean
        If Existe_Campo("IDAUDITORIA", "SYS_PARAMETROS") > 0 Then Return True

        Dim strSql As String = "alter table SYS_PARAMETROS add IDAUDITORIA INT"
        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(strSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' decimal(8,2) leaves 6 integer digits, so the largest storable value is 999999.99 and a rate
    ''' of 100.00 fits easily.
    ''' </summary>
    Public Shared Function Campo_add_porc_retencion_COMPRAS_ORDEN_CABECERA() As Boolean
        If Existe_Campo("porc_retencion", "COMPRAS_ORDEN_CABECERA") > 0 Then Return True

        Dim strSql As String = "alter table COMPRAS_ORDEN_CABECERA add PORC_RETENCION decimal(8,2)"
        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(strSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The amount column is wider than the rate column beside it: decimal(18,2) holds 16 integer
    ''' digits, up to 9999999999999999.99.
    ''' </summary>
    Public Shared Function Campo_add_importe_retencion_COMPRAS_ORDEN_CABECERA() As Boolean
        If Existe_Campo("importe_retencion", "COMPRAS_ORDEN_CABECERA") > 0 Then Return True

        Dim strSql As String = "alter table COMPRAS_ORDEN_CABECERA add IMPORTE_RETENCION decimal(18,2)"
        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(strSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' decimal(18,8) keeps 8 decimals for costs, so a value like 12.34567891 is stored exactly,
    ''' with up to 10 integer digits before the point.
    ''' </summary>
    Public Shared Function Campo_add_costo_ajuste_detalle_kardex() As Boolean
        If Existe_Campo("COSTO_AJUSTE", "DETALLE_KARDEX") > 0 Then Return True

        Dim strSql As String = "alter table DETALLE_KARDEX add COSTO_AJUSTE decimal(18,8)"
        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(strSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This companion column has the same type, and the check and the ALTER both name
    ''' COSTO_AJUSTED. Each kardex column is therefore tested and added on its own, and either one
    ''' can exist without the other.
    ''' </summary>
    Public Shared Function Campo_add_costo_ajusteD_detalle_kardex() As Boolean
        If Existe_Campo("COSTO_AJUSTED", "DETALLE_KARDEX") > 0 Then Return True

        Dim strSql As String = "alter table DETALLE_KARDEX add COSTO_AJUSTED decimal(18,8)"
        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(strSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "dbo - Tablas"
    ''' <summary>
    ''' Creates the product group table with an INT key that the caller must supply, because IDGRUPO
    ''' has no IDENTITY. Its five foreign keys need FAMILIA_LINEAS, FAMILIA_SUBLINEAS,
    ''' FAMILIA_CATEGORIAS, M_ESTADOS and AUDITORIA_TABLA to exist already, so
    ''' Tabla_Add_FAMILIA_SUBLINEAS has to run first.
    ''' </summary>
    Public Shared Function Tabla_Add_FAMILIA_GRUPOS() As Boolean
        ' Only the table's presence is checked, here and in every table method. This batch runs
        ' in one transaction, so if a later ALTER fails the created table is rolled back and the
        ' next call creates it again together with its constraints.
        If Existe_Tabla("FAMILIA_GRUPOS") > 0 Then Return True


        Dim SKRIPT As String
        ' Each ADD CONSTRAINT WITH CHECK validates the existing rows, and a table created in the
        ' same batch has none, so it cannot fail on data. The CHECK CONSTRAINT that follows only
        ' leaves the key enabled. Constraint names are database-wide, so each R_ name must not
        ' already exist anywhere.
        SKRIPT = "CREATE TABLE [dbo].[FAMILIA_GRUPOS]( " & _
        vbTab & "[IDGRUPO] [int] NOT NULL, " & _
        vbTab & "[GRUPO] [varchar](100) NULL, " & _
        vbTab & "[ABREVIADO] [varchar](30) NULL, " & _
        vbTab & "[IDCATEGORIA] [int] NULL, " & _
        vbTab & "[IDLINEA] [int] NULL, " & _
        vbTab & "[IDSUBLINEA] [int] NULL, " & _
        vbTab & "[CODIGO_ESTADO] [char](2) NULL, " & _
        vbTab & "[IDAUDITORIA] [int] NULL, " & _
        vbTab & "[USUARIO_COMPRADOR] [varchar](30) NULL, " & _
        vbTab & "[SECUENCIA_GRUPO] [int] NULL, " & _
        " CONSTRAINT [XPKFAMILIA_GRUPOS] PRIMARY KEY CLUSTERED " & _
        " ( " & _
        vbTab & "[IDGRUPO] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
        ") ON [PRIMARY] " & _
        " ALTER TABLE [dbo].[FAMILIA_GRUPOS]  WITH CHECK ADD  CONSTRAINT [R_6101234] FOREIGN KEY([IDLINEA])" & _
        " REFERENCES [dbo].[FAMILIA_LINEAS] ([IDLINEA])" & _
        " ALTER TABLE [dbo].[FAMILIA_GRUPOS] CHECK CONSTRAINT [R_6101234] " & _
        " ALTER TABLE [dbo].[FAMILIA_GRUPOS]  WITH CHECK ADD  CONSTRAINT [R_6181234] FOREIGN KEY([IDSUBLINEA])" & _
        " REFERENCES [dbo].[FAMILIA_SUBLINEAS] ([IDSUBLINEA]) " & _
        " ALTER TABLE [dbo].[FAMILIA_GRUPOS] CHECK CONSTRAINT [R_6181234] " & _
        " ALTER TABLE [dbo].[FAMILIA_GRUPOS]  WITH CHECK ADD  CONSTRAINT [R_6191234] FOREIGN KEY([IDCATEGORIA])" & _
        " REFERENCES [dbo].[FAMILIA_CATEGORIAS] ([IDCATEGORIA]) " & _
        " ALTER TABLE [dbo].[FAMILIA_GRUPOS] CHECK CONSTRAINT [R_6191234] " & _
        " ALTER TABLE [dbo].[FAMILIA_GRUPOS]  WITH CHECK ADD  CONSTRAINT [R_6241234] FOREIGN KEY([CODIGO_ESTADO])" & _
        " REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO]) " & _
        " ALTER TABLE [dbo].[FAMILIA_GRUPOS] CHECK CONSTRAINT [R_6241234]" & _
        " ALTER TABLE [dbo].[FAMILIA_GRUPOS]  WITH CHECK ADD  CONSTRAINT [R_631234] FOREIGN KEY([IDAUDITORIA])" & _
        " REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA]) " & _
        " ALTER TABLE [dbo].[FAMILIA_GRUPOS] CHECK CONSTRAINT [R_631234] "


        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(SKRIPT)

        ' The Using block closes the connection on every exit path, including the rethrow in the
        ' Catch.
        Using connection As DbConnection = db.CreateConnection()
            connection.Open()
            ' The transaction is tied to this opened connection. Passing it to ExecuteNonQuery
            ' makes the command run on that connection, so the CREATE and all the ALTERs commit or
            ' roll back together.
            Dim transaction As DbTransaction = connection.BeginTransaction()
            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Boolean = db.ExecuteNonQuery(dbCommand, transaction) <> 0
                transaction.Commit()
                ' result is returned only after Commit succeeds. A failing Commit lands in the
                ' Catch and attempts a rollback.
                Return result
            Catch ex As Exception
                ' Rollback has its own Try because SQL Server may already have ended the
                ' transaction after a severe error. A second exception here would otherwise
                ' replace the original message that is rethrown below.
                Try
                    transaction.Rollback()
                Catch
                End Try
                Throw New System.Exception(ex.Message)
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Creates the import header with IDIMPORTACION as a plain NOT NULL INT, so each insert must
    ''' supply the key. CODIGO_MONEDA uses the user-defined type dbo.CODIGO2, which must exist
    ''' before this runs. The header's foreign keys are not created here;
    ''' Tabla_Add_IMPORTACIONES_DETALLE adds them.
    ''' </summary>
    Public Shared Function Tabla_Add_IMPORTACIONES_CABECERA() As Boolean
        If Existe_Tabla("IMPORTACIONES_CABECERA") > 0 Then Return True


        Dim SKRIPT As String
        ' FLAG_ADMISION_TEMPORAL gets 'N' when an insert leaves it out. The primary key is added
        ' by a separate ALTER in the same batch, with no transaction around it, so if that ALTER
        ' fails the table stays without a key.
        SKRIPT = "CREATE TABLE IMPORTACIONES_CABECERA ( " & _
        "     IDIMPORTACION         integer  NOT NULL , " & _
        "     ANIO                  int  NULL , " & _
        "     NUMERO_IMPORTACION    int  NULL , " & _
        "     FECHA_IMPORTACION     datetime  NULL , " & _
        "     CODIGO_MONEDA         dbo.CODIGO2  , " & _
        "     IDPERSONA             integer  NULL , " & _
        "     FECHA_NUMERACION_DUA  datetime  NULL , " & _
        "     FECHA_CANCELACION_DUA  datetime  NULL , " & _
        "     FLAG_ADMISION_TEMPORAL  char(1)  NULL " & _
        "     CONSTRAINT DF__MOVIMIENT__FLAG___25F56E9F_1012047276 " & _
        "          DEFAULT  'N' , " & _
        "     GLOSA                 varchar(200)  NULL , " & _
        "     IDAUDITORIA           integer  NULL , " & _
        "     CODIGO_ESTADO         char(2)  NULL , " & _
        "     IDEMPRESA             integer  NULL ) " & _
        " ALTER TABLE IMPORTACIONES_CABECERA" & _
        "      ADD CONSTRAINT  XPKIMPORTACIONES_CABECERA PRIMARY KEY CLUSTERED " & _
        " (IDIMPORTACION  ASC) "


        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(SKRIPT)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates the import detail lines and, in the same batch, every foreign key of
    ''' IMPORTACIONES_CABECERA, so the header method must run first. M_MONEDA, M_PERSONAS,
    ''' AUDITORIA_TABLA, M_ESTADOS, EMPRESAS and COMPRAS_ORDEN_CABECERA must also exist. Once this
    ''' table exists, the early return means the header constraints are never attempted again.
    ''' </summary>
    Public Shared Function Tabla_Add_IMPORTACIONES_DETALLE() As Boolean
        If Existe_Tabla("IMPORTACIONES_DETALLE") > 0 Then Return True


        Dim SKRIPT As String
        ' IDIMPORTACION_DETALLE is IDENTITY(1,1), so the database assigns 1 to the first row, 2 to
        ' the next, and so on. The two factor columns use decimal(38,30), leaving 8 integer digits
        ' and 30 decimals, so a ratio such as 1/3 keeps 30 decimal places.
        SKRIPT = "CREATE TABLE IMPORTACIONES_DETALLE ( " & _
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
        "     FACTOR_FOB_UNITARIO   decimal(38,30)  NULL ) " & _
        " ALTER TABLE IMPORTACIONES_DETALLE" & _
        "      ADD CONSTRAINT  XPKIMPORTACIONES_DETALLE PRIMARY KEY   CLUSTERED " & _
        " (IDIMPORTACION_DETALLE  ASC) " & _
        " ALTER TABLE IMPORTACIONES_CABECERA" & _
        "      ADD CONSTRAINT  R_8521234 FOREIGN KEY (CODIGO_MONEDA)" & _
        " REFERENCES  M_MONEDA(CODIGO_MONEDA)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION " & _
        " ALTER TABLE IMPORTACIONES_CABECERA" & _
        "      ADD CONSTRAINT  R_8531234 FOREIGN KEY (IDPERSONA)" & _
        " REFERENCES  M_PERSONAS(IDPERSONA)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION " & _
        " ALTER TABLE IMPORTACIONES_CABECERA" & _
        "      ADD CONSTRAINT  R_8541234 FOREIGN KEY (IDAUDITORIA)" & _
        " REFERENCES  AUDITORIA_TABLA(IDAUDITORIA)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION " & _
        " ALTER TABLE IMPORTACIONES_CABECERA" & _
        "      ADD CONSTRAINT  R_8551234 FOREIGN KEY (CODIGO_ESTADO)" & _
        " REFERENCES  M_ESTADOS(CODIGO_ESTADO)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION" & _
        " ALTER TABLE IMPORTACIONES_CABECERA" & _
        "      ADD CONSTRAINT  R_8571234 FOREIGN KEY (IDEMPRESA)" & _
        " REFERENCES  EMPRESAS(IDEMPRESA)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION " & _
        " ALTER TABLE IMPORTACIONES_DETALLE" & _
        "      ADD CONSTRAINT  R_8561234 FOREIGN KEY (IDIMPORTACION)" & _
        " REFERENCES  IMPORTACIONES_CABECERA(IDIMPORTACION)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION " & _
        " ALTER TABLE IMPORTACIONES_DETALLE" & _
        "      ADD CONSTRAINT  R_8581234 FOREIGN KEY (IDORDEN)" & _
        " REFERENCES  COMPRAS_ORDEN_CABECERA(IDORDEN)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION "


        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(SKRIPT)

        ' No transaction wraps this batch. If one ALTER fails, for example the key to
        ' COMPRAS_ORDEN_CABECERA, the statements that already completed stay applied, including
        ' the detail table itself.
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates the expense concept catalogue with a caller-supplied INT key. Its foreign keys to
    ''' AUDITORIA_TABLA and M_ESTADOS are added by Tabla_Add_IMPORTACIONES_GASTOS, so both methods
    ''' must run before the catalogue is fully constrained.
    ''' </summary>
    Public Shared Function Tabla_Add_IMPORTACIONES_CONCEPTOS() As Boolean
        If Existe_Tabla("IMPORTACIONES_CONCEPTOS") > 0 Then Return True


        Dim SKRIPT As String
        SKRIPT = "CREATE TABLE IMPORTACIONES_CONCEPTOS ( " & _
        "     IDIMPORTACION_CONCEPTO  integer  NOT NULL , " & _
        "     CONCEPTO              varchar(100)  NULL , " & _
        "     ABREVIADO             varchar(50)  NULL , " & _
        "     IDAUDITORIA           integer  NULL , " & _
        "     CODIGO_ESTADO         char(2)  NULL ) " & _
        " ALTER TABLE IMPORTACIONES_CONCEPTOS" & _
        "      ADD CONSTRAINT  XPKIMPORTACIONES_CONCEPTOS PRIMARY KEY CLUSTERED " & _
        " (IDIMPORTACION_CONCEPTO  ASC) "


        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(SKRIPT)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates the import expense table, then adds the pending foreign keys of
    ''' IMPORTACIONES_CONCEPTOS and its own keys to IMPORTACIONES_CABECERA, M_PERSONAS,
    ''' IMPORTACIONES_CONCEPTOS, M_MONEDA, CABECERA_PROVISION, AUDITORIA_TABLA and M_ESTADOS. The
    ''' header and concept methods must therefore run before this one.
    ''' </summary>
    Public Shared Function Tabla_Add_IMPORTACIONES_GASTOS() As Boolean
        If Existe_Tabla("IMPORTACIONES_GASTOS") > 0 Then Return True


        Dim SKRIPT As String
        ' IDIMPORTACION_GASTO is IDENTITY(1,1), and FLAG_AUTOMATICO gets 'S' when an insert leaves
        ' it out. IMPORTE_TOTAL, IMPORTE_TOTAL_MN and IMPORTE_TOTAL_ME are separate decimal(18,8)
        ' columns with up to 10 integer digits each, and no constraint ties their values to each
        ' other or to TIPO_CAMBIO.
        SKRIPT = "CREATE TABLE IMPORTACIONES_GASTOS ( " & _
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
        "     FLAG_AUTOMATICO       char(1)  NULL " & _
        "     CONSTRAINT DF__SYS_USUAR__FLAG___3517B69E_424758728 " & _
        "          DEFAULT  'S' , " & _
        "     IMPORTE_TOTAL_ME      decimal(18,8)  NULL , " & _
        "     IDPROVISION           integer  NULL , " & _
        "     IDAUDITORIA           integer  NULL , " & _
        "     CODIGO_ESTADO         char(2)  NULL ) " & _
        " ALTER TABLE IMPORTACIONES_GASTOS" & _
        "      ADD CONSTRAINT  XPKIMPORTACIONES_GASTOS PRIMARY KEY   CLUSTERED " & _
        " (IDIMPORTACION_GASTO  ASC) " & _
        " ALTER TABLE IMPORTACIONES_CONCEPTOS" & _
        "      ADD CONSTRAINT  R_8622345 FOREIGN KEY (IDAUDITORIA)" & _
        " REFERENCES  AUDITORIA_TABLA(IDAUDITORIA)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION " & _
        " ALTER TABLE IMPORTACIONES_CONCEPTOS" & _
        "      ADD CONSTRAINT  R_8632345 FOREIGN KEY (CODIGO_ESTADO)" & _
        " REFERENCES  M_ESTADOS(CODIGO_ESTADO)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION " & _
        " ALTER TABLE IMPORTACIONES_GASTOS" & _
        "      ADD CONSTRAINT  R_8592345 FOREIGN KEY (IDIMPORTACION)" & _
        " REFERENCES  IMPORTACIONES_CABECERA(IDIMPORTACION)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION " & _
        " ALTER TABLE IMPORTACIONES_GASTOS" & _
        "      ADD CONSTRAINT  R_8602345 FOREIGN KEY (IDPERSONA)" & _
        " REFERENCES  M_PERSONAS(IDPERSONA)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION " & _
        " ALTER TABLE IMPORTACIONES_GASTOS" & _
        "      ADD CONSTRAINT  R_8612345 FOREIGN KEY (IDIMPORTACION_CONCEPTO) " & _
        " REFERENCES IMPORTACIONES_CONCEPTOS(IDIMPORTACION_CONCEPTO)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION " & _
        " ALTER TABLE IMPORTACIONES_GASTOS" & _
        "      ADD CONSTRAINT  R_8642345 FOREIGN KEY (CODIGO_MONEDA)" & _
        " REFERENCES  M_MONEDA(CODIGO_MONEDA)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION " & _
        " ALTER TABLE IMPORTACIONES_GASTOS" & _
        "      ADD CONSTRAINT  R_8652345 FOREIGN KEY (IDPROVISION)" & _
        " REFERENCES  CABECERA_PROVISION(IDPROVISION)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION " & _
        " ALTER TABLE IMPORTACIONES_GASTOS" & _
        "      ADD CONSTRAINT  R_8662345 FOREIGN KEY (IDAUDITORIA)" & _
        " REFERENCES  AUDITORIA_TABLA(IDAUDITORIA)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION " & _
        " ALTER TABLE IMPORTACIONES_GASTOS" & _
        "      ADD CONSTRAINT  R_8672345 FOREIGN KEY (CODIGO_ESTADO)" & _
        " REFERENCES  M_ESTADOS(CODIGO_ESTADO)" & _
        "          ON DELETE NO ACTION" & _
        "          ON UPDATE NO ACTION "


        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(SKRIPT)

        ' As in the detail method, any ALTER that completed before a failure stays in place,
        ' because no transaction is opened here.
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates the subline table with a caller-supplied INT key and foreign keys to
    ''' FAMILIA_CATEGORIAS, FAMILIA_LINEAS, M_ESTADOS and AUDITORIA_TABLA, all of which must exist
    ''' first. FAMILIA_GRUPOS references this table, so this method must run before
    ''' Tabla_Add_FAMILIA_GRUPOS.
    ''' </summary>
    Public Shared Function Tabla_Add_FAMILIA_SUBLINEAS() As Boolean
        If Existe_Tabla("FAMILIA_SUBLINEAS") > 0 Then Return True


        Dim SKRIPT As String
        ' IDCATEGORIA gets two foreign keys under different names to the same column of
        ' FAMILIA_CATEGORIAS, and the database enforces both on every insert and update. If either
        ' name already exists in the database, that ALTER fails.
        SKRIPT = "CREATE TABLE [dbo].[FAMILIA_SUBLINEAS]( " & _
        vbTab & "[IDSUBLINEA] [int] NOT NULL, " & _
        vbTab & "[SUBLINEA] [varchar](100) NULL, " & _
        vbTab & "[ABREVIADO] [varchar](30) NULL, " & _
        vbTab & "[IDCATEGORIA] [int] NULL, " & _
        vbTab & "[IDLINEA] [int] NULL, " & _
        vbTab & "[CODIGO_ESTADO] [char](2) NULL, " & _
        vbTab & "[IDAUDITORIA] [int] NULL, " & _
        vbTab & "[usuario_comprador] [varchar](30) NULL, " & _
        vbTab & "[secuencia_sublinea] [int] NULL, " & _
        " CONSTRAINT [XPKFAMILIA_SUBLINEAS] PRIMARY KEY CLUSTERED " & _
        " (" & vbTab & "[IDSUBLINEA] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
        ") ON [PRIMARY] " & _
        " ALTER TABLE [dbo].[FAMILIA_SUBLINEAS]  WITH CHECK ADD  CONSTRAINT [R_60911223344] FOREIGN KEY([IDCATEGORIA])" & _
        " REFERENCES [dbo].[FAMILIA_CATEGORIAS] ([IDCATEGORIA])" & _
        " ALTER TABLE [dbo].[FAMILIA_SUBLINEAS] CHECK CONSTRAINT [R_60911223344] " & _
        " ALTER TABLE [dbo].[FAMILIA_SUBLINEAS]  WITH CHECK ADD  CONSTRAINT [R_6091234] FOREIGN KEY([IDCATEGORIA])" & _
        " REFERENCES [dbo].[FAMILIA_CATEGORIAS] ([IDCATEGORIA]) " & _
        " ALTER TABLE [dbo].[FAMILIA_SUBLINEAS] CHECK CONSTRAINT [R_6091234] " & _
        " ALTER TABLE [dbo].[FAMILIA_SUBLINEAS]  WITH CHECK ADD  CONSTRAINT [R_61011223344] FOREIGN KEY([IDLINEA])" & _
        " REFERENCES [dbo].[FAMILIA_LINEAS] ([IDLINEA]) " & _
        " ALTER TABLE [dbo].[FAMILIA_SUBLINEAS] CHECK CONSTRAINT [R_61011223344] " & _
        " ALTER TABLE [dbo].[FAMILIA_SUBLINEAS]  WITH CHECK ADD  CONSTRAINT [R_62411223344] FOREIGN KEY([CODIGO_ESTADO])" & _
        " REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO]) " & _
        " ALTER TABLE [dbo].[FAMILIA_SUBLINEAS] CHECK CONSTRAINT [R_62411223344] " & _
        " ALTER TABLE [dbo].[FAMILIA_SUBLINEAS]  WITH CHECK ADD  CONSTRAINT [R_63111223344] FOREIGN KEY([IDAUDITORIA])" & _
        " REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA]) " & _
        " ALTER TABLE [dbo].[FAMILIA_SUBLINEAS] CHECK CONSTRAINT [R_63111223344]"

        Dim db As SqlDatabase
        Dim dbCommand As DbCommand

        db = New SqlDatabase(General.Conexion)
        dbCommand = db.GetSqlStringCommand(SKRIPT)

        ' Unlike FAMILIA_GRUPOS, this batch runs without a transaction, so a failed constraint
        ' leaves the table in place with only the keys added before it.
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
