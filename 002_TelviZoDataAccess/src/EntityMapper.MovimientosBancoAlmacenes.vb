' Brings an existing SQL Server database up to the schema the program expects, with one shared
' function per change. Most functions add a missing column to the bank movement, bank transfer or
' kardex tables; others create whole tables for companies, warehouses, warehouse movement types
' and product types, widen one column, or rewrite one row of geographic data. Each function first
' asks Existe_Campo or Existe_Tabla whether there is anything to do and returns True if there is
' not. Otherwise it sends one SQL batch through a new Enterprise Library SqlDatabase built from
' General.Conexion. The table builders depend on each other through foreign keys, so M_ESTADOS and
' AUDITORIA_TABLA must exist before EMPRESAS, and EMPRESAS before ALMACENES.
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

Partial Public Class EntityMapper

#Region " ACTUALIZACION CONTABILIDAD "

    ''' <summary>
    ''' Adds the nullable int IDAUDITORIA to MOVIMIENTO_CUENTA_BANCO. Once the column exists,
    ''' Existe_Campo finds it and the function returns True without touching the schema, so repeated
    ''' calls are harmless.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Movimiento_Cuenta_Banco() As Boolean

        ' Existe_Campo's result is read as a count, and any value above zero means the column is
        ' already present.
        If Existe_Campo("IDAUDITORIA", "MOVIMIENTO_CUENTA_BANCO") > 0 Then
            Return True
        Else
            Dim Query As String = "alter table MOVIMIENTO_CUENTA_BANCO add IDAUDITORIA int"

            ' A new SqlDatabase is built on each call from General.Conexion, and none of these
            ' functions keeps a connection or command between calls.
            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                ' CommandTimeout is in seconds, so 100000000 allows roughly 3.17 years (100000000
                ' / 31536000). In practice this lets a slow schema change on a large table finish
                ' instead of stopping at the 30-second ADO.NET default.
                cmd.CommandTimeout = 100000000
                ' For DDL such as ALTER TABLE, ExecuteNonQuery returns -1, and -1 <> 0, so a
                ' successful change reports True. A failure does not come back as False; it
                ' arrives through the Catch.
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                ' The new Exception carries only the message text, so callers do not see the
                ' SqlException type, its error number or the original stack trace.
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' Follows the same check-then-alter pattern for IDPERSONA on MOVIMIENTO_CUENTA_BANCO_DETALLE.
    ''' Because the column is nullable, existing detail rows read NULL until something writes them.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Movimiento_Cuenta_Banco_Detalle() As Boolean

        If Existe_Campo("IDPERSONA", "MOVIMIENTO_CUENTA_BANCO_DETALLE") > 0 Then
            Return True
        Else
            Dim Query As String = "alter table MOVIMIENTO_CUENTA_BANCO_DETALLE add IDPERSONA int"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA next to IDPERSONA on the same detail table. The two columns come from
    ''' separate functions, so one can exist without the other if only one of them has been called.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Movimiento_Cuenta_Banco_Detalle() As Boolean

        If Existe_Campo("TIPO_PERSONA", "MOVIMIENTO_CUENTA_BANCO_DETALLE") > 0 Then
            Return True
        Else
            Dim Query As String = "alter table MOVIMIENTO_CUENTA_BANCO_DETALLE add TIPO_PERSONA int"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' CODIGO_CONCEPTO is a plain nullable int with no foreign key, so the database does not check
    ''' its values against any other table.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Concepto_Movimiento_Cuenta_Banco_Detalle() As Boolean

        If Existe_Campo("CODIGO_CONCEPTO", "MOVIMIENTO_CUENTA_BANCO_DETALLE") > 0 Then
            Return True
        Else
            Dim Query As String = "alter table MOVIMIENTO_CUENTA_BANCO_DETALLE add CODIGO_CONCEPTO int"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    Public Shared Function Campo_Add_Partida_Movimiento_Cuenta_Banco_Detalle() As Boolean

        ' Only the column's name is checked, not its type. A PARTIDA column that already exists
        ' with another definition is accepted as it stands.
        If Existe_Campo("PARTIDA", "MOVIMIENTO_CUENTA_BANCO_DETALLE") > 0 Then
            Return True
        Else
            ' PARTIDA is the only text column this group adds to the detail table. With default
            ' ANSI_WARNINGS, an insert longer than 30 characters is rejected rather than cut
            ' short.
            Dim Query As String = "alter table MOVIMIENTO_CUENTA_BANCO_DETALLE add PARTIDA varchar(30)"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' IDPROYECTO goes on the header table MOVIMIENTO_CUENTA_BANCO, not on its detail table, unlike
    ''' the person and concept columns above.
    ''' </summary>
    Public Shared Function Campo_Add_IdProyecto_Movimiento_Cuenta_Banco() As Boolean

        If Existe_Campo("IDPROYECTO", "MOVIMIENTO_CUENTA_BANCO") > 0 Then
            Return True
        Else
            Dim Query As String = "alter table MOVIMIENTO_CUENTA_BANCO add IDPROYECTO int"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' TRANSFERENCIA_BANCO receives IDPERSONA, TIPO_PERSONA and IDAUDITORIA through three separate
    ''' functions. Each checks only its own column, so running them in any order gives the same
    ''' final schema.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Transferencia_Banco() As Boolean

        If Existe_Campo("IDPERSONA", "TRANSFERENCIA_BANCO") > 0 Then
            Return True
        Else
            Dim Query As String = "alter table TRANSFERENCIA_BANCO add IDPERSONA int"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    Public Shared Function Campo_Add_Tipo_Persona_Transferencia_Banco() As Boolean

        If Existe_Campo("TIPO_PERSONA", "TRANSFERENCIA_BANCO") > 0 Then
            Return True
        Else
            Dim Query As String = "alter table TRANSFERENCIA_BANCO add TIPO_PERSONA int"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    Public Shared Function Campo_Add_IdAuditoria_Transferencia_Banco() As Boolean

        If Existe_Campo("IDAUDITORIA", "TRANSFERENCIA_BANCO") > 0 Then
            Return True
        Else
            Dim Query As String = "alter table TRANSFERENCIA_BANCO add IDAUDITORIA int"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' decimal(12,2) keeps 12 digits with 2 after the point, so the largest value is 9999999999.99.
    ''' A quantity such as 12.345 is rounded to 12.35 when stored.
    ''' </summary>
    Public Shared Function Campo_Add_Cantidad_Atendida_Requerimiento_Detallle_Kardex() As Boolean

        If Existe_Campo("CANTIDAD_ATENDIDA_REQUERIMIENTO", "DETALLE_KARDEX") > 0 Then
            Return True
        Else
            Dim Query As String = "alter table DETALLE_KARDEX add CANTIDAD_ATENDIDA_REQUERIMIENTO decimal(12,2)"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' IDREQUERIMIENTO is added without a foreign key, so DETALLE_KARDEX rows can hold ids that
    ''' match no requirement row.
    ''' </summary>
    Public Shared Function Campo_Add_IdRequerimiento_Detallle_Kardex() As Boolean

        If Existe_Campo("IDREQUERIMIENTO", "DETALLE_KARDEX") > 0 Then
            Return True
        Else
            Dim Query As String = "alter table DETALLE_KARDEX add IDREQUERIMIENTO int"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' The guard is the reverse of the Campo_Add functions. When programa is absent there is
    ''' nothing to widen and True comes back at once. When it exists, the ALTER COLUMN runs on every
    ''' call, because the current length is never read.
    ''' </summary>
    Public Shared Function Campo_Update_Programa_Erp_Programas() As Boolean

        If Existe_Campo("programa", "erp_programas") = 0 Then
            Return True
        Else
            Dim Query As String = "alter table erp_programas alter column programa varchar(150)"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000
                ' The -1 DDL result gives True whenever the statement succeeds, including when
                ' programa was already varchar(150).
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    Public Shared Function Campo_Add_Flag_Recepcionado_Cabecera_Kardex() As Boolean

        ' Only the column name is checked, so a FLAG_RECEPCIONADO created earlier without a
        ' default keeps that definition.
        If Existe_Campo("FLAG_RECEPCIONADO", "CABECERA_KARDEX") > 0 Then
            Return True
        Else
            ' There is no WITH VALUES clause, so existing CABECERA_KARDEX rows keep NULL in the
            ' new column. Only later inserts that leave it out receive 'N', and SQL Server gives
            ' the default constraint a generated name.
            Dim Query As String = "alter table CABECERA_KARDEX add FLAG_RECEPCIONADO char(1) default 'N'"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    Public Shared Function Campo_Add_Obs_Recepcionado_Cabecera_Kardex() As Boolean

        If Existe_Campo("OBS_RECEPCIONADO", "CABECERA_KARDEX") > 0 Then
            Return True
        Else
            ' text is a legacy large-object type: it cannot be compared with = or used in ORDER BY
            ' or GROUP BY, so queries on OBS_RECEPCIONADO must use LIKE or a conversion.
            Dim Query As String = "alter table CABECERA_KARDEX add OBS_RECEPCIONADO text"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    Public Shared Function Registro_Update_M_Ubicacion_Geografica_3() As Boolean

        ' The guard checks only that the table exists, not whether capital already holds the
        ' target value. A database without M_UBICACION_GEOGRAFICA counts as success.
        If Existe_Tabla("M_UBICACION_GEOGRAFICA") = 0 Then
            Return True
        Else
            ' codigo_ubigeo is compared with a quoted string literal, so the match depends on how
            ' the column stores that value, not on a numeric comparison.
            Dim Query As String = "UPDATE m_ubicacion_geografica SET capital='SAN BORJA' WHERE codigo_ubigeo='1659'"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000

                ' Here the result is a row count rather than the DDL -1: one matching row gives 1
                ' and True, while no match gives 0 and False without any exception.
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    Public Shared Function Registro_Update_M_Ubicacion_Geografica_4() As Boolean

        If Existe_Tabla("M_UBICACION_GEOGRAFICA") = 0 Then
            Return True
        Else
            ' Same behaviour as Registro_Update_M_Ubicacion_Geografica_3: repeated on every call, and False when no row has
            ' codigo_ubigeo '1660'.
            Dim Query As String = "UPDATE m_ubicacion_geografica SET capital='SAN ISIDRO' WHERE codigo_ubigeo='1660'"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000

                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception

                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

    ''' <summary>
    ''' CREATE TABLE and the following ALTER TABLE statements are sent as one batch separated only
    ''' by spaces. SQL Server accepts this because no GO separator appears.
    ''' </summary>
    Public Shared Function Tabla_Add_Empresas() As Boolean

        If Existe_Tabla("EMPRESAS") > 0 Then
            Return True
        Else
            ' IDEMPRESA is NOT NULL without IDENTITY, so callers must supply their own ids.
            ' Constraint R_214 points to M_ESTADOS and R_215 to AUDITORIA_TABLA, and both tables
            ' must exist before this batch runs. WITH CHECK validates existing rows, which is
            ' trivially true for a new table, and CHECK CONSTRAINT leaves each key enabled.
            Dim Query As String = "CREATE TABLE [EMPRESAS](" & _
                                  " [IDEMPRESA] [int] NOT NULL," & _
                                  "[EMPRESA] [varchar](100) NULL," & _
                                  "[ABREVIADO] [varchar](50) NULL," & _
                                  "[RUC] [varchar](15) NULL," & _
                                  "[DIRECCION] [varchar](200) NULL," & _
                                  "[TELEFONO] [varchar](80) NULL," & _
                                  "[CABECERA_REPORTE] [varchar](100) NULL," & _
                                  "[CODIGO_POSTAL] [char](6) NULL," & _
                                  "[CODIGO_ESTADO] [char](2) NULL," & _
                                  "[IDAUDITORIA] [int] NULL," & _
                                  "[FLAG_DEFAULT] [char](1) NULL," & _
                               "CONSTRAINT [XPKEMPRESAS] PRIMARY KEY NONCLUSTERED " & _
                                "( [IDEMPRESA] Asc ) " & _
                              ") ON [PRIMARY] " & _
                              "ALTER TABLE [EMPRESAS]  WITH CHECK ADD  CONSTRAINT [R_214] " & _
                              "FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " & _
                              "ALTER TABLE [EMPRESAS] CHECK CONSTRAINT [R_214] " & _
                              "ALTER TABLE [EMPRESAS]  WITH CHECK ADD  CONSTRAINT [R_215] " & _
                              "FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
                              "ALTER TABLE [EMPRESAS] CHECK CONSTRAINT [R_215] " & _
                              "ALTER TABLE [EMPRESAS] ADD  DEFAULT ('N') FOR [FLAG_DEFAULT]"
            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000

                ' The whole batch is DDL, so success returns -1 and therefore True, while any
                ' failing statement raises through the Catch.
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' R_220 references EMPRESAS(IDEMPRESA), so Tabla_Add_Empresas has to have run successfully
    ''' before this function.
    ''' </summary>
    Public Shared Function Tabla_Add_Almacenes() As Boolean

        If Existe_Tabla("ALMACENES") > 0 Then
            Return True
        Else
            ' [FLAG] is not a built-in SQL Server type, so an alias type of that name must already
            ' exist in the database or the CREATE TABLE fails.
            Dim Query As String = "CREATE TABLE [ALMACENES](" & _
                                  " [IDALMACEN] [int] NOT NULL," & _
                                  "[IDEMPRESA] [int] NOT NULL," & _
                                  "[ALMACEN] [varchar](100) NULL," & _
                                  "[ABREVIADO] [varchar](50) NULL," & _
                                  "[NUM_INGRESO] [int] NULL," & _
                                  "[NUM_SALIDA] [int] NULL," & _
                                  "[DIRECCION] [varchar](100) NULL," & _
                                  "[FLAG_POS] [FLAG] NULL," & _
                                  "[FLAG_BLOQUEO] [FLAG] NULL," & _
                                  " [FLAG_CERO] [FLAG] NULL," & _
                                  "[FLAG_REMOTO] [char](1) NULL," & _
                                  "[FLAG_NOREPORTES] [char](1) NULL," & _
                                  "[FLAG_AJUSTE] [char](1) NULL," & _
                                  "[FLAG_NOSTOCK] [char](1) NULL," & _
                                  "[FLAG_SURTIDO] [char](1) NULL," & _
                                  "[CODIGO_ESTADO] [char](2) NULL," & _
                                  "[IDAUDITORIA] [int] NULL," & _
                               "CONSTRAINT [XPKALMACENES] PRIMARY KEY NONCLUSTERED " & _
                                "( [IDALMACEN] ASC,[IDEMPRESA] Asc ) " & _
                              ") ON [PRIMARY] " & _
                              "ALTER TABLE [ALMACENES]  WITH CHECK ADD  CONSTRAINT [R_220] " & _
                              "FOREIGN KEY([IDEMPRESA]) REFERENCES [EMPRESAS]([IDEMPRESA]) " & _
                              "ALTER TABLE [ALMACENES] CHECK CONSTRAINT [R_220] " & _
                              "ALTER TABLE [ALMACENES]  WITH CHECK ADD  CONSTRAINT [R_221] " & _
                              "FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " & _
                              "ALTER TABLE [ALMACENES] CHECK CONSTRAINT [R_221] " & _
                              "ALTER TABLE [ALMACENES]  WITH CHECK ADD  CONSTRAINT [R_222] " & _
                              "FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
                              "ALTER TABLE [ALMACENES] CHECK CONSTRAINT [R_222]"
            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000

                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' Unlike ALMACENES, this table has no IDEMPRESA column and no foreign key to EMPRESAS, so it
    ''' depends only on M_ESTADOS and AUDITORIA_TABLA.
    ''' </summary>
    Public Shared Function Tabla_Add_Almacenes_Movimientos() As Boolean

        If Existe_Tabla("ALMACENES_MOVIMIENTOS") > 0 Then
            Return True
        Else
            ' FLAG_AUXILIAR, FLAG_VALORIZAR and FLAG_DOCREF are declared NOT NULL and get no
            ' default in this batch. IDMOVIMIENTO_INVERSO is a plain int with no constraint, and
            ' ENTRADA_SALIDA receives 'E' when an insert leaves it out.
            Dim Query As String = "CREATE TABLE [ALMACENES_MOVIMIENTOS](" & _
                                  " [IDMOVIMIENTO] [int] NOT NULL," & _
                                  "[MOVIMIENTO_ALMACEN] [varchar](100) NULL," & _
                                  "[ABREVIADO] [varchar](50) NULL," & _
                                  "[ENTRADA_SALIDA] [char](1) NULL," & _
                                  "[IDMOVIMIENTO_INVERSO] [int] NULL," & _
                                  "[FLAG_AUXILIAR] [FLAG] NOT NULL," & _
                                  "[TIPO_PERSONA] [int] NULL," & _
                                  "[FLAG_VALORIZAR] [FLAG] NOT NULL," & _
                                  "[FLAG_DOCREF] [FLAG] NOT NULL," & _
                                  "[FLAG_TRANSFERENCIA] [FLAG] NULL," & _
                                  "[FLAG_CONVERSION] [FLAG] NULL," & _
                                  "[FLAG_CERO] [FLAG] NULL," & _
                                  "[FLAG_SUCURSAL] [char](1) NULL," & _
                                  "[FLAG_AUTOMATICO] [char](1) NULL," & _
                                  "[FLAG_INVERSO_SUCURSAL] [char](1) NULL," & _
                                  "[FLAG_EMPRESA_REFERENCIA] [char](1) NULL," & _
                                  "[FLAG_AJUSTE] [char](1) NULL," & _
                                  "[FLAG_TRANSFORMACIONES] [char](1) NULL," & _
                                  "[CODIGO_ESTADO] [char](2) NULL," & _
                                  "[IDAUDITORIA] [int] NULL," & _
                               "CONSTRAINT [XPKALMACENES_MOVIMIENTOS] PRIMARY KEY NONCLUSTERED " & _
                                "( [IDMOVIMIENTO] Asc ) " & _
                              ") ON [PRIMARY] " & _
                              "ALTER TABLE [ALMACENES_MOVIMIENTOS]  WITH CHECK ADD  CONSTRAINT [R_224] " & _
                              "FOREIGN KEY([CODIGO_ESTADO]) REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " & _
                              "ALTER TABLE [ALMACENES_MOVIMIENTOS] CHECK CONSTRAINT [R_224] " & _
                              "ALTER TABLE [ALMACENES_MOVIMIENTOS]  WITH CHECK ADD  CONSTRAINT [R_225] " & _
                              "FOREIGN KEY([IDAUDITORIA]) REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
                              "ALTER TABLE [ALMACENES_MOVIMIENTOS] CHECK CONSTRAINT [R_225] " & _
                              "ALTER TABLE [ALMACENES_MOVIMIENTOS] ADD  DEFAULT ('E') FOR [ENTRADA_SALIDA]"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000

                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If

    End Function

    ''' <summary>
    ''' This table has no foreign keys, so it can be created before or after the other tables here.
    ''' </summary>
    Public Shared Function Tabla_Add_M_Tipo_Producto() As Boolean

        If Existe_Tabla("M_TIPO_PRODUCTO") > 0 Then
            Return True
        Else
            ' PRIMARY KEY CLUSTERED is given no name, so SQL Server generates one, unlike the XPK
            ' names used in the other tables. Both flag columns default to 'N'.
            Dim Query As String = "CREATE TABLE [M_TIPO_PRODUCTO](" & _
                                  " [TIPO_PRODUCTO] [int] NOT NULL," & _
                                  "[DESCRIPCION] [varchar](100) NULL," & _
                                  "[FLAG_REQUIERE_PROVEEDOR] [char](1) NULL," & _
                                  "[CODIGO_ESTADO] [char](2) NULL," & _
                                  "[FLAG_PREDETERMINADO] [char](1) NULL," & _
                                  "[ABREVIADO] [varchar](20) NULL," & _
                                  "PRIMARY KEY CLUSTERED " & _
                              "( [TIPO_PRODUCTO] Asc ) " & _
                              ") ON [PRIMARY] " & _
                              "ALTER TABLE [M_TIPO_PRODUCTO] ADD  DEFAULT ('N') FOR [FLAG_REQUIERE_PROVEEDOR] " & _
                              "ALTER TABLE [M_TIPO_PRODUCTO] ADD  DEFAULT ('N') FOR [FLAG_PREDETERMINADO]"

            Dim db As New SqlDatabase(General.Conexion)
            Dim cmd As DbCommand = db.GetSqlStringCommand(Query)

            Try
                cmd.CommandTimeout = 100000000

                ' Success returns the DDL -1 and therefore True.
                Return (db.ExecuteNonQuery(cmd) <> 0)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If

    End Function

#End Region

End Class
