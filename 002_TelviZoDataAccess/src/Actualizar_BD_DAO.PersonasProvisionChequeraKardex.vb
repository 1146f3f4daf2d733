' Brings an existing SQL Server schema up to the layout the data layer expects by adding columns
' and tables only when they are missing. Each shared function first asks Existe_Campo or
' Existe_Tabla whether its target is already there and returns True at once if so, which makes
' every call repeatable. Otherwise it builds a DDL string, runs it through a new Enterprise
' Library SqlDatabase opened on General.Conexion, and turns the outcome into a Boolean. The
' functions share nothing but that connection setting. Order matters only where one change depends
' on another object: the table scripts need their referenced types and tables, and the
' PUERTO_IMPRESION change acts only once M_CUENTA_BANCO has that column.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

Partial Public Class Actualizar_BD_DAO
    ''' <summary>
    ''' Adds a nullable IDAUDITORIA int column to CABECERA_DOCUMENTO_CAJA and returns True when the
    ''' column exists afterwards, either because it was already there or because the ALTER ran.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Documento_Caja() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        ' The existence check runs before any command is built and outside the Try, so an error
        ' raised inside Existe_Campo reaches the caller unwrapped. Any result above zero counts as
        ' present.
        If Existe_Campo("IDAUDITORIA", "CABECERA_DOCUMENTO_CAJA") > 0 Then
            Return True
        End If
        ' The column is added as nullable with no default, so rows already in the table get NULL
        ' in it.
        strsql = "alter table CABECERA_DOCUMENTO_CAJA add IDAUDITORIA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            ' CommandTimeout is measured in seconds, and 100000000 seconds is more than three
            ' years, so in practice the client never cuts the ALTER short however long the server
            ' takes.
            dbcommand.CommandTimeout = 100000000
            ' For DDL, ExecuteNonQuery returns -1 rather than a row count, so a successful ALTER
            ' gives -1 <> 0 = True. A failure surfaces as an exception, not as False.
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            ' Rethrowing as a new plain Exception keeps only the message. Callers cannot catch
            ' SqlException or read its error number, and the original exception is not attached as
            ' inner. Every function in this class wraps errors the same way.
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Changes M_CUENTA_BANCO.PUERTO_IMPRESION to varchar(50), unlike the other functions, which
    ''' only add objects.
    ''' </summary>
    Public Shared Function Campo_Update_Puerto_Impresion_M_Cuenta_Banco() As Boolean
        ' The check is inverted: the ALTER runs only when the column exists, because ALTER COLUMN
        ' on a missing column fails. When the column is absent, the function returns True with no
        ' change. Tabla_Add_M_CUENTA_BANCO already creates the column as varchar(50), so the
        ' statement matters for tables built some other way.
        If Existe_Campo("PUERTO_IMPRESION", "M_CUENTA_BANCO") = 0 Then
            Return True
        End If
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        ' Only existence is checked, so the statement is issued on every call, even when the
        ' column already has this type. With no NOT NULL in the clause, the column ends up
        ' nullable. If stored values are longer than 50 characters, the server rejects the change
        ' and the Catch rethrows its message.
        strsql = "alter table M_CUENTA_BANCO alter column PUERTO_IMPRESION varchar(50)"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function

    ''' <summary>
    ''' Adds a nullable IDAUDITORIA int column to M_PRODUCTOS. It follows the same check, execute
    ''' and wrap sequence as the other column functions.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_M_Productos() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        ' A result above zero is taken as the column being present, so repeated runs return True
        ' without touching M_PRODUCTOS.
        If Existe_Campo("IDAUDITORIA", "M_PRODUCTOS") > 0 Then
            Return True
        End If
        strsql = "alter table M_PRODUCTOS add IDAUDITORIA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Creates M_CUENTA_BANCO with its full column set, key, foreign key and defaults when the
    ''' table does not exist. It returns True when the table was found or the script ran.
    ''' </summary>
    Public Shared Function Tabla_Add_M_CUENTA_BANCO() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        ' Only the table's existence is checked, not its columns. An existing M_CUENTA_BANCO
        ' missing, for example, FLAG_TOUCH_PANEL is left as it is and still yields True.
        If Existe_Tabla("M_CUENTA_BANCO") > 0 Then
            Return True
        End If

        ' The script relies on user-defined types (CODIGO3, CODIGO2, TEXTO_50, FLAG and others)
        ' and on M_ESTADOS, which must already exist. It runs as a single batch with no explicit
        ' transaction. If a later statement fails at run time, the created table remains, and the
        ' next call stops at the existence check without applying the rest. The key, foreign key
        ' and defaults are unnamed, so the server generates their names. The key is NONCLUSTERED
        ' over CODIGO_BANCO, CODIGO_EMPRESA and CUENTA_BANCO.
        strsql = "CREATE TABLE [dbo].[M_CUENTA_BANCO]( " & _
        vbTab & "[CODIGO_BANCO] [dbo].[CODIGO3] NOT NULL, " & _
        vbTab & "[CODIGO_EMPRESA] [dbo].[CODIGO2] NOT NULL, " & _
        vbTab & "[CUENTA_BANCO] [dbo].[CODIGO3] NOT NULL, " & _
        vbTab & "[DESCRIPCION] [dbo].[TEXTO_50] NULL, " & _
        vbTab & "[NOMBRE_SECTORISTA] [dbo].[TEXTO_50] NULL, " & _
        vbTab & "[SALDO_INICIAL] [dbo].[NUMERO_DECIMAL] NULL, " & _
        vbTab & "[SALDO_ACTUAL] [dbo].[NUMERO_DECIMAL] NULL, " & _
        vbTab & "[CODIGO_MONEDA] [dbo].[CODIGO2] NULL, " & _
        vbTab & "[TELEFONO_SECTORISTA] [dbo].[TELEFONO] NULL, " & _
        vbTab & "[EMAIL_SECTORISTA] [dbo].[TEXTO_50] NULL, " & _
        vbTab & "[CUENTA] [dbo].[CUENTA_CONTABLE] NULL, " & _
        vbTab & "[FLAG_RECIBO] [dbo].[FLAG] NOT NULL, " & _
        vbTab & "[FLAG_CHEQUERA] [dbo].[FLAG] NOT NULL, " & _
        vbTab & "[CODIGO_ANTERIOR] [varchar](4) NULL, " & _
        vbTab & "[CODIGO_ESTADO] [char](2) NULL, " & _
        vbTab & "[USUARIO_CREACION] [dbo].[USUARIO] NULL, " & _
        vbTab & "[MAQUINA_CREACION] [dbo].[MAQUINA] NULL, " & _
        vbTab & "[FECHA_CREACION] [datetime] NULL, " & _
        vbTab & "[USUARIO_ACTUALIZA] [dbo].[USUARIO] NULL, " & _
        vbTab & "[MAQUINA_ACTUALIZA] [dbo].[MAQUINA] NULL, " & _
        vbTab & "[FECHA_ACTUALIZA] [datetime] NULL " & _
        ") ON [PRIMARY] " & _
        "SET ANSI_PADDING ON " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [CUENTA_ME] [varchar](15) NULL " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [SERIE_CAJA] [varchar](20) NULL " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [CAJA_POS] [char](1) NULL " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [FLAG_POS] [char](1) NULL " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [SERIE_IMPRESORA] [varchar](50) NULL " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [FLAG_CAJA_CHICA] [char](1) NULL " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [NOMBRE_PC_CAJA] [dbo].[MAQUINA] NULL " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [FLAG_CHEQUE_GERENCIA] [char](1) NULL " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [SERIE_DOCUMENTO] [varchar](10) NULL " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [NUMERO_ACTUAL] [int] NULL " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [PUERTO_IMPRESION] [varchar](50) NULL " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD [FLAG_TOUCH_PANEL] [char](1) NULL " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD PRIMARY KEY NONCLUSTERED  " & _
        "(  " & _
        vbTab & "[CODIGO_BANCO] ASC, " & _
        vbTab & "[CODIGO_EMPRESA] ASC, " & _
        vbTab & "[CUENTA_BANCO] ASC " & _
        ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON, FILLFACTOR = 90) ON [PRIMARY]   " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO]  WITH CHECK ADD FOREIGN KEY([CODIGO_ESTADO]) " & _
        "REFERENCES [dbo].[M_ESTADOS] ([CODIGO_ESTADO])   " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD  DEFAULT ('N') FOR [FLAG_RECIBO]  " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD  DEFAULT ('N') FOR [FLAG_CHEQUERA]  " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD  DEFAULT ('N') FOR [FLAG_CAJA_CHICA]  " & _
        "ALTER TABLE [dbo].[M_CUENTA_BANCO] ADD  DEFAULT ('N') FOR [FLAG_CHEQUE_GERENCIA] "

        ' Uses the same execution path as the column functions: a new SqlDatabase on
        ' General.Conexion per call, with the -1 DDL result mapped to True.
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Creates the M_PERSONAS table, keyed on IDPERSONA, when it is absent. Several later functions
    ''' add IDPERSONA columns to document tables, but those columns get no foreign key here.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Personas() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        ' As with M_CUENTA_BANCO, an existing M_PERSONAS is accepted whatever columns it has.
        If Existe_Tabla("M_PERSONAS") > 0 Then
            Return True
        End If
        ' IDPERSONA is a plain NOT NULL int with no IDENTITY, so whoever inserts rows must supply
        ' the value. The three foreign keys need M_TIPOIDENTIDAD, M_ESTADOS and AUDITORIA_TABLA to
        ' exist beforehand. Each constraint is added WITH CHECK and then enabled by name (R_117,
        ' R_121, R_122). The table names carry no schema prefix, so they resolve against the
        ' connecting user's default schema.
        strsql = "CREATE TABLE [M_PERSONAS]( " & _
        "[IDPERSONA] [int] NOT NULL," & _
        "[PERSONA] [varchar](150) NULL," & _
        "[ABREVIADO] [varchar](30) NULL," & _
        "[APELLIDO_PATERNO] [varchar](50) NULL," & _
        "[APELLIDO_MATERNO] [varchar](50) NULL," & _
        "[NOMBRES] [varchar](50) NULL," & _
        "[FLAG_PNATURAL] [char](1) NULL," & _
        "[TIPO_IDENTIDAD] [CODIGO2] NULL," & _
        "[NUMERO_IDENTIDAD] [varchar](15) NULL," & _
        "[DIRECCION] [varchar](150) NULL," & _
        "[TELEFONO] [varchar](50) NULL," & _
        "[TELEFONO2] [varchar](50) NULL," & _
        "[MOVIL] [varchar](50) NULL," & _
        "[CONTACTO] [TEXTO_50] NULL," & _
        "[FLAG_EXTRANJERO] [char](1) NULL," & _
        "[CODIGO_PAIS] [NUMERO_ENTERO] NULL," & _
        "[REFERENCIA] [varchar](100) NULL," & _
        "[PAGINA_WEB] [TEXTO_50] NULL," & _
        "[EMAIL1] [TEXTO_50] NULL," & _
        "[EMAIL2] [TEXTO_50] NULL," & _
        "[FLAG_MULTIPLE] [FLAG] NOT NULL," & _
        "[FLAG_ENVIADO] [char](1) NULL," & _
        "[CODIGO_ESTADO] [char](2) NULL," & _
        "[IDAUDITORIA] [int] NULL,CONSTRAINT [XPKM_PERSONAS] PRIMARY KEY NONCLUSTERED " & _
        "( " & _
        "[IDPERSONA] Asc " & _
        ") " & _
        ") ON [PRIMARY] " & _
        "ALTER TABLE [M_PERSONAS]  WITH CHECK ADD  CONSTRAINT [R_117] FOREIGN KEY([TIPO_IDENTIDAD]) " & _
        "REFERENCES [M_TIPOIDENTIDAD]([TIPO_IDENTIDAD]) " & _
        "ALTER TABLE [M_PERSONAS] CHECK CONSTRAINT [R_117] " & _
        "ALTER TABLE [M_PERSONAS]  WITH CHECK ADD  CONSTRAINT [R_121] FOREIGN KEY([CODIGO_ESTADO]) " & _
        "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " & _
        "ALTER TABLE [M_PERSONAS] CHECK CONSTRAINT [R_121] " & _
        "ALTER TABLE [M_PERSONAS]  WITH CHECK ADD  CONSTRAINT [R_122] FOREIGN KEY([IDAUDITORIA]) " & _
        "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
        "ALTER TABLE [M_PERSONAS] CHECK CONSTRAINT [R_122]"

        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Adds a nullable IDPERSONA int to CABECERA_PROVISION. It is paired with
    ''' Campo_Add_Tipo_Persona_Cabecera_Provision; each checks only its own column, so either can
    ''' run first.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Cabecera_Provision() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        ' If the column already exists under any type, the function returns True and does not
        ' compare its definition with int.
        If Existe_Campo("IDPERSONA", "CABECERA_PROVISION") > 0 Then
            Return True
        End If
        strsql = "alter table CABECERA_PROVISION add IDPERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Adds a nullable TIPO_PERSONA int to CABECERA_PROVISION, next to IDPERSONA. Neither column
    ''' gets a constraint or default here, so consistency between the two is left to the code that
    ''' writes them.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Cabecera_Provision() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("TIPO_PERSONA", "CABECERA_PROVISION") > 0 Then
            Return True
        End If
        strsql = "alter table CABECERA_PROVISION add TIPO_PERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Adds a nullable IDPERSONA int to DETALLE_PROVISION, the detail counterpart of the header
    ''' column added above.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_Provision() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("IDPERSONA", "DETALLE_PROVISION") > 0 Then
            Return True
        End If
        strsql = "alter table DETALLE_PROVISION add IDPERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Adds a nullable TIPO_PERSONA int to DETALLE_PROVISION. Running it twice gives True both
    ''' times: the second call stops at the existence check.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Detalle_Provision() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("TIPO_PERSONA", "DETALLE_PROVISION") > 0 Then
            Return True
        End If
        strsql = "alter table DETALLE_PROVISION add TIPO_PERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Adds a nullable IDPERSONA int to DOCUMENTOS_RECEPCION_CABECERA. As everywhere here, the
    ''' statement is a fixed literal and takes no parameters.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Documentos_Recepcion_Cabecera() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("IDPERSONA", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If
        strsql = "alter table DOCUMENTOS_RECEPCION_CABECERA add IDPERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Adds a nullable TIPO_PERSONA int to DOCUMENTOS_RECEPCION_CABECERA, completing the person
    ''' pair for that table.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Documentos_Recepcion_Cabecera() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("TIPO_PERSONA", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        End If
        strsql = "alter table DOCUMENTOS_RECEPCION_CABECERA add TIPO_PERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Adds a nullable IDPERSONA int to DETALLE_CHEQUERA. If the table itself is missing,
    ''' Existe_Campo's result decides what follows; an ALTER on a missing table would raise an
    ''' error, rethrown as a plain Exception.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_chequera() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("IDPERSONA", "DETALLE_CHEQUERA") > 0 Then
            Return True
        End If
        strsql = "alter table DETALLE_CHEQUERA add IDPERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function

    ''' <summary>
    ''' Adds a nullable TIPO_PERSONA int to DETALLE_CHEQUERA, pairing with the IDPERSONA column
    ''' above.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Detalle_chequera() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("TIPO_PERSONA", "DETALLE_CHEQUERA") > 0 Then
            Return True
        End If
        strsql = "alter table DETALLE_CHEQUERA add TIPO_PERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Adds a nullable IDPERSONA int to DETALLE_CHEQUERA_ITEM, extending the person pair one level
    ''' below DETALLE_CHEQUERA.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_chequera_Item() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("IDPERSONA", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        End If
        strsql = "alter table DETALLE_CHEQUERA_ITEM add IDPERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function

    ''' <summary>
    ''' Adds a nullable TIPO_PERSONA int to DETALLE_CHEQUERA_ITEM. Existing item rows start with
    ''' NULL in both new person columns.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Detalle_chequera_Item() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("TIPO_PERSONA", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        End If
        strsql = "alter table DETALLE_CHEQUERA_ITEM add TIPO_PERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function

    ''' <summary>
    ''' Adds a nullable IDAUDITORIA int to AREA_TRABAJO. Unlike M_PERSONAS.IDAUDITORIA, no foreign
    ''' key to AUDITORIA_TABLA is created for it.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Area_Trabajo() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("IDAUDITORIA", "AREA_TRABAJO") > 0 Then
            Return True
        End If
        strsql = "alter table AREA_TRABAJO add IDAUDITORIA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function


    ''' <summary>
    ''' Adds CODIGO_MONEDA to MOVIMIENTO_PROVISION. It is the only column function here that adds a
    ''' char(2) instead of an int.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Moneda_Movimiento_Provision() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("CODIGO_MONEDA", "MOVIMIENTO_PROVISION") > 0 Then
            Return True
        End If
        ' char(2) is fixed length, so a one-character value is stored padded with a space. The
        ' column stays nullable, and existing movements get NULL.
        strsql = "alter table MOVIMIENTO_PROVISION add CODIGO_MONEDA char(2)"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Adds a nullable IDPERSONA int to CABECERA_KARDEX. This and the next three functions give the
    ''' kardex header and detail the same person pair as the provision tables.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Cabecera_Kardex() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("IDPERSONA", "CABECERA_KARDEX") > 0 Then
            Return True
        End If
        strsql = "alter table CABECERA_KARDEX add IDPERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Adds a nullable TIPO_PERSONA int to CABECERA_KARDEX. Only the column name is checked, so a
    ''' column of another type with this name is accepted as is.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Cabecera_Kardex() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("TIPO_PERSONA", "CABECERA_KARDEX") > 0 Then
            Return True
        End If
        strsql = "alter table CABECERA_KARDEX add TIPO_PERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function

    ''' <summary>
    ''' Adds a nullable IDPERSONA int to DETALLE_KARDEX, the detail side of the kardex person
    ''' columns.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_Kardex() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("IDPERSONA", "DETALLE_KARDEX") > 0 Then
            Return True
        End If
        strsql = "alter table DETALLE_KARDEX add IDPERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function

    ''' <summary>
    ''' Adds a nullable TIPO_PERSONA int to DETALLE_KARDEX. The pattern is the same: True when
    ''' present or added, exception text rethrown on failure.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Detalle_Kardex() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("TIPO_PERSONA", "DETALLE_KARDEX") > 0 Then
            Return True
        End If
        strsql = "alter table DETALLE_KARDEX add TIPO_PERSONA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function
    ''' <summary>
    ''' Adds a nullable IDAUDITORIA int to CABECERA_KARDEX, which then carries three columns added
    ''' by this class: IDPERSONA, TIPO_PERSONA and this one.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Kardex() As Boolean
        Dim vR As Boolean = False
        Dim dbcommand As DbCommand
        Dim db As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim strsql As String
        If Existe_Campo("IDAUDITORIA", "CABECERA_KARDEX") > 0 Then
            Return True
        End If
        ' Each ALTER runs in its own batch, so this column is added even if an earlier kardex
        ' function failed. Callers decide whether to continue after an exception.
        strsql = "alter table CABECERA_KARDEX add IDAUDITORIA int"
        db = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        dbcommand = db.GetSqlStringCommand(strsql)
        Try
            dbcommand.CommandTimeout = 100000000
            vR = db.ExecuteNonQuery(dbcommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return vR
    End Function

End Class
