' Brings an existing SQL Server database up to the schema needed for financing records and
' templates, with one step per method. Each method first calls Existe_Campo or Existe_Tabla and
' returns True at once when that check is above zero. Otherwise it builds a DDL string, runs it
' through a new Enterprise Library SqlDatabase on General.Conexion, and returns the result as a
' Boolean. The methods share only that connection string, so calling one again on an upgraded
' database runs just the check. FINANCIAMIENTO_CABECERA must exist before FINANCIAMIENTO_CUOTAS or
' FINANCIAMIENTO_DETALLE are created, and every table those foreign keys reference must already be
' present.
Imports System
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Utilitarios

Partial Public Class EntityMapper

    ''' <summary>
    ''' Adds a nullable int IDALMACEN to CABECERA_DOCUMENTO when Existe_Campo does not report it;
    ''' rows already in the table hold NULL in the new column.
    ''' </summary>
    Public Shared Function Campo_Add_IdAlmacen_Cabecera_Documento() As Boolean
        ' The arguments go column first, then table; any result above zero counts as present, and
        ' this guard is what lets the method run repeatedly without error.
        If Existe_Campo("IDALMACEN", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table CABECERA_DOCUMENTO add IDALMACEN int"
        ' A fresh SqlDatabase is built on every call, so nothing is cached between these methods.
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            ' CommandTimeout is in seconds; this value is far above the 30-second default, so the
            ' client does not stop a slow ALTER on a large table.
            cmd.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer count, which Visual Basic converts to Boolean
            ' here: any nonzero value gives True and zero gives False.
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            ' Only the message survives, so callers get a plain Exception without the original
            ' SqlException type, error number or stack trace, and must catch Exception around
            ' these calls.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' FLAG_IGV_DIFERIDO is added with no default, so existing CABECERA_DOCUMENTO rows read NULL
    ''' until something sets the flag.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Igv_Diferido_Cabecera_Documento() As Boolean
        If Existe_Campo("FLAG_IGV_DIFERIDO", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table CABECERA_DOCUMENTO add FLAG_IGV_DIFERIDO char(1)"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Creates PLANTILLAS with its primary key and two foreign keys in one batch, or returns True
    ''' if a table of that name exists.
    ''' </summary>
    Public Shared Function Tabla_Add_Plantillas() As Boolean
        ' Only the table name is checked, not its columns or constraints, so an existing
        ' PLANTILLAS of another shape is left as it is.
        If Existe_Tabla("PLANTILLAS") > 0 Then
            Return True
        End If
        ' The fragments are joined with no spaces or semicolons; T-SQL still separates the
        ' statements because each fragment ends at a bracket or parenthesis, so edits must keep
        ' such a boundary or add a space. IDPLANTILLA has no IDENTITY, so inserters supply it.
        ' TEXTIMAGE_ON puts the text column ARCHIVO on PRIMARY. WITH CHECK validates existing
        ' rows, which is trivial on a new empty table. AUDITORIA_TABLA and M_ESTADOS must already
        ' exist.
        Dim sql As String = "CREATE TABLE [PLANTILLAS](" +
                            "	[IDPLANTILLA] [int] NOT NULL," +
                            "	[IDTIPO] [int] NULL," +
                            "	[PLANTILLA] [varchar](100) NULL," +
                            "	[ARCHIVO] [text] NULL," +
                            "	[CODIGO_ESTADO] [char](2) NULL," +
                            "	[IDAUDITORIA] [int] NULL," +
                            "	[FLAG_PREDETERMINADO] [char](1) NULL," +
                            " CONSTRAINT [PK_PLANTILLAS] PRIMARY KEY CLUSTERED " +
                            "(" +
                            "	[IDPLANTILLA] ASC" +
                            ")" +
                            ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]" +
                            "ALTER TABLE [PLANTILLAS]  WITH CHECK ADD  CONSTRAINT [FK_PLANTILLAS_AUDITORIA_TABLA] FOREIGN KEY([IDAUDITORIA])" +
                            "REFERENCES [AUDITORIA_TABLA] ([IDAUDITORIA])" +
                            "ALTER TABLE [PLANTILLAS] CHECK CONSTRAINT [FK_PLANTILLAS_AUDITORIA_TABLA]" +
                            "ALTER TABLE [PLANTILLAS]  WITH CHECK ADD  CONSTRAINT [FK_PLANTILLAS_M_ESTADOS] FOREIGN KEY([CODIGO_ESTADO])" +
                            "REFERENCES [M_ESTADOS] ([CODIGO_ESTADO])" +
                            "ALTER TABLE [PLANTILLAS] CHECK CONSTRAINT [FK_PLANTILLAS_M_ESTADOS]"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            ' The batch runs without an explicit transaction. An error in a later ALTER can leave
            ' the table created without that constraint, and since the guard checks only the name,
            ' a rerun will not add it.
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' TIPO_CUENTA is a one-character column with no default, so existing bank-account rows get
    ''' NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Cuenta_M_Personas_Cuenta_Banco() As Boolean
        If Existe_Campo("TIPO_CUENTA", "M_PERSONAS_CUENTA_BANCO") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table M_PERSONAS_CUENTA_BANCO add TIPO_CUENTA char(1)"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' IDPLANTILLA is a bare int with no foreign key to PLANTILLAS, so the database does not check
    ''' that it names an existing template, and this method does not depend on Tabla_Add_Plantillas
    ''' having run.
    ''' </summary>
    Public Shared Function Campo_Add_IdPlantilla_M_CajaBanco() As Boolean
        If Existe_Campo("IDPLANTILLA", "M_CAJABANCO") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table M_CAJABANCO add IDPLANTILLA int"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' This method and the next two each alter CABECERA_PROVISION on their own, so any subset of
    ''' those three columns may already be present.
    ''' </summary>
    Public Shared Function Campo_Add_Secuencia_Cabecera_Provision() As Boolean
        If Existe_Campo("SECUENCIA", "CABECERA_PROVISION") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table CABECERA_PROVISION add SECUENCIA int"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CHEQUE is an int, so it holds only whole numbers and cannot keep letters or leading zeros.
    ''' </summary>
    Public Shared Function Campo_Add_Cheque_Cabecera_Provision() As Boolean
        If Existe_Campo("CHEQUE", "CABECERA_PROVISION") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table CABECERA_PROVISION add CHEQUE int"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' The default 'N' applies only to later inserts that omit the column; because it is nullable
    ''' and there is no WITH VALUES, SQL Server leaves existing EMPRESAS rows NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Agente_Retencion_Empresas() As Boolean
        If Existe_Campo("FLAG_AGENTE_RETENCION", "EMPRESAS") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table EMPRESAS add FLAG_AGENTE_RETENCION char(1) default 'N'"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Same default rule for DETALLE_CHEQUERA_ITEM: older items read NULL and new ones that omit
    ''' FLAG_FONDO_GARANTIA read 'N', so readers see both.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Fondo_Garantia_Detalle_Chequera_Item() As Boolean
        If Existe_Campo("FLAG_FONDO_GARANTIA", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table DETALLE_CHEQUERA_ITEM add FLAG_FONDO_GARANTIA char(1) default 'N'"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Creates the financing header with eight foreign keys; FINANCIAMIENTO_CUOTAS and
    ''' FINANCIAMIENTO_DETALLE reference it, so this must succeed before
    ''' Tabla_Add_Financiamiento_Cuotas and Tabla_Add_Financiamiento_Detalle.
    ''' </summary>
    Public Shared Function Tabla_Add_Financiamiento_Cabecera() As Boolean
        If Existe_Tabla("FINANCIAMIENTO_CABECERA") > 0 Then
            Return True
        End If
        ' CODIGO_MONEDA uses the user-defined type CODIGO2, which must already exist or the CREATE
        ' fails. EMPRESAS, M_TIPO_PERSONA, proyectos, M_MONEDA, M_PERSONAS, M_ESTADOS,
        ' AUDITORIA_TABLA and CABECERA_VOUCHER must exist with the key columns named.
        ' IDFINANCIAMIENTO has no IDENTITY. TIPO_CAMBIO keeps five decimals, so a rate such as
        ' 3.74512 is stored as given.
        Dim sql As String = "CREATE TABLE [FINANCIAMIENTO_CABECERA](" +
                            "	[IDFINANCIAMIENTO] [int] NOT NULL," +
                            "	[CODIGO_MONEDA] [CODIGO2] NULL," +
                            "	[FECHA] [datetime] NULL," +
                            "	[IDPERSONA] [int] NULL," +
                            "	[GLOSA] [varchar](150) NULL," +
                            "	[CODIGO_ESTADO] [char](2) NULL," +
                            "	[IDAUDITORIA] [int] NULL," +
                            "	[TIPO_CAMBIO] [decimal](12, 5) NULL," +
                            "	[IDVOUCHER] [int] NULL," +
                            "	[IDEMPRESA] [int] NULL," +
                            "	[TIPO_PERSONA] [int] NULL," +
                            "	[IDPROYECTO] [int] NULL," +
                            "	[TOTAL] [decimal](18, 2) NULL," +
                            "	[RETENCION] [decimal](18, 2) NULL," +
                            "	[FLAG_RETENCION] [char](1) NULL," +
                            " CONSTRAINT [XPKFINANCIAMIENTO_CABECERA] PRIMARY KEY CLUSTERED " +
                            "(" +
                            "	[IDFINANCIAMIENTO] ASC" +
                            ")" +
                            ") ON [PRIMARY]" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [FK_FINANCIAMIENTO_CABECERA_EMPRESAS] FOREIGN KEY([IDEMPRESA])" +
                            "REFERENCES [EMPRESAS] ([IDEMPRESA])" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [FK_FINANCIAMIENTO_CABECERA_EMPRESAS]" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [FK_FINANCIAMIENTO_CABECERA_M_TIPO_PERSONA] FOREIGN KEY([TIPO_PERSONA])" +
                            "REFERENCES [M_TIPO_PERSONA] ([TIPO_PERSONA])" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [FK_FINANCIAMIENTO_CABECERA_M_TIPO_PERSONA]" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [FK_FINANCIAMIENTO_CABECERA_proyectos] FOREIGN KEY([IDPROYECTO])" +
                            "REFERENCES [proyectos] ([idproyecto])" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [FK_FINANCIAMIENTO_CABECERA_proyectos]" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_470] FOREIGN KEY([CODIGO_MONEDA])" +
                            "REFERENCES [M_MONEDA] ([codigo_moneda])" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [R_470]" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_471] FOREIGN KEY([IDPERSONA])" +
                            "REFERENCES [M_PERSONAS] ([IDPERSONA])" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [R_471]" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_478] FOREIGN KEY([CODIGO_ESTADO])" +
                            "REFERENCES [M_ESTADOS] ([CODIGO_ESTADO])" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [R_478]" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_479] FOREIGN KEY([IDAUDITORIA])" +
                            "REFERENCES [AUDITORIA_TABLA] ([IDAUDITORIA])" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [R_479]" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_485] FOREIGN KEY([IDVOUCHER])" +
                            "REFERENCES [CABECERA_VOUCHER] ([IDVOUCHER])" +
                            "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [R_485]"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Creates the instalment table keyed on (IDFINANCIAMIENTO, CUOTA): one financing can hold
    ''' cuotas 1, 2 and 3, but inserting cuota 2 twice for the same financing breaks the primary
    ''' key.
    ''' </summary>
    Public Shared Function Tabla_Add_Financiamiento_Cuotas() As Boolean
        If Existe_Tabla("FINANCIAMIENTO_CUOTAS") > 0 Then
            Return True
        End If
        ' R_472 ties each instalment to an existing FINANCIAMIENTO_CABECERA row, so the header
        ' must be inserted first. With no ON DELETE rule, the header cannot be deleted while
        ' instalments remain. R_477 checks IDPROVISION against CABECERA_PROVISION, though NULL is
        ' accepted. IMPORTE as decimal(12,2) allows at most ten integer digits.
        Dim sql As String = "CREATE TABLE [FINANCIAMIENTO_CUOTAS](" +
                            "	[IDFINANCIAMIENTO] [int] NOT NULL," +
                            "	[CUOTA] [int] NOT NULL," +
                            "	[FECHA_EMISION] [datetime] NULL," +
                            "	[FECHA_VENCE] [datetime] NULL," +
                            "	[DOCUMENTO] [varchar](20) NULL," +
                            "	[IMPORTE] [decimal](12, 2) NULL," +
                            "	[IDPROVISION] [int] NULL," +
                            " CONSTRAINT [XPKFINANCIAMIENTO_CUOTAS] PRIMARY KEY CLUSTERED " +
                            "(" +
                            "	[IDFINANCIAMIENTO] ASC," +
                            "	[CUOTA] ASC" +
                            ")" +
                            ") ON [PRIMARY]" +
                            "ALTER TABLE [FINANCIAMIENTO_CUOTAS]  WITH CHECK ADD  CONSTRAINT [R_472] FOREIGN KEY([IDFINANCIAMIENTO])" +
                            "REFERENCES [FINANCIAMIENTO_CABECERA] ([IDFINANCIAMIENTO])" +
                            "ALTER TABLE [FINANCIAMIENTO_CUOTAS] CHECK CONSTRAINT [R_472]" +
                            "ALTER TABLE [FINANCIAMIENTO_CUOTAS]  WITH CHECK ADD  CONSTRAINT [R_477] FOREIGN KEY([IDPROVISION])" +
                            "REFERENCES [CABECERA_PROVISION] ([IDPROVISION])" +
                            "ALTER TABLE [FINANCIAMIENTO_CUOTAS] CHECK CONSTRAINT [R_477]"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Creates the financing detail lines, keyed on (IDFINANCIAMIENTO, SECUENCIA). SECUENCIA
    ''' numbers lines within one financing, and the same number may appear under different
    ''' financings.
    ''' </summary>
    Public Shared Function Tabla_Add_Financiamiento_Detalle() As Boolean
        If Existe_Tabla("FINANCIAMIENTO_DETALLE") > 0 Then
            Return True
        End If
        ' This needs the CODIGO2 and CODIGO3 types and the tables CONCEPTO_CONTABLE, M_PARTIDAS,
        ' M_TIPO_PERSONA, FINANCIAMIENTO_CABECERA, CABECERA_PROVISION, CABECERA_DOCUMENTO,
        ' DOCUMENTOS, M_MONEDA and M_PERSONAS. IDPROVISION and IDTRANSACCION are both nullable, so
        ' a line may point to a provision, a document, both or neither. No constraint relates the
        ' _SOLES and _DOLARES pairs to each other or to TIPO_CAMBIO, so the writing code must keep
        ' them consistent.
        Dim sql As String = "CREATE TABLE [FINANCIAMIENTO_DETALLE](" +
                            "	[IDFINANCIAMIENTO] [int] NOT NULL," +
                            "	[IDPROVISION] [int] NULL," +
                            "	[IDTRANSACCION] [int] NULL," +
                            "	[IMPORTE] [decimal](12, 2) NULL," +
                            "	[TIPO_CAMBIO] [decimal](12, 5) NULL," +
                            "	[SECUENCIA] [int] NOT NULL," +
                            "	[CODIGO_DOCUMENTO] [CODIGO3] NULL," +
                            "	[TOTAL_SOLES] [decimal](18, 2) NULL," +
                            "	[TOTAL_DOLARES] [decimal](18, 2) NULL," +
                            "	[RETENCION_SOLES] [decimal](18, 2) NULL," +
                            "	[RETENCION_DOLARES] [decimal](18, 2) NULL," +
                            "	[DH] [char](1) NULL," +
                            "	[FECHA_EMISION] [datetime] NULL," +
                            "	[CUENTA] [varchar](20) NULL," +
                            "	[CENTRO_COSTO] [varchar](6) NULL," +
                            "	[GLOSA] [varchar](150) NULL," +
                            "	[DOCUMENTO] [varchar](30) NULL," +
                            "	[CODIGO_MONEDA] [CODIGO2] NULL," +
                            "	[IDPERSONA] [int] NULL," +
                            "	[ANALITICO] [varchar](30) NULL," +
                            "	[TIPO_PERSONA] [int] NULL," +
                            "	[PARTIDA] [varchar](30) NULL," +
                            "	[CODIGO_CONCEPTO] [int] NULL," +
                            "	[NO_REGISTRADO] [char](1) NULL," +
                            "	[DTC] [decimal](18, 2) NULL," +
                            " CONSTRAINT [XPKFINANCIAMIENTO_DETALLE] PRIMARY KEY CLUSTERED " +
                            "(" +
                            "	[IDFINANCIAMIENTO] ASC," +
                            "	[SECUENCIA] ASC" +
                            ")" +
                            ") ON [PRIMARY]" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [FK_FINANCIAMIENTO_DETALLE_CONCEPTO_CONTABLE] FOREIGN KEY([CODIGO_CONCEPTO])" +
                            "REFERENCES [CONCEPTO_CONTABLE] ([CODIGO_CONCEPTO])" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [FK_FINANCIAMIENTO_DETALLE_CONCEPTO_CONTABLE]" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [FK_FINANCIAMIENTO_DETALLE_M_PARTIDAS] FOREIGN KEY([PARTIDA])" +
                            "REFERENCES [M_PARTIDAS] ([PARTIDA])" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [FK_FINANCIAMIENTO_DETALLE_M_PARTIDAS]" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [FK_FINANCIAMIENTO_DETALLE_M_TIPO_PERSONA] FOREIGN KEY([TIPO_PERSONA])" +
                            "REFERENCES [M_TIPO_PERSONA] ([TIPO_PERSONA])" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [FK_FINANCIAMIENTO_DETALLE_M_TIPO_PERSONA]" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_473] FOREIGN KEY([IDFINANCIAMIENTO])" +
                            "REFERENCES [FINANCIAMIENTO_CABECERA] ([IDFINANCIAMIENTO])" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [R_473]" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_474] FOREIGN KEY([IDPROVISION])" +
                            "REFERENCES [CABECERA_PROVISION] ([IDPROVISION])" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [R_474]" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_475] FOREIGN KEY([IDTRANSACCION])" +
                            "REFERENCES [CABECERA_DOCUMENTO] ([IDTRANSACCION])" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [R_475]" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_482] FOREIGN KEY([CODIGO_DOCUMENTO])" +
                            "REFERENCES [DOCUMENTOS] ([CODIGO_DOCUMENTO])" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [R_482]" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_483] FOREIGN KEY([CODIGO_MONEDA])" +
                            "REFERENCES [M_MONEDA] ([codigo_moneda])" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [R_483]" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_484] FOREIGN KEY([IDPERSONA])" +
                            "REFERENCES [M_PERSONAS] ([IDPERSONA])" +
                            "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [R_484]"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' IDFINANCIAMIENTO is added to CABECERA_VOUCHER without a foreign key. FINANCIAMIENTO_CABECERA
    ''' already points to vouchers through IDVOUCHER, and nothing in the schema keeps this
    ''' back-reference in step with that link.
    ''' </summary>
    Public Shared Function Campo_Add_IdFinanciamiento_Cabecera_Voucher() As Boolean
        If Existe_Campo("IDFINANCIAMIENTO", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table CABECERA_VOUCHER add IDFINANCIAMIENTO int"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Also a bare int with no constraint, so it can be added before or after the financing tables
    ''' exist.
    ''' </summary>
    Public Shared Function Campo_Add_IdFinanciamiento_Movimiento_Provision() As Boolean
        If Existe_Campo("IDFINANCIAMIENTO", "MOVIMIENTO_PROVISION") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table MOVIMIENTO_PROVISION add IDFINANCIAMIENTO int"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' This column links a provision to a financing, and it is separate from the IDPROVISION
    ''' columns in FINANCIAMIENTO_CUOTAS and FINANCIAMIENTO_DETALLE, which link the other way.
    ''' </summary>
    Public Shared Function Campo_Add_IdFinanciamiento_Cabecera_Provision() As Boolean
        If Existe_Campo("IDFINANCIAMIENTO", "CABECERA_PROVISION") > 0 Then
            Return True
        End If
        Dim sql As String = "alter table CABECERA_PROVISION add IDFINANCIAMIENTO int"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates PLAN_CONTABLE_TIPOANEXO, whose IDTIPOANEXO key has no IDENTITY and must be supplied
    ''' by the inserter.
    ''' </summary>
    Public Shared Function Tabla_Add_Plan_Contable_TipoAnexo() As Boolean
        If Existe_Tabla("PLAN_CONTABLE_TIPOANEXO") > 0 Then
            Return True
        End If
        ' SQL Server constraint names must be unique within a schema, so R_459X and R_460X must
        ' not already belong to another table or the batch fails after the CREATE.
        Dim sql As String = "CREATE TABLE [PLAN_CONTABLE_TIPOANEXO](" +
                            "	[IDTIPOANEXO] [int] NOT NULL," +
                            "	[TIPOANEXO] [varchar](100) NULL," +
                            "	[ABREVIADO] [varchar](30) NULL," +
                            "	[CODIGO_ESTADO] [char](2) NULL," +
                            "	[IDAUDITORIA] [int] NULL," +
                            " CONSTRAINT [XPKPLAN_CONTABLE_TIPOANEXO] PRIMARY KEY CLUSTERED " +
                            "(" +
                            "	[IDTIPOANEXO] ASC" +
                            ")" +
                            ") ON [PRIMARY]" +
                            "ALTER TABLE [PLAN_CONTABLE_TIPOANEXO]  WITH CHECK ADD  CONSTRAINT [R_459X] FOREIGN KEY([CODIGO_ESTADO])" +
                            "REFERENCES [M_ESTADOS] ([CODIGO_ESTADO])" +
                            "ALTER TABLE [PLAN_CONTABLE_TIPOANEXO] CHECK CONSTRAINT [R_459X]" +
                            "ALTER TABLE [PLAN_CONTABLE_TIPOANEXO]  WITH CHECK ADD  CONSTRAINT [R_460X] FOREIGN KEY([IDAUDITORIA])" +
                            "REFERENCES [AUDITORIA_TABLA] ([IDAUDITORIA])" +
                            "ALTER TABLE [PLAN_CONTABLE_TIPOANEXO] CHECK CONSTRAINT [R_460X]"
        Dim DB As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
