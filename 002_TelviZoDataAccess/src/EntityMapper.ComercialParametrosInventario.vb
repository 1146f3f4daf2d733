' Brings the database schema up to date by adding columns and tables that may be missing. Each
' Shared function first asks Existe_Campo (column name, then table name) or Existe_Tabla whether
' the object is already there, and returns True at once if the count is above zero. Otherwise it
' sends a fixed ALTER TABLE or CREATE TABLE batch to the SQL Server at General.Conexion through an
' Enterprise Library SqlDatabase. The functions share no state and can be called again safely once
' they have succeeded. Functions whose batches declare foreign keys need the tables they reference
' to exist first, so call order matters for those.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports TelviZo.BusinessEntities.General
Imports System.Data.SqlServerCe
Imports Newtonsoft.Json

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


Partial Public Class EntityMapper

    ''' <summary>
    ''' Adds doc_factura_manual to comercial_parametros as a nullable char(3). No default is given,
    ''' so every existing row gets NULL in the new column.
    ''' </summary>
    Public Shared Function Campo_add_doc_factura_manual_comercial_parametros() As Boolean
        ' This guard makes the function repeatable: on a second call the column is found and no
        ' DDL runs. Existe_Campo takes the column name first and the table name second.
        If Existe_Campo("doc_factura_manual", "comercial_parametros") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table comercial_parametros add doc_factura_manual char(3) "

        ' A new SqlDatabase is built from General.Conexion on each call. None of these functions
        ' keeps a connection object between calls.
        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        ' The command text is a constant with no parameters, so GetSqlStringCommand sends it as
        ' plain text.
        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            ' CommandTimeout is in seconds, so this value leaves an ALTER on a large table
            ' effectively unbounded by the client.
            command.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer, which converts to Boolean as nonzero gives True
            ' and zero gives False. SQL Server reports -1 rows for DDL statements, so a successful
            ' ALTER gives True.
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            ' Only the message text is carried into the new Exception. The original exception
            ' type, inner exception and stack trace are lost, so callers can catch only Exception,
            ' not SqlException.
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Same check-then-alter pattern as above, for doc_ticket_notacredito as char(3) in
    ''' comercial_parametros. The existing rows get NULL.
    ''' </summary>
    Public Shared Function Campo_add_doc_ticket_notacredito_comercial_parametros() As Boolean
        If Existe_Campo("doc_ticket_notacredito", "comercial_parametros") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table comercial_parametros add doc_ticket_notacredito char(3) "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds doc_notacredito_manual char(3) to comercial_parametros when Existe_Campo finds it
    ''' missing. It returns True without any DDL when the column is already present.
    ''' </summary>
    Public Shared Function Campo_add_doc_notacredito_manual_comercial_parametros() As Boolean
        If Existe_Campo("doc_notacredito_manual", "comercial_parametros") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table comercial_parametros add doc_notacredito_manual char(3) "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds idcolor as a nullable integer to empresas. No foreign key is declared, so the database
    ''' does not check its values against any other table.
    ''' </summary>
    Public Shared Function Campo_add_idcolor_empresas() As Boolean
        If Existe_Campo("idcolor", "empresas") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table empresas add idcolor integer "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Creates COMERCIAL_DEPOSITOS_GARANTIAS_DETALLE when Existe_Tabla reports it absent. The
    ''' primary key is iddeposito plus codigo_producto, so each product can appear only once per
    ''' deposit.
    ''' </summary>
    Public Shared Function Tabla_Add_COMERCIAL_DEPOSITOS_GARANTIAS_DETALLE() As Boolean
        If Existe_Tabla("COMERCIAL_DEPOSITOS_GARANTIAS_DETALLE") > 0 Then
            Return True
        End If
        Dim command As DbCommand
        Dim sSql As String

        ' secuencia is an IDENTITY column but is not part of the primary key, so it does not allow
        ' repeated products. A second row with the same iddeposito and codigo_producto fails
        ' because IGNORE_DUP_KEY is OFF. The vbTab in the text only adds whitespace to the SQL.
        sSql = "CREATE TABLE [dbo].[COMERCIAL_DEPOSITOS_GARANTIAS_DETALLE]( " &
                        "	[iddeposito] [int] NOT NULL, " &
                        "	[codigo_producto] [varchar](20) NOT NULL, " &
                        "	[secuencia] [int] IDENTITY(1,1) NOT NULL, " &
                        "	[cantidad] [decimal](18, 4) NULL, " &
                        "	[codigo_unimed] [char](2) NULL, " &
                        "	[descripcion] [varchar](250) NULL,  " &
                        "CONSTRAINT [PK__INVENTAR__036rtet3459BE99] PRIMARY KEY CLUSTERED (" & vbTab &
                        " 	[iddeposito] ASC, " &
                        "	[codigo_producto] ASC " &
                        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
                        ") ON [PRIMARY] "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Creates CONTRATOS with IDCONTRATO as a plain int key, not an identity column. Whoever
    ''' inserts rows must supply unique IDCONTRATO values.
    ''' </summary>
    Public Shared Function Tabla_Add_CONTRATOS() As Boolean
        If Existe_Tabla("CONTRATOS") > 0 Then
            Return True
        End If
        Dim command As DbCommand
        Dim sSql As String

        ' The TEXTIMAGE_ON clause is accepted only because DOCUMENTO is a text column. If the text
        ' column were removed, SQL Server would reject the statement unless that clause were
        ' removed too.
        sSql = "CREATE TABLE [dbo].[CONTRATOS]( " &
                        "	[IDCONTRATO] [int] NOT NULL, " &
                        "	[CONTRATO] [varchar](100) NULL, " &
                        "	[DOCUMENTO] [text] NULL,  " &
                        "CONSTRAINT [PK_CONTRATOS] PRIMARY KEY CLUSTERED  ( " &
                        "	[IDCONTRATO] ASC " &
                        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
                        ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds idkardex as a nullable integer to produccion_costos. Like the other column additions,
    ''' it does nothing and returns True if the column already exists.
    ''' </summary>
    Public Shared Function Campo_add_idkardex_produccion_costos() As Boolean
        If Existe_Campo("idkardex", "produccion_costos") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table produccion_costos add idkardex integer "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds a one-character tipo_impresion column to documentos, nullable with no default.
    ''' </summary>
    Public Shared Function Campo_add_tipo_impresion_documentos() As Boolean
        If Existe_Campo("tipo_impresion", "documentos") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table documentos add tipo_impresion char(1) "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds doc_ticket char(3) to comercial_parametros, matching the width of the other doc_
    ''' columns added above.
    ''' </summary>
    Public Shared Function Campo_add_doc_ticket_comercial_parametros() As Boolean
        If Existe_Campo("doc_ticket", "comercial_parametros") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table comercial_parametros add doc_ticket char(3) "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Creates erp_plantilla_consultas, keyed only by idplantilla, which is not an identity, so
    ''' callers supply the key. Its text column archivo is the reason for TEXTIMAGE_ON in the
    ''' statement.
    ''' </summary>
    Public Shared Function Tabla_Add_erp_plantilla_consultas() As Boolean
        If Existe_Tabla("erp_plantilla_consultas") > 0 Then
            Return True
        End If
        Dim command As DbCommand
        Dim sSql As String

        ' The other columns are all nullable, so a row needs only idplantilla to insert. The
        ' borrado bit is therefore NULL unless it is set.
        sSql = "CREATE TABLE [dbo].[erp_plantilla_consultas]( " &
                        "	[idplantilla] [int] NOT NULL," &
                        "	[idtipo] [smallint] NULL," &
                        "	[codigo_usuario] [varchar](20) NULL," &
                        "	[plantilla] [varchar](80) NULL," &
                        "	[archivo] [text] NULL," &
                        "	[borrado] [bit] NULL, " &
                        "CONSTRAINT [PK_erp_plantilla_consultas] PRIMARY KEY CLUSTERED ( " &
                        "	[idplantilla] ASC " &
                        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
                        ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Creates SEPARACIONES_DEVOLUCION and links it to SEPARACIONES_DETALLE in one batch.
    ''' SEPARACIONES_DETALLE must already exist with a primary or unique key on IDSEPARACION and
    ''' CODIGO_PRODUCTO before this runs.
    ''' </summary>
    Public Shared Function Tabla_Add_SEPARACIONES_DEVOLUCION() As Boolean
        If Existe_Tabla("SEPARACIONES_DEVOLUCION") > 0 Then
            Return True
        End If
        Dim command As DbCommand
        Dim sSql As String

        ' SECUENCIA is part of the three-column key, so the IDENTITY value lets one separation
        ' line hold many return rows. The ALTER ... WITH CHECK validates existing rows, and the
        ' table is still empty at that point. The last statement keeps the foreign key enabled.
        sSql = "CREATE TABLE [dbo].[SEPARACIONES_DEVOLUCION]( " &
                        "	[IDSEPARACION] [int] NOT NULL, " &
                        "	[CODIGO_PRODUCTO] [varchar](20) NOT NULL, " &
                        "	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL, " &
                        "	[CANTIDAD_DEVUELTA] [decimal](18, 8) NULL,  " &
                        "CONSTRAINT [PK_SEPARACION_DEVOLUCIONES] PRIMARY KEY CLUSTERED  ( " &
                        "	[IDSEPARACION] ASC, " &
                        "	[CODIGO_PRODUCTO] ASC, " &
                        "	[SECUENCIA] ASC " &
                        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
                        ") ON [PRIMARY] " &
                        "ALTER TABLE [dbo].[SEPARACIONES_DEVOLUCION]  WITH CHECK ADD  CONSTRAINT [FK_SEPARACION_DEVOLUCIONES_SEPARACIONES_DETALLE] FOREIGN KEY([IDSEPARACION], [CODIGO_PRODUCTO]) " &
                        "REFERENCES [dbo].[SEPARACIONES_DETALLE] ([IDSEPARACION], [CODIGO_PRODUCTO]) " &
                        "ALTER TABLE [dbo].[SEPARACIONES_DEVOLUCION] CHECK CONSTRAINT [FK_SEPARACION_DEVOLUCIONES_SEPARACIONES_DETALLE] "

        ' Nothing here wraps the batch in a transaction. If the foreign key statement fails, the
        ' table created earlier in the batch stays, and the next call returns True at the
        ' existence check.
        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds flag_notacredito char(1) to cabecera_documento. As everywhere in this class, a failure
    ''' from the server surfaces as a plain Exception with the server's message.
    ''' </summary>
    Public Shared Function Campo_add_flag_notacredito_cabecera_documento() As Boolean
        If Existe_Campo("flag_notacredito", "cabecera_documento") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table cabecera_documento add flag_notacredito char(1) "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds flag_acuerdo char(1) to compras_orden_detalle. Existing order lines get NULL in it.
    ''' </summary>
    Public Shared Function Campo_add_flag_acuerdo_compras_orden_detalle() As Boolean
        If Existe_Campo("flag_acuerdo", "compras_orden_detalle") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table compras_orden_detalle add flag_acuerdo char(1) "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds idkardex_consignacion as an int to cabecera_kardex with no foreign key. The database
    ''' accepts any value or NULL.
    ''' </summary>
    Public Shared Function Campo_add_idkardex_consignacion_cabecera_kardex() As Boolean
        If Existe_Campo("idkardex_consignacion", "cabecera_kardex") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table cabecera_kardex add idkardex_consignacion int "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds flag_venta_inafecta char(1) to cabecera_documento. It is one of three flag columns that
    ''' this class adds to cabecera_documento.
    ''' </summary>
    Public Shared Function Campo_add_flag_venta_inafecta_cabecera_documento() As Boolean
        If Existe_Campo("flag_venta_inafecta", "cabecera_documento") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table cabecera_documento add flag_venta_inafecta char(1) "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds flag_transferencia_gratuita char(1) to cabecera_documento, using the same existence
    ''' check and error wrapping.
    ''' </summary>
    Public Shared Function Campo_add_flag_transferencia_gratuita_cabecera_documento() As Boolean
        If Existe_Campo("flag_transferencia_gratuita", "cabecera_documento") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table cabecera_documento add flag_transferencia_gratuita char(1) "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Creates both ALMACENES_INVENTARIO_CABECERA and ALMACENES_INVENTARIO_DETALLE, but only the
    ''' header table is checked. If the detail table existed on its own, the batch would fail at its
    ''' CREATE TABLE.
    ''' </summary>
    Public Shared Function Tabla_Add_ALMACENES_INVENTARIO_CABECERA() As Boolean
        If Existe_Tabla("ALMACENES_INVENTARIO_CABECERA") > 0 Then
            Return True
        End If
        Dim command As DbCommand
        Dim sSql As String

        ' The statement order matters. Each primary key is added before any foreign key points at
        ' it, so R_7041234999 from the detail to the header must stay after
        ' XPKALMACENES_INVENTARIO_CABECERA. The statements are separated only by spaces, which
        ' T-SQL accepts within one batch. EMPRESAS, ALMACENES, M_ESTADOS, AUDITORIA_TABLA and
        ' PRODUCTOS must already exist with keys on the referenced columns.
        sSql = "CREATE TABLE ALMACENES_INVENTARIO_CABECERA ( " &
             "     IDINVENTARIO          integer  NOT NULL , " &
             "     IDEMPRESA             integer  NULL , " &
             "     IDALMACEN             integer  NULL , " &
             "     FECHA                 datetime  NULL , " &
             "     GLOSA                 varchar(200)  NULL , " &
             "     CODIGO_ESTADO         char(2)  NULL , " &
             "     IDAUDITORIA           integer  NULL ) " &
             " " &
             "ALTER TABLE ALMACENES_INVENTARIO_CABECERA " &
             "     ADD CONSTRAINT  XPKALMACENES_INVENTARIO_CABECERA PRIMARY KEY   " &
             " CLUSTERED (IDINVENTARIO  ASC) " &
             " " &
             "CREATE TABLE ALMACENES_INVENTARIO_DETALLE ( " &
             "     IDINVENTARIO          integer  NOT NULL , " &
             "     SECUENCIA             integer  NOT NULL , " &
             "     CODIGO_PRODUCTO       varchar(20)  NULL , " &
             "     CANTIDAD              decimal(18,8)  NULL ) " &
             " " &
             "ALTER TABLE ALMACENES_INVENTARIO_DETALLE " &
             "     ADD CONSTRAINT  XPKALMACENES_INVENTARIO_DETALLE PRIMARY KEY   " &
             " CLUSTERED (IDINVENTARIO  ASC,SECUENCIA  ASC) " &
             " " &
             "ALTER TABLE ALMACENES_INVENTARIO_CABECERA " &
             "     ADD CONSTRAINT  R_7001234999 FOREIGN KEY (IDEMPRESA) REFERENCES  " &
             "EMPRESAS(IDEMPRESA) " &
             "         ON DELETE NO ACTION " &
             "         ON UPDATE NO ACTION " &
             " " &
             "ALTER TABLE ALMACENES_INVENTARIO_CABECERA " &
             "     ADD CONSTRAINT  R_7011234999 FOREIGN KEY (IDALMACEN) REFERENCES  " &
             "ALMACENES(IDALMACEN) " &
             "         ON DELETE NO ACTION " &
             "         ON UPDATE NO ACTION " &
             " " &
             "ALTER TABLE ALMACENES_INVENTARIO_CABECERA " &
             "     ADD CONSTRAINT  R_7021234999 FOREIGN KEY (CODIGO_ESTADO) " &
             "REFERENCES  M_ESTADOS(CODIGO_ESTADO) " &
             "         ON DELETE NO ACTION " &
             "         ON UPDATE NO ACTION " &
             " " &
             "ALTER TABLE ALMACENES_INVENTARIO_CABECERA " &
             "     ADD CONSTRAINT  R_7031234999 FOREIGN KEY (IDAUDITORIA) " &
             "REFERENCES  AUDITORIA_TABLA(IDAUDITORIA) " &
             "         ON DELETE NO ACTION " &
             "         ON UPDATE NO ACTION " &
             " " &
             "ALTER TABLE ALMACENES_INVENTARIO_DETALLE " &
             "     ADD CONSTRAINT  R_7041234999 FOREIGN KEY (IDINVENTARIO) REFERENCES  " &
             "ALMACENES_INVENTARIO_CABECERA(IDINVENTARIO) " &
             "         ON DELETE NO ACTION " &
             "         ON UPDATE NO ACTION " &
             "" &
             "ALTER TABLE ALMACENES_INVENTARIO_DETALLE " &
             "     ADD CONSTRAINT  R_7051234999 FOREIGN KEY (CODIGO_PRODUCTO) " &
             "REFERENCES  PRODUCTOS(CODIGO_PRODUCTO) " &
             "         ON DELETE NO ACTION " &
             "         ON UPDATE NO ACTION "

        ' The batch is sent as a single command. If it fails partway, statements that already ran
        ' are not undone by this code, and a later call that finds the header table returns True.
        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds fecha_cobranza as a nullable datetime to movimiento_documento. Existing movements get
    ''' NULL.
    ''' </summary>
    Public Shared Function Campo_add_fecha_cobranza_movimiento_documento() As Boolean
        If Existe_Campo("fecha_cobranza", "movimiento_documento") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table movimiento_documento add fecha_cobranza datetime "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds IDINVENTARIO INT to CABECERA_KARDEX with no foreign key to
    ''' ALMACENES_INVENTARIO_CABECERA, so the database does not check that the value matches a
    ''' header.
    ''' </summary>
    Public Shared Function Campo_add_IDINVENTARIO_CABECERA_KARDEX() As Boolean
        If Existe_Campo("IDINVENTARIO", "CABECERA_KARDEX") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table CABECERA_KARDEX add IDINVENTARIO INT "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds flag_verdetallepe char(1) to inventarios_parametros. The name checked is the same as
    ''' the name added, which is what keeps repeated calls harmless.
    ''' </summary>
    Public Shared Function Campo_add_flag_verdetallepe_inventarios_parametros() As Boolean
        If Existe_Campo("flag_verdetallepe", "inventarios_parametros") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table inventarios_parametros add flag_verdetallepe char(1) "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Adds flag_verdetalleps char(1) to inventarios_parametros. It differs from the previous
    ''' function only in the column name, so a typo in either string would change which column is
    ''' checked or added.
    ''' </summary>
    Public Shared Function Campo_add_flag_verdetalleps_inventarios_parametros() As Boolean
        If Existe_Campo("flag_verdetalleps", "inventarios_parametros") > 0 Then
            Return True
        End If
        Dim command As DbCommand

        Dim sSql As String

        sSql = "alter table inventarios_parametros add flag_verdetalleps char(1) "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

    ''' <summary>
    ''' Creates COMPRAS_PARAMETROS keyed by idparametro, which is not an identity column. idempresa
    ''' has no foreign key, so nothing in the schema ties a parameter row to an existing company.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_PARAMETROS() As Boolean
        If Existe_Tabla("COMPRAS_PARAMETROS") > 0 Then
            Return True
        End If
        Dim command As DbCommand
        Dim sSql As String

        ' The two flag columns are nullable char(1). A new row without them set holds NULL in
        ' both, not a default value.
        sSql = "CREATE TABLE [dbo].[COMPRAS_PARAMETROS]( " &
                        "	[idparametro] [int] NOT NULL, " &
                        "	[flag_verDetalleSC] [char](1) NULL, " &
                        "	[flag_verDetalleOC] [char](1) NULL, " &
                        "	[idempresa] [int] NULL,  " &
                        "CONSTRAINT [PK_COMPRAS_PARAMETROS] PRIMARY KEY CLUSTERED  ( " &
                        "	[idparametro] ASC " &
                        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
                        ") ON [PRIMARY] "

        Dim RTOPOS As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)

        command = RTOPOS.GetSqlStringCommand(sSql)

        Try
            command.CommandTimeout = 100000000
            Return RTOPOS.ExecuteNonQuery(command)

        Catch ex As Exception
            Throw New Exception(ex.Message())
        End Try

    End Function

End Class
