' Brings an existing SQL Server database up to the schema and reference data the application
' expects, one change per shared function: adding a column, widening one, creating a table or
' correcting a few geographic rows. Every function first asks Existe_Campo or Existe_Tabla whether
' its change is already present or cannot apply, and in that case returns True without touching
' the database, so each can be called again on every run. Otherwise it sends one fixed SQL text
' through an Enterprise Library SqlDatabase built from BusinessEntities.General.Conexion and turns
' the ExecuteNonQuery count into the Boolean result. The functions share no state besides that
' connection string, and none of their statements depends on a change made by another shown
' function.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

#Region "Imports SPM"

Imports D_DataAccess = SPM.Datos.DataAccess
Imports D_Enumeraciones = SPM.Datos.Enumeraciones

#End Region

Partial Public Class Actualizar_BD_DAO

#Region "Varios"

    ''' <summary>
    ''' Sets the stored name for ubigeo code '1650'; when the table is missing the function reports
    ''' success without running anything.
    ''' </summary>
    Public Shared Function Registro_Update_M_Ubicacion_Geografica_1() As Boolean
        ' Existe_Tabla yields a number compared against zero, and zero is read as "table absent".
        If Existe_Tabla("M_UBICACION_GEOGRAFICA") = 0 Then Return True
        Dim Sql As String
        Sql = "UPDATE m_ubicacion_geografica SET ubicacion_geografica='PUEBLO LIBRE' WHERE codigo_ubigeo='1650'"

        Dim comando As Common.DbCommand
        ' A new SqlDatabase and command are made on every call; both are created outside the Try,
        ' so a failure there reaches the caller with its original exception type rather than the
        ' rewrapped one below.
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            ' CommandTimeout is in seconds; 100000000 / 86400 is about 1157 days, so the client
            ' never cuts the statement short in practice.
            comando.CommandTimeout = 100000000
            ' ExecuteNonQuery's Integer is converted to Boolean, where any nonzero value is True.
            ' One matching row gives 1, so True; if no row has code '1650', the count is 0 and the
            ' function returns False although nothing failed.
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            ' Callers receive a plain System.Exception holding only the message text; the original
            ' type, such as SqlException with its error number, is not attached as an inner
            ' exception.
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as _1 for code '1647'; a 0 row count again surfaces as False.
    ''' </summary>
    Public Shared Function Registro_Update_M_Ubicacion_Geografica_2() As Boolean
        If Existe_Tabla("M_UBICACION_GEOGRAFICA") = 0 Then Return True
        Dim Sql As String
        Sql = "UPDATE m_ubicacion_geografica SET ubicacion_geografica='CHOSICA' WHERE codigo_ubigeo='1647'"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_Cancelado_Detraccion_Cabecera_Provision() As Boolean
        ' The guard is the reverse of the table check: a count above zero means the column already
        ' exists, so a repeated call is a no-op that returns True.
        If Existe_Campo("FLAG_CANCELADO_DETRACCION", "CABECERA_PROVISION") > 0 Then Return True
        Dim Sql As String
        ' The default fills only rows inserted later; because the column is nullable and WITH
        ' VALUES is not given, rows already in the table get NULL rather than 'N'.
        Sql = "alter table CABECERA_PROVISION add FLAG_CANCELADO_DETRACCION char(1) default 'N'"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            ' SQL Server reports no row count for ALTER TABLE, so ExecuteNonQuery returns -1,
            ' which converts to True; a successful column add therefore returns True.
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable int with no default or foreign key, so existing DOCUMENTOS rows hold NULL in
    ''' it.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Documentos() As Boolean
        If Existe_Campo("IDAUDITORIA", "DOCUMENTOS") > 0 Then Return True
        Dim Sql As String
        Sql = "alter table DOCUMENTOS add IDAUDITORIA int"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Cantidad_Atendida_Orden_Compra_Detallle_Kardex() As Boolean
        If Existe_Campo("CANTIDAD_ATENDIDA_ORDEN_COMPRA", "DETALLE_KARDEX") > 0 Then Return True
        Dim Sql As String
        ' decimal(12,2) keeps 10 digits before the point and 2 after, up to 9999999999.99; a value
        ' like 3.456 is stored rounded to 3.46, and anything past ten integer digits raises an
        ' overflow error.
        Sql = "alter table DETALLE_KARDEX add CANTIDAD_ATENDIDA_ORDEN_COMPRA decimal(12,2)"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_DTC_Detallle_Chequera_Item() As Boolean
        If Existe_Campo("DTC", "DETALLE_CHEQUERA_ITEM") > 0 Then Return True
        Dim Sql As String
        ' Same decimal(12,2) range as the kardex quantity columns, so amounts with more than two
        ' decimals are rounded on storage.
        Sql = "alter table DETALLE_CHEQUERA_ITEM add DTC decimal(12,2)"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This and the next two functions each add one nullable int to MOVIMIENTO_CUENTA_BANCO, each
    ''' guarded on its own column, so a partly upgraded table only receives the columns it lacks.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Movimiento_Cuenta_Banco() As Boolean
        If Existe_Campo("IDPERSONA", "MOVIMIENTO_CUENTA_BANCO") > 0 Then Return True
        Dim Sql As String
        Sql = "alter table MOVIMIENTO_CUENTA_BANCO add IDPERSONA int"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Tipo_Persona_Movimiento_Cuenta_Banco() As Boolean
        If Existe_Campo("TIPO_PERSONA", "MOVIMIENTO_CUENTA_BANCO") > 0 Then Return True
        Dim Sql As String
        Sql = "alter table MOVIMIENTO_CUENTA_BANCO add TIPO_PERSONA int"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_IdAuditoria_Movimiento_Cuenta_Banco() As Boolean
        If Existe_Campo("IDAUDITORIA", "MOVIMIENTO_CUENTA_BANCO") > 0 Then Return True
        Dim Sql As String
        Sql = "alter table MOVIMIENTO_CUENTA_BANCO add IDAUDITORIA int"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDPERSONA to the detail table separately from the header; each table is checked on its
    ''' own, so one having the column does not stop the other from getting it.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Movimiento_Cuenta_Banco_Detalle() As Boolean
        If Existe_Campo("IDPERSONA", "MOVIMIENTO_CUENTA_BANCO_DETALLE") > 0 Then Return True
        Dim Sql As String
        Sql = "alter table MOVIMIENTO_CUENTA_BANCO_DETALLE add IDPERSONA int"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA as a nullable int; existing detail rows hold NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Movimiento_Cuenta_Banco_Detalle() As Boolean
        If Existe_Campo("TIPO_PERSONA", "MOVIMIENTO_CUENTA_BANCO_DETALLE") > 0 Then Return True
        Dim Sql As String
        Sql = "alter table MOVIMIENTO_CUENTA_BANCO_DETALLE add TIPO_PERSONA int"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_CONCEPTO with no foreign key, so the database itself does not check its values.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Concepto_Movimiento_Cuenta_Banco_Detalle() As Boolean
        If Existe_Campo("CODIGO_CONCEPTO", "MOVIMIENTO_CUENTA_BANCO_DETALLE") > 0 Then Return True
        Dim Sql As String
        Sql = "alter table MOVIMIENTO_CUENTA_BANCO_DETALLE add CODIGO_CONCEPTO int"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Partida_Movimiento_Cuenta_Banco_Detalle() As Boolean
        If Existe_Campo("PARTIDA", "MOVIMIENTO_CUENTA_BANCO_DETALLE") > 0 Then Return True
        Dim Sql As String
        ' varchar(30) limits PARTIDA to 30 characters; with SQL Server's default ANSI_WARNINGS, a
        ' longer value makes the insert or update fail with a truncation error instead of being
        ' cut.
        Sql = "alter table MOVIMIENTO_CUENTA_BANCO_DETALLE add PARTIDA varchar(30)"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDPROYECTO as a nullable int, guarded like the other header columns.
    ''' </summary>
    Public Shared Function Campo_Add_IdProyecto_Movimiento_Cuenta_Banco() As Boolean
        If Existe_Campo("IDPROYECTO", "MOVIMIENTO_CUENTA_BANCO") > 0 Then Return True
        Dim Sql As String
        Sql = "alter table MOVIMIENTO_CUENTA_BANCO add IDPROYECTO int"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This and the next two functions give TRANSFERENCIA_BANCO the same IDPERSONA, TIPO_PERSONA
    ''' and IDAUDITORIA int columns added to the bank movement tables, each behind its own existence
    ''' check.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Transferencia_Banco() As Boolean
        If Existe_Campo("IDPERSONA", "TRANSFERENCIA_BANCO") > 0 Then Return True
        Dim Sql As String
        Sql = "alter table TRANSFERENCIA_BANCO add IDPERSONA int"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Tipo_Persona_Transferencia_Banco() As Boolean
        If Existe_Campo("TIPO_PERSONA", "TRANSFERENCIA_BANCO") > 0 Then Return True
        Dim Sql As String
        Sql = "alter table TRANSFERENCIA_BANCO add TIPO_PERSONA int"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_IdAuditoria_Transferencia_Banco() As Boolean
        If Existe_Campo("IDAUDITORIA", "TRANSFERENCIA_BANCO") > 0 Then Return True
        Dim Sql As String
        Sql = "alter table TRANSFERENCIA_BANCO add IDAUDITORIA int"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a second quantity column to DETALLE_KARDEX with the same decimal(12,2) range as
    ''' CANTIDAD_ATENDIDA_ORDEN_COMPRA.
    ''' </summary>
    Public Shared Function Campo_Add_Cantidad_Atendida_Requerimiento_Detallle_Kardex() As Boolean
        If Existe_Campo("CANTIDAD_ATENDIDA_REQUERIMIENTO", "DETALLE_KARDEX") > 0 Then Return True
        Dim Sql As String
        Sql = "alter table DETALLE_KARDEX add CANTIDAD_ATENDIDA_REQUERIMIENTO decimal(12,2)"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDREQUERIMIENTO as a nullable int with no foreign key, so the database does not check
    ''' that it refers to an existing row.
    ''' </summary>
    Public Shared Function Campo_Add_IdRequerimiento_Detallle_Kardex() As Boolean
        If Existe_Campo("IDREQUERIMIENTO", "DETALLE_KARDEX") > 0 Then Return True
        Dim Sql As String
        Sql = "alter table DETALLE_KARDEX add IDREQUERIMIENTO int"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Update_Programa_Erp_Programas() As Boolean
        ' The guard is inverted here: the change runs only when the column exists, because ALTER
        ' COLUMN on a missing column fails. When the column is absent, the function returns True
        ' without doing anything.
        If Existe_Campo("programa", "erp_programas") = 0 Then Return True
        Dim sql As String
        ' Nothing records that the change was made, so every call while the column exists runs
        ' this ALTER again and returns True from the -1 count.
        sql = "alter table erp_programas alter column programa varchar(150)"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_Recepcionado_Cabecera_Kardex() As Boolean
        If Existe_Campo("FLAG_RECEPCIONADO", "CABECERA_KARDEX") > 0 Then Return True
        Dim Sql As String
        ' As with FLAG_CANCELADO_DETRACCION, existing kardex rows get NULL and only new rows take
        ' the 'N' default.
        Sql = "alter table CABECERA_KARDEX add FLAG_RECEPCIONADO char(1) default 'N'"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Obs_Recepcionado_Cabecera_Kardex() As Boolean
        If Existe_Campo("OBS_RECEPCIONADO", "CABECERA_KARDEX") > 0 Then Return True
        Dim Sql As String
        ' The legacy text type stores unbounded strings but cannot be compared with = or used in
        ' ORDER BY, so queries on this column need LIKE or a CAST.
        Sql = "alter table CABECERA_KARDEX add OBS_RECEPCIONADO text"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Unlike _1 and _2, this changes the capital column rather than ubicacion_geografica for code
    ''' '1659'; matching no row returns False.
    ''' </summary>
    Public Shared Function Registro_Update_M_Ubicacion_Geografica_3() As Boolean
        If Existe_Tabla("M_UBICACION_GEOGRAFICA") = 0 Then Return True
        Dim Sql As String
        Sql = "UPDATE m_ubicacion_geografica SET capital='SAN BORJA' WHERE codigo_ubigeo='1659'"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets capital for code '1660' with the same table-only guard and the same 0-rows-gives-False
    ''' result.
    ''' </summary>
    Public Shared Function Registro_Update_M_Ubicacion_Geografica_4() As Boolean
        If Existe_Tabla("M_UBICACION_GEOGRAFICA") = 0 Then Return True
        Dim Sql As String
        Sql = "UPDATE m_ubicacion_geografica SET capital='SAN ISIDRO' WHERE codigo_ubigeo='1660'"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(Sql)
        Try
            comando.CommandTimeout = 100000000
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_Empresas() As Boolean
        ' The check covers only the table's existence, so once EMPRESAS exists the later
        ' statements in the batch, meaning the foreign keys and default, are never sent again by
        ' this method.
        If Existe_Tabla("EMPRESAS") > 0 Then Return True
        Dim sql As String
        ' One command text holds several statements: CREATE TABLE, then foreign keys to M_ESTADOS
        ' and AUDITORIA_TABLA, then a default of 'N' for FLAG_DEFAULT. The referenced tables must
        ' already exist. Nothing here wraps the batch in a transaction, so work done before a
        ' failing statement stays in place.
        sql = "CREATE TABLE [EMPRESAS]( [IDEMPRESA] [int] NOT NULL,[EMPRESA] [varchar](100) NULL,[ABREVIADO] [varchar](50) NULL,[RUC] [varchar](15) NULL,[DIRECCION] [varchar](200) NULL,[TELEFONO] [varchar](80) NULL,[CABECERA_REPORTE] [varchar](100) NULL,[CODIGO_POSTAL] [char](6) NULL,[CODIGO_ESTADO] [char](2) NULL,[IDAUDITORIA] [int] NULL,[FLAG_DEFAULT] [char](1) NULL,CONSTRAINT [XPKEMPRESAS] PRIMARY KEY NONCLUSTERED ( [IDEMPRESA] Asc ) ) ON [PRIMARY] ALTER TABLE [EMPRESAS]  WITH CHECK ADD  CONSTRAINT [R_214] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [EMPRESAS] CHECK CONSTRAINT [R_214] ALTER TABLE [EMPRESAS]  WITH CHECK ADD  CONSTRAINT [R_215] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [EMPRESAS] CHECK CONSTRAINT [R_215] ALTER TABLE [EMPRESAS] ADD  DEFAULT ('N') FOR [FLAG_DEFAULT]"

        Dim comando As Common.DbCommand
        Dim DB As New SqlDatabase(BusinessEntities.General.Conexion)
        comando = DB.GetSqlStringCommand(sql)
        Try
            comando.CommandTimeout = 100000000
            ' Every statement in the batch is DDL, so a successful run reports -1 and the function
            ' returns True.
            Return DB.ExecuteNonQuery(comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
