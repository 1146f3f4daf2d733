' Brings a SQL Server schema up to date for purchasing, warehouse and reservation data by adding
' columns and creating tables that may be absent. Each public function follows one pattern. It
' asks the class's Existe_Campo or Existe_Tabla for a count and returns True at once when that
' count is positive. Otherwise it builds a DDL string, runs it through an Enterprise Library
' SqlDatabase made from General.Conexion, and returns whether ExecuteNonQuery reported a nonzero
' count. The functions share no state, so once an object exists, calling its function again
' changes nothing. Some scripts refer to tables or types made elsewhere, and those must exist
' first.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Adds tiempo_entrega varchar(100) to compras_proforma_cabecera. A positive Existe_Campo count
    ''' is taken to mean the column is present, and the function then returns True without running
    ''' any DDL.
    ''' </summary>
    Public Shared Function Campo_add_tiempo_entrega_compras_proforma_cabecera() As Boolean 'add campo tiempo_entrega
        If Existe_Campo("tiempo_entrega", "compras_proforma_cabecera") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String = ""
        ' The ALTER adds a nullable column with no default, so rows that already exist hold NULL
        ' in it afterwards.
        sSQL = "alter table compras_proforma_cabecera add tiempo_entrega varchar(100) "
        ' A new SqlDatabase is built on every call from the shared connection string. The
        ' library's ExecuteNonQuery opens a connection for the call and closes it again.
        db = New SqlDatabase(General.Conexion)

        ' GetSqlStringCommand wraps the text as a plain text command with no parameters, since the
        ' statement takes no values from outside.
        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            ' CommandTimeout is in seconds. This value is far beyond any real run time, so the
            ' client does not cut off a long ALTER on a large table.
            dbComand.CommandTimeout = 100000000
            ' SQL Server reports -1 affected rows for DDL, so a successful ALTER makes this True.
            ' A failed one raises an exception instead of returning False.
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            ' Rethrows as a plain Exception that holds only the message text, so callers cannot
            ' catch a SqlException here, and the provider's error number and stack trace are not
            ' passed along.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates COMPRAS_SOLICITUD_DETALLE_CENTROCOSTO, keyed by request, warehouse, sequence and
    ''' product code. Existe_Tabla is checked with the bare table name, without the dbo schema used
    ''' in the CREATE.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_SOLICITUD_DETALLE_CENTROCOSTO() As Boolean
        If Existe_Tabla("COMPRAS_SOLICITUD_DETALLE_CENTROCOSTO") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String
        ' secuencia is IDENTITY(1,1) and part of the clustered key, so the database numbers rows
        ' itself and inserts leave that column out. porcentaje is decimal(8,2), holding up to
        ' 999999.99 with two decimals, such as 33.33.
        sSQL = "CREATE TABLE [dbo].[COMPRAS_SOLICITUD_DETALLE_CENTROCOSTO]( " & _
               "	[idsolicitud] [int] NOT NULL," & _
               "	[idalmacen] [int] NOT NULL," & _
               "	[secuencia] [int] IDENTITY(1,1) NOT NULL," & _
               "	[codigo_producto] [varchar](20) NOT NULL," & _
               "	[centro_costo] [varchar](10) NULL," & _
               "	[porcentaje] [decimal](8, 2) NULL," & _
               "	[cantidad] [decimal](18, 4) NULL," & _
               "	[importe] [decimal](18, 4) NULL," & _
               "	[idempresa] [int] NULL," & _
               " CONSTRAINT [PK_COMPRAS_SOLICITUD_DETALLE_CENTOCOSTO] PRIMARY KEY CLUSTERED " & _
               "( " & _
               "	[idsolicitud] ASC," & _
               "	[idalmacen] ASC," & _
               "	[secuencia] ASC," & _
               "	[codigo_producto] ASC " & _
               ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
               ") ON [PRIMARY] "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            ' Same result rule as the column functions: a successful CREATE returns -1, which
            ' gives True.
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds titulo_uso varchar(30) to compras_orden_cabecera, skipping the DDL when the column
    ''' already exists.
    ''' </summary>
    Public Shared Function Campo_add_titulo_uso_compras_orden_cabecera() As Boolean 'add campo titulo_uso
        If Existe_Campo("titulo_uso", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String = ""
        sSQL = "alter table compras_orden_cabecera add titulo_uso varchar(30) "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds flag_aprobado as char(1) to compras_orden_cabecera. It holds exactly one fixed
    ''' character, and rows that existed before the change get NULL.
    ''' </summary>
    Public Shared Function Campo_add_flag_aprobado_compras_orden_cabecera() As Boolean 'add campo flag_aprobado
        If Existe_Campo("flag_aprobado", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String = ""
        sSQL = "alter table compras_orden_cabecera add flag_aprobado char(1) "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates COMPRAS_ORDEN_DETALLE when absent. The script uses the user-defined types
    ''' dbo.PORCENTAJE and dbo.CODIGO2, so those types must already exist in the database or the
    ''' CREATE raises.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_ORDEN_DETALLE() As Boolean
        If Existe_Tabla("COMPRAS_ORDEN_DETALLE") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String
        ' The primary key is NONCLUSTERED over IDORDEN, CODIGO_PRODUCTO, IDALMACEN and
        ' IDSOLICITUD, so a product from one warehouse appears once per order and request.
        ' IDSOLICITUD is NOT NULL because it is part of that key. TEXTIMAGE_ON is present because
        ' OBS is a text column. PRECIO_UNITARIO keeps 8 decimals while PRECIO_TOTAL keeps 2, so a
        ' total of 3.70370367 is stored as 3.70.
        sSQL = "CREATE TABLE [dbo].[COMPRAS_ORDEN_DETALLE]( " & _
               "	[IDORDEN] [int] NOT NULL, " & _
               "	[CODIGO_PRODUCTO] [varchar](20) NOT NULL, " & _
               "	[IDALMACEN] [int] NOT NULL, " & _
               "	[DESCRIPCION_ARTICULO] [varchar](200) NULL, " & _
               "	[MARCA] [varchar](50) NULL, " & _
               "	[FLAG_INAFECTO] [char](1) NULL, " & _
               "	[CANTIDAD] [decimal](18, 4) NULL, " & _
               "	[PRECIO_UNITARIO] [decimal](18, 8) NULL, " & _
               "	[PORC_DESCUENTO] [dbo].[PORCENTAJE] NULL, " & _
               "	[PRECIO_TOTAL] [decimal](18, 2) NULL, " & _
               "	[CANTIDAD_ATENDIDA] [decimal](18, 4) NULL, " & _
               "	[IMPORTE_AJUSTE] [decimal](18, 4) NULL, " & _
               "	[OBS] [text] NULL, " & _
               "	[CODIGO_UNIMED] [dbo].[CODIGO2] NULL, " & _
               "	[CODIGO_ESTADO] [char](2) NULL, " & _
               "	[IDPROFORMA] [int] NULL, " & _
               "	[IDSOLICITUD] [int] NOT NULL, " & _
               "	[CODIGO_PRESENTACION] [int] NULL, " & _
               "	[CANTIDAD_ATENDIDA_SOLICITUD] [decimal](18, 4) NULL, " & _
               "	[CANTIDAD_ATENDIDA_PROFORMA] [decimal](18, 4) NULL, " & _
               "	[fecha_entrega] [datetime] NULL, " & _
               "	[centro_costo] [varchar](100) NULL, " & _
               "	[partida] [varchar](30) NULL, " & _
               "	[flag_complementarios] [char](1) NULL, " & _
               "	[cuenta] [varchar](20) NULL, " & _
               " CONSTRAINT [XPKCOMPRAS_ORDEN_DETALLE] PRIMARY KEY NONCLUSTERED " & _
               " ( " & _
               "	[IDORDEN] ASC, " & _
               "	[CODIGO_PRODUCTO] ASC, " & _
               "	[IDALMACEN] ASC, " & _
               "	[IDSOLICITUD] ASC " & _
               ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
               ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds usuario_aprobacion varchar(30) to compras_orden_cabecera, only when Existe_Campo finds
    ''' no such column.
    ''' </summary>
    Public Shared Function Campo_add_usuario_aprobacion_compras_orden_cabecera() As Boolean 'add campo usuario_aprobacion
        If Existe_Campo("usuario_aprobacion", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String = ""
        sSQL = "alter table compras_orden_cabecera add usuario_aprobacion varchar(30) "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds area_trabajo varchar(2) to compras_orden_cabecera. The column holds at most two
    ''' characters, so longer codes are rejected when written.
    ''' </summary>
    Public Shared Function Campo_add_area_trabajo_compras_orden_cabecera() As Boolean 'add campo area_trabajo
        If Existe_Campo("area_trabajo", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String = ""
        sSQL = "alter table compras_orden_cabecera add area_trabajo varchar(2) "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Creates ALMACENES_EMPRESAS, pairing a warehouse id with a company id, with the pair as
    ''' clustered key. The batch also adds foreign key R_662 to ALMACENES and R_663 to EMPRESAS, so
    ''' both of those tables must exist before this runs or the command raises.
    ''' </summary>
    Public Shared Function Tabla_Add_ALMACENES_EMPRESAS() As Boolean
        If Existe_Tabla("ALMACENES_EMPRESAS") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String
        ' CREATE TABLE and the ALTER statements run together as one batch without separators. WITH
        ' CHECK validates rows against each new key, and there are none yet because the table is
        ' new. The CHECK CONSTRAINT lines leave both keys enabled. NUM_INGRESO and NUM_SALIDA are
        ' nullable.
        sSQL = "CREATE TABLE [dbo].[ALMACENES_EMPRESAS]( " & _
               "	[IDALMACEN] [int] NOT NULL, " & _
               "	[IDEMPRESA] [int] NOT NULL, " & _
               "	[NUM_INGRESO] [int] NULL, " & _
               "	[NUM_SALIDA] [int] NULL, " & _
               " CONSTRAINT [XPKALMACENES_EMPRESAS] PRIMARY KEY CLUSTERED " & _
               " ( " & _
               "	[IDALMACEN] ASC, " & _
               "	[IDEMPRESA] ASC " & _
               ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
               ") ON [PRIMARY] ALTER TABLE [dbo].[ALMACENES_EMPRESAS]  WITH CHECK ADD  CONSTRAINT [R_662] FOREIGN KEY([IDALMACEN]) REFERENCES [dbo].[ALMACENES] ([IDALMACEN]) " & _
               "ALTER TABLE [dbo].[ALMACENES_EMPRESAS] CHECK CONSTRAINT [R_662] " & _
               "ALTER TABLE [dbo].[ALMACENES_EMPRESAS]  WITH CHECK ADD  CONSTRAINT [R_663] FOREIGN KEY([IDEMPRESA]) REFERENCES [dbo].[EMPRESAS] ([IDEMPRESA]) " & _
               "ALTER TABLE [dbo].[ALMACENES_EMPRESAS] CHECK CONSTRAINT [R_663] "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds tipo_persona as int to compras_orden_cabecera, skipping the DDL when it already exists.
    ''' </summary>
    Public Shared Function Campo_add_tipo_persona_compras_orden_cabecera() As Boolean 'add campo tipo_persona
        If Existe_Campo("tipo_persona", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String = ""
        sSQL = "alter table compras_orden_cabecera add tipo_persona int "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds referencia varchar(30) to compras_orden_cabecera under the same existence test.
    ''' </summary>
    Public Shared Function Campo_add_referencia_compras_orden_cabecera() As Boolean 'add campo referencia
        If Existe_Campo("referencia", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String = ""
        sSQL = "alter table compras_orden_cabecera add referencia varchar(30) "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds importe_descuento_global as decimal(18,2), giving 16 integer digits and 2 decimals, so
    ''' a value of 10.555 is stored rounded to 10.56.
    ''' </summary>
    Public Shared Function Campo_add_importe_descuento_global_compras_orden_cabecera() As Boolean 'add campo importe_descuento_global
        If Existe_Campo("importe_descuento_global", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String = ""
        sSQL = "alter table compras_orden_cabecera add importe_descuento_global decimal(18,2) "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates COMPRAS_HISTORIAL_PRECIOS with an IDENTITY key, idHistorial. Every inserted row gets
    ''' a fresh number, and no order or product column is part of the key, so the same order and
    ''' product can be recorded any number of times.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_HISTORIAL_PRECIOS() As Boolean
        If Existe_Tabla("COMPRAS_HISTORIAL_PRECIOS") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String
        ' The trailing SET ANSI_PADDING OFF runs after the CREATE in the same batch. The new
        ' varchar columns are therefore created under whatever setting the connection already had,
        ' and the SET affects only later statements in that session.
        sSQL = "CREATE TABLE [dbo].[COMPRAS_HISTORIAL_PRECIOS]( " & _
               "	[idHistorial] [int] IDENTITY(1,1) NOT NULL, " & _
               "	[fecha] [datetime] NULL, " & _
               "	[idOrden] [int] NULL, " & _
               "	[codigo_producto] [varchar](20) NULL, " & _
               "	[importe] [decimal](18, 4) NULL, " & _
               "	[porc_descuento] [decimal](18, 4) NULL, " & _
               " CONSTRAINT [PK_COMPRAS_HISTORIAL_PRECIOS] PRIMARY KEY CLUSTERED " & _
               " ( " & _
               "	[idHistorial] ASC " & _
               ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
               ") ON [PRIMARY] SET ANSI_PADDING OFF "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates SEPARACIONES_CABECERA and SEPARACIONES_DETALLE in one command, while the existence
    ''' test looks only at the header table, so the two are treated as a single unit.
    ''' </summary>
    Public Shared Function Tabla_Add_SEPARACIONES_CABECERA() As Boolean
        If Existe_Tabla("SEPARACIONES_CABECERA") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String
        ' Statement order inside the batch matters. The header's primary key is added before the
        ' detail's foreign key R_681999999 refers to it. The other keys point to ALMACENES,
        ' EMPRESAS, M_ESTADOS, AUDITORIA_TABLA and PRODUCTOS, which must already exist. With NO
        ' ACTION, deleting a header that has detail rows raises an error rather than cascading.
        ' The detail key allows one line per product per reservation.
        sSQL = "CREATE TABLE SEPARACIONES_CABECERA (     " & _
                     " IDSEPARACION          integer  NOT NULL ,     " & _
                     " FECHA                 datetime  NULL ,     " & _
                     " GLOSA                 varchar(200)  NULL ,     " & _
                     " IDALMACEN             integer  NULL ,     " & _
                     " IDEMPRESA             integer  NULL ,     " & _
                     " CODIGO_ESTADO         char(2)  NULL ,     " & _
                     " IDAUDITORIA           integer  NULL ) " & _
                     "ALTER TABLE SEPARACIONES_CABECERA      ADD CONSTRAINT  XPKSEPARACIONES_CABECERA PRIMARY KEY (IDSEPARACION   ASC) " & _
                     "CREATE TABLE SEPARACIONES_DETALLE (     " & _
                     " IDSEPARACION          integer  NOT NULL ,     " & _
                     " CODIGO_PRODUCTO       varchar(20)  NOT NULL ,     " & _
                     " CANTIDAD              decimal(18,8)  NULL ) " & _
                     "ALTER TABLE SEPARACIONES_DETALLE      ADD CONSTRAINT  XPKSEPARACIONES_DETALLE PRIMARY KEY (IDSEPARACION   ASC,CODIGO_PRODUCTO  ASC) " & _
                     "ALTER TABLE SEPARACIONES_CABECERA      ADD CONSTRAINT  R_683999999 FOREIGN KEY (IDALMACEN) REFERENCES  ALMACENES(IDALMACEN)          " & _
                     "ON DELETE NO ACTION          ON UPDATE NO ACTION " & _
                     "ALTER TABLE SEPARACIONES_CABECERA      ADD CONSTRAINT  R_684999999 FOREIGN KEY (IDEMPRESA) REFERENCES  EMPRESAS(IDEMPRESA)          " & _
                     "ON DELETE NO ACTION          ON UPDATE NO ACTION " & _
                     "ALTER TABLE SEPARACIONES_CABECERA      ADD CONSTRAINT  R_685999999 FOREIGN KEY (CODIGO_ESTADO) REFERENCES  M_ESTADOS(CODIGO_ESTADO)          " & _
                     "ON DELETE NO ACTION          ON UPDATE NO ACTION " & _
                     "ALTER TABLE SEPARACIONES_CABECERA      ADD CONSTRAINT  R_686999999 FOREIGN KEY (IDAUDITORIA) REFERENCES  AUDITORIA_TABLA(IDAUDITORIA)          " & _
                     "ON DELETE NO ACTION          ON UPDATE NO ACTION " & _
                     "ALTER TABLE SEPARACIONES_DETALLE      ADD CONSTRAINT  R_681999999 FOREIGN KEY (IDSEPARACION) REFERENCES  SEPARACIONES_CABECERA(IDSEPARACION)          " & _
                     "ON DELETE NO ACTION          ON UPDATE NO ACTION " & _
                     "ALTER TABLE SEPARACIONES_DETALLE      ADD CONSTRAINT  R_682999999 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES  PRODUCTOS(CODIGO_PRODUCTO)          " & _
                     "ON DELETE NO ACTION          ON UPDATE NO ACTION "

        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds flag_ppto char(1) to aprobacion_grupo_cabecera, returning True without DDL when the
    ''' column is already present.
    ''' </summary>
    Public Shared Function Campo_add_flag_ppto_aprobacion_grupo_cabecera() As Boolean 'add campo flag_ppto
        If Existe_Campo("flag_ppto", "aprobacion_grupo_cabecera") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String = ""
        sSQL = "alter table aprobacion_grupo_cabecera add flag_ppto char(1) "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Besides adding numero_solicitud to compras_orden_detalle, the batch widens glosa to
    ''' varchar(150) in compras_proforma_comparativo_cabecera and to varchar(250) in
    ''' cabecera_kardex. The existence test covers only numero_solicitud, so once that column is
    ''' there, the two ALTER COLUMN steps do not run again.
    ''' </summary>
    Public Shared Function Campo_add_numero_solicitud_compras_orden_detalle() As Boolean 'add campo numero_solicitud
        If Existe_Campo("numero_solicitud", "compras_orden_detalle") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String = ""
        ' The three statements are separated by semicolons and sent as one command. Both tables
        ' whose glosa is altered must therefore exist before this call, or the command raises.
        sSQL = _
               "alter table compras_orden_detalle add numero_solicitud int; " & _
                "alter table compras_proforma_comparativo_cabecera alter column glosa varchar(150); " & _
            "alter table  cabecera_kardex alter column glosa varchar(250); "


        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds idmaquinaria int to compras_orden_detalle. No foreign key is declared, so its values
    ''' are not checked against any other table.
    ''' </summary>
    Public Shared Function Campo_add_idmaquinaria_compras_orden_detalle() As Boolean 'add campo idmaquinaria
        If Existe_Campo("idmaquinaria", "compras_orden_detalle") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String = ""
        sSQL = "alter table compras_orden_detalle add idmaquinaria int "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds idcentrogestion int to compras_solicitud_detalle_distribucion, again without a foreign
    ''' key.
    ''' </summary>
    Public Shared Function Campo_add_idcentrogestion_compras_solicitud_detalle_distribucion() As Boolean 'add campo idcentrogestion
        If Existe_Campo("idcentrogestion", "compras_solicitud_detalle_distribucion") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String = ""
        sSQL = "alter table compras_solicitud_detalle_distribucion add idcentrogestion int "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds precio_referencial decimal(18,4) to compras_solicitud_detalle. It keeps four decimals,
    ''' so 12.34567 is stored as 12.3457.
    ''' </summary>
    Public Shared Function Campo_add_precio_referencial_compras_solicitud_detalle() As Boolean 'add campo precio_referencial
        If Existe_Campo("precio_referencial", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String = ""
        sSQL = "alter table compras_solicitud_detalle add precio_referencial decimal(18,4) "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates COMPRAS_PROFORMA_LUGAR_ENTREGA. idLugarEntrega is a plain int key without IDENTITY,
    ''' so the code that inserts rows supplies a unique value itself.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_PROFORMA_LUGAR_ENTREGA() As Boolean
        If Existe_Tabla("COMPRAS_PROFORMA_LUGAR_ENTREGA") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String
        sSQL = "CREATE TABLE [dbo].[COMPRAS_PROFORMA_LUGAR_ENTREGA]( " & _
               "	[idLugarEntrega] [int] NOT NULL, " & _
               "	[ciudad] [varchar](50) NULL, " & _
               "	[direccion] [varchar](200) NULL, " & _
               " CONSTRAINT [PK_COMPRAS_PROFORMA_LUGAR_ENTREGA] PRIMARY KEY CLUSTERED " & _
               " ( " & _
               "	[idLugarEntrega] ASC " & _
               ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
               ") ON [PRIMARY] "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates COMPRAS_PROFORMA_COMPARATIVO_CABECERA, whose key idcomparativo is also supplied by
    ''' the caller. It must run before Campo_add_numero_solicitud_compras_orden_detalle so that
    ''' function's glosa ALTER finds the table. The varchar(150) width set here already matches that
    ''' ALTER.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_PROFORMA_COMPARATIVO_CABECERA() As Boolean
        If Existe_Tabla("COMPRAS_PROFORMA_COMPARATIVO_CABECERA") > 0 Then
            Return True
        End If

        Dim db As Database
        Dim dbComand As Common.DbCommand
        Dim sSQL As String
        sSQL = "CREATE TABLE [dbo].[COMPRAS_PROFORMA_COMPARATIVO_CABECERA]( " & _
               "	[idcomparativo] [int] NOT NULL, " & _
               "	[idproforma] [int] NULL, " & _
               "	[glosa] [varchar](150) NULL, " & _
               "	[idauditoria] [int] NULL, " & _
               "	[codigo_estado] [char](2) NULL, " & _
               " CONSTRAINT [PK_COMPRAS_PROFORMA_COMPARATIVO_CABECERA] PRIMARY KEY CLUSTERED " & _
               " ( " & _
               "	[idcomparativo] ASC " & _
               ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
               ") ON [PRIMARY] "
        db = New SqlDatabase(General.Conexion)

        dbComand = db.GetSqlStringCommand(sSQL)

        Try
            dbComand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbComand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
