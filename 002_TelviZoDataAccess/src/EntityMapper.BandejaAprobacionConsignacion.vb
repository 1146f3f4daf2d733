' Brings the connected SQL Server database up to the table and column layout the rest of the data
' layer expects, one table or column per shared function. Each function first asks Existe_Tabla or
' Existe_Campo whether its object is present and returns True at once when the answer is above
' zero. Otherwise it builds a fixed DDL string, wraps it in an Enterprise Library SqlDatabase
' command on the connection string from General.Conexion(), and runs it with ExecuteNonQuery. The
' functions share no state besides the database, so each can be called alone and called again
' harmlessly once its object exists. Run order matters only where the DDL refers to other objects:
' the ALMACENES_TOPES table needs ALMACENES and PRODUCTOS, and the commercial parameters table
' needs the dbo.FLAG type.
Imports System.Data.SqlClient

Imports TelviZo.BusinessEntities.EntityMaping
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports System.Data.SqlDbType

Partial Public Class EntityMapper


#Region "Modificaciones BD"

    ''' <summary>
    ''' Creates the approval tray header table when absent. True comes back both when the table was
    ''' already there and when the DDL ran, so the result alone does not tell the caller which of
    ''' the two happened.
    ''' </summary>
    Public Shared Function Tabla_Add_BANDEJA_APROBACION_CABECERA() As Boolean
        ' Existe_Tabla gets the bare table name with no schema, and any positive result skips the
        ' creation entirely, even if the existing table's columns differ from the DDL below.
        If Existe_Tabla("BANDEJA_APROBACION_CABECERA") > 0 Then
            Return True
        Else
            Dim query As String
            ' The clustered key spans five columns, so the same idbandeja may repeat for other
            ' companies, document codes, approvals or documents. For example, (1, 1, 'FAC', 3, 10)
            ' and (1, 2, 'FAC', 3, 10) are distinct rows. This table is placed in dbo explicitly,
            ' unlike the unqualified names used by the other functions.
            query = "CREATE TABLE [dbo].[BANDEJA_APROBACION_CABECERA]( " & _
                "	[idbandeja] [int] NOT NULL, " & _
                "	[idempresa] [int] NOT NULL, " & _
                "	[codigo_documento] [char](3) NOT NULL, " & _
                "	[idaprobacion] [int] NOT NULL, " & _
                "	[iddocumento] [int] NOT NULL, " & _
                "	[codigo_estado] [char](2) NULL, " & _
                "	[fecha_registro] [datetime] NULL, " & _
                " CONSTRAINT [PK_bandeja_aprobacion_cabecera] PRIMARY KEY CLUSTERED  " & _
                "( " & _
                "	[idbandeja] ASC, " & _
                "	[idempresa] ASC, " & _
                "	[codigo_documento] ASC, " & _
                "	[idaprobacion] ASC, " & _
                "	[iddocumento] ASC " & _
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                ") ON [PRIMARY] "

            Dim database As SqlDatabase
            Dim command As System.Data.Common.DbCommand

            ' A new SqlDatabase is built on every call from whatever General.Conexion() returns at
            ' that moment, so changing the connection string between calls sends later migrations
            ' to the other database.
            database = New SqlDatabase(BusinessEntities.General.Conexion())
            command = database.GetSqlStringCommand(query)
            Try
                ' CommandTimeout is in seconds. 100000000 seconds is roughly 1157 days, so a
                ' statement blocked by locks on a busy table waits rather than timing out.
                command.CommandTimeout = 100000000
                ' ExecuteNonQuery returns an Integer that VB converts to Boolean here: zero gives
                ' False and any other value gives True. For DDL, SQL Server reports -1 affected
                ' rows, which converts to True.
                If database.ExecuteNonQuery(command) Then
                    Return True
                End If
                ' Reached only when the reported row count is exactly zero; a failed statement
                ' does not land here but raises an error caught below.
                Return False
            Catch ex As Exception
                ' Rewrapping keeps only the message text. Callers receive a plain Exception
                ' without the SqlException type, error number or original stack trace, so they can
                ' match failures only by message.
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates the tray detail table. It links to the header only by the idbandeja value, since no
    ''' foreign key is declared, so the database does not check that the header row exists.
    ''' </summary>
    Public Shared Function Tabla_Add_BANDEJA_APROBACION_DETALLE() As Boolean
        If Existe_Tabla("BANDEJA_APROBACION_DETALLE") > 0 Then
            Return True
        Else
            Dim query As String
            ' The table name carries no schema, so it resolves to the login's default schema.
            ' secuencia is one IDENTITY counter for the whole table, not one per tray: trays 7 and
            ' 8 inserting alternately get 1, 2, 3, 4, not 1, 1, 2, 2. Inserts must therefore leave
            ' secuencia out.
            query = "CREATE TABLE [BANDEJA_APROBACION_DETALLE]( " & _
                "	[idbandeja] [int] NOT NULL, " & _
                "	[secuencia] [int] IDENTITY(1,1) NOT NULL, " & _
                "	[codigo_usuario] [varchar](50) NULL, " & _
                "	[flag_aprobado] [char](1) NULL, " & _
                "	[fecha_aprobacion] [datetime] NULL, " & _
                "	[requerido] [char](1) NULL, " & _
                "	[nivel] [int] NULL, " & _
                " CONSTRAINT [PK_bandeja_aprobacion_detalle] PRIMARY KEY CLUSTERED  " & _
                "( " & _
                "	[idbandeja] ASC, " & _
                "	[secuencia] ASC " & _
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                ") ON [PRIMARY] "

            Dim database As SqlDatabase
            Dim command As System.Data.Common.DbCommand

            database = New SqlDatabase(BusinessEntities.General.Conexion())
            command = database.GetSqlStringCommand(query)
            Try
                command.CommandTimeout = 100000000
                If database.ExecuteNonQuery(command) Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Existe_Campo takes the column name first and the table second. The check and the ALTER must
    ''' name the same column, or every run would try the ALTER again and fail on the duplicate
    ''' column.
    ''' </summary>
    Public Shared Function Campo_add_flag_maquinaria_productos() As Boolean
        If Existe_Campo("flag_maquinaria", "productos") > 0 Then
            Return True
        End If
        Dim query As String

        ' The new column is nullable with no DEFAULT, so every existing product row reads NULL
        ' until written. Reading code has to accept DBNull as well as a one-character value.
        query = "alter table productos add flag_maquinaria char(1) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The column is a plain nullable int with no foreign key, so values stored in it are not
    ''' checked against any other table.
    ''' </summary>
    Public Shared Function Campo_add_idmaquinaria_requerimiento_kardex_detalle() As Boolean
        If Existe_Campo("idmaquinaria", "requerimiento_kardex_detalle") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table requerimiento_kardex_detalle add idmaquinaria int "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Like the previous column, idproyecto is a nullable int without a foreign key. Existing
    ''' purchase order headers get NULL, not zero.
    ''' </summary>
    Public Shared Function Campo_add_idproyecto_compras_orden_cabecera() As Boolean
        If Existe_Campo("idproyecto", "compras_orden_cabecera") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table compras_orden_cabecera add idproyecto int "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_flag_complementario_compras_orden_detalle() As Boolean
        ' Both the check and the ALTER use flag_complementarios in the plural, which differs from
        ' the function's name. Code referring to the column must use the plural spelling.
        If Existe_Campo("flag_complementarios", "compras_orden_detalle") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table compras_orden_detalle add flag_complementarios char(1) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This is the first of three separate functions that extend
    ''' INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA. Each runs its own command, so a failure in one
    ''' leaves the columns already added in place; the set is not applied as a unit.
    ''' </summary>
    Public Shared Function Campo_add_idmovimiento_cheques_INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA() As Boolean
        If Existe_Campo("idmovimiento_cheques", "INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA add idmovimiento_cheques int "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_cuenta_banco_cheques_INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA() As Boolean
        If Existe_Campo("cuenta_banco_cheques", "INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA") > 0 Then
            Return True
        End If
        Dim query As String

        ' char(3) is fixed length, so a two-character value such as "01" is stored padded as "01
        ' ". SQL comparisons ignore the trailing space, but the string read back into .NET keeps
        ' it, so compare after Trim.
        query = "alter table INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA add cuenta_banco_cheques char(3) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This adds the companion char(3) code column on the same header. It has the same padding
    ''' behaviour as cuenta_banco_cheques, and is checked and added independently of it.
    ''' </summary>
    Public Shared Function Campo_add_codigo_banco_cheques_cheques_INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA() As Boolean
        If Existe_Campo("codigo_banco_cheques", "INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA add codigo_banco_cheques char(3) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates the cost center split table for purchase order lines when absent. idempresa is
    ''' nullable and outside the key; the key combines order, warehouse, an identity secuencia and
    ''' product code.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_ORDEN_DETALLE_CENTROCOSTO() As Boolean
        If Existe_Tabla("COMPRAS_ORDEN_DETALLE_CENTROCOSTO") > 0 Then
            Return True
        Else
            Dim query As String
            ' porcentaje is decimal(8,2), holding up to 999999.99 with two decimals, so 33.333 is
            ' stored as 33.33. Three such lines add up to 99.99, not 100. cantidad and importe
            ' keep four decimals in decimal(18,4). Because secuencia is an identity in the key,
            ' the same order, warehouse and product may appear on many rows.
            query = "CREATE TABLE [COMPRAS_ORDEN_DETALLE_CENTROCOSTO]( " & _
                "	[idorden] [int] NOT NULL, " & _
                "	[idalmacen] [int] NOT NULL, " & _
                "	[secuencia] [int] IDENTITY(1,1) NOT NULL, " & _
                "	[codigo_producto] [varchar](20) NOT NULL, " & _
                "	[centro_costo] [varchar](10) NULL, " & _
                "	[porcentaje] [decimal](8,2) NULL, " & _
                "	[cantidad] [decimal](18, 4) NULL, " & _
                "	[importe] [decimal](18, 4) NULL, " & _
                "	[idempresa] [int] NULL, " & _
                " CONSTRAINT [PK_COMPRAS_ORDEN_DETALLE_CENTOCOSTO] PRIMARY KEY CLUSTERED  " & _
                "( " & _
                "	[idorden] ASC, " & _
                "	[idalmacen] ASC, " & _
                "	[secuencia] ASC, " & _
                "	[codigo_producto] ASC " & _
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                ") ON [PRIMARY] "

            Dim database As SqlDatabase
            Dim command As System.Data.Common.DbCommand

            database = New SqlDatabase(BusinessEntities.General.Conexion())
            command = database.GetSqlStringCommand(query)
            Try
                command.CommandTimeout = 100000000
                If database.ExecuteNonQuery(command) Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds a nullable one-character flag to cheques_recibidos. Rows that existed before the change
    ''' read NULL, which is neither of the values later code writes.
    ''' </summary>
    Public Shared Function Campo_add_flag_transferido_cheques_recibidos() As Boolean
        If Existe_Campo("flag_transferido", "cheques_recibidos") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table cheques_recibidos add flag_transferido char(1) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' codigo_banco and cuenta_banco below mirror the char(3) bank columns added to the
    ''' distribution header, but on cheques_recibidos. Each is added by its own function.
    ''' </summary>
    Public Shared Function Campo_add_codigo_banco_cheques_recibidos() As Boolean
        If Existe_Campo("codigo_banco", "cheques_recibidos") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table cheques_recibidos add codigo_banco char(3) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same char(3) padding applies: a value shorter than three characters is stored with trailing
    ''' spaces.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_banco_cheques_recibidos() As Boolean
        If Existe_Campo("cuenta_banco", "cheques_recibidos") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table cheques_recibidos add cuenta_banco char(3) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' flag_consignacion is added to three tables, cabecera_kardex here, ALMACENES_MOVIMIENTOS and
    ''' cabecera_documento, by three separate functions. A caller that needs the flag everywhere
    ''' must invoke all three.
    ''' </summary>
    Public Shared Function Campo_add_flag_consignacion_cabecera_kardex() As Boolean
        If Existe_Campo("flag_consignacion", "cabecera_kardex") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table cabecera_kardex add flag_consignacion char(1) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The movements table gets the same nullable char(1) flag. Nothing in the DDL keeps it
    ''' consistent with the kardex header's flag.
    ''' </summary>
    Public Shared Function Campo_add_flag_consignacion_ALMACENES_MOVIMIENTOS() As Boolean
        If Existe_Campo("flag_consignacion", "ALMACENES_MOVIMIENTOS") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table ALMACENES_MOVIMIENTOS add flag_consignacion char(1) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The four numeric detail_kardex columns use decimal(12,2): at most 9999999999.99, with extra
    ''' decimals rounded on insert. A discount percentage of 12.345 is stored as 12.35.
    ''' </summary>
    Public Shared Function Campo_add_porc_descuento_detalle_kardex() As Boolean
        If Existe_Campo("porc_descuento", "detalle_kardex") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table detalle_kardex add porc_descuento decimal(12,2) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_importe_subtotal_detalle_kardex() As Boolean
        If Existe_Campo("importe_subtotal", "detalle_kardex") > 0 Then
            Return True
        End If
        Dim query As String

        ' importe_subtotal, importe_impuesto and importe_total are independent stored columns, not
        ' computed ones. The database does not enforce total = subtotal + impuesto, so code
        ' writing a line must keep the three in step.
        query = "alter table detalle_kardex add importe_subtotal decimal(12,2) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_importe_impuesto_detalle_kardex() As Boolean
        If Existe_Campo("importe_impuesto", "detalle_kardex") > 0 Then
            Return True
        End If
        Dim query As String

        ' Rounding to two decimals happens per column, so a tax computed as 18.005 is stored as
        ' 18.01 whatever the subtotal's own rounding was.
        query = "alter table detalle_kardex add importe_impuesto decimal(12,2) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_add_importe_total_detalle_kardex() As Boolean
        If Existe_Campo("importe_total", "detalle_kardex") > 0 Then
            Return True
        End If
        Dim query As String

        ' A total above 9999999999.99 overflows decimal(12,2) and the insert or update raises an
        ' arithmetic overflow error.
        query = "alter table detalle_kardex add importe_total decimal(12,2) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The last detail_kardex column is a nullable char(1) flag, so existing kardex lines read NULL
    ''' for it.
    ''' </summary>
    Public Shared Function Campo_add_flag_inafecto_detalle_kardex() As Boolean
        If Existe_Campo("flag_inafecto", "detalle_kardex") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table detalle_kardex add flag_inafecto char(1) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The key is IDEMPRESA alone, so there is at most one parameter row per company.
    ''' </summary>
    Public Shared Function Tabla_Add_SYS_PARAMETROS_COMERCIAL() As Boolean
        If Existe_Tabla("SYS_PARAMETROS_COMERCIAL") > 0 Then
            Return True
        Else
            Dim query As String
            ' Three columns use the user-defined type dbo.FLAG, so creation fails unless that type
            ' already exists. Those three are NOT NULL with no default, so every insert must
            ' supply REDONDEA_IGV, FLAG_ASIENTO_AUTO_VENTAS and FLAG_ASIENTO_AUTO_CXC. The other
            ' flags are nullable char(1).
            query = "CREATE TABLE  SYS_PARAMETROS_COMERCIAL( " & _
                "	[IDEMPRESA] [int] NOT NULL, " & _
                "	[REDONDEA_IGV] [dbo].[FLAG] NOT NULL, " & _
                "	[FLAG_VENTA_SIN_STOCK] [char](1) NULL, " & _
                "	[FLAG_ASIENTO_AUTO_VENTAS] [dbo].[FLAG] NOT NULL, " & _
                "	[FLAG_ASIENTO_AUTO_CXC] [dbo].[FLAG] NOT NULL, " & _
                "	[flag_tiene_pos] [char](1) NULL, " & _
                "	[flag_tiene_ticket] [char](1) NULL, " & _
                "	[flag_numerador_caja] [char](1) NULL, " & _
                " CONSTRAINT [XPKSYS_PARAMETROS_COMERCIAL] PRIMARY KEY CLUSTERED  " & _
                "( " & _
                "	[IDEMPRESA] ASC " & _
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                ") ON [PRIMARY] "

            Dim database As SqlDatabase
            Dim command As System.Data.Common.DbCommand

            database = New SqlDatabase(BusinessEntities.General.Conexion())
            command = database.GetSqlStringCommand(query)
            Try
                command.CommandTimeout = 100000000
                If database.ExecuteNonQuery(command) Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Third of the flag_consignacion additions, on cabecera_documento; like the other two it
    ''' leaves existing rows NULL.
    ''' </summary>
    Public Shared Function Campo_add_flag_consignacion_cabecera_documento() As Boolean
        If Existe_Campo("flag_consignacion", "cabecera_documento") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table cabecera_documento add flag_consignacion char(1) "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Only the table's existence is checked. Once ALMACENES_TOPES exists, a later call returns
    ''' True without looking at its key or foreign keys.
    ''' </summary>
    Public Shared Function Tabla_Add_ALMACENES_TOPES() As Boolean
        If Existe_Tabla("ALMACENES_TOPES") > 0 Then
            Return True
        Else
            Dim query As String
            ' One command carries four statements: the CREATE and three ALTERs adding the key and
            ' two foreign keys. The constraints exist only if the whole batch gets past them. The
            ' key (IDALMACEN, CODIGO_PRODUCTO) allows one min/max pair per product per warehouse,
            ' and decimal(18,8) keeps ten integer and eight decimal digits. With NO ACTION,
            ' deleting a warehouse or product that still has rows here is rejected.
            query = "CREATE TABLE ALMACENES_TOPES (      IDALMACEN             integer  NOT NULL ," & _
                "      TOPE_MINIMO           decimal(18,8)  NULL ," & _
                "      TOPE_MAXIMO           decimal(18,8)  NULL ," & _
                "      CODIGO_PRODUCTO       varchar(20)  NOT NULL ) " & _
                 "ALTER TABLE ALMACENES_TOPES " & _
                 "     ADD CONSTRAINT  XPKALMACENES_TOPES PRIMARY KEY   CLUSTERED  (IDALMACEN  ASC,CODIGO_PRODUCTO  ASC)" & _
                 "ALTER TABLE ALMACENES_TOPES " & _
                 "     ADD CONSTRAINT  R_664 FOREIGN KEY (IDALMACEN) REFERENCES  ALMACENES(IDALMACEN) " & _
                 "         ON DELETE NO ACTION " & _
                 "         ON UPDATE NO ACTION " & _
                 "ALTER TABLE ALMACENES_TOPES " & _
                 "     ADD CONSTRAINT  R_665 FOREIGN KEY (CODIGO_PRODUCTO) REFERENCES  PRODUCTOS(CODIGO_PRODUCTO) " & _
                 "         ON DELETE NO ACTION " & _
                 "         ON UPDATE NO ACTION "

            Dim database As SqlDatabase
            Dim command As System.Data.Common.DbCommand

            database = New SqlDatabase(BusinessEntities.General.Conexion())
            command = database.GetSqlStringCommand(query)
            Try
                command.CommandTimeout = 100000000
                If database.ExecuteNonQuery(command) Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' mes_gasto is a nullable int with no CHECK constraint, so the database accepts any integer,
    ''' and existing purchase order headers get NULL.
    ''' </summary>
    Public Shared Function Campo_add_mes_gasto_compras_orden_cabecera() As Boolean
        If Existe_Campo("mes_gasto", "compras_orden_cabecera") > 0 Then
            Return True
        End If
        Dim query As String

        query = "alter table compras_orden_cabecera add mes_gasto int "
        Dim database As SqlDatabase
        Dim command As System.Data.Common.DbCommand
        database = New SqlDatabase(BusinessEntities.General.Conexion())
        command = database.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If database.ExecuteNonQuery(command) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region


End Class
