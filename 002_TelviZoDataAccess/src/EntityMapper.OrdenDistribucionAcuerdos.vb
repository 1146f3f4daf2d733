' Brings an existing SQL Server schema up to the layout the data layer expects, by adding columns
' and tables only when they are missing. Each method works alone. It asks Existe_Campo or
' Existe_Tabla whether the object is already there and returns True at once if so. Otherwise it
' builds one DDL statement, runs it through an Enterprise Library SqlDatabase created from
' General.Conexion, and reports the outcome as a Boolean. The connection string is the only thing
' the methods share, so no call order is required among them, and a repeated call finds the object
' and changes nothing.
#Region "Imports"

Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports SPM.Components
Imports Utilitarios
Imports System.Data
Imports System.Data.Common

#End Region

Partial Public Class EntityMapper

    ''' <summary>
    ''' Adds importe_transporte to cabecera_documento when it is absent. It returns True both when
    ''' the column already existed and when the ALTER ran, so a caller cannot tell the two cases
    ''' apart. False is possible only if ExecuteNonQuery reports zero.
    ''' </summary>
    Public Shared Function Campo_add_importe_transporte_cabecera_documento() As Boolean
        ' The Existe_Campo result is read as a count, and any value above zero means the column is
        ' present. Zero or a negative result falls through to the ALTER, so a lookup that reports
        ' nothing also triggers the add.
        If (Not (Existe_Campo("importe_transporte", "cabecera_documento") <= 0)) Then
            Return True
        End If


        ' No NOT NULL or default is given, so the column is nullable and existing rows get NULL.
        ' That lets the ALTER succeed on a populated table. decimal(12,2) holds up to 10 integer
        ' digits and 2 decimals, e.g. 9999999999.99, and a written value of 12.345 is stored as
        ' 12.35.
        Dim sqlCommand As String = "alter table cabecera_documento add importe_transporte decimal(12,2) "

        ' A new SqlDatabase is built from General.Conexion on every call. This line and the
        ' command creation sit outside the Try, so their exceptions reach the caller without being
        ' rewrapped.
        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            ' CommandTimeout is in seconds, and 100000000 s is about 1157 days, so a slow ALTER on
            ' a large table runs to completion instead of being cut off by the client.
            cmdSPM.CommandTimeout = 100000000

            ' DDL statements report no affected rows, so ExecuteNonQuery returns -1 for them, and
            ' -1 <> 0 yields True when the statement succeeds.
            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            ' Only the message text is carried over. Callers get a plain Exception without the
            ' original type (such as SqlException), its error number or its stack trace.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same guard-then-ALTER sequence as the method above, here for codigo_gift, the second column
    ''' this file adds to cabecera_documento. The int column is nullable, so existing rows read NULL
    ''' until they are filled in.
    ''' </summary>
    Public Shared Function Campo_add_codigo_gift_cabecera_documento() As Boolean
        If (Not (Existe_Campo("codigo_gift", "cabecera_documento") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table cabecera_documento add codigo_gift int "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds idmaquinaria to detalle_kardex. The column is a plain nullable int, and no foreign key
    ''' or index is declared, so the database does not check its values against any other table.
    ''' </summary>
    Public Shared Function Campo_add_idmaquinaria_detalle_kardex() As Boolean
        If (Not (Existe_Campo("idmaquinaria", "detalle_kardex") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table detalle_kardex add idmaquinaria int "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates sys_usuarios_empresas only when Existe_Tabla reports it missing, using the same
    ''' above-zero test as the column methods.
    ''' </summary>
    Public Shared Function Tabla_Add_EMPRESA_USUARIOS() As Boolean
        If Existe_Tabla("sys_usuarios_empresas") > 0 Then Return True

        ' The composite clustered key (idempresa, codigo_usuario) lets one user belong to many
        ' empresas and one empresa have many users, but a repeated pair is rejected.
        ' IGNORE_DUP_KEY = OFF makes a duplicate insert fail instead of being silently skipped.
        ' The vbTab pieces are only whitespace inside the statement.
        Dim sqlCommand As String = "CREATE TABLE [dbo].[sys_usuarios_empresas]( " & _
vbTab & "[idempresa] [int] NOT NULL, " & _
vbTab & "[codigo_usuario] [varchar](30) NOT NULL, " & _
" CONSTRAINT [PK_EMPRESA_USUARIOS] PRIMARY KEY CLUSTERED  " & _
"( " & _
vbTab & "[idempresa] ASC, " & _
vbTab & "[codigo_usuario] ASC " & _
")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
") ON [PRIMARY] "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds caja as varchar(50) to inventarios_orden_distribucion_cabecera. This is the first of
    ''' the columns this file adds to that table. Each of them has its own method and its own
    ''' existence check, so any subset can already be present without affecting the others.
    ''' </summary>
    Public Shared Function Campo_add_caja_inventarios_orden_distribucion_cabecera() As Boolean
        If (Not (Existe_Campo("caja", "inventarios_orden_distribucion_cabecera") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table inventarios_orden_distribucion_cabecera add caja varchar(50) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' total_efectivo uses decimal(12,2), the same precision as total_noefectivo and por_rendir, so
    ''' the three amounts can be compared or summed in SQL without type widening.
    ''' </summary>
    Public Shared Function Campo_add_total_efectivo_inventarios_orden_distribucion_cabecera() As Boolean
        If (Not (Existe_Campo("total_efectivo", "inventarios_orden_distribucion_cabecera") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table inventarios_orden_distribucion_cabecera add total_efectivo decimal(12,2) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds total_noefectivo alongside total_efectivo. Both are nullable, so a sum over them in SQL
    ''' yields NULL for rows where either is unset, unless the query applies ISNULL or COALESCE.
    ''' </summary>
    Public Shared Function Campo_add_total_noefectivo_inventarios_orden_distribucion_cabecera() As Boolean
        If (Not (Existe_Campo("total_noefectivo", "inventarios_orden_distribucion_cabecera") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table inventarios_orden_distribucion_cabecera add total_noefectivo decimal(12,2) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds por_rendir to inventarios_orden_distribucion_cabecera with the same decimal(12,2) type
    ''' as the two totals above.
    ''' </summary>
    Public Shared Function Campo_add_por_rendir_inventarios_orden_distribucion_cabecera() As Boolean
        If (Not (Existe_Campo("por_rendir", "inventarios_orden_distribucion_cabecera") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table inventarios_orden_distribucion_cabecera add por_rendir decimal(12,2) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' idmovimiento is added as a nullable int with no constraint, so rows created before this
    ''' column exists keep NULL there.
    ''' </summary>
    Public Shared Function Campo_add_idmovimiento_inventarios_orden_distribucion_cabecera() As Boolean
        If (Not (Existe_Campo("idmovimiento", "inventarios_orden_distribucion_cabecera") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table inventarios_orden_distribucion_cabecera add idmovimiento int "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' fecha_liquidacion uses datetime, which stores dates from 1753-01-01 onward. Writing an
    ''' earlier date, such as DateTime.MinValue from .NET, fails at the database.
    ''' </summary>
    Public Shared Function Campo_add_fecha_liquidacion_inventarios_orden_distribucion_cabecera() As Boolean
        If (Not (Existe_Campo("fecha_liquidacion", "inventarios_orden_distribucion_cabecera") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table inventarios_orden_distribucion_cabecera add fecha_liquidacion datetime "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' codigo_banco is char(3), a fixed width. A two-character value such as 'AB' is stored padded
    ''' as 'AB ', which matters when it is compared from .NET code without trimming.
    ''' </summary>
    Public Shared Function Campo_add_codigo_banco_inventarios_orden_distribucion_cabecera() As Boolean
        If (Not (Existe_Campo("codigo_banco", "inventarios_orden_distribucion_cabecera") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table inventarios_orden_distribucion_cabecera add codigo_banco char(3) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' cuenta_banco is also char(3) here, with the same padding behaviour as codigo_banco.
    ''' documentos_series later receives a column of the same name and type.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_banco_inventarios_orden_distribucion_cabecera() As Boolean
        If (Not (Existe_Campo("cuenta_banco", "inventarios_orden_distribucion_cabecera") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table inventarios_orden_distribucion_cabecera add cuenta_banco char(3) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates ACUERDO_PROVEEDOR_CABECERA when Existe_Tabla reports it absent. The method returns
    ''' True either way, matching the column methods.
    ''' </summary>
    Public Shared Function Tabla_Add_ACUERDO_PROVEEDOR_CABECERA() As Boolean
        If Existe_Tabla("ACUERDO_PROVEEDOR_CABECERA") > 0 Then Return True

        ' idacuerdo is the clustered primary key but is a plain int with no IDENTITY, so whatever
        ' inserts rows must supply a unique value itself. fecha_inicio and fecha_caducidad are NOT
        ' NULL, so every row needs both dates, while the other columns may be left NULL.
        Dim sqlCommand As String = "CREATE TABLE [dbo].[ACUERDO_PROVEEDOR_CABECERA]( " & _
vbTab & "[idacuerdo] [int] NOT NULL, " & _
vbTab & "[idempresa] [int] NULL, " & _
vbTab & "[idpersona] [int] NULL, " & _
vbTab & "[fecha_inicio] [datetime] NOT NULL, " & _
vbTab & "[fecha_caducidad] [datetime] NOT NULL, " & _
vbTab & "[codigo_estado] [char](2) NULL, " & _
vbTab & "[codigo_moneda] [char](2) NULL, " & _
vbTab & "[observacion] [varchar](250) NULL, " & _
vbTab & "[idauditoria] [int] NULL, " & _
vbTab & "[titulo] [varchar](80) NULL, " & _
vbTab & "[fecha_registro] [datetime] NULL, " & _
vbTab & "[usuario_aprobacion] [varchar](30) NULL, " & _
" CONSTRAINT [PK_ACUERDO_PROVEEDOR_CABECERA] PRIMARY KEY CLUSTERED  " & _
"( " & _
vbTab & "[idacuerdo] ASC " & _
")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
") ON [PRIMARY] "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates ACUERDO_PROVEEDOR_DETALLE. No foreign key to ACUERDO_PROVEEDOR_CABECERA is declared,
    ''' so the two table methods can run in either order, and detail rows are not checked against a
    ''' header.
    ''' </summary>
    Public Shared Function Tabla_Add_ACUERDO_PROVEEDOR_DETALLE() As Boolean
        If Existe_Tabla("ACUERDO_PROVEEDOR_DETALLE") > 0 Then Return True

        ' The key (idacuerdo, codigo_producto) allows one row per product within each acuerdo, so
        ' a second line for the same product fails. importe and porc_descuento use decimal(18,4),
        ' giving 14 integer and 4 fractional digits, e.g. 12.5 is stored as 12.5000.
        Dim sqlCommand As String = "CREATE TABLE [dbo].[ACUERDO_PROVEEDOR_DETALLE]( " & _
vbTab & "[idacuerdo] [int] NOT NULL, " & _
vbTab & "[codigo_producto] [varchar](20) NOT NULL, " & _
vbTab & "[codigo_unimed] [char](2) NULL, " & _
vbTab & "[importe] [decimal](18, 4) NULL, " & _
vbTab & "[porc_descuento] [decimal](18, 4) NULL, " & _
vbTab & "[let_time] [nvarchar](20) NULL, " & _
vbTab & "[producto] [varchar](200) NULL, " & _
" CONSTRAINT [PK_ACUERDO_PROVEEDOR_DETALLE] PRIMARY KEY CLUSTERED  " & _
"( " & _
vbTab & "[idacuerdo] ASC, " & _
vbTab & "[codigo_producto] ASC " & _
")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
") ON [PRIMARY] "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds idalmacen_destino to cabecera_kardex. It is nullable, so kardex headers without a
    ''' destination simply leave it NULL.
    ''' </summary>
    Public Shared Function Campo_add_idalmacen_destino_cabecera_kardex() As Boolean
        If (Not (Existe_Campo("idalmacen_destino", "cabecera_kardex") <= 0)) Then
            Return True
        End If

        Dim sqlCommand As String = "alter table cabecera_kardex add idalmacen_destino int "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds idkardex_destino next to idalmacen_destino. Each has its own existence check, so the
    ''' table can have one without the other if a call fails between them.
    ''' </summary>
    Public Shared Function Campo_add_idkardex_destino_cabecera_kardex() As Boolean
        If (Not (Existe_Campo("idkardex_destino", "cabecera_kardex") <= 0)) Then
            Return True
        End If

        Dim sqlCommand As String = "alter table cabecera_kardex add idkardex_destino int "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' flag_itinerante is char(1). This single-character nullable layout is shared by every flag
    ''' column added in this file, and the database itself places no restriction on which character
    ''' is stored.
    ''' </summary>
    Public Shared Function Campo_add_flag_itinerante_almacenes_movimientos() As Boolean
        If (Not (Existe_Campo("flag_itinerante", "almacenes_movimientos") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table almacenes_movimientos add flag_itinerante char(1) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds idbandeja as a nullable int to compras_orden_cabecera, with the same guard and
    ''' execution steps as the other column methods.
    ''' </summary>
    Public Shared Function Campo_add_idbandeja_compras_orden_cabecera() As Boolean
        If (Not (Existe_Campo("idbandeja", "compras_orden_cabecera") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table compras_orden_cabecera add idbandeja int "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds flag_notaventa to documentos as a nullable char(1). Existing document rows read NULL
    ''' until a value is written.
    ''' </summary>
    Public Shared Function Campo_add_flag_notaventa_documentos() As Boolean
        If (Not (Existe_Campo("flag_notaventa", "documentos") <= 0)) Then
            Return True
        End If

        Dim sqlCommand As String = "alter table documentos add flag_notaventa char(1) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' This and the three following methods each add one char(1) flag to m_formapago. Because every
    ''' method checks only its own column, a partial run leaves the rest to be added on the next
    ''' call.
    ''' </summary>
    Public Shared Function Campo_add_flag_cheque_m_formapago() As Boolean
        If (Not (Existe_Campo("flag_cheque", "m_formapago") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table m_formapago add flag_cheque char(1) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds flag_venta_personal to m_formapago. The column is a nullable char(1), like the other
    ''' flags.
    ''' </summary>
    Public Shared Function Campo_add_flag_venta_personal_m_formapago() As Boolean
        If (Not (Existe_Campo("flag_venta_personal", "m_formapago") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table m_formapago add flag_venta_personal char(1) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds flag_gift_card to m_formapago, with the same check and ALTER sequence as flag_cheque.
    ''' </summary>
    Public Shared Function Campo_add_flag_gift_card_m_formapago() As Boolean
        If (Not (Existe_Campo("flag_gift_card", "m_formapago") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table m_formapago add flag_gift_card char(1) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds flag_vale, the last of the m_formapago flags in this file.
    ''' </summary>
    Public Shared Function Campo_add_flag_vale_m_formapago() As Boolean
        If (Not (Existe_Campo("flag_vale", "m_formapago") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table m_formapago add flag_vale char(1) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' This and the next three methods extend documentos_series. idplantilla is a nullable int with
    ''' no declared relation to another table.
    ''' </summary>
    Public Shared Function Campo_add_idplantilla_documentos_series() As Boolean
        If (Not (Existe_Campo("idplantilla", "documentos_series") <= 0)) Then
            Return True
        End If

        Dim sqlCommand As String = "alter table documentos_series add idplantilla int "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' flag_predeterminado is char(1). Nothing in the schema limits how many series carry a given
    ''' flag value, so any rule of that kind has to be enforced by the code that writes it.
    ''' </summary>
    Public Shared Function Campo_add_flag_predeterminado_documentos_series() As Boolean
        If (Not (Existe_Campo("flag_predeterminado", "documentos_series") <= 0)) Then
            Return True
        End If

        Dim sqlCommand As String = "alter table documentos_series add flag_predeterminado char(1) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Adds cuenta_banco as char(3), the same name and width as the column added to
    ''' inventarios_orden_distribucion_cabecera, so values copied between the two keep their
    ''' padding.
    ''' </summary>
    Public Shared Function Campo_add_cuenta_banco_documentos_series() As Boolean
        If (Not (Existe_Campo("cuenta_banco", "documentos_series") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table documentos_series add cuenta_banco char(3) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds codigo_banco to documentos_series as char(3), matching the codigo_banco column on
    ''' inventarios_orden_distribucion_cabecera. As elsewhere, a failure inside the Try surfaces as
    ''' a plain Exception carrying only the message.
    ''' </summary>
    Public Shared Function Campo_add_codigo_banco_documentos_series() As Boolean
        If (Not (Existe_Campo("codigo_banco", "documentos_series") <= 0)) Then
            Return True
        End If


        Dim sqlCommand As String = "alter table documentos_series add codigo_banco char(3) "

        Dim dbSPM As SqlDatabase = New SqlDatabase(General.Conexion)

        Dim cmdSPM As DbCommand = dbSPM.GetSqlStringCommand(sqlCommand)

        Try

            cmdSPM.CommandTimeout = 100000000

            Return (dbSPM.ExecuteNonQuery(cmdSPM) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
