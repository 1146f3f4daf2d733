' Brings a SQL Server database up to the schema the program expects, with one self-contained step
' per shared function. Each step first calls Existe_Tabla, Existe_Funcion or Existe_Campo for its
' object and returns True at once when that result is positive. Otherwise it sends a fixed DDL
' batch through a new Enterprise Library SqlDatabase built from the Conexion connection string.
' The steps share no state, but foreign keys fix an order: CABECERA_PEDIDO_CAJA must exist before
' DETALLE_PEDIDO_CAJA. Every referenced table and every user-defined type in the column lists must
' already be present. A failing batch reaches the caller as a plain Exception carrying only the
' database message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data
Imports TelviZo.BusinessEntities.General

Partial Public Class Actualizar_BD_DAO

#Region " Crear Tablas "
    ''' <summary>
    ''' Creates the order header table, keyed by company code and order code. Neither key column is
    ''' an identity, so whoever inserts a header must supply CODIGO_PEDIDO_CAJA. The method returns
    ''' True both when the table was already there and when the batch ran.
    ''' </summary>
    Public Shared Function Tabla_Add_Cabecera_Pedido_Caja() As Boolean
        ' The existence check and the CREATE are separate round trips with no transaction between
        ' them. If two processes run this step at the same moment, both can pass the check, and
        ' the later CREATE then ends in the exception path below.
        Dim cn As Integer = Existe_Tabla("CABECERA_PEDIDO_CAJA")
        If cn > 0 Then
            'existe tabla
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' One batch holds the CREATE and the two ALTER statements with no GO separators, and all
        ' three are sent together. CODIGO2 and NUMERO_ENTERO are user-defined types and must exist
        ' before this runs. CODIGO_MOVIMIENTO_CAJA is nullable and gets no foreign key here, so
        ' its value is not checked against any table. WITH CHECK validates rows already in the
        ' table, and a table created earlier in the same batch has none.
        sql = "CREATE TABLE [CABECERA_PEDIDO_CAJA]( " & _
                    "	[CODIGO_EMPRESA] [CODIGO2] NOT NULL," & _
                    "	[CODIGO_PEDIDO_CAJA] [int] NOT NULL," & _
                    "	[FECHA] [datetime] NULL," & _
                    "	[TIPO_AUXILIAR] [CODIGO2] NULL," & _
                    "	[CODIGO_AUXILIAR] [NUMERO_ENTERO] NULL," & _
                    "	[DESCRIPCION_AUXILIAR] [varchar](120) NULL," & _
                    "	[IDENTIDAD_AUXILIAR] [varchar](30) NULL," & _
                    "	[CODIGO_MONEDA] [CODIGO2] NULL," & _
                    "	[PORCENTAJE_IMPUESTO] [decimal](6, 2) NULL," & _
                    "	[PORCENTAJE_DESCUENTO] [decimal](6, 2) NULL," & _
                    "	[IMPORTE_SUBTOTAL] [decimal](12, 2) NULL," & _
                    "	[IMPORTE_IMPUESTO] [decimal](12, 2) NULL," & _
                    "	[IMPORTE_DESCUENTO] [decimal](12, 2) NULL," & _
                    "	[IMPORTE_TOTAL] [decimal](12, 2) NULL," & _
                    "	[CODIGO_ESTADO] [char](2) NULL," & _
                    "	[CODIGO_MOZO] [int] NULL," & _
                    "	[CODIGO_MESA] [int] NULL," & _
                    "	[TIPO_CAMBIO] [decimal](8, 3) NULL," & _
                    "	[MOTIVO_ANULACION] [varchar](100) NULL," & _
                    "	[FECHA_CREACION] [datetime] NULL," & _
                    "	[USUARIO_CREACION] [varchar](15) NULL," & _
                    "	[MAQUINA_CREACION] [varchar](15) NULL," & _
                    "	[FECHA_ACTUALIZACION] [datetime] NULL," & _
                    "	[USUARIO_ACTUALIZACION] [varchar](15) NULL," & _
                    "	[MAQUINA_ACTUALIZACION] [varchar](15) NULL," & _
                    "	[CODIGO_MOVIMIENTO_CAJA] [int] NULL,CONSTRAINT [PK_CABECERA_PEDIDO_CAJA] PRIMARY KEY CLUSTERED " & _
                    "(" & _
                    "	[CODIGO_EMPRESA] ASC,[CODIGO_PEDIDO_CAJA] Asc  " & _
                    ")) ON [PRIMARY] " & _
                    "" & _
                    "ALTER TABLE [CABECERA_PEDIDO_CAJA]  WITH CHECK ADD  CONSTRAINT [FK_CABECERA_PEDIDO_CAJA_M_EMPRESAS1] FOREIGN KEY([CODIGO_EMPRESA]) " & _
                    "REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA]) " & _
                    "" & _
                    "ALTER TABLE [CABECERA_PEDIDO_CAJA] CHECK CONSTRAINT [FK_CABECERA_PEDIDO_CAJA_M_EMPRESAS1] " & _
                    "  "


        ' ExecuteNonQuery on an Enterprise Library Database opens a connection for the call and
        ' closes it afterwards. Because of that, no connection is held between one update step and
        ' the next.
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        ' The command is plain text with no parameters, built entirely from the literal above.
        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            ' CommandTimeout is in seconds. This value is far beyond the 30-second client default,
            ' so a long ALTER on a large table is not cut off by the client.
            cmdQuery.CommandTimeout = 100000000
            ' For DDL statements ADO.NET reports -1 rather than a row count.
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            ' The usual result after a successful run is therefore True, since -1 <> 0. A batch
            ' that fails does not return a number at all; it throws and lands in the Catch.
            Return Resul <> 0
        Catch ex As Exception
            ' Rewraps the error as a bare Exception with only the message text. Callers see
            ' neither the SqlException type, its error number nor the original stack trace, so
            ' they must catch Exception to handle a failed step.
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD
    ''' <summary>
    ''' Creates the order line table. Its foreign key to CABECERA_PEDIDO_CAJA means
    ''' Tabla_Add_Cabecera_Pedido_Caja must have run successfully first; otherwise the ALTER in this
    ''' batch fails and the method throws.
    ''' </summary>
    Public Shared Function Tabla_Add_Detalle_Pedido_Caja() As Boolean
        ' Only the table name is checked. An existing DETALLE_PEDIDO_CAJA with a different column
        ' layout is left as it is, and the method still returns True.
        Dim cn As Integer = Existe_Tabla("DETALLE_PEDIDO_CAJA")
        If cn > 0 Then
            'existe tabla
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        sql = "CREATE TABLE [DETALLE_PEDIDO_CAJA]( " & _
                    "	[CODIGO_EMPRESA] [CODIGO2] NOT NULL," & _
                    "	[CODIGO_PEDIDO_CAJA] [int] NOT NULL," & _
                    "	[CODIGO_DETALLE] [int] NOT NULL," & _
                    "	[CODIGO_PRODUCTO] [varchar](20) NULL," & _
                    "	[CANTIDAD] [decimal](12, 2) NULL," & _
                    "	[PRECIO_UNITARIO] [decimal](12, 3) NULL," & _
                    "	[PORCENTAJE_DESCUENTO] [decimal](6, 2) NULL," & _
                    "	[IMPORTE_SUBTOTAL] [decimal](12, 2) NULL," & _
                    "	[IMPORTE_IMPUESTO] [decimal](12, 2) NULL," & _
                    "	[IMPORTE_TOTAL] [decimal](12, 2) NULL," & _
                    "	[PRECIO_UNITARIO_REAL] [PRECIO] NULL " & _
                    "		CONSTRAINT [DF__DETALLE_P__PRECI__26F3B479]  DEFAULT ((0))," & _
                    "	[PORC_DESCUENTO_REAL] [NUMERO_DECIMAL] NULL " & _
                    "		CONSTRAINT [DF__DETALLE_P__PORC___27E7D8B2]  DEFAULT ((0))," & _
                    "	[GLOSA_DESCUENTO] [varchar](100) NULL," & _
                    "	[CODIGO_ESTADO] [char](2) NULL," & _
                    "	[FECHA_CREACION] [datetime] NULL," & _
                    "	[USUARIO_CREACION] [varchar](15) NULL," & _
                    "	[MAQUINA_CREACION] [varchar](15) NULL," & _
                    "	[FECHA_ACTUALIZACION] [datetime] NULL," & _
                    "	[USUARIO_ACTUALIZACION] [varchar](15) NULL," & _
                    "	[MAQUINA_ACTUALIZACION] [varchar](15) NULL," & _
                    " CONSTRAINT [PK__DETALLE_PEDIDO_C__25FF9040] PRIMARY KEY CLUSTERED  " & _
                    "( " & _
                    "	[CODIGO_EMPRESA] ASC, " & _
                    "	[CODIGO_PEDIDO_CAJA] ASC, " & _
                    "	[CODIGO_DETALLE] Asc" & _
                    ")) ON [PRIMARY] " & _
                    "  " & _
                    "" & _
                    "ALTER TABLE [DETALLE_PEDIDO_CAJA]  WITH CHECK ADD  " & _
                    "	CONSTRAINT [FK_DETALLE_PEDIDO_CAJA_CABECERA_PEDIDO_CAJA] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_PEDIDO_CAJA]) " & _
                    "	REFERENCES [CABECERA_PEDIDO_CAJA]([CODIGO_EMPRESA], [CODIGO_PEDIDO_CAJA]) " & _
                    ""

        ' Appends the second half of the same batch, so both foreign keys and their CHECK
        ' CONSTRAINT statements travel with the CREATE in a single round trip. The company key is
        ' tied both directly to M_EMPRESAS and, together with the order code, to the header table.
        sql = sql & "ALTER TABLE [DETALLE_PEDIDO_CAJA] CHECK CONSTRAINT [FK_DETALLE_PEDIDO_CAJA_CABECERA_PEDIDO_CAJA] " & _
                    "" & _
                    "ALTER TABLE [DETALLE_PEDIDO_CAJA]  WITH CHECK ADD  " & _
                    "	CONSTRAINT [FK_DETALLE_PEDIDO_CAJA_M_EMPRESAS] FOREIGN KEY([CODIGO_EMPRESA]) " & _
                    "	REFERENCES [M_EMPRESAS]([CODIGO_EMPRESA]) " & _
                    " " & _
                    "ALTER TABLE [DETALLE_PEDIDO_CAJA] CHECK CONSTRAINT [FK_DETALLE_PEDIDO_CAJA_M_EMPRESAS] "


        ' A new SqlDatabase is built for every step from the same connection string, so each step
        ' can be run on its own in any session.
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            ' Same rewrap as in the header step: only the message text survives.
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD
#End Region

#Region " Crear Funciones "
    ''' <summary>
    ''' Installs FormatNum, a scalar function that pads an integer on the left with the characters
    ''' of a pattern. It then keeps only as many rightmost characters as the pattern has.
    ''' </summary>
    Public Shared Function Funcion_Add_FormatNum() As Boolean
        ' The check is by name only. A FormatNum that already exists with a different body is not
        ' replaced, and the method still reports True.
        Dim cn As Integer = Existe_Funcion("FormatNum")
        If cn > 0 Then
            'existe funcion en la BD
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' CREATE FUNCTION must be the first statement in its batch, which is why this step sends
        ' it alone rather than combining it with other DDL. Example: FormatNum(42, '00000') joins
        ' '00000' and '42' into '0000042', and RIGHT keeps 5 characters, giving '00042'.
        ' FormatNum(123456, '000') gives '456', so digits beyond the pattern length are dropped
        ' from the left. LEN ignores trailing spaces, so a pattern of blanks yields an empty
        ' string. A NULL number or pattern yields NULL.
        sql = "CREATE FUNCTION FormatNum (@number int,@format varchar(50)) " & _
                    " " & _
                 "RETURNS varchar(50) AS " & _
                 "BEGIN " & _
                 "	DECLARE @len int " & _
                 "	SET @len = len(@format) " & _
                 "	RETURN RIGHT( @format + cast(@number AS varchar), @len)" & _
                 "End"

        ' Same per-call database object as the table steps. The function is created in whatever
        ' database the connection string names.
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD
#End Region

#Region " Campos Add M_FormaPagoVenta "
    ''' <summary>
    ''' Adds FLAG_GIFT_CARD to M_FORMA_PAGOVENTA when Existe_Campo finds no such column.
    ''' Existe_Campo takes the column name first and the table second, the order every column step
    ''' here uses.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Gift_Card_M_Forma_PagoVenta() As Boolean
        Dim cn As Integer = Existe_Campo("FLAG_GIFT_CARD", "M_FORMA_PAGOVENTA")
        If cn > 0 Then
            'existe campo
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' The column is nullable and has a DEFAULT but no WITH VALUES. Rows that already exist
        ' therefore keep NULL, and only rows inserted later receive 'N', so code reading older
        ' rows sees NULL rather than 'N'. SQL Server names the default constraint itself, and that
        ' generated name is needed if the default is ever dropped.
        sql = "alter table M_FORMA_PAGOVENTA add FLAG_GIFT_CARD char(1) default 'N' "

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD
#End Region

#Region " Campos Add M_Parametro_PuntoVenta "
    ''' <summary>
    ''' Adds COLUMNAS_ETIQUETA to M_PARAMETRO_PUNTOVENTA. It is checked and added independently of
    ''' the other parameter columns further down.
    ''' </summary>
    Public Shared Function Campo_Add_Columnas_Etiqueta_M_Parametro_PuntoVenta() As Boolean
        Dim cn As Integer = Existe_Campo("COLUMNAS_ETIQUETA", "M_PARAMETRO_PUNTOVENTA")
        If cn > 0 Then
            'existe campo
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' Existing parameter rows get NULL in this column, and only rows inserted afterwards get
        ' 1. The column is a plain int with no check on its range.
        sql = "alter table M_PARAMETRO_PUNTOVENTA add COLUMNAS_ETIQUETA INT default 1 "

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD

#End Region

#Region " Crear Campos en M_FormaPagoVenta "
    ''' <summary>
    ''' Adds FLAG_TARJETA_DEBITO to M_FORMA_PAGOVENTA, with the same early return when the column is
    ''' already there.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Tarjeta_Debito_M_Forma_PagoVenta() As Boolean
        Dim cn As Integer = Existe_Campo("FLAG_TARJETA_DEBITO", "M_FORMA_PAGOVENTA")
        If cn > 0 Then
            'existe campo
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' As with the gift card flag, only new rows receive 'N'; existing payment methods keep
        ' NULL.
        sql = "alter table M_FORMA_PAGOVENTA add FLAG_TARJETA_DEBITO char(1) default 'N' "

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD
    ''' <summary>
    ''' The same column name, FLAG_TARJETA_CREDITO, is added to M_PARAMETRO_PUNTOVENTA further down
    ''' with a different default. Existe_Campo is given the table as well, so each table gets its
    ''' own column independently.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Tarjeta_Credito_M_Forma_PagoVenta() As Boolean
        Dim cn As Integer = Existe_Campo("FLAG_TARJETA_CREDITO", "M_FORMA_PAGOVENTA")
        If cn > 0 Then
            'existe campo
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' New payment-method rows default to 'N' here, while the parameter table's column of the
        ' same name defaults to 'S'.
        sql = "alter table M_FORMA_PAGOVENTA add FLAG_TARJETA_CREDITO char(1) default 'N' "

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD
    ''' <summary>
    ''' Adds CHEQUE_DIAS to M_FORMA_PAGOVENTA as an int column.
    ''' </summary>
    Public Shared Function Campo_Add_Cheque_Dias_M_Forma_PagoVenta() As Boolean
        Dim cn As Integer = Existe_Campo("CHEQUE_DIAS", "M_FORMA_PAGOVENTA")
        If cn > 0 Then
            'existe campo
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' Rows inserted later get 0 when they omit the value. Rows already present hold NULL, and
        ' arithmetic on NULL in SQL yields NULL rather than 0.
        sql = "alter table M_FORMA_PAGOVENTA add CHEQUE_DIAS int default 0 "

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD

#End Region

#Region " Crear Campos en Movimiento_Documento_Caja "
    ''' <summary>
    ''' Adds TARJETA_CUOTAS to MOVIMIENTO_DOCUMENTO_CAJA. The next method adds the same column to
    ''' the history table.
    ''' </summary>
    Public Shared Function Campo_Add_Tarjeta_Cuotas_Movimiento_Documento_Caja() As Boolean
        Dim cn As Integer = Existe_Campo("TARJETA_CUOTAS", "MOVIMIENTO_DOCUMENTO_CAJA")
        If cn > 0 Then
            'existe campo
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' New rows without the column get 0; existing rows keep NULL, as with every column added
        ' in this class.
        sql = "alter table MOVIMIENTO_DOCUMENTO_CAJA add TARJETA_CUOTAS int default 0 "

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD
    ''' <summary>
    ''' Each table is checked on its own. Running this step without the previous one, or the
    ''' reverse, leaves only one of the two tables with TARJETA_CUOTAS.
    ''' </summary>
    Public Shared Function Campo_Add_Tarjeta_Cuotas_Movimiento_Documento_Caja_Historial() As Boolean
        Dim cn As Integer = Existe_Campo("TARJETA_CUOTAS", "MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL")
        If cn > 0 Then
            'existe campo
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' Same definition as for MOVIMIENTO_DOCUMENTO_CAJA, so both tables store the column as int
        ' with default 0.
        sql = "alter table MOVIMIENTO_DOCUMENTO_CAJA_HISTORIAL add TARJETA_CUOTAS int default 0 "

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD

#End Region

#Region " Crear Campos en M_Parametro_PuntoVenta "
    ''' <summary>
    ''' Adds FLAG_CHEQUE to M_PARAMETRO_PUNTOVENTA.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Cheque_M_Parametro_PuntoVenta() As Boolean
        Dim cn As Integer = Existe_Campo("FLAG_CHEQUE", "M_PARAMETRO_PUNTOVENTA")
        If cn > 0 Then
            'existe campo
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' Existing parameter rows keep NULL; parameter rows inserted afterwards receive 'N'.
        sql = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_CHEQUE char(1) default 'N' "

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD

    ''' <summary>
    ''' Adds FLAG_TARJETA_CREDITO to the parameter table. It is the only flag in this class whose
    ''' default is 'S'.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Tarjeta_Credito_M_Parametro_PuntoVenta() As Boolean
        Dim cn As Integer = Existe_Campo("FLAG_TARJETA_CREDITO", "M_PARAMETRO_PUNTOVENTA")
        If cn > 0 Then
            'existe campo
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' Only rows inserted after the ALTER get 'S'. Parameter rows that already exist hold NULL,
        ' not 'S'.
        sql = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_TARJETA_CREDITO char(1) default 'S' "

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD

    ''' <summary>
    ''' Adds REDONDEA_IGV to M_PARAMETRO_PUNTOVENTA.
    ''' </summary>
    Public Shared Function Campo_Add_Redondea_Igv_M_Parametro_PuntoVenta() As Boolean
        Dim cn As Integer = Existe_Campo("REDONDEA_IGV", "M_PARAMETRO_PUNTOVENTA")
        If cn > 0 Then
            'existe campo
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' Existing parameter rows hold NULL; new rows default to 'N'.
        sql = "alter table M_PARAMETRO_PUNTOVENTA add REDONDEA_IGV char(1) default 'N' "

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD

    ''' <summary>
    ''' Adds FLAG_NO_TICKET_FT to the parameter table. It follows the same check-then-alter pattern
    ''' and NULL-for-existing-rows rule as the flags above.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_No_Ticket_FT_M_Parametro_PuntoVenta() As Boolean
        Dim cn As Integer = Existe_Campo("FLAG_NO_TICKET_FT", "M_PARAMETRO_PUNTOVENTA")
        If cn > 0 Then
            'existe campo
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        sql = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_NO_TICKET_FT char(1) default 'N' "

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD

    ''' <summary>
    ''' Adds FLAG_NO_TICKET_NC, a separate column from FLAG_NO_TICKET_FT that is checked and added
    ''' on its own.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_No_Ticket_NC_M_Parametro_PuntoVenta() As Boolean
        Dim cn As Integer = Existe_Campo("FLAG_NO_TICKET_NC", "M_PARAMETRO_PUNTOVENTA")
        If cn > 0 Then
            'existe campo
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        sql = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_NO_TICKET_NC char(1) default 'N' "

        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function 'Actualizar_BD
#End Region

#Region "Nuevas Tablas"
    ''' <summary>
    ''' Creates the bank account table. It is keyed by bank, company and account code, and the
    ''' company is an int IDEMPRESA referencing EMPRESAS. The order tables above instead use
    ''' CODIGO_EMPRESA referencing M_EMPRESAS.
    ''' </summary>
    Public Shared Function Tabla_Add_M_CuentaBanco() As Boolean
        Dim cn As Integer = Existe_Tabla("M_CUENTABANCO")
        If cn > 0 Then
            'existe tabla
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' The primary key is NONCLUSTERED and no clustered index is created, so rows are stored as
        ' a heap. FLAG_RECIBO and FLAG_CHEQUERA use the user-defined type FLAG, are NOT NULL and
        ' have no default declared here, so every insert must supply both. The four foreign keys
        ' need M_CAJABANCO, EMPRESAS, M_MONEDA and AUDITORIA_TABLA; if any is missing, the batch
        ' fails after the CREATE has run.
        sql = "CREATE TABLE [M_CUENTABANCO]( " & _
                    "	[CODIGO_BANCO] [char](3) NOT NULL, " & _
                    "	[IDEMPRESA] [int] NOT NULL, " & _
                    "	[CUENTA_BANCO] [char](3) NOT NULL, " & _
                    "	[DESCRIPCION] [varchar](100) NULL, " & _
                    "	[CODIGO_MONEDA] [char](2) NULL, " & _
                    "	[FLAG_RECIBO] [FLAG] NOT NULL, " & _
                    "	[FLAG_CHEQUERA] [FLAG] NOT NULL, " & _
                    "   [FLAG_POS] [char](1) NULL, " & _
                    "   [FLAG_CAJA_CHICA] [char](1) NULL, " & _
                    "   [NOMBRE_PC_CAJA] [varchar](50) NULL, " & _
                    "   [FLAG_CHEQUE_GERENCIA] [char](1) NULL, " & _
                    "	[IDAUDITORIA] [int] NULL,CONSTRAINT [XPKM_CUENTABANCO] PRIMARY KEY NONCLUSTERED  ( " & _
                    "	[CODIGO_BANCO] ASC, " & _
                    "	[IDEMPRESA] ASC, " & _
                    "	[CUENTA_BANCO] ASC " & _
                    ")) ON [PRIMARY] " & _
                    " " & _
                    "ALTER TABLE [M_CUENTABANCO]  WITH CHECK ADD  CONSTRAINT [R_262] FOREIGN KEY([CODIGO_BANCO]) " & _
                    "REFERENCES [M_CAJABANCO]([CODIGO_BANCO]) " & _
                    " " & _
                    "ALTER TABLE [M_CUENTABANCO] CHECK CONSTRAINT [R_262] " & _
                    " " & _
                    "ALTER TABLE [M_CUENTABANCO]  WITH CHECK ADD  CONSTRAINT [R_263] FOREIGN KEY([IDEMPRESA]) " & _
                    "REFERENCES [EMPRESAS]([IDEMPRESA]) " & _
                    " " & _
                    "ALTER TABLE [M_CUENTABANCO] CHECK CONSTRAINT [R_263] " & _
                    " " & _
                    "ALTER TABLE [M_CUENTABANCO]  WITH CHECK ADD  CONSTRAINT [R_264] FOREIGN KEY([CODIGO_MONEDA]) " & _
                    "REFERENCES [M_MONEDA]([codigo_moneda]) " & _
                    " " & _
                    "ALTER TABLE [M_CUENTABANCO] CHECK CONSTRAINT [R_264] " & _
                    " " & _
                    "ALTER TABLE [M_CUENTABANCO]  WITH CHECK ADD  CONSTRAINT [R_267] FOREIGN KEY([IDAUDITORIA]) " & _
                    "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
                    " " & _
                    "ALTER TABLE [M_CUENTABANCO] CHECK CONSTRAINT [R_267] "


        ' Same connection source as every other step, so the account table is created in the
        ' database the order tables use.
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            ' A successful CREATE plus the ALTERs reports -1, so the method returns True.
            Return Resul <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the table of card-instalment rows for cash-sale movements. It depends on
    ''' CABECERA_DOCUMENTO_CAJA and M_FORMA_PAGOVENTA, which no method here creates, so both must
    ''' already be in the database.
    ''' </summary>
    Public Shared Function Tabla_Add_Movimiento_CajaVenta_Cuotas() As Boolean
        Dim cn As Integer = Existe_Tabla("MOVIMIENTO_CAJAVENTA_CUOTAS")
        If cn > 0 Then
            'existe tabla
            Return True
        End If
        Dim cmdQuery As DbCommand
        Dim db As Database
        Dim sql As String

        ' Needs M_CAJABANCO (the bank is checked there, as M_CUENTABANCO's key also holds IDEMPRESA,
        ' which this table does not have), CABECERA_DOCUMENTO_CAJA, M_MONEDA, M_FORMA_PAGOVENTA
        ' and the CODIGO2 and CODIGO3 types. CUOTA is the last key column, so one cash movement
        ' has one row per instalment. The primary key is unnamed, so SQL Server generates its name.
        sql = "CREATE TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS]( " & _
                    "	[CODIGO_EMPRESA] [CODIGO2] NOT NULL, " & _
                    "	[CODIGO_BANCO] [CODIGO3] NOT NULL, " & _
                    "	[CUENTA_BANCO] [CODIGO3] NOT NULL, " & _
                    "	[SECUENCIA_MOVIMIENTOCAJA] [int] NOT NULL, " & _
                    "	[CUOTA] [int] NOT NULL, " & _
                    "	[FECHA] [datetime] NULL, " & _
                    "	[GLOSA] [varchar](100) NULL, " & _
                    "	[CODIGO_MONEDA] [CODIGO2] NULL, " & _
                    "	[CODIGO_MOVIMIENTO_CAJA] [int] NULL, " & _
                    "	[TIPO_CAMBIO] [decimal](8, 3) NULL, " & _
                    "	[IMPORTE] [decimal](12, 2) NULL, " & _
                    "	[FECHA_CREACION] [datetime] NULL, " & _
                    "	[USUARIO_CREACION] [varchar](15) NULL, " & _
                    "	[MAQUINA_CREACION] [varchar](15) NULL, " & _
                    "	[FECHA_ACTUALIZACION] [datetime] NULL, " & _
                    "	[USUARIO_ACTUALIZACION] [varchar](15) NULL, " & _
                    "	[MAQUINA_ACTUALIZACION] [varchar](15) NULL, " & _
                    "	[CODIGO_FORMA_PAGOVENTA] [char](3) NULL, " & _
                    "	[FLAG_ENVIADO] [char](1) NULL, " & _
                    "	[CODIGO_TRANSACCION] [int] NULL, " & _
                    "	[IMPORTE_TOTAL] [decimal](12, 2) NULL, " & _
                    "PRIMARY KEY CLUSTERED  " & _
                    "( " & _
                    "	[CODIGO_EMPRESA] ASC, " & _
                    "	[CODIGO_BANCO] ASC, " & _
                    "	[CUENTA_BANCO] ASC, " & _
                    "	[SECUENCIA_MOVIMIENTOCAJA] ASC, " & _
                    "	[CUOTA] ASC " & _
                    ")) ON [PRIMARY] " & _
                    "  " & _
                    "ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS]  WITH CHECK ADD  CONSTRAINT [FK__MOVIMIENTO_CAJAV__429BCEEE] FOREIGN KEY([CODIGO_BANCO]) " & _
                    "REFERENCES [M_CAJABANCO]([CODIGO_BANCO]) " & _
                    "  " & _
                    "ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS] CHECK CONSTRAINT [FK__MOVIMIENTO_CAJAV__429BCEEE] " & _
                    "  " & _
                    "ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS]  WITH CHECK ADD  CONSTRAINT [FK__MOVIMIENTO_CAJAV__438FF327] FOREIGN KEY([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA]) " & _
                    "REFERENCES [CABECERA_DOCUMENTO_CAJA]([CODIGO_EMPRESA], [CODIGO_MOVIMIENTO_CAJA]) " & _
                    "  " & _
                    "ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS] CHECK CONSTRAINT [FK__MOVIMIENTO_CAJAV__438FF327] " & _
                    "  " & _
                    "ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS]  WITH CHECK ADD  CONSTRAINT [FK__MOVIMIENTO_CAJAV__44841760] FOREIGN KEY([CODIGO_MONEDA]) " & _
                    "REFERENCES [M_MONEDA]([codigo_moneda]) " & _
                    "  " & _
                    "ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS] CHECK CONSTRAINT [FK__MOVIMIENTO_CAJAV__44841760] " & _
                    "  " & _
                    "ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS]  WITH CHECK ADD  CONSTRAINT [FK_MOVIMIENTO_CAJAVENTA_CUOTAS_M_FORMA_PAGOVENTA] FOREIGN KEY([CODIGO_FORMA_PAGOVENTA]) " & _
                    "REFERENCES [M_FORMA_PAGOVENTA]([CODIGO_FORMA_PAGOVENTA]) " & _
                    "  " & _
                    "ALTER TABLE [MOVIMIENTO_CAJAVENTA_CUOTAS] CHECK CONSTRAINT [FK_MOVIMIENTO_CAJAVENTA_CUOTAS_M_FORMA_PAGOVENTA] "


        ' Built from the same Conexion string, so the referenced tables are looked up in the same
        ' database.
        db = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)

        cmdQuery = db.GetSqlStringCommand(sql)
        Try
            cmdQuery.CommandTimeout = 100000000
            Dim Resul As Integer = db.ExecuteNonQuery(cmdQuery)
            ' The usual result for the DDL batch is -1, which makes the method return True.
            Return Resul <> 0
        Catch ex As Exception
            ' A missing referenced table or type reaches the caller only as the message text of
            ' this new Exception.
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region


End Class 'Actualizar_BD_DAO
