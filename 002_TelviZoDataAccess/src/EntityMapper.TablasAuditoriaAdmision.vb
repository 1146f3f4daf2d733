' Brings the database schema up to date by adding missing columns and tables. Each public shared
' function first asks Existe_Campo or Existe_Tabla whether the object is already there and returns
' True if so, which lets callers run every function on each start-up without error. Otherwise it
' runs one fixed DDL batch on a new SqlDatabase built from General.Conexion. Several CREATE TABLE
' batches also add foreign keys to other tables, so the referenced tables (M_ESTADOS,
' AUDITORIA_TABLA, AUDITORIA_ESTADOS, M_TIPOIDENTIDAD, M_PROGRAMAS, M_SEDES,
' M_UBICACION_GEOGRAFICA) must be created before them. No state is shared between the functions.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Partial Public Class EntityMapper

#Region "DETALLE_PROVISION"

    ''' <summary>
    ''' Adds CODIGO_DOCUMENTO to DETALLE_PROVISION if it is absent. Every Campo_Add_ and Tabla_Add_
    ''' function below follows the same steps: check, build the command, run it, and map the outcome
    ''' to a Boolean.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Documento_Detalle_Provision() As Boolean
        ' Any count above zero counts as present and ends the call early with True, so running it
        ' twice does not attempt a duplicate ALTER. A result of 0 falls through to the DDL.
        If Existe_Campo("CODIGO_DOCUMENTO", "DETALLE_PROVISION") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        query = "alter table DETALLE_PROVISION add CODIGO_DOCUMENTO char(3)"
        ' A new SqlDatabase is built on every call from the shared connection string, so each
        ' function opens its own connection and keeps nothing between calls.
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            ' CommandTimeout is in seconds, so 100,000,000 means about 1,157 days (100,000,000 /
            ' 86,400). In effect, a long ALTER on a large table is never cut off by the client.
            command.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer that VB converts to Boolean, and any nonzero
            ' value is True. SQL Server reports -1 rows for DDL, so a successful ALTER gives True.
            ' If the call returned 0, the If would be skipped and the function would end with its
            ' default value, False.
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            ' Callers get a plain System.Exception that carries only the original message. The
            ' original exception type, such as SqlException, and its stack trace are not passed
            ' on.
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' DOCUMENTO is varchar(30), so it stores up to 30 characters without padding. Longer values
    ''' are rejected by the server on insert.
    ''' </summary>
    Public Shared Function Campo_Add_Documento_Detalle_Provision() As Boolean
        If Existe_Campo("DOCUMENTO", "DETALLE_PROVISION") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        query = "alter table DETALLE_PROVISION add DOCUMENTO varchar(30)"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds the one-character ADELANTO flag to DETALLE_PROVISION.
    ''' </summary>
    Public Shared Function Campo_Add_Adelanto_Detalle_Provision() As Boolean
        If Existe_Campo("ADELANTO", "DETALLE_PROVISION") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        ' The DEFAULT 'N' applies only to rows inserted later without a value. Because the column
        ' is nullable and the statement has no WITH VALUES, rows that already exist receive NULL,
        ' not 'N'.
        query = "alter table DETALLE_PROVISION add ADELANTO char(1) default 'N'"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' TRANSFERENCIA is added the same way as ADELANTO. Existing rows get NULL and new rows default
    ''' to 'N', and the two flags are independent columns.
    ''' </summary>
    Public Shared Function Campo_Add_Transferencia_Detalle_Provision() As Boolean
        If Existe_Campo("TRANSFERENCIA", "DETALLE_PROVISION") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        query = "alter table DETALLE_PROVISION add TRANSFERENCIA char(1) default 'N'"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' CODIGO_BANCO_REF is char(3), a fixed-width column. A shorter value such as 'AB' is stored
    ''' padded to 'AB ', which matters for string comparisons in code that reads it back.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Banco_Ref_Detalle_Provision() As Boolean
        If Existe_Campo("CODIGO_BANCO_REF", "DETALLE_PROVISION") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        query = "alter table DETALLE_PROVISION add CODIGO_BANCO_REF char(3)"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds CUENTA_BANCO_REF to DETALLE_PROVISION. It is also char(3), so any value longer than
    ''' three characters is rejected on insert.
    ''' </summary>
    Public Shared Function Campo_Add_Cuenta_Banco_Ref_Detalle_Provision() As Boolean
        If Existe_Campo("CUENTA_BANCO_REF", "DETALLE_PROVISION") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        query = "alter table DETALLE_PROVISION add CUENTA_BANCO_REF char(3)"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "TABLAS PARA LA AUDITORIA"

    ''' <summary>
    ''' Creates the AUDITORIA_ESTADOS lookup table. It must exist before
    ''' Tabla_Add_Auditoria_Movimientos runs, because that table's R_85 foreign key points here.
    ''' </summary>
    Public Shared Function Tabla_Add_Auditoria_Estados() As Boolean
        If Existe_Tabla("AUDITORIA_ESTADOS") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        ' IDESTADO has no IDENTITY, so inserts must supply the key themselves. The primary key is
        ' declared NONCLUSTERED, which leaves the table without a clustered index.
        query = "CREATE TABLE [AUDITORIA_ESTADOS]( " &
        "[IDESTADO] [int] NOT NULL," &
        "[ESTADO] [varchar](100) NULL," &
        "CONSTRAINT [XPKAUDITORIA_ESTADOS] PRIMARY KEY NONCLUSTERED " &
        "( " &
        "[IDESTADO] ASC " &
        ") " &
        ") ON [PRIMARY]"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Creates AUDITORIA_TABLA, keyed by IDAUDITORIA with no IDENTITY. AUDITORIA_MOVIMIENTOS
    ''' references it through R_84, so this function must run before that one.
    ''' </summary>
    Public Shared Function Tabla_Add_Auditoria_Tabla() As Boolean
        If Existe_Tabla("AUDITORIA_TABLA") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        query = "CREATE TABLE [AUDITORIA_TABLA]( " &
        "[IDAUDITORIA] [int] NOT NULL," &
        "[TABLA] [varchar](100) NULL," &
        "CONSTRAINT [XPKAUDITORIA_TABLA] PRIMARY KEY NONCLUSTERED " &
        "( " &
        "[IDAUDITORIA] ASC " &
        ") " &
        ") ON [PRIMARY]"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates AUDITORIA_MOVIMIENTOS as the child of both audit tables above. If either table is
    ''' missing when this runs, the foreign-key part of the batch fails, and the error reaches the
    ''' caller as the rethrown exception.
    ''' </summary>
    Public Shared Function Tabla_Add_Auditoria_Movimientos() As Boolean
        If Existe_Tabla("AUDITORIA_MOVIMIENTOS") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        ' The composite key (IDAUDITORIA, SECUENCIA) allows many rows per audit id, each with a
        ' distinct sequence. For example, (5,1) and (5,2) can both exist, but a second (5,1) is
        ' rejected. WITH CHECK ADD validates existing rows, and CHECK CONSTRAINT then enables R_84
        ' and R_85.
        query = "CREATE TABLE [AUDITORIA_MOVIMIENTOS]( " &
        "[IDAUDITORIA] [int] NOT NULL," &
        "[IDESTADO] [int] NULL," &
        "[USUARIO] [varchar](80) NULL," &
        "[MAQUINA] [varchar](80) NULL," &
        "[FECHA] [datetime] NULL," &
        "[GLOSA] [varchar](100) NULL," &
        "[SECUENCIA] [int] NOT NULL," &
        "CONSTRAINT [XPKAUDITORIA_MOVIMIENTOS] PRIMARY KEY NONCLUSTERED " &
        "( " &
        "[IDAUDITORIA] ASC," &
        "[SECUENCIA] ASC " &
        ") " &
        ") ON [PRIMARY]" &
        " ALTER TABLE [AUDITORIA_MOVIMIENTOS]  WITH CHECK ADD  CONSTRAINT [R_84] FOREIGN KEY([IDAUDITORIA])" &
        " REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA])" &
        " ALTER TABLE [AUDITORIA_MOVIMIENTOS] CHECK CONSTRAINT [R_84]" &
        " ALTER TABLE [AUDITORIA_MOVIMIENTOS]  WITH CHECK ADD  CONSTRAINT [R_85] FOREIGN KEY([IDESTADO])" &
        " REFERENCES [AUDITORIA_ESTADOS]([IDESTADO])" &
        " ALTER TABLE [AUDITORIA_MOVIMIENTOS] CHECK CONSTRAINT [R_85]"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "MTIPOIDENTIDAD"

    ''' <summary>
    ''' Creates M_TIPOIDENTIDAD with a foreign key to M_ESTADOS, so M_ESTADOS must already exist.
    ''' This table must also exist before Tabla_Add_M_Admision runs, because M_ADMISION references
    ''' TIPO_IDENTIDAD.
    ''' </summary>
    Public Shared Function Tabla_Add_M_TipoIdentidad() As Boolean
        If Existe_Tabla("M_TIPOIDENTIDAD") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        ' CODIGO2, TEXTO_50, ABREVIADO and FLAG are user-defined alias types that must already be
        ' defined in the database, or the CREATE fails. The primary key and foreign key are
        ' unnamed here, so SQL Server generates their constraint names.
        query = "CREATE TABLE [M_TIPOIDENTIDAD]( " &
        "[TIPO_IDENTIDAD] [CODIGO2] NOT NULL," &
        "[IDENTIDAD] [TEXTO_50] NULL," &
        "[ABREVIADO] [ABREVIADO] NULL," &
        "[FLAG_VALIDACION] [FLAG] NULL DEFAULT ('N')," &
        "[CODIGO_ESTADO] [char](2) NULL," &
        "[CODIGO_SUNAT] [varchar](10) NULL," &
        "PRIMARY KEY NONCLUSTERED " &
        "( " &
        "[TIPO_IDENTIDAD] ASC " &
        ") " &
        ") ON [PRIMARY]" &
        " ALTER TABLE [M_TIPOIDENTIDAD]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO])" &
        " REFERENCES [M_ESTADOS]([CODIGO_ESTADO])"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds a nullable IDAUDITORIA int to M_TIPOIDENTIDAD with no foreign key. Existing rows get
    ''' NULL.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_TipoIdentidad() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_TIPOIDENTIDAD") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        query = "alter table M_TIPOIDENTIDAD add IDAUDITORIA int"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "ADMISION"

    ''' <summary>
    ''' Creates M_ADMISION. It needs M_UBICACION_GEOGRAFICA, M_ESTADOS and M_TIPOIDENTIDAD to exist
    ''' first, so Tabla_Add_M_TipoIdentidad has to be called before this function.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Admision() As Boolean
        If Existe_Tabla("M_ADMISION") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        ' CODIGO_ADMISION uses the NUMERO_ENTERO alias type with no IDENTITY, so callers supply
        ' the key. Each health yes/no column of type FLAG is paired with a varchar(200)
        ' _ESPECIFICA column for details. The three foreign keys get explicit names, added WITH
        ' CHECK and then enabled.
        query = "CREATE TABLE [M_ADMISION]( " &
        "[CODIGO_ADMISION] [NUMERO_ENTERO] NOT NULL," &
        "[FECHA_ADMISION] [datetime] NULL," &
        "[APELLIDO_PATERNO] [varchar](100) NULL," &
        "[APELLIDO_MATERNO] [varchar](100) NULL," &
        "[NOMBRES] [varchar](100) NULL," &
        "[EMAIL] [varchar](100) NULL," &
        "[DOMICILIO] [varchar](200) NULL," &
        "[CODIGO_UBIGEO] [int] NULL," &
        "[TELEFONOS] [varchar](100) NULL," &
        "[MOVIL] [varchar](100) NULL," &
        "[TIPO_IDENTIDAD] [CODIGO2] NULL," &
        "[NUMERO_IDENTIDAD] [varchar](50) NULL," &
        "[FECHA_NACIMIENTO] [datetime] NULL," &
        "[SEXO] [FLAG] NULL," &
        "[REFERIDO_POR] [varchar](100) NULL," &
        "[CENTRO_LABORAL_ESTUDIO] [varchar](200) NULL," &
        "[TIENE_HIJOS] [FLAG] NULL," &
        "[ENFERMEDAD_RESPIRATORIA] [FLAG] NULL," &
        "[ENFERMEDAD_RESPIRATORIA_ESPECIFICA] [varchar](200) NULL," &
        "[ENFERMEDAD_CARDIACA] [FLAG] NULL," &
        "[ENFERMEDAD_CARDIACA_ESPECIFICA] [varchar](200) NULL," &
        "[OPERACIONES_RECIENTES] [FLAG] NULL," &
        "[OPERACIONES_RECIENTES_ESPECIFICA] [varchar](200) NULL," &
        "[OTROS] [FLAG] NULL," &
        "[OTROS_ESPECIFICA] [varchar](200) NULL," &
        "[FLAG_DOCENTE] [FLAG] NULL," &
        "[CODIGO_AUDITORIA] [int] NULL," &
        "[CODIGO_ESTADO] [char](2) NULL," &
        "CONSTRAINT [PK__M_ADMISION__19506BEF] PRIMARY KEY NONCLUSTERED " &
        "( " &
        "[CODIGO_ADMISION] ASC " &
        ") " &
        ") ON [PRIMARY]" &
        " ALTER TABLE [M_ADMISION]  WITH CHECK ADD  CONSTRAINT [FK__M_ADMISIO__CODIG__279E8B46]" &
        " FOREIGN KEY([CODIGO_UBIGEO])" &
        " REFERENCES [M_UBICACION_GEOGRAFICA]([CODIGO_UBIGEO])" &
        " ALTER TABLE [M_ADMISION] CHECK CONSTRAINT [FK__M_ADMISIO__CODIG__279E8B46]" &
        " ALTER TABLE [M_ADMISION]  WITH CHECK ADD  CONSTRAINT [FK__M_ADMISIO__CODIG__2986D3B8]" &
        " FOREIGN KEY([CODIGO_ESTADO])" &
        " REFERENCES [M_ESTADOS]([CODIGO_ESTADO])" &
        " ALTER TABLE [M_ADMISION] CHECK CONSTRAINT [FK__M_ADMISIO__CODIG__2986D3B8]" &
        " ALTER TABLE [M_ADMISION]  WITH CHECK ADD  CONSTRAINT [FK__M_ADMISIO__TIPO___2892AF7F]" &
        " FOREIGN KEY([TIPO_IDENTIDAD])" &
        " REFERENCES [M_TIPOIDENTIDAD]([TIPO_IDENTIDAD])" &
        " ALTER TABLE [M_ADMISION] CHECK CONSTRAINT [FK__M_ADMISIO__TIPO___2892AF7F]"
            ' The connection and command are prepared outside the Try, so an error raised while
            ' building them is not wrapped by the Catch below.
            db = New SqlDatabase(General.Conexion)
            command = db.GetSqlStringCommand(query)
            Try
                command.CommandTimeout = 100000000
                If db.ExecuteNonQuery(command) Then
                    Return True
                End If
            Catch ex As Exception
                Throw New System.Exception(ex.Message)
            End Try
    End Function
    ''' <summary>
    ''' Adds a nullable IDAUDITORIA int to M_ADMISION. This is a separate column from the
    ''' CODIGO_AUDITORIA column created with the table, and adding it does not change that column.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Admision() As Boolean
        If Existe_Campo("IDAUDITORIA", "M_ADMISION") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        query = "alter table M_ADMISION add IDAUDITORIA int"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' CODIGO_ALUMNO is a nullable varchar(10) with no foreign key. Rows that already exist get
    ''' NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Alumno_M_Admision() As Boolean
        If Existe_Campo("CODIGO_ALUMNO", "M_ADMISION") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        query = "alter table M_ADMISION add CODIGO_ALUMNO varchar(10)"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "IMAGENES"

    ''' <summary>
    ''' Creates the lowercase imagenes table. The same lowercase name is passed to Existe_Tabla for
    ''' the existence check.
    ''' </summary>
    Public Shared Function Tabla_Add_Imagenes() As Boolean
        If Existe_Tabla("imagenes") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        ' IDENTITY(1,1) numbers rows automatically: the first insert gets idimagen 1, the next 2,
        ' and so on, so inserts must not supply idimagen. The image column's data is placed by
        ' TEXTIMAGE_ON in the PRIMARY filegroup. Unlike the other tables here, the primary key is
        ' CLUSTERED.
        query = "CREATE TABLE [imagenes]( " &
                "[idimagen] [int] IDENTITY(1,1) NOT NULL," &
                "[imagen] [image] NULL," &
                "[obs] [varchar](150) NULL," &
                "[idtipo] [tinyint] NULL," &
                "[idindice] [int] NULL," &
                "CONSTRAINT [PK_imagenes] PRIMARY KEY CLUSTERED " &
                "( " &
                "[idimagen] ASC " &
                ") " &
                ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "M_PROGRAMAS"
    ''' <summary>
    ''' Creates M_PROGRAMAS with a foreign key to M_ESTADOS. It must run before
    ''' Tabla_Add_M_Programas_Cursos, whose foreign key points here.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Programas() As Boolean
        If Existe_Tabla("M_PROGRAMAS") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        ' PROGRAMA holds at most 20 characters, and CODIGO_PROGRAMA must be supplied by the
        ' caller.
        query = "CREATE TABLE [M_PROGRAMAS]( " &
                "[CODIGO_PROGRAMA] [int] NOT NULL," &
                "[PROGRAMA] [varchar](20) NULL," &
                "[CODIGO_ESTADO] [char](2) NULL," &
                "PRIMARY KEY NONCLUSTERED " &
                "( " &
                "[CODIGO_PROGRAMA] ASC " &
                ") " &
                ") ON [PRIMARY]" &
                " ALTER TABLE [M_PROGRAMAS]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO])" &
                " REFERENCES [M_ESTADOS]([CODIGO_ESTADO])"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates M_PROGRAMAS_CURSOS, which lists the courses of each program. The table has no
    ''' CODIGO_ESTADO column, unlike its parent.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Programas_Cursos() As Boolean
        If Existe_Tabla("M_PROGRAMAS_CURSOS") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        ' The key (CODIGO_PROGRAMA, CODIGO_CURSO) lets course numbers restart in each program. For
        ' example, (1,1) and (2,1) are both valid, but a repeated (1,1) is rejected. Every
        ' CODIGO_PROGRAMA must already exist in M_PROGRAMAS.
        query = "CREATE TABLE [M_PROGRAMAS_CURSOS]( " &
                "[CODIGO_PROGRAMA] [int] NOT NULL," &
                "[CODIGO_CURSO] [int] NOT NULL," &
                "[CURSO] [varchar](100) NULL," &
                "[ABREVIADO] [varchar](20) NULL," &
                "PRIMARY KEY NONCLUSTERED " &
                "( " &
                "[CODIGO_PROGRAMA] ASC," &
                "[CODIGO_CURSO] ASC " &
                ") " &
                ") ON [PRIMARY]" &
                " ALTER TABLE [M_PROGRAMAS_CURSOS]  WITH CHECK ADD FOREIGN KEY([CODIGO_PROGRAMA])" &
                " REFERENCES [M_PROGRAMAS]([CODIGO_PROGRAMA]) "
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "M_SEDES"
    ''' <summary>
    ''' Creates M_SEDES with a foreign key to M_ESTADOS. It must exist before
    ''' Tabla_Add_M_Sede_Ubicacion runs.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Sedes() As Boolean
        If Existe_Tabla("M_SEDES") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        query = "CREATE TABLE [M_SEDES]( " &
                "[CODIGO_SEDE] [int] NOT NULL," &
                "[SEDE] [varchar](100) NULL," &
                "[CODIGO_ESTADO] [char](2) NULL," &
                "PRIMARY KEY NONCLUSTERED " &
                "( " &
                "[CODIGO_SEDE] ASC " &
                ") " &
                ") ON [PRIMARY]" &
                " ALTER TABLE [M_SEDES]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO])" &
                " REFERENCES [M_ESTADOS]([CODIGO_ESTADO])"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates M_SEDE_UBICACION, the locations within each site. It has two unnamed foreign keys,
    ''' one to M_SEDES and one to M_ESTADOS, so both tables are needed first.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Sede_Ubicacion() As Boolean
        If Existe_Tabla("M_SEDE_UBICACION") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        ' The key (CODIGO_SEDE, CODIGO_UBICACION) numbers locations per site, so site 1 and site 2
        ' can each have a location 1.
        query = "CREATE TABLE [M_SEDE_UBICACION]( " &
                "[CODIGO_SEDE] [int] NOT NULL," &
                "[CODIGO_UBICACION] [int] NOT NULL," &
                "[UBICACION] [varchar](100) NULL," &
                "[ABREVIADO] [varchar](20) NULL," &
                "[CODIGO_ESTADO] [char](2) NULL," &
                "PRIMARY KEY NONCLUSTERED " &
                "( " &
                "[CODIGO_SEDE] ASC," &
                "[CODIGO_UBICACION] ASC " &
                ") " &
                ") ON [PRIMARY]" &
                " ALTER TABLE [M_SEDE_UBICACION]  WITH CHECK ADD FOREIGN KEY([CODIGO_SEDE])" &
                " REFERENCES [M_SEDES]([CODIGO_SEDE])" &
                " ALTER TABLE [M_SEDE_UBICACION]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO])" &
                " REFERENCES [M_ESTADOS]([CODIGO_ESTADO])"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "M_FERIADOS"
    ''' <summary>
    ''' Creates M_FERIADOS with a named foreign key to M_ESTADOS, which is added and then enabled.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Feriados() As Boolean
        If Existe_Tabla("M_FERIADOS") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        ' The clustered key (MES, DIA) has no year, so each month-day pair appears once and
        ' applies to every year. For example, MES=12, DIA=25 can be stored only once. No
        ' constraint in the batch limits MES to 1–12 or DIA to the days of the month.
        query = "CREATE TABLE [M_FERIADOS]( " &
                "[MES] [int] NOT NULL," &
                "[DIA] [int] NOT NULL," &
                "[FERIADO] [varchar](50) NULL," &
                "[CODIGO_ESTADO] [char](2) NULL," &
                "[IDAUDITORIA] [int] NULL," &
                "CONSTRAINT [PK_M_FERIADOS] PRIMARY KEY CLUSTERED " &
                "( " &
                "[MES] ASC," &
                "[DIA] ASC " &
                ") " &
                ") ON [PRIMARY]" &
                " ALTER TABLE [M_FERIADOS]  WITH CHECK ADD  CONSTRAINT [FK_M_FERIADOS_M_ESTADOS]" &
                " FOREIGN KEY([CODIGO_ESTADO])" &
                " REFERENCES [M_ESTADOS]([CODIGO_ESTADO])" &
                " ALTER TABLE [M_FERIADOS] CHECK CONSTRAINT [FK_M_FERIADOS_M_ESTADOS]"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Tabla Detalle Chequera - OCT-09-2019"
    ''' <summary>
    ''' Adds CODIGO_VOUCHER_EGRESO to DETALLE_CHEQUERA only when Existe_Campo reports it absent.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Voucher_Egreso_Detalle_Chequera() As Boolean
        If Existe_Campo("CODIGO_VOUCHER_EGRESO", "DETALLE_CHEQUERA") > 0 Then Return True
        Dim db As SqlDatabase
        Dim command As DbCommand
        Dim query As String
        ' The new column is a nullable int with no default or foreign key, so every existing
        ' cheque detail row starts with NULL.
        query = "alter table DETALLE_CHEQUERA add CODIGO_VOUCHER_EGRESO int"
        db = New SqlDatabase(General.Conexion)
        command = db.GetSqlStringCommand(query)
        Try
            command.CommandTimeout = 100000000
            If db.ExecuteNonQuery(command) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
#End Region
End Class
