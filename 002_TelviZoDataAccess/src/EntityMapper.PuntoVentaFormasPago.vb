' Brings an existing SQL Server database up to the schema the rest of the data layer expects, by
' adding columns to payment-method, point-of-sale parameter, cash-movement and auxiliary tables,
' and by creating two tables. Each shared function first asks Existe_Campo or Existe_Tabla whether
' the object is already there, and returns True at once if it is. Otherwise it builds one DDL
' string and runs it through an Enterprise Library SqlDatabase opened on General.Conexion. Running
' a function twice is harmless because of that check. The only order the code needs is that
' referenced tables and alias types exist before the CREATE TABLE batches run.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports SPM
Imports Newtonsoft.Json


Partial Public Class EntityMapper

    ''' <summary>
    ''' Adds FLAG_GIFT_CARD to M_FORMA_PAGOVENTA as a one-character flag whose default is 'N'. Its
    ''' sibling methods below follow the same check, build, execute and rethrow steps, differing
    ''' only in table, column and type.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Gift_Card_M_Forma_PagoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        ' A count above zero from Existe_Campo counts as the column being present, so the ALTER is
        ' skipped and True is returned without opening a connection. The check and the ALTER are
        ' separate round trips, so a column added in between makes the ALTER raise a
        ' duplicate-column error rather than return False.
        If Existe_Campo("FLAG_GIFT_CARD", "M_FORMA_PAGOVENTA") > 0 Then
            Return True
        End If
        ' The column is nullable and the default has no WITH VALUES, so SQL Server leaves rows
        ' that already exist at NULL. Only later INSERTs that omit the column get 'N', and readers
        ' must treat NULL and 'N' alike for old rows.
        cadena = "alter table M_FORMA_PAGOVENTA add FLAG_GIFT_CARD char(1) default 'N'"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            ' CommandTimeout is in seconds, so 100000000 is roughly 1157 days (100000000 / 86400).
            ' In practice a slow ALTER on a large table waits instead of timing out.
            l_comando.CommandTimeout = 100000000
            ' For DDL, SqlCommand.ExecuteNonQuery reports -1 rather than a row count, and -1 <> 0,
            ' so a successful ALTER returns True. A failed one reaches the caller as an exception,
            ' not as False.
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            ' Only the message text is carried into the new Exception, so callers get neither the
            ' SqlException type nor its error number or inner exception.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Columnas_Etiqueta_M_Parametro_PuntoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        ' Same existence test, here against M_PARAMETRO_PUNTOVENTA, the table that most of the
        ' following methods extend.
        If Existe_Campo("COLUMNAS_ETIQUETA", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' An INT defaulting to 1, not 0. New parameter rows inserted without this column get 1,
        ' while rows already present stay NULL after the ALTER.
        cadena = "alter table M_PARAMETRO_PUNTOVENTA add COLUMNAS_ETIQUETA INT default 1"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_Tarjeta_Debito_M_Forma_PagoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        ' Debit and credit card flags are added to M_FORMA_PAGOVENTA by two separate methods, each
        ' with its own check, so either may already exist without blocking the other.
        If Existe_Campo("FLAG_TARJETA_DEBITO", "M_FORMA_PAGOVENTA") > 0 Then
            Return True
        End If
        cadena = "alter table M_FORMA_PAGOVENTA add FLAG_TARJETA_DEBITO char(1) default 'N'"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_Tarjeta_Credito_M_Forma_PagoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        ' FLAG_TARJETA_CREDITO also exists as a column of M_PARAMETRO_PUNTOVENTA further down.
        ' This check is against M_FORMA_PAGOVENTA only, so the two are independent.
        If Existe_Campo("FLAG_TARJETA_CREDITO", "M_FORMA_PAGOVENTA") > 0 Then
            Return True
        End If
        cadena = "alter table M_FORMA_PAGOVENTA add FLAG_TARJETA_CREDITO char(1) default 'N'"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Cheque_Dias_M_Forma_PagoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        If Existe_Campo("CHEQUE_DIAS", "M_FORMA_PAGOVENTA") > 0 Then
            Return True
        End If
        ' CHEQUE_DIAS defaults to 0 for new rows. As with the flags, existing payment methods get
        ' NULL, not 0.
        cadena = "alter table M_FORMA_PAGOVENTA add CHEQUE_DIAS int default 0"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Tarjeta_Cuotas_Movimiento_Documento_Caja() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        ' TARJETA_CUOTAS is added both here and to MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL in the next
        ' method. Running only one of the two leaves the live and history tables with different
        ' column sets.
        If Existe_Campo("TARJETA_CUOTAS", "MOVIMIENTO_DOCUMENTO_CAJA") > 0 Then
            Return True
        End If
        cadena = "alter table MOVIMIENTO_DOCUMENTO_CAJA add TARJETA_CUOTAS int default 0"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Tarjeta_Cuotas_Movimiento_Documento_Caja_Historial() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        ' Checked on the history table on its own, so this succeeds whether or not the live table
        ' already has the column.
        If Existe_Campo("TARJETA_CUOTAS", "MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL") > 0 Then
            Return True
        End If
        cadena = "alter table MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL add TARJETA_CUOTAS int default 0"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_Cheque_M_Parametro_PuntoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        ' A separate FLAG_CHEQUE on the point-of-sale parameters, distinct from anything on
        ' M_FORMA_PAGOVENTA; its default is 'N'.
        If Existe_Campo("FLAG_CHEQUE", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        cadena = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_CHEQUE char(1) default 'N'"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_Tarjeta_Credito_M_Parametro_PuntoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        If Existe_Campo("FLAG_TARJETA_CREDITO", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' Unlike the other flags in this file, this one defaults to 'S', so new parameter rows
        ' have credit card enabled unless told otherwise. Existing rows still get NULL, not 'S'.
        cadena = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_TARJETA_CREDITO char(1) default 'S'"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Redondea_Igv_M_Parametro_PuntoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        If Existe_Campo("REDONDEA_IGV", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' REDONDEA_IGV is a char(1) flag defaulting to 'N'; the code only stores it and does no
        ' rounding here.
        cadena = "alter table M_PARAMETRO_PUNTOVENTA add REDONDEA_IGV char(1) default 'N'"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_No_Ticket_FT_M_Parametro_PuntoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        If Existe_Campo("FLAG_NO_TICKET_FT", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' FLAG_NO_TICKET_FT and FLAG_NO_TICKET_NC (next method) are independent columns, each with
        ' its own check and an 'N' default.
        cadena = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_NO_TICKET_FT char(1) default 'N'"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_No_Ticket_NC_M_Parametro_PuntoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        If Existe_Campo("FLAG_NO_TICKET_NC", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        cadena = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_NO_TICKET_NC char(1) default 'N'"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' M_CUENTABANCO is keyed by bank, company and account, and all three are needed to pick one
    ''' row. It needs M_CAJABANCO, EMPRESAS, M_MONEDA, AUDITORIA_TABLA and the alias type FLAG to
    ''' exist.
    ''' </summary>
    Public Shared Function Tabla_Add_M_CuentaBanco() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        ' Existe_Tabla plays the role Existe_Campo plays above. A count above zero means the whole
        ' CREATE batch below is skipped, including its constraints.
        If Existe_Tabla("M_CUENTABANCO") > 0 Then
            Return True
        End If
        ' One batch holds the CREATE TABLE and four foreign keys, separated only by spaces, which
        ' T-SQL accepts. Each WITH CHECK ADD validates existing rows (none, on a fresh table) and
        ' the following CHECK CONSTRAINT keeps it enabled. The primary key is NONCLUSTERED, so the
        ' table has no clustered index from this script. For example, bank '001', account '001'
        ' may appear once for IDEMPRESA 1 and again for IDEMPRESA 2.
        cadena = "CREATE TABLE [M_CUENTABANCO]( [CODIGO_BANCO] [char](3) NOT NULL," &
"[IDEMPRESA] [int] NOT NULL," &
"[CUENTA_BANCO] [char](3) NOT NULL," &
"[DESCRIPCION] [varchar](100) NULL," &
"[CODIGO_MONEDA] [char](2) NULL," &
"[FLAG_RECIBO] [FLAG] NOT NULL," &
"[FLAG_CHEQUERA] [FLAG] NOT NULL," &
"[FLAG_POS] [char](1) NULL," &
"[FLAG_CAJA_CHICA] [char](1) NULL," &
"[NOMBRE_PC_CAJA] [varchar](50) NULL," &
"[FLAG_CHEQUE_GERENCIA] [char](1) NULL," &
"[IDAUDITORIA] [int] NULL," &
"CONSTRAINT [XPKM_CUENTABANCO] PRIMARY KEY NONCLUSTERED " &
"( [CODIGO_BANCO] ASC," &
"[IDEMPRESA] ASC," &
"[CUENTA_BANCO] ASC" &
" ) ) ON [PRIMARY]" &
" ALTER TABLE [M_CUENTABANCO]  WITH CHECK ADD  CONSTRAINT [R_262] FOREIGN KEY([CODIGO_BANCO])" &
" REFERENCES [M_CAJABANCO]([CODIGO_BANCO])" &
" ALTER TABLE [M_CUENTABANCO] CHECK CONSTRAINT [R_262]" &
" ALTER TABLE [M_CUENTABANCO]  WITH CHECK ADD  CONSTRAINT [R_263] FOREIGN KEY([IDEMPRESA])" &
" REFERENCES [EMPRESAS]([IDEMPRESA])" &
" ALTER TABLE [M_CUENTABANCO] CHECK CONSTRAINT [R_263]" &
" ALTER TABLE [M_CUENTABANCO]  WITH CHECK ADD  CONSTRAINT [R_264] FOREIGN KEY([CODIGO_MONEDA])" &
" REFERENCES [M_MONEDA]([codigo_moneda])" &
" ALTER TABLE [M_CUENTABANCO] CHECK CONSTRAINT [R_264]" &
" ALTER TABLE [M_CUENTABANCO]  WITH CHECK ADD  CONSTRAINT [R_267] FOREIGN KEY([IDAUDITORIA])" &
" REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA])" &
" ALTER TABLE [M_CUENTABANCO] CHECK CONSTRAINT [R_267]"

        ' The batch runs as a single command, so ExecuteNonQuery reports -1 for it and the method
        ' returns True only if every statement succeeds without raising.
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_Movimiento_CajaVenta_Cuotas() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        ' Same table-level check; an existing MOVIMIENTO_CAJAVENTA_CUOTAS, even one missing some
        ' constraints, is left untouched.
        If Existe_Tabla("MOVIMIENTO_CAJAVENTA_CUOTAS") > 0 Then
            Return True
        End If
        ' This is the same kind of batch as M_CUENTABANCO, so a failing FOREIGN KEY leaves the
        ' table in place and the next run skips it at the existence check. It needs M_CAJABANCO (the
        ' bank is checked there, as M_CUENTABANCO's key also holds IDEMPRESA, which this table does
        ' not have), CABECERA_DOCUMENTO_CAJA, M_MONEDA, M_FORMA_PAGOVENTA and the alias types CODIGO2
        ' and CODIGO3 to exist first.
        cadena = "CREATE TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS]( [CODIGO_EMPRESA] [CODIGO2] NOT NULL," &
"[CODIGO_BANCO] [CODIGO3] NOT NULL," &
"[CUENTA_BANCO] [CODIGO3] NOT NULL," &
"[SECUENCIA_MOVIMIENTOCAJA] [int] NOT NULL," &
"[CUOTA] [int] NOT NULL," &
"[FECHA] [datetime] NULL," &
"[GLOSA] [varchar](100) NULL," &
"[CODIGO_MONEDA] [CODIGO2] NULL," &
"[CODIGO_MOVIMIENTO_CAJA] [int] NULL," &
"[TIPO_CAMBIO] [decimal](8, 3) NULL," &
"[IMPORTE] [decimal](12, 2) NULL," &
"[FECHA_CREACION] [datetime] NULL," &
"[USUARIO_CREACION] [varchar](15) NULL," &
"[MAQUINA_CREACION] [varchar](15) NULL," &
"[FECHA_ACTUALIZACION] [datetime] NULL," &
"[USUARIO_ACTUALIZACION] [varchar](15) NULL," &
"[MAQUINA_ACTUALIZACION] [varchar](15) NULL," &
"[CODIGO_FORMA_PAGOVENTA] [char](3) NULL," &
"[FLAG_ENVIADO] [char](1) NULL," &
"[CODIGO_TRANSACCION] [int] NULL," &
"[IMPORTE_TOTAL] [decimal](12, 2) NULL," &
"PRIMARY KEY CLUSTERED " &
"( [CODIGO_EMPRESA] ASC," &
"[CODIGO_BANCO] ASC," &
"[CUENTA_BANCO] ASC," &
"[SECUENCIA_MOVIMIENTOCAJA] ASC," &
"[CUOTA] ASC" &
" ) ) ON [PRIMARY]" &
" ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS]  WITH CHECK ADD  CONSTRAINT [FK__MOVIMIENTO_CAJAV__429BCEEE] FOREIGN KEY([CODIGO_BANCO])" &
" REFERENCES [M_CAJABANCO]([CODIGO_BANCO])" &
" ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS] CHECK CONSTRAINT [FK__MOVIMIENTO_CAJAV__429BCEEE]" &
" ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS]  WITH CHECK ADD  CONSTRAINT [FK__MOVIMIENTO_CAJAV__438FF327] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA])" &
" REFERENCES [CABECERA_DOCUMENTO_CAJA]([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA])" &
" ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS] CHECK CONSTRAINT [FK__MOVIMIENTO_CAJAV__438FF327]" &
" ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS]  WITH CHECK ADD  CONSTRAINT [FK__MOVIMIENTO_CAJAV__44841760] FOREIGN KEY([CODIGO_MONEDA])" &
" REFERENCES [M_MONEDA]([codigo_moneda])" &
" ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS] CHECK CONSTRAINT [FK__MOVIMIENTO_CAJAV__44841760]" &
" ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS]  WITH CHECK ADD  CONSTRAINT [FK_MOVIMIENTO_CAJAVENTA_CUOTAS_M_FORMA_PAGOVENTA] FOREIGN KEY([CODIGO_FORMA_PAGOVENTA])" &
" REFERENCES [M_FORMA_PAGOVENTA]([CODIGO_FORMA_PAGOVENTA])" &
" ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS] CHECK CONSTRAINT [FK_MOVIMIENTO_CAJAVENTA_CUOTAS_M_FORMA_PAGOVENTA]"

        ' CUOTA is the last primary key column, so one movement (company, bank, account, sequence)
        ' holds one row per instalment, for example CUOTA 1, 2 and 3. The key has no constraint
        ' name, so SQL Server generates one. CODIGO_MOVIMIENTO_CAJA is nullable, and SQL Server
        ' does not check a composite foreign key when any of its columns is NULL. Rows without it
        ' are therefore accepted with no CABECERA_DOCUMENTO_CAJA match.
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Ruta_Reportes_M_Parametro_PuntoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        If Existe_Campo("RUTA_REPORTES", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' No default here, so RUTA_REPORTES is NULL for both existing and new rows until something
        ' writes a path; readers must handle NULL.
        cadena = "alter table M_PARAMETRO_PUNTOVENTA add RUTA_REPORTES varchar(100)"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Ruta_Imagenes_Genericos_M_Parametro_PuntoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        If Existe_Campo("RUTA_IMAGENES_GENERICOS", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' Same as the reports path: a nullable varchar(100) with no default, so it is NULL until a
        ' value is written.
        cadena = "alter table M_PARAMETRO_PUNTOVENTA add RUTA_IMAGENES_GENERICOS varchar(100)"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_Gift_Card_No_BV_FT_M_Parametro_PuntoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        If Existe_Campo("FLAG_GIFT_CARD_NO_BV_FT", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' A separate flag from FLAG_GIFT_CARD on M_FORMA_PAGOVENTA; it lives on the point-of-sale
        ' parameters and defaults to 'N'.
        cadena = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_GIFT_CARD_NO_BV_FT char(1) default 'N'"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_Saludo_Onomastico_M_Parametro_PuntoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        If Existe_Campo("FLAG_SALUDO_ONOMASTICO", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' FLAG_SALUDO_ONOMASTICO is added apart from the two day-count columns that follow, so
        ' each of the three may exist without the others.
        cadena = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_SALUDO_ONOMASTICO char(1) default 'N'"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Dias_Antes_Onomastico_M_Parametro_PuntoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        If Existe_Campo("DIAS_ANTES_ONOMASTICO", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' Defaults to 0 for new rows; existing parameter rows get NULL, so a reader adding days to
        ' a date must treat NULL explicitly.
        cadena = "alter table M_PARAMETRO_PUNTOVENTA add DIAS_ANTES_ONOMASTICO INT default 0"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Dias_Despues_Onomastico_M_Parametro_PuntoVenta() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        If Existe_Campo("DIAS_DESPUES_ONOMASTICO", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If
        ' Pairs with DIAS_ANTES_ONOMASTICO but is checked and added on its own, with the same 0
        ' default and NULL for existing rows.
        cadena = "alter table M_PARAMETRO_PUNTOVENTA add DIAS_DESPUES_ONOMASTICO INT default 0"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_NoMailing_M_Auxiliares() As Boolean
        Dim l_comando As DbCommand
        Dim db As SqlDatabase
        Dim cadena As String
        ' The only change in this file to M_AUXILIARES; the check is against that table, not the
        ' point-of-sale ones.
        If Existe_Campo("FLAG_NOMAILING", "M_AUXILIARES") > 0 Then
            Return True
        End If
        ' Existing rows in M_AUXILIARES get NULL; only inserts that omit the column receive 'N'.
        cadena = "alter table M_AUXILIARES add FLAG_NOMAILING char(1) default 'N'"
        db = New SqlDatabase(General.Conexion)
        l_comando = db.GetSqlStringCommand(cadena)
        Try
            l_comando.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(l_comando) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
