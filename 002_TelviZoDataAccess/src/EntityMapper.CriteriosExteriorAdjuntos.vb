' Brings the SQL Server schema up to date by creating tables and adding columns only when they are
' absent. Each shared function first asks Existe_Tabla or Existe_Campo whether the object is
' there, and returns True at once if the count is above zero. Otherwise it builds one DDL string,
' runs it through an Enterprise Library SqlDatabase opened on General.Conexion, and turns the
' affected-row count into the Boolean result. The functions are independent, except that a batch
' which adds a foreign key needs the referenced table to exist first. Errors raised during
' execution are rethrown as a plain Exception carrying the same message.
Imports System.Data
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data

Partial Public Class EntityMapper

#Region "Script BD"

#Region "Tablas"

    ''' <summary>
    ''' Creates criterios_exterior keyed on IDCRITERIO alone, so each criterion id can appear only
    ''' once. IDCRITERIO has no IDENTITY, so inserts must supply it. No foreign key is declared, so
    ''' this table can be created before or after any of the others.
    ''' </summary>
    Public Shared Function Tabla_Add_criterios_exterior() As Boolean
        ' A count above zero means the table is already present. Returning True lets the script
        ' run again without failing on a second CREATE TABLE.
        If Existe_Tabla("criterios_exterior") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "CREATE TABLE [dbo].[criterios_exterior]( " + _
    "	[IDCRITERIO] [int] NOT NULL,  " + _
    "   [CRITERIO] [varchar](100) NULL, " + _
    "   [OBSERVACION_DEFAULT] [text] NULL," + _
    "	[FLAG_IMPRESION] [char](1) NULL, " + _
    "	[CODIGO_ESTADO] [char](2) NULL, " + _
    "	[IDAUDITORIA] [int] NULL " + _
    " CONSTRAINT [PK_criterios_exterior] PRIMARY KEY CLUSTERED  " + _
    "( " + _
    "	[IDCRITERIO] ASC " + _
    ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " + _
    ") ON [PRIMARY] "
        ' A fresh SqlDatabase is built on each call from General.Conexion. Nothing is cached
        ' between functions, so each one uses whatever connection string is current when it is
        ' called.
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            ' CommandTimeout is in seconds, so 100000000 is roughly 1157 days (100000000 / 86400).
            ' In practice the DDL can wait as long as it needs, for example behind locks held on
            ' the table.
            cm.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer that is converted implicitly to Boolean. Zero
            ' becomes False, and any other value becomes True, including the -1 that SqlCommand
            ' reports for statements other than INSERT, UPDATE and DELETE.
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            ' Only the message is carried over: the caller sees a plain Exception with no inner
            ' exception, original type or original stack trace. Failures while building the
            ' SqlDatabase or the command happen before the Try and reach the caller unwrapped.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the link table between orders and criteria with the composite key (IDORDEN,
    ''' IDCRITERIO), so an order holds each criterion once, with its own OBSERVACION and
    ''' FLAG_IMPRESION. No foreign keys are added, so neither parent table has to exist beforehand.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_ORDEN_CRITERIOS_EXTERIOR() As Boolean
        If Existe_Tabla("COMPRAS_ORDEN_CRITERIOS_EXTERIOR") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        ' TEXTIMAGE_ON [PRIMARY] puts the text column OBSERVACION on the PRIMARY filegroup along
        ' with the row data.
        stsql = "CREATE TABLE [dbo].[COMPRAS_ORDEN_CRITERIOS_EXTERIOR]( " + _
    "	[IDORDEN] [int] NOT NULL, " + _
    "	[IDCRITERIO] [int] NOT NULL, " + _
    "	[OBSERVACION] [text] NULL, " + _
    "	[FLAG_IMPRESION] [char](1) NULL, " + _
    " CONSTRAINT [PK_COMPRAS_ORDEN_CRITERIOS_EXTERIOR_1] PRIMARY KEY CLUSTERED  " + _
    "( " + _
    "	[IDORDEN] ASC,[IDCRITERIO] ASC " + _
    ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " + _
    ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the file store, one row per (IDADJUNTAR, SECUENCIA), with the file bytes in an image
    ''' column. SECUENCIA is not an IDENTITY, so the inserting code must choose it, for example 1, 2
    ''' and 3 for three files under one IDADJUNTAR.
    ''' </summary>
    Public Shared Function Tabla_Add_ADJUNTAR_ARCHIVO() As Boolean
        If Existe_Tabla("ADJUNTAR_ARCHIVO") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        ' The batch adds a foreign key from IDADJUNTAR to ADJUNTAR_TABLA, so
        ' Tabla_Add_ADJUNTAR_TABLA must run first, or the ALTER TABLE fails and the error is
        ' rethrown below. WITH CHECK validates existing rows, and a table created in the same
        ' batch has none. CHECK CONSTRAINT leaves the key enabled.
        stsql = "CREATE TABLE [dbo].[ADJUNTAR_ARCHIVO]( " + _
    "	[IDADJUNTAR] [int] NOT NULL, " + _
    "	[SECUENCIA] [int] NOT NULL, " + _
    "	[ARCHIVO] [image] NULL, " + _
    "	[NOMBRE_ARCHIVO] [varchar](100) NULL, " + _
    " CONSTRAINT [PK_ADJUNTAR_ARCHIVO] PRIMARY KEY CLUSTERED  " + _
    "( " + _
    "	[IDADJUNTAR] ASC, " + _
    "	[SECUENCIA] ASC " + _
    ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " + _
    ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] " + _
    " ALTER TABLE [dbo].[ADJUNTAR_ARCHIVO]  WITH CHECK ADD  CONSTRAINT [FK_ADJUNTAR_ARCHIVO_ADJUNTAR_TABLA] FOREIGN KEY([IDADJUNTAR]) REFERENCES [dbo].[ADJUNTAR_TABLA] ([IDADJUNTAR]) " + _
    " ALTER TABLE [dbo].[ADJUNTAR_ARCHIVO] CHECK CONSTRAINT [FK_ADJUNTAR_ARCHIVO_ADJUNTAR_TABLA] "
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the progress log for purchase orders. SECUENCIA is IDENTITY(1,1), so SQL Server
    ''' numbers rows across the whole table rather than per order. Adding one entry to order 5 and
    ''' then one to order 7 gives SECUENCIA 1 and 2, and inserts must leave SECUENCIA out.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_ORDEN_AVANCE() As Boolean
        If Existe_Tabla("COMPRAS_ORDEN_AVANCE") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        ' PORCENTAJE decimal(12,2) holds up to 10 integer digits and 2 decimals, and IMPORTE_TOTAL
        ' decimal(18,2) holds up to 16 integer digits. Values with more decimals are rounded to
        ' two. The trailing ALTER statements need COMPRAS_ORDEN_CABECERA to exist already.
        stsql = "CREATE TABLE [dbo].[COMPRAS_ORDEN_AVANCE]( " + _
    "	[IDORDEN] [int] NOT NULL, " + _
    "	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL, " + _
    "	[FECHA] [datetime] NULL, " + _
    "	[PORCENTAJE] [decimal](12, 2) NULL, " + _
    "	[IMPORTE_TOTAL] [decimal](18, 2) NULL, " + _
    "	[OBS] [text] NULL, " + _
    " CONSTRAINT [PK_COMPRAS_ORDEN_AVANCE] PRIMARY KEY CLUSTERED  " + _
    "( " + _
    "	[IDORDEN] ASC, " + _
    "	[SECUENCIA] ASC " + _
    ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " + _
    ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] " + _
    " ALTER TABLE [dbo].[COMPRAS_ORDEN_AVANCE]  WITH CHECK ADD  CONSTRAINT [FK_COMPRAS_ORDEN_AVANCE_COMPRAS_ORDEN_CABECERA] FOREIGN KEY([IDORDEN]) REFERENCES [dbo].[COMPRAS_ORDEN_CABECERA] ([IDORDEN]) " + _
    " ALTER TABLE [dbo].[COMPRAS_ORDEN_AVANCE] CHECK CONSTRAINT [FK_COMPRAS_ORDEN_AVANCE_COMPRAS_ORDEN_CABECERA] "
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the opening-balance rows for points. As in COMPRAS_ORDEN_AVANCE, SECUENCIA is an
    ''' IDENTITY shared by the whole table, so the key (IDPUNTOS, SECUENCIA) stays unique even
    ''' though numbering does not restart for each IDPUNTOS. FECHA_REGISTRO and FECHA_VENCIMIENTO
    ''' use date, so any time part sent by a caller is dropped.
    ''' </summary>
    Public Shared Function Tabla_Add_PUNTOS_SALDO_INICIAL() As Boolean
        If Existe_Tabla("PUNTOS_SALDO_INICIAL") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "CREATE TABLE [dbo].[PUNTOS_SALDO_INICIAL]( " + _
    "	[IDPUNTOS] [int] NOT NULL, " + _
    "	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL, " + _
    "	[FECHA_REGISTRO] [date] NULL, " + _
    "	[FECHA_VENCIMIENTO] [date] NULL, " + _
    "	[TOTAL_PUNTOS] [decimal](12, 2) NULL, " + _
    " CONSTRAINT [PK_PUNTOS_SALDO_INICIAL] PRIMARY KEY CLUSTERED  " + _
    "( " + _
    "	[IDPUNTOS] ASC, " + _
    "	[SECUENCIA] ASC " + _
    ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " + _
    ") ON [PRIMARY] "
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the header table that ADJUNTAR_ARCHIVO points to, one row per IDADJUNTAR naming a
    ''' TABLA. It must run before Tabla_Add_ADJUNTAR_ARCHIVO, and it needs AUDITORIA_TABLA to exist
    ''' because its own batch adds a foreign key on IDAUDITORIA. IDAUDITORIA is nullable, and SQL
    ''' Server does not check the key on rows where it is NULL.
    ''' </summary>
    Public Shared Function Tabla_Add_ADJUNTAR_TABLA() As Boolean
        If Existe_Tabla("ADJUNTAR_TABLA") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "CREATE TABLE [dbo].[ADJUNTAR_TABLA]( " + _
    "	[IDADJUNTAR] [int] NOT NULL, " + _
    "	[TABLA] [varchar](100) NULL, " + _
    "	[IDAUDITORIA] [int] NULL, " + _
    " CONSTRAINT [PK_ADJUNTAR_TABLA] PRIMARY KEY CLUSTERED  " + _
    "( " + _
    "	[IDADJUNTAR] ASC " + _
    ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " + _
    ") ON [PRIMARY] " + _
    " ALTER TABLE [dbo].[ADJUNTAR_TABLA]  WITH CHECK ADD  CONSTRAINT [FK_ADJUNTAR_TABLA_AUDITORIA_TABLA] FOREIGN KEY([IDAUDITORIA]) REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA]) " + _
    " ALTER TABLE [dbo].[ADJUNTAR_TABLA] CHECK CONSTRAINT [FK_ADJUNTAR_TABLA_AUDITORIA_TABLA]"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Campos"

    ''' <summary>
    ''' Adds a one-character flag to INVENTARIOS_PARAMETROS. The column is nullable with no default,
    ''' so every existing row holds NULL after the ALTER, and readers must treat NULL as distinct
    ''' from any flag value. Every column added in this region follows the same pattern.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_REQUIERE_FRENTE_INVENTARIOS_PARAMETROS() As Boolean
        ' Existe_Campo takes the column name first and the table name second, and every function
        ' below passes them in that order.
        If Existe_Campo("FLAG_REQUIERE_FRENTE", "INVENTARIOS_PARAMETROS") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table INVENTARIOS_PARAMETROS add FLAG_REQUIERE_FRENTE CHAR(1)"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDITEM_FRENTE is a plain INT with no foreign key, so nothing in the database ties its values
    ''' to another table.
    ''' </summary>
    Public Shared Function Campo_add_iditem_frente_DETALLE_KARDEX() As Boolean
        If Existe_Campo("iditem_frente", "DETALLE_KARDEX") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table DETALLE_KARDEX add IDITEM_FRENTE INT"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDCARACTERISTICA_FRENTE is likewise a bare nullable INT, so existing warehouse rows start
    ''' with NULL.
    ''' </summary>
    Public Shared Function Campo_add_IDCARACTERISTICA_FRENTE_ALMACENES() As Boolean
        If Existe_Campo("IDCARACTERISTICA_FRENTE", "ALMACENES") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table ALMACENES add IDCARACTERISTICA_FRENTE INT"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This is one of three columns this region adds to almacenes_movimientos. Each has its own
    ''' existence check, so they can be applied in any order, and a partly upgraded table gains only
    ''' the missing ones.
    ''' </summary>
    Public Shared Function Campo_add_flag_permitir_compra_exterior_almacenes_movimientos() As Boolean
        If Existe_Campo("flag_permitir_compra_exterior", "almacenes_movimientos") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table almacenes_movimientos add FLAG_PERMITIR_COMPRA_EXTERIOR CHAR(1)"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' FECHA_BLOQUEO uses datetime, so it keeps both date and time, unlike the date columns of
    ''' PUNTOS_SALDO_INICIAL.
    ''' </summary>
    Public Shared Function Campo_add_fecha_bloqueo_almacenes() As Boolean
        If Existe_Campo("FECHA_BLOQUEO", "almacenes") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table almacenes add FECHA_BLOQUEO DATETIME"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_flag_partida_obra_m_area_trabajo() As Boolean
        If Existe_Campo("FLAG_PARTIDA_OBRA", "m_area_trabajo") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table m_area_trabajo add FLAG_PARTIDA_OBRA CHAR(1)"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CUENTA_CONSUMO is varchar(20), so it holds at most 20 characters per account code.
    ''' </summary>
    Public Shared Function Campo_add_CUENTA_CONSUMO_M_TIPO_PRODUCTO_CUENTA_ANIO() As Boolean
        If Existe_Campo("CUENTA_CONSUMO", "M_TIPO_PRODUCTO_CUENTA_ANIO") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table M_TIPO_PRODUCTO_CUENTA_ANIO add CUENTA_CONSUMO varchar(20)"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Second of the almacenes_movimientos columns; like the first, existing movement rows read
    ''' NULL until they are updated.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_ASIENTO_CONSUMO_almacenes_movimientos() As Boolean
        If Existe_Campo("FLAG_ASIENTO_CONSUMO", "almacenes_movimientos") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table almacenes_movimientos add FLAG_ASIENTO_CONSUMO CHAR(1)"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDVOUCHER is added to CABECERA_KARDEX as a bare INT with no foreign key, so the database
    ''' does not check that the value matches any row elsewhere.
    ''' </summary>
    Public Shared Function Campo_add_IDVOUCHER_CABECERA_KARDEX() As Boolean
        If Existe_Campo("IDVOUCHER", "CABECERA_KARDEX") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table CABECERA_KARDEX add IDVOUCHER INT"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_CODIGO_LIBRO_CONSUMO_almacenes_movimientos() As Boolean
        If Existe_Campo("CODIGO_LIBRO_CONSUMO", "almacenes_movimientos") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        ' CHAR(3) is fixed width, so a two-letter code such as 'AB' is stored padded as 'AB '. The
        ' CHAR(1) and CHAR(2) columns in this region pad in the same way.
        stsql = "alter table almacenes_movimientos add CODIGO_LIBRO_CONSUMO CHAR(3)"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' FLAG_NOTADEBITO is added to documentos with no default, so existing document rows hold NULL
    ''' until updated.
    ''' </summary>
    Public Shared Function Campo_add_flag_notadebito_documentos() As Boolean
        If Existe_Campo("FLAG_NOTADEBITO", "documentos") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table documentos add FLAG_NOTADEBITO CHAR(1)"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' NOMBRE_TARJETA is varchar(20), so it holds at most 20 characters.
    ''' </summary>
    Public Shared Function Campo_add_NOMBRE_TARJETA_puntos_parametros() As Boolean
        If Existe_Campo("NOMBRE_TARJETA", "puntos_parametros") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table puntos_parametros add NOMBRE_TARJETA VARCHAR(20)"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' FLAG_PAGO_PUNTOS has no default, so existing rows in comercial_parametros read NULL until
    ''' they are set.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_PAGO_PUNTOS_comercial_parametros() As Boolean
        If Existe_Campo("FLAG_PAGO_PUNTOS", "comercial_parametros") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table comercial_parametros add FLAG_PAGO_PUNTOS CHAR(1)"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDPARAMETRO gets no key or uniqueness constraint, so the database does not stop two
    ''' puntos_parametros rows from sharing a value.
    ''' </summary>
    Public Shared Function Campo_add_IDPARAMETRO_puntos_parametros() As Boolean
        If Existe_Campo("IDPARAMETRO", "puntos_parametros") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table puntos_parametros add IDPARAMETRO INTEGER"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDEMPRESA is a separate nullable INTEGER without a foreign key, so the pairing of
    ''' IDPARAMETRO and IDEMPRESA is left to the inserting code.
    ''' </summary>
    Public Shared Function Campo_add_IDEMPRESA_puntos_parametros() As Boolean
        If Existe_Campo("IDEMPRESA", "puntos_parametros") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table puntos_parametros add IDEMPRESA INTEGER"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CODIGO_ESTADO is CHAR(2), the same width as the CODIGO_ESTADO column created in
    ''' criterios_exterior, so values can be compared between the two without trimming.
    ''' </summary>
    Public Shared Function Campo_add_CODIGO_ESTADO_puntos_parametros() As Boolean
        If Existe_Campo("CODIGO_ESTADO", "puntos_parametros") > 0 Then
            Return True
        End If

        Dim stsql As String
        Dim cm As Common.DbCommand
        Dim db As Sql.SqlDatabase

        stsql = "alter table puntos_parametros add CODIGO_ESTADO CHAR(2)"
        db = New Sql.SqlDatabase(General.Conexion)
        cm = db.GetSqlStringCommand(stsql)
        Try
            cm.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cm)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#End Region

End Class
