' Brings a SQL Server schema up to date by adding missing nullable columns to existing tables,
' creating the COMERCIAL_PARAMETROS and M_PRECIOS tables, and seeding one row in documentos. Each
' public shared function first asks an existence helper about its target. When the helper returns
' a value above zero, the function returns True without touching the database; otherwise it opens
' an Enterprise Library SqlDatabase on General.Conexion and runs one fixed SQL batch. The
' functions share only that connection string and do not depend on one another. Repeated calls are
' harmless once an upgrade has been applied.
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports Utilitarios
Imports TelviZo.BusinessEntities
Imports System.Data.SqlTypes

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class EntityMapper

#Region "Modificaciones 2020"
    ''' <summary>
    ''' Idempotent: when Existe_Campo reports a count above zero, the function returns True straight
    ''' away and no ALTER is sent. Every other Campo_add_* function below follows the same pattern,
    ''' with only the column, table and type changed.
    ''' </summary>
    Public Shared Function Campo_add_direccion_entrega_m_personas() As Boolean
        If Existe_Campo("direccion_entrega", "m_personas") > 0 Then
            Return True
        End If
        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' The column is added as nullable with no default, so rows that already exist read NULL in
        ' it. Code that reads the column must expect NULL on old rows.
        sql = "alter table m_personas add direccion_entrega varchar(250) "

        ' A new SqlDatabase is built on every call and no connection is cached. Building the
        ' database and the command happens before the Try, so an error there reaches the caller as
        ' the original exception and is not rewrapped.
        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            ' 100000000 seconds is roughly 1157 days, so in practice the ALTER is never cut off by
            ' the client and waits as long as the server takes, for example while a lock on the
            ' table is held.
            dbCom.CommandTimeout = 100000000
            ' For DDL, SQL Server's ExecuteNonQuery returns -1 rather than a row count, so -1 <> 0
            ' makes a successful ALTER return True. A failed ALTER throws instead of returning
            ' False.
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            ' The rethrow keeps only the message text, so callers get a plain Exception. A
            ' SqlException-specific catch upstream will never match this error.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The existence check and the ALTER are two separate round trips. If two processes pass the
    ''' check at the same moment, the second ALTER fails on a duplicate column and surfaces as an
    ''' Exception, not as True.
    ''' </summary>
    Public Shared Function Campo_add_iddistribucion_movimiento_documento() As Boolean
        If Existe_Campo("iddistribucion", "movimiento_documento") > 0 Then
            Return True
        End If
        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' A nullable int with no foreign key, so any integer or NULL is accepted in
        ' iddistribucion.
        sql = "alter table movimiento_documento add iddistribucion int "

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_flag_retencion_movimiento_documento() As Boolean
        If Existe_Campo("flag_retencion", "movimiento_documento") > 0 Then
            Return True
        End If
        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' A char(1) column padded to one character. Its values in this code base are single-letter
        ' flags, as in the 'S'/'N' columns of the documentos insert further down.
        sql = "alter table movimiento_documento add flag_retencion char(1) "

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_documento_referencia_movimiento_documento() As Boolean
        If Existe_Campo("documento_referencia", "movimiento_documento") > 0 Then
            Return True
        End If
        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' varchar(30): a reference longer than 30 characters will be rejected by SQL Server on
        ' insert or update.
        sql = "alter table movimiento_documento add documento_referencia varchar(30) "

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_secuencia_compras_solicitud_detalle() As Boolean
        If Existe_Campo("secuencia", "compras_solicitud_detalle") > 0 Then
            Return True
        End If
        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' The secuencia column is added as a plain nullable int, not an IDENTITY column. Any
        ' numbering has to be supplied by whoever writes the rows.
        sql = "alter table compras_solicitud_detalle add secuencia int "

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Campo_add_usuario_aprobacion_acuerdo_proveedor_cabecera() As Boolean
        If Existe_Campo("usuario_aprobacion", "acuerdo_proveedor_cabecera") > 0 Then
            Return True
        End If
        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' Holds up to 30 characters and starts as NULL on every existing
        ' acuerdo_proveedor_cabecera row.
        sql = "alter table acuerdo_proveedor_cabecera add usuario_aprobacion varchar(30) "

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Campo_add_idempresa_m_transportistas() As Boolean
        If Existe_Campo("idempresa", "m_transportistas") > 0 Then
            Return True
        End If

        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' The missing trailing space in this statement changes nothing, because the text is sent
        ' as a single statement.
        sql = "alter table m_transportistas add idempresa int"

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Campo_add_idlista_m_personas_clientes_canal_venta() As Boolean
        If Existe_Campo("idlista", "m_personas_clientes_canal_venta") > 0 Then
            Return True
        End If

        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' idlista and idprecio are added to m_personas_clientes_canal_venta by two separate
        ' functions. Either one can run without the other, and neither column carries a
        ' constraint.
        sql = "alter table m_personas_clientes_canal_venta add idlista int"

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_idprecio_m_personas_clientes_canal_venta() As Boolean
        If Existe_Campo("idprecio", "m_personas_clientes_canal_venta") > 0 Then
            Return True
        End If

        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        sql = "alter table m_personas_clientes_canal_venta add idprecio int"

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Campo_add_iddepartamento_m_personas_distribucion() As Boolean
        If Existe_Campo("iddepartamento", "m_personas_distribucion") > 0 Then
            Return True
        End If

        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' iddepartamento is a nullable int with no foreign key, so its values are not checked
        ' against any department table.
        sql = "alter table m_personas_distribucion add iddepartamento int"

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_latitud_m_personas_distribucion() As Boolean
        If Existe_Campo("latitud", "m_personas_distribucion") > 0 Then
            Return True
        End If

        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' Coordinates are stored as varchar(50) text rather than as a numeric or geography type.
        ' Any comparison or calculation needs a conversion first.
        sql = "alter table m_personas_distribucion add latitud varchar(50)"

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_longitud_m_personas_distribucion() As Boolean
        If Existe_Campo("longitud", "m_personas_distribucion") > 0 Then
            Return True
        End If
        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' Matches latitud above: varchar(50), nullable, and existing rows start as NULL.
        sql = "alter table m_personas_distribucion add longitud varchar(50)"

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Seeds the documentos row with code '035' only when it is absent. The result is True both
    ''' when the row already exists and after a successful insert.
    ''' </summary>
    Public Shared Function Registro_Insert_guia_ingreso_documentos() As Boolean
        Dim respuesta As Boolean = False

        ' The second argument is a literal WHERE fragment, so the code '035' is checked as a
        ' string match on codigo_documento.
        If Existe_registro("documentos", "codigo_documento='035'") > 0 Then
            respuesta = True
        End If

        If respuesta = False Then

            Dim dbCom As System.Data.Common.DbCommand
            Dim dbPos As Database
            Dim sql As String

            ' The explicit column list lets columns not named here take their defaults. All audit
            ' columns (USUARIO_/MAQUINA_/FECHA_ CREACION and ACTUALIZA) are written as NULL, and
            ' CODIGO_TRIBUTARIO as an empty string.
            sql = "INSERT INTO documentos (CODIGO_DOCUMENTO, DOCUMENTO, ABREVIADO, DH, FLAG_SISTEMA, FLAG_SERIE, CODIGO_ESTADO, USUARIO_CREACION, MAQUINA_CREACION, FECHA_CREACION, USUARIO_ACTUALIZA, MAQUINA_ACTUALIZA, FECHA_ACTUALIZA, FLAG_CREDITO, FLAG_ALMACEN, FLAG_VENTA, FLAG_OC, FLAG_LETRA_COBRAR, FLAG_LETRA, FLAG_NOTACREDITO, FLAG_DUA, FLAG_RPH, FLAG_IGV, AUTOGENERA, CODIGO_TRIBUTARIO, COMENTARIO, FLAG_COA, FLAG_OS, FLAG_POS, FLAG_COTIZACION, FLAG_PERCEPCION, FLAG_HONORARIOS, FLAG_COMPRA, FLAG_GASTO, FLAG_RETENCION, FLAG_PAGOADELANTADO, FLAG_LETRAXCOBRAR, FLAG_SOLICITUD, FLAG_OPAGO, IDAUDITORIA, FLAG_REQUERIMIENTO, FLAG_LIQUIDACION) VALUES ('035', 'GUIA DE INGRESO', 'GI', 'D', 'S', 'S', '01', NULL, NULL, NULL, NULL, NULL, NULL, 'N', 'S', 'N', 'N', NULL, NULL, NULL, NULL, NULL, 'N', 'N', '', NULL, 'N', 'N', 'N', 'N', 'N', 'N', 'N', 'N', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL);"

            dbPos = New SqlDatabase(General.Conexion)
            dbCom = dbPos.GetSqlStringCommand(sql)
            Try
                dbCom.CommandTimeout = 100000000
                ' The affected-row count is discarded. Success means only that no exception was
                ' raised, unlike the Campo_add_* functions, which compare the count with zero.
                dbPos.ExecuteNonQuery(dbCom)
                respuesta = True

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

        ' False never reaches a caller. On an insert error the Throw inside the Catch leaves the
        ' function before this line.
        Return respuesta

    End Function


    ''' <summary>
    ''' Adds a varchar(30) partida column to compras_solicitud_detalle. This function and the four
    ''' that follow add the same column to each table of the purchasing chain: request detail,
    ''' request proforma, comparative, supplier proforma and order detail.
    ''' </summary>
    Public Shared Function Campo_add_partida_compras_solicitud_detalle() As Boolean
        If Existe_Campo("partida", "compras_solicitud_detalle") > 0 Then
            Return True
        End If

        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        sql = "alter table compras_solicitud_detalle add partida varchar(30)"

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_partida_compras_solicitud_detalle_proforma() As Boolean
        If Existe_Campo("partida", "compras_solicitud_detalle_proforma") > 0 Then
            Return True
        End If

        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' Same definition as the other partida columns. Keeping all five at varchar(30) lets
        ' values copied between these tables fit without truncation.
        sql = "alter table compras_solicitud_detalle_proforma add partida varchar(30)"

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_partida_compras_proforma_comparativo_detalle() As Boolean
        If Existe_Campo("partida", "compras_proforma_comparativo_detalle") > 0 Then
            Return True
        End If

        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        sql = "alter table compras_proforma_comparativo_detalle add partida varchar(30)"

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_partida_compras_proforma_proveedor_detalle() As Boolean
        If Existe_Campo("partida", "compras_proforma_proveedor_detalle") > 0 Then
            Return True
        End If

        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' The existence check is per table, so a database that has partida on only some of the
        ' five purchasing tables is completed table by table.
        sql = "alter table compras_proforma_proveedor_detalle add partida varchar(30)"

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Campo_add_partida_compras_orden_detalle() As Boolean
        If Existe_Campo("partida", "compras_orden_detalle") > 0 Then
            Return True
        End If

        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' The last of the five partida columns. It is checked and added independently of the other
        ' four.
        sql = "alter table compras_orden_detalle add partida varchar(30)"

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates COMERCIAL_PARAMETROS and seeds its row for the configured company. When the table
    ''' already exists, nothing is checked or inserted, so a missing row is not added on later runs.
    ''' </summary>
    Public Shared Function Tabla_Add_COMERCIAL_PARAMETROS() As Boolean
        If Existe_Tabla("COMERCIAL_PARAMETROS") > 0 Then
            Return True
        End If

        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' CODIGO2 and NUMERO_ENTERO are user-defined types that must already exist, or the CREATE
        ' fails. IDEMPRESA is the primary key, so the table holds at most one row per company. The
        ' CREATE and the seed INSERT run as one batch in one transaction with XACT_ABORT on, so if
        ' the insert fails the CREATE is rolled back too and the next call retries both.
        sql = "SET XACT_ABORT ON;BEGIN TRANSACTION;CREATE TABLE [dbo].[COMERCIAL_PARAMETROS]( [CODIGO_EMPRESA] [dbo].[CODIGO2] NULL,[CODIGO_ALMACEN] [dbo].[CODIGO2] NULL,[TIPO_AUXILIAR] [dbo].[CODIGO2] NULL,[CODIGO_AUXILIAR] [dbo].[NUMERO_ENTERO] NULL,[CODIGO_LISTA] [dbo].[NUMERO_ENTERO] NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_CREACION] [varchar](15) NULL,[MAQUINA_CREACION] [varchar](15) NULL,[FECHA_ACTUALIZACION] [datetime] NULL,[USUARIO_ACTUALIZACION] [varchar](15) NULL,[MAQUINA_ACTUALIZACION] [varchar](15) NULL,[APLICA_TOTAL_NC] [char](1) NULL,[TOP_REPORTE_NEGATIVOS] [smallint] NULL,[MOV_SAL_CANJE] int,[MOV_ING_DEV_CANJE] int,[MOV_SAL_VENTA] int,[MOV_ING_DEV_VENTA] int,[MOV_SAL_TRANS] int,[MOV_ING_TRANS] int,[DOC_PART_ING] char(3),[DOC_PART_SAL] char(3),[DOC_GUIA_REM] char(3),[FLAG_NUMERADOR_CAJA] [char](1) NULL,[CODIGO_CANAL] [char](2) NULL,[CODIGO_ADELANTO] [varchar](20) NULL,[PUERTO_IMPRESION] [varchar](50) NULL,[NOMBRE_TIENDA] [varchar](50) NULL,[MOV_ING_DESPACHO] [char](2) NULL,[FLAG_CENTRAL] [char](1) NULL,[FLAG_SEPARACIONES] [char](1) NULL,[FLAG_VENTA_PERSONAL] [char](1) NULL,[PORC_VENTA_PERSONAL] [decimal](10, 2) NULL,[FLAG_REQUIERE_OBS_DSCTO] [char](1) NULL,[FLAG_IMPORTARLISTA_OMITIR_DSCTO] [char](1) NULL,[CODIGO_UBIGEO] [int] NULL,[RAZON_SOCIAL] [varchar](100) NULL,[DIRECCION1] [varchar](80) NULL,[DIRECCION2] [varchar](80) NULL,[RUC] [varchar](15) NULL,[TELEFONO] [varchar](80) NULL,[FLAG_BLOQUEA_CIERRE_DIARIO_POS] [char](1) NULL,[FLAG_PERMITE_SALIDAS_SIN_STOCK] [char](1) NULL,[GIRO] [varchar](100) NULL,[FLAG_REIMPRIMIR] [char](1) NULL,[RUTA_IMAGENES_PRODUCTOS] [varchar](100) NULL,[RUTA_IMAGENES_TARJETAS] [varchar](100) NULL,[FLAG_DOC_OBLIGATORIO] [char](1) NULL,[IMPORTE_DOC_OBLIGATORIO] [decimal](12, 2) NULL,[IMPRESION_ETIQUETAS] [text] NULL,[PUERTO_CODIGO_BARRA] [varchar](50) NULL,[FLAG_VENTA_CREDITO] [char](1) NULL,[PWD_VENTA_CREDITO] [varchar](30) NULL,[FLAG_ACTUALIZA_PRECIO] [char](1) NULL,[RUTA_IMAGENES_CATEGORIAS] [varchar](100) NULL,[FLAG_GIFT_CARD] [char](1) NULL,[FLAG_RETRAIL] [char](1) NULL,[FLAG_FAST_FOOD] [char](1) NULL,[RUTA_IMAGENES_LINEAS] [varchar](100) NULL,[RUTA_IMAGENES_SUBLINEAS] [varchar](100) NULL,[RUTA_LOGO_COMERCIAL] [varchar](100) NULL,[FLAG_STOCK_CERO_CONSULTAS] [char](1) NULL,[FLAG_RESTAURANT] [char](1) NULL,[COLUMNAS_ETIQUETA] [int] NULL,[FLAG_CHEQUE] [char](1) NULL,[FLAG_TARJETA_CREDITO] [char](1) NULL,[REDONDEA_IGV] [char](1) NULL,[FLAG_NO_TICKET_FT] [char](1) NULL,[FLAG_NO_TICKET_NC] [char](1) NULL,[RUTA_REPORTES] [varchar](100) NULL,[RUTA_IMAGENES_GENERICOS] [varchar](100) NULL,[FLAG_GIFT_CARD_NO_BV_FT] [char](1) NULL,[FLAG_SALUDO_ONOMASTICO] [char](1) NULL,[DIAS_ANTES_ONOMASTICO] [int] NULL,[DIAS_DESPUES_ONOMASTICO] [int] NULL,[FLAG_MOSTRAR_IMAGEN] [char](1) NULL,[CODIGO_ADELANTO_SEPARACION] [varchar](20) NULL,[flag_replicar_clientes_sedecentral] [varchar](1) NULL,[idalmacen] int, [idlista] int, [idprecio] int, [idcanal] int, [IDEMPRESA] [int] NOT NULL, CONSTRAINT [PK_comercial_parametros] PRIMARY KEY CLUSTERED ( [IDEMPRESA] Asc ) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY];insert into comercial_parametros(idempresa) values(@idempresa);COMMIT TRANSACTION;"

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        ' The company id comes from the idempempresa app setting read as a string and is bound as
        ' DbType.String. SQL Server converts it implicitly to the int IDEMPRESA column. A value
        ' that cannot convert, or a missing setting, makes the batch fail, and with XACT_ABORT the
        ' table creation is undone.
        dbPos.AddInParameter(dbCom, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        Try
            dbCom.CommandTimeout = 100000000
            ' The CREATE adds nothing to the row count and the seed insert counts 1, so a
            ' successful run returns True.
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Creates the M_PRECIOS price-type table when it is missing. The batch requires the FLAG
    ''' user-defined type and the AUDITORIA_TABLA table to exist already.
    ''' </summary>
    Public Shared Function Tabla_Add_M_PRECIOS() As Boolean
        If Existe_Tabla("M_PRECIOS") > 0 Then
            Return True
        End If

        Dim dbCom As System.Data.Common.DbCommand
        Dim dbPos As Database
        Dim sql As String

        ' The CREATE, SET ANSI_PADDING OFF and both ALTERs run as one batch separated only by
        ' whitespace, without an explicit transaction. The vbTab pieces are whitespace only. WITH
        ' CHECK validates existing rows (none yet, since the table is new), and the final CHECK
        ' CONSTRAINT keeps R_552 enabled.
        sql = " CREATE TABLE [dbo].[M_PRECIOS]( " & vbTab & "[IDPRECIO] [int] NOT NULL, " & vbTab & "[DESCRIPCION] [varchar](20) NULL, " & vbTab & "[INCLUYE_IMPUESTO] [dbo].[FLAG] NOT NULL, " & vbTab & "[IDENTIFICADOR] [varchar](20) NULL, " & vbTab & "[IDAUDITORIA] [int] NULL,  CONSTRAINT [XPKM_PRECIOS] PRIMARY KEY CLUSTERED   ( " & vbTab & "[IDPRECIO] ASC  )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]  ) ON [PRIMARY]   SET ANSI_PADDING OFF  ALTER TABLE [dbo].[M_PRECIOS]  WITH CHECK ADD  CONSTRAINT [R_552] FOREIGN KEY([IDAUDITORIA])  REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA])  ALTER TABLE [dbo].[M_PRECIOS] CHECK CONSTRAINT [R_552] "

        dbPos = New SqlDatabase(General.Conexion)
        dbCom = dbPos.GetSqlStringCommand(sql)
        Try
            dbCom.CommandTimeout = 100000000
            ' Only DDL runs here, so ExecuteNonQuery returns -1 and the function returns True on
            ' success. Errors arrive as the rethrown Exception below.
            Return dbPos.ExecuteNonQuery(dbCom) <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


#End Region


End Class
