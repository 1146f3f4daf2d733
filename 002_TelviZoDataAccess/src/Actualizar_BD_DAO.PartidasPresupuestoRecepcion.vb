' Creates budget-item, accounting-concept, project, reception-document and budget tables in a SQL
' Server database, and adds two flag columns to M_PARAMETROS, each only when it is missing. Every
' method takes the same path: it probes with Existe_Tabla or Existe_Campo and returns True at once
' on a positive result. Otherwise it builds one T-SQL batch of CREATE TABLE plus ALTER TABLE
' constraint statements and runs it through an Enterprise Library SqlDatabase built from the
' shared Conexion member. The foreign keys set the call order: M_PARTIDAS before
' M_PARTIDAS_CONTABLE, DOCUMENTOS_RECEPCION_DETALLE and PRESUPUESTO_DETALLE; CONCEPTO_CONTABLE
' before CONCEPTO_CONTABLE_PLAN_CUENTA and DOCUMENTOS_RECEPCION_DETALLE; proyectos before
' PRESUPUESTO_CABECERA, which comes before PRESUPUESTO_DETALLE.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities


Partial Public Class Actualizar_BD_DAO


#Region "Sucursales"

    ''' <summary>
    ''' Creates the budget-item master as a tree: PARTIDA_PADRE points back into the same table, so
    ''' a top-level item has a NULL parent and any child must name an item that already exists.
    ''' NIVEL, INGRESO_EGRESO and the audit columns use alias types (NUMERO_ENTERO, FLAG, USUARIO,
    ''' MAQUINA), which must already be defined in the database or CREATE TABLE fails.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Partidas() As Boolean
        ' The check looks only at the table name, so the constraints below are added only on the
        ' run that actually creates the table; a rerun never revisits them.
        If Existe_Tabla("M_PARTIDAS") > 0 Then Return True
        Dim MiSqlCommand As System.Data.Common.DbCommand
        ' Both foreign keys here are declared without names, so SQL Server generates their names.
        ' M_ESTADOS must exist first, or the ALTER fails after the CREATE has already succeeded.
        Dim Sql As String = "" & _
     "CREATE TABLE [M_PARTIDAS](" & _
 "[PARTIDA] [varchar](30) NOT NULL," & _
 "[PARTIDA_NOMBRE] [varchar](100) NULL," & _
 "[PARTIDA_PADRE] [varchar](30) NULL," & _
 "[NIVEL] [NUMERO_ENTERO] NULL," & _
 "[INGRESO_EGRESO] [FLAG] NULL," & _
 "[CODIGO_ESTADO] [char](2) NULL," & _
 "[USUARIO_CREACION] [USUARIO] NULL," & _
 "[MAQUINA_CREACION] [MAQUINA] NULL," & _
 "[FECHA_CREACION] [datetime] NULL," & _
 "[USUARIO_ACTUALIZA] [USUARIO] NULL," & _
 "[MAQUINA_ACTUALIZA] [MAQUINA] NULL," & _
 "[FECHA_ACTUALIZA] [datetime] NULL," & _
 "[FLAG_SUBCONTRATO] [char](1) NULL," & _
" PRIMARY KEY NONCLUSTERED" & _
"(" & _
 "[PARTIDA] ASC" & _
")" & _
") ON [PRIMARY]" & _
" ALTER TABLE [M_PARTIDAS]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO])" & _
"REFERENCES [M_ESTADOS]([CODIGO_ESTADO])" & _
" ALTER TABLE [M_PARTIDAS]  WITH CHECK ADD FOREIGN KEY([PARTIDA_PADRE])" & _
"REFERENCES [M_PARTIDAS]([PARTIDA])"

        ' Conexion is handed to the SqlDatabase constructor as its connection string; a fresh
        ' SqlDatabase and command are built on every call, and nothing is cached between methods.
        Dim MiSqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        MiSqlCommand = MiSqlDatabase.GetSqlStringCommand(Sql)

        Try
            ' CommandTimeout is in seconds, so this value lets the batch run effectively without a
            ' client-side limit.
            MiSqlCommand.CommandTimeout = 100000000
            ' ADO.NET reports -1 rows for statements other than INSERT, UPDATE and DELETE, so a
            ' batch of pure DDL that completes gives -1, and -1 <> 0 returns True; a failing
            ' statement raises instead of returning False.
            Return (MiSqlDatabase.ExecuteNonQuery(MiSqlCommand) <> 0)

        Catch ex As Exception
            ' Callers receive a plain Exception holding only the message text; the original
            ' exception type, such as SqlException, and its error number are not passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Links a budget item to accounts: the key (PARTIDA, IDPLANCONTABLE, CUENTA) lets one item map
    ''' to several accounts and plans. Only PARTIDA is bound by a foreign key, so IDPLANCONTABLE and
    ''' CUENTA are not checked against any table here.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Partidas_Contable() As Boolean
        If Existe_Tabla("M_PARTIDAS_CONTABLE") > 0 Then Return True
        Dim MiSqlCommand As System.Data.Common.DbCommand
        ' Depends on M_PARTIDAS; if Tabla_Add_M_Partidas has not run yet, the REFERENCES clause
        ' fails.
        Dim Sql As String = "" & _
 "CREATE TABLE [M_PARTIDAS_CONTABLE](" & _
"[PARTIDA] [varchar](30) NOT NULL," & _
"[IDPLANCONTABLE] [int] NOT NULL," & _
"[CUENTA] [varchar](20) NOT NULL," & _
" PRIMARY KEY NONCLUSTERED" & _
"(" & _
"[PARTIDA] ASC," & _
"[IDPLANCONTABLE] ASC," & _
"[CUENTA] ASC" & _
")" & _
") ON [PRIMARY]" & _
" ALTER TABLE [M_PARTIDAS_CONTABLE]  WITH CHECK ADD FOREIGN KEY([PARTIDA])" & _
"REFERENCES [M_PARTIDAS]([PARTIDA])"

        Dim MiSqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        MiSqlCommand = MiSqlDatabase.GetSqlStringCommand(Sql)

        Try
            MiSqlCommand.CommandTimeout = 100000000
            Return (MiSqlDatabase.ExecuteNonQuery(MiSqlCommand) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the accounting-concept catalogue keyed by an int CODIGO_CONCEPTO supplied by the
    ''' caller, since no IDENTITY is declared. Rows may carry a CODIGO_ESTADO that must exist in
    ''' M_ESTADOS, or NULL.
    ''' </summary>
    Public Shared Function Tabla_Add_Concepto_Contable() As Boolean
        If Existe_Tabla("CONCEPTO_CONTABLE") > 0 Then Return True
        Dim MiSqlCommand As System.Data.Common.DbCommand
        ' Named constraints are added WITH CHECK and then explicitly enabled by CHECK CONSTRAINT;
        ' on a table that was just created there are no rows to validate, so both statements
        ' succeed as long as M_ESTADOS exists.
        Dim Sql As String = "" & _
"CREATE TABLE [CONCEPTO_CONTABLE](" & _
"[CODIGO_CONCEPTO] [int] NOT NULL," & _
"[DESCRIPCION] [varchar](100) NULL," & _
"[CODIGO_ESTADO] [char](2) NULL," & _
" CONSTRAINT [XPKCONCEPTO_CONTABLE] PRIMARY KEY NONCLUSTERED" & _
"(" & _
"[CODIGO_CONCEPTO] ASC" & _
")" & _
") ON [PRIMARY]" & _
" ALTER TABLE [CONCEPTO_CONTABLE]  WITH CHECK ADD  CONSTRAINT [R_56] FOREIGN KEY([CODIGO_ESTADO])" & _
"REFERENCES [M_ESTADOS]([CODIGO_ESTADO])" & _
" ALTER TABLE [CONCEPTO_CONTABLE] CHECK CONSTRAINT [R_56]"

        Dim MiSqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        MiSqlCommand = MiSqlDatabase.GetSqlStringCommand(Sql)

        Try
            MiSqlCommand.CommandTimeout = 100000000
            Return (MiSqlDatabase.ExecuteNonQuery(MiSqlCommand) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Maps a concept to accounts per year and company; the four-column key allows, for example,
    ''' concept 10 to map to two accounts in one year for the same company, but never the same
    ''' account twice.
    ''' </summary>
    Public Shared Function Tabla_Add_Concepto_Contable_Plan_Cuenta() As Boolean
        If Existe_Tabla("CONCEPTO_CONTABLE_PLAN_CUENTA") > 0 Then Return True
        Dim MiSqlCommand As System.Data.Common.DbCommand
        ' Requires CONCEPTO_CONTABLE (R_54) and M_EMPRESAS (R_55) to exist before this batch runs.
        Dim Sql As String = "" & _
"CREATE TABLE [CONCEPTO_CONTABLE_PLAN_CUENTA](" & _
"[CODIGO_CONCEPTO] [int] NOT NULL," & _
"[ANIO] [int] NOT NULL," & _
"[CUENTA] [varchar](20) NOT NULL," & _
"[CODIGO_EMPRESA] [char](2) NOT NULL," & _
" CONSTRAINT [XPKCONCEPTO_CONTABLE_PLAN_CUENTA] PRIMARY KEY NONCLUSTERED" & _
"(" & _
"[CODIGO_CONCEPTO] ASC," & _
"[ANIO] ASC," & _
"[CUENTA] ASC," & _
"[CODIGO_EMPRESA] ASC" & _
")" & _
") ON [PRIMARY]" & _
" ALTER TABLE [CONCEPTO_CONTABLE_PLAN_CUENTA]  WITH CHECK ADD  CONSTRAINT [R_54] FOREIGN KEY([CODIGO_CONCEPTO])" & _
"REFERENCES [CONCEPTO_CONTABLE]([CODIGO_CONCEPTO])" & _
" ALTER TABLE [CONCEPTO_CONTABLE_PLAN_CUENTA] CHECK CONSTRAINT [R_54]" & _
" ALTER TABLE [CONCEPTO_CONTABLE_PLAN_CUENTA]  WITH CHECK ADD  CONSTRAINT [R_55] FOREIGN KEY([CODIGO_EMPRESA])" & _
"REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA])" & _
" ALTER TABLE [CONCEPTO_CONTABLE_PLAN_CUENTA] CHECK CONSTRAINT [R_55]"

        Dim MiSqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        MiSqlCommand = MiSqlDatabase.GetSqlStringCommand(Sql)

        Try
            MiSqlCommand.CommandTimeout = 100000000
            Return (MiSqlDatabase.ExecuteNonQuery(MiSqlCommand) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the project table with no foreign keys, so it can be created in any order;
    ''' idproyecto has no IDENTITY, so inserts must supply it. idproyecto_padre and
    ''' idproyecto_maestro are plain ints that the database does not check.
    ''' </summary>
    Public Shared Function Tabla_Add_Proyectos() As Boolean
        If Existe_Tabla("proyectos") > 0 Then Return True
        Dim MiSqlCommand As System.Data.Common.DbCommand
        ' TEXTIMAGE_ON places the text columns mapa and obs on the PRIMARY filegroup alongside the
        ' rows.
        Dim Sql As String = "" & _
"CREATE TABLE [proyectos](" & _
"[idproyecto] [int] NOT NULL," & _
"[codigo_empresa] [varchar](2) NULL," & _
"[proyecto] [varchar](150) NULL," & _
"[idproyecto_padre] [int] NULL," & _
"[idproyecto_maestro] [int] NULL," & _
"[direccion] [varchar](450) NULL," & _
"[mapa] [text] NULL," & _
"[obs] [text] NULL," & _
"[vigente] [bit] NULL," & _
"[borrado] [bit] NULL," & _
 "CONSTRAINT [PK_proyectos] PRIMARY KEY CLUSTERED" & _
"(" & _
"[idproyecto] ASC" & _
")" & _
") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

        Dim MiSqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        MiSqlCommand = MiSqlDatabase.GetSqlStringCommand(Sql)

        Try
            MiSqlCommand.CommandTimeout = 100000000
            Return (MiSqlDatabase.ExecuteNonQuery(MiSqlCommand) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Creates the reception-document header keyed by (CODIGO_EMPRESA, CODIGO_RECEPCION), so
    ''' reception numbers only need to be unique within a company. Most amounts are stored twice, in
    ''' soles and dollar columns, each decimal(12,2), whose largest value is 9,999,999,999.99.
    ''' </summary>
    Public Shared Function Tabla_Add_Documentos_Recepcion_Cabecera() As Boolean
        If Existe_Tabla("DOCUMENTOS_RECEPCION_CABECERA") > 0 Then Return True
        Dim MiSqlCommand As System.Data.Common.DbCommand
        ' TIPO_CAMBIO is decimal(6,4), so exchange rates up to 99.9999 fit. IDPROYECTO and PARTIDA
        ' carry no foreign key here, while company, document type, currency and payment form do
        ' (R_57, R_59, R_60, R_61), so M_EMPRESAS, DOCUMENTOS, M_MONEDA and M_FORMAPAGO must exist
        ' first.
        Dim Sql As String = "" & _
"CREATE TABLE [DOCUMENTOS_RECEPCION_CABECERA](" & _
"[CODIGO_EMPRESA] [CODIGO2] NOT NULL," & _
"[CODIGO_RECEPCION] [int] NOT NULL," & _
"[TIPO_AUXILIAR] [varchar](20) NULL," & _
"[CODIGO_AUXILIAR] [varchar](20) NULL," & _
"[CODIGO_DOCUMENTO] [CODIGO3] NULL," & _
"[DOCUMENTO] [varchar](30) NULL," & _
"[FECHA_EMISION] [datetime] NULL," & _
"[FECHA_VENCIMIENTO] [datetime] NULL," & _
"[FECHA_RECEPCION] [datetime] NULL," & _
"[FECHA_CANCELACION] [datetime] NULL," & _
"[FECHA_PROGRAMACION] [datetime] NULL," & _
"[GLOSA] [varchar](100) NULL," & _
"[TIPO_CAMBIO] [decimal](6, 4) NULL," & _
"[CODIGO_DOCUMENTO_REF] [char](3) NULL," & _
"[NUMERO_DOCUMENTO_REF] [varchar](20) NULL," & _
"[MOTIVO_ANULACION] [char](2) NULL," & _
"[FECHA_ANULACION] [datetime] NULL," & _
"[TIENE_DETRACCION] [char](1) NULL," & _
"[PORCENTAJE_DETRACCION] [decimal](6, 3) NULL," & _
"[DETRACCION_SOLES] [decimal](12, 2) NULL," & _
"[DETRACCION_DOLARES] [decimal](12, 2) NULL," & _
"[COMPROBANTE_DETRACCION] [varchar](30) NULL," & _
"[TIPO_CAMBIO_DETRACCION] [decimal](6, 3) NULL," & _
"[VALOR_VENTA_SOLES] [decimal](12, 2) NULL," & _
"[VALOR_VENTA_DOLARES] [decimal](12, 2) NULL," & _
"[IMP_RENTA_SOLES] [decimal](12, 2) NULL," & _
"[IMP_RENTA_DOLARES] [decimal](12, 2) NULL," & _
"[PORCENTAJE_IGV] [decimal](7, 4) NULL," & _
"[PORCENTAJE_DESCUENTO] [decimal](7, 4) NULL," & _
"[PORCENTAJE_GASTO_FINANCIERO] [decimal](7, 4) NULL," & _
"[IGV_SOLES] [decimal](12, 2) NULL," & _
"[IGV_DOLARES] [decimal](12, 2) NULL," & _
"[RETENCION_IGV_SOLES] [decimal](12, 2) NULL," & _
"[RETENCION_IGV_DOLARES] [decimal](12, 2) NULL," & _
"[DESCUENTO_SOLES] [decimal](12, 2) NULL," & _
"[DESCUENTO_DOLARES] [decimal](12, 2) NULL," & _
"[NO_AFECTO_SOLES] [decimal](12, 2) NULL," & _
"[NO_AFECTO_DOLARES] [decimal](12, 2) NULL," & _
"[SENCICO_SOLES] [decimal](12, 2) NULL," & _
"[SENCICO_DOLARES] [decimal](12, 2) NULL," & _
"[PORCENTAJE_FONDO_GARANTIA] [decimal](6, 2) NULL," & _
"[FONDO_GARANTIA_SOLES] [decimal](12, 2) NULL," & _
"[FONDO_GARANTIA_DOLARES] [decimal](12, 2) NULL," & _
"[TOTAL_SOLES] [decimal](12, 2) NULL," & _
"[TOTAL_DOLARES] [decimal](12, 2) NULL," & _
"[IMPORTE_GASTO_FINANCIERO_SOLES] [decimal](12, 2) NULL," & _
"[IMPORTE_GASTO_FINANCIERO_DOLARES] [decimal](12, 2) NULL," & _
"[A_CUENTA_SOLES] [decimal](12, 2) NULL," & _
"[A_CUENTA_DOLARES] [decimal](12, 2) NULL," & _
"[A_CUENTAA] [decimal](12, 2) NULL," & _
"[IMPRESO] [char](1) NULL," & _
"[APLICAR_RETENCION] [char](1) NULL," & _
"[CALCULO_MANUAL] [char](1) NULL," & _
"[OBSERVACION] [varchar](255) NULL," & _
"[FLAG_CANCELADO] [char](1) NULL," & _
"[FLAG_PROGRAMADO] [char](1) NULL," & _
"[CODIGO_MONEDA] [CODIGO2] NULL," & _
"[IDPROYECTO] [int] NULL," & _
"[CODIGO_FORPAG] [CODIGO3] NULL," & _
"[TOTAL_A] [decimal](12, 2) NULL," & _
"[FLAG_ANULADO] [FLAG] NULL," & _
"[FLAG_PROCESADO] [FLAG] NULL," & _
"[IDAUDITORIA] [int] NULL," & _
"[CODIGO_ESTADO] [char](2) NULL," & _
"[PARTIDA] [varchar](30) NULL," & _
"[PORC_RENTA] [decimal](6, 2) NULL," & _
"[FLAG_FONDO_GARANTIA] [char](1) NULL," & _
 "CONSTRAINT [PK_DOCUMENTOS_RECEPCION_CABECERA] PRIMARY KEY CLUSTERED" & _
"(" & _
"[CODIGO_EMPRESA] ASC," & _
"[CODIGO_RECEPCION] ASC" & _
")" & _
") ON [PRIMARY]" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_57] FOREIGN KEY([CODIGO_EMPRESA])" & _
"REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA])" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA] CHECK CONSTRAINT [R_57]" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_59] FOREIGN KEY([CODIGO_DOCUMENTO])" & _
"REFERENCES [DOCUMENTOS]([CODIGO_DOCUMENTO])" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA] CHECK CONSTRAINT [R_59]" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_60] FOREIGN KEY([CODIGO_MONEDA])" & _
"REFERENCES [M_MONEDA]([codigo_moneda])" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA] CHECK CONSTRAINT [R_60]" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_61] FOREIGN KEY([CODIGO_FORPAG])" & _
"REFERENCES [M_FORMAPAGO]([CODIGO_FORPAG])" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA] CHECK CONSTRAINT [R_61]"

        Dim MiSqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        MiSqlCommand = MiSqlDatabase.GetSqlStringCommand(Sql)

        Try
            MiSqlCommand.CommandTimeout = 100000000
            Return (MiSqlDatabase.ExecuteNonQuery(MiSqlCommand) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates reception-document lines keyed by (CODIGO_RECEPCION, SECUENCIA, CODIGO_EMPRESA),
    ''' where SECUENCIA numbers the lines inside one reception. No constraint in this batch ties a
    ''' line to a DOCUMENTOS_RECEPCION_CABECERA row.
    ''' </summary>
    Public Shared Function Tabla_Add_Documentos_Recepcion_Detalle() As Boolean
        If Existe_Tabla("DOCUMENTOS_RECEPCION_DETALLE") > 0 Then Return True
        Dim MiSqlCommand As System.Data.Common.DbCommand
        ' Unit prices keep four decimals (decimal(18,4)) while line amounts keep three
        ' (decimal(12,3)). In R_66, SQL Server skips a composite foreign-key check when any of its
        ' columns is NULL, so a line with a NULL CENTRO_COSTO is accepted. CONCEPTO_CONTABLE,
        ' M_CENTRO_COSTO and M_PARTIDAS must exist before this runs.
        Dim Sql As String = "" & _
"CREATE TABLE [DOCUMENTOS_RECEPCION_DETALLE](" & _
"[CODIGO_RECEPCION] [int] NOT NULL," & _
"[SECUENCIA] [int] NOT NULL," & _
"[DH] [char](1) NULL," & _
"[GLOSA] [varchar](255) NULL," & _
"[CODIGO_CONTRATO] [int] NULL," & _
"[NUMERO_VALORIZACION] [int] NULL," & _
"[UNIDAD_MEDIDA] [char](2) NULL," & _
"[TIPO_COMPRA_CONTABLE] [int] NULL," & _
"[PORCENTAJE_DESCUENTO] [decimal](6, 3) NULL," & _
"[CANTIDAD] [decimal](12, 3) NULL," & _
"[PU_SOLES] [decimal](18, 4) NULL," & _
"[PU_DOLARES] [decimal](18, 4) NULL," & _
"[IMPORTE_SOLES] [decimal](12, 3) NULL," & _
"[IMPORTE_DOLARES] [decimal](12, 3) NULL," & _
"[NO_AFECTO_SOLES] [decimal](12, 2) NULL," & _
"[NO_AFECTO_DOLARES] [decimal](12, 2) NULL," & _
"[DESCUENTO_SOLES] [decimal](12, 2) NULL," & _
"[DESCUENTO_DOLARES] [decimal](12, 2) NULL," & _
"[FLETE_SOLES] [decimal](14, 3) NULL," & _
"[FLETE_DOLARES] [decimal](14, 3) NULL," & _
"[AFECTO_SENCICO] [char](1) NULL," & _
"[INAFECTO_IGV] [char](1) NULL," & _
"[ES_DESCUENTO] [char](1) NULL," & _
"[CENTRO_COSTO] [char](6) NULL," & _
"[FECHA_CREACION] [datetime] NULL," & _
"[CODIGO_EMPRESA] [CODIGO2] NOT NULL," & _
"[TIPO_CALCULO] [char](1) NULL," & _
"[DETALLE_IMPUESTO] [decimal](18, 2) NULL," & _
"[DETALLE_TOTAL] [decimal](18, 2) NULL," & _
"[CODIGO_CONCEPTO] [int] NULL," & _
" [PARTIDA] [varchar](30) NULL," & _
" CONSTRAINT [PK_DOCUMENTOS_RECEPCION_DETALLE] PRIMARY KEY CLUSTERED" & _
"(" & _
"[CODIGO_RECEPCION] ASC," & _
"[SECUENCIA] ASC," & _
"[CODIGO_EMPRESA] ASC" & _
")" & _
") ON [PRIMARY]" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE]  WITH CHECK ADD  CONSTRAINT [FK_DOCUMENTOS_RECEPCION_DETALLE_DOCUMENTOS_RECEPCION_DETALLE] FOREIGN KEY([CODIGO_RECEPCION], [SECUENCIA], [CODIGO_EMPRESA])" & _
"REFERENCES [DOCUMENTOS_RECEPCION_DETALLE]([CODIGO_RECEPCION], [SECUENCIA], [CODIGO_EMPRESA])" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE] CHECK CONSTRAINT [FK_DOCUMENTOS_RECEPCION_DETALLE_DOCUMENTOS_RECEPCION_DETALLE]" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_65] FOREIGN KEY([CODIGO_CONCEPTO])" & _
"REFERENCES [CONCEPTO_CONTABLE]([CODIGO_CONCEPTO])" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE] CHECK CONSTRAINT [R_65]" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_66] FOREIGN KEY([CODIGO_EMPRESA], [CENTRO_COSTO])" & _
"REFERENCES [M_CENTRO_COSTO]([CODIGO_EMPRESA], [CENTRO_COSTO])" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE] CHECK CONSTRAINT [R_66]" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_67] FOREIGN KEY([PARTIDA])" & _
"REFERENCES [M_PARTIDAS]([PARTIDA])" & _
" ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE] CHECK CONSTRAINT [R_67]"

        Dim MiSqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        MiSqlCommand = MiSqlDatabase.GetSqlStringCommand(Sql)

        Try
            MiSqlCommand.CommandTimeout = 100000000
            Return (MiSqlDatabase.ExecuteNonQuery(MiSqlCommand) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the budget header keyed by (CODIGO_PRESUPUESTO, CODIGO_EMPRESA, CODIGO_PROYECTO).
    ''' VERSION is NOT NULL but outside the key, so a header row holds one version number at a time.
    ''' </summary>
    Public Shared Function Tabla_Add_Presupuesto_Cabecera() As Boolean
        If Existe_Tabla("PRESUPUESTO_CABECERA") > 0 Then Return True
        Dim MiSqlCommand As System.Data.Common.DbCommand
        ' CODIGO_PROYECTO references proyectos.idproyecto, so Tabla_Add_Proyectos must run first;
        ' M_EMPRESAS, M_MONEDA and M_ESTADOS are also required. Three of the four foreign keys are
        ' unnamed and get generated names.
        Dim Sql As String = "" & _
"CREATE TABLE [PRESUPUESTO_CABECERA](" & _
"[CODIGO_PRESUPUESTO] [NUMERO_ENTERO] NOT NULL," & _
"[CODIGO_EMPRESA] [CODIGO2] NOT NULL," & _
"[CODIGO_PROYECTO] [int] NOT NULL," & _
"[CODIGO_MONEDA] [char](2) NULL," & _
"[CODIGO_ESTADO] [char](2) NULL," & _
"[ANIO_INICIO] [NUMERO_ENTERO] NULL," & _
"[MES_INICIO] [NUMERO_ENTERO] NULL," & _
"[MES_DURACION] [NUMERO_ENTERO] NULL," & _
"[VERSION] [NUMERO_ENTERO] NOT NULL," & _
"[USUARIO_CREACION] [USUARIO] NULL," & _
"[MAQUINA_CREACION] [MAQUINA] NULL," & _
"[FECHA_CREACION] [datetime] NULL," & _
"[USUARIO_ACTUALIZA] [USUARIO] NULL," & _
"[MAQUINA_ACTUALIZA] [MAQUINA] NULL," & _
"[FECHA_ACTUALIZA] [datetime] NULL," & _
" PRIMARY KEY NONCLUSTERED" & _
"(" & _
"[CODIGO_PRESUPUESTO] ASC," & _
"[CODIGO_EMPRESA] ASC," & _
"[CODIGO_PROYECTO] ASC" & _
")" & _
") ON [PRIMARY]" & _
" ALTER TABLE [PRESUPUESTO_CABECERA]  WITH CHECK ADD FOREIGN KEY([CODIGO_EMPRESA])" & _
"REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA])" & _
" ALTER TABLE [PRESUPUESTO_CABECERA]  WITH CHECK ADD FOREIGN KEY([CODIGO_MONEDA])" & _
"REFERENCES [M_MONEDA]([codigo_moneda])" & _
" ALTER TABLE [PRESUPUESTO_CABECERA]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO])" & _
"REFERENCES [M_ESTADOS]([CODIGO_ESTADO])" & _
" ALTER TABLE [PRESUPUESTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [FK__PRESUPUESTO_CABE__409F433A] FOREIGN KEY([CODIGO_PROYECTO])" & _
"REFERENCES [proyectos]([idproyecto])" & _
" ALTER TABLE [PRESUPUESTO_CABECERA] CHECK CONSTRAINT [FK__PRESUPUESTO_CABE__409F433A]"

        Dim MiSqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        MiSqlCommand = MiSqlDatabase.GetSqlStringCommand(Sql)

        Try
            MiSqlCommand.CommandTimeout = 100000000
            Return (MiSqlDatabase.ExecuteNonQuery(MiSqlCommand) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Stores one IMPORTE per budget item per month per version. For example, budget 1, company
    ''' '01', project 5, version 2, year 2020, month 3, item 'A.01' can appear once, and the same
    ''' key with month 4 is a separate row.
    ''' </summary>
    Public Shared Function Tabla_Add_Presupuesto_Detalle() As Boolean
        If Existe_Tabla("PRESUPUESTO_DETALLE") > 0 Then Return True
        Dim MiSqlCommand As System.Data.Common.DbCommand
        ' The foreign key to PRESUPUESTO_CABECERA uses only the three header key columns, not
        ' VERSION, so a detail row's VERSION is not checked against the header's. M_PARTIDAS and
        ' PRESUPUESTO_CABECERA must exist before this batch.
        Dim Sql As String = "" & _
"CREATE TABLE [PRESUPUESTO_DETALLE](" & _
"[CODIGO_PRESUPUESTO] [NUMERO_ENTERO] NOT NULL," & _
"[CODIGO_EMPRESA] [CODIGO2] NOT NULL," & _
"[CODIGO_PROYECTO] [int] NOT NULL," & _
"[VERSION] [NUMERO_ENTERO] NOT NULL," & _
"[ANIO] [NUMERO_ENTERO] NOT NULL," & _
"[MES] [NUMERO_ENTERO] NOT NULL," & _
"[PARTIDA] [varchar](30) NOT NULL," & _
"[IMPORTE] [decimal](18, 2) NULL," & _
"[USUARIO_CREACION] [USUARIO] NULL," & _
"[MAQUINA_CREACION] [MAQUINA] NULL," & _
"[FECHA_CREACION] [datetime] NULL," & _
"[USUARIO_ACTUALIZA] [USUARIO] NULL," & _
"[MAQUINA_ACTUALIZA] [MAQUINA] NULL," & _
"[FECHA_ACTUALIZA] [datetime] NULL," & _
" CONSTRAINT [PK__PRESUPUESTO_DETA__3621B4C7] PRIMARY KEY NONCLUSTERED" & _
"(" & _
"[CODIGO_PRESUPUESTO] ASC," & _
"[CODIGO_EMPRESA] ASC," & _
"[CODIGO_PROYECTO] ASC," & _
"[VERSION] ASC," & _
"[ANIO] ASC," & _
"[MES] ASC," & _
"[PARTIDA] ASC" & _
")" & _
") ON [PRIMARY]" & _
" ALTER TABLE [PRESUPUESTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [FK__PRESUPUES__PARTI__437BAFE5] FOREIGN KEY([PARTIDA])" & _
"REFERENCES [M_PARTIDAS]([PARTIDA])" & _
" ALTER TABLE [PRESUPUESTO_DETALLE] CHECK CONSTRAINT [FK__PRESUPUES__PARTI__437BAFE5]" & _
" ALTER TABLE [PRESUPUESTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [FK__PRESUPUESTO_DETA__42878BAC] FOREIGN KEY([CODIGO_PRESUPUESTO], [CODIGO_EMPRESA], [CODIGO_PROYECTO])" & _
"REFERENCES [PRESUPUESTO_CABECERA]([CODIGO_PRESUPUESTO], [CODIGO_EMPRESA], [CODIGO_PROYECTO])" & _
" ALTER TABLE [PRESUPUESTO_DETALLE] CHECK CONSTRAINT [FK__PRESUPUESTO_DETA__42878BAC]"

        Dim MiSqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        MiSqlCommand = MiSqlDatabase.GetSqlStringCommand(Sql)

        Try
            MiSqlCommand.CommandTimeout = 100000000
            Return (MiSqlDatabase.ExecuteNonQuery(MiSqlCommand) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Existe_Campo takes the column name first and the table name second; a positive result skips
    ''' the ALTER, so calling this again is harmless.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Requiere_Proyecto_M_Parametros() As Boolean
        If Existe_Campo("FLAG_REQUIERE_PROYECTO", "M_PARAMETROS") > 0 Then Return True
        Dim MiSqlCommand As System.Data.Common.DbCommand
        ' The column is nullable and the DEFAULT has no WITH VALUES, so rows already in
        ' M_PARAMETROS get NULL, while later inserts that omit the column get 'N'.
        Dim Sql As String = "" & _
           "alter table M_PARAMETROS add FLAG_REQUIERE_PROYECTO char(1) default 'N'"

        Dim MiSqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        MiSqlCommand = MiSqlDatabase.GetSqlStringCommand(Sql)

        Try
            MiSqlCommand.CommandTimeout = 100000000
            Return (MiSqlDatabase.ExecuteNonQuery(MiSqlCommand) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the column added above, for a second M_PARAMETROS flag; the two methods do
    ''' not depend on each other and may run in either order.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Mostrar_Fondo_Garantia_M_Parametros() As Boolean
        If Existe_Campo("FLAG_MOSTRAR_FONDO_GARANTIA", "M_PARAMETROS") > 0 Then Return True
        Dim MiSqlCommand As System.Data.Common.DbCommand
        ' As with the column added above, existing rows read NULL rather than 'N' after this runs,
        ' so readers of this flag must treat NULL the same way they treat the default.
        Dim Sql As String = "" & _
           "alter table M_PARAMETROS add FLAG_MOSTRAR_FONDO_GARANTIA char(1) default 'N'"

        Dim MiSqlDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        MiSqlCommand = MiSqlDatabase.GetSqlStringCommand(Sql)

        Try
            MiSqlCommand.CommandTimeout = 100000000
            Return (MiSqlDatabase.ExecuteNonQuery(MiSqlCommand) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
