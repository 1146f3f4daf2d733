' Upgrades a SQL Server schema in place by adding audit and flag columns, widening one column and
' creating three tables, one idempotent step per shared function of EntityMapper. Each step first
' asks Existe_Campo or Existe_Tabla whether its target is already there and returns True without
' touching the database if so. Otherwise it sends one DDL batch through an Enterprise Library
' SqlDatabase built from BusinessEntities.General.Conexion. The functions share no state beyond
' that connection string. The tables an ALTER targets or a foreign key references must exist
' before the step that needs them runs.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities.General
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Partial Public Class EntityMapper

    Public Shared Function Campo_Add_IdAuditoria_Matricula_Curso() As Boolean
        ' Existe_Campo takes the column name first and the table second, and any positive result
        ' counts as present. The caller therefore gets True both when the column already existed
        ' and when it was just added.
        If Existe_Campo("IDAUDITORIA", "MATRICULA_CURSO") > 0 Then
            Return True
        End If
        Dim strSQL As String
        strSQL = "alter table MATRICULA_CURSO add IDAUDITORIA int"

        ' A new SqlDatabase and command are built on every call. Both sit outside the Try, so
        ' anything they throw reaches the caller unwrapped.
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            ' CommandTimeout is in seconds: 100,000,000 / 86,400 is about 1,157 days, so in
            ' practice the client never cuts off a long ALTER on a large table.
            dbCommand.CommandTimeout = 100000000
            ' The Integer from ExecuteNonQuery is implicitly converted to Boolean, so nonzero
            ' becomes True and zero becomes False. ADO.NET reports -1 for a DDL-only statement, so
            ' a successful ALTER returns True.
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            ' Only the message is copied into a new plain Exception. Callers cannot catch
            ' SqlException or read its error number, and the original stack trace is dropped.
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Codigo_Estado_Matricula_Curso() As Boolean
        ' Same check-then-alter pattern as above, applied to a second column of the same table.
        If Existe_Campo("CODIGO_ESTADO", "MATRICULA_CURSO") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' The column is nullable with no default, so existing rows get NULL. No foreign key to
        ' M_ESTADOS is declared here, unlike the M_DISENOS and M_CUENTA_BANCO tables created
        ' below.
        strSQL = "alter table MATRICULA_CURSO add CODIGO_ESTADO char(2)"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Tabla_Add_Matricula_Curso_Precio() As Boolean
        ' Only the table's existence is checked. Its columns, key and foreign keys are not
        ' verified when it is already present.
        If Existe_Tabla("MATRICULA_CURSO_PRECIO") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' The clustered key (CODIGO_EMPRESA, CODIGO_MATRICULA, CLASES_MES) allows one amount per
        ' enrolment per classes-per-month value. For example, ('01', 15, 8) and ('01', 15, 12) can
        ' coexist, but a second ('01', 15, 8) is rejected. The second foreign key requires
        ' MATRICULA_CURSO to have a primary or unique key on exactly (CODIGO_EMPRESA,
        ' CODIGO_MATRICULA), and M_EMPRESAS must exist too. The statements are joined only by
        ' spaces into one batch, which SQL Server accepts without GO.
        strSQL = "CREATE TABLE [MATRICULA_CURSO_PRECIO]( " & _
"[CODIGO_EMPRESA] [char](2) NOT NULL," & _
"[CODIGO_MATRICULA] [int] NOT NULL," & _
"[CLASES_MES] [int] NOT NULL," & _
"[IMPORTE_TOTAL] [decimal](12, 2) NULL," & _
"CONSTRAINT [PK_MATRICULA_CURSO_PRECIO] PRIMARY KEY CLUSTERED " & _
"( " & _
"[CODIGO_EMPRESA] ASC," & _
"[CODIGO_MATRICULA] ASC," & _
"[CLASES_MES] ASC " & _
") " & _
") ON [PRIMARY] " & _
"ALTER TABLE [MATRICULA_CURSO_PRECIO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_PRECIO_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) " & _
"REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA]) " & _
"ALTER TABLE [MATRICULA_CURSO_PRECIO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_PRECIO_M_EMPRESAS] " & _
"ALTER TABLE [MATRICULA_CURSO_PRECIO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_PRECIO_MATRICULA_CURSO] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_MATRICULA]) " & _
"REFERENCES [MATRICULA_CURSO]([CODIGO_EMPRESA], [CODIGO_MATRICULA]) " & _
"ALTER TABLE [MATRICULA_CURSO_PRECIO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_PRECIO_MATRICULA_CURSO]"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            ' The batch runs without an explicit transaction. If a later ALTER fails after CREATE
            ' TABLE succeeded, the table remains, and the next call returns True at the existence
            ' check without adding the missing constraints.
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_IdAuditoria_Sys_Usuarios() As Boolean
        ' Adds a nullable audit int to SYS_USUARIOS. Existing rows receive NULL.
        If Existe_Campo("IDAUDITORIA", "SYS_USUARIOS") > 0 Then
            Return True
        End If
        Dim strSQL As String
        strSQL = "alter table SYS_USUARIOS add IDAUDITORIA int"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_Erp_Grupos() As Boolean
        ' The lower-case table name is passed unchanged to both Existe_Campo and the ALTER, so the
        ' check and the statement name the same table.
        If Existe_Campo("IDAUDITORIA", "erp_grupos") > 0 Then
            Return True
        End If
        Dim strSQL As String
        strSQL = "alter table erp_grupos add IDAUDITORIA int"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_Erp_Programas() As Boolean
        ' Same pattern for erp_programas. It is independent of the erp_grupos step and can run on
        ' its own.
        If Existe_Campo("IDAUDITORIA", "erp_programas") > 0 Then
            Return True
        End If
        Dim strSQL As String
        strSQL = "alter table erp_programas add IDAUDITORIA int"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_IdAuditoria_Erp_Acceso() As Boolean
        ' Same pattern for erp_acceso, with a nullable int and no default.
        If Existe_Campo("IDAUDITORIA", "erp_acceso") > 0 Then
            Return True
        End If
        Dim strSQL As String
        strSQL = "alter table erp_acceso add IDAUDITORIA int"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_M_Empresas() As Boolean
        ' Same pattern for M_EMPRESAS, which the MATRICULA_CURSO_PRECIO foreign key also
        ' references.
        If Existe_Campo("IDAUDITORIA", "M_EMPRESAS") > 0 Then
            Return True
        End If
        Dim strSQL As String
        strSQL = "alter table M_EMPRESAS add IDAUDITORIA int"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Flag_Utilizar_Cuenta_M_Parametros() As Boolean
        If Existe_Campo("FLAG_UTILIZAR_CUENTA", "M_PARAMETROS") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' Because the column is added as nullable with a DEFAULT but without WITH VALUES, existing
        ' rows get NULL rather than 'N'. Only later inserts that omit the column receive 'N'. The
        ' default constraint receives a system-generated name.
        strSQL = "alter table M_PARAMETROS add FLAG_UTILIZAR_CUENTA char(1) default 'N'"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_M_Parametros() As Boolean
        ' This is a separate step from the flag above. Either column can be added first.
        If Existe_Campo("IDAUDITORIA", "M_PARAMETROS") > 0 Then
            Return True
        End If
        Dim strSQL As String
        strSQL = "alter table M_PARAMETROS add IDAUDITORIA int"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Tabla_Add_M_Disenos() As Boolean
        ' Only the table name is checked. A pre-existing M_DISENOS with a different shape is left
        ' as is.
        If Existe_Tabla("M_DISENOS") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' TEXTO_50, USUARIO and MAQUINA are user-defined types that must already exist in the
        ' database, or the whole CREATE fails. The primary key is NONCLUSTERED and no clustered
        ' index is declared, so the table is stored as a heap. The foreign key to M_ESTADOS gets a
        ' system-generated name.
        strSQL = "CREATE TABLE [M_DISENOS]( [CODIGO_DISENO] [varchar](8) NOT NULL," & _
                "[DISENO] [TEXTO_50] NULL,[CODIGO_ESTADO] [char](2) NULL,[USUARIO_CREACION] [USUARIO] NULL," & _
                "[MAQUINA_CREACION] [MAQUINA] NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_ACTUALIZA] [USUARIO] NULL," & _
                "[MAQUINA_ACTUALIZA] [MAQUINA] NULL,[FECHA_ACTUALIZA] [datetime] NULL,PRIMARY KEY NONCLUSTERED " & _
                "( [CODIGO_DISENO] ASC ) ) ON [PRIMARY] ALTER TABLE [M_DISENOS]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO]) " & _
                "REFERENCES [M_ESTADOS]([CODIGO_ESTADO])"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Flag_Dscto_Precio_Cabecera_Documento_Caja() As Boolean
        If Existe_Campo("FLAG_DSCTO_PRECIO", "CABECERA_DOCUMENTO_CAJA") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' As with FLAG_UTILIZAR_CUENTA, existing rows keep NULL, and only inserts that omit
        ' FLAG_DSCTO_PRECIO get 'N'.
        strSQL = "alter table CABECERA_DOCUMENTO_CAJA add FLAG_DSCTO_PRECIO char(1) default 'N'"
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Documento_Separacion() As Boolean
        ' Adds the nullable audit int to CABECERA_DOCUMENTO_SEPARACION. Existing rows receive
        ' NULL.
        If Existe_Campo("IDAUDITORIA", "CABECERA_DOCUMENTO_SEPARACION") > 0 Then
            Return True
        End If
        Dim strSQL As String
        strSQL = "alter table CABECERA_DOCUMENTO_SEPARACION add IDAUDITORIA int"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Codigo_Documento_Movimiento_Documento_Separacion() As Boolean
        ' This is one of two independent steps on MOVIMIENTO_DOCUMENTO_SEPARACION. The DOCUMENTO
        ' column below is checked and added separately.
        If Existe_Campo("CODIGO_DOCUMENTO", "MOVIMIENTO_DOCUMENTO_SEPARACION") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' char(3) pads shorter codes with trailing blanks. The column is nullable, so existing
        ' rows get NULL.
        strSQL = "alter table MOVIMIENTO_DOCUMENTO_SEPARACION add CODIGO_DOCUMENTO char(3)"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Documento_Movimiento_Documento_Separacion() As Boolean
        If Existe_Campo("DOCUMENTO", "MOVIMIENTO_DOCUMENTO_SEPARACION") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' varchar(30) keeps values up to 30 characters. A longer value fails with a truncation
        ' error when inserted.
        strSQL = "alter table MOVIMIENTO_DOCUMENTO_SEPARACION add DOCUMENTO varchar(30)"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_Proforma_Cabecera() As Boolean
        ' Same audit-column pattern for PROFORMA_CABECERA.
        If Existe_Campo("IDAUDITORIA", "PROFORMA_CABECERA") > 0 Then
            Return True
        End If
        Dim strSQL As String
        strSQL = "alter table PROFORMA_CABECERA add IDAUDITORIA int"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_Proforma_Proveedor() As Boolean
        ' Same audit-column pattern for PROFORMA_PROVEEDOR.
        If Existe_Campo("IDAUDITORIA", "PROFORMA_PROVEEDOR") > 0 Then
            Return True
        End If
        Dim strSQL As String
        strSQL = "alter table PROFORMA_PROVEEDOR add IDAUDITORIA int"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Documento_Caja() As Boolean
        ' CABECERA_DOCUMENTO_CAJA receives this column alongside FLAG_DSCTO_PRECIO. Each is
        ' checked separately, so running one step does not skip the other.
        If Existe_Campo("IDAUDITORIA", "CABECERA_DOCUMENTO_CAJA") > 0 Then
            Return True
        End If
        Dim strSQL As String
        strSQL = "alter table CABECERA_DOCUMENTO_CAJA add IDAUDITORIA int"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function

    Public Shared Function Campo_Update_Puerto_Impresion_M_Cuenta_Banco() As Boolean
        ' The test is inverted compared with the add steps: when the column is absent there is
        ' nothing to alter, so True is returned. This includes the case where M_CUENTA_BANCO
        ' itself does not exist yet.
        If Existe_Campo("PUERTO_IMPRESION", "M_CUENTA_BANCO") = 0 Then
            Return True
        End If
        Dim strSQL As String
        ' This runs on every call while the column exists, even if it is already varchar(50), as
        ' it is in a table created by Tabla_Add_M_CUENTA_BANCO. No NULL or NOT NULL is stated, so
        ' the session's default nullability applies. If stored values are longer than 50
        ' characters, SQL Server rejects the change and the error is rewrapped below.
        strSQL = "alter table M_CUENTA_BANCO alter column PUERTO_IMPRESION varchar(50)"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_M_Productos() As Boolean
        ' Same audit-column pattern for M_PRODUCTOS.
        If Existe_Campo("IDAUDITORIA", "M_PRODUCTOS") > 0 Then
            Return True
        End If
        Dim strSQL As String
        strSQL = "alter table M_PRODUCTOS add IDAUDITORIA int"

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function
    Public Shared Function Tabla_Add_M_CUENTA_BANCO() As Boolean
        ' If the table exists, none of the later ADD, primary key or default statements run, even
        ' if some of them never succeeded.
        If Existe_Tabla("M_CUENTA_BANCO") > 0 Then
            Return True
        End If
        Dim strSQL As String
        ' The CODIGO2, CODIGO3, TEXTO_50, NUMERO_DECIMAL, TELEFONO, CUENTA_CONTABLE, FLAG, USUARIO
        ' and MAQUINA types must exist in dbo. The table is created first and extra columns are
        ' appended afterwards. SET ANSI_PADDING ON governs how the char and varchar columns added
        ' after it store trailing blanks. The nonclustered key (CODIGO_BANCO, CODIGO_EMPRESA,
        ' CUENTA_BANCO) allows one row per bank, company and account. FILLFACTOR 90 leaves about
        ' 10% free space in leaf pages. The 'N' defaults are attached once the table exists and
        ' the table is still empty.
        strSQL = "CREATE TABLE [dbo].[M_CUENTA_BANCO]( " & _
"	[CODIGO_BANCO] [dbo].[CODIGO3] NOT NULL, " & _
"	[CODIGO_EMPRESA] [dbo].[CODIGO2] NOT NULL, " & _
"	[CUENTA_BANCO] [dbo].[CODIGO3] NOT NULL, " & _
"	[DESCRIPCION] [dbo].[TEXTO_50] NULL, " & _
"	[NOMBRE_SECTORISTA] [dbo].[TEXTO_50] NULL, " & _
"	[SALDO_INICIAL] [dbo].[NUMERO_DECIMAL] NULL, " & _
"	[SALDO_ACTUAL] [dbo].[NUMERO_DECIMAL] NULL, " & _
"	[CODIGO_MONEDA] [dbo].[CODIGO2] NULL, " & _
"	[TELEFONO_SECTORISTA] [dbo].[TELEFONO] NULL, " & _
"	[EMAIL_SECTORISTA] [dbo].[TEXTO_50] NULL, " & _
"	[CUENTA] [dbo].[CUENTA_CONTABLE] NULL, " & _
"	[FLAG_RECIBO] [dbo].[FLAG] NOT NULL, " & _
"	[FLAG_CHEQUERA] [dbo].[FLAG] NOT NULL, " & _
"	[CODIGO_ANTERIOR] [varchar](4) NULL, " & _
"	[CODIGO_ESTADO] [char](2) NULL, " & _
"	[USUARIO_CREACION] [dbo].[USUARIO] NULL, " & _
"	[MAQUINA_CREACION] [dbo].[MAQUINA] NULL, " & _
"	[FECHA_CREACION] [datetime] NULL, " & _
"	[USUARIO_ACTUALIZA] [dbo].[USUARIO] NULL, " & _
"	[MAQUINA_ACTUALIZA] [dbo].[MAQUINA] NULL, " & _
"	[FECHA_ACTUALIZA] [datetime] NULL " & _
") ON [PRIMARY] " & _
"SET ANSI_PADDING ON " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [CUENTA_ME] [varchar](15) NULL " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [SERIE_CAJA] [varchar](20) NULL " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [CAJA_POS] [char](1) NULL " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [FLAG_POS] [char](1) NULL " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [SERIE_IMPRESORA] [varchar](50) NULL " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [FLAG_CAJA_CHICA] [char](1) NULL " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [NOMBRE_PC_CAJA] [dbo].[MAQUINA] NULL " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [FLAG_CHEQUE_GERENCIA] [char](1) NULL " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [SERIE_DOCUMENTO] [varchar](10) NULL " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [NUMERO_ACTUAL] [int] NULL " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [PUERTO_IMPRESION] [varchar](50) NULL " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [FLAG_TOUCH_PANEL] [char](1) NULL " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD PRIMARY KEY NONCLUSTERED  (  " & _
"	[CODIGO_BANCO] ASC, " & _
"	[CODIGO_EMPRESA] ASC, " & _
"	[CUENTA_BANCO] ASC " & _
")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON, FILLFACTOR = 90) ON [PRIMARY] " & _
"  " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO]) " & _
"REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO]) " & _
"  " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD  DEFAULT ('N') FOR [FLAG_RECIBO] " & _
" " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD  DEFAULT ('N') FOR [FLAG_CHEQUERA] " & _
" " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD  DEFAULT ('N') FOR [FLAG_CAJA_CHICA] " & _
" " & _
"ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD  DEFAULT ('N') FOR [FLAG_CHEQUE_GERENCIA] "

        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            ' On the first run the whole script executes in a single round trip. A failure partway
            ' through leaves the statements before it applied.
            Return db.ExecuteNonQuery(dbCommand)
        Catch exd As Exception
            Throw New Exception(exd.Message)
        End Try
    End Function


End Class
