' Brings an existing SQL Server database up to the schema the program expects by adding single
' columns to existing tables and creating new tables with their keys and foreign keys. Each
' function first asks Existe_Campo or Existe_Tabla about its column or table, and returns True
' without running any SQL when the answer is above zero, so repeated calls leave the schema
' unchanged. Otherwise it sends one fixed DDL batch through a new SqlDatabase built from
' General.Conexion and turns the ExecuteNonQuery result into a Boolean. Callers must respect
' dependency order: referenced tables before the tables whose foreign keys point at them, and each
' created table before the functions that add columns to it.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Actualizar_BD_DAO


    ''' <summary>
    ''' Adds IDVOUCHER as an int column to DETALLE_CHEQUERA. Existe_Campo takes the column name
    ''' first and the table name second.
    ''' </summary>
    Public Shared Function Campo_Add_IdVoucher_Detalle_Chequera() As Boolean
        If Existe_Campo("IDVOUCHER", "DETALLE_CHEQUERA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "alter table DETALLE_CHEQUERA add IDVOUCHER int"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            ' CommandTimeout is in seconds, so 100000000 is about 1157 days (100000000 / 86400),
            ' which lets a slow ALTER on a large table finish without the client timing out.
            Comando.CommandTimeout = 100000000
            ' For DDL, ExecuteNonQuery reports -1 rows affected. The implicit Integer-to-Boolean
            ' conversion (allowed only with Option Strict Off) turns any nonzero value, including
            ' -1, into True, and only 0 into False.
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message text; the
            ' original exception type, such as SqlException, and its error number are not passed
            ' along.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' No DEFAULT is given, so rows already in CABECERA_VOUCHER hold NULL in CODIGO_BANCO
    ''' afterward.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Banco_Cabecera_Voucher() As Boolean
        If Existe_Campo("CODIGO_BANCO", "CABECERA_VOUCHER") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "alter table CABECERA_VOUCHER add CODIGO_BANCO char(3)"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CUENTA_BANCO gets the same char(3) width as CODIGO_BANCO; char pads shorter values with
    ''' trailing spaces, so 'AB' is stored as 'AB '.
    ''' </summary>
    Public Shared Function Campo_Add_Cuenta_Banco_Cabecera_Voucher() As Boolean
        If Existe_Campo("CUENTA_BANCO", "CABECERA_VOUCHER") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "alter table CABECERA_VOUCHER add CUENTA_BANCO char(3)"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' SECUENCIA and, in the next function, CHEQUE are independent int columns. The four
    ''' CABECERA_VOUCHER functions can run in any order, because each checks and adds only its own
    ''' column.
    ''' </summary>
    Public Shared Function Campo_Add_Secuencia_Cabecera_Voucher() As Boolean
        If Existe_Campo("SECUENCIA", "CABECERA_VOUCHER") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "alter table CABECERA_VOUCHER add SECUENCIA int"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_Cheque_Cabecera_Voucher() As Boolean
        If Existe_Campo("CHEQUE", "CABECERA_VOUCHER") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "alter table CABECERA_VOUCHER add CHEQUE int"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' DETALLE_COMPENSACIONES must already exist; if it does not, the ALTER fails and the error
    ''' surfaces through the catch below.
    ''' </summary>
    Public Shared Function Campo_Add_Cheque_Item_Detallle_Compensaciones() As Boolean
        If Existe_Campo("CHEQUE_ITEM", "DETALLE_COMPENSACIONES") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "alter table DETALLE_COMPENSACIONES add CHEQUE_ITEM int"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' The clustered key CODIGO_LIBRO, ANIO, MES, IDEMPRESA allows at most one row per book, year,
    ''' month and company. A second row repeating all four values is rejected. The foreign keys need
    ''' LIBRO_CONTABLE, EMPRESAS and AUDITORIA_TABLA to exist first.
    ''' </summary>
    Public Shared Function Tabla_Add_Libro_Contable_Cierre_Anio() As Boolean
        If Existe_Tabla("LIBRO_CONTABLE_CIERRE_ANIO") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        ' The batch runs in order: CREATE TABLE, then each ALTER ... WITH CHECK ADD CONSTRAINT,
        ' then ALTER ... CHECK CONSTRAINT for the same name. WITH CHECK validates existing rows,
        ' and a table just created has none. CHECK CONSTRAINT enables a constraint that ADD has
        ' already enabled.
        Dim sql As String = "CREATE TABLE [LIBRO_CONTABLE_CIERRE_ANIO]( [CODIGO_LIBRO] [char](3) NOT NULL,[ANIO] [int] NOT NULL,[MES] [int] NOT NULL,[IDEMPRESA] [int] NOT NULL,[CERRADO] [char](1) NULL,[IDAUDITORIA] [int] NULL,CONSTRAINT [XPKLIBRO_CONTABLE_CIERRE_ANIO] PRIMARY KEY CLUSTERED ( [CODIGO_LIBRO] ASC,[ANIO] ASC,[MES] ASC,[IDEMPRESA] ASC ) ) ON [PRIMARY] ALTER TABLE [LIBRO_CONTABLE_CIERRE_ANIO]  WITH CHECK ADD  CONSTRAINT [R_411] FOREIGN KEY([CODIGO_LIBRO]) REFERENCES [LIBRO_CONTABLE]([CODIGO_LIBRO]) ALTER TABLE [LIBRO_CONTABLE_CIERRE_ANIO] CHECK CONSTRAINT [R_411] ALTER TABLE [LIBRO_CONTABLE_CIERRE_ANIO]  WITH CHECK ADD  CONSTRAINT [R_412] FOREIGN KEY([IDEMPRESA]) REFERENCES [EMPRESAS]([IDEMPRESA]) ALTER TABLE [LIBRO_CONTABLE_CIERRE_ANIO] CHECK CONSTRAINT [R_412] ALTER TABLE [LIBRO_CONTABLE_CIERRE_ANIO]  WITH CHECK ADD  CONSTRAINT [R_413] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [LIBRO_CONTABLE_CIERRE_ANIO] CHECK CONSTRAINT [R_413]"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' The key CODIGO_LIBRO plus concepto lets one book list many concepts, each only once.
    ''' IDAUDITORIA and CODIGO_ESTADO are not part of this CREATE; the next two functions add them
    ''' and must therefore run after this one.
    ''' </summary>
    Public Shared Function Tabla_Add_Libro_Contable_Automatico() As Boolean
        If Existe_Tabla("LIBRO_CONTABLE_AUTOMATICO") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "CREATE TABLE [LIBRO_CONTABLE_AUTOMATICO]( [CODIGO_LIBRO] [char](3) NOT NULL,[concepto] [varchar](100) NOT NULL,CONSTRAINT [XPKLIBRO_CONTABLE_AUTOMATICO] PRIMARY KEY CLUSTERED ( [CODIGO_LIBRO] ASC,[concepto] ASC ) ) ON [PRIMARY] ALTER TABLE [LIBRO_CONTABLE_AUTOMATICO]  WITH CHECK ADD  CONSTRAINT [R_415] FOREIGN KEY([CODIGO_LIBRO]) REFERENCES [LIBRO_CONTABLE]([CODIGO_LIBRO]) ALTER TABLE [LIBRO_CONTABLE_AUTOMATICO] CHECK CONSTRAINT [R_415]"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Needs Tabla_Add_Libro_Contable_Automatico to have run first, or the ALTER fails. Only the
    ''' column is added here, with no foreign key to AUDITORIA_TABLA, unlike the IDAUDITORIA columns
    ''' declared inside the CREATE TABLE batches.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Libro_Contable_Automatico() As Boolean
        If Existe_Campo("IDAUDITORIA", "LIBRO_CONTABLE_AUTOMATICO") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "alter table LIBRO_CONTABLE_AUTOMATICO add IDAUDITORIA int"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' CODIGO_ESTADO uses char(2), the same width as in COMPRAS_PROFORMA_CABECERA, where R_381
    ''' links it to M_ESTADOS. This function adds only the column, with no such constraint.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_Libro_Contable_Automatico() As Boolean
        If Existe_Campo("CODIGO_ESTADO", "LIBRO_CONTABLE_AUTOMATICO") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "alter table LIBRO_CONTABLE_AUTOMATICO add CODIGO_ESTADO char(2)"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' CUENTA_AUTOMATICA has no foreign keys, so it can be created in any order. IDCUENTAAUTO has
    ''' no IDENTITY, so inserts must supply the key value.
    ''' </summary>
    Public Shared Function Tabla_Add_Cuenta_Automatica() As Boolean
        If Existe_Tabla("CUENTA_AUTOMATICA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "CREATE TABLE [CUENTA_AUTOMATICA]( [IDCUENTAAUTO] [int] NOT NULL,[CUENTA_AUTOMATICA] [varchar](100) NULL,CONSTRAINT [XPKCUENTA_AUTOMATICA123] PRIMARY KEY CLUSTERED ( [IDCUENTAAUTO] ASC ) ) ON [PRIMARY]"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' PLAN_CONTABLE_CABECERA is referenced by PLAN_CONTABLE_EMPRESA_ANIO (R_260) and PLAN_CONTABLE
    ''' (R_198), so it must be created before either of them. FLAG_DEFAULT uses [dbo].[FLAG], which
    ''' is not a built-in SQL Server type; it must already be defined in the database, or the CREATE
    ''' fails.
    ''' </summary>
    Public Shared Function Tabla_Add_Plan_Contable_Cabecera() As Boolean
        If Existe_Tabla("PLAN_CONTABLE_CABECERA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "CREATE TABLE [PLAN_CONTABLE_CABECERA]( [IDPLANCONTABLE] [int] NOT NULL,[PLAN_CONTABLE] [varchar](100) NULL,[FLAG_DEFAULT] [dbo].[FLAG] NOT NULL,CONSTRAINT [XPKPLAN_CONTABLE_CABECERA] PRIMARY KEY NONCLUSTERED ( [IDPLANCONTABLE] ASC ) ) ON [PRIMARY] "
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Only an exact repeat of IDPLANCONTABLE, IDEMPRESA and ANIO is rejected. One company can be
    ''' linked to several plans for the same year, and one plan can be linked to many companies and
    ''' years.
    ''' </summary>
    Public Shared Function Tabla_Add_Plan_Contable_Empresa_Anio() As Boolean
        If Existe_Tabla("PLAN_CONTABLE_EMPRESA_ANIO") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "CREATE TABLE [PLAN_CONTABLE_EMPRESA_ANIO]( [IDPLANCONTABLE] [int] NOT NULL,[IDEMPRESA] [int] NOT NULL,[ANIO] [int] NOT NULL,CONSTRAINT [XPKPLAN_CONTABLE_EMPRESA_ANIO] PRIMARY KEY NONCLUSTERED ( [IDPLANCONTABLE] ASC,[IDEMPRESA] ASC,[ANIO] ASC ) ) ON [PRIMARY] ALTER TABLE [PLAN_CONTABLE_EMPRESA_ANIO]  WITH CHECK ADD  CONSTRAINT [R_260] FOREIGN KEY([IDPLANCONTABLE]) REFERENCES [PLAN_CONTABLE_CABECERA]([IDPLANCONTABLE]) ALTER TABLE [PLAN_CONTABLE_EMPRESA_ANIO] CHECK CONSTRAINT [R_260] ALTER TABLE [PLAN_CONTABLE_EMPRESA_ANIO]  WITH CHECK ADD  CONSTRAINT [R_261] FOREIGN KEY([IDEMPRESA]) REFERENCES [EMPRESAS]([IDEMPRESA]) ALTER TABLE [PLAN_CONTABLE_EMPRESA_ANIO] CHECK CONSTRAINT [R_261]"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_Plan_Contable() As Boolean
        If Existe_Tabla("PLAN_CONTABLE") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        ' The key is CUENTA then IDPLANCONTABLE, so an account code such as '101' can appear once
        ' in each plan. WITH NOCHECK skips validating existing rows, which changes nothing on a
        ' table just created; the CHECK CONSTRAINT that follows keeps each foreign key enforced
        ' for later rows. CODIGO_MONEDA uses the user-defined type CODIGO2. The batch needs
        ' M_MONEDA, TIPO_CUENTA, AUDITORIA_TABLA and PLAN_CONTABLE_CABECERA to exist.
        Dim sql As String = "CREATE TABLE [PLAN_CONTABLE]( [IDPLANCONTABLE] [int] NOT NULL,[CUENTA] [varchar](20) NOT NULL,[DESCRIPCION] [varchar](200) NULL,[MONETARIA] [char](1) NULL,[CC_OBLIGATORIO] [char](1) NULL,[AUXILIAR_OBLIGATORIO] [char](1) NULL,[DOCUMENTO_OBLIGATORIO] [char](1) NULL,[CODIGO_FUNCION] [char](6) NULL,[CODIGO_NATURALEZA] [char](6) NULL,[FLAG_ULTIMONIVEL] [char](1) NULL,[FECVEN_OBLIGATORIO] [char](1) NULL,[MONEDA] [char](1) NULL,[CODIGO_MONEDA] [CODIGO2] NULL,[CUENTA_PDT] [varchar](15) NULL,[CUENTA_PADRE] [varchar](15) NULL,[FLAG_AUTOMATICO] [char](1) NULL,[TIPO_CUENTA] [int] NULL,[IDAUDITORIA] [int] NULL,[DEBE_AUTO] [varchar](20) NULL,[HABER_AUTO] [varchar](20) NULL,CONSTRAINT [XPKPLAN_CONTABLE] PRIMARY KEY NONCLUSTERED ( [CUENTA] ASC,[IDPLANCONTABLE] ASC ) ) ON [PRIMARY] ALTER TABLE [PLAN_CONTABLE]  WITH NOCHECK ADD  CONSTRAINT [R_143] FOREIGN KEY([CODIGO_MONEDA]) REFERENCES [M_MONEDA]([codigo_moneda]) ALTER TABLE [PLAN_CONTABLE] CHECK CONSTRAINT [R_143] ALTER TABLE [PLAN_CONTABLE]  WITH NOCHECK ADD  CONSTRAINT [R_144] FOREIGN KEY([TIPO_CUENTA]) REFERENCES [TIPO_CUENTA]([TIPO_CUENTA]) ALTER TABLE [PLAN_CONTABLE] CHECK CONSTRAINT [R_144] ALTER TABLE [PLAN_CONTABLE]  WITH NOCHECK ADD  CONSTRAINT [R_145] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [PLAN_CONTABLE] CHECK CONSTRAINT [R_145] ALTER TABLE [PLAN_CONTABLE]  WITH NOCHECK ADD  CONSTRAINT [R_198] FOREIGN KEY([IDPLANCONTABLE]) REFERENCES [PLAN_CONTABLE_CABECERA]([IDPLANCONTABLE]) ALTER TABLE [PLAN_CONTABLE] CHECK CONSTRAINT [R_198] "
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Funcion_Add_Obtiene_Detalle_Provision() As Boolean
        Return True
    End Function


    ''' <summary>
    ''' The table is created without FECHA and GLOSA; the next two functions add them and need this
    ''' table first. COMPRAS_SOLICITUD_DETALLE_PROFORMA references it through R_376, so this table
    ''' must also come before that one.
    ''' </summary>
    Public Shared Function Tabla_Add_Compras_Proforma_Cabecera() As Boolean
        If Existe_Tabla("COMPRAS_PROFORMA_CABECERA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "CREATE TABLE [COMPRAS_PROFORMA_CABECERA]( [IDPROFORMA] [int] NOT NULL,[NUMERO_PROFORMA] [int] NULL,[IDEMPRESA] [int] NULL,[IDAUDITORIA] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,CONSTRAINT [XPKCOMPRAS_PROFORMA_CABECERA] PRIMARY KEY CLUSTERED ( [IDPROFORMA] ASC ) ) ON [PRIMARY] ALTER TABLE [COMPRAS_PROFORMA_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_374] FOREIGN KEY([IDEMPRESA]) REFERENCES [EMPRESAS]([IDEMPRESA]) ALTER TABLE [COMPRAS_PROFORMA_CABECERA] CHECK CONSTRAINT [R_374] ALTER TABLE [COMPRAS_PROFORMA_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_380] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [COMPRAS_PROFORMA_CABECERA] CHECK CONSTRAINT [R_380] ALTER TABLE [COMPRAS_PROFORMA_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_381] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [COMPRAS_PROFORMA_CABECERA] CHECK CONSTRAINT [R_381]"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Fecha_Compras_Proforma_Cabecera() As Boolean
        If Existe_Campo("FECHA", "COMPRAS_PROFORMA_CABECERA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "alter table COMPRAS_PROFORMA_CABECERA add FECHA datetime"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' GLOSA uses the text type, which SQL Server does not allow in = comparisons or ORDER BY
    ''' without a cast.
    ''' </summary>
    Public Shared Function Campo_Add_Glosa_Compras_Proforma_Cabecera() As Boolean
        If Existe_Campo("GLOSA", "COMPRAS_PROFORMA_CABECERA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "alter table COMPRAS_PROFORMA_CABECERA add GLOSA text"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_Compras_Solicitud_Detalle_Proforma() As Boolean
        If Existe_Tabla("COMPRAS_SOLICITUD_DETALLE_PROFORMA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion)
        ' Each row is keyed by proforma, request and product. R_377 ties the request and product
        ' pair to the composite key of COMPRAS_SOLICITUD_DETALLE, so a pair missing there cannot
        ' be inserted. FLAG and PORCENTAJE are user-defined types that must already exist. Prices
        ' keep eight decimals as decimal(18, 8), while IMPUESTO is numeric(12, 2), so a tax of
        ' 1.23456 is stored as 1.23.
        Dim sql As String = "CREATE TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA]( [IDPROFORMA] [int] NOT NULL,[IDSOLICITUD] [int] NOT NULL,[CODIGO_PRODUCTO] [varchar](20) NOT NULL,[IDPERSONA_PROVEEDOR_SELECCIONADO] [int] NULL,[FLAG_APROBADO] [FLAG] NOT NULL,[PRECIO_SIN_IMPUESTO_APROBADO] [decimal](18, 8) NULL,[PORC_IMPUESTO] [decimal](6, 3) NULL,[IMPUESTO] [numeric](12, 2) NULL,[PRECIO_CON_IMPUESTO_APROBADO] [decimal](18, 8) NULL,[PORC_DESCUENTO] [PORCENTAJE] NULL,[FLAG_INAFECTO] [char](1) NULL,CONSTRAINT [XPKCOMPRAS_SOLICITUD_DETALLE_PROFORMA] PRIMARY KEY CLUSTERED ( [IDPROFORMA] ASC,[IDSOLICITUD] ASC,[CODIGO_PRODUCTO] ASC ) ) ON [PRIMARY] ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA]  WITH CHECK ADD  CONSTRAINT [R_376] FOREIGN KEY([IDPROFORMA]) REFERENCES [COMPRAS_PROFORMA_CABECERA]([IDPROFORMA]) ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA] CHECK CONSTRAINT [R_376] ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA]  WITH CHECK ADD  CONSTRAINT [R_377] FOREIGN KEY([IDSOLICITUD], [CODIGO_PRODUCTO]) REFERENCES [COMPRAS_SOLICITUD_DETALLE]([IDSOLICITUD], [CODIGO_PRODUCTO]) ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA] CHECK CONSTRAINT [R_377] ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA]  WITH CHECK ADD  CONSTRAINT [R_383] FOREIGN KEY([IDPERSONA_PROVEEDOR_SELECCIONADO]) REFERENCES [M_PERSONAS]([IDPERSONA]) ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA] CHECK CONSTRAINT [R_383]"
        Dim Comando As DbCommand = db.GetSqlStringCommand(sql)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
