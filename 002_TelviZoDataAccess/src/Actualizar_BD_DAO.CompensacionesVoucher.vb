' Makes sure one column or table exists per public Shared function, returning True when it was
' already there or was just created. Each working step first asks Existe_Campo or Existe_Tabla.
' Only when that returns zero or less does it run a constant ALTER TABLE ... ADD or CREATE TABLE
' through a new Enterprise Library SqlDatabase built from General.Conexion(). The functions share
' no state besides that connection string, so their order among themselves does not matter, but
' each ALTER needs its target table to exist already, and nothing here creates those tables. Some
' functions return True without touching the database, and failures reach the caller as a new
' System.Exception carrying the original message.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities


Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Reports True both when CODIGO_CONCEPTO is already present and when the ALTER succeeds, so
    ''' the result does not tell a caller whether the schema changed. Any value above zero from
    ''' Existe_Campo counts as present; zero or a negative value leads to the ALTER.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Concepto_Detalle_Compensaciones() As Boolean
        If (Existe_Campo("CODIGO_CONCEPTO", "DETALLE_COMPENSACIONES") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' The column is added without NOT NULL, which lets SQL Server add it to a table that
            ' already holds rows; those rows get NULL in the new column.
            query = "alter table DETALLE_COMPENSACIONES add CODIGO_CONCEPTO int"
            ' A new SqlDatabase per call, built from the connection string General.Conexion()
            ' returns; no database object or command outlives this function.
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                ' CommandTimeout is in seconds, so 100000000 is about 1157 days (100000000 /
                ' 86400), in effect no client-side limit while the ALTER waits for locks or works
                ' through a large table.
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                ' For DDL statements SQL Server reports no affected rows and ExecuteNonQuery
                ' returns -1, so -1 <> 0 yields True on success; only a result of exactly 0 would
                ' give False.
                Return (Resultado <> 0)
            Catch ex As Exception
                ' Rethrows as a plain System.Exception built from the message text alone, so
                ' callers see neither the original exception type, such as SqlException, nor its
                ' stack trace or error number.
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_Partida_Detalle_Compensaciones() As Boolean
        If (Existe_Campo("PARTIDA", "DETALLE_COMPENSACIONES") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' varchar(30) holds up to 30 characters; the same PARTIDA definition is added to
            ' DETALLE_VOUCHER further down, so the two tables get matching column types.
            query = "alter table DETALLE_COMPENSACIONES add PARTIDA varchar(30)"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Same check-then-ALTER sequence, aimed at CABECERA_COMPENSACIONES. The check and the ALTER
    ''' are separate round trips with nothing held between them, so if two processes run this at
    ''' once, both can see the column missing and the second ALTER fails, surfacing through the
    ''' catch as an Exception.
    ''' </summary>
    Public Shared Function Campo_Add_IdProyecto_Cabecera_Compensaciones() As Boolean
        If (Existe_Campo("IDPROYECTO", "CABECERA_COMPENSACIONES") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            query = "alter table CABECERA_COMPENSACIONES add IDPROYECTO int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function
    Public Shared Function Campo_Add_DTC_Detallle_Compensaciones() As Boolean
        If (Existe_Campo("DTC", "DETALLE_COMPENSACIONES") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' decimal(12,2) keeps 12 digits with 2 after the point, so the largest value is
            ' 9999999999.99; a value such as 1234.567 is stored rounded to 1234.57, and one with
            ' more than ten integer digits fails with an overflow error.
            query = "alter table DETALLE_COMPENSACIONES add DTC decimal(12,2)"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_IdCompensacion_Detalle_Chequera_Item() As Boolean
        If (Existe_Campo("IDCOMPENSACION", "DETALLE_CHEQUERA_ITEM") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' A plain int column with no foreign key or index in the statement, so nothing at the
            ' database level ties its values to rows in another table.
            query = "alter table DETALLE_CHEQUERA_ITEM add IDCOMPENSACION int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Performs no schema check or change and reports success at once; the same holds for the other
    ''' functions in this class whose body is only Return True.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Cabecera_Chequera() As Boolean
        Return True
    End Function

    Public Shared Function Campo_Add_IdEmpresa_Detalle_Chequera() As Boolean
        Return True
    End Function

    Public Shared Function Campo_Add_IdEmpresa_Detalle_Chequera_Item() As Boolean
        Return True
    End Function

    Public Shared Function Campo_Add_Codigo_Banco_Detallle_Compensaciones() As Boolean
        If (Existe_Campo("CODIGO_BANCO", "DETALLE_COMPENSACIONES") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' char(3) is fixed width: a shorter value such as 'AB' is stored padded with a
            ' trailing space to three characters, and under SQL Server's default ANSI_WARNINGS a
            ' longer one is rejected with a truncation error.
            query = "alter table DETALLE_COMPENSACIONES add CODIGO_BANCO char(3)"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_Cuenta_Banco_Detallle_Compensaciones() As Boolean
        If (Existe_Campo("CUENTA_BANCO", "DETALLE_COMPENSACIONES") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' Same char(3) width as CODIGO_BANCO above, so the same padding and three-character
            ' limit apply to CUENTA_BANCO values.
            query = "alter table DETALLE_COMPENSACIONES add CUENTA_BANCO char(3)"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Nullable int with no default and no IDENTITY, so existing rows hold NULL and nothing numbers
    ''' new rows automatically; whatever writes SECUENCIA must supply it.
    ''' </summary>
    Public Shared Function Campo_Add_Secuencia_Detallle_Compensaciones() As Boolean
        If (Existe_Campo("SECUENCIA", "DETALLE_COMPENSACIONES") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            query = "alter table DETALLE_COMPENSACIONES add SECUENCIA int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_Cheque_Detallle_Compensaciones() As Boolean
        If (Existe_Campo("CHEQUE", "DETALLE_COMPENSACIONES") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' Stored as int rather than text, so a value with leading zeros such as 000123 comes
            ' back as 123, and values above 2147483647 do not fit.
            query = "alter table DETALLE_COMPENSACIONES add CHEQUE int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_Nombre_Comercial_M_Personas() As Boolean
        If (Existe_Campo("NOMBRE_COMERCIAL", "M_PERSONAS") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' The check passes the table name along with the column, so this step concerns only
            ' M_PERSONAS and is unaffected by a NOMBRE_COMERCIAL column in any other table.
            query = "alter table M_PERSONAS add NOMBRE_COMERCIAL varchar(100)"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_IdEmpresa_Cabecera_Voucher() As Boolean
        Return True
    End Function

    Public Shared Function Campo_Add_IdVoucher_Cabecera_Voucher() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The same IDAUDITORIA column is added to LIBRO_CONTABLE further down; each table is checked
    ''' on its own, so one can have the column while the other does not.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Voucher() As Boolean
        If (Existe_Campo("IDAUDITORIA", "CABECERA_VOUCHER") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            query = "alter table CABECERA_VOUCHER add IDAUDITORIA int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_IdVoucher_Detalle_Voucher() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' IDPERSONA here and TIPO_PERSONA in the next function are independent steps; if only one runs
    ''' or the other throws, DETALLE_VOUCHER ends up with one column and not the other.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_Voucher() As Boolean
        If (Existe_Campo("IDPERSONA", "DETALLE_VOUCHER") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            query = "alter table DETALLE_VOUCHER add IDPERSONA int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_Tipo_Persona_Detalle_Voucher() As Boolean
        If (Existe_Campo("TIPO_PERSONA", "DETALLE_VOUCHER") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            query = "alter table DETALLE_VOUCHER add TIPO_PERSONA int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Mirrors the CODIGO_CONCEPTO step for DETALLE_COMPENSACIONES at the top, with the same int
    ''' type, so values can be carried between the two detail tables without conversion.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Concepto_Detalle_Voucher() As Boolean
        If (Existe_Campo("CODIGO_CONCEPTO", "DETALLE_VOUCHER") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            query = "alter table DETALLE_VOUCHER add CODIGO_CONCEPTO int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_Partida_Detalle_Voucher() As Boolean
        If (Existe_Campo("PARTIDA", "DETALLE_VOUCHER") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            query = "alter table DETALLE_VOUCHER add PARTIDA varchar(30)"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_Codigo_Estado_Area_Trabajo() As Boolean
        If (Existe_Campo("CODIGO_ESTADO", "AREA_TRABAJO") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' char(2) code column, added the same way to LIBRO_CONTABLE in the next function; a
            ' one-character value such as 'A' is stored padded to 'A '.
            query = "alter table AREA_TRABAJO add CODIGO_ESTADO char(2)"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function


    Public Shared Function Campo_Add_Codigo_Estado_Libro_Contable() As Boolean
        If (Existe_Campo("CODIGO_ESTADO", "LIBRO_CONTABLE") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            query = "alter table LIBRO_CONTABLE add CODIGO_ESTADO char(2)"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_IdAuditoria_Libro_Contable() As Boolean
        If (Existe_Campo("IDAUDITORIA", "LIBRO_CONTABLE") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            query = "alter table LIBRO_CONTABLE add IDAUDITORIA int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_Codigo_Moneda_Cabecera_Voucher() As Boolean
        If (Existe_Campo("CODIGO_MONEDA", "CABECERA_VOUCHER") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' Only CABECERA_VOUCHER gets CODIGO_MONEDA; no step here adds it to DETALLE_VOUCHER.
            ' Like the CODIGO_ESTADO columns it is char(2).
            query = "alter table CABECERA_VOUCHER add CODIGO_MONEDA char(2)"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_IdProyecto_Detalle_Voucher() As Boolean
        If (Existe_Campo("IDPROYECTO", "DETALLE_VOUCHER") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' IDPROYECTO now lives both here and on CABECERA_COMPENSACIONES, each as int and each
            ' added by its own independent step.
            query = "alter table DETALLE_VOUCHER add IDPROYECTO int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Together with the next function this gives a reference in each direction,
    ''' CABECERA_VOUCHER.IDPROVISION and CABECERA_PROVISION.IDVOUCHER. Both are plain nullable int
    ''' columns, and no constraint keeps them consistent with each other.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Cabecera_Voucher() As Boolean
        If (Existe_Campo("IDPROVISION", "CABECERA_VOUCHER") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            query = "alter table CABECERA_VOUCHER add IDPROVISION int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function


    Public Shared Function Campo_Add_IdVoucher_Cabecera_Provision() As Boolean
        If (Existe_Campo("IDVOUCHER", "CABECERA_PROVISION") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            query = "alter table CABECERA_PROVISION add IDVOUCHER int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_Flag_Predeterminado_Cabecera_Chequera() As Boolean
        If (Existe_Campo("FLAG_PREDETERMINADO", "CABECERA_CHEQUERA") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' The DEFAULT applies only to later inserts that leave the column out. Because the
            ' column is nullable and the statement has no WITH VALUES, rows already in
            ' CABECERA_CHEQUERA get NULL rather than 'N', and SQL Server gives the default
            ' constraint a generated name.
            query = "alter table CABECERA_CHEQUERA add FLAG_PREDETERMINADO char(1) default 'N'"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function
    Public Shared Function Tabla_Add_ERP_Usuario_Proyecto() As Boolean
        ' Checks by table name alone through Existe_Tabla; a positive result skips the CREATE, so
        ' an existing table with different columns is left as it is.
        If (Existe_Tabla("erp_usuario_proyecto") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' Both columns are nullable and there is no primary key, unique constraint or index,
            ' so the table accepts duplicate (codigo_usuario, idproyecto) pairs and rows with
            ' either value NULL. ON [PRIMARY] places it on the PRIMARY filegroup.
            query = "CREATE TABLE [erp_usuario_proyecto](" & _
                    " [codigo_usuario] [varchar](15) NULL," & _
                    "[idproyecto] [int] NULL " & _
                    ") ON [PRIMARY]"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                ' CREATE TABLE also makes ExecuteNonQuery return -1, so a successful creation
                ' yields True, as it does for the ALTER steps.
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_Flag_Elige_Proyecto_Sys_Usuarios() As Boolean
        If (Existe_Campo("FLAG_ELIGE_PROYECTO", "SYS_USUARIOS") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            ' Same DEFAULT 'N' behaviour as FLAG_PREDETERMINADO: existing SYS_USUARIOS rows get
            ' NULL, and only new inserts that leave the column out get 'N'.
            query = "alter table SYS_USUARIOS add FLAG_ELIGE_PROYECTO char(1) default 'N'"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Pairs with the next function: CABECERA_COMPENSACIONES.IDVOUCHER and
    ''' CABECERA_VOUCHER.IDCOMPENSACION point at each other's tables, as plain nullable int columns
    ''' with nothing in these statements keeping them in agreement.
    ''' </summary>
    Public Shared Function Campo_Add_IdVoucher_Cabecera_Compensaciones() As Boolean
        If (Existe_Campo("IDVOUCHER", "CABECERA_COMPENSACIONES") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            query = "alter table CABECERA_COMPENSACIONES add IDVOUCHER int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_Add_IdCompensacion_Cabecera_Voucher() As Boolean
        If (Existe_Campo("IDCOMPENSACION", "CABECERA_VOUCHER") > 0) Then
            Return True
        Else
            Dim Cmd As DbCommand
            Dim query As String
            Dim db As Database
            query = "alter table CABECERA_VOUCHER add IDCOMPENSACION int"
            db = New SqlDatabase(General.Conexion())
            Cmd = db.GetSqlStringCommand(query)
            Dim Resultado As Integer
            Try
                Cmd.CommandTimeout = 100000000
                Resultado = db.ExecuteNonQuery(Cmd)
                Return (Resultado <> 0)
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Despite the Registro_Update name, no statement is run and nothing in M_PARAMETROS is read or
    ''' written; the function returns True at once.
    ''' </summary>
    Public Shared Function Registro_Update_M_Parametros_1() As Boolean
        Return True
    End Function

End Class
