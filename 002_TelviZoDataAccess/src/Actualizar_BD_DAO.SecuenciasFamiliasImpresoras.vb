' Brings an existing SQL Server schema up to the shape the rest of the data layer expects by
' adding any columns and tables it lacks. Each public method is a self-contained, repeatable step.
' It asks Existe_Campo or Existe_Tabla whether the object is already there and returns True if so.
' Otherwise it runs one DDL statement through an Enterprise Library SqlDatabase built from
' Conexion(). The three sequence-column steps also fill the new column from each row's existing id
' by calling the matching Registro_Update method right after the ALTER. The methods share no
' state, but a column step can only succeed once its table exists.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Partial Public Class Actualizar_BD_DAO


    ''' <summary>
    ''' The existence check makes the step repeatable: a second call returns True without touching
    ''' the schema, whereas running the same ALTER again would fail because SQL Server rejects a
    ''' duplicate column name.
    ''' </summary>
    Public Shared Function Campo_add_modo_impresion_cabecera_kardex() As Boolean
        If Existe_Campo("modo_impresion", "cabecera_kardex") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        ' The column is added as nullable with no default, so rows already in cabecera_kardex read
        ' NULL in it until something writes a value.
        strSql = "alter table cabecera_kardex  add modo_impresion int"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            ' CommandTimeout is in seconds; this large value keeps an ALTER on a big table from
            ' being cut off by the usual 30-second limit.
            cmd.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer that VB narrows to Boolean: any nonzero value is
            ' True and zero is False. SQL Server reports -1 for DDL, so a completed ALTER comes
            ' back as True.
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            ' Rewrapping keeps only the message, so the caller receives a plain Exception without
            ' the original exception type, its inner exception or its stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This column and observacion below are added by separate steps on productos_ficha_tecnica. If
    ''' one ALTER fails, the other column stays in place, and a rerun adds only what is still
    ''' missing.
    ''' </summary>
    Public Shared Function Campo_add_codigo_insumos_linea_proveedor_productos_ficha_tecnica() As Boolean
        If Existe_Campo("codigo_insumos_linea_proveedor", "productos_ficha_tecnica") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        strSql = "alter table productos_ficha_tecnica  add codigo_insumos_linea_proveedor int"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_observacion_productos_ficha_tecnica() As Boolean
        If Existe_Campo("observacion", "productos_ficha_tecnica") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        ' Values longer than 250 characters will not fit in this column. Existing rows start with
        ' NULL.
        strSql = "alter table productos_ficha_tecnica add observacion varchar(250)"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Each table needs its own step even when the column name repeats; m_punto_emision gets an
    ''' idsucursal column of the same type further down.
    ''' </summary>
    Public Shared Function Campo_add_idsucursal_cabecera_documento() As Boolean
        If Existe_Campo("idsucursal", "cabecera_documento") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        strSql = "alter table cabecera_documento add idsucursal int"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function



    ''' <summary>
    ''' The existence check and the ALTER spell the table name identically, so whichever way the
    ''' server compares names, both statements refer to the same table.
    ''' </summary>
    Public Shared Function Campo_add_flag_requiere_costo_ALMACENES_MOVIMIENTOS() As Boolean
        If Existe_Campo("flag_requiere_costo", "ALMACENES_MOVIMIENTOS") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        ' char(1) holds exactly one character; existing movements get NULL here rather than any
        ' flag value.
        strSql = "alter table ALMACENES_MOVIMIENTOS add flag_requiere_costo char(1)"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_idsucursal_m_punto_emision() As Boolean
        If Existe_Campo("idsucursal", "m_punto_emision") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        ' Same int column as cabecera_documento.idsucursal, but nothing here links the two tables
        ' with a key or constraint.
        strSql = "alter table m_punto_emision add idsucursal int"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' idcategoria, idlinea and idsublinea go onto productos one per call. They are added as plain
    ''' int columns with no foreign keys declared.
    ''' </summary>
    Public Shared Function Campo_add_idcategoria_productos() As Boolean
        If Existe_Campo("idcategoria", "productos") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        strSql = "alter table productos add idcategoria int"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_idlinea_productos() As Boolean
        If Existe_Campo("idlinea", "productos") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        strSql = "alter table productos add idlinea int"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Example of partial progress: if idcategoria and idlinea already exist, only this step
    ''' changes the schema and the other two return True from their checks.
    ''' </summary>
    Public Shared Function Campo_add_idsublinea_productos() As Boolean
        If Existe_Campo("idsublinea", "productos") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        strSql = "alter table productos add idsublinea int"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds idcategoria to almacenes_categorias, giving that table the same column name and type
    ''' that productos receives above.
    ''' </summary>
    Public Shared Function Campo_add_idcategoria_almacenes_categorias() As Boolean
        If Existe_Campo("idcategoria", "almacenes_categorias") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        strSql = "alter table almacenes_categorias add idcategoria int"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Tabla_Add_IMPRESORAS() As Boolean

        ' A table step checks Existe_Tabla instead of a column, so an already-created IMPRESORAS
        ' is left exactly as it is, even if its columns differ from the definition below.
        If Existe_Tabla("IMPRESORAS") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String

        ' IDIMPRESORA is an identity column starting at 1 and stepping by 1, and it is also the
        ' clustered primary key. CODIGO uses the text type, and TEXTIMAGE_ON places that
        ' large-object data in the PRIMARY filegroup. The vbTab pieces only add whitespace to the
        ' statement.
        strSql = "CREATE TABLE [dbo].[IMPRESORAS]( " & _
                   vbTab & "[IDIMPRESORA] [int] IDENTITY(1,1) NOT NULL, " & _
                   vbTab & "[MARCA] [varchar](80) NULL, " & _
                   vbTab & "[OBSERVACIONES] [varchar](100) NULL, " & _
                   vbTab & "[CODIGO] [text] NULL, " & _
                   vbTab & "[IDAUDITORIA] [int] NULL, " & _
                   vbTab & "[USO] [int] NULL, " & _
                   vbTab & "[RUTA] [varchar](100) NULL, " & _
                " CONSTRAINT [PK_IMPRESORAS] PRIMARY KEY CLUSTERED " & _
                   " ( " & _
                   vbTab & "[IDIMPRESORA] ASC" & _
                   " )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
                " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            ' CREATE TABLE is DDL, so the -1 result narrows to True just as for the ALTER steps.
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Tabla_Add_FIRMAS_IMAGENES() As Boolean

        ' Same repeatable pattern as IMPRESORAS: an existing FIRMAS_IMAGENES table is returned as
        ' success without inspection.
        If Existe_Tabla("FIRMAS_IMAGENES") > 0 Then Return True
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String

        ' imagen is an image column for binary content. idempresa and codigo_usuario are plain
        ' nullable columns with no foreign keys, and idfirma is the identity clustered key.
        strSql = "CREATE TABLE [dbo].[FIRMAS_IMAGENES]( " & _
                     vbTab & "[idfirma] [int] IDENTITY(1,1) NOT NULL, " & _
                   vbTab & "[idempresa] [int] NULL, " & _
                     vbTab & "[codigo_usuario] [varchar](30) NULL, " & _
                       vbTab & "[imagen] [image] NULL, " & _
                   vbTab & "[idauditoria] [int] NULL, " & _
                " CONSTRAINT [PK_FIRMAS_IMAGENES] PRIMARY KEY CLUSTERED " & _
                   " ( " & _
                   vbTab & "[idfirma] ASC" & _
                   " )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" & _
                " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_doc_notaventa_comercial_parametros() As Boolean
        If Existe_Campo("doc_notaventa", "comercial_parametros") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        ' Adds doc_notaventa as a nullable int; existing rows of comercial_parametros start with
        ' NULL in it.
        strSql = "alter table comercial_parametros add doc_notaventa int"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' flag_proyectosc and flag_proyectooc differ by a single letter but are distinct columns, and
    ''' each is checked and added on its own.
    ''' </summary>
    Public Shared Function Campo_add_flag_proyectosc_compras_parametros() As Boolean
        If Existe_Campo("flag_proyectosc", "compras_parametros") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        strSql = "alter table compras_parametros add flag_proyectosc char(1)"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_flag_proyectooc_compras_parametros() As Boolean
        If Existe_Campo("flag_proyectooc", "compras_parametros") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        strSql = "alter table compras_parametros add flag_proyectooc char(1)"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_idproyecto_compras_solicitud_cabecera() As Boolean
        If Existe_Campo("idproyecto", "compras_solicitud_cabecera") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        ' integer is the T-SQL synonym for int, so this column has the same type as the int
        ' columns added elsewhere.
        strSql = "alter table compras_solicitud_cabecera add idproyecto integer"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_secuencia_familia_categorias() As Boolean
        ' The column checked is secuencia_categoria, matching the ALTER. The check is on the
        ' column rather than the data, so the backfill below runs only on the call that creates
        ' the column.
        If Existe_Campo("secuencia_categoria", "familia_categorias") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        strSql = "alter table familia_categorias add secuencia_categoria integer"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            ' Assigning to the function name sets the return value without leaving the method, so
            ' the backfill still runs. The method then returns this value when it reaches End
            ' Function.
            Campo_add_secuencia_familia_categorias = db.ExecuteNonQuery(cmd)
            ' The backfill must follow the ALTER because the UPDATE names the new column. Its own
            ' Boolean result is discarded. If it throws, the column has already been added, and a
            ' later call returns True at the check without repeating the backfill.
            Registro_Update_familia_categorias()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Copies each row's idcategoria into secuencia_categoria. For example, a row with idcategoria
    ''' 12 ends with secuencia_categoria 12. The result is True when the table is missing or at
    ''' least one row changed, and False for an empty table, because zero rows narrows to False.
    ''' </summary>
    Public Shared Function Registro_Update_familia_categorias() As Boolean
        ' A missing table means there is nothing to fill, so it is reported as success rather than
        ' letting the UPDATE fail.
        If Existe_Tabla("familia_categorias") = 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        ' There is no WHERE clause, so every row is overwritten, including sequence values set
        ' after the first backfill.
        strSql = "update familia_categorias set secuencia_categoria=idcategoria"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_add_secuencia_familia_lineas() As Boolean
        If Existe_Campo("secuencia_linea", "familia_lineas") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        ' familia_lineas gets secuencia_linea through the same add-then-fill pattern as
        ' familia_categorias.
        strSql = "alter table familia_lineas add secuencia_linea integer"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Campo_add_secuencia_familia_lineas = db.ExecuteNonQuery(cmd)
            ' Fills secuencia_linea from idlinea right after the column appears. Calls that find
            ' the column already present skip this.
            Registro_Update_familia_lineas()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Registro_Update_familia_lineas() As Boolean
        ' The table must exist but the column is not checked. On a table without secuencia_linea,
        ' the UPDATE fails and the catch below rethrows it.
        If Existe_Tabla("familia_lineas") = 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        ' Each row receives its own idlinea. For example, rows with idlinea 3 and 8 get
        ' secuencia_linea 3 and 8, so the starting sequence order matches the id order.
        strSql = "update familia_lineas set secuencia_linea=idlinea"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_add_secuencia_familia_sublineas() As Boolean
        If Existe_Campo("secuencia_sublinea", "familia_sublineas") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        strSql = "alter table familia_sublineas add secuencia_sublinea integer"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            ' Same ordering rule as the other sequence steps: add the column first, then call
            ' Registro_Update_familia_sublineas to fill it.
            Campo_add_secuencia_familia_sublineas = db.ExecuteNonQuery(cmd)
            Registro_Update_familia_sublineas()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Registro_Update_familia_sublineas() As Boolean
        If Existe_Tabla("familia_sublineas") = 0 Then
            Return True
        End If

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        ' Every row of familia_sublineas gets secuencia_sublinea equal to its idsublinea,
        ' replacing any previous value.
        strSql = "update familia_sublineas set secuencia_sublinea=idsublinea"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_add_codigo_documento_compras_orden_cabecera() As Boolean
        If Existe_Campo("codigo_documento", "compras_orden_cabecera") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        ' char(3) is fixed-length, so SQL Server stores a shorter code padded with trailing spaces
        ' to three characters.
        strSql = "alter table compras_orden_cabecera add codigo_documento char(3)"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            ' Unlike the sequence steps, nothing is filled after this ALTER, so existing purchase
            ' orders keep NULL in codigo_documento.
            Campo_add_codigo_documento_compras_orden_cabecera = db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_add_idempresa_almacenes_usuarios() As Boolean
        If Existe_Campo("idempresa", "almacenes_usuarios") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        ' Adds idempresa to almacenes_usuarios as a nullable int with no default, so existing rows
        ' have no company value until one is written.
        strSql = "alter table almacenes_usuarios add idempresa int"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Campo_add_idempresa_almacenes_usuarios = db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_add_logo_empresas() As Boolean
        If Existe_Campo("logo", "empresas") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        ' image is a binary large-object type. Adding it does not change any existing data in
        ' empresas; every current company simply has a NULL logo.
        strSql = "alter table empresas add logo image"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Campo_add_logo_empresas = db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_add_flag_cambio_codigo_almacenes_movimientos() As Boolean
        ' This check uses the lower-case spelling almacenes_movimientos, while flag_requiere_costo
        ' above uses ALMACENES_MOVIMIENTOS. Each check must match the spelling of its own ALTER.
        If Existe_Campo("flag_cambio_codigo", "almacenes_movimientos") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        strSql = "alter table almacenes_movimientos add flag_cambio_codigo char(1)"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Campo_add_flag_cambio_codigo_almacenes_movimientos = db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_add_flag_usuario_referencia_almacenes_movimientos() As Boolean
        ' A second flag column on almacenes_movimientos. It is independent of flag_cambio_codigo,
        ' so either one can be present without the other.
        If Existe_Campo("flag_usuario_referencia", "almacenes_movimientos") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        strSql = "alter table almacenes_movimientos add flag_usuario_referencia char(1)"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            Campo_add_flag_usuario_referencia_almacenes_movimientos = db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' cabecera_kardex also receives modo_impresion at the top of this class. The two steps do not
    ''' depend on each other and can run in either order.
    ''' </summary>
    Public Shared Function Campo_add_idpersona_referencia_cabecera_kardex() As Boolean
        If Existe_Campo("idpersona_referencia", "cabecera_kardex") > 0 Then Return True

        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strSql As String
        strSql = "alter table cabecera_kardex add idpersona_referencia int"
        db = New SqlDatabase(Conexion())
        cmd = db.GetSqlStringCommand(strSql)
        Try
            cmd.CommandTimeout = 100000000
            ' The result is held in the function name and returned at End Function. Any failure
            ' leaves through the rethrow below instead, so no value is returned.
            Campo_add_idpersona_referencia_cabecera_kardex = db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
