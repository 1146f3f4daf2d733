' Brings an existing SQL Server database up to the schema the program expects, adding one column
' or one table per method. Each Campo_Add_ and Tabla_Add_ method first asks a probe (Existe_Campo
' or Existe_Tabla, which read the sysobjects and syscolumns catalog views) whether the object is
' already there, and returns True at once if it is. Otherwise it runs a single DDL batch through
' ExecuteNonQuery and returns whether the reported count is nonzero. Each method that touches the
' database builds its own SqlDatabase from General.Conexion, so no connection or other state is
' carried between calls. Any database error reaches the caller as a plain Exception carrying only
' the original message.
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Partial Public Class Actualizar_BD_DAO


    ''' <summary>
    ''' Every Campo_Add_ method below follows this same shape: probe, build a literal ALTER
    ''' statement, execute, return. Only the table, column and type differ.
    ''' </summary>
    Public Shared Function Campo_Add_flag_donacion() As Boolean

        ' Existe_Campo also returns 1 when PRODUCTOS itself does not exist, so True here means
        ' either that the column is already present or that the table is missing and nothing was
        ' changed.
        If Existe_Campo("flag_donacion", "PRODUCTOS") > 0 Then Return True

        
        ' Adding a nullable column with a DEFAULT but without WITH VALUES leaves rows that already
        ' exist at NULL. Only rows inserted later without this column get 'N', so readers of the
        ' flag can meet both NULL and 'N'.
        Dim sql As String = _
           "alter table PRODUCTOS add flag_donacion Char(1) default 'N'"

        ' A new SqlDatabase is built on every call, so the connection string is read from
        ' General.Conexion each time and nothing is cached between the upgrade steps.
        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            ' SqlClient reports -1 rows affected for a DDL statement such as ALTER TABLE, so a
            ' successful run gives -1 <> 0 = True. A failing ALTER does not return False; it
            ' throws.
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            ' Rethrowing as a new Exception keeps only the message text, so callers cannot catch
            ' SqlException here or read its error number.
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_Add_flag_almacen_consignacion() As Boolean

        ' Same probe as above: a missing ALMACENES table also counts as present, and the method
        ' returns True without altering anything.
        If Existe_Campo("FLAG_ALMACEN_CONSIGNACION", "ALMACENES") > 0 Then Return True

        Dim sql As String = _
           "alter table ALMACENES add FLAG_ALMACEN_CONSIGNACION Char(1) default 'N'"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_URL() As Boolean

        ' URL, USUARIO and PASS are three independent checks on INVENTARIOS_PARAMETROS, so a
        ' database with only some of them still gets the rest added.
        If Existe_Campo("URL", "INVENTARIOS_PARAMETROS") > 0 Then Return True

        ' Char(100) is fixed length: stored values are padded with trailing spaces to 100
        ' characters, and reads return the padding. No default is given, so every row starts as
        ' NULL.
        Dim sql As String = _
           "alter table INVENTARIOS_PARAMETROS add URL Char(100) "

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    Public Shared Function Campo_Add_USER() As Boolean

        If Existe_Campo("USUARIO", "INVENTARIOS_PARAMETROS") > 0 Then Return True
        ' Char(20) pads shorter values with spaces, so comparisons against this column in
        ' application code see the trailing blanks.
        Dim sql As String = _
           "alter table INVENTARIOS_PARAMETROS add USUARIO Char(20)  "

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_IDTIPOCOLA() As Boolean

        If Existe_Campo("IDTIPOCOLA", "ALMACENES_PERMISOS_QUEUE") > 0 Then Return True
        ' The int column has no default and no constraint, so existing rows in
        ' ALMACENES_PERMISOS_QUEUE get NULL for IDTIPOCOLA.
        Dim sql As String = _
           "alter table ALMACENES_PERMISOS_QUEUE add IDTIPOCOLA int  "

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_NOMBRE() As Boolean

        If Existe_Campo("NOMBRE", "ALMACENES_PERMISOS_QUEUE") > 0 Then Return True
        ' NOMBRE is added to ALMACENES_PERMISOS_QUEUE, not INVENTARIOS_PARAMETROS, even though it
        ' sits next to the parameter columns.
        Dim sql As String = _
           "alter table ALMACENES_PERMISOS_QUEUE add NOMBRE Char(100)  "

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_Add_PASS() As Boolean

        If Existe_Campo("PASS", "INVENTARIOS_PARAMETROS") > 0 Then Return True
        ' Fixed Char(20) like USUARIO; values are padded with spaces on storage.
        Dim sql As String = _
           "alter table INVENTARIOS_PARAMETROS add PASS Char(20)  "

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Campo_Add_flag_colas() As Boolean

        ' Same default-without-WITH VALUES rule as the other flags: rows already in ALMACENES read
        ' NULL, new rows read 'N'.
        If Existe_Campo("FLAG_COLAS", "ALMACENES") > 0 Then Return True


        Dim sql As String = _
                   "alter table ALMACENES add FLAG_COLAS Char(1) default 'N'"


        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_Add_IdAlmacen_Consignacion() As Boolean

        If Existe_Campo("IDALMACEN_CONSIGNACION", "M_SUCURSALES") > 0 Then Return True

        ' IDALMACEN_CONSIGNACION is added as a plain nullable int; no foreign key to ALMACENES is
        ' created by this statement.
        Dim sql As String = _
           "alter table M_SUCURSALES add IDALMACEN_CONSIGNACION INT "

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_Add_Flag_Consignacion_Sucursales() As Boolean

        If Existe_Campo("FLAG_CONSIGNACION", "M_SUCURSALES") > 0 Then Return True

        ' Like the other char(1) flags, the 'N' default applies only to rows inserted after the
        ' column exists.
        Dim sql As String = _
           "alter table M_SUCURSALES add FLAG_CONSIGNACION char(1) default 'N'"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Function EliminaFK(ByVal Tabla_Principal As String, ByVal TablaForanea As String) As Object
        Return ""
    End Function

    ''' <summary>
    ''' Counts user tables (xtype 'U') with the given name in sysobjects. Callers test &gt; 0 rather
    ''' than = 1, because the count can exceed one when the same name exists in more than one
    ''' schema.
    ''' </summary>
    Public Shared Function Existe_Tabla(ByVal Tabla As String) As Integer

        Dim dbServer As New SqlDatabase(General.Conexion)

        Dim sql As String = "SELECT COUNT(*) FROM sysobjects WHERE name=@Tabla AND xtype='U'"
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)
        dbServer.AddInParameter(cmd, "@Tabla", DbType.String, Tabla)

        Try
            cmd.CommandTimeout = 100000000
            Return CInt(dbServer.ExecuteScalar(cmd))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds the query by concatenation, so the second argument must be a whole predicate, not a
    ''' column name. Example: ("M_UBICACIONES", "CODIGO_UBICACION = 1") runs SELECT COUNT(*) FROM
    ''' M_UBICACIONES WHERE CODIGO_UBICACION = 1 and returns the number of matching rows.
    ''' </summary>
    Public Shared Function Existe_registro(ByVal Tabla As String, ByVal campo As String) As Integer
        Dim dbServer As New SqlDatabase(General.Conexion)

        Dim sql As String = "SELECT COUNT(*) FROM " + Tabla + " WHERE " + campo
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return CInt(dbServer.ExecuteScalar(cmd))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of syscolumns rows named campo that belong to the object Tabla resolves
    ''' to through object_id. It returns 1 instead of querying when the table is absent, which is
    ''' what makes every Campo_Add_ method skip missing tables.
    ''' </summary>
    Public Shared Function Existe_Campo(ByVal campo As String, ByVal Tabla As String) As Integer
        Dim dbServer As New SqlDatabase(General.Conexion)

        Dim sql As String = "SELECT COUNT(*) FROM syscolumns WHERE name=@campo AND [id]=object_id(@Tabla)"
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)
        dbServer.AddInParameter(cmd, "@campo", DbType.String, campo)
        dbServer.AddInParameter(cmd, "@Tabla", DbType.String, Tabla)


        Try
            ' The table check comes first because object_id of a missing table yields NULL, so the
            ' column count would be 0 and callers would then run an ALTER against a table that
            ' does not exist.
            If Existe_Tabla(Tabla) > 0 Then
                cmd.CommandTimeout = 1000000000
                Return CInt(dbServer.ExecuteScalar(cmd))
            Else
                Return 1
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Only scalar functions (xtype 'FN') are counted. Inline and multi-statement table-valued
    ''' functions have other xtype codes, so this returns 0 for them.
    ''' </summary>
    Public Shared Function Existe_Funcion(ByVal Funcion As String) As Integer

        Dim dbServer As New SqlDatabase(General.Conexion)

        Dim sql As String = "SELECT COUNT(*) FROM sysobjects WHERE name=@Funcion AND xtype='FN'"
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)
        dbServer.AddInParameter(cmd, "@Funcion", DbType.String, Funcion)

        Try
            cmd.CommandTimeout = 100000000
            Return CInt(dbServer.ExecuteScalar(cmd))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Igv_Adelantado_Cabecera_Documento_Caja() As Boolean

        If Existe_Campo("IGV_ADELANTADO", "CABECERA_DOCUMENTO_CAJA") > 0 Then Return True

        ' decimal(12, 2) holds up to 10 digits before the point and 2 after, e.g. 9999999999.99 at
        ' most; extra decimal places are rounded to two.
        Dim sql As String =
           "alter table CABECERA_DOCUMENTO_CAJA add IGV_ADELANTADO decimal(12, 2)"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Codigo_Transaccion_Cabecera_Documento_Caja() As Boolean

        If Existe_Campo("CODIGO_TRANSACCION", "CABECERA_DOCUMENTO_CAJA") > 0 Then Return True

        ' Plain nullable int with no default, so existing CABECERA_DOCUMENTO_CAJA rows get NULL.
        Dim sql As String =
           "alter table CABECERA_DOCUMENTO_CAJA add CODIGO_TRANSACCION int"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Flag_Actualiza_Precio_M_Parametro_PuntoVenta() As Boolean

        If Existe_Campo("FLAG_ACTUALIZA_PRECIO", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True

        ' The six M_PARAMETRO_PUNTOVENTA columns each have their own probe, so a partially
        ' upgraded database gets only the missing ones.
        Dim sql As String =
           "alter table M_PARAMETRO_PUNTOVENTA add FLAG_ACTUALIZA_PRECIO char(1) default 'N'"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Ruta_Imagenes_Categorias_M_Parametro_PuntoVenta() As Boolean

        If Existe_Campo("RUTA_IMAGENES_CATEGORIAS", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True

        ' varchar(100), unlike the Char columns above, stores values without space padding.
        Dim sql As String =
           "alter table M_PARAMETRO_PUNTOVENTA add RUTA_IMAGENES_CATEGORIAS varchar(100)"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_Gift_Card_M_Parametro_PuntoVenta() As Boolean

        If Existe_Campo("FLAG_GIFT_CARD", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True

        Dim sql As String =
           "alter table M_PARAMETRO_PUNTOVENTA add FLAG_GIFT_CARD char(1) default 'N'"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Flag_Rretrail_M_Parametro_PuntoVenta() As Boolean

        If Existe_Campo("FLAG_RETRAIL", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True

        ' This flag is the only one here whose default is 'S' rather than 'N'; rows already
        ' present still read NULL.
        Dim sql As String =
           "alter table M_PARAMETRO_PUNTOVENTA add FLAG_RETRAIL char(1) default 'S'"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Flag_Fast_Food_M_Parametro_PuntoVenta() As Boolean

        If Existe_Campo("FLAG_FAST_FOOD", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True

        ' Same char(1) flag pattern with default 'N' for new rows only.
        Dim sql As String =
           "alter table M_PARAMETRO_PUNTOVENTA add FLAG_FAST_FOOD char(1) default 'N'"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Flag_Ddelivery_Cabecera_Documento_Caja() As Boolean

        If Existe_Campo("FLAG_DELIVERY", "CABECERA_DOCUMENTO_CAJA") > 0 Then Return True

        ' Adds the delivery flag to CABECERA_DOCUMENTO_CAJA, the same table that receives
        ' IGV_ADELANTADO and CODIGO_TRANSACCION above.
        Dim sql As String =
           "alter table CABECERA_DOCUMENTO_CAJA add FLAG_DELIVERY char(1) default 'N'"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Codigo_Ubicacion_M_Familia_Categorias() As Boolean

        If Existe_Campo("CODIGO_UBICACION", "M_FAMILIA_CATEGORIAS") > 0 Then Return True

        ' CODIGO_UBICACION has the same name and int type as the key of M_UBICACIONES created by
        ' Tabla_Add_M_Ubicaciones, but this statement adds no foreign key between them.
        Dim sql As String =
           "alter table M_FAMILIA_CATEGORIAS add CODIGO_UBICACION int"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Tabla_Add_M_Ubicaciones() As Boolean

        ' Only the table's existence is probed, so if M_UBICACIONES already exists with a
        ' different shape, nothing here adds its columns or the foreign key.
        If Existe_Tabla("M_UBICACIONES") > 0 Then Return True

        ' One batch creates the table with a clustered primary key on CODIGO_UBICACION, then adds
        ' a checked foreign key from CODIGO_ESTADO to M_ESTADOS and enables it. M_ESTADOS must
        ' already exist with CODIGO_ESTADO as a key for the constraint step to succeed.
        Dim sql As String =
            "CREATE TABLE [M_UBICACIONES]( " & 
            "[CODIGO_UBICACION] [int] NOT NULL,[UBICACION] [varchar](50) NULL,[ABREVIADO] [varchar](15) NULL," & 
            "[CODIGO_ESTADO] [char](2) NULL,[PUERTO_IMPRESION] [varchar](50) NULL,CONSTRAINT [PK_M_UBICACIONES] " & 
            "PRIMARY KEY CLUSTERED ( [CODIGO_UBICACION] Asc ) ON [PRIMARY] ) ON [PRIMARY] " & 
            "ALTER TABLE [M_UBICACIONES]  WITH CHECK ADD  CONSTRAINT [FK_M_UBICACIONES_M_ESTADOS] FOREIGN KEY([CODIGO_ESTADO]) " & 
            "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [M_UBICACIONES] " & 
            "CHECK CONSTRAINT [FK_M_UBICACIONES_M_ESTADOS] "


        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            ' The batch contains only DDL, so ExecuteNonQuery again reports -1 and the method
            ' returns True on success.
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Skips the ALTER and returns True only when M_PARAMETRO_PUNTOVENTA is missing or has no
    ''' PUERTO_IMPRESION column. Otherwise the ALTER runs again on every upgrade pass.
    ''' </summary>
    Public Shared Function Campo_Update_Puerto_Impresion_M_Parametro_PuntoVenta() As Boolean

        ' OrElse short-circuits: when the table is missing, Existe_Tabla gives 0 and Existe_Campo
        ' is never called. Existe_Campo alone would return 1 for a missing table and let the ALTER
        ' run.
        If Existe_Tabla("M_PARAMETRO_PUNTOVENTA") = 0 OrElse Existe_Campo("PUERTO_IMPRESION", "M_PARAMETRO_PUNTOVENTA") = 0 Then Return True

        ' Changing the column to varchar(50) fails with a truncation error if any stored value is
        ' longer than 50 characters; that error reaches the caller as an Exception.
        Dim sql As String =
           "alter table M_PARAMETRO_PUNTOVENTA alter column PUERTO_IMPRESION varchar(50)"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Ruta_Imagenes_Lineas_M_Parametro_PuntoVenta() As Boolean

        ' Same probe-then-add pattern as RUTA_IMAGENES_CATEGORIAS, with the same varchar(100)
        ' type.
        If Existe_Campo("RUTA_IMAGENES_LINEAS", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True

        Dim sql As String =
           "alter table M_PARAMETRO_PUNTOVENTA add RUTA_IMAGENES_LINEAS varchar(100)"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Ruta_Imagenes_SubLineas_M_Parametro_PuntoVenta() As Boolean

        ' Last of the image-path columns; like the other two it starts as NULL in every row.
        If Existe_Campo("RUTA_IMAGENES_SUBLINEAS", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True

        Dim sql As String =
           "alter table M_PARAMETRO_PUNTOVENTA add RUTA_IMAGENES_SUBLINEAS varchar(100)"

        Dim dbServer As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = dbServer.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            Return (dbServer.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
