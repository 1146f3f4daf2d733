' Brings the SQL Server schema up to date one column at a time. Each Campo_Add_ function that does
' real work asks Existe_Campo whether a named column is already on a named table. Only when the
' count it returns is zero or less does it run a single ALTER TABLE ... ADD statement, through an
' Enterprise Library SqlDatabase built from General.Conexion. Because the existing-column path
' returns True before touching the schema, these routines can be run again and again against the
' same database. Several functions only return True and never reach the database.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Windows.Forms
Imports TelviZo.BusinessEntities
Imports System.Data.SqlServerCe

Partial Public Class Actualizar_BD_DAO


    ''' <summary>
    ''' Adds the one-character FLAG_VENTA_CREDITO column to CABECERA_DOCUMENTO_CAJA when
    ''' Existe_Campo reports it absent. It returns True when the column was already there or the
    ''' ALTER completed; the same check-then-alter shape repeats in every non-constant function
    ''' below.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Venta_Credito_Cabecera_Documento_Caja() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("FLAG_VENTA_CREDITO", "CABECERA_DOCUMENTO_CAJA")

        ' Any positive count from Existe_Campo means the column is present, so the method returns
        ' without building a command; zero sends it down the ALTER path. Existe_Campo is called
        ' outside the Try, so its own exceptions reach the caller as they were raised.
        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            ' The column is added without NOT NULL or a default, so rows already in the table hold
            ' NULL in it, and code that reads it must allow for that.
            Dim CadenaSQL As String = "alter table CABECERA_DOCUMENTO_CAJA add FLAG_VENTA_CREDITO char(1)"

            ' A new SqlDatabase is built on each call from the shared General.Conexion string;
            ' Enterprise Library opens and closes the connection itself inside ExecuteNonQuery.
            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                ' CommandTimeout is measured in seconds, so 100000000 is roughly 1157 days
                ' (100000000 / 86400). In practice the client never gives up on a slow ALTER that
                ' is waiting on locks or working through a large table.
                _DbCommand.CommandTimeout = 100000000

                ' For a DDL statement such as ALTER TABLE, ExecuteNonQuery against SQL Server
                ' reports -1 rather than a count of rows.
                rpta = _Db.ExecuteNonQuery(_DbCommand)

                ' CBool turns any non-zero Integer into True, so the -1 from a completed ALTER
                ' becomes True; only a result of exactly 0 would give False.
                Return CBool(rpta)

            Catch ex As Exception
                ' The error is raised again as a general Exception whose Message is the original
                ' text; the original exception type and its stack trace are not attached, so
                ' callers can only inspect the message.
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds CODIGO_ADELANTO_SEPARACION to M_PARAMETRO_PUNTOVENTA with the same check-then-alter
    ''' steps. True means the column existed or the ALTER completed, and any database error surfaces
    ''' as a general Exception.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Adelanto_Separacion_M_Parametro_PuntoVenta() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("CODIGO_ADELANTO_SEPARACION", "M_PARAMETRO_PUNTOVENTA")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            ' varchar(20) holds values of up to 20 characters, and existing parameter rows get
            ' NULL in the new column.
            Dim CadenaSQL As String = "alter table M_PARAMETRO_PUNTOVENTA add CODIGO_ADELANTO_SEPARACION varchar(20)"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds the int column ACTUALIZACION to SYS_CREDENCIAL if Existe_Campo finds no such column
    ''' there; otherwise it returns True at once.
    ''' </summary>
    Public Shared Function Campo_Add_Actualizacion_Sys_Credencial() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("ACTUALIZACION", "SYS_CREDENCIAL")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            ' Nullable int with no default, so existing credential rows hold NULL until something
            ' writes a value.
            Dim CadenaSQL As String = "alter table SYS_CREDENCIAL add ACTUALIZACION int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                ' True here follows from the -1 that ExecuteNonQuery gives for DDL, not from any
                ' row being changed.
                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds IDPERSONA as int to CABECERA_DOCUMENTO when it is missing. It,
    ''' Campo_Add_Tipo_Persona_Cabecera_Documento and Campo_Add_IdAuditoria_Cabecera_Documento each
    ''' check their own column on that table, so they can run in any order.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Cabecera_Documento() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDPERSONA", "CABECERA_DOCUMENTO")

        ' A count of zero or below is treated as absent, which is the only case that reaches the
        ' ALTER.
        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table CABECERA_DOCUMENTO add IDPERSONA int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds the int column TIPO_PERSONA to CABECERA_DOCUMENTO under the same existence check.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Cabecera_Documento() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("TIPO_PERSONA", "CABECERA_DOCUMENTO")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table CABECERA_DOCUMENTO add TIPO_PERSONA int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA as int to CABECERA_DOCUMENTO. A second call after success takes the early
    ''' return, so a repeated run does not try to add the column twice.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Documento() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDAUDITORIA", "CABECERA_DOCUMENTO")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table CABECERA_DOCUMENTO add IDAUDITORIA int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                ' As in the other routines, the caller receives only the message text of the
                ' original error.
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Returns True unconditionally without calling Existe_Campo or opening a connection, so it
    ''' never changes the schema and never throws.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Cabecera_Documento() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Returns True unconditionally; no column check or ALTER is performed.
    ''' </summary>
    Public Shared Function Campo_Add_IdTransaccion_Cabecera_Documento() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Body only returns True, and no table is touched by this call.
    ''' </summary>
    Public Shared Function Campo_Add_IdTransaccion_Detalle_Documento() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Same constant-True body as the other empty routines, so callers that test its result always
    ''' see success.
    ''' </summary>
    Public Shared Function Campo_Add_IdTransaccion_Movimiento_Documento() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA as int to MOVIMIENTO_DOCUMENTO, the same column name added to
    ''' CABECERA_DOCUMENTO above. Each table is checked separately because Existe_Campo takes the
    ''' table name as its second argument.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Movimiento_Documento() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDAUDITORIA", "MOVIMIENTO_DOCUMENTO")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table MOVIMIENTO_DOCUMENTO add IDAUDITORIA int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds the int column ANIO_AFILIADO to DETALLE_DOCUMENTO when it is absent.
    ''' </summary>
    Public Shared Function Campo_Add_Anio_Afiliado_Detalle_Documento() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("ANIO_AFILIADO", "DETALLE_DOCUMENTO")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            ' Stored as a nullable int, so existing detail rows get NULL.
            Dim CadenaSQL As String = "alter table DETALLE_DOCUMENTO add ANIO_AFILIADO int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds MES_AFILIADO as int to DETALLE_DOCUMENTO. The column itself enforces no range such as 1
    ''' to 12, so any int value is accepted.
    ''' </summary>
    Public Shared Function Campo_Add_Mes_Afiliado_Detalle_Documento() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("MES_AFILIADO", "DETALLE_DOCUMENTO")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table DETALLE_DOCUMENTO add MES_AFILIADO int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds PLACA_AFILIADO to DETALLE_DOCUMENTO as varchar(50) when the check finds no such column.
    ''' </summary>
    Public Shared Function Campo_Add_Placa_Afiliado_Detalle_Documento() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("PLACA_AFILIADO", "DETALLE_DOCUMENTO")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            ' varchar(50) stores up to 50 characters with no padding.
            Dim CadenaSQL As String = "alter table DETALLE_DOCUMENTO add PLACA_AFILIADO varchar(50)"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds IDALMACEN as int to DETALLE_DOCUMENTO. The statement declares no foreign key, so the
    ''' database does not check that a value matches a row elsewhere.
    ''' </summary>
    Public Shared Function Campo_Add_IdAlmacen_Detalle_Documento() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDALMACEN", "DETALLE_DOCUMENTO")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table DETALLE_DOCUMENTO add IDALMACEN int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds IDTRANSACCION_ORIGEN as int to CABECERA_DOCUMENTO under the usual check.
    ''' </summary>
    Public Shared Function Campo_Add_IdTransaccion_Origen_Cabecera_Documento() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDTRANSACCION_ORIGEN", "CABECERA_DOCUMENTO")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table CABECERA_DOCUMENTO add IDTRANSACCION_ORIGEN int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If


    End Function

    ''' <summary>
    ''' Adds FLAG_DETRACCION to M_PARTIDAS as a one-character flag with default 'N'; it is the only
    ''' column in this class added with a default.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Detraccion_M_Partidas() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("FLAG_DETRACCION", "M_PARTIDAS")

        If (Cantidad > 0) Then
            ' Si existe el campo
            Return True

        Else

            ' The column stays nullable and the ALTER has no WITH VALUES. In SQL Server, rows
            ' already in M_PARTIDAS therefore get NULL, while later inserts that omit the column
            ' get 'N'.
            Dim CadenaSQL As String = "alter table M_PARTIDAS add FLAG_DETRACCION char(1) default 'N'"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds CENTRO_COSTO as char(6) to the table named proyectos. The name is written in lower case
    ''' both in the Existe_Campo check and in the ALTER, so the two refer to the same name.
    ''' </summary>
    Public Shared Function Campo_Add_Centro_Costo_Proyectos() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("CENTRO_COSTO", "proyectos")

        If (Cantidad > 0) Then
            ' Si existe el campo
            Return True

        Else

            ' char(6) is fixed length, so shorter values are padded with spaces when stored; for
            ' example, 'AB' is kept as 'AB' followed by four spaces.
            Dim CadenaSQL As String = "alter table proyectos add CENTRO_COSTO char(6)"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function


    ''' <summary>
    ''' Adds CODIGO_EQUIVALENTE as varchar(30) to M_PARTIDAS. It does not depend on
    ''' Campo_Add_Flag_Detraccion_M_Partidas, so either may run first.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Equivalente_M_Partidas() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("CODIGO_EQUIVALENTE", "M_PARTIDAS")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table M_PARTIDAS add CODIGO_EQUIVALENTE varchar(30)"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Constant True; no check or ALTER is made.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Cabecera_Provision() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Constant True with no database access, like Campo_Add_IdEmpresa_Cabecera_Provision.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Cabecera_Provision() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Checks for IDPROVISION on DOCUMENTOS_RECEPCION_CABECERA and, if it is missing, adds it as
    ''' int.
    ''' </summary>
    Public Shared Function Campo_Add_IdProsision_Documentos_Recepcion_Cabecera() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDPROVISION", "DOCUMENTOS_RECEPCION_CABECERA")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table DOCUMENTOS_RECEPCION_CABECERA add IDPROVISION int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If


    End Function

    ''' <summary>
    ''' Adds IDPROVISION_REF as int to CABECERA_PROVISION. That table must already exist in the
    ''' target database, or the ALTER fails and the error comes back as a general Exception.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Ref_Cabecera_Provision() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDPROVISION_REF", "CABECERA_PROVISION")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table CABECERA_PROVISION add IDPROVISION_REF int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Constant True with no database access.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Detalle_Provision() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Constant True with no database access, so callers always see success.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Movimiento_Provision() As Boolean

        Return True

    End Function


    ''' <summary>
    ''' Adds IDPROVISION as int to DETALLE_CHEQUERA_ITEM under the same check. The column name
    ''' matches the one added to DOCUMENTOS_RECEPCION_CABECERA and DETALLE_COMPENSACIONES, though no
    ''' constraint here links them.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Detalle_chequera_Item() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDPROVISION", "DETALLE_CHEQUERA_ITEM")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table DETALLE_CHEQUERA_ITEM add IDPROVISION int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If


    End Function

    ''' <summary>
    ''' Adds IDPERSONA as int to CABECERA_COMPENSACIONES when it is absent. This and the next two
    ''' routines give that table the same IDPERSONA, TIPO_PERSONA and IDAUDITORIA columns that are
    ''' added to CABECERA_DOCUMENTO above.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Cabecera_Compensaciones() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDPERSONA", "CABECERA_COMPENSACIONES")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table CABECERA_COMPENSACIONES add IDPERSONA int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA as int to CABECERA_COMPENSACIONES if Existe_Campo reports no such column.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Cabecera_Compensaciones() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("TIPO_PERSONA", "CABECERA_COMPENSACIONES")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table CABECERA_COMPENSACIONES add TIPO_PERSONA int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA as int to CABECERA_COMPENSACIONES; existing rows get NULL.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Compensaciones() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDAUDITORIA", "CABECERA_COMPENSACIONES")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table CABECERA_COMPENSACIONES add IDAUDITORIA int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Constant True; no database access.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Cabecera_Compensaciones() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Constant True; no database access.
    ''' </summary>
    Public Shared Function Campo_Add_IdCompensacion_Cabecera_Compensaciones() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Adds IDPERSONA as int to DETALLE_COMPENSACIONES if the check finds it missing.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_Compensaciones() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDPERSONA", "DETALLE_COMPENSACIONES")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table DETALLE_COMPENSACIONES add IDPERSONA int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If


    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA as int to DETALLE_COMPENSACIONES under the same check.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Detalle_Compensaciones() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("TIPO_PERSONA", "DETALLE_COMPENSACIONES")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table DETALLE_COMPENSACIONES add TIPO_PERSONA int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If


    End Function

    ''' <summary>
    ''' Constant True, so DETALLE_COMPENSACIONES gains no column from this call.
    ''' </summary>
    Public Shared Function Campo_Add_IdCompensacion_Detalle_Compensaciones() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Adds IDPROVISION as int to DETALLE_COMPENSACIONES when it is absent.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Detalle_Compensaciones() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDPROVISION", "DETALLE_COMPENSACIONES")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table DETALLE_COMPENSACIONES add IDPROVISION int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If


    End Function

    ''' <summary>
    ''' Adds IDTRANSACCION as int to DETALLE_COMPENSACIONES. Among the routines for this table, only
    ''' this one and the IDPERSONA, TIPO_PERSONA and IDPROVISION ones issue an ALTER.
    ''' </summary>
    Public Shared Function Campo_Add_IdTransaccion_Detalle_Compensaciones() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDTRANSACCION", "DETALLE_COMPENSACIONES")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table DETALLE_COMPENSACIONES add IDTRANSACCION int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If


    End Function

    ''' <summary>
    ''' Adds IDCOMPENSACION as int to MOVIMIENTO_PROVISION when the check finds no such column.
    ''' </summary>
    Public Shared Function Campo_Add_IdCompensacion_Movimiento_Provision() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDCOMPENSACION", "MOVIMIENTO_PROVISION")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table MOVIMIENTO_PROVISION add IDCOMPENSACION int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Adds IDCOMPENSACION as int to MOVIMIENTO_DOCUMENTO, the second column this class may add to
    ''' that table after IDAUDITORIA; the two are checked independently.
    ''' </summary>
    Public Shared Function Campo_Add_IdCompensacion_Movimiento_Documento() As Boolean

        ' Verificar si existe el Campo
        Dim Cantidad As Integer = Actualizar_BD_DAO.Existe_Campo("IDCOMPENSACION", "MOVIMIENTO_DOCUMENTO")

        If (Cantidad > 0) Then

            ' Si existe el campo
            Return True

        Else

            Dim CadenaSQL As String = "alter table MOVIMIENTO_DOCUMENTO add IDCOMPENSACION int"

            Dim _Db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim _DbCommand As DbCommand = _Db.GetSqlStringCommand(CadenaSQL)
            Dim rpta As Integer

            Try

                _DbCommand.CommandTimeout = 100000000

                rpta = _Db.ExecuteNonQuery(_DbCommand)

                Return CBool(rpta)

            Catch ex As Exception
                ' Any failure of this last ALTER reaches the caller as a general Exception
                ' carrying only the database message.
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function


End Class
