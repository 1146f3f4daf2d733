' Brings a SQL Server schema up to date by creating tables and adding columns only when they are
' missing. Each shared function first asks Existe_Tabla or Existe_Campo and returns True at once
' when the object is already there. Otherwise it sends one DDL batch through an Enterprise Library
' SqlDatabase built from General.Conexion. The connection string is the only state the methods
' share. Order matters: Tabla_Add_Matricula_Curso must run before Tabla_Add_Matricula_Curso_Precio
' and the two Campo_Add_..._Matricula_Curso methods, and every table named in a REFERENCES clause
' must already exist. Failures reach the caller as a plain Exception that carries only the message
' text.
Imports System.Data.SqlClient

Imports TelviZo.BusinessEntities
Imports SPM.Data

Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Creates AFILIADOS_VEHICULOS with its key on the pair of CODIGO_AFILIADO and CODIGO_VEHICULO.
    ''' The same vehicle code may repeat under different affiliates but not twice under one. PLACA
    ''' has no key or unique constraint, so this schema accepts duplicate plates.
    ''' </summary>
    Public Shared Function Tabla_Add_Afiliados_Vehiculos() As Boolean
        ' Existence gate. Any value above zero from Existe_Tabla ends the call with True and sends
        ' no SQL, so repeated runs change nothing. Zero or a negative value falls through to
        ' creation.
        If Existe_Tabla("AFILIADOS_VEHICULOS") > 0 Then Return True
        ' The batch creates the table, then adds each foreign key WITH CHECK and runs CHECK
        ' CONSTRAINT on it. The batch has no explicit transaction. If an ALTER fails after CREATE
        ' TABLE has succeeded, the table can stay without that constraint, and the next run stops
        ' at the existence gate. R_80 is composite, so a row with CODIGO_MARCA set and MODELO NULL
        ' is not checked against M_MARCAS_MODELO.
        Dim SQL As String = "CREATE TABLE [AFILIADOS_VEHICULOS]( [CODIGO_AFILIADO] [int] NOT NULL,[PLACA] [varchar](50) NULL,[CODIGO_VEHICULO] [int] NOT NULL,[CODIGO_MARCA] [int] NULL,[MODELO] [varchar](20) NULL,[CODIGO_COLOR] [varchar](8) NULL,[ANIO] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,CONSTRAINT [XPKAFILIADOS_VEHICULOS] PRIMARY KEY NONCLUSTERED " + _
                      "( [CODIGO_AFILIADO] ASC,[CODIGO_VEHICULO] ASC )" + _
                      " ) ON [PRIMARY] ALTER TABLE [AFILIADOS_VEHICULOS]  WITH CHECK ADD  CONSTRAINT [R_75] FOREIGN KEY([CODIGO_AFILIADO]) REFERENCES [AFILIADOS]([CODIGO_AFILIADO]) ALTER TABLE [AFILIADOS_VEHICULOS] CHECK CONSTRAINT [R_75] ALTER TABLE [AFILIADOS_VEHICULOS]  WITH CHECK ADD  CONSTRAINT [R_80] FOREIGN KEY([CODIGO_MARCA], [MODELO]) REFERENCES [M_MARCAS_MODELO]([CODIGO_MARCA], [MODELO]) ALTER TABLE [AFILIADOS_VEHICULOS] CHECK CONSTRAINT [R_80] ALTER TABLE [AFILIADOS_VEHICULOS]  WITH CHECK ADD  CONSTRAINT [R_81] FOREIGN KEY([CODIGO_COLOR]) REFERENCES [M_COLORES]([CODIGO_COLOR]) ALTER TABLE [AFILIADOS_VEHICULOS] CHECK CONSTRAINT [R_81] ALTER TABLE [AFILIADOS_VEHICULOS]  WITH CHECK ADD  CONSTRAINT [R_83] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [AFILIADOS_VEHICULOS] CHECK CONSTRAINT [R_83]"

        ' A new SqlDatabase is built from General.Conexion on every call, and nothing is cached
        ' between methods. Errors raised here or in GetSqlStringCommand happen outside the Try and
        ' reach the caller unwrapped.
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            ' CommandTimeout counts seconds, so 100000000 is about 1157 days (100000000 / 86400).
            ' In practice the batch may run as long as the server takes.
            cmd.CommandTimeout = 100000000
            ' For DDL batches ADO.NET reports -1 instead of a row count. A successful run
            ' therefore gives -1, and -1 <> 0 yields True. A False result would need the batch to
            ' report exactly zero rows.
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            ' Rethrows as a plain Exception with only the message text. The original type, such as
            ' SqlException with its error number, and its stack trace are not attached as an inner
            ' exception, so callers can tell failures apart only by message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' M_CAJABANCO relies on the alias types CODIGO3, TEXTO_50, ABREVIADO, USUARIO and MAQUINA
    ''' already existing in the database. If any is missing, CREATE TABLE fails and the error
    ''' arrives through the Catch below.
    ''' </summary>
    Public Shared Function Tabla_Add_M_CajaBanco() As Boolean
        If Existe_Tabla("M_CAJABANCO") > 0 Then Return True
        ' The primary key and the foreign key to M_ESTADOS have no names, so SQL Server generates
        ' them. The foreign key is added WITH NOCHECK, which skips checking existing rows (a fresh
        ' table has none) and leaves the constraint marked as not trusted.
        Dim SQL As String = "CREATE TABLE [M_CAJABANCO]( [CODIGO_BANCO] [CODIGO3] NOT NULL,[CAJA_BANCO] [TEXTO_50] NULL,[ABREVIADO] [ABREVIADO] NULL,[CODIGO_ESTADO] [char](2) NULL,[USUARIO_CREACION] [USUARIO] NULL,[MAQUINA_CREACION] [MAQUINA] NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_ACTUALIZA] [USUARIO] NULL,[MAQUINA_ACTUALIZA] [MAQUINA] NULL,[FECHA_ACTUALIZA] [datetime] NULL,[CODIGO_AFP] [char](2) NULL,PRIMARY KEY NONCLUSTERED " + _
                      "( [CODIGO_BANCO] ASC )" + _
                      " ) ON [PRIMARY] ALTER TABLE [M_CAJABANCO]  WITH NOCHECK ADD FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO])"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' MATRICULA_CURSO is the parent of MATRICULA_CURSO_PRECIO and the target of the two column
    ''' methods below, so this method must run before any of them.
    ''' </summary>
    Public Shared Function Tabla_Add_Matricula_Curso() As Boolean
        If Existe_Tabla("MATRICULA_CURSO") > 0 Then Return True
        ' The clustered key is (CODIGO_EMPRESA, CODIGO_MATRICULA). CODIGO_PROGRAMA is checked
        ' alone against M_PROGRAMAS and, paired with CODIGO_CURSO, against M_PROGRAMAS_CURSOS;
        ' CODIGO_SEDE is checked the same way against M_SEDES and M_SEDE_UBICACION. A composite
        ' key is skipped when any of its columns is NULL. So a row with program 5 and no course is
        ' still checked against M_PROGRAMAS but not against M_PROGRAMAS_CURSOS.
        Dim SQL As String = "CREATE TABLE [MATRICULA_CURSO]( [CODIGO_EMPRESA] [char](2) NOT NULL,[CODIGO_MATRICULA] [int] NOT NULL,[CODIGO_PROGRAMA] [int] NULL,[CODIGO_CURSO] [int] NULL,[CODIGO_ADMISION] [int] NULL,[CODIGO_SEDE] [int] NULL,[CODIGO_UBICACION] [int] NULL,[FLAG_RECUPERABLE] [bit] NULL,[MIN_ALUMNOS] [int] NULL,[MAX_ALUMNOS] [int] NULL,CONSTRAINT [PK_MATRICULA_CURSO] PRIMARY KEY CLUSTERED " + _
                      "( [CODIGO_EMPRESA] ASC,[CODIGO_MATRICULA] ASC )" + _
                      " ) ON [PRIMARY] ALTER TABLE [MATRICULA_CURSO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_M_ADMISION] FOREIGN KEY([CODIGO_ADMISION]) REFERENCES [M_ADMISION]([CODIGO_ADMISION]) ALTER TABLE [MATRICULA_CURSO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_M_ADMISION] ALTER TABLE [MATRICULA_CURSO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA]) ALTER TABLE [MATRICULA_CURSO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_M_EMPRESAS] ALTER TABLE [MATRICULA_CURSO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_M_PROGRAMAS] FOREIGN KEY([CODIGO_PROGRAMA]) REFERENCES [M_PROGRAMAS]([CODIGO_PROGRAMA]) ALTER TABLE [MATRICULA_CURSO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_M_PROGRAMAS] ALTER TABLE [MATRICULA_CURSO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_M_PROGRAMAS_CURSOS] FOREIGN KEY([CODIGO_PROGRAMA], [CODIGO_CURSO]) REFERENCES [M_PROGRAMAS_CURSOS]([CODIGO_PROGRAMA], [CODIGO_CURSO]) ALTER TABLE [MATRICULA_CURSO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_M_PROGRAMAS_CURSOS] ALTER TABLE [MATRICULA_CURSO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_M_SEDE_UBICACION] FOREIGN KEY([CODIGO_SEDE], [CODIGO_UBICACION]) REFERENCES [M_SEDE_UBICACION]([CODIGO_SEDE], [CODIGO_UBICACION]) ALTER TABLE [MATRICULA_CURSO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_M_SEDE_UBICACION] ALTER TABLE [MATRICULA_CURSO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_M_SEDES] FOREIGN KEY([CODIGO_SEDE]) REFERENCES [M_SEDES]([CODIGO_SEDE]) ALTER TABLE [MATRICULA_CURSO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_M_SEDES]"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable int IDAUDITORIA with no default, so existing rows get NULL. Existe_Campo
    ''' takes the column name first, then the table name. The ALTER fails if MATRICULA_CURSO itself
    ''' does not exist yet.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Matricula_Curso() As Boolean
        If Existe_Campo("IDAUDITORIA", "MATRICULA_CURSO") > 0 Then Return True
        Dim SQL As String = "alter table MATRICULA_CURSO add IDAUDITORIA int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_ESTADO as char(2) with no foreign key, unlike the CODIGO_ESTADO columns created
    ''' in the tables above. Values here are therefore not checked against M_ESTADOS.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_Matricula_Curso() As Boolean
        If Existe_Campo("CODIGO_ESTADO", "MATRICULA_CURSO") > 0 Then Return True
        Dim SQL As String = "alter table MATRICULA_CURSO add CODIGO_ESTADO char(2)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' One enrollment can hold several price rows, one per CLASES_MES value. For a given
    ''' CODIGO_EMPRESA and CODIGO_MATRICULA 10, rows with CLASES_MES 8 and 12 can coexist, but a
    ''' second row with 8 breaks the primary key.
    ''' </summary>
    Public Shared Function Tabla_Add_Matricula_Curso_Precio() As Boolean
        If Existe_Tabla("MATRICULA_CURSO_PRECIO") > 0 Then Return True
        ' The composite foreign key to MATRICULA_CURSO needs that table to exist, or this batch
        ' fails. Both of its columns are NOT NULL, so every price row is checked against an
        ' existing enrollment.
        Dim SQL As String = "CREATE TABLE [MATRICULA_CURSO_PRECIO]( [CODIGO_EMPRESA] [char](2) NOT NULL,[CODIGO_MATRICULA] [int] NOT NULL,[CLASES_MES] [int] NOT NULL,[IMPORTE_TOTAL] [decimal](12, 2) NULL,CONSTRAINT [PK_MATRICULA_CURSO_PRECIO] PRIMARY KEY CLUSTERED " + _
                      "( [CODIGO_EMPRESA] ASC,[CODIGO_MATRICULA] ASC,[CLASES_MES] ASC )" + _
                      " ) ON [PRIMARY] ALTER TABLE [MATRICULA_CURSO_PRECIO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_PRECIO_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA]) ALTER TABLE [MATRICULA_CURSO_PRECIO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_PRECIO_M_EMPRESAS] ALTER TABLE [MATRICULA_CURSO_PRECIO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_PRECIO_MATRICULA_CURSO] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_MATRICULA]) REFERENCES [MATRICULA_CURSO]([CODIGO_EMPRESA], [CODIGO_MATRICULA]) ALTER TABLE [MATRICULA_CURSO_PRECIO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_PRECIO_MATRICULA_CURSO]"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same gate-then-ALTER pattern as for MATRICULA_CURSO; rows already in SYS_USUARIOS get NULL
    ''' in the new column.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Sys_Usuarios() As Boolean
        If Existe_Campo("IDAUDITORIA", "SYS_USUARIOS") > 0 Then Return True
        Dim SQL As String = "alter table SYS_USUARIOS add IDAUDITORIA int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The table name is passed in lower case both to Existe_Campo and in the ALTER, so the gate
    ''' and the statement refer to the same name.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Erp_Grupos() As Boolean
        If Existe_Campo("IDAUDITORIA", "erp_grupos") > 0 Then Return True
        Dim SQL As String = "alter table erp_grupos add IDAUDITORIA int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to erp_programas as a nullable int; existing rows read NULL.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Erp_Programas() As Boolean
        If Existe_Campo("IDAUDITORIA", "erp_programas") > 0 Then Return True
        Dim SQL As String = "alter table erp_programas add IDAUDITORIA int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to erp_acceso with the same gate and rethrow behavior as the methods above.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Erp_Acceso() As Boolean
        If Existe_Campo("IDAUDITORIA", "erp_acceso") > 0 Then Return True
        Dim SQL As String = "alter table erp_acceso add IDAUDITORIA int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' M_EMPRESAS is referenced by the MATRICULA_CURSO tables, but adding a nullable column here
    ''' does not affect those foreign keys.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Empresas() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_EMPRESAS") > 0 Then Return True
        Dim SQL As String = "alter table M_EMPRESAS add IDAUDITORIA int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The default 'N' applies only to rows inserted later that leave out the column. The column is
    ''' nullable and the ALTER has no WITH VALUES, so rows already in M_PARAMETROS read NULL, not
    ''' 'N'. The default constraint gets a generated name.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Utilizar_Cuenta_M_Parametros() As Boolean
        If Existe_Campo("FLAG_UTILIZAR_CUENTA", "M_PARAMETROS") > 0 Then Return True
        Dim SQL As String = "alter table M_PARAMETROS add FLAG_UTILIZAR_CUENTA char(1) default 'N'"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Two separate calls add FLAG_UTILIZAR_CUENTA and IDAUDITORIA to M_PARAMETROS. Each has its
    ''' own gate, so either can be run without the other.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Parametros() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_PARAMETROS") > 0 Then Return True
        Dim SQL As String = "alter table M_PARAMETROS add IDAUDITORIA int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' M_DISENOS uses the same alias types as M_CAJABANCO and leaves both keys unnamed. Unlike
    ''' M_CAJABANCO, its foreign key to M_ESTADOS is added WITH CHECK and so stays trusted.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Disenos() As Boolean
        If Existe_Tabla("M_DISENOS") > 0 Then Return True
        Dim SQL As String = "CREATE TABLE [M_DISENOS]( [CODIGO_DISENO] [varchar](8) NOT NULL,[DISENO] [TEXTO_50] NULL,[CODIGO_ESTADO] [char](2) NULL,[USUARIO_CREACION] [USUARIO] NULL,[MAQUINA_CREACION] [MAQUINA] NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_ACTUALIZA] [USUARIO] NULL,[MAQUINA_ACTUALIZA] [MAQUINA] NULL,[FECHA_ACTUALIZA] [datetime] NULL,PRIMARY KEY NONCLUSTERED " + _
                      "( [CODIGO_DISENO] ASC )" + _
                      " ) ON [PRIMARY] ALTER TABLE [M_DISENOS]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO])"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same default rule as FLAG_UTILIZAR_CUENTA: existing CABECERA_DOCUMENTO_CAJA rows stay NULL,
    ''' and later inserts that leave out the column get 'N'.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Dscto_Precio_Cabecera_Documento_Caja() As Boolean
        If Existe_Campo("FLAG_DSCTO_PRECIO", "CABECERA_DOCUMENTO_CAJA") > 0 Then Return True
        Dim SQL As String = "alter table CABECERA_DOCUMENTO_CAJA add FLAG_DSCTO_PRECIO char(1) default 'N'"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable int IDAUDITORIA to CABECERA_DOCUMENTO_SEPARACION; existing rows get NULL.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Documento_Separacion() As Boolean
        If Existe_Campo("IDAUDITORIA", "CABECERA_DOCUMENTO_SEPARACION") > 0 Then Return True
        Dim SQL As String = "alter table CABECERA_DOCUMENTO_SEPARACION add IDAUDITORIA int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CODIGO_DOCUMENTO and DOCUMENTO on MOVIMIENTO_DOCUMENTO_SEPARACION are added by separate
    ''' calls with separate gates. If only one runs, or the second fails, the table holds one column
    ''' without the other.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Documento_Movimiento_Documento_Separacion() As Boolean
        If Existe_Campo("CODIGO_DOCUMENTO", "MOVIMIENTO_DOCUMENTO_SEPARACION") > 0 Then Return True
        Dim SQL As String = "alter table MOVIMIENTO_DOCUMENTO_SEPARACION add CODIGO_DOCUMENTO char(3)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' DOCUMENTO is added as varchar(30), nullable with no default; Existe_Campo is asked for it
    ''' independently of CODIGO_DOCUMENTO.
    ''' </summary>
    Public Shared Function Campo_Add_Documento_Movimiento_Documento_Separacion() As Boolean
        If Existe_Campo("DOCUMENTO", "MOVIMIENTO_DOCUMENTO_SEPARACION") > 0 Then Return True
        Dim SQL As String = "alter table MOVIMIENTO_DOCUMENTO_SEPARACION add DOCUMENTO varchar(30)"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to PROFORMA_CABECERA; the ALTER fails, and the error is rethrown, if that
    ''' table does not exist.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Proforma_Cabecera() As Boolean
        If Existe_Campo("IDAUDITORIA", "PROFORMA_CABECERA") > 0 Then Return True
        Dim SQL As String = "alter table PROFORMA_CABECERA add IDAUDITORIA int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to PROFORMA_PROVEEDOR; an existing column makes the call return True
    ''' without contacting the server beyond the gate.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Proforma_Proveedor() As Boolean
        If Existe_Campo("IDAUDITORIA", "PROFORMA_PROVEEDOR") > 0 Then Return True
        Dim SQL As String = "alter table PROFORMA_PROVEEDOR add IDAUDITORIA int"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return (db.ExecuteNonQuery(cmd) <> 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
