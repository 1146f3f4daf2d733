' Brings an existing SQL Server database up to a required schema: it creates the price-list tables
' (header, detail, detail item) and a sales-channel table, and adds single columns to document,
' movement and kardex tables. Every method follows the same path: it asks Existe_Tabla or
' Existe_Campo whether the object is already there and returns True at once if so, otherwise it
' builds one DDL string, runs it through an Enterprise Library SqlDatabase opened on
' General.Conexion, and returns the ExecuteNonQuery count as a Boolean. Because of the existence
' checks the methods can run on every start-up. Call order matters: the header table must come
' before the detail table, which must come before the detail-item table, and each added column
' needs its target table to exist already.
Imports TelviZo.BusinessEntities
Imports TelviZo.SPM
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices
Partial Public Class EntityMapper


#Region "Tablas"
    ''' <summary>
    ''' Creates LISTA_PRECIOS_CABECERA with its primary key and three foreign keys. It returns True
    ''' without touching the database when Existe_Tabla reports the table. It must run before
    ''' Tabla_Add_LISTA_PRECIOS_DETALLE and before both Campo_add methods on lista_precios_cabecera,
    ''' because those depend on this table.
    ''' </summary>
    Public Shared Function Tabla_Add_LISTA_PRECIOS_CABECERA() As Boolean

        ' Any count above zero counts as present. The method returns before a command or
        ' connection object is built, so a repeat call costs only the lookup.
        If Existe_Tabla("LISTA_PRECIOS_CABECERA") > 0 Then
            Return True
        End If


        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        ' All DDL is sent as one batch. M_ESTADOS, AUDITORIA_TABLA and M_MONEDA, plus the
        ' user-defined type CODIGO2, must already exist or the batch raises an error. IDLISTA is a
        ' plain int with no IDENTITY, so whoever inserts rows must supply the key. SET
        ' ANSI_PADDING OFF comes after CREATE TABLE, so it doesn't change how these columns were
        ' defined.
        Dim strSQL As String = " CREATE TABLE [dbo].[LISTA_PRECIOS_CABECERA]( " &
"	[IDLISTA] [int] NOT NULL," &
"	[LISTA] [varchar](20) NULL," &
"	[CODIGO_ESTADO] [char](2) NULL," &
"	[IDAUDITORIA] [int] NULL," &
"	[CODIGO_MONEDA] [dbo].[CODIGO2] NULL," &
" CONSTRAINT [XPKLISTA_PRECIOS_CABECERA] PRIMARY KEY CLUSTERED  " &
"( " &
"	[IDLISTA] ASC " &
" )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
" ) ON [PRIMARY] " &
" SET ANSI_PADDING OFF " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_546] FOREIGN KEY([CODIGO_ESTADO]) " &
" REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO]) " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_CABECERA] CHECK CONSTRAINT [R_546] " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_547] FOREIGN KEY([IDAUDITORIA]) " &
" REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA]) " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_CABECERA] CHECK CONSTRAINT [R_547] " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_550] FOREIGN KEY([CODIGO_MONEDA]) " &
" REFERENCES [dbo].[M_MONEDA] ([codigo_moneda]) " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_CABECERA] CHECK CONSTRAINT [R_550] "

        ' A new SqlDatabase is built from General.Conexion on each call, so the methods share no
        ' connection state. Each one sees whatever connection string is current when it runs.
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            ' The value is in seconds. 100,000,000 s is about 1,157 days, so a slow DDL run is in
            ' practice never cut off by the client.
            cmd.CommandTimeout = 100000000
            ' For a batch of only DDL and SET statements, ADO.NET's ExecuteNonQuery returns -1
            ' because no rows are affected. -1 is nonzero, so it converts to True on return. The
            ' Boolean is therefore True both when the table already existed and when it was just
            ' created.
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            ' Callers receive a plain System.Exception that carries only the message text. The
            ' original SqlException type, error number and stack trace don't reach them.
            Throw New System.Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates LISTA_PRECIOS_DETALLE, the link table between a price list and its products. Its
    ''' foreign key on IDLISTA points at LISTA_PRECIOS_CABECERA, so that table and PRODUCTOS must
    ''' already exist when this runs.
    ''' </summary>
    Public Shared Function Tabla_Add_LISTA_PRECIOS_DETALLE() As Boolean

        If Existe_Tabla("LISTA_PRECIOS_DETALLE") > 0 Then
            Return True
        End If


        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        ' The primary key is the pair (IDLISTA, CODIGO_PRODUCTO), so one product can appear once
        ' per list. The constraints are added WITH NOCHECK and then enabled with CHECK CONSTRAINT.
        ' On a table this new there are no rows to skip, so every later insert is still checked
        ' against both parents.
        Dim strSQL As String = " CREATE TABLE [dbo].[LISTA_PRECIOS_DETALLE]( " &
"	[IDLISTA] [int] NOT NULL, " &
"	[CODIGO_PRODUCTO] [varchar](20) NOT NULL, " &
" CONSTRAINT [XPKLISTA_PRECIOS_DETALLE] PRIMARY KEY CLUSTERED  " &
"( " &
"	[IDLISTA] ASC, " &
"	[CODIGO_PRODUCTO] ASC " &
" )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
" ) ON [PRIMARY] " &
" SET ANSI_PADDING OFF " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE]  WITH NOCHECK ADD  CONSTRAINT [R_544] FOREIGN KEY([IDLISTA]) " &
" REFERENCES [dbo].[LISTA_PRECIOS_CABECERA] ([IDLISTA]) " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE] CHECK CONSTRAINT [R_544] " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE]  WITH NOCHECK ADD  CONSTRAINT [R_545] FOREIGN KEY([CODIGO_PRODUCTO]) " &
" REFERENCES [dbo].[PRODUCTOS] ([CODIGO_PRODUCTO]) " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE] CHECK CONSTRAINT [R_545] "

        ' Same execution path as the header method: new database object, unbounded timeout, and
        ' the non-query count returned as the Boolean.
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates LISTA_PRECIOS_DETALLE_ITEM, which holds one price row per list, product and price
    ''' type. It needs LISTA_PRECIOS_DETALLE, M_PRECIOS and AUDITORIA_TABLA to exist first, so it
    ''' has to run after Tabla_Add_LISTA_PRECIOS_DETALLE.
    ''' </summary>
    Public Shared Function Tabla_Add_LISTA_PRECIOS_DETALLE_ITEM() As Boolean

        If Existe_Tabla("LISTA_PRECIOS_DETALLE_ITEM") > 0 Then
            Return True
        End If


        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        ' R_548 is a composite foreign key. (IDLISTA, CODIGO_PRODUCTO) must match an existing
        ' detail row in the same column order as that table's primary key. PRECIO is
        ' decimal(12,4), so it holds at most eight integer digits, for example 12345678.1234. The
        ' PORCENTAJE, PRECIO_VENTA and FLAG user types must already be defined in the database.
        Dim strSQL As String = " CREATE TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM]( " &
"	[IDLISTA] [int] NOT NULL, " &
"	[CODIGO_PRODUCTO] [varchar](20) NOT NULL, " &
"	[IDPRECIO] [int] NOT NULL, " &
"	[IDAUDITORIA] [int] NULL, " &
"	[PRECIO] [decimal](12, 4) NULL, " &
"	[PORC_DESCUENTO] [dbo].[PORCENTAJE] NULL, " &
"	[PRECIO_OFERTA] [dbo].[PRECIO_VENTA] NULL, " &
"	[FLAG_PRECIO_OFERTA] [dbo].[FLAG] NULL, " &
" CONSTRAINT [XPKLISTA_PRECIOS_DETALLE_ITEM] PRIMARY KEY CLUSTERED  " &
"(" &
"	[IDLISTA] ASC, " &
"	[CODIGO_PRODUCTO] ASC, " &
"	[IDPRECIO] ASC " &
" )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
" ) ON [PRIMARY] " &
" SET ANSI_PADDING OFF " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM]  WITH NOCHECK ADD  CONSTRAINT [R_548] FOREIGN KEY([IDLISTA], [CODIGO_PRODUCTO]) " &
" REFERENCES [dbo].[LISTA_PRECIOS_DETALLE] ([IDLISTA], [CODIGO_PRODUCTO]) " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM] CHECK CONSTRAINT [R_548] " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM]  WITH NOCHECK ADD  CONSTRAINT  [R_549] FOREIGN KEY([IDPRECIO]) " &
" REFERENCES [dbo].[M_PRECIOS] ([IDPRECIO]) " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM] CHECK CONSTRAINT [R_549] " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM]  WITH NOCHECK ADD  CONSTRAINT [R_551] FOREIGN KEY([IDAUDITORIA]) " &
" REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA]) " &
" ALTER TABLE [dbo].[LISTA_PRECIOS_DETALLE_ITEM] CHECK CONSTRAINT [R_551] "

        ' If any statement in the batch fails, the error arrives in the Catch below. The
        ' statements run with no explicit transaction around them.
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates CLIENTES_CANAL_VENTA, the table of sales channels with their price flag, discount
    ''' percentage and price type. Like the other table methods, it returns True early when
    ''' Existe_Tabla finds the table.
    ''' </summary>
    Public Shared Function Tabla_Add_CLIENTES_CANAL_VENTA() As Boolean

        If Existe_Tabla("CLIENTES_CANAL_VENTA") > 0 Then
            Return True
        End If


        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        ' This is the only primary key in the file declared NONCLUSTERED, so the table has no
        ' clustered index from this script. FLAG_PRECIO is NOT NULL, which means every insert must
        ' give it a value. The foreign keys need AUDITORIA_TABLA and M_ESTADOS to exist.
        Dim strSQL As String = " CREATE TABLE [dbo].[CLIENTES_CANAL_VENTA]( " &
"	[IDCANAL] [int] NOT NULL, " &
"	[CANAL] [varchar](100) NULL, " &
"	[ABREVIADO] [varchar](40) NULL, " &
"	[FLAG_PRECIO] [dbo].[FLAG] NOT NULL, " &
"	[PORC_DESCUENTO] [dbo].[PORCENTAJE] NULL, " &
"	[TIPO_PRECIO] [int] NULL, " &
"	[FLAG_PRECIO_IMPONIBLE] [dbo].[FLAG] NULL, " &
"	[FLAG_PREDETERMINADO] [char](1) NULL, " &
"	[IDAUDITORIA] [int] NULL, " &
"	[CODIGO_ESTADO] [char](2) NULL, " &
" CONSTRAINT [XPKCLIENTES_CANAL_VENTA] PRIMARY KEY NONCLUSTERED  " &
" ( " &
"	[IDCANAL] ASC " &
" )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " &
" ) ON [PRIMARY] " &
" SET ANSI_PADDING OFF " &
" ALTER TABLE [dbo].[CLIENTES_CANAL_VENTA]  WITH CHECK ADD  CONSTRAINT [R_288ss] FOREIGN KEY([IDAUDITORIA]) " &
" REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA]) " &
" ALTER TABLE [dbo].[CLIENTES_CANAL_VENTA] CHECK CONSTRAINT [R_288ss] " &
" ALTER TABLE [dbo].[CLIENTES_CANAL_VENTA]  WITH CHECK ADD  CONSTRAINT [R_289ss] FOREIGN KEY([CODIGO_ESTADO]) " &
" REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO]) " &
" ALTER TABLE [dbo].[CLIENTES_CANAL_VENTA] CHECK CONSTRAINT [R_289ss] "

        ' Runs the channel-table batch through the same execute-and-rethrow sequence as the other
        ' table methods.
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function

#End Region

#Region "campos"

    ''' <summary>
    ''' Each Campo_add method takes the same path. Existe_Campo is called with the column name first
    ''' and the table name second, and a count above zero ends the method with True. Otherwise the
    ''' method adds one nullable column. Because the column is nullable, the ALTER succeeds on a
    ''' table that already has rows, and those rows get NULL.
    ''' </summary>
    Public Shared Function Campo_add_flag_precio_editable_lista_precios_cabecera() As Boolean

        If Existe_Campo("flag_precio_editable", "lista_precios_cabecera") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        ' This needs lista_precios_cabecera to exist, so Tabla_Add_LISTA_PRECIOS_CABECERA has to
        ' run first. The char(1) column has no default, so code reading it must handle NULL on
        ' older rows.
        Dim strSQL As String = "alter table lista_precios_cabecera add flag_precio_editable char(1)"


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Second flag column on the price-list header. It is independent of flag_precio_editable and
    ''' can be added in either order.
    ''' </summary>
    Public Shared Function Campo_add_flag_descuento_editable_lista_precios_cabecera() As Boolean

        If Existe_Campo("flag_descuento_editable", "lista_precios_cabecera") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        ' Same char(1) nullable definition as the price-editable flag, with no default or check
        ' constraint, so any single character is accepted.
        Dim strSQL As String = "alter table lista_precios_cabecera add flag_descuento_editable char(1)"


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds flag_nc_otro_pos to movimiento_documento. This is the first of a run of methods that
    ''' each add one column to that table, each skipped if Existe_Campo already finds it.
    ''' </summary>
    Public Shared Function Campo_add_flag_nc_otro_pos_movimiento_documento() As Boolean

        If Existe_Campo("flag_nc_otro_pos", "movimiento_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table movimiento_documento add flag_nc_otro_pos char(1)"


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' gift_card is varchar(20), so a card code longer than 20 characters makes inserts or updates
    ''' into this column fail with a truncation error.
    ''' </summary>
    Public Shared Function Campo_add_gift_card_movimiento_documento() As Boolean

        If Existe_Campo("gift_card", "movimiento_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table movimiento_documento add gift_card varchar(20)"


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' gift_saldo is decimal(12,2): ten integer digits and two decimals, so the largest value it
    ''' can store is 9999999999.99.
    ''' </summary>
    Public Shared Function Campo_add_gift_saldo_movimiento_documento() As Boolean

        If Existe_Campo("gift_saldo", "movimiento_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table movimiento_documento add gift_saldo decimal(12,2)"


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds the nullable datetime gift_fecha. Existing movements keep NULL here until the
    ''' application writes a date.
    ''' </summary>
    Public Shared Function Campo_add_gift_fecha_movimiento_documento() As Boolean

        If Existe_Campo("gift_fecha", "movimiento_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table movimiento_documento add gift_fecha datetime "


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' nc_saldo has the same decimal(12,2) precision as gift_saldo, so the two balances can be
    ''' compared without a scale change.
    ''' </summary>
    Public Shared Function Campo_add_nc_saldo_movimiento_documento() As Boolean

        If Existe_Campo("nc_saldo", "movimiento_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table movimiento_documento add nc_saldo decimal(12,2)"


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' nc_documento is varchar(20), the same width as gift_card.
    ''' </summary>
    Public Shared Function Campo_add_nc_documento_movimiento_documento() As Boolean

        If Existe_Campo("nc_documento", "movimiento_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table movimiento_documento add nc_documento varchar(20)"


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds nc_fecha as a nullable datetime, the counterpart of gift_fecha for this group of nc_
    ''' columns.
    ''' </summary>
    Public Shared Function Campo_add_nc_fecha_movimiento_documento() As Boolean

        If Existe_Campo("nc_fecha", "movimiento_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table movimiento_documento add nc_fecha datetime "


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' nc_origen is wider, at varchar(80). It is still nullable with no default.
    ''' </summary>
    Public Shared Function Campo_add_nc_origen_movimiento_documento() As Boolean

        If Existe_Campo("nc_origen", "movimiento_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table movimiento_documento add nc_origen varchar(80)"


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' tarjeta_cuotas is a plain int with no check constraint, so zero or negative values are
    ''' accepted by the database.
    ''' </summary>
    Public Shared Function Campo_add_tarjeta_cuotas_movimiento_documento() As Boolean

        If Existe_Campo("tarjeta_cuotas", "movimiento_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table movimiento_documento add tarjeta_cuotas int "


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds idtransaccion_referencia to cabecera_documento as a nullable int. No foreign key is
    ''' created, so the database doesn't check that the value refers to an existing row.
    ''' </summary>
    Public Shared Function Campo_add_idtransaccion_referencia_cabecera_documento() As Boolean

        If Existe_Campo("idtransaccion_referencia", "cabecera_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table cabecera_documento add idtransaccion_referencia int "


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds the char(1) flag_venta_credito to cabecera_documento. Existing documents read NULL, not
    ''' any particular flag value, until they are updated.
    ''' </summary>
    Public Shared Function Campo_add_flag_venta_credito_cabecera_documento() As Boolean

        If Existe_Campo("flag_venta_credito", "cabecera_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table cabecera_documento add flag_venta_credito char(1) "


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds flag_adelanto with the same nullable char(1) shape as the other flags.
    ''' </summary>
    Public Shared Function Campo_add_flag_adelanto_cabecera_documento() As Boolean

        If Existe_Campo("flag_adelanto", "cabecera_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table cabecera_documento add flag_adelanto char(1) "


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' precio_unitario_real is decimal(12,2), while LISTA_PRECIOS_DETALLE_ITEM.PRECIO has four
    ''' decimals. A list price of 12.3456 copied here is rounded by SQL Server to 12.35.
    ''' </summary>
    Public Shared Function Campo_add_precio_unitario_real_detalle_documento() As Boolean

        If Existe_Campo("precio_unitario_real", "detalle_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table detalle_documento add precio_unitario_real decimal(12,2) "


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' porc_descuento_real uses decimal(12,2), not the PORCENTAJE user type, so its range and scale
    ''' are set here rather than by that type.
    ''' </summary>
    Public Shared Function Campo_add_porc_descuento_real_detalle_documento() As Boolean

        If Existe_Campo("porc_descuento_real", "detalle_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table detalle_documento add porc_descuento_real decimal(12,2) "


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' glosa_descuento is varchar(100). It is nullable, so detail rows without a discount can leave
    ''' it empty.
    ''' </summary>
    Public Shared Function Campo_add_glosa_descuento_detalle_documento() As Boolean

        If Existe_Campo("glosa_descuento", "detalle_documento") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = "alter table detalle_documento add glosa_descuento varchar(100) "


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds idtransportista to cabecera_kardex as a nullable int. No foreign key is added, so any
    ''' integer is accepted.
    ''' </summary>
    Public Shared Function Campo_add_idtransportista_cabecera_kardex() As Boolean

        If Existe_Campo("idtransportista", "cabecera_kardex") > 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        ' This is the last column addition in this set. Like the others, it is safe to call again,
        ' because Existe_Campo makes any repeat call return True before the ALTER runs.
        Dim strSQL As String = "alter table cabecera_kardex add idtransportista int "


        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim reg As Integer = db.ExecuteNonQuery(cmd)
            Return reg
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function

#End Region

End Class
