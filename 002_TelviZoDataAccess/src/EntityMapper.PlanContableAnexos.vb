' Brings a SQL Server database schema forward by creating tables and adding columns that may be
' missing, with one schema change per shared function on the partial EntityMapper class. The
' functions that run DDL first ask Existe_Tabla or Existe_Campo whether the object is there and
' return True at once when the answer is above zero. Otherwise they build a SqlDatabase from
' General.Conexion, run one fixed DDL batch through ExecuteNonQuery and turn the returned count
' into a Boolean. No state is kept between calls: every call that runs DDL builds its own database
' object and command. Order matters where the SQL names other tables, since the created tables
' carry foreign keys to PLAN_CONTABLE_TIPOANEXO, M_ESTADOS and AUDITORIA_TABLA, which must exist
' first.
Imports TelviZo.BusinessEntities

Partial Public Class EntityMapper


#Region "TABLA PLAN CONTABLE ANEXO"
    ''' <summary>
    ''' Creates PLAN_CONTABLE_ANEXO with an identity key and three checked foreign keys. It returns
    ''' True when the table was already present or when the batch reported a nonzero count.
    ''' </summary>
    Public Shared Function Tabla_Add_Plan_Contable_Anexo() As Boolean
        ' Any result above zero counts as present, so the CREATE runs only when Existe_Tabla
        ' returns zero or less. Without this guard a second CREATE TABLE of the same name would
        ' fail on the server and surface as an exception.
        If Existe_Tabla("PLAN_CONTABLE_ANEXO") > 0 Then Return True

        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        ' One batch with no GO separators: CREATE TABLE, then for each foreign key an ALTER that
        ' adds it WITH CHECK and a second ALTER that enables it. IDANEXO is IDENTITY(1,1), so the
        ' first inserted row gets 1, the next 2, and inserts must leave that column out.
        ' IDTIPOANEXO is NOT NULL, so every row must point to an existing PLAN_CONTABLE_TIPOANEXO
        ' row.
        strSQL = "CREATE TABLE [PLAN_CONTABLE_ANEXO]( [IDTIPOANEXO] [int] NOT NULL,[ANEXO] [varchar](200) NULL,[ABREVIADO] [varchar](40) NULL,[CODIGO_ESTADO] [char](2) NULL,[IDAUDITORIA] [int] NULL,[IDANEXO] [int] IDENTITY(1,1) NOT NULL,CONSTRAINT [XPKPLAN_CONTABLE_ANEXO] PRIMARY KEY CLUSTERED ( [IDANEXO] ASC ) ) ON [PRIMARY] ALTER TABLE [PLAN_CONTABLE_ANEXO]  WITH CHECK ADD  CONSTRAINT [R_456] FOREIGN KEY([IDTIPOANEXO]) REFERENCES [PLAN_CONTABLE_TIPOANEXO]([IDTIPOANEXO]) ALTER TABLE [PLAN_CONTABLE_ANEXO] CHECK CONSTRAINT [R_456] ALTER TABLE [PLAN_CONTABLE_ANEXO]  WITH CHECK ADD  CONSTRAINT [R_457] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [PLAN_CONTABLE_ANEXO] CHECK CONSTRAINT [R_457] ALTER TABLE [PLAN_CONTABLE_ANEXO]  WITH CHECK ADD  CONSTRAINT [R_458] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [PLAN_CONTABLE_ANEXO] CHECK CONSTRAINT [R_458]"

        ' The SqlDatabase is built outside the Try, so a failure while constructing it from
        ' General.Conexion reaches the caller as the original exception rather than through the
        ' rethrow below.
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            ' CommandTimeout is in seconds, and 100000000 seconds is more than three years. In
            ' practice the client never cuts the DDL short.
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            ' ExecuteNonQuery returns an Integer count, which is narrowed to Boolean here: any
            ' nonzero count becomes True and zero becomes False.
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            ' Converting back, True becomes -1 and False becomes 0. For example, a count of -1
            ' gives True, then nro = -1, so the function returns True. A count of 0 gives False,
            ' then nro = 0, and the function returns False. Only a count of exactly 0 yields
            ' False.
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            ' Any failure from the command is rethrown as a new plain Exception that carries only
            ' the message text. Callers therefore see Exception rather than the provider's
            ' exception type and cannot tell the cause apart by type.
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region
#Region "CAMPOS EN PLAN_CONTABLE"
    ''' <summary>
    ''' Adds a one-character ANEXO_OBLIGATORIO column to PLAN_CONTABLE, using the same guard,
    ''' execution and count-to-Boolean mapping as the table creator above.
    ''' </summary>
    Public Shared Function Campo_Add_Anexo_Obligatorio_Plan_Contable() As Boolean

        ' Existe_Campo takes the column name first and the table name second. Swapping them would
        ' check the wrong object, and if that check returned zero the ALTER would run against a
        ' table that already has the column and throw.
        If Existe_Campo("ANEXO_OBLIGATORIO", "PLAN_CONTABLE") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        ' No NOT NULL or default is given, so rows already in PLAN_CONTABLE start with NULL in
        ' this flag. Code that reads it must handle NULL as well as any stored value.
        strSQL = "alter table PLAN_CONTABLE add ANEXO_OBLIGATORIO char(1)"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds the char(1) FLAG_MIGRADO column to PLAN_CONTABLE. It returns True if the column existed
    ''' or if the ALTER reported a nonzero count.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Migrado_Plan_Contable() As Boolean

        If Existe_Campo("FLAG_MIGRADO", "PLAN_CONTABLE") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        ' Like ANEXO_OBLIGATORIO, this column gets no default, so existing rows hold NULL until
        ' something writes them.
        strSQL = "alter table PLAN_CONTABLE add FLAG_MIGRADO char(1)"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds IDTIPOANEXO to PLAN_CONTABLE as an int. Unlike the same column in PLAN_CONTABLE_ANEXO,
    ''' no foreign key is added here, so the database does not check its values against
    ''' PLAN_CONTABLE_TIPOANEXO.
    ''' </summary>
    Public Shared Function Campo_Add_IdTipoAnexo_Plan_Contable() As Boolean

        If Existe_Campo("IDTIPOANEXO", "PLAN_CONTABLE") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table PLAN_CONTABLE add IDTIPOANEXO int"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPO IDANEXO EN DETALLE_VOUCHER"
    ''' <summary>
    ''' Adds IDANEXO to DETALLE_VOUCHER as a bare int. The statement creates no foreign key to
    ''' PLAN_CONTABLE_ANEXO, so the link to an anexo row holds only as far as the code writing it
    ''' keeps it.
    ''' </summary>
    Public Shared Function Campo_Add_IdAnexo_Detalle_Voucher() As Boolean

        If Existe_Campo("IDANEXO", "DETALLE_VOUCHER") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table DETALLE_VOUCHER add IDANEXO int"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "TABLA SYS_MENUS"
    ''' <summary>
    ''' Creates SYS_MENUS, a tree of menu entries in which IDPADRE references IDMENU in the same
    ''' table. IDMENU has no IDENTITY, so each insert must supply its own unique id, and a child can
    ''' be inserted only after its parent exists or with IDPADRE NULL for a top-level entry.
    ''' </summary>
    Public Shared Function Tabla_Add_Sys_Menus() As Boolean
        ' An existing SYS_MENUS is left as it is, even if its columns differ from the batch below.
        If Existe_Tabla("SYS_MENUS") > 0 Then Return True

        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        ' The batch adds three checked foreign keys, to AUDITORIA_TABLA, to SYS_MENUS itself and
        ' to M_ESTADOS, so AUDITORIA_TABLA and M_ESTADOS must exist before this runs. No ON DELETE
        ' action is given, so deleting a menu that still has children fails until the children are
        ' removed or re-parented.
        strSQL = "CREATE TABLE [SYS_MENUS]( [IDMENU] [int] NOT NULL,[MENU] [varchar](100) NULL,[IDPADRE] [int] NULL,[FORMULARIO] [varchar](150) NULL,[ORDEN] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,[IDPROGRAMA] [int] NULL,[IDPROYECTO] [int] NULL,[IDMODULO] [int] NULL,[FLAG_MENU] [char](1) NULL,[FLAG_OPERATIVO] [char](1) NULL,[IDAUDITORIA] [int] NULL,CONSTRAINT [PK_SYS_MENU] PRIMARY KEY CLUSTERED ( [IDMENU] ASC ) ) ON [PRIMARY] ALTER TABLE [SYS_MENUS]  WITH CHECK ADD  CONSTRAINT [FK_TORBERIO_MENUS_AUDITORIA_TABLA] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [SYS_MENUS] CHECK CONSTRAINT [FK_TORBERIO_MENUS_AUDITORIA_TABLA] ALTER TABLE [SYS_MENUS]  WITH CHECK ADD  CONSTRAINT [FK_TORBERIO_MENUS_TORBERIO_MENUS] FOREIGN KEY([IDPADRE]) REFERENCES [SYS_MENUS]([IDMENU]) ALTER TABLE [SYS_MENUS] CHECK CONSTRAINT [FK_TORBERIO_MENUS_TORBERIO_MENUS] ALTER TABLE [SYS_MENUS]  WITH CHECK ADD  CONSTRAINT [FK_SYS_MENU_M_ESTADOS] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [SYS_MENUS] CHECK CONSTRAINT [FK_SYS_MENU_M_ESTADOS]"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            ' The same narrowing applies here: only a returned count of exactly 0 makes this
            ' function return False.
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region
#Region "CAMPO IDANEXO EN DETALLE_PROVISION"
    ''' <summary>
    ''' Adds IDANEXO to DETALLE_PROVISION as a bare int with no constraint, matching the other
    ''' IDANEXO columns added in this class.
    ''' </summary>
    Public Shared Function Campo_Add_IdAnexo_Detalle_Provision() As Boolean

        If Existe_Campo("IDANEXO", "DETALLE_PROVISION") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table DETALLE_PROVISION add IDANEXO int"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPO FLAG_NOEXTORNO EN LIBRO_CONTABLE"
    ''' <summary>
    ''' Adds the char(1) FLAG_NOEXTORNO column to LIBRO_CONTABLE. Existing rows start with NULL, so
    ''' readers must treat NULL as a distinct case.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_NoExtorno_Libro_Contable() As Boolean

        If Existe_Campo("FLAG_NOEXTORNO", "LIBRO_CONTABLE") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table LIBRO_CONTABLE add FLAG_NOEXTORNO char(1)"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPOS DE EMPRESAS PARA EGRESOS"
    ''' <summary>
    ''' This is the first of three varchar(150) columns on EMPRESAS. The three functions are
    ''' independent, so each must be called for its own column, and any subset of the three can be
    ''' present if one call fails.
    ''' </summary>
    Public Shared Function Campo_Add_Responsable_Voucher_Egresos_Empresas() As Boolean

        If Existe_Campo("RESPONSABLE_VOUCHER_EGRESOS", "EMPRESAS") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        ' varchar(150) holds up to 150 characters. Under SQL Server's default settings, a longer
        ' value written later is rejected with a truncation error rather than silently shortened.
        strSQL = "alter table EMPRESAS add RESPONSABLE_VOUCHER_EGRESOS varchar(150)"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds REVISA_VOUCHER_EGRESOS to EMPRESAS, with the same type and length as the responsable
    ''' column.
    ''' </summary>
    Public Shared Function Campo_Add_Revisa_Voucher_Egresos_Empresas() As Boolean

        If Existe_Campo("REVISA_VOUCHER_EGRESOS", "EMPRESAS") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table EMPRESAS add REVISA_VOUCHER_EGRESOS varchar(150)"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds APRUEBA_VOUCHER_EGRESOS, the third column of the EMPRESAS group, checked and added on
    ''' its own.
    ''' </summary>
    Public Shared Function Campo_Add_Aprueba_Voucher_Egresos_Empresas() As Boolean

        If Existe_Campo("APRUEBA_VOUCHER_EGRESOS", "EMPRESAS") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table EMPRESAS add APRUEBA_VOUCHER_EGRESOS varchar(150)"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPOS REDONDEO EN DETALLE_CHEQUERA_ITEM"
    ''' <summary>
    ''' Adds REDONDEO_SOLES to DETALLE_CHEQUERA_ITEM.
    ''' </summary>
    Public Shared Function Campo_Add_Redondeo_Soles_Detallle_Chequera_Item() As Boolean

        If Existe_Campo("REDONDEO_SOLES", "DETALLE_CHEQUERA_ITEM") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        ' decimal(12,2) holds 12 digits in all, two of them after the point, so the range is
        ' -9999999999.99 to 9999999999.99.
        strSQL = "alter table DETALLE_CHEQUERA_ITEM add REDONDEO_SOLES decimal(12,2)"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds REDONDEO_DOLARES with the same type as the soles column. Because the two are added by
    ''' separate calls, a database can end up holding one without the other.
    ''' </summary>
    Public Shared Function Campo_Add_Redondeo_Dolares_Detallle_Chequera_Item() As Boolean

        If Existe_Campo("REDONDEO_DOLARES", "DETALLE_CHEQUERA_ITEM") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table DETALLE_CHEQUERA_ITEM add REDONDEO_DOLARES decimal(12,2)"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPO IDANEXO EN MOVIMIENTO_CUENTA_BANCO_DETALLE"
    ''' <summary>
    ''' Adds IDANEXO to MOVIMIENTO_CUENTA_BANCO_DETALLE as an int with no foreign key.
    ''' </summary>
    Public Shared Function Campo_Add_IdAnexo_Movimiento_Cuenta_Banco_Detalle() As Boolean

        If Existe_Campo("IDANEXO", "MOVIMIENTO_CUENTA_BANCO_DETALLE") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table MOVIMIENTO_CUENTA_BANCO_DETALLE add IDANEXO int"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPO IDANEXO EN DETALLE_CHEQUERA_ITEM"
    ''' <summary>
    ''' Adds IDANEXO to DETALLE_CHEQUERA_ITEM. This table also gains the two REDONDEO columns and
    ''' IDTRANSACCION through separate functions, each with its own existence check.
    ''' </summary>
    Public Shared Function Campo_Add_IdAnexo_Detalle_Chequera_Item() As Boolean

        If Existe_Campo("IDANEXO", "DETALLE_CHEQUERA_ITEM") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table DETALLE_CHEQUERA_ITEM add IDANEXO int"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPO IDANEXO EN FINANCIAMIENTO_DETALLE"
    ''' <summary>
    ''' Adds IDANEXO to FINANCIAMIENTO_DETALLE as an unconstrained int.
    ''' </summary>
    Public Shared Function Campo_Add_IdAnexo_Financiamiento_Detalle() As Boolean

        If Existe_Campo("IDANEXO", "FINANCIAMIENTO_DETALLE") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table FINANCIAMIENTO_DETALLE add IDANEXO int"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPOS REDONDEO EN DETALLE_PROVISION"
    ''' <summary>
    ''' Adds REDONDEO_SOLES to DETALLE_PROVISION, with the same decimal(12,2) type as the
    ''' DETALLE_CHEQUERA_ITEM column of the same name.
    ''' </summary>
    Public Shared Function Campo_Add_Redondeo_Soles_Detallle_Provision() As Boolean

        If Existe_Campo("REDONDEO_SOLES", "DETALLE_PROVISION") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table DETALLE_PROVISION add REDONDEO_SOLES decimal(12,2)"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds REDONDEO_DOLARES to DETALLE_PROVISION, independently of the soles column.
    ''' </summary>
    Public Shared Function Campo_Add_Redondeo_Dolares_Detallle_Provision() As Boolean

        If Existe_Campo("REDONDEO_DOLARES", "DETALLE_PROVISION") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table DETALLE_PROVISION add REDONDEO_DOLARES decimal(12,2)"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPO IDTRANSACCION EN LA TABLA DETALLE_CHEQUERA_ITEM"
    ''' <summary>
    ''' Adds IDTRANSACCION to DETALLE_CHEQUERA_ITEM as an int. No foreign key is declared, so the
    ''' database does not check its values against any table.
    ''' </summary>
    Public Shared Function Campo_Add_IdTransaccion_Detalle_Chequera_Item() As Boolean

        If Existe_Campo("IDTRANSACCION", "DETALLE_CHEQUERA_ITEM") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table DETALLE_CHEQUERA_ITEM add IDTRANSACCION int"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPO IDLIQUIDACION MOVIMIENTO_DOCUMENTO"
    ''' <summary>
    ''' Adds IDLIQUIDACION to MOVIMIENTO_DOCUMENTO. This is the first of four int columns added to
    ''' that table by separate functions, so any of them may exist without the others.
    ''' </summary>
    Public Shared Function Campo_Add_IdLiquidacion_Movimiento_Documento() As Boolean

        If Existe_Campo("IDLIQUIDACION", "MOVIMIENTO_DOCUMENTO") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table MOVIMIENTO_DOCUMENTO add IDLIQUIDACION int"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPO IDFINANCIAMIENTO MOVIMIENTO_DOCUMENTO"
    ''' <summary>
    ''' Adds IDFINANCIAMIENTO to MOVIMIENTO_DOCUMENTO as a plain int, with no reference to a
    ''' financing table in this statement.
    ''' </summary>
    Public Shared Function Campo_Add_IdFinanciamiento_Movimiento_Documento() As Boolean

        If Existe_Campo("IDFINANCIAMIENTO", "MOVIMIENTO_DOCUMENTO") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table MOVIMIENTO_DOCUMENTO add IDFINANCIAMIENTO int"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPO SECUENCIA MOVIMIENTO_DOCUMENTO"
    ''' <summary>
    ''' Adds SECUENCIA to MOVIMIENTO_DOCUMENTO. It has no IDENTITY or default, so any numbering it
    ''' holds comes from the code that writes rows, and existing rows start with NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Secuencia_Movimiento_Documento() As Boolean

        If Existe_Campo("SECUENCIA", "MOVIMIENTO_DOCUMENTO") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table MOVIMIENTO_DOCUMENTO add SECUENCIA int"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPO IDEMPRESA MOVIMIENTO_DOCUMENTO"
    ''' <summary>
    ''' Adds IDEMPRESA to MOVIMIENTO_DOCUMENTO as a bare int, not constrained to EMPRESAS by this
    ''' statement.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Movimiento_Documento() As Boolean

        If Existe_Campo("IDEMPRESA", "MOVIMIENTO_DOCUMENTO") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table MOVIMIENTO_DOCUMENTO add IDEMPRESA int"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPO CENTRO_COSTO DOCUMENTOS_RECEPCION_CABECERA"
    ''' <summary>
    ''' Adds the CENTRO_COSTO column to DOCUMENTOS_RECEPCION_CABECERA.
    ''' </summary>
    Public Shared Function Campo_Add_Centro_Costo_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("CENTRO_COSTO", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then Return True
        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        ' char(6) is fixed length, so a shorter code such as 'A01' is stored padded as 'A01   '.
        ' SQL Server's = comparison ignores the trailing spaces, but a .NET string comparison on
        ' the value read back does not.
        strSQL = "alter table DOCUMENTOS_RECEPCION_CABECERA add CENTRO_COSTO char(6)"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
#Region "CAMPOS IDEMPRESA E IDPERSONA DETALLE_CAJA_BANCO"

    Public Shared Function Campo_Add_IdEmpresa_Detalle_Caja_Banco() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Adds an IDPERSONA int column to DETALLE_CAJA_BANCO.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_Caja_Banco() As Boolean
        ' Any count above zero from Existe_Campo skips the ALTER and reports success without
        ' touching the table.
        If Existe_Campo("IDPERSONA", "DETALLE_CAJA_BANCO") > 0 Then Return True

        Dim cmd As System.Data.Common.DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strSQL As String

        strSQL = "alter table DETALLE_CAJA_BANCO add IDPERSONA int"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim nro As Integer
            ' The count is narrowed to Boolean as in the other functions, so -1 leads to True and
            ' 0 leads to False.
            Dim valida As Boolean = db.ExecuteNonQuery(cmd)
            nro = valida
            If nro <> 0 Then Return True
            Return False
        Catch ex As Exception
            ' A failure here also reaches callers as a plain Exception that carries only the
            ' message text.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
