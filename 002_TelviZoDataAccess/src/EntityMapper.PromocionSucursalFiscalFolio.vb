' Adds missing columns to existing SQL Server tables, with one shared function per schema change
' in the partial EntityMapper class. Each function first asks Existe_Campo about one marker column
' on one table. When that returns more than zero, the function returns True without touching the
' database. Otherwise it sends one or more ALTER TABLE statements as a single batch through an
' Enterprise Library SqlDatabase built from BusinessEntities.General.Conexion. In each batch the
' marker column is the first one added, so any later statements run only when that first column is
' absent.
Imports System.Data.Common
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient
Imports TelviZo.Utilitarios
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class EntityMapper


    ''' <summary>
    ''' Adds a FECHA_FIN DATETIME column to PROMOCION_LIQUIDACIONES unless Existe_Campo already
    ''' reports it; every function below repeats this guard-then-alter shape.
    ''' </summary>
    Public Shared Function Campo_add_FECHA_FIN_PROMOCION_LIQUIDACIONES() As Boolean
        If Existe_Campo("FECHA_FIN", "PROMOCION_LIQUIDACIONES") > 0 Then
            Return True
        End If

        Dim Sql As String = ""
        Sql &= "alter table PROMOCION_LIQUIDACIONES add FECHA_FIN DATETIME;"
        Dim dtb As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = dtb.GetSqlStringCommand(Sql)
        Try
            ' CommandTimeout is measured in seconds, so this value keeps ADO.NET from abandoning a
            ' slow ALTER on a large or locked table.
            command.CommandTimeout = 100000000
            ' The function yields True both on the early return and after a successful ALTER,
            ' because ExecuteNonQuery returns -1 for DDL statements, which is nonzero.
            Return dtb.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            ' Callers receive a bare Exception holding only the message text; the original
            ' exception type, such as a SqlException, and its stack are not attached.
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Campo_add_OBSERVACION_DOCUMENTOS() As Boolean
        If Existe_Campo("OBSERVACION_DOCUMENTOS", "M_CUENTABANCO") > 0 Then
            Return True
        End If

        Dim Sql As String = ""
        Sql &= "alter table M_CUENTABANCO add OBSERVACION_DOCUMENTOS VARCHAR(150);"
        Dim dtb As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = dtb.GetSqlStringCommand(Sql)
        Try
            command.CommandTimeout = 100000000
            Return dtb.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_FLAG_CD_ALMACENES() As Boolean
        If Existe_Campo("FLAG_CD", "ALMACENES") > 0 Then
            Return True
        End If

        Dim Sql As String = ""
        ' This CHAR(1) flag, like the later flag columns, is added without NOT NULL or a default,
        ' so existing rows read NULL until code writes a value.
        Sql &= "alter table ALMACENES add FLAG_CD CHAR(1);"
        Dim dtb As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = dtb.GetSqlStringCommand(Sql)
        Try
            command.CommandTimeout = 100000000
            Return dtb.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_RESTRICCIONES_PROMOCION_VALE_AUTOMATICO() As Boolean
        ' Only RESTRICCIONES is checked; IDTRANSACCION_APLICACION is added in the same batch, so
        ' both columns are created on the run where RESTRICCIONES is missing.
        If Existe_Campo("RESTRICCIONES", "promocion_vale_automatico") > 0 Then
            Return True
        End If

        Dim Sql As String = ""
        Sql &= "alter table promocion_vale_automatico add RESTRICCIONES VARCHAR(2000);"
        Sql &= "alter table promocion_vale_automatico add IDTRANSACCION_APLICACION INT;"

        Dim dtb As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = dtb.GetSqlStringCommand(Sql)
        Try
            command.CommandTimeout = 100000000
            Return dtb.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Campo_add_DIAS_VENCIMIENTO_compras_parametros() As Boolean
        ' DIAS_VENCIMIENTO_LOCAL serves as the marker, and DIAS_VENCIMIENTO_EXTERIOR is added
        ' alongside it in the same batch.
        If Existe_Campo("DIAS_VENCIMIENTO_LOCAL", "compras_parametros") > 0 Then
            Return True
        End If

        Dim Sql As String = ""
        Sql &= "alter table compras_parametros add DIAS_VENCIMIENTO_LOCAL int;"
        Sql &= "alter table compras_parametros add DIAS_VENCIMIENTO_EXTERIOR int;"

        Dim dtb As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = dtb.GetSqlStringCommand(Sql)
        Try
            command.CommandTimeout = 100000000
            Return dtb.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function



    Public Shared Function Campo_add_idsucursal_fiscal_empresas() As Boolean
        If Existe_Campo("idsucursal_fiscal", "empresas") > 0 Then
            Return True
        End If

        Dim Sql As String = ""
        Sql &= "alter table empresas add idsucursal_fiscal int;"
        Sql &= "alter table empresas add idsucursal_cd int;"
        ' This statement targets documentos_series, not the checked table, so
        ' flag_transferencia_tiendas is added only while empresas still lacks idsucursal_fiscal;
        ' as the last statement of the batch it needs no trailing semicolon.
        Sql &= "alter table documentos_series add flag_transferencia_tiendas char(1)"

        Dim dtb As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = dtb.GetSqlStringCommand(Sql)
        Try
            command.CommandTimeout = 100000000
            Return dtb.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Campo_add_IDKARDEX_ORIGEN_TRANSITO_CABECERA_KARDEX() As Boolean
        If Existe_Campo("IDKARDEX_ORIGEN_TRANSITO", "CABECERA_KARDEX") > 0 Then
            Return True
        End If

        Dim Sql As String = ""
        Sql &= "alter table CABECERA_KARDEX ADD IDKARDEX_ORIGEN_TRANSITO int;"
        Sql &= "alter table CABECERA_KARDEX ADD IDKARDEX_ORIGEN_TRANSITO_IDKARDEXORIGEN  int;"

        Dim dtb As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = dtb.GetSqlStringCommand(Sql)
        Try
            command.CommandTimeout = 100000000
            Return dtb.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Campo_add_FLAG_PREDISTRIBUIDA_COMPRAS_ORDEN_CABECERA() As Boolean
        If Existe_Campo("FLAG_PREDISTRIBUIDA", "COMPRAS_ORDEN_CABECERA") > 0 Then
            Return True
        End If

        Dim Sql As String = ""
        Sql &= "alter table COMPRAS_ORDEN_CABECERA add FLAG_PREDISTRIBUIDA CHAR(1);"
        ' m_marcas.FLAG_MARCA_TIENDA depends on the COMPRAS_ORDEN_CABECERA check, so it is created
        ' only on the run that adds FLAG_PREDISTRIBUIDA.
        Sql &= "alter table m_marcas add FLAG_MARCA_TIENDA CHAR(1)"

        Dim dtb As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = dtb.GetSqlStringCommand(Sql)
        Try
            command.CommandTimeout = 100000000
            Return dtb.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_add_TIPO_NOTACREDITO_cabecera_documento() As Boolean
        If Existe_Campo("TIPO_NOTACREDITO", "cabecera_documento") > 0 Then
            Return True
        End If

        Dim Sql As String = ""
        Sql &= "alter table cabecera_documento add TIPO_NOTACREDITO INT;"
        ' In the same way, FAMILIA_CATEGORIAS.FLAG_CATEGORIA_COMERCIAL is added only when
        ' cabecera_documento lacks TIPO_NOTACREDITO.
        Sql &= "alter table FAMILIA_CATEGORIAS add FLAG_CATEGORIA_COMERCIAL CHAR(1)"

        Dim dtb As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = dtb.GetSqlStringCommand(Sql)
        Try
            command.CommandTimeout = 100000000
            Return dtb.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Campo_add_FOLIO_cabecera_kardex() As Boolean
        If Existe_Campo("FOLIO", "CABECERA_KARDEX") > 0 Then
            Return True
        End If

        Dim Sql As String = ""
        ' This is a single-column change, and FOLIO holds up to 20 characters.
        Sql &= "alter table CABECERA_KARDEX add FOLIO varchar(20);"


        Dim dtb As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim command As DbCommand = dtb.GetSqlStringCommand(Sql)
        Try
            command.CommandTimeout = 100000000
            Return dtb.ExecuteNonQuery(command) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
