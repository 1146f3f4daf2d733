' Brings an existing SQL Server schema up to date by adding columns that may be missing from
' tables such as puntos_parametros, puntos_movimiento, CABECERA_DOCUMENTO, COMPRAS_ORDEN_CABECERA
' and m_personas_cuenta_banco. Every function follows the same steps: it asks Existe_Campo about
' one column on one table, returns True at once when the answer is above zero, and otherwise opens
' a SqlDatabase on General.Conexion and runs a single literal ALTER TABLE ... ADD statement. The
' functions are Shared and keep no state between calls. Each one can run on its own, in any order,
' and does nothing once its column exists. A failure reaches the caller as a new Exception that
' carries only the database message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports System.Data.Common
Partial Public Class Actualizar_BD_DAO


#Region "Puntos Parametros"

    ''' <summary>
    ''' Adds IDPARAMETRO INTEGER to puntos_parametros when it is missing. Returns True without
    ''' touching the schema if the column is already there, and otherwise returns the Boolean form
    ''' of the ALTER's result.
    ''' </summary>
    Public Shared Function Campo_add_IDPARAMETRO_puntos_parametros() As Boolean
        ' Existe_Campo takes the column name first and the table name second. Any result greater
        ' than zero counts as present. Zero or a negative value falls through to the ALTER branch.
        If Existe_Campo("IDPARAMETRO", "puntos_parametros") > 0 Then
            Return True
        Else
            ' The statement is fixed text with no caller input, so it needs no parameters. No
            ' DEFAULT or NULL clause is given, so the new column's nullability and starting
            ' contents follow the server's own rules.
            Dim sCommand As String = "alter table puntos_parametros add IDPARAMETRO INTEGER"
            ' A new SqlDatabase is built on every call from the connection string in
            ' General.Conexion. Nothing is cached or shared between the functions in this class.
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                ' CommandTimeout counts seconds. 100000000 s is about 1,157 days (100000000 /
                ' 86400), so the client in practice never abandons an ALTER that is waiting for
                ' locks on a busy table.
                dbCommand.CommandTimeout = 100000000
                ' ExecuteNonQuery returns an Integer, which is narrowed to Boolean here. A result
                ' of 0 gives False, and any other value, negative ones included, gives True.
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                ' Only the message text is carried forward. The original exception type and its
                ' stack trace are not attached as an InnerException, so callers can only catch the
                ' general Exception type.
                Throw New Exception(ex.Message)
            End Try
            ' This line is reached only when ExecuteNonQuery did not throw. A False result means
            ' the server reported zero, not that the ALTER failed.
            Return IsUpdated

        End If
    End Function
    ''' <summary>
    ''' Adds IDEMPRESA INTEGER to puntos_parametros. The check is only about this one column, so
    ''' this call is independent of whether IDPARAMETRO was added earlier.
    ''' </summary>
    Public Shared Function Campo_add_IDEMPRESA_puntos_parametros() As Boolean
        If Existe_Campo("IDEMPRESA", "puntos_parametros") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table puntos_parametros add IDEMPRESA INTEGER"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function
    ''' <summary>
    ''' Adds CODIGO_ESTADO CHAR(2) to puntos_parametros. CHAR is fixed width, so a one-letter value
    ''' such as 'A' is stored padded to two characters ('A ').
    ''' </summary>
    Public Shared Function Campo_add_CODIGO_ESTADO_puntos_parametros() As Boolean
        If Existe_Campo("CODIGO_ESTADO", "puntos_parametros") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table puntos_parametros add CODIGO_ESTADO CHAR(2)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

#End Region

#Region "Puntos Movimientos"
    ''' <summary>
    ''' Adds IDSUCURSAL INTEGER to puntos_movimiento when Existe_Campo reports it absent for that
    ''' table.
    ''' </summary>
    Public Shared Function Campo_add_IDSUCURSAL_puntos_movimiento() As Boolean
        If Existe_Campo("IDSUCURSAL", "puntos_movimiento") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table puntos_movimiento add IDSUCURSAL INTEGER"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

#End Region

#Region "Cabecera Documento"
    ''' <summary>
    ''' Adds PUNTOS_APLICADOS DECIMAL(18,8) to CABECERA_DOCUMENTO. Its pattern is the same as the
    ''' functions above, with only the table, column and type changed.
    ''' </summary>
    Public Shared Function Campo_add_PUNTOS_APLICADOS_CABECERA_DOCUMENTO() As Boolean
        If Existe_Campo("PUNTOS_APLICADOS", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        Else
            ' DECIMAL(18,8) allows 18 digits with 8 after the point, leaving 10 before it. The
            ' largest value is 9999999999.99999999, and 12.5 is stored as 12.50000000.
            Dim sCommand As String = "alter table CABECERA_DOCUMENTO add PUNTOS_APLICADOS DECIMAL(18,8)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

    ''' <summary>
    ''' Adds PUNTOS_GANADOS to CABECERA_DOCUMENTO with the same DECIMAL(18,8) as PUNTOS_APLICADOS,
    ''' so the two columns share range and scale.
    ''' </summary>
    Public Shared Function Campo_add_PUNTOS_GANADOS_CABECERA_DOCUMENTO() As Boolean
        If Existe_Campo("PUNTOS_GANADOS", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table CABECERA_DOCUMENTO add PUNTOS_GANADOS DECIMAL(18,8)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function
#End Region

#Region "Transacción punto"
    ''' <summary>
    ''' Adds IDTRANSACCION INTEGER to puntos_movimiento. It checks and alters the same table as the
    ''' IDSUCURSAL, IDEMPRESA and IDPERSONA functions, but each of them tests only its own column.
    ''' </summary>
    Public Shared Function Campo_add_IDTRANSACCION_puntos_movimiento() As Boolean
        If Existe_Campo("IDTRANSACCION", "puntos_movimiento") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table puntos_movimiento add IDTRANSACCION INTEGER"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function
#End Region

#Region "Puntos Cabecera"

    ''' <summary>
    ''' Adds IDEMPRESA INTEGER to puntos_movimiento. The same column name also exists as a check on
    ''' puntos_parametros, but Existe_Campo is asked about puntos_movimiento here, so the two tables
    ''' are handled separately.
    ''' </summary>
    Public Shared Function Campo_add_IDEMPRESA_puntos_movimiento() As Boolean
        If Existe_Campo("IDEMPRESA", "puntos_movimiento") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table puntos_movimiento add IDEMPRESA INTEGER"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function
#End Region

#Region "Puntos movimiento"
    ''' <summary>
    ''' Adds IDPERSONA INTEGER to puntos_movimiento. A separate function further down adds the same
    ''' column to puntos_cabecera.
    ''' </summary>
    Public Shared Function Campo_add_IDPERSONA_puntos_movimiento() As Boolean
        If Existe_Campo("IDPERSONA", "puntos_movimiento") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table puntos_movimiento add IDPERSONA INTEGER"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

#End Region

#Region "Movimiento Documento"
    ''' <summary>
    ''' Adds IDVALE to movimiento_documento. The lowercase 'integer' in the statement does not
    ''' matter, because SQL Server type keywords are case-insensitive.
    ''' </summary>
    Public Shared Function Campo_add_IDVALE_movimiento_documento() As Boolean
        If Existe_Campo("IDVALE", "movimiento_documento") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table movimiento_documento add IDVALE integer"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function
#End Region

#Region "Vales de consumo"

    ''' <summary>
    ''' Adds FLAG_APLICADO CHAR(1) to vales_consumo. The extra space after 'table' in the statement
    ''' is ignored by the SQL parser.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_APLICADO_vales_consumo() As Boolean
        If Existe_Campo("FLAG_APLICADO", "vales_consumo") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table  vales_consumo add FLAG_APLICADO CHAR(1)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

#End Region

#Region "Compras Orden Cabecera"
    ''' <summary>
    ''' Adds IDADJUNTAR to COMPRAS_ORDEN_CABECERA. INT here and INTEGER elsewhere name the same SQL
    ''' Server type.
    ''' </summary>
    Public Shared Function Campo_add_IDADJUNTAR_COMPRAS_ORDEN_CABECERA() As Boolean
        If Existe_Campo("IDADJUNTAR", "COMPRAS_ORDEN_CABECERA") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table  COMPRAS_ORDEN_CABECERA add IDADJUNTAR INT"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function
#End Region

#Region "Compras Orden Detalles"
    ''' <summary>
    ''' Both the existence check and the ALTER name COMPRAS_ORDEN_DETALLE, so they agree on the
    ''' table that receives IDPROYECTO INT.
    ''' </summary>
    Public Shared Function Campo_add_IDPROYECTO_COMPRAS_ORDEN_DETALLES() As Boolean
        If Existe_Campo("IDPROYECTO", "COMPRAS_ORDEN_DETALLE") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table  COMPRAS_ORDEN_DETALLE add IDPROYECTO INT"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function
#End Region

#Region "Compras Orden Cabecera"
    ''' <summary>
    ''' Adds PORCENTAJE_AVANCE DECIMAL(12,2) to COMPRAS_ORDEN_CABECERA.
    ''' </summary>
    Public Shared Function Campo_add_PORCENTAJE_AVANCE_COMPRAS_ORDEN_CABECERA() As Boolean
        If Existe_Campo("PORCENTAJE_AVANCE", "COMPRAS_ORDEN_CABECERA") > 0 Then
            Return True
        Else
            ' DECIMAL(12,2) keeps 10 digits before the point and 2 after. For example, 37.456 is
            ' rounded on insert to 37.46, and the largest value is 9999999999.99.
            Dim sCommand As String = "alter table COMPRAS_ORDEN_CABECERA add PORCENTAJE_AVANCE DECIMAL(12,2)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

    ''' <summary>
    ''' Adds IMPORTE_AVANCE to COMPRAS_ORDEN_CABECERA with the same DECIMAL(12,2) as
    ''' PORCENTAJE_AVANCE. It runs its own check and ALTER, separate from that column.
    ''' </summary>
    Public Shared Function Campo_add_IMPORTE_AVANCE_COMPRAS_ORDEN_CABECERA() As Boolean
        If Existe_Campo("IMPORTE_AVANCE", "COMPRAS_ORDEN_CABECERA") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table COMPRAS_ORDEN_CABECERA add IMPORTE_AVANCE DECIMAL(12,2)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function
#End Region


#Region "Personas Cuenta Banco"

    ''' <summary>
    ''' Adds FLAG_CTS CHAR(1) to m_personas_cuenta_banco. The column holds exactly one character per
    ''' row.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_CTS_m_personas_cuenta_banco() As Boolean
        If Existe_Campo("FLAG_CTS", "m_personas_cuenta_banco") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table m_personas_cuenta_banco add FLAG_CTS CHAR(1)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

    ''' <summary>
    ''' Adds FLAG_PROVEEDORES CHAR(1) to m_personas_cuenta_banco, following the same
    ''' check-then-alter steps as FLAG_CTS.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_PROVEEDORES_m_personas_cuenta_banco() As Boolean
        If Existe_Campo("FLAG_PROVEEDORES", "m_personas_cuenta_banco") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table m_personas_cuenta_banco add FLAG_PROVEEDORES CHAR(1)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

    ''' <summary>
    ''' The column that is checked and added is CCI on m_personas_cuenta_banco. That is the name
    ''' used in both the Existe_Campo call and the ALTER.
    ''' </summary>
    Public Shared Function Campo_add_CCI_PROVEEDORES_m_personas_cuenta_banco() As Boolean
        If Existe_Campo("CCI", "m_personas_cuenta_banco") > 0 Then
            Return True
        Else
            ' Unlike the CHAR flags, VARCHAR(50) does not pad. A 20-character value takes 20
            ' characters, and anything over 50 is rejected on insert.
            Dim sCommand As String = "alter table m_personas_cuenta_banco add CCI VARCHAR(50)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

#End Region

#Region "Cabecera Documento"
    ''' <summary>
    ''' Adds IDVOUCHER_COBRANZA INT to CABECERA_DOCUMENTO, alongside the two DECIMAL points columns
    ''' added earlier.
    ''' </summary>
    Public Shared Function Campo_add_IDVOUCHER_COBRANZA_CABECERA_DOCUMENTO() As Boolean
        If Existe_Campo("IDVOUCHER_COBRANZA", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table CABECERA_DOCUMENTO add IDVOUCHER_COBRANZA INT"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

#End Region

#Region "Cabecera Documento"
    ''' <summary>
    ''' Both the existence check and the ALTER target puntos_parametros, so FLAG_REDONDEO CHAR(1) is
    ''' added to that table.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_REDONDEO_CABECERA_DOCUMENTO() As Boolean
        If Existe_Campo("FLAG_REDONDEO", "puntos_parametros") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table puntos_parametros add FLAG_REDONDEO CHAR(1)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

#End Region

#Region "Almacén Movimientos"


    ''' <summary>
    ''' Adds FLAG_PARTIDA_CONSUMO CHAR(1) to ALMACENES_MOVIMIENTOS when Existe_Campo returns zero or
    ''' less for it.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_PARTIDA_CONSUMO_ALMACENES_MOVIMIENTOS() As Boolean
        If Existe_Campo("FLAG_PARTIDA_CONSUMO", "ALMACENES_MOVIMIENTOS") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table ALMACENES_MOVIMIENTOS add FLAG_PARTIDA_CONSUMO CHAR(1)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

#End Region

#Region "Productos"
    ''' <summary>
    ''' Adds FLAG_REQUIERE_LOTE CHAR(1) to productos. A later function adds a column of the same
    ''' name to ALMACENES_MOVIMIENTOS, and each function tests only its own table.
    ''' </summary>
    Public Shared Function Campo_add_flag_requiere_lote_productos() As Boolean
        If Existe_Campo("FLAG_REQUIERE_LOTE", "productos") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table productos add FLAG_REQUIERE_LOTE CHAR(1)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function
#End Region


#Region "Compra Orden Detalle"

    ''' <summary>
    ''' Adds FLAG_INVENTARIO CHAR(1) to COMPRAS_ORDEN_DETALLE, the same table that the IDPROYECTO
    ''' function alters.
    ''' </summary>
    Public Shared Function Campo_add_flag_inventario_compras_orden_detalle() As Boolean
        If Existe_Campo("FLAG_INVENTARIO", "COMPRAS_ORDEN_DETALLE") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table COMPRAS_ORDEN_DETALLE add FLAG_INVENTARIO CHAR(1)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

#End Region


#Region "Puntos Cabecera"
    ''' <summary>
    ''' Adds IDPERSONA INTEGER to puntos_cabecera. The check names puntos_cabecera, so an IDPERSONA
    ''' already present on puntos_movimiento does not stop this ALTER.
    ''' </summary>
    Public Shared Function Campo_add_IDPERSONA_puntos_cabecera() As Boolean
        If Existe_Campo("IDPERSONA", "puntos_cabecera") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table puntos_cabecera add IDPERSONA INTEGER"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function
#End Region

#Region "MPersonas"


    ''' <summary>
    ''' Adds CENTRO_COSTO INTEGER to M_PERSONAS. The table name is written in upper case in both the
    ''' check and the statement.
    ''' </summary>
    Public Shared Function Campo_add_centro_costo_m_personas() As Boolean
        If Existe_Campo("CENTRO_COSTO", "M_PERSONAS") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table M_PERSONAS add CENTRO_COSTO INTEGER"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

#End Region

#Region "Movimiento Documento"


    ''' <summary>
    ''' Adds a MOVIMIENTO_CUENTA_BANCO INT column to movimiento_documento after asking Existe_Campo
    ''' about movimiento_cuenta_banco on that table.
    ''' </summary>
    Public Shared Function Campo_add_movimiento_cuenta_banco_movimiento_documento() As Boolean
        If Existe_Campo("movimiento_cuenta_banco", "movimiento_documento") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table movimiento_documento add MOVIMIENTO_CUENTA_BANCO INT"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function
#End Region

#Region "Almacen Movimiento"

    ''' <summary>
    ''' Adds FLAG_REQUIERE_LOTE CHAR(1) to ALMACENES_MOVIMIENTOS. Like every function in this class,
    ''' it returns True immediately on later calls once the column exists.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_REQUIERE_LOTE_ALMACENES_MOVIMIENTOS() As Boolean
        If Existe_Campo("FLAG_REQUIERE_LOTE", "ALMACENES_MOVIMIENTOS") > 0 Then
            Return True
        Else
            Dim sCommand As String = "alter table ALMACENES_MOVIMIENTOS add FLAG_REQUIERE_LOTE CHAR(1)"
            Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
            Dim dbCommand As System.Data.Common.DbCommand

            dbCommand = db.GetSqlStringCommand(sCommand)
            Dim IsUpdated As Boolean
            Try
                dbCommand.CommandTimeout = 100000000
                IsUpdated = db.ExecuteNonQuery(dbCommand)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return IsUpdated

        End If
    End Function

#End Region
End Class
