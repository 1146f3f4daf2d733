' Upgrades the schema of the SQL Server database named by General.Conexion by adding columns, and
' one table, only when an existence check says they are missing. Each routine works the same way:
' ask Existe_Campo or Existe_Tabla, return True at once if the result is above zero, otherwise
' build a fixed DDL string, run it on a fresh SqlDatabase command and return whether
' ExecuteNonQuery gave a nonzero result. The routines share only the connection string, so each
' can be called on its own and calling one twice is harmless. Some routines skip the database
' entirely and just return True.
Imports TelviZo.BusinessEntities
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System

Partial Public Class EntityMapper

    ''' <summary>
    ''' Because of the check at the top, repeated calls are no-ops once the column exists. The
    ''' result is True both when the column was already there and when the ALTER ran. A failed ALTER
    ''' surfaces as an exception, not as False.
    ''' </summary>
    Public Shared Function Campo_Add_Cuenta_Banco_Detallle_Compensaciones() As Boolean
        ' Existe_Campo takes the column first and the table second. Any positive result counts as
        ' present; zero or a negative value lets the ALTER run. The check and the ALTER are
        ' separate round trips, so if another process adds the column in between, the ALTER fails
        ' and throws.
        If Existe_Campo("CUENTA_BANCO", "DETALLE_COMPENSACIONES") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        ' No NULL or NOT NULL is given, so under SQL Server's usual settings the new column is
        ' nullable and existing rows get NULL. char(3) is fixed width, so a shorter value such as
        ' "01" is stored padded to three characters.
        SQLString = "alter table DETALLE_COMPENSACIONES add CUENTA_BANCO char(3)"

        ' A new SqlDatabase is built on every call. Enterprise Library's
        ' ExecuteNonQuery(DbCommand) opens and closes its own connection when no transaction is
        ' passed, so nothing stays open between calls.
        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            ' CommandTimeout is in seconds: 100,000,000 seconds is about 1,157 days, so in
            ' practice the call waits until the ALTER finishes or the server rejects it.
            cmd.CommandTimeout = 100000000
            ' For DDL such as ALTER TABLE, SqlClient's ExecuteNonQuery returns -1 rather than a
            ' row count. -1 <> 0 is True, so a successful ALTER yields True.
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            ' Only the message text reaches the caller. The SqlException type, error number and
            ' original stack trace are not carried into the new Exception, so callers can only
            ' tell failures apart by message.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Targets DETALLE_COMPENSACIONES like the CUENTA_BANCO routine above. The int column starts as
    ''' NULL in existing rows, so readers must handle NULL until data is filled in.
    ''' </summary>
    Public Shared Function Campo_Add_Secuencia_Detallle_Compensaciones() As Boolean
        If Existe_Campo("SECUENCIA", "DETALLE_COMPENSACIONES") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        ' int is a 32-bit signed column, so values outside -2,147,483,648 to 2,147,483,647 are
        ' rejected on write.
        SQLString = "alter table DETALLE_COMPENSACIONES add SECUENCIA int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds CHEQUE as an int on DETALLE_COMPENSACIONES. CABECERA_VOUCHER gets a column with the
    ''' same name and type further down.
    ''' </summary>
    Public Shared Function Campo_Add_Cheque_Detallle_Compensaciones() As Boolean
        If Existe_Campo("CHEQUE", "DETALLE_COMPENSACIONES") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table DETALLE_COMPENSACIONES add CHEQUE int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Of the ALTER routines here, this is the only one that changes M_PERSONAS.
    ''' </summary>
    Public Shared Function Campo_Add_Nombre_Comercial_M_Personas() As Boolean
        If Existe_Campo("NOMBRE_COMERCIAL", "M_PERSONAS") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        ' varchar(100) holds up to 100 characters. Longer strings passed through a parameter of
        ' that size are cut or rejected, depending on how the insert is built.
        SQLString = "alter table M_PERSONAS add NOMBRE_COMERCIAL varchar(100)"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Does no database work and reports success unconditionally, so callers go on as though the
    ''' column were in place.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Cabecera_Voucher() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Like the IdEmpresa routine, it returns True without checking or altering CABECERA_VOUCHER.
    ''' </summary>
    Public Shared Function Campo_Add_IdVoucher_Cabecera_Voucher() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to CABECERA_VOUCHER. LIBRO_CONTABLE gets a column with the same name and
    ''' type below.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Voucher() As Boolean
        If Existe_Campo("IDAUDITORIA", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table CABECERA_VOUCHER add IDAUDITORIA int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reports success without touching DETALLE_VOUCHER.
    ''' </summary>
    Public Shared Function Campo_Add_IdVoucher_Detalle_Voucher() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' First of several DETALLE_VOUCHER columns. Each routine checks and adds only its own column,
    ''' so a failure here does not undo or block the others.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_Voucher() As Boolean
        If Existe_Campo("IDPERSONA", "DETALLE_VOUCHER") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table DETALLE_VOUCHER add IDPERSONA int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' TIPO_PERSONA is added as int. Nothing in this DDL restricts which integers it may hold.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Detalle_Voucher() As Boolean
        If Existe_Campo("TIPO_PERSONA", "DETALLE_VOUCHER") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table DETALLE_VOUCHER add TIPO_PERSONA int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' CODIGO_CONCEPTO is int here, while the CODIGO_ESTADO columns below are char(2). Code that
    ''' joins or compares codes must respect that difference in type.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Concepto_Detalle_Voucher() As Boolean
        If Existe_Campo("CODIGO_CONCEPTO", "DETALLE_VOUCHER") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table DETALLE_VOUCHER add CODIGO_CONCEPTO int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' PARTIDA is text, not numeric, so values keep leading zeros and compare as strings.
    ''' </summary>
    Public Shared Function Campo_Add_Partida_Detalle_Voucher() As Boolean
        If Existe_Campo("PARTIDA", "DETALLE_VOUCHER") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        ' varchar(30) caps stored values at 30 characters.
        SQLString = "alter table DETALLE_VOUCHER add PARTIDA varchar(30)"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds CODIGO_ESTADO to AREA_TRABAJO. The next routine adds the same column with the same
    ''' char(2) type to LIBRO_CONTABLE.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_Area_Trabajo() As Boolean
        If Existe_Campo("CODIGO_ESTADO", "AREA_TRABAJO") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        ' char(2) pads a one-character value with a trailing space, so a stored "A" reads back as
        ' "A " unless trimmed.
        SQLString = "alter table AREA_TRABAJO add CODIGO_ESTADO char(2)"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Checks LIBRO_CONTABLE separately, so the column can exist on one table and not the other.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_Libro_Contable() As Boolean
        If Existe_Campo("CODIGO_ESTADO", "LIBRO_CONTABLE") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table LIBRO_CONTABLE add CODIGO_ESTADO char(2)"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Second IDAUDITORIA column, on LIBRO_CONTABLE, with the same int type as on CABECERA_VOUCHER.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Libro_Contable() As Boolean
        If Existe_Campo("IDAUDITORIA", "LIBRO_CONTABLE") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table LIBRO_CONTABLE add IDAUDITORIA int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' CODIGO_MONEDA is char(2) on CABECERA_VOUCHER, so codes longer than two characters cannot be
    ''' stored.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Moneda_Cabecera_Voucher() As Boolean
        If Existe_Campo("CODIGO_MONEDA", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table CABECERA_VOUCHER add CODIGO_MONEDA char(2)"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' IDPROYECTO on DETALLE_VOUCHER is int, the same type as the idproyecto column of the
    ''' erp_usuario_proyecto table created below.
    ''' </summary>
    Public Shared Function Campo_Add_IdProyecto_Detalle_Voucher() As Boolean
        If Existe_Campo("IDPROYECTO", "DETALLE_VOUCHER") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table DETALLE_VOUCHER add IDPROYECTO int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds IDPROVISION to the voucher header. The next routine adds IDVOUCHER to
    ''' CABECERA_PROVISION, so each table can hold the other's id. No foreign key is declared, so
    ''' the schema does not keep the two in step.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Cabecera_Voucher() As Boolean
        If Existe_Campo("IDPROVISION", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table CABECERA_VOUCHER add IDPROVISION int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Counterpart of IDPROVISION on CABECERA_VOUCHER, checked and added on its own.
    ''' </summary>
    Public Shared Function Campo_Add_IdVoucher_Cabecera_Provision() As Boolean
        If Existe_Campo("IDVOUCHER", "CABECERA_PROVISION") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table CABECERA_PROVISION add IDVOUCHER int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Unlike most routines here, this DDL declares a default value.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Predeterminado_Cabecera_Chequera() As Boolean
        If Existe_Campo("FLAG_PREDETERMINADO", "CABECERA_CHEQUERA") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        ' Without WITH VALUES, SQL Server leaves existing rows NULL when adding a nullable column
        ' with a DEFAULT. Only later inserts that omit the column get 'N', so readers should treat
        ' NULL and 'N' alike for older rows.
        SQLString = "alter table CABECERA_CHEQUERA add FLAG_PREDETERMINADO char(1) default 'N'"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Uses Existe_Tabla with a lowercase name rather than Existe_Campo. Any positive result skips
    ''' the CREATE.
    ''' </summary>
    Public Shared Function Tabla_Add_ERP_Usuario_Proyecto() As Boolean
        If Existe_Tabla("erp_usuario_proyecto") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        ' Both columns are nullable and there is no primary key or unique constraint, so the same
        ' user/project pair can be stored more than once. ON [PRIMARY] places the table in the
        ' default filegroup.
        SQLString = "CREATE TABLE [erp_usuario_proyecto](" & _
          " [codigo_usuario] [varchar](15) NULL," & _
          "[idproyecto] [int] NULL" & _
        " ) ON [PRIMARY]"


        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            ' CREATE TABLE also makes ExecuteNonQuery return -1, so success comes back as True, as
            ' it does for the ALTER routines.
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds FLAG_ELIGE_PROYECTO to SYS_USUARIOS with the same char(1) default 'N' pattern as the
    ''' chequera flag.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Elige_Proyecto_Sys_Usuarios() As Boolean
        If Existe_Campo("FLAG_ELIGE_PROYECTO", "SYS_USUARIOS") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        ' Existing users get NULL, not 'N', because the default applies only to later inserts that
        ' omit the column.
        SQLString = "alter table SYS_USUARIOS add FLAG_ELIGE_PROYECTO char(1) default 'N'"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds IDVOUCHER to CABECERA_COMPENSACIONES. The next routine adds IDCOMPENSACION to
    ''' CABECERA_VOUCHER, giving a link in each direction with no declared constraint between them.
    ''' </summary>
    Public Shared Function Campo_Add_IdVoucher_Cabecera_Compensaciones() As Boolean
        If Existe_Campo("IDVOUCHER", "CABECERA_COMPENSACIONES") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table CABECERA_COMPENSACIONES add IDVOUCHER int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Checked and added separately from the compensation side, so either column can exist without
    ''' the other.
    ''' </summary>
    Public Shared Function Campo_Add_IdCompensacion_Cabecera_Voucher() As Boolean
        If Existe_Campo("IDCOMPENSACION", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table CABECERA_VOUCHER add IDCOMPENSACION int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Performs no update and always returns True.
    ''' </summary>
    Public Shared Function Registro_Update_M_Parametros_1() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' DETALLE_CHEQUERA is the third table here to get an int IDVOUCHER, after CABECERA_PROVISION
    ''' and CABECERA_COMPENSACIONES.
    ''' </summary>
    Public Shared Function Campo_Add_IdVoucher_Detalle_Chequera() As Boolean
        If Existe_Campo("IDVOUCHER", "DETALLE_CHEQUERA") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table DETALLE_CHEQUERA add IDVOUCHER int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' CODIGO_BANCO is char(3), so codes are padded to three characters.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Banco_Cabecera_Voucher() As Boolean
        If Existe_Campo("CODIGO_BANCO", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table CABECERA_VOUCHER add CODIGO_BANCO char(3)"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' CUENTA_BANCO on CABECERA_VOUCHER uses char(3), the same type as on DETALLE_COMPENSACIONES,
    ''' so values copied between the two keep their width.
    ''' </summary>
    Public Shared Function Campo_Add_Cuenta_Banco_Cabecera_Voucher() As Boolean
        If Existe_Campo("CUENTA_BANCO", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table CABECERA_VOUCHER add CUENTA_BANCO char(3)"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' SECUENCIA on the voucher header is int, matching the column of the same name on
    ''' DETALLE_COMPENSACIONES.
    ''' </summary>
    Public Shared Function Campo_Add_Secuencia_Cabecera_Voucher() As Boolean
        If Existe_Campo("SECUENCIA", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table CABECERA_VOUCHER add SECUENCIA int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' CHEQUE on CABECERA_VOUCHER matches the int column on DETALLE_COMPENSACIONES.
    ''' </summary>
    Public Shared Function Campo_Add_Cheque_Cabecera_Voucher() As Boolean
        If Existe_Campo("CHEQUE", "CABECERA_VOUCHER") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table CABECERA_VOUCHER add CHEQUE int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' CHEQUE_ITEM is another int on DETALLE_COMPENSACIONES, checked and added on its own like
    ''' CHEQUE. Until it is written, existing rows hold NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Cheque_Item_Detallle_Compensaciones() As Boolean
        If Existe_Campo("CHEQUE_ITEM", "DETALLE_COMPENSACIONES") > 0 Then
            Return True
        End If
        Dim SQLString As String
        Dim db As Database
        Dim cmd As DbCommand

        SQLString = "alter table DETALLE_COMPENSACIONES add CHEQUE_ITEM int"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(SQLString)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
