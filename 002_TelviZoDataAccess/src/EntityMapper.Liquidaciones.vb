' Brings a SQL Server schema up to date by creating the M_PERSONAS_CUENTA_BANCO,
' LIQUIDACIONES_CABECERA and LIQUIDACIONES_DETALLE tables and adding columns to these and other
' tables, each only when it is missing. Every method takes the same path: it asks Existe_Tabla or
' Existe_Campo whether the object exists and returns True at once if so; otherwise it runs one DDL
' batch through an Enterprise Library SqlDatabase built from General.Conexion(). Because of that
' check, a method does nothing once its change is in place. Order matters: each create method must
' run before the column methods that alter its table, and LIQUIDACIONES_CABECERA must exist before
' LIQUIDACIONES_DETALLE, whose key R_427 points to it.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities

Partial Public Class EntityMapper

    ''' <summary>
    ''' Creates M_PERSONAS_CUENTA_BANCO keyed on (IDPERSONA, SECUENCIA), so one person can hold
    ''' several accounts told apart by SECUENCIA, for example (10, 1) and (10, 2). M_PERSONAS,
    ''' M_CAJABANCO, M_MONEDA, M_ESTADOS and AUDITORIA_TABLA must already exist, or the foreign-key
    ''' statements in the batch fail.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Personas_Cuenta_Banco() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        ' A positive count from Existe_Tabla counts as "already there", so the method returns True
        ' without sending any SQL; zero or less goes on to create the table.
        If Existe_Tabla("M_PERSONAS_CUENTA_BANCO") > 0 Then
            Return True
        End If

        ' One batch holds CREATE TABLE followed by pairs of ALTER TABLE statements. WITH CHECK ADD
        ' adds each foreign key and checks existing rows, and CHECK CONSTRAINT leaves the key
        ' enabled. Each key follows the CREATE in the same batch, so the table must be created
        ' first.
        strSQL = "CREATE TABLE [M_PERSONAS_CUENTA_BANCO](" & _
            " [IDPERSONA] [int] NOT NULL," & _
            "[SECUENCIA] [int] NOT NULL," & _
            "[CODIGO_BANCO] [char](3) NULL," & _
            "[CODIGO_MONEDA] [char](2) NULL," & _
            "[NUMERO_CUENTA] [varchar](50) NULL," & _
            "[CODIGO_ESTADO] [char](2) NULL," & _
            "[IDAUDITORIA] [int] NULL," & _
            "CONSTRAINT [XPKM_PERSONAS_CUENTA_BANCO] PRIMARY KEY CLUSTERED " & _
            "( " & _
            "[IDPERSONA] ASC," & _
            "[SECUENCIA] ASC " & _
            ") " & _
           ") ON [PRIMARY]" & _
           " ALTER TABLE [M_PERSONAS_CUENTA_BANCO]  WITH CHECK ADD  CONSTRAINT [R_315] FOREIGN KEY([IDPERSONA])" & _
           " REFERENCES [M_PERSONAS]([IDPERSONA])" & _
           " ALTER TABLE [M_PERSONAS_CUENTA_BANCO] CHECK CONSTRAINT [R_315]" & _
           " ALTER TABLE [M_PERSONAS_CUENTA_BANCO]  WITH CHECK ADD  CONSTRAINT [R_316] FOREIGN KEY([CODIGO_BANCO])" & _
                  " REFERENCES [M_CAJABANCO]([CODIGO_BANCO])" & _
           " ALTER TABLE [M_PERSONAS_CUENTA_BANCO] CHECK CONSTRAINT [R_316]" & _
           " ALTER TABLE [M_PERSONAS_CUENTA_BANCO]  WITH CHECK ADD  CONSTRAINT [R_317] FOREIGN KEY([CODIGO_MONEDA])" & _
                  " REFERENCES [M_MONEDA] ([codigo_moneda])" & _
           " ALTER TABLE [M_PERSONAS_CUENTA_BANCO] CHECK CONSTRAINT [R_317]" & _
           " ALTER TABLE [M_PERSONAS_CUENTA_BANCO]  WITH CHECK ADD  CONSTRAINT [R_318] FOREIGN KEY([CODIGO_ESTADO])" & _
          " REFERENCES [M_ESTADOS]([CODIGO_ESTADO])" & _
           " ALTER TABLE [M_PERSONAS_CUENTA_BANCO] CHECK CONSTRAINT [R_318]" & _
           " ALTER TABLE [M_PERSONAS_CUENTA_BANCO]  WITH CHECK ADD  CONSTRAINT [R_319] FOREIGN KEY([IDAUDITORIA])" & _
          " REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA])" & _
           " ALTER TABLE [M_PERSONAS_CUENTA_BANCO] CHECK CONSTRAINT [R_319]"


        ' A new SqlDatabase is built on every call from the connection string that
        ' General.Conexion() returns; nothing is shared between methods.
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            ' CommandTimeout is in seconds, so 100000000 is over three years and in practice the
            ' call waits until the server finishes the DDL.
            cmd.CommandTimeout = 100000000
            ' SQL Server reports -1 rows for statements other than INSERT, UPDATE and DELETE.
            ' Since -1 <> 0, a batch that succeeds normally yields True, and failures arrive as
            ' exceptions rather than False.
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            ' The new Exception carries only the message text, so callers see a plain Exception,
            ' not the original SqlException type, number or stack trace.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds FLAG_DETRACCION as a nullable char(1) to M_PERSONAS_CUENTA_BANCO, so
    ''' Tabla_Add_Personas_Cuenta_Banco must have created that table first.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Detraccion_M_Personas_Cuenta_Banco() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        ' Existe_Campo takes the column name first and the table second; a positive result skips
        ' the ALTER and returns True.
        If Existe_Campo("FLAG_DETRACCION", "M_PERSONAS_CUENTA_BANCO") > 0 Then
            Return True
        End If

        ' The ALTER gives no NOT NULL and no default, so rows already in the table get NULL in the
        ' new column.
        strSQL = "alter table M_PERSONAS_CUENTA_BANCO add FLAG_DETRACCION char(1)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable IDEMPRESA int to MOVIMIENTO_PROVISION with no foreign key, so the database
    ''' does not tie its values to EMPRESAS.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Movimiento_Provision() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("IDEMPRESA", "MOVIMIENTO_PROVISION") > 0 Then
            Return True
        End If

        strSQL = "alter table MOVIMIENTO_PROVISION add IDEMPRESA int"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    

    ''' <summary>
    ''' Creates LIQUIDACIONES_CABECERA keyed on (IDLIQUIDACION, IDEMPRESA), so the same
    ''' IDLIQUIDACION may appear once per company, for example (1, 1) and (1, 2). EMPRESAS,
    ''' M_ESTADOS, AUDITORIA_TABLA, M_MONEDA and CABECERA_VOUCHER must exist before this runs.
    ''' </summary>
    Public Shared Function Tabla_Add_Liquidaciones_Cabecera() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Tabla("LIQUIDACIONES_CABECERA") > 0 Then
            Return True
        End If

        ' CODIGO_MONEDA uses the user-defined type CODIGO2, which must already be defined in the
        ' database or CREATE TABLE fails. TIPO_CAMBIO as decimal(12, 5) keeps 7 digits before the
        ' point, so its largest value is 9999999.99999.
        strSQL = "CREATE TABLE [LIQUIDACIONES_CABECERA](" & _
            " [IDLIQUIDACION] [int] NOT NULL," & _
            "[FECHA] [datetime] NULL," & _
            "[GLOSA] [varchar](100) NULL," & _
            "[IDEMPRESA] [int] NOT NULL," & _
            "[CODIGO_ESTADO] [char](2) NULL," & _
            "[IDAUDITORIA] [int] NULL," & _
            "[CODIGO_MONEDA] [CODIGO2] NULL," & _
            "[TIPO_CAMBIO] [decimal](12, 5) NULL," & _
            "[IDVOUCHER] [int] NULL," & _
            "CONSTRAINT [XPKLIQUIDACIONES_CABECERA] PRIMARY KEY CLUSTERED " & _
            "( " & _
            "[IDLIQUIDACION] ASC," & _
            "[IDEMPRESA] ASC " & _
            ") " & _
           ") ON [PRIMARY]" & _
          " ALTER TABLE [LIQUIDACIONES_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_428] FOREIGN KEY([IDEMPRESA])" & _
          " REFERENCES [EMPRESAS]([IDEMPRESA])" & _
           " ALTER TABLE [LIQUIDACIONES_CABECERA] CHECK CONSTRAINT [R_428]" & _
           " ALTER TABLE [LIQUIDACIONES_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_433] FOREIGN KEY([CODIGO_ESTADO])" & _
          " REFERENCES [M_ESTADOS]([CODIGO_ESTADO])" & _
           " ALTER TABLE [LIQUIDACIONES_CABECERA] CHECK CONSTRAINT [R_433]" & _
           " ALTER TABLE [LIQUIDACIONES_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_434] FOREIGN KEY([IDAUDITORIA])" & _
          " REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA])" & _
           " ALTER TABLE [LIQUIDACIONES_CABECERA] CHECK CONSTRAINT [R_434]" & _
           " ALTER TABLE [LIQUIDACIONES_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_435] FOREIGN KEY([CODIGO_MONEDA])" & _
                  " REFERENCES [M_MONEDA]([codigo_moneda])" & _
           " ALTER TABLE [LIQUIDACIONES_CABECERA] CHECK CONSTRAINT [R_435]" & _
           " ALTER TABLE [LIQUIDACIONES_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_439] FOREIGN KEY([IDVOUCHER])" & _
          " REFERENCES [CABECERA_VOUCHER]([IDVOUCHER])" & _
           " ALTER TABLE [LIQUIDACIONES_CABECERA] CHECK CONSTRAINT [R_439]"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable IDPROYECTO int to LIQUIDACIONES_CABECERA with no foreign key. The table must
    ''' exist first or the ALTER throws.
    ''' </summary>
    Public Shared Function Campo_Add_IdProyecto_Liquidaciones_Cabecera() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("IDPROYECTO", "LIQUIDACIONES_CABECERA") > 0 Then
            Return True
        End If

        strSQL = "alter table LIQUIDACIONES_CABECERA add IDPROYECTO int"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IMPORTE as decimal(12,2) keeps 10 digits before the point, so its largest value is
    ''' 9999999999.99; larger amounts fail on insert with an overflow error.
    ''' </summary>
    Public Shared Function Campo_Add_Importe_Liquidaciones_Cabecera() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("IMPORTE", "LIQUIDACIONES_CABECERA") > 0 Then
            Return True
        End If

        strSQL = "alter table LIQUIDACIONES_CABECERA add IMPORTE decimal(12,2)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Creates LIQUIDACIONES_DETALLE keyed on (IDLIQUIDACION, IDEMPRESA, LIQUIDACION_ITEM), so
    ''' LIQUIDACION_ITEM numbers the lines within one header row. Its key R_427 means the header
    ''' table must be created first and that every line must match an existing header.
    ''' </summary>
    Public Shared Function Tabla_Add_Liquidaciones_Detalle() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Tabla("LIQUIDACIONES_DETALLE") > 0 Then
            Return True
        End If

        ' CODIGO_DOCUMENTO and CUENTA_BANCO use the CODIGO3 type and CODIGO_MONEDA uses CODIGO2,
        ' so both must be defined. Several keys span many columns: SQL Server skips checking a
        ' composite foreign key when any of its columns is NULL. So R_438 on the six cheque
        ' columns is only checked when CHEQUE, ITEM, CODIGO_BANCO, CUENTA_BANCO, SECUENCIA and
        ' IDEMPRESA are all filled; a line with CHEQUE NULL passes whatever the other five hold.
        strSQL = "CREATE TABLE [LIQUIDACIONES_DETALLE](" & _
            " [IDLIQUIDACION] [int] NOT NULL," & _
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
            "CONSTRAINT [XPKLIQUIDACIONES_DETALLE] PRIMARY KEY CLUSTERED " & _
            "( " & _
            "[IDLIQUIDACION] ASC," & _
            "[IDEMPRESA] ASC," & _
            "[LIQUIDACION_ITEM] ASC " & _
            ") " & _
           ") ON [PRIMARY]" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_427] FOREIGN KEY([IDLIQUIDACION], [IDEMPRESA])" & _
           " REFERENCES [LIQUIDACIONES_CABECERA]([IDLIQUIDACION], [IDEMPRESA])" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_427]" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_429] FOREIGN KEY([CODIGO_DOCUMENTO])" & _
          " REFERENCES [DOCUMENTOS]([CODIGO_DOCUMENTO])" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_429]" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_430] FOREIGN KEY([CODIGO_MONEDA])" & _
                  " REFERENCES [M_MONEDA]([codigo_moneda])" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_430]" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_431] FOREIGN KEY([IDPERSONA])" & _
          " REFERENCES [M_PERSONAS]([IDPERSONA])" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_431]" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_432] FOREIGN KEY([TIPO_PERSONA])" & _
          " REFERENCES [M_TIPO_PERSONA]([TIPO_PERSONA])" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_432]" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_436] FOREIGN KEY([CODIGO_BANCO], [IDEMPRESA], [CUENTA_BANCO])" & _
          " REFERENCES [M_CUENTABANCO]([CODIGO_BANCO], [IDEMPRESA], [CUENTA_BANCO])" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_436]" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_438] FOREIGN KEY([CHEQUE], [ITEM], [CODIGO_BANCO], [CUENTA_BANCO], [SECUENCIA], [IDEMPRESA])" & _
          " REFERENCES [DETALLE_CHEQUERA_ITEM]([CHEQUE], [ITEM], [CODIGO_BANCO], [CUENTA_BANCO], [SECUENCIA], [IDEMPRESA])" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_438]" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_440] FOREIGN KEY([IDPROVISION])" & _
          " REFERENCES [CABECERA_PROVISION]([IDPROVISION])" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_440]" & _
          " ALTER TABLE [LIQUIDACIONES_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_443] FOREIGN KEY([CODIGO_BANCO], [CUENTA_BANCO], [MOVIMIENTO], [IDEMPRESA])" & _
          " REFERENCES [MOVIMIENTO_CUENTA_BANCO]([CODIGO_BANCO], [CUENTA_BANCO], [MOVIMIENTO], [IDEMPRESA])" & _
           " ALTER TABLE [LIQUIDACIONES_DETALLE] CHECK CONSTRAINT [R_443]"

        ' Same pattern as the other methods; if any referenced table or key is missing, the
        ' failure comes back as a plain Exception with the server's message.
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds CUENTA as a nullable varchar(20) to LIQUIDACIONES_DETALLE; values longer than 20
    ''' characters are rejected on insert. The table must exist first.
    ''' </summary>
    Public Shared Function Campo_Add_Cuenta_Liquidaciones_Detalle() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("CUENTA", "LIQUIDACIONES_DETALLE") > 0 Then
            Return True
        End If

        strSQL = "alter table LIQUIDACIONES_DETALLE add CUENTA varchar(20)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds PARTIDA as a nullable varchar(30) to LIQUIDACIONES_DETALLE, which must already exist.
    ''' </summary>
    Public Shared Function Campo_Add_Partida_Liquidaciones_Detalle() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("PARTIDA", "LIQUIDACIONES_DETALLE") > 0 Then
            Return True
        End If

        strSQL = "alter table LIQUIDACIONES_DETALLE add PARTIDA varchar(30)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_CONCEPTO as a nullable int with no foreign key, so the database accepts any
    ''' integer there.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Concepto_Liquidaciones_Detalle() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("CODIGO_CONCEPTO", "LIQUIDACIONES_DETALLE") > 0 Then
            Return True
        End If

        strSQL = "alter table LIQUIDACIONES_DETALLE add CODIGO_CONCEPTO int"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds ANALITICO_CONTABLE as a nullable varchar(20) to LIQUIDACIONES_DETALLE; existing lines
    ''' get NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Analitico_Contable_Liquidaciones_Detalle() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("ANALITICO_CONTABLE", "LIQUIDACIONES_DETALLE") > 0 Then
            Return True
        End If

        strSQL = "alter table LIQUIDACIONES_DETALLE add ANALITICO_CONTABLE varchar(20)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' DTC uses decimal(12,2) like IMPORTE, so it holds at most 9999999999.99 with two decimal
    ''' places.
    ''' </summary>
    Public Shared Function Campo_Add_DTC_Liquidaciones_Detalle() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("DTC", "LIQUIDACIONES_DETALLE") > 0 Then
            Return True
        End If

        strSQL = "alter table LIQUIDACIONES_DETALLE add DTC decimal(12,2)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds IDLIQUIDACION as a plain nullable int to CABECERA_VOUCHER. No foreign key is created,
    ''' so the link back to LIQUIDACIONES_CABECERA is not checked by the database, and it could not
    ''' be a single-column key anyway, since that table's key also includes IDEMPRESA.
    ''' </summary>
    Public Shared Function Campo_Add_IdLiquidacion_Cabecera_Voucher() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("IDLIQUIDACION", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If

        strSQL = "alter table CABECERA_VOUCHER add IDLIQUIDACION int"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDLIQUIDACION to MOVIMIENTO_PROVISION, the same table
    ''' Campo_Add_IdEmpresa_Movimiento_Provision alters; each checks only its own column, so the two
    ''' can run in either order.
    ''' </summary>
    Public Shared Function Campo_Add_IdLiquidacion_Movimiento_Provision() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("IDLIQUIDACION", "MOVIMIENTO_PROVISION") > 0 Then
            Return True
        End If

        strSQL = "alter table MOVIMIENTO_PROVISION add IDLIQUIDACION int"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds a nullable IDLIQUIDACION int to DETALLE_CHEQUERA_ITEM, the table that R_438 in
    ''' LIQUIDACIONES_DETALLE references; no constraint is added here.
    ''' </summary>
    Public Shared Function Campo_Add_IdLiquidacion_Detalle_Chequera_Item() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("IDLIQUIDACION", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        End If

        strSQL = "alter table DETALLE_CHEQUERA_ITEM add IDLIQUIDACION int"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDPERSONA to LIQUIDACIONES_CABECERA as a nullable int. Unlike the detail table's R_431,
    ''' no foreign key to M_PERSONAS is created for it.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Liquidaciones_Cabecera() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("IDPERSONA", "LIQUIDACIONES_CABECERA") > 0 Then
            Return True
        End If

        strSQL = "alter table LIQUIDACIONES_CABECERA add IDPERSONA int"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA to the header as a nullable int with no key to M_TIPO_PERSONA, whereas the
    ''' detail table checks the same column through R_432.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Liquidaciones_Cabecera() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("TIPO_PERSONA", "LIQUIDACIONES_CABECERA") > 0 Then
            Return True
        End If

        strSQL = "alter table LIQUIDACIONES_CABECERA add TIPO_PERSONA int"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds GLOSA to DETALLE_DOCUMENTO with the text type, which has no fixed length limit, unlike
    ''' the varchar GLOSA columns of the settlement tables.
    ''' </summary>
    Public Shared Function Campo_Add_GLosa_Detalle_Documento() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("GLOSA", "DETALLE_DOCUMENTO") > 0 Then
            Return True
        End If

        strSQL = "alter table DETALLE_DOCUMENTO add GLOSA text"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds FLAG_AFECTA_INVENTARIO as a nullable char(1) to CABECERA_DOCUMENTO; existing documents
    ''' get NULL rather than any default flag value.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Afecta_Inventario_Cabecera_Documento() As Boolean
        Dim cmd As DbCommand
        Dim strSQL As String

        If Existe_Campo("FLAG_AFECTA_INVENTARIO", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If

        strSQL = "alter table CABECERA_DOCUMENTO add FLAG_AFECTA_INVENTARIO char(1)"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
