' Brings an existing SQL Server database up to date by adding missing columns, one column of one
' table per method. Each method first asks Existe_Campo about the column and returns True at once
' on a positive result. Otherwise it builds an ALTER TABLE ... ADD statement, runs it through an
' Enterprise Library SqlDatabase built from BusinessEntities.General.Conexion, and returns the
' ExecuteNonQuery result converted to Boolean. Because of that check, a method called again after
' it has succeeded sends no SQL, so the methods can be run repeatedly and in any order; the only
' thing they share is the connection string. Database errors reach the caller as a plain Exception
' that carries only the original message.
Imports TelviZo.DataAccess.General
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Actualizar_BD_DAO

    ''' <summary>
    ''' Adds an int IDFINANCIAMIENTO column to MOVIMIENTO_DOCUMENTO when it is missing. Every other
    ''' adding method in this class repeats this same shape with a different table, column and SQL
    ''' type.
    ''' </summary>
    Public Shared Function Campo_Add_IdFinanciamiento_Movimiento_Documento() As Boolean
        ' A positive result from Existe_Campo is taken to mean the column is present, and the call
        ' ends without touching the schema. Zero or a negative value falls through to the ALTER.
        If (Existe_Campo("IDFINANCIAMIENTO", "MOVIMIENTO_DOCUMENTO") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            ' The statement gives no DEFAULT, so rows already in the table have no value in the
            ' new column, and code that reads it must cope with NULL.
            Dim strQuery As String = "alter table MOVIMIENTO_DOCUMENTO add IDFINANCIAMIENTO int"
            ' A new SqlDatabase is created on every call and no transaction is passed, so the
            ' ALTER commits on its own as soon as it runs.
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                ' CommandTimeout is in seconds: 100000000 / 86400 is about 1157 days. The call
                ' therefore keeps waiting for the table lock instead of giving up after the
                ' default 30 seconds.
                dbCommand.CommandTimeout = 100000000
                ' For a DDL statement such as ALTER TABLE, ExecuteNonQuery reports -1, because no
                ' rows are affected.
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                ' The Integer is converted implicitly to Boolean. -1 or any other nonzero value
                ' becomes True and only 0 becomes False, so a completed ALTER returns True.
                Return filas
            Catch ex As Exception
                ' Only the message text is passed on. Callers receive a plain Exception without
                ' the SqlException type, SQL error number or stack trace, so they cannot branch on
                ' the specific SQL error.
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Same check-then-add steps for SECUENCIA. The column is a plain int with no identity or
    ''' default, so any numbering in it must be written by the code that saves the rows.
    ''' </summary>
    Public Shared Function Campo_Add_Secuencia_Movimiento_Documento() As Boolean
        ' The check and the ALTER are separate round trips. If two processes run this method at
        ' the same moment, both can see the column missing, and the second ALTER then fails with a
        ' duplicate-column error that surfaces here as a plain Exception.
        If (Existe_Campo("SECUENCIA", "MOVIMIENTO_DOCUMENTO") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table MOVIMIENTO_DOCUMENTO add SECUENCIA int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds IDEMPRESA as int to MOVIMIENTO_DOCUMENTO, the third column this class places on that
    ''' table. Each of the three is checked and added separately, so any subset of them may already
    ''' exist.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Movimiento_Documento() As Boolean
        If (Existe_Campo("IDEMPRESA", "MOVIMIENTO_DOCUMENTO") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table MOVIMIENTO_DOCUMENTO add IDEMPRESA int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds CENTRO_COSTO as char(6) to DOCUMENTOS_RECEPCION_CABECERA. Fixed width means a shorter
    ''' value is padded with spaces: 'AB12' is stored as 'AB12' plus two spaces, and .NET code
    ''' reading it gets the padded string.
    ''' </summary>
    Public Shared Function Campo_Add_Centro_Costo_Documentos_Recepcion_Cabecera() As Boolean
        If (Existe_Campo("CENTRO_COSTO", "DOCUMENTOS_RECEPCION_CABECERA") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table DOCUMENTOS_RECEPCION_CABECERA add CENTRO_COSTO char(6)"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Declared like the adding methods, but it neither checks nor alters DETALLE_CAJA_BANCO. It
    ''' always returns True, so this class never gives that table an IDEMPRESA column.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Detalle_Caja_Banco() As Boolean
        Return True 'Todas las empresas tendran los mismos conceptos de pago
    End Function

    ''' <summary>
    ''' Adds IDPERSONA to DETALLE_CAJA_BANCO. Together with TIPO_PERSONA below it is added by a
    ''' separate call, so a failure between the two calls can leave one column present and the other
    ''' absent.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_Caja_Banco() As Boolean
        If (Existe_Campo("IDPERSONA", "DETALLE_CAJA_BANCO") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            ' int matches the type used for IDPERSONA on DETALLE_CAJA_BANCO_ITEM further down, so
            ' values can be copied between the two tables without conversion.
            Dim strQuery As String = "alter table DETALLE_CAJA_BANCO add IDPERSONA int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds IDVOUCHER as int to DETALLE_CAJA_BANCO. It follows the same check-then-add steps, and a
    ''' repeat call after success returns True with no SQL sent.
    ''' </summary>
    Public Shared Function Campo_Add_IdVoucher_Detalle_Caja_Banco() As Boolean
        If (Existe_Campo("IDVOUCHER", "DETALLE_CAJA_BANCO") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table DETALLE_CAJA_BANCO add IDVOUCHER int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' TIPO_PERSONA is created as int here and on the item table, so any value written to it must
    ''' be numeric and not a letter code.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Detalle_Caja_Banco() As Boolean
        If (Existe_Campo("TIPO_PERSONA", "DETALLE_CAJA_BANCO") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table DETALLE_CAJA_BANCO add TIPO_PERSONA int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds IDAUDITORIA as int to DETALLE_CAJA_BANCO. Existing rows keep no value in it until some
    ''' other code fills it.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Detalle_Caja_Banco() As Boolean
        If (Existe_Campo("IDAUDITORIA", "DETALLE_CAJA_BANCO") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table DETALLE_CAJA_BANCO add IDAUDITORIA int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Like the DETALLE_CAJA_BANCO counterpart, it returns True without checking or changing
    ''' DETALLE_CAJA_BANCO_ITEM.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Detalle_Caja_Banco_Item() As Boolean
        Return True 'Todas las empresas tendran los mismos conceptos de pago
    End Function

    ''' <summary>
    ''' Adds IDPERSONA as int to DETALLE_CAJA_BANCO_ITEM, independently of the same column on the
    ''' header table above.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Detalle_Caja_Banco_Item() As Boolean
        If (Existe_Campo("IDPERSONA", "DETALLE_CAJA_BANCO_ITEM") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table DETALLE_CAJA_BANCO_ITEM add IDPERSONA int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds TIPO_PERSONA as int to DETALLE_CAJA_BANCO_ITEM. A successful ALTER and an already
    ''' existing column both come back as True, so callers cannot tell which case happened.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Detalle_Caja_Banco_Item() As Boolean
        If (Existe_Campo("TIPO_PERSONA", "DETALLE_CAJA_BANCO_ITEM") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table DETALLE_CAJA_BANCO_ITEM add TIPO_PERSONA int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' CODIGO_CONCEPTO is created as int, so concept codes stored here must be whole numbers.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Concepto_Detalle_Caja_Banco_Item() As Boolean
        If (Existe_Campo("CODIGO_CONCEPTO", "DETALLE_CAJA_BANCO_ITEM") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table DETALLE_CAJA_BANCO_ITEM add CODIGO_CONCEPTO int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' PARTIDA is varchar(30): at most 30 characters, stored without the trailing padding that the
    ''' char columns in this class get.
    ''' </summary>
    Public Shared Function Campo_Add_Partida_Detalle_Caja_Banco_Item() As Boolean
        If (Existe_Campo("PARTIDA", "DETALLE_CAJA_BANCO_ITEM") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table DETALLE_CAJA_BANCO_ITEM add PARTIDA varchar(30)"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' IDPROYECTO goes on DETALLE_CAJA_BANCO, the header table, not on DETALLE_CAJA_BANCO_ITEM.
    ''' </summary>
    Public Shared Function Campo_Add_IdProyecto_Detalle_Caja_Banco() As Boolean
        If (Existe_Campo("IDPROYECTO", "DETALLE_CAJA_BANCO") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table DETALLE_CAJA_BANCO add IDPROYECTO int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' The column name IDANEXO is also added to LIQUIDACIONES_DETALLE and DETALLE_COMPENSACIONES by
    ''' their own methods. Each table is checked on its own, so finding it on one table says nothing
    ''' about the others.
    ''' </summary>
    Public Shared Function Campo_Add_IdAnexo_Detalle_Caja_Banco_Item() As Boolean
        If (Existe_Campo("IDANEXO", "DETALLE_CAJA_BANCO_ITEM") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table DETALLE_CAJA_BANCO_ITEM add IDANEXO int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds IDLIQUIDACION as int to MOVIMIENTO_CUENTA_BANCO, using the same steps and the same
    ''' error handling as the methods above.
    ''' </summary>
    Public Shared Function Campo_Add_IdLiquidacion_Movimiento_Cuenta_Banco() As Boolean
        If (Existe_Campo("IDLIQUIDACION", "MOVIMIENTO_CUENTA_BANCO") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table MOVIMIENTO_CUENTA_BANCO add IDLIQUIDACION int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' INGRESO is a single fixed character. Nothing here restricts which characters may be stored
    ''' in it.
    ''' </summary>
    Public Shared Function Campo_Add_Ingreso_Liquidaciones_Detalle() As Boolean
        If (Existe_Campo("INGRESO", "LIQUIDACIONES_DETALLE") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table LIQUIDACIONES_DETALLE add INGRESO char(1)"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds IDANEXO as int to LIQUIDACIONES_DETALLE. It is a separate call from INGRESO above, so
    ''' the two columns may be added in either order.
    ''' </summary>
    Public Shared Function Campo_Add_IdAnexo_Liquidaciones_Detalle() As Boolean
        If (Existe_Campo("IDANEXO", "LIQUIDACIONES_DETALLE") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table LIQUIDACIONES_DETALLE add IDANEXO int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' decimal(12,2) allows 12 digits with 2 after the point, so the largest value is
    ''' 9,999,999,999.99. A value of 700 is stored as 700.00, and 12.345 is rounded to 12.35.
    ''' </summary>
    Public Shared Function Campo_Add_Tope_Detraccion_Sunat_Detracciones_Tipo_Bien_Servicio() As Boolean
        If (Existe_Campo("TOPE_DETRACCION", "SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO add TOPE_DETRACCION decimal(12,2)"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' CODIGO_ESTADO is char(2), so a one-letter code written as 'A' reads back as 'A' followed by
    ''' a space.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Estado_CentroCosto_Destino_Contable() As Boolean
        If (Existe_Campo("CODIGO_ESTADO", "CENTROCOSTO_DESTINO_CONTABLE") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table CENTROCOSTO_DESTINO_CONTABLE add CODIGO_ESTADO char(2)"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds IDANEXO as int to DETALLE_COMPENSACIONES. The existence check uses the same table name
    ''' as the ALTER, so both always refer to the same table.
    ''' </summary>
    Public Shared Function Campo_Add_IdAnexo_Detallle_Compensaciones() As Boolean
        If (Existe_Campo("IDANEXO", "DETALLE_COMPENSACIONES") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table DETALLE_COMPENSACIONES add IDANEXO int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds IDVOUCHER_ANULADO as int to CABECERA_PROVISION. Existing provision headers get no value
    ''' in it.
    ''' </summary>
    Public Shared Function Campo_Add_IdVoucher_Anulado_Cabecera_Provision() As Boolean
        If (Existe_Campo("IDVOUCHER_ANULADO", "CABECERA_PROVISION") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table CABECERA_PROVISION add IDVOUCHER_ANULADO int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds usuario_comprador as varchar(30) to m_familia_categorias. The next two methods do the
    ''' same for m_familia_lineas and m_familia_sublineas, each checked on its own, so any of the
    ''' three tables may already have the column.
    ''' </summary>
    Public Shared Function Campo_Add_comprador_familia_categoria() As Boolean

        ' Table and column are given in lower case, the same spelling as in the ALTER. Under a
        ' case-sensitive collation, both must match the names as stored in the database.
        If (Existe_Campo("usuario_comprador", "m_familia_categorias") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table m_familia_categorias add usuario_comprador varchar(30)"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Same usuario_comprador column, varchar(30), this time on m_familia_lineas. Its width matches
    ''' the other two family tables, so one value fits in all of them.
    ''' </summary>
    Public Shared Function Campo_Add_comprador_familia_lineas() As Boolean

        If (Existe_Campo("usuario_comprador", "m_familia_lineas") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla   

            Dim strQuery As String = "alter table m_familia_lineas add usuario_comprador varchar(30)"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Same usuario_comprador column on m_familia_sublineas, completing the set of three family
    ''' tables.
    ''' </summary>
    Public Shared Function Campo_Add_comprador_familia_sublineas() As Boolean

        If (Existe_Campo("usuario_comprador", "m_familia_sublineas") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table m_familia_sublineas add usuario_comprador varchar(30)"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds iddistribucion as int to cabecera_documento. It is added only when the check reports
    ''' the column absent, and a repeat call returns True at once.
    ''' </summary>
    Public Shared Function Campo_Add_iddistribucion_cabecera_documento() As Boolean

        If (Existe_Campo("iddistribucion", "cabecera_documento") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table cabecera_documento add iddistribucion int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

#Region "VERSION  9.0"

    ''' <summary>
    ''' Adds the char(1) flag_replicar_clientes_sedecentral to M_PARAMETRO_PUNTOVENTA. The next
    ''' method adds the same column to M_PARAMETROS, and neither call depends on the other.
    ''' </summary>
    Public Shared Function Campo_Add_flag_replicar_clientes_sedecentral_M_PARAMETRO_PUNTOVENTA() As Boolean

        If (Existe_Campo("flag_replicar_clientes_sedecentral", "M_PARAMETRO_PUNTOVENTA") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            ' The flag is a single fixed character with no default, so existing parameter rows
            ' hold no value until the flag is set.
            Dim strQuery As String = "alter table M_PARAMETRO_PUNTOVENTA add flag_replicar_clientes_sedecentral char(1)"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds flag_replicar_clientes_sedecentral as char(1) to M_PARAMETROS, with the same type as on
    ''' M_PARAMETRO_PUNTOVENTA.
    ''' </summary>
    Public Shared Function Campo_Add_flag_replicar_clientes_sedecentral_M_PARAMETROS() As Boolean

        If (Existe_Campo("flag_replicar_clientes_sedecentral", "M_PARAMETROS") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table M_PARAMETROS add flag_replicar_clientes_sedecentral char(1)"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Adds idsolicitud as int to detalle_kardex. Existing rows get no value, so code that links
    ''' them to a request must allow for NULL.
    ''' </summary>
    Public Shared Function Campo_Add_idsolicitud_detalle_kardex() As Boolean

        If (Existe_Campo("idsolicitud", "detalle_kardex") > 0) Then
            Return True
        Else 'Si no existe, entonces se crea el campo en la tabla

            Dim strQuery As String = "alter table detalle_kardex add idsolicitud int"
            Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
            Dim dbCommand As DbCommand = db.GetSqlStringCommand(strQuery)

            Try
                dbCommand.CommandTimeout = 100000000
                Dim filas As Integer = db.ExecuteNonQuery(dbCommand)
                Return filas
            Catch ex As Exception
                ' As in every method here, a failed ALTER reaches the caller as a plain Exception
                ' with only the message text.
                Throw New Exception(ex.Message)
            End Try

        End If
    End Function
#End Region

End Class
