' Brings the database schema up to date one column or table at a time. Each shared function calls
' Existe_Campo or Existe_Tabla to see whether the object is already there. Only when that count is
' not above zero does it run a single ALTER TABLE ADD or CREATE TABLE statement. Every function
' builds its own SqlDatabase from General.Conexion, so the functions share no state, and calling
' one again just returns True. The Boolean result is ExecuteNonQuery's row count converted
' implicitly, and any error raised while the DDL runs reaches the caller as a plain
' System.Exception holding only the original message.
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe

Imports TelviZo.BusinessEntities

Partial Public Class EntityMapper

#Region "Nuevas Tablas, Nuevos campos"


    ''' <summary>
    ''' Adds movimiento_cuenta_banco.operacion_banco. Existe_Campo takes the column name first and
    ''' the table second, and any result above zero counts as present, so a second run skips the DDL
    ''' and returns True.
    ''' </summary>
    Public Shared Function Campo_add_operacion_banco_movimiento_cuenta_banco() As Boolean


        If EntityMapper.Existe_Campo("operacion_banco", "movimiento_cuenta_banco") > 0 Then
            Return True
        Else

            ' The column is declared without NOT NULL or a default, so rows already in
            ' movimiento_cuenta_banco get NULL in it, and later values must fit in 15 characters.
            Dim strSQL As String = "alter table movimiento_cuenta_banco add operacion_banco varchar(15) "

            Dim dbCommand As DbCommand

            ' A new SqlDatabase is built from General.Conexion on every call; the Enterprise
            ' Library opens and closes the connection inside ExecuteNonQuery, so nothing has to be
            ' disposed here.
            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            ' Anything thrown while building the database object or the command is outside the Try
            ' and reaches the caller with its original exception type.
            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                ' CommandTimeout is counted in seconds, so 100000000 is about 1157 days, over
                ' three years; in practice the DDL waits as long as it needs, for example while
                ' another session holds a lock on the table.
                dbCommand.CommandTimeout = 100000000

                ' For DDL statements SqlClient reports -1 rows affected, which the implicit
                ' conversion to the Boolean return type turns into True; only a count of 0 would
                ' become False.
                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                ' Only ex.Message survives: the SqlException type, its error number and the stack
                ' trace are dropped, so callers can only catch System.Exception and inspect the
                ' text.
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function


    ''' <summary>
    ''' Same check-then-alter pattern for anticipo_regularizacion. A char(1) column always stores
    ''' exactly one character, so an empty string written later is read back as a single space.
    ''' </summary>
    Public Shared Function Campo_add_anticipo_regularizacion_movimiento_cuenta_banco() As Boolean


        If EntityMapper.Existe_Campo("anticipo_regularizacion", "movimiento_cuenta_banco") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table movimiento_cuenta_banco add anticipo_regularizacion char(1) "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function

    ''' <summary>
    ''' Adds serie_impresora, varchar(30), to m_cuentabanco. Each ALTER in this file commits on its
    ''' own with no surrounding transaction, so if a caller runs several in turn and one fails, the
    ''' columns added before it stay in place.
    ''' </summary>
    Public Shared Function Campo_add_serie_impresora_m_cuentabanco() As Boolean


        If EntityMapper.Existe_Campo("serie_impresora", "m_cuentabanco") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table m_cuentabanco add serie_impresora varchar(30) "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function


    ''' <summary>
    ''' serie_documento is a plain int with no default, so readers must handle NULL for
    ''' m_cuentabanco rows that existed before the column was added.
    ''' </summary>
    Public Shared Function Campo_add_serie_documento_m_cuentabanco() As Boolean


        If EntityMapper.Existe_Campo("serie_documento", "m_cuentabanco") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table m_cuentabanco add serie_documento int "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function

    ''' <summary>
    ''' numero_actual is also a nullable int; nothing here seeds it, so every existing m_cuentabanco
    ''' row starts at NULL, not 0.
    ''' </summary>
    Public Shared Function Campo_add_numero_actual_m_cuentabanco() As Boolean


        If EntityMapper.Existe_Campo("numero_actual", "m_cuentabanco") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table m_cuentabanco add numero_actual int "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function


    Public Shared Function Campo_add_puerto_impresion_m_cuentabanco() As Boolean


        ' The check is by column name only. If puerto_impresion already exists with another type
        ' or size, the count is still above zero and the column is left as it is, not widened to
        ' varchar(100).
        If EntityMapper.Existe_Campo("puerto_impresion", "m_cuentabanco") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table m_cuentabanco add puerto_impresion varchar(100) "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function


    ''' <summary>
    ''' flag_touch_panel is char(1) like the other flags in this file; nothing here constrains which
    ''' character is stored, so the allowed values come only from the code that writes it.
    ''' </summary>
    Public Shared Function Campo_add_flag_touch_panel_m_cuentabanco() As Boolean


        If EntityMapper.Existe_Campo("flag_touch_panel", "m_cuentabanco") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table m_cuentabanco add flag_touch_panel char(1) "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function


    ''' <summary>
    ''' idsucursal on m_cuentabanco is an int with no foreign key declared, so the database does not
    ''' check it against any other table.
    ''' </summary>
    Public Shared Function Campo_add_idsucursal_m_cuentabanco() As Boolean


        If EntityMapper.Existe_Campo("idsucursal", "m_cuentabanco") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table m_cuentabanco add idsucursal int "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function
    ''' <summary>
    ''' The existence check and the ALTER are two separate round trips. If another process adds
    ''' flag_pos in between, the ALTER fails with a duplicate column error, which comes back as the
    ''' wrapped exception.
    ''' </summary>
    Public Shared Function Campo_add_flag_pos_m_cuentabanco() As Boolean


        If EntityMapper.Existe_Campo("flag_pos", "m_cuentabanco") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table m_cuentabanco add flag_pos char(1) "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function

    ''' <summary>
    ''' Like every Campo_add function here, this returns True both when flag_ticket already existed
    ''' and when the ALTER succeeds, so the result does not tell the caller which of the two
    ''' happened.
    ''' </summary>
    Public Shared Function Campo_add_flag_ticket_m_cuentabanco() As Boolean


        If EntityMapper.Existe_Campo("flag_ticket", "m_cuentabanco") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table m_cuentabanco add flag_ticket char(1) "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function
    ''' <summary>
    ''' SYS_PARAMETROS_COMERCIAL gets char(1) columns from this and the next two functions; each is
    ''' checked and added on its own, so any subset of them may already exist when these run.
    ''' </summary>
    Public Shared Function Campo_add_flag_tiene_pos_SYS_PARAMETROS_COMERCIAL() As Boolean


        If EntityMapper.Existe_Campo("flag_tiene_pos", "SYS_PARAMETROS_COMERCIAL") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table SYS_PARAMETROS_COMERCIAL add flag_tiene_pos char(1) "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function


    Public Shared Function Campo_add_flag_tiene_ticket_SYS_PARAMETROS_COMERCIAL() As Boolean


        If EntityMapper.Existe_Campo("flag_tiene_ticket", "SYS_PARAMETROS_COMERCIAL") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table SYS_PARAMETROS_COMERCIAL add flag_tiene_ticket char(1) "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function


    ''' <summary>
    ''' The comparison is &gt; 0, so any positive count from Existe_Campo, not only 1, is taken as
    ''' the column being present.
    ''' </summary>
    Public Shared Function Campo_add_flag_numerador_caja_SYS_PARAMETROS_COMERCIAL() As Boolean


        If EntityMapper.Existe_Campo("flag_numerador_caja", "SYS_PARAMETROS_COMERCIAL") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table SYS_PARAMETROS_COMERCIAL add flag_numerador_caja char(1) "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function

    ''' <summary>
    ''' documentos_series gets its own idsucursal int, separate from the one on m_cuentabanco; the
    ''' check names the table, so having the column on one table does not skip adding it to the
    ''' other.
    ''' </summary>
    Public Shared Function Campo_add_idsucursal_documentos_series() As Boolean


        If EntityMapper.Existe_Campo("idsucursal", "documentos_series") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table documentos_series add idsucursal int "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function


    ''' <summary>
    ''' INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA receives three columns from this and the next two
    ''' functions: two nullable int columns and one decimal amount.
    ''' </summary>
    Public Shared Function Campo_add_idvoucher_INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA() As Boolean


        If EntityMapper.Existe_Campo("idvoucher", "INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA add idvoucher int "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function


    Public Shared Function Campo_add_idvoucher_liquidacion_INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA() As Boolean


        If EntityMapper.Existe_Campo("idvoucher_liquidacion", "INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA add idvoucher_liquidacion int "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function

    Public Shared Function Campo_add_importe_anticipo_INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA() As Boolean


        If EntityMapper.Existe_Campo("importe_anticipo", "INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA") > 0 Then
            Return True
        Else

            ' decimal(12,2) keeps 12 digits with 2 after the point, so the largest value is
            ' 9999999999.99, and a value such as 10.005 is stored rounded to 10.01.
            Dim strSQL As String = "alter table INVENTARIOS_ORDEN_DISTRIBUCION_CABECERA add importe_anticipo decimal(12,2) "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function

    ''' <summary>
    ''' Creates APROBACION_GRUPO_CABECERA when Existe_Tabla reports no table. The name passed to
    ''' Existe_Tabla must match the one in the CREATE TABLE text; otherwise the check never finds
    ''' the table and each later run retries the CREATE and fails on the table that already exists.
    ''' </summary>
    Public Shared Function Tabla_Add_APROBACION_GRUPO_CABECERA() As Boolean

        If EntityMapper.Existe_Tabla("APROBACION_GRUPO_CABECERA") > 0 Then
            Return True
        Else

            ' idgrupo_aprobacion is not an identity column, so the caller must supply a unique
            ' value on each insert; a repeated value violates the clustered primary key because
            ' IGNORE_DUP_KEY is OFF.
            Dim strSQL As String = "CREATE TABLE APROBACION_GRUPO_CABECERA( " & _
                    vbTab & "[idgrupo_aprobacion] [int] NOT NULL, " & _
                    vbTab & "[nombre] [varchar](80) NULL, " & _
                    " CONSTRAINT [PK_APROBACION_GRUPO_CABECERA] PRIMARY KEY CLUSTERED  " & _
                    "( " & _
                    vbTab & "[idgrupo_aprobacion] ASC " & _
                    ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                    ") ON [PRIMARY] "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try


        End If


    End Function
    ''' <summary>
    ''' secuencia is IDENTITY(1,1) across the whole table, not per group. Inserting two rows for
    ''' group 5 and then one for group 7 gives secuencia 1, 2 and 3, and inserts must leave the
    ''' column out unless IDENTITY_INSERT is on.
    ''' </summary>
    Public Shared Function Tabla_Add_APROBACION_GRUPO_DETALLE() As Boolean

        If EntityMapper.Existe_Tabla("APROBACION_GRUPO_DETALLE") > 0 Then
            Return True
        Else

            ' The table name is split across two literals, APROBACION_GRUPO_DETALL and E, which
            ' concatenate to APROBACION_GRUPO_DETALLE, the same name checked above.
            Dim strSQL As String = "CREATE TABLE APROBACION_GRUPO_DETALL" & _
                         "E ( " & _
                         vbTab & "[idgrupo_aprobacion] [int] NOT NULL, " & _
                         vbTab & "[secuencia] [int] IDENTITY(1,1) NOT NULL, " & _
                         vbTab & "[codigo_usuario] [varchar](30) NULL, " & _
                         vbTab & "[idtipo_aprobador] [int] NULL, " & _
                         " CONSTRAINT [PK_APROBACION_GRUPO_DETALLE] PRIMARY KEY CLUSTERED  " & _
                         "( " & _
                         vbTab & "[idgrupo_aprobacion] ASC, " & _
                         vbTab & "[secuencia] ASC " & _
                         ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                         ") ON [PRIMARY] "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try


        End If


    End Function
    ''' <summary>
    ''' idaprobacion has no IDENTITY, so callers assign it. codigo_estado and codigo_moneda are
    ''' fixed two-character codes, and importe uses the same decimal(12,2) range as
    ''' importe_anticipo.
    ''' </summary>
    Public Shared Function Tabla_Add_APROBACION_CABECERA() As Boolean

        If EntityMapper.Existe_Tabla("APROBACION_CABECERA") > 0 Then
            Return True
        Else

            Dim strSQL As String = "CREATE TABLE APROBACION_CABECERA( " & _
                vbTab & "[idaprobacion] [int] NOT NULL, " & _
                vbTab & "[nombre_grupo] [varchar](100) NULL, " & _
                vbTab & "[importe] [decimal](12, 2) NULL, " & _
                vbTab & "[idauditoria] [int] NULL, " & _
                vbTab & "[codigo_estado] [char](2) NULL, " & _
                vbTab & "[codigo_moneda] [char](2) NULL, " & _
                vbTab & "[glosa] [varchar](150) NULL, " & _
                " CONSTRAINT [PK_aprobacion_cabecera] PRIMARY KEY CLUSTERED  " & _
                "( " & _
                vbTab & "[idaprobacion] ASC " & _
                ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                ") ON [PRIMARY] "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try


        End If


    End Function


    ''' <summary>
    ''' APROBACION_DETALLE keys its rows on idaprobacion plus the identity secuencia_aprobacion. No
    ''' foreign key ties idaprobacion to APROBACION_CABECERA, or idgrupo_aprobacion to the group
    ''' tables, so the database accepts detail rows whose header does not exist.
    ''' </summary>
    Public Shared Function Tabla_Add_APROBACION_DETALLE() As Boolean

        If EntityMapper.Existe_Tabla("APROBACION_DETALLE") > 0 Then
            Return True
        Else

            Dim strSQL As String = "CREATE TABLE  APROBACION_DETALLE ( " & _
                                   vbTab & "[idaprobacion] [int] NOT NULL, " & _
                                   vbTab & "[secuencia_aprobacion] [int] IDENTITY(1,1) NOT NULL, " & _
                                   vbTab & "[codigo_usuario] [varchar](50) NULL, " & _
                                   vbTab & "[requerido] [char](1) NULL, " & _
                                   vbTab & "[tipo_aprobador] [int] NULL, " & _
                                   vbTab & "[idgrupo_aprobacion] [int] NULL, " & _
                                   vbTab & "[nivel] [int] NULL, " & _
                                   " CONSTRAINT [PK_aprobacion_detalle] PRIMARY KEY CLUSTERED  " & _
                                   "( " & _
                                   vbTab & "[idaprobacion] ASC, " & _
                                   vbTab & "[secuencia_aprobacion] ASC " & _
                                   ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                                   ") ON [PRIMARY] "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try


        End If


    End Function

    ''' <summary>
    ''' idcheque is the only identity column among the tables created here that is a key on its own,
    ''' so SQL Server numbers received cheques 1, 2, 3 and so on, and inserts must omit it.
    ''' </summary>
    Public Shared Function Tabla_Add_CHEQUES_RECIBIDOS() As Boolean

        If EntityMapper.Existe_Tabla("CHEQUES_RECIBIDOS") > 0 Then
            Return True
        Else

            ' The primary key constraint is named PK_CHEQUES_DIFERIDOS, not after
            ' CHEQUES_RECIBIDOS, so anything that drops or looks up the constraint by name must
            ' use that exact name.
            Dim strSQL As String = "CREATE TABLE  CHEQUES_RECIBIDOS ( " & _
                     vbTab & "[idcheque] [int] IDENTITY(1,1) NOT NULL, " & _
                     vbTab & "[idempresa] [int] NULL, " & _
                     vbTab & "[banco] [varchar](150) NULL, " & _
                     vbTab & "[importe] [decimal](12, 2) NULL, " & _
                     vbTab & "[codigo_moneda] [char](2) NULL, " & _
                     vbTab & "[fecha_emision] [datetime] NULL, " & _
                     vbTab & "[fecha_pago] [datetime] NULL, " & _
                     vbTab & "[flag_diferido] [char](1) NULL, " & _
                     vbTab & "[idpersona] [int] NULL, " & _
                     vbTab & "[iddistribucion] [int] NULL, " & _
                     vbTab & "[idtransferencia] [int] NULL, " & _
                     vbTab & "[idvoucher] [int] NULL, " & _
                     " CONSTRAINT [PK_CHEQUES_DIFERIDOS] PRIMARY KEY CLUSTERED  " & _
                     "( " & _
                     vbTab & "[idcheque] ASC " & _
                     ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                     ") ON [PRIMARY] "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try


        End If


    End Function

    ''' <summary>
    ''' Unlike the other CREATE TABLE statements here, this one names the dbo schema explicitly; the
    ''' others create their table in the default schema of the connecting user.
    ''' </summary>
    Public Shared Function Tabla_Add_INVENTARIOS_PARAMETROS() As Boolean

        If EntityMapper.Existe_Tabla("INVENTARIOS_PARAMETROS") > 0 Then
            Return True
        Else

            ' idparametro is supplied by the caller, and flag_salidasinstock is a nullable
            ' char(1), so a row inserted without it holds NULL rather than any default flag value.
            Dim strSQL As String = "CREATE TABLE [dbo].[INVENTARIOS_PARAMETROS]( " & _
                                   vbTab & "[idparametro] [int] NOT NULL, " & _
                                   vbTab & "[flag_salidasinstock] [char](1) NULL, " & _
                                   vbTab & "[idempresa] [int] NULL, " & _
                                   " CONSTRAINT [PK_INVENTARIOS_PARAMETROS] PRIMARY KEY CLUSTERED  " & _
                                   "( " & _
                                   vbTab & "[idparametro] ASC " & _
                                   ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                                   ") ON [PRIMARY] "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try


        End If


    End Function

    ''' <summary>
    ''' cabecera_kardex.idobra is a nullable int with no foreign key. Once this runs, new kardex
    ''' headers can store a value in it, while existing headers keep NULL.
    ''' </summary>
    Public Shared Function Campo_add_idobra_cabecera_kardex() As Boolean


        If EntityMapper.Existe_Campo("idobra", "cabecera_kardex") > 0 Then
            Return True
        Else

            Dim strSQL As String = "alter table cabecera_kardex add idobra int "

            Dim dbCommand As DbCommand

            Dim sqlDatabase As New SqlDatabase(General.Conexion)

            dbCommand = sqlDatabase.GetSqlStringCommand(strSQL)

            Try

                dbCommand.CommandTimeout = 100000000

                Return sqlDatabase.ExecuteNonQuery(dbCommand)

            Catch ex As System.Exception
                Throw New System.Exception(ex.Message)

            End Try

        End If


    End Function


#End Region
End Class
