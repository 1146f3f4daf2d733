' Brings an existing SQL Server database up to the schema the data layer expects, one column or
' table per shared function. Each function first asks Existe_Campo or Existe_Tabla whether the
' object is already there and returns True at once if so, which lets any of them be run repeatedly
' against the same database. Otherwise it builds a literal DDL string, opens a SqlDatabase on
' General.Conexion() and runs it with ExecuteNonQuery. The kardex functions depend on order: the
' header IDKARDEX identity must exist before the detail IDKARDEX column is added, because that
' step calls actualiza_kardex, which copies header identities into detail rows.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json


Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Adds a free-text observation column to the purchase request header when it is absent; a
    ''' positive count from Existe_Campo is read as presence. For DDL such as this ALTER TABLE,
    ''' ExecuteNonQuery reports -1 rather than a row count. So i becomes -1, the i &lt;&gt; 0 test
    ''' holds and the function returns True. A 0 would come only from a statement that reports zero
    ''' affected rows.
    ''' </summary>
    Public Shared Function Campo_Add_Obs_Recepcionado_Compras_Solicitud_Cabecera() As Boolean
        If Existe_Campo("OBS_RECEPCIONADO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table COMPRAS_SOLICITUD_CABECERA add OBS_RECEPCIONADO text"
        ' A new SqlDatabase is built on each call from General.Conexion(), so each function uses
        ' whatever connection string that returns at the moment it runs.
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            ' The timeout is in seconds; a value this large lets an ALTER on a large or locked
            ' table run without the client giving up.
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            ' Rethrowing a new Exception passes on only the message, so callers see neither the
            ' SqlException type nor its error number, and the original stack trace is dropped.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Same pattern as OBS_RECEPCIONADO on the same header table, here for OBS_REENVIADO, also of
    ''' type text.
    ''' </summary>
    Public Shared Function Campo_Add_Obs_ReEnviado_Compras_Solicitud_Cabecera() As Boolean
        If Existe_Campo("OBS_REENVIADO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table COMPRAS_SOLICITUD_CABECERA add OBS_REENVIADO text"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' TIPO_PERSONA is added as a nullable int, so existing headers hold NULL in it after the
    ''' change.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Compras_Solicitud_Cabecera() As Boolean
        If Existe_Campo("TIPO_PERSONA", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table COMPRAS_SOLICITUD_CABECERA add TIPO_PERSONA int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Works on the detail table rather than the header. decimal(18,4) keeps four decimals and up
    ''' to 14 digits before the point (18 minus 4), so a quantity such as 12.3456 is stored exactly.
    ''' </summary>
    Public Shared Function Campo_Add_Cantidad_Atendida_Compras_Solicitud_Detalle() As Boolean
        If Existe_Campo("CANTIDAD_ATENDIDA", "COMPRAS_SOLICITUD_DETALLE") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table COMPRAS_SOLICITUD_DETALLE add CANTIDAD_ATENDIDA decimal(18,4)"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Must run before Campo_Add_IdKardex_detalle_Kardex, whose backfill in actualiza_kardex reads
    ''' cabecera_kardex.idkardex.
    ''' </summary>
    Public Shared Function Campo_Add_IdKardex_Cabecera_Kardex() As Boolean
        If Existe_Campo("IDKARDEX", "CABECERA_KARDEX") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        ' Adding an IDENTITY column to a populated table makes SQL Server number the existing rows
        ' itself, starting at 1 and stepping by 1, so NOT NULL can be declared at once. With three
        ' existing headers, they receive 1, 2 and 3 in an order the server chooses, and later
        ' inserts continue from 4.
        v_sql = "alter table CABECERA_KARDEX add IDKARDEX INT IDENTITY(1,1) not null "

        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)


        Try
            v_cmd.CommandTimeout = 100000000

            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Unlike the other functions, this one catches every failure and returns False instead of
    ''' rethrowing. It returns True whenever both the ALTER and the backfill complete, without
    ''' looking at the ExecuteNonQuery result.
    ''' </summary>
    Public Shared Function Campo_Add_IdKardex_detalle_Kardex() As Boolean
        If Existe_Campo("IDKARDEX", "DETALLE_KARDEX") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        ' The column is added as nullable so existing detail rows can receive it without a value.
        ' actualiza_kardex then fills them before tightening the column to NOT NULL.
        v_sql = "alter table DETALLE_KARDEX add IDKARDEX INT "

        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)


        Try
            v_cmd.CommandTimeout = 100000000

            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)


            ' The backfill runs only on the call that creates the column, because once IDKARDEX
            ' exists the early return skips everything below. If this step throws, the column
            ' stays nullable, and a rerun returns True without attempting the backfill again.
            actualiza_kardex()

            Return True
        Catch ex As Exception

            ' An error from the ALTER, or one rethrown by actualiza_kardex, ends here as False,
            ' and its message is not passed on.
            Return False
        End Try

    End Function

    Public Shared Function Campo_Add_IdEmpresa_Cabecera_Kardex() As Boolean
        Return True
    End Function

    Public Shared Function Campo_Add_IdAlmacen_Cabecera_Kardex() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Adds a nullable int IDMOVIMIENTO to the kardex header. The detail table gets its own column
    ''' from the next function, and neither step reads the other, so either may run first.
    ''' </summary>
    Public Shared Function Campo_Add_IdMovimiento_Cabecera_Kardex() As Boolean
        If Existe_Campo("IDMOVIMIENTO", "CABECERA_KARDEX") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table CABECERA_KARDEX add IDMOVIMIENTO int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Detail-side IDMOVIMIENTO. No value is copied from the header, so existing detail rows hold
    ''' NULL.
    ''' </summary>
    Public Shared Function Campo_Add_IdMovimiento_Detalle_Kardex() As Boolean
        If Existe_Campo("IDMOVIMIENTO", "DETALLE_KARDEX") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table DETALLE_KARDEX add IDMOVIMIENTO int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDORDEN to kardex detail as a nullable int; nothing in this function fills it for
    ''' existing rows.
    ''' </summary>
    Public Shared Function Campo_Add_IdOrden_Detalle_Kardex() As Boolean
        If Existe_Campo("IDORDEN", "DETALLE_KARDEX") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table DETALLE_KARDEX add IDORDEN int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' PARTIDA is varchar(30), so SQL Server rejects a longer value on insert or update with a
    ''' truncation error under its default settings.
    ''' </summary>
    Public Shared Function Campo_Add_Partida_Detalle_Kardex() As Boolean
        If Existe_Campo("PARTIDA", "DETALLE_KARDEX") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table DETALLE_KARDEX add PARTIDA varchar(30)"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Runs two statements in one batch. First, every detail row whose idkardex is NULL gets the
    ''' idkardex of the header sharing its codigo_empresa, codigo_almacen and codigo_guia_almacen.
    ''' Then the column is made NOT NULL. There is no existence check, so each call repeats both
    ''' steps; on a second run no rows are NULL and the update changes nothing.
    ''' </summary>
    Public Shared Function actualiza_kardex() As Boolean
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = ""
        ' The correlated subquery must yield at most one header per detail row; if two headers
        ' share the three codes, SQL Server raises an error and the update does not apply. A
        ' detail row with no matching header keeps NULL, and the following ALTER COLUMN then fails
        ' because NOT NULL cannot be applied.
        v_sql = v_sql + ";update detalle_kardex set idkardex=(select idkardex from cabecera_kardex where codigo_empresa=detalle_kardex.codigo_empresa and codigo_almacen=detalle_kardex.codigo_almacen and codigo_guia_almacen=detalle_kardex.codigo_guia_almacen) where idkardex is null "
        ' This must follow the update, because making the column NOT NULL fails as long as any row
        ' still holds NULL.
        v_sql = v_sql + ";ALTER TABLE detalle_kardex ALTER COLUMN idkardex int not NULL "

        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            ' The affected-row count is ignored; reaching the Return means both statements
            ' completed without error.
            v_db.ExecuteNonQuery(v_cmd)
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates ALMACENES_SALDOS, which holds a stock quantity and two timestamps per product,
    ''' warehouse and company, when Existe_Tabla reports it absent.
    ''' </summary>
    Public Shared Function Tabla_Add_Almacenes_Saldos() As Boolean
        If Existe_Tabla("ALMACENES_SALDOS") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        ' The batch creates the table with a nonclustered composite key on CODIGO_PRODUCTO,
        ' IDALMACEN and IDEMPRESA, allowing one row per product in each warehouse of each company.
        ' It then adds foreign key R_232 to PRODUCTOS and R_233 to ALMACENES on (IDALMACEN,
        ' IDEMPRESA), so those tables and their keys must already exist. The statements run
        ' without a transaction: if a foreign key fails, the table stays created, and the next
        ' call's Existe_Tabla check skips the whole batch.
        v_sql = "CREATE TABLE [ALMACENES_SALDOS](" &
                        " [CODIGO_PRODUCTO] [varchar](20) NOT NULL," &
                        "[IDALMACEN] [int] NOT NULL," &
                        "[IDEMPRESA] [int] NOT NULL," &
                        "[STOCK_FECHA] [decimal](18, 4) NULL," &
                        "[FECHA_ULTIMO_MOVIMIENTO] [datetime] NULL," &
                        "[FECHA_ULTIMO_RECALCULO] [datetime] NULL," &
            "CONSTRAINT [XPKALMACENES_SALDOS] PRIMARY KEY NONCLUSTERED " &
            "(" &
                   " [CODIGO_PRODUCTO] ASC,[IDALMACEN] ASC,[IDEMPRESA] ASC " &
            ") " &
            ") ON [PRIMARY] " &
            "ALTER TABLE [ALMACENES_SALDOS]  WITH CHECK ADD  CONSTRAINT [R_232] FOREIGN KEY([CODIGO_PRODUCTO]) " &
            "REFERENCES [PRODUCTOS]([CODIGO_PRODUCTO])" &
            " ALTER TABLE [ALMACENES_SALDOS] CHECK CONSTRAINT [R_232]" &
            " ALTER TABLE [ALMACENES_SALDOS]  WITH CHECK ADD  CONSTRAINT [R_233] FOREIGN KEY([IDALMACEN], [IDEMPRESA]) " &
            "REFERENCES [ALMACENES]([IDALMACEN], [IDEMPRESA])" &
            " ALTER TABLE [ALMACENES_SALDOS] CHECK CONSTRAINT [R_233]"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            ' CREATE TABLE and ALTER TABLE report -1 here, so success yields True through the i <>
            ' 0 test.
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA as a nullable int to M_CAJABANCO. The same column is added to several other
    ''' tables below, each guarded by its own existence check.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_CajaBanco() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_CAJABANCO") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table M_CAJABANCO add IDAUDITORIA int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_NoIGV_Cabecera_Provision() As Boolean
        If Existe_Campo("FLAG_NOIGV", "CABECERA_PROVISION") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        ' The new column is nullable and the statement has no WITH VALUES clause, so SQL Server
        ' applies the 'N' default only to rows inserted later without a value. Existing provision
        ' headers are left NULL.
        v_sql = "alter table CABECERA_PROVISION add FLAG_NOIGV char(1) default 'N'"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds IDAUDITORIA to proyectos. It is the first of three proyectos columns, each handled by
    ''' its own call, so a database missing all three needs three calls.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Proyectos() As Boolean
        If Existe_Campo("IDAUDITORIA", "proyectos") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table proyectos add IDAUDITORIA int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' IDEMPRESA on proyectos is a nullable int, so existing projects hold NULL in it after the
    ''' change.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Proyectos() As Boolean
        If Existe_Campo("IDEMPRESA", "proyectos") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table proyectos add IDEMPRESA int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CODIGO_ESTADO is fixed-length char(2), so a one-character code is stored padded with a
    ''' trailing space; for example, 'A' becomes 'A '.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_Proyectos() As Boolean
        If Existe_Campo("CODIGO_ESTADO", "proyectos") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table proyectos add CODIGO_ESTADO char(2)"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds IDEMPRESA to PRODUCTOS as a nullable int. The ALMACENES_SALDOS foreign key R_232 refers
    ''' only to CODIGO_PRODUCTO, so it does not involve this column.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Productos() As Boolean
        If Existe_Campo("IDEMPRESA", "PRODUCTOS") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table PRODUCTOS add IDEMPRESA int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Audit column for M_MARCAS, the same nullable int as the other IDAUDITORIA additions.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Marcas() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_MARCAS") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table M_MARCAS add IDAUDITORIA int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDAUDITORIA for M_FAMILIA_CATEGORIAS. ABREVIADO on the same table is added by a separate
    ''' function further down, and the two do not depend on each other.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Familia_Categorias() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_FAMILIA_CATEGORIAS") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table M_FAMILIA_CATEGORIAS add IDAUDITORIA int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Nullable int IDAUDITORIA on M_FAMILIA_LINEAS.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Familia_Lineas() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_FAMILIA_LINEAS") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table M_FAMILIA_LINEAS add IDAUDITORIA int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Nullable int IDAUDITORIA on M_FAMILIA_SUBLINEAS, completing the categorias, lineas and
    ''' sublineas set.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Familia_SubLineas() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_FAMILIA_SUBLINEAS") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table M_FAMILIA_SUBLINEAS add IDAUDITORIA int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Abreviado_M_Familia_Categorias() As Boolean
        If Existe_Campo("ABREVIADO", "M_FAMILIA_CATEGORIAS") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        ' varchar(30) stores up to 30 characters without padding, unlike the char(1) and char(2)
        ' columns in this class.
        v_sql = "alter table M_FAMILIA_CATEGORIAS add ABREVIADO varchar(30)"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Nullable int IDAUDITORIA on M_FORMA_PAGOVENTA.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Forma_PagoVenta() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_FORMA_PAGOVENTA") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table M_FORMA_PAGOVENTA add IDAUDITORIA int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds CODIGO_MOVIMIENTO_CAJA to MOVIMIENTO_DOCUMENTO_SEPARACION as a plain int. No foreign
    ''' key is declared, so the database does not check that the value matches any row.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Movimiento_Caja_Movimiento_Documento_Separacion() As Boolean
        If Existe_Campo("CODIGO_MOVIMIENTO_CAJA", "MOVIMIENTO_DOCUMENTO_SEPARACION") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table MOVIMIENTO_DOCUMENTO_SEPARACION add CODIGO_MOVIMIENTO_CAJA int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Like the previous column, CODIGO_MOVIMIENTO_SEP is a nullable int with no foreign key.
    ''' Neither addition depends on the other, so they can run in either order.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Movimiento_Sep_Cabecera_Documento_Caja() As Boolean
        If Existe_Campo("CODIGO_MOVIMIENTO_SEP", "CABECERA_DOCUMENTO_CAJA") > 0 Then
            Return True
        End If
        Dim v_cmd As System.Data.Common.DbCommand
        Dim v_sql As String
        Dim v_db As SqlDatabase
        v_sql = "alter table CABECERA_DOCUMENTO_CAJA add CODIGO_MOVIMIENTO_SEP int"
        v_db = New SqlDatabase(General.Conexion())
        v_cmd = v_db.GetSqlStringCommand(v_sql)
        Try
            v_cmd.CommandTimeout = 100000000
            Dim i As Int32 = v_db.ExecuteNonQuery(v_cmd)
            Dim v_bool As Boolean
            If i <> 0 Then
                v_bool = True
            Else
                v_bool = False
            End If
            Return v_bool
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
