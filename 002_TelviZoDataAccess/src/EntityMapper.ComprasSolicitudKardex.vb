' Idempotent schema upgrades for the purchase-request and kardex tables, each a shared function on
' EntityMapper. Each one first asks Existe_Tabla or Existe_Campo whether its table or column is
' already there, and returns True at once if so. Otherwise it builds a DDL batch, runs it through
' an Enterprise Library SqlDatabase opened on General.Conexion(), and reports success from the
' ExecuteNonQuery result. Foreign keys tie the new tables together, so PRODUCTOS and
' COMPRAS_SOLICITUD_CABECERA must be created before COMPRAS_SOLICITUD_DETALLE, and that before
' COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION. Most functions rethrow failures, but the DETALLE_KARDEX
' one swallows them and returns False, and two functions do no work at all.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.Utils.GlobalSettings
Imports SPM.Graphic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Data.SqlServerCe
Imports Newtonsoft.Json
Imports System.Runtime.ExceptionServices


Partial Public Class EntityMapper

#Region "Modificaciones"

    'Exp. Trib. 08/11/2023
    Public Shared Function Tabla_Add_Productos() As Boolean
        ' A count above zero from Existe_Tabla means the table is present, so repeated runs are
        ' harmless; an existing PRODUCTOS with a different shape is left untouched.
        If Existe_Tabla("PRODUCTOS") > 0 Then
            Return True
        End If

        Dim sql As String
        ' The batch creates the table and then adds each foreign key WITH NOCHECK followed by
        ' CHECK CONSTRAINT. That skips validating existing rows, of which a fresh table has none,
        ' yet leaves the key enforced for later writes. It relies on the user-defined types
        ' CODIGO2, CODIGO3 and FLAG and on every referenced master table already existing; if any
        ' is absent the batch fails and the error surfaces from the Catch below. Inserts that omit
        ' CODIGO_ESTADO get '01', and omitted flag columns get 'N'.
        sql = "CREATE TABLE [PRODUCTOS]( [CODIGO_PRODUCTO] [varchar](20) NOT NULL,[PRODUCTO] [varchar](150) NULL,[PRODUCTO2] [varchar](150) NULL,[ABREVIADO] [varchar](15) NULL,[CODIGO_UNIMED] [CODIGO2] NULL,[CODIGO_CATEGORIA] [CODIGO2] NULL,[CODIGO_LINEA] [CODIGO3] NULL,[CODIGO_SUBLINEA] [CODIGO3] NULL,[CODIGO_BARRAS] [varchar](20) NULL,[CODIGO_PADRE] [varchar](20) NULL,[CODIGO_MARCA] [int] NULL,[CODIGO_ESTADO] [char](2) NULL,[FLAG_INAFECTO] [FLAG] NULL,[FLAG_PERCEPCION] [char](1) NULL,[SECUENCIA_PRODUCTO] [int] NULL,[CODIGO_EMPRESA_ORIGEN] [char](2) NULL,[TIPO_PRODUCTO] [int] NULL,[FLAG_NO_KARDEX] [char](1) NULL,[FLAG_CONSIGNACION] [char](1) NULL,[CODIGO_PRESENTACION] [int] NULL,[PARTIDA_ARANCELARIA] [varchar](30) NULL,[ESTILO] [varchar](100) NULL,[FLAG_PADRE] [char](1) NULL,[IDAUDITORIA] [int] NULL,CONSTRAINT [XPKPRODUCTOS] PRIMARY KEY NONCLUSTERED ( [CODIGO_PRODUCTO] Asc ) ) ON [PRIMARY] ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_149] FOREIGN KEY([CODIGO_UNIMED]) REFERENCES [M_UNIDADMEDIDA]([CODIGO_UNIMED]) ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_149] ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_150] FOREIGN KEY([CODIGO_CATEGORIA]) REFERENCES [M_FAMILIA_CATEGORIAS]([CODIGO_CATEGORIA]) ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_150] ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_151] FOREIGN KEY([CODIGO_CATEGORIA], [CODIGO_LINEA]) REFERENCES [M_FAMILIA_LINEAS]([CODIGO_CATEGORIA], [CODIGO_LINEA]) ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_151] ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_152] FOREIGN KEY([CODIGO_CATEGORIA], [CODIGO_LINEA], [CODIGO_SUBLINEA]) REFERENCES [M_FAMILIA_SUBLINEAS]([CODIGO_CATEGORIA], [CODIGO_LINEA], [CODIGO_SUBLINEA]) ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_152] ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_154] FOREIGN KEY([CODIGO_MARCA]) REFERENCES [M_MARCAS]([CODIGO_MARCA]) ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_154] ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_157] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_157] ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_158] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_158] ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_163] FOREIGN KEY([TIPO_PRODUCTO]) REFERENCES [M_TIPO_PRODUCTO]([TIPO_PRODUCTO]) ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_163] ALTER TABLE [PRODUCTOS]  WITH NOCHECK ADD  CONSTRAINT [R_164] FOREIGN KEY([CODIGO_UNIMED], [CODIGO_PRESENTACION]) REFERENCES [M_UNIDADMEDIDA_PRESENTACIONES]([CODIGO_UNIMED], [CODIGO_PRESENTACION]) ALTER TABLE [PRODUCTOS] CHECK CONSTRAINT [R_164] ALTER TABLE [PRODUCTOS] ADD  DEFAULT ('01') FOR [CODIGO_ESTADO] ALTER TABLE [PRODUCTOS] ADD  DEFAULT ('N') FOR [FLAG_INAFECTO] ALTER TABLE [PRODUCTOS] ADD  DEFAULT ('N') FOR [FLAG_PERCEPCION] ALTER TABLE [PRODUCTOS] ADD  DEFAULT ('N') FOR [FLAG_NO_KARDEX] ALTER TABLE [PRODUCTOS] ADD  DEFAULT ('N') FOR [FLAG_CONSIGNACION] ALTER TABLE [PRODUCTOS] ADD  DEFAULT ('N') FOR [FLAG_PADRE]"
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        ' GetSqlStringCommand wraps the text as a plain SQL command with no parameters, so the
        ' whole batch, table and constraints together, goes to the server in one call.
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            ' CommandTimeout is in seconds, so this value leaves long-running DDL on large tables
            ' effectively unbounded; every function here sets the same figure.
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            ' SQL Server reports -1 from ExecuteNonQuery for DDL that affects no rows, so n <> 0
            ' yields True on a normal run. The early return above also yields True, so True alone
            ' does not tell the caller whether anything was created.
            Return n <> 0

        Catch ex As Exception
            ' Only the message survives: callers receive a plain Exception rather than the
            ' original SqlException, with no inner exception or original stack trace attached.
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Exp. Trib. 14/10/2023
    Public Shared Function Campo_Add_Codigo_Producto_Productos() As Boolean
        ' The ALTER path runs only when PRODUCTOS exists without CODIGO_PRODUCTO; a table made by
        ' Tabla_Add_Productos already has it and returns here.
        If Existe_Campo("CODIGO_PRODUCTO", "PRODUCTOS") > 0 Then
            Return True
        End If
        Dim sql As String
        ' The added column is nullable and carries no key, unlike the NOT NULL primary key in
        ' Tabla_Add_Productos. The foreign key from COMPRAS_SOLICITUD_DETALLE can only reference
        ' it once a primary or unique key exists on it.
        sql = "alter table PRODUCTOS add CODIGO_PRODUCTO varchar(20)"
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            Return n <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Exp. Trib. 30/12/2023
    Public Shared Function Tabla_Add_Compras_Solicitud_Cabecera() As Boolean
        ' The later Campo_Add functions add OBS_APROBADO, FLAG_RECHAZADO and other columns that
        ' this CREATE TABLE does not include, so they must run after this one whether the table is
        ' new or old.
        If Existe_Tabla("COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If

        Dim sql As String
        ' IDSOLICITUD is a plain int key, not IDENTITY, so the code that inserts requests must
        ' supply the number. FLAG_APROBADO is NOT NULL with no default here, so every insert must
        ' give it a value. EMPRESAS, M_PERSONAS, M_ESTADOS and AUDITORIA_TABLA must exist first
        ' for the foreign keys to be created.
        sql = "CREATE TABLE [COMPRAS_SOLICITUD_CABECERA] ([IDSOLICITUD] [int] NOT NULL,[IDEMPRESA] [int] NULL,[NUMERO_SOLICITUD] [int] NULL,[IDPERSONA] [int] NULL,[FECHA_SOLICITUD] [datetime] NULL,[FECHA_ENTREGA] [datetime] NULL,[OBS] [text] NULL,[CODIGO_ESTADO] [char](2) NULL,[IDAUDITORIA] [int] NULL,[FLAG_APROBADO] [FLAG] NOT NULL,CONSTRAINT [XPKCOMPRAS_SOLICITUD_CABECERA] PRIMARY KEY CLUSTERED ( [IDSOLICITUD] ASC ) ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] ALTER TABLE [COMPRAS_SOLICITUD_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_368] FOREIGN KEY([IDEMPRESA]) REFERENCES [EMPRESAS]([IDEMPRESA]) ALTER TABLE [COMPRAS_SOLICITUD_CABECERA] CHECK CONSTRAINT [R_368] ALTER TABLE [COMPRAS_SOLICITUD_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_369] FOREIGN KEY([IDPERSONA]) REFERENCES [M_PERSONAS]([IDPERSONA]) ALTER TABLE [COMPRAS_SOLICITUD_CABECERA] CHECK CONSTRAINT [R_369] ALTER TABLE [COMPRAS_SOLICITUD_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_370] FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) ALTER TABLE [COMPRAS_SOLICITUD_CABECERA] CHECK CONSTRAINT [R_370] ALTER TABLE [COMPRAS_SOLICITUD_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_371] FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) ALTER TABLE [COMPRAS_SOLICITUD_CABECERA] CHECK CONSTRAINT [R_371]"
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            Return n <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Exp. Trib. 06/02/2024
    Public Shared Function Tabla_Add_Compras_Solicitud_Detalle() As Boolean
        If Existe_Tabla("COMPRAS_SOLICITUD_DETALLE") > 0 Then
            Return True
        End If

        Dim sql As String
        ' The composite primary key (IDSOLICITUD, CODIGO_PRODUCTO) allows one line per product per
        ' request: adding product X twice to request 5 is rejected. The foreign keys to
        ' COMPRAS_SOLICITUD_CABECERA and PRODUCTOS mean this must run after both exist, and every
        ' detail row must point at an existing request and product.
        sql = "CREATE TABLE [COMPRAS_SOLICITUD_DETALLE] ([IDSOLICITUD] [int] NOT NULL,[CODIGO_PRODUCTO] [varchar](20) NOT NULL,[DESCRIPCION_ARTICULO] [varchar](200) NULL,[MARCA] [varchar](50) NULL,[FLAG_INAFECTO] [char](1) NULL,[CANTIDAD_SOLICITADA] [decimal](18, 4) NULL,[OBS_ITEM] [text] NULL,[FLAG_RECEPCION] [FLAG] NOT NULL,[CODIGO_UNIMED] [CODIGO2] NULL,[CODIGO_PRESENTACION] [int] NULL,[PRECIO_REFERENCIAL] [numeric](18, 8) NULL,[IDPERSONA_PROVEEDOR_REF] [int] NULL,CONSTRAINT [XPKCOMPRAS_SOLICITUD_DETALLE] PRIMARY KEY NONCLUSTERED ( [IDSOLICITUD] ASC,[CODIGO_PRODUCTO] ASC ) ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] ALTER TABLE [COMPRAS_SOLICITUD_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_256] FOREIGN KEY([IDSOLICITUD]) REFERENCES [COMPRAS_SOLICITUD_CABECERA]([IDSOLICITUD]) ALTER TABLE [COMPRAS_SOLICITUD_DETALLE] CHECK CONSTRAINT [R_256] ALTER TABLE [COMPRAS_SOLICITUD_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_257] FOREIGN KEY([CODIGO_PRODUCTO]) REFERENCES [PRODUCTOS]([CODIGO_PRODUCTO]) ALTER TABLE [COMPRAS_SOLICITUD_DETALLE] CHECK CONSTRAINT [R_257] ALTER TABLE [COMPRAS_SOLICITUD_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_258] FOREIGN KEY([CODIGO_UNIMED]) REFERENCES [M_UNIDADMEDIDA]([CODIGO_UNIMED]) ALTER TABLE [COMPRAS_SOLICITUD_DETALLE] CHECK CONSTRAINT [R_258] ALTER TABLE [COMPRAS_SOLICITUD_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_361] FOREIGN KEY([CODIGO_UNIMED], [CODIGO_PRESENTACION]) REFERENCES [M_UNIDADMEDIDA_PRESENTACIONES]([CODIGO_UNIMED], [CODIGO_PRESENTACION]) ALTER TABLE [COMPRAS_SOLICITUD_DETALLE] CHECK CONSTRAINT [R_361] ALTER TABLE [COMPRAS_SOLICITUD_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_362] FOREIGN KEY([IDPERSONA_PROVEEDOR_REF]) REFERENCES [M_PERSONAS]([IDPERSONA]) ALTER TABLE [COMPRAS_SOLICITUD_DETALLE] CHECK CONSTRAINT [R_362] ALTER TABLE [COMPRAS_SOLICITUD_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_372] FOREIGN KEY([IDSOLICITUD]) REFERENCES [COMPRAS_SOLICITUD_CABECERA]([IDSOLICITUD]) ALTER TABLE [COMPRAS_SOLICITUD_DETALLE] CHECK CONSTRAINT [R_372]"
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            Return n <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Exp. Trib. 08/02/2024
    Public Shared Function Tabla_Add_Compras_Solicitud_Detalle_Distribucion() As Boolean
        ' When the table is missing, COMPRAS_SOLICITUD_DETALLE must already exist for the
        ' composite foreign key in the batch below to be created.
        If Existe_Tabla("COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION") > 0 Then
            Return True
        End If

        Dim sql As String
        ' Each distribution row is keyed by (IDSOLICITUD, SECUENCIA, CODIGO_PRODUCTO) and must
        ' match an existing detail line through the (IDSOLICITUD, CODIGO_PRODUCTO) foreign key. A
        ' detail line can therefore be split across sequences, e.g. request 5, product X at
        ' sequences 1 and 2 for two warehouses. Warehouses are referenced by the pair (IDALMACEN,
        ' IDEMPRESA), and PARTIDA and IDPROYECTO point at M_PARTIDAS and proyectos.
        sql = "CREATE TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION]( [IDSOLICITUD] [int] NOT NULL,[SECUENCIA] [int] NOT NULL,[CODIGO_PRODUCTO] [varchar](20) NOT NULL,[PARTIDA] [varchar](30) NULL,[IDALMACEN] [int] NULL,[IDEMPRESA] [int] NULL,[CANTIDAD_SOLICITADA] [decimal](18, 4) NULL,[CENTRO_COSTO] [varchar](20) NULL,[IDPROYECTO] [int] NULL,[FECHA_ENTREGA] [datetime] NULL,CONSTRAINT [XPKCOMPRAS_SOLICITUD_DETALLE_DISTRIBUCION] PRIMARY KEY CLUSTERED ( [IDSOLICITUD] ASC,[SECUENCIA] ASC,[CODIGO_PRODUCTO] ASC ) ) ON [PRIMARY] ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION]  WITH CHECK ADD  CONSTRAINT [R_364] FOREIGN KEY([PARTIDA]) REFERENCES [M_PARTIDAS]([PARTIDA]) ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION] CHECK CONSTRAINT [R_364] ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION]  WITH CHECK ADD  CONSTRAINT [R_365] FOREIGN KEY([IDALMACEN], [IDEMPRESA]) REFERENCES [ALMACENES]([IDALMACEN], [IDEMPRESA]) ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION] CHECK CONSTRAINT [R_365] ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION]  WITH CHECK ADD  CONSTRAINT [R_366] FOREIGN KEY([IDSOLICITUD], [CODIGO_PRODUCTO]) REFERENCES [COMPRAS_SOLICITUD_DETALLE]([IDSOLICITUD], [CODIGO_PRODUCTO]) ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION] CHECK CONSTRAINT [R_366] ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION]  WITH CHECK ADD  CONSTRAINT [R_367] FOREIGN KEY([IDPROYECTO]) REFERENCES [proyectos]([idproyecto]) ALTER TABLE [COMPRAS_SOLICITUD_DETALLE_DISTRIBUCION] CHECK CONSTRAINT [R_367] "

        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            Return n <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Exp. Trib. 09/02/2024
    Public Shared Function Campo_Add_Obs_Aprobado_Compras_Solicitud_Cabecera() As Boolean
        If Existe_Campo("OBS_APROBADO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If
        Dim sql As String
        ' text matches the type of OBS on the same table; the column is nullable, so existing
        ' requests read NULL.
        sql = "alter table COMPRAS_SOLICITUD_CABECERA add OBS_APROBADO text"
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            Return n <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Exp. Trib. 09/02/2024
    Public Shared Function Campo_Add_Flag_Rechazado_Compras_Solicitud_Cabecera() As Boolean
        If Existe_Campo("FLAG_RECHAZADO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If
        Dim sql As String
        ' The column is nullable and the statement lacks WITH VALUES, so SQL Server leaves
        ' existing rows NULL and applies 'N' only to later inserts that omit the column. Code
        ' reading it can therefore meet NULL on older requests and 'N' on newer ones.
        sql = "alter table COMPRAS_SOLICITUD_CABECERA add FLAG_RECHAZADO char(1) default 'N'"
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            Return n <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Exp. Trib. 09/02/2024
    Public Shared Function Campo_Add_Obs_Rechazado_Compras_Solicitud_Cabecera() As Boolean
        If Existe_Campo("OBS_RECHAZADO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If
        Dim sql As String
        sql = "alter table COMPRAS_SOLICITUD_CABECERA add OBS_RECHAZADO text"
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            Return n <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Exp. Trib. 09/02/2024
    Public Shared Function Campo_Add_Flag_Recepcionado_Compras_Solicitud_Cabecera() As Boolean
        If Existe_Campo("FLAG_RECEPCIONADO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If
        Dim sql As String
        ' Same default behaviour as FLAG_RECHAZADO: rows present before the ALTER keep NULL, and
        ' newer inserts that omit the column get 'N'.
        sql = "alter table COMPRAS_SOLICITUD_CABECERA add FLAG_RECEPCIONADO char(1) default 'N'"
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            Return n <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Exp. Trib. 09/02/2024
    Public Shared Function Campo_Add_Obs_Recepcionado_Compras_Solicitud_Cabecera() As Boolean
        If Existe_Campo("OBS_RECEPCIONADO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If
        Dim sql As String
        sql = "alter table COMPRAS_SOLICITUD_CABECERA add OBS_RECEPCIONADO text"
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            Return n <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Exp. Trib. 09/02/2024
    Public Shared Function Campo_Add_Obs_ReEnviado_Compras_Solicitud_Cabecera() As Boolean
        If Existe_Campo("OBS_REENVIADO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If
        Dim sql As String
        sql = "alter table COMPRAS_SOLICITUD_CABECERA add OBS_REENVIADO text"
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            Return n <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Exp. Trib. 09/02/2024
    Public Shared Function Campo_Add_Tipo_Persona_Compras_Solicitud_Cabecera() As Boolean
        If Existe_Campo("TIPO_PERSONA", "COMPRAS_SOLICITUD_CABECERA") > 0 Then
            Return True
        End If
        Dim sql As String
        ' TIPO_PERSONA is added as a bare int with no foreign key or default, so nothing at the
        ' database level limits its values.
        sql = "alter table COMPRAS_SOLICITUD_CABECERA add TIPO_PERSONA int"
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            Return n <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    'Exp. Trib. 09/02/2024
    Public Shared Function Campo_Add_Cantidad_Atendida_Compras_Solicitud_Detalle() As Boolean
        If Existe_Campo("CANTIDAD_ATENDIDA", "COMPRAS_SOLICITUD_DETALLE") > 0 Then
            Return True
        End If
        Dim sql As String
        ' CANTIDAD_ATENDIDA uses the same decimal(18,4) as CANTIDAD_SOLICITADA, so both hold four
        ' decimal places; existing detail lines get NULL rather than zero.
        sql = "alter table COMPRAS_SOLICITUD_DETALLE add CANTIDAD_ATENDIDA decimal(18,4)"
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            Return n <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    'Exp. Trib. 14/02/2024
    Public Shared Function Campo_Add_IdKardex_Cabecera_Kardex() As Boolean
        If Existe_Campo("IDKARDEX", "CABECERA_KARDEX") > 0 Then
            Return True
        End If
        Dim sql As String
        ' Adding an IDENTITY column makes SQL Server number every existing row from 1 in steps of
        ' 1, which is why NOT NULL works without a default. For example, a table with 3 rows gets
        ' 1, 2 and 3 in an order the server chooses. The statement fails if CABECERA_KARDEX
        ' already has an identity column.
        sql = "alter table CABECERA_KARDEX add IDKARDEX INT IDENTITY(1,1) not null "
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            Return n <> 0

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    'Exp. Trib. 14/02/2024
    Public Shared Function Campo_Add_IdKardex_detalle_Kardex() As Boolean
        ' When the column is already present the function returns before actualiza_kardex, so that
        ' call happens only on the run that adds the column.
        If Existe_Campo("IDKARDEX", "DETALLE_KARDEX") > 0 Then
            Return True
        End If
        Dim sql As String
        ' IDKARDEX here is a plain nullable int, not IDENTITY, so existing detail rows hold NULL
        ' until something writes a value.
        sql = "alter table DETALLE_KARDEX add IDKARDEX INT "
        ' Create the connection object:
        Dim s As New SqlDatabase(General.Conexion())
        Dim dbComm As System.Data.Common.DbCommand = s.GetSqlStringCommand(sql)
        Try
            dbComm.CommandTimeout = 100000000
            Dim n As Integer = s.ExecuteNonQuery(dbComm)

            ' actualiza_kardex runs only if the ALTER succeeded, since a failure jumps straight to
            ' the Catch; the row count n plays no part in the result.
            actualiza_kardex()

            Return True
        Catch ex As Exception
            ' Unlike the other functions, any failure in the ALTER or in actualiza_kardex is
            ' swallowed and reported as False, and the exception details are discarded.
            Return False
        End Try
    End Function
    'Exp. Trib. 14/02/2024
    Public Shared Function Campo_Add_IdEmpresa_Cabecera_Kardex() As Boolean

        ' Returns True without checking or changing the database, so callers always see success
        ' for this step.
        Return True
    End Function
    'Exp. Trib. 14/02/2024
    Public Shared Function Campo_Add_IdAlmacen_Cabecera_Kardex() As Boolean

        ' Like the IdEmpresa function above, this touches nothing and always reports success.
        Return True
    End Function
#End Region

End Class
