' Schema-upgrade steps for the purchasing, cost-center, accounting and document tables. Each
' shared function first asks Existe_Tabla or Existe_Campo whether its table or column is already
' there, and returns True at once if it is. Otherwise it sends one DDL batch through an Enterprise
' Library SqlDatabase built on General.Conexion, so repeated start-up calls do no extra work. The
' functions share no state, but the foreign keys in the batches fix an order: CENTROCOSTO_CABECERA
' before CENTROCOSTO and CENTROCOSTO_EMPRESA, CENTROCOSTO before CENTROCOSTO_DESTINO_CONTABLE, and
' COMPRAS_PROFORMA_PROVEEDOR_DETALLE before the column steps that alter it. Failures reach the
' caller as a plain Exception carrying only the database message.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data

Partial Public Class EntityMapper

    '*******************************************************************************************************
    '*******************************DDL SQL SERVER EXPRESS**************************************************
    '*******************************************************************************************************

    Public Shared Function Tabla_Add_Compras_Proforma_Proveedor_Detalle() As Boolean
        ' Existe_Tabla returns a count, and any value above zero means the table is present. In
        ' that case True comes back without touching the schema, so calling the step again does
        ' nothing.
        If Existe_Tabla("COMPRAS_PROFORMA_PROVEEDOR_DETALLE") > 0 Then Return True

        ' One batch creates the table, then adds and enables two foreign keys. (IDPROFORMA,
        ' IDPERSONA) must match a COMPRAS_PROFORMA_PROVEEDOR row and CODIGO_PRODUCTO a PRODUCTOS
        ' row, so both parent tables must already exist. FLAG and PORCENTAJE are user-defined
        ' types that must be defined in the database first. The clustered key allows one line per
        ' product for each supplier's proforma, and a second insert of the same product there is
        ' rejected. FECHA_ENTREGA starts as char(18) and is changed to datetime later by
        ' Campo_Update_Fecha_Entrega_Compras_Proforma_Proveedor_Detalle.
        Dim strSqlStringCommand As String = _
          "CREATE TABLE [COMPRAS_PROFORMA_PROVEEDOR_DETALLE]( " & _
        "[IDPERSONA] [int] NOT NULL,[IDPROFORMA] [int] NOT NULL,[CANTIDAD] [decimal](18, 4) NULL,[PRECIO_SIN_IMPUESTO] [decimal](18, 8) NULL,[FLAG_APROBADO] " & _
        "[FLAG] NOT NULL,[CODIGO_PRODUCTO] [varchar](20) NOT NULL,[FECHA_ENTREGA] [char](18) NULL,[PORC_IMPUESTO] [decimal](6, 3) NULL,[IMPUESTO] [numeric](12, 2) " & _
        "NULL,[PRECIO_CON_IMPUESTO] [decimal](18, 8) NULL,[PORC_DESCUENTO] [PORCENTAJE] NULL,[FLAG_INAFECTO] [char](1) NULL,CONSTRAINT [XPKCOMPRAS_PROFORMA_PROVEEDOR_DETALLE] PRIMARY " & _
        "KEY CLUSTERED ( [IDPROFORMA] ASC,[IDPERSONA] ASC,[CODIGO_PRODUCTO] ASC ) ) ON [PRIMARY] ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_387] FOREIGN " & _
        "KEY([IDPROFORMA], [IDPERSONA]) REFERENCES [COMPRAS_PROFORMA_PROVEEDOR]([IDPROFORMA], [IDPERSONA]) ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR_DETALLE] CHECK CONSTRAINT [R_387] " & _
        "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_388] FOREIGN KEY([CODIGO_PRODUCTO]) REFERENCES [PRODUCTOS]([CODIGO_PRODUCTO]) ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR_DETALLE] " & _
        "CHECK CONSTRAINT [R_388]"

        ' The connection string is read from General.Conexion on every call. The database and
        ' command are built outside the Try, so errors there reach the caller unwrapped.
        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            ' CommandTimeout is in seconds; this value keeps ADO.NET from abandoning a
            ' long-running DDL batch, for example while a large table is altered.
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            ' ExecuteNonQuery reports -1 for statements other than INSERT, UPDATE and DELETE. A
            ' DDL batch that completes therefore yields -1, and the function returns True; False
            ' would need a count of exactly zero.
            Return (filas <> 0)
        Catch ex As Exception
            ' Only the message survives. The caller gets a plain Exception rather than the
            ' SqlException, so it cannot filter by SQL error number, and the original stack trace
            ' is not carried along.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Cantidad_Aprobada_Compras_Proforma_Proveedor_Detalle() As Boolean
        ' Existe_Campo takes the column name first and the table second. The column is added as
        ' nullable with no default, which lets ALTER TABLE succeed on a table that already holds
        ' rows; existing lines get NULL.
        If Existe_Campo("CANTIDAD_APROBADA", "COMPRAS_PROFORMA_PROVEEDOR_DETALLE") > 0 Then Return True

        Dim strSqlStringCommand As String = _
          "alter table COMPRAS_PROFORMA_PROVEEDOR_DETALLE add CANTIDAD_APROBADA decimal(18,4)"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Obs_Compras_Proforma_Proveedor_Detalle() As Boolean
        ' The table must already exist. If Existe_Campo finds no column because the whole table is
        ' missing, the ALTER fails and the error surfaces through the Catch below.
        If Existe_Campo("OBS", "COMPRAS_PROFORMA_PROVEEDOR_DETALLE") > 0 Then Return True

        Dim strSqlStringCommand As String = _
          "alter table COMPRAS_PROFORMA_PROVEEDOR_DETALLE add OBS varchar(250)"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Update_Fecha_Entrega_Compras_Proforma_Proveedor_Detalle() As Boolean
        ' The test is the reverse of the add steps: the conversion runs only while FECHA_ENTREGA
        ' is present, and a missing column returns True. Nothing checks the column's current type,
        ' so every call reissues the ALTER COLUMN as long as the column exists.
        If Existe_Campo("FECHA_ENTREGA", "COMPRAS_PROFORMA_PROVEEDOR_DETALLE") = 0 Then Return True

        ' Converting stored char(18) values to datetime needs each non-null string to be one SQL
        ' Server can read as a date. Any value it cannot convert makes the statement fail, and the
        ' exception reaches the caller. The column stays nullable because no NOT NULL is given.
        Dim strSqlStringCommand As String = _
          "alter table COMPRAS_PROFORMA_PROVEEDOR_DETALLE alter column FECHA_ENTREGA datetime"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_Compras_Orden_Cabecera() As Boolean
        If Existe_Tabla("COMPRAS_ORDEN_CABECERA") > 0 Then Return True

        ' Every foreign-key column here is nullable, so an order header may be stored without a
        ' company, supplier, payment form, currency, audit entry or status. When a value is given,
        ' it must exist in EMPRESAS, M_PERSONAS, M_FORMAPAGO, M_MONEDA, AUDITORIA_TABLA or
        ' M_ESTADOS. CODIGO3, CODIGO2 and PORCENTAJE must already exist as user-defined types. The
        ' key is IDORDEN alone, so NUMERO_ORDEN is not kept unique by this table.
        Dim strSqlStringCommand As String = _
       "CREATE TABLE [COMPRAS_ORDEN_CABECERA]( " & _
       "[IDORDEN] [int] NOT NULL,[IDEMPRESA] [int] NULL,[NUMERO_ORDEN] [int] NULL,[IDPERSONA] [int] NULL,[FECHA_EMISION] [datetime] NULL,[FECHA_ENTREGA] [datetime] NULL,[FECHA_VENCIMIENTO] " & _
       "[datetime] NULL,[CODIGO_FORPAG] [CODIGO3] NULL,[CODIGO_MONEDA] [CODIGO2] NULL,[CONDICION_PAGO] [varchar](80) NULL,[DIRECCION_ENTREGA] [varchar](200) NULL,[TIPO_CAMBIO] [decimal](12, " & _
       "6) NULL,[PORC_IMPUESTO] [PORCENTAJE] NULL,[IMPORTE_SUBTOTAL] [decimal](18, 2) NULL,[IMPORTE_INAFECTO] [decimal](18, 2) NULL,[IMPORTE_DESCUENTO] [decimal](18, 2) NULL,[IMPORTE_IMPUESTO] " & _
       "[decimal](18, 2) NULL,[IMPORTE_TOTAL] [decimal](18, 2) NULL,[OBSERVACION] [varchar](200) NULL,[IMPORTE_AJUSTE] [decimal](18, 2) NULL,[INCLUYE_IMPUESTO] [char](1) NULL,[LOCAL_EXTERIOR] " & _
       "[char](1) NULL,[IDAUDITORIA] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,CONSTRAINT [XPKCOMPRAS_ORDEN_CABECERA] PRIMARY KEY CLUSTERED ( [IDORDEN] ASC ) ) ON " & _
       "[PRIMARY] ALTER TABLE [COMPRAS_ORDEN_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_393] FOREIGN KEY([IDEMPRESA]) REFERENCES [EMPRESAS]([IDEMPRESA]) ALTER TABLE " & _
       "[COMPRAS_ORDEN_CABECERA] CHECK CONSTRAINT [R_393] ALTER TABLE [COMPRAS_ORDEN_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_394] FOREIGN KEY([IDPERSONA]) REFERENCES " & _
       "[M_PERSONAS]([IDPERSONA]) ALTER TABLE [COMPRAS_ORDEN_CABECERA] CHECK CONSTRAINT [R_394] ALTER TABLE [COMPRAS_ORDEN_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_395] FOREIGN " & _
       "KEY([CODIGO_FORPAG]) REFERENCES [M_FORMAPAGO]([CODIGO_FORPAG]) ALTER TABLE [COMPRAS_ORDEN_CABECERA] CHECK CONSTRAINT [R_395] ALTER TABLE [COMPRAS_ORDEN_CABECERA]  " & _
       "WITH CHECK ADD  CONSTRAINT [R_396] FOREIGN KEY([CODIGO_MONEDA]) REFERENCES [M_MONEDA]([codigo_moneda]) ALTER TABLE [COMPRAS_ORDEN_CABECERA] CHECK CONSTRAINT [R_396] " & _
       "ALTER TABLE [COMPRAS_ORDEN_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_397] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [COMPRAS_ORDEN_CABECERA] " & _
       "CHECK CONSTRAINT [R_397] ALTER TABLE [COMPRAS_ORDEN_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_398] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " & _
       "ALTER TABLE [COMPRAS_ORDEN_CABECERA] CHECK CONSTRAINT [R_398]"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_CentroCosto_Cabecera() As Boolean
        ' Suppose an earlier run created the table but a later statement in its batch failed. The
        ' table then counts as present here, and the constraint statements are not sent again.
        If Existe_Tabla("CENTROCOSTO_CABECERA") > 0 Then Return True

        ' Must run before Tabla_Add_CentroCosto_Empresa and Tabla_Add_CentroCosto, whose batches
        ' add foreign keys on IDCC pointing at this table. If they run first, their constraint
        ' statements fail.
        Dim strSqlStringCommand As String = _
          "CREATE TABLE [CENTROCOSTO_CABECERA]( " & _
          "[IDCC] [int] NOT NULL,[DESCRIPCION] [varchar](100) NULL,[IDAUDITORIA] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,CONSTRAINT [XPKCENTROCOSTO_CABECERA] PRIMARY KEY CLUSTERED ( [IDCC] ASC ) ) ON [PRIMARY] " & _
          "ALTER TABLE [CENTROCOSTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_343] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [CENTROCOSTO_CABECERA] " & _
          "CHECK CONSTRAINT [R_343] ALTER TABLE [CENTROCOSTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_352] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " & _
          "ALTER TABLE [CENTROCOSTO_CABECERA] CHECK CONSTRAINT [R_352]"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_CentroCosto_Empresa() As Boolean
        If Existe_Tabla("CENTROCOSTO_EMPRESA") > 0 Then Return True

        ' Link table whose key (IDCC, IDEMPRESA) allows each cost-center header to be assigned to
        ' a given company once. Both parts must exist in CENTROCOSTO_CABECERA and EMPRESAS.
        Dim strSqlStringCommand As String = _
          "CREATE TABLE [CENTROCOSTO_EMPRESA]( " & _
          "[IDCC] [int] NOT NULL,[IDEMPRESA] [int] NOT NULL,[IDAUDITORIA] [int] NULL,CONSTRAINT [XPKCENTROCOSTO_EMPRESA] PRIMARY KEY CLUSTERED ( [IDCC] ASC,[IDEMPRESA] ASC ) ) ON [PRIMARY] " & _
          "ALTER TABLE [CENTROCOSTO_EMPRESA]  WITH CHECK ADD  CONSTRAINT [R_344] FOREIGN KEY([IDCC]) REFERENCES [CENTROCOSTO_CABECERA]([IDCC]) ALTER TABLE [CENTROCOSTO_EMPRESA] CHECK " & _
          "CONSTRAINT [R_344] ALTER TABLE [CENTROCOSTO_EMPRESA]  WITH CHECK ADD  CONSTRAINT [R_345] FOREIGN KEY([IDEMPRESA]) REFERENCES [EMPRESAS]([IDEMPRESA]) ALTER TABLE [CENTROCOSTO_EMPRESA] " & _
          "CHECK CONSTRAINT [R_345] ALTER TABLE [CENTROCOSTO_EMPRESA]  WITH CHECK ADD  CONSTRAINT [R_353] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
          "ALTER TABLE [CENTROCOSTO_EMPRESA] CHECK CONSTRAINT [R_353]"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_CentroCosto() As Boolean
        If Existe_Tabla("CENTROCOSTO") > 0 Then Return True

        ' Cost centers are keyed by header plus code, so the same CENTRO_COSTO code can appear
        ' under different IDCC values. CENTRO_COSTO_PADRE has no foreign key, so the database does
        ' not check the parent code against existing rows.
        Dim strSqlStringCommand As String = _
         "CREATE TABLE [CENTROCOSTO]( " & _
         "[IDCC] [int] NOT NULL,[CENTRO_COSTO] [varchar](20) NOT NULL,[DESCRIPCION] [varchar](80) NULL,[CODIGO_ALTERNO] [varchar](20) NULL,[CENTRO_COSTO_PADRE] [varchar](20) NULL,[IDAUDITORIA] [int] NULL,[CODIGO_ESTADO] " & _
         "[char](2) NULL,CONSTRAINT [XPKCENTROCOSTO] PRIMARY KEY CLUSTERED ( [IDCC] ASC,[CENTRO_COSTO] ASC ) ) ON [PRIMARY] ALTER TABLE [CENTROCOSTO]  WITH CHECK ADD  CONSTRAINT [R_346] " & _
         "FOREIGN KEY([IDCC]) REFERENCES [CENTROCOSTO_CABECERA]([IDCC]) ALTER TABLE [CENTROCOSTO] CHECK CONSTRAINT [R_346] ALTER TABLE [CENTROCOSTO]  WITH CHECK ADD  CONSTRAINT [R_349] " & _
         "FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [CENTROCOSTO] CHECK CONSTRAINT [R_349] ALTER TABLE [CENTROCOSTO]  WITH CHECK ADD  CONSTRAINT " & _
         "[R_350] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [CENTROCOSTO] CHECK CONSTRAINT [R_350]"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_CentroCosto_Destino_Contable() As Boolean
        If Existe_Tabla("CENTROCOSTO_DESTINO_CONTABLE") > 0 Then Return True

        ' The composite foreign key (IDCC, CENTRO_COSTO) matches the key of CENTROCOSTO, so that
        ' table must be created first, and PLAN_CONTABLE_CABECERA must exist for R_348. The key
        ' allows one DEBE_AUTO and HABER_AUTO pair per cost center and accounting plan.
        Dim strSqlStringCommand As String = _
          "CREATE TABLE [CENTROCOSTO_DESTINO_CONTABLE]( " & _
        "[CENTRO_COSTO] [varchar](20) NOT NULL,[IDPLANCONTABLE] [int] NOT NULL,[DEBE_AUTO] [varchar](15) NULL,[IDCC] [int] NOT NULL,[HABER_AUTO] [varchar](15) NULL,[IDAUDITORIA] [int] NULL,CONSTRAINT [XPKCENTROCOSTO_DESTINO_CONTABLE] " & _
        "PRIMARY KEY CLUSTERED ( [IDCC] ASC,[CENTRO_COSTO] ASC,[IDPLANCONTABLE] ASC ) ) ON [PRIMARY] ALTER TABLE [CENTROCOSTO_DESTINO_CONTABLE]  WITH CHECK ADD  CONSTRAINT [R_342] FOREIGN KEY([IDCC], " & _
        "[CENTRO_COSTO]) REFERENCES [CENTROCOSTO]([IDCC], [CENTRO_COSTO]) ALTER TABLE [CENTROCOSTO_DESTINO_CONTABLE] CHECK CONSTRAINT [R_342] ALTER TABLE [CENTROCOSTO_DESTINO_CONTABLE]  WITH CHECK " & _
        "ADD  CONSTRAINT [R_348] FOREIGN KEY([IDPLANCONTABLE]) REFERENCES [PLAN_CONTABLE_CABECERA]([IDPLANCONTABLE]) ALTER TABLE [CENTROCOSTO_DESTINO_CONTABLE] CHECK CONSTRAINT [R_348] " & _
        "ALTER TABLE [CENTROCOSTO_DESTINO_CONTABLE]  WITH CHECK ADD  CONSTRAINT [R_351] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [CENTROCOSTO_DESTINO_CONTABLE] " & _
        "CHECK CONSTRAINT [R_351]"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_ICE_Soles_Detallle_Provision() As Boolean
        ' Existing DETALLE_PROVISION rows receive NULL in the new column. The soles and dollar
        ' columns are separate steps with separate checks, so one can be present without the other
        ' if a call fails.
        If Existe_Campo("ICE_SOLES", "DETALLE_PROVISION") > 0 Then Return True

        Dim strSqlStringCommand As String = _
          "alter table DETALLE_PROVISION add ICE_SOLES decimal(18,4)"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_ICE_Dolares_Detallle_Provision() As Boolean
        If Existe_Campo("ICE_DOLARES", "DETALLE_PROVISION") > 0 Then Return True

        Dim strSqlStringCommand As String = _
          "alter table DETALLE_PROVISION add ICE_DOLARES decimal(18,4)"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_IdAuditoria_Cuenta_Automatica() As Boolean
        ' Added as a plain int with no foreign key to AUDITORIA_TABLA, unlike the IDAUDITORIA
        ' columns in the tables created above.
        If Existe_Campo("IDAUDITORIA", "CUENTA_AUTOMATICA") > 0 Then Return True

        Dim strSqlStringCommand As String = _
          "alter table CUENTA_AUTOMATICA add IDAUDITORIA int"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_Plan_Contable_Cuenta_Automatica() As Boolean
        If Existe_Tabla("PLAN_CONTABLE_CUENTA_AUTOMATICA") > 0 Then Return True

        ' R_406 uses the pair (CUENTA, IDPLANCONTABLE), so the account must exist under that same
        ' plan in PLAN_CONTABLE. The three-part key lets one IDCUENTAAUTO be linked to several
        ' accounts and plans, each pair once. CUENTA_AUTOMATICA must exist for R_405.
        Dim strSqlStringCommand As String = _
          "CREATE TABLE [PLAN_CONTABLE_CUENTA_AUTOMATICA]( " & _
          "[IDCUENTAAUTO] [int] NOT NULL,[CUENTA] [varchar](20) NOT NULL,[IDPLANCONTABLE] [int] NOT NULL,CONSTRAINT [XPKPLAN_CONTABLE_CUENTA_AUTOMATICA] PRIMARY KEY CLUSTERED ( [IDCUENTAAUTO] ASC,[CUENTA] " & _
          "ASC,[IDPLANCONTABLE] ASC ) ) ON [PRIMARY] ALTER TABLE [PLAN_CONTABLE_CUENTA_AUTOMATICA]  WITH CHECK ADD  CONSTRAINT [R_405] FOREIGN KEY([IDCUENTAAUTO]) REFERENCES " & _
          "[CUENTA_AUTOMATICA]([IDCUENTAAUTO]) ALTER TABLE [PLAN_CONTABLE_CUENTA_AUTOMATICA] CHECK CONSTRAINT [R_405] ALTER TABLE [PLAN_CONTABLE_CUENTA_AUTOMATICA]  WITH CHECK ADD  " & _
          "CONSTRAINT [R_406] FOREIGN KEY([CUENTA], [IDPLANCONTABLE]) REFERENCES [PLAN_CONTABLE]([CUENTA], [IDPLANCONTABLE]) ALTER TABLE [PLAN_CONTABLE_CUENTA_AUTOMATICA] CHECK " & _
          "CONSTRAINT [R_406]"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_IdVoucher_Cabecera_Documento() As Boolean
        ' IDVOUCHER here and IDKARDEX in the next step are added as plain int. No constraint ties
        ' either column to another table, so the database accepts any integer or NULL.
        If Existe_Campo("IDVOUCHER", "CABECERA_DOCUMENTO") > 0 Then Return True

        Dim strSqlStringCommand As String = _
          "alter table CABECERA_DOCUMENTO add IDVOUCHER int"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_IdKardex_Cabecera_Documento() As Boolean
        If Existe_Campo("IDKARDEX", "CABECERA_DOCUMENTO") > 0 Then Return True

        Dim strSqlStringCommand As String = _
          "alter table CABECERA_DOCUMENTO add IDKARDEX int"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_IdTransaccion_Cabecera_Voucher() As Boolean
        ' The same IDTRANSACCION column is added to CABECERA_VOUCHER here and to CABECERA_KARDEX
        ' in the next step. Each has its own existence check, so one table can have the column
        ' while the other does not.
        If Existe_Campo("IDTRANSACCION", "CABECERA_VOUCHER") > 0 Then Return True

        Dim strSqlStringCommand As String = _
          "alter table CABECERA_VOUCHER add IDTRANSACCION int"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_IdTransaccion_Cabecera_Kardex() As Boolean
        If Existe_Campo("IDTRANSACCION", "CABECERA_KARDEX") > 0 Then Return True

        Dim strSqlStringCommand As String = _
          "alter table CABECERA_KARDEX add IDTRANSACCION int"

        Dim objDatabase As New SqlDatabase(General.Conexion)
        Dim objDbCommand As DbCommand = objDatabase.GetSqlStringCommand(strSqlStringCommand)
        Try
            objDbCommand.CommandTimeout = 100000000
            Dim filas As Integer = objDatabase.ExecuteNonQuery(objDbCommand)
            Return (filas <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
