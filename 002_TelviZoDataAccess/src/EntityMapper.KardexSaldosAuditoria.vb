' Brings an existing SQL Server schema up to the layout the data layer expects: columns are added
' to kardex, cash, document, project, product and catalogue tables, detalle_kardex.idkardex is
' backfilled and made NOT NULL, and the ALMACENES_SALDOS table is created. Most methods share one
' shape: ask Existe_Campo or Existe_Tabla whether the object is already there, and if it is,
' return True at once; otherwise run one DDL string through a new SqlDatabase built from
' BusinessEntities.General.Conexion. That check makes repeated calls harmless. The methods share
' no state beyond that connection string, and nothing here enforces the order in which they are
' called.
Imports System.Windows.Forms
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.VisualBasic

Partial Public Class EntityMapper

#Region "Mantenimiento de Tablas"

    ''' <summary>
    ''' Adds the nullable int IDMOVIMIENTO to CABECERA_KARDEX. Every Campo_Add method below with a
    ''' body follows this same sequence, so a change to the pattern (timeout, error handling, result
    ''' test) must be made in each copy.
    ''' </summary>
    Public Shared Function Campo_Add_IdMovimiento_Cabecera_Kardex() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        ' Any positive result from Existe_Campo counts as "column present", and the ALTER is
        ' skipped. Without this guard a second run would fail, because SQL Server rejects adding a
        ' column name that already exists.
        If Existe_Campo("IDMOVIMIENTO", "CABECERA_KARDEX") > 0 Then
            Return True
        End If
        ' No default or NOT NULL is given, so existing rows get NULL in the new column and no data
        ' has to be rewritten.
        StrSql = "alter table CABECERA_KARDEX add IDMOVIMIENTO int"
        ' A new SqlDatabase is built on every call from the shared connection string, so whatever
        ' General.Conexion holds at call time decides which database is changed.
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            ' CommandTimeout is counted in seconds. This value removes any practical limit, so a
            ' long ALTER on a large table will not be cut off by the client.
            dbCommand.CommandTimeout = 100000000
            ' SQL Server reports -1 rather than a row count for DDL such as ALTER TABLE, and -1 <>
            ' 0, so a successful ALTER returns True. The result would be False only for a count of
            ' exactly 0.
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            ' Only the message is carried into a new plain Exception, so callers lose the
            ' SqlException type, its error number and the original stack trace. They can only
            ' catch Exception.
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDMOVIMIENTO to DETALLE_KARDEX, matching the header column that
    ''' Campo_Add_IdMovimiento_Cabecera_Kardex adds, so both kardex levels can hold the value.
    ''' </summary>
    Public Shared Function Campo_Add_IdMovimiento_Detalle_Kardex() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("IDMOVIMIENTO", "DETALLE_KARDEX") > 0 Then
            Return True
        End If
        StrSql = "alter table DETALLE_KARDEX add IDMOVIMIENTO int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds the nullable int IDORDEN to DETALLE_KARDEX, guarded by the same existence check.
    ''' </summary>
    Public Shared Function Campo_Add_IdOrden_Detalle_Kardex() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("IDORDEN", "DETALLE_KARDEX") > 0 Then
            Return True
        End If
        StrSql = "alter table DETALLE_KARDEX add IDORDEN int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the int columns around it, PARTIDA is varchar(30), so it holds text values up to 30
    ''' characters.
    ''' </summary>
    Public Shared Function Campo_Add_Partida_Detalle_Kardex() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("PARTIDA", "DETALLE_KARDEX") > 0 Then
            Return True
        End If
        StrSql = "alter table DETALLE_KARDEX add PARTIDA varchar(30)"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fills in missing idkardex values on detail rows from their kardex header, then makes the
    ''' column mandatory. There is no existence guard, so every call runs both steps again. On a
    ''' later run the UPDATE finds no NULL rows and the ALTER restates the same definition.
    ''' </summary>
    Public Shared Function actualiza_kardex() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String = ""
        ' Each detail row whose idkardex is NULL takes the idkardex of the header row that matches
        ' it on codigo_empresa, codigo_almacen and codigo_guia_almacen. Example: a detail row (1,
        ' 2, 50) gets the header (1, 2, 50)'s idkardex. With no matching header the subquery
        ' yields NULL and the row stays NULL. With two matching headers SQL Server raises a
        ' "subquery returned more than 1 value" error. The leading semicolon only adds an empty
        ' statement.
        StrSql &= ";update detalle_kardex set idkardex=(select idkardex from cabecera_kardex where codigo_empresa=detalle_kardex.codigo_empresa and codigo_almacen=detalle_kardex.codigo_almacen and codigo_guia_almacen=detalle_kardex.codigo_guia_almacen) where idkardex is null "
        ' This must come after the UPDATE. It succeeds only if no NULL idkardex remains, so one
        ' orphan detail row makes the whole call throw. No transaction is opened here, so the rows
        ' the UPDATE already filled stay filled even if this step fails.
        StrSql &= ";ALTER TABLE detalle_kardex ALTER COLUMN idkardex int not NULL "

        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            ' The affected-row count is ignored here, unlike in the Campo_Add methods. Reaching
            ' this point without an exception is the only success signal.
            dbSql.ExecuteNonQuery(dbCommand)
            Return True
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates ALMACENES_SALDOS, which holds one stock balance per product, warehouse and company,
    ''' along with the last movement and last recalculation dates. Its foreign keys need
    ''' PRODUCTOS(CODIGO_PRODUCTO) and ALMACENES(IDALMACEN, IDEMPRESA) to exist with matching key
    ''' columns first.
    ''' </summary>
    Public Shared Function Tabla_Add_Almacenes_Saldos() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        ' Only the table's existence is checked. If the table was created but a later constraint
        ' statement in the same batch failed, a rerun still returns True here and does not add the
        ' missing constraints.
        If Existe_Tabla("ALMACENES_SALDOS") > 0 Then
            Return True
        End If
        ' One batch creates the table with a nonclustered composite primary key on
        ' (CODIGO_PRODUCTO, IDALMACEN, IDEMPRESA). It then adds R_232 to PRODUCTOS and R_233 to
        ' ALMACENES. WITH CHECK validates existing rows, and CHECK CONSTRAINT leaves each key
        ' enabled. The statements are separated only by spaces, which SQL Server accepts inside
        ' one batch.
        StrSql = "CREATE TABLE [ALMACENES_SALDOS]( [CODIGO_PRODUCTO] [varchar](20) NOT NULL,[IDALMACEN] [int] NOT NULL,[IDEMPRESA] [int] NOT NULL,[STOCK_FECHA] [decimal](18, 4) NULL,[FECHA_ULTIMO_MOVIMIENTO] [datetime] NULL,[FECHA_ULTIMO_RECALCULO] [datetime] NULL,CONSTRAINT [XPKALMACENES_SALDOS] PRIMARY KEY NONCLUSTERED ( [CODIGO_PRODUCTO] ASC,[IDALMACEN] ASC,[IDEMPRESA] ASC ) ) ON [PRIMARY] ALTER TABLE [ALMACENES_SALDOS]  WITH CHECK ADD  CONSTRAINT [R_232] FOREIGN KEY([CODIGO_PRODUCTO]) REFERENCES [PRODUCTOS]([CODIGO_PRODUCTO]) ALTER TABLE [ALMACENES_SALDOS] CHECK CONSTRAINT [R_232] ALTER TABLE [ALMACENES_SALDOS]  WITH CHECK ADD  CONSTRAINT [R_233] FOREIGN KEY([IDALMACEN], [IDEMPRESA]) REFERENCES [ALMACENES]([IDALMACEN], [IDEMPRESA]) ALTER TABLE [ALMACENES_SALDOS] CHECK CONSTRAINT [R_233]"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            ' The batch contains only DDL, so the count is -1 and the method returns True when no
            ' error occurs.
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds the nullable int IDAUDITORIA to M_CAJABANCO. The same column is added below to
    ''' proyectos, M_MARCAS, the three M_FAMILIA tables, M_FORMA_PAGOVENTA and CABECERA_DOCUMENTO.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_CajaBanco() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("IDAUDITORIA", "M_CAJABANCO") > 0 Then
            Return True
        End If
        StrSql = "alter table M_CAJABANCO add IDAUDITORIA int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds the one-character FLAG_NOIGV flag to CABECERA_PROVISION.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_NoIGV_Cabecera_Provision() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("FLAG_NOIGV", "CABECERA_PROVISION") > 0 Then
            Return True
        End If
        ' Because the column is nullable, SQL Server leaves existing rows NULL. The 'N' default
        ' fills the column only for rows inserted later that omit it, so readers must handle both
        ' NULL and 'N'.
        StrSql = "alter table CABECERA_PROVISION add FLAG_NOIGV char(1) default 'N'"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to proyectos. The table name is passed in lower case both to the check and
    ''' to the ALTER, so the check and the DDL look at the same name.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Proyectos() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("IDAUDITORIA", "proyectos") > 0 Then
            Return True
        End If
        StrSql = "alter table proyectos add IDAUDITORIA int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds the nullable int IDEMPRESA to proyectos. Existing projects stay NULL until something
    ''' else assigns a company.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Proyectos() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("IDEMPRESA", "proyectos") > 0 Then
            Return True
        End If
        StrSql = "alter table proyectos add IDEMPRESA int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_ESTADO to proyectos.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_Proyectos() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("CODIGO_ESTADO", "proyectos") > 0 Then
            Return True
        End If
        ' char(2) is fixed width, so a one-character value is stored padded with a trailing space.
        StrSql = "alter table proyectos add CODIGO_ESTADO char(2)"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds the nullable int IDEMPRESA to PRODUCTOS. Existing products keep NULL there.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Productos() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("IDEMPRESA", "PRODUCTOS") > 0 Then
            Return True
        End If
        StrSql = "alter table PRODUCTOS add IDEMPRESA int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to M_MARCAS, with the same check-then-ALTER steps and the same True result
    ''' for a column that already exists.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Marcas() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("IDAUDITORIA", "M_MARCAS") > 0 Then
            Return True
        End If
        StrSql = "alter table M_MARCAS add IDAUDITORIA int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to M_FAMILIA_CATEGORIAS. Categories, lines and sublines each get the column
    ''' through their own method, so each table is checked on its own.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Familia_Categorias() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("IDAUDITORIA", "M_FAMILIA_CATEGORIAS") > 0 Then
            Return True
        End If
        StrSql = "alter table M_FAMILIA_CATEGORIAS add IDAUDITORIA int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to M_FAMILIA_LINEAS.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Familia_Lineas() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("IDAUDITORIA", "M_FAMILIA_LINEAS") > 0 Then
            Return True
        End If
        StrSql = "alter table M_FAMILIA_LINEAS add IDAUDITORIA int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to M_FAMILIA_SUBLINEAS.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Familia_SubLineas() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("IDAUDITORIA", "M_FAMILIA_SUBLINEAS") > 0 Then
            Return True
        End If
        StrSql = "alter table M_FAMILIA_SUBLINEAS add IDAUDITORIA int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds ABREVIADO to M_FAMILIA_CATEGORIAS as varchar(30), the same width PARTIDA gets on
    ''' DETALLE_KARDEX.
    ''' </summary>
    Public Shared Function Campo_Add_Abreviado_M_Familia_Categorias() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("ABREVIADO", "M_FAMILIA_CATEGORIAS") > 0 Then
            Return True
        End If
        StrSql = "alter table M_FAMILIA_CATEGORIAS add ABREVIADO varchar(30)"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to M_FORMA_PAGOVENTA.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Forma_PagoVenta() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("IDAUDITORIA", "M_FORMA_PAGOVENTA") > 0 Then
            Return True
        End If
        StrSql = "alter table M_FORMA_PAGOVENTA add IDAUDITORIA int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds the int CODIGO_MOVIMIENTO_CAJA to MOVIMIENTO_DOCUMENTO_SEPARACION. Its counterpart,
    ''' CODIGO_MOVIMIENTO_SEP, is added to CABECERA_DOCUMENTO_CAJA by the next method.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Movimiento_Caja_Movimiento_Documento_Separacion() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("CODIGO_MOVIMIENTO_CAJA", "MOVIMIENTO_DOCUMENTO_SEPARACION") > 0 Then
            Return True
        End If
        StrSql = "alter table MOVIMIENTO_DOCUMENTO_SEPARACION add CODIGO_MOVIMIENTO_CAJA int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_MOVIMIENTO_SEP to CABECERA_DOCUMENTO_CAJA as a nullable int.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Movimiento_Sep_Cabecera_Documento_Caja() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("CODIGO_MOVIMIENTO_SEP", "CABECERA_DOCUMENTO_CAJA") > 0 Then
            Return True
        End If
        StrSql = "alter table CABECERA_DOCUMENTO_CAJA add CODIGO_MOVIMIENTO_SEP int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds the one-character FLAG_VENTA_CREDITO to CABECERA_DOCUMENTO_CAJA. It has no default, so
    ''' existing and newly inserted rows that omit it hold NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Venta_Credito_Cabecera_Documento_Caja() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("FLAG_VENTA_CREDITO", "CABECERA_DOCUMENTO_CAJA") > 0 Then
            Return True
        End If
        StrSql = "alter table CABECERA_DOCUMENTO_CAJA add FLAG_VENTA_CREDITO char(1)"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_ADELANTO_SEPARACION to M_PARAMETRO_PUNTOVENTA.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Adelanto_Separacion_M_Parametro_PuntoVenta() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("CODIGO_ADELANTO_SEPARACION", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' varchar(20) is the same width as CODIGO_PRODUCTO in ALMACENES_SALDOS.
        StrSql = "alter table M_PARAMETRO_PUNTOVENTA add CODIGO_ADELANTO_SEPARACION varchar(20)"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds the nullable int ACTUALIZACION to SYS_CREDENCIAL.
    ''' </summary>
    Public Shared Function Campo_Add_Actualizacion_Sys_Credencial() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("ACTUALIZACION", "SYS_CREDENCIAL") > 0 Then
            Return True
        End If
        StrSql = "alter table SYS_CREDENCIAL add ACTUALIZACION int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds the nullable int IDPERSONA to CABECERA_DOCUMENTO. TIPO_PERSONA and IDAUDITORIA are
    ''' added to the same table by the next two methods, each with its own check.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Cabecera_Documento() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("IDPERSONA", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        StrSql = "alter table CABECERA_DOCUMENTO add IDPERSONA int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA to CABECERA_DOCUMENTO.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Cabecera_Documento() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("TIPO_PERSONA", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        ' TIPO_PERSONA is stored as int, not as a character code.
        StrSql = "alter table CABECERA_DOCUMENTO add TIPO_PERSONA int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to CABECERA_DOCUMENTO. Like every Campo_Add method with a body, it returns
    ''' True whether the column already existed or was just added.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Documento() As Boolean
        Dim dbCommand As DbCommand
        Dim dbSql As SqlDatabase
        Dim StrSql As String
        If Existe_Campo("IDAUDITORIA", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        StrSql = "alter table CABECERA_DOCUMENTO add IDAUDITORIA int"
        dbSql = New SqlDatabase(BusinessEntities.General.Conexion)
        dbCommand = dbSql.GetSqlStringCommand(StrSql)
        Try
            dbCommand.CommandTimeout = 100000000
            Return (dbSql.ExecuteNonQuery(dbCommand) <> 0)
        Catch Exc As Exception
            Throw New Exception(Exc.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_IdEmpresa_Cabecera_Documento() As Boolean
        Return True
    End Function

    Public Shared Function Campo_Add_IdTransaccion_Cabecera_Documento() As Boolean
        Return True
    End Function

    Public Shared Function Campo_Add_IdTransaccion_Detalle_Documento() As Boolean
        Return True
    End Function

    Public Shared Function Campo_Add_IdTransaccion_Movimiento_Documento() As Boolean
        Return True
    End Function

#End Region


End Class
