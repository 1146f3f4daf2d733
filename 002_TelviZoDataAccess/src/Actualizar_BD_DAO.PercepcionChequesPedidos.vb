' Brings the database schema up to date by adding columns one method at a time. The columns cover
' perception charges, cheque data on movements, orders, imports, inventory parameters, promotions
' and points cards. Every method follows the same path. It asks Existe_Campo about the column and
' table, and returns True at once when the answer is above zero. Otherwise it runs an ALTER TABLE
' ADD through an Enterprise Library SqlDatabase built from BE.General.Conexion. The methods share
' no state and each opens its own database object, so they can be called in any order, and a
' repeat call after the column exists changes nothing.
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports BE = TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports Newtonsoft.Json

Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Adds PORC_PERCEPCION to cabecera_documento as DECIMAL(12,2), which holds ten integer digits
    ''' and two decimals, so the largest value it stores is 9999999999.99.
    ''' </summary>
    Public Shared Function Campo_add_porc_percepcion_cabecera_documento() As Boolean
        ' The guard makes the method repeatable: any count above zero skips the DDL and reports
        ' success, so True does not tell the caller whether the column was created now or earlier.
        If (Existe_Campo("PORC_PERCEPCION", "cabecera_documento") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' No DEFAULT or NOT NULL clause is given, so rows already in the table hold NULL in
            ' the new column and code reading it must allow for that.
            Consulta = "ALTER TABLE cabecera_documento add PORC_PERCEPCION DECIMAL (12,2) "
            ' A fresh SqlDatabase is built on each call from the connection string in
            ' BE.General.Conexion; nothing is cached between these methods.
            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                ' CommandTimeout counts seconds, so this value lets an ALTER TABLE on a large or
                ' busy table run with practically no client-side time limit.
                query.CommandTimeout = 100000000
                ' ALTER TABLE affects no rows, so ExecuteNonQuery returns -1 for it; -1 is not
                ' zero, so a completed change yields True, and a failure arrives as an exception
                ' rather than as False.
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                ' Only the message text is carried over: callers get a plain Exception without the
                ' original SqlException type, error number, stack trace or inner exception, so
                ' they can tell failures apart only by their text.
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function


    ''' <summary>
    ''' Adds two columns in one batch, IMPORTE_PERCEPCION as DECIMAL(12,2) and FLAG_PERCEPCION as a
    ''' one-character flag.
    ''' </summary>
    Public Shared Function Campo_add_importe_percepcion_cabecera_documento() As Boolean
        ' Only IMPORTE_PERCEPCION is checked, so a database that already has it returns True here
        ' without looking at FLAG_PERCEPCION; the two columns are handled as a pair.
        If (Existe_Campo("IMPORTE_PERCEPCION", "cabecera_documento") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' The two statements are joined by a semicolon into one command text, so SQL Server
            ' runs them in a single round trip in the order written.
            Consulta = "ALTER TABLE cabecera_documento add IMPORTE_PERCEPCION DECIMAL(12,2);" +
                       "ALTER TABLE cabecera_documento add FLAG_PERCEPCION CHAR(1)"
            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                ' The batch still changes no rows, so -1 comes back and the result is True when
                ' both statements complete.
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function


    ''' <summary>
    ''' Adds an integer idtransaccion_percepcion column to detalle_documento, so each detail line
    ''' can hold one transaction number.
    ''' </summary>
    Public Shared Function Campo_add_idtransaccion_percepcion_detalle_documento() As Boolean
        If (Existe_Campo("IDTRANSACCION_PERCEPCION", "detalle_documento") > 0) Then
            Return True
        Else

            Dim Consulta As String
            Consulta = "alter table detalle_documento add idtransaccion_percepcion integer"
            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds FLAG_AGENTE_PERCEPCION to EMPRESAS as CHAR(1), a fixed one-character flag per company
    ''' row.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_AGENTE_PERCEPCION_EMPRESAS() As Boolean
        If (Existe_Campo("FLAG_AGENTE_PERCEPCION", "EMPRESAS") > 0) Then
            Return True
        Else

            Dim Consulta As String
            Consulta = "alter table EMPRESAS add FLAG_AGENTE_PERCEPCION CHAR(1)"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Several methods here extend movimiento_documento with cheque data. Each runs its own check
    ''' and ALTER, so a failure in one leaves the columns added by earlier calls in place.
    ''' </summary>
    Public Shared Function Campo_add_FECHA_EMISION_CHEQUE_movimiento_documento() As Boolean
        If (Existe_Campo("FECHA_EMISION_CHEQUE", "movimiento_documento") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' The datetime type keeps both date and time, so FECHA_EMISION_CHEQUE can carry a time
            ' of day along with the issue date.
            Consulta = "alter table movimiento_documento add  FECHA_EMISION_CHEQUE datetime"
            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_BANCO_CHEQUE_movimiento_documento() As Boolean
        If (Existe_Campo("BANCO_CHEQUE", "movimiento_documento") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' BANCO_CHEQUE is varchar(80): values longer than 80 characters do not fit, and
            ' shorter ones take only their own length.
            Consulta = "alter table movimiento_documento add  BANCO_CHEQUE varchar(80)"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_NUMERO_CHEQUE_movimiento_documento() As Boolean
        If (Existe_Campo("NUMERO_CHEQUE", "movimiento_documento") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' NUMERO_CHEQUE is stored as text rather than a number, so leading zeros are kept, for
            ' example 00012345, up to 20 characters.
            Consulta = "alter table movimiento_documento add  NUMERO_CHEQUE varchar(20)"
            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds FECHA_COBRANZA_CHEQUE as a DATETIME kept apart from the issue date, so a cheque can
    ''' record both when it was issued and when it was collected.
    ''' </summary>
    Public Shared Function Campo_add_FECHA_COBRANZA_CHEQUE_movimiento_documento() As Boolean
        If (Existe_Campo("FECHA_COBRANZA_CHEQUE", "movimiento_documento") > 0) Then
            Return True
        Else

            Dim Consulta As String
            Consulta = "alter table movimiento_documento add  FECHA_COBRANZA_CHEQUE DATETIME"
            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_numero_hbl_importaciones_cabecera() As Boolean
        If (Existe_Campo("numero_hbl", "importaciones_cabecera") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' NUMERO_HBL takes up to 40 characters of text per importaciones_cabecera row.
            Consulta = "alter table importaciones_cabecera add  NUMERO_HBL VARCHAR(40)"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_numero_contenedor_importaciones_cabecera() As Boolean
        If (Existe_Campo("numero_contenedor", "importaciones_cabecera") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' NUMERO_CONTENEDOR sits beside NUMERO_HBL with the same VARCHAR(40) size; it is added
            ' by its own call, so either column can exist without the other.
            Consulta = "alter table importaciones_cabecera add  NUMERO_CONTENEDOR VARCHAR(40)"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function


    Public Shared Function Campo_add_flag_vale_movimiento_documento() As Boolean
        If (Existe_Campo("flag_vale", "movimiento_documento") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' FLAG_VALE is a one-character flag; movements that existed before this call hold NULL
            ' in it until something writes the flag.
            Consulta = "alter table movimiento_documento add  FLAG_VALE CHAR(1)"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_flag_venta_personal_movimiento_documento() As Boolean
        If (Existe_Campo("flag_venta_personal", "movimiento_documento") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' Adds FLAG_VENTA_PERSONAL as CHAR(1), following the same guard and error path as
            ' FLAG_VALE above.
            Consulta = "alter table movimiento_documento add  FLAG_VENTA_PERSONAl CHAR(1)"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_IMPORTE_PERCEPCION_COMPRAS_ORDEN_CABECERA() As Boolean
        If (Existe_Campo("IMPORTE_PERCEPCION", "COMPRAS_ORDEN_CABECERA") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' IMPORTE_PERCEPCION here is DECIMAL(18,2), giving sixteen integer digits, wider than
            ' the DECIMAL(12,2) used for the column of the same name on cabecera_documento.
            Consulta = "alter table COMPRAS_ORDEN_CABECERA add  IMPORTE_PERCEPCION DECIMAL(18,2)"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_CODIGO_MONEDA_CHEQUE_movimiento_documento() As Boolean
        If (Existe_Campo("CODIGO_MONEDA_CHEQUE", "movimiento_documento") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' CODIGO_MONEDA_CHEQUE is CHAR(2), so a one-character code would be stored padded with
            ' a trailing space to two characters.
            Consulta = "alter table movimiento_documento add  CODIGO_MONEDA_CHEQUE CHAR(2)"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_IDTRANSACCION_NOTACREDITO_movimiento_documento() As Boolean
        If (Existe_Campo("IDTRANSACCION_NOTACREDITO", "movimiento_documento") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' Adds IDTRANSACCION_NOTACREDITO as a plain INTEGER; no foreign key or index is
            ' created with it.
            Consulta = "alter table movimiento_documento add  IDTRANSACCION_NOTACREDITO INTEGER"
            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function


    Public Shared Function Campo_add_TIPO_CAMBIO_PEDIDO_CABECERA() As Boolean
        If (Existe_Campo("TIPO_CAMBIO", "PEDIDO_CABECERA") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' TIPO_CAMBIO is DECIMAL(12,5), with seven integer digits and five decimals, so a rate
            ' such as 3.75125 is kept exactly and the maximum is 9999999.99999.
            Consulta = "alter table PEDIDO_CABECERA add  TIPO_CAMBIO DECIMAL(12,5)"
            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Several methods extend PEDIDO_DETALLE. They are independent, so any subset can be applied,
    ''' and each reports True once its own column exists.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_TITULO_PEDIDO_DETALLE() As Boolean
        If (Existe_Campo("FLAG_TITULO", "PEDIDO_DETALLE") > 0) Then
            Return True
        Else

            Dim Consulta As String
            Consulta = "alter table PEDIDO_DETALLE add  FLAG_TITULO CHAR(1)"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_IDOFERTA_PEDIDO_DETALLE() As Boolean
        If (Existe_Campo("IDOFERTA", "PEDIDO_DETALLE") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' IDOFERTA is an INT column holding one offer number per order line.
            Consulta = "alter table PEDIDO_DETALLE add IDOFERTA INT"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_OBS_PEDIDO_DETALLE() As Boolean
        If (Existe_Campo("OBS", "PEDIDO_DETALLE") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' OBS allows up to 200 characters of free text per order line.
            Consulta = "alter table PEDIDO_DETALLE add OBS VARCHAR(200)"
            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_PRECIO_TITULO_PEDIDO_DETALLE() As Boolean
        If (Existe_Campo("PRECIO_TITULO", "PEDIDO_DETALLE") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' PRECIO_TITULO is DECIMAL(18,8), with ten integer digits and eight decimals, so
            ' 1234567890.12345678 is the widest kind of value it keeps exactly.
            Consulta = "alter table PEDIDO_DETALLE add PRECIO_TITULO DECIMAL(18,8)"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_FLAG_EDITAR_FECHA_ENTRADA_OC_INVENTARIOS_PARAMETROS() As Boolean
        If (Existe_Campo("FLAG_EDITAR_FECHA_ENTRADA_OC", "INVENTARIOS_PARAMETROS") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' Adds a one-character setting column to INVENTARIOS_PARAMETROS; the next two methods
            ' add further settings to the same table through separate calls.
            Consulta = "alter table INVENTARIOS_PARAMETROS add FLAG_EDITAR_FECHA_ENTRADA_OC CHAR(1)"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_FLAG_BLOQUEAR_PERIODO_INVENTARIOS_PAREMETROS() As Boolean
        If (Existe_Campo("FLAG_BLOQUEAR_PERIODO", "INVENTARIOS_PARAMETROS") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' FLAG_BLOQUEAR_PERIODO and the FECHA_BLOQUEO_PERIODO column added below are separate
            ' calls, so adding one does not add the other.
            Consulta = "alter table INVENTARIOS_PARAMETROS add FLAG_BLOQUEAR_PERIODO CHAR(1)"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_FECHA_BLOQUEO_PERIODO_INVENTARIOS_PARAMETROS() As Boolean
        If (Existe_Campo("FECHA_BLOQUEO_PERIODO", "INVENTARIOS_PARAMETROS") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' FECHA_BLOQUEO_PERIODO is DATETIME, so it keeps a time of day as well as the date.
            Consulta = "alter table INVENTARIOS_PARAMETROS add FECHA_BLOQUEO_PERIODO DATETIME"

            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_IDPROMOCION_CABECERA_DOCUMENTO() As Boolean
        If (Existe_Campo("IDPROMOCION", "CABECERA_DOCUMENTO") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' Adds IDPROMOCION as an int on CABECERA_DOCUMENTO so a document header can carry one
            ' promotion number.
            Consulta = "alter table CABECERA_DOCUMENTO add IDPROMOCION int"
            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_FLAG_PROMOCION_DETALLE_DOCUMENTO() As Boolean
        If (Existe_Campo("FLAG_PROMOCION", "DETALLE_DOCUMENTO") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' FLAG_PROMOCION is a one-character flag on each DETALLE_DOCUMENTO line, separate from
            ' the header's IDPROMOCION added above.
            Consulta = "alter table DETALLE_DOCUMENTO add FLAG_PROMOCION CHAR(1)"
            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_idtipotarjeta_puntos_cabecera() As Boolean
        If (Existe_Campo("IDTIPOTARJETA", "puntos_cabecera") > 0) Then
            Return True
        Else

            Dim Consulta As String
            ' Adds IDTIPOTARJETA as an INT to puntos_cabecera; existing rows hold NULL in it until
            ' they are updated.
            Consulta = "alter table puntos_cabecera add IDTIPOTARJETA INT"
            Dim db As New SqlDatabase(BE.General.Conexion)
            Dim query As DbCommand = db.GetSqlStringCommand(Consulta)

            Try
                query.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(query) <> 0)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function


End Class
