' Brings an existing SQL Server schema up to the shape the program expects by adding missing
' columns and tables one at a time. Each public function first asks Existe_Campo or Existe_Tabla
' whether its target is already there, and returns True at once if it is, so the whole set can be
' called again and again. Otherwise it opens a SqlDatabase on the connection string in
' General.Conexion, runs one fixed DDL batch through ExecuteNonQuery and turns the Integer result
' into the Boolean it returns. Several tables created here reference each other, so AFILIADOS,
' M_MARCAS_MODELO and M_COLORES must exist before AFILIADOS_VEHICULOS, and AFILIADOS must exist
' before AFILIADOS_CLIENTE.
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class EntityMapper


#Region "08-08-2022"


    ''' <summary>
    ''' Adds the nullable integer column IDPROYECTO to DETALLE_CHEQUERA, so rows already in the
    ''' table read NULL in it.
    ''' </summary>
    Public Shared Function Campo_Add_IdProyecto_Detalle_Chequera() As Boolean

        ' A positive result from Existe_Campo counts as the column being present, so after the
        ' first successful run the method returns True without touching the database.
        If Existe_Campo("IDPROYECTO", "DETALLE_CHEQUERA") > 0 Then Return True

        Dim db As SqlDatabase
        ' A new SqlDatabase is built from General.Conexion on every call, and no connection or
        ' command is kept between the functions in this class.
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "alter table DETALLE_CHEQUERA add IDPROYECTO int"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            ' CommandTimeout is measured in seconds, and the large value keeps an ALTER TABLE on a
            ' big or locked table from being cut off by the default limit.
            dbCommand.CommandTimeout = 100000000
            ' The Integer from ExecuteNonQuery is converted implicitly to Boolean. Zero gives
            ' False and any other value gives True, including the -1 that SQL Server reports for
            ' DDL statements, so a completed schema change returns True.
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            ' The caller gets a plain Exception that carries only the message text of the original
            ' error, not its type or inner exception.
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

#Region "30-08-2022"

    ''' <summary>
    ''' Creates VOUCHER_EGRESO_CABECERA keyed by CODIGO_VOUCHER_EGRESO, with foreign keys to
    ''' M_ESTADOS and proyectos, so both of those tables must already exist or the batch fails.
    ''' </summary>
    Public Shared Function Tabla_Add_Voucher_Egreso_Cabecera() As Boolean

        ' The check goes by table name only, so an existing table of this name is left as it is,
        ' whatever its columns are.
        If Existe_Tabla("VOUCHER_EGRESO_CABECERA") > 0 Then Return True

        ' The DDL is a single batch. CREATE TABLE is followed by ALTER TABLE pairs, where WITH
        ' CHECK ADD CONSTRAINT creates each foreign key and CHECK CONSTRAINT marks it as enforced.
        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "CREATE TABLE [VOUCHER_EGRESO_CABECERA]( [CODIGO_VOUCHER_EGRESO] [int] NOT NULL,[IDPROYECTO] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,[CODIGO_BANCO] [char](3) NULL,[CUENTA_BANCO] [char](3) NULL,[FECHA_GIRO] [datetime] NULL,[IDAUDITORIA] [int] NULL,[SECUENCIA_PROYECTO] [int] NULL,[NUMERACION_PROYECTO] [varchar](30) NULL,CONSTRAINT [PK_VOUCHER_EGRESO_CABECERA] PRIMARY KEY CLUSTERED ( [CODIGO_VOUCHER_EGRESO] ASC ) ) ON [PRIMARY] ALTER TABLE [VOUCHER_EGRESO_CABECERA]  WITH CHECK ADD  CONSTRAINT [FK_VOUCHER_EGRESO_CABECERA_M_ESTADOS] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [VOUCHER_EGRESO_CABECERA] CHECK CONSTRAINT [FK_VOUCHER_EGRESO_CABECERA_M_ESTADOS] ALTER TABLE [VOUCHER_EGRESO_CABECERA]  WITH CHECK ADD  CONSTRAINT [FK_VOUCHER_EGRESO_CABECERA_proyectos] FOREIGN KEY([IDPROYECTO]) REFERENCES [proyectos]([idproyecto]) ALTER TABLE [VOUCHER_EGRESO_CABECERA] CHECK CONSTRAINT [FK_VOUCHER_EGRESO_CABECERA_proyectos]"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region '30-08-2022

#Region "16-09-2022"

    ''' <summary>
    ''' Adds GLOSA as a nullable text column to DOCUMENTOS_RECEPCION_PROGRAMACION, and existing rows
    ''' read it as NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Glosa_Documentos_Recepcion_Programacion() As Boolean

        If Existe_Campo("GLOSA", "DOCUMENTOS_RECEPCION_PROGRAMACION") > 0 Then Return True

        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "alter table DOCUMENTOS_RECEPCION_PROGRAMACION add GLOSA text"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds OBS_APROBADO as text to the same table as the function above, following the same
    ''' check-then-alter path.
    ''' </summary>
    Public Shared Function Campo_Add_Obs_Aprobado_Documentos_Recepcion_Programacion() As Boolean

        ' The check uses only the column and table names, so a column called OBS_APROBADO of any
        ' type counts as present and is not changed.
        If Existe_Campo("OBS_APROBADO", "DOCUMENTOS_RECEPCION_PROGRAMACION") > 0 Then Return True

        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "alter table DOCUMENTOS_RECEPCION_PROGRAMACION add OBS_APROBADO text"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Targets DOCUMENTOS_RECEPCION_CABECERA rather than the programacion table used by the two
    ''' functions above.
    ''' </summary>
    Public Shared Function Campo_Add_Obs_ReEnviado_Documentos_Recepcion_Cabecera() As Boolean

        If Existe_Campo("OBS_REENVIADO", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then Return True

        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "alter table DOCUMENTOS_RECEPCION_CABECERA add OBS_REENVIADO text"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region ' 16-09-2022

#Region "23-09-2022"

    ''' <summary>
    ''' Adds FLAG_OBRA char(1) with a default constraint of 'N' to M_PARTIDAS.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Obra_M_Partidas() As Boolean

        If Existe_Campo("FLAG_OBRA", "M_PARTIDAS") > 0 Then Return True

        Dim db As SqlDatabase
        ' The column is nullable and the ALTER has no WITH VALUES, so the default applies only to
        ' future inserts. For example, a row already in M_PARTIDAS reads NULL afterwards, while an
        ' INSERT that leaves out FLAG_OBRA stores 'N'.
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "alter table M_PARTIDAS add FLAG_OBRA char(1) default 'N'"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds a nullable integer IDAUDITORIA to M_PARTIDAS. Nothing here links it to another table.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Partidas() As Boolean

        If Existe_Campo("IDAUDITORIA", "M_PARTIDAS") > 0 Then Return True

        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "alter table M_PARTIDAS add IDAUDITORIA int"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds GLOSA to VOUCHER_EGRESO_CABECERA, so Tabla_Add_Voucher_Egreso_Cabecera has to have run
    ''' first. Otherwise the ALTER TABLE fails and its message is rethrown as a plain Exception.
    ''' </summary>
    Public Shared Function Campo_Add_Glosa_Voucher_Egreso_Cabecera() As Boolean

        If Existe_Campo("GLOSA", "VOUCHER_EGRESO_CABECERA") > 0 Then Return True

        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "alter table VOUCHER_EGRESO_CABECERA add GLOSA text"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region '23-09-2022

#Region "27-10-2022"

    ''' <summary>
    ''' Adds NEXTEL as a nullable varchar(30) to M_AUXILIARES.
    ''' </summary>
    Public Shared Function Campo_Add_Nextel_M_Auxiliares() As Boolean

        If Existe_Campo("NEXTEL", "M_AUXILIARES") > 0 Then Return True

        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "alter table M_AUXILIARES add NEXTEL varchar(30)"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds REPRESENTANTE_LEGAL as a nullable varchar(100) to M_AUXILIARES, checked and created
    ''' independently of NEXTEL above.
    ''' </summary>
    Public Shared Function Campo_Add_Representante_Legal_M_Auxiliares() As Boolean

        If Existe_Campo("REPRESENTANTE_LEGAL", "M_AUXILIARES") > 0 Then Return True

        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "alter table M_AUXILIARES add REPRESENTANTE_LEGAL varchar(100)"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds a nullable integer IDAUDITORIA to MOVIMIENTO_PROVISION, in the same way as the
    ''' M_PARTIDAS column.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Movimiento_Provision() As Boolean

        If Existe_Campo("IDAUDITORIA", "MOVIMIENTO_PROVISION") > 0 Then Return True

        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "alter table MOVIMIENTO_PROVISION add IDAUDITORIA int"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates M_MARCAS_MODELO with a composite key of CODIGO_MARCA and MODELO and a foreign key
    ''' R_79 to M_MARCAS. That pair is later referenced by AFILIADOS_VEHICULOS, so this must run
    ''' before Tabla_Add_Afiliados_Vehiculos.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Marcas_Modelo() As Boolean

        If Existe_Tabla("M_MARCAS_MODELO") > 0 Then Return True

        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "CREATE TABLE [M_MARCAS_MODELO]( [CODIGO_MARCA] [int] NOT NULL,[MODELO] [varchar](20) NOT NULL,CONSTRAINT [XPKM_MARCAS_MODELO] PRIMARY KEY NONCLUSTERED ( [CODIGO_MARCA] ASC,[MODELO] ASC ) ) ON [PRIMARY] ALTER TABLE [M_MARCAS_MODELO]  WITH CHECK ADD  CONSTRAINT [R_79] FOREIGN KEY([CODIGO_MARCA]) REFERENCES [M_MARCAS]([CODIGO_MARCA]) ALTER TABLE [M_MARCAS_MODELO] CHECK CONSTRAINT [R_79]"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates M_COLORES, which has no foreign keys and so can be created in any order. Its unnamed
    ''' primary key gets a name generated by SQL Server.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Colores() As Boolean

        If Existe_Tabla("M_COLORES") > 0 Then Return True

        ' TEXTO_50, USUARIO and MAQUINA are not built-in SQL Server types, so they must already be
        ' defined as user types in the target database or the CREATE TABLE fails.
        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "CREATE TABLE [M_COLORES]( [CODIGO_COLOR] [varchar](8) NOT NULL,[COLOR] [TEXTO_50] NULL,[COLOR2] [varchar](50) NULL,[FILTRO] [varchar](10) NULL,[CODIGO_ESTADO] [char](2) NULL,[USUARIO_CREACION] [USUARIO] NULL,[MAQUINA_CREACION] [MAQUINA] NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_ACTUALIZA] [USUARIO] NULL,[MAQUINA_ACTUALIZA] [MAQUINA] NULL,[FECHA_ACTUALIZA] [datetime] NULL,PRIMARY KEY NONCLUSTERED ( [CODIGO_COLOR] ASC ) ) ON [PRIMARY]"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates AFILIADOS keyed by CODIGO_AFILIADO, with foreign key R_82 to M_ESTADOS. Both
    ''' AFILIADOS_CLIENTE and AFILIADOS_VEHICULOS point at this table, so it has to be created
    ''' before them.
    ''' </summary>
    Public Shared Function Tabla_Add_Afiliados() As Boolean

        If Existe_Tabla("AFILIADOS") > 0 Then Return True

        Dim db As SqlDatabase
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "CREATE TABLE [AFILIADOS]( [CODIGO_AFILIADO] [int] NOT NULL,[IDAUDITORIA] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,CONSTRAINT [XPKAFILIADOS] PRIMARY KEY NONCLUSTERED ( [CODIGO_AFILIADO] ASC ) ) ON [PRIMARY] ALTER TABLE [AFILIADOS]  WITH CHECK ADD  CONSTRAINT [R_82] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [AFILIADOS] CHECK CONSTRAINT [R_82]"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates AFILIADOS_CLIENTE, linking an M_AUXILIARES row to an affiliate. The key spans all
    ''' four columns, so one auxiliary can be tied to several affiliates, but each pair only once.
    ''' R_76 needs the three-column key in M_AUXILIARES and R_77 needs AFILIADOS.
    ''' </summary>
    Public Shared Function Tabla_Add_Afiliados_Cliente() As Boolean

        If Existe_Tabla("AFILIADOS_CLIENTE") > 0 Then Return True

        Dim db As SqlDatabase
        ' CODIGO2 and NUMERO_ENTERO are user types. A foreign key needs matching column types, so
        ' they must match the types of the referenced columns in M_AUXILIARES for R_76 to be
        ' created.
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "CREATE TABLE [AFILIADOS_CLIENTE]( [TIPO_AUXILIAR] [CODIGO2] NOT NULL,[CODIGO_EMPRESA] [CODIGO2] NOT NULL,[CODIGO_AUXILIAR] [NUMERO_ENTERO] NOT NULL,[CODIGO_AFILIADO] [int] NOT NULL,CONSTRAINT [XPKAFILIADOS_CLIENTE] PRIMARY KEY NONCLUSTERED ( [TIPO_AUXILIAR] ASC,[CODIGO_EMPRESA] ASC,[CODIGO_AUXILIAR] ASC,[CODIGO_AFILIADO] ASC ) ) ON [PRIMARY] ALTER TABLE [AFILIADOS_CLIENTE]  WITH CHECK ADD  CONSTRAINT [R_76] FOREIGN KEY([TIPO_AUXILIAR], [CODIGO_EMPRESA], [CODIGO_AUXILIAR]) REFERENCES [M_AUXILIARES]([TIPO_AUXILIAR], [CODIGO_EMPRESA], [CODIGO_AUXILIAR]) ALTER TABLE [AFILIADOS_CLIENTE] CHECK CONSTRAINT [R_76] ALTER TABLE [AFILIADOS_CLIENTE]  WITH CHECK ADD  CONSTRAINT [R_77] FOREIGN KEY([CODIGO_AFILIADO]) REFERENCES [AFILIADOS]([CODIGO_AFILIADO]) ALTER TABLE [AFILIADOS_CLIENTE] CHECK CONSTRAINT [R_77]"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates AFILIADOS_VEHICULOS keyed by CODIGO_AFILIADO and CODIGO_VEHICULO. It has four
    ''' foreign keys: to AFILIADOS (R_75), M_MARCAS_MODELO (R_80), M_COLORES (R_81) and M_ESTADOS
    ''' (R_83).
    ''' </summary>
    Public Shared Function Tabla_Add_Afiliados_Vehiculos() As Boolean

        If Existe_Tabla("AFILIADOS_VEHICULOS") > 0 Then Return True

        Dim db As SqlDatabase
        ' CODIGO_MARCA and MODELO are nullable, and SQL Server checks the composite key R_80 only
        ' when both are set. For example, a row with CODIGO_MARCA 5 and MODELO NULL is accepted
        ' even if brand 5 has no models.
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "CREATE TABLE [AFILIADOS_VEHICULOS]( [CODIGO_AFILIADO] [int] NOT NULL,[PLACA] [varchar](50) NULL,[CODIGO_VEHICULO] [int] NOT NULL,[CODIGO_MARCA] [int] NULL,[MODELO] [varchar](20) NULL,[CODIGO_COLOR] [varchar](8) NULL,[ANIO] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,CONSTRAINT [XPKAFILIADOS_VEHICULOS] PRIMARY KEY NONCLUSTERED ( [CODIGO_AFILIADO] ASC,[CODIGO_VEHICULO] ASC ) ) ON [PRIMARY] ALTER TABLE [AFILIADOS_VEHICULOS]  WITH CHECK ADD  CONSTRAINT [R_75] FOREIGN KEY([CODIGO_AFILIADO]) REFERENCES [AFILIADOS]([CODIGO_AFILIADO]) ALTER TABLE [AFILIADOS_VEHICULOS] CHECK CONSTRAINT [R_75] ALTER TABLE [AFILIADOS_VEHICULOS]  WITH CHECK ADD  CONSTRAINT [R_80] FOREIGN KEY([CODIGO_MARCA], [MODELO]) REFERENCES [M_MARCAS_MODELO]([CODIGO_MARCA], [MODELO]) ALTER TABLE [AFILIADOS_VEHICULOS] CHECK CONSTRAINT [R_80] ALTER TABLE [AFILIADOS_VEHICULOS]  WITH CHECK ADD  CONSTRAINT [R_81] FOREIGN KEY([CODIGO_COLOR]) REFERENCES [M_COLORES]([CODIGO_COLOR]) ALTER TABLE [AFILIADOS_VEHICULOS] CHECK CONSTRAINT [R_81] ALTER TABLE [AFILIADOS_VEHICULOS]  WITH CHECK ADD  CONSTRAINT [R_83] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [AFILIADOS_VEHICULOS] CHECK CONSTRAINT [R_83]"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates M_CAJABANCO, using the user types CODIGO3, TEXTO_50, ABREVIADO, USUARIO and MAQUINA,
    ''' which must already exist in the database.
    ''' </summary>
    Public Shared Function Tabla_Add_M_CajaBanco() As Boolean

        If Existe_Tabla("M_CAJABANCO") > 0 Then Return True

        Dim db As SqlDatabase
        ' The foreign key to M_ESTADOS is added WITH NOCHECK and without a name. SQL Server
        ' therefore marks it as not trusted and gives it a generated name, although it still
        ' checks rows written later.
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "CREATE TABLE [M_CAJABANCO]( [CODIGO_BANCO] [CODIGO3] NOT NULL,[CAJA_BANCO] [TEXTO_50] NULL,[ABREVIADO] [ABREVIADO] NULL,[CODIGO_ESTADO] [char](2) NULL,[USUARIO_CREACION] [USUARIO] NULL,[MAQUINA_CREACION] [MAQUINA] NULL,[FECHA_CREACION] [datetime] NULL,[USUARIO_ACTUALIZA] [USUARIO] NULL,[MAQUINA_ACTUALIZA] [MAQUINA] NULL,[FECHA_ACTUALIZA] [datetime] NULL,[CODIGO_AFP] [char](2) NULL,PRIMARY KEY NONCLUSTERED ( [CODIGO_BANCO] ASC ) ) ON [PRIMARY] ALTER TABLE [M_CAJABANCO]  WITH NOCHECK ADD FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO])"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region '27-10-2022

#Region "10-08-2023"

    ''' <summary>
    ''' Creates MATRICULA_CURSO keyed by CODIGO_EMPRESA and CODIGO_MATRICULA. It has foreign keys to
    ''' M_ADMISION, M_EMPRESAS, M_PROGRAMAS, M_PROGRAMAS_CURSOS, M_SEDE_UBICACION and M_SEDES, and
    ''' all six tables must exist first.
    ''' </summary>
    Public Shared Function Tabla_Add_Matricula_Curso() As Boolean

        If Existe_Tabla("MATRICULA_CURSO") > 0 Then Return True

        Dim db As SqlDatabase
        ' The program and the site are each checked twice, alone and as part of a pair. For
        ' example, with CODIGO_PROGRAMA 3 and CODIGO_CURSO NULL, only the M_PROGRAMAS check
        ' applies, and the M_PROGRAMAS_CURSOS pair is skipped because one of its columns is NULL.
        db = New SqlDatabase(General.Conexion)

        ' Query SQL
        Dim strSQL As String = "CREATE TABLE [MATRICULA_CURSO]( [CODIGO_EMPRESA] [char](2) NOT NULL,[CODIGO_MATRICULA] [int] NOT NULL,[CODIGO_PROGRAMA] [int] NULL,[CODIGO_CURSO] [int] NULL,[CODIGO_ADMISION] [int] NULL,[CODIGO_SEDE] [int] NULL,[CODIGO_UBICACION] [int] NULL,[FLAG_RECUPERABLE] [bit] NULL,[MIN_ALUMNOS] [int] NULL,[MAX_ALUMNOS] [int] NULL,CONSTRAINT [PK_MATRICULA_CURSO] PRIMARY KEY CLUSTERED ( [CODIGO_EMPRESA] ASC,[CODIGO_MATRICULA] ASC ) ) ON [PRIMARY] ALTER TABLE [MATRICULA_CURSO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_M_ADMISION] FOREIGN KEY([CODIGO_ADMISION]) REFERENCES [M_ADMISION]([CODIGO_ADMISION]) ALTER TABLE [MATRICULA_CURSO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_M_ADMISION] ALTER TABLE [MATRICULA_CURSO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA]) ALTER TABLE [MATRICULA_CURSO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_M_EMPRESAS] ALTER TABLE [MATRICULA_CURSO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_M_PROGRAMAS] FOREIGN KEY([CODIGO_PROGRAMA]) REFERENCES [M_PROGRAMAS]([CODIGO_PROGRAMA]) ALTER TABLE [MATRICULA_CURSO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_M_PROGRAMAS] ALTER TABLE [MATRICULA_CURSO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_M_PROGRAMAS_CURSOS] FOREIGN KEY([CODIGO_PROGRAMA], [CODIGO_CURSO]) REFERENCES [M_PROGRAMAS_CURSOS]([CODIGO_PROGRAMA], [CODIGO_CURSO]) ALTER TABLE [MATRICULA_CURSO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_M_PROGRAMAS_CURSOS] ALTER TABLE [MATRICULA_CURSO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_M_SEDE_UBICACION] FOREIGN KEY([CODIGO_SEDE], [CODIGO_UBICACION]) REFERENCES [M_SEDE_UBICACION]([CODIGO_SEDE], [CODIGO_UBICACION]) ALTER TABLE [MATRICULA_CURSO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_M_SEDE_UBICACION] ALTER TABLE [MATRICULA_CURSO]  WITH CHECK ADD  CONSTRAINT [FK_MATRICULA_CURSO_M_SEDES] FOREIGN KEY([CODIGO_SEDE]) REFERENCES [M_SEDES]([CODIGO_SEDE]) ALTER TABLE [MATRICULA_CURSO] CHECK CONSTRAINT [FK_MATRICULA_CURSO_M_SEDES]"

        ' Definicion del comando
        Dim dbCommand As DbCommand

        ' Creando la sentencia
        dbCommand = db.GetSqlStringCommand(strSQL)

        Try
            dbCommand.CommandTimeout = 100000000
            ' As in every function above, True comes only from a nonzero ExecuteNonQuery result. A
            ' failure anywhere in the batch leaves through the Catch instead of returning False.
            Return db.ExecuteNonQuery(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region '10-08-2023
End Class
