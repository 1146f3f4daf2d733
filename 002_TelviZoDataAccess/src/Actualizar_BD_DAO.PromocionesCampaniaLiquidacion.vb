' Brings a SQL Server database up to the schema the rest of the program expects, by adding columns
' to existing tables and creating tables for campaigns, clearances, automatic vouchers, branch
' points and brand restocking. Every method follows one pattern: it asks Existe_Campo or
' Existe_Tabla whether the object is already there and returns True if it is; otherwise it builds
' a DDL string and runs it through a new SqlDatabase made from General.Conexion. The methods share
' no state beyond that connection setting, so each one stands alone and calling it again after
' success changes nothing. Order still matters in places: the column methods alter tables that
' must already exist, and Tabla_Add_PROMOCION_CAMPANIA already creates the three flags that
' Campo_add_FLAG_VISIBLE_PRODUCTOS would add.
Imports TelviZo.BusinessEntities
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Actualizar_BD_DAO

  ''' <summary>
  ''' Adds the one-character FLAG_PRECIO_IMPONIBLE column to CABECERA_KARDEX. It returns True when
  ''' the column was already there, and also after a successful ALTER, because ExecuteNonQuery gives
  ''' -1 for DDL and -1 converts to True. A caller therefore cannot tell "already present" from
  ''' "just added".
  ''' </summary>
  Public Shared Function Campo_add_FLAG_PRECIO_IMPONIBLE_CABECERA_KARDEX() As Boolean

    ' A positive result from Existe_Campo means the column exists, so the ALTER is skipped.
    ' Without this guard a second run would fail, because SQL Server rejects adding a column name
    ' twice.
    If Existe_Campo("FLAG_PRECIO_IMPONIBLE", "CABECERA_KARDEX") > 0 Then
      Return True
    End If
    ' No default or NOT NULL is given, so rows that already exist get NULL in the new column. Code
    ' that reads this flag must treat NULL as a possible value.
    Dim sSql As String = "alter table CABECERA_KARDEX add FLAG_PRECIO_IMPONIBLE CHAR(1)"

    ' A new database object is built on each call. The Enterprise Library call below opens and
    ' closes its own connection, so nothing is held open between methods.
    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      ' CommandTimeout is measured in seconds, so this value lets the DDL wait for locks on a
      ' large or busy table far longer than the default limit would.
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      ' Callers receive a plain Exception that carries only the database error text. They cannot
      ' catch SqlException here to inspect error numbers. This includes the case where another
      ' process added the column between the check and the ALTER.
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Adds FLAG_ATIENDE_OC_COMPLETO to compras_parametros, with the same check-then-ALTER flow and
  ''' return value as the kardex flag above.
  ''' </summary>
  Public Shared Function Campo_add_FLAG_ATIENDE_OC_COMPLETO_compras_parametros() As Boolean

    If Existe_Campo("FLAG_ATIENDE_OC_COMPLETO", "compras_parametros") > 0 Then
      Return True
    End If
    Dim sSql As String = "alter table compras_parametros add FLAG_ATIENDE_OC_COMPLETO CHAR(1)"

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Adds an integer CODIGO_MARCA to m_sucursales. The column is nullable, so existing branches
  ''' start with no brand until another part of the program sets one.
  ''' </summary>
  Public Shared Function Campo_add_CODIGO_MARCA_m_sucursales() As Boolean

    If Existe_Campo("CODIGO_MARCA", "m_sucursales") > 0 Then
      Return True
    End If
    Dim sSql As String = "alter table m_sucursales add CODIGO_MARCA int"

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Creates PUNTOS_SUCURSALES, whose only columns form its key. A branch appears at most once per
  ''' company: inserting (1, 7) twice fails on the primary key.
  ''' </summary>
  Public Shared Function Tabla_Add_PUNTOS_SUCURSALES() As Boolean

    If Existe_Tabla("PUNTOS_SUCURSALES") > 0 Then
      Return True
    End If
    ' IGNORE_DUP_KEY = OFF makes a duplicate key insert raise an error rather than be silently
    ' dropped. The lock options allow both row and page locks.
    Dim sSql As String = "CREATE TABLE [dbo].[PUNTOS_SUCURSALES]( " & _
                         "	[IDEMPRESA] [int] NOT NULL, " & _
                         "	[IDSUCURSAL] [int] NOT NULL, " & _
                         " CONSTRAINT [PK_SUCURSALES_PUNTOS] PRIMARY KEY CLUSTERED " & _
                         " ( " & _
                         "	[IDEMPRESA] ASC, " & _
                         "	[IDSUCURSAL] ASC " & _
                         ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                         ") ON [PRIMARY] "

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Adds PESO_BRUTO and PESO_NETO to PRODUCTOS in one batch, as DECIMAL(18,8): up to 10 integer
  ''' digits and 8 decimals, for example 1234567890.12345678.
  ''' </summary>
  Public Shared Function Campo_add_PESO_BRUTO_PRODUCTOS() As Boolean

    ' Only PESO_BRUTO is probed. The two weight columns are treated as a pair, so the batch below
    ' expects PESO_NETO to be absent whenever PESO_BRUTO is.
    If Existe_Campo("PESO_BRUTO", "PRODUCTOS") > 0 Then
      Return True
    End If
    ' The semicolon separates two ALTER statements sent in one command. If the second one fails,
    ' the error surfaces through the catch below after the first may already have run.
    Dim sSql As String = "alter table PRODUCTOS add PESO_BRUTO DECIMAL(18,8);" & _
                         "alter table PRODUCTOS add PESO_NETO DECIMAL(18,8);"

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Creates CABECERA_DOCUMENTO_DETALLE_DESCUENTO, which holds discount amounts per transaction and
  ''' campaign.
  ''' </summary>
  Public Shared Function Tabla_Add_CABECERA_DOCUMENTO_DETALLE_DESCUENTO() As Boolean

    If Existe_Tabla("CABECERA_DOCUMENTO_DETALLE_DESCUENTO") > 0 Then
      Return True
    End If
    ' SECUENCIA is an IDENTITY(1,1) column that the server fills, starting at 1 and stepping by 1
    ' across the whole table. Because it is part of the key, the same transaction and campaign
    ' pair can hold several discount rows, such as (100, 3, 1) and (100, 3, 2). Inserts must not
    ' supply SECUENCIA.
    Dim sSql As String = "CREATE TABLE [dbo].[CABECERA_DOCUMENTO_DETALLE_DESCUENTO]( " & _
                         "	[IDTRANSACCION] [int] NOT NULL, " & _
                         "	[IDCAMPANIA] [int] NOT NULL, " & _
                         "	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL, " & _
                         "	[IMPORTE_DESCUENTO] [decimal](18, 2) NULL, " & _
                         " CONSTRAINT [PK_CABECERA_DOCUMENTO_DETALLE_DESCUENTO] PRIMARY KEY CLUSTERED " & _
                         " ( " & _
                         "	[IDTRANSACCION] ASC, " & _
                         "	[IDCAMPANIA] ASC, " & _
                         "	[SECUENCIA] ASC " & _
                         ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                         ") ON [PRIMARY] "

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Creates PROMOCION_CAMPANIA keyed by IDCAMPANIA alone. The key is not an identity, so whoever
  ''' inserts a row must choose a unique IDCAMPANIA.
  ''' </summary>
  Public Shared Function Tabla_Add_PROMOCION_CAMPANIA() As Boolean

    ' When this method creates the table, FLAG_VISIBLE is already in it.
    ' Campo_add_FLAG_VISIBLE_PRODUCTOS then finds the column and returns without altering
    ' anything.
    If Existe_Tabla("PROMOCION_CAMPANIA") > 0 Then
      Return True
    End If
    ' PORC_DESCUENTO uses DECIMAL(18,8), so percentages keep eight decimals. FECHA_INICIO and
    ' FECHA_FIN are nullable datetimes, and nothing here forces the start to precede the end.
    Dim sSql As String = "CREATE TABLE [dbo].[PROMOCION_CAMPANIA]( " & _
                         "	[IDCAMPANIA] [int] NOT NULL, " & _
                         "	[DESCRIPCION] [varchar](100) NULL, " & _
                         "	[TIPO_APLICACION] [char](1) NULL, " & _
                         "	[PORC_DESCUENTO] [decimal](18, 8) NULL, " & _
                         "	[CODIGO_ESTADO] [char](2) NULL, " & _
                         "	[IDAUDITORIA] [int] NULL, " & _
                         "	[FLAG_VISIBLE] [char](1) NULL, " & _
                         "	[FLAG_PUNTOS] [char](1) NULL, " & _
                         "	[FLAG_DSCTO_PREFERENCIAL] [char](1) NULL, " & _
                         "	[FECHA_INICIO] [datetime] NULL, " & _
                         "	[FECHA_FIN] [datetime] NULL, " & _
                         " CONSTRAINT [PK_PROMOCION_CAMPANIA] PRIMARY KEY CLUSTERED " & _
                         " ( " & _
                         "	[IDCAMPANIA] ASC " & _
                         ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]  " & _
                         ") ON [PRIMARY] "

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Creates PROMOCION_LIQUIDACIONES_DETALLE. Each row has one product price and discount for a
  ''' clearance; the table is not created with a foreign key to PROMOCION_LIQUIDACIONES.
  ''' </summary>
  Public Shared Function Tabla_Add_PROMOCION_PROMOCION_LIQUIDACIONES_DETALLE() As Boolean

    If Existe_Tabla("PROMOCION_LIQUIDACIONES_DETALLE") > 0 Then
      Return True
    End If
    ' PRECIO and PORC_DESCUENTO are decimal(12,2), so values are stored with two decimals and top
    ' out at 9999999999.99. The server-generated SECUENCIA keeps the key unique, so the same
    ' CODIGO_PRODUCTO can appear twice in one clearance.
    Dim sSql As String = "CREATE TABLE [dbo].[PROMOCION_LIQUIDACIONES_DETALLE]( " & _
                         "	[IDLIQUIDACION] [int] NOT NULL, " & _
                         "	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL, " & _
                         "	[CODIGO_PRODUCTO] [varchar](20) NULL, " & _
                         "	[PRECIO] [decimal](12, 2) NULL, " & _
                         "	[PORC_DESCUENTO] [decimal](12, 2) NULL, " & _
                         " CONSTRAINT [PK_PROMOCION_LIQUIDACIONES_DETALLE] PRIMARY KEY CLUSTERED " & _
                         " ( " & _
                         "	[IDLIQUIDACION] ASC, " & _
                         "	[SECUENCIA] ASC " & _
                         ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                         ") ON [PRIMARY] "

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Creates the PROMOCION_LIQUIDACIONES header table, keyed by a caller-supplied IDLIQUIDACION.
  ''' Unlike campaigns and vouchers, it has a start date but no end date.
  ''' </summary>
  Public Shared Function Tabla_Add_PROMOCION_LIQUIDACIONES() As Boolean

    If Existe_Tabla("PROMOCION_LIQUIDACIONES") > 0 Then
      Return True
    End If
    ' The primary key constraint is named PK_LIQUIDACIONES. Constraint names must be unique in the
    ' schema, so a different object that already uses this name makes the CREATE fail.
    Dim sSql As String = "CREATE TABLE [dbo].[PROMOCION_LIQUIDACIONES]( " & _
                         "	[IDLIQUIDACION] [int] NOT NULL, " & _
                         "	[DESCRIPCION] [varchar](80) NULL, " & _
                         "	[ABREVIADO] [varchar](20) NULL, " & _
                         "	[FECHA_INICIO] [datetime] NULL, " & _
                         "	[CODIGO_ESTADO] [char](2) NULL, " & _
                         "	[IDAUDITORIA] [int] NULL, " & _
                         " CONSTRAINT [PK_LIQUIDACIONES] PRIMARY KEY CLUSTERED " & _
                         " ( " & _
                         "	[IDLIQUIDACION] ASC " & _
                         ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                         ") ON [PRIMARY] "

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Creates PROMOCION_LIQUIDACIONES_MARCA, which links a clearance to brands.
  ''' </summary>
  Public Shared Function Tabla_Add_PROMOCION_LIQUIDACIONES_MARCA() As Boolean

    If Existe_Tabla("PROMOCION_LIQUIDACIONES_MARCA") > 0 Then
      Return True
    End If
    ' The key spans IDLIQUIDACION, the identity SECUENCIA and CODIGO_MARCA. Since SECUENCIA is
    ' unique per row, the key does not stop one brand from being listed twice for a clearance: (5,
    ' 1, 10) and (5, 2, 10) are both accepted.
    Dim sSql As String = "CREATE TABLE [dbo].[PROMOCION_LIQUIDACIONES_MARCA]( " & _
                         "	[IDLIQUIDACION] [int] NOT NULL, " & _
                         "	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL, " & _
                         "	[CODIGO_MARCA] [int] NOT NULL, " & _
                         " CONSTRAINT [PK_PROMOCION_LIQUIDACIONES_SUCURSALES] PRIMARY KEY CLUSTERED " & _
                         " ( " & _
                         "	[IDLIQUIDACION] ASC, " & _
                         "	[SECUENCIA] ASC, " & _
                         "	[CODIGO_MARCA] ASC " & _
                         ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                         ") ON [PRIMARY] "

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Creates PROMOCION_VALE_AUTOMATICO, with one row per automatic voucher rule keyed by a
  ''' caller-supplied IDVALEAUTO.
  ''' </summary>
  Public Shared Function Tabla_Add_PROMOCION_VALE_AUTOMATICO() As Boolean

    If Existe_Tabla("PROMOCION_VALE_AUTOMATICO") > 0 Then
      Return True
    End If
    ' Two date ranges are stored: FECHA_INICIO and FECHA_FIN for the promotion, and
    ' FECHA_EMISION_VALE and FECHA_CADUCIDAD_VALE for the issued voucher. IMPORTE_CONSUMO and
    ' IMPORTE_VALE are decimal(12,2) amounts. All of these columns are nullable.
    Dim sSql As String = "CREATE TABLE [dbo].[PROMOCION_VALE_AUTOMATICO]( " & _
                         "	[IDVALEAUTO] [int] NOT NULL, " & _
                         "	[DESCRIPCION] [varchar](80) NULL, " & _
                         "	[ABREVIADO] [varchar](30) NULL, " & _
                         "	[FECHA_INICIO] [datetime] NULL, " & _
                         "	[FECHA_FIN] [datetime] NULL, " & _
                         "	[IMPORTE_CONSUMO] [decimal](12, 2) NULL, " & _
                         "	[IMPORTE_VALE] [decimal](12, 2) NULL, " & _
                         "	[FECHA_EMISION_VALE] [datetime] NULL, " & _
                         "	[FECHA_CADUCIDAD_VALE] [datetime] NULL, " & _
                         "	[IDAUDITORIA] [int] NULL, " & _
                         "	[CODIGO_ESTADO] [char](2) NULL, " & _
                         " CONSTRAINT [PK_PROMOCION_VALE_AUTOMATICO] PRIMARY KEY CLUSTERED " & _
                         " ( " & _
                         "	[IDVALEAUTO] ASC " & _
                         ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                         ") ON [PRIMARY] "

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function


  ''' <summary>
  ''' Creates PROMOCION_VALE_AUTOMATICO_MARCA. Here the key is just the voucher and the brand, so
  ''' each pair is unique: inserting (3, 10) twice fails. This differs from the clearance brand
  ''' table above.
  ''' </summary>
  Public Shared Function Tabla_Add_PROMOCION_VALE_AUTOMATICO_MARCA() As Boolean

    If Existe_Tabla("PROMOCION_VALE_AUTOMATICO_MARCA") > 0 Then
      Return True
    End If
    ' The key constraint is named PK_PROMOCION_VALE_CONSUMO_MARCA, not after the table. Code that
    ' drops or looks up the constraint by name must use this exact name.
    Dim sSql As String = "CREATE TABLE [dbo].[PROMOCION_VALE_AUTOMATICO_MARCA]( " & _
                         "	[IDVALEAUTO] [int] NOT NULL, " & _
                         "	[CODIGO_MARCA] [int] NOT NULL, " & _
                         " CONSTRAINT [PK_PROMOCION_VALE_CONSUMO_MARCA] PRIMARY KEY CLUSTERED " & _
                         " ( " & _
                         "	[IDVALEAUTO] ASC, " & _
                         "	[CODIGO_MARCA] ASC " & _
                         ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                         ") ON [PRIMARY] "

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function


  ''' <summary>
  ''' Creates REPOSICIONES_LOCAL_MARCA, which pairs a local with a brand under a two-column primary
  ''' key.
  ''' </summary>
  Public Shared Function Tabla_Add_REPOSICIONES_LOCAL_MARCA() As Boolean

    If Existe_Tabla("REPOSICIONES_LOCAL_MARCA") > 0 Then
      Return True
    End If
    ' The CREATE and both ALTER TABLE statements run as one batch without separators. SQL Server
    ' accepts that, but an error in any of them reaches the caller as a single exception. WITH
    ' CHECK validates existing rows when the constraint is added, and the final statement enables
    ' the constraint.
    Dim sSql As String = "CREATE TABLE [dbo].[REPOSICIONES_LOCAL_MARCA]( " & _
                         "	[IDLOCAL] [int] NOT NULL, " & _
                         "	[CODIGO_MARCA] [int] NOT NULL, " & _
                         " CONSTRAINT [PK_REPOSICIONES_LOCAL_MARCA] PRIMARY KEY CLUSTERED " & _
                         " ( " & _
                         "	[IDLOCAL] ASC, " & _
                         "	[CODIGO_MARCA] ASC " & _
                         ")WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY] " & _
                         ") ON [PRIMARY]  " & _
                         "ALTER TABLE [dbo].[REPOSICIONES_LOCAL_MARCA]  WITH CHECK ADD  CONSTRAINT [FK_REPOSICIONES_LOCAL_MARCA_REPOSICIONES_LOCAL_MARCA] FOREIGN KEY([IDLOCAL], [CODIGO_MARCA]) REFERENCES [dbo].[REPOSICIONES_LOCAL_MARCA] ([IDLOCAL], [CODIGO_MARCA])  " & _
                         "ALTER TABLE [dbo].[REPOSICIONES_LOCAL_MARCA] CHECK CONSTRAINT [FK_REPOSICIONES_LOCAL_MARCA_REPOSICIONES_LOCAL_MARCA] "

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Despite its name, this method alters promocion_campania. It adds FLAG_VISIBLE, FLAG_PUNTOS and
  ''' FLAG_DSCTO_PREFERENCIAL, so the table must already exist.
  ''' </summary>
  Public Shared Function Campo_add_FLAG_VISIBLE_PRODUCTOS() As Boolean

    ' Only FLAG_VISIBLE is probed. If that column is missing, all three ADDs run, and any of the
    ' other two that already exists makes the batch fail.
    If Existe_Campo("FLAG_VISIBLE", "promocion_campania") > 0 Then
      Return True
    End If
    ' The last statement has no trailing semicolon. This is harmless because it ends the batch.
    Dim sSql As String = "alter table promocion_campania add FLAG_VISIBLE CHAR(1);" & _
                         "alter table promocion_campania add FLAG_PUNTOS CHAR(1);" & _
                         "alter table promocion_campania add FLAG_DSCTO_PREFERENCIAL CHAR(1)"

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Adds the nullable one-character FLAG_MAILING to M_PERSONAS, so existing persons start with
  ''' NULL rather than a yes or no value.
  ''' </summary>
  Public Shared Function Campo_add_FLAG_MAILING_M_PERSONAS() As Boolean

    If Existe_Campo("FLAG_MAILING", "M_PERSONAS") > 0 Then
      Return True
    End If
    Dim sSql As String = "alter table M_PERSONAS add FLAG_MAILING CHAR(1);"

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Adds FLAG_FECHA_NAC to M_PERSONAS. It is independent of FLAG_MAILING and may run before or
  ''' after it.
  ''' </summary>
  Public Shared Function Campo_add_FLAG_FECHA_NAC_M_PERSONAS() As Boolean

    If Existe_Campo("FLAG_FECHA_NAC", "M_PERSONAS") > 0 Then
      Return True
    End If
    Dim sSql As String = "alter table M_PERSONAS add FLAG_FECHA_NAC CHAR(1);"

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Adds FLAG_DSCTO_PREFERENCIAL to DETALLE_DOCUMENTO. This is the document-line counterpart of
  ''' the same flag on promocion_campania.
  ''' </summary>
  Public Shared Function Campo_add_FLAG_DSCTO_PREFERENCIAL_DETALLE_DOCUMENTO() As Boolean

    If Existe_Campo("FLAG_DSCTO_PREFERENCIAL", "DETALLE_DOCUMENTO") > 0 Then
      Return True
    End If
    Dim sSql As String = "alter table DETALLE_DOCUMENTO add FLAG_DSCTO_PREFERENCIAL CHAR(1);"

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Adds a nullable integer IDLIQUIDACION to DETALLE_DOCUMENTO, so a line can record a clearance.
  ''' No foreign key is created, so any integer is accepted.
  ''' </summary>
  Public Shared Function Campo_add_IDLIQUIDACION_DETALLE_DOCUMENTO() As Boolean

    If Existe_Campo("IDLIQUIDACION", "DETALLE_DOCUMENTO") > 0 Then
      Return True
    End If
    Dim sSql As String = "alter table DETALLE_DOCUMENTO add IDLIQUIDACION INTEGER;"

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Adds FECHA_EMISION as a nullable DATETIME to vales_consumo. Vouchers that already exist keep
  ''' NULL until they are updated.
  ''' </summary>
  Public Shared Function Campo_add_FECHA_EMISION_vales_consumo() As Boolean

    If Existe_Campo("FECHA_EMISION", "vales_consumo") > 0 Then
      Return True
    End If
    Dim sSql As String = "alter table vales_consumo add FECHA_EMISION DATETIME;"

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Adds FECHA_CADUCIDAD to vales_consumo with its own existence check. It can be applied whether
  ''' or not FECHA_EMISION was added first.
  ''' </summary>
  Public Shared Function Campo_add_FECHA_CADUCIDAD_vales_consumo() As Boolean

    If Existe_Campo("FECHA_CADUCIDAD", "vales_consumo") > 0 Then
      Return True
    End If
    Dim sSql As String = "alter table vales_consumo add FECHA_CADUCIDAD DATETIME;"

    Dim db As New SqlDatabase(General.Conexion)
    Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSql)
    Try
      dbCommand.CommandTimeout = 100000000
      Return db.ExecuteNonQuery(dbCommand)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

End Class
