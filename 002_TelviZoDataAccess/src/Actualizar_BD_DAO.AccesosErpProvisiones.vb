' Schema-upgrade routines for the Actualizar_BD_DAO class that add missing columns and tables to
' the SQL Server database reached through General.Conexion. Every public function follows the same
' guard-then-DDL path. It asks Existe_Campo or Existe_Tabla whether the object is already there
' and returns True at once if so. Otherwise it builds a fixed ALTER TABLE or CREATE TABLE string,
' runs it through an Enterprise Library SqlDatabase, and reports success from ExecuteNonQuery.
' Because of the guard, each function can be called again on an already-upgraded database without
' changing it. The table creators that declare foreign keys need their parent table to exist
' first, so erp_acceso must be created before erp_acceso_det and erp_programas before
' erp_programa_acceso.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Win32
Imports SPM

Partial Public Class Actualizar_BD_DAO


#Region "Funciones Backend"

#Region "Ventas"

#Region "Campos Nuevos"

    ''' <summary>
    ''' Adds RUTA_REPORTES as a varchar(100) to M_PARAMETRO_PUNTOVENTA; returns True whether the
    ''' column was already there or has just been added, and throws if the ALTER fails.
    ''' </summary>
    Public Shared Function Campo_Add_Ruta_Reportes_M_Parametro_PuntoVenta() As Boolean
        ' Existe_Campo takes the column name first and the table second; any count above zero
        ' counts as the column existing, so the ALTER below runs only when the result is zero or
        ' less.
        If Existe_Campo("RUTA_REPORTES", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            ' The SQL is a fixed literal with no parameters, so no caller input reaches it; the
            ' column has no default, so rows already in the table read NULL.
            Dim sStrSQL As String = "alter table M_PARAMETRO_PUNTOVENTA add RUTA_REPORTES varchar(100)"
            ' A new SqlDatabase is built from General.Conexion on every call; no connection or
            ' command is kept between the upgrade functions.
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                ' CommandTimeout is in seconds, and this value sits far above the 30-second
                ' ADO.NET default, so a long ALTER on a large table is not cancelled while it
                ' runs.
                objCommand.CommandTimeout = 100000000
                ' SQL Server reports -1 rows affected for DDL statements, so a successful ALTER
                ' yields -1, which is not zero, and the function returns True.
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                ' Only the message text is passed on: callers get a plain Exception, without the
                ' SqlException type, error number or original stack trace.
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Same guard-and-alter sequence as the reports path, for RUTA_IMAGENES_GENERICOS; it also has
    ''' no default, so existing rows read NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Ruta_Imagenes_Genericos_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("RUTA_IMAGENES_GENERICOS", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            Dim sStrSQL As String = "alter table M_PARAMETRO_PUNTOVENTA add RUTA_IMAGENES_GENERICOS varchar(100)"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds FLAG_GIFT_CARD_NO_BV_FT to M_PARAMETRO_PUNTOVENTA as char(1) with default 'N'.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Gift_Card_No_BV_FT_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("FLAG_GIFT_CARD_NO_BV_FT", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            ' With no NOT NULL or WITH VALUES clause, the default applies only to rows inserted
            ' later without a value; existing rows of a nullable column stay NULL rather than 'N',
            ' so code reading the flag sees NULL on those older rows.
            Dim sStrSQL As String = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_GIFT_CARD_NO_BV_FT char(1) default 'N'"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds FLAG_SALUDO_ONOMASTICO to M_PARAMETRO_PUNTOVENTA with default 'N'; existing rows are
    ''' treated as described for the gift card flag.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Saludo_Onomastico_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("FLAG_SALUDO_ONOMASTICO", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            Dim sStrSQL As String = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_SALUDO_ONOMASTICO char(1) default 'N'"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds DIAS_ANTES_ONOMASTICO as INT default 0; nothing in the DDL limits its range, so
    ''' negative or very large values are accepted by the database.
    ''' </summary>
    Public Shared Function Campo_Add_Dias_Antes_Onomastico_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("DIAS_ANTES_ONOMASTICO", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            Dim sStrSQL As String = "alter table M_PARAMETRO_PUNTOVENTA add DIAS_ANTES_ONOMASTICO INT default 0"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Counterpart column DIAS_DESPUES_ONOMASTICO, also INT default 0, with rows present before the
    ''' ALTER left NULL if the column is nullable.
    ''' </summary>
    Public Shared Function Campo_Add_Dias_Despues_Onomastico_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("DIAS_DESPUES_ONOMASTICO", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            Dim sStrSQL As String = "alter table M_PARAMETRO_PUNTOVENTA add DIAS_DESPUES_ONOMASTICO INT default 0"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds FLAG_NOMAILING as char(1) default 'N' to M_AUXILIARES, the only table in this region
    ''' other than M_PARAMETRO_PUNTOVENTA.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_NoMailing_M_Auxiliares() As Boolean
        If Existe_Campo("FLAG_NOMAILING", "M_AUXILIARES") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            Dim sStrSQL As String = "alter table M_AUXILIARES add FLAG_NOMAILING char(1) default 'N'"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

#End Region

#Region "Nuevas Tablas"

    ''' <summary>
    ''' Permite hacer el add de la tabla ERP_Acceso
    ''' </summary>
    ''' <returns>Devuelve "verdadero" si tuvo exito y "falso" de lo contrario.</returns>
    ''' <remarks></remarks>
    Public Shared Function Tabla_Add_ERP_Acceso() As Boolean
        ' Existe_Tabla gets the same lowercase name that CREATE TABLE uses below, so the guard and
        ' the created object refer to the same table.
        If Existe_Tabla("erp_acceso") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            ' erp_acceso is the parent of erp_acceso_det's foreign key; idacceso is the clustered
            ' primary key, so a duplicate idacceso is rejected, and it is not an IDENTITY column,
            ' so every insert must supply it.
            Dim sStrSQL As String = "CREATE TABLE [erp_acceso](" & _
         " [idacceso] [int] NOT NULL," & _
         "[idgrupo] [int] NULL," & _
         "[codigo_usuario] [varchar](15) NULL," & _
         "[tipo] [char](1) NULL," & _
         "CONSTRAINT [PK_erp_acceso] PRIMARY KEY CLUSTERED " & _
         "( [idacceso] Asc ) " & _
         ") " & _
         "ON [PRIMARY] "
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Permite hacer el add de la tabla ERP_Acceso_Det
    ''' </summary>
    ''' <returns>Devuelve "verdadero" si tuvo exito y "falso" de lo contrario.</returns>
    ''' <remarks></remarks>
    Public Shared Function Tabla_Add_ERP_Acceso_Det() As Boolean
        ' Must run after Tabla_Add_ERP_Acceso because the batch references erp_acceso; if that
        ' table is missing, the ALTER part fails and the call throws, and the CREATE TABLE earlier
        ' in the same batch may already have taken effect, after which the guard skips this
        ' function.
        If Existe_Tabla("erp_acceso_det") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            ' The composite clustered key makes each (idacceso, idmodulo, codigo, tipoacceso)
            ' combination unique; idmodulo and tipoacceso are tinyint, so they accept only 0 to
            ' 255.
            Dim sStrSQL As String = "CREATE TABLE [erp_acceso_det](" & _
         " [idacceso] [int] NOT NULL," & _
         "[idmodulo] [tinyint] NOT NULL," & _
         "[codigo] [int] NOT NULL," & _
         "[tipoacceso] [tinyint] NOT NULL," & _
         "CONSTRAINT [PK_erp_acceso_det] PRIMARY KEY CLUSTERED " & _
         "( " & _
         "[idacceso] ASC," & _
         "[idmodulo] ASC," & _
         "[codigo] ASC," & _
         "[tipoacceso] ASC " & _
         ") " & _
         ") " & _
         "ON [PRIMARY] " & _
         "ALTER TABLE [erp_acceso_det]  WITH CHECK ADD  CONSTRAINT [FK_erp_acceso_det_erp_acceso_det] FOREIGN KEY([idacceso]) " & _
         "REFERENCES [erp_acceso] ([idacceso]) " & _
         "ON DELETE CASCADE " & _
         "ALTER TABLE [erp_acceso_det] CHECK CONSTRAINT [FK_erp_acceso_det_erp_acceso_det] "
            ' The command holds three statements: the CREATE TABLE, an ALTER adding a foreign key
            ' from idacceso to erp_acceso with ON DELETE CASCADE, and an ALTER enabling that
            ' constraint for later inserts and updates. Because of the cascade, deleting an
            ' erp_acceso row also deletes its rows here.
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                ' All three statements go in one command, so the returned count covers the whole
                ' batch; a batch of only DDL reports -1, which counts as success.
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Permite hacer el add de la tabla ERP_Grupos
    ''' </summary>
    ''' <returns>Devuelve "verdadero" si tuvo exito y "falso" de lo contrario.</returns>
    ''' <remarks></remarks>
    Public Shared Function Tabla_Add_ERP_Grupos() As Boolean
        ' Creates erp_grupos with idgrupo as its clustered key; no foreign key links it to
        ' erp_acceso.idgrupo or erp_grupo_usuario.idgrupo, so the database does not check those
        ' values against this table.
        If Existe_Tabla("erp_grupos") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            ' idestado is tinyint, limiting it to 0–255, and every column except idgrupo allows
            ' NULL.
            Dim sStrSQL As String = "CREATE TABLE [erp_grupos](" & _
         " [idgrupo] [int] NOT NULL," & _
         "[grupo] [varchar](50) NULL," & _
         "[obs] [varchar](150) NULL," & _
         "[idestado] [tinyint] NULL," & _
         "CONSTRAINT [PK_erp_grupos] PRIMARY KEY CLUSTERED " & _
         "( " & _
         "[idgrupo] Asc " & _
         ") " & _
         ") " & _
         "ON [PRIMARY] "
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Permite hacer el add de la tabla ERP_Grupo_Usuario
    ''' </summary>
    ''' <returns>Devuelve "verdadero" si tuvo exito y "falso" de lo contrario.</returns>
    ''' <remarks></remarks>
    Public Shared Function Tabla_Add_ERP_Grupo_Usuario() As Boolean
        ' Creates erp_grupo_usuario, whose composite key (idgrupo, codigo_usuario) lets one user
        ' appear in many groups but only once in each; both columns are NOT NULL.
        If Existe_Tabla("erp_grupo_usuario") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            ' codigo_usuario is varchar(15), the same width as codigo_usuario in erp_acceso and
            ' the user columns of AREA_TRABAJO.
            Dim sStrSQL As String = "CREATE TABLE [erp_grupo_usuario](" & _
         " [idgrupo] [int] NOT NULL," & _
         "[codigo_usuario] [varchar](15) NOT NULL," & _
         "CONSTRAINT [PK_erp_grupo_usuario] PRIMARY KEY CLUSTERED " & _
         "( " & _
         "[idgrupo] ASC," & _
         "[codigo_usuario] Asc " & _
         ") " & _
         ") " & _
         "ON [PRIMARY] "
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Permite hacer el add de la tabla ERP_programas
    ''' </summary>
    ''' <returns>Devuelve "verdadero" si tuvo exito y "falso" de lo contrario.</returns>
    ''' <remarks></remarks>
    Public Shared Function Tabla_Add_ERP_Programas() As Boolean
        ' Creates erp_programas, which depends on no other table, so it can and must run before
        ' Tabla_Add_ERP_Programa_Acceso.
        If Existe_Tabla("erp_programas") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            ' After CREATE TABLE, the batch adds a foreign key from idprograma to idprograma in
            ' this same table and then enables it, so the constraint exists once the call returns;
            ' codigo and idmodulo stay nullable.
            Dim sStrSQL As String = "CREATE TABLE [erp_programas](" & _
         " [idprograma] [int] NOT NULL," & _
         "[codigo] [int] NULL," & _
         "[idmodulo] [tinyint] NULL," & _
         "[programa] [varchar](50) NULL," & _
         "CONSTRAINT [PK_erp_programas] PRIMARY KEY CLUSTERED " & _
         "( " & _
         "[idprograma] Asc " & _
         ") " & _
         ") " & _
         "ON [PRIMARY] " & _
         "ALTER TABLE [erp_programas]  WITH CHECK ADD  CONSTRAINT [FK_erp_programas_erp_programas] FOREIGN KEY([idprograma]) " & _
         "REFERENCES [erp_programas]([idprograma]) " & _
         "ALTER TABLE [erp_programas] CHECK CONSTRAINT [FK_erp_programas_erp_programas] "
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Permite hacer el add de la tabla ERP_Programa_Acceso
    ''' </summary>
    ''' <returns>Devuelve "verdadero" si tuvo exito y "falso" de lo contrario.</returns>
    ''' <remarks></remarks>
    Public Shared Function Tabla_Add_ERP_Programa_Acceso() As Boolean
        ' Must run after Tabla_Add_ERP_Programas, since the foreign key in this batch references
        ' erp_programas; if that table is missing, the ALTER fails and the call throws.
        If Existe_Tabla("erp_programa_acceso") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            ' idacceso here is tinyint (0–255), unlike the int idacceso of erp_acceso, and no
            ' foreign key ties the two; the composite key allows each (idprograma, idacceso) pair
            ' only once.
            Dim sStrSQL As String = "CREATE TABLE [erp_programa_acceso](" & _
         " [idprograma] [int] NOT NULL," & _
         "[idacceso] [tinyint] NOT NULL," & _
         "CONSTRAINT [PK_erp_programa_acceso_1] PRIMARY KEY CLUSTERED " & _
         "( " & _
         "[idprograma] ASC," & _
         "[idacceso] Asc " & _
         ") " & _
         ") " & _
         "ON [PRIMARY] " & _
         "ALTER TABLE [erp_programa_acceso]  WITH CHECK ADD  CONSTRAINT [FK_erp_programa_acceso-erp_programa] FOREIGN KEY([idprograma]) " & _
         "REFERENCES [erp_programas]([idprograma]) " & _
         "ON DELETE CASCADE " & _
         "ALTER TABLE [erp_programa_acceso] CHECK CONSTRAINT [FK_erp_programa_acceso-erp_programa] "
            ' Because the batch declares ON DELETE CASCADE, deleting a row in erp_programas also
            ' deletes its rows in this table.
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

#End Region

#End Region

#Region "Campos Nuevos"

    ''' <summary>
    ''' Adds EMAIL varchar(50) to SYS_USUARIOS with no default, so every user row already present
    ''' reads NULL until it is updated.
    ''' </summary>
    Public Shared Function Campo_Add_EMail_Sys_Usuarios() As Boolean
        If Existe_Campo("EMAIL", "SYS_USUARIOS") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            Dim sStrSQL As String = "alter table SYS_USUARIOS add EMAIL varchar(50)"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds CODIGO_SUCURSAL as an INT to M_SEDE_CENTRAL with no default or foreign key, so existing
    ''' rows read NULL and the database does not validate the values.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Sucursal_M_Sede_Central() As Boolean
        If Existe_Campo("CODIGO_SUCURSAL", "M_SEDE_CENTRAL") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            Dim sStrSQL As String = "alter table M_SEDE_CENTRAL add CODIGO_SUCURSAL INT"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds FLAG_STOCK_CERO_CONSULTAS to M_PARAMETROS as char(1) default 'N'; as with the other
    ''' flag columns, rows present before the ALTER do not receive the default when the column is
    ''' nullable.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Stock_Cero_Consultas_M_Parametros() As Boolean
        If Existe_Campo("FLAG_STOCK_CERO_CONSULTAS", "M_PARAMETROS") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            Dim sStrSQL As String = "alter table M_PARAMETROS add FLAG_STOCK_CERO_CONSULTAS char(1) default 'N'"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds FLAG_VENTA_PERSONAL to M_FORMA_PAGOVENTA, again as char(1) default 'N'.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Venta_Personal_M_Forma_PagoVenta() As Boolean
        If Existe_Campo("FLAG_VENTA_PERSONAL", "M_FORMA_PAGOVENTA") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            Dim sStrSQL As String = "alter table M_FORMA_PAGOVENTA add FLAG_VENTA_PERSONAL char(1) default 'N'"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    'INICIO S053
    Public Shared Function Campo_Add_Codigo_Estado_Cabecera_Provision() As Boolean
        ' This and the next three functions each extend CABECERA_PROVISION; none depends on
        ' another, so they can run in any order.
        If Existe_Campo("CODIGO_ESTADO", "CABECERA_PROVISION") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            ' CODIGO_ESTADO is char(2), so a one-character code is stored space-padded, for
            ' example 'A' is read back as 'A ', which matters when client code compares strings
            ' exactly.
            Dim sStrSQL As String = "alter table CABECERA_PROVISION add CODIGO_ESTADO char(2)"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function


    Public Shared Function Campo_Add_Codigo_Moneda_Cabecera_Provision() As Boolean
        If Existe_Campo("CODIGO_MONEDA", "CABECERA_PROVISION") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            ' CODIGO_MONEDA is also char(2) with no default, so existing rows read NULL and short
            ' codes come back space-padded to two characters.
            Dim sStrSQL As String = "alter table CABECERA_PROVISION add CODIGO_MONEDA char(2)"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function


    ''' <summary>
    ''' IDPROYECTO is a nullable int with no foreign key, so the database does not check its values
    ''' against any other table.
    ''' </summary>
    Public Shared Function Campo_Add_IdProyecto_Cabecera_Provision() As Boolean
        If Existe_Campo("IDPROYECTO", "CABECERA_PROVISION") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            Dim sStrSQL As String = "alter table CABECERA_PROVISION add IDPROYECTO int"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' FLAG_FONDO_GARANTIA follows the same char(1) default 'N' rule, including NULL on rows that
    ''' existed before the ALTER.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Fondo_Garantia_Cabecera_Provision() As Boolean
        If Existe_Campo("FLAG_FONDO_GARANTIA", "CABECERA_PROVISION") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            Dim sStrSQL As String = "alter table CABECERA_PROVISION add FLAG_FONDO_GARANTIA char(1) default 'N'"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function


    ''' <summary>
    ''' Each DETALLE_PROVISION column is added by its own call; if one fails, the columns already
    ''' added stay in place, and a rerun skips them because of the guard.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Proyecto_Detalle_Provision() As Boolean
        If Existe_Campo("CODIGO_PROYECTO", "DETALLE_PROVISION") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            Dim sStrSQL As String = "alter table DETALLE_PROVISION add CODIGO_PROYECTO int"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_Partida_Detalle_Provision() As Boolean
        If Existe_Campo("PARTIDA", "DETALLE_PROVISION") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            ' PARTIDA is varchar(30), a text column, unlike the int CODIGO_PROYECTO and
            ' CODIGO_CONCEPTO added to the same table.
            Dim sStrSQL As String = "alter table DETALLE_PROVISION add PARTIDA varchar(30)"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' CODIGO_CONCEPTO is a nullable int with neither default nor foreign key, so existing rows
    ''' read NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Concepto_Detalle_Provision() As Boolean
        If Existe_Campo("CODIGO_CONCEPTO", "DETALLE_PROVISION") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            Dim sStrSQL As String = "alter table DETALLE_PROVISION add CODIGO_CONCEPTO int"
            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)
            Try
                objCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    'FIN S053
#End Region
#Region "Nuevas tablas"

    'INICIO S053
    Public Shared Function Tabla_Add_Area_Trabajo() As Boolean
        ' Creates AREA_TRABAJO with creation and update audit columns; the DDL gives them no
        ' defaults, so they stay NULL unless the inserting code supplies them.
        If Existe_Tabla("AREA_TRABAJO") > 0 Then
            Return True
        Else
            Dim objCommand As DbCommand
            Dim db As SqlDatabase
            ' The two-character AREA_TRABAJO code is the clustered key, so codes must be unique
            ' and a one-letter code is stored padded to two characters; because the table starts
            ' empty, every row inserted without ACTIVO gets the default 'S'.
            Dim sStrSQL As String = "CREATE TABLE [AREA_TRABAJO]" & _
         "( [AREA_TRABAJO] [char](2) NOT NULL," & _
         "[DESCRIPCION] [varchar](50) NULL," & _
         "[ACTIVO] [char](1) DEFAULT ('S')," & _
         "[FECHA_CREACION] [datetime] NULL," & _
         "[USUARIO_CREACION] [varchar](15) NULL," & _
         "[MAQUINA_CREACION] [varchar](15) NULL," & _
         "[USUARIO_ACTUALIZACION] [varchar](15) NULL," & _
         "[MAQUINA_ACTUALIZACION] [varchar](15) NULL," & _
         "[FECHA_ACTUALIZACION] [datetime] NULL," & _
         "CONSTRAINT [PK__AREA_TRABAJO__33FA408A] PRIMARY KEY CLUSTERED " & _
         "( [AREA_TRABAJO] Asc ) ) ON [PRIMARY]"

            db = New SqlDatabase(General.Conexion)
            objCommand = db.GetSqlStringCommand(sStrSQL)

            Try
                objCommand.CommandTimeout = 100000000
                ' As with the other creators, a successful CREATE TABLE makes ExecuteNonQuery
                ' return -1, so the function returns True; if the table already existed, the guard
                ' above returned True without running this.
                Return db.ExecuteNonQuery(objCommand) <> 0
            Catch ex As Exception
                ' Failures reach the caller as a plain Exception carrying only the SQL error
                ' message, the same as in every other function in the class.
                Throw New Exception(ex.Message)

            End Try
        End If
    End Function


#End Region

#End Region

End Class
