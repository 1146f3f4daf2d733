' Brings the database schema up to date by creating missing tables and adding missing columns for
' several areas: points, store fronts, exterior purchase criteria, file attachments and
' purchase-order progress. Every method follows the same path. It asks Existe_Tabla or
' Existe_Campo whether the object is already there. If not, it runs one fixed DDL batch through a
' new SqlDatabase built from General.Conexion. It reports True when the object already existed or
' the batch ran. Some tables carry foreign keys to other tables, so the caller must run the
' methods that create those other tables first.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.Common

Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Returns True both when the table already exists and when the CREATE runs, so an upgrade
    ''' routine can call it again and again without harm.
    ''' </summary>
    Public Shared Function Tabla_Add_PUNTOS_PARAMETROS() As Boolean
        ' In VB, Not applies after the comparison, so the CREATE runs only when Existe_Tabla
        ' returns zero or less.
        If Not Existe_Tabla("PUNTOS_PARAMETROS") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase
            ' decimal(12, 8) keeps 8 fractional digits and 4 integer digits, so the largest value
            ' is 9999.99999999, and 12.5 is stored as 12.50000000. The table has no key, so
            ' nothing in the schema limits it to one row.
            Dim sSQL As String = "CREATE TABLE [dbo].[PUNTOS_PARAMETROS]( " & _
                                        "	[PORCENTAJE_PUNTOS] [decimal](12, 8) NULL " & _
                                        ") ON [PRIMARY] "

            ' A new SqlDatabase is built from the shared connection string on every call, so no
            ' connection state is carried between these methods.
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                ' CommandTimeout is in seconds. 100000000 seconds is about 1157 days, so in
                ' practice the DDL is never cut off by the client.
                oDbCommand.CommandTimeout = 100000000
                ' For DDL statements, SqlCommand.ExecuteNonQuery returns -1 and CBool turns that
                ' into True. Only a result of exactly zero would give False.
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                ' Callers receive a plain Exception that holds only the original message. The
                ' original exception type and its stack trace are not attached as an inner
                ' exception.
                Throw New Exception(ex.Message)
            End Try
        Else
            ' The existing table is not compared with the definition above, so a table created
            ' earlier with other columns is left unchanged.
            Return True
        End If
    End Function

    ''' <summary>
    ''' Creates the link between a warehouse and its front items, keyed by the pair (IDALMACEN,
    ''' IDITEM), so each item appears at most once per warehouse. ALMACENES must already exist, or
    ''' the foreign-key step of the batch fails.
    ''' </summary>
    Public Shared Function Tabla_Add_ALMACENES_FRENTES() As Boolean
        If Not Existe_Tabla("ALMACENES_FRENTES") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase
            ' The batch does three things in sequence: CREATE TABLE, then ALTER TABLE WITH CHECK
            ' ADD CONSTRAINT, which validates existing rows, then CHECK CONSTRAINT to keep the key
            ' enabled. No transaction wraps them, so if the foreign key fails, the created table
            ' remains.
            Dim sSQL As String = "CREATE TABLE [dbo].[ALMACENES_FRENTES]( " & _
                                        "	[IDALMACEN] [int] NOT NULL, " & _
                                        "	[IDITEM] [int] NOT NULL, " & _
                                        " CONSTRAINT [PK_ALMACENES_FRENTES] PRIMARY KEY CLUSTERED " & _
                                        "( " & _
                                        "	[IDALMACEN] ASC, " & _
                                        "	[IDITEM] ASC " & _
                                        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                                        ") ON [PRIMARY] " & _
                                        " ALTER TABLE [dbo].[ALMACENES_FRENTES]  WITH CHECK ADD  CONSTRAINT [FK_Table_875756_ALMACENES] FOREIGN KEY([IDALMACEN]) " & _
                                        "REFERENCES [dbo].[ALMACENES] ([IDALMACEN]) " & _
                                        " ALTER TABLE [dbo].[ALMACENES_FRENTES] CHECK CONSTRAINT [FK_Table_875756_ALMACENES] "

            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            ' Once the table exists, this branch returns True even if the foreign key was never
            ' added, because only the table name is checked.
            Return True
        End If
    End Function


    ''' <summary>
    ''' IDCRITERIO is a plain int key rather than an identity, so whoever inserts rows must supply
    ''' unique ids. A duplicate id is rejected by the primary key.
    ''' </summary>
    Public Shared Function Tabla_Add_criterios_exterior() As Boolean
        If Not Existe_Tabla("criterios_exterior") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase
            ' FLAG_IMPRESION is char(1) and CODIGO_ESTADO is char(2). Both are fixed width, so
            ' shorter values come back padded with spaces. OBSERVACION_DEFAULT uses the text type,
            ' which has no practical length limit.
            Dim sSQL As String = "CREATE TABLE [dbo].[criterios_exterior]( " & _
                                        "	[IDCRITERIO] [int] NOT NULL,  " & _
                                        "   [CRITERIO] [varchar](100) NULL, " & _
                                        "   [OBSERVACION_DEFAULT] [text] NULL," & _
                                        "	[FLAG_IMPRESION] [char](1) NULL, " & _
                                        "	[CODIGO_ESTADO] [char](2) NULL, " & _
                                        "	[IDAUDITORIA] [int] NULL " & _
                                        " CONSTRAINT [PK_criterios_exterior] PRIMARY KEY CLUSTERED " & _
                                        "( " & _
                                        "	[IDCRITERIO] ASC " & _
                                        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                                        ") ON [PRIMARY] "

            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Holds one row per (IDORDEN, IDCRITERIO) pair, so a criterion can be attached to a given
    ''' order only once. This batch declares no foreign keys, so neither id is checked against
    ''' another table.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_ORDEN_CRITERIOS_EXTERIOR() As Boolean
        If Not Existe_Tabla("COMPRAS_ORDEN_CRITERIOS_EXTERIOR") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase
            ' OBSERVACION and FLAG_IMPRESION are stored per order, next to the defaults kept in
            ' criterios_exterior. TEXTIMAGE_ON places the text column's data on the PRIMARY
            ' filegroup.
            Dim sSQL As String = "CREATE TABLE [dbo].[COMPRAS_ORDEN_CRITERIOS_EXTERIOR]( " & _
                                        "	[IDORDEN] [int] NOT NULL, " & _
                                        "	[IDCRITERIO] [int] NOT NULL, " & _
                                        "	[OBSERVACION] [text] NULL, " & _
                                        "	[FLAG_IMPRESION] [char](1) NULL, " & _
                                        " CONSTRAINT [PK_COMPRAS_ORDEN_CRITERIOS_EXTERIOR_1] PRIMARY KEY CLUSTERED " & _
                                        "( " & _
                                        "	[IDORDEN] ASC,[IDCRITERIO] ASC " & _
                                        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                                        ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] "

            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

   
    ''' <summary>
    ''' The foreign key points to ADJUNTAR_TABLA, so Tabla_Add_ADJUNTAR_TABLA must have run first.
    ''' Otherwise the table is created here without its key, and later calls return True without
    ''' adding the key.
    ''' </summary>
    Public Shared Function Tabla_Add_ADJUNTAR_ARCHIVO() As Boolean
        If Not Existe_Tabla("ADJUNTAR_ARCHIVO") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase
            ' SECUENCIA is not an identity, so the caller numbers the files within each IDADJUNTAR
            ' group. For example, a second file for attachment 7 needs SECUENCIA 2, and reusing
            ' (7, 1) violates the primary key. ARCHIVO holds the file bytes in an image column.
            Dim sSQL As String = "CREATE TABLE [dbo].[ADJUNTAR_ARCHIVO]( " & _
                                        "	[IDADJUNTAR] [int] NOT NULL, " & _
                                        "	[SECUENCIA] [int] NOT NULL, " & _
                                        "	[ARCHIVO] [image] NULL, " & _
                                        "	[NOMBRE_ARCHIVO] [varchar](100) NULL, " & _
                                        " CONSTRAINT [PK_ADJUNTAR_ARCHIVO] PRIMARY KEY CLUSTERED " & _
                                        "( " & _
                                        "	[IDADJUNTAR] ASC, " & _
                                        "	[SECUENCIA] ASC " & _
                                        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                                        ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] " & _
                                        " ALTER TABLE [dbo].[ADJUNTAR_ARCHIVO]  WITH CHECK ADD  CONSTRAINT [FK_ADJUNTAR_ARCHIVO_ADJUNTAR_TABLA] FOREIGN KEY([IDADJUNTAR]) " & _
                                        "REFERENCES [dbo].[ADJUNTAR_TABLA] ([IDADJUNTAR]) " & _
                                        " ALTER TABLE [dbo].[ADJUNTAR_ARCHIVO] CHECK CONSTRAINT [FK_ADJUNTAR_ARCHIVO_ADJUNTAR_TABLA] "

            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Records progress entries for a purchase order. The foreign key requires
    ''' COMPRAS_ORDEN_CABECERA to exist, and each IDORDEN inserted later must match a row there.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_ORDEN_AVANCE() As Boolean
        If Not Existe_Tabla("COMPRAS_ORDEN_AVANCE") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase
            ' SECUENCIA is an identity counted across the whole table, not per order. If order 5
            ' is inserted, then order 8, then order 5 again, they get 1, 2 and 3, so order 5 has
            ' sequences 1 and 3. PORCENTAJE uses two decimals, for example 37.50.
            Dim sSQL As String = "CREATE TABLE [dbo].[COMPRAS_ORDEN_AVANCE]( " & _
                                        "	[IDORDEN] [int] NOT NULL, " & _
                                        "	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL, " & _
                                        "	[FECHA] [datetime] NULL, " & _
                                        "	[PORCENTAJE] [decimal](12, 2) NULL, " & _
                                        "	[IMPORTE_TOTAL] [decimal](18, 2) NULL, " & _
                                        "	[OBS] [text] NULL, " & _
                                        " CONSTRAINT [PK_COMPRAS_ORDEN_AVANCE] PRIMARY KEY CLUSTERED " & _
                                        "( " & _
                                        "	[IDORDEN] ASC, " & _
                                        "	[SECUENCIA] ASC " & _
                                        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                                        ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] " & _
                                        " ALTER TABLE [dbo].[COMPRAS_ORDEN_AVANCE]  WITH CHECK ADD  CONSTRAINT [FK_COMPRAS_ORDEN_AVANCE_COMPRAS_ORDEN_CABECERA] FOREIGN KEY([IDORDEN]) " & _
                                        "REFERENCES [dbo].[COMPRAS_ORDEN_CABECERA] ([IDORDEN]) " & _
                                        " ALTER TABLE [dbo].[COMPRAS_ORDEN_AVANCE] CHECK CONSTRAINT [FK_COMPRAS_ORDEN_AVANCE_COMPRAS_ORDEN_CABECERA] "

            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Stores opening point balances, one row per entry under each IDPUNTOS. No foreign key is
    ''' declared, so IDPUNTOS is not checked against any other table.
    ''' </summary>
    Public Shared Function Tabla_Add_PUNTOS_SALDO_INICIAL() As Boolean
        If Not Existe_Tabla("PUNTOS_SALDO_INICIAL") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase
            ' The date columns use the date type, so no time of day is stored. SECUENCIA is a
            ' table-wide identity, as in COMPRAS_ORDEN_AVANCE. TOTAL_PUNTOS has two decimal
            ' places.
            Dim sSQL As String = "CREATE TABLE [dbo].[PUNTOS_SALDO_INICIAL]( " & _
                                        "	[IDPUNTOS] [int] NOT NULL, " & _
                                        "	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL, " & _
                                        "	[FECHA_REGISTRO] [date] NULL, " & _
                                        "	[FECHA_VENCIMIENTO] [date] NULL, " & _
                                        "	[TOTAL_PUNTOS] [decimal](12, 2) NULL, " & _
                                        " CONSTRAINT [PK_PUNTOS_SALDO_INICIAL] PRIMARY KEY CLUSTERED " & _
                                        "( " & _
                                        "	[IDPUNTOS] ASC, " & _
                                        "	[SECUENCIA] ASC " & _
                                        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                                        ") ON [PRIMARY] "

            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' This is the parent table that ADJUNTAR_ARCHIVO references, so it has to be created before
    ''' that table. Its own foreign key needs AUDITORIA_TABLA to exist already.
    ''' </summary>
    Public Shared Function Tabla_Add_ADJUNTAR_TABLA() As Boolean
        If Not Existe_Tabla("ADJUNTAR_TABLA") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase
            ' IDAUDITORIA is nullable. SQL Server skips foreign-key checks for NULL values, so a
            ' row can be inserted without an audit reference.
            Dim sSQL As String = "CREATE TABLE [dbo].[ADJUNTAR_TABLA]( " & _
                                        "	[IDADJUNTAR] [int] NOT NULL, " & _
                                        "	[TABLA] [varchar](100) NULL, " & _
                                        "	[IDAUDITORIA] [int] NULL, " & _
                                        " CONSTRAINT [PK_ADJUNTAR_TABLA] PRIMARY KEY CLUSTERED " & _
                                        "( " & _
                                        "	[IDADJUNTAR] ASC " & _
                                        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                                        ") ON [PRIMARY] " & _
                                        " ALTER TABLE [dbo].[ADJUNTAR_TABLA]  WITH CHECK ADD  CONSTRAINT [FK_ADJUNTAR_TABLA_AUDITORIA_TABLA] FOREIGN KEY([IDAUDITORIA]) " & _
                                        "REFERENCES [dbo].[AUDITORIA_TABLA] ([IDAUDITORIA]) " & _
                                        " ALTER TABLE [dbo].[ADJUNTAR_TABLA] CHECK CONSTRAINT [FK_ADJUNTAR_TABLA_AUDITORIA_TABLA]"

            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

#Region "Alter Table"

    ''' <summary>
    ''' Each method in this region adds one nullable column with no default. Existing rows get NULL
    ''' in the new column, so code reading it must handle NULL.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_REQUIERE_FRENTE_INVENTARIOS_PARAMETROS() As Boolean
        ' Existe_Campo takes the column name first and the table name second.
        If Not Existe_Campo("FLAG_REQUIERE_FRENTE", "INVENTARIOS_PARAMETROS") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase

            ' CHAR(1) flags are fixed width, so one character fills the column exactly.
            Dim sSQL As String = "alter table INVENTARIOS_PARAMETROS add FLAG_REQUIERE_FRENTE CHAR(1)"
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds an integer column to kardex detail rows. No foreign key is declared, so its values are
    ''' not checked against any items table.
    ''' </summary>
    Public Shared Function Campo_add_iditem_frente_DETALLE_KARDEX() As Boolean
        If Not Existe_Campo("iditem_frente", "DETALLE_KARDEX") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase

            Dim sSQL As String = "alter table DETALLE_KARDEX add IDITEM_FRENTE INT"
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds IDCARACTERISTICA_FRENTE to ALMACENES as a plain INT, with no foreign key declared.
    ''' </summary>
    Public Shared Function Campo_add_IDCARACTERISTICA_FRENTE_ALMACENES() As Boolean
        If Not Existe_Campo("IDCARACTERISTICA_FRENTE", "ALMACENES") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase

            Dim sSQL As String = "alter table ALMACENES add IDCARACTERISTICA_FRENTE INT"
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The table name is written in lower case here. Whether it matches the real table depends on
    ''' the database collation.
    ''' </summary>
    Public Shared Function Campo_add_flag_permitir_compra_exterior_almacenes_movimientos() As Boolean
        If Not Existe_Campo("flag_permitir_compra_exterior", "almacenes_movimientos") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase

            Dim sSQL As String = "alter table almacenes_movimientos add FLAG_PERMITIR_COMPRA_EXTERIOR CHAR(1)"
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' DATETIME keeps both date and time, unlike the date columns in PUNTOS_SALDO_INICIAL.
    ''' </summary>
    Public Shared Function Campo_add_fecha_bloqueo_almacenes() As Boolean
        If Not Existe_Campo("FECHA_BLOQUEO", "almacenes") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase

            Dim sSQL As String = "alter table almacenes add FECHA_BLOQUEO DATETIME"
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds a one-character flag to m_area_trabajo. The column starts as NULL on every existing
    ''' row.
    ''' </summary>
    Public Shared Function Campo_add_flag_partida_obra_m_area_trabajo() As Boolean
        If Not Existe_Campo("FLAG_PARTIDA_OBRA", "m_area_trabajo") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase

            Dim sSQL As String = "alter table m_area_trabajo add FLAG_PARTIDA_OBRA CHAR(1)"
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' CUENTA_CONSUMO is varchar(20). On insert or update, a longer value is rejected by SQL Server
    ''' and not silently shortened.
    ''' </summary>
    Public Shared Function Campo_add_CUENTA_CONSUMO_M_TIPO_PRODUCTO_CUENTA_ANIO() As Boolean
        If Not Existe_Campo("CUENTA_CONSUMO", "M_TIPO_PRODUCTO_CUENTA_ANIO") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase

            Dim sSQL As String = "alter table M_TIPO_PRODUCTO_CUENTA_ANIO add CUENTA_CONSUMO varchar(20)"
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' This is the second column this file adds to almacenes_movimientos. Each one is checked and
    ''' added on its own, so one can exist without the other.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_ASIENTO_CONSUMO_almacenes_movimientos() As Boolean
        If Not Existe_Campo("FLAG_ASIENTO_CONSUMO", "almacenes_movimientos") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase

            Dim sSQL As String = "alter table almacenes_movimientos add FLAG_ASIENTO_CONSUMO CHAR(1)"
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds IDVOUCHER to the kardex header as a plain nullable INT, with no foreign key.
    ''' </summary>
    Public Shared Function Campo_add_IDVOUCHER_CABECERA_KARDEX() As Boolean
        If Not Existe_Campo("IDVOUCHER", "CABECERA_KARDEX") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase

            Dim sSQL As String = "alter table CABECERA_KARDEX add IDVOUCHER INT"
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' CHAR(3) pads shorter values, so 'AB' is stored and read back as 'AB ' with a trailing space,
    ''' which matters when the value is compared in code.
    ''' </summary>
    Public Shared Function Campo_add_CODIGO_LIBRO_CONSUMO_almacenes_movimientos() As Boolean
        If Not Existe_Campo("CODIGO_LIBRO_CONSUMO", "almacenes_movimientos") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase

            Dim sSQL As String = "alter table almacenes_movimientos add CODIGO_LIBRO_CONSUMO CHAR(3)"
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds a nullable one-character flag to documentos. Existing documents start with NULL.
    ''' </summary>
    Public Shared Function Campo_add_flag_notadebito_documentos() As Boolean
        If Not Existe_Campo("FLAG_NOTADEBITO", "documentos") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase

            Dim sSQL As String = "alter table documentos add FLAG_NOTADEBITO CHAR(1)"
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' puntos_parametros has to exist first, so Tabla_Add_PUNTOS_PARAMETROS must run before this
    ''' method. Otherwise the ALTER fails and the error is rethrown.
    ''' </summary>
    Public Shared Function Campo_add_NOMBRE_TARJETA_puntos_parametros() As Boolean
        If Not Existe_Campo("NOMBRE_TARJETA", "puntos_parametros") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase

            ' VARCHAR(20) limits the name to 20 characters, and SQL Server rejects longer values
            ' on insert or update.
            Dim sSQL As String = "alter table puntos_parametros add NOMBRE_TARJETA VARCHAR(20)"
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds FLAG_PAGO_PUNTOS to comercial_parametros. It follows the same pattern as the others:
    ''' check, then ALTER, and return True when the column is already there.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_PAGO_PUNTOS_comercial_parametros() As Boolean
        If Not Existe_Campo("FLAG_PAGO_PUNTOS", "comercial_parametros") > 0 Then
            Dim oDbCommand As DbCommand
            Dim oSqlDatabase As SqlDatabase

            Dim sSQL As String = "alter table comercial_parametros add FLAG_PAGO_PUNTOS CHAR(1)"
            oSqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
            oDbCommand = oSqlDatabase.GetSqlStringCommand(sSQL)

            Try
                oDbCommand.CommandTimeout = 100000000
                Return CBool(oSqlDatabase.ExecuteNonQuery(oDbCommand))
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        Else
            Return True
        End If
    End Function

#End Region
End Class
