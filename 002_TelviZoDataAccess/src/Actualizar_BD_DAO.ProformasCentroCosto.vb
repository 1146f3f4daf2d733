' Brings an existing SQL Server database up to a required schema, one idempotent step per shared
' function: adding columns, creating tables with their keys and foreign keys, and changing one
' column's type. Each function first asks Existe_Campo or Existe_Tabla whether the change is
' already present and returns True without touching the database if so; otherwise it runs a DDL
' batch through a new SqlDatabase built from General.Conexion. No state is shared except that
' connection string, but call order matters: a table must exist before any table that references
' it is created, and before any column is added to it. Any database error reaches the caller as a
' plain Exception that carries only the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Adds CANTIDAD_PROFORMA to COMPRAS_SOLICITUD_DETALLE_PROFORMA when it is missing. It returns
    ''' True at once if the column exists; otherwise it returns the result of the ALTER converted to
    ''' Boolean.
    ''' </summary>
    Public Shared Function Campo_Add_Cantidad_Proforma_Compras_Solicitud_Detalle_Proforma() As Boolean
        ' A result greater than zero is treated as "column present", so a second call does nothing
        ' and does not fail on a duplicate column.
        If Existe_Campo("CANTIDAD_PROFORMA", "COMPRAS_SOLICITUD_DETALLE_PROFORMA") > 0 Then
            Return True
        Else
            Dim sqlCommand As System.Data.Common.DbCommand

            ' decimal(18,4) keeps 18 digits in total, 4 of them after the point, so the largest
            ' value has 14 integer digits; for example, 12.5 is stored as 12.5000. Existing rows
            ' get NULL in the new column.
            Dim sql As String = "alter table COMPRAS_SOLICITUD_DETALLE_PROFORMA add CANTIDAD_PROFORMA decimal(18,4)"

            ' A new SqlDatabase is built on each call from the connection string in
            ' General.Conexion. The Enterprise Library object then opens and closes the connection
            ' inside ExecuteNonQuery.
            Dim connection As New SqlDatabase(General.Conexion)

            sqlCommand = connection.GetSqlStringCommand(sql)

            Try
                ' CommandTimeout is in seconds, so 100000000 is about 1157 days (100000000 /
                ' 86400). In practice the DDL is allowed to run for as long as it needs.
                sqlCommand.CommandTimeout = 100000000

                ' ExecuteNonQuery returns an Integer, which VB converts to Boolean: any non-zero
                ' value becomes True and only 0 becomes False. SqlClient reports -1 for statements
                ' other than INSERT, UPDATE and DELETE, so a successful ALTER normally yields
                ' True.
                Return connection.ExecuteNonQuery(sqlCommand)
            Catch ex As Exception
                ' Only the message is carried over. The original exception type, such as
                ' SqlException, and its stack trace do not reach the caller.
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function


    ''' <summary>
    ''' Same pattern as the CANTIDAD_PROFORMA step, for CANTIDAD_PROFORMA_SOLICITUD on the same
    ''' table. The two functions are independent and can run in either order.
    ''' </summary>
    Public Shared Function Campo_Add_Cantidad_Proforma_Solicitud_Compras_Solicitud_Detalle_Proforma() As Boolean
        If Existe_Campo("CANTIDAD_PROFORMA_SOLICITUD", "COMPRAS_SOLICITUD_DETALLE_PROFORMA") > 0 Then
            Return True
        Else
            Dim sqlCommand As System.Data.Common.DbCommand

            Dim sql As String = "alter table COMPRAS_SOLICITUD_DETALLE_PROFORMA add CANTIDAD_PROFORMA_SOLICITUD decimal(18,4)"

            Dim connection As New SqlDatabase(General.Conexion)

            sqlCommand = connection.GetSqlStringCommand(sql)

            Try
                sqlCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sqlCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Creates COMPRAS_PROFORMA_PROVEEDOR with its primary key and four foreign keys. M_PERSONAS,
    ''' COMPRAS_PROFORMA_CABECERA, M_FORMAPAGO and M_MONEDA must already exist. This table must
    ''' exist before Tabla_Add_Compras_Proforma_Proveedor_Detalle runs, because that table's foreign
    ''' key points here.
    ''' </summary>
    Public Shared Function Tabla_Add_Compras_Proforma_Proveedor() As Boolean

        ' Only the table's existence is checked. If an earlier run created the table but failed on
        ' a later constraint statement in the batch, this call returns True and does not add the
        ' missing constraints.
        If Existe_Tabla("COMPRAS_PROFORMA_PROVEEDOR") > 0 Then
            Return True
        Else

            Dim sCommand As System.Data.Common.DbCommand

            ' A single batch: CREATE TABLE followed by ALTER TABLE statements separated only by
            ' spaces, which SQL Server accepts. The types CODIGO3, CODIGO2 and FLAG are
            ' user-defined types that must already exist in the database. "WITH CHECK ADD"
            ' validates existing rows against each new foreign key, which costs nothing on a new,
            ' empty table, and "CHECK CONSTRAINT" leaves each key enabled. The clustered key
            ' orders IDPROFORMA before IDPERSONA.
            Dim sql As String = "CREATE TABLE [COMPRAS_PROFORMA_PROVEEDOR]( " + _
            "[IDPERSONA] [int] NOT NULL," + _
            "[IDPROFORMA] [int] NOT NULL," + _
            "[PROFORMA_PROVEEDOR] [varchar](20) NULL," + _
            "[FECHA_ENVIO_PROFORMA] [datetime] NULL," + _
            "[FECHA_RECEPCION_PROFORMA] [datetime] NULL," + _
            "[CODIGO_FORPAG] [CODIGO3] NULL," + _
            "[CONDICIONES_PAGO] [varchar](100) NULL," + _
            "[CODIGO_MONEDA] [CODIGO2] NULL," + _
            "[FLAG_PRECIOS_CON_IMPUESTOS] [FLAG] NOT NULL," + _
            "CONSTRAINT [XPKCOMPRAS_PROFORMA_PROVEEDOR] PRIMARY KEY CLUSTERED " + _
            "( " + _
            "[IDPROFORMA] ASC," + _
            "[IDPERSONA] ASC " + _
            ") " + _
            ") ON [PRIMARY] " + _
            "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR]  WITH CHECK ADD  CONSTRAINT [R_384] FOREIGN KEY([IDPERSONA]) " + _
            "REFERENCES [M_PERSONAS]([IDPERSONA]) " + _
            "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR] CHECK CONSTRAINT [R_384] " + _
            "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR]  WITH CHECK ADD  CONSTRAINT [R_385] FOREIGN KEY([IDPROFORMA]) " + _
            "REFERENCES [COMPRAS_PROFORMA_CABECERA]([IDPROFORMA]) " + _
            "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR] CHECK CONSTRAINT [R_385] " + _
            "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR]  WITH CHECK ADD  CONSTRAINT [R_389] FOREIGN KEY([CODIGO_FORPAG]) " + _
            "REFERENCES [M_FORMAPAGO]([CODIGO_FORPAG]) " + _
            "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR] CHECK CONSTRAINT [R_389] " + _
            "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR]  WITH CHECK ADD  CONSTRAINT [R_390] FOREIGN KEY([CODIGO_MONEDA]) " + _
            "REFERENCES [M_MONEDA]([codigo_moneda]) " + _
            "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR] CHECK CONSTRAINT [R_390]"


            Dim connection As New SqlDatabase(General.Conexion)

            sCommand = connection.GetSqlStringCommand(sql)

            Try
                ' Same timeout and Boolean conversion as in the column steps above.
                sCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Creates the per-product detail table for a supplier's proforma. COMPRAS_PROFORMA_PROVEEDOR
    ''' and PRODUCTOS must exist first, and the user-defined types FLAG and PORCENTAJE must be
    ''' defined.
    ''' </summary>
    Public Shared Function Tabla_Add_Compras_Proforma_Proveedor_Detalle() As Boolean

        If Existe_Tabla("COMPRAS_PROFORMA_PROVEEDOR_DETALLE") > 0 Then
            Return True
        Else

            Dim sCommand As System.Data.Common.DbCommand

            ' The primary key (IDPROFORMA, IDPERSONA, CODIGO_PRODUCTO) allows one row per product
            ' for each supplier proforma. The composite foreign key R_387 lists its columns in the
            ' same order as the parent's primary key. FECHA_ENTREGA is created as char(18) and
            ' later changed to datetime by
            ' Campo_Update_Fecha_Entrega_Compras_Proforma_Proveedor_Detalle. Prices keep 8
            ' decimals, while IMPUESTO keeps only 2 with numeric(12,2).
            Dim sql As String = "CREATE TABLE [COMPRAS_PROFORMA_PROVEEDOR_DETALLE]( " + _
            "[IDPERSONA] [int] NOT NULL," + _
            "[IDPROFORMA] [int] NOT NULL," + _
            "[CANTIDAD] [decimal](18, 4) NULL," + _
            "[PRECIO_SIN_IMPUESTO] [decimal](18, 8) NULL," + _
            "[FLAG_APROBADO] [FLAG] NOT NULL," + _
            "[CODIGO_PRODUCTO] [varchar](20) NOT NULL," + _
            "[FECHA_ENTREGA] [char](18) NULL," + _
            "[PORC_IMPUESTO] [decimal](6, 3) NULL," + _
            "[IMPUESTO] [numeric](12, 2) NULL," + _
            "[PRECIO_CON_IMPUESTO] [decimal](18, 8) NULL," + _
            "[PORC_DESCUENTO] [PORCENTAJE] NULL," + _
            "[FLAG_INAFECTO] [char](1) NULL," + _
            "CONSTRAINT [XPKCOMPRAS_PROFORMA_PROVEEDOR_DETALLE] PRIMARY KEY CLUSTERED " + _
            "( " + _
            "[IDPROFORMA] ASC," + _
            "[IDPERSONA] ASC," + _
            "[CODIGO_PRODUCTO] ASC " + _
            ") " + _
            ") ON [PRIMARY] " + _
            "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_387] FOREIGN KEY([IDPROFORMA], [IDPERSONA]) " + _
            "REFERENCES [COMPRAS_PROFORMA_PROVEEDOR]([IDPROFORMA], [IDPERSONA]) " + _
            "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR_DETALLE] CHECK CONSTRAINT [R_387] " + _
            "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_388] FOREIGN KEY([CODIGO_PRODUCTO]) " + _
            "REFERENCES [PRODUCTOS]([CODIGO_PRODUCTO]) " + _
            "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR_DETALLE] CHECK CONSTRAINT [R_388]"


            Dim connection As New SqlDatabase(General.Conexion)

            sCommand = connection.GetSqlStringCommand(sql)

            Try
                sCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds CANTIDAD_APROBADA (decimal(18,4)) to COMPRAS_PROFORMA_PROVEEDOR_DETALLE. The table must
    ''' already exist, so the table step above has to run first or the ALTER fails and its message
    ''' is rethrown.
    ''' </summary>
    Public Shared Function Campo_Add_Cantidad_Aprobada_Compras_Proforma_Proveedor_Detalle() As Boolean
        If Existe_Campo("CANTIDAD_APROBADA", "COMPRAS_PROFORMA_PROVEEDOR_DETALLE") > 0 Then
            Return True
        Else
            Dim sqlCommand As System.Data.Common.DbCommand

            Dim sql As String = "alter table COMPRAS_PROFORMA_PROVEEDOR_DETALLE add CANTIDAD_APROBADA decimal(18,4)"

            Dim connection As New SqlDatabase(General.Conexion)

            sqlCommand = connection.GetSqlStringCommand(sql)

            Try
                sqlCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sqlCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds the nullable OBS column, varchar(250), to COMPRAS_PROFORMA_PROVEEDOR_DETALLE. It has
    ''' the same precondition as the CANTIDAD_APROBADA step, and existing rows get NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Obs_Compras_Proforma_Proveedor_Detalle() As Boolean
        If Existe_Campo("OBS", "COMPRAS_PROFORMA_PROVEEDOR_DETALLE") > 0 Then
            Return True
        Else
            Dim sqlCommand As System.Data.Common.DbCommand

            Dim sql As String = "alter table COMPRAS_PROFORMA_PROVEEDOR_DETALLE add OBS varchar(250)"

            Dim connection As New SqlDatabase(General.Conexion)

            sqlCommand = connection.GetSqlStringCommand(sql)

            Try
                sqlCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sqlCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Changes FECHA_ENTREGA to datetime. Unlike the other column steps, the check is inverted: it
    ''' returns True when the column is absent (result 0) and runs the ALTER whenever the column
    ''' exists.
    ''' </summary>
    Public Shared Function Campo_Update_Fecha_Entrega_Compras_Proforma_Proveedor_Detalle() As Boolean
        ' Because only the column's presence is tested and not its type, the ALTER COLUMN runs
        ' again on every call once the column already is datetime.
        If Existe_Campo("FECHA_ENTREGA", "COMPRAS_PROFORMA_PROVEEDOR_DETALLE") = 0 Then
            Return True
        Else
            Dim sqlCommand As System.Data.Common.DbCommand

            ' SQL Server converts each existing char(18) value to datetime. If any stored text
            ' cannot be converted, the statement fails, the column keeps its old type, and the
            ' error comes back through the Catch below.
            Dim sql As String = "alter table COMPRAS_PROFORMA_PROVEEDOR_DETALLE alter column FECHA_ENTREGA datetime"

            Dim connection As New SqlDatabase(General.Conexion)

            sqlCommand = connection.GetSqlStringCommand(sql)

            Try
                sqlCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sqlCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Creates the purchase order header table. EMPRESAS, M_PERSONAS, M_FORMAPAGO, M_MONEDA,
    ''' AUDITORIA_TABLA and M_ESTADOS must already exist, along with the user-defined types CODIGO3,
    ''' CODIGO2 and PORCENTAJE.
    ''' </summary>
    Public Shared Function Tabla_Add_Compras_Orden_Cabecera() As Boolean

        If Existe_Tabla("COMPRAS_ORDEN_CABECERA") > 0 Then
            Return True
        Else

            Dim sCommand As System.Data.Common.DbCommand

            ' IDORDEN alone is the clustered key and every other column is nullable, so inserts
            ' must supply IDORDEN, since it has no IDENTITY. The six foreign keys are added and
            ' enabled in the same batch. Amounts use decimal(18,2), while TIPO_CAMBIO keeps 6
            ' decimals with decimal(12,6).
            Dim sql As String = "CREATE TABLE [COMPRAS_ORDEN_CABECERA]( " + _
            "[IDORDEN] [int] NOT NULL," + _
            "[IDEMPRESA] [int] NULL," + _
            "[NUMERO_ORDEN] [int] NULL," + _
            "[IDPERSONA] [int] NULL," + _
            "[FECHA_EMISION] [datetime] NULL," + _
            "[FECHA_ENTREGA] [datetime] NULL," + _
            "[FECHA_VENCIMIENTO] [datetime] NULL," + _
            "[CODIGO_FORPAG] [CODIGO3] NULL," + _
            "[CODIGO_MONEDA] [CODIGO2] NULL," + _
            "[CONDICION_PAGO] [varchar](80) NULL," + _
            "[DIRECCION_ENTREGA] [varchar](200) NULL," + _
            "[TIPO_CAMBIO] [decimal](12, 6) NULL," + _
            "[PORC_IMPUESTO] [PORCENTAJE] NULL," + _
            "[IMPORTE_SUBTOTAL] [decimal](18, 2) NULL," + _
            "[IMPORTE_INAFECTO] [decimal](18, 2) NULL," + _
            "[IMPORTE_DESCUENTO] [decimal](18, 2) NULL," + _
            "[IMPORTE_IMPUESTO] [decimal](18, 2) NULL," + _
            "[IMPORTE_TOTAL] [decimal](18, 2) NULL," + _
            "[OBSERVACION] [varchar](200) NULL," + _
            "[IMPORTE_AJUSTE] [decimal](18, 2) NULL," + _
            "[INCLUYE_IMPUESTO] [char](1) NULL," + _
            "[LOCAL_EXTERIOR] [char](1) NULL," + _
            "[IDAUDITORIA] [int] NULL," + _
            "[CODIGO_ESTADO] [char](2) NULL," + _
            "CONSTRAINT [XPKCOMPRAS_ORDEN_CABECERA] PRIMARY KEY CLUSTERED " + _
            "( " + _
            "[IDORDEN] ASC " + _
            ") " + _
            ") ON [PRIMARY] " + _
            "ALTER TABLE [COMPRAS_ORDEN_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_393] FOREIGN KEY([IDEMPRESA]) " + _
            "REFERENCES [EMPRESAS]([IDEMPRESA]) " + _
            "ALTER TABLE [COMPRAS_ORDEN_CABECERA] CHECK CONSTRAINT [R_393] " + _
            "ALTER TABLE [COMPRAS_ORDEN_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_394] FOREIGN KEY([IDPERSONA]) " + _
            "REFERENCES [M_PERSONAS]([IDPERSONA]) " + _
            "ALTER TABLE [COMPRAS_ORDEN_CABECERA] CHECK CONSTRAINT [R_394] " + _
            "ALTER TABLE [COMPRAS_ORDEN_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_395] FOREIGN KEY([CODIGO_FORPAG]) " + _
            "REFERENCES [M_FORMAPAGO]([CODIGO_FORPAG]) " + _
            "ALTER TABLE [COMPRAS_ORDEN_CABECERA] CHECK CONSTRAINT [R_395] " + _
            "ALTER TABLE [COMPRAS_ORDEN_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_396] FOREIGN KEY([CODIGO_MONEDA]) " + _
            "REFERENCES [M_MONEDA]([codigo_moneda]) " + _
            "ALTER TABLE [COMPRAS_ORDEN_CABECERA] CHECK CONSTRAINT [R_396] " + _
            "ALTER TABLE [COMPRAS_ORDEN_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_397] FOREIGN KEY([IDAUDITORIA]) " + _
            "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " + _
            "ALTER TABLE [COMPRAS_ORDEN_CABECERA] CHECK CONSTRAINT [R_397] " + _
            "ALTER TABLE [COMPRAS_ORDEN_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_398] FOREIGN KEY([CODIGO_ESTADO]) " + _
            "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " + _
            "ALTER TABLE [COMPRAS_ORDEN_CABECERA] CHECK CONSTRAINT [R_398]"


            Dim connection As New SqlDatabase(General.Conexion)

            sCommand = connection.GetSqlStringCommand(sql)

            Try
                sCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function


    ''' <summary>
    ''' Creates CENTROCOSTO_CABECERA, which CENTROCOSTO_EMPRESA and CENTROCOSTO reference through
    ''' IDCC. It must therefore run before both, and it needs AUDITORIA_TABLA and M_ESTADOS to
    ''' exist.
    ''' </summary>
    Public Shared Function Tabla_Add_CentroCosto_Cabecera() As Boolean
        If Existe_Tabla("CENTROCOSTO_CABECERA") > 0 Then
            Return True
        Else

            Dim sCommand As System.Data.Common.DbCommand

            ' IDCC is the only key column and has no IDENTITY, so callers must supply it when
            ' inserting rows.
            Dim sql As String = "CREATE TABLE [CENTROCOSTO_CABECERA]( " + _
            "[IDCC] [int] NOT NULL," + _
            "[DESCRIPCION] [varchar](100) NULL," + _
            "[IDAUDITORIA] [int] NULL," + _
            "[CODIGO_ESTADO] [char](2) NULL," + _
            "CONSTRAINT [XPKCENTROCOSTO_CABECERA] PRIMARY KEY CLUSTERED " + _
            "( " + _
            "[IDCC] ASC " + _
            ") " + _
            ") ON [PRIMARY] " + _
            "ALTER TABLE [CENTROCOSTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_343] FOREIGN KEY([IDAUDITORIA]) " + _
            "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " + _
            "ALTER TABLE [CENTROCOSTO_CABECERA] CHECK CONSTRAINT [R_343] " + _
            "ALTER TABLE [CENTROCOSTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_352] FOREIGN KEY([CODIGO_ESTADO]) " + _
            "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " + _
            "ALTER TABLE [CENTROCOSTO_CABECERA] CHECK CONSTRAINT [R_352]"

            Dim connection As New SqlDatabase(General.Conexion)

            sCommand = connection.GetSqlStringCommand(sql)

            Try
                sCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Creates the link table between CENTROCOSTO_CABECERA and EMPRESAS. Its key (IDCC, IDEMPRESA)
    ''' allows each pairing only once, and both referenced tables plus AUDITORIA_TABLA must exist
    ''' first.
    ''' </summary>
    Public Shared Function Tabla_Add_CentroCosto_Empresa() As Boolean
        If Existe_Tabla("CENTROCOSTO_EMPRESA") > 0 Then
            Return True
        Else

            Dim sCommand As System.Data.Common.DbCommand

            Dim sql As String = "CREATE TABLE [CENTROCOSTO_EMPRESA]( " + _
            "[IDCC] [int] NOT NULL," + _
            "[IDEMPRESA] [int] NOT NULL," + _
            "[IDAUDITORIA] [int] NULL," + _
            "CONSTRAINT [XPKCENTROCOSTO_EMPRESA] PRIMARY KEY CLUSTERED " + _
            "( " + _
            "[IDCC] ASC," + _
            "[IDEMPRESA] ASC " + _
            ") " + _
            ") ON [PRIMARY] " + _
            "ALTER TABLE [CENTROCOSTO_EMPRESA]  WITH CHECK ADD  CONSTRAINT [R_344] FOREIGN KEY([IDCC]) " + _
            "REFERENCES [CENTROCOSTO_CABECERA]([IDCC]) " + _
            "ALTER TABLE [CENTROCOSTO_EMPRESA] CHECK CONSTRAINT [R_344] " + _
            "ALTER TABLE [CENTROCOSTO_EMPRESA]  WITH CHECK ADD  CONSTRAINT [R_345] FOREIGN KEY([IDEMPRESA]) " + _
            "REFERENCES [EMPRESAS]([IDEMPRESA]) " + _
            "ALTER TABLE [CENTROCOSTO_EMPRESA] CHECK CONSTRAINT [R_345] " + _
            "ALTER TABLE [CENTROCOSTO_EMPRESA]  WITH CHECK ADD  CONSTRAINT [R_353] FOREIGN KEY([IDAUDITORIA]) " + _
            "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " + _
            "ALTER TABLE [CENTROCOSTO_EMPRESA] CHECK CONSTRAINT [R_353]"

            Dim connection As New SqlDatabase(General.Conexion)

            sCommand = connection.GetSqlStringCommand(sql)

            Try
                sCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Creates CENTROCOSTO, the table whose composite key CENTROCOSTO_DESTINO_CONTABLE references.
    ''' It must run after Tabla_Add_CentroCosto_Cabecera and before
    ''' Tabla_Add_CentroCosto_Destino_Contable.
    ''' </summary>
    Public Shared Function Tabla_Add_CentroCosto() As Boolean

        If Existe_Tabla("CENTROCOSTO") > 0 Then
            Return True
        Else

            Dim sCommand As System.Data.Common.DbCommand

            ' The key (IDCC, CENTRO_COSTO) lets the same CENTRO_COSTO code appear under different
            ' IDCC values. CENTRO_COSTO_PADRE is a plain varchar with no foreign key, so no parent
            ' row is enforced by the database.
            Dim sql As String = "CREATE TABLE [CENTROCOSTO]( " + _
            "[IDCC] [int] NOT NULL," + _
            "[CENTRO_COSTO] [varchar](20) NOT NULL," + _
            "[DESCRIPCION] [varchar](80) NULL," + _
            "[CODIGO_ALTERNO] [varchar](20) NULL," + _
            "[CENTRO_COSTO_PADRE] [varchar](20) NULL," + _
            "[IDAUDITORIA] [int] NULL," + _
            "[CODIGO_ESTADO] [char](2) NULL," + _
            "CONSTRAINT [XPKCENTROCOSTO] PRIMARY KEY CLUSTERED " + _
            "( " + _
            "[IDCC] ASC," + _
            "[CENTRO_COSTO] ASC " + _
            ") " + _
            ") ON [PRIMARY] " + _
            "ALTER TABLE [CENTROCOSTO]  WITH CHECK ADD  CONSTRAINT [R_346] FOREIGN KEY([IDCC]) " + _
            "REFERENCES [CENTROCOSTO_CABECERA]([IDCC]) " + _
            "ALTER TABLE [CENTROCOSTO] CHECK CONSTRAINT [R_346] " + _
            "ALTER TABLE [CENTROCOSTO]  WITH CHECK ADD  CONSTRAINT [R_349] FOREIGN KEY([IDAUDITORIA]) " + _
            "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " + _
            "ALTER TABLE [CENTROCOSTO] CHECK CONSTRAINT [R_349] " + _
            "ALTER TABLE [CENTROCOSTO]  WITH CHECK ADD  CONSTRAINT [R_350] FOREIGN KEY([CODIGO_ESTADO]) " + _
            "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " + _
            "ALTER TABLE [CENTROCOSTO] CHECK CONSTRAINT [R_350]"


            Dim connection As New SqlDatabase(General.Conexion)

            sCommand = connection.GetSqlStringCommand(sql)

            Try
                sCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Creates CENTROCOSTO_DESTINO_CONTABLE. It needs CENTROCOSTO, PLAN_CONTABLE_CABECERA and
    ''' AUDITORIA_TABLA to exist first.
    ''' </summary>
    Public Shared Function Tabla_Add_CentroCosto_Destino_Contable() As Boolean

        If Existe_Tabla("CENTROCOSTO_DESTINO_CONTABLE") > 0 Then
            Return True
        Else

            Dim sCommand As System.Data.Common.DbCommand

            ' Column order differs from key order: the clustered key is (IDCC, CENTRO_COSTO,
            ' IDPLANCONTABLE), and foreign key R_342 pairs (IDCC, CENTRO_COSTO) with CENTROCOSTO's
            ' primary key in that same order. DEBE_AUTO and HABER_AUTO are varchar(15) with no
            ' foreign key.
            Dim sql As String = "CREATE TABLE [CENTROCOSTO_DESTINO_CONTABLE]( " + _
            "[CENTRO_COSTO] [varchar](20) NOT NULL," + _
            "[IDPLANCONTABLE] [int] NOT NULL," + _
            "[DEBE_AUTO] [varchar](15) NULL," + _
            "[IDCC] [int] NOT NULL," + _
            "[HABER_AUTO] [varchar](15) NULL," + _
            "[IDAUDITORIA] [int] NULL," + _
            "CONSTRAINT [XPKCENTROCOSTO_DESTINO_CONTABLE] PRIMARY KEY CLUSTERED " + _
            "( " + _
            "[IDCC] ASC," + _
            "[CENTRO_COSTO] ASC," + _
            "[IDPLANCONTABLE] ASC " + _
            ") " + _
            ") ON [PRIMARY] " + _
            "ALTER TABLE [CENTROCOSTO_DESTINO_CONTABLE]  WITH CHECK ADD  CONSTRAINT [R_342] FOREIGN KEY([IDCC], [CENTRO_COSTO]) " + _
            "REFERENCES [CENTROCOSTO]([IDCC], [CENTRO_COSTO]) " + _
            "ALTER TABLE [CENTROCOSTO_DESTINO_CONTABLE] CHECK CONSTRAINT [R_342] " + _
            "ALTER TABLE [CENTROCOSTO_DESTINO_CONTABLE]  WITH CHECK ADD  CONSTRAINT [R_348] FOREIGN KEY([IDPLANCONTABLE]) " + _
            "REFERENCES [PLAN_CONTABLE_CABECERA]([IDPLANCONTABLE]) " + _
            "ALTER TABLE [CENTROCOSTO_DESTINO_CONTABLE] CHECK CONSTRAINT [R_348] " + _
            "ALTER TABLE [CENTROCOSTO_DESTINO_CONTABLE]  WITH CHECK ADD  CONSTRAINT [R_351] FOREIGN KEY([IDAUDITORIA]) " + _
            "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " + _
            "ALTER TABLE [CENTROCOSTO_DESTINO_CONTABLE] CHECK CONSTRAINT [R_351]"


            Dim connection As New SqlDatabase(General.Conexion)

            sCommand = connection.GetSqlStringCommand(sql)

            Try
                sCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function


    ''' <summary>
    ''' Adds ICE_SOLES, decimal(18,4), to DETALLE_PROVISION when it is missing. It follows the same
    ''' check, ALTER, convert-to-Boolean and rethrow path as the other column steps.
    ''' </summary>
    Public Shared Function Campo_Add_ICE_Soles_Detallle_Provision() As Boolean

        If Existe_Campo("ICE_SOLES", "DETALLE_PROVISION") > 0 Then
            Return True
        Else
            Dim sCommand As System.Data.Common.DbCommand

            Dim sql As String = "alter table DETALLE_PROVISION add ICE_SOLES decimal(18,4)"


            Dim connection As New SqlDatabase(General.Conexion)

            sCommand = connection.GetSqlStringCommand(sql)

            Try
                sCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sCommand)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function


    ''' <summary>
    ''' Counterpart of the ICE_SOLES step for ICE_DOLARES on DETALLE_PROVISION. The two steps are
    ''' independent, and each is skipped once its own column exists.
    ''' </summary>
    Public Shared Function Campo_Add_ICE_Dolares_Detallle_Provision() As Boolean

        If Existe_Campo("ICE_DOLARES", "DETALLE_PROVISION") > 0 Then
            Return True
        Else
            Dim sCommand As System.Data.Common.DbCommand

            Dim sql As String = "alter table DETALLE_PROVISION add ICE_DOLARES decimal(18,4)"


            Dim connection As New SqlDatabase(General.Conexion)

            sCommand = connection.GetSqlStringCommand(sql)

            Try
                sCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sCommand)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA as a nullable int to CUENTA_AUTOMATICA. No foreign key to AUDITORIA_TABLA
    ''' is created here, unlike the tables above, so the value is not checked by the database.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Cuenta_Automatica() As Boolean

        If Existe_Campo("IDAUDITORIA", "CUENTA_AUTOMATICA") > 0 Then
            Return True
        Else
            Dim sCommand As System.Data.Common.DbCommand

            Dim sql As String = "alter table CUENTA_AUTOMATICA add IDAUDITORIA int"


            Dim connection As New SqlDatabase(General.Conexion)

            sCommand = connection.GetSqlStringCommand(sql)

            ' Existing CUENTA_AUTOMATICA rows receive NULL in the new column. A False result is
            ' possible only if ExecuteNonQuery returns 0.
            Try
                sCommand.CommandTimeout = 100000000

                Return connection.ExecuteNonQuery(sCommand)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function


End Class
