' Copies one data-reader row onto an entity object by matching column names to public properties.
' It also offers SQL Server schema helpers that count tables, columns, scalar functions or
' matching rows. The Campo_Add_* and Tabla_Add_* methods are an idempotent upgrade set: each first
' asks Existe_Campo or Existe_Tabla, returns True when the object is already there, and otherwise
' runs one DDL batch. Every shared helper builds its own SqlDatabase from General.Conexion(), so
' calls share no connection or transaction and each statement commits on its own. Independent
' methods can run in any order, but M_UBICACIONES needs M_ESTADOS to exist before its foreign key
' can be added.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Reflection
Imports System.Data.Common

Partial Public Class EntityMapper
    ''' <summary>
    ''' Reader whose current row FillEntity copies; a prior Read must already have positioned it on
    ''' a row, since IsDBNull and GetValue act on the current record.
    ''' </summary>
    Private dr As IDataReader
    ''' <summary>
    ''' Target entity; FillEntity writes into this same instance and returns it rather than creating
    ''' a new one.
    ''' </summary>
    Private obj As BaseBe

    ''' <summary>
    ''' Only stores both references and reads nothing from the reader until FillEntity runs, so one
    ''' mapper pairs one row with one object.
    ''' </summary>
    Public Sub New(ByVal dr As IDataReader, ByVal obj As BaseBe)
        Me.dr = dr
        Me.obj = obj
    End Sub

    ''' <summary>
    ''' Sets, on obj, the public instance property with the same name as each column, so column
    ''' CODIGO_UBICACION fills property CODIGO_UBICACION; the lookup is case-sensitive because
    ''' IgnoreCase is not among the flags.
    ''' </summary>
    Public Function FillEntity() As BaseBe
        ' With FieldCount 0 the loop body never runs and obj comes back untouched.
        For i As Integer = 0 To dr.FieldCount - 1
            Try
                ' NULL columns are skipped, so the property keeps the value the entity already had
                ' instead of receiving DBNull, which SetValue could not convert.
                If dr.IsDBNull(i) = False Then
                    ' These three file columns are never copied, even when present and non-null,
                    ' so those properties keep their prior values.
                    If dr.GetName(i) <> "ArchivoZIP" And dr.GetName(i) <> "ArchivoXML" And dr.GetName(i) <> "ArchivoPDF" Then
                        ' GetProperty returns Nothing when no property matches the column;
                        ' SetValue is then called on Nothing, and the empty NullReferenceException
                        ' catch below swallows it, so unmatched columns are silently ignored.
                        obj.GetType().GetProperty(dr.GetName(i), BindingFlags.Instance Or BindingFlags.Public).SetValue(obj, dr.GetValue(i), Nothing)
                    End If
                End If
            Catch ex As System.NullReferenceException
            Catch ex As Exception
                ' Any other failure, such as a value whose type does not fit the property, is
                ' replaced by an exception whose message is only the column name, telling the
                ' caller which field broke the mapping.
                Throw New Exception(dr.GetName(i))
            End Try
        Next i

        Return obj
    End Function

    Public Function EliminaFK(ByVal Tabla_Principal As String, ByVal TablaForanea As String) As Object
        Return ""
    End Function

    ''' <summary>
    ''' Counts user tables (xtype 'U') with the given name in sysobjects, giving 0 when absent and
    ''' normally 1 when present; the name goes in as a parameter, not spliced into the SQL.
    ''' </summary>
    Public Shared Function Existe_Tabla(ByVal Tabla As String) As Integer
        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "SELECT COUNT(*) FROM sysobjects WHERE name=@Tabla AND xtype='U'"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        db.AddInParameter(dbCommand, "@Tabla", DbType.String, Tabla)
        Try
            ' CommandTimeout is in seconds, so this value lets the query run far beyond the
            ' 30-second ADO.NET default.
            dbCommand.CommandTimeout = 100000000
            Return CInt(db.ExecuteScalar(dbCommand))
        Catch ex As Exception
            ' Rethrowing a new Exception keeps only the message; the original type and stack trace
            ' are not passed on, and the other helpers here follow the same pattern.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Tabla and campo are concatenated verbatim, so campo must be a complete WHERE condition; for
    ''' example "M_UBICACIONES" and "CODIGO_UBICACION=1" give SELECT COUNT(*) FROM M_UBICACIONES
    ''' WHERE CODIGO_UBICACION=1, returning the number of matching rows.
    ''' </summary>
    Public Shared Function Existe_registro(ByVal Tabla As String, ByVal campo As String) As Integer
        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "SELECT COUNT(*) FROM " + Tabla + " WHERE " + campo
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return CInt(db.ExecuteScalar(dbCommand))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Existe_Campo(ByVal campo As String, ByVal Tabla As String) As Integer
        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "SELECT COUNT(*) FROM syscolumns WHERE name=@Campo AND [id]=object_id(@Tabla)"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        db.AddInParameter(dbCommand, "@Campo", DbType.String, campo)
        db.AddInParameter(dbCommand, "@Tabla", DbType.String, Tabla)
        Try
            ' The table check runs first, and when the table does not exist the method returns 1
            ' as if the column were there; so Existe_Campo("FLAG_GIFT_CARD",
            ' "M_PARAMETRO_PUNTOVENTA") on a database lacking that table gives 1, and the matching
            ' Campo_Add_* returns True without running its ALTER.
            If Existe_Tabla(Tabla) > 0 Then
                dbCommand.CommandTimeout = 1000000000
                Return CInt(db.ExecuteScalar(dbCommand))
            Else
                Return 1
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same count as Existe_Tabla but for xtype 'FN', which in sysobjects marks scalar user-defined
    ''' functions; table-valued functions carry other xtype codes and are not counted.
    ''' </summary>
    Public Shared Function Existe_Funcion(ByVal Funcion As String) As Integer
        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "SELECT COUNT(*) FROM sysobjects WHERE name=@Funcion AND xtype='FN'"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        db.AddInParameter(dbCommand, "@Funcion", DbType.String, Funcion)
        Try
            dbCommand.CommandTimeout = 100000000
            Return CInt(db.ExecuteScalar(dbCommand))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds IGV_ADELANTADO as a nullable decimal(12, 2), up to ten digits before the point and two
    ''' after; rows already in the table get NULL in it.
    ''' </summary>
    Public Shared Function Campo_Add_Igv_Adelantado_Cabecera_Documento_Caja() As Boolean
        ' When the column exists, or the table is missing (Existe_Campo then returns 1), nothing
        ' is altered and True is returned.
        If Existe_Campo("IGV_ADELANTADO", "CABECERA_DOCUMENTO_CAJA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "alter table CABECERA_DOCUMENTO_CAJA add IGV_ADELANTADO decimal(12, 2)"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            ' For DDL, ExecuteNonQuery returns -1 rather than a row count, so -1 <> 0 yields True
            ' on success; a failing ALTER raises an exception instead of returning False.
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_TRANSACCION as a nullable int; DETALLE_CIERRE_CAJA, created further down, has a
    ''' column with the same name and type.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Transaccion_Cabecera_Documento_Caja() As Boolean
        If Existe_Campo("CODIGO_TRANSACCION", "CABECERA_DOCUMENTO_CAJA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "alter table CABECERA_DOCUMENTO_CAJA add CODIGO_TRANSACCION int"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The default 'N' applies to rows inserted afterwards; because the column is nullable and WITH
    ''' VALUES is not given, rows already in M_PARAMETRO_PUNTOVENTA get NULL, so readers must handle
    ''' NULL as well as 'N' and 'S'.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Actualiza_Precio_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("FLAG_ACTUALIZA_PRECIO", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_ACTUALIZA_PRECIO char(1) default 'N'"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' varchar(100) caps the stored path at 100 characters; RUTA_IMAGENES_LINEAS,
    ''' RUTA_IMAGENES_SUBLINEAS and RUTA_LOGO_COMERCIAL below use the same width.
    ''' </summary>
    Public Shared Function Campo_Add_Ruta_Imagenes_Categorias_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("RUTA_IMAGENES_CATEGORIAS", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "alter table M_PARAMETRO_PUNTOVENTA add RUTA_IMAGENES_CATEGORIAS varchar(100)"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same shape as the other flag columns: char(1) with default 'N' for new rows and NULL for
    ''' rows that existed before the ALTER.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Gift_Card_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("FLAG_GIFT_CARD", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_GIFT_CARD char(1) default 'N'"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other flags in this class, FLAG_RETRAIL defaults to 'S', so new rows start with
    ''' it set while pre-existing rows still get NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Rretrail_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("FLAG_RETRAIL", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_RETRAIL char(1) default 'S'"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The existence test names the same column the ALTER adds, so calling this twice alters the
    ''' table only once.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Fast_Food_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("FLAG_FAST_FOOD", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_FAST_FOOD char(1) default 'N'"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds FLAG_DELIVERY to CABECERA_DOCUMENTO_CAJA, the table that also receives IGV_ADELANTADO
    ''' and CODIGO_TRANSACCION; default 'N' covers only new rows.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Ddelivery_Cabecera_Documento_Caja() As Boolean
        If Existe_Campo("FLAG_DELIVERY", "CABECERA_DOCUMENTO_CAJA") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "alter table CABECERA_DOCUMENTO_CAJA add FLAG_DELIVERY char(1) default 'N'"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_UBICACION as a plain int with no foreign key, so its values are not checked
    ''' against M_UBICACIONES.CODIGO_UBICACION even once that table exists.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Ubicacion_M_Familia_Categorias() As Boolean
        If Existe_Campo("CODIGO_UBICACION", "M_FAMILIA_CATEGORIAS") > 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "alter table M_FAMILIA_CATEGORIAS add CODIGO_UBICACION int"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Tabla_Add_M_Ubicaciones() As Boolean
        If Existe_Tabla("M_UBICACIONES") > 0 Then Return True

        ' Three statements run as one batch: CREATE TABLE with a clustered primary key on
        ' CODIGO_UBICACION, ALTER TABLE WITH CHECK ADD the foreign key to
        ' M_ESTADOS(CODIGO_ESTADO), then CHECK CONSTRAINT to keep it enabled; the REFERENCES
        ' clause requires M_ESTADOS to exist with a key on CODIGO_ESTADO.
        Dim sqlCommand2 As String = "CREATE TABLE [M_UBICACIONES]( " +
        "[CODIGO_UBICACION] [int] NOT NULL," +
        "[UBICACION] [varchar](50) NULL," +
        "[ABREVIADO] [varchar](15) NULL," +
        "[CODIGO_ESTADO] [char](2) NULL," +
        "[PUERTO_IMPRESION] [varchar](50) NULL," +
        "CONSTRAINT [PK_M_UBICACIONES] PRIMARY KEY CLUSTERED ( " +
        "[CODIGO_UBICACION] Asc " +
        ") ON [PRIMARY] " +
        ") ON [PRIMARY] " +
        "ALTER TABLE [M_UBICACIONES]  WITH CHECK ADD  CONSTRAINT [FK_M_UBICACIONES_M_ESTADOS] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " +
        "ALTER TABLE [M_UBICACIONES] CHECK CONSTRAINT [FK_M_UBICACIONES_M_ESTADOS] "

        Dim db As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand2)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the Campo_Add_* methods, this one acts when the column is present, so it runs again
    ''' on every call once the column exists, converting varchar(50) to varchar(50); stored values
    ''' that do not fit the new type make the ALTER fail and the error is rethrown.
    ''' </summary>
    Public Shared Function Campo_Update_Puerto_Impresion_M_Parametro_PuntoVenta() As Boolean
        ' Inverse test: skipped when the table is missing or Existe_Campo returns 0. Otherwise
        ' PUERTO_IMPRESION is converted to varchar(50), the same width as in M_UBICACIONES.
        If Existe_Tabla("M_PARAMETRO_PUNTOVENTA") = 0 OrElse Existe_Campo("PUERTO_IMPRESION", "M_PARAMETRO_PUNTOVENTA") = 0 Then Return True

        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlCommand As String = "alter table M_PARAMETRO_PUNTOVENTA alter column PUERTO_IMPRESION varchar(50)"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds the path column for line images with the same varchar(100) width as
    ''' RUTA_IMAGENES_CATEGORIAS; existing rows get NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Ruta_Imagenes_Lineas_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("RUTA_IMAGENES_LINEAS", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As String = "alter table M_PARAMETRO_PUNTOVENTA add RUTA_IMAGENES_LINEAS varchar(100)"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern for sub-line images: skipped when the column or its table is missing, otherwise
    ''' one ALTER adding a nullable varchar(100).
    ''' </summary>
    Public Shared Function Campo_Add_Ruta_Imagenes_SubLineas_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("RUTA_IMAGENES_SUBLINEAS", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As String = "alter table M_PARAMETRO_PUNTOVENTA add RUTA_IMAGENES_SUBLINEAS varchar(100)"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds RUTA_LOGO_COMERCIAL as a nullable varchar(100), so existing parameter rows have no logo
    ''' path until one is written.
    ''' </summary>
    Public Shared Function Campo_Add_Ruta_Logo_Comercial_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("RUTA_LOGO_COMERCIAL", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As String = "alter table M_PARAMETRO_PUNTOVENTA add RUTA_LOGO_COMERCIAL varchar(100)"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds FLAG_STOCK_CERO_CONSULTAS as char(1) with default 'N'; as with the other flags, rows
    ''' that existed before hold NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Stock_Cero_Consultas_M_Parametro_PuntoVenta() As Boolean
        If Existe_Campo("FLAG_STOCK_CERO_CONSULTAS", "M_PARAMETRO_PUNTOVENTA") > 0 Then Return True
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As String = "alter table M_PARAMETRO_PUNTOVENTA add FLAG_STOCK_CERO_CONSULTAS char(1) default 'N'"
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_INVENTARIO as a nullable int to CABECERA_KARDEX without a foreign key, so
    ''' existing kardex headers keep NULL.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Inventario_Cabecera_Kardex() As Boolean
        If Existe_Campo("CODIGO_INVENTARIO", "CABECERA_KARDEX") > 0 Then Return True
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As String = "alter table CABECERA_KARDEX add CODIGO_INVENTARIO int "
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' CODIGO2 and NUMERO_ENTERO are not built-in SQL Server types, so they must already exist as
    ''' user-defined types in the database or this CREATE TABLE fails.
    ''' </summary>
    Public Shared Function Tabla_Add_Detalle_Cierre_Caja() As Boolean
        If Existe_Tabla("DETALLE_CIERRE_CAJA") > 0 Then Return True
        ' The unnamed composite primary key (CODIGO_EMPRESA, CODIGO_CIERRE_CAJA, SECUENCIA) lets
        ' one closing hold many lines told apart by SECUENCIA; inserting the same triple twice is
        ' rejected, and SQL Server generates the constraint name.
        Dim sqlCommand2 As String = "CREATE TABLE [DETALLE_CIERRE_CAJA]( " +
        "[CODIGO_EMPRESA] [CODIGO2] NOT NULL," +
        "[CODIGO_CIERRE_CAJA] [NUMERO_ENTERO] NOT NULL," +
        "[SECUENCIA] int NOT NULL," +
        "[GLOSA] [varchar](100) NULL," +
        "[CODIGO_MONEDA] [CODIGO2] NULL," +
        "[CODIGO_TIPO_MOVIMIENTOCAJA] [char](3) NULL," +
        "[CODIGO_TRANSACCION] [int] NULL," +
        "[TIPO_CAMBIO] [decimal](8, 3) NULL," +
        "[INDICADOR] [smallint] NULL," +
        "[IMPORTE] [decimal](12, 2) NULL," +
        "[FLAG_AUTOMATICO] [char](1) NULL," +
        "[FLAG_TRANSFERENCIA_BANCO] [char](1) NULL," +
        "[TRANSFERENCIA_CODIGO_BANCO] [char](3) NULL," +
        "[TRANSFERENCIA_CUENTA_BANCO] [varchar](50) NULL," +
        "PRIMARY KEY CLUSTERED ( " +
        "[CODIGO_EMPRESA] ASC," +
        "[CODIGO_CIERRE_CAJA] ASC," +
        "SECUENCIA ASC " +
        ") " +
        ") ON [PRIMARY]"

        Dim db As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand2)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same key layout and user-defined types as DETALLE_CIERRE_CAJA but declares no
    ''' foreign key to it, so the database does not tie these rows to rows there.
    ''' </summary>
    Public Shared Function Tabla_Add_Detalle_Cierre_Caja_Cambio_Moneda() As Boolean
        If Existe_Tabla("DETALLE_CIERRE_CAJA_CAMBIO_MONEDA") > 0 Then Return True
        ' TIPO_CAMBIO decimal(8, 3) holds up to five integer digits and three decimals, for
        ' example 3.745, while IMPORTE_ORIGEN and IMPORTE_CAMBIO keep two decimals like IMPORTE in
        ' DETALLE_CIERRE_CAJA.
        Dim sqlCommand2 As String = "CREATE TABLE [DETALLE_CIERRE_CAJA_CAMBIO_MONEDA]( " +
        "[CODIGO_EMPRESA] [CODIGO2] NOT NULL," +
        "[CODIGO_CIERRE_CAJA] [NUMERO_ENTERO] NOT NULL," +
        "SECUENCIA int not null," +
        "[CODIGO_CAMBIO_POS] [int] Null," +
        "[GLOSA_POS] [varchar](100) NULL," +
        "[MONEDA_ORIGEN] [CODIGO2] NULL," +
        "[MONEDA_CAMBIO] [CODIGO2] NULL," +
        "[TIPO_CAMBIO] [decimal](8, 3) NULL," +
        "[IMPORTE_ORIGEN] [decimal](12, 2) NULL," +
        "[IMPORTE_CAMBIO] [decimal](12, 2) NULL," +
        "PRIMARY KEY CLUSTERED ( " +
        "[CODIGO_EMPRESA] ASC," +
        "[CODIGO_CIERRE_CAJA] ASC," +
        "SECUENCIA ASC " +
        ") " +
        ") ON [PRIMARY]"

        Dim db As New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand2)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds CODIGO_MOVIMIENTO_CAJA_REF to MOVIMIENTO_DOCUMENTO as a nullable int without a foreign
    ''' key; documents saved before the change hold NULL there.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Movimiento_Caja_Ref_Movimiento_Documento() As Boolean
        If Existe_Campo("CODIGO_MOVIMIENTO_CAJA_REF", "MOVIMIENTO_DOCUMENTO") > 0 Then Return True
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlCommand As String = "alter table MOVIMIENTO_DOCUMENTO add CODIGO_MOVIMIENTO_CAJA_REF int "
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) <> 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
