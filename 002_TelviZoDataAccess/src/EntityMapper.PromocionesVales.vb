' Schema upgrades for the promotions, vouchers and points features, applied in place to the SQL
' Server database that General.Conexion points at. Each shared function first asks Existe_Tabla or
' Existe_Campo whether its object is already there and returns True at once if so. Otherwise it
' runs one hard-coded DDL batch through an Enterprise Library SqlDatabase. The functions share no
' state beyond the connection string, so each can be called repeatedly. Order still matters: the
' ALTER TABLE functions need their target table to exist, and some of those tables are only
' created by the Tabla_Add functions here.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports System.Data
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports Microsoft.Practices
Imports System.Data.Common

Partial Public Class EntityMapper

    ''' <summary>
    ''' Creates the PUNTOS_SUCURSALES table. Its primary key is (IDEMPRESA, IDSUCURSAL), so a branch
    ''' can be listed only once per company.
    ''' </summary>
    Public Shared Function Tabla_Add_PUNTOS_SUCURSALES() As Boolean
        ' This False is returned only if ExecuteNonQuery yields 0. The existing-table path returns
        ' True without touching it.
        Dim mResult As Boolean = False

        ' Any count above zero counts as present. Because only the table name is checked, a table
        ' that already exists with a different layout is accepted as it is.
        If Existe_Tabla("PUNTOS_SUCURSALES") > 0 Then
            Return True
        Else

            ' The whole CREATE is one literal with no parameters. The table name is fixed, so
            ' nothing from callers reaches the SQL text.
            Dim vQuery As String = "CREATE TABLE [dbo].[PUNTOS_SUCURSALES]( 	[IDEMPRESA] [int] NOT NULL, 	[IDSUCURSAL] [int] NOT NULL,  CONSTRAINT [PK_SUCURSALES_PUNTOS] PRIMARY KEY CLUSTERED  ( 	[IDEMPRESA] ASC, 	[IDSUCURSAL] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "
            ' A new SqlDatabase is built from General.Conexion on every call, so each function is
            ' independent of any earlier call.
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                ' CommandTimeout is in seconds, so this large value means a long DDL run on a busy
                ' database is not cut off by the client.
                sqlCommand.CommandTimeout = 100000000
                ' ExecuteNonQuery returns an Integer that is converted to Boolean here. Any
                ' nonzero value becomes True. For DDL, SqlClient reports -1 rows affected, so a
                ' successful CREATE yields True.
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                ' Returning from inside the Try means a success never reaches the Catch.
                Return mResult

            Catch ex As Exception
                ' Only the message is passed on. Callers get a plain Exception and cannot tell a
                ' SqlException apart by type, and the original stack trace is not kept.
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds two weight columns to PRODUCTOS. This function does not create PRODUCTOS, so that table
    ''' must already exist or the ALTER raises.
    ''' </summary>
    Public Shared Function Campo_add_PESO_BRUTO_PRODUCTOS() As Boolean
        Dim mResult As Boolean = False

        ' Only PESO_BRUTO is checked, although two columns are added. If PESO_BRUTO is present,
        ' PESO_NETO is assumed to be present as well.
        If Existe_Campo("PESO_BRUTO", "PRODUCTOS") > 0 Then
            Return True
        Else

            Dim vQuery As String
            ' Both ALTERs run in one batch separated by a semicolon. DECIMAL(18,8) keeps 8 decimal
            ' places, so 1.23456789 is stored exactly, with up to 10 digits before the point.
            vQuery = "alter table PRODUCTOS add PESO_BRUTO DECIMAL(18,8);alter table PRODUCTOS add PESO_NETO DECIMAL(18,8);"
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Creates the table that records discount amounts per document and campaign.
    ''' </summary>
    Public Shared Function Tabla_Add_CABECERA_DOCUMENTO_DETALLE_DESCUENTO() As Boolean
        Dim mResult As Boolean = False

        If Existe_Tabla("CABECERA_DOCUMENTO_DETALLE_DESCUENTO") > 0 Then
            Return True
        Else

            ' SECUENCIA is an IDENTITY column inside the key (IDTRANSACCION, IDCAMPANIA,
            ' SECUENCIA). Inserts must not supply it, and the same transaction and campaign pair
            ' can hold several rows. For example, two inserts for transaction 10 and campaign 3
            ' get different SECUENCIA values and both are kept.
            Dim vQuery As String = "CREATE TABLE [dbo].[CABECERA_DOCUMENTO_DETALLE_DESCUENTO]( 	[IDTRANSACCION] [int] NOT NULL, 	[IDCAMPANIA] [int] NOT NULL, 	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL, 	[IMPORTE_DESCUENTO] [decimal](18, 2) NULL,  CONSTRAINT [PK_CABECERA_DOCUMENTO_DETALLE_DESCUENTO] PRIMARY KEY CLUSTERED  ( 	[IDTRANSACCION] ASC, 	[IDCAMPANIA] ASC, 	[SECUENCIA] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function


    ''' <summary>
    ''' Creates PROMOCION_CAMPANIA with one row per IDCAMPANIA. IDCAMPANIA is not an identity
    ''' column, so callers must supply unique ids.
    ''' </summary>
    Public Shared Function Tabla_Add_PROMOCION_CAMPANIA() As Boolean
        Dim mResult As Boolean = False

        If Existe_Tabla("PROMOCION_CAMPANIA") > 0 Then
            Return True
        Else

            ' This CREATE already includes FLAG_VISIBLE, FLAG_PUNTOS and FLAG_DSCTO_PREFERENCIAL.
            ' On a database where this function builds the table, Campo_add_FLAG_VISIBLE_PRODUCTOS
            ' later finds FLAG_VISIBLE and returns True without altering anything. PORC_DESCUENTO
            ' keeps 8 decimal places here, against 2 in PROMOCION_LIQUIDACIONES_DETALLE.
            Dim vQuery As String = "CREATE TABLE [dbo].[PROMOCION_CAMPANIA]( 	[IDCAMPANIA] [int] NOT NULL, 	[DESCRIPCION] [varchar](100) NULL, 	[TIPO_APLICACION] [char](1) NULL, 	[PORC_DESCUENTO] [decimal](18, 8) NULL, 	[CODIGO_ESTADO] [char](2) NULL, 	[IDAUDITORIA] [int] NULL, 	[FLAG_VISIBLE] [char](1) NULL, 	[FLAG_PUNTOS] [char](1) NULL, 	[FLAG_DSCTO_PREFERENCIAL] [char](1) NULL, 	[FECHA_INICIO] [datetime] NULL, 	[FECHA_FIN] [datetime] NULL,  CONSTRAINT [PK_PROMOCION_CAMPANIA] PRIMARY KEY CLUSTERED  ( 	[IDCAMPANIA] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]  ) ON [PRIMARY] "
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates the product lines of a clearance: a code, a price and a discount percentage for each
    ''' line.
    ''' </summary>
    Public Shared Function Tabla_Add_PROMOCION_PROMOCION_LIQUIDACIONES_DETALLE() As Boolean
        Dim mResult As Boolean = False

        If Existe_Tabla("PROMOCION_LIQUIDACIONES_DETALLE") > 0 Then
            Return True
        Else

            ' The key (IDLIQUIDACION, SECUENCIA) uses an IDENTITY SECUENCIA, so the same
            ' CODIGO_PRODUCTO can appear more than once in one clearance. DECIMAL(12,2) rounds
            ' stored values to two places, so a percentage of 12.345 is stored as 12.35.
            Dim vQuery As String = "CREATE TABLE [dbo].[PROMOCION_LIQUIDACIONES_DETALLE]( 	[IDLIQUIDACION] [int] NOT NULL, 	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL, 	[CODIGO_PRODUCTO] [varchar](20) NULL, 	[PRECIO] [decimal](12, 2) NULL, 	[PORC_DESCUENTO] [decimal](12, 2) NULL,  CONSTRAINT [PK_PROMOCION_LIQUIDACIONES_DETALLE] PRIMARY KEY CLUSTERED  ( 	[IDLIQUIDACION] ASC, 	[SECUENCIA] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates the header table for clearances. Its IDLIQUIDACION is the value used in the detail
    ''' and brand tables and in DETALLE_DOCUMENTO.IDLIQUIDACION, but no foreign keys link them.
    ''' </summary>
    Public Shared Function Tabla_Add_PROMOCION_LIQUIDACIONES() As Boolean
        Dim mResult As Boolean = False

        If Existe_Tabla("PROMOCION_LIQUIDACIONES") > 0 Then
            Return True
        Else

            ' IDLIQUIDACION is a plain int, not an identity, so callers assign the id. Only
            ' FECHA_INICIO is defined, with no end date column.
            Dim vQuery As String = "CREATE TABLE [dbo].[PROMOCION_LIQUIDACIONES]( 	[IDLIQUIDACION] [int] NOT NULL, 	[DESCRIPCION] [varchar](80) NULL, 	[ABREVIADO] [varchar](20) NULL, 	[FECHA_INICIO] [datetime] NULL, 	[CODIGO_ESTADO] [char](2) NULL, 	[IDAUDITORIA] [int] NULL,  CONSTRAINT [PK_LIQUIDACIONES] PRIMARY KEY CLUSTERED  ( 	[IDLIQUIDACION] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates the list of brands attached to each clearance.
    ''' </summary>
    Public Shared Function Tabla_Add_PROMOCION_LIQUIDACIONES_MARCA() As Boolean
        Dim mResult As Boolean = False

        If Existe_Tabla("PROMOCION_LIQUIDACIONES_MARCA") > 0 Then
            Return True
        Else

            ' Because the IDENTITY SECUENCIA is part of the key, the same CODIGO_MARCA can be
            ' stored twice for one clearance. For example, (5, 1, 20) and (5, 2, 20) are both
            ' accepted. The key constraint's name does not follow the table name, so look it up by
            ' the name written here.
            Dim vQuery As String = "CREATE TABLE [dbo].[PROMOCION_LIQUIDACIONES_MARCA]( 	[IDLIQUIDACION] [int] NOT NULL, 	[SECUENCIA] [int] IDENTITY(1,1) NOT NULL, 	[CODIGO_MARCA] [int] NOT NULL,  CONSTRAINT [PK_PROMOCION_LIQUIDACIONES_SUCURSALES] PRIMARY KEY CLUSTERED  ( 	[IDLIQUIDACION] ASC, 	[SECUENCIA] ASC, 	[CODIGO_MARCA] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates the automatic voucher definitions. IMPORTE_CONSUMO and IMPORTE_VALE are the two
    ''' amounts kept per definition, and each is rounded to two decimals.
    ''' </summary>
    Public Shared Function Tabla_Add_PROMOCION_VALE_AUTOMATICO() As Boolean
        Dim mResult As Boolean = False

        If Existe_Tabla("PROMOCION_VALE_AUTOMATICO") > 0 Then
            Return True
        Else

            ' The definition has two date pairs: FECHA_INICIO and FECHA_FIN, and separately
            ' FECHA_EMISION_VALE and FECHA_CADUCIDAD_VALE. IDVALEAUTO must be supplied by the
            ' caller.
            Dim vQuery As String = "CREATE TABLE [dbo].[PROMOCION_VALE_AUTOMATICO]( 	[IDVALEAUTO] [int] NOT NULL, 	[DESCRIPCION] [varchar](80) NULL, 	[ABREVIADO] [varchar](30) NULL, 	[FECHA_INICIO] [datetime] NULL, 	[FECHA_FIN] [datetime] NULL, 	[IMPORTE_CONSUMO] [decimal](12, 2) NULL, 	[IMPORTE_VALE] [decimal](12, 2) NULL, 	[FECHA_EMISION_VALE] [datetime] NULL, 	[FECHA_CADUCIDAD_VALE] [datetime] NULL, 	[IDAUDITORIA] [int] NULL, 	[CODIGO_ESTADO] [char](2) NULL,  CONSTRAINT [PK_PROMOCION_VALE_AUTOMATICO] PRIMARY KEY CLUSTERED  ( 	[IDVALEAUTO] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates the brand list for each automatic voucher.
    ''' </summary>
    Public Shared Function Tabla_Add_PROMOCION_VALE_AUTOMATICO_MARCA() As Boolean
        Dim mResult As Boolean = False

        If Existe_Tabla("PROMOCION_VALE_AUTOMATICO_MARCA") > 0 Then
            Return True
        Else

            ' Unlike the clearance brand table, the key here is just (IDVALEAUTO, CODIGO_MARCA).
            ' Inserting the same brand twice for one voucher fails with a primary key violation.
            Dim vQuery As String = "CREATE TABLE [dbo].[PROMOCION_VALE_AUTOMATICO_MARCA]( 	[IDVALEAUTO] [int] NOT NULL, 	[CODIGO_MARCA] [int] NOT NULL,  CONSTRAINT [PK_PROMOCION_VALE_CONSUMO_MARCA] PRIMARY KEY CLUSTERED  ( 	[IDVALEAUTO] ASC, 	[CODIGO_MARCA] ASC )WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] ) ON [PRIMARY] "
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Creates the store-to-brand table used for replenishment.
    ''' </summary>
    Public Shared Function Tabla_Add_REPOSICIONES_LOCAL_MARCA() As Boolean
        Dim mResult As Boolean = False

        If Existe_Tabla("REPOSICIONES_LOCAL_MARCA") > 0 Then
            Return True
        Else

            ' Three statements run as one batch: the CREATE, then adding the foreign key WITH
            ' CHECK, then enabling that constraint. If a later statement fails after the CREATE
            ' succeeds, the table remains. The next call then finds it and returns True without
            ' retrying the constraint.
            Dim vQuery As String = "CREATE TABLE [dbo].[REPOSICIONES_LOCAL_MARCA]( 	[IDLOCAL] [int] NOT NULL, 	[CODIGO_MARCA] [int] NOT NULL,  CONSTRAINT [PK_REPOSICIONES_LOCAL_MARCA] PRIMARY KEY CLUSTERED  ( 	[IDLOCAL] ASC, 	[CODIGO_MARCA] ASC )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY] ) ON [PRIMARY] " &
                                     " ALTER TABLE [dbo].[REPOSICIONES_LOCAL_MARCA]  WITH CHECK ADD  CONSTRAINT [FK_REPOSICIONES_LOCAL_MARCA_REPOSICIONES_LOCAL_MARCA] FOREIGN KEY([IDLOCAL], [CODIGO_MARCA]) REFERENCES [dbo].[REPOSICIONES_LOCAL_MARCA] ([IDLOCAL], [CODIGO_MARCA]) " &
                                     " ALTER TABLE [dbo].[REPOSICIONES_LOCAL_MARCA] CHECK CONSTRAINT [FK_REPOSICIONES_LOCAL_MARCA_REPOSICIONES_LOCAL_MARCA] "

            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Despite its name, this function alters promocion_campania and not PRODUCTOS. That table must
    ''' already exist, so call Tabla_Add_PROMOCION_CAMPANIA first on a new database.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_VISIBLE_PRODUCTOS() As Boolean
        Dim mResult As Boolean = False

        ' Only FLAG_VISIBLE is checked, although three flags are added. An existing FLAG_VISIBLE
        ' is taken to mean all three are in place.
        If Existe_Campo("FLAG_VISIBLE", "promocion_campania") > 0 Then
            Return True
        Else

            Dim vQuery As String
            ' The three ALTERs share one batch. Each new CHAR(1) column is nullable and starts as
            ' NULL on existing rows.
            vQuery = "alter table promocion_campania add FLAG_VISIBLE CHAR(1);alter table promocion_campania add FLAG_PUNTOS CHAR(1);alter table promocion_campania add FLAG_DSCTO_PREFERENCIAL CHAR(1)"
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds a one-character mailing flag to M_PERSONAS. This function does not create that table.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_MAILING_M_PERSONAS() As Boolean
        Dim mResult As Boolean = False

        If Existe_Campo("FLAG_MAILING", "M_PERSONAS") > 0 Then
            Return True
        Else

            Dim vQuery As String
            ' The column is nullable with no default, so existing people get NULL rather than any
            ' particular flag value.
            vQuery = "alter table M_PERSONAS add FLAG_MAILING CHAR(1);"
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds FLAG_FECHA_NAC to M_PERSONAS. The check and the ALTER name the same single column, so
    ''' the function can be re-run without changing anything.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_FECHA_NAC_M_PERSONAS() As Boolean
        Dim mResult As Boolean = False

        If Existe_Campo("FLAG_FECHA_NAC", "M_PERSONAS") > 0 Then
            Return True
        Else

            Dim vQuery As String
            vQuery = "alter table M_PERSONAS add FLAG_FECHA_NAC CHAR(1);"
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Marks document lines with a preferential-discount flag. DETALLE_DOCUMENTO must already
    ''' exist, or the ALTER raises and comes back as a plain Exception.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_DSCTO_PREFERENCIAL_DETALLE_DOCUMENTO() As Boolean
        Dim mResult As Boolean = False
        If Existe_Campo("FLAG_DSCTO_PREFERENCIAL", "DETALLE_DOCUMENTO") > 0 Then
            Return True
        Else
            Dim vQuery As String
            vQuery = "alter table DETALLE_DOCUMENTO add FLAG_DSCTO_PREFERENCIAL CHAR(1);"
            Dim sqldb As New SqlDatabase(General.Conexion)
            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)
                Return mResult
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds IDLIQUIDACION to DETALLE_DOCUMENTO so a line can carry a clearance id. The column is a
    ''' nullable INTEGER with no constraint to PROMOCION_LIQUIDACIONES.
    ''' </summary>
    Public Shared Function Campo_add_IDLIQUIDACION_DETALLE_DOCUMENTO() As Boolean
        Dim mResult As Boolean = False
        If Existe_Campo("IDLIQUIDACION", "DETALLE_DOCUMENTO") > 0 Then
            Return True
        Else
            Dim vQuery As String
            ' Existing lines get NULL, so code that reads this column must allow for lines with no
            ' clearance.
            vQuery = "alter table DETALLE_DOCUMENTO add IDLIQUIDACION INTEGER;"
            Dim sqldb As New SqlDatabase(General.Conexion)
            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)
                Return mResult
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds an issue date to vales_consumo. That table is not created here and must already exist.
    ''' </summary>
    Public Shared Function Campo_add_FECHA_EMISION_vales_consumo() As Boolean
        Dim mResult As Boolean = False

        If Existe_Campo("FECHA_EMISION", "vales_consumo") > 0 Then
            Return True
        Else

            Dim vQuery As String
            vQuery = "alter table vales_consumo add FECHA_EMISION DATETIME;"
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds an expiry date to vales_consumo. The column is nullable, so existing vouchers have no
    ''' expiry value until one is written.
    ''' </summary>
    Public Shared Function Campo_add_FECHA_CADUCIDAD_vales_consumo() As Boolean
        Dim mResult As Boolean = False

        If Existe_Campo("FECHA_CADUCIDAD", "vales_consumo") > 0 Then
            Return True
        Else

            Dim vQuery As String
            vQuery = "alter table vales_consumo add FECHA_CADUCIDAD DATETIME;"
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds IDTRANSACCION to vales_consumo so a voucher can point to a transaction id. The column
    ''' is a nullable INT with no foreign key.
    ''' </summary>
    Public Shared Function Campo_add_IDTRANSACCION_vales_consumo() As Boolean
        Dim mResult As Boolean = False

        If Existe_Campo("IDTRANSACCION", "vales_consumo") > 0 Then
            Return True
        Else

            Dim vQuery As String
            vQuery = "alter table vales_consumo add IDTRANSACCION INT;"
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds a one-character FLAG_AUTOMATICO to vales_consumo. Rows that existed before the upgrade
    ''' keep NULL in it.
    ''' </summary>
    Public Shared Function Campo_add_FLAG_AUTOMATICO_vales_consumo() As Boolean
        Dim mResult As Boolean = False

        If Existe_Campo("FLAG_AUTOMATICO", "vales_consumo") > 0 Then
            Return True
        Else

            Dim vQuery As String
            vQuery = "alter table vales_consumo add FLAG_AUTOMATICO CHAR(1);"
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds IDMOTIVO to promocion_vale_automatico. This needs Tabla_Add_PROMOCION_VALE_AUTOMATICO
    ''' to have run, because the CREATE there does not include this column.
    ''' </summary>
    Public Shared Function Campo_add_IDMOTIVO_promocion_vale_automatico() As Boolean
        Dim mResult As Boolean = False

        If Existe_Campo("IDMOTIVO", "promocion_vale_automatico") > 0 Then
            Return True
        Else

            Dim vQuery As String
            ' The column is nullable, so definitions created before this upgrade have a NULL
            ' IDMOTIVO.
            vQuery = "alter table promocion_vale_automatico add IDMOTIVO INTEGER;"
            Dim sqldb As New SqlDatabase(General.Conexion)

            Dim sqlCommand As DbCommand = sqldb.GetSqlStringCommand(vQuery)

            Try
                sqlCommand.CommandTimeout = 100000000
                mResult = sqldb.ExecuteNonQuery(sqlCommand)

                Return mResult

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

End Class
