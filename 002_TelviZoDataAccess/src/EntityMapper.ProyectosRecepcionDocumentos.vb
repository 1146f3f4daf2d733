' Brings a SQL Server database up to the schema this data layer expects, with one step per table
' or column. Each shared function first asks Existe_Tabla or Existe_Campo whether its object is
' already there, and returns True at once if so. Otherwise it runs a fixed DDL batch through an
' Enterprise Library SqlDatabase built from General.Conexion. Several batches add foreign keys to
' tables created by other steps, so order matters: Tabla_Add_Proyectos must run before
' Tabla_Add_Presupuesto_Cabecera and Tabla_Add_Documentos_Recepcion_Programacion, and
' Tabla_Add_Presupuesto_Cabecera must run before Tabla_Add_Presupuesto_Detalle. A step returns
' True both when its object already existed and when it was just created, so callers cannot tell
' these apart.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Utilitarios
Imports System.Data

Partial Public Class EntityMapper


    ''' <summary>
    ''' Creates the projects table keyed on idproyecto; the budget and payment-schedule tables point
    ''' foreign keys at it.
    ''' </summary>
    Public Shared Function Tabla_Add_Proyectos() As Boolean
        ' A positive result means the table is already present. Returning here lets the step be
        ' called repeatedly, since CREATE TABLE on an existing name would raise an error.
        If Existe_Tabla("proyectos") > 0 Then
            Return True
        End If
        Dim sSQL As String
        ' idproyecto is NOT NULL and has no IDENTITY, so every insert must supply its own id.
        ' idproyecto_padre and idproyecto_maestro are plain ints with no foreign key, so the
        ' database does not check them against existing projects.
        sSQL = "CREATE TABLE [proyectos]( [idproyecto] [int] NOT NULL,[codigo_empresa] [varchar](2) NULL,[proyecto] [varchar](150) NULL,[idproyecto_padre] [int] NULL,[idproyecto_maestro] [int] NULL,[direccion] [varchar](450) NULL,[mapa] [text] NULL,[obs] [text] NULL,[vigente] [bit] NULL,[borrado] [bit] NULL,CONSTRAINT [PK_proyectos] PRIMARY KEY CLUSTERED ( [idproyecto] ASC ) ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

        ' A fresh SqlDatabase is built on each call from the shared connection string. Enterprise
        ' Library opens and closes the connection around ExecuteNonQuery, so nothing stays open
        ' between steps.
        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = baseDatos.GetSqlStringCommand(sSQL)

        Try
            ' CommandTimeout is in seconds, so 100000000 is about 1157 days, which in practice
            ' removes the client-side timeout for the DDL.
            cmd.CommandTimeout = 100000000
            ' For CREATE and ALTER statements ADO.NET reports -1 rows affected, so -1 <> 0 yields
            ' True when the batch succeeds; the value is not a row count.
            Dim rpta As Boolean = baseDatos.ExecuteNonQuery(cmd) <> 0
            Return rpta
        Catch ex As Exception
            ' Only the message is carried over. Callers receive a plain Exception, so they cannot
            ' catch SqlException or read its error number, and the original stack trace is not
            ' attached.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the receipt header table, keyed by company plus receipt code, with paired soles and
    ''' dollar amount columns.
    ''' </summary>
    Public Shared Function Tabla_Add_Documentos_Recepcion_Cabecera() As Boolean
        If Existe_Tabla("DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If

        Dim sSQL As String
        ' The batch relies on the user-defined types CODIGO2, CODIGO3 and FLAG and on foreign keys
        ' to M_EMPRESAS, DOCUMENTOS, M_MONEDA and M_FORMAPAGO. Those types and tables must exist
        ' before this step, or the command throws. IDPROYECTO has no foreign key here, so it is
        ' not checked against proyectos.
        sSQL = "CREATE TABLE [DOCUMENTOS_RECEPCION_CABECERA]( [CODIGO_EMPRESA] [CODIGO2] NOT NULL,[CODIGO_RECEPCION] [int] NOT NULL,[TIPO_AUXILIAR] [varchar](20) NULL,[CODIGO_AUXILIAR] [varchar](20) NULL,[CODIGO_DOCUMENTO] [CODIGO3] NULL,[DOCUMENTO] [varchar](30) NULL,[FECHA_EMISION] [datetime] NULL,[FECHA_VENCIMIENTO] [datetime] NULL,[FECHA_RECEPCION] [datetime] NULL,[FECHA_CANCELACION] [datetime] NULL,[FECHA_PROGRAMACION] [datetime] NULL,[GLOSA] [varchar](100) NULL,[TIPO_CAMBIO] [decimal](6, 4) NULL,[CODIGO_DOCUMENTO_REF] [char](3) NULL,[NUMERO_DOCUMENTO_REF] [varchar](20) NULL,[MOTIVO_ANULACION] [char](2) NULL,[FECHA_ANULACION] [datetime] NULL,[TIENE_DETRACCION] [char](1) NULL,[PORCENTAJE_DETRACCION] [decimal](6, 3) NULL,[DETRACCION_SOLES] [decimal](12, 2) NULL,[DETRACCION_DOLARES] [decimal](12, 2) NULL,[COMPROBANTE_DETRACCION] [varchar](30) NULL,[TIPO_CAMBIO_DETRACCION] [decimal](6, 3) NULL,[VALOR_VENTA_SOLES] [decimal](12, 2) NULL,[VALOR_VENTA_DOLARES] [decimal](12, 2) NULL,[IMP_RENTA_SOLES] [decimal](12, 2) NULL,[IMP_RENTA_DOLARES] [decimal](12, 2) NULL,[PORCENTAJE_IGV] [decimal](7, 4) NULL,[PORCENTAJE_DESCUENTO] [decimal](7, 4) NULL,[PORCENTAJE_GASTO_FINANCIERO] [decimal](7, 4) NULL,[IGV_SOLES] [decimal](12, 2) NULL,[IGV_DOLARES] [decimal](12, 2) NULL,[RETENCION_IGV_SOLES] [decimal](12, 2) NULL,[RETENCION_IGV_DOLARES] [decimal](12, 2) NULL,[DESCUENTO_SOLES] [decimal](12, 2) NULL,[DESCUENTO_DOLARES] [decimal](12, 2) NULL,[NO_AFECTO_SOLES] [decimal](12, 2) NULL,[NO_AFECTO_DOLARES] [decimal](12, 2) NULL,[SENCICO_SOLES] [decimal](12, 2) NULL,[SENCICO_DOLARES] [decimal](12, 2) NULL,[PORCENTAJE_FONDO_GARANTIA] [decimal](6, 2) NULL,[FONDO_GARANTIA_SOLES] [decimal](12, 2) NULL,[FONDO_GARANTIA_DOLARES] [decimal](12, 2) NULL,[TOTAL_SOLES] [decimal](12, 2) NULL,[TOTAL_DOLARES] [decimal](12, 2) NULL,[IMPORTE_GASTO_FINANCIERO_SOLES] [decimal](12, 2) NULL,[IMPORTE_GASTO_FINANCIERO_DOLARES] [decimal](12, 2) NULL,[A_CUENTA_SOLES] [decimal](12, 2) NULL,[A_CUENTA_DOLARES] [decimal](12, 2) NULL,[A_CUENTAA] [decimal](12, 2) NULL,[IMPRESO] [char](1) NULL,[APLICAR_RETENCION] [char](1) NULL,[CALCULO_MANUAL] [char](1) NULL,[OBSERVACION] [varchar](255) NULL,[FLAG_CANCELADO] [char](1) NULL,[FLAG_PROGRAMADO] [char](1) NULL,[CODIGO_MONEDA] [CODIGO2] NULL,[IDPROYECTO] [int] NULL,[CODIGO_FORPAG] [CODIGO3] NULL,[TOTAL_A] [decimal](12, 2) NULL,[FLAG_ANULADO] [FLAG] NULL,[FLAG_PROCESADO] [FLAG] NULL,[IDAUDITORIA] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,[PARTIDA] [varchar](30) NULL,[PORC_RENTA] [decimal](6, 2) NULL,[FLAG_FONDO_GARANTIA] [char](1) NULL,CONSTRAINT [PK_DOCUMENTOS_RECEPCION_CABECERA] PRIMARY KEY CLUSTERED ( [CODIGO_EMPRESA] ASC,[CODIGO_RECEPCION] ASC ) ) ON [PRIMARY] ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_57] FOREIGN KEY([CODIGO_EMPRESA]) REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA]) ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA] CHECK CONSTRAINT [R_57] ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_59] FOREIGN KEY([CODIGO_DOCUMENTO]) REFERENCES [DOCUMENTOS]([CODIGO_DOCUMENTO]) ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA] CHECK CONSTRAINT [R_59] ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_60] FOREIGN KEY([CODIGO_MONEDA]) REFERENCES [M_MONEDA]([codigo_moneda]) ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA] CHECK CONSTRAINT [R_60] ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_61] FOREIGN KEY([CODIGO_FORPAG]) REFERENCES [M_FORMAPAGO]([CODIGO_FORPAG]) ALTER TABLE [DOCUMENTOS_RECEPCION_CABECERA] CHECK CONSTRAINT [R_61]"

        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = baseDatos.GetSqlStringCommand(sSQL)

        Try
            ' Same pattern as the projects step: the timeout is effectively unlimited, and a
            ' successful DDL batch returns True through the -1 row count.
            cmd.CommandTimeout = 100000000
            Dim rpta As Boolean = baseDatos.ExecuteNonQuery(cmd) <> 0
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the receipt line table, keyed by receipt code, line sequence and company.
    ''' </summary>
    Public Shared Function Tabla_Add_Documentos_Recepcion_Detalle() As Boolean
        If Existe_Tabla("DOCUMENTOS_RECEPCION_DETALLE") > 0 Then
            Return True
        End If
        Dim sSQL As String
        ' The key holds the same CODIGO_RECEPCION and CODIGO_EMPRESA pair as the header's key, but
        ' no foreign key to DOCUMENTOS_RECEPCION_CABECERA is declared, so code that writes lines
        ' must keep them matched to an existing header. CENTRO_COSTO is checked together with
        ' CODIGO_EMPRESA against M_CENTRO_COSTO, so a line's cost centre must belong to the line's
        ' company; when CENTRO_COSTO is NULL the pair is not checked. CONCEPTO_CONTABLE,
        ' M_CENTRO_COSTO and M_PARTIDAS must already exist.
        sSQL = "CREATE TABLE [DOCUMENTOS_RECEPCION_DETALLE]( [CODIGO_RECEPCION] [int] NOT NULL,[SECUENCIA] [int] NOT NULL,[DH] [char](1) NULL,[GLOSA] [varchar](255) NULL,[CODIGO_CONTRATO] [int] NULL,[NUMERO_VALORIZACION] [int] NULL,[UNIDAD_MEDIDA] [char](2) NULL,[TIPO_COMPRA_CONTABLE] [int] NULL,[PORCENTAJE_DESCUENTO] [decimal](6, 3) NULL,[CANTIDAD] [decimal](12, 3) NULL,[PU_SOLES] [decimal](18, 4) NULL,[PU_DOLARES] [decimal](18, 4) NULL,[IMPORTE_SOLES] [decimal](12, 3) NULL,[IMPORTE_DOLARES] [decimal](12, 3) NULL,[NO_AFECTO_SOLES] [decimal](12, 2) NULL,[NO_AFECTO_DOLARES] [decimal](12, 2) NULL,[DESCUENTO_SOLES] [decimal](12, 2) NULL,[DESCUENTO_DOLARES] [decimal](12, 2) NULL,[FLETE_SOLES] [decimal](14, 3) NULL,[FLETE_DOLARES] [decimal](14, 3) NULL,[AFECTO_SENCICO] [char](1) NULL,[INAFECTO_IGV] [char](1) NULL,[ES_DESCUENTO] [char](1) NULL,[CENTRO_COSTO] [char](6) NULL,[FECHA_CREACION] [datetime] NULL,[CODIGO_EMPRESA] [CODIGO2] NOT NULL,[TIPO_CALCULO] [char](1) NULL,[DETALLE_IMPUESTO] [decimal](18, 2) NULL,[DETALLE_TOTAL] [decimal](18, 2) NULL,[CODIGO_CONCEPTO] [int] NULL,[PARTIDA] [varchar](30) NULL,CONSTRAINT [PK_DOCUMENTOS_RECEPCION_DETALLE] PRIMARY KEY CLUSTERED ( [CODIGO_RECEPCION] ASC,[SECUENCIA] ASC,[CODIGO_EMPRESA] ASC ) ) ON [PRIMARY] ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE]  WITH CHECK ADD  CONSTRAINT [FK_DOCUMENTOS_RECEPCION_DETALLE_DOCUMENTOS_RECEPCION_DETALLE] FOREIGN KEY([CODIGO_RECEPCION], [SECUENCIA], [CODIGO_EMPRESA]) REFERENCES [DOCUMENTOS_RECEPCION_DETALLE]([CODIGO_RECEPCION], [SECUENCIA], [CODIGO_EMPRESA]) ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE] CHECK CONSTRAINT [FK_DOCUMENTOS_RECEPCION_DETALLE_DOCUMENTOS_RECEPCION_DETALLE] ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_65] FOREIGN KEY([CODIGO_CONCEPTO]) REFERENCES [CONCEPTO_CONTABLE]([CODIGO_CONCEPTO]) ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE] CHECK CONSTRAINT [R_65] ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_66] FOREIGN KEY([CODIGO_EMPRESA], [CENTRO_COSTO]) REFERENCES [M_CENTRO_COSTO]([CODIGO_EMPRESA], [CENTRO_COSTO]) ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE] CHECK CONSTRAINT [R_66] ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_67] FOREIGN KEY([PARTIDA]) REFERENCES [M_PARTIDAS]([PARTIDA]) ALTER TABLE [DOCUMENTOS_RECEPCION_DETALLE] CHECK CONSTRAINT [R_67]"

        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = baseDatos.GetSqlStringCommand(sSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Boolean = baseDatos.ExecuteNonQuery(cmd) <> 0
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the budget header, keyed by budget code, company and project.
    ''' </summary>
    Public Shared Function Tabla_Add_Presupuesto_Cabecera() As Boolean
        If Existe_Tabla("PRESUPUESTO_CABECERA") > 0 Then
            Return True
        End If
        Dim sSQL As String
        ' CODIGO_PROYECTO must match proyectos.idproyecto, which is why this step needs
        ' Tabla_Add_Proyectos first; M_EMPRESAS, M_MONEDA and M_ESTADOS, and the types
        ' NUMERO_ENTERO, CODIGO2, USUARIO and MAQUINA, must also exist. VERSION is NOT NULL but
        ' not part of the key, so a header row holds a single VERSION value for its budget,
        ' company and project. Three of the foreign keys have no name in the text, so SQL Server
        ' generates names for them.
        sSQL = "CREATE TABLE [PRESUPUESTO_CABECERA]( [CODIGO_PRESUPUESTO] [NUMERO_ENTERO] NOT NULL,[CODIGO_EMPRESA] [CODIGO2] NOT NULL,[CODIGO_PROYECTO] [int] NOT NULL,[CODIGO_MONEDA] [char](2) NULL,[CODIGO_ESTADO] [char](2) NULL,[ANIO_INICIO] [NUMERO_ENTERO] NULL,[MES_INICIO] [NUMERO_ENTERO] NULL,[MES_DURACION] [NUMERO_ENTERO] NULL,[VERSION] [NUMERO_ENTERO] NOT NULL,[USUARIO_CREACION] [USUARIO] NULL,[MAQUINA_CREACION] [MAQUINA] NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_ACTUALIZA] [USUARIO] NULL,[MAQUINA_ACTUALIZA] [MAQUINA] NULL,[FECHA_ACTUALIZA] [datetime] NULL,PRIMARY KEY NONCLUSTERED ( [CODIGO_PRESUPUESTO] ASC,[CODIGO_EMPRESA] ASC,[CODIGO_PROYECTO] ASC ) ) ON [PRIMARY] ALTER TABLE [PRESUPUESTO_CABECERA]  WITH CHECK ADD FOREIGN KEY([CODIGO_EMPRESA]) REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA]) ALTER TABLE [PRESUPUESTO_CABECERA]  WITH CHECK ADD FOREIGN KEY([CODIGO_MONEDA]) REFERENCES [M_MONEDA]([codigo_moneda]) ALTER TABLE [PRESUPUESTO_CABECERA]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [PRESUPUESTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [FK__PRESUPUESTO_CABE__409F433A] FOREIGN KEY([CODIGO_PROYECTO]) REFERENCES [proyectos]([idproyecto]) ALTER TABLE [PRESUPUESTO_CABECERA] CHECK CONSTRAINT [FK__PRESUPUESTO_CABE__409F433A]"
        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = baseDatos.GetSqlStringCommand(sSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Boolean = baseDatos.ExecuteNonQuery(cmd) <> 0
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the budget lines: one amount per budget item, year and month of a budget version.
    ''' </summary>
    Public Shared Function Tabla_Add_Presupuesto_Detalle() As Boolean
        If Existe_Tabla("PRESUPUESTO_DETALLE") > 0 Then
            Return True
        End If

        Dim sSQL As String
        ' The key adds VERSION, ANIO, MES and PARTIDA to the header's three key columns. A given
        ' PARTIDA can therefore appear once per month, for example twelve rows for a twelve-month
        ' budget, and again under each VERSION. The foreign key to PRESUPUESTO_CABECERA uses only
        ' the three header key columns, not VERSION, so lines from several versions attach to the
        ' same header row. PRESUPUESTO_CABECERA and M_PARTIDAS must exist before this step.
        sSQL = "CREATE TABLE [PRESUPUESTO_DETALLE]( [CODIGO_PRESUPUESTO] [NUMERO_ENTERO] NOT NULL,[CODIGO_EMPRESA] [CODIGO2] NOT NULL,[CODIGO_PROYECTO] [int] NOT NULL,[VERSION] [NUMERO_ENTERO] NOT NULL,[ANIO] [NUMERO_ENTERO] NOT NULL,[MES] [NUMERO_ENTERO] NOT NULL,[PARTIDA] [varchar](30) NOT NULL,[IMPORTE] [decimal](18, 2) NULL,[USUARIO_CREACION] [USUARIO] NULL,[MAQUINA_CREACION] [MAQUINA] NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_ACTUALIZA] [USUARIO] NULL,[MAQUINA_ACTUALIZA] [MAQUINA] NULL,[FECHA_ACTUALIZA] [datetime] NULL,CONSTRAINT [PK__PRESUPUESTO_DETA__3621B4C7] PRIMARY KEY NONCLUSTERED ( [CODIGO_PRESUPUESTO] ASC,[CODIGO_EMPRESA] ASC,[CODIGO_PROYECTO] ASC,[VERSION] ASC,[ANIO] ASC,[MES] ASC,[PARTIDA] ASC ) ) ON [PRIMARY] ALTER TABLE [PRESUPUESTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [FK__PRESUPUES__PARTI__437BAFE5] FOREIGN KEY([PARTIDA]) REFERENCES [M_PARTIDAS]([PARTIDA]) ALTER TABLE [PRESUPUESTO_DETALLE] CHECK CONSTRAINT [FK__PRESUPUES__PARTI__437BAFE5] ALTER TABLE [PRESUPUESTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [FK__PRESUPUESTO_DETA__42878BAC] FOREIGN KEY([CODIGO_PRESUPUESTO], [CODIGO_EMPRESA], [CODIGO_PROYECTO]) REFERENCES [PRESUPUESTO_CABECERA]([CODIGO_PRESUPUESTO], [CODIGO_EMPRESA], [CODIGO_PROYECTO]) ALTER TABLE [PRESUPUESTO_DETALLE] CHECK CONSTRAINT [FK__PRESUPUESTO_DETA__42878BAC]"

        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = baseDatos.GetSqlStringCommand(sSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Boolean = baseDatos.ExecuteNonQuery(cmd) <> 0
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds the FLAG_REQUIERE_PROYECTO switch to M_PARAMETROS when Existe_Campo finds no such
    ''' column on that table.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Requiere_Proyecto_M_Parametros() As Boolean
        If Existe_Campo("FLAG_REQUIERE_PROYECTO", "M_PARAMETROS") > 0 Then
            Return True
        End If
        ' In SQL Server, adding a nullable column with a DEFAULT leaves existing rows NULL; only
        ' rows inserted later get 'N'. Code reading this flag on older rows must therefore handle
        ' NULL.
        Dim sSQL As String = "alter table M_PARAMETROS add FLAG_REQUIERE_PROYECTO char(1) default 'N'"
        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = baseDatos.GetSqlStringCommand(sSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Boolean = baseDatos.ExecuteNonQuery(cmd) <> 0
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds FLAG_MOSTRAR_FONDO_GARANTIA to M_PARAMETROS. As with the other M_PARAMETROS flags,
    ''' existing rows read NULL rather than 'N' after the column is added.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Mostrar_Fondo_Garantia_M_Parametros() As Boolean
        If Existe_Campo("FLAG_MOSTRAR_FONDO_GARANTIA", "M_PARAMETROS") > 0 Then
            Return True
        End If
        Dim sSQL As String = "alter table M_PARAMETROS add FLAG_MOSTRAR_FONDO_GARANTIA char(1) default 'N'"
        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = baseDatos.GetSqlStringCommand(sSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Boolean = baseDatos.ExecuteNonQuery(cmd) <> 0
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds FLAG_UTILIZAR_PARTIDA to M_PARAMETROS, following the same existence check and default
    ''' rule.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Utilizar_Partida_M_Parametros() As Boolean
        If Existe_Campo("FLAG_UTILIZAR_PARTIDA", "M_PARAMETROS") > 0 Then
            Return True
        End If
        Dim sSQL As String = "alter table M_PARAMETROS add FLAG_UTILIZAR_PARTIDA char(1) default 'N'"
        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = baseDatos.GetSqlStringCommand(sSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Boolean = baseDatos.ExecuteNonQuery(cmd) <> 0
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds FLAG_UTILIZAR_CONCEPTO to M_PARAMETROS; rows that existed before the change hold NULL
    ''' until they are updated.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Utilizar_Concepto_M_Parametros() As Boolean
        If Existe_Campo("FLAG_UTILIZAR_CONCEPTO", "M_PARAMETROS") > 0 Then
            Return True
        End If
        Dim sSQL As String = "alter table M_PARAMETROS add FLAG_UTILIZAR_CONCEPTO char(1) default 'N'"
        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = baseDatos.GetSqlStringCommand(sSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Boolean = baseDatos.ExecuteNonQuery(cmd) <> 0
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds CODIGO_RECEPCION to CABECERA_PROVISION with no foreign key, so the database does not
    ''' check it against DOCUMENTOS_RECEPCION_CABECERA. That header's key is company plus receipt
    ''' code, so this column identifies a header only together with a company value.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Recepcion_Cabecera_Provision() As Boolean
        If Existe_Campo("CODIGO_RECEPCION", "CABECERA_PROVISION") > 0 Then
            Return True
        End If
        Dim sSQL As String = "alter table CABECERA_PROVISION add CODIGO_RECEPCION int"
        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = baseDatos.GetSqlStringCommand(sSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Boolean = baseDatos.ExecuteNonQuery(cmd) <> 0
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds PORC_RENTA with the same decimal(6,2) type as the receipt header's PORC_RENTA. Four
    ''' integer digits and two decimals allow values up to 9999.99, for example 8.00.
    ''' </summary>
    Public Shared Function Campo_Add_Porc_Renta_Cabecera_Provision() As Boolean
        If Existe_Campo("PORC_RENTA", "CABECERA_PROVISION") > 0 Then
            Return True
        End If
        Dim sSQL As String = "alter table CABECERA_PROVISION add PORC_RENTA decimal(6,2)"
        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = baseDatos.GetSqlStringCommand(sSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Boolean = baseDatos.ExecuteNonQuery(cmd) <> 0
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds FLAG_MOSTRAR_IMAGEN to M_PARAMETRO_PUNTOVENTA with a default of 'S', unlike the 'N'
    ''' defaults above. Existing rows still get NULL; only new rows receive 'S'.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Mostrar_Imagen_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("FLAG_MOSTRAR_IMAGEN", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        Dim sSQL As String = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_MOSTRAR_IMAGEN char(1) default 'S'"
        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = baseDatos.GetSqlStringCommand(sSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Boolean = baseDatos.ExecuteNonQuery(cmd) <> 0
            Return rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Creates the payment-schedule table, keyed only by CODIGO_PROGRAMACION.
    ''' </summary>
    Public Shared Function Tabla_Add_Documentos_Recepcion_Programacion() As Boolean
        If Existe_Tabla("DOCUMENTOS_RECEPCION_PROGRAMACION") > 0 Then
            Return True
        End If
        Dim sSQL As String
        ' CODIGO_PROGRAMACION has no IDENTITY and the table has no company column, so schedule
        ' codes must be supplied by the caller and unique across all companies. IDPROYECTO must
        ' exist in proyectos and CODIGO_ESTADO in M_ESTADOS, so Tabla_Add_Proyectos and the
        ' M_ESTADOS table must come first; FLAG_APROBADO needs the FLAG type.
        sSQL = "CREATE TABLE [DOCUMENTOS_RECEPCION_PROGRAMACION]( [CODIGO_PROGRAMACION] [int] NOT NULL,[FECHA_PAGO] [datetime] NULL,[FECHA_ENTREGA] [datetime] NULL,[IDPROYECTO] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,[FLAG_APROBADO] [FLAG] NULL,[USUARIO_APROBADO] [varchar](30) NULL,CONSTRAINT [XPKDOCUMENTOS_RECEPCION_PROGRAMACION] PRIMARY KEY NONCLUSTERED ( [CODIGO_PROGRAMACION] ASC ) ) ON [PRIMARY] ALTER TABLE [DOCUMENTOS_RECEPCION_PROGRAMACION]  WITH CHECK ADD  CONSTRAINT [R_69] FOREIGN KEY([IDPROYECTO]) REFERENCES [proyectos]([idproyecto]) ALTER TABLE [DOCUMENTOS_RECEPCION_PROGRAMACION] CHECK CONSTRAINT [R_69] ALTER TABLE [DOCUMENTOS_RECEPCION_PROGRAMACION]  WITH CHECK ADD  CONSTRAINT [R_72] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [DOCUMENTOS_RECEPCION_PROGRAMACION] CHECK CONSTRAINT [R_72] "

        Dim baseDatos As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = baseDatos.GetSqlStringCommand(sSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim rpta As Boolean = baseDatos.ExecuteNonQuery(cmd) <> 0
            Return rpta
        Catch ex As Exception
            ' As in every step, a failed batch, for example one whose referenced table or type is
            ' missing, reaches the caller as a plain Exception carrying only the SQL Server
            ' message.
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
