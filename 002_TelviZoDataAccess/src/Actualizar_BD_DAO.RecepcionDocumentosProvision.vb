' Brings an existing SQL Server database schema up to date by adding missing columns to parameter,
' provision, reception, cheque-book and status tables, and by creating the
' DOCUMENTOS_RECEPCION_PROGRAMACION table. Every method follows the same pattern: it asks
' Existe_Campo or Existe_Tabla whether the object is already there and returns True at once if so.
' Otherwise it runs one DDL batch through an Enterprise Library SqlDatabase built from
' General.Conexion. A repeated call therefore does nothing, and the methods share no state beyond
' that connection string. The column methods for DOCUMENTOS_RECEPCION_PROGRAMACION need that table
' to exist, so Tabla_Add_Documentos_Recepcion_Programacion has to run before them.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

Partial Public Class Actualizar_BD_DAO


    ''' <summary>
    ''' Adds the FLAG_UTILIZAR_PARTIDA column to M_PARAMETROS. It returns True when the column
    ''' already exists or when the ALTER runs, and it throws if the ALTER fails, so a False result
    ''' is not expected for DDL.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Utilizar_Partida_M_Parametros() As Boolean
        ' A positive result from Existe_Campo means the column is present. Returning early keeps
        ' the ALTER from failing with a duplicate column name when the update runs a second time.
        If Existe_Campo("FLAG_UTILIZAR_PARTIDA", "M_PARAMETROS") > 0 Then
            Return True
        End If

        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' The new column allows NULL. In SQL Server, existing rows get NULL rather than 'N',
        ' because the default only fills inserts that leave the column out; the ALTER has no WITH
        ' VALUES clause.
        Dim Sql = "alter table M_PARAMETROS add FLAG_UTILIZAR_PARTIDA char(1) default 'N'"
        Dim flag As Integer

        ' Each call builds its own SqlDatabase from the shared connection string, so no connection
        ' or command is kept between calls.
        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            ' The timeout is in seconds. 100000000 s is about 1157 days, which in practice means
            ' the ALTER is never cut off while it waits on locks held by other sessions.
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            ' For statements other than INSERT, UPDATE and DELETE, SqlCommand.ExecuteNonQuery
            ' returns -1. A successful ALTER therefore gives -1, and -1 <> 0 yields True.
            Return Not flag = 0
        Catch ex As Exception
            ' The caller gets a plain Exception that carries only the text of the original
            ' message. The original exception type, such as SqlException, and its error number are
            ' not passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Flag_Utilizar_Concepto_M_Parametros() As Boolean

        ' Same check and ALTER as the partida flag, but for FLAG_UTILIZAR_CONCEPTO. The two flags
        ' are added independently, so one can exist without the other.
        If Existe_Campo("FLAG_UTILIZAR_CONCEPTO", "M_PARAMETROS") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        Dim Sql = "alter table M_PARAMETROS add FLAG_UTILIZAR_CONCEPTO char(1) default 'N'"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Codigo_Recepcion_Cabecera_Provision() As Boolean

        If Existe_Campo("CODIGO_RECEPCION", "CABECERA_PROVISION") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' CODIGO_RECEPCION is a nullable int with no foreign key. Existing provision headers get
        ' NULL, and nothing here ties the value to a reception row.
        Dim Sql = "alter table CABECERA_PROVISION add CODIGO_RECEPCION int"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Porc_Renta_Cabecera_Provision() As Boolean

        If Existe_Campo("PORC_RENTA", "CABECERA_PROVISION") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' decimal(6,2) holds four integer digits and two decimals, so the range is -9999.99 to
        ' 9999.99. For example, 12.5 is stored as 12.50, while 10000 raises an arithmetic overflow
        ' error on insert or update.
        Dim Sql = "alter table CABECERA_PROVISION add PORC_RENTA decimal(6,2)"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Flag_Mostrar_Imagen_M_Parametro_PuntoVenta() As Boolean

        If Existe_Campo("FLAG_MOSTRAR_IMAGEN", "M_PARAMETRO_PUNTOVENTA") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' This flag defaults to 'S' where the others default to 'N'. Rows already in
        ' M_PARAMETRO_PUNTOVENTA still get NULL, because the column is nullable.
        Dim Sql = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_MOSTRAR_IMAGEN char(1) default 'S'"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Tabla_Add_Documentos_Recepcion_Programacion() As Boolean

        ' The table check uses Existe_Tabla instead of Existe_Campo. Once the table exists, the
        ' whole CREATE batch is skipped, including its constraints.
        If Existe_Tabla("DOCUMENTOS_RECEPCION_PROGRAMACION") > 0 Then
            Return True
        End If

        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' One batch creates the table with a nonclustered primary key on CODIGO_PROGRAMACION. It
        ' then adds and enables foreign keys R_69 to proyectos and R_72 to M_ESTADOS. The
        ' referenced tables and the FLAG user-defined type used by FLAG_APROBADO must already
        ' exist, or the batch fails and the error is rethrown.
        Dim Sql = "CREATE TABLE [DOCUMENTOS_RECEPCION_PROGRAMACION]( [CODIGO_PROGRAMACION] [int] NOT NULL,[FECHA_PAGO] [datetime] NULL,[FECHA_ENTREGA] [datetime] NULL,[IDPROYECTO] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,[FLAG_APROBADO] [FLAG] NULL,[USUARIO_APROBADO] [varchar](30) NULL,CONSTRAINT [XPKDOCUMENTOS_RECEPCION_PROGRAMACION] PRIMARY KEY NONCLUSTERED ( [CODIGO_PROGRAMACION] ASC ) ) ON [PRIMARY] ALTER TABLE [DOCUMENTOS_RECEPCION_PROGRAMACION]  WITH CHECK ADD  CONSTRAINT [R_69] FOREIGN KEY([IDPROYECTO]) REFERENCES [proyectos]([idproyecto]) ALTER TABLE [DOCUMENTOS_RECEPCION_PROGRAMACION] CHECK CONSTRAINT [R_69] ALTER TABLE [DOCUMENTOS_RECEPCION_PROGRAMACION]  WITH CHECK ADD  CONSTRAINT [R_72] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [DOCUMENTOS_RECEPCION_PROGRAMACION] CHECK CONSTRAINT [R_72] "
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            ' Every statement in the batch is DDL, so the reported count is -1 and a successful
            ' run returns True.
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Codigo_Programacion_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("CODIGO_PROGRAMACION", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' CODIGO_PROGRAMACION is added with no foreign key to DOCUMENTOS_RECEPCION_PROGRAMACION,
        ' so the database does not check that a reception header points to an existing programming
        ' row.
        Dim Sql = "alter table DOCUMENTOS_RECEPCION_CABECERA add CODIGO_PROGRAMACION int"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Flag_Rechazado_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("FLAG_RECHAZADO", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' FLAG_RECHAZADO is a one-character flag defaulting to 'N' for new inserts. Existing
        ' reception headers keep NULL.
        Dim Sql = "alter table DOCUMENTOS_RECEPCION_CABECERA add FLAG_RECHAZADO char(1) default 'N'"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Obs_Rechazado_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("OBS_RECHAZADO", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' The text type stores long free-form observations with no length limit in the column
        ' definition. Text columns cannot be compared with = in SQL Server.
        Dim Sql = "alter table DOCUMENTOS_RECEPCION_CABECERA add OBS_RECHAZADO text"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' DOCUMENTOS_RECEPCION_PROGRAMACION must already exist here. Otherwise the ALTER fails and is
    ''' rethrown, so this method must run after Tabla_Add_Documentos_Recepcion_Programacion.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Enviado_Documentos_Recepcion_Programacion() As Boolean

        If Existe_Campo("FLAG_ENVIADO", "DOCUMENTOS_RECEPCION_PROGRAMACION") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        Dim Sql = "alter table DOCUMENTOS_RECEPCION_PROGRAMACION add FLAG_ENVIADO char(1) default 'N'"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Codigo_Concepto_Detalle_Chequera_Item() As Boolean

        If Existe_Campo("CODIGO_CONCEPTO", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' The cheque-book item gains a nullable int CODIGO_CONCEPTO, with no foreign key to any
        ' concept table.
        Dim Sql = "alter table DETALLE_CHEQUERA_ITEM add CODIGO_CONCEPTO int"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Campo_Add_Partida_Detalle_Chequera_Item() As Boolean

        If Existe_Campo("PARTIDA", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' PARTIDA is varchar(30). A 31-character value raises a truncation error on insert or
        ' update instead of being stored.
        Dim Sql = "alter table DETALLE_CHEQUERA_ITEM add PARTIDA varchar(30)"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Id_Color_M_Estados() As Boolean

        If Existe_Campo("ID_COLOR", "M_ESTADOS") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' ID_COLOR is added to M_ESTADOS as a plain nullable int, with no constraint on which
        ' numbers are allowed.
        Dim Sql = "alter table M_ESTADOS add ID_COLOR int"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_M_Estados() As Boolean

        ' IDAUDITORIA is added to several tables by separate methods. Each check names its own
        ' table, so the column existing in one table does not skip the others.
        If Existe_Campo("IDAUDITORIA", "M_ESTADOS") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        Dim Sql = "alter table M_ESTADOS add IDAUDITORIA int"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_Documentos_Recepcion_Programacion() As Boolean

        ' This is another column on DOCUMENTOS_RECEPCION_PROGRAMACION, so it has the same ordering
        ' need: the table must be created first.
        If Existe_Campo("IDAUDITORIA", "DOCUMENTOS_RECEPCION_PROGRAMACION") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        Dim Sql = "alter table DOCUMENTOS_RECEPCION_PROGRAMACION add IDAUDITORIA int"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Obs_Procesado_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("OBS_PROCESADO", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' OBS_PROCESADO is a text column like OBS_RECHAZADO. It sits beside it on the same
        ' reception header table, and existing rows get NULL.
        Dim Sql = "alter table DOCUMENTOS_RECEPCION_CABECERA add OBS_PROCESADO text"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Obs_Aprobado_Cabecera_Provision() As Boolean

        If Existe_Campo("OBS_APROBADO", "CABECERA_PROVISION") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' Adds a text observation column to provision headers. It has no default, so existing and
        ' new rows hold NULL until something writes to it.
        Dim Sql = "alter table CABECERA_PROVISION add OBS_APROBADO text"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Provision() As Boolean

        If Existe_Campo("IDAUDITORIA", "CABECERA_PROVISION") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' IDAUDITORIA is a nullable int on provision headers. As with the other audit columns, no
        ' foreign key is declared.
        Dim Sql = "alter table CABECERA_PROVISION add IDAUDITORIA int"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Secuencia_Proyecto_Documentos_Recepcion_Programacion() As Boolean

        If Existe_Campo("SECUENCIA_PROYECTO", "DOCUMENTOS_RECEPCION_PROGRAMACION") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' SECUENCIA_PROYECTO is an int on the programming table, which also requires that the
        ' table already exist.
        Dim Sql = "alter table DOCUMENTOS_RECEPCION_PROGRAMACION add SECUENCIA_PROYECTO int"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Neto_Pagar_Soles_Cabecera_Provision() As Boolean

        If Existe_Campo("NETO_PAGAR_SOLES", "CABECERA_PROVISION") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' decimal(12,2) allows ten integer digits. The largest value is 9999999999.99, so an
        ' amount such as 1500.755 is rounded to 1500.76 when stored.
        Dim Sql = "alter table CABECERA_PROVISION add NETO_PAGAR_SOLES decimal(12,2)"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Neto_Pagar_Dolares_Cabecera_Provision() As Boolean

        If Existe_Campo("NETO_PAGAR_DOLARES", "CABECERA_PROVISION") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' The dollar amount uses the same decimal(12,2) type as the soles column, so both
        ' currencies share the same range and two-decimal precision.
        Dim Sql = "alter table CABECERA_PROVISION add NETO_PAGAR_DOLARES decimal(12,2)"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Neto_Pagar_Soles_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("NETO_PAGAR_SOLES", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' The same pair of net amount columns is added to reception headers. Each existence check
        ' is separate, so the provision and reception tables may be updated at different times.
        Dim Sql = "alter table DOCUMENTOS_RECEPCION_CABECERA add NETO_PAGAR_SOLES decimal(12,2)"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Neto_Pagar_Dolares_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("NETO_PAGAR_DOLARES", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' Like the soles column, this is decimal(12,2) and nullable, so existing reception headers
        ' hold NULL for it.
        Dim Sql = "alter table DOCUMENTOS_RECEPCION_CABECERA add NETO_PAGAR_DOLARES decimal(12,2)"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_Numeracion_Proyecto_Documentos_Recepcion_Programacion() As Boolean

        If Existe_Campo("NUMERACION_PROYECTO", "DOCUMENTOS_RECEPCION_PROGRAMACION") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' NUMERACION_PROYECTO is varchar(30) on the programming table. It depends on the earlier
        ' table creation, and values over 30 characters are rejected.
        Dim Sql = "alter table DOCUMENTOS_RECEPCION_PROGRAMACION add NUMERACION_PROYECTO varchar(30)"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Chequera() As Boolean

        If Existe_Campo("IDAUDITORIA", "CABECERA_CHEQUERA") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' IDAUDITORIA on CABECERA_CHEQUERA is checked and added on its own, independent of the
        ' detail table handled below.
        Dim Sql = "alter table CABECERA_CHEQUERA add IDAUDITORIA int"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Campo_Add_IdAuditoria_Detalle_Chequera() As Boolean

        If Existe_Campo("IDAUDITORIA", "DETALLE_CHEQUERA") > 0 Then
            Return True
        End If


        Dim DbCommand As DbCommand
        Dim sqldb As Database
        ' This adds the same nullable int audit column to DETALLE_CHEQUERA. Its check is separate
        ' from the header table's, so either table can be missing the column while the other has
        ' it.
        Dim Sql = "alter table DETALLE_CHEQUERA add IDAUDITORIA int"
        Dim flag As Integer

        sqldb = New SqlDatabase(General.Conexion)
        DbCommand = sqldb.GetSqlStringCommand(Sql)

        Try
            DbCommand.CommandTimeout = 100000000
            flag = sqldb.ExecuteNonQuery(DbCommand)
            Return Not flag = 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
