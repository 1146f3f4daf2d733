' Brings a SQL Server database up to the schema the application expects, one shared function per
' change: each adds a single column or creates a single table. Every function follows the same
' path. It asks an existence helper first and returns True at once if the helper reports a count
' above zero. Otherwise it builds a DDL string, wraps it in an Enterprise Library SqlDatabase
' built from General.Conexion, and runs it. The two separation tables declare foreign keys to
' SEPARACIONES_DETALLE and CABECERA_KARDEX, so those tables must already exist when those two
' functions run.
Imports TelviZo.BusinessEntities

Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports TelviZo.BusinessEntities.DataView
Imports TelviZo.BusinessEntities.Objetos
Imports System.Windows.Forms
Imports SPM.Controles
Imports TelviZo.BusinessEntities.TO_Reportes
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Data.SqlServerCe


Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Adds TIPO_NEGOCIO char(1) to m_sucursales as a nullable column with no default, so existing
    ''' rows hold NULL until something writes them.
    ''' </summary>
    Public Shared Function Campo_add_TIPO_NEGOCIO_m_sucursales() As Boolean
        ' The helper's result is read as a count. Any value above zero means the column is already
        ' there, and the function reports success without sending DDL. Zero or a negative value
        ' falls through to the ALTER.
        If Existe_Campo("TIPO_NEGOCIO", "m_sucursales") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table m_sucursales add TIPO_NEGOCIO char(1) "


        ' A new SqlDatabase and command are built on each call from the shared connection string,
        ' so no command state carries over between schema steps.
        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            ' CommandTimeout is in seconds. 100000000 seconds is about 1157 days, so a slow ALTER
            ' on a large table is not cut off by the client.
            cmd.CommandTimeout = 100000000
            ' For DDL such as ALTER TABLE, SqlClient reports -1 rows affected, and -1 <> 0 is
            ' True, so a successful run returns True. A failure surfaces as an exception rather
            ' than as False.
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            ' Rewraps the error as a plain Exception carrying only the message. Callers therefore
            ' cannot catch SqlException by type here, and the original exception is not attached
            ' as an inner exception.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates SEPARACIONES_DESPACHO in one batch: the table, a three-column clustered key and two
    ''' checked foreign keys. The batch needs SEPARACIONES_DETALLE and CABECERA_KARDEX to exist
    ''' already.
    ''' </summary>
    Public Shared Function Tabla_Add_SEPARACIONES_DESPACHO() As Boolean
        If Existe_Tabla("SEPARACIONES_DESPACHO") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        ' The key (IDSEPARACION, CODIGO_PRODUCTO, IDKARDEX) allows one row per separation product
        ' per kardex id. With IGNORE_DUP_KEY OFF, a repeat of that triple is rejected. decimal(18,
        ' 8) keeps 10 digits before the point and 8 after, so the largest value is
        ' 9999999999.99999999. WITH CHECK validates existing rows as each constraint is added, and
        ' the following CHECK CONSTRAINT leaves it enabled.
        sql = "CREATE TABLE [dbo].[SEPARACIONES_DESPACHO]( " & _
              "	[IDSEPARACION] [int] NOT NULL," & _
              "	[CODIGO_PRODUCTO] [varchar](20) NOT NULL," & _
              "	[CANTIDAD_DESPACHO] [decimal](18, 8) NULL," & _
              "	[IDKARDEX] [int] NOT NULL, CONSTRAINT [XPKSEPARACIONES_DESPACHO] PRIMARY KEY CLUSTERED " & _
              "( " & _
              "	[IDSEPARACION] ASC," & _
              "	[CODIGO_PRODUCTO] ASC, " & _
              "	[IDKARDEX] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
              ") ON [PRIMARY] " & _
              "ALTER TABLE [dbo].[SEPARACIONES_DESPACHO]  WITH CHECK ADD  CONSTRAINT [R_79929999] FOREIGN KEY([IDSEPARACION], [CODIGO_PRODUCTO]) " & _
              "REFERENCES [dbo].[SEPARACIONES_DETALLE] ([IDSEPARACION], [CODIGO_PRODUCTO]) " & _
              "ALTER TABLE [dbo].[SEPARACIONES_DESPACHO] CHECK CONSTRAINT [R_79929999] " & _
              "ALTER TABLE [dbo].[SEPARACIONES_DESPACHO]  WITH CHECK ADD  CONSTRAINT [R_79930999] FOREIGN KEY([IDKARDEX]) " & _
              "REFERENCES [dbo].[CABECERA_KARDEX] ([IDKARDEX]) " & _
              "ALTER TABLE [dbo].[SEPARACIONES_DESPACHO] CHECK CONSTRAINT [R_79930999] "

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            ' Same -1-for-DDL outcome as the column steps: once the batch completes, the function
            ' returns True.
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds nullable flag_separacion char(1) to cabecera_kardex. SEPARACIONES_DESPACHO references
    ''' that table by IDKARDEX only, so this step and the table creation do not depend on each
    ''' other's order.
    ''' </summary>
    Public Shared Function Campo_add_flag_separacion_cabecera_kardex() As Boolean
        If Existe_Campo("flag_separacion", "cabecera_kardex") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table cabecera_kardex add flag_separacion char(1) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds obs_rechazado varchar(150) to compras_orden_cabecera, so the column holds at most 150
    ''' characters per row.
    ''' </summary>
    Public Shared Function Campo_add_obs_rechazado_compras_orden_cabecera() As Boolean
        If Existe_Campo("obs_rechazado", "compras_orden_cabecera") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table compras_orden_cabecera add obs_rechazado varchar(150) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same varchar(150) shape as obs_rechazado on the same table. Each column has its own
    ''' existence check, so either can be present without the other.
    ''' </summary>
    Public Shared Function Campo_add_obs_atendido_compras_orden_cabecera() As Boolean
        If Existe_Campo("obs_atendido", "compras_orden_cabecera") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table compras_orden_cabecera add obs_atendido varchar(150) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds doc_ticket_boleta, one of several char(3) columns added to comercial_parametros by
    ''' separate steps. char pads shorter values with trailing spaces, so 'B1' is stored as 'B1 ',
    ''' which matters when code compares the value.
    ''' </summary>
    Public Shared Function Campo_add_doc_ticket_boleta_comercial_parametros() As Boolean
        If Existe_Campo("doc_ticket_boleta", "comercial_parametros") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table comercial_parametros add doc_ticket_boleta char(3) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same char(3) nullable shape as doc_ticket_boleta. Because each comercial_parametros column
    ''' has its own check, a database missing only some of them gets just those added.
    ''' </summary>
    Public Shared Function Campo_add_doc_boleta_manual_comercial_parametros() As Boolean
        If Existe_Campo("doc_boleta_manual", "comercial_parametros") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table comercial_parametros add doc_boleta_manual char(3) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds doc_ticket_factura char(3) to comercial_parametros through its own independent check.
    ''' </summary>
    Public Shared Function Campo_add_doc_ticket_factura_comercial_parametros() As Boolean
        If Existe_Campo("doc_ticket_factura", "comercial_parametros") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table comercial_parametros add doc_ticket_factura char(3) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds doc_factura_manual char(3) to comercial_parametros; like its siblings it is nullable
    ''' with no default.
    ''' </summary>
    Public Shared Function Campo_add_doc_factura_manual_comercial_parametros() As Boolean
        If Existe_Campo("doc_factura_manual", "comercial_parametros") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table comercial_parametros add doc_factura_manual char(3) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds doc_ticket_notacredito char(3) to comercial_parametros through its own existence check.
    ''' </summary>
    Public Shared Function Campo_add_doc_ticket_notacredito_comercial_parametros() As Boolean
        If Existe_Campo("doc_ticket_notacredito", "comercial_parametros") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table comercial_parametros add doc_ticket_notacredito char(3) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds doc_notacredito_manual char(3). Rows that existed before the column was added hold NULL
    ''' here, so code reading it must handle NULL.
    ''' </summary>
    Public Shared Function Campo_add_doc_notacredito_manual_comercial_parametros() As Boolean
        If Existe_Campo("doc_notacredito_manual", "comercial_parametros") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table comercial_parametros add doc_notacredito_manual char(3) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idcolor as a nullable integer to empresas. No foreign key is declared, so the schema
    ''' ties its values to no other table.
    ''' </summary>
    Public Shared Function Campo_add_idcolor_empresas() As Boolean
        If Existe_Campo("idcolor", "empresas") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table empresas add idcolor integer "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates COMERCIAL_DEPOSITOS_GARANTIAS_DETALLE. It declares no foreign keys, so it can be
    ''' created in any order relative to the other tables.
    ''' </summary>
    Public Shared Function Tabla_Add_COMERCIAL_DEPOSITOS_GARANTIAS_DETALLE() As Boolean
        If Existe_Tabla("COMERCIAL_DEPOSITOS_GARANTIAS_DETALLE") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        ' secuencia is IDENTITY(1,1) but is not in the clustered key (iddeposito,
        ' codigo_producto). A deposit can therefore hold each product once; a second row for the
        ' same pair fails even though its secuencia differs. cantidad is decimal(18, 4): 14 digits
        ' before the point, 4 after.
        sql = "CREATE TABLE [dbo].[COMERCIAL_DEPOSITOS_GARANTIAS_DETALLE]( " & _
              "	[iddeposito] [int] NOT NULL, " & _
              "	[codigo_producto] [varchar](20) NOT NULL, " & _
              "	[secuencia] [int] IDENTITY(1,1) NOT NULL, " & _
              "	[cantidad] [decimal](18, 4) NULL, " & _
              "	[codigo_unimed] [char](2) NULL, " & _
              "	[descripcion] [varchar](250) NULL, " & _
              " CONSTRAINT [PK__INVENTAR__036rtet3459BE99] PRIMARY KEY CLUSTERED (" & _
              "	 " & _
              "	[iddeposito] ASC, " & _
              "	[codigo_producto] ASC " & _
              ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates CONTRATOS keyed by IDCONTRATO. The key has no IDENTITY, so every insert must supply
    ''' its own id.
    ''' </summary>
    Public Shared Function Tabla_Add_CONTRATOS() As Boolean
        If Existe_Tabla("CONTRATOS") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        ' DOCUMENTO uses the text type, which is stored as large-object data. TEXTIMAGE_ON
        ' [PRIMARY] places that data in the PRIMARY filegroup with the table.
        sql = "CREATE TABLE [dbo].[CONTRATOS]( " & _
              "	[IDCONTRATO] [int] NOT NULL, " & _
              "	[CONTRATO] [varchar](100) NULL, " & _
              "	[DOCUMENTO] [text] NULL, " & _
              " CONSTRAINT [PK_CONTRATOS] PRIMARY KEY CLUSTERED  ( " & _
              "	[IDCONTRATO] ASC " & _
              ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable integer idkardex to produccion_costos. No foreign key is declared, unlike
    ''' the IDKARDEX column in SEPARACIONES_DESPACHO, so the schema does not check it against
    ''' CABECERA_KARDEX.
    ''' </summary>
    Public Shared Function Campo_add_idkardex_produccion_costos() As Boolean
        If Existe_Campo("idkardex", "produccion_costos") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table produccion_costos add idkardex integer "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds tipo_impresion char(1) to documentos as a one-character code column. Like every column
    ''' this class adds, it is nullable.
    ''' </summary>
    Public Shared Function Campo_add_tipo_impresion_documentos() As Boolean
        If Existe_Campo("tipo_impresion", "documentos") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table documentos add tipo_impresion char(1) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' doc_ticket joins the other comercial_parametros char(3) columns with its own check, so
    ''' running it before or after doc_ticket_boleta changes neither.
    ''' </summary>
    Public Shared Function Campo_add_doc_ticket_comercial_parametros() As Boolean
        If Existe_Campo("doc_ticket", "comercial_parametros") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table comercial_parametros add doc_ticket char(3) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates erp_plantilla_consultas keyed by idplantilla with no IDENTITY. archivo is text,
    ''' hence TEXTIMAGE_ON. borrado is a nullable bit, so a row can hold 1, 0 or NULL.
    ''' </summary>
    Public Shared Function Tabla_Add_erp_plantilla_consultas() As Boolean
        If Existe_Tabla("erp_plantilla_consultas") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "CREATE TABLE [dbo].[erp_plantilla_consultas]( " & _
              "	[idplantilla] [int] NOT NULL," & _
              "	[idtipo] [smallint] NULL," & _
              "	[codigo_usuario] [varchar](20) NULL," & _
              "	[plantilla] [varchar](80) NULL," & _
              "	[archivo] [text] NULL," & _
              "	[borrado] [bit] NULL, CONSTRAINT [PK_erp_plantilla_consultas] PRIMARY KEY CLUSTERED " & _
              "( " & _
              "	[idplantilla] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
              ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates SEPARACIONES_DEVOLUCION. Like SEPARACIONES_DESPACHO, it references
    ''' SEPARACIONES_DETALLE on (IDSEPARACION, CODIGO_PRODUCTO), so that table must exist first.
    ''' </summary>
    Public Shared Function Tabla_Add_SEPARACIONES_DEVOLUCION() As Boolean
        If Existe_Tabla("SEPARACIONES_DEVOLUCION") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        ' SECUENCIA is IDENTITY and part of the clustered key, so one separation product can hold
        ' many rows. For example, two returns of product X on separation 5 get keys (5, X, n) and
        ' (5, X, n+1). CANTIDAD_DEVUELTA uses the same decimal(18, 8) as CANTIDAD_DESPACHO.
        sql = "CREATE TABLE [dbo].[SEPARACIONES_DEVOLUCION]( " & _
              "	[IDSEPARACION] [int] NOT NULL, " & _
              "	[CODIGO_PRODUCTO] [varchar](20) NOT NULL, " & _
              "	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL, " & _
              "	[CANTIDAD_DEVUELTA] [decimal](18, 8) NULL, " & _
              " CONSTRAINT [PK_SEPARACION_DEVOLUCIONES] PRIMARY KEY CLUSTERED  ( " & _
              "	[IDSEPARACION] ASC, " & _
              "	[CODIGO_PRODUCTO] ASC, " & _
              "	[SECUENCIA] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
              ") ON [PRIMARY] " & _
              "ALTER TABLE [dbo].[SEPARACIONES_DEVOLUCION]  WITH CHECK ADD  CONSTRAINT [FK_SEPARACION_DEVOLUCIONES_SEPARACIONES_DETALLE] FOREIGN KEY([IDSEPARACION], [CODIGO_PRODUCTO]) " & _
              "REFERENCES [dbo].[SEPARACIONES_DETALLE] ([IDSEPARACION], [CODIGO_PRODUCTO]) " & _
              "ALTER TABLE [dbo].[SEPARACIONES_DEVOLUCION] CHECK CONSTRAINT [FK_SEPARACION_DEVOLUCIONES_SEPARACIONES_DETALLE] "

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds flag_notacredito char(1) to cabecera_documento. Together with flag_venta_inafecta and
    ''' flag_transferencia_gratuita, this puts three one-character flags on that table through
    ''' independent steps.
    ''' </summary>
    Public Shared Function Campo_add_flag_notacredito_cabecera_documento() As Boolean
        If Existe_Campo("flag_notacredito", "cabecera_documento") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table cabecera_documento add flag_notacredito char(1) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds flag_acuerdo char(1) to compras_orden_detalle, a different table from the one that
    ''' receives the obs_rechazado and obs_atendido columns.
    ''' </summary>
    Public Shared Function Campo_add_flag_acuerdo_compras_orden_detalle() As Boolean
        If Existe_Campo("flag_acuerdo", "compras_orden_detalle") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table compras_orden_detalle add flag_acuerdo char(1) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds idkardex_consignacion int to cabecera_kardex. No foreign key is declared, so the schema
    ''' does not require it to match an existing IDKARDEX.
    ''' </summary>
    Public Shared Function Campo_add_idkardex_consignacion_cabecera_kardex() As Boolean
        If Existe_Campo("idkardex_consignacion", "cabecera_kardex") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table cabecera_kardex add idkardex_consignacion int "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds flag_venta_inafecta char(1) to cabecera_documento; it is nullable with no default, so
    ''' existing documents hold NULL.
    ''' </summary>
    Public Shared Function Campo_add_flag_venta_inafecta_cabecera_documento() As Boolean
        If Existe_Campo("flag_venta_inafecta", "cabecera_documento") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table cabecera_documento add flag_venta_inafecta char(1) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds flag_transferencia_gratuita char(1) to cabecera_documento through the same
    ''' check-then-alter path as the other flags.
    ''' </summary>
    Public Shared Function Campo_add_flag_transferencia_gratuita_cabecera_documento() As Boolean
        If Existe_Campo("flag_transferencia_gratuita", "cabecera_documento") > 0 Then
            Return True
        End If
        Dim sql As String
        Dim cmd As System.Data.Common.DbCommand
        Dim db As SqlDatabase

        sql = "alter table cabecera_documento add flag_transferencia_gratuita char(1) "


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)


        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
