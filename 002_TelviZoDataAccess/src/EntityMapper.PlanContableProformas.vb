' Creates missing tables and columns for accounting books, automatic accounts, charts of accounts
' and purchase quotes in a SQL Server database. Each shared function can be called repeatedly. It
' first asks Existe_Tabla or Existe_Campo and returns True at once when the object is already
' there; otherwise it sends one T-SQL batch through an Enterprise Library SqlDatabase built from
' General.Conexion. Batches that add foreign keys or use user types such as FLAG, CODIGO2 or
' CODIGO3 need those objects to exist already, so parents must be created before children. For
' example, PLAN_CONTABLE_CABECERA comes before PLAN_CONTABLE, and COMPRAS_PROFORMA_CABECERA comes
' before its detail and supplier tables. Column adders need their table to exist first.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Utilitarios
Partial Public Class EntityMapper
#Region "Tablas"

    ''' <summary>
    ''' Creates the closing table keyed by book, year, month and company. One row holds the CERRADO
    ''' state for a combination such as book 001, month 12 of one year and company 5. Inserting that
    ''' same combination again is rejected by the primary key.
    ''' </summary>
    Public Shared Function Tabla_Add_Libro_Contable_Cierre_Anio() As Boolean
        ' A count above zero from Existe_Tabla is taken as the table already existing. Returning
        ' True here lets the method run again without repeating the CREATE.
        If Existe_Tabla("LIBRO_CONTABLE_CIERRE_ANIO") > 0 Then Return True


        Dim sql As String
        ' The batch runs CREATE TABLE and then adds each foreign key WITH CHECK, enabling it with
        ' CHECK CONSTRAINT. Because the new table has no rows, the check has nothing to validate,
        ' and the keys only govern later inserts and updates. LIBRO_CONTABLE, EMPRESAS and
        ' AUDITORIA_TABLA must already exist, or the ALTER statements fail.
        sql = "CREATE TABLE [LIBRO_CONTABLE_CIERRE_ANIO]( " & _
            "[CODIGO_LIBRO] [char](3) NOT NULL," & _
            "[ANIO] [int] NOT NULL," & _
            "[MES] [int] NOT NULL," & _
            "[IDEMPRESA] [int] NOT NULL," & _
            "[CERRADO] [char](1) NULL," & _
            "[IDAUDITORIA] [int] NULL," & _
        "CONSTRAINT [XPKLIBRO_CONTABLE_CIERRE_ANIO] PRIMARY KEY CLUSTERED " & _
        "( " & _
            "[CODIGO_LIBRO] ASC," & _
            "[ANIO] ASC," & _
            "[MES] ASC," & _
            "[IDEMPRESA] ASC " & _
        ") " & _
        ") ON [PRIMARY] " & _
                "ALTER TABLE [LIBRO_CONTABLE_CIERRE_ANIO]  WITH CHECK ADD  CONSTRAINT [R_411] FOREIGN KEY([CODIGO_LIBRO]) " & _
                "REFERENCES [LIBRO_CONTABLE]([CODIGO_LIBRO]) " & _
                "ALTER TABLE [LIBRO_CONTABLE_CIERRE_ANIO] CHECK CONSTRAINT [R_411] " & _
                "ALTER TABLE [LIBRO_CONTABLE_CIERRE_ANIO]  WITH CHECK ADD  CONSTRAINT [R_412] FOREIGN KEY([IDEMPRESA]) " & _
                "REFERENCES [EMPRESAS]([IDEMPRESA]) " & _
                "ALTER TABLE [LIBRO_CONTABLE_CIERRE_ANIO] CHECK CONSTRAINT [R_412] " & _
                "ALTER TABLE [LIBRO_CONTABLE_CIERRE_ANIO]  WITH CHECK ADD  CONSTRAINT [R_413] FOREIGN KEY([IDAUDITORIA]) " & _
                "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
                "ALTER TABLE [LIBRO_CONTABLE_CIERRE_ANIO] CHECK CONSTRAINT [R_413]"
        ' A new SqlDatabase is built on every call from the shared connection string, and no
        ' connection or command is kept between calls. The same pattern repeats in every method
        ' below.
        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            ' CommandTimeout is measured in seconds, so this large value keeps ADO.NET from
            ' cutting off a slow schema change.
            dbCommand.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer that Visual Basic converts to Boolean: any
            ' nonzero value becomes True and only zero becomes False. ADO.NET returns -1 for DDL
            ' statements that report no row count, so a completed batch comes back as True.
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            ' A failure reaches the caller as a plain Exception carrying only the original
            ' message. Callers therefore have to catch Exception rather than SqlException, and the
            ' server error number is not available to them.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Pairs a book code with a concepto text under a composite key. One book can have many
    ''' concepts, but a pair such as ("001", "VENTAS") can appear only once.
    ''' </summary>
    Public Shared Function Tabla_Add_Libro_Contable_Automatico() As Boolean
        If Existe_Tabla("LIBRO_CONTABLE_AUTOMATICO") > 0 Then Return True

        Dim sql As String

        ' Only R_415 is added, so every CODIGO_LIBRO inserted later must already exist in
        ' LIBRO_CONTABLE.
        sql = "CREATE TABLE [LIBRO_CONTABLE_AUTOMATICO]( " & _
            "[CODIGO_LIBRO] [char](3) NOT NULL," & _
            "[concepto] [varchar](100) NOT NULL," & _
        "CONSTRAINT [XPKLIBRO_CONTABLE_AUTOMATICO] PRIMARY KEY CLUSTERED " & _
        "( " & _
            "[CODIGO_LIBRO] ASC," & _
            "[concepto] ASC " & _
        ") " & _
        ") ON [PRIMARY] " & _
                "ALTER TABLE [LIBRO_CONTABLE_AUTOMATICO]  WITH CHECK ADD  CONSTRAINT [R_415] FOREIGN KEY([CODIGO_LIBRO]) " & _
                "REFERENCES [LIBRO_CONTABLE]([CODIGO_LIBRO]) " & _
                "ALTER TABLE [LIBRO_CONTABLE_AUTOMATICO] CHECK CONSTRAINT [R_415]"
        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable int column, so rows that already exist get NULL. No foreign key to
    ''' AUDITORIA_TABLA is created for it here. Run this only after
    ''' Tabla_Add_Libro_Contable_Automatico, or the ALTER fails.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Libro_Contable_Automatico() As Boolean
        ' Existe_Campo takes the column name first and the table name second.
        If Existe_Campo("IDAUDITORIA", "LIBRO_CONTABLE_AUTOMATICO") > 0 Then Return True

        Dim sql As String
        sql = "alter table LIBRO_CONTABLE_AUTOMATICO add IDAUDITORIA int"

        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CODIGO_ESTADO is added as char(2) with no default and no foreign key. Existing rows hold
    ''' NULL, and a one-character value is stored padded with a space.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_Libro_Contable_Automatico() As Boolean
        If Existe_Campo("CODIGO_ESTADO", "LIBRO_CONTABLE_AUTOMATICO") > 0 Then Return True

        Dim sql As String
        sql = "alter table LIBRO_CONTABLE_AUTOMATICO add CODIGO_ESTADO char(2)"

        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CUENTA_AUTOMATICA has no foreign keys, so it can be created in any order. IDCUENTAAUTO is a
    ''' plain int, not IDENTITY, so every insert must supply the id itself.
    ''' </summary>
    Public Shared Function Tabla_Add_Cuenta_Automatica() As Boolean
        If Existe_Tabla("CUENTA_AUTOMATICA") > 0 Then Return True

        Dim sql As String
        sql = "CREATE TABLE [CUENTA_AUTOMATICA]( " & _
      "[IDCUENTAAUTO] [int] NOT NULL," & _
     "[CUENTA_AUTOMATICA] [varchar](100) NULL," & _
    "CONSTRAINT [XPKCUENTA_AUTOMATICA123] PRIMARY KEY CLUSTERED " & _
    "( " & _
        "[IDCUENTAAUTO] ASC " & _
    ") " & _
    ") ON [PRIMARY]"

        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' PLAN_CONTABLE_CABECERA is referenced by PLAN_CONTABLE and PLAN_CONTABLE_EMPRESA_ANIO, so it
    ''' must be created before both. FLAG_DEFAULT uses the user type dbo.FLAG, which must already
    ''' exist in the database.
    ''' </summary>
    Public Shared Function Tabla_Add_Plan_Contable_Cabecera() As Boolean
        If Existe_Tabla("PLAN_CONTABLE_CABECERA") > 0 Then Return True

        Dim sql As String

        ' The primary key is NONCLUSTERED and no clustered index is declared, so the rows are
        ' stored as a heap.
        sql = "CREATE TABLE [PLAN_CONTABLE_CABECERA]( " & _
         "[IDPLANCONTABLE] [int] NOT NULL," & _
         "[PLAN_CONTABLE] [varchar](100) NULL," & _
         "[FLAG_DEFAULT] [dbo].[FLAG] NOT NULL," & _
        "CONSTRAINT [XPKPLAN_CONTABLE_CABECERA] PRIMARY KEY NONCLUSTERED " & _
        "( " & _
            "[IDPLANCONTABLE] ASC " & _
        ") " & _
        ") ON [PRIMARY] "

        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Links a chart of accounts to a company and a year. The key includes IDPLANCONTABLE, so
    ''' charts 1 and 2 can both be linked to company 5 for the same year. Repeating chart 1, company
    ''' 5 and that year is rejected.
    ''' </summary>
    Public Shared Function Tabla_Add_Plan_Contable_Empresa_Anio() As Boolean
        If Existe_Tabla("PLAN_CONTABLE_EMPRESA_ANIO") > 0 Then Return True
        Dim sql As String

        ' Foreign keys R_260 and R_261 require PLAN_CONTABLE_CABECERA and EMPRESAS to exist before
        ' this batch runs.
        sql = "CREATE TABLE [PLAN_CONTABLE_EMPRESA_ANIO]( " & _
          "[IDPLANCONTABLE] [int] NOT NULL," & _
          "[IDEMPRESA] [int] NOT NULL," & _
          "[ANIO] [int] NOT NULL," & _
         "CONSTRAINT [XPKPLAN_CONTABLE_EMPRESA_ANIO] PRIMARY KEY NONCLUSTERED " & _
        "( " & _
            "[IDPLANCONTABLE] ASC," & _
            "[IDEMPRESA] ASC," & _
            "[ANIO] ASC " & _
        ") " & _
        ") ON [PRIMARY] " & _
        "ALTER TABLE [PLAN_CONTABLE_EMPRESA_ANIO]  WITH CHECK ADD  CONSTRAINT [R_260] FOREIGN KEY([IDPLANCONTABLE]) " & _
        "REFERENCES [PLAN_CONTABLE_CABECERA]([IDPLANCONTABLE]) " & _
        "ALTER TABLE [PLAN_CONTABLE_EMPRESA_ANIO] CHECK CONSTRAINT [R_260] " & _
        "ALTER TABLE [PLAN_CONTABLE_EMPRESA_ANIO]  WITH CHECK ADD  CONSTRAINT [R_261] FOREIGN KEY([IDEMPRESA]) " & _
        "REFERENCES [EMPRESAS]([IDEMPRESA]) " & _
        "ALTER TABLE [PLAN_CONTABLE_EMPRESA_ANIO] CHECK CONSTRAINT [R_261]"

        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The key (CUENTA, IDPLANCONTABLE) lets account "101" exist in chart 1 and in chart 2, but not
    ''' twice in chart 1. CUENTA allows 20 characters while CUENTA_PADRE and CUENTA_PDT allow 15, so
    ''' a longer code cannot be stored as a parent or PDT code.
    ''' </summary>
    Public Shared Function Tabla_Add_Plan_Contable() As Boolean
        If Existe_Tabla("PLAN_CONTABLE") > 0 Then Return True
        Dim sql As String

        ' These keys are added WITH NOCHECK, which only skips validating rows that already exist;
        ' the table was just created empty. The CHECK CONSTRAINT that follows each key enables it,
        ' so new rows are still checked. M_MONEDA, TIPO_CUENTA, AUDITORIA_TABLA,
        ' PLAN_CONTABLE_CABECERA and the user type CODIGO2 must exist beforehand.
        sql = "CREATE TABLE [PLAN_CONTABLE]( " & _
         "[IDPLANCONTABLE] [int] NOT NULL," & _
         "[CUENTA] [varchar](20) NOT NULL," & _
         "[DESCRIPCION] [varchar](200) NULL," & _
         "[MONETARIA] [char](1) NULL," & _
         "[CC_OBLIGATORIO] [char](1) NULL," & _
         "[AUXILIAR_OBLIGATORIO] [char](1) NULL," & _
         "[DOCUMENTO_OBLIGATORIO] [char](1) NULL," & _
         "[CODIGO_FUNCION] [char](6) NULL," & _
         "[CODIGO_NATURALEZA] [char](6) NULL," & _
         "[FLAG_ULTIMONIVEL] [char](1) NULL," & _
         "[FECVEN_OBLIGATORIO] [char](1) NULL," & _
         "[MONEDA] [char](1) NULL," & _
         "[CODIGO_MONEDA] [CODIGO2] NULL," & _
         "[CUENTA_PDT] [varchar](15) NULL," & _
         "[CUENTA_PADRE] [varchar](15) NULL," & _
         "[FLAG_AUTOMATICO] [char](1) NULL," & _
         "[TIPO_CUENTA] [int] NULL," & _
         "[IDAUDITORIA] [int] NULL," & _
         "[DEBE_AUTO] [varchar](20) NULL," & _
         "[HABER_AUTO] [varchar](20) NULL," & _
        "CONSTRAINT [XPKPLAN_CONTABLE] PRIMARY KEY NONCLUSTERED " & _
        "( " & _
            "[CUENTA] ASC," & _
            "[IDPLANCONTABLE] ASC " & _
        ") " & _
        ") ON [PRIMARY] " & _
        "ALTER TABLE [PLAN_CONTABLE]  WITH NOCHECK ADD  CONSTRAINT [R_143] FOREIGN KEY([CODIGO_MONEDA]) " & _
        "REFERENCES [M_MONEDA]([codigo_moneda]) " & _
        "ALTER TABLE [PLAN_CONTABLE] CHECK CONSTRAINT [R_143] " & _
        "ALTER TABLE [PLAN_CONTABLE]  WITH NOCHECK ADD  CONSTRAINT [R_144] FOREIGN KEY([TIPO_CUENTA]) " & _
        "REFERENCES [TIPO_CUENTA]([TIPO_CUENTA]) " & _
        "ALTER TABLE [PLAN_CONTABLE] CHECK CONSTRAINT [R_144] " & _
        "ALTER TABLE [PLAN_CONTABLE]  WITH NOCHECK ADD  CONSTRAINT [R_145] FOREIGN KEY([IDAUDITORIA]) " & _
        "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
        "ALTER TABLE [PLAN_CONTABLE] CHECK CONSTRAINT [R_145] " & _
        "ALTER TABLE [PLAN_CONTABLE]  WITH NOCHECK ADD  CONSTRAINT [R_198] FOREIGN KEY([IDPLANCONTABLE]) " & _
        "REFERENCES [PLAN_CONTABLE_CABECERA]([IDPLANCONTABLE]) " & _
        "ALTER TABLE [PLAN_CONTABLE] CHECK CONSTRAINT [R_198] "

        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Funciones"
    Public Shared Function Funcion_Add_Obtiene_Detalle_Provision() As Boolean
        Return True
    End Function
#End Region

#Region "Logistica / Proformas"

#Region "Tablas"
    ''' <summary>
    ''' Header of a purchase quote, keyed by IDPROFORMA. This is a plain int the caller supplies.
    ''' NUMERO_PROFORMA carries no unique constraint, so two headers may share a number. The header
    ''' must exist before its detail and supplier tables, and it needs EMPRESAS, AUDITORIA_TABLA and
    ''' M_ESTADOS.
    ''' </summary>
    Public Shared Function Tabla_Add_Compras_Proforma_Cabecera() As Boolean
        If Existe_Tabla("COMPRAS_PROFORMA_CABECERA") > 0 Then Return True


        Dim sql As String
        sql = "CREATE TABLE [COMPRAS_PROFORMA_CABECERA]( " & _
            "[IDPROFORMA] [int] NOT NULL," & _
            "[NUMERO_PROFORMA] [int] NULL," & _
            "[IDEMPRESA] [int] NULL," & _
            "[IDAUDITORIA] [int] NULL," & _
            "[CODIGO_ESTADO] [char](2) NULL," & _
        "CONSTRAINT [XPKCOMPRAS_PROFORMA_CABECERA] PRIMARY KEY CLUSTERED " & _
        "( " & _
            "[IDPROFORMA] ASC " & _
        ") " & _
        ") ON [PRIMARY] " & _
                "ALTER TABLE [COMPRAS_PROFORMA_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_374] FOREIGN KEY([IDEMPRESA]) " & _
                "REFERENCES [EMPRESAS]([IDEMPRESA]) " & _
                "ALTER TABLE [COMPRAS_PROFORMA_CABECERA] CHECK CONSTRAINT [R_374] " & _
                "ALTER TABLE [COMPRAS_PROFORMA_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_380] FOREIGN KEY([IDAUDITORIA]) " & _
                "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
                "ALTER TABLE [COMPRAS_PROFORMA_CABECERA] CHECK CONSTRAINT [R_380] " & _
                "ALTER TABLE [COMPRAS_PROFORMA_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_381] FOREIGN KEY([CODIGO_ESTADO]) " & _
                "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " & _
                "ALTER TABLE [COMPRAS_PROFORMA_CABECERA] CHECK CONSTRAINT [R_381]"
        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' FECHA is added as a nullable datetime, so headers created before this column existed hold
    ''' NULL. Run this after Tabla_Add_Compras_Proforma_Cabecera.
    ''' </summary>
    Public Shared Function Campo_Add_Fecha_Compras_Proforma_Cabecera() As Boolean
        If Existe_Campo("FECHA", "COMPRAS_PROFORMA_CABECERA") > 0 Then Return True
        Dim sql As String
        sql = "alter table COMPRAS_PROFORMA_CABECERA add FECHA datetime"
        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' GLOSA is a nullable text column with no default, added only when Existe_Campo finds it
    ''' missing.
    ''' </summary>
    Public Shared Function Campo_Add_Glosa_Compras_Proforma_Cabecera() As Boolean
        If Existe_Campo("GLOSA", "COMPRAS_PROFORMA_CABECERA") > 0 Then Return True
        Dim sql As String
        sql = "alter table COMPRAS_PROFORMA_CABECERA add GLOSA text"
        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Each row ties a quote to one line of a purchase request, identified by IDSOLICITUD and
    ''' CODIGO_PRODUCTO. A request line can appear in several quotes, but only once per quote. R_377
    ''' needs COMPRAS_SOLICITUD_DETALLE to have a primary key or unique constraint on exactly those
    ''' two columns.
    ''' </summary>
    Public Shared Function Tabla_Add_Compras_Solicitud_Detalle_Proforma() As Boolean
        If Existe_Tabla("COMPRAS_SOLICITUD_DETALLE_PROFORMA") > 0 Then Return True


        Dim sql As String
        ' Prices use decimal(18,8), giving 10 integer digits and 8 decimals. PORC_IMPUESTO, a
        ' decimal(6,3), tops out at 999.999. IMPUESTO, a numeric(12,2), reaches 9999999999.99.
        ' M_PERSONAS and the user types FLAG and PORCENTAJE must already exist.
        sql = "CREATE TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA]( " & _
            "[IDPROFORMA] [int] NOT NULL," & _
            "[IDSOLICITUD] [int] NOT NULL," & _
            "[CODIGO_PRODUCTO] [varchar](20) NOT NULL," & _
            "[IDPERSONA_PROVEEDOR_SELECCIONADO] [int] NULL," & _
            "[FLAG_APROBADO] [FLAG] NOT NULL," & _
            "[PRECIO_SIN_IMPUESTO_APROBADO] [decimal](18, 8) NULL," & _
            "[PORC_IMPUESTO] [decimal](6, 3) NULL," & _
            "[IMPUESTO] [numeric](12, 2) NULL," & _
            "[PRECIO_CON_IMPUESTO_APROBADO] [decimal](18, 8) NULL," & _
            "[PORC_DESCUENTO] [PORCENTAJE] NULL," & _
            "[FLAG_INAFECTO] [char](1) NULL," & _
        "CONSTRAINT [XPKCOMPRAS_SOLICITUD_DETALLE_PROFORMA] PRIMARY KEY CLUSTERED " & _
        "( " & _
            "[IDPROFORMA] ASC," & _
            "[IDSOLICITUD] ASC," & _
            "[CODIGO_PRODUCTO] ASC " & _
        ") " & _
        ") ON [PRIMARY] " & _
                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA]  WITH CHECK ADD  CONSTRAINT [R_376] FOREIGN KEY([IDPROFORMA]) " & _
                "REFERENCES [COMPRAS_PROFORMA_CABECERA]([IDPROFORMA]) " & _
                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA] CHECK CONSTRAINT [R_376] " & _
                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA]  WITH CHECK ADD  CONSTRAINT [R_377] FOREIGN KEY([IDSOLICITUD], [CODIGO_PRODUCTO]) " & _
                "REFERENCES [COMPRAS_SOLICITUD_DETALLE]([IDSOLICITUD], [CODIGO_PRODUCTO]) " & _
                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA] CHECK CONSTRAINT [R_377] " & _
                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA]  WITH CHECK ADD  CONSTRAINT [R_383] FOREIGN KEY([IDPERSONA_PROVEEDOR_SELECCIONADO]) " & _
                "REFERENCES [M_PERSONAS]([IDPERSONA]) " & _
                "ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_PROFORMA] CHECK CONSTRAINT [R_383]"
        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' decimal(18,4) keeps up to 14 integer digits and 4 decimals, so a quantity of 12.5 is stored
    ''' as 12.5000. Existing rows get NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Cantidad_Proforma_Compras_Solicitud_Detalle_Proforma() As Boolean
        If Existe_Campo("CANTIDAD_PROFORMA", "COMPRAS_SOLICITUD_DETALLE_PROFORMA") > 0 Then Return True
        Dim sql As String
        sql = "alter table COMPRAS_SOLICITUD_DETALLE_PROFORMA add CANTIDAD_PROFORMA decimal(18,4)"
        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds a second quantity column with the same precision next to CANTIDAD_PROFORMA. Both are
    ''' nullable, so code reading them has to handle NULL on rows written before they existed.
    ''' </summary>
    Public Shared Function Campo_Add_Cantidad_Proforma_Solicitud_Compras_Solicitud_Detalle_Proforma() As Boolean
        If Existe_Campo("CANTIDAD_PROFORMA_SOLICITUD", "COMPRAS_SOLICITUD_DETALLE_PROFORMA") > 0 Then Return True
        Dim sql As String
        sql = "alter table COMPRAS_SOLICITUD_DETALLE_PROFORMA add CANTIDAD_PROFORMA_SOLICITUD decimal(18,4)"
        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Holds one row per supplier per quote. The clustered key leads with IDPROFORMA, so all
    ''' suppliers of a quote are stored together.
    ''' </summary>
    Public Shared Function Tabla_Add_Compras_Proforma_Proveedor() As Boolean
        If Existe_Tabla("COMPRAS_PROFORMA_PROVEEDOR") > 0 Then Return True


        Dim sql As String
        ' Before this batch runs, M_PERSONAS, COMPRAS_PROFORMA_CABECERA, M_FORMAPAGO and M_MONEDA
        ' must exist, along with the user types CODIGO3, CODIGO2 and FLAG, or the CREATE or ALTER
        ' statements fail.
        sql = "CREATE TABLE [COMPRAS_PROFORMA_PROVEEDOR]( " & _
            "[IDPERSONA] [int] NOT NULL," & _
            "[IDPROFORMA] [int] NOT NULL," & _
            "[PROFORMA_PROVEEDOR] [varchar](20) NULL," & _
            "[FECHA_ENVIO_PROFORMA] [datetime] NULL," & _
            "[FECHA_RECEPCION_PROFORMA] [datetime] NULL," & _
            "[CODIGO_FORPAG] [CODIGO3] NULL," & _
            "[CONDICIONES_PAGO] [varchar](100) NULL," & _
            "[CODIGO_MONEDA] [CODIGO2] NULL," & _
            "[FLAG_PRECIOS_CON_IMPUESTOS] [FLAG] NOT NULL," & _
        "CONSTRAINT [XPKCOMPRAS_PROFORMA_PROVEEDOR] PRIMARY KEY CLUSTERED " & _
        "( " & _
            "[IDPROFORMA] ASC," & _
            "[IDPERSONA] ASC " & _
        ") " & _
        ") ON [PRIMARY] " & _
                "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR]  WITH CHECK ADD  CONSTRAINT [R_384] FOREIGN KEY([IDPERSONA]) " & _
                "REFERENCES [M_PERSONAS]([IDPERSONA]) " & _
                "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR] CHECK CONSTRAINT [R_384] " & _
                "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR]  WITH CHECK ADD  CONSTRAINT [R_385] FOREIGN KEY([IDPROFORMA]) " & _
                "REFERENCES [COMPRAS_PROFORMA_CABECERA]([IDPROFORMA]) " & _
                "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR] CHECK CONSTRAINT [R_385] " & _
                "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR]  WITH CHECK ADD  CONSTRAINT [R_389] FOREIGN KEY([CODIGO_FORPAG]) " & _
                "REFERENCES [M_FORMAPAGO]([CODIGO_FORPAG]) " & _
                "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR] CHECK CONSTRAINT [R_389] " & _
                "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR]  WITH CHECK ADD  CONSTRAINT [R_390] FOREIGN KEY([CODIGO_MONEDA]) " & _
                "REFERENCES [M_MONEDA]([codigo_moneda]) " & _
                "ALTER TABLE [COMPRAS_PROFORMA_PROVEEDOR] CHECK CONSTRAINT [R_390]"
        Dim db As SqlDatabase
        Dim dbCommand As System.Data.Common.DbCommand
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        dbCommand = db.GetSqlStringCommand(sql)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#End Region

End Class
