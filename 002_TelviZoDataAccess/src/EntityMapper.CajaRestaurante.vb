' Adds restaurant and caja-history schema objects to the SQL Server database named by
' General.Conexion: new columns, new tables with their keys and foreign keys, and one scalar
' function. Every method first calls Existe_Campo, Existe_Tabla or Existe_Funcion and returns True
' at once when the result is positive. Otherwise it builds a SqlDatabase, sends one fixed DDL
' string as a single text command, and returns whether ExecuteNonQuery reported a non-zero count.
' The foreign keys fix a call order: M_MOZOS before M_MESAS and the M_MOZOS column methods,
' CABECERA_DOCUMENTO_CAJA_HISTORIAL before MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL, and
' CABECERA_PEDIDO_CAJA before DETALLE_PEDIDO_CAJA. Any failure reaches the caller as a plain
' Exception that carries only the provider's message.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Data

Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess.TransactSql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Drawing.Printing

Partial Public Class EntityMapper


#Region "Campo a Agregar 08-08-2016"
    ''' <summary>
    ''' Adds the nullable int column CODIGO_TRANSACCION_REF to CABECERA_DOCUMENTO_CAJA. A column of
    ''' the same name is also declared in both history tables created further down.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Transaccion_Ref_Cabecera_Documento_Caja() As Boolean
        ' When Existe_Campo gives a positive result, the method returns True without sending any
        ' DDL. Calling it again after the column exists therefore never reaches the ALTER, which
        ' would fail on a duplicate column name.
        If Existe_Campo("CODIGO_TRANSACCION_REF", "CABECERA_DOCUMENTO_CAJA") > 0 Then Return True

        Dim objCommand As System.Data.Common.DbCommand
        Dim query = "alter table CABECERA_DOCUMENTO_CAJA add CODIGO_TRANSACCION_REF int "
        ' A new SqlDatabase is built from General.Conexion on every call, so this method keeps
        ' nothing between calls.
        Dim db As Database = New SqlDatabase(General.Conexion)

        objCommand = db.GetSqlStringCommand(query)
        Try

            ' CommandTimeout is counted in seconds, so 100000000 is about 1157 days. In effect the
            ' ALTER is allowed to wait on table locks for as long as it needs.
            objCommand.CommandTimeout = 100000000

            ' For schema statements, SqlCommand reports -1 rather than a row count, so a
            ' successful ALTER normally yields True. Only a reported 0 would give False.
            Return (db.ExecuteNonQuery(objCommand) <> 0)
        Catch ex As Exception
            ' The new Exception keeps only the message text. Callers lose the SqlException type,
            ' its error number and the original stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function


#End Region


#Region "Campos a Agregar  Soporte "


    ''' <summary>
    ''' Adds the column FLAG_RESTAURANT, a char(1) with default 'N', to M_PARAMETRO_PUNTOVENTA.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Restaurant_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("FLAG_RESTAURANT", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True

        Dim objCommand As System.Data.Common.DbCommand
        ' The column is nullable and the statement has no WITH VALUES, so SQL Server leaves NULL
        ' in rows that already exist. The 'N' default applies only to later inserts that omit the
        ' column.
        Dim query = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_RESTAURANT char(1) default 'N'"
        Dim db As Database = New SqlDatabase(General.Conexion)

        objCommand = db.GetSqlStringCommand(query)
        Try
            objCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(objCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates CABECERA_DOCUMENTO_CAJA_HISTORIAL, whose rows point back to a
    ''' CABECERA_DOCUMENTO_CAJA row and add an int HISTORIAL plus the flags FLAG_MODIFICADO,
    ''' FLAG_REIMPRESO, FLAG_ANULADO and FLAG_ELIMINADO.
    ''' </summary>
    Public Shared Function Tabla_Add_Cabecera_Documento_Caja_Historial() As Boolean
        If Existe_Tabla("CABECERA_DOCUMENTO_CAJA_HISTORIAL") > 0 Then Return True

        Dim objCommand As System.Data.Common.DbCommand
        ' The key (CODIGO_EMPRESA, CODIGO_MOVIMIENTO_CAJA, HISTORIAL) lets one caja movement hold
        ' several rows told apart by HISTORIAL, for example (01, 500, 1) and (01, 500, 2). The
        ' batch needs the user-defined types CODIGO2, CODIGO3 and NUMERO_ENTERO, plus the tables
        ' CABECERA_DOCUMENTO_CAJA and M_EMPRESAS, to exist already. The paired WITH CHECK ADD and
        ' CHECK CONSTRAINT steps leave both foreign keys enabled.
        Dim query = "CREATE TABLE [CABECERA_DOCUMENTO_CAJA_HISTORIAL]( [CODIGO_EMPRESA] [CODIGO2] NOT NULL,[CODIGO_MOVIMIENTO_CAJA] [int] NOT NULL,[HISTORIAL] [int] NOT NULL,[CODIGO_MOVIMIENTO_CAJA_REF] [int] NULL,[FECHA] [datetime] NULL,[CODIGO_DOCUMENTO] [CODIGO3] NULL,[DOCUMENTO] [varchar](30) NULL,[TIPO_AUXILIAR] [CODIGO2] NULL,[CODIGO_AUXILIAR] [NUMERO_ENTERO] NULL,[DESCRIPCION_AUXILIAR] [varchar](120) NULL,[CODIGO_MONEDA] [CODIGO2] NULL,[PORCENTAJE_IMPUESTO] [decimal](6, 2) NULL,[IMPORTE_SUBTOTAL] [decimal](12, 2) NULL,[IMPORTE_IMPUESTO] [decimal](12, 2) NULL,[IMPORTE_DESCUENTO] [decimal](12, 2) NULL,[IMPORTE_TOTAL] [decimal](12, 2) NULL,[IMPORTE_ACUENTA] [decimal](12, 2) NULL,[CODIGO_ESTADO] [char](2) NULL,[CODIGO_BANCO] [CODIGO3] NULL,[CUENTA_BANCO] [CODIGO3] NULL,[CODIGO_CAJERO_VENTA] [int] NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_CREACION] [varchar](15) NULL,[MAQUINA_CREACION] [varchar](15) NULL,[TIPO_CAMBIO] [decimal](8, 3) NULL,[PORCENTAJE_DESCUENTO] [decimal](6, 2) NULL,[MOTIVO_ANULACION] [varchar](100) NULL,[CODIGO_DOCUMENTO_REF] [char](3) NULL,[DOCUMENTO_REF] [varchar](30) NULL,[FLAG_OTROLOCAL] [char](1) NULL DEFAULT ('N'),[FLAG_DOCMANUAL] [char](1) NULL DEFAULT ('N'),[TOTAL_AFECTO] [decimal](18, 2) NULL,[TOTAL_INAFECTO] [decimal](18, 2) NULL,[CODIGO_GIFT] [int] NULL,[FLAG_ADELANTO] [char](1) NULL DEFAULT ('N'),[IMPORTE_INAFECTO] [decimal](18, 2) NULL,[IMPORTE_AFECTO] [decimal](18, 2) NULL,[CODIGO_VENDEDOR_CAJA] [int] NULL,[FLAG_VENTA_PERSONAL] [char](1) NULL DEFAULT ('N'),[FLAG_ENVIADO] [char](1) NULL DEFAULT ('N'),[DOCUMENTO_VENTA_GIFT] [int] NULL,[DOCUMENTO_APLICACION_GIFT] [int] NULL,[NUMERO_GIFT_REFERENCIA] [varchar](20) NULL,[IDENTIDAD_AUXILIAR] [varchar](30) NULL,[CODIGO_TRANSACCION] [int] NULL,[IGV_ADELANTADO] [decimal](12, 2) NULL,[FLAG_DELIVERY] [char](1) NULL,[CODIGO_TRANSACCION_REF] [int] NULL,[FLAG_MODIFICADO] [char](1) NULL,[FLAG_REIMPRESO] [char](1) NULL,[FLAG_ANULADO] [char](1) NULL,[FLAG_ELIMINADO] [char](1) NULL,PRIMARY KEY CLUSTERED ( [CODIGO_EMPRESA] ASC,[CODIGO_MOVIMIENTO_CAJA] ASC,[HISTORIAL] ASC ) ) ON [PRIMARY] ALTER TABLE [CABECERA_DOCUMENTO_CAJA_HISTORIAL]  WITH CHECK ADD  CONSTRAINT [FK_CABECERA_DOCUMENTO_CAJA_HISTORIAL_CABECERA_DOCUMENTO_CAJA] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA]) REFERENCES [CABECERA_DOCUMENTO_CAJA] ([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA]) ALTER TABLE [CABECERA_DOCUMENTO_CAJA_HISTORIAL] CHECK CONSTRAINT [FK_CABECERA_DOCUMENTO_CAJA_HISTORIAL_CABECERA_DOCUMENTO_CAJA] ALTER TABLE [CABECERA_DOCUMENTO_CAJA_HISTORIAL]  WITH CHECK ADD  CONSTRAINT [FK_CABECERA_DOCUMENTO_CAJA_HISTORIAL_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) REFERENCES [M_EMPRESAS] ([CODIGO_EMPRESA]) ALTER TABLE [CABECERA_DOCUMENTO_CAJA_HISTORIAL] CHECK CONSTRAINT [FK_CABECERA_DOCUMENTO_CAJA_HISTORIAL_M_EMPRESAS]"

        Dim db As Database = New SqlDatabase(General.Conexion)

        objCommand = db.GetSqlStringCommand(query)
        Try

            objCommand.CommandTimeout = 100000000

            ' CREATE TABLE and the ALTER TABLE statements that follow travel as one batch in one
            ' command. An error in any of them is raised from this call.
            Return (db.ExecuteNonQuery(objCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL, the line-level table that belongs to each
    ''' CABECERA_DOCUMENTO_CAJA_HISTORIAL row.
    ''' </summary>
    Public Shared Function Tabla_Add_Movimiento_Documento_Caja_Historial() As Boolean
        If Existe_Tabla("MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL") > 0 Then Return True

        Dim objCommand As System.Data.Common.DbCommand
        ' The key extends the header history key with SECUENCIA_MOVIMIENTO, so each history header
        ' can own numbered lines. The foreign key on (CODIGO_EMPRESA, CODIGO_MOVIMIENTO_CAJA,
        ' HISTORIAL) references CABECERA_DOCUMENTO_CAJA_HISTORIAL, so
        ' Tabla_Add_Cabecera_Documento_Caja_Historial must already have succeeded or this batch
        ' fails.
        Dim query = "CREATE TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL]( [CODIGO_EMPRESA] [CODIGO2] NOT NULL,[CODIGO_MOVIMIENTO_CAJA] [int] NOT NULL,[HISTORIAL] [int] NOT NULL,[SECUENCIA_MOVIMIENTO] [int] NOT NULL,[FECHA] [datetime] NULL,[TIPO_CAMBIO] [decimal](12, 5) NULL,[CODIGO_FORMA_PAGOVENTA] [char](3) NULL,[CODIGO_MONEDA] [CODIGO2] NULL,[IMPORTE_TOTAL] [decimal](12, 2) NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_CREACION] [varchar](15) NULL,[MAQUINA_CREACION] [varchar](15) NULL,[CODIGO_MOVIMIENTO_CAJA_REF] [int] NULL,[FLAG_NC_OTRO_POS] [char](1) NULL DEFAULT ('N'),[DOCUMENTO_REF_OTRO_POS] [varchar](20) NULL,[CODIGO_VALE] [int] NULL,[codigo_devolucion] [int] NULL,[GIFT_CARD] [varchar](20) NULL,[FLAG_ENVIADO] [char](1) NULL DEFAULT ('N'),[CODIGO_GIFT] [int] NULL,[IMPORTE_DESCUENTO_PLANILLA] [decimal](12, 2) NULL,[DNI] [varchar](15) NULL,[CUOTAS] [int] NULL,[NOMBRE_TRABAJADOR] [varchar](100) NULL,[GIFT_SALDO] [decimal](12, 2) NULL,[NC_SALDO] [decimal](12, 2) NULL,[CODIGO_TRANSACCION_REF] [int] NULL,[NC_DOCUMENTO] [varchar](20) NULL,[NC_FECHA] [datetime] NULL,[NC_ORIGEN] [varchar](80) NULL,[NC_PUNTO_EMISION] [int] NULL,[GIFT_FECHA] [datetime] NULL,[FLAG_ACTUALIZADO] [char](1) NULL,PRIMARY KEY CLUSTERED ( [CODIGO_EMPRESA] ASC,[CODIGO_MOVIMIENTO_CAJA] ASC,[HISTORIAL] ASC,[SECUENCIA_MOVIMIENTO] Asc ) ) ON [PRIMARY] ALTER TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL]  WITH CHECK ADD  CONSTRAINT [FK_MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL_CABECERA_DOCUMENTO_CAJA] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA]) REFERENCES [CABECERA_DOCUMENTO_CAJA] ([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA]) ALTER TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL] CHECK CONSTRAINT [FK_MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL_CABECERA_DOCUMENTO_CAJA] ALTER TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL]  WITH CHECK ADD  CONSTRAINT [FK_MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL_CABECERA_DOCUMENTO_CAJA_HISTORIAL] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA], [HISTORIAL]) REFERENCES [CABECERA_DOCUMENTO_CAJA_HISTORIAL] ([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA], [HISTORIAL]) ALTER TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL] CHECK CONSTRAINT [FK_MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL_CABECERA_DOCUMENTO_CAJA_HISTORIAL] ALTER TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL]  WITH CHECK ADD  CONSTRAINT [FK_MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) REFERENCES [M_EMPRESAS] ([CODIGO_EMPRESA]) ALTER TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL] CHECK CONSTRAINT [FK_MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL_M_EMPRESAS]"

        Dim db As Database = New SqlDatabase(General.Conexion)

        objCommand = db.GetSqlStringCommand(query)
        Try

            objCommand.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(objCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Creates M_MOZOS, keyed by company and CODIGO_MOZO. M_MESAS, Campo_Add_Codigo_Usuario_M_Mozos
    ''' and Campo_Add_Clave_M_Mozos all depend on this table.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Mozos() As Boolean
        If Existe_Tabla("M_MOZOS") > 0 Then Return True

        Dim objCommand As System.Data.Common.DbCommand
        ' USUARIO and MAQUINA are user-defined types that must already exist, and so must
        ' M_EMPRESAS and M_ESTADOS, which the foreign keys reference.
        Dim query = "CREATE TABLE [M_MOZOS]( [CODIGO_EMPRESA] [CODIGO2] NOT NULL,[CODIGO_MOZO] [int] NOT NULL,[MOZO] [varchar](100) NULL,[DOCUMENTO_IDENTIDAD] [varchar](15) NULL,[CODIGO_ESTADO] [char](2) NULL,[USUARIO_CREACION] [USUARIO] NULL,[MAQUINA_CREACION] [MAQUINA] NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_ACTUALIZA] [USUARIO] NULL,[MAQUINA_ACTUALIZA] [MAQUINA] NULL,[FECHA_ACTUALIZA] [datetime] NULL,CONSTRAINT [PK_M_MOZOS] PRIMARY KEY CLUSTERED  ( [CODIGO_EMPRESA] ASC,[CODIGO_MOZO] ASC ) ) ON [PRIMARY] ALTER TABLE [M_MOZOS]  WITH CHECK ADD  CONSTRAINT [FK_M_MOZOS_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) REFERENCES [M_EMPRESAS] ([CODIGO_EMPRESA]) ALTER TABLE [M_MOZOS] CHECK CONSTRAINT [FK_M_MOZOS_M_EMPRESAS] ALTER TABLE [M_MOZOS]  WITH CHECK ADD  CONSTRAINT [FK_M_MOZOS_M_ESTADOS] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS] ([CODIGO_ESTADO]) ALTER TABLE [M_MOZOS] CHECK CONSTRAINT [FK_M_MOZOS_M_ESTADOS]"

        Dim db As Database = New SqlDatabase(General.Conexion)

        objCommand = db.GetSqlStringCommand(query)
        Try

            objCommand.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(objCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates M_MESAS, keyed by company and CODIGO_MESA, with an optional link to a row in
    ''' M_MOZOS.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Mesas() As Boolean
        If Existe_Tabla("M_MESAS") > 0 Then Return True

        Dim objCommand As System.Data.Common.DbCommand
        ' The composite foreign key (CODIGO_EMPRESA, CODIGO_MOZO) needs M_MOZOS to exist first.
        ' CODIGO_MOZO is nullable, and SQL Server skips the foreign-key check when any key column
        ' is NULL, so a table may be stored with no mozo.
        Dim query = "CREATE TABLE [M_MESAS]( [CODIGO_EMPRESA] [CODIGO2] NOT NULL,[CODIGO_MESA] [int] NOT NULL,[MESA] [varchar](50) NULL,[ABREVIADO] [varchar](15) NULL,[CODIGO_ESTADO] [char](2) NULL,[USUARIO_CREACION] [USUARIO] NULL,[MAQUINA_CREACION] [MAQUINA] NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_ACTUALIZA] [USUARIO] NULL,[MAQUINA_ACTUALIZA] [MAQUINA] NULL,[FECHA_ACTUALIZA] [datetime] NULL,[CODIGO_MOZO] [int] NULL,CONSTRAINT [PK_M_MESAS] PRIMARY KEY CLUSTERED ( [CODIGO_EMPRESA] ASC,[CODIGO_MESA] ASC ) ) ON [PRIMARY] ALTER TABLE [M_MESAS]  WITH CHECK ADD  CONSTRAINT [FK_M_MESAS_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) REFERENCES [M_EMPRESAS] ([CODIGO_EMPRESA]) ALTER TABLE [M_MESAS] CHECK CONSTRAINT [FK_M_MESAS_M_EMPRESAS] ALTER TABLE [M_MESAS]  WITH CHECK ADD  CONSTRAINT [FK_M_MESAS_M_ESTADOS] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS] ([CODIGO_ESTADO]) ALTER TABLE [M_MESAS] CHECK CONSTRAINT [FK_M_MESAS_M_ESTADOS] ALTER TABLE [M_MESAS]  WITH CHECK ADD  CONSTRAINT [FK_M_MESAS_M_MOZOS] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_MOZO]) REFERENCES [M_MOZOS] ([CODIGO_EMPRESA], [CODIGO_MOZO]) ALTER TABLE [M_MESAS] CHECK CONSTRAINT [FK_M_MESAS_M_MOZOS]"

        Dim db As Database = New SqlDatabase(General.Conexion)

        objCommand = db.GetSqlStringCommand(query)
        Try

            objCommand.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(objCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Adds CODIGO_USUARIO varchar(15) to M_MOZOS. The ALTER can only succeed once
    ''' Tabla_Add_M_Mozos has created the table.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Usuario_M_Mozos() As Boolean
        If Existe_Campo("CODIGO_USUARIO", "M_MOZOS") > 0 Then Return True

        Dim objCommand As System.Data.Common.DbCommand
        Dim query = "alter table M_MOZOS add CODIGO_USUARIO varchar(15)"
        Dim db As Database = New SqlDatabase(General.Conexion)

        objCommand = db.GetSqlStringCommand(query)
        Try
            objCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(objCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds CLAVE varchar(15) to M_MOZOS. It is nullable with no default, so rows that already
    ''' exist get NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Clave_M_Mozos() As Boolean
        If Existe_Campo("CLAVE", "M_MOZOS") > 0 Then Return True

        Dim objCommand As System.Data.Common.DbCommand
        Dim query = "alter table M_MOZOS add CLAVE varchar(15)"
        Dim db As Database = New SqlDatabase(General.Conexion)

        objCommand = db.GetSqlStringCommand(query)
        Try
            objCommand.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(objCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates CABECERA_PEDIDO_CAJA, the order header keyed by company and CODIGO_PEDIDO_CAJA.
    ''' </summary>
    Public Shared Function Tabla_Add_Cabecera_Pedido_Caja() As Boolean
        If Existe_Tabla("CABECERA_PEDIDO_CAJA") > 0 Then Return True

        Dim objCommand As System.Data.Common.DbCommand
        ' Only CODIGO_EMPRESA has a foreign key. CODIGO_MOZO, CODIGO_MESA and
        ' CODIGO_MOVIMIENTO_CAJA are plain nullable ints, so the database does not require them to
        ' match rows in M_MOZOS, M_MESAS or CABECERA_DOCUMENTO_CAJA.
        Dim query = "CREATE TABLE [CABECERA_PEDIDO_CAJA]( [CODIGO_EMPRESA] [CODIGO2] NOT NULL,[CODIGO_PEDIDO_CAJA] [int] NOT NULL,[FECHA] [datetime] NULL,[TIPO_AUXILIAR] [CODIGO2] NULL,[CODIGO_AUXILIAR] [NUMERO_ENTERO] NULL,[DESCRIPCION_AUXILIAR] [varchar](120) NULL,[IDENTIDAD_AUXILIAR] [varchar](30) NULL,[CODIGO_MONEDA] [CODIGO2] NULL,[PORCENTAJE_IMPUESTO] [decimal](6, 2) NULL,[PORCENTAJE_DESCUENTO] [decimal](6, 2) NULL,[IMPORTE_SUBTOTAL] [decimal](12, 2) NULL,[IMPORTE_IMPUESTO] [decimal](12, 2) NULL,[IMPORTE_DESCUENTO] [decimal](12, 2) NULL,[IMPORTE_TOTAL] [decimal](12, 2) NULL,[CODIGO_ESTADO] [char](2) NULL,[CODIGO_MOZO] [int] NULL,[CODIGO_MESA] [int] NULL,[TIPO_CAMBIO] [decimal](8, 3) NULL,[MOTIVO_ANULACION] [varchar](100) NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_CREACION] [varchar](15) NULL,[MAQUINA_CREACION] [varchar](15) NULL,[FECHA_ACTUALIZACION] [datetime] NULL,[USUARIO_ACTUALIZACION] [varchar](15) NULL,[MAQUINA_ACTUALIZACION] [varchar](15) NULL,[CODIGO_MOVIMIENTO_CAJA] [int] NULL,CONSTRAINT [PK_CABECERA_PEDIDO_CAJA] PRIMARY KEY CLUSTERED ( [CODIGO_EMPRESA] ASC,[CODIGO_PEDIDO_CAJA] Asc ) ) ON [PRIMARY] ALTER TABLE [CABECERA_PEDIDO_CAJA]  WITH CHECK ADD  CONSTRAINT [FK_CABECERA_PEDIDO_CAJA_M_EMPRESAS1] FOREIGN KEY([CODIGO_EMPRESA]) REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA]) ALTER TABLE [CABECERA_PEDIDO_CAJA] CHECK CONSTRAINT [FK_CABECERA_PEDIDO_CAJA_M_EMPRESAS1]"

        Dim db As Database = New SqlDatabase(General.Conexion)

        objCommand = db.GetSqlStringCommand(query)
        Try

            objCommand.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(objCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Creates DETALLE_PEDIDO_CAJA, the order lines keyed by the header key plus CODIGO_DETALLE.
    ''' </summary>
    Public Shared Function Tabla_Add_Detalle_Pedido_Caja() As Boolean
        If Existe_Tabla("DETALLE_PEDIDO_CAJA") > 0 Then Return True

        Dim objCommand As System.Data.Common.DbCommand
        ' The foreign key to CABECERA_PEDIDO_CAJA means Tabla_Add_Cabecera_Pedido_Caja must run
        ' first. PRECIO_UNITARIO_REAL and PORC_DESCUENTO_REAL default to 0 through explicitly
        ' named constraints. Constraint names must be unique within a schema, so the batch fails
        ' if another object already uses one of these names.
        Dim query = "CREATE TABLE [DETALLE_PEDIDO_CAJA]( [CODIGO_EMPRESA] [CODIGO2] NOT NULL,[CODIGO_PEDIDO_CAJA] [int] NOT NULL,[CODIGO_DETALLE] [int] NOT NULL,[CODIGO_PRODUCTO] [varchar](20) NULL,[CANTIDAD] [decimal](12, 2) NULL,[PRECIO_UNITARIO] [decimal](12, 3) NULL,[PORCENTAJE_DESCUENTO] [decimal](6, 2) NULL,[IMPORTE_SUBTOTAL] [decimal](12, 2) NULL,[IMPORTE_IMPUESTO] [decimal](12, 2) NULL,[IMPORTE_TOTAL] [decimal](12, 2) NULL,[PRECIO_UNITARIO_REAL] [PRECIO] NULL CONSTRAINT [DF__DETALLE_P__PRECI__26F3B479]  DEFAULT ((0)),[PORC_DESCUENTO_REAL] [NUMERO_DECIMAL] NULL CONSTRAINT [DF__DETALLE_P__PORC___27E7D8B2]  DEFAULT ((0)),[GLOSA_DESCUENTO] [varchar](100) NULL,[CODIGO_ESTADO] [char](2) NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_CREACION] [varchar](15) NULL,[MAQUINA_CREACION] [varchar](15) NULL,[FECHA_ACTUALIZACION] [datetime] NULL,[USUARIO_ACTUALIZACION] [varchar](15) NULL,[MAQUINA_ACTUALIZACION] [varchar](15) NULL,CONSTRAINT [PK__DETALLE_PEDIDO_C__25FF9040] PRIMARY KEY CLUSTERED ( [CODIGO_EMPRESA] ASC,[CODIGO_PEDIDO_CAJA] ASC,[CODIGO_DETALLE] Asc ) ) ON [PRIMARY] ALTER TABLE [DETALLE_PEDIDO_CAJA]  WITH CHECK ADD  CONSTRAINT [FK_DETALLE_PEDIDO_CAJA_CABECERA_PEDIDO_CAJA] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_PEDIDO_CAJA]) REFERENCES [CABECERA_PEDIDO_CAJA]([CODIGO_EMPRESA], [CODIGO_PEDIDO_CAJA]) ALTER TABLE [DETALLE_PEDIDO_CAJA] CHECK CONSTRAINT [FK_DETALLE_PEDIDO_CAJA_CABECERA_PEDIDO_CAJA] ALTER TABLE [DETALLE_PEDIDO_CAJA]  WITH CHECK ADD  CONSTRAINT [FK_DETALLE_PEDIDO_CAJA_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA]) ALTER TABLE [DETALLE_PEDIDO_CAJA] CHECK CONSTRAINT [FK_DETALLE_PEDIDO_CAJA_M_EMPRESAS]"

        Dim db As Database = New SqlDatabase(General.Conexion)

        objCommand = db.GetSqlStringCommand(query)
        Try

            objCommand.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(objCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the scalar function FormatNum, which left-pads an int by putting a pattern string in
    ''' front of it and keeping as many rightmost characters as the pattern is long.
    ''' </summary>
    Public Shared Function Funcion_Add_FormatNum() As Boolean
        ' Existe_Funcion plays the same role for functions that Existe_Tabla and Existe_Campo play
        ' for tables and columns.
        If Existe_Funcion("FormatNum") > 0 Then Return True

        Dim objCommand As System.Data.Common.DbCommand
        ' CREATE FUNCTION must be the only statement in its batch, which is why it is sent alone
        ' here. Worked example: FormatNum(42, '00000') joins '00000' and '42' into '0000042' and
        ' keeps the rightmost 5 characters, giving '00042'. A longer number is cut from the left,
        ' so FormatNum(1234567, '00000') gives '34567'. A NULL @number gives NULL under the
        ' default CONCAT_NULL_YIELDS_NULL setting.
        Dim query = "CREATE FUNCTION FormatNum (@number int,@format varchar(50)) " & _
                    " RETURNS varchar(50)" & _
                    " AS" & _
                    " BEGIN" & _
                    " DECLARE @len int" & _
                    " SET @len = len(@format)" & _
                    " RETURN RIGHT( @format + cast(@number AS varchar), @len) " & _
                    "End"

        Dim db As Database = New SqlDatabase(General.Conexion)

        objCommand = db.GetSqlStringCommand(query)
        Try

            objCommand.CommandTimeout = 100000000

            ' CREATE FUNCTION, like the other schema statements, is reported as -1, so success
            ' normally returns True.
            Return (db.ExecuteNonQuery(objCommand) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region



End Class
