' Brings an existing SQL Server database up to a required schema by creating missing tables and
' adding missing columns, with one public shared function per object. Each function first asks
' Existe_Tabla or Existe_Campo whether the object is already there, and returns True at once when
' that count is positive, so repeated calls leave the schema as it is. Otherwise it sends one
' fixed DDL batch through an Enterprise Library SqlDatabase built from General.Conexion and
' returns whether the reported row count differs from zero. Several batches declare foreign keys,
' so the referenced tables must be created first: erp_acceso before erp_acceso_det, erp_programas
' before erp_programa_acceso, M_PARTIDAS before M_PARTIDAS_CONTABLE, and CONCEPTO_CONTABLE before
' CONCEPTO_CONTABLE_PLAN_CUENTA.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports TelviZo.BusinessEntities

Partial Public Class EntityMapper

    ''' <summary>
    ''' Creates erp_acceso keyed by idacceso. The foreign key in erp_acceso_det points here, so this
    ''' function has to run before Tabla_Add_ERP_Acceso_Det.
    ''' </summary>
    Public Shared Function Tabla_Add_ERP_Acceso() As Boolean

        ' Any value above zero counts as present and returns True, so a caller cannot tell
        ' "already there" from "just created". Zero or a negative value falls through to the
        ' CREATE.
        If TelviZo.DataAccess.EntityMapper.Existe_Tabla("erp_acceso") > 0 Then Return True
        Dim sqlComando As String
        ' The statement is built only from fixed literals with no parameters, so no caller input
        ' reaches the SQL text.
        sqlComando = "CREATE TABLE [erp_acceso](" + _
                        " [idacceso] [int] NOT NULL," + _
                        "[idgrupo] [int] NULL," + _
                        "[codigo_usuario] [varchar](15) NULL," + _
                        "[tipo] [char](1) NULL," + _
                        "CONSTRAINT [PK_erp_acceso] PRIMARY KEY CLUSTERED " + _
                        "( [idacceso] Asc ) ) ON [PRIMARY] "
        ' A new SqlDatabase is built from the shared connection string on every call. No
        ' connection or command object is kept between the functions in this file.
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        ' GetSqlStringCommand wraps the text as a plain text command, and no parameters are
        ' attached.
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            ' CommandTimeout is in seconds, so 100000000 is about 1157 days (100000000 / 86400).
            ' In effect, the client never stops waiting on a long ALTER against a large table.
            dbCommand.CommandTimeout = 100000000
            ' SQL Server reports -1 rows affected for CREATE TABLE and ALTER TABLE, and -1 <> 0 is
            ' True, so a batch that completes normally yields True. False would need a reported
            ' count of exactly 0.
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            ' Only the message is carried over. Callers receive a plain Exception without the
            ' SqlException type, the SQL error number or an inner exception, so code above cannot
            ' branch on the specific SQL error.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the detail rows of an access entry. The key covers all four columns, so any given
    ''' idacceso, idmodulo, codigo and tipoacceso combination can occur only once.
    ''' </summary>
    Public Shared Function Tabla_Add_ERP_Acceso_Det() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Tabla("erp_acceso_det") > 0 Then Return True
        Dim sqlComando As String
        ' The CREATE and both ALTER statements run as one batch. The ALTER needs erp_acceso to
        ' exist, and any SQL error surfaces through the Catch below. Because of ON DELETE CASCADE,
        ' deleting an erp_acceso row also deletes its detail rows.
        sqlComando = "CREATE TABLE [erp_acceso_det](" + _
                        " [idacceso] [int] NOT NULL," + _
                        "[idmodulo] [tinyint] NOT NULL," + _
                        "[codigo] [int] NOT NULL," + _
                        "[tipoacceso] [tinyint] NOT NULL," + _
                        "CONSTRAINT [PK_erp_acceso_det] PRIMARY KEY CLUSTERED " + _
                        "( [idacceso] ASC,[idmodulo] ASC,[codigo] ASC,[tipoacceso] ASC ) ) ON [PRIMARY] " + _
                        "ALTER TABLE [erp_acceso_det]  WITH CHECK ADD  CONSTRAINT [FK_erp_acceso_det_erp_acceso_det] FOREIGN KEY([idacceso]) REFERENCES [erp_acceso] ([idacceso]) ON DELETE CASCADE " + _
                        "ALTER TABLE [erp_acceso_det] CHECK CONSTRAINT [FK_erp_acceso_det_erp_acceso_det] "
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates erp_grupos with idgrupo as the clustered key. Neither this batch nor the erp_acceso
    ''' batch declares a foreign key on idgrupo, so this table can be created in any order relative
    ''' to the other erp_ tables.
    ''' </summary>
    Public Shared Function Tabla_Add_ERP_Grupos() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Tabla("erp_grupos") > 0 Then Return True
        Dim sqlComando As String
        sqlComando = "CREATE TABLE [erp_grupos](" + _
                        " [idgrupo] [int] NOT NULL," + _
                        "[grupo] [varchar](50) NULL," + _
                        "[obs] [varchar](150) NULL," + _
                        "[idestado] [tinyint] NULL," + _
                        "CONSTRAINT [PK_erp_grupos] PRIMARY KEY CLUSTERED " + _
                        "( [idgrupo] Asc ) ) ON [PRIMARY] "

        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Links groups to users. The composite key (idgrupo, codigo_usuario) lets one user belong to
    ''' many groups, but only once per group. No foreign key is declared, so no other table needs to
    ''' exist first.
    ''' </summary>
    Public Shared Function Tabla_Add_ERP_Grupo_Usuario() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Tabla("erp_grupo_usuario") > 0 Then Return True
        Dim sqlComando As String
        sqlComando = "CREATE TABLE [erp_grupo_usuario](" + _
                        " [idgrupo] [int] NOT NULL," + _
                        "[codigo_usuario] [varchar](15) NOT NULL," + _
                        "CONSTRAINT [PK_erp_grupo_usuario] PRIMARY KEY CLUSTERED " + _
                        "( [idgrupo] ASC,[codigo_usuario] Asc ) ) ON [PRIMARY] "

        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Tabla_Add_ERP_Programas() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Tabla("erp_programas") > 0 Then Return True
        Dim sqlComando As String
        ' The foreign key in this batch points idprograma back at the same table's own key, so
        ' erp_programas is the only table that must exist when the batch runs. The line ending in
        ' ON [PRIMARY] " + continues without " _", which Visual Basic's implicit line continuation
        ' allows after an operator.
        sqlComando = "CREATE TABLE [erp_programas](" + _
                        " [idprograma] [int] NOT NULL," + _
                        "[codigo] [int] NULL," + _
                        "[idmodulo] [tinyint] NULL," + _
                        "[programa] [varchar](50) NULL," + _
                        "CONSTRAINT [PK_erp_programas] PRIMARY KEY CLUSTERED " + _
                        "( [idprograma] Asc ) ) ON [PRIMARY] " +
                        "ALTER TABLE [erp_programas]  WITH CHECK ADD  CONSTRAINT [FK_erp_programas_erp_programas] FOREIGN KEY([idprograma]) REFERENCES [erp_programas]([idprograma]) " + _
                        "ALTER TABLE [erp_programas] CHECK CONSTRAINT [FK_erp_programas_erp_programas] "

        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Maps programs to access codes. Because of the foreign key, it must run after
    ''' Tabla_Add_ERP_Programas. The cascade deletes a program's mappings together with the program
    ''' itself.
    ''' </summary>
    Public Shared Function Tabla_Add_ERP_Programa_Acceso() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Tabla("erp_programa_acceso") > 0 Then Return True
        Dim sqlComando As String
        ' Here idacceso is tinyint, so its values are limited to 0 through 255. The key
        ' (idprograma, idacceso) allows each pair only once.
        sqlComando = "CREATE TABLE [erp_programa_acceso](" + _
                        " [idprograma] [int] NOT NULL," + _
                        "[idacceso] [tinyint] NOT NULL," + _
                        "CONSTRAINT [PK_erp_programa_acceso_1] PRIMARY KEY CLUSTERED " + _
                        "( [idprograma] ASC,[idacceso] Asc ) ) ON [PRIMARY] " + _
                        "ALTER TABLE [erp_programa_acceso]  WITH CHECK ADD  CONSTRAINT [FK_erp_programa_acceso-erp_programa] FOREIGN KEY([idprograma]) REFERENCES [erp_programas]([idprograma]) ON DELETE CASCADE " + _
                        "ALTER TABLE [erp_programa_acceso] CHECK CONSTRAINT [FK_erp_programa_acceso-erp_programa] "

        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds EMAIL to SYS_USUARIOS as a nullable varchar(50). Existe_Campo takes the column name
    ''' first and the table name second, the same order used by every Campo_Add function below.
    ''' </summary>
    Public Shared Function Campo_Add_EMail_Sys_Usuarios() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Campo("EMAIL", "SYS_USUARIOS") > 0 Then Return True
        Dim sqlComando As String
        ' Adding a nullable column without a default leaves every existing row with NULL in the
        ' new column.
        sqlComando = "alter table SYS_USUARIOS add EMAIL varchar(50)"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds CODIGO_SUCURSAL to M_SEDE_CENTRAL as a nullable int. Existing rows hold NULL until
    ''' something writes to them.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Sucursal_M_Sede_Central() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Campo("CODIGO_SUCURSAL", "M_SEDE_CENTRAL") > 0 Then Return True
        Dim sqlComando As String
        sqlComando = "alter table M_SEDE_CENTRAL add CODIGO_SUCURSAL INT"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_Flag_Stock_Cero_Consultas_M_Parametros() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Campo("FLAG_STOCK_CERO_CONSULTAS", "M_PARAMETROS") > 0 Then Return True
        Dim sqlComando As String
        ' A DEFAULT on a nullable column added without WITH VALUES does not fill existing rows.
        ' Rows already in M_PARAMETROS hold NULL, and only later inserts that omit the column get
        ' 'N'. Code reading this flag must therefore handle NULL as well as 'N' and other values.
        sqlComando = "alter table M_PARAMETROS add FLAG_STOCK_CERO_CONSULTAS char(1) default 'N'"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds FLAG_VENTA_PERSONAL to M_FORMA_PAGOVENTA as a nullable char(1) with a default.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Venta_Personal_M_Forma_PagoVenta() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Campo("FLAG_VENTA_PERSONAL", "M_FORMA_PAGOVENTA") > 0 Then Return True
        Dim sqlComando As String
        ' The same default rule applies: existing M_FORMA_PAGOVENTA rows hold NULL, and new rows
        ' that omit FLAG_VENTA_PERSONAL get 'N'.
        sqlComando = "alter table M_FORMA_PAGOVENTA add FLAG_VENTA_PERSONAL char(1) default 'N'"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' This function and the three after it each add one column to CABECERA_PROVISION. Each checks
    ''' and alters on its own, so any subset may already be present, and calling all four adds only
    ''' the missing columns.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_Cabecera_Provision() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Campo("CODIGO_ESTADO", "CABECERA_PROVISION") > 0 Then Return True
        Dim sqlComando As String
        ' char(2) is fixed width, so a one-character value such as 'A' is stored as 'A ' with a
        ' trailing space.
        sqlComando = "alter table CABECERA_PROVISION add CODIGO_ESTADO char(2)"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_Codigo_Moneda_Cabecera_Provision() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Campo("CODIGO_MONEDA", "CABECERA_PROVISION") > 0 Then Return True
        Dim sqlComando As String
        ' Like CODIGO_ESTADO, this column is a nullable char(2) and is empty (NULL) on existing
        ' rows.
        sqlComando = "alter table CABECERA_PROVISION add CODIGO_MONEDA char(2)"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_IdProyecto_Cabecera_Provision() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Campo("IDPROYECTO", "CABECERA_PROVISION") > 0 Then Return True
        Dim sqlComando As String
        ' IDPROYECTO is a nullable int with no foreign key, so any integer or NULL is accepted.
        sqlComando = "alter table CABECERA_PROVISION add IDPROYECTO int"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_Flag_Fondo_Garantia_Cabecera_Provision() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Campo("FLAG_FONDO_GARANTIA", "CABECERA_PROVISION") > 0 Then Return True
        Dim sqlComando As String
        ' The default 'N' applies only to later inserts that omit the column. Existing
        ' CABECERA_PROVISION rows get NULL, because WITH VALUES is not used.
        sqlComando = "alter table CABECERA_PROVISION add FLAG_FONDO_GARANTIA char(1) default 'N'"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' This function and the two after it add columns to DETALLE_PROVISION, each guarded by its own
    ''' Existe_Campo check.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Proyecto_Detalle_Provision() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Campo("CODIGO_PROYECTO", "DETALLE_PROVISION") > 0 Then Return True
        Dim sqlComando As String
        sqlComando = "alter table DETALLE_PROVISION add CODIGO_PROYECTO int"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_Partida_Detalle_Provision() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Campo("PARTIDA", "DETALLE_PROVISION") > 0 Then Return True
        Dim sqlComando As String
        ' PARTIDA is varchar(30), the same width as M_PARTIDAS.PARTIDA. No foreign key is added
        ' here, so the values are not checked against M_PARTIDAS.
        sqlComando = "alter table DETALLE_PROVISION add PARTIDA varchar(30)"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_Codigo_Concepto_Detalle_Provision() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Campo("CODIGO_CONCEPTO", "DETALLE_PROVISION") > 0 Then Return True
        Dim sqlComando As String
        ' CODIGO_CONCEPTO is an int, matching CONCEPTO_CONTABLE.CODIGO_CONCEPTO. No foreign key is
        ' declared, so DETALLE_PROVISION does not require CONCEPTO_CONTABLE to exist.
        sqlComando = "alter table DETALLE_PROVISION add CODIGO_CONCEPTO int"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Creates AREA_TRABAJO with a two-character code as the clustered key, plus creation and
    ''' update audit columns that are all nullable.
    ''' </summary>
    Public Shared Function Tabla_Add_Area_Trabajo() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Tabla("AREA_TRABAJO") > 0 Then Return True
        Dim sqlComando As String
        ' Because the table is new, the DEFAULT ('S') on ACTIVO applies to every row inserted
        ' without that column. The primary key constraint gets the fixed name given here, so it
        ' has that name in every database where this runs.
        sqlComando = "CREATE TABLE [AREA_TRABAJO](" + _
                    " [AREA_TRABAJO] [char](2) NOT NULL," + _
                    "[DESCRIPCION] [varchar](50) NULL," + _
                    "[ACTIVO] [char](1) DEFAULT ('S')," + _
                    "[FECHA_CREACION] [datetime] NULL," + _
                    "[USUARIO_CREACION] [varchar](15) NULL," + _
                    "[MAQUINA_CREACION] [varchar](15) NULL," + _
                    "[USUARIO_ACTUALIZACION] [varchar](15) NULL," + _
                    "[MAQUINA_ACTUALIZACION] [varchar](15) NULL," + _
                    "[FECHA_ACTUALIZACION] [datetime] NULL," + _
                    "CONSTRAINT [PK__AREA_TRABAJO__33FA408A] PRIMARY KEY CLUSTERED " + _
                    "( [AREA_TRABAJO] Asc ) ) ON [PRIMARY]"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the M_PARTIDAS hierarchy. The batch needs M_ESTADOS to exist for its first foreign
    ''' key.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Partidas() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Tabla("M_PARTIDAS") > 0 Then Return True
        Dim sqlComando As String
        ' NUMERO_ENTERO, FLAG, USUARIO and MAQUINA are not built-in SQL Server types, so this
        ' batch needs alias types of those names to already exist in the database. Both foreign
        ' keys are unnamed, so SQL Server generates their names. PARTIDA_PADRE references PARTIDA
        ' in the same table, which forms a parent/child tree where a NULL parent marks a top-level
        ' row. The primary key is nonclustered.
        sqlComando = "CREATE TABLE [M_PARTIDAS](" + _
                    " [PARTIDA] [varchar](30) NOT NULL," + _
                    "[PARTIDA_NOMBRE] [varchar](100) NULL," + _
                    "[PARTIDA_PADRE] [varchar](30) NULL," + _
                    "[NIVEL] [NUMERO_ENTERO] NULL," + _
                    "[INGRESO_EGRESO] [FLAG] NULL," + _
                    "[CODIGO_ESTADO] [char](2) NULL," + _
                    "[USUARIO_CREACION] [USUARIO] NULL," + _
                    "[MAQUINA_CREACION] [MAQUINA] NULL," + _
                    "[FECHA_CREACION] [datetime] NULL," + _
                    "[USUARIO_ACTUALIZA] [USUARIO] NULL," + _
                    "[MAQUINA_ACTUALIZA] [MAQUINA] NULL," + _
                    "[FECHA_ACTUALIZA] [datetime] NULL," + _
                    "[FLAG_SUBCONTRATO] [char](1) NULL," + _
                    "PRIMARY KEY NONCLUSTERED ( " + _
                    "[PARTIDA] ASC " + _
                    ") " + _
                    ") ON [PRIMARY]" + _
                    " " + _
                    "ALTER TABLE [M_PARTIDAS]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO]) " + _
                    "REFERENCES [M_ESTADOS]([CODIGO_ESTADO])" + _
                    " " + _
                    "ALTER TABLE [M_PARTIDAS]  WITH CHECK ADD FOREIGN KEY([PARTIDA_PADRE]) " + _
                    "REFERENCES [M_PARTIDAS]([PARTIDA])"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates M_PARTIDAS_CONTABLE, which has a foreign key to M_PARTIDAS and so must run after
    ''' Tabla_Add_M_Partidas.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Partidas_Contable() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Tabla("M_PARTIDAS_CONTABLE") > 0 Then Return True
        Dim sqlComando As String
        ' The key spans PARTIDA, IDPLANCONTABLE and CUENTA. For example, one PARTIDA can map to
        ' several accounts within the same plan, but each exact triple appears only once.
        sqlComando = "CREATE TABLE [M_PARTIDAS_CONTABLE](" + _
                    " [PARTIDA] [varchar](30) NOT NULL," + _
                    "[IDPLANCONTABLE] [int] NOT NULL," + _
                    "[CUENTA] [varchar](20) NOT NULL," + _
                    "PRIMARY KEY NONCLUSTERED ( " + _
                    "[PARTIDA] ASC," + _
                    "[IDPLANCONTABLE] ASC," + _
                    "[CUENTA] ASC " + _
                    ") " + _
                    ") ON [PRIMARY]" + _
                    " " + _
                    "ALTER TABLE [M_PARTIDAS_CONTABLE]  WITH CHECK ADD FOREIGN KEY([PARTIDA]) " + _
                    "REFERENCES [M_PARTIDAS]([PARTIDA])"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates CONCEPTO_CONTABLE with a nonclustered key on CODIGO_CONCEPTO. The R_56 foreign key
    ''' requires M_ESTADOS to exist.
    ''' </summary>
    Public Shared Function Tabla_Add_Concepto_Contable() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Tabla("CONCEPTO_CONTABLE") > 0 Then Return True
        Dim sqlComando As String
        ' CODIGO_CONCEPTO is supplied by the inserter rather than generated, because the column is
        ' a plain int with no IDENTITY.
        sqlComando = "CREATE TABLE [CONCEPTO_CONTABLE](" + _
                    " [CODIGO_CONCEPTO] [int] NOT NULL," + _
                    "[DESCRIPCION] [varchar](100) NULL," + _
                    "[CODIGO_ESTADO] [char](2) NULL," + _
                    "CONSTRAINT [XPKCONCEPTO_CONTABLE] PRIMARY KEY NONCLUSTERED ( [CODIGO_CONCEPTO] ASC ) ) ON [PRIMARY] " + _
                    "ALTER TABLE [CONCEPTO_CONTABLE]  WITH CHECK ADD  CONSTRAINT [R_56] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " + _
                    "ALTER TABLE [CONCEPTO_CONTABLE] CHECK CONSTRAINT [R_56]"
        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Creates CONCEPTO_CONTABLE_PLAN_CUENTA. R_54 needs CONCEPTO_CONTABLE and R_55 needs
    ''' M_EMPRESAS, so this must run after Tabla_Add_Concepto_Contable.
    ''' </summary>
    Public Shared Function Tabla_Add_Concepto_Contable_Plan_Cuenta() As Boolean

        If TelviZo.DataAccess.EntityMapper.Existe_Tabla("CONCEPTO_CONTABLE_PLAN_CUENTA") > 0 Then Return True
        Dim sqlComando As String
        ' The four-column key lets one concept have several accounts for the same year and
        ' company. For example, concept 1, year 2 and company '01' can list two different CUENTA
        ' values, but not the same one twice.
        sqlComando = "CREATE TABLE [CONCEPTO_CONTABLE_PLAN_CUENTA](" + _
                    " [CODIGO_CONCEPTO] [int] NOT NULL," + _
                    "[ANIO] [int] NOT NULL," + _
                    "[CUENTA] [varchar](20) NOT NULL," + _
                    "[CODIGO_EMPRESA] [char](2) NOT NULL," + _
                    "CONSTRAINT [XPKCONCEPTO_CONTABLE_PLAN_CUENTA] PRIMARY KEY NONCLUSTERED " + _
                    "( [CODIGO_CONCEPTO] ASC,[ANIO] ASC,[CUENTA] ASC,[CODIGO_EMPRESA] ASC ) ) ON [PRIMARY] " + _
                    "ALTER TABLE [CONCEPTO_CONTABLE_PLAN_CUENTA]  WITH CHECK ADD  CONSTRAINT [R_54] FOREIGN KEY([CODIGO_CONCEPTO]) REFERENCES [CONCEPTO_CONTABLE]([CODIGO_CONCEPTO]) " + _
                    "ALTER TABLE [CONCEPTO_CONTABLE_PLAN_CUENTA] CHECK CONSTRAINT [R_54] " + _
                    "ALTER TABLE [CONCEPTO_CONTABLE_PLAN_CUENTA]  WITH CHECK ADD  CONSTRAINT [R_55] FOREIGN KEY([CODIGO_EMPRESA]) REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA]) " + _
                    "ALTER TABLE [CONCEPTO_CONTABLE_PLAN_CUENTA] CHECK CONSTRAINT [R_55]"

        Dim dtbConexion As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = dtbConexion.GetSqlStringCommand(sqlComando)
        Try
            dbCommand.CommandTimeout = 100000000
            Dim rpta As Boolean = (dtbConexion.ExecuteNonQuery(dbCommand) <> 0)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
