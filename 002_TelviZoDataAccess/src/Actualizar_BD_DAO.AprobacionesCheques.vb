' Brings a SQL Server schema up to the shape this module needs. Each shared function first checks
' whether one table or one column is already present. Only when it is missing does the function
' run a fixed CREATE TABLE or ALTER TABLE ... ADD statement on the connection from
' General.Conexion. Because the check comes first, each function can be called again on an
' upgraded database and returns True without changing it. The functions share no state beyond that
' connection setting, but a column can only be added once its table exists, so
' Tabla_Add_CHEQUES_RECIBIDOS has to run before the three functions that alter cheques_recibidos.
' The check and the statement are separate round trips, so two callers running the same function
' at once can both see the object missing, and the second statement then fails.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities


Partial Public Class Actualizar_BD_DAO

#Region "TABLAS"

    ''' <summary>
    ''' Creates the approval-group member table when it is absent. It returns True both when the
    ''' table already exists and when the CREATE completes, and it throws on a database error.
    ''' </summary>
    Public Shared Function Tabla_Add_APROBACION_GRUPO_DETALLE() As Boolean
        ' Existe_Tabla is called outside the Try, so an error it raises reaches the caller
        ' unwrapped. Any result above zero is taken to mean the table is present, and the CREATE
        ' is skipped.
        If Existe_Tabla("APROBACION_GRUPO_DETALLE") > 0 Then
            Return True
        Else

            Dim strSQL As String
            ' secuencia is an IDENTITY column inside the composite key (idgrupo_aprobacion,
            ' secuencia), so it counts across the whole table, not per group. For example,
            ' inserting two members of group 1 and then one of group 2 gives secuencias 1, 2 and
            ' 3. Inserts leave secuencia out and let the server generate it.
            strSQL = "CREATE TABLE APROBACION_GRUPO_DETALLE ( 	[idgrupo_aprobacion] [int] NOT NULL, 	[secuencia] [int] IDENTITY(1,1) NOT NULL, 	[codigo_usuario] [varchar](30) NULL, 	[idtipo_aprobador] [int] NULL,  CONSTRAINT [PK_APROBACION_GRUPO_DETALLE] PRIMARY KEY CLUSTERED  ( 	[idgrupo_aprobacion] ASC, 	[secuencia] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "

            ' A new SqlDatabase and command are built on every call from the General.Conexion
            ' connection string. Both are created before the Try, so anything they raise is not
            ' rewrapped below.
            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                ' CommandTimeout is in seconds, so 100,000,000 allows about 1,157 days
                ' (100,000,000 / 86,400) before the client gives up on the statement.
                dbCommand.CommandTimeout = 100000000
                ' For DDL such as CREATE TABLE, ADO.NET's ExecuteNonQuery reports -1 rather than a
                ' row count. A completed statement therefore gives -1 <> 0, which is True, while a
                ' failed one raises instead of returning False.
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                ' Only the message is carried over. The new System.Exception has no inner
                ' exception and a fresh stack trace, so callers cannot catch SqlException or read
                ' its error number from here.
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates the approval header table. idaprobacion is a plain int key with no IDENTITY, so
    ''' whoever inserts rows must supply a unique value.
    ''' </summary>
    Public Shared Function Tabla_Add_APROBACION_CABECERA() As Boolean
        If Existe_Tabla("APROBACION_CABECERA") > 0 Then
            Return True
        Else

            Dim strSQL As String
            ' importe is decimal(12,2), which allows 10 digits before the point and 2 after, so
            ' the largest value is 9,999,999,999.99 and 1234.567 is stored rounded to 1234.57.
            ' codigo_estado and codigo_moneda are fixed two-character codes, and glosa holds at
            ' most 150 characters.
            strSQL = "CREATE TABLE APROBACION_CABECERA( 	[idaprobacion] [int] NOT NULL, 	[nombre_grupo] [varchar](100) NULL, 	[importe] [decimal](12, 2) NULL, 	[idauditoria] [int] NULL, 	[codigo_estado] [char](2) NULL, 	[codigo_moneda] [char](2) NULL, 	[glosa] [varchar](150) NULL,  CONSTRAINT [PK_aprobacion_cabecera] PRIMARY KEY CLUSTERED  ( 	[idaprobacion] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates the per-approval approver list, keyed by idaprobacion plus a generated
    ''' secuencia_aprobacion. No foreign key to APROBACION_CABECERA is declared, so the schema does
    ''' not stop detail rows for an idaprobacion that has no header.
    ''' </summary>
    Public Shared Function Tabla_Add_APROBACION_DETALLE() As Boolean
        If Existe_Tabla("APROBACION_DETALLE") > 0 Then
            Return True
        Else

            Dim strSQL As String
            ' codigo_usuario allows 50 characters here but only 30 in APROBACION_GRUPO_DETALLE. A
            ' 40-character user code therefore fits in this table but not in the group table.
            strSQL = "CREATE TABLE  APROBACION_DETALLE ( 	[idaprobacion] [int] NOT NULL, 	[secuencia_aprobacion] [int] IDENTITY(1,1) NOT NULL, 	[codigo_usuario] [varchar](50) NULL, 	[requerido] [char](1) NULL, 	[tipo_aprobador] [int] NULL, 	[idgrupo_aprobacion] [int] NULL, 	[nivel] [int] NULL,  CONSTRAINT [PK_aprobacion_detalle] PRIMARY KEY CLUSTERED  ( 	[idaprobacion] ASC, 	[secuencia_aprobacion] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates the received-cheques table, whose idcheque is generated by IDENTITY starting at 1
    ''' and stepping by 1, so inserts leave it out.
    ''' </summary>
    Public Shared Function Tabla_Add_CHEQUES_RECIBIDOS() As Boolean
        If Existe_Tabla("CHEQUES_RECIBIDOS") > 0 Then
            Return True
        Else

            Dim strSQL As String
            ' The primary key constraint is named PK_CHEQUES_DIFERIDOS. SQL Server needs
            ' constraint names to be unique within a schema, so this CREATE fails if another
            ' object already uses that name. flag_transferido, codigo_banco and cuenta_banco are
            ' not declared here; they are added by the later functions.
            strSQL = "CREATE TABLE  CHEQUES_RECIBIDOS ( 	[idcheque] [int] IDENTITY(1,1) NOT NULL, 	[idempresa] [int] NULL, 	[banco] [varchar](150) NULL, 	[importe] [decimal](12, 2) NULL, 	[codigo_moneda] [char](2) NULL, 	[fecha_emision] [datetime] NULL, 	[fecha_pago] [datetime] NULL, 	[flag_diferido] [char](1) NULL, 	[idpersona] [int] NULL, 	[iddistribucion] [int] NULL, 	[idtransferencia] [int] NULL, 	[idvoucher] [int] NULL,  CONSTRAINT [PK_CHEQUES_DIFERIDOS] PRIMARY KEY CLUSTERED  ( 	[idcheque] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates a parameters table with one row per caller-supplied idparametro, a one-character
    ''' flag_salidasinstock and an idempresa.
    ''' </summary>
    Public Shared Function Tabla_Add_INVENTARIOS_PARAMETROS() As Boolean
        If Existe_Tabla("INVENTARIOS_PARAMETROS") > 0 Then
            Return True
        Else

            Dim strSQL As String
            ' The table is created explicitly in [dbo], while Existe_Tabla is given only the bare
            ' table name.
            strSQL = "CREATE TABLE [dbo].[INVENTARIOS_PARAMETROS]( 	[idparametro] [int] NOT NULL, 	[flag_salidasinstock] [char](1) NULL, 	[idempresa] [int] NULL,  CONSTRAINT [PK_INVENTARIOS_PARAMETROS] PRIMARY KEY CLUSTERED  ( 	[idparametro] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function



#End Region

#Region "CAMPOS"
    ''' <summary>
    ''' Adds a nullable idobra int column to cabecera_kardex when Existe_Campo reports it missing.
    ''' cabecera_kardex must already exist, or the ALTER raises and is rewrapped below.
    ''' </summary>
    Public Shared Function Campo_add_idobra_cabecera_kardex() As Boolean
        If Existe_Campo("idobra", "cabecera_kardex") > 0 Then
            Return True
        Else

            Dim strSQL As String
            ' The column is nullable and has no default, so every existing row gets NULL in idobra
            ' and no row is filled with a value.
            strSQL = "alter table cabecera_kardex add idobra int "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

#End Region


    ''' <summary>
    ''' Creates the approval inbox header. Its five-column key (idbandeja, idempresa,
    ''' codigo_documento, idaprobacion, iddocumento) has no IDENTITY, so callers supply every part.
    ''' The same idbandeja may repeat as long as another key column differs.
    ''' </summary>
    Public Shared Function Tabla_Add_BANDEJA_APROBACION_CABECERA() As Boolean
        If Existe_Tabla("BANDEJA_APROBACION_CABECERA") > 0 Then
            Return True
        Else

            Dim strSQL As String
            ' codigo_documento is char(3), so a shorter code such as 'FA' is stored padded to
            ' three characters with a trailing space.
            strSQL = "CREATE TABLE [dbo].[BANDEJA_APROBACION_CABECERA]( 	[idbandeja] [int] NOT NULL, 	[idempresa] [int] NOT NULL, 	[codigo_documento] [char](3) NOT NULL, 	[idaprobacion] [int] NOT NULL, 	[iddocumento] [int] NOT NULL, 	[codigo_estado] [char](2) NULL, 	[fecha_registro] [datetime] NULL,  CONSTRAINT [PK_bandeja_aprobacion_cabecera] PRIMARY KEY CLUSTERED  ( 	[idbandeja] ASC, 	[idempresa] ASC, 	[codigo_documento] ASC, 	[idaprobacion] ASC, 	[iddocumento] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates the inbox approver rows. Here secuencia is generated, and idbandeja is the only key
    ''' part the caller supplies.
    ''' </summary>
    Public Shared Function Tabla_Add_BANDEJA_APROBACION_DETALLE() As Boolean
        If Existe_Tabla("BANDEJA_APROBACION_DETALLE") > 0 Then
            Return True
        Else

            Dim strSQL As String
            ' flag_aprobado and requerido are single characters and fecha_aprobacion is nullable.
            ' nivel has the same int type as nivel in APROBACION_DETALLE.
            strSQL = "CREATE TABLE [BANDEJA_APROBACION_DETALLE]( 	[idbandeja] [int] NOT NULL, 	[secuencia] [int] IDENTITY(1,1) NOT NULL, 	[codigo_usuario] [varchar](50) NULL, 	[flag_aprobado] [char](1) NULL, 	[fecha_aprobacion] [datetime] NULL, 	[requerido] [char](1) NULL, 	[nivel] [int] NULL,  CONSTRAINT [PK_bandeja_aprobacion_detalle] PRIMARY KEY CLUSTERED  ( 	[idbandeja] ASC, 	[secuencia] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds flag_maquinaria char(1) to productos only when Existe_Campo reports it absent. A later
    ''' call returns True without running the ALTER.
    ''' </summary>
    Public Shared Function Campo_add_flag_maquinaria_productos() As Boolean
        If Existe_Campo("flag_maquinaria", "productos") > 0 Then
            Return True
        Else

            Dim strSQL As String
            strSQL = "alter table productos add flag_maquinaria char(1) "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Uses the same check-then-alter steps to add a nullable idmaquinaria int to
    ''' requerimiento_kardex_detalle. Existing rows get NULL.
    ''' </summary>
    Public Shared Function Campo_add_idmaquinaria_requerimiento_kardex_detalle() As Boolean
        If Existe_Campo("idmaquinaria", "requerimiento_kardex_detalle") > 0 Then
            Return True
        Else

            Dim strSQL As String
            strSQL = "alter table requerimiento_kardex_detalle add idmaquinaria int "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds a nullable idproyecto int to compras_orden_cabecera, so existing purchase order headers
    ''' carry NULL until something sets it.
    ''' </summary>
    Public Shared Function Campo_add_idproyecto_compras_orden_cabecera() As Boolean
        If Existe_Campo("idproyecto", "compras_orden_cabecera") > 0 Then
            Return True
        Else

            Dim strSQL As String
            strSQL = "alter table compras_orden_cabecera add idproyecto int "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' The method name says complementario, but both the existence check and the ALTER use
    ''' flag_complementarios. Keep the two strings identical when editing; otherwise the check never
    ''' sees the added column, and the next call fails with a duplicate-column error.
    ''' </summary>
    Public Shared Function Campo_add_flag_complementario_compras_orden_detalle() As Boolean
        If Existe_Campo("flag_complementarios", "compras_orden_detalle") > 0 Then
            Return True
        Else

            Dim strSQL As String
            strSQL = "alter table compras_orden_detalle add flag_complementarios char(1) "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' The three functions for INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA are independent of each
    ''' other and can run in any order. Each adds one nullable column.
    ''' </summary>
    Public Shared Function Campo_add_idmovimiento_cheques_INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA() As Boolean
        If Existe_Campo("idmovimiento_cheques", "INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA") > 0 Then
            Return True
        Else

            Dim strSQL As String
            ' idmovimiento_cheques is a nullable int, so distribution orders that already exist
            ' get NULL here.
            strSQL = "alter table INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA add idmovimiento_cheques int "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_cuenta_banco_cheques_INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA() As Boolean
        If Existe_Campo("cuenta_banco_cheques", "INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA") > 0 Then
            Return True
        Else

            Dim strSQL As String
            ' cuenta_banco_cheques is char(3), the same type as codigo_banco_cheques and as the
            ' cuenta_banco and codigo_banco columns added to cheques_recibidos further down.
            strSQL = "alter table INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA add cuenta_banco_cheques char(3) "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_codigo_banco_cheques_cheques_INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA() As Boolean
        If Existe_Campo("codigo_banco_cheques", "INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA") > 0 Then
            Return True
        Else

            Dim strSQL As String
            strSQL = "alter table INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA add codigo_banco_cheques char(3) "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates the per-line cost-centre split for purchase orders. The key spans idorden,
    ''' idalmacen, the generated secuencia and codigo_producto, so one product line can have several
    ''' cost-centre rows.
    ''' </summary>
    Public Shared Function Tabla_Add_COMPRAS_ORDEN_DETALLE_CENTROCOSTO() As Boolean
        If Existe_Tabla("COMPRAS_ORDEN_DETALLE_CENTROCOSTO") > 0 Then
            Return True
        Else

            Dim strSQL As String
            ' porcentaje is decimal(8,2), so it holds up to 999,999.99. cantidad and importe are
            ' decimal(18,4), so 12.34567 is stored as 12.3457. The key constraint is named
            ' PK_COMPRAS_ORDEN_DETALLE_CENTOCOSTO, and any statement that refers to it must use
            ' that exact name.
            strSQL = "CREATE TABLE [COMPRAS_ORDEN_DETALLE_CENTROCOSTO]( 	[idorden] [int] NOT NULL, 	[idalmacen] [int] NOT NULL, 	[secuencia] [int] IDENTITY(1,1) NOT NULL, 	[codigo_producto] [varchar](20) NOT NULL, 	[centro_costo] [varchar](10) NULL, 	[porcentaje] [decimal](8,2) NULL, 	[cantidad] [decimal](18, 4) NULL, 	[importe] [decimal](18, 4) NULL, 	[idempresa] [int] NULL,  CONSTRAINT [PK_COMPRAS_ORDEN_DETALLE_CENTOCOSTO] PRIMARY KEY CLUSTERED  ( 	[idorden] ASC, 	[idalmacen] ASC, 	[secuencia] ASC, 	[codigo_producto] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Needs CHEQUES_RECIBIDOS to exist, so run it after Tabla_Add_CHEQUES_RECIBIDOS. Otherwise the
    ''' ALTER fails and the error comes back as a plain System.Exception.
    ''' </summary>
    Public Shared Function Campo_add_flag_transferido_cheques_recibidos() As Boolean
        If Existe_Campo("flag_transferido", "cheques_recibidos") > 0 Then
            Return True
        Else

            Dim strSQL As String
            strSQL = "alter table cheques_recibidos add flag_transferido char(1) "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' codigo_banco is added as char(3) next to the banco varchar(150) column from the CREATE
    ''' above, and both columns are kept.
    ''' </summary>
    Public Shared Function Campo_add_codigo_banco_cheques_recibidos() As Boolean
        If Existe_Campo("codigo_banco", "cheques_recibidos") > 0 Then
            Return True
        Else

            Dim strSQL As String
            strSQL = "alter table cheques_recibidos add codigo_banco char(3) "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' cuenta_banco is also char(3). As with the other added columns, cheques already recorded get
    ''' NULL in it.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_banco_cheques_recibidos() As Boolean
        If Existe_Campo("cuenta_banco", "cheques_recibidos") > 0 Then
            Return True
        Else

            Dim strSQL As String
            strSQL = "alter table cheques_recibidos add cuenta_banco char(3) "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' flag_consignacion is added as char(1) to cabecera_kardex here and to ALMACENES_MOVIMIENTOS
    ''' below. Each function checks only its own table, so one can add the column while the other
    ''' finds it already there.
    ''' </summary>
    Public Shared Function Campo_add_flag_consignacion_cabecera_kardex() As Boolean
        If Existe_Campo("flag_consignacion", "cabecera_kardex") > 0 Then
            Return True
        Else

            Dim strSQL As String
            strSQL = "alter table cabecera_kardex add flag_consignacion char(1) "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_flag_consignacion_ALMACENES_MOVIMIENTOS() As Boolean
        If Existe_Campo("flag_consignacion", "ALMACENES_MOVIMIENTOS") > 0 Then
            Return True
        Else

            Dim strSQL As String
            strSQL = "alter table ALMACENES_MOVIMIENTOS add flag_consignacion char(1) "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' porc_descuento is decimal(12,2), so 15.5 is stored as 15.50 and values up to
    ''' 9,999,999,999.99 fit. Existing detalle_kardex rows get NULL in it, not 0.
    ''' </summary>
    Public Shared Function Campo_add_porc_descuento_detalle_kardex() As Boolean
        If Existe_Campo("porc_descuento", "detalle_kardex") > 0 Then
            Return True
        Else

            Dim strSQL As String
            strSQL = "alter table detalle_kardex add porc_descuento decimal(12,2) "

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

            Try
                dbCommand.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(dbCommand) <> 0
            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function


End Class
