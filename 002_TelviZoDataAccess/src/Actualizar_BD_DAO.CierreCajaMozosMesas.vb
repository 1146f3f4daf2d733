' Schema-upgrade steps that each add one column or table to the point-of-sale database and can be
' run repeatedly. Each step first asks Existe_Campo or Existe_Tabla whether the object is already
' there and returns True at once if so; otherwise it runs one fixed DDL batch against
' General.Conexion. The steps share no state beyond that connection string, but the DDL fixes an
' order: Tabla_Add_M_Mozos must run before Tabla_Add_M_Mesas and the two M_MOZOS column steps, and
' Tabla_Add_Cabecera_Documento_Caja_Historial before
' Tabla_Add_Movimiento_Documento_Caja_Historial. All of them rely on tables and user-defined types
' they never create, such as M_EMPRESAS, M_ESTADOS, CABECERA_DOCUMENTO_CAJA, CODIGO2 and
' NUMERO_ENTERO.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data

Partial Public Class Actualizar_BD_DAO
    ''' <summary>
    ''' Adds RUTA_LOGO_COMERCIAL to M_PARAMETRO_PUNTOVENTA at most once. Existe_Campo takes the
    ''' column first and the table second, and any count above zero counts as present, so the method
    ''' reports success without touching the schema.
    ''' </summary>
    Public Shared Function Campo_Add_Ruta_Logo_Comercial_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("RUTA_LOGO_COMERCIAL", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' The column is nullable with no default, so rows already in M_PARAMETRO_PUNTOVENTA hold
        ' NULL here until something writes a path.
        Dim sql As String = "alter table M_PARAMETRO_PUNTOVENTA add RUTA_LOGO_COMERCIAL varchar(100)"
        ' A new SqlDatabase is built from General.Conexion on every call, so no connection or
        ' command is shared between these methods; the SQL is a constant string, so no parameters
        ' are involved.
        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            ' CommandTimeout is in seconds, so this value leaves the DDL with effectively no
            ' client-side time limit.
            cmd.CommandTimeout = 100000000
            ' SQL Server reports -1 affected rows for DDL, so ExecuteNonQuery returns -1 and the
            ' comparison with 0 yields True on success; a failed statement surfaces as an
            ' exception rather than as False.
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            ' Only the message text is carried over, so callers receive a plain Exception without
            ' the original SqlException type, error number or stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_Stock_Cero_Consultas_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("FLAG_STOCK_CERO_CONSULTAS", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' The column is nullable and the ALTER has no WITH VALUES, so existing rows get NULL
        ' rather than 'N'; only rows inserted later without a value take the default. Code that
        ' reads this flag can therefore meet NULL as well as stored values.
        Dim sql As String = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_STOCK_CERO_CONSULTAS char(1) default 'N'"
        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CODIGO_INVENTARIO is added as a nullable int, so existing CABECERA_KARDEX rows keep NULL
    ''' until a value is written.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Inventario_Cabecera_Kardex() As Boolean
        If Existe_Campo("CODIGO_INVENTARIO", "CABECERA_KARDEX") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table CABECERA_KARDEX add CODIGO_INVENTARIO int "
        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates DETALLE_CIERRE_CAJA at most once. Its columns use the user-defined types CODIGO2 and
    ''' NUMERO_ENTERO, which must already exist in the database or the CREATE fails.
    ''' </summary>
    Public Shared Function Tabla_Add_Detalle_Cierre_Caja() As Boolean
        If Existe_Tabla("DETALLE_CIERRE_CAJA") > 0 Then
            Return True
        End If
        Dim sql As String = "CREATE TABLE [DETALLE_CIERRE_CAJA]( " & _
            "[CODIGO_EMPRESA] [CODIGO2] NOT NULL," & _
            "[CODIGO_CIERRE_CAJA] [NUMERO_ENTERO] NOT NULL," & _
            "[SECUENCIA] int NOT NULL," & _
            "[GLOSA] [varchar](100) NULL," & _
            "[CODIGO_MONEDA] [CODIGO2] NULL," & _
            "[CODIGO_TIPO_MOVIMIENTOCAJA] [char](3) NULL," & _
            "[CODIGO_TRANSACCION] [int] NULL," & _
            "[TIPO_CAMBIO] [decimal](8, 3) NULL," & _
            "[INDICADOR] [smallint] NULL," & _
            "[IMPORTE] [decimal](12, 2) NULL," & _
            "[FLAG_AUTOMATICO] [char](1) NULL," & _
            "[FLAG_TRANSFERENCIA_BANCO] [char](1) NULL," & _
            "[TRANSFERENCIA_CODIGO_BANCO] [char](3) NULL," & _
            "[TRANSFERENCIA_CUENTA_BANCO] [varchar](50) NULL," & _
            "PRIMARY KEY CLUSTERED ( [CODIGO_EMPRESA] ASC,[CODIGO_CIERRE_CAJA] ASC,SECUENCIA ASC ) " & _
        ") ON [PRIMARY]"
        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates DETALLE_CIERRE_CAJA_CAMBIO_MONEDA at most once. It is keyed like
    ''' DETALLE_CIERRE_CAJA, so each cierre can hold several lines numbered by SECUENCIA.
    ''' </summary>
    Public Shared Function Tabla_Add_Detalle_Cierre_Caja_Cambio_Moneda() As Boolean
        If Existe_Tabla("DETALLE_CIERRE_CAJA_CAMBIO_MONEDA") > 0 Then
            Return True
        End If
        ' Each row stores an IMPORTE_ORIGEN in MONEDA_ORIGEN beside an IMPORTE_CAMBIO in
        ' MONEDA_CAMBIO at TIPO_CAMBIO. The table itself has no check tying the two amounts to the
        ' rate, so whatever code writes these rows is the only thing keeping them consistent.
        Dim sql As String = "CREATE TABLE [DETALLE_CIERRE_CAJA_CAMBIO_MONEDA]( " & _
            "[CODIGO_EMPRESA] [CODIGO2] NOT NULL," & _
            "[CODIGO_CIERRE_CAJA] [NUMERO_ENTERO] NOT NULL," & _
            "SECUENCIA int not null," & _
            "[CODIGO_CAMBIO_POS] [int] Null," & _
            "[GLOSA_POS] [varchar](100) NULL," & _
            "[MONEDA_ORIGEN] [CODIGO2] NULL," & _
            "[MONEDA_CAMBIO] [CODIGO2] NULL," & _
            "[TIPO_CAMBIO] [decimal](8, 3) NULL," & _
            "[IMPORTE_ORIGEN] [decimal](12, 2) NULL," & _
            "[IMPORTE_CAMBIO] [decimal](12, 2) NULL," & _
            "PRIMARY KEY CLUSTERED ( [CODIGO_EMPRESA] ASC,[CODIGO_CIERRE_CAJA] ASC,SECUENCIA ASC ) " & _
        ") ON [PRIMARY]"
        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CODIGO_MOVIMIENTO_CAJA_REF is added to MOVIMIENTO_DOCUMENTO as a nullable int with no
    ''' foreign key, so the database does not verify that the referenced value exists.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Movimiento_Caja_Ref_Movimiento_Documento() As Boolean
        If Existe_Campo("CODIGO_MOVIMIENTO_CAJA_REF", "MOVIMIENTO_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table MOVIMIENTO_DOCUMENTO add CODIGO_MOVIMIENTO_CAJA_REF int "
        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_TRANSACCION_REF to CABECERA_DOCUMENTO_CAJA as a nullable int with no foreign
    ''' key. The historial table created below carries a column of the same name.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Transaccion_Ref_Cabecera_Documento_Caja() As Boolean
        If Existe_Campo("CODIGO_TRANSACCION_REF", "CABECERA_DOCUMENTO_CAJA") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table CABECERA_DOCUMENTO_CAJA add CODIGO_TRANSACCION_REF int "
        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_Restaurant_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("FLAG_RESTAURANT", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' As with FLAG_STOCK_CERO_CONSULTAS, existing rows get NULL and only rows inserted later
        ' without a value get 'N'.
        Dim sql As String = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_RESTAURANT char(1) default 'N'"
        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates CABECERA_DOCUMENTO_CAJA_HISTORIAL at most once. It requires CABECERA_DOCUMENTO_CAJA,
    ''' M_EMPRESAS and the types CODIGO2, CODIGO3 and NUMERO_ENTERO to exist already.
    ''' </summary>
    Public Shared Function Tabla_Add_Cabecera_Documento_Caja_Historial() As Boolean
        If Existe_Tabla("CABECERA_DOCUMENTO_CAJA_HISTORIAL") > 0 Then
            Return True
        End If
        ' HISTORIAL is added to the header key, so one CODIGO_MOVIMIENTO_CAJA can have several
        ' snapshots, for example movement 500 with HISTORIAL 1, 2 and 3. CREATE TABLE and the
        ' foreign-key ALTERs run as one command with no explicit transaction. If an ALTER fails,
        ' the table already created stays, and on the next call Existe_Tabla finds it and returns
        ' True without adding the constraint. The new table is empty when WITH CHECK validates, so
        ' that validation has no rows to reject.
        Dim sql As String = "CREATE TABLE [CABECERA_DOCUMENTO_CAJA_HISTORIAL]( " & _
        "[CODIGO_EMPRESA] [CODIGO2] NOT NULL," & _
        "[CODIGO_MOVIMIENTO_CAJA] [int] NOT NULL," & _
        "[HISTORIAL] [int] NOT NULL," & _
        "[CODIGO_MOVIMIENTO_CAJA_REF] [int] NULL," & _
        "[FECHA] [datetime] NULL," & _
        "[CODIGO_DOCUMENTO] [CODIGO3] NULL," & _
        "[DOCUMENTO] [varchar](30) NULL," & _
        "[TIPO_AUXILIAR] [CODIGO2] NULL," & _
        "[CODIGO_AUXILIAR] [NUMERO_ENTERO] NULL," & _
        "[DESCRIPCION_AUXILIAR] [varchar](120) NULL," & _
        "[CODIGO_MONEDA] [CODIGO2] NULL," & _
        "[PORCENTAJE_IMPUESTO] [decimal](6, 2) NULL," & _
        "[IMPORTE_SUBTOTAL] [decimal](12, 2) NULL," & _
        "[IMPORTE_IMPUESTO] [decimal](12, 2) NULL," & _
        "[IMPORTE_DESCUENTO] [decimal](12, 2) NULL," & _
        "[IMPORTE_TOTAL] [decimal](12, 2) NULL," & _
        "[IMPORTE_ACUENTA] [decimal](12, 2) NULL," & _
        "[CODIGO_ESTADO] [char](2) NULL," & _
        "[CODIGO_BANCO] [CODIGO3] NULL," & _
        "[CUENTA_BANCO] [CODIGO3] NULL," & _
        "[CODIGO_CAJERO_VENTA] [int] NULL," & _
        "[FECHA_CREACION] [datetime] NULL," & _
        "[USUARIO_CREACION] [varchar](15) NULL," & _
        "[MAQUINA_CREACION] [varchar](15) NULL," & _
        "[TIPO_CAMBIO] [decimal](8, 3) NULL," & _
        "[PORCENTAJE_DESCUENTO] [decimal](6, 2) NULL," & _
        "[MOTIVO_ANULACION] [varchar](100) NULL," & _
        "[CODIGO_DOCUMENTO_REF] [char](3) NULL," & _
        "[DOCUMENTO_REF] [varchar](30) NULL," & _
        "[FLAG_OTROLOCAL] [char](1) NULL DEFAULT ('N')," & _
        "[FLAG_DOCMANUAL] [char](1) NULL DEFAULT ('N')," & _
        "[TOTAL_AFECTO] [decimal](18, 2) NULL," & _
        "[TOTAL_INAFECTO] [decimal](18, 2) NULL," & _
        "[CODIGO_GIFT] [int] NULL," & _
        "[FLAG_ADELANTO] [char](1) NULL DEFAULT ('N')," & _
        "[IMPORTE_INAFECTO] [decimal](18, 2) NULL," & _
        "[IMPORTE_AFECTO] [decimal](18, 2) NULL," & _
        "[CODIGO_VENDEDOR_CAJA] [int] NULL," & _
        "[FLAG_VENTA_PERSONAL] [char](1) NULL DEFAULT ('N')," & _
        "[FLAG_ENVIADO] [char](1) NULL DEFAULT ('N')," & _
        "[DOCUMENTO_VENTA_GIFT] [int] NULL," & _
        "[DOCUMENTO_APLICACION_GIFT] [int] NULL," & _
        "[NUMERO_GIFT_REFERENCIA] [varchar](20) NULL," & _
        "[IDENTIDAD_AUXILIAR] [varchar](30) NULL," & _
        "[CODIGO_TRANSACCION] [int] NULL," & _
        "[IGV_ADELANTADO] [decimal](12, 2) NULL," & _
        "[FLAG_DELIVERY] [char](1) NULL," & _
        "[CODIGO_TRANSACCION_REF] [int] NULL," & _
        "[FLAG_MODIFICADO] [char](1) NULL," & _
        "[FLAG_REIMPRESO] [char](1) NULL," & _
        "[FLAG_ANULADO] [char](1) NULL," & _
        "[FLAG_ELIMINADO] [char](1) NULL," & _
        "PRIMARY KEY CLUSTERED ( [CODIGO_EMPRESA] ASC,[CODIGO_MOVIMIENTO_CAJA] ASC,[HISTORIAL] ASC ) " & _
        ") ON [PRIMARY] " & _
        "ALTER TABLE [CABECERA_DOCUMENTO_CAJA_HISTORIAL]  WITH CHECK ADD  CONSTRAINT [FK_CABECERA_DOCUMENTO_CAJA_HISTORIAL_CABECERA_DOCUMENTO_CAJA] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA]) " & _
        "REFERENCES [CABECERA_DOCUMENTO_CAJA] ([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA]) " & _
        "ALTER TABLE [CABECERA_DOCUMENTO_CAJA_HISTORIAL] CHECK CONSTRAINT [FK_CABECERA_DOCUMENTO_CAJA_HISTORIAL_CABECERA_DOCUMENTO_CAJA] " & _
        "ALTER TABLE [CABECERA_DOCUMENTO_CAJA_HISTORIAL]  WITH CHECK ADD  CONSTRAINT [FK_CABECERA_DOCUMENTO_CAJA_HISTORIAL_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) " & _
        "REFERENCES [M_EMPRESAS] ([CODIGO_EMPRESA]) " & _
        "ALTER TABLE [CABECERA_DOCUMENTO_CAJA_HISTORIAL] CHECK CONSTRAINT [FK_CABECERA_DOCUMENTO_CAJA_HISTORIAL_M_EMPRESAS]"
        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL at most once. Its foreign key to
    ''' CABECERA_DOCUMENTO_CAJA_HISTORIAL means Tabla_Add_Cabecera_Documento_Caja_Historial must
    ''' have run first; otherwise that ALTER fails after the table itself has been created.
    ''' </summary>
    Public Shared Function Tabla_Add_Movimiento_Documento_Caja_Historial() As Boolean
        If Existe_Tabla("MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL") > 0 Then
            Return True
        End If
        ' Rows are keyed by a header snapshot plus SECUENCIA_MOVIMIENTO. The foreign key on
        ' (CODIGO_EMPRESA, CODIGO_MOVIMIENTO_CAJA, HISTORIAL) accepts lines only for a snapshot
        ' that exists. TIPO_CAMBIO here is decimal(12,5), wider than the header's decimal(8,3): a
        ' rate of 3.75125 is kept whole in this table but rounds to 3.751 in the header snapshot.
        Dim sql As String = "CREATE TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL]( " & _
       "[CODIGO_EMPRESA] [CODIGO2] NOT NULL," & _
       "[CODIGO_MOVIMIENTO_CAJA] [int] NOT NULL," & _
       "[HISTORIAL] [int] NOT NULL," & _
       "[SECUENCIA_MOVIMIENTO] [int] NOT NULL," & _
       "[FECHA] [datetime] NULL," & _
       "[TIPO_CAMBIO] [decimal](12, 5) NULL," & _
       "[CODIGO_FORMA_PAGOVENTA] [char](3) NULL," & _
       "[CODIGO_MONEDA] [CODIGO2] NULL," & _
       "[IMPORTE_TOTAL] [decimal](12, 2) NULL," & _
       "[FECHA_CREACION] [datetime] NULL," & _
       "[USUARIO_CREACION] [varchar](15) NULL," & _
       "[MAQUINA_CREACION] [varchar](15) NULL," & _
       "[CODIGO_MOVIMIENTO_CAJA_REF] [int] NULL," & _
       "[FLAG_NC_OTRO_POS] [char](1) NULL DEFAULT ('N')," & _
       "[DOCUMENTO_REF_OTRO_POS] [varchar](20) NULL," & _
       "[CODIGO_VALE] [int] NULL," & _
       "[codigo_devolucion] [int] NULL," & _
       "[GIFT_CARD] [varchar](20) NULL," & _
       "[FLAG_ENVIADO] [char](1) NULL DEFAULT ('N')," & _
       "[CODIGO_GIFT] [int] NULL," & _
       "[IMPORTE_DESCUENTO_PLANILLA] [decimal](12, 2) NULL," & _
       "[DNI] [varchar](15) NULL," & _
       "[CUOTAS] [int] NULL," & _
       "[NOMBRE_TRABAJADOR] [varchar](100) NULL," & _
       "[GIFT_SALDO] [decimal](12, 2) NULL," & _
       "[NC_SALDO] [decimal](12, 2) NULL," & _
       "[CODIGO_TRANSACCION_REF] [int] NULL," & _
       "[NC_DOCUMENTO] [varchar](20) NULL," & _
       "[NC_FECHA] [datetime] NULL," & _
       "[NC_ORIGEN] [varchar](80) NULL," & _
       "[NC_PUNTO_EMISION] [int] NULL," & _
       "[GIFT_FECHA] [datetime] NULL," & _
       "[FLAG_ACTUALIZADO] [char](1) NULL," & _
       "PRIMARY KEY CLUSTERED ( [CODIGO_EMPRESA] ASC,[CODIGO_MOVIMIENTO_CAJA] ASC,[HISTORIAL] ASC,[SECUENCIA_MOVIMIENTO] Asc ) " & _
       ") ON [PRIMARY] " & _
       "ALTER TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL]  WITH CHECK ADD  CONSTRAINT [FK_MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL_CABECERA_DOCUMENTO_CAJA] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA]) " & _
       "REFERENCES [CABECERA_DOCUMENTO_CAJA] ([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA]) " & _
       "ALTER TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL] CHECK CONSTRAINT [FK_MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL_CABECERA_DOCUMENTO_CAJA] " & _
       "ALTER TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL]  WITH CHECK ADD  CONSTRAINT [FK_MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL_CABECERA_DOCUMENTO_CAJA_HISTORIAL] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA], [HISTORIAL]) " & _
       "REFERENCES [CABECERA_DOCUMENTO_CAJA_HISTORIAL] ([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA], [HISTORIAL]) " & _
       "ALTER TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL] CHECK CONSTRAINT [FK_MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL_CABECERA_DOCUMENTO_CAJA_HISTORIAL] " & _
       "ALTER TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL]  WITH CHECK ADD  CONSTRAINT [FK_MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) " & _
       "REFERENCES [M_EMPRESAS] ([CODIGO_EMPRESA]) " & _
       "ALTER TABLE [MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL] CHECK CONSTRAINT [FK_MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL_M_EMPRESAS]"
        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates M_MOZOS at most once. It must exist before Tabla_Add_M_Mesas, whose foreign key
    ''' points at it, and before the two column steps for M_MOZOS that follow.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Mozos() As Boolean
        If Existe_Tabla("M_MOZOS") > 0 Then
            Return True
        End If
        ' CODIGO_ESTADO references M_ESTADOS, so any non-NULL state written must already be a row
        ' there. USUARIO and MAQUINA are user-defined types that must exist beforehand.
        Dim sql As String = "CREATE TABLE [M_MOZOS]( " & _
        "[CODIGO_EMPRESA] [CODIGO2] NOT NULL," & _
        "[CODIGO_MOZO] [int] NOT NULL," & _
        "[MOZO] [varchar](100) NULL," & _
        "[DOCUMENTO_IDENTIDAD] [varchar](15) NULL," & _
        "[CODIGO_ESTADO] [char](2) NULL," & _
        "[USUARIO_CREACION] [USUARIO] NULL," & _
        "[MAQUINA_CREACION] [MAQUINA] NULL," & _
        "[FECHA_CREACION] [datetime] NULL," & _
        "[USUARIO_ACTUALIZA] [USUARIO] NULL," & _
        "[MAQUINA_ACTUALIZA] [MAQUINA] NULL," & _
        "[FECHA_ACTUALIZA] [datetime] NULL," & _
      "CONSTRAINT [PK_M_MOZOS] PRIMARY KEY CLUSTERED  ( [CODIGO_EMPRESA] ASC,[CODIGO_MOZO] ASC ) " & _
        ") ON [PRIMARY] " & _
        "ALTER TABLE [M_MOZOS]  WITH CHECK ADD  CONSTRAINT [FK_M_MOZOS_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) " & _
        "REFERENCES [M_EMPRESAS] ([CODIGO_EMPRESA]) " & _
        "ALTER TABLE [M_MOZOS] CHECK CONSTRAINT [FK_M_MOZOS_M_EMPRESAS] " & _
        "ALTER TABLE [M_MOZOS]  WITH CHECK ADD  CONSTRAINT [FK_M_MOZOS_M_ESTADOS] FOREIGN KEY([CODIGO_ESTADO]) " & _
        "REFERENCES [M_ESTADOS] ([CODIGO_ESTADO]) " & _
        "ALTER TABLE [M_MOZOS] CHECK CONSTRAINT [FK_M_MOZOS_M_ESTADOS]"

        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates M_MESAS at most once. Its foreign keys need M_EMPRESAS, M_ESTADOS and M_MOZOS to be
    ''' in place already.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Mesas() As Boolean
        If Existe_Tabla("M_MESAS") > 0 Then
            Return True
        End If
        ' CODIGO_MOZO is nullable and sits in a composite foreign key with CODIGO_EMPRESA. SQL
        ' Server skips the check when any key column is NULL, so an M_MESAS row may have no
        ' CODIGO_MOZO, while a non-NULL value must match an M_MOZOS row with the same
        ' CODIGO_EMPRESA.
        Dim sql As String = "CREATE TABLE [M_MESAS]( " & _
        "[CODIGO_EMPRESA] [CODIGO2] NOT NULL," & _
        "[CODIGO_MESA] [int] NOT NULL," & _
        "[MESA] [varchar](50) NULL," & _
        "[ABREVIADO] [varchar](15) NULL," & _
        "[CODIGO_ESTADO] [char](2) NULL," & _
        "[USUARIO_CREACION] [USUARIO] NULL," & _
        "[MAQUINA_CREACION] [MAQUINA] NULL," & _
        "[FECHA_CREACION] [datetime] NULL," & _
        "[USUARIO_ACTUALIZA] [USUARIO] NULL," & _
        "[MAQUINA_ACTUALIZA] [MAQUINA] NULL," & _
        "[FECHA_ACTUALIZA] [datetime] NULL," & _
        "[CODIGO_MOZO] [int] NULL," & _
        "CONSTRAINT [PK_M_MESAS] PRIMARY KEY CLUSTERED ( [CODIGO_EMPRESA] ASC,[CODIGO_MESA] ASC ) " & _
        ") ON [PRIMARY] " & _
        "ALTER TABLE [M_MESAS]  WITH CHECK ADD  CONSTRAINT [FK_M_MESAS_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) " & _
        "REFERENCES [M_EMPRESAS] ([CODIGO_EMPRESA]) " & _
        "ALTER TABLE [M_MESAS] CHECK CONSTRAINT [FK_M_MESAS_M_EMPRESAS] " & _
        "ALTER TABLE [M_MESAS]  WITH CHECK ADD  CONSTRAINT [FK_M_MESAS_M_ESTADOS] FOREIGN KEY([CODIGO_ESTADO]) " & _
        "REFERENCES [M_ESTADOS] ([CODIGO_ESTADO]) " & _
        "ALTER TABLE [M_MESAS] CHECK CONSTRAINT [FK_M_MESAS_M_ESTADOS] " & _
        "ALTER TABLE [M_MESAS]  WITH CHECK ADD  CONSTRAINT [FK_M_MESAS_M_MOZOS] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_MOZO]) " & _
        "REFERENCES [M_MOZOS] ([CODIGO_EMPRESA], [CODIGO_MOZO]) " & _
        "ALTER TABLE [M_MESAS] CHECK CONSTRAINT [FK_M_MESAS_M_MOZOS]"

        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_USUARIO to M_MOZOS as a nullable varchar(15). If M_MOZOS does not exist yet the
    ''' ALTER raises an error, so this step belongs after Tabla_Add_M_Mozos.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Usuario_M_Mozos() As Boolean
        If Existe_Campo("CODIGO_USUARIO", "M_MOZOS") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table M_MOZOS add CODIGO_USUARIO varchar(15)"
        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CLAVE is added as a nullable varchar(15) in the same way as CODIGO_USUARIO, so the same
    ''' ordering after Tabla_Add_M_Mozos applies.
    ''' </summary>
    Public Shared Function Campo_Add_Clave_M_Mozos() As Boolean
        If Existe_Campo("CLAVE", "M_MOZOS") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table M_MOZOS add CLAVE varchar(15)"
        Dim DB As New SqlDatabase(General.Conexion) : Dim cmd As Common.DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
