' Brings the SQL Server schema up to date by adding columns to existing tables and creating two
' tables, each only when it is missing. Every function takes the same path: a check through
' Existe_Campo or Existe_Tabla, then, if that check does not return a positive value, one DDL text
' sent through a new SqlDatabase on General.Conexion. The functions share no state beyond that
' connection string. Some depend on objects made elsewhere: the two column additions on
' M_CUENTABANCO_CUENTA need Tabla_Add_M_CuentaBanco_Cuenta to run first, and each CREATE TABLE
' needs its referenced tables and user-defined types to exist already.
Imports System.Data.Sql
Imports System.Data.SqlClient

Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities


Partial Public Class EntityMapper

#Region "Base de Datos"



    ''' <summary>
    ''' Adds CUENTA as varchar(20) to DETALLE_DOCUMENTO. The statement gives no default and no NOT
    ''' NULL, so rows that already exist hold NULL in the new column.
    ''' </summary>
    Public Shared Function Campo_Add_Cuenta_Detalle_Documento() As Boolean

        ' A positive result from Existe_Campo counts as "column present", and zero or less falls
        ' through to the ALTER. Every function here passes the column name first and the table
        ' name second.
        If Existe_Campo("CUENTA", "DETALLE_DOCUMENTO") > 0 Then

            ' This is the same result a successful ALTER gives, so a caller cannot tell whether
            ' the column already existed or was just added.
            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table DETALLE_DOCUMENTO add CUENTA varchar(20)"
            ' A fresh SqlDatabase is built on each call, so no connection or command is kept
            ' between calls.
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                ' CommandTimeout is in seconds. This large value keeps the client from cancelling
                ' a long-running ALTER.
                cmd.CommandTimeout = 100000000
                ' VB narrows the Integer from ExecuteNonQuery to Boolean, so any nonzero value
                ' becomes True and only 0 becomes False. For DDL, SQL Server reports -1 rows
                ' affected, so a successful ALTER gives CBool(-1) = True.
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                ' The caller gets a plain Exception that carries only the message text. The
                ' original exception type, such as SqlException with its error number, is not
                ' passed on.
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function


    ''' <summary>
    ''' Follows the same pattern, with PARTIDA as varchar(30) on DETALLE_DOCUMENTO.
    ''' </summary>
    Public Shared Function Campo_Add_Partida_Detalle_Documento() As Boolean

        If Existe_Campo("PARTIDA", "DETALLE_DOCUMENTO") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table DETALLE_DOCUMENTO add PARTIDA varchar(30)"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function


    ''' <summary>
    ''' CODIGO_CONCEPTO is a nullable int, so rows that predate it read as DBNull rather than 0.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Concepto_Detalle_Documento() As Boolean

        If Existe_Campo("CODIGO_CONCEPTO", "DETALLE_DOCUMENTO") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table DETALLE_DOCUMENTO add CODIGO_CONCEPTO int"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function


    ''' <summary>
    ''' NUMERO_ESTABLECIMIENTO and, in the next function, NUMERO_PUNTO_EMISION each have their own
    ''' existence check. Calling one never adds the other.
    ''' </summary>
    Public Shared Function Campo_Add_Numero_Establecimiento_Cabecera_Documento() As Boolean

        If Existe_Campo("NUMERO_ESTABLECIMIENTO", "CABECERA_DOCUMENTO") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table CABECERA_DOCUMENTO add NUMERO_ESTABLECIMIENTO int"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    Public Shared Function Campo_Add_Numero_Punto_Emision_Cabecera_Documento() As Boolean

        If Existe_Campo("NUMERO_PUNTO_EMISION", "CABECERA_DOCUMENTO") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table CABECERA_DOCUMENTO add NUMERO_PUNTO_EMISION int"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' IDVENDEDOR, and IDPROYECTO below, are plain int columns with no foreign key. The database
    ''' does not check their values against any other table.
    ''' </summary>
    Public Shared Function Campo_Add_IdVendedor_Cabecera_Documento() As Boolean

        If Existe_Campo("IDVENDEDOR", "CABECERA_DOCUMENTO") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table CABECERA_DOCUMENTO add IDVENDEDOR int"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    Public Shared Function Campo_Add_IdProyecto_Cabecera_Documento() As Boolean

        If Existe_Campo("IDPROYECTO", "CABECERA_DOCUMENTO") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table CABECERA_DOCUMENTO add IDPROYECTO int"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function


    ''' <summary>
    ''' AUTORIZACION is varchar(30), so the server rejects a longer value on insert or update.
    ''' </summary>
    Public Shared Function Campo_Add_Autorizacion_Cabecera_Documento() As Boolean

        If Existe_Campo("AUTORIZACION", "CABECERA_DOCUMENTO") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table CABECERA_DOCUMENTO add AUTORIZACION varchar(30)"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function



    ''' <summary>
    ''' IDAUDITORIA is added here with no constraint. In contrast, the SUNAT table created further
    ''' down ties its IDAUDITORIA to AUDITORIA_TABLA through R_419.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Plan_Contable_Cuenta_Automatica() As Boolean

        If Existe_Campo("IDAUDITORIA", "PLAN_CONTABLE_CUENTA_AUTOMATICA") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table PLAN_CONTABLE_CUENTA_AUTOMATICA add IDAUDITORIA int"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function


    ''' <summary>
    ''' CODIGO_ESTADO is char(2) here and on each table below. That is the type R_418 requires when
    ''' it links to M_ESTADOS, but these ALTERs add no such link.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_Plan_Contable_Cuenta_Automatica() As Boolean

        If Existe_Campo("CODIGO_ESTADO", "PLAN_CONTABLE_CUENTA_AUTOMATICA") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table PLAN_CONTABLE_CUENTA_AUTOMATICA add CODIGO_ESTADO char(2)"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function


    ''' <summary>
    ''' M_CUENTABANCO is the parent that R_302 in M_CUENTABANCO_CUENTA points to. Adding a column
    ''' here leaves that key unchanged.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_M_CuentaBanco() As Boolean

        If Existe_Campo("CODIGO_ESTADO", "M_CUENTABANCO") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table M_CUENTABANCO add CODIGO_ESTADO char(2)"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Creates M_CUENTABANCO_CUENTA. Its clustered primary key on CODIGO_BANCO, IDEMPRESA,
    ''' CUENTA_BANCO and IDPLANCONTABLE allows at most one CUENTA/CUENTA_ME row per combination.
    ''' </summary>
    Public Shared Function Tabla_Add_M_CuentaBanco_Cuenta() As Boolean

        ' The check is by table name only. A table that exists with a different shape is left as
        ' it is.
        If Existe_Tabla("M_CUENTABANCO_CUENTA") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            ' The batch holds CREATE TABLE, then R_302 to M_CUENTABANCO and R_303 to
            ' PLAN_CONTABLE_CABECERA. The statements are separated only by spaces, which T-SQL
            ' accepts. The types CODIGO3 and CUENTA_CONTABLE must exist, as must both referenced
            ' tables with keys on the listed columns. Nothing wraps the batch in a transaction. If
            ' a constraint fails after the CREATE succeeds, the table remains, and later calls
            ' skip the whole batch because Existe_Tabla finds it.
            Dim comando As String = "CREATE TABLE [M_CUENTABANCO_CUENTA]( " &
"[CODIGO_BANCO] [char](3) NOT NULL," &
"[IDEMPRESA] [int] NOT NULL," &
"[CUENTA_BANCO] [CODIGO3] NOT NULL," &
"[IDPLANCONTABLE] [int] NOT NULL," &
"[CUENTA] [CUENTA_CONTABLE] NULL," &
"[CUENTA_ME] [varchar](15) NULL," &
"CONSTRAINT [XPKM_CUENTABANCO_CUENTA] PRIMARY KEY CLUSTERED " &
"( " &
"[CODIGO_BANCO] ASC," &
"[IDEMPRESA] ASC," &
"[CUENTA_BANCO] ASC," &
"[IDPLANCONTABLE] ASC " &
") " &
") ON [PRIMARY] " &
"ALTER TABLE [M_CUENTABANCO_CUENTA]  WITH CHECK ADD  CONSTRAINT [R_302] FOREIGN KEY([CODIGO_BANCO], [IDEMPRESA], [CUENTA_BANCO]) " &
"REFERENCES [M_CUENTABANCO]([CODIGO_BANCO], [IDEMPRESA], [CUENTA_BANCO]) " &
"ALTER TABLE [M_CUENTABANCO_CUENTA] CHECK CONSTRAINT [R_302] " &
"ALTER TABLE [M_CUENTABANCO_CUENTA]  WITH CHECK ADD  CONSTRAINT [R_303] FOREIGN KEY([IDPLANCONTABLE]) " &
"REFERENCES [PLAN_CONTABLE_CABECERA]([IDPLANCONTABLE]) " &
"ALTER TABLE [M_CUENTABANCO_CUENTA] CHECK CONSTRAINT [R_303]"


            ' Uses the same connection, timeout, Boolean conversion and error rethrow as the
            ' column functions.
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function


    ''' <summary>
    ''' This ALTER can only succeed once Tabla_Add_M_CuentaBanco_Cuenta has created the table, so
    ''' that function has to be called first. The IDAUDITORIA addition below has the same
    ''' dependency.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_M_CuentaBanco_Cuenta() As Boolean

        If Existe_Campo("CODIGO_ESTADO", "M_CUENTABANCO_CUENTA") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table M_CUENTABANCO_CUENTA add CODIGO_ESTADO char(2)"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    Public Shared Function Campo_Add_IdAuditoria_M_CuentaBanco_Cuenta() As Boolean

        If Existe_Campo("IDAUDITORIA", "M_CUENTABANCO_CUENTA") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table M_CUENTABANCO_CUENTA add IDAUDITORIA int"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' CODIGO_ESTADO here and IDAUDITORIA in the next function go onto M_PARTIDAS_CONTABLE as
    ''' nullable columns without constraints.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_M_Partidas_Contable() As Boolean

        If Existe_Campo("CODIGO_ESTADO", "M_PARTIDAS_CONTABLE") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table M_PARTIDAS_CONTABLE add CODIGO_ESTADO char(2)"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    Public Shared Function Campo_Add_IdAuditoria_M_Partidas_Contable() As Boolean

        If Existe_Campo("IDAUDITORIA", "M_PARTIDAS_CONTABLE") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table M_PARTIDAS_CONTABLE add IDAUDITORIA int"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' MOVIMIENTO on CABECERA_VOUCHER and IDVOUCHER on MOVIMIENTO_CUENTA_BANCO are both int
    ''' columns. The database enforces no link between them.
    ''' </summary>
    Public Shared Function Campo_Add_Movimiento_Cabecera_Voucher() As Boolean

        If Existe_Campo("MOVIMIENTO", "CABECERA_VOUCHER") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table CABECERA_VOUCHER add MOVIMIENTO int"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    Public Shared Function Campo_Add_IdVoucher_Movimiento_Cuenta_Banco() As Boolean

        If Existe_Campo("IDVOUCHER", "MOVIMIENTO_CUENTA_BANCO") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table MOVIMIENTO_CUENTA_BANCO add IDVOUCHER int"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function


    ''' <summary>
    ''' Creates SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO, keyed on CODIGO_DETRACCION varchar(20). The
    ''' next two functions add a column of that same type to CABECERA_PROVISION and
    ''' DOCUMENTOS_RECEPCION_CABECERA.
    ''' </summary>
    Public Shared Function Tabla_Add_Sunat_Detracciones_Tipo_Bien_Servicio() As Boolean

        If Existe_Tabla("SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            ' PORCENTAJE is decimal(6, 2), which holds at most 9999.99, so a value such as 12.5 is
            ' stored as 12.50. Both FLAG columns use the user-defined FLAG type and are NOT NULL
            ' with no default, so every insert must supply them. R_418 and R_419 need M_ESTADOS
            ' and AUDITORIA_TABLA to exist first. As with the other batch, a failure after the
            ' CREATE leaves a table that later calls skip.
            Dim comando As String = "CREATE TABLE [SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO]( " &
"[CODIGO_DETRACCION] [varchar](20) NOT NULL," &
"[DESCRIPCION] [varchar](100) NULL," &
"[PORCENTAJE] [decimal](6, 2) NULL," &
"[FLAG_EDITAR_PORCENTAJE] [FLAG] NOT NULL," &
"[FLAG_EDITAR_IMPORTE] [FLAG] NOT NULL," &
"[CODIGO_ESTADO] [char](2) NULL," &
"[IDAUDITORIA] [int] NULL," &
"CONSTRAINT [XPKSUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO] PRIMARY KEY CLUSTERED " &
"( " &
"[CODIGO_DETRACCION] ASC " &
") " &
") ON [PRIMARY] " &
"ALTER TABLE [SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO]  WITH CHECK ADD  CONSTRAINT [R_418] FOREIGN KEY([CODIGO_ESTADO]) " &
"REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " &
"ALTER TABLE [SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO] CHECK CONSTRAINT [R_418] " &
"ALTER TABLE [SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO]  WITH CHECK ADD  CONSTRAINT [R_419] FOREIGN KEY([IDAUDITORIA]) " &
"REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " &
"ALTER TABLE [SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO] CHECK CONSTRAINT [R_419]"


            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' This column gets no foreign key to the SUNAT table, so stored codes are not checked against
    ''' it by the database. The same holds for the next function.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Detraccion_Cabecera_Provision() As Boolean

        If Existe_Campo("CODIGO_DETRACCION", "CABECERA_PROVISION") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table CABECERA_PROVISION add CODIGO_DETRACCION varchar(20)"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function


    Public Shared Function Campo_Add_Codigo_Detraccion_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("CODIGO_DETRACCION", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table DOCUMENTOS_RECEPCION_CABECERA add CODIGO_DETRACCION varchar(20)"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function


    ''' <summary>
    ''' CODIGO_TRANSFERENCIA on CABECERA_VOUCHER pairs with IDVOUCHER on TRANSFERENCIA_BANCO below.
    ''' Neither column gets a constraint.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Transferencia_Cabecera_Voucher() As Boolean

        If Existe_Campo("CODIGO_TRANSFERENCIA", "CABECERA_VOUCHER") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table CABECERA_VOUCHER add CODIGO_TRANSFERENCIA int"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function


    Public Shared Function Campo_Add_IdVoucher_Transferencia_Banco() As Boolean

        If Existe_Campo("IDVOUCHER", "TRANSFERENCIA_BANCO") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table TRANSFERENCIA_BANCO add IDVOUCHER int"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' FLAG_PAGO_MASIVO is a nullable char(1) rather than the FLAG type, so rows that existed
    ''' before the ALTER hold NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Pago_Masivo_M_CuentaBanco() As Boolean

        If Existe_Campo("FLAG_PAGO_MASIVO", "M_CUENTABANCO") > 0 Then

            Return True
        Else
            Dim cmd As DbCommand
            Dim db As SqlDatabase
            Dim comando As String = "alter table M_CUENTABANCO add FLAG_PAGO_MASIVO char(1)"
            db = New SqlDatabase(General.Conexion)
            cmd = db.GetSqlStringCommand(comando)

            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

#End Region


End Class
