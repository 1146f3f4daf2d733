' Brings the database schema up to a required shape for order, loyalty-point and several other
' tables, adding each piece only when it is missing. Every shared function follows the same path.
' First it asks Existe_Tabla or Existe_Campo and returns True at once on a positive answer.
' Otherwise it sends one T-SQL text command through an Enterprise Library SqlDatabase built from
' General.Conexion and turns the ExecuteNonQuery count into the Boolean result. The functions keep
' no state between them, but order matters: a table must exist before a column is added to it, and
' the tables and types its foreign keys and columns name must exist first.
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.General
Imports System.Data.SqlServerCe
Imports Microsoft.Practices.EnterpriseLibrary
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class EntityMapper

    ''' <summary>
    ''' Creates the order header and order detail tables together in one batch, with their keys and
    ''' foreign keys. Only PEDIDO_CABECERA is checked, so the batch runs whenever the header is
    ''' absent, even if PEDIDO_DETALLE already exists.
    ''' </summary>
    Public Shared Function Tabla_Add_PEDIDO_CABECERA() As Boolean
        ' A positive Existe_Tabla result counts as "already there", so calling this again is a
        ' no-op that still reports success.
        If Existe_Tabla("PEDIDO_CABECERA") > 0 Then Return True
        Dim db As Database
        Dim strsql As String

        ' The batch uses the user-defined types CODIGO3, CODIGO2, PORCENTAJE and FLAG. It also
        ' adds foreign keys to M_ESTADOS, AUDITORIA_TABLA, EMPRESAS, DOCUMENTOS, M_PERSONAS,
        ' M_MONEDA, M_FORMAPAGO, ALMACENES, CLIENTES_VENDEDORES, M_SUCURSALES,
        ' LISTA_PRECIOS_CABECERA and PRODUCTOS, so all of these must already be in the database.
        ' IDPEDIDO is an identity starting at 1, and a detail row is keyed by (IDPEDIDO,
        ' SECUENCIA), so each sequence number is unique per order. FLAG_APROBADO and FLAG_INAFECTO
        ' default to 'N' when an insert omits them.
        strsql = "CREATE TABLE PEDIDO_CABECERA ( " & _
        "        IDPEDIDO              integer  IDENTITY (1,1) ," & _
        "        IDEMPRESA             integer  NULL ," & _
        "        NUMERO_SERIE          integer  NULL ," & _
        "        NUMERO_PEDIDO         integer  NULL ," & _
        "        CODIGO_DOCUMENTO      dbo.CODIGO3  ," & _
        "        IDPERSONA             integer  NULL ," & _
        "        CODIGO_MONEDA         dbo.CODIGO2  ," & _
        "        CODIGO_FORPAG         dbo.CODIGO3  ," & _
        "        IDALMACEN             integer  NULL ," & _
        "        IDVENDEDOR            integer  NULL ," & _
        "        IDSUCURSAL            integer  NULL ," & _
        "        IDLISTA               integer  NULL ," & _
        "        PORCENTAJE_IMPUESTO   dbo.PORCENTAJE  ," & _
        "        IMPORTE_NETO          decimal(18,2)  NULL ," & _
        "        IMPORTE_DESCUENTO     decimal(18,2)  NULL ," & _
        "        IMPORTE_IMPUESTO      decimal(18,2)  NULL ," & _
        "        IMPORTE_TOTAL         decimal(18,8)  NULL ," & _
        "        CODIGO_DOCUMENTO_GENERAR  dbo.CODIGO3  ," & _
        "        IMPORTE_INAFECTO      decimal(18,2)  NULL ," & _
        "        COMENTARIO            varchar(150)  NULL ," & _
        "        FLAG_APROBADO         char(1)  NULL " & _
        "         CONSTRAINT DF__MOVIMIENT__FLAG___25F56E9F_304826710 " & _
        "                 DEFAULT  'N' ," & _
        "        CODIGO_ESTADO         char(2)  NULL ," & _
        "        IDAUDITORIA           integer  NULL ," & _
        "        ORDEN_CLIENTE         varchar(20)  NULL  " & _
        ")  " & _
        "ALTER TABLE PEDIDO_CABECERA " & _
        "        ADD CONSTRAINT  XPKPEDIDO_CABECERA PRIMARY KEY   CLUSTERED (IDPEDIDO  ASC)  " & _
        "CREATE TABLE PEDIDO_DETALLE ( " & _
        "        IDPEDIDO              integer  NOT NULL ," & _
        "        SECUENCIA             integer  NOT NULL ," & _
        "        CODIGO_PRODUCTO       varchar(20)  NULL ," & _
        "        CANTIDAD              decimal(18,8)  NULL ," & _
        "        PRECIO_UNITARIO       decimal(18,8)  NULL ," & _
        "        PORCENTAJE_DESCUENTO  dbo.PORCENTAJE  ," & _
        "        IMPORTE               decimal(18,8)  NULL ," & _
        "        PRECIO_BRUTO          decimal(18,8)  NULL ," & _
        "        DESCUENTO             decimal(18,8)  NULL ," & _
        "        FLAG_INAFECTO         dbo.FLAG  NULL " & _
        "         CONSTRAINT DF__MOVIMIENT__FLAG___25F56E9F_355930963 " & _
        "                 DEFAULT  'N' ," & _
        "        PRECIO_UNITARIO_NC    decimal(18,8)  NULL ," & _
        "        CANTIDAD_ATENDIDA     decimal(18,8)  NULL ," & _
        "        CODIGO_ESTADO         char(2)  NULL ," & _
        "        SKU_CLIENTE           varchar(20)  NULL ," & _
        "        PRECIO_PUBLICO        decimal(18,8)  NULL  " & _
        ")  " & _
        "ALTER TABLE PEDIDO_DETALLE " & _
        "        ADD CONSTRAINT  XPKPEDIDO_DETALLE PRIMARY KEY   CLUSTERED (IDPEDIDO  ASC,SECUENCIA  ASC)  " & _
        "ALTER TABLE PEDIDO_CABECERA " & _
        "        ADD CONSTRAINT  R_8490987999 FOREIGN KEY (CODIGO_ESTADO) REFERENCES M_ESTADOS(CODIGO_ESTADO) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION  " & _
        "ALTER TABLE PEDIDO_CABECERA " & _
        "        ADD CONSTRAINT  R_8500987999 FOREIGN KEY (IDAUDITORIA) REFERENCES AUDITORIA_TABLA(IDAUDITORIA) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION  " & _
        "ALTER TABLE PEDIDO_CABECERA " & _
        "        ADD CONSTRAINT  R_8400987999 FOREIGN KEY (IDEMPRESA) REFERENCES EMPRESAS(IDEMPRESA) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION  " & _
        "ALTER TABLE PEDIDO_CABECERA " & _
        "        ADD CONSTRAINT  R_8410987999 FOREIGN KEY (CODIGO_DOCUMENTO) REFERENCES DOCUMENTOS(CODIGO_DOCUMENTO) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION  " & _
        "ALTER TABLE PEDIDO_CABECERA " & _
        "        ADD CONSTRAINT  R_8420987999 FOREIGN KEY (IDPERSONA) REFERENCES M_PERSONAS(IDPERSONA) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION  " & _
        "ALTER TABLE PEDIDO_CABECERA " & _
        "        ADD CONSTRAINT  R_8430987999 FOREIGN KEY (CODIGO_MONEDA) REFERENCES M_MONEDA(CODIGO_MONEDA) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION  " & _
        "ALTER TABLE PEDIDO_CABECERA " & _
        "        ADD CONSTRAINT  R_8440987999 FOREIGN KEY (CODIGO_FORPAG) REFERENCES M_FORMAPAGO(CODIGO_FORPAG) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION  " & _
        "ALTER TABLE PEDIDO_CABECERA " & _
        "        ADD CONSTRAINT  R_8450987999 FOREIGN KEY (IDALMACEN) REFERENCES ALMACENES(IDALMACEN) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION  " & _
        "ALTER TABLE PEDIDO_CABECERA " & _
        "        ADD CONSTRAINT  R_8460987999 FOREIGN KEY (IDVENDEDOR) REFERENCES CLIENTES_VENDEDORES(IDVENDEDOR) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION  " & _
        "ALTER TABLE PEDIDO_CABECERA " & _
        "        ADD CONSTRAINT  R_8470987999 FOREIGN KEY (IDSUCURSAL) REFERENCES M_SUCURSALES(IDSUCURSAL) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION  " & _
        "ALTER TABLE PEDIDO_CABECERA " & _
        "        ADD CONSTRAINT  R_8480987999 FOREIGN KEY (IDLISTA) REFERENCES LISTA_PRECIOS_CABECERA(IDLISTA) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION  " & _
        "ALTER TABLE PEDIDO_DETALLE " & _
        "        ADD CONSTRAINT  R_8370987999 FOREIGN KEY (IDPEDIDO) REFERENCES PEDIDO_CABECERA(IDPEDIDO) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION  " & _
        "ALTER TABLE PEDIDO_DETALLE " & _
        "        ADD CONSTRAINT  R_8380987999 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES PRODUCTOS(CODIGO_PRODUCTO) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION  " & _
        "ALTER TABLE PEDIDO_DETALLE " & _
        "        ADD CONSTRAINT  R_8390987999 FOREIGN KEY (CODIGO_ESTADO) REFERENCES M_ESTADOS(CODIGO_ESTADO) " & _
        "                ON DELETE NO ACTION " & _
        "                ON UPDATE NO ACTION "


        ' A new SqlDatabase is built from the shared connection string on every call, and the
        ' statements go out as a single text command with no explicit transaction around them.
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            ' ADO.NET reads CommandTimeout in seconds, so this value lets a long schema change run
            ' for an effectively unlimited time instead of failing at the default limit.
            dbc.CommandTimeout = 100000000

            ' For DDL statements ExecuteNonQuery reports -1 rather than a row count. Returning it
            ' from a Boolean function converts any non-zero value to True, so -1 gives True and
            ' only 0 would give False.
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            ' Callers get a plain Exception that keeps only the message text. The original
            ' exception type, such as a SqlException with its error number, is not passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds a nullable DATETIME column FECHA to PEDIDO_CABECERA. Tabla_Add_PEDIDO_CABECERA must run
    ''' first, or the ALTER fails and the error surfaces through the catch block.
    ''' </summary>
    Public Shared Function Campo_add_FECHA_PEDIDO_CABECERA() As Boolean
        If Existe_Campo("FECHA", "PEDIDO_CABECERA") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        ' The new column is added without a default, so order rows that already exist get NULL in
        ' FECHA.
        strsql = "alter table PEDIDO_CABECERA add FECHA DATETIME"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds the nullable int column idlocal to PEDIDO_CABECERA. The name checked and the name added
    ''' are the same, so a second call returns True without touching the table.
    ''' </summary>
    Public Shared Function Campo_add_idlocal_PEDIDO_CABECERA() As Boolean
        If Existe_Campo("idlocal", "PEDIDO_CABECERA") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        strsql = "alter table PEDIDO_CABECERA add idlocal int"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds fecha_vencimiento to PEDIDO_CABECERA and depends, like the other column additions here,
    ''' on the header table already existing.
    ''' </summary>
    Public Shared Function Campo_add_fecha_vencimiento_PEDIDO_CABECERA() As Boolean
        If Existe_Campo("fecha_vencimiento", "PEDIDO_CABECERA") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        ' This column uses the date type, which holds no time part, while FECHA on the same table
        ' is DATETIME.
        strsql = "alter table PEDIDO_CABECERA add fecha_vencimiento date"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable integer idempresa column to aprobacion_cabecera. Existing rows are left with
    ''' NULL there until something fills them.
    ''' </summary>
    Public Shared Function Campo_add_idempresa_aprobacion_cabecera() As Boolean
        If Existe_Campo("idempresa", "aprobacion_cabecera") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        strsql = "alter table aprobacion_cabecera add idempresa integer"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Does the same for aprobacion_grupo_cabecera: a nullable integer idempresa column, added only
    ''' if Existe_Campo finds none.
    ''' </summary>
    Public Shared Function Campo_add_idempresa_aprobacion_grupo_cabecera() As Boolean
        If Existe_Campo("idempresa", "aprobacion_grupo_cabecera") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        strsql = "alter table aprobacion_grupo_cabecera add idempresa integer"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds idempresa_aprobacion to compras_parametros. The existence check uses that full column
    ''' name, so a plain idempresa column on this table does not stop the addition.
    ''' </summary>
    Public Shared Function Campo_add_idempresa_aprobacion_compras_parametros() As Boolean
        If Existe_Campo("idempresa_aprobacion", "compras_parametros") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        strsql = "alter table compras_parametros add idempresa_aprobacion integer"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The check and the ALTER both use cantidad_columnas on the impresoras table, which keeps
    ''' repeated calls idempotent.
    ''' </summary>
    Public Shared Function Campo_add_impresoras_impresoras() As Boolean
        If Existe_Campo("cantidad_columnas", "impresoras") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        strsql = "alter table impresoras add cantidad_columnas integer"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds a nullable integer idauditoria column to m_formapago. Unlike the new tables in this
    ''' class, no foreign key to AUDITORIA_TABLA is created for it.
    ''' </summary>
    Public Shared Function Campo_add_idauditoria_m_formapago() As Boolean
        If Existe_Campo("idauditoria", "m_formapago") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        strsql = "alter table m_formapago add idauditoria integer"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates the link table between companies and work areas, keyed on the pair (IDEMPRESA,
    ''' AREA_TRABAJO), so each company can hold a given area only once.
    ''' </summary>
    Public Shared Function Tabla_Add_M_AREA_TRABAJO_EMPRESA() As Boolean
        If Existe_Tabla("M_AREA_TRABAJO_EMPRESA") > 0 Then Return True
        Dim db As Database
        Dim strsql As String

        ' Each foreign key is added WITH CHECK and then switched on with CHECK CONSTRAINT, so it
        ' is enforced and trusted from the start. AUDITORIA_TABLA, EMPRESAS and M_AREA_TRABAJO
        ' must already exist or the batch fails partway through.
        strsql = "CREATE TABLE [dbo].[M_AREA_TRABAJO_EMPRESA](" & _
" 	[IDEMPRESA] [int] NOT NULL," & _
" 	[AREA_TRABAJO] [int] NOT NULL," & _
" 	[IDAUDITORIA] [int] NULL, " & _
" CONSTRAINT [PK_M_AREA_TRABAJO_EMPRESA] PRIMARY KEY CLUSTERED " & _
"( " & _
" 	[IDEMPRESA] ASC," & _
" 	[AREA_TRABAJO] ASC" & _
")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
") ON [PRIMARY] " & _
" " & _
"ALTER TABLE [dbo].[M_AREA_TRABAJO_EMPRESA]  WITH CHECK ADD  CONSTRAINT [FK_M_AREA_TRABAJO_EMPRESA_AUDITORIA_TABLA] FOREIGN KEY([IDAUDITORIA])" & _
" REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA]) " & _
" " & _
"ALTER TABLE [dbo].[M_AREA_TRABAJO_EMPRESA] CHECK CONSTRAINT [FK_M_AREA_TRABAJO_EMPRESA_AUDITORIA_TABLA] " & _
" " & _
"ALTER TABLE [dbo].[M_AREA_TRABAJO_EMPRESA]  WITH CHECK ADD  CONSTRAINT [FK_M_AREA_TRABAJO_EMPRESA_EMPRESAS] FOREIGN KEY([IDEMPRESA])" & _
" REFERENCES [dbo].[EMPRESAS] ([IDEMPRESA]) " & _
" " & _
"ALTER TABLE [dbo].[M_AREA_TRABAJO_EMPRESA] CHECK CONSTRAINT [FK_M_AREA_TRABAJO_EMPRESA_EMPRESAS] " & _
" " & _
"ALTER TABLE [dbo].[M_AREA_TRABAJO_EMPRESA]  WITH CHECK ADD  CONSTRAINT [FK_M_AREA_TRABAJO_EMPRESA_M_AREA_TRABAJO] FOREIGN KEY([AREA_TRABAJO])" & _
" REFERENCES [dbo].[M_AREA_TRABAJO] ([AREA_TRABAJO])" & _
" ALTER TABLE [dbo].[M_AREA_TRABAJO_EMPRESA] CHECK CONSTRAINT [FK_M_AREA_TRABAJO_EMPRESA_M_AREA_TRABAJO] "


        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000

            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates the loyalty-points header table with a composite foreign key to M_AUXILIARES.
    ''' </summary>
    Public Shared Function Tabla_Add_PUNTOS_CABECERA() As Boolean
        If Existe_Tabla("PUNTOS_CABECERA") > 0 Then Return True
        Dim db As Database
        Dim strsql As String

        ' IDPUNTOS is NOT NULL but has no IDENTITY, so every insert must supply its own unique
        ' key. The foreign key spans (TIPO_AUXILIAR, CODIGO_EMPRESA, CODIGO_AUXILIAR), and it is
        ' checked only when all three values are non-null. The types CODIGO2 and NUMERO_ENTERO
        ' must already be defined.
        strsql = "CREATE TABLE [dbo].[PUNTOS_CABECERA](" & _
" 	[IDPUNTOS] [int] NOT NULL," & _
" 	[IDTARJETA] [int] NULL," & _
" 	[DNI] [varchar](20) NULL," & _
" 	[NOMBRE] [varchar](150) NULL," & _
" 	[FECNAC] [datetime] NULL," & _
" 	[TIPO_AUXILIAR] [dbo].[CODIGO2] NULL," & _
" 	[CODIGO_EMPRESA] [dbo].[CODIGO2] NULL," & _
" 	[CODIGO_AUXILIAR] [dbo].[NUMERO_ENTERO] NULL," & _
" 	[IDAUDITORIA] [int] NULL," & _
" 	[IDTIPOTARJETA] [int] NULL," & _
" 	[IDPERSONA] [int] NULL," & _
" CONSTRAINT [XPKPUNTOS_CABECERA] PRIMARY KEY CLUSTERED " & _
"(" & _
" 	[IDPUNTOS] ASC" & _
")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
") ON [PRIMARY] " & _
" " & _
"SET ANSI_PADDING OFF " & _
"ALTER TABLE [dbo].[PUNTOS_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_73899999] FOREIGN KEY([TIPO_AUXILIAR], [CODIGO_EMPRESA], [CODIGO_AUXILIAR])" & _
" REFERENCES [dbo].[M_AUXILIARES] ([TIPO_AUXILIAR], [CODIGO_EMPRESA], [CODIGO_AUXILIAR]) " & _
" " & _
"ALTER TABLE [dbo].[PUNTOS_CABECERA] CHECK CONSTRAINT [R_73899999] "

        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000

            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a binary image column named imagen to m_forma_pagoventa. It is nullable, so existing
    ''' payment rows keep no image.
    ''' </summary>
    Public Shared Function Campo_add_imagen_m_forma_pagoventa() As Boolean
        If Existe_Campo("imagen", "m_forma_pagoventa") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        ' The column uses the image type, so it stores raw bytes and carries no format information
        ' of its own.
        strsql = "alter table m_forma_pagoventa add imagen image"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable integer idempresa column to sys_usuarios_empresas, following the same
    ''' check-then-alter pattern as the other column additions.
    ''' </summary>
    Public Shared Function Campo_add_idempresa_sys_usuarios_empresas() As Boolean
        If Existe_Campo("idempresa", "sys_usuarios_empresas") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        strsql = "alter table sys_usuarios_empresas add idempresa integer"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idtransaccion as a nullable integer on movimiento_cuenta_banco, with no key or
    ''' constraint attached to it.
    ''' </summary>
    Public Shared Function Campo_add_idtransaccion_movimiento_cuenta_banco() As Boolean
        If Existe_Campo("idtransaccion", "movimiento_cuenta_banco") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        strsql = "alter table movimiento_cuenta_banco add idtransaccion integer"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds ubigeo as varchar(15) on m_personas. Longer values written later will be rejected by
    ''' SQL Server rather than cut short.
    ''' </summary>
    Public Shared Function Campo_add_ubigeo_m_personas() As Boolean
        If Existe_Campo("ubigeo", "m_personas") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        strsql = "alter table m_personas add ubigeo varchar(15)"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds flag_requiere_aprobacion as char(1) on almacenes_movimientos. There is no default, so
    ''' existing movements read NULL, not a flag letter.
    ''' </summary>
    Public Shared Function Campo_add_flag_requiere_aprobacion_almacenes_movimientos() As Boolean
        If Existe_Campo("flag_requiere_aprobacion", "almacenes_movimientos") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        strsql = "alter table almacenes_movimientos add flag_requiere_aprobacion char(1)"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds the nullable integer idalmacen_transferencia_transito to almacenes_movimientos. No
    ''' foreign key to ALMACENES is created for it.
    ''' </summary>
    Public Shared Function Campo_add_idalmacen_transferencia_transito_almacenes_movimientos() As Boolean
        If Existe_Campo("idalmacen_transferencia_transito", "almacenes_movimientos") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        strsql = "alter table almacenes_movimientos add idalmacen_transferencia_transito integer"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds flag_enviado to movimiento_documento, checking that exact name first so a repeated call
    ''' just returns True.
    ''' </summary>
    Public Shared Function Campo_add_flag_enviado_movimiento_documento() As Boolean
        If Existe_Campo("flag_enviado", "movimiento_documento") > 0 Then
            Return True
        End If
        Dim db As Database
        Dim strsql As String
        ' Like the other flag columns added here, it is char(1) with no default value and no check
        ' on the allowed letters.
        strsql = "alter table movimiento_documento add flag_enviado char(1)"
        db = New SqlDatabase(General.Conexion)
        Dim dbc As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            dbc.CommandTimeout = 100000000
            Dim Cantidad As Integer = db.ExecuteNonQuery(dbc)
            Return (Cantidad)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
