' Brings an existing SQL Server schema up to date by adding the columns and tables that other code
' expects, with one idempotent step per shared function. Each function first asks Existe_Campo or
' Existe_Tabla whether the object is already there, and if so returns True at once. Otherwise it
' builds a SqlDatabase on General.Conexion, runs one DDL text command, and turns the Integer from
' ExecuteNonQuery into the Boolean result. The functions share no state and none calls another, so
' the order only matters where the DDL depends on existing objects: ALMACENES_USUARIOS needs
' ALMACENES and SYS_USUARIOS to exist first. Database failures reach the caller as a plain
' Exception carrying only the message.
Imports TelviZo.BusinessEntities
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Actualizar_BD_DAO
#Region "Actulizar Versiones"

    ''' <summary>
    ''' Adds a nullable varchar(10) column to FAMILIA_SUBLINEAS_PLANCONTABLE. The result is True
    ''' when the column already exists or when the ALTER runs without error.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_gasto_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        ' Existe_Campo takes the column name first and the table second. Both strings must match
        ' the ALTER below exactly, or a second run passes the guard and SQL Server rejects the
        ' duplicate column name. The check sits outside the Try, so its own errors reach the
        ' caller unwrapped.
        If Existe_Campo("cuenta_gasto", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then Return True

        ' No NOT NULL or DEFAULT is given, so SQL Server can add the column to a table that
        ' already has rows and fills it with NULL for each of them. Readers of this column must
        ' therefore tolerate NULL.
        Dim Sql As String = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add cuenta_gasto varchar(10) "
        ' A new SqlDatabase is built on every call from the current value of General.Conexion, so
        ' that connection string must be set before any function here runs.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            ' CommandTimeout is in seconds, and 100000000 s is about 1157 days. In practice the
            ' ALTER waits on locks held by other sessions instead of timing out.
            dbcmd.CommandTimeout = 100000000
            ' The Integer from ExecuteNonQuery is converted implicitly to Boolean: 0 gives False
            ' and any other value gives True. DDL statements normally report -1, so a successful
            ' ALTER returns True.
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            ' A new Exception is built from the message alone, so the original exception type is
            ' not passed on. Callers cannot catch SqlException from here and must work from the
            ' message text.
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Same pattern as above, for cuenta_venta. Values stored later are limited to 10 characters.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_venta_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_venta", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then Return True

        Dim Sql As String = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add cuenta_venta varchar(10) "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Each of the five cuenta_ columns on FAMILIA_SUBLINEAS_PLANCONTABLE is added by its own
    ''' function, so an upgrade must call all five. A missing call leaves that one column absent,
    ''' and the others raise no error about it.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_compra_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_compra", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then Return True

        Dim Sql As String = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add cuenta_compra varchar(10) "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' cuenta_activo is added as varchar(10), like the other account columns, so account codes
    ''' written to it must fit in 10 characters.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_activo_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_activo", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then Return True

        Dim Sql As String = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add cuenta_activo varchar(10) "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_add_cuenta_costo_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("cuenta_costo", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then Return True

        Dim Sql As String = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add cuenta_costo varchar(10) "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' flag_solicitud is char(1), a fixed single character, added nullable on
    ''' aprobacion_grupo_cabecera.
    ''' </summary>
    Public Shared Function Campo_add_flag_solicitud_aprobacion_grupo_cabecera() As Boolean
        If Existe_Campo("flag_solicitud", "aprobacion_grupo_cabecera") > 0 Then Return True

        Dim Sql As String = "alter table aprobacion_grupo_cabecera add flag_solicitud char(1) "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' obs_cerrado holds up to 150 non-Unicode characters of text on compras_orden_cabecera, and
    ''' existing orders read NULL until it is written.
    ''' </summary>
    Public Shared Function Campo_add_obs_cerrado_compras_orden_cabecera() As Boolean
        If Existe_Campo("obs_cerrado", "compras_orden_cabecera") > 0 Then Return True

        Dim Sql As String = "alter table compras_orden_cabecera add obs_cerrado varchar(150) "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds idcategoria as int to the line-level table, while the next function adds a column with
    ''' the same name and type to the sub-line table. The two calls are independent, so either can
    ''' succeed without the other.
    ''' </summary>
    Public Shared Function Campo_add_idcategoria_FAMILIA_LINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("idcategoria", "FAMILIA_LINEAS_PLANCONTABLE") > 0 Then Return True

        Dim Sql As String = "alter table FAMILIA_LINEAS_PLANCONTABLE add idcategoria int "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Campo_add_idcategoria_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("idcategoria", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then Return True

        Dim Sql As String = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add idcategoria int "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' idlinea is a plain nullable int. Nothing here ties it to FAMILIA_LINEAS_PLANCONTABLE through
    ''' a foreign key.
    ''' </summary>
    Public Shared Function Campo_add_idlinea_FAMILIA_SUBLINEAS_PLAN_CONTABLE() As Boolean
        If Existe_Campo("idlinea", "FAMILIA_SUBLINEAS_PLANCONTABLE") > 0 Then Return True

        Dim Sql As String = "alter table FAMILIA_SUBLINEAS_PLANCONTABLE add idlinea int "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' cantidad_atendida_solicitud is int, so it stores whole numbers only, in the range
    ''' -2147483648 to 2147483647.
    ''' </summary>
    Public Shared Function Campo_add_cantidad_atendida_solicitud_compras_orden_detalle() As Boolean
        If Existe_Campo("cantidad_atendida_solicitud", "compras_orden_detalle") > 0 Then Return True

        Dim Sql As String = "alter table compras_orden_detalle add cantidad_atendida_solicitud int "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Same as the function above, but for the proforma quantity. Both columns are separate, so
    ''' each must be called to exist.
    ''' </summary>
    Public Shared Function Campo_add_cantidad_atendida_proforma_compras_orden_detalle() As Boolean
        If Existe_Campo("cantidad_atendida_proforma", "compras_orden_detalle") > 0 Then Return True

        Dim Sql As String = "alter table compras_orden_detalle add cantidad_atendida_proforma int "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' fecha_entrega uses datetime, which cannot hold .NET DateTime.MinValue, so an unset delivery
    ''' date has to be written as NULL.
    ''' </summary>
    Public Shared Function Campo_add_fecha_entrega_compras_orden_detalle() As Boolean
        If Existe_Campo("fecha_entrega", "compras_orden_detalle") > 0 Then Return True

        Dim Sql As String = "alter table compras_orden_detalle add fecha_entrega datetime "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Creates ALMACENES_USUARIOS in one batch of four statements separated only by spaces, which
    ''' T-SQL accepts. The trailing space inside each string fragment is what keeps, for example, ")
    ''' " apart from "ALTER", so edits must preserve it.
    ''' </summary>
    Public Shared Function Tabla_Add_ALMACENES_USUARIOS() As Boolean
        If Existe_Tabla("ALMACENES_USUARIOS") > 0 Then Return True
        ' The clustered primary key on (IDALMACEN, CODIGO_USUARIO) makes each warehouse–user pair
        ' unique: inserting (3, 'U01') twice fails, while (3, 'U01') and (4, 'U01') are both
        ' allowed. Both foreign keys use NO ACTION, so deleting or rekeying a referenced ALMACENES
        ' or SYS_USUARIOS row fails while link rows still point at it. The referenced columns must
        ' be keys of matching type, integer and varchar(15).
        Dim Sql As String = "CREATE TABLE ALMACENES_USUARIOS " & _
                        "(" & _
                        "      IDALMACEN             integer  NOT NULL ," & _
                        "      CODIGO_USUARIO        varchar(15)  NOT NULL " & _
                        ") " & _
                        "ALTER TABLE ALMACENES_USUARIOS " & _
                        "     ADD CONSTRAINT  XPKALMACENES_USUARIOS PRIMARY KEY   CLUSTERED " & _
                        " (IDALMACEN  ASC,CODIGO_USUARIO  ASC) " & _
                        "ALTER TABLE ALMACENES_USUARIOS " & _
                        "     ADD CONSTRAINT  R_588999 FOREIGN KEY (IDALMACEN) REFERENCES " & _
                        "  ALMACENES(IDALMACEN) " & _
                        "         ON DELETE NO ACTION " & _
                        "         ON UPDATE NO ACTION " & _
                        "ALTER TABLE ALMACENES_USUARIOS " & _
                        "     ADD CONSTRAINT  R_589999 FOREIGN KEY (CODIGO_USUARIO) REFERENCES " & _
                        "  SYS_USUARIOS(CODIGO_USUARIO) " & _
                        "         ON DELETE NO ACTION " & _
                        "         ON UPDATE NO ACTION "
        ' Nothing wraps the batch in a transaction. If a later ALTER fails after CREATE TABLE has
        ' run, the table can remain without its constraints, and the next call then returns True
        ' at the existence check.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates INVENTARIOS_MAQUINARIAS in the dbo schema. The vbTab characters only act as
    ''' whitespace between the column definitions.
    ''' </summary>
    Public Shared Function Tabla_Add_INVENTARIOS_MAQUINARIAS() As Boolean
        If Existe_Tabla("INVENTARIOS_MAQUINARIAS") > 0 Then Return True
        ' idMaquinaria has no IDENTITY, so every insert must supply its own unique value; all
        ' other columns accept NULL. The WITH clause spells out the primary key's index options,
        ' and ON [PRIMARY] places both the table and the index in the PRIMARY filegroup.
        Dim Sql As String = "CREATE TABLE [dbo].[INVENTARIOS_MAQUINARIAS]( " & _
                                vbTab & "[idMaquinaria] [int] NOT NULL, " & _
                                vbTab & "[tipo] [varchar](50) NULL, " & _
                                vbTab & "[serie] [varchar](20) NULL, " & _
                                vbTab & "[descripcion] [varchar](250) NULL, " & _
                                vbTab & "[marca] [varchar](80) NULL, " & _
                                vbTab & "[modelo] [varchar](80) NULL, " & _
                                vbTab & "[idempresa] [int] NULL, " & _
                                vbTab & "[codigo] [varchar](80) NULL, " & _
                                vbTab & "[codigo_estado] [char](2) NULL, " & _
                                " CONSTRAINT [PK_INVENTARIOS_MAQUINARIAS] PRIMARY KEY CLUSTERED " & _
                                "( " & _
                                vbTab & "[idMaquinaria] ASC " & _
                                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                                ") ON [PRIMARY] "
        ' Unlike ALMACENES_USUARIOS, this table declares no foreign keys, so idempresa and
        ' codigo_estado values are not checked against any other table.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds a one-character flag to documentos_series. It is nullable, so existing series rows read
    ''' NULL until the flag is set.
    ''' </summary>
    Public Shared Function Campo_add_flag_impresion_documento_documentos_series() As Boolean
        If Existe_Campo("flag_impresion_documento", "documentos_series") > 0 Then Return True

        Dim Sql As String = "alter table documentos_series add flag_impresion_documento char(1) "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' The functions from here on each add one nullable column to m_sucursales. integer is the
    ''' T-SQL synonym of int, so IDEMPRESA has the same type as the int columns above.
    ''' </summary>
    Public Shared Function Campo_add_IDEMPRESA_m_sucursales() As Boolean
        If Existe_Campo("IDEMPRESA", "m_sucursales") > 0 Then Return True

        Dim Sql As String = "alter table m_sucursales add IDEMPRESA integer "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' NOMBRE_TIENDA allows up to 80 characters, the same width as both address columns below.
    ''' </summary>
    Public Shared Function Campo_add_NOMBRE_TIENDA_m_sucursales() As Boolean
        If Existe_Campo("NOMBRE_TIENDA", "m_sucursales") > 0 Then Return True

        Dim Sql As String = "alter table m_sucursales add NOMBRE_TIENDA varchar(80) "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_GIRO_RUBRO_m_sucursales() As Boolean
        If Existe_Campo("GIRO_RUBRO", "m_sucursales") > 0 Then Return True

        Dim Sql As String = "alter table m_sucursales add GIRO_RUBRO varchar(50) "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' DIRECCION1 and DIRECCION2 are added by separate functions, so each needs its own call, and
    ''' either may exist without the other.
    ''' </summary>
    Public Shared Function Campo_add_DIRECCION1_m_sucursales() As Boolean
        If Existe_Campo("DIRECCION1", "m_sucursales") > 0 Then Return True

        Dim Sql As String = "alter table m_sucursales add DIRECCION1 varchar(80) "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_DIRECCION2_m_sucursales() As Boolean
        If Existe_Campo("DIRECCION2", "m_sucursales") > 0 Then Return True

        Dim Sql As String = "alter table m_sucursales add DIRECCION2 varchar(80) "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' TELEFONO is text, not a number, so leading zeros and symbols such as + or - are kept as
    ''' written, up to 20 characters.
    ''' </summary>
    Public Shared Function Campo_add_TELEFONO_m_sucursales() As Boolean
        If Existe_Campo("TELEFONO", "m_sucursales") > 0 Then Return True

        Dim Sql As String = "alter table m_sucursales add TELEFONO varchar(20) "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' IDALMACEN is added without a foreign key to ALMACENES, so a branch can hold a warehouse id
    ''' that has no matching row there.
    ''' </summary>
    Public Shared Function Campo_add_IDALMACEN_m_sucursales() As Boolean
        If Existe_Campo("IDALMACEN", "m_sucursales") > 0 Then Return True

        Dim Sql As String = "alter table m_sucursales add IDALMACEN integer "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' IDLISTA, IDPRECIO and IDCANAL are likewise plain nullable integers with no default and no
    ''' foreign key.
    ''' </summary>
    Public Shared Function Campo_add_IDLISTA_m_sucursales() As Boolean
        If Existe_Campo("IDLISTA", "m_sucursales") > 0 Then Return True

        Dim Sql As String = "alter table m_sucursales add IDLISTA integer "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_IDPRECIO_m_sucursales() As Boolean
        If Existe_Campo("IDPRECIO", "m_sucursales") > 0 Then Return True

        Dim Sql As String = "alter table m_sucursales add IDPRECIO integer "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_IDCANAL_m_sucursales() As Boolean
        If Existe_Campo("IDCANAL", "m_sucursales") > 0 Then Return True

        Dim Sql As String = "alter table m_sucursales add IDCANAL integer "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' PUERTO_TICKETERA is stored as free text of up to 100 characters. A new step added to this
    ''' region follows the same sequence: existence guard, DDL text, timeout, execute, rethrow.
    ''' </summary>
    Public Shared Function Campo_add_PUERTO_TICKETERA_m_sucursales() As Boolean
        If Existe_Campo("PUERTO_TICKETERA", "m_sucursales") > 0 Then Return True

        Dim Sql As String = "alter table m_sucursales add PUERTO_TICKETERA varchar(100) "
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(Sql)
        Try
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
