' Brings the SQL Server database at General.Conexion up to a newer schema by adding columns and
' tables only when they are missing. Each public function first asks Existe_Campo or Existe_Tabla
' whether its target is there and returns True at once if it is, so repeated calls leave the
' schema unchanged. Otherwise it builds a fresh SqlDatabase, runs one text command through
' ExecuteNonQuery and turns the row count into a Boolean. The three secuencia columns are followed
' by a backfill that copies each row's id into the new column. Some calls depend on earlier ones:
' the TIPO_CAMBIO column needs the TRANSFORMACIONES_KARDEX table to exist first.
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

Partial Public Class EntityMapper

    ''' <summary>
    ''' Adds a nullable int idcategoria to almacenes_categorias. Existe_Campo's result is read as a
    ''' count, and any positive value skips the ALTER.
    ''' </summary>
    Public Shared Function Campo_add_idcategoria_almacenes_categorias() As Boolean

        If Existe_Campo("idcategoria", "almacenes_categorias") > 0 Then
            Return True
        End If

        ' ALTER TABLE ADD with no DEFAULT leaves every existing row with NULL in the new column.
        Dim sSql As String = "alter table almacenes_categorias add idcategoria int"
        ' Each call builds its own SqlDatabase from General.Conexion, so these methods share no
        ' connection, command or transaction.
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Try
            ' CommandTimeout is in seconds. 100,000,000 / 31,536,000 is about 3.17 years, so a
            ' long ALTER on a large table is not stopped by the usual 30-second default.
            dbCommand.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer that is implicitly converted to Boolean. Any
            ' nonzero value becomes True, including the -1 reported for DDL statements, and 0
            ' becomes False.
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            ' The new Exception carries only the message text, so callers lose the original
            ' exception type and stack trace. A handler higher up that catches SqlException will
            ' not match it.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates IMPRESORAS with an identity key that starts at 1 and steps by 1. Only the table name
    ''' is checked, so an existing IMPRESORAS with a different layout is left as it is.
    ''' </summary>
    Public Shared Function Tabla_Add_IMPRESORAS() As Boolean

        If Existe_Tabla("IMPRESORAS") > 0 Then
            Return True
        End If

        ' TEXTIMAGE_ON puts the data of the text column CODIGO in the PRIMARY filegroup.
        ' IGNORE_DUP_KEY = OFF makes an insert with a duplicate IDIMPRESORA fail instead of being
        ' skipped.
        Dim sSql As String = "CREATE TABLE [dbo].[IMPRESORAS]( " & _
"	[IDIMPRESORA] [int] IDENTITY(1,1) NOT NULL, " & _
"	[MARCA] [varchar](80) NULL, " & _
"	[OBSERVACIONES] [varchar](100) NULL, " & _
"	[CODIGO] [text] NULL, " & _
"	[IDAUDITORIA] [int] NULL, " & _
"	[USO] [int] NULL, " & _
"	[RUTA] [varchar](100) NULL, " & _
" CONSTRAINT [PK_IMPRESORAS] PRIMARY KEY CLUSTERED " & _
"( " & _
"	[IDIMPRESORA] ASC " & _
")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates FIRMAS_IMAGENES: an identity key idfirma, binary image data in imagen, and
    ''' codigo_usuario of up to 30 characters. Every column except the key accepts NULL.
    ''' </summary>
    Public Shared Function Tabla_Add_FIRMAS_IMAGENES() As Boolean

        If Existe_Tabla("FIRMAS_IMAGENES") > 0 Then
            Return True
        End If

        ' The primary key is named PK_FIRMAS_IMAGENES. Constraint names must be unique within
        ' the schema, so the CREATE fails if another table already uses that name.
        Dim sSql As String = "CREATE TABLE [dbo].[FIRMAS_IMAGENES]( " & _
"	[idfirma] [int] IDENTITY(1,1) NOT NULL, " & _
"	[idempresa] [int] NULL, " & _
"	[codigo_usuario] [varchar](30) NULL, " & _
"	[imagen] [image] NULL, " & _
"	[idauditoria] [int] NULL, " & _
" CONSTRAINT [PK_FIRMAS_IMAGENES] PRIMARY KEY CLUSTERED " & _
"( " & _
"	[idfirma] ASC " & _
")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds doc_notaventa int to comercial_parametros. Existing parameter rows get NULL until
    ''' something writes a value.
    ''' </summary>
    Public Shared Function Campo_add_doc_notaventa_comercial_parametros() As Boolean

        If Existe_Campo("doc_notaventa", "comercial_parametros") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table comercial_parametros add doc_notaventa int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' flag_proyectosc and flag_proyectooc are added by separate methods with separate checks, so
    ''' either column can exist without the other.
    ''' </summary>
    Public Shared Function Campo_add_flag_proyectosc_compras_parametros() As Boolean

        If Existe_Campo("flag_proyectosc", "compras_parametros") > 0 Then
            Return True
        End If

        ' char(1) holds exactly one character per row. Existing rows start as NULL.
        Dim sSql As String = "alter table compras_parametros add flag_proyectosc char(1)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as flag_proyectosc, for the column flag_proyectooc on the same
    ''' compras_parametros table.
    ''' </summary>
    Public Shared Function Campo_add_flag_proyectooc_compras_parametros() As Boolean

        If Existe_Campo("flag_proyectooc", "compras_parametros") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table compras_parametros add flag_proyectooc char(1)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' In SQL Server, integer is a synonym for int, so idproyecto has the same type as the int
    ''' columns added elsewhere.
    ''' </summary>
    Public Shared Function Campo_add_idproyecto_compras_solicitud_cabecera() As Boolean

        If Existe_Campo("idproyecto", "compras_solicitud_cabecera") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table compras_solicitud_cabecera add idproyecto integer"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds secuencia_categoria and then fills it. If the column already exists, the early return
    ''' also skips the backfill, so sequence values already in the table are kept.
    ''' </summary>
    Public Shared Function Campo_add_secuencia_familia_categorias() As Boolean

        If Existe_Campo("secuencia_categoria", "familia_categorias") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table familia_categorias add secuencia_categoria integer"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Dim ok As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            ' The ALTER and the UPDATE run as two commands. SQL Server compiles a batch before
            ' running it, so an UPDATE in the same batch would fail because the new column would
            ' not exist yet.
            ok = db.ExecuteNonQuery(dbCommand)
            ' The Boolean from the backfill is discarded, and ok reflects only the ALTER. If the
            ' backfill throws, the column is already in place, so a retry takes the early return
            ' and the column stays NULL.
            Registro_Update_familia_categorias()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Copies idcategoria into secuencia_categoria for every row, overwriting whatever is there.
    ''' For example, rows with idcategoria 3 and 8 get secuencia 3 and 8, so the starting order
    ''' matches the id order.
    ''' </summary>
    Public Shared Function Registro_Update_familia_categorias() As Boolean

        ' Only the table's existence is checked. If secuencia_categoria is missing, the UPDATE
        ' fails and the error is rethrown, so callers must make sure the column was added first.
        If Existe_Tabla("familia_categorias") = 0 Then
            Return True
        End If

        Dim sSql As String = "update familia_categorias set secuencia_categoria=idcategoria"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Try
            dbCommand.CommandTimeout = 100000000
            ' Here the row count matters: an empty table updates 0 rows and returns False, while
            ' five rows return True.
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds secuencia_linea and then calls Registro_Update_familia_lineas, in the same two-step
    ''' order as the category version.
    ''' </summary>
    Public Shared Function Campo_add_secuencia_familia_lineas() As Boolean

        If Existe_Campo("secuencia_linea", "familia_lineas") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table familia_lineas add secuencia_linea integer"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Dim ok As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            ok = db.ExecuteNonQuery(dbCommand)
            ' Runs only right after the column is created, and its own return value is ignored.
            Registro_Update_familia_lineas()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Sets secuencia_linea = idlinea on every row. An idlinea of 12 gives a secuencia_linea of 12.
    ''' </summary>
    Public Shared Function Registro_Update_familia_lineas() As Boolean

        If Existe_Tabla("familia_lineas") = 0 Then
            Return True
        End If

        Dim sSql As String = "update familia_lineas set secuencia_linea=idlinea"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds secuencia_sublinea and then backfills it with Registro_Update_familia_sublineas.
    ''' </summary>
    Public Shared Function Campo_add_secuencia_familia_sublineas() As Boolean

        If Existe_Campo("secuencia_sublinea", "familia_sublineas") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table familia_sublineas add secuencia_sublinea integer"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Dim ok As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            ok = db.ExecuteNonQuery(dbCommand)
            ' Any failure in the backfill reaches the caller as an exception, even though the
            ' ALTER before it has already been applied.
            Registro_Update_familia_sublineas()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return ok
    End Function

    ''' <summary>
    ''' Sets secuencia_sublinea = idsublinea for every row. A table with no rows makes this return
    ''' False.
    ''' </summary>
    Public Shared Function Registro_Update_familia_sublineas() As Boolean

        If Existe_Tabla("familia_sublineas") = 0 Then
            Return True
        End If

        Dim sSql As String = "update familia_sublineas set secuencia_sublinea=idsublinea"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds codigo_documento char(3) to compras_orden_cabecera. char is fixed length, so a shorter
    ''' value such as 'AB' is stored padded to 'AB '.
    ''' </summary>
    Public Shared Function Campo_add_codigo_documento_compras_orden_cabecera() As Boolean

        If Existe_Campo("codigo_documento", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table compras_orden_cabecera add codigo_documento char(3)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        ' ok stays False only when ExecuteNonQuery returns 0. A failed statement throws instead of
        ' returning False.
        Dim ok As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            ok = db.ExecuteNonQuery(dbCommand)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Adds idempresa int to almacenes_usuarios. Existing rows get NULL.
    ''' </summary>
    Public Shared Function Campo_add_idempresa_almacenes_usuarios() As Boolean

        If Existe_Campo("idempresa", "almacenes_usuarios") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table almacenes_usuarios add idempresa int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Dim ok As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            ok = db.ExecuteNonQuery(dbCommand)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Adds an image column logo to empresas for binary data. Existing companies start with NULL.
    ''' </summary>
    Public Shared Function Campo_add_logo_empresas() As Boolean

        If Existe_Campo("logo", "empresas") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table empresas add logo image"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Dim ok As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            ok = db.ExecuteNonQuery(dbCommand)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Adds the one-character flag_cambio_codigo to almacenes_movimientos.
    ''' </summary>
    Public Shared Function Campo_add_flag_cambio_codigo_almacenes_movimientos() As Boolean

        If Existe_Campo("flag_cambio_codigo", "almacenes_movimientos") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table almacenes_movimientos add flag_cambio_codigo char(1)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Dim ok As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            ok = db.ExecuteNonQuery(dbCommand)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Adds the one-character flag_usuario_referencia to almacenes_movimientos. It is checked
    ''' separately from flag_cambio_codigo.
    ''' </summary>
    Public Shared Function Campo_add_flag_usuario_referencia_almacenes_movimientos() As Boolean

        If Existe_Campo("flag_usuario_referencia", "almacenes_movimientos") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table almacenes_movimientos add flag_usuario_referencia char(1)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Dim ok As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            ok = db.ExecuteNonQuery(dbCommand)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Adds idpersona_referencia int to cabecera_kardex. This creates the column only, with no
    ''' foreign key.
    ''' </summary>
    Public Shared Function Campo_add_idpersona_referencia_cabecera_kardex() As Boolean

        If Existe_Campo("idpersona_referencia", "cabecera_kardex") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table cabecera_kardex add idpersona_referencia int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Dim ok As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            ok = db.ExecuteNonQuery(dbCommand)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Creates TRANSFORMACIONES_KARDEX and TRANSFORMACIONES_PRODUCTOS in one batch, but checks only
    ''' the first name. The batch needs the user type dbo.FLAG, the defaults ENTRADA and
    ''' DEFAULT_BOOLEAN, the rules VALID_ENTRADA_SALIDA and VALID_BOOLEAN, and the keys of PRODUCTOS
    ''' and COMPRAS_ORDEN_CABECERA to exist already.
    ''' </summary>
    Public Shared Function Tabla_Add_TRANSFORMACIONES_KARDEX() As Boolean

        If Existe_Tabla("TRANSFORMACIONES_KARDEX") > 0 Then
            Return True
        End If

        Dim sSql As String = "CREATE TABLE TRANSFORMACIONES_KARDEX( " & _
"    IDTRANSFORMACION      integer  NOT NULL , " & _
"    IDALMACEN             integer    NULL , " & _
"    FECHA                 datetime  NULL , " & _
"    GLOSA                 varchar(100)  NULL, " & _
"    CODIGO_ESTADO         CHAR(2)  NULL, " & _
"    FLAG_APROBACION       CHAR(1)  NULL, " & _
"    FECHA_APROBACION      DATETIME  NULL, " & _
"    USUARIO_APROBACION    VARCHAR(30)  NULL" & _
") " & _
" " & _
"ALTER TABLE TRANSFORMACIONES_KARDEX " & _
"   ADD CONSTRAINT XPKTRANSFORMACIONES_KARDEX PRIMARY KEY  " & _
" CLUSTERED (IDTRANSFORMACION  ASC)" & _
" " & _
"CREATE TABLE TRANSFORMACIONES_PRODUCTOS ( " & _
"    IDTRANSFORMACION      integer  NOT NULL , " & _
"    CODIGO_PRODUCTO       varchar(20)  NULL , " & _
"    ENTRADA_SALIDA        dbo.FLAG  , " & _
"    SECUENCIA             integer  NOT NULL , " & _
"    CANTIDAD              decimal(18,8)  NULL , " & _
"    COSTO_UNITARIO        decimal(18,8)  NULL , " & _
"    FECHA_ENTRADA         datetime  NULL , " & _
"    FECHA_SALIDA          datetime  NULL , " & _
"    IDKARDEX_ENTRADA      integer  NULL , " & _
"    IDKARDEX_SALIDA       integer  NULL , " & _
"    IDORDEN               integer  NULL , " & _
"    FLAG_SERVICIO         dbo.FLAG" & _
" ) " & _
" " & _
"ALTER TABLE TRANSFORMACIONES_PRODUCTOS " & _
"   ADD CONSTRAINT XPKTRANSFORMACIONES_PRODUCTOS PRIMARY KEY  " & _
" CLUSTERED (IDTRANSFORMACION  ASC,SECUENCIA  ASC)" & _
" " & _
"exec sp_bindefault ENTRADA, " & _
"'TRANSFORMACIONES_PRODUCTOS.ENTRADA_SALIDA' " & _
"exec sp_bindefault DEFAULT_BOOLEAN," & _
"'TRANSFORMACIONES_PRODUCTOS.FLAG_SERVICIO' " & _
"exec sp_bindrule VALID_ENTRADA_SALIDA, " & _
"'TRANSFORMACIONES_PRODUCTOS.ENTRADA_SALIDA' " & _
"exec sp_bindrule VALID_BOOLEAN, " & _
"'TRANSFORMACIONES_PRODUCTOS.FLAG_SERVICIO' " & _
"ALTER TABLE TRANSFORMACIONES_PRODUCTOS " & _
"     ADD CONSTRAINT  R_8199876 FOREIGN KEY (IDTRANSFORMACION) " & _
"REFERENCES TRANSFORMACIONES_KARDEX(IDTRANSFORMACION) " & _
"        ON DELETE NO ACTION " & _
"        ON UPDATE NO ACTION " & _
" " & _
"ALTER TABLE TRANSFORMACIONES_PRODUCTOS " & _
"     ADD CONSTRAINT  R_82098765 FOREIGN KEY (CODIGO_PRODUCTO) " & _
"REFERENCES PRODUCTOS(CODIGO_PRODUCTO) " & _
"         ON DELETE NO ACTION " & _
"         ON UPDATE NO ACTION " & _
" " & _
"ALTER TABLE TRANSFORMACIONES_PRODUCTOS " & _
"     ADD CONSTRAINT  R_82198765 FOREIGN KEY (IDORDEN) " & _
"REFERENCES COMPRAS_ORDEN_CABECERA(IDORDEN) " & _
"        ON DELETE NO ACTION " & _
"        ON UPDATE NO ACTION "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds idtransformacion int to cabecera_kardex. It refers to TRANSFORMACIONES_KARDEX by value
    ''' only, because no foreign key is created here.
    ''' </summary>
    Public Shared Function Campo_add_idtransformacion_cabecera_kardex() As Boolean

        If Existe_Campo("idtransformacion", "cabecera_kardex") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table cabecera_kardex add idtransformacion int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Dim ok As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            ok = db.ExecuteNonQuery(dbCommand)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Existe_Campo gets the same spelling as the ALTER, ALMACENES_MOVIMIENTOS, so both see the
    ''' same table under the database's collation.
    ''' </summary>
    Public Shared Function Campo_add_tipo_transferencia_ALMACENES_MOVIMIENTOS() As Boolean

        If Existe_Campo("tipo_transferencia", "ALMACENES_MOVIMIENTOS") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table ALMACENES_MOVIMIENTOS add tipo_transferencia int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Dim ok As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            ok = db.ExecuteNonQuery(dbCommand)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Adds idalmacen_transito int to ALMACENES_MOVIMIENTOS, using the same check-then-alter
    ''' pattern as tipo_transferencia.
    ''' </summary>
    Public Shared Function Campo_add_idalmacen_transito_ALMACENES_MOVIMIENTOS() As Boolean

        If Existe_Campo("idalmacen_transito", "ALMACENES_MOVIMIENTOS") > 0 Then
            Return True
        End If

        Dim sSql As String = "alter table ALMACENES_MOVIMIENTOS add idalmacen_transito int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Dim ok As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            ok = db.ExecuteNonQuery(dbCommand)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Must run after Tabla_Add_TRANSFORMACIONES_KARDEX. If the table is absent, the ALTER fails
    ''' and the error is rethrown.
    ''' </summary>
    Public Shared Function Campo_add_tipo_cambio_TRANSFORMACIONES_KARDEX() As Boolean

        If Existe_Campo("TIPO_CAMBIO", "TRANSFORMACIONES_KARDEX") > 0 Then
            Return True
        End If

        ' decimal(12,8) keeps 4 digits before the point, so the largest value is 9999.99999999. A
        ' rate of 3.75 fits, while 10000 overflows.
        Dim sSql As String = "alter table TRANSFORMACIONES_KARDEX add TIPO_CAMBIO decimal(12,8)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sSql)
        Dim ok As Boolean
        Try
            dbCommand.CommandTimeout = 100000000
            ok = db.ExecuteNonQuery(dbCommand)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return ok

    End Function

End Class
