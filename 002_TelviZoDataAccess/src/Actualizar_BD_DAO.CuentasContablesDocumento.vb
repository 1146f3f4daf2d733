' Upgrades an existing SQL Server schema in place by adding tables and columns only when they are
' absent, so the whole set can be rerun against a database at any stage. Every function follows
' the same path: it asks Existe_Tabla or Existe_Campo whether the object exists and returns True
' at once if so. Otherwise it builds a fixed DDL string, opens a SqlDatabase on the connection
' string from General.Conexion() and runs the string with ExecuteNonQuery. The functions share no
' state apart from the database itself, but their order matters. A table must exist before columns
' are added to it, and the tables named by a new foreign key must already exist. Failures reach
' the caller as a new Exception that carries only the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Imports TelviZo.BusinessEntities
Partial Public Class Actualizar_BD_DAO


#Region "TABLAS"
    ''' <summary>
    ''' Creates a link table with a three-column clustered key, so an IDCUENTAAUTO value can pair
    ''' with many (CUENTA, IDPLANCONTABLE) pairs but each triple appears only once. It must run
    ''' before the two Campo_Add_*_Plan_Contable_Cuenta_Automatica functions, which alter this
    ''' table.
    ''' </summary>
    Public Shared Function Tabla_Add_Plan_Contable_Cuenta_Automatica() As Boolean
        ' Existe_Tabla's result is treated as a count. Any value above zero means the table is
        ' already there, and the function reports success without touching the schema, which makes
        ' repeated runs harmless.
        If Existe_Tabla("PLAN_CONTABLE_CUENTA_AUTOMATICA") > 0 Then
            Return True
        End If
        Dim stCommand As String
        ' The string is one batch: CREATE TABLE, then for each foreign key an ALTER ... WITH CHECK
        ' ADD followed by CHECK CONSTRAINT, which enables the constraint. R_405 needs
        ' CUENTA_AUTOMATICA, and R_406 needs PLAN_CONTABLE with a key on (CUENTA, IDPLANCONTABLE);
        ' if either is missing, the batch raises an error.
        stCommand = "CREATE TABLE [PLAN_CONTABLE_CUENTA_AUTOMATICA]( [IDCUENTAAUTO] [int] NOT NULL,[CUENTA] [varchar](20) NOT NULL,[IDPLANCONTABLE] [int] NOT NULL,CONSTRAINT [XPKPLAN_CONTABLE_CUENTA_AUTOMATICA] PRIMARY KEY CLUSTERED ( [IDCUENTAAUTO] ASC,[CUENTA] ASC,[IDPLANCONTABLE] ASC ) ) ON [PRIMARY] ALTER TABLE [PLAN_CONTABLE_CUENTA_AUTOMATICA]  WITH CHECK ADD  CONSTRAINT [R_405] FOREIGN KEY([IDCUENTAAUTO]) REFERENCES [CUENTA_AUTOMATICA]([IDCUENTAAUTO]) ALTER TABLE [PLAN_CONTABLE_CUENTA_AUTOMATICA] CHECK CONSTRAINT [R_405] ALTER TABLE [PLAN_CONTABLE_CUENTA_AUTOMATICA]  WITH CHECK ADD  CONSTRAINT [R_406] FOREIGN KEY([CUENTA], [IDPLANCONTABLE]) REFERENCES [PLAN_CONTABLE]([CUENTA], [IDPLANCONTABLE]) ALTER TABLE [PLAN_CONTABLE_CUENTA_AUTOMATICA] CHECK CONSTRAINT [R_406]"
        ' A new SqlDatabase is built on each call, so each function runs against whatever
        ' connection string General.Conexion() returns at that moment.
        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            ' CommandTimeout is in seconds, and 100000000 / 86400 is about 1157 days, so in
            ' practice the DDL is never cut off by a client timeout, even on a large or locked
            ' table.
            dbCommand.CommandTimeout = 100000000
            ' For DDL statements, ADO.NET's ExecuteNonQuery returns -1 rather than a row count, so
            ' a successful run gives -1 <> 0 = True. False would only come from a return of
            ' exactly 0.
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            ' The error is rethrown as a plain Exception with the same message, so a caller can no
            ' longer catch a SqlException by type or read its error number.
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "CAMPOS"
    ''' <summary>
    ''' Adds IDVOUCHER as a nullable int because no NOT NULL or default is given, so existing rows
    ''' get NULL. Existe_Campo takes the column name first and the table name second.
    ''' </summary>
    Public Shared Function Campo_Add_IdVoucher_Cabecera_Documento() As Boolean
        If Existe_Campo("IDVOUCHER", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table CABECERA_DOCUMENTO add IDVOUCHER int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern as the IDVOUCHER column: a nullable int IDKARDEX on
    ''' CABECERA_DOCUMENTO, with existing rows left NULL.
    ''' </summary>
    Public Shared Function Campo_Add_IdKardex_Cabecera_Documento() As Boolean
        If Existe_Campo("IDKARDEX", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table CABECERA_DOCUMENTO add IDKARDEX int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds IDTRANSACCION to CABECERA_VOUCHER. The same column name goes to CABECERA_KARDEX in the
    ''' next function, and each has its own existence check, so one can be added while the other is
    ''' skipped.
    ''' </summary>
    Public Shared Function Campo_Add_IdTransaccion_Cabecera_Voucher() As Boolean
        If Existe_Campo("IDTRANSACCION", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table CABECERA_VOUCHER add IDTRANSACCION int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Mirrors the CABECERA_VOUCHER change for CABECERA_KARDEX. The column is a plain int with no
    ''' foreign key, so nothing ties its values to another table.
    ''' </summary>
    Public Shared Function Campo_Add_IdTransaccion_Cabecera_Kardex() As Boolean
        If Existe_Campo("IDTRANSACCION", "CABECERA_KARDEX") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table CABECERA_KARDEX add IDTRANSACCION int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' CUENTA is varchar(20), the same width as CUENTA in PLAN_CONTABLE_CUENTA_AUTOMATICA. No
    ''' foreign key is declared here, so the values are not checked against any table.
    ''' </summary>
    Public Shared Function Campo_Add_Cuenta_Detalle_Documento() As Boolean
        If Existe_Campo("CUENTA", "DETALLE_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table DETALLE_DOCUMENTO add CUENTA varchar(20)"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' PARTIDA is varchar(30), so any value written to it must fit in 30 characters.
    ''' </summary>
    Public Shared Function Campo_Add_Partida_Detalle_Documento() As Boolean
        If Existe_Campo("PARTIDA", "DETALLE_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table DETALLE_DOCUMENTO add PARTIDA varchar(30)"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CODIGO_CONCEPTO is an int, unlike the varchar CUENTA and PARTIDA columns added to the same
    ''' DETALLE_DOCUMENTO table just above.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Concepto_Detalle_Documento() As Boolean
        If Existe_Campo("CODIGO_CONCEPTO", "DETALLE_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table DETALLE_DOCUMENTO add CODIGO_CONCEPTO int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' NUMERO_ESTABLECIMIENTO is stored as an int, so leading zeros are not kept: "001" is stored
    ''' as 1.
    ''' </summary>
    Public Shared Function Campo_Add_Numero_Establecimiento_Cabecera_Documento() As Boolean
        If Existe_Campo("NUMERO_ESTABLECIMIENTO", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table CABECERA_DOCUMENTO add NUMERO_ESTABLECIMIENTO int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' NUMERO_PUNTO_EMISION is also an int. It and NUMERO_ESTABLECIMIENTO are added by two separate
    ''' calls, so a failure between them can leave only the first column in place.
    ''' </summary>
    Public Shared Function Campo_Add_Numero_Punto_Emision_Cabecera_Documento() As Boolean
        If Existe_Campo("NUMERO_PUNTO_EMISION", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table CABECERA_DOCUMENTO add NUMERO_PUNTO_EMISION int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDVENDEDOR is a nullable int with no foreign key, so the column accepts any integer.
    ''' </summary>
    Public Shared Function Campo_Add_IdVendedor_Cabecera_Documento() As Boolean
        If Existe_Campo("IDVENDEDOR", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table CABECERA_DOCUMENTO add IDVENDEDOR int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds a nullable int IDPROYECTO to CABECERA_DOCUMENTO, behind the same skip-if-present check.
    ''' </summary>
    Public Shared Function Campo_Add_IdProyecto_Cabecera_Documento() As Boolean
        If Existe_Campo("IDPROYECTO", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table CABECERA_DOCUMENTO add IDPROYECTO int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' AUTORIZACION is varchar(30) rather than numeric, so its values keep leading zeros and may
    ''' contain non-digit characters.
    ''' </summary>
    Public Shared Function Campo_Add_Autorizacion_Cabecera_Documento() As Boolean
        If Existe_Campo("AUTORIZACION", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table CABECERA_DOCUMENTO add AUTORIZACION varchar(30)"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' PLAN_CONTABLE_CUENTA_AUTOMATICA must exist before this call, so
    ''' Tabla_Add_Plan_Contable_Cuenta_Automatica has to run first. Unlike in
    ''' SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO, no foreign key to AUDITORIA_TABLA is added for this
    ''' column.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Plan_Contable_Cuenta_Automatica() As Boolean
        If Existe_Campo("IDAUDITORIA", "PLAN_CONTABLE_CUENTA_AUTOMATICA") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table PLAN_CONTABLE_CUENTA_AUTOMATICA add IDAUDITORIA int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' CODIGO_ESTADO is char(2), which pads shorter values with spaces: 'A' is stored as 'A '.
    ''' Comparisons that trim or pad alike still match.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_Plan_Contable_Cuenta_Automatica() As Boolean
        If Existe_Campo("CODIGO_ESTADO", "PLAN_CONTABLE_CUENTA_AUTOMATICA") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table PLAN_CONTABLE_CUENTA_AUTOMATICA add CODIGO_ESTADO char(2)"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_ESTADO to M_CUENTABANCO, the table that the R_302 foreign key of
    ''' M_CUENTABANCO_CUENTA points at.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_M_CuentaBanco() As Boolean
        If Existe_Campo("CODIGO_ESTADO", "M_CUENTABANCO") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table M_CUENTABANCO add CODIGO_ESTADO char(2)"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a table although it sits among the column functions. Its key is bank code, company,
    ''' bank account and plan id, so each bank account has at most one row per IDPLANCONTABLE,
    ''' holding CUENTA and CUENTA_ME.
    ''' </summary>
    Public Shared Function Tabla_Add_M_CuentaBanco_Cuenta() As Boolean
        If Existe_Tabla("M_CUENTABANCO_CUENTA") > 0 Then
            Return True
        End If
        Dim stCommand As String
        ' CUENTA_BANCO and CUENTA use the user-defined types CODIGO3 and CUENTA_CONTABLE, which
        ' must already be defined in the database. R_302 needs M_CUENTABANCO keyed on
        ' (CODIGO_BANCO, IDEMPRESA, CUENTA_BANCO), and R_303 needs PLAN_CONTABLE_CABECERA.
        stCommand = "CREATE TABLE [M_CUENTABANCO_CUENTA]( [CODIGO_BANCO] [char](3) NOT NULL,[IDEMPRESA] [int] NOT NULL,[CUENTA_BANCO] [CODIGO3] NOT NULL,[IDPLANCONTABLE] [int] NOT NULL,[CUENTA] [CUENTA_CONTABLE] NULL,[CUENTA_ME] [varchar](15) NULL,CONSTRAINT [XPKM_CUENTABANCO_CUENTA] PRIMARY KEY CLUSTERED ( [CODIGO_BANCO] ASC,[IDEMPRESA] ASC,[CUENTA_BANCO] ASC,[IDPLANCONTABLE] ASC ) ) ON [PRIMARY] ALTER TABLE [M_CUENTABANCO_CUENTA]  WITH CHECK ADD  CONSTRAINT [R_302] FOREIGN KEY([CODIGO_BANCO], [IDEMPRESA], [CUENTA_BANCO]) REFERENCES [M_CUENTABANCO]([CODIGO_BANCO], [IDEMPRESA], [CUENTA_BANCO]) ALTER TABLE [M_CUENTABANCO_CUENTA] CHECK CONSTRAINT [R_302] ALTER TABLE [M_CUENTABANCO_CUENTA]  WITH CHECK ADD  CONSTRAINT [R_303] FOREIGN KEY([IDPLANCONTABLE]) REFERENCES [PLAN_CONTABLE_CABECERA]([IDPLANCONTABLE]) ALTER TABLE [M_CUENTABANCO_CUENTA] CHECK CONSTRAINT [R_303]"
        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Alters M_CUENTABANCO_CUENTA, so Tabla_Add_M_CuentaBanco_Cuenta must have run first. The new
    ''' column is nullable and has no foreign key to M_ESTADOS.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_M_CuentaBanco_Cuenta() As Boolean
        If Existe_Campo("CODIGO_ESTADO", "M_CUENTABANCO_CUENTA") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table M_CUENTABANCO_CUENTA add CODIGO_ESTADO char(2)"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds a nullable int IDAUDITORIA. It is checked and added independently of CODIGO_ESTADO on
    ''' the same table, so the two calls work in either order.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_CuentaBanco_Cuenta() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_CUENTABANCO_CUENTA") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table M_CUENTABANCO_CUENTA add IDAUDITORIA int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds the same char(2) CODIGO_ESTADO column to M_PARTIDAS_CONTABLE, and existing rows hold
    ''' NULL in it.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_M_Partidas_Contable() As Boolean
        If Existe_Campo("CODIGO_ESTADO", "M_PARTIDAS_CONTABLE") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table M_PARTIDAS_CONTABLE add CODIGO_ESTADO char(2)"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDAUDITORIA for M_PARTIDAS_CONTABLE is added as a plain int with no reference to
    ''' AUDITORIA_TABLA.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Partidas_Contable() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_PARTIDAS_CONTABLE") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table M_PARTIDAS_CONTABLE add IDAUDITORIA int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' MOVIMIENTO is an int on CABECERA_VOUCHER. It shares the table with IDTRANSACCION, but each
    ''' column is checked and added on its own.
    ''' </summary>
    Public Shared Function Campo_Add_Movimiento_Cabecera_Voucher() As Boolean
        If Existe_Campo("MOVIMIENTO", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table CABECERA_VOUCHER add MOVIMIENTO int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' IDVOUCHER on MOVIMIENTO_CUENTA_BANCO is a nullable int, the same type as the IDVOUCHER
    ''' column added to CABECERA_DOCUMENTO. No foreign key links the two.
    ''' </summary>
    Public Shared Function Campo_Add_IdVoucher_Movimiento_Cuenta_Banco() As Boolean
        If Existe_Campo("IDVOUCHER", "MOVIMIENTO_CUENTA_BANCO") > 0 Then
            Return True
        End If
        Dim stCommand As String
        stCommand = "alter table MOVIMIENTO_CUENTA_BANCO add IDVOUCHER int"

        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a table keyed only by CODIGO_DETRACCION, so each code appears at most once.
    ''' </summary>
    Public Shared Function Tabla_Add_Sunat_Detracciones_Tipo_Bien_Servicio() As Boolean
        If Existe_Tabla("SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO") > 0 Then
            Return True
        End If
        Dim stCommand As String
        ' PORCENTAJE is decimal(6,2), with at most four digits before the point and two after:
        ' 9999.99 fits, and 12.345 is stored as 12.35. The FLAG columns use a user-defined type
        ' that must already exist, and because they are NOT NULL, every insert must supply them.
        ' R_418 and R_419 require M_ESTADOS and AUDITORIA_TABLA to exist.
        stCommand = "CREATE TABLE [SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO]( [CODIGO_DETRACCION] [varchar](20) NOT NULL,[DESCRIPCION] [varchar](100) NULL,[PORCENTAJE] [decimal](6, 2) NULL,[FLAG_EDITAR_PORCENTAJE] [FLAG] NOT NULL,[FLAG_EDITAR_IMPORTE] [FLAG] NOT NULL,[CODIGO_ESTADO] [char](2) NULL,[IDAUDITORIA] [int] NULL,CONSTRAINT [XPKSUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO] PRIMARY KEY CLUSTERED ( [CODIGO_DETRACCION] ASC ) ) ON [PRIMARY] ALTER TABLE [SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO]  WITH CHECK ADD  CONSTRAINT [R_418] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO] CHECK CONSTRAINT [R_418] ALTER TABLE [SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO]  WITH CHECK ADD  CONSTRAINT [R_419] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO] CHECK CONSTRAINT [R_419]"
        Dim db As Database = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(stCommand)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
