' Brings an existing SQL Server database up to the schema needed for templates and financing. Each
' shared function checks the catalog through Existe_Campo or Existe_Tabla and, only when the
' column or table is absent, sends one DDL batch over a new SqlDatabase built from the connection
' string in General.Conexion. Every function returns True both when the object already exists and
' when the statement runs, and turns any error into a plain Exception carrying only the message.
' The financing tables must be created header first, because the instalment and detail tables
' declare foreign keys to FINANCIAMIENTO_CABECERA.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities


Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Adds a nullable int IDLIQUIDACION to DETALLE_CHEQUERA_ITEM, and rows already in the table
    ''' get NULL because no default is given. The check-then-alter pattern makes repeated calls
    ''' harmless: a second run finds the column and returns True without touching the table.
    ''' </summary>
    Public Shared Function Campo_Add_IdLiquidacion_Detalle_Chequera_Item() As Boolean

        ' Existe_Campo takes the column name first and the table name second, and any positive
        ' result counts as present.
        If Existe_Campo("IDLIQUIDACION", "DETALLE_CHEQUERA_ITEM") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        Dim strSQL = "alter table DETALLE_CHEQUERA_ITEM add IDLIQUIDACION int"
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            ' CommandTimeout is measured in seconds, so this value lets a long schema change on a
            ' big table finish instead of being cut off by the client.
            sqlcmd.CommandTimeout = 100000000
            ' ExecuteNonQuery returns an Integer, and DDL statements report -1 rather than a row
            ' count. VB converts any nonzero Integer to True, so a successful ALTER yields True,
            ' while a result of 0 would become False.
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            ' Rethrowing a new Exception keeps only the message, so callers cannot catch
            ' SqlException or read its error number from here, and the original stack trace is not
            ' attached.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds IDPERSONA to LIQUIDACIONES_CABECERA as a bare int with no foreign key. The database
    ''' therefore does not check it against M_PERSONAS, the way the financing tables below do for
    ''' their IDPERSONA.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Liquidaciones_Cabecera() As Boolean

        If Existe_Campo("IDPERSONA", "LIQUIDACIONES_CABECERA") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        Dim strSQL = "alter table LIQUIDACIONES_CABECERA add IDPERSONA int"
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Works independently of the IDPERSONA call above, since each call checks only its own column.
    ''' After a partial run either column can exist without the other, and calling both again adds
    ''' only what is missing.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Liquidaciones_Cabecera() As Boolean

        If Existe_Campo("TIPO_PERSONA", "LIQUIDACIONES_CABECERA") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        Dim strSQL = "alter table LIQUIDACIONES_CABECERA add TIPO_PERSONA int"
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' GLOSA here uses the text type, which holds long strings but cannot be compared with = or
    ''' used in ORDER BY in SQL Server. The financing tables declare their GLOSA columns as
    ''' varchar(150) instead.
    ''' </summary>
    Public Shared Function Campo_Add_GLosa_Detalle_Documento() As Boolean

        If Existe_Campo("GLOSA", "DETALLE_DOCUMENTO") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        Dim strSQL = "alter table DETALLE_DOCUMENTO add GLOSA text"
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds a one-character flag with no default, so rows that existed before the ALTER read NULL.
    ''' Code that reads this column must handle NULL as well as the values it stores.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Afecta_Inventario_Cabecera_Documento() As Boolean

        If Existe_Campo("FLAG_AFECTA_INVENTARIO", "CABECERA_DOCUMENTO") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        Dim strSQL = "alter table CABECERA_DOCUMENTO add FLAG_AFECTA_INVENTARIO char(1)"
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_IdAlmacen_Cabecera_Documento() As Boolean

        If Existe_Campo("IDALMACEN", "CABECERA_DOCUMENTO") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        ' IDALMACEN arrives as an unconstrained nullable int, so any integer is accepted until the
        ' application fills it.
        Dim strSQL = "alter table CABECERA_DOCUMENTO add IDALMACEN int"
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Has the same nullable char(1) shape as FLAG_AFECTA_INVENTARIO on the same table. Each column
    ''' is checked and added separately, so these two calls can run in either order.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Igv_Diferido_Cabecera_Documento() As Boolean

        If Existe_Campo("FLAG_IGV_DIFERIDO", "CABECERA_DOCUMENTO") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        Dim strSQL = "alter table CABECERA_DOCUMENTO add FLAG_IGV_DIFERIDO char(1)"
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates PLANTILLAS and links IDAUDITORIA and CODIGO_ESTADO to AUDITORIA_TABLA and M_ESTADOS,
    ''' so both of those tables must exist before this runs. The CREATE and the constraint
    ''' statements go as one batch with no transaction, so the table can remain if a constraint
    ''' fails. A later call then sees the table through Existe_Tabla and returns True without
    ''' retrying the constraints.
    ''' </summary>
    Public Shared Function Tabla_Add_Plantillas() As Boolean
        If Existe_Tabla("PLANTILLAS") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        ' IDPLANTILLA has no IDENTITY, so inserts must supply the key. TEXTIMAGE_ON [PRIMARY]
        ' places the large-object storage of the text column ARCHIVO on the PRIMARY filegroup.
        ' Each foreign key is added WITH CHECK and then enabled with CHECK CONSTRAINT, and on a
        ' brand-new empty table the check finds nothing to reject.
        Dim strSQL = "CREATE TABLE [PLANTILLAS]( " & _
                         "[IDPLANTILLA] [int] NOT NULL," & _
                         "[IDTIPO] [int] NULL," & _
                         "[PLANTILLA] [varchar](100) NULL," & _
                         "[ARCHIVO] [text] NULL," & _
                         "[CODIGO_ESTADO] [char](2) NULL," & _
                         "[IDAUDITORIA] [int] NULL," & _
                         "[FLAG_PREDETERMINADO] [char](1) NULL," & _
                         "CONSTRAINT [PK_PLANTILLAS] PRIMARY KEY CLUSTERED " & _
                         "( " & _
                             "[IDPLANTILLA] ASC " & _
                         ") " & _
                         ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] " & _
                         "ALTER TABLE [PLANTILLAS]  WITH CHECK ADD  CONSTRAINT [FK_PLANTILLAS_AUDITORIA_TABLA] FOREIGN KEY([IDAUDITORIA]) " & _
                        "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
                        "ALTER TABLE [PLANTILLAS] CHECK CONSTRAINT [FK_PLANTILLAS_AUDITORIA_TABLA] " & _
                        "ALTER TABLE [PLANTILLAS]  WITH CHECK ADD  CONSTRAINT [FK_PLANTILLAS_M_ESTADOS] FOREIGN KEY([CODIGO_ESTADO]) " & _
                        "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " & _
                        "ALTER TABLE [PLANTILLAS] CHECK CONSTRAINT [FK_PLANTILLAS_M_ESTADOS]"

        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_Tipo_Cuenta_M_Personas_Cuenta_Banco() As Boolean

        If Existe_Campo("TIPO_CUENTA", "M_PERSONAS_CUENTA_BANCO") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        ' TIPO_CUENTA is a nullable single character with no default, so existing bank-account
        ' rows read NULL until updated.
        Dim strSQL = "alter table M_PERSONAS_CUENTA_BANCO add TIPO_CUENTA char(1)"
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' IDPLANTILLA on M_CAJABANCO is a plain int with no foreign key to PLANTILLAS. This call
    ''' therefore does not depend on Tabla_Add_Plantillas having run first, and the database accepts
    ''' ids that are not in PLANTILLAS.
    ''' </summary>
    Public Shared Function Campo_Add_IdPlantilla_M_CajaBanco() As Boolean

        If Existe_Campo("IDPLANTILLA", "M_CAJABANCO") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        Dim strSQL = "alter table M_CAJABANCO add IDPLANTILLA int"
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_Secuencia_Cabecera_Provision() As Boolean

        If Existe_Campo("SECUENCIA", "CABECERA_PROVISION") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        ' SECUENCIA is added as a nullable int, and the database does not enforce uniqueness on
        ' it.
        Dim strSQL = "alter table CABECERA_PROVISION add SECUENCIA int"
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_Cheque_Cabecera_Provision() As Boolean

        If Existe_Campo("CHEQUE", "CABECERA_PROVISION") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        ' CHEQUE is stored as int, so a cheque number with leading zeros is not preserved: 000123
        ' would be kept as 123.
        Dim strSQL = "alter table CABECERA_PROVISION add CHEQUE int"
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' The default 'N' applies only to rows inserted later without a value. Because the column is
    ''' nullable and the ALTER has no WITH VALUES, rows already in EMPRESAS keep NULL. For example,
    ''' an existing company reads NULL, while a new insert that omits the column reads 'N'.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Agente_Retencion_Empresas() As Boolean

        If Existe_Campo("FLAG_AGENTE_RETENCION", "EMPRESAS") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        Dim strSQL = "alter table EMPRESAS add FLAG_AGENTE_RETENCION char(1) default 'N'"
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Campo_Add_Flag_Fondo_Garantia_Detalle_Chequera_Item() As Boolean

        If Existe_Campo("FLAG_FONDO_GARANTIA", "DETALLE_CHEQUERA_ITEM") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        ' The default here behaves the same as for FLAG_AGENTE_RETENCION. SQL Server generates the
        ' name of the default constraint, so dropping this column later first requires dropping
        ' that generated constraint.
        Dim strSQL = "alter table DETALLE_CHEQUERA_ITEM add FLAG_FONDO_GARANTIA char(1) default 'N'"
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the financing header keyed by IDFINANCIAMIENTO, with eight foreign keys to EMPRESAS,
    ''' M_TIPO_PERSONA, proyectos, M_MONEDA, M_PERSONAS, M_ESTADOS, AUDITORIA_TABLA and
    ''' CABECERA_VOUCHER. Each referenced table must already exist for its constraint to be created.
    ''' </summary>
    Public Shared Function Tabla_Add_Financiamiento_Cabecera() As Boolean
        If Existe_Tabla("FINANCIAMIENTO_CABECERA") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        ' CODIGO_MONEDA uses CODIGO2, which is not a built-in SQL Server type, so that alias type
        ' must already be defined in the database. TIPO_CAMBIO as decimal(12,5) keeps five
        ' decimals, as in 3.72150, while TOTAL and RETENCION keep two.
        Dim strSQL = "CREATE TABLE [FINANCIAMIENTO_CABECERA]( " & _
                        "[IDFINANCIAMIENTO] [int] NOT NULL," & _
                        "[CODIGO_MONEDA] [CODIGO2] NULL," & _
                        "[FECHA] [datetime] NULL," & _
                        "[IDPERSONA] [int] NULL," & _
                        "[GLOSA] [varchar](150) NULL," & _
                        "[CODIGO_ESTADO] [char](2) NULL," & _
                        "[IDAUDITORIA] [int] NULL," & _
                        "[TIPO_CAMBIO] [decimal](12, 5) NULL," & _
                        "[IDVOUCHER] [int] NULL," & _
                        "[IDEMPRESA] [int] NULL," & _
                        "[TIPO_PERSONA] [int] NULL," & _
                        "[IDPROYECTO] [int] NULL," & _
                        "[TOTAL] [decimal](18, 2) NULL," & _
                        "[RETENCION] [decimal](18, 2) NULL," & _
                        "[FLAG_RETENCION] [char](1) NULL," & _
                    "CONSTRAINT [XPKFINANCIAMIENTO_CABECERA] PRIMARY KEY CLUSTERED " & _
                    "( " & _
                        "[IDFINANCIAMIENTO] ASC " & _
                    ") " & _
                    ") ON [PRIMARY] " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [FK_FINANCIAMIENTO_CABECERA_EMPRESAS] FOREIGN KEY([IDEMPRESA]) " & _
                    "REFERENCES [EMPRESAS]([IDEMPRESA]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [FK_FINANCIAMIENTO_CABECERA_EMPRESAS] " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [FK_FINANCIAMIENTO_CABECERA_M_TIPO_PERSONA] FOREIGN KEY([TIPO_PERSONA]) " & _
                    "REFERENCES [M_TIPO_PERSONA]([TIPO_PERSONA]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [FK_FINANCIAMIENTO_CABECERA_M_TIPO_PERSONA] " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [FK_FINANCIAMIENTO_CABECERA_proyectos] FOREIGN KEY([IDPROYECTO]) " & _
                    "REFERENCES [proyectos]([idproyecto]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [FK_FINANCIAMIENTO_CABECERA_proyectos] " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_470] FOREIGN KEY([CODIGO_MONEDA]) " & _
                    "REFERENCES [M_MONEDA]([codigo_moneda]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [R_470] " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_471] FOREIGN KEY([IDPERSONA]) " & _
                    "REFERENCES [M_PERSONAS]([IDPERSONA]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [R_471] " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_478] FOREIGN KEY([CODIGO_ESTADO]) " & _
                    "REFERENCES [M_ESTADOS]([CODIGO_ESTADO]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [R_478] " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_479] FOREIGN KEY([IDAUDITORIA]) " & _
                    "REFERENCES [AUDITORIA_TABLA]([IDAUDITORIA]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [R_479] " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA]  WITH CHECK ADD  CONSTRAINT [R_485] FOREIGN KEY([IDVOUCHER]) " & _
                    "REFERENCES [CABECERA_VOUCHER]([IDVOUCHER]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_CABECERA] CHECK CONSTRAINT [R_485]"


        ' The connection and command are built on every call and nothing is cached between these
        ' functions. The Enterprise Library database object opens and closes its own connection
        ' around ExecuteNonQuery.
        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the instalment table, whose clustered key is the pair IDFINANCIAMIENTO and CUOTA.
    ''' Instalment numbers are therefore unique within one financing: rows (7,1) and (7,2) can
    ''' coexist, but a second (7,2) is rejected. R_472 needs FINANCIAMIENTO_CABECERA and R_477 needs
    ''' CABECERA_PROVISION.
    ''' </summary>
    Public Shared Function Tabla_Add_Financiamiento_Cuotas() As Boolean
        If Existe_Tabla("FINANCIAMIENTO_CUOTAS") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        ' IMPORTE is decimal(12,2), leaving ten digits before the point, so the largest storable
        ' amount is 9999999999.99. DOCUMENTO holds up to 20 characters, narrower than the 30
        ' allowed in FINANCIAMIENTO_DETALLE.
        Dim strSQL = "CREATE TABLE [FINANCIAMIENTO_CUOTAS]( " & _
                        "[IDFINANCIAMIENTO] [int] NOT NULL," & _
                        "[CUOTA] [int] NOT NULL," & _
                        "[FECHA_EMISION] [datetime] NULL," & _
                        "[FECHA_VENCE] [datetime] NULL," & _
                        "[DOCUMENTO] [varchar](20) NULL," & _
                        "[IMPORTE] [decimal](12, 2) NULL," & _
                        "[IDPROVISION] [int] NULL," & _
                    "CONSTRAINT [XPKFINANCIAMIENTO_CUOTAS] PRIMARY KEY CLUSTERED " & _
                    "( " & _
                        "[IDFINANCIAMIENTO] ASC," & _
                        "[CUOTA] ASC " & _
                    ") " & _
                    ") ON [PRIMARY] " & _
                    "ALTER TABLE [FINANCIAMIENTO_CUOTAS]  WITH CHECK ADD  CONSTRAINT [R_472] FOREIGN KEY([IDFINANCIAMIENTO]) " & _
                    "REFERENCES [FINANCIAMIENTO_CABECERA]([IDFINANCIAMIENTO]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_CUOTAS] CHECK CONSTRAINT [R_472] " & _
                    "ALTER TABLE [FINANCIAMIENTO_CUOTAS]  WITH CHECK ADD  CONSTRAINT [R_477] FOREIGN KEY([IDPROVISION]) " & _
                    "REFERENCES [CABECERA_PROVISION]([IDPROVISION]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_CUOTAS] CHECK CONSTRAINT [R_477]"


        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates the detail lines of a financing, keyed by IDFINANCIAMIENTO plus SECUENCIA, with nine
    ''' foreign keys. These include R_473 to FINANCIAMIENTO_CABECERA, R_474 to CABECERA_PROVISION
    ''' and R_475 to CABECERA_DOCUMENTO, so those tables, along with CONCEPTO_CONTABLE, M_PARTIDAS,
    ''' M_TIPO_PERSONA, DOCUMENTOS, M_MONEDA and M_PERSONAS, must exist first.
    ''' </summary>
    Public Shared Function Tabla_Add_Financiamiento_Detalle() As Boolean
        If Existe_Tabla("FINANCIAMIENTO_DETALLE") > 0 Then Return True

        Dim sqlcmd As System.Data.Common.DbCommand
        Dim database As SqlDatabase
        ' SECUENCIA is NOT NULL because it is part of the key. IDPROVISION and IDTRANSACCION are
        ' both nullable, and each is checked against its own parent table only when filled.
        ' CODIGO_DOCUMENTO uses the alias type CODIGO3 and CODIGO_MONEDA uses CODIGO2, so both
        ' types must exist. The amounts are split into _SOLES and _DOLARES pairs at decimal(18,2),
        ' while IMPORTE stays at decimal(12,2).
        Dim strSQL = "CREATE TABLE [FINANCIAMIENTO_DETALLE]( " & _
                        "[IDFINANCIAMIENTO] [int] NOT NULL," & _
                        "[IDPROVISION] [int] NULL," & _
                        "[IDTRANSACCION] [int] NULL," & _
                        "[IMPORTE] [decimal](12, 2) NULL," & _
                        "[TIPO_CAMBIO] [decimal](12, 5) NULL," & _
                        "[SECUENCIA] [int] NOT NULL," & _
                        "[CODIGO_DOCUMENTO] [CODIGO3] NULL," & _
                        "[TOTAL_SOLES] [decimal](18, 2) NULL," & _
                        "[TOTAL_DOLARES] [decimal](18, 2) NULL," & _
                        "[RETENCION_SOLES] [decimal](18, 2) NULL," & _
                        "[RETENCION_DOLARES] [decimal](18, 2) NULL," & _
                        "[DH] [char](1) NULL," & _
                        "[FECHA_EMISION] [datetime] NULL," & _
                        "[CUENTA] [varchar](20) NULL," & _
                        "[CENTRO_COSTO] [varchar](6) NULL," & _
                        "[GLOSA] [varchar](150) NULL," & _
                        "[DOCUMENTO] [varchar](30) NULL," & _
                        "[CODIGO_MONEDA] [CODIGO2] NULL," & _
                        "[IDPERSONA] [int] NULL," & _
                        "[ANALITICO] [varchar](30) NULL," & _
                        "[TIPO_PERSONA] [int] NULL," & _
                        "[PARTIDA] [varchar](30) NULL," & _
                        "[CODIGO_CONCEPTO] [int] NULL," & _
                        "[NO_REGISTRADO] [char](1) NULL," & _
                        "[DTC] [decimal](18, 2) NULL," & _
                    "CONSTRAINT [XPKFINANCIAMIENTO_DETALLE] PRIMARY KEY CLUSTERED " & _
                    "( " & _
                        "[IDFINANCIAMIENTO] ASC," & _
                        "[SECUENCIA] ASC " & _
                    ") " & _
                    ") ON [PRIMARY] " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [FK_FINANCIAMIENTO_DETALLE_CONCEPTO_CONTABLE] FOREIGN KEY([CODIGO_CONCEPTO]) " & _
                    "REFERENCES [CONCEPTO_CONTABLE]([CODIGO_CONCEPTO]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [FK_FINANCIAMIENTO_DETALLE_CONCEPTO_CONTABLE]ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [FK_FINANCIAMIENTO_DETALLE_M_PARTIDAS] FOREIGN KEY([PARTIDA]) " & _
                    "REFERENCES [M_PARTIDAS]([PARTIDA]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [FK_FINANCIAMIENTO_DETALLE_M_PARTIDAS] " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [FK_FINANCIAMIENTO_DETALLE_M_TIPO_PERSONA] FOREIGN KEY([TIPO_PERSONA]) " & _
                    "REFERENCES [M_TIPO_PERSONA]([TIPO_PERSONA]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [FK_FINANCIAMIENTO_DETALLE_M_TIPO_PERSONA] " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_473] FOREIGN KEY([IDFINANCIAMIENTO]) " & _
                    "REFERENCES [FINANCIAMIENTO_CABECERA]([IDFINANCIAMIENTO]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [R_473] " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_474] FOREIGN KEY([IDPROVISION]) " & _
                    "REFERENCES [CABECERA_PROVISION]([IDPROVISION]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [R_474] " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_475] FOREIGN KEY([IDTRANSACCION]) " & _
                    "REFERENCES [CABECERA_DOCUMENTO]([IDTRANSACCION]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [R_475] " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_482] FOREIGN KEY([CODIGO_DOCUMENTO]) " & _
                    "REFERENCES [DOCUMENTOS]([CODIGO_DOCUMENTO]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [R_482] " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_483] FOREIGN KEY([CODIGO_MONEDA]) " & _
                    "REFERENCES [M_MONEDA]([codigo_moneda]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [R_483] " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE]  WITH CHECK ADD  CONSTRAINT [R_484] FOREIGN KEY([IDPERSONA]) " & _
                    "REFERENCES [M_PERSONAS]([IDPERSONA]) " & _
                    "ALTER TABLE [FINANCIAMIENTO_DETALLE] CHECK CONSTRAINT [R_484]"


        database = New SqlDatabase(General.Conexion)
        sqlcmd = database.GetSqlStringCommand(strSQL)
        Try
            sqlcmd.CommandTimeout = 100000000
            ' An error raised by any statement in this multi-statement batch surfaces here as an
            ' exception and reaches the Catch below, rather than being returned as False.
            Return database.ExecuteNonQuery(sqlcmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
