' Applies accounting-migration schema changes to a SQL Server database: it creates the M_PERSONAS
' table, adds single columns to existing tables, and rewrites two place names in
' M_UBICACION_GEOGRAFICA. Each function takes the same path: a guard through Existe_Tabla or
' Existe_Campo, a fixed SQL string, a SqlDatabase built from General.Conexion(), and
' ExecuteNonQuery, whose integer result is returned as a Boolean. Because of the guards, running a
' function again returns True without changing the schema. The functions share no state, but
' M_PERSONAS needs its referenced tables and user-defined types to exist before it is created.
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Entities

Partial Public Class EntityMapper

#Region "MIGRACION CONTABILIDAD"

#Region "FUNCIONES"

#Region "Campos a Agregar"

    ''' <summary>
    ''' Creates M_PERSONAS in one batch: the CREATE TABLE comes first, then each of the three
    ''' foreign keys is added and enabled. Returns True when the table already exists.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Personas() As Boolean

        ' A positive result from Existe_Tabla means the table is present, so the batch is skipped.
        ' Running the CREATE TABLE again would fail on the existing name.
        If (Existe_Tabla("M_PERSONAS") > 0) Then Return True

        Dim Query As String


        ' The columns typed CODIGO2, TEXTO_50, NUMERO_ENTERO and FLAG use user-defined types,
        ' which must already exist in the database. The foreign keys require M_TIPOIDENTIDAD,
        ' M_ESTADOS and AUDITORIA_TABLA with matching key columns. The primary key on IDPERSONA is
        ' NONCLUSTERED. The statements are separated only by spaces, so they run as one batch in
        ' the order written, and each constraint follows the table it alters.
        Query = "CREATE TABLE [M_PERSONAS](" _
        & " [IDPERSONA] [int] NOT NULL," _
        & "[PERSONA] [varchar](150) NULL," _
        & "[ABREVIADO] [varchar](30) NULL," _
        & "[APELLIDO_PATERNO] [varchar](50) NULL," _
        & "[APELLIDO_MATERNO] [varchar](50) NULL," _
        & "[NOMBRES] [varchar](50) NULL," _
        & "[FLAG_PNATURAL] [char](1) NULL," _
        & "[TIPO_IDENTIDAD] [CODIGO2] NULL," _
        & "[NUMERO_IDENTIDAD] [varchar](15) NULL," _
        & "[DIRECCION] [varchar](150) NULL," _
        & "[TELEFONO] [varchar](50) NULL," _
        & "[TELEFONO2] [varchar](50) NULL," _
        & "[MOVIL] [varchar](50) NULL," _
        & "[CONTACTO] [TEXTO_50] NULL," _
        & "[FLAG_EXTRANJERO] [char](1) NULL," _
        & "[CODIGO_PAIS] [NUMERO_ENTERO] NULL," _
        & "[REFERENCIA] [varchar](100) NULL," _
        & "[PAGINA_WEB] [TEXTO_50] NULL," _
        & "[EMAIL1] [TEXTO_50] NULL," _
        & "[EMAIL2] [TEXTO_50] NULL," _
        & "[FLAG_MULTIPLE] [FLAG] NOT NULL," _
        & "[FLAG_ENVIADO] [char](1) NULL," _
        & "[CODIGO_ESTADO] [char](2) NULL," _
        & "[IDAUDITORIA] [int] NULL," _
        & "CONSTRAINT [XPKM_PERSONAS] PRIMARY KEY NONCLUSTERED " _
        & "( " _
        & "[IDPERSONA] Asc " _
        & ")" _
        & " ) ON [PRIMARY]" _
        & " " _
        & "ALTER TABLE [M_PERSONAS]  WITH CHECK ADD  CONSTRAINT [R_117] FOREIGN KEY([TIPO_IDENTIDAD])" _
        & " REFERENCES [M_TIPOIDENTIDAD]([TIPO_IDENTIDAD])" _
        & " " _
        & "ALTER TABLE [M_PERSONAS] CHECK CONSTRAINT [R_117]" _
        & " " _
        & "ALTER TABLE [M_PERSONAS]  WITH CHECK ADD  CONSTRAINT [R_121] FOREIGN KEY([CODIGO_ESTADO])" _
        & " REFERENCES [M_ESTADOS]([CODIGO_ESTADO])" _
        & " " _
        & "ALTER TABLE [M_PERSONAS] CHECK CONSTRAINT [R_121]" _
        & " " _
        & "ALTER TABLE [M_PERSONAS]  WITH CHECK ADD  CONSTRAINT [R_122] FOREIGN KEY([IDAUDITORIA])" _
        & " REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA])" _
        & " " _
        & "ALTER TABLE [M_PERSONAS] CHECK CONSTRAINT [R_122]" _
        & ""

        ' A new SqlDatabase and command are built on each call, and no connection object is kept
        ' between functions.
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

        Try
            ' CommandTimeout is measured in seconds. This value lets the DDL run far longer than
            ' the SqlCommand default of 30 seconds.
            cmd.CommandTimeout = 100000000
            ' ExecuteNonQuery returns -1 for DDL statements such as CREATE and ALTER. Any nonzero
            ' integer converts to True, so a successful run reports True.
            Return db.ExecuteNonQuery(cmd)

        Catch ex As Exception
            ' Callers get a plain Exception that carries only the message text of the SQL or
            ' connection error. The original exception type and stack trace are not passed on.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds a nullable int IDPERSONA to CABECERA_PROVISION, and existing rows get NULL. Like the
    ''' other column additions, it returns True at once if Existe_Campo finds the column.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Cabecera_Provision() As Boolean
        If (Existe_Campo("IDPERSONA", "CABECERA_PROVISION") > 0) Then Return True
        Dim Query As String = "alter table CABECERA_PROVISION add IDPERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Pairs with the IDPERSONA addition on the same table by adding TIPO_PERSONA as a nullable
    ''' int. The two columns are independent, so either one can exist without the other.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Cabecera_Provision() As Boolean
        If (Existe_Campo("TIPO_PERSONA", "CABECERA_PROVISION") > 0) Then Return True
        Dim Query As String = "alter table CABECERA_PROVISION add TIPO_PERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDPERSONA to DETALLE_PROVISION. The guard checks the column name on this table only, so
    ''' the same column on CABECERA_PROVISION does not affect it.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_Provision() As Boolean
        If (Existe_Campo("IDPERSONA", "DETALLE_PROVISION") > 0) Then Return True
        Dim Query As String = "alter table DETALLE_PROVISION add IDPERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA as a nullable int to DETALLE_PROVISION. Rows that already exist get NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Detalle_Provision() As Boolean
        If (Existe_Campo("TIPO_PERSONA", "DETALLE_PROVISION") > 0) Then Return True
        Dim Query As String = "alter table DETALLE_PROVISION add TIPO_PERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDPERSONA to DOCUMENTOS_RECEPCION_CABECERA. If the table itself is missing, the ALTER
    ''' fails and the rethrown Exception reaches the caller.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Documentos_Recepcion_Cabecera() As Boolean
        If (Existe_Campo("IDPERSONA", "DOCUMENTOS_RECEPCION_CABECERA") > 0) Then Return True
        Dim Query As String = "alter table DOCUMENTOS_RECEPCION_CABECERA add IDPERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA to DOCUMENTOS_RECEPCION_CABECERA, the second column of the pair for that
    ''' table.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Documentos_Recepcion_Cabecera() As Boolean
        If (Existe_Campo("TIPO_PERSONA", "DOCUMENTOS_RECEPCION_CABECERA") > 0) Then Return True
        Dim Query As String = "alter table DOCUMENTOS_RECEPCION_CABECERA add TIPO_PERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDPERSONA to DETALLE_CHEQUERA as a nullable int.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_chequera() As Boolean
        If (Existe_Campo("IDPERSONA", "DETALLE_CHEQUERA") > 0) Then Return True
        Dim Query As String = "alter table DETALLE_CHEQUERA add IDPERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA to DETALLE_CHEQUERA. It is independent of the IDPERSONA function, so the
    ''' two can run in either order.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Detalle_chequera() As Boolean
        If (Existe_Campo("TIPO_PERSONA", "DETALLE_CHEQUERA") > 0) Then Return True
        Dim Query As String = "alter table DETALLE_CHEQUERA add TIPO_PERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDPERSONA to DETALLE_CHEQUERA_ITEM, a different table from DETALLE_CHEQUERA with its
    ''' own guard.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_chequera_Item() As Boolean
        If (Existe_Campo("IDPERSONA", "DETALLE_CHEQUERA_ITEM") > 0) Then Return True
        Dim Query As String = "alter table DETALLE_CHEQUERA_ITEM add IDPERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA to DETALLE_CHEQUERA_ITEM as a nullable int.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Detalle_chequera_Item() As Boolean
        If (Existe_Campo("TIPO_PERSONA", "DETALLE_CHEQUERA_ITEM") > 0) Then Return True
        Dim Query As String = "alter table DETALLE_CHEQUERA_ITEM add TIPO_PERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable int IDAUDITORIA to AREA_TRABAJO. Only the column is created here; no foreign
    ''' key is added for it.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Area_Trabajo() As Boolean
        If (Existe_Campo("IDAUDITORIA", "AREA_TRABAJO") > 0) Then Return True
        Dim Query As String = "alter table AREA_TRABAJO add IDAUDITORIA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_MONEDA as char(2) to MOVIMIENTO_PROVISION. The type is fixed-length, so a
    ''' one-character value such as 'S' is stored padded with a space as 'S '.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Moneda_Movimiento_Provision() As Boolean
        If (Existe_Campo("CODIGO_MONEDA", "MOVIMIENTO_PROVISION") > 0) Then Return True
        Dim Query As String = "alter table MOVIMIENTO_PROVISION add CODIGO_MONEDA char(2)"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDPERSONA to CABECERA_KARDEX as a nullable int.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Cabecera_Kardex() As Boolean
        If (Existe_Campo("IDPERSONA", "CABECERA_KARDEX") > 0) Then Return True
        Dim Query As String = "alter table CABECERA_KARDEX add IDPERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA to CABECERA_KARDEX, pairing with the IDPERSONA column above.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Cabecera_Kardex() As Boolean
        If (Existe_Campo("TIPO_PERSONA", "CABECERA_KARDEX") > 0) Then Return True
        Dim Query As String = "alter table CABECERA_KARDEX add TIPO_PERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDPERSONA to DETALLE_KARDEX. The table also receives TIPO_PERSONA and
    ''' CANTIDAD_ATENDIDA_ORDEN_COMPRA from separate functions.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_Kardex() As Boolean
        If (Existe_Campo("IDPERSONA", "DETALLE_KARDEX") > 0) Then Return True
        Dim Query As String = "alter table DETALLE_KARDEX add IDPERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA to DETALLE_KARDEX as a nullable int.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Detalle_Kardex() As Boolean
        If (Existe_Campo("TIPO_PERSONA", "DETALLE_KARDEX") > 0) Then Return True
        Dim Query As String = "alter table DETALLE_KARDEX add TIPO_PERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA to CABECERA_KARDEX. This is a third column on that table, checked by its
    ''' own Existe_Campo call.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Kardex() As Boolean
        If (Existe_Campo("IDAUDITORIA", "CABECERA_KARDEX") > 0) Then Return True
        Dim Query As String = "alter table CABECERA_KARDEX add IDAUDITORIA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Correcciones Varias"

    ''' <summary>
    ''' This guard is the reverse of the column guards: it returns True when Existe_Tabla reports
    ''' zero, so the UPDATE runs only if the table exists.
    ''' </summary>
    Public Shared Function Registro_Update_M_Ubicacion_Geografica_1() As Boolean
        If (Existe_Tabla("M_UBICACION_GEOGRAFICA") = 0) Then Return True
        ' ExecuteNonQuery returns the number of rows affected. If code 1650 matches one row the
        ' result is 1 and converts to True. If no row matches the result is 0 and the function
        ' returns False. Rerunning the function rewrites the same value.
        Dim Query As String = "UPDATE m_ubicacion_geografica SET ubicacion_geografica='PUEBLO LIBRE' WHERE codigo_ubigeo='1650'"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Works like the previous correction but sets code 1647 to CHOSICA. It also returns False when
    ''' no row has that code.
    ''' </summary>
    Public Shared Function Registro_Update_M_Ubicacion_Geografica_2() As Boolean
        If (Existe_Tabla("M_UBICACION_GEOGRAFICA") = 0) Then Return True
        ' codigo_ubigeo is compared as a string literal, so it matches the stored text '1647'
        ' exactly.
        Dim Query As String = "UPDATE m_ubicacion_geografica SET ubicacion_geografica='CHOSICA' WHERE codigo_ubigeo='1647'"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds FLAG_CANCELADO_DETRACCION to CABECERA_PROVISION as a nullable char(1) with a default of
    ''' 'N'.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Cancelado_Detraccion_Cabecera_Provision() As Boolean
        If (Existe_Campo("FLAG_CANCELADO_DETRACCION", "CABECERA_PROVISION") > 0) Then Return True
        ' The column is nullable and WITH VALUES is not given, so rows that already exist get
        ' NULL. Only later inserts that omit the column receive 'N'.
        Dim Query As String = "alter table CABECERA_PROVISION add FLAG_CANCELADO_DETRACCION char(1) default 'N'"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable int IDAUDITORIA to DOCUMENTOS. As with AREA_TRABAJO, no foreign key to
    ''' AUDITORIA_TABLA is created.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Documentos() As Boolean
        If (Existe_Campo("IDAUDITORIA", "DOCUMENTOS") > 0) Then Return True
        Dim Query As String = "alter table DOCUMENTOS add IDAUDITORIA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CANTIDAD_ATENDIDA_ORDEN_COMPRA to DETALLE_KARDEX. The function name spells the table
    ''' Detallle, but the SQL targets DETALLE_KARDEX.
    ''' </summary>
    Public Shared Function Campo_Add_Cantidad_Atendida_Orden_Compra_Detallle_Kardex() As Boolean
        If (Existe_Campo("CANTIDAD_ATENDIDA_ORDEN_COMPRA", "DETALLE_KARDEX") > 0) Then Return True
        ' decimal(12,2) holds up to 10 integer digits and 2 decimals, so the largest value is
        ' 9999999999.99. A value such as 3.456 is stored rounded to 3.46.
        Dim Query As String = "alter table DETALLE_KARDEX add CANTIDAD_ATENDIDA_ORDEN_COMPRA decimal(12,2)"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds DTC as decimal(12,2) to DETALLE_CHEQUERA_ITEM, with the same range and rounding as the
    ''' kardex quantity column.
    ''' </summary>
    Public Shared Function Campo_Add_DTC_Detallle_Chequera_Item() As Boolean
        If (Existe_Campo("DTC", "DETALLE_CHEQUERA_ITEM") > 0) Then Return True
        Dim Query As String = "alter table DETALLE_CHEQUERA_ITEM add DTC decimal(12,2)"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds IDPERSONA to MOVIMIENTO_CUENTA_BANCO as a nullable int.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Movimiento_Cuenta_Banco() As Boolean
        If (Existe_Campo("IDPERSONA", "MOVIMIENTO_CUENTA_BANCO") > 0) Then Return True
        Dim Query As String = "alter table MOVIMIENTO_CUENTA_BANCO add IDPERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA to MOVIMIENTO_CUENTA_BANCO. This completes the column pair for that table,
    ''' in the same pattern as the provision, chequera and kardex tables.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Movimiento_Cuenta_Banco() As Boolean
        If (Existe_Campo("TIPO_PERSONA", "MOVIMIENTO_CUENTA_BANCO") > 0) Then Return True
        Dim Query As String = "alter table MOVIMIENTO_CUENTA_BANCO add TIPO_PERSONA int"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(Query)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#End Region

#End Region

End Class
