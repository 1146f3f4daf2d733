' Creates warehouse, warehouse-movement, product-type, product and purchase-request tables, and
' adds columns to the request header and product tables, as repeatable schema upgrade steps on the
' SQL Server reached through General.Conexion. Every public function follows the same path: it
' asks Existe_Tabla or Existe_Campo whether the object is already there and returns True if so,
' otherwise it sends one T-SQL batch through an Enterprise Library SqlDatabase command. The
' functions share no state beyond that connection string, but their foreign keys impose a call
' order: M_TIPO_PRODUCTO before PRODUCTOS; COMPRAS_SOLICITUD_CABECERA and PRODUCTOS before
' COMPRAS_SOLICITUD_DETALLE; that table plus ALMACENES before
' COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION; and each column addition after its table. Referenced
' tables outside this set, such as EMPRESAS, M_ESTADOS and AUDITORIA_TABLA, must exist as well.
Imports TelviZo.BusinessEntities
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data

Partial Public Class Actualizar_BD_DAO


#Region " Tablas "
    ''' <summary>
    ''' Creates ALMACENES keyed by the pair (IDALMACEN, IDEMPRESA), so a warehouse number can repeat
    ''' across companies: rows (1, 10) and (1, 20) coexist, while a second (1, 10) is rejected.
    ''' Returns True when the table already exists or the batch completes; a database error surfaces
    ''' as an exception rather than as False.
    ''' </summary>
    Public Shared Function Tabla_Add_Almacenes() As Boolean

        ' Existe_Tabla is read as a count: any positive value means the table is present, and the
        ' whole batch, constraints included, is skipped, so repeated upgrade runs do nothing here.
        If Existe_Tabla("ALMACENES") > 0 Then
            Return True
        End If

        ' One batch holds CREATE TABLE followed by the ALTER TABLE statements. FLAG is not a
        ' built-in SQL Server type, so a user-defined type of that name must exist or the CREATE
        ' fails. Each foreign key is added WITH CHECK and then enabled with CHECK CONSTRAINT; on a
        ' brand-new empty table the check has no rows to validate.
        Dim str As String = "CREATE TABLE [ALMACENES]( " & _
                                    "[IDALMACEN] [int] NOT NULL," & _
                                    "[IDEMPRESA] [int] NOT NULL," & _
                                    "[ALMACEN] [varchar](100) NULL," & _
                                    "[ABREVIADO] [varchar](50) NULL," & _
                                    "[NUM_INGRESO] [int] NULL," & _
                                    "[NUM_SALIDA] [int] NULL," & _
                                    "[DIRECCION] [varchar](100) NULL," & _
                                    "[FLAG_POS] [FLAG] NULL," & _
                                    "[FLAG_BLOQUEO] [FLAG] NULL, " & _
                                    "[FLAG_CERO] [FLAG] NULL," & _
                                    "[FLAG_REMOTO] [char](1) NULL," & _
                                    "[FLAG_NOREPORTES] [char](1) NULL," & _
                                    "[FLAG_AJUSTE] [char](1) NULL," & _
                                    "[FLAG_NOSTOCK] [char](1) NULL," & _
                                    "[FLAG_SURTIDO] [char](1) NULL," & _
                                    "[CODIGO_ESTADO] [char](2) NULL," & _
                                    "[IDAUDITORIA] [int] NULL," & _
                                    "CONSTRAINT [XPKALMACENES] PRIMARY KEY NONCLUSTERED " & _
                                    "( [IDALMACEN] ASC,[IDEMPRESA] Asc " & _
                                    ") ) ON [PRIMARY] " & _
                                    "ALTER TABLE [ALMACENES]  WITH CHECK ADD  CONSTRAINT [R_220] FOREIGN KEY([IDEMPRESA]) " & _
                                    "REFERENCES [EMPRESAS]([IDEMPRESA]) " & _
                                    "ALTER TABLE [ALMACENES] CHECK CONSTRAINT [R_220] " & _
                                    "ALTER TABLE [ALMACENES]  WITH CHECK ADD  CONSTRAINT [R_221] FOREIGN KEY([CODIGO_ESTADO]) " & _
                                    "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " & _
                                    "ALTER TABLE [ALMACENES] CHECK CONSTRAINT [R_221] " & _
                                    "ALTER TABLE [ALMACENES]  WITH CHECK ADD  CONSTRAINT [R_222] FOREIGN KEY([IDAUDITORIA]) " & _
                                    "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
                                    "ALTER TABLE [ALMACENES] CHECK CONSTRAINT [R_222]"

        ' Each call builds its own SqlDatabase from General.Conexion. This construction and the
        ' command creation sit outside the Try, so their errors propagate unchanged.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        cmd = db.GetSqlStringCommand(str)

        ' The batch runs without an explicit transaction. If a later ALTER TABLE step fails, for
        ' instance because a referenced table is missing, the CREATE TABLE can already have taken
        ' effect. The next call then finds the table at the existence check and returns True
        ' without adding the constraints.
        Try
            ' CommandTimeout is in seconds: 100,000,000 / 86,400 is about 1,157 days, so in
            ' practice a long-running DDL batch on a large database is not cut off.
            cmd.CommandTimeout = 100000000

            ' For DDL such as CREATE and ALTER TABLE, ExecuteNonQuery reports -1 rather than a row
            ' count. The comparison with 0 therefore yields True whenever the batch completes;
            ' False would need a result of exactly 0.
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            ' Only the message text is carried forward. Callers receive a plain Exception whose
            ' Message is the SQL Server error text, without the SqlException type or its error
            ' number.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the catalogue of warehouse movement kinds, keyed by IDMOVIMIENTO alone.
    ''' ENTRADA_SALIDA gets a column default of 'E'. FLAG_AUXILIAR, FLAG_VALORIZAR and FLAG_DOCREF
    ''' are NOT NULL with no default declared in this batch, so inserts must supply them explicitly.
    ''' </summary>
    Public Shared Function Tabla_Add_Almacenes_Movimientos() As Boolean

        If Existe_Tabla("ALMACENES_MOVIMIENTOS") > 0 Then
            Return True
        End If

        ' Only CODIGO_ESTADO and IDAUDITORIA carry foreign keys. IDMOVIMIENTO_INVERSO and
        ' TIPO_PERSONA are plain integers here, so the database does not require them to match
        ' rows elsewhere.
        Dim str As String = "CREATE TABLE [ALMACENES_MOVIMIENTOS]( " & _
                                    "[IDMOVIMIENTO] [int] NOT NULL," & _
                                    "[MOVIMIENTO_ALMACEN] [varchar](100) NULL," & _
                                    "[ABREVIADO] [varchar](50) NULL," & _
                                    "[ENTRADA_SALIDA] [char](1) NULL," & _
                                    "[IDMOVIMIENTO_INVERSO] [int] NULL," & _
                                    "[FLAG_AUXILIAR] [FLAG] NOT NULL," & _
                                    "[TIPO_PERSONA] [int] NULL," & _
                                    "[FLAG_VALORIZAR] [FLAG] NOT NULL," & _
                                    "[FLAG_DOCREF] [FLAG] NOT NULL," & _
                                    "[FLAG_TRANSFERENCIA] [FLAG] NULL," & _
                                    "[FLAG_CONVERSION] [FLAG] NULL," & _
                                    "[FLAG_CERO] [FLAG] NULL," & _
                                    "[FLAG_SUCURSAL] [char](1) NULL," & _
                                    "[FLAG_AUTOMATICO] [char](1) NULL," & _
                                    "[FLAG_INVERSO_SUCURSAL] [char](1) NULL," & _
                                    "[FLAG_EMPRESA_REFERENCIA] [char](1) NULL," & _
                                    "[FLAG_AJUSTE] [char](1) NULL," & _
                                    "[FLAG_TRANSFORMACIONES] [char](1) NULL," & _
                                    "[CODIGO_ESTADO] [char](2) NULL," & _
                                    "[IDAUDITORIA] [int] NULL," & _
                                    "CONSTRAINT [XPKALMACENES_MOVIMIENTOS] PRIMARY KEY NONCLUSTERED " & _
                                    "( [IDMOVIMIENTO] Asc " & _
                                    ") ) ON [PRIMARY] " & _
                                    "ALTER TABLE [ALMACENES_MOVIMIENTOS]  WITH CHECK ADD  CONSTRAINT [R_224] FOREIGN KEY([CODIGO_ESTADO]) " & _
                                    "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " & _
                                    "ALTER TABLE [ALMACENES_MOVIMIENTOS] CHECK CONSTRAINT [R_224] " & _
                                    "ALTER TABLE [ALMACENES_MOVIMIENTOS]  WITH CHECK ADD  CONSTRAINT [R_225] FOREIGN KEY([IDAUDITORIA]) " & _
                                    "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
                                    "ALTER TABLE [ALMACENES_MOVIMIENTOS] CHECK CONSTRAINT [R_225] " & _
                                    "ALTER TABLE [ALMACENES_MOVIMIENTOS] ADD  DEFAULT ('E') FOR [ENTRADA_SALIDA]"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.CommandTimeout = 100000000

            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the product-type lookup that PRODUCTOS.TIPO_PRODUCTO references through R_163, so on
    ''' a fresh database it has to run before Tabla_Add_Productos. The primary key is declared
    ''' without a name, so SQL Server generates the constraint name. Both flag columns default to
    ''' 'N' when an insert omits them.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Tipo_Producto() As Boolean

        If Existe_Tabla("M_TIPO_PRODUCTO") > 0 Then
            Return True
        End If

        Dim str As String = "CREATE TABLE [M_TIPO_PRODUCTO]( " & _
                                "[TIPO_PRODUCTO] [int] NOT NULL," & _
                                "[DESCRIPCION] [varchar](100) NULL," & _
                                "[FLAG_REQUIERE_PROVEEDOR] [char](1) NULL," & _
                                "[CODIGO_ESTADO] [char](2) NULL," & _
                                "[FLAG_PREDETERMINADO] [char](1) NULL," & _
                                "[ABREVIADO] [varchar](20) NULL," & _
                                "PRIMARY KEY CLUSTERED " & _
                                "( [TIPO_PRODUCTO] Asc " & _
                                ") ) ON [PRIMARY] " & _
                                "ALTER TABLE [M_TIPO_PRODUCTO] ADD  DEFAULT ('N') FOR [FLAG_REQUIERE_PROVEEDOR] " & _
                                "ALTER TABLE [M_TIPO_PRODUCTO] ADD  DEFAULT ('N') FOR [FLAG_PREDETERMINADO]"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.CommandTimeout = 100000000

            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates PRODUCTOS, keyed by the 20-character CODIGO_PRODUCTO. The classification keys are
    ''' nested: R_150 checks the category, R_151 the (category, line) pair and R_152 the (category,
    ''' line, subline) triple. A product with category '01', line '002' and subline '003' needs
    ''' matching rows in all three M_FAMILIA tables. A NULL in any column of a composite key skips
    ''' that key's check.
    ''' </summary>
    Public Shared Function Tabla_Add_Productos() As Boolean

        If Existe_Tabla("PRODUCTOS") > 0 Then
            Return True
        End If

        ' Unlike the other tables here, these foreign keys are added WITH NOCHECK; on a
        ' just-created empty table this behaves like WITH CHECK, and the following CHECK
        ' CONSTRAINT keeps them enforced for later rows. CODIGO2 and CODIGO3, like FLAG, are
        ' user-defined types that must exist. R_164 requires the presentation to belong to the
        ' chosen unit. CODIGO_ESTADO defaults to '01' and the flag columns to 'N'.
        Dim str As String = "CREATE TABLE [PRODUCTOS]( " & _
                                "[CODIGO_PRODUCTO] [varchar](20) NOT NULL," & _
                                "[PRODUCTO] [varchar](150) NULL," & _
                                "[PRODUCTO2] [varchar](150) NULL," & _
                                "[ABREVIADO] [varchar](15) NULL," & _
                                "[CODIGO_UNIMED] [CODIGO2] NULL," & _
                                "[CODIGO_CATEGORIA] [CODIGO2] NULL," & _
                                "[CODIGO_LINEA] [CODIGO3] NULL," & _
                                "[CODIGO_SUBLINEA] [CODIGO3] NULL," & _
                                "[CODIGO_BARRAS] [varchar](20) NULL," & _
                                "[CODIGO_PADRE] [varchar](20) NULL," & _
                                "[CODIGO_MARCA] [int] NULL," & _
                                "[CODIGO_ESTADO] [char](2) NULL," & _
                                "[FLAG_INAFECTO] [FLAG] NULL," & _
                                "[FLAG_PERCEPCION] [char](1) NULL," & _
                                "[SECUENCIA_PRODUCTO] [int] NULL," & _
                                "[CODIGO_EMPRESA_ORIGEN] [char](2) NULL," & _
                                "[TIPO_PRODUCTO] [int] NULL," & _
                                "[FLAG_NO_KARDEX] [char](1) NULL," & _
                                "[FLAG_CONSIGNACION] [char](1) NULL," & _
                                "[CODIGO_PRESENTACION] [int] NULL," & _
                                "[PARTIDA_ARANCELARIA] [varchar](30) NULL," & _
                                "[ESTILO] [varchar](100) NULL," & _
                                "[FLAG_PADRE] [char](1) NULL," & _
                                "[IDAUDITORIA] [int] NULL," & _
                                "CONSTRAINT [XPKPRODUCTOS] PRIMARY KEY NONCLUSTERED " & _
                                "( [CODIGO_PRODUCTO] Asc " & _
                                ") ) ON [PRIMARY] " & _
                                "ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_149] FOREIGN KEY([CODIGO_UNIMED]) " & _
                                "REFERENCES [M_UNIDADMEDIDA]([CODIGO_UNIMED]) " & _
                                "ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_149] " & _
                                "ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_150] FOREIGN KEY([CODIGO_CATEGORIA]) " & _
                                "REFERENCES [M_FAMILIA_CATEGORIAS]([CODIGO_CATEGORIA]) " & _
                                "ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_150] " & _
                                "ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_151] FOREIGN KEY([CODIGO_CATEGORIA], [CODIGO_LINEA]) " & _
                                "REFERENCES [M_FAMILIA_LINEAS]([CODIGO_CATEGORIA], [CODIGO_LINEA]) " & _
                                "ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_151] " & _
                                "ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_152] FOREIGN KEY([CODIGO_CATEGORIA], [CODIGO_LINEA], [CODIGO_SUBLINEA]) " & _
                                "REFERENCES [M_FAMILIA_SUBLINEAS]([CODIGO_CATEGORIA], [CODIGO_LINEA], [CODIGO_SUBLINEA]) " & _
                                "ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_152] " & _
                                "ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_154] FOREIGN KEY([CODIGO_MARCA]) " & _
                                "REFERENCES [M_MARCAS]([CODIGO_MARCA]) " & _
                                "ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_154] " & _
                                "ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_157] FOREIGN KEY([CODIGO_ESTADO]) " & _
                                "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " & _
                                "ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_157] " & _
                                "ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_158] FOREIGN KEY([IDAUDITORIA]) " & _
                                "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
                                "ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_158] " & _
                                "ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_163] FOREIGN KEY([TIPO_PRODUCTO]) " & _
                                "REFERENCES [M_TIPO_PRODUCTO]([TIPO_PRODUCTO]) " & _
                                "ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_163] " & _
                                "ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_164] FOREIGN KEY([CODIGO_UNIMED], [CODIGO_PRESENTACION]) " & _
                                "REFERENCES [M_UNIDADMEDIDA_PRESENTACIONES]([CODIGO_UNIMED], [CODIGO_PRESENTACION]) " & _
                                "ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_164] " & _
                                "ALTER TABLE [PRODUCTOS] ADD  DEFAULT ('01') FOR [CODIGO_ESTADO] " & _
                                "ALTER TABLE [PRODUCTOS] ADD  DEFAULT ('N') FOR [FLAG_INAFECTO] " & _
                                "ALTER TABLE [PRODUCTOS] ADD  DEFAULT ('N') FOR [FLAG_PERCEPCION] " & _
                                "ALTER TABLE [PRODUCTOS] ADD  DEFAULT ('N') FOR [FLAG_NO_KARDEX] " & _
                                "ALTER TABLE [PRODUCTOS] ADD  DEFAULT ('N') FOR [FLAG_CONSIGNACION] " & _
                                "ALTER TABLE [PRODUCTOS] ADD  DEFAULT ('N') FOR [FLAG_PADRE]"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.CommandTimeout = 100000000

            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds CODIGO_PRODUCTO to a PRODUCTOS table that lacks it. Unlike the primary key column built
    ''' by Tabla_Add_Productos, the column added here is a plain nullable varchar(20) with no key or
    ''' constraint, and existing rows receive NULL. When Tabla_Add_Productos created the table, the
    ''' column is already present and this returns True at once.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Producto_Productos() As Boolean

        ' Existe_Campo takes the column name first and the table name second.
        If Existe_Campo("CODIGO_PRODUCTO", "PRODUCTOS") > 0 Then
            Return True
        End If

        Dim str As String = "alter table PRODUCTOS add CODIGO_PRODUCTO varchar(20)"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.CommandTimeout = 100000000

            ' ALTER TABLE ADD is DDL as well, so a completed statement again comes back as -1 and
            ' therefore as True.
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the purchase-request header, with a clustered key on IDSOLICITUD alone.
    ''' NUMERO_SOLICITUD and IDEMPRESA are ordinary nullable columns, so this schema enforces no
    ''' uniqueness of request numbers per company. FLAG_APROBADO is NOT NULL with no default in this
    ''' batch, so every insert must set it.
    ''' </summary>
    Public Shared Function Tabla_Add_Compras_Solicitud_Cabecera() As Boolean

        If Existe_Tabla("COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If

        ' OBS is a text column, which is why the batch adds TEXTIMAGE_ON [PRIMARY]: the
        ' large-value data goes to the same filegroup as the rows. OBS_APROBADO, FLAG_RECHAZADO,
        ' OBS_RECHAZADO and FLAG_RECEPCIONADO are not in this definition; the Campo_Add functions
        ' below add them to new and existing headers alike.
        Dim str As String = "CREATE TABLE [COMPRAS_SOLICITUD_CABECERA] " & _
                                "([IDSOLICITUD] [int] NOT NULL," & _
                                "[IDEMPRESA] [int] NULL," & _
                                "[NUMERO_SOLICITUD] [int] NULL," & _
                                "[IDPERSONA] [int] NULL," & _
                                "[FECHA_SOLICITUD] [datetime] NULL," & _
                                "[FECHA_ENTREGA] [datetime] NULL," & _
                                "[OBS] [text] NULL," & _
                                "[CODIGO_ESTADO] [char](2) NULL," & _
                                "[IDAUDITORIA] [int] NULL," & _
                                "[FLAG_APROBADO] [FLAG] NOT NULL," & _
                                "CONSTRAINT [XPKCOMPRAS_SOLICITUD_CABECERA] PRIMARY KEY CLUSTERED ( [IDSOLICITUD] ASC ) ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_368] FOREIGN KEY([IDEMPRESA]) " & _
                                "REFERENCES [EMPRESAS]([IDEMPRESA]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_CABECERA] CHECK CONSTRAINT [R_368] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_369] FOREIGN KEY([IDPERSONA]) " & _
                                "REFERENCES [M_PERSONAS]([IDPERSONA]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_CABECERA] CHECK CONSTRAINT [R_369] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_370] FOREIGN KEY([CODIGO_ESTADO]) " & _
                                "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_CABECERA] CHECK CONSTRAINT [R_370] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_371] FOREIGN KEY([IDAUDITORIA]) " & _
                                "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_CABECERA] CHECK CONSTRAINT [R_371]"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.CommandTimeout = 100000000

            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the request lines, one per (IDSOLICITUD, CODIGO_PRODUCTO), so a product cannot
    ''' appear twice in one request. A second line for request 1001 and product 'A1' is rejected,
    ''' while request 1002 may list 'A1' again. COMPRAS_SOLICITUD_CABECERA and PRODUCTOS must
    ''' already exist.
    ''' </summary>
    Public Shared Function Tabla_Add_Compras_Solicitud_Detalle() As Boolean

        If Existe_Tabla("COMPRAS_SOLICITUD_DETALLE") > 0 Then
            Return True
        End If

        ' R_258 checks CODIGO_UNIMED alone, and R_361 checks it together with CODIGO_PRESENTACION,
        ' so a presentation must belong to the chosen unit. IDPERSONA_PROVEEDOR_REF points at
        ' M_PERSONAS, as the header's IDPERSONA does. FLAG_RECEPCION is NOT NULL with no default
        ' here. PRECIO_REFERENCIAL keeps 8 decimal places, while CANTIDAD_SOLICITADA keeps 4.
        Dim str As String = "CREATE TABLE [COMPRAS_SOLICITUD_DETALLE] " & _
                                "([IDSOLICITUD] [int] NOT NULL," & _
                                "[CODIGO_PRODUCTO] [varchar](20) NOT NULL," & _
                                "[DESCRIPCION_ARTICULO] [varchar](200) NULL," & _
                                "[MARCA] [varchar](50) NULL," & _
                                "[FLAG_INAFECTO] [char](1) NULL," & _
                                "[CANTIDAD_SOLICITADA] [decimal](18, 4) NULL," & _
                                "[OBS_ITEM] [text] NULL," & _
                                "[FLAG_RECEPCION] [FLAG] NOT NULL," & _
                                "[CODIGO_UNIMED] [CODIGO2] NULL," & _
                                "[CODIGO_PRESENTACION] [int] NULL," & _
                                "[PRECIO_REFERENCIAL] [numeric](18, 8) NULL," & _
                                "[IDPERSONA_PROVEEDOR_REF] [int] NULL," & _
                                "CONSTRAINT [XPKCOMPRAS_SOLICITUD_DETALLE] PRIMARY KEY NONCLUSTERED ( [IDSOLICITUD] ASC,[CODIGO_PRODUCTO] ASC ) ) " & _
                                "ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_256] FOREIGN KEY([IDSOLICITUD]) " & _
                                "REFERENCES [COMPRAS_SOLICITUD_CABECERA]([IDSOLICITUD]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE] CHECK CONSTRAINT [R_256] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_257] FOREIGN KEY([CODIGO_PRODUCTO]) " & _
                                "REFERENCES [PRODUCTOS]([CODIGO_PRODUCTO]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE] CHECK CONSTRAINT [R_257] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_258] FOREIGN KEY([CODIGO_UNIMED]) " & _
                                "REFERENCES [M_UNIDADMEDIDA]([CODIGO_UNIMED]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE] CHECK CONSTRAINT [R_258] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_361] FOREIGN KEY([CODIGO_UNIMED], [CODIGO_PRESENTACION]) " & _
                                "REFERENCES [M_UNIDADMEDIDA_PRESENTACIONES]([CODIGO_UNIMED], [CODIGO_PRESENTACION]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE] CHECK CONSTRAINT [R_361] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_362] FOREIGN KEY([IDPERSONA_PROVEEDOR_REF]) " & _
                                "REFERENCES [M_PERSONAS]([IDPERSONA]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE] CHECK CONSTRAINT [R_362] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_372] FOREIGN KEY([IDSOLICITUD]) " & _
                                "REFERENCES [COMPRAS_SOLICITUD_CABECERA]([IDSOLICITUD]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE] CHECK CONSTRAINT [R_372]"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.CommandTimeout = 100000000

            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the per-line distribution rows, keyed by (IDSOLICITUD, SECUENCIA, CODIGO_PRODUCTO).
    ''' R_366 ties each row to an existing request line, so this must run after
    ''' Tabla_Add_Compras_Solicitud_Detalle. R_365 ties it to a company's warehouse, so it must also
    ''' run after Tabla_Add_Almacenes.
    ''' </summary>
    Public Shared Function Tabla_Add_Compras_Solicitud_Detalle_Distribucion() As Boolean

        If Existe_Tabla("COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION") > 0 Then
            Return True
        End If

        ' The composite keys mirror the parents' primary keys column for column: (IDALMACEN,
        ' IDEMPRESA) as in ALMACENES, and (IDSOLICITUD, CODIGO_PRODUCTO) as in
        ' COMPRAS_SOLICITUD_DETALLE. Line (1001, 'A1') can be split into rows (1001, 1, 'A1') and
        ' (1001, 2, 'A1'), each with its own warehouse, cost centre, project and date. A row with
        ' IDALMACEN set but IDEMPRESA NULL passes R_365 unchecked. M_PARTIDAS and proyectos must
        ' exist beforehand.
        Dim str As String = "CREATE TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION]( " & _
                                "[IDSOLICITUD] [int] NOT NULL," & _
                                "[SECUENCIA] [int] NOT NULL," & _
                                "[CODIGO_PRODUCTO] [varchar](20) NOT NULL," & _
                                "[PARTIDA] [varchar](30) NULL," & _
                                "[IDALMACEN] [int] NULL," & _
                                "[IDEMPRESA] [int] NULL," & _
                                "[CANTIDAD_SOLICITADA] [decimal](18, 4) NULL," & _
                                "[CENTRO_COSTO] [varchar](20) NULL," & _
                                "[IDPROYECTO] [int] NULL," & _
                                "[FECHA_ENTREGA] [datetime] NULL," & _
                                "CONSTRAINT [XPKCOMPRAS_SOLICITUD_DETALLE_DISTRIBUCION] PRIMARY KEY CLUSTERED ( [IDSOLICITUD] ASC,[SECUENCIA] ASC,[CODIGO_PRODUCTO] ASC ) ) " & _
                                "ON [PRIMARY] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION]  WITH CHECK ADD  CONSTRAINT [R_364] FOREIGN KEY([PARTIDA]) " & _
                                "REFERENCES [M_PARTIDAS]([PARTIDA]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION] CHECK CONSTRAINT [R_364] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION]  WITH CHECK ADD  CONSTRAINT [R_365] FOREIGN KEY([IDALMACEN], [IDEMPRESA]) " & _
                                "REFERENCES [ALMACENES]([IDALMACEN], [IDEMPRESA]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION] CHECK CONSTRAINT [R_365] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION]  WITH CHECK ADD  CONSTRAINT [R_366] FOREIGN KEY([IDSOLICITUD], [CODIGO_PRODUCTO]) " & _
                                "REFERENCES [COMPRAS_SOLICITUD_DETALLE]([IDSOLICITUD], [CODIGO_PRODUCTO]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION] CHECK CONSTRAINT [R_366] " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION]  WITH CHECK ADD  CONSTRAINT [R_367] FOREIGN KEY([IDPROYECTO]) " & _
                                "REFERENCES [proyectos]([idproyecto]) " & _
                                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION] CHECK CONSTRAINT [R_367] "

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.CommandTimeout = 100000000

            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds OBS_APROBADO to the request header as a nullable text column, so existing requests get
    ''' NULL. The header table has to be in place first.
    ''' </summary>
    Public Shared Function Campo_Add_Obs_Aprobado_Compras_Solicitud_Cabecera() As Boolean

        If Existe_Campo("OBS_APROBADO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If

        Dim str As String = "alter table COMPRAS_SOLICITUD_CABECERA add OBS_APROBADO text"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.CommandTimeout = 100000000

            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds FLAG_RECHAZADO with a default of 'N'. The column is nullable and the statement has no
    ''' WITH VALUES, so rows already in the table get NULL. Only rows inserted later without this
    ''' column receive 'N', which means readers of the flag can meet NULL on older rows.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Rechazado_Compras_Solicitud_Cabecera() As Boolean

        If Existe_Campo("FLAG_RECHAZADO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If

        ' No name is given for the default, so SQL Server generates the constraint name.
        Dim str As String = "alter table COMPRAS_SOLICITUD_CABECERA add FLAG_RECHAZADO char(1) default 'N'"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.CommandTimeout = 100000000

            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds OBS_RECHAZADO as nullable text. It is checked and created independently of
    ''' FLAG_RECHAZADO, so either column can exist without the other if a call fails between them.
    ''' </summary>
    Public Shared Function Campo_Add_Obs_Rechazado_Compras_Solicitud_Cabecera() As Boolean

        If Existe_Campo("OBS_RECHAZADO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If

        Dim str As String = "alter table COMPRAS_SOLICITUD_CABECERA add OBS_RECHAZADO text"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.CommandTimeout = 100000000

            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds FLAG_RECEPCIONADO with default 'N'. As with FLAG_RECHAZADO, rows present before the
    ''' change hold NULL, not 'N'.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Recepcionado_Compras_Solicitud_Cabecera() As Boolean

        If Existe_Campo("FLAG_RECEPCIONADO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If

        Dim str As String = "alter table COMPRAS_SOLICITUD_CABECERA add FLAG_RECEPCIONADO char(1) default 'N'"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand

        cmd = db.GetSqlStringCommand(str)

        Try
            cmd.CommandTimeout = 100000000

            ' As everywhere in this class, True only says the column is present or the statement
            ' finished; it carries no row count.
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region


End Class
