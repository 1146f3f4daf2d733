Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Each Campo_add method is an upgrade step that returns True without touching the schema when
    ''' Existe_Campo reports the column. Running it again therefore changes nothing.
    ''' </summary>
    Public Shared Function Campo_add_IDTRANSACCION_vales_consumo() As Boolean
        ' Existe_Campo takes the column name first and the table second. Any result above zero
        ' counts as present, so only zero or less reaches the ALTER below.
        If Existe_Campo("IDTRANSACCION", "vales_consumo") > 0 Then
            Return True
        Else
            ' The column is added nullable and without a default, so existing rows get NULL and
            ' the ALTER does not fail on a populated table.
            Dim sql As String = "alter table vales_consumo add IDTRANSACCION INT;"
            ' A new SqlDatabase is built on each call from the connection string held in
            ' BusinessEntities.General.Conexion at that moment. The change therefore lands in
            ' whichever database that value names when the method runs.
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            ' GetSqlStringCommand yields a plain text command with no parameters. Table and column
            ' names are fixed literals, so nothing from callers reaches the SQL.
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Try
                ' CommandTimeout is in seconds. 100000000 s is about 1157 days, so the client in
                ' effect waits as long as the server takes to finish the ALTER.
                cmd.CommandTimeout = 100000000
                ' ExecuteNonQuery returns -1 for ALTER TABLE, so a successful change yields True.
                ' A failed change surfaces as an exception rather than False.
                Return db.ExecuteNonQuery(cmd) <> 0
            Catch ex As Exception
                ' Callers get a plain Exception that carries only ex.Message, not the provider's
                ' own exception type. Upstream handlers therefore have to catch Exception and can
                ' only inspect the message text.
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_FLAG_AUTOMATICO_vales_consumo() As Boolean
        ' This check is independent of the IDTRANSACCION check on the same table, so the two
        ' vales_consumo columns can be added on separate runs and in either order.
        If Existe_Campo("FLAG_AUTOMATICO", "vales_consumo") > 0 Then
            Return True
        Else
            ' Existing rows read FLAG_AUTOMATICO as NULL. Code reading it must handle NULL as well
            ' as whatever single character the flag is later set to.
            Dim sql As String = "alter table vales_consumo add FLAG_AUTOMATICO CHAR(1);"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_IDMOTIVO_promocion_vale_automatico() As Boolean
        ' IDMOTIVO goes into promocion_vale_automatico, the same table
        ' Campo_add_RESTRICCIONES_PROMOCION_VALE_AUTOMATICO alters. Each method checks its own
        ' column, so they may run in either order.
        If Existe_Campo("IDMOTIVO", "promocion_vale_automatico") > 0 Then
            Return True
        Else
            ' INTEGER is the SQL Server synonym for INT, so IDMOTIVO gets the same type as the INT
            ' columns added elsewhere in this class.
            Dim sql As String = "alter table promocion_vale_automatico add IDMOTIVO INTEGER;"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_FECHA_FIN_PROMOCION_LIQUIDACIONES() As Boolean
        If Existe_Campo("FECHA_FIN", "PROMOCION_LIQUIDACIONES") > 0 Then
            Return True
        Else
            ' DATETIME accepts dates from 1753 onward with roughly 3 ms precision. An earlier date
            ' such as year 1700 is rejected by the server, and existing rows start as NULL.
            Dim sql As String = "alter table PROMOCION_LIQUIDACIONES add FECHA_FIN DATETIME;"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_OBSERVACION_DOCUMENTOS() As Boolean
        ' The column goes into M_CUENTABANCO, a table the method name does not mention.
        If Existe_Campo("OBSERVACION_DOCUMENTOS", "M_CUENTABANCO") > 0 Then
            Return True
        Else
            ' VARCHAR(150) caps OBSERVACION_DOCUMENTOS at 150 characters. Under default settings a
            ' 151-character note is rejected on insert or update rather than stored.
            Dim sql As String = "alter table M_CUENTABANCO add OBSERVACION_DOCUMENTOS VARCHAR(150);"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_FLAG_CD_ALMACENES() As Boolean
        If Existe_Campo("FLAG_CD", "ALMACENES") > 0 Then
            Return True
        Else
            ' FLAG_CD follows the same single-character flag pattern as FLAG_AUTOMATICO. ALMACENES
            ' rows already present read back NULL until something sets the flag.
            Dim sql As String = "alter table ALMACENES add FLAG_CD CHAR(1);"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_RESTRICCIONES_PROMOCION_VALE_AUTOMATICO() As Boolean
        If Existe_Campo("RESTRICCIONES", "promocion_vale_automatico") > 0 Then
            Return True
        Else
            ' Only RESTRICCIONES is checked. IDTRANSACCION_APLICACION is added in the same batch
            ' and is taken to exist whenever RESTRICCIONES does.
            Dim sql As String = "alter table promocion_vale_automatico add RESTRICCIONES VARCHAR(2000);alter table promocion_vale_automatico add IDTRANSACCION_APLICACION INT;"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Try
                cmd.CommandTimeout = 100000000
                ' ExecuteNonQuery sends both statements as one batch. With only DDL in it the
                ' reported count stays -1, so True still means the whole batch finished without
                ' error.
                Return db.ExecuteNonQuery(cmd) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_DIAS_VENCIMIENTO_compras_parametros() As Boolean
        If Existe_Campo("DIAS_VENCIMIENTO_LOCAL", "compras_parametros") > 0 Then
            Return True
        Else
            ' DIAS_VENCIMIENTO_EXTERIOR depends on the check for DIAS_VENCIMIENTO_LOCAL and is
            ' added only alongside it.
            Dim sql As String = "alter table compras_parametros add DIAS_VENCIMIENTO_LOCAL int;alter table compras_parametros add DIAS_VENCIMIENTO_EXTERIOR int;"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_idsucursal_fiscal_empresas() As Boolean
        If Existe_Campo("idsucursal_fiscal", "empresas") > 0 Then
            Return True
        Else
            ' One check on empresas.idsucursal_fiscal gates three columns across two tables,
            ' including documentos_series.flag_transferencia_tiendas.
            Dim sql As String = "alter table empresas add idsucursal_fiscal int;alter table empresas add idsucursal_cd int;alter table documentos_series add flag_transferencia_tiendas char(1)"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Try
                cmd.CommandTimeout = 100000000
                ' The batch touches both empresas and documentos_series, so both tables must exist
                ' in the target database. If either ALTER errors, the exception surfaces through
                ' the catch below instead of a False result.
                Return db.ExecuteNonQuery(cmd) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_IDKARDEX_ORIGEN_TRANSITO_CABECERA_KARDEX() As Boolean
        ' CABECERA_KARDEX is also the table Campo_add_FOLIO_cabecera_kardex alters. The two
        ' methods check different columns, so their outcomes do not depend on each other or on
        ' call order.
        If Existe_Campo("IDKARDEX_ORIGEN_TRANSITO", "CABECERA_KARDEX") > 0 Then
            Return True
        Else
            ' Both kardex columns are added together, but only IDKARDEX_ORIGEN_TRANSITO is
            ' checked.
            Dim sql As String = "alter table CABECERA_KARDEX ADD IDKARDEX_ORIGEN_TRANSITO int;alter table CABECERA_KARDEX ADD IDKARDEX_ORIGEN_TRANSITO_IDKARDEXORIGEN  int;"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_FLAG_PREDISTRIBUIDA_COMPRAS_ORDEN_CABECERA() As Boolean
        If Existe_Campo("FLAG_PREDISTRIBUIDA", "COMPRAS_ORDEN_CABECERA") > 0 Then
            Return True
        Else
            ' m_marcas.FLAG_MARCA_TIENDA is gated by a column of COMPRAS_ORDEN_CABECERA. It is
            ' added only when FLAG_PREDISTRIBUIDA is missing.
            Dim sql As String = "alter table COMPRAS_ORDEN_CABECERA add FLAG_PREDISTRIBUIDA CHAR(1);alter table m_marcas add FLAG_MARCA_TIENDA CHAR(1)"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Try
                cmd.CommandTimeout = 100000000
                ' The command carries ALTERs for two unrelated tables, COMPRAS_ORDEN_CABECERA and
                ' m_marcas. This single call is the only place either column is created in this
                ' class.
                Return db.ExecuteNonQuery(cmd) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    Public Shared Function Campo_add_TIPO_NOTACREDITO_cabecera_documento() As Boolean
        ' The batch below pairs an INT column on cabecera_documento with a CHAR(1) flag on
        ' FAMILIA_CATEGORIAS. Both arrive as NULL in the existing rows of their tables.
        If Existe_Campo("TIPO_NOTACREDITO", "cabecera_documento") > 0 Then
            Return True
        Else
            ' FAMILIA_CATEGORIAS.FLAG_CATEGORIA_COMERCIAL is likewise added only when
            ' cabecera_documento lacks TIPO_NOTACREDITO.
            Dim sql As String = "alter table cabecera_documento add TIPO_NOTACREDITO INT;alter table FAMILIA_CATEGORIAS add FLAG_CATEGORIA_COMERCIAL CHAR(1)"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' FOLIO is the only column this method adds. Unlike the batched methods above, its single
    ''' existence check therefore covers everything the method changes.
    ''' </summary>
    Public Shared Function Campo_add_FOLIO_cabecera_kardex() As Boolean
        If Existe_Campo("FOLIO", "CABECERA_KARDEX") > 0 Then
            Return True
        Else
            ' FOLIO holds at most 20 characters. Under default SQL Server settings a longer value
            ' fails with a truncation error on insert or update.
            Dim sql As String = "alter table CABECERA_KARDEX add FOLIO varchar(20);"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
            Try
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

End Class
