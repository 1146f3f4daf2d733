' Brings an existing SQL Server database up to the schema the rest of the data layer expects, one
' idempotent step per method. Each method first asks Existe_Campo or Existe_Tabla whether its
' column or table is already there, returns True at once if so, and otherwise sends one DDL
' command through a new SqlDatabase built from Conexion(). The methods share no state, but order
' matters: foreign keys and later ALTERs name tables that must already exist, so
' M_PERSONAS_CUENTA_BANCO, LIQUIDACIONES_CABECERA and LIQUIDACIONES_DETALLE must be created before
' the columns added to them.
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports SPM.Datos
Imports TelviZo.BusinessEntities.General

Partial Public Class Actualizar_BD_DAO


    ''' <summary>
    ''' Adds CODIGO_DETRACCION to CABECERA_PROVISION unless it is already present, returning True in
    ''' both the skip case and the normal DDL case; any database error surfaces as an exception
    ''' rather than a False result.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Detraccion_Cabecera_Provision() As Boolean
        ' Existe_Campo takes the column name first and the table name second; any result above
        ' zero counts as present, so calling this again after the column exists sends nothing to
        ' the server.
        If Existe_Campo("CODIGO_DETRACCION", "CABECERA_PROVISION") > 0 Then
            Return True
        End If
        ' The column is added without NOT NULL or a default, so the ALTER succeeds on a table that
        ' already has rows and those rows simply hold NULL in the new column.
        Dim strCmd As String = "alter table CABECERA_PROVISION add CODIGO_DETRACCION varchar(20)"

        ' A fresh SqlDatabase is built from Conexion() on every call, so nothing is kept open or
        ' cached between one schema step and the next.
        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            ' CommandTimeout is in seconds; this value is far above the 30-second default, so an
            ' ALTER on a large table is not cut off by the client while it runs.
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            ' rpta is an Integer returned from a Boolean function, so VB converts it: 0 becomes
            ' False and any other value becomes True; SQL Server reports -1 for DDL statements
            ' like this one, which therefore comes back as True.
            Return rpta
        Catch ex As Exception
            ' Only the message is carried over, so callers receive a plain Exception and cannot
            ' catch SqlException or read its error number from here.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds the same CODIGO_DETRACCION column, with the same varchar(20) type, to
    ''' DOCUMENTOS_RECEPCION_CABECERA, so both headers can hold a value of the same length.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Detraccion_Documentos_Recepcion_Cabecera() As Boolean
        If Existe_Campo("CODIGO_DETRACCION", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If
        ' If DOCUMENTOS_RECEPCION_CABECERA itself does not exist, the ALTER fails on the server
        ' and the error reaches the caller through the Catch below.
        Dim strCmd As String = "alter table DOCUMENTOS_RECEPCION_CABECERA add CODIGO_DETRACCION varchar(20)"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_TRANSFERENCIA to CABECERA_VOUCHER; together with IDVOUCHER on
    ''' TRANSFERENCIA_BANCO this gives a voucher and a bank transfer a way to point at each other.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Transferencia_Cabecera_Voucher() As Boolean
        If Existe_Campo("CODIGO_TRANSFERENCIA", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If
        ' Only a plain int column is added, with no foreign key, so the database does not check
        ' that the stored number matches an existing transfer.
        Dim strCmd As String = "alter table CABECERA_VOUCHER add CODIGO_TRANSFERENCIA int"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDVOUCHER to TRANSFERENCIA_BANCO, the reverse link of CODIGO_TRANSFERENCIA; like that
    ''' column it is a nullable int with no constraint tying it to CABECERA_VOUCHER.
    ''' </summary>
    Public Shared Function Campo_Add_IdVoucher_Transferencia_Banco() As Boolean
        If Existe_Campo("IDVOUCHER", "TRANSFERENCIA_BANCO") > 0 Then
            Return True
        End If
        Dim strCmd As String = "alter table TRANSFERENCIA_BANCO add IDVOUCHER int"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds FLAG_PAGO_MASIVO as a one-character flag on M_CUENTABANCO; existing bank accounts get
    ''' NULL, so code reading it must treat NULL as its own case next to whatever flag letters it
    ''' writes.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Pago_Masivo_M_CuentaBanco() As Boolean
        If Existe_Campo("FLAG_PAGO_MASIVO", "M_CUENTABANCO") > 0 Then
            Return True
        End If
        Dim strCmd As String = "alter table M_CUENTABANCO add FLAG_PAGO_MASIVO char(1)"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates M_PERSONAS_CUENTA_BANCO with its primary key and five foreign keys in one batch;
    ''' M_PERSONAS, M_CAJABANCO, M_MONEDA, M_ESTADOS and AUDITORIA_TABLA must already exist or the
    ''' constraint statements fail.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Personas_Cuenta_Banco() As Boolean
        ' The check goes by table name only, so a table of that name with any column layout makes
        ' this method return True without changing it.
        If Existe_Tabla("M_PERSONAS_CUENTA_BANCO") > 0 Then
            Return True
        End If
        ' The key (IDPERSONA, SECUENCIA) lets one person own several accounts, e.g. person 7 with
        ' rows SECUENCIA 1 and 2; each FK is added WITH CHECK and then enabled with CHECK
        ' CONSTRAINT, so the server enforces it on later inserts and updates.
        Dim strCmd As String = "CREATE TABLE [M_PERSONAS_CUENTA_BANCO](" & _
            "[IDPERSONA] [int] NOT NULL," & _
            "[SECUENCIA] [int] NOT NULL," & _
            "[CODIGO_BANCO] [char](3) NULL," & _
            "[CODIGO_MONEDA] [char](2) NULL," & _
            "[NUMERO_CUENTA] [varchar](50) NULL," & _
            "[CODIGO_ESTADO] [char](2) NULL," & _
            "[IDAUDITORIA] [int] NULL," & _
         "CONSTRAINT [XPKM_PERSONAS_CUENTA_BANCO] PRIMARY KEY CLUSTERED " & _
        "(" & _
            "[IDPERSONA] ASC," & _
            "[SECUENCIA] ASC" & _
        ")" & _
        " ) ON [PRIMARY]" & _
        " ALTER TABLE [M_PERSONAS_CUENTA_BANCO]  WITH CHECK ADD  CONSTRAINT [R_315] FOREIGN KEY([IDPERSONA])" & _
            " REFERENCES [M_PERSONAS] ([IDPERSONA])" & _
            "" & _
        " ALTER TABLE [M_PERSONAS_CUENTA_BANCO] CHECK CONSTRAINT [R_315]" & _
        " ALTER TABLE [M_PERSONAS_CUENTA_BANCO]  WITH CHECK ADD  CONSTRAINT [R_316] FOREIGN KEY([CODIGO_BANCO])" & _
            " REFERENCES [M_CAJABANCO] ([CODIGO_BANCO])" & _
            "" & _
        " ALTER TABLE [M_PERSONAS_CUENTA_BANCO] CHECK CONSTRAINT [R_316]" & _
         " ALTER TABLE [M_PERSONAS_CUENTA_BANCO]  WITH CHECK ADD  CONSTRAINT [R_317] FOREIGN KEY([CODIGO_MONEDA])" & _
            " REFERENCES [M_MONEDA] ([codigo_moneda])" & _
            "" & _
        " ALTER TABLE [M_PERSONAS_CUENTA_BANCO] CHECK CONSTRAINT [R_317]" & _
         " ALTER TABLE [M_PERSONAS_CUENTA_BANCO]  WITH CHECK ADD  CONSTRAINT [R_318] FOREIGN KEY([CODIGO_ESTADO])" & _
            " REFERENCES [M_ESTADOS] ([CODIGO_ESTADO])" & _
            "" & _
        " ALTER TABLE [M_PERSONAS_CUENTA_BANCO] CHECK CONSTRAINT [R_318]" & _
        " ALTER TABLE [M_PERSONAS_CUENTA_BANCO]  WITH CHECK ADD  CONSTRAINT [R_319] FOREIGN KEY([IDAUDITORIA])" & _
            " REFERENCES [AUDITORIA_TABLA] ([IDAUDITORIA])" & _
            "" & _
        " ALTER TABLE [M_PERSONAS_CUENTA_BANCO] CHECK CONSTRAINT [R_319]"

        ' The CREATE and all ALTER statements travel as one command text, so they run on the
        ' server as a single batch.
        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds FLAG_DETRACCION to the accounts table created by Tabla_Add_M_Personas_Cuenta_Banco,
    ''' which therefore has to run first; if the table is missing the ALTER throws.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Detraccion_M_Personas_Cuenta_Banco() As Boolean
        If Existe_Campo("FLAG_DETRACCION", "M_PERSONAS_CUENTA_BANCO") > 0 Then
            Return True
        End If
        Dim strCmd As String = "alter table M_PERSONAS_CUENTA_BANCO add FLAG_DETRACCION char(1)"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDEMPRESA to MOVIMIENTO_PROVISION as a nullable int, unlike the liquidation tables
    ''' below where IDEMPRESA is NOT NULL and part of the key.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Movimiento_Provision() As Boolean
        If Existe_Campo("IDEMPRESA", "MOVIMIENTO_PROVISION") > 0 Then
            Return True
        End If
        Dim strCmd As String = "alter table MOVIMIENTO_PROVISION add IDEMPRESA int"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the liquidation header table; it references EMPRESAS, M_ESTADOS, AUDITORIA_TABLA,
    ''' M_MONEDA and CABECERA_VOUCHER, so all of these must exist before this runs, and
    ''' LIQUIDACIONES_DETALLE depends on this table in turn.
    ''' </summary>
    Public Shared Function Tabla_Add_Liquidaciones_Cabecera() As Boolean
        If Existe_Tabla("LIQUIDACIONES_CABECERA") > 0 Then
            Return True
        End If
        ' CODIGO2 is not a built-in SQL Server type, so the alias type of that name must already
        ' be defined in the database; the key (IDLIQUIDACION, IDEMPRESA) allows the same
        ' IDLIQUIDACION, say 5, under company 1 and company 2 as two separate headers.
        Dim strCmd As String = "CREATE TABLE [LIQUIDACIONES_CABECERA]( " & _
        "[IDLIQUIDACION] [int] NOT NULL," & _
        "[FECHA] [datetime] NULL," & _
        "[GLOSA] [varchar](100) NULL," & _
        "[IDEMPRESA] [int] NOT NULL," & _
        "[CODIGO_ESTADO] [char](2) NULL," & _
        "[IDAUDITORIA] [int] NULL,[CODIGO_MONEDA] [CODIGO2] NULL,[TIPO_CAMBIO] [decimal](12, 5) NULL,[IDVOUCHER] [int] NULL," & _
         "CONSTRAINT [XPKLIQUIDACIONES_CABECERA] PRIMARY KEY CLUSTERED " & _
        "(" & _
            "[IDLIQUIDACION] ASC," & _
            "[IDEMPRESA] ASC" & _
        ")" & _
        ")" & _
        " ON [PRIMARY] ALTER TABLE [LIQUIDACIONES_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_428] FOREIGN KEY([IDEMPRESA])" & _
            " REFERENCES [EMPRESAS] ([IDEMPRESA])" & _
            "" & _
        " ALTER TABLE [LIQUIDACIONES_CABECERA] CHECK CONSTRAINT [R_428]" & _
        " ALTER TABLE [LIQUIDACIONES_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_433] FOREIGN KEY([CODIGO_ESTADO])" & _
            " REFERENCES [M_ESTADOS] ([CODIGO_ESTADO])" & _
            "" & _
            " " & _
        " ALTER TABLE [LIQUIDACIONES_CABECERA] CHECK CONSTRAINT [R_433]" & _
        " ALTER TABLE [LIQUIDACIONES_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_434] FOREIGN KEY([IDAUDITORIA])" & _
           " REFERENCES [AUDITORIA_TABLA] ([IDAUDITORIA])" & _
           "" & _
        " ALTER TABLE [LIQUIDACIONES_CABECERA] CHECK CONSTRAINT [R_434]" & _
         " ALTER TABLE [LIQUIDACIONES_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_435] FOREIGN KEY([CODIGO_MONEDA])" & _
           " REFERENCES [M_MONEDA] ([codigo_moneda])" & _
           "" & _
        " ALTER TABLE [LIQUIDACIONES_CABECERA] CHECK CONSTRAINT [R_435]" & _
         " ALTER TABLE [LIQUIDACIONES_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_439] FOREIGN KEY([IDVOUCHER])" & _
           " REFERENCES [CABECERA_VOUCHER] ([IDVOUCHER])" & _
           "" & _
        " ALTER TABLE [LIQUIDACIONES_CABECERA] CHECK CONSTRAINT [R_439]"

        ' Same execution path as the other steps: one SqlDatabase, one command, the Integer result
        ' converted to the Boolean return.
        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDPROYECTO is added after the table exists, so this must run after
    ''' Tabla_Add_Liquidaciones_Cabecera; no foreign key is created for it.
    ''' </summary>
    Public Shared Function Campo_Add_IdProyecto_Liquidaciones_Cabecera() As Boolean
        If Existe_Campo("IDPROYECTO", "LIQUIDACIONES_CABECERA") > 0 Then
            Return True
        End If
        Dim strCmd As String = "alter table LIQUIDACIONES_CABECERA add IDPROYECTO int"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' decimal(12,2) keeps 12 digits with 2 after the point, so the largest storable amount is
    ''' 9,999,999,999.99 and values with more decimals are rounded to cents on the server.
    ''' </summary>
    Public Shared Function Campo_Add_Importe_Liquidaciones_Cabecera() As Boolean
        If Existe_Campo("IMPORTE", "LIQUIDACIONES_CABECERA") > 0 Then
            Return True
        End If
        Dim strCmd As String = "alter table LIQUIDACIONES_CABECERA add IMPORTE decimal(12,2)"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the liquidation lines table; its first foreign key, R_427, points at
    ''' LIQUIDACIONES_CABECERA on both IDLIQUIDACION and IDEMPRESA, so the header table must be
    ''' created first.
    ''' </summary>
    Public Shared Function Tabla_Add_Liquidaciones_Detalle() As Boolean
        If Existe_Tabla("LIQUIDACIONES_DETALLE") > 0 Then
            Return True
        End If
        ' Lines are keyed by (IDLIQUIDACION, IDEMPRESA, LIQUIDACION_ITEM), e.g. items 1, 2, 3
        ' under header 5 of company 1; the composite FKs on nullable columns are only checked when
        ' all their columns are non-NULL, so a line with CHEQUE NULL is not checked against
        ' DETALLE_CHEQUERA_ITEM.
        Dim strCmd As String = "CREATE TABLE [LIQUIDACIONES_DETALLE](" & _
        "[IDLIQUIDACION] [int] NOT NULL," & _
        "[IDEMPRESA] [int] NOT NULL," & _
        "[DH] [char](1) NULL," & _
        "[GLOSA] [varchar](120) NULL," & _
        "[TIPO_CAMBIO] [decimal](12, 5) NULL," & _
        "[CODIGO_DOCUMENTO] [CODIGO3] NULL," & _
        "[DOCUMENTO] [varchar](30) NULL," & _
        "[NO_REGISTRADO] [char](1) NULL," & _
        "[IMPORTE] [decimal](12, 2) NULL," & _
        "[CODIGO_MONEDA] [CODIGO2] NULL," & _
        "[IDPERSONA] [int] NULL," & _
        "[TIPO_PERSONA] [int] NULL," & _
        "[LIQUIDACION_ITEM] [int] NOT NULL," & _
        "[CENTRO_COSTO] [varchar](20) NULL," & _
        "[CODIGO_BANCO] [char](3) NULL," & _
        "[CUENTA_BANCO] [CODIGO3] NULL," & _
        "[CHEQUE] [int] NULL," & _
        "[ITEM] [int] NULL," & _
        "[SECUENCIA] [int] NULL," & _
        "[IDPROVISION] [int] NULL," & _
        "[MOVIMIENTO] [int] NULL," & _
        " CONSTRAINT [XPKLIQUIDACIONES_DETALLE] PRIMARY KEY CLUSTERED " & _
        "(" & _
            "[IDLIQUIDACION] ASC," & _
            "[IDEMPRESA] ASC," & _
            "[LIQUIDACION_ITEM] ASC" & _
        ")" & _
        ")" & _
        " ON [PRIMARY]" & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_427] FOREIGN KEY([IDLIQUIDACION], [IDEMPRESA])" & _
            " REFERENCES [LIQUIDACIONES_CABECERA] ([IDLIQUIDACION], [IDEMPRESA])" & _
            "" & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_427]" & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_429] FOREIGN KEY([CODIGO_DOCUMENTO])" & _
            " REFERENCES [DOCUMENTOS] ([CODIGO_DOCUMENTO])" & _
            "" & _
            " " & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_429]" & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_430] FOREIGN KEY([CODIGO_MONEDA])" & _
           " REFERENCES [M_MONEDA] ([codigo_moneda])" & _
           "" & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_430]" & _
         " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_431] FOREIGN KEY([IDPERSONA])" & _
           " REFERENCES [M_PERSONAS] ([IDPERSONA])" & _
           "" & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_431]" & _
         " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_432] FOREIGN KEY([TIPO_PERSONA])" & _
           " REFERENCES [M_TIPO_PERSONA] ([TIPO_PERSONA])" & _
           "" & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_432]" & _
         " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_436] FOREIGN KEY([CODIGO_BANCO], [IDEMPRESA], [CUENTA_BANCO])" & _
           " REFERENCES [M_CUENTABANCO] ([CODIGO_BANCO], [IDEMPRESA], [CUENTA_BANCO])" & _
           "" & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_436]" & _
         " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_438] FOREIGN KEY([CHEQUE], [ITEM], [CODIGO_BANCO], [CUENTA_BANCO], [SECUENCIA], [IDEMPRESA])" & _
           " REFERENCES [DETALLE_CHEQUERA_ITEM] ([CHEQUE], [ITEM], [CODIGO_BANCO], [CUENTA_BANCO], [SECUENCIA], [IDEMPRESA])" & _
           "" & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_438]" & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_440] FOREIGN KEY([IDPROVISION])" & _
           " REFERENCES [CABECERA_PROVISION] ([IDPROVISION])" & _
           "" & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_440]" & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_443] FOREIGN KEY([CODIGO_BANCO], [CUENTA_BANCO], [MOVIMIENTO], [IDEMPRESA])" & _
           " REFERENCES [MOVIMIENTO_CUENTA_BANCO] ([CODIGO_BANCO], [CUENTA_BANCO], [MOVIMIENTO], [IDEMPRESA])" & _
           "" & _
        " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_443]"

        ' Because the text contains many ALTER TABLE statements, a failure in any of them is
        ' reported as one exception for the whole call.
        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CUENTA as varchar(20) to each liquidation line; like the other columns added to
    ''' LIQUIDACIONES_DETALLE below, it requires Tabla_Add_Liquidaciones_Detalle to have run first.
    ''' </summary>
    Public Shared Function Campo_Add_Cuenta_Liquidaciones_Detalle() As Boolean
        If Existe_Campo("CUENTA", "LIQUIDACIONES_DETALLE") > 0 Then
            Return True
        End If
        Dim strCmd As String = "alter table LIQUIDACIONES_DETALLE add CUENTA varchar(20)"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' PARTIDA is added as varchar(30), longer than the varchar(20) used for CUENTA and
    ''' ANALITICO_CONTABLE, so values copied between these columns do not share one length limit.
    ''' </summary>
    Public Shared Function Campo_Add_Partida_Liquidaciones_Detalle() As Boolean
        If Existe_Campo("PARTIDA", "LIQUIDACIONES_DETALLE") > 0 Then
            Return True
        End If
        Dim strCmd As String = "alter table LIQUIDACIONES_DETALLE add PARTIDA varchar(30)"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CODIGO_CONCEPTO is a plain nullable int with no foreign key, so any integer or NULL is
    ''' accepted by the database.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Concepto_Liquidaciones_Detalle() As Boolean
        If Existe_Campo("CODIGO_CONCEPTO", "LIQUIDACIONES_DETALLE") > 0 Then
            Return True
        End If
        Dim strCmd As String = "alter table LIQUIDACIONES_DETALLE add CODIGO_CONCEPTO int"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' ANALITICO_CONTABLE uses varchar(20); existing lines get NULL for it when the column is
    ''' added.
    ''' </summary>
    Public Shared Function Campo_Add_Analitico_Contable_Liquidaciones_Detalle() As Boolean
        If Existe_Campo("ANALITICO_CONTABLE", "LIQUIDACIONES_DETALLE") > 0 Then
            Return True
        End If
        Dim strCmd As String = "alter table LIQUIDACIONES_DETALLE add ANALITICO_CONTABLE varchar(20)"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' DTC has the same decimal(12,2) precision as IMPORTE, so both hold amounts up to
    ''' 9,999,999,999.99 in cents.
    ''' </summary>
    Public Shared Function Campo_Add_DTC_Liquidaciones_Detalle() As Boolean
        If Existe_Campo("DTC", "LIQUIDACIONES_DETALLE") > 0 Then
            Return True
        End If
        Dim strCmd As String = "alter table LIQUIDACIONES_DETALLE add DTC decimal(12,2)"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDLIQUIDACION to CABECERA_VOUCHER; it holds only the number part of the liquidation
    ''' key, while LIQUIDACIONES_CABECERA.IDVOUCHER, enforced by R_439, gives the link from header
    ''' to voucher.
    ''' </summary>
    Public Shared Function Campo_Add_IdLiquidacion_Cabecera_Voucher() As Boolean
        If Existe_Campo("IDLIQUIDACION", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If
        Dim strCmd As String = "alter table CABECERA_VOUCHER add IDLIQUIDACION int"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDLIQUIDACION to MOVIMIENTO_PROVISION; combined with the IDEMPRESA column added by
    ''' Campo_Add_IdEmpresa_Movimiento_Provision, a row carries both parts of the header key, though
    ''' no foreign key enforces it.
    ''' </summary>
    Public Shared Function Campo_Add_IdLiquidacion_Movimiento_Provision() As Boolean
        If Existe_Campo("IDLIQUIDACION", "MOVIMIENTO_PROVISION") > 0 Then
            Return True
        End If
        Dim strCmd As String = "alter table MOVIMIENTO_PROVISION add IDLIQUIDACION int"

        Dim db As New SqlDatabase(Conexion())
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCmd)
        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Integer = 0
            rpta = db.ExecuteNonQuery(cmd)
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
