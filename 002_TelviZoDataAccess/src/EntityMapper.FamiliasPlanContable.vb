' Brings the database schema up to date one element at a time. Each shared function first asks
' Existe_Campo or Existe_Tabla whether its column or table is already present, and if so returns
' True without touching the database. Otherwise it builds an ALTER TABLE or CREATE TABLE
' statement, opens a Sql.SqlDatabase on the connection string in General.Conexion and runs the
' statement through ExecuteNonQuery. The functions share nothing but that connection string, so
' each can be called on its own, and a second call finds the change through its guard and returns
' early. The functions that alter the FAMILIA tables need
' Tabla_Add_FAMILIA_CATEGORIAS_PLAN_CONTABLE to have created those tables first.
Imports TelviZo.BusinessEntities
Imports Utilitarios
Imports System.Data.SqlClient
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data

Partial Public Class EntityMapper

#Region "ACTUALIZACIONES"
    ''' <summary>
    ''' Adds obs_recepcionado to requerimiento_kardex_cabecera. The result is True both when the
    ''' column was already there and when it was just added, so a caller cannot tell the two apart
    ''' from the return value. Errors from the ALTER reach the caller as exceptions.
    ''' </summary>
    Public Shared Function Campo_add_obs_recepcionado_requerimiento_kardex_cabecera() As Boolean
        ' Existe_Campo takes the column name first and the table name second. Any result above
        ' zero counts as present and skips the ALTER.
        If Existe_Campo("obs_recepcionado", "requerimiento_kardex_cabecera") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        ' char(150) is fixed width, so stored values are padded with spaces to 150 characters.
        ' compras_orden_cabecera.obs_cerrado further down uses varchar(150), which does not pad.
        sql = "alter table requerimiento_kardex_cabecera add obs_recepcionado char(150) "
        ' A new SqlDatabase is built on every call from the connection string in General.Conexion.
        ' It and the command are created outside the Try, so the Catch below does not wrap any
        ' exception raised while building them.
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            ' CommandTimeout is in seconds, so 100,000,000 is about 1,157 days (100,000,000 /
            ' 86,400). In practice this lets the ALTER wait as long as needed, for example behind
            ' locks held on the table.
            cmd.CommandTimeout = 100000000
            ' For DDL statements such as ALTER TABLE, ExecuteNonQuery reports -1 rather than a row
            ' count. Comparing with zero therefore turns a successful run into True.
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            ' Only the message text is carried into the new Exception. The original type, such as
            ' SqlException, and its stack trace are not kept, so callers can only catch Exception
            ' and read the message.
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds an int column idvendedor to cabecera_kardex, using the same check-then-alter steps as
    ''' the method above.
    ''' </summary>
    Public Shared Function Campo_add_idvendedor_cabecera_kardex() As Boolean
        If Existe_Campo("idvendedor", "cabecera_kardex") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        ' No default is supplied, so rows already in cabecera_kardex get NULL in idvendedor.
        sql = "alter table cabecera_kardex add idvendedor int "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds peso to compras_orden_detalle_centrocosto. The method for
    ''' compras_solicitud_detalle_centrocosto further down gives the same column the same type.
    ''' </summary>
    Public Shared Function Campo_add_peso_compras_orden_detalle_centrocosto() As Boolean
        If Existe_Campo("peso", "compras_orden_detalle_centrocosto") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        ' decimal(12,8) keeps 8 digits after the point and 4 before it, so the largest value it
        ' can store is 9999.99999999. A value such as 12345.5 does not fit.
        sql = "alter table compras_orden_detalle_centrocosto add peso decimal(12,8) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Creates FAMILIA_CATEGORIAS_PLAN_CONTABLE, FAMILIA_LINEAS_PLANCONTABLE and
    ''' FAMILIA_SUBLINEAS_PLANCONTABLE in one batch. Primary keys and foreign keys are added to the
    ''' first two.
    ''' </summary>
    Public Shared Function Tabla_Add_FAMILIA_CATEGORIAS_PLAN_CONTABLE() As Boolean
        ' Only the first of the three tables is checked. If it exists, nothing in the batch runs,
        ' even when one of the other two tables is absent.
        If Existe_Tabla("FAMILIA_CATEGORIAS_PLAN_CONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        ' The statements are joined into one batch and run in order. Each keyed table is created
        ' and then given its clustered primary key on its own id plus IDPLANCONTABLE, and the
        ' foreign keys are added only after both keyed tables exist. FAMILIA_CATEGORIAS,
        ' FAMILIA_LINEAS and PLAN_CONTABLE_CABECERA must already exist, or the batch fails at
        ' those ALTERs. FAMILIA_SUBLINEAS_PLANCONTABLE gets no key or foreign key here.
        sql = "CREATE TABLE FAMILIA_CATEGORIAS_PLAN_CONTABLE ( " & _
       "     IDCATEGORIA           integer  NOT NULL , " & _
       "     IDPLANCONTABLE        integer  NOT NULL , " & _
       "     CUENTA_VENTA          varchar(30)  NULL, " & _
       "     CUENTA_COMPRA         varchar(30)  NULL, " & _
       "     CUENTA_ACTIVO         varchar(30)  NULL " & _
       ") " & _
   "ALTER TABLE FAMILIA_CATEGORIAS_PLAN_CONTABLE " & _
       "     ADD CONSTRAINT  XPKFAMILIA_CATEGORIAS_PLAN_CONTABLE PRIMARY KEY " & _
   "   CLUSTERED (IDCATEGORIA  ASC,IDPLANCONTABLE  ASC) " & _
"CREATE TABLE FAMILIA_LINEAS_PLANCONTABLE ( " & _
       "     IDLINEA               integer  NOT NULL , " & _
       "     IDPLANCONTABLE        integer  NOT NULL , " & _
       "     IDCATEGORIA           integer  NULL, " & _
       "     CUENTA_VENTA          varchar(30)  NULL, " & _
       "     CUENTA_COMPRA         varchar(30)  NULL, " & _
       "     CUENTA_ACTIVO         varchar(30)  NULL " & _
       ") " & _
   "ALTER TABLE FAMILIA_LINEAS_PLANCONTABLE " & _
       "     ADD CONSTRAINT  XPKFAMILIA_LINEAS_PLANCONTABLE PRIMARY KEY " & _
   "   CLUSTERED (IDLINEA  ASC,IDPLANCONTABLE  ASC) " & _
"ALTER TABLE FAMILIA_CATEGORIAS_PLAN_CONTABLE " & _
       "     ADD CONSTRAINT  R_710999 FOREIGN KEY (IDCATEGORIA) REFERENCES  " & _
"		 FAMILIA_CATEGORIAS(IDCATEGORIA) " & _
           "         ON DELETE NO ACTION " & _
           "         ON UPDATE NO ACTION " & _
"ALTER TABLE FAMILIA_CATEGORIAS_PLAN_CONTABLE " & _
       "     ADD CONSTRAINT  R_712999 FOREIGN KEY (IDPLANCONTABLE) REFERENCES  " & _
"		PLAN_CONTABLE_CABECERA(IDPLANCONTABLE) " & _
           "         ON DELETE NO ACTION " & _
           "         ON UPDATE NO ACTION " & _
"ALTER TABLE FAMILIA_LINEAS_PLANCONTABLE " & _
       "     ADD CONSTRAINT  R_711999 FOREIGN KEY (IDLINEA) REFERENCES " & _
"		FAMILIA_LINEAS(IDLINEA) " & _
           "         ON DELETE NO ACTION " & _
           "         ON UPDATE NO ACTION " & _
"ALTER TABLE FAMILIA_LINEAS_PLANCONTABLE " & _
       "     ADD CONSTRAINT  R_713999 FOREIGN KEY (IDPLANCONTABLE) REFERENCES  " & _
"		PLAN_CONTABLE_CABECERA(IDPLANCONTABLE) " & _
           "         ON DELETE NO ACTION " & _
           "         ON UPDATE NO ACTION " & _
"CREATE TABLE FAMILIA_SUBLINEAS_PLANCONTABLE ( " & _
       "     IDSUBLINEA            integer  NOT NULL , " & _
       "     IDPLANCONTABLE        integer  NOT NULL , " & _
       "     IDLINEA               integer  NULL, " & _
       "     IDCATEGORIA               integer  NULL, " & _
       "     CUENTA_VENTA          varchar(30)  NULL, " & _
       "     CUENTA_COMPRA         varchar(30)  NULL, " & _
       "     CUENTA_ACTIVO         varchar(30)  NULL " & _
       ") "
        ' The batch uses the same connection, timeout, return and rethrow handling as the
        ' single-column methods. The CUENTA_VENTA, CUENTA_COMPRA and CUENTA_ACTIVO columns it
        ' declares as varchar(30) are the ones the later Campo_add methods otherwise add as
        ' varchar(10).
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds peso to compras_solicitud_detalle_centrocosto, with the same type as
    ''' compras_orden_detalle_centrocosto.peso.
    ''' </summary>
    Public Shared Function Campo_add_peso_compras_solicitud_detalle_centrocosto() As Boolean
        If Existe_Campo("peso", "compras_solicitud_detalle_centrocosto") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        ' As on the order table, values above 9999.99999999 do not fit this column.
        sql = "alter table compras_solicitud_detalle_centrocosto add peso decimal(12,8) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_gasto to FAMILIA_CATEGORIAS_PLAN_CONTABLE. Unlike the venta, compra and activo
    ''' accounts, this column is not declared by the CREATE batch, so in this file it comes only
    ''' from this method.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_gasto_FAMILIA_CATEGORIAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_gasto", "FAMILIA_CATEGORIAS_PLAN_CONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        ' An ALTER on a missing table raises an error that reaches the caller as an Exception.
        ' Tabla_Add_FAMILIA_CATEGORIAS_PLAN_CONTABLE therefore has to run before this method and
        ' the other FAMILIA column methods.
        sql = "alter table FAMILIA_CATEGORIAS_PLAN_CONTABLE add cuenta_gasto varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_compra to FAMILIA_CATEGORIAS_PLAN_CONTABLE when the guard finds it missing.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_compra_FAMILIA_CATEGORIAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_compra", "FAMILIA_CATEGORIAS_PLAN_CONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        ' The CREATE batch already declares CUENTA_COMPRA as varchar(30). This varchar(10)
        ' definition applies only to a copy of the table that lacks the column, so the width can
        ' differ between databases.
        sql = "alter table FAMILIA_CATEGORIAS_PLAN_CONTABLE add cuenta_compra varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_activo to FAMILIA_CATEGORIAS_PLAN_CONTABLE. The CREATE batch declares it as
    ''' varchar(30), while this fallback uses varchar(10).
    ''' </summary>
    Public Shared Function Campo_add_cuenta_activo_FAMILIA_CATEGORIAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_activo", "FAMILIA_CATEGORIAS_PLAN_CONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table FAMILIA_CATEGORIAS_PLAN_CONTABLE add cuenta_activo varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_costo to FAMILIA_CATEGORIAS_PLAN_CONTABLE. Like cuenta_gasto, it is absent from
    ''' the CREATE batch and comes only from here.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_costo_FAMILIA_CATEGORIAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_costo", "FAMILIA_CATEGORIAS_PLAN_CONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table FAMILIA_CATEGORIAS_PLAN_CONTABLE add cuenta_costo varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_venta to FAMILIA_CATEGORIAS_PLAN_CONTABLE, with the same varchar(30) against
    ''' varchar(10) split as cuenta_compra.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_venta_FAMILIA_CATEGORIAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_venta", "FAMILIA_CATEGORIAS_PLAN_CONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table FAMILIA_CATEGORIAS_PLAN_CONTABLE add cuenta_venta varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' The method name spells PLAN_CONTABLE, but the guard and the ALTER both target
    ''' FAMILIA_LINEAS_PLANCONTABLE, the table name used in the CREATE batch. The same holds for
    ''' every FAMILIA_LINEAS and FAMILIA_SUBLINEAS method that follows.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_gasto_FAMILIA_LINEAS_PLAN_CONTABLE() As Boolean
        ' The table name passed to the guard must match the one in the ALTER. Otherwise the guard
        ' would check one table while the change went to another.
        If Existe_Campo("cuenta_gasto", "FAMILIA_LINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table FAMILIA_LINEAS_PLANCONTABLE add cuenta_gasto varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_venta to FAMILIA_LINEAS_PLANCONTABLE. A table created by the batch already has
    ''' CUENTA_VENTA as varchar(30), so this varchar(10) version applies only where the column was
    ''' missing.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_venta_FAMILIA_LINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_venta", "FAMILIA_LINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table FAMILIA_LINEAS_PLANCONTABLE add cuenta_venta varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_compra to FAMILIA_LINEAS_PLANCONTABLE, with the same varchar(30) against
    ''' varchar(10) split as cuenta_venta.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_compra_FAMILIA_LINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_compra", "FAMILIA_LINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table FAMILIA_LINEAS_PLANCONTABLE add cuenta_compra varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_activo to FAMILIA_LINEAS_PLANCONTABLE when the guard finds it missing. The
    ''' CREATE batch already declares it as varchar(30).
    ''' </summary>
    Public Shared Function Campo_add_cuenta_activo_FAMILIA_LINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_activo", "FAMILIA_LINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table FAMILIA_LINEAS_PLANCONTABLE add cuenta_activo varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_costo to FAMILIA_LINEAS_PLANCONTABLE. The CREATE batch does not declare it, so
    ''' in this file it is added only here.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_costo_FAMILIA_LINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_costo", "FAMILIA_LINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table FAMILIA_LINEAS_PLANCONTABLE add cuenta_costo varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_gasto to FAMILIA_SUBLINEAS_PLANCONTABLE, the third table of the CREATE batch.
    ''' That batch does not declare this column.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_gasto_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_gasto", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add cuenta_gasto varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_venta to FAMILIA_SUBLINEAS_PLANCONTABLE as varchar(10). A table made by the
    ''' batch already has it as varchar(30), so the guard returns early there.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_venta_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_venta", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add cuenta_venta varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_compra to FAMILIA_SUBLINEAS_PLANCONTABLE, following the same rule as
    ''' cuenta_venta above.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_compra_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_compra", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add cuenta_compra varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_activo to FAMILIA_SUBLINEAS_PLANCONTABLE, following the same rule as
    ''' cuenta_venta above.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_activo_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_activo", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add cuenta_activo varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_costo to FAMILIA_SUBLINEAS_PLANCONTABLE. Like cuenta_gasto, it is not declared
    ''' in the CREATE batch.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_costo_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_costo", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add cuenta_costo varchar(10) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds flag_solicitud to aprobacion_grupo_cabecera.
    ''' </summary>
    Public Shared Function Campo_add_flag_solicitud_aprobacion_grupo_cabecera() As Boolean
        If Existe_Campo("flag_solicitud", "aprobacion_grupo_cabecera") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        ' char(1) holds exactly one character per row, and rows already in the table get NULL
        ' because no default is given.
        sql = "alter table aprobacion_grupo_cabecera add flag_solicitud char(1) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds obs_cerrado to compras_orden_cabecera. Unlike the char(150) obs_recepcionado, values in
    ''' this varchar(150) column are stored without trailing padding.
    ''' </summary>
    Public Shared Function Campo_add_obs_cerrado_compras_orden_cabecera() As Boolean
        If Existe_Campo("obs_cerrado", "compras_orden_cabecera") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        sql = "alter table compras_orden_cabecera add obs_cerrado varchar(150) "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds idcategoria to FAMILIA_LINEAS_PLANCONTABLE. The CREATE batch already declares
    ''' IDCATEGORIA there as a nullable integer, so this method acts only on a copy of the table
    ''' created without it.
    ''' </summary>
    Public Shared Function Campo_add_idcategoria_FAMILIA_LINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("idcategoria", "FAMILIA_LINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        ' No foreign key to FAMILIA_CATEGORIAS comes with the column, here or in the CREATE batch,
        ' so the database does not check values in it against that table.
        sql = "alter table FAMILIA_LINEAS_PLANCONTABLE add idcategoria int "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds idcategoria to FAMILIA_SUBLINEAS_PLANCONTABLE. The CREATE batch already gives that
    ''' table IDCATEGORIA as a nullable integer, next to IDLINEA.
    ''' </summary>
    Public Shared Function Campo_add_idcategoria_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("idcategoria", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then
            Return True
        End If

        Dim cmd As Common.DbCommand
        Dim db As Sql.SqlDatabase
        Dim sql As String
        ' As on the lineas table, the column is added with no foreign key and no default, so rows
        ' already in the table get NULL.
        sql = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add idcategoria int "
        db = New Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

End Class
