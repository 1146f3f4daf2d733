' Brings the database schema up to the shape the data layer expects by adding missing columns and
' tables, one shared function per object. Each function first asks Existe_Campo or Existe_Tabla
' about the object and returns True at once when the count is positive, so calling it again on an
' updated database issues no DDL. Otherwise it builds a fixed ALTER TABLE or CREATE TABLE text,
' runs it through an Enterprise Library SqlDatabase opened on General.Conexion, and reports the
' outcome as a Boolean. The functions share no state. The only order they need comes from foreign
' keys: ALMACENES, SYS_USUARIOS, SEPARACIONES_DETALLE and CABECERA_KARDEX must already exist
' before the tables that reference them are created.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class EntityMapper

    ''' <summary>
    ''' Adds a nullable int idlinea. The table checked and altered is FAMILIA_SUBLINEAS_PLANCONTABLE
    ''' as written in the SQL, whatever the spelling in the method name.
    ''' </summary>
    Public Shared Function Campo_add_idlinea_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        ' The guard and the ALTER below must name the same column and table. If they drift apart,
        ' the guard keeps passing while the ALTER fails with a duplicate-column error on every
        ' run.
        If Existe_Campo("idlinea", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        ' There is no NOT NULL and no default, so SQL Server can add the column to a table that
        ' already has rows, and those rows get NULL in idlinea.
        strSQL = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add idlinea int "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            ' CommandTimeout is in seconds. 100000000 s is a little over three years, so in
            ' practice the call waits as long as the ALTER needs, including any wait for locks on
            ' a busy table.
            cmd.CommandTimeout = 100000000

            ' ADO.NET returns -1 from ExecuteNonQuery for DDL such as ALTER TABLE. Since -1 <> 0
            ' is True, a successful run reports True, the same as the already-present branch.
            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            ' Only the message text survives. Callers get a plain Exception rather than the
            ' SqlException, so they cannot branch on SQL error numbers.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Nullable int on compras_orden_detalle. It holds whole numbers only, so a fractional quantity
    ''' cannot be stored in this column.
    ''' </summary>
    Public Shared Function Campo_add_cantidad_atendida_solicitud_compras_orden_detalle() As Boolean
        If Existe_Campo("cantidad_atendida_solicitud", "compras_orden_detalle") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table compras_orden_detalle add cantidad_atendida_solicitud int "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This is the sibling column of cantidad_atendida_solicitud. The two checks are independent,
    ''' so either column can be added first.
    ''' </summary>
    Public Shared Function Campo_add_cantidad_atendida_proforma_compras_orden_detalle() As Boolean
        If Existe_Campo("cantidad_atendida_proforma", "compras_orden_detalle") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table compras_orden_detalle add cantidad_atendida_proforma int "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This is a datetime column. Existing detail rows get NULL, which any reader of fecha_entrega
    ''' has to allow.
    ''' </summary>
    Public Shared Function Campo_add_fecha_entrega_compras_orden_detalle() As Boolean
        If Existe_Campo("fecha_entrega", "compras_orden_detalle") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table compras_orden_detalle add fecha_entrega datetime "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates ALMACENES_USUARIOS, a link table pairing an IDALMACEN with a CODIGO_USUARIO.
    ''' </summary>
    Public Shared Function Tabla_Add_ALMACENES_USUARIOS() As Boolean
        If Existe_Tabla("ALMACENES_USUARIOS") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        ' This is one batch of four statements separated only by whitespace: the CREATE TABLE,
        ' then the composite clustered primary key, then a foreign key to ALMACENES(IDALMACEN),
        ' then one to SYS_USUARIOS(CODIGO_USUARIO). The key makes each warehouse/user pair unique,
        ' so inserting the same pair twice fails. With ON DELETE NO ACTION, deleting a referenced
        ' ALMACENES or SYS_USUARIOS row fails while a pair still points at it.
        strSQL = "CREATE TABLE ALMACENES_USUARIOS (  " _
                & "    IDALMACEN             integer  NOT NULL ,  " _
                & "    CODIGO_USUARIO        varchar(15)  NOT NULL ) ALTER TABLE ALMACENES_USUARIOS  " _
                & "    ADD CONSTRAINT  XPKALMACENES_USUARIOS PRIMARY KEY   CLUSTERED  (IDALMACEN  ASC,CODIGO_USUARIO  ASC) ALTER TABLE ALMACENES_USUARIOS  " _
                & "    ADD CONSTRAINT  R_588999 FOREIGN KEY (IDALMACEN) REFERENCES   ALMACENES(IDALMACEN)    " _
                & "      ON DELETE NO ACTION    " _
                & "      ON UPDATE NO ACTION ALTER TABLE ALMACENES_USUARIOS  " _
                & "    ADD CONSTRAINT  R_589999 FOREIGN KEY (CODIGO_USUARIO) REFERENCES   SYS_USUARIOS(CODIGO_USUARIO)    " _
                & "      ON DELETE NO ACTION    " _
                & "      ON UPDATE NO ACTION "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)


        Try
            ' The batch is sent as a single command, so the same timeout covers all four
            ' statements together.
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates INVENTARIOS_MAQUINARIAS, keyed by idMaquinaria alone.
    ''' </summary>
    Public Shared Function Tabla_Add_INVENTARIOS_MAQUINARIAS() As Boolean
        If Existe_Tabla("INVENTARIOS_MAQUINARIAS") > 0 Then Return True

        Dim cmd As Common.DbCommand
        Dim strSQL As String
        ' idMaquinaria is a plain int with no IDENTITY, so every insert must supply its own unique
        ' value. Every other column is nullable. Unlike the other CREATE TABLE texts, this one
        ' adds no foreign keys, so idempresa is not checked against any table.
        strSQL = "CREATE TABLE [dbo].[INVENTARIOS_MAQUINARIAS](" _
                & " 	[idMaquinaria] [int] NOT NULL," _
                & " 	[tipo] [varchar](50) NULL," _
                & " 	[serie] [varchar](20) NULL," _
                & " 	[descripcion] [varchar](250) NULL," _
                & " 	[marca] [varchar](80) NULL," _
                & " 	[modelo] [varchar](80) NULL," _
                & " 	[idempresa] [int] NULL," _
                & " 	[codigo] [varchar](80) NULL," _
                & " 	[codigo_estado] [char](2) NULL, " _
                & " CONSTRAINT [PK_INVENTARIOS_MAQUINARIAS] PRIMARY KEY CLUSTERED " _
                & "(" _
                & " 	[idMaquinaria] ASC " _
                & ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " _
                & ") ON [PRIMARY] "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a char(1) column on documentos_series, which holds exactly one character or NULL.
    ''' </summary>
    Public Shared Function Campo_add_flag_impresion_documento_documentos_series() As Boolean
        If Existe_Campo("flag_impresion_documento", "documentos_series") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table documentos_series add flag_impresion_documento char(1) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This is the first of twelve independent column additions to m_sucursales; run together on a
    ''' bare table, they add all twelve. IDEMPRESA is a nullable integer with no foreign key.
    ''' </summary>
    Public Shared Function Campo_add_IDEMPRESA_m_sucursales() As Boolean
        If Existe_Campo("IDEMPRESA", "m_sucursales") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table m_sucursales add IDEMPRESA integer "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' With the default ANSI settings, a NOMBRE_TIENDA value longer than 80 characters is rejected
    ''' by SQL Server with a truncation error rather than being cut short.
    ''' </summary>
    Public Shared Function Campo_add_NOMBRE_TIENDA_m_sucursales() As Boolean
        If Existe_Campo("NOMBRE_TIENDA", "m_sucursales") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table m_sucursales add NOMBRE_TIENDA varchar(80) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' GIRO_RUBRO allows up to 50 characters, a tighter limit than the 80 used for the name and
    ''' address columns.
    ''' </summary>
    Public Shared Function Campo_add_GIRO_RUBRO_m_sucursales() As Boolean
        If Existe_Campo("GIRO_RUBRO", "m_sucursales") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table m_sucursales add GIRO_RUBRO varchar(50) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' DIRECCION1 and DIRECCION2 are added separately with the same varchar(80) type, so a database
    ''' can end up with only one of them if the other call fails.
    ''' </summary>
    Public Shared Function Campo_add_DIRECCION1_m_sucursales() As Boolean
        If Existe_Campo("DIRECCION1", "m_sucursales") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table m_sucursales add DIRECCION1 varchar(80) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This shares its shape with DIRECCION1. Its own guard means it runs even when DIRECCION1
    ''' already existed.
    ''' </summary>
    Public Shared Function Campo_add_DIRECCION2_m_sucursales() As Boolean
        If Existe_Campo("DIRECCION2", "m_sucursales") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table m_sucursales add DIRECCION2 varchar(80) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' TELEFONO is stored as text, so leading zeros, spaces and symbols are kept. The limit is 20
    ''' characters.
    ''' </summary>
    Public Shared Function Campo_add_TELEFONO_m_sucursales() As Boolean
        If Existe_Campo("TELEFONO", "m_sucursales") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table m_sucursales add TELEFONO varchar(20) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDALMACEN is a plain integer here. Unlike ALMACENES_USUARIOS above, no foreign key ties it
    ''' to ALMACENES.
    ''' </summary>
    Public Shared Function Campo_add_IDALMACEN_m_sucursales() As Boolean
        If Existe_Campo("IDALMACEN", "m_sucursales") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table m_sucursales add IDALMACEN integer "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDLISTA, IDPRECIO and IDCANAL are likewise plain nullable integers with no constraint, so
    ''' any int value is accepted.
    ''' </summary>
    Public Shared Function Campo_add_IDLISTA_m_sucursales() As Boolean
        If Existe_Campo("IDLISTA", "m_sucursales") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table m_sucursales add IDLISTA integer "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The check and the ALTER both use IDPRECIO. Existing branch rows get NULL.
    ''' </summary>
    Public Shared Function Campo_add_IDPRECIO_m_sucursales() As Boolean
        If Existe_Campo("IDPRECIO", "m_sucursales") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table m_sucursales add IDPRECIO integer "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDCANAL gets the same nullable-integer treatment as the two columns before it.
    ''' </summary>
    Public Shared Function Campo_add_IDCANAL_m_sucursales() As Boolean
        If Existe_Campo("IDCANAL", "m_sucursales") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table m_sucursales add IDCANAL integer "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' PUERTO_TICKETERA allows up to 100 characters. This is the widest of the m_sucursales text
    ''' columns added here.
    ''' </summary>
    Public Shared Function Campo_add_PUERTO_TICKETERA_m_sucursales() As Boolean
        If Existe_Campo("PUERTO_TICKETERA", "m_sucursales") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table m_sucursales add PUERTO_TICKETERA varchar(100) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' TIPO_NEGOCIO is char(1): exactly one character, or NULL for rows that existed before the
    ''' column.
    ''' </summary>
    Public Shared Function Campo_add_TIPO_NEGOCIO_m_sucursales() As Boolean
        If Existe_Campo("TIPO_NEGOCIO", "m_sucursales") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table m_sucursales add TIPO_NEGOCIO char(1) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates SEPARACIONES_DESPACHO. It needs SEPARACIONES_DETALLE and CABECERA_KARDEX to exist
    ''' first, because the batch adds foreign keys to both.
    ''' </summary>
    Public Shared Function Tabla_Add_SEPARACIONES_DESPACHO() As Boolean
        If Existe_Tabla("SEPARACIONES_DESPACHO") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        ' The primary key is (IDSEPARACION, CODIGO_PRODUCTO, IDKARDEX), which allows one row per
        ' separation line per kardex header. With IGNORE_DUP_KEY = OFF, a repeat insert raises an
        ' error instead of being skipped. CANTIDAD_DESPACHO is decimal(18, 8), giving 10 digits
        ' before the point and 8 after, so the largest value is 9999999999.99999999. The composite
        ' foreign key must match a primary or unique key on SEPARACIONES_DETALLE(IDSEPARACION,
        ' CODIGO_PRODUCTO), or the batch fails. WITH CHECK validates existing rows, which
        ' trivially passes on the new empty table, and CHECK CONSTRAINT leaves each key enabled.
        strSQL = "CREATE TABLE [dbo].[SEPARACIONES_DESPACHO](" _
                & " 	[IDSEPARACION] [int] NOT NULL," _
                & "	[CODIGO_PRODUCTO] [varchar](20) NOT NULL," _
                & "	[CANTIDAD_DESPACHO] [decimal](18, 8) NULL," _
                & "	[IDKARDEX] [int] NOT NULL," _
                & " CONSTRAINT [XPKSEPARACIONES_DESPACHO] PRIMARY KEY CLUSTERED " _
                & "(" _
                & " 	[IDSEPARACION] ASC," _
                & "	[CODIGO_PRODUCTO] ASC," _
                & " 	[IDKARDEX] ASC " _
                & ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " _
                & ") ON [PRIMARY] " _
                & "ALTER TABLE [dbo].[SEPARACIONES_DESPACHO]  WITH CHECK ADD  CONSTRAINT [R_79929999] FOREIGN KEY([IDSEPARACION], [CODIGO_PRODUCTO]) " _
                & "REFERENCES [dbo].[SEPARACIONES_DETALLE] ([IDSEPARACION], [CODIGO_PRODUCTO]) " _
                & "ALTER TABLE [dbo].[SEPARACIONES_DESPACHO] CHECK CONSTRAINT [R_79929999] " _
                & "ALTER TABLE [dbo].[SEPARACIONES_DESPACHO]  WITH CHECK ADD  CONSTRAINT [R_79930999] FOREIGN KEY([IDKARDEX]) " _
                & "REFERENCES [dbo].[CABECERA_KARDEX] ([IDKARDEX]) " _
                & "ALTER TABLE [dbo].[SEPARACIONES_DESPACHO] CHECK CONSTRAINT [R_79930999] "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            ' As with the other CREATE TABLE batches, a success reports -1 rows from
            ' ExecuteNonQuery, which this comparison turns into True.
            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds flag_separacion on cabecera_kardex, the table SEPARACIONES_DESPACHO references. It is
    ''' independent of that table's creation, so the two calls can run in either order.
    ''' </summary>
    Public Shared Function Campo_add_flag_separacion_cabecera_kardex() As Boolean
        If Existe_Campo("flag_separacion", "cabecera_kardex") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table cabecera_kardex add flag_separacion char(1) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds obs_rechazado, up to 150 characters, on compras_orden_cabecera. Existing orders get
    ''' NULL.
    ''' </summary>
    Public Shared Function Campo_add_obs_rechazado_compras_orden_cabecera() As Boolean
        If Existe_Campo("obs_rechazado", "compras_orden_cabecera") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table compras_orden_cabecera add obs_rechazado varchar(150) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' obs_atendido has the same type and limit as obs_rechazado but its own guard, so each column
    ''' is added on its own.
    ''' </summary>
    Public Shared Function Campo_add_obs_atendido_compras_orden_cabecera() As Boolean
        If Existe_Campo("obs_atendido", "compras_orden_cabecera") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table compras_orden_cabecera add obs_atendido varchar(150) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds doc_ticket_boleta as char(3). Fixed length means a shorter value such as 'B1' is stored
    ''' padded to 'B1 ', which matters when comparing it in client code.
    ''' </summary>
    Public Shared Function Campo_add_doc_ticket_boleta_comercial_parametros() As Boolean
        If Existe_Campo("doc_ticket_boleta", "comercial_parametros") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table comercial_parametros add doc_ticket_boleta char(3) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' doc_boleta_manual has the same char(3) shape on comercial_parametros, with the same
    ''' trailing-space padding for values under three characters.
    ''' </summary>
    Public Shared Function Campo_add_doc_boleta_manual_comercial_parametros() As Boolean
        If Existe_Campo("doc_boleta_manual", "comercial_parametros") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table comercial_parametros add doc_boleta_manual char(3) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This is the last of the three char(3) document columns on comercial_parametros. Existing
    ''' parameter rows get NULL until a value is written.
    ''' </summary>
    Public Shared Function Campo_add_doc_ticket_factura_comercial_parametros() As Boolean
        If Existe_Campo("doc_ticket_factura", "comercial_parametros") > 0 Then Return True
        Dim cmd As Common.DbCommand
        Dim strSQL As String

        strSQL = "alter table comercial_parametros add doc_ticket_factura char(3) "

        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            Return (db.ExecuteNonQuery(cmd) <> 0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
