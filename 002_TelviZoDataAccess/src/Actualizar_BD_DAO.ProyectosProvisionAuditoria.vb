' Brings an existing SQL Server database up to the schema the program expects, with one shared
' function per change. The changes add columns, widen one column, and create audit, identity-type,
' admission, image and program tables. Each function first asks Existe_Campo or Existe_Tabla
' whether its target is already there, and returns True without touching the database if it is, so
' repeated calls do nothing. Otherwise it builds a new SqlDatabase from General.Conexion, runs
' fixed DDL text through ExecuteNonQuery and turns the integer result into the Boolean return.
' Several scripts declare foreign keys to tables created by other functions here, so those
' functions must run first.
Imports TelviZo.BusinessEntities
Imports System.Data.SqlServerCe
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Utilitarios
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Actualizar_BD_DAO
    ''' <summary>
    ''' Adds RESPONSABLE_PROYECTO to proyectos when it is missing. The Integer from ExecuteNonQuery
    ''' is narrowed to Boolean, so any nonzero value becomes True and 0 becomes False. SQL Server
    ''' reports -1 for DDL such as ALTER TABLE, so a successful run returns True.
    ''' </summary>
    Public Shared Function Campo_Add_Responsable_Proyecto_Proyectos() As Boolean
        ' Existe_Campo takes the column name first and the table second, and any result above zero
        ' counts as already applied.
        If Existe_Campo("RESPONSABLE_PROYECTO", "proyectos") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table proyectos add RESPONSABLE_PROYECTO varchar(150)"

            ' A fresh SqlDatabase is built on every call from General.Conexion, so these functions
            ' share no connection, command or transaction.
            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                ' CommandTimeout is in seconds, so 100000000 is about 1157 days (100000000 /
                ' 86400). In practice the client never cuts off slow DDL on a large table.
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                ' Only the message text is wrapped in a plain Exception. Callers cannot tell SQL
                ' errors apart by type, and the original stack trace and inner exception are not
                ' carried along.
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' Same check-then-alter steps as above, for APRUEBA_PROGRAMACION_PAGOS on proyectos, sized
    ''' varchar(150) like RESPONSABLE_PROYECTO.
    ''' </summary>
    Public Shared Function Campo_Add_Aprueba_Programacion_Pagos_Proyectos() As Boolean
        If Existe_Campo("APRUEBA_PROGRAMACION_PAGOS", "proyectos") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table proyectos add APRUEBA_PROGRAMACION_PAGOS varchar(150)"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds ENTREGA_PROGRAMACION_PAGOS. Each PROGRAMACION_PAGOS column has its own function and its
    ''' own existence check, so after a partial failure all of them can simply be called again.
    ''' </summary>
    Public Shared Function Campo_Add_Entrega_Programacion_Pagos_Proyectos() As Boolean
        If Existe_Campo("ENTREGA_PROGRAMACION_PAGOS", "proyectos") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table proyectos add ENTREGA_PROGRAMACION_PAGOS varchar(150)"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds RECIBE_PROGRAMACION_PAGOS as varchar(150) on proyectos, using the same existence guard
    ''' and error wrapping as the other column functions.
    ''' </summary>
    Public Shared Function Campo_Add_Recibe_Programacion_Pagos_Proyectos() As Boolean
        If Existe_Campo("RECIBE_PROGRAMACION_PAGOS", "proyectos") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table proyectos add RECIBE_PROGRAMACION_PAGOS varchar(150)"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds FECHA_INICIO as a nullable datetime with no default, so rows already in proyectos hold
    ''' NULL until code writes a date.
    ''' </summary>
    Public Shared Function Campo_Add_Fecha_Inicio_Proyectos() As Boolean
        If Existe_Campo("FECHA_INICIO", "proyectos") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table proyectos add FECHA_INICIO datetime"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Changes CODIGO_AUXILIAR on DETALLE_PROVISION to varchar(20). Nothing checks the column's
    ''' current type or length, so the ALTER COLUMN runs again on every call while the column
    ''' exists. If any stored value is longer than 20 characters, SQL Server rejects the change and
    ''' the error comes out through the catch below.
    ''' </summary>
    Public Shared Function Campo_Update_Codigo_Auxiliar_Detalle_Provision() As Boolean
        ' The test is = 0 here, unlike the > 0 tests elsewhere. A missing column is reported as
        ' success rather than created.
        If Existe_Campo("CODIGO_AUXILIAR", "DETALLE_PROVISION") = 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table DETALLE_PROVISION alter column CODIGO_AUXILIAR varchar(20)"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds FLAG_OPAGO to DOCUMENTOS. On SQL Server, a DEFAULT on an added nullable column fills
    ''' only rows inserted later without a value. Rows already present get NULL because WITH VALUES
    ''' is not given, so readers of the flag see NULL, not 'N', for older documents.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_OPago_Documentos() As Boolean
        If Existe_Campo("FLAG_OPAGO", "DOCUMENTOS") > 0 Then
            Return True
        Else

            ' The default constraint is not named, so SQL Server generates its name and the name
            ' differs from one database to another.
            Dim strQuery As String = "alter table DOCUMENTOS add FLAG_OPAGO char(1) default 'N'"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds CODIGO_DOCUMENTO as char(3), which is fixed length, so a stored two-character code
    ''' comes back padded with a trailing space.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Documento_Detalle_Provision() As Boolean
        If Existe_Campo("CODIGO_DOCUMENTO", "DETALLE_PROVISION") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table DETALLE_PROVISION add CODIGO_DOCUMENTO char(3)"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds DOCUMENTO to DETALLE_PROVISION as a nullable varchar(30) with no default.
    ''' </summary>
    Public Shared Function Campo_Add_Documento_Detalle_Provision() As Boolean
        If Existe_Campo("DOCUMENTO", "DETALLE_PROVISION") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table DETALLE_PROVISION add DOCUMENTO varchar(30)"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds ADELANTO as char(1) with default 'N'. As with FLAG_OPAGO, existing DETALLE_PROVISION
    ''' rows get NULL and only later inserts pick up 'N'.
    ''' </summary>
    Public Shared Function Campo_Add_Adelanto_Detalle_Provision() As Boolean
        If Existe_Campo("ADELANTO", "DETALLE_PROVISION") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table DETALLE_PROVISION add ADELANTO char(1) default 'N'"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds TRANSFERENCIA with the same char(1) and default 'N' rule as ADELANTO, including NULL
    ''' for rows that already exist.
    ''' </summary>
    Public Shared Function Campo_Add_Transferencia_Detalle_Provision() As Boolean
        If Existe_Campo("TRANSFERENCIA", "DETALLE_PROVISION") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table DETALLE_PROVISION add TRANSFERENCIA char(1) default 'N'"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds CODIGO_BANCO_REF as char(3) with no default. Shorter values are space-padded to three
    ''' characters.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Banco_Ref_Detalle_Provision() As Boolean
        If Existe_Campo("CODIGO_BANCO_REF", "DETALLE_PROVISION") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table DETALLE_PROVISION add CODIGO_BANCO_REF char(3)"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds CUENTA_BANCO_REF to DETALLE_PROVISION, declared char(3) exactly like CODIGO_BANCO_REF,
    ''' so any value longer than three characters is refused on insert or update.
    ''' </summary>
    Public Shared Function Campo_Add_Cuenta_Banco_Ref_Detalle_Provision() As Boolean
        If Existe_Campo("CUENTA_BANCO_REF", "DETALLE_PROVISION") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table DETALLE_PROVISION add CUENTA_BANCO_REF char(3)"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates the state lookup that AUDITORIA_MOVIMIENTOS.IDESTADO references, so it must exist
    ''' before Tabla_Add_Auditoria_Movimientos runs. IDESTADO has no IDENTITY, so inserting code
    ''' must supply each key. The primary key is nonclustered, so the table has no clustered index.
    ''' </summary>
    Public Shared Function Tabla_Add_Auditoria_Estados() As Boolean
        ' Existe_Tabla checks only the table name. The columns and constraints of an existing
        ' table are never compared with the script below.
        If Existe_Tabla("AUDITORIA_ESTADOS") > 0 Then
            Return True
        Else

            Dim strQuery As String = "CREATE TABLE [AUDITORIA_ESTADOS]( [IDESTADO] [int] NOT NULL,[ESTADO] [varchar](100) NULL,CONSTRAINT [XPKAUDITORIA_ESTADOS] PRIMARY KEY NONCLUSTERED ( [IDESTADO] ASC ) ) ON [PRIMARY]"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Creates the parent table for audit movements, keyed by IDAUDITORIA with no IDENTITY. It must
    ''' be created before Tabla_Add_Auditoria_Movimientos because R_84 points here.
    ''' </summary>
    Public Shared Function Tabla_Add_Auditoria_Tabla() As Boolean
        If Existe_Tabla("AUDITORIA_TABLA") > 0 Then
            Return True
        Else

            Dim strQuery As String = "CREATE TABLE [AUDITORIA_TABLA]( [IDAUDITORIA] [int] NOT NULL,[TABLA] [varchar](100) NULL,CONSTRAINT [XPKAUDITORIA_TABLA] PRIMARY KEY NONCLUSTERED ( [IDAUDITORIA] ASC ) ) ON [PRIMARY]"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Creates the movement log. Its composite key (IDAUDITORIA, SECUENCIA) lets one audit id own
    ''' many rows, told apart by SECUENCIA; for example, ids 7/1 and 7/2 are two movements of audit
    ''' 7. IDESTADO is nullable, so a movement with no state still passes foreign key R_85.
    ''' </summary>
    Public Shared Function Tabla_Add_Auditoria_Movimientos() As Boolean
        If Existe_Tabla("AUDITORIA_MOVIMIENTOS") > 0 Then
            Return True
        Else

            ' One batch holds CREATE TABLE and then ALTER TABLE statements that add each foreign
            ' key WITH CHECK and re-enable it with CHECK CONSTRAINT. The key statements fail if
            ' AUDITORIA_TABLA or AUDITORIA_ESTADOS does not exist yet.
            Dim strQuery As String = "CREATE TABLE [AUDITORIA_MOVIMIENTOS]( [IDAUDITORIA] [int] NOT NULL,[IDESTADO] [int] NULL,[USUARIO] [varchar](80) NULL,[MAQUINA] [varchar](80) NULL,[FECHA] [datetime] NULL,[GLOSA] [varchar](100) NULL,[SECUENCIA] [int] NOT NULL,CONSTRAINT [XPKAUDITORIA_MOVIMIENTOS] PRIMARY KEY NONCLUSTERED ( [IDAUDITORIA] ASC,[SECUENCIA] ASC ) ) ON [PRIMARY] ALTER TABLE [AUDITORIA_MOVIMIENTOS]  WITH CHECK ADD  CONSTRAINT [R_84] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [AUDITORIA_MOVIMIENTOS] CHECK CONSTRAINT [R_84] ALTER TABLE [AUDITORIA_MOVIMIENTOS]  WITH CHECK ADD  CONSTRAINT [R_85] FOREIGN KEY([IDESTADO]) REFERENCES [AUDITORIA_ESTADOS]([IDESTADO]) ALTER TABLE [AUDITORIA_MOVIMIENTOS] CHECK CONSTRAINT [R_85]"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function


    ''' <summary>
    ''' Creates M_TIPOIDENTIDAD using the user-defined types CODIGO2, TEXTO_50, ABREVIADO and FLAG,
    ''' which must already be defined in the target database, plus a foreign key to M_ESTADOS.
    ''' M_ADMISION later references TIPO_IDENTIDAD, so this function must run before
    ''' Tabla_Add_M_Admision.
    ''' </summary>
    Public Shared Function Tabla_Add_M_TipoIdentidad() As Boolean
        If Existe_Tabla("M_TIPOIDENTIDAD") > 0 Then
            Return True
        Else

            ' The primary and foreign keys are declared without names, so SQL Server generates
            ' their constraint names. The FLAG_VALIDACION default of 'N' applies to rows inserted
            ' after creation.
            Dim strQuery As String = "CREATE TABLE [M_TIPOIDENTIDAD]( [TIPO_IDENTIDAD] [CODIGO2] NOT NULL,[IDENTIDAD] [TEXTO_50] NULL,[ABREVIADO] [ABREVIADO] NULL,[FLAG_VALIDACION] [FLAG] NULL DEFAULT ('N'),[CODIGO_ESTADO] [char](2) NULL,[CODIGO_SUNAT] [varchar](10) NULL,PRIMARY KEY NONCLUSTERED ( [TIPO_IDENTIDAD] ASC ) ) ON [PRIMARY] ALTER TABLE [M_TIPOIDENTIDAD]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO])"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' The CREATE script above has no IDAUDITORIA column, so even a freshly created M_TIPOIDENTIDAD
    ''' needs this call. It must come after Tabla_Add_M_TipoIdentidad, because the ALTER needs the
    ''' table to exist.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_TipoIdentidad() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_TIPOIDENTIDAD") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table M_TIPOIDENTIDAD add IDAUDITORIA int"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Creates M_ADMISION with foreign keys to M_UBICACION_GEOGRAFICA, M_ESTADOS and
    ''' M_TIPOIDENTIDAD, and with the user types NUMERO_ENTERO, CODIGO2 and FLAG. All of these must
    ''' exist first. CODIGO_ADMISION has no IDENTITY, so callers must supply the key.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Admision() As Boolean
        If Existe_Tabla("M_ADMISION") > 0 Then
            Return True
        Else

            ' TIPO_IDENTIDAD uses CODIGO2, the same type as the key it references in
            ' M_TIPOIDENTIDAD. Each of the three named foreign keys is added WITH CHECK and then
            ' enabled, in the same batch as the CREATE TABLE.
            Dim strQuery As String = "CREATE TABLE [M_ADMISION]( [CODIGO_ADMISION] [NUMERO_ENTERO] NOT NULL,[FECHA_ADMISION] [datetime] NULL,[APELLIDO_PATERNO] [varchar](100) NULL,[APELLIDO_MATERNO] [varchar](100) NULL,[NOMBRES] [varchar](100) NULL,[EMAIL] [varchar](100) NULL,[DOMICILIO] [varchar](200) NULL,[CODIGO_UBIGEO] [int] NULL,[TELEFONOS] [varchar](100) NULL,[MOVIL] [varchar](100) NULL,[TIPO_IDENTIDAD] [CODIGO2] NULL,[NUMERO_IDENTIDAD] [varchar](50) NULL,[FECHA_NACIMIENTO] [datetime] NULL,[SEXO] [FLAG] NULL,[REFERIDO_POR] [varchar](100) NULL,[CENTRO_LABORAL_ESTUDIO] [varchar](200) NULL,[TIENE_HIJOS] [FLAG] NULL,[ENFERMEDAD_RESPIRATORIA] [FLAG] NULL,[ENFERMEDAD_RESPIRATORIA_ESPECIFICA] [varchar](200) NULL,[ENFERMEDAD_CARDIACA] [FLAG] NULL,[ENFERMEDAD_CARDIACA_ESPECIFICA] [varchar](200) NULL,[OPERACIONES_RECIENTES] [FLAG] NULL,[OPERACIONES_RECIENTES_ESPECIFICA] [varchar](200) NULL,[OTROS] [FLAG] NULL,[OTROS_ESPECIFICA] [varchar](200) NULL,[FLAG_DOCENTE] [FLAG] NULL,[CODIGO_AUDITORIA] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,CONSTRAINT [PK__M_ADMISION__19506BEF] PRIMARY KEY NONCLUSTERED ( [CODIGO_ADMISION] ASC ) ) ON [PRIMARY] ALTER TABLE [M_ADMISION]  WITH CHECK ADD  CONSTRAINT [FK__M_ADMISIO__CODIG__279E8B46] FOREIGN KEY([CODIGO_UBIGEO]) REFERENCES [M_UBICACION_GEOGRAFICA]([CODIGO_UBIGEO]) ALTER TABLE [M_ADMISION] CHECK CONSTRAINT [FK__M_ADMISIO__CODIG__279E8B46] ALTER TABLE [M_ADMISION]  WITH CHECK ADD  CONSTRAINT [FK__M_ADMISIO__CODIG__2986D3B8] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [M_ADMISION] CHECK CONSTRAINT [FK__M_ADMISIO__CODIG__2986D3B8] ALTER TABLE [M_ADMISION]  WITH CHECK ADD  CONSTRAINT [FK__M_ADMISIO__TIPO___2892AF7F] FOREIGN KEY([TIPO_IDENTIDAD]) REFERENCES [M_TIPOIDENTIDAD]([TIPO_IDENTIDAD]) ALTER TABLE [M_ADMISION] CHECK CONSTRAINT [FK__M_ADMISIO__TIPO___2892AF7F]"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to M_ADMISION. It is a separate column from CODIGO_AUDITORIA in the CREATE
    ''' script, so after this call both columns exist. It must run after Tabla_Add_M_Admision.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Admision() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_ADMISION") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table M_ADMISION add IDAUDITORIA int"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds CODIGO_ALUMNO as a nullable varchar(10) to M_ADMISION, with no key or link to any other
    ''' table. Like the other M_ADMISION column functions, it needs the table to exist.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Alumno_M_Admision() As Boolean
        If Existe_Campo("CODIGO_ALUMNO", "M_ADMISION") > 0 Then
            Return True
        Else

            Dim strQuery As String = "alter table M_ADMISION add CODIGO_ALUMNO varchar(10)"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Creates imagenes. It is the only table here whose key is IDENTITY(1,1) with a clustered
    ''' primary key, so the database assigns idimagen starting at 1. The image column's data is
    ''' placed on PRIMARY by TEXTIMAGE_ON. The table has no foreign keys, so the call order does not
    ''' matter.
    ''' </summary>
    Public Shared Function Tabla_Add_Imagenes() As Boolean
        ' The name is passed in lower case, unlike most tables here. Whether it matches an
        ' existing table depends on Existe_Tabla and the database collation.
        If Existe_Tabla("imagenes") > 0 Then
            Return True
        Else

            Dim strQuery As String = "CREATE TABLE [imagenes]( [idimagen] [int] IDENTITY(1,1) NOT NULL,[imagen] [image] NULL,[obs] [varchar](150) NULL,[idtipo] [tinyint] NULL,[idindice] [int] NULL,CONSTRAINT [PK_imagenes] PRIMARY KEY CLUSTERED ( [idimagen] ASC ) ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates M_PROGRAMAS with a caller-supplied CODIGO_PROGRAMA, a PROGRAMA name limited to 20
    ''' characters, and an unnamed foreign key to M_ESTADOS, which must already exist.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Programas() As Boolean
        If Existe_Tabla("M_PROGRAMAS") > 0 Then
            Return True
        Else

            Dim strQuery As String = "CREATE TABLE [M_PROGRAMAS]( [CODIGO_PROGRAMA] [int] NOT NULL,[PROGRAMA] [varchar](20) NULL,[CODIGO_ESTADO] [char](2) NULL,PRIMARY KEY NONCLUSTERED ( [CODIGO_PROGRAMA] ASC ) ) ON [PRIMARY] ALTER TABLE [M_PROGRAMAS]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO])"

            Dim db As New SqlDatabase(General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim result As Integer = db.ExecuteNonQuery(dbCommand)
                Return result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

End Class
