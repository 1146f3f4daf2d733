' Brings an existing SQL Server database up to the schema the rest of the program expects, one
' change per function: each either adds one column to an existing table or creates one missing
' table. Every function first asks Existe_Campo or Existe_Tabla whether the object is already
' there and returns True without touching the database when the count is above zero, so each can
' be called again on a database that already has the change. Otherwise it builds a DDL string,
' runs it on a fresh SqlDatabase built from the shared BusinessEntities.General.Conexion
' connection string, and reports success from ExecuteNonQuery. No transaction spans the functions,
' so a run that fails part-way keeps the changes already made, and a rerun skips them. Any table a
' column function alters must already exist before that function runs.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Adds an int column tarjeta_cuotas to movimiento_documento. The same shape repeats in every
    ''' function below: check, build the statement, execute, rethrow. The notes on this function
    ''' hold for all of them.
    ''' </summary>
    Public Shared Function Campo_add_tarjeta_cuotas_movimiento_documento() As Boolean

        ' Existe_Campo takes the column name first and the table name second, and only a result of
        ' zero or less lets the ALTER run. The check and the ALTER are separate round trips. If
        ' two processes run this at once, both can pass the check, and the second ALTER then fails
        ' with a duplicate-column error that surfaces through the catch below.
        If Existe_Campo("tarjeta_cuotas", "movimiento_documento") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' No default is given, so rows already in movimiento_documento read NULL in the new
        ' column, and code reading it must allow for that.
        QUERY = "alter table movimiento_documento add tarjeta_cuotas int "

        ' A new SqlDatabase is built on each call. Enterprise Library opens and closes a
        ' connection around ExecuteNonQuery, so no connection stays open between these functions.
        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            ' CommandTimeout is in seconds. 100000000 seconds is about 1157 days, far beyond the
            ' 30-second default, so an ALTER that has to lock or rewrite a large table is not cut
            ' off by the client.
            comm.CommandTimeout = 100000000
            ' For DDL such as ALTER TABLE or CREATE TABLE, SqlClient returns -1 rather than a row
            ' count. So -1 <> 0 yields True on success, and a failure shows up as an exception
            ' rather than as a False return.
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            ' Only the message text is carried over. The caller receives a plain Exception rather
            ' than a SqlException, so it cannot branch on the SQL error number, and the original
            ' stack trace is not attached.
            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_idtransaccion_referencia_cabecera_documento() As Boolean

        If Existe_Campo("idtransaccion_referencia", "cabecera_documento") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' idtransaccion_referencia is a plain int with no foreign key, so the database does not
        ' check its value against any other table.
        QUERY = "alter table cabecera_documento add idtransaccion_referencia int "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_flag_venta_credito_cabecera_documento() As Boolean

        If Existe_Campo("flag_venta_credito", "cabecera_documento") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' char(1) holds one character per row for the flag. Existing documents read NULL, not any
        ' flag letter, until something writes the column.
        QUERY = "alter table cabecera_documento add flag_venta_credito char(1) "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_flag_adelanto_cabecera_documento() As Boolean

        If Existe_Campo("flag_adelanto", "cabecera_documento") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' Same one-character flag layout as flag_venta_credito, on the same table; each flag is
        ' checked and added on its own.
        QUERY = "alter table cabecera_documento add flag_adelanto char(1) "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_precio_unitario_real_detalle_documento() As Boolean

        If Existe_Campo("precio_unitario_real", "detalle_documento") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' decimal(12,2) allows ten digits before the point and two after, so the largest value is
        ' 9999999999.99. A value such as 12.345 is stored as 12.35 after SQL Server rounds it to
        ' scale 2.
        QUERY = "alter table detalle_documento add precio_unitario_real decimal(12,2) "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_porc_descuento_real_detalle_documento() As Boolean

        If Existe_Campo("porc_descuento_real", "detalle_documento") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' Same decimal(12,2) type, so a percentage such as 7.125 keeps only two decimals and is
        ' stored as 7.13.
        QUERY = "alter table detalle_documento add porc_descuento_real decimal(12,2) "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_glosa_descuento_detalle_documento() As Boolean

        If Existe_Campo("glosa_descuento", "detalle_documento") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' varchar(100) caps the text at 100 characters. Under the default ANSI_WARNINGS setting,
        ' longer text is rejected with a truncation error rather than cut short.
        QUERY = "alter table detalle_documento add glosa_descuento varchar(100) "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function
    ''' <summary>
    ''' Adds idtransportista to the kardex header table rather than to the document tables altered
    ''' above.
    ''' </summary>
    Public Shared Function Campo_add_idtransportista_cabecera_kardex() As Boolean

        If Existe_Campo("idtransportista", "cabecera_kardex") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' An int column with no foreign key, so any integer is accepted, including ids with no
        ' matching row elsewhere.
        QUERY = "alter table cabecera_kardex add idtransportista int "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_importe_transporte_cabecera_documento() As Boolean

        If Existe_Campo("importe_transporte", "cabecera_documento") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' importe_transporte uses the same decimal(12,2) as the other money columns here, so it
        ' rounds to two decimals in the same way.
        QUERY = "alter table cabecera_documento add importe_transporte decimal(12,2) "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_codigo_gift_cabecera_documento() As Boolean

        If Existe_Campo("codigo_gift", "cabecera_documento") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' codigo_gift is an int, so a code written with leading zeros loses them: "00123" is
        ' stored and read back as 123.
        QUERY = "alter table cabecera_documento add codigo_gift int "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_idmaquinaria_detalle_kardex() As Boolean

        If Existe_Campo("idmaquinaria", "detalle_kardex") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' idmaquinaria goes on detail_kardex, the per-line table, not on cabecera_kardex, so each
        ' kardex line can carry its own value.
        QUERY = "alter table detalle_kardex add idmaquinaria int "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Creates sys_usuarios_empresas when Existe_Tabla reports no table by that name. The function
    ''' name and the constraint name use EMPRESA_USUARIOS, but the check and the CREATE use the
    ''' table name.
    ''' </summary>
    Public Shared Function Tabla_Add_EMPRESA_USUARIOS() As Boolean

        If Existe_Tabla("sys_usuarios_empresas") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' The statement is built by concatenation. Every fragment ends in a space or closes on a
        ' bracket, so tokens from adjacent fragments do not run together.
        QUERY = "CREATE TABLE [dbo].[sys_usuarios_empresas]( "
        QUERY = QUERY & "	[idempresa] [int] NOT NULL, "
        QUERY = QUERY & "	[codigo_usuario] [varchar](30) NOT NULL, "
        ' The composite key (idempresa, codigo_usuario) lets one user belong to several companies
        ' and one company have several users, but each pair can appear only once.
        QUERY = QUERY & " CONSTRAINT [PK_EMPRESA_USUARIOS] PRIMARY KEY CLUSTERED "
        QUERY = QUERY & " ( "
        QUERY = QUERY & "	[idempresa] ASC, "
        QUERY = QUERY & "	[codigo_usuario] ASC "
        ' IGNORE_DUP_KEY = OFF makes inserting an existing pair raise an error instead of skipping
        ' it silently. The other options match the SQL Server defaults for a clustered key.
        QUERY = QUERY & ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] "
        QUERY = QUERY & ") ON [PRIMARY] "

        db = New SqlDatabase(BusinessEntities.General.Conexion)


        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Seven functions from here add columns to inventarios_orden_distribucion_cabecera. Each
    ''' checks only its own column, so they can run in any order among themselves, but the table
    ''' itself must already exist or the ALTER fails.
    ''' </summary>
    Public Shared Function Campo_add_caja_inventarios_orden_distribucion_cabecera() As Boolean

        If Existe_Campo("caja", "inventarios_orden_distribucion_cabecera") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' caja is varchar(50), so longer values are rejected under default settings, as with
        ' glosa_descuento.
        QUERY = "alter table inventarios_orden_distribucion_cabecera add caja varchar(50) "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_total_efectivo_inventarios_orden_distribucion_cabecera() As Boolean

        If Existe_Campo("total_efectivo", "inventarios_orden_distribucion_cabecera") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' total_efectivo, total_noefectivo and por_rendir share decimal(12,2). Nothing in the
        ' schema ties them together, so any relation between these totals is kept only by the code
        ' that writes them.
        QUERY = "alter table inventarios_orden_distribucion_cabecera add total_efectivo decimal(12,2) "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_total_noefectivo_inventarios_orden_distribucion_cabecera() As Boolean

        If Existe_Campo("total_noefectivo", "inventarios_orden_distribucion_cabecera") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        QUERY = "alter table inventarios_orden_distribucion_cabecera add total_noefectivo decimal(12,2) "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_por_rendir_inventarios_orden_distribucion_cabecera() As Boolean

        If Existe_Campo("por_rendir", "inventarios_orden_distribucion_cabecera") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        QUERY = "alter table inventarios_orden_distribucion_cabecera add por_rendir decimal(12,2) "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_idmovimiento_inventarios_orden_distribucion_cabecera() As Boolean

        If Existe_Campo("idmovimiento", "inventarios_orden_distribucion_cabecera") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' idmovimiento is a plain int with no foreign key, so the database does not check that it
        ' matches a movement row.
        QUERY = "alter table inventarios_orden_distribucion_cabecera add idmovimiento int "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_fecha_liquidacion_inventarios_orden_distribucion_cabecera() As Boolean

        If Existe_Campo("fecha_liquidacion", "inventarios_orden_distribucion_cabecera") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' datetime rounds times to steps of about 3 milliseconds and cannot hold .NET
        ' DateTime.MinValue. An unset liquidation date therefore has to be written as NULL.
        QUERY = "alter table inventarios_orden_distribucion_cabecera add fecha_liquidacion datetime "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_codigo_banco_inventarios_orden_distribucion_cabecera() As Boolean

        If Existe_Campo("codigo_banco", "inventarios_orden_distribucion_cabecera") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' char(3) pads shorter codes with trailing spaces, so "01" is stored as "01 ". SQL
        ' comparisons ignore the padding, but string equality in .NET does not, so values read
        ' back may need Trim.
        QUERY = "alter table inventarios_orden_distribucion_cabecera add codigo_banco char(3) "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_cuenta_banco_inventarios_orden_distribucion_cabecera() As Boolean

        If Existe_Campo("cuenta_banco", "inventarios_orden_distribucion_cabecera") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' cuenta_banco uses the same char(3) as codigo_banco, so it is padded the same way, and
        ' any value longer than three characters is rejected.
        QUERY = "alter table inventarios_orden_distribucion_cabecera add cuenta_banco char(3) "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Creates the header table for supplier agreements when Existe_Tabla finds no table named
    ''' ACUERDO_PROVEEDOR_CABECERA.
    ''' </summary>
    Public Shared Function Tabla_Add_ACUERDO_PROVEEDOR_CABECERA() As Boolean

        If Existe_Tabla("ACUERDO_PROVEEDOR_CABECERA") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        QUERY = "CREATE TABLE [dbo].[ACUERDO_PROVEEDOR_CABECERA]( "
        ' idacuerdo has no IDENTITY, so the code that inserts a header must choose the id itself.
        ' A repeated id fails on the primary key.
        QUERY = QUERY & "	[idacuerdo] [int] NOT NULL, "
        QUERY = QUERY & "	[idempresa] [int] NULL, "
        QUERY = QUERY & "	[idpersona] [int] NULL, "
        ' Besides the key, fecha_inicio and fecha_caducidad are the only NOT NULL columns, so
        ' every header row must carry both dates. The schema does not check that the start comes
        ' before the expiry.
        QUERY = QUERY & "	[fecha_inicio] [datetime] NOT NULL, "
        QUERY = QUERY & "	[fecha_caducidad] [datetime] NOT NULL, "
        QUERY = QUERY & "	[codigo_estado] [char](2) NULL, "
        QUERY = QUERY & "	[codigo_moneda] [char](2) NULL, "
        QUERY = QUERY & "	[observacion] [varchar](250) NULL, "
        QUERY = QUERY & "	[idauditoria] [int] NULL, "
        QUERY = QUERY & "	[titulo] [varchar](80) NULL, "
        QUERY = QUERY & "	[fecha_registro] [datetime] NULL, "
        QUERY = QUERY & "	[usuario_aprobacion] [varchar](30) NULL, "
        QUERY = QUERY & " CONSTRAINT [PK_ACUERDO_PROVEEDOR_CABECERA] PRIMARY KEY CLUSTERED "
        QUERY = QUERY & " ( "
        QUERY = QUERY & "	[idacuerdo] ASC "
        QUERY = QUERY & ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] "
        QUERY = QUERY & ") ON [PRIMARY] "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function
    ''' <summary>
    ''' Creates the per-product lines of an agreement. This can run before or after the header
    ''' function, because the statement declares no dependency between the two tables.
    ''' </summary>
    Public Shared Function Tabla_Add_ACUERDO_PROVEEDOR_DETALLE() As Boolean

        If Existe_Tabla("ACUERDO_PROVEEDOR_DETALLE") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        QUERY = "CREATE TABLE [dbo].[ACUERDO_PROVEEDOR_DETALLE]( "
        ' idacuerdo links a detail row to its header by value only. With no foreign key, the
        ' database accepts lines whose header is missing, and deleting a header leaves its lines
        ' in place.
        QUERY = QUERY & "	[idacuerdo] [int] NOT NULL, "
        QUERY = QUERY & "	[codigo_producto] [varchar](20) NOT NULL, "
        QUERY = QUERY & "	[codigo_unimed] [char](2) NULL, "
        ' decimal(18,4) keeps four decimals, unlike the decimal(12,2) columns added elsewhere. For
        ' example, 0.12345 is stored as 0.1235.
        QUERY = QUERY & "	[importe] [decimal](18, 4) NULL, "
        QUERY = QUERY & "	[porc_descuento] [decimal](18, 4) NULL, "
        QUERY = QUERY & "	[let_time] [nvarchar](20) NULL, "
        QUERY = QUERY & "	[producto] [varchar](200) NULL, "
        ' The key (idacuerdo, codigo_producto) allows each product at most once per agreement,
        ' while the same product can appear in different agreements.
        QUERY = QUERY & " CONSTRAINT [PK_ACUERDO_PROVEEDOR_DETALLE] PRIMARY KEY CLUSTERED "
        QUERY = QUERY & " ( "
        QUERY = QUERY & "	[idacuerdo] ASC, "
        QUERY = QUERY & "	[codigo_producto] ASC "
        QUERY = QUERY & ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] "
        QUERY = QUERY & ") ON [PRIMARY] "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    Public Shared Function Campo_add_idalmacen_destino_cabecera_kardex() As Boolean

        If Existe_Campo("idalmacen_destino", "cabecera_kardex") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' idalmacen_destino and idkardex_destino are added by separate functions with separate
        ' checks. If a run stops between them, one column can exist without the other.
        QUERY = "alter table cabecera_kardex add idalmacen_destino int "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function
    Public Shared Function Campo_add_idkardex_destino_cabecera_kardex() As Boolean

        If Existe_Campo("idkardex_destino", "cabecera_kardex") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        QUERY = "alter table cabecera_kardex add idkardex_destino int "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Adds a one-character flag to almacenes_movimientos. Existing rows read NULL until something
    ''' writes the column.
    ''' </summary>
    Public Shared Function Campo_add_flag_itinerante_almacenes_movimientos() As Boolean

        If Existe_Campo("flag_itinerante", "almacenes_movimientos") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        QUERY = "alter table almacenes_movimientos add flag_itinerante char(1) "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function
    Public Shared Function Campo_add_idbandeja_compras_orden_cabecera() As Boolean

        If Existe_Campo("idbandeja", "compras_orden_cabecera") > 0 Then

            Return True

        End If

        Dim comm As DbCommand

        Dim db As Database

        Dim QUERY As String

        ' idbandeja is a plain int on compras_orden_cabecera with no foreign key. Like every
        ' column added here, existing orders read NULL in it.
        QUERY = "alter table compras_orden_cabecera add idbandeja int "

        db = New SqlDatabase(BusinessEntities.General.Conexion)

        comm = db.GetSqlStringCommand(QUERY)

        Try

            comm.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(comm) <> 0)

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function


End Class
