' Brings an existing SQL Server database up to the schema the rest of the data layer expects, by
' adding columns and creating tables only when they are missing. Each shared function follows the
' same steps: it asks Existe_Campo or Existe_Tabla whether the object is already present, returns
' True at once if the answer is positive, and otherwise sends one DDL string through an Enterprise
' Library SqlDatabase built from General.Conexion. The functions share only that connection
' string, but the created tables are linked by foreign keys. PLAN_CONTABLE_TIPOANEXO must
' therefore exist before PLAN_CONTABLE_ANEXO, and M_ESTADOS and AUDITORIA_TABLA must exist before
' any of the three CREATE TABLE functions runs. Because of the existence checks, a second run over
' an up-to-date database changes nothing and every function returns True.
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

Partial Public Class Actualizar_BD_DAO
#Region "Actualizar"


    ''' <summary>
    ''' Adds an int IDFINANCIAMIENTO column to CABECERA_VOUCHER with no default and no foreign key,
    ''' so the database does not check its values against any other table.
    ''' </summary>
    Public Shared Function Campo_Add_IdFinanciamiento_Cabecera_Voucher() As Boolean
        ' Any positive result from Existe_Campo ends the method with True. Only the name is
        ' compared, so an existing column of that name but another type also counts as done.
        If Existe_Campo("IDFINANCIAMIENTO", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If

        ' Table and column names are fixed literals rather than input, so the statement text is
        ' the same on every call and nothing is concatenated from outside.
        Dim sSQL As String = "alter table CABECERA_VOUCHER add IDFINANCIAMIENTO int"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            ' CommandTimeout is measured in seconds, so this value lets the ALTER wait on locks or
            ' run on a large table far beyond the default limit instead of failing early.
            dbComando.CommandTimeout = 100000000
            ' ExecuteNonQuery returns a row count: zero converts to False and any nonzero value to
            ' True. For statements that affect no rows, ADO.NET reports -1, which also converts to
            ' True, so a successful DDL call normally yields True.
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            ' The failure reaches the caller as a plain Exception carrying only the original
            ' message. The inner exception is not attached, so callers cannot catch SqlException
            ' by type or read its error number.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Same check-then-alter sequence as the CABECERA_VOUCHER method, applied to
    ''' MOVIMIENTO_PROVISION.
    ''' </summary>
    Public Shared Function Campo_Add_IdFinanciamiento_Movimiento_Provision() As Boolean
        If Existe_Campo("IDFINANCIAMIENTO", "MOVIMIENTO_PROVISION") > 0 Then
            Return True
        End If

        ' The column is int so it can hold the same kind of id as the CABECERA_VOUCHER column
        ' added above. It carries no constraint linking the two.
        Dim sSQL As String = "alter table MOVIMIENTO_PROVISION add IDFINANCIAMIENTO int"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Third IDFINANCIAMIENTO column, this time on CABECERA_PROVISION. Each of the three checks its
    ''' own table independently, so a partial earlier run only fills in whatever is still missing.
    ''' </summary>
    Public Shared Function Campo_Add_IdFinanciamiento_Cabecera_Provision() As Boolean
        If Existe_Campo("IDFINANCIAMIENTO", "CABECERA_PROVISION") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table CABECERA_PROVISION add IDFINANCIAMIENTO int"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Creates the type table that PLAN_CONTABLE_ANEXO references, so this must run before
    ''' Tabla_Add_Plan_Contable_Anexo.
    ''' </summary>
    Public Shared Function Tabla_Add_Plan_Contable_TipoAnexo() As Boolean
        ' Existe_Tabla is asked by table name only; a table of this name with a different column
        ' layout is accepted as already done.
        If Existe_Tabla("PLAN_CONTABLE_TIPOANEXO") > 0 Then
            Return True
        End If

        ' IDTIPOANEXO is the clustered primary key but not IDENTITY, so every insert must supply
        ' its own id. Each foreign key is added WITH CHECK, which validates existing rows (none
        ' yet), and then enabled with CHECK CONSTRAINT, which leaves it trusted. CODIGO_ESTADO is
        ' char(2) to match M_ESTADOS, and the constraint names must not already exist anywhere in
        ' the database or the ALTER fails.
        Dim sSQL As String = "CREATE TABLE [PLAN_CONTABLE_TIPOANEXO]( " _
                                & "[IDTIPOANEXO] [int] NOT NULL," _
                                & "[TIPOANEXO] [varchar](100) NULL," _
                                & "[ABREVIADO] [varchar](30) NULL," _
                                & "[CODIGO_ESTADO] [char](2) NULL," _
                                & "[IDAUDITORIA] [int] NULL," _
                            & "CONSTRAINT [XPKPLAN_CONTABLE_TIPOANEXO] PRIMARY KEY CLUSTERED " _
                            & "( " _
                                & "[IDTIPOANEXO] ASC " _
                            & ") " _
                            & ") ON [PRIMARY] " _
                        & "ALTER TABLE [PLAN_CONTABLE_TIPOANEXO]  WITH CHECK ADD  CONSTRAINT [R_459X] FOREIGN KEY([CODIGO_ESTADO]) " _
                        & "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " _
                        & "ALTER TABLE [PLAN_CONTABLE_TIPOANEXO] CHECK CONSTRAINT [R_459X] " _
                        & "ALTER TABLE [PLAN_CONTABLE_TIPOANEXO]  WITH CHECK ADD  CONSTRAINT [R_460X] FOREIGN KEY([IDAUDITORIA]) " _
                        & "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " _
                        & "ALTER TABLE [PLAN_CONTABLE_TIPOANEXO] CHECK CONSTRAINT [R_460X]"

        ' The batch runs without an explicit transaction. If an ALTER fails after the CREATE
        ' succeeded, the table stays behind, and the next call sees it through Existe_Tabla and
        ' returns True without ever adding the foreign keys.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            ' The DDL-only batch normally reports -1, which converts to True.
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Creates the anexo table; each row belongs to one type in PLAN_CONTABLE_TIPOANEXO through
    ''' IDTIPOANEXO.
    ''' </summary>
    Public Shared Function Tabla_Add_Plan_Contable_Anexo() As Boolean
        If Existe_Tabla("PLAN_CONTABLE_ANEXO") > 0 Then
            Return True
        End If

        ' Unlike the type table, IDANEXO is IDENTITY(1,1): the first inserted row gets 1, the next
        ' 2, and so on, and inserts must not supply it. It is declared last but is still the
        ' clustered key. IDTIPOANEXO is NOT NULL and bound by R_456, so running this before the
        ' type table exists creates the table but fails at that ALTER, leaving the table without
        ' its constraints.
        Dim sSQL As String = "CREATE TABLE [PLAN_CONTABLE_ANEXO]( " _
                                & "[IDTIPOANEXO] [int] NOT NULL," _
                                & "[ANEXO] [varchar](200) NULL," _
                                & "[ABREVIADO] [varchar](40) NULL," _
                                & "[CODIGO_ESTADO] [char](2) NULL," _
                                & "[IDAUDITORIA] [int] NULL," _
                                & "[IDANEXO] [int] IDENTITY(1,1) NOT NULL," _
                            & "CONSTRAINT [XPKPLAN_CONTABLE_ANEXO] PRIMARY KEY CLUSTERED " _
                            & "( " _
                                & "[IDANEXO] ASC " _
                            & ") " _
                            & ") ON [PRIMARY] " _
                        & "ALTER TABLE [PLAN_CONTABLE_ANEXO]  WITH CHECK ADD  CONSTRAINT [R_456] " _
                        & "FOREIGN KEY([IDTIPOANEXO]) " _
                        & "REFERENCES [PLAN_CONTABLE_TIPOANEXO]([IDTIPOANEXO]) " _
                        & "ALTER TABLE [PLAN_CONTABLE_ANEXO] CHECK CONSTRAINT [R_456] " _
                        & "ALTER TABLE [PLAN_CONTABLE_ANEXO]  WITH CHECK ADD  CONSTRAINT [R_457] " _
                        & "FOREIGN KEY([CODIGO_ESTADO]) " _
                        & "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " _
                        & "ALTER TABLE [PLAN_CONTABLE_ANEXO] CHECK CONSTRAINT [R_457] " _
                        & "ALTER TABLE [PLAN_CONTABLE_ANEXO]  WITH CHECK ADD  CONSTRAINT [R_458] " _
                        & "FOREIGN KEY([IDAUDITORIA]) " _
                        & "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " _
                        & "ALTER TABLE [PLAN_CONTABLE_ANEXO] CHECK CONSTRAINT [R_458]"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            ' Same result conversion and error wrapping as the other functions; a True here does
            ' not prove the constraints were created, only that the batch did not raise.
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds a one-character flag to PLAN_CONTABLE, stored as char(1) with no default or check, so
    ''' any single character is accepted.
    ''' </summary>
    Public Shared Function Campo_Add_Anexo_Obligatorio_Plan_Contable() As Boolean
        If Existe_Campo("ANEXO_OBLIGATORIO", "PLAN_CONTABLE") > 0 Then
            Return True
        End If

        ' No default is given, so the column holds no value until application code writes one.
        Dim sSQL As String = "alter table PLAN_CONTABLE add ANEXO_OBLIGATORIO char(1)"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Another char(1) flag on PLAN_CONTABLE, checked and added independently of ANEXO_OBLIGATORIO.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Migrado_Plan_Contable() As Boolean
        If Existe_Campo("FLAG_MIGRADO", "PLAN_CONTABLE") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table PLAN_CONTABLE add FLAG_MIGRADO char(1)"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDTIPOANEXO to PLAN_CONTABLE.
    ''' </summary>
    Public Shared Function Campo_Add_IdTipoAnexo_Plan_Contable() As Boolean
        If Existe_Campo("IDTIPOANEXO", "PLAN_CONTABLE") > 0 Then
            Return True
        End If

        ' Declared int to match PLAN_CONTABLE_TIPOANEXO.IDTIPOANEXO, but no foreign key is
        ' created. The column can be added before the type table exists, and its values are not
        ' checked against it.
        Dim sSQL As String = "alter table PLAN_CONTABLE add IDTIPOANEXO int"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDANEXO to DETALLE_VOUCHER as a plain int. It matches the type of
    ''' PLAN_CONTABLE_ANEXO.IDANEXO, but without a foreign key this can run in any order relative to
    ''' the anexo table.
    ''' </summary>
    Public Shared Function Campo_Add_IdAnexo_Detalle_Voucher() As Boolean
        If Existe_Campo("IDANEXO", "DETALLE_VOUCHER") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table DETALLE_VOUCHER add IDANEXO int"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the menu table, including a self-reference, and depends on AUDITORIA_TABLA and
    ''' M_ESTADOS already existing.
    ''' </summary>
    Public Shared Function Tabla_Add_Sys_Menus() As Boolean
        If Existe_Tabla("SYS_MENUS") > 0 Then
            Return True
        End If

        ' IDMENU is not IDENTITY, so ids are supplied by the inserting code. IDPADRE references
        ' IDMENU in the same table, so a parent row must be inserted before its children. A NULL
        ' IDPADRE is not checked by the foreign key, so rows without a parent are allowed.
        Dim sSQL As String = "CREATE TABLE [SYS_MENUS]( " _
                                & "[IDMENU] [int] NOT NULL," _
                                & "[MENU] [varchar](100) NULL," _
                                & "[IDPADRE] [int] NULL," _
                                & "[FORMULARIO] [varchar](150) NULL," _
                                & "[ORDEN] [int] NULL," _
                                & "[CODIGO_ESTADO] [char](2) NULL," _
                                & "[IDPROGRAMA] [int] NULL," _
                                & "[IDPROYECTO] [int] NULL," _
                                & "[IDMODULO] [int] NULL," _
                                & "[FLAG_MENU] [char](1) NULL," _
                                & "[FLAG_OPERATIVO] [char](1) NULL," _
                                & "[IDAUDITORIA] [int] NULL," _
                            & "CONSTRAINT [PK_SYS_MENU] PRIMARY KEY CLUSTERED " _
                            & "( " _
                                & "[IDMENU] ASC " _
                            & ") " _
                            & ") ON [PRIMARY] " _
                             & "ALTER TABLE [SYS_MENUS]  WITH CHECK ADD  CONSTRAINT [FK_SOLUFLEX_MENUS_AUDITORIA_TABLA] FOREIGN KEY([IDAUDITORIA]) " _
                              & "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " _
                              & "ALTER TABLE [SYS_MENUS] CHECK CONSTRAINT [FK_SOLUFLEX_MENUS_AUDITORIA_TABLA] " _
                              & "ALTER TABLE [SYS_MENUS]  WITH CHECK ADD  CONSTRAINT [FK_SOLUFLEX_MENUS_SOLUFLEX_MENUS] FOREIGN KEY([IDPADRE]) " _
                              & "REFERENCES [SYS_MENUS]([IDMENU]) " _
                              & "ALTER TABLE [SYS_MENUS] CHECK CONSTRAINT [FK_SOLUFLEX_MENUS_SOLUFLEX_MENUS] " _
                              & "ALTER TABLE [SYS_MENUS]  WITH CHECK ADD  CONSTRAINT [FK_SYS_MENU_M_ESTADOS] FOREIGN KEY([CODIGO_ESTADO]) " _
                              & "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " _
                              & "ALTER TABLE [SYS_MENUS] CHECK CONSTRAINT [FK_SYS_MENU_M_ESTADOS]"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDANEXO to DETALLE_PROVISION, with the same int type and the same lack of a foreign key
    ''' as the DETALLE_VOUCHER column.
    ''' </summary>
    Public Shared Function Campo_Add_IdAnexo_Detalle_Provision() As Boolean
        If Existe_Campo("IDANEXO", "DETALLE_PROVISION") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table DETALLE_PROVISION add IDANEXO int"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a char(1) flag to LIBRO_CONTABLE with no default and no allowed-value check.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_NoExtorno_Libro_Contable() As Boolean
        If Existe_Campo("FLAG_NOEXTORNO", "LIBRO_CONTABLE") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table LIBRO_CONTABLE add FLAG_NOEXTORNO char(1)"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' First of three varchar(150) text columns on EMPRESAS. Each is checked and added separately,
    ''' so an interrupted earlier run is completed column by column.
    ''' </summary>
    Public Shared Function Campo_Add_Responsable_Voucher_Egresos_Empresas() As Boolean
        If Existe_Campo("RESPONSABLE_VOUCHER_EGRESOS", "EMPRESAS") > 0 Then
            Return True
        End If

        ' A value longer than 150 characters is rejected by SQL Server on insert or update rather
        ' than stored.
        Dim sSQL As String = "alter table EMPRESAS add RESPONSABLE_VOUCHER_EGRESOS varchar(150)"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Second EMPRESAS text column, sized like RESPONSABLE_VOUCHER_EGRESOS so the three columns
    ''' accept the same length.
    ''' </summary>
    Public Shared Function Campo_Add_Revisa_Voucher_Egresos_Empresas() As Boolean
        If Existe_Campo("REVISA_VOUCHER_EGRESOS", "EMPRESAS") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table EMPRESAS add REVISA_VOUCHER_EGRESOS varchar(150)"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Third EMPRESAS column; the three do not depend on each other, so they can be added in any
    ''' order.
    ''' </summary>
    Public Shared Function Campo_Add_Aprueba_Voucher_Egresos_Empresas() As Boolean
        If Existe_Campo("APRUEBA_VOUCHER_EGRESOS", "EMPRESAS") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table EMPRESAS add APRUEBA_VOUCHER_EGRESOS varchar(150)"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a soles rounding amount to DETALLE_CHEQUERA_ITEM.
    ''' </summary>
    Public Shared Function Campo_Add_Redondeo_Soles_Detallle_Chequera_Item() As Boolean
        If Existe_Campo("REDONDEO_SOLES", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        End If

        ' decimal(12,2) keeps 12 digits in total with 2 after the point, so the largest value is
        ' 9999999999.99; a computed 0.005 is stored rounded to two places.
        Dim sSQL As String = "alter table DETALLE_CHEQUERA_ITEM add REDONDEO_SOLES decimal(12,2)"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Dollar counterpart of the soles column above, with the same decimal(12,2) range so both
    ''' currencies hold amounts of equal precision.
    ''' </summary>
    Public Shared Function Campo_Add_Redondeo_Dolares_Detallle_Chequera_Item() As Boolean
        If Existe_Campo("REDONDEO_DOLARES", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table DETALLE_CHEQUERA_ITEM add REDONDEO_DOLARES decimal(12,2)"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds IDANEXO to MOVIMIENTO_CUENTA_BANCO_DETALLE as an int without a foreign key, like the
    ''' other detail tables.
    ''' </summary>
    Public Shared Function Campo_Add_IdAnexo_Movimiento_Cuenta_Banco_Detalle() As Boolean
        If Existe_Campo("IDANEXO", "MOVIMIENTO_CUENTA_BANCO_DETALLE") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table MOVIMIENTO_CUENTA_BANCO_DETALLE add IDANEXO int"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds IDANEXO to DETALLE_CHEQUERA_ITEM. This table also receives both rounding columns and
    ''' IDTRANSACCION, each through its own function.
    ''' </summary>
    Public Shared Function Campo_Add_IdAnexo_Detalle_Chequera_Item() As Boolean
        If Existe_Campo("IDANEXO", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table DETALLE_CHEQUERA_ITEM add IDANEXO int"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDANEXO to FINANCIAMIENTO_DETALLE; the ALTER raises if that table does not exist, since
    ''' only the column is checked first.
    ''' </summary>
    Public Shared Function Campo_Add_IdAnexo_Financiamiento_Detalle() As Boolean
        If Existe_Campo("IDANEXO", "FINANCIAMIENTO_DETALLE") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table FINANCIAMIENTO_DETALLE add IDANEXO int"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Soles rounding on DETALLE_PROVISION, with the same decimal(12,2) type as on
    ''' DETALLE_CHEQUERA_ITEM.
    ''' </summary>
    Public Shared Function Campo_Add_Redondeo_Soles_Detallle_Provision() As Boolean
        If Existe_Campo("REDONDEO_SOLES", "DETALLE_PROVISION") > 0 Then
            Return True
        End If

        ' With scale 2, an amount such as 0.004 is stored as 0.00, so rounding differences below a
        ' cent are not kept.
        Dim sSQL As String = "alter table DETALLE_PROVISION add REDONDEO_SOLES decimal(12,2)"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Dollar rounding on DETALLE_PROVISION, with the same precision and range as the soles column.
    ''' </summary>
    Public Shared Function Campo_Add_Redondeo_Dolares_Detallle_Provision() As Boolean
        If Existe_Campo("REDONDEO_DOLARES", "DETALLE_PROVISION") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table DETALLE_PROVISION add REDONDEO_DOLARES decimal(12,2)"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds an int IDTRANSACCION to DETALLE_CHEQUERA_ITEM with no foreign key, so any integer or
    ''' NULL is accepted.
    ''' </summary>
    Public Shared Function Campo_Add_IdTransaccion_Detalle_Chequera_Item() As Boolean
        If Existe_Campo("IDTRANSACCION", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table DETALLE_CHEQUERA_ITEM add IDTRANSACCION int"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds an int IDLIQUIDACION to MOVIMIENTO_DOCUMENTO. Like every ALTER here, it fails with the
    ''' wrapped message if the table itself is missing.
    ''' </summary>
    Public Shared Function Campo_Add_IdLiquidacion_Movimiento_Documento() As Boolean
        If Existe_Campo("IDLIQUIDACION", "MOVIMIENTO_DOCUMENTO") > 0 Then
            Return True
        End If

        Dim sSQL As String = "alter table MOVIMIENTO_DOCUMENTO add IDLIQUIDACION int"

        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbComando As DbCommand = db.GetSqlStringCommand(sSQL)

        Try
            dbComando.CommandTimeout = 100000000
            Return Convert.ToBoolean(db.ExecuteNonQuery(dbComando))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
