' Schema upgrade helpers for EntityMapper that make sure document, provision, compensation,
' checkbook and project tables carry the columns the rest of the program expects. Nearly every
' method follows the same path: it asks Existe_Campo whether a column exists, and if not it opens
' a SqlDatabase on General.Conexion and runs one ALTER TABLE ADD statement. The methods share no
' state apart from that connection setting. Each checks its own column independently, so they can
' be called in any order and repeated. A few methods return True straight away without checking or
' altering anything.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Partial Public Class EntityMapper

    ''' <summary>
    ''' Ensures MOVIMIENTO_DOCUMENTO has an IDAUDITORIA column. It returns True when the column is
    ''' already there, and otherwise returns whether the ALTER TABLE reported a non-zero row count.
    ''' The sibling methods below copy this shape and differ only in table, column and type.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Movimiento_Documento() As Boolean
        ' A positive result from Existe_Campo counts as the column being present. No DDL is sent
        ' in that case, so calling this on every start is harmless once the column exists.
        If Existe_Campo("IDAUDITORIA", "MOVIMIENTO_DOCUMENTO") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            ' No NOT NULL or default is given, so the column is nullable and every existing row
            ' gets NULL in it.
            Dim Msg As String = "alter table MOVIMIENTO_DOCUMENTO add IDAUDITORIA int"
            ' A new SqlDatabase is built from the shared General.Conexion connection string on
            ' each call, so the column is added to whichever database that string points at when
            ' the call is made.
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                ' CommandTimeout is in seconds. The very large value lets the ALTER run on a large
                ' or locked table without the client giving up early.
                DbComand.CommandTimeout = 100000000
                ' SQL Server reports -1 affected rows for an ALTER TABLE, so in the normal case -1
                ' <> 0 makes the method return True. A result of False would need the server to
                ' report exactly zero rows.
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                ' Callers receive a plain Exception that holds only the original message text. The
                ' SqlException type, its error number and its stack trace do not reach them.
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds ANIO_AFILIADO to DETALLE_DOCUMENTO as a nullable int. It sits with MES_AFILIADO and
    ''' PLACA_AFILIADO, and each of those is checked and added in its own call. If a later one
    ''' fails, the earlier ones stay in place and are skipped on the next run.
    ''' </summary>
    Public Shared Function Campo_Add_Anio_Afiliado_Detalle_Documento() As Boolean
        If Existe_Campo("ANIO_AFILIADO", "DETALLE_DOCUMENTO") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table DETALLE_DOCUMENTO add ANIO_AFILIADO int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds MES_AFILIADO to DETALLE_DOCUMENTO. It is stored as an int, separate from ANIO_AFILIADO
    ''' rather than combined into one date column.
    ''' </summary>
    Public Shared Function Campo_Add_Mes_Afiliado_Detalle_Documento() As Boolean
        If Existe_Campo("MES_AFILIADO", "DETALLE_DOCUMENTO") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table DETALLE_DOCUMENTO add MES_AFILIADO int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds PLACA_AFILIADO to DETALLE_DOCUMENTO. Unlike its two neighbours it is text, not an int.
    ''' </summary>
    Public Shared Function Campo_Add_Placa_Afiliado_Detalle_Documento() As Boolean
        If Existe_Campo("PLACA_AFILIADO", "DETALLE_DOCUMENTO") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            ' varchar(50) holds up to 50 characters. SQL Server rejects a longer value on insert
            ' or update under default settings instead of storing it.
            Dim Msg As String = "alter table DETALLE_DOCUMENTO add PLACA_AFILIADO varchar(50)"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds a nullable int IDALMACEN to DETALLE_DOCUMENTO, with the same check-then-alter flow.
    ''' </summary>
    Public Shared Function Campo_Add_IdAlmacen_Detalle_Documento() As Boolean
        If Existe_Campo("IDALMACEN", "DETALLE_DOCUMENTO") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table DETALLE_DOCUMENTO add IDALMACEN int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds IDTRANSACCION_ORIGEN to CABECERA_DOCUMENTO. It is the only column in this set that
    ''' targets that table.
    ''' </summary>
    Public Shared Function Campo_Add_IdTransaccion_Origen_Cabecera_Documento() As Boolean
        If Existe_Campo("IDTRANSACCION_ORIGEN", "CABECERA_DOCUMENTO") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table CABECERA_DOCUMENTO add IDTRANSACCION_ORIGEN int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds FLAG_DETRACCION to M_PARTIDAS. It is the only column here declared with a default
    ''' value.
    ''' </summary>
    Public Shared Function Campo_Add_Flag_Detraccion_M_Partidas() As Boolean
        If Existe_Campo("FLAG_DETRACCION", "M_PARTIDAS") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            ' The column stays nullable and the statement has no WITH VALUES. Rows that already
            ' exist therefore get NULL, and only later inserts that omit the column receive 'N'.
            ' Code reading the flag should treat NULL and 'N' alike if old rows matter.
            Dim Msg As String = "alter table M_PARTIDAS add FLAG_DETRACCION char(1) default 'N'"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds CENTRO_COSTO to the proyectos table. The same lower-case name goes to Existe_Campo and
    ''' to the ALTER. Whether it matches a table stored as PROYECTOS depends on the database
    ''' collation.
    ''' </summary>
    Public Shared Function Campo_Add_Centro_Costo_Proyectos() As Boolean
        If Existe_Campo("CENTRO_COSTO", "proyectos") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            ' char(6) is fixed length. A value such as 'A01' is stored padded with trailing spaces
            ' to six characters, which matters when comparing it with unpadded strings outside
            ' SQL.
            Dim Msg As String = "alter table proyectos add CENTRO_COSTO char(6)"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds CODIGO_EQUIVALENTE to M_PARTIDAS, next to FLAG_DETRACCION above.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Equivalente_M_Partidas() As Boolean
        If Existe_Campo("CODIGO_EQUIVALENTE", "M_PARTIDAS") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            ' Up to 30 characters, the same width as the PARTIDA column later added to
            ' DETALLE_COMPENSACIONES.
            Dim Msg As String = "alter table M_PARTIDAS add CODIGO_EQUIVALENTE varchar(30)"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns True without contacting the database. Callers treat the column as present whatever
    ''' the schema holds.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Cabecera_Provision() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Like the method above, this only reports success and sends no SQL.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Cabecera_Provision() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Despite the spelling in the method name, the column checked and added is IDPROVISION on
    ''' DOCUMENTOS_RECEPCION_CABECERA.
    ''' </summary>
    Public Shared Function Campo_Add_IdProsision_Documentos_Recepcion_Cabecera() As Boolean
        If Existe_Campo("IDPROVISION", "DOCUMENTOS_RECEPCION_CABECERA") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table DOCUMENTOS_RECEPCION_CABECERA add IDPROVISION int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds IDPROVISION_REF to CABECERA_PROVISION. It is the only method for that table that
    ''' actually alters it, since its two siblings above just return True.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Ref_Cabecera_Provision() As Boolean
        If Existe_Campo("IDPROVISION_REF", "CABECERA_PROVISION") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table CABECERA_PROVISION add IDPROVISION_REF int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Reports success for DETALLE_PROVISION without checking or altering it.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Detalle_Provision() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Reports success for MOVIMIENTO_PROVISION without any SQL. IDCOMPENSACION on that same table
    ''' is still added for real further down.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Movimiento_Provision() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Adds IDPROVISION to DETALLE_CHEQUERA_ITEM. IDCOMPENSACION is added to the same table by a
    ''' separate method below, and each check is independent.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Detalle_chequera_Item() As Boolean
        If Existe_Campo("IDPROVISION", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table DETALLE_CHEQUERA_ITEM add IDPROVISION int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function

    ''' <summary>
    ''' First of the CABECERA_COMPENSACIONES columns. IDPERSONA, TIPO_PERSONA, IDAUDITORIA and
    ''' IDPROYECTO are each added by their own method, so any subset may already exist.
    ''' </summary>
    Public Shared Function Campo_Add_IdPersona_Cabecera_Compensaciones() As Boolean
        If Existe_Campo("IDPERSONA", "CABECERA_COMPENSACIONES") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table CABECERA_COMPENSACIONES add IDPERSONA int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds TIPO_PERSONA to CABECERA_COMPENSACIONES, paired with IDPERSONA above.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Cabecera_Compensaciones() As Boolean
        If Existe_Campo("TIPO_PERSONA", "CABECERA_COMPENSACIONES") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            ' TIPO_PERSONA is an int here, the same type used for the DETALLE_COMPENSACIONES
            ' column of the same name.
            Dim Msg As String = "alter table CABECERA_COMPENSACIONES add TIPO_PERSONA int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds IDAUDITORIA to CABECERA_COMPENSACIONES, the same int column MOVIMIENTO_DOCUMENTO
    ''' receives at the top.
    ''' </summary>
    Public Shared Function Campo_Add_IdAuditoria_Cabecera_Compensaciones() As Boolean
        If Existe_Campo("IDAUDITORIA", "CABECERA_COMPENSACIONES") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table CABECERA_COMPENSACIONES add IDAUDITORIA int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Returns True for IDEMPRESA on CABECERA_COMPENSACIONES without touching the database.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Cabecera_Compensaciones() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Returns True for IDCOMPENSACION on the header without any SQL.
    ''' </summary>
    Public Shared Function Campo_Add_IdCompensacion_Cabecera_Compensaciones() As Boolean
        Return True
    End Function
    'DETALLE
    Public Shared Function Campo_Add_IdPersona_Detalle_Compensaciones() As Boolean
        ' First of the DETALLE_COMPENSACIONES columns. It adds a nullable int IDPERSONA when
        ' Existe_Campo gives zero or less.
        If Existe_Campo("IDPERSONA", "DETALLE_COMPENSACIONES") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table DETALLE_COMPENSACIONES add IDPERSONA int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds TIPO_PERSONA to DETALLE_COMPENSACIONES, mirroring the header column.
    ''' </summary>
    Public Shared Function Campo_Add_Tipo_Persona_Detalle_Compensaciones() As Boolean
        If Existe_Campo("TIPO_PERSONA", "DETALLE_COMPENSACIONES") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table DETALLE_COMPENSACIONES add TIPO_PERSONA int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Reports success for IDCOMPENSACION on the detail table without checking the schema.
    ''' </summary>
    Public Shared Function Campo_Add_IdCompensacion_Detalle_Compensaciones() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Adds IDPROVISION to DETALLE_COMPENSACIONES, with the same int type used in
    ''' DOCUMENTOS_RECEPCION_CABECERA and DETALLE_CHEQUERA_ITEM.
    ''' </summary>
    Public Shared Function Campo_Add_IdProvision_Detalle_Compensaciones() As Boolean
        If Existe_Campo("IDPROVISION", "DETALLE_COMPENSACIONES") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table DETALLE_COMPENSACIONES add IDPROVISION int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds IDTRANSACCION to DETALLE_COMPENSACIONES. It is an int like IDTRANSACCION_ORIGEN on
    ''' CABECERA_DOCUMENTO.
    ''' </summary>
    Public Shared Function Campo_Add_IdTransaccion_Detalle_Compensaciones() As Boolean
        If Existe_Campo("IDTRANSACCION", "DETALLE_COMPENSACIONES") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table DETALLE_COMPENSACIONES add IDTRANSACCION int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    'MOVIMIENTO_PROVISION
    Public Shared Function Campo_Add_IdCompensacion_Movimiento_Provision() As Boolean
        ' Adds IDCOMPENSACION to MOVIMIENTO_PROVISION, the only column in this set that is really
        ' altered on that table.
        If Existe_Campo("IDCOMPENSACION", "MOVIMIENTO_PROVISION") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table MOVIMIENTO_PROVISION add IDCOMPENSACION int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    'MOVIMIENTO_DOCUMENTO

    Public Shared Function Campo_Add_IdCompensacion_Movimiento_Documento() As Boolean
        ' Adds IDCOMPENSACION to MOVIMIENTO_DOCUMENTO, next to IDAUDITORIA from the first method.
        If Existe_Campo("IDCOMPENSACION", "MOVIMIENTO_DOCUMENTO") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table MOVIMIENTO_DOCUMENTO add IDCOMPENSACION int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds CODIGO_CONCEPTO to DETALLE_COMPENSACIONES. It is typed int, so only numeric concept
    ''' codes fit.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Concepto_Detalle_Compensaciones() As Boolean
        If Existe_Campo("CODIGO_CONCEPTO", "DETALLE_COMPENSACIONES") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table DETALLE_COMPENSACIONES add CODIGO_CONCEPTO int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds PARTIDA to DETALLE_COMPENSACIONES as text rather than a numeric id.
    ''' </summary>
    Public Shared Function Campo_Add_Partida_Detalle_Compensaciones() As Boolean
        If Existe_Campo("PARTIDA", "DETALLE_COMPENSACIONES") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table DETALLE_COMPENSACIONES add PARTIDA varchar(30)"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds IDPROYECTO to CABECERA_COMPENSACIONES as a nullable int.
    ''' </summary>
    Public Shared Function Campo_Add_IdProyecto_Cabecera_Compensaciones() As Boolean
        If Existe_Campo("IDPROYECTO", "CABECERA_COMPENSACIONES") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table CABECERA_COMPENSACIONES add IDPROYECTO int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' The method name is spelled with three l's. It adds DTC to DETALLE_COMPENSACIONES, the only
    ''' decimal column in this set.
    ''' </summary>
    Public Shared Function Campo_Add_DTC_Detallle_Compensaciones() As Boolean
        If Existe_Campo("DTC", "DETALLE_COMPENSACIONES") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            ' decimal(12,2) keeps 12 digits with 2 after the point, so the largest value is
            ' 9999999999.99. SQL Server rounds extra decimals on conversion, so 12.345 is stored
            ' as 12.35.
            Dim Msg As String = "alter table DETALLE_COMPENSACIONES add DTC decimal(12,2)"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Adds IDCOMPENSACION to DETALLE_CHEQUERA_ITEM, alongside IDPROVISION added earlier to the
    ''' same table.
    ''' </summary>
    Public Shared Function Campo_Add_IdCompensacion_Detalle_Chequera_Item() As Boolean
        If Existe_Campo("IDCOMPENSACION", "DETALLE_CHEQUERA_ITEM") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            Dim Msg As String = "alter table DETALLE_CHEQUERA_ITEM add IDCOMPENSACION int"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Returns True for the checkbook header without any database work.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Cabecera_Chequera() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Like the neighbouring checkbook methods, this only reports success.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Detalle_Chequera() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Returns True for IDEMPRESA on DETALLE_CHEQUERA_ITEM without checking the schema.
    ''' </summary>
    Public Shared Function Campo_Add_IdEmpresa_Detalle_Chequera_Item() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Adds CODIGO_BANCO to DETALLE_COMPENSACIONES. The method name carries the same three-l
    ''' spelling as the DTC method.
    ''' </summary>
    Public Shared Function Campo_Add_Codigo_Banco_Detallle_Compensaciones() As Boolean

        If Existe_Campo("CODIGO_BANCO", "DETALLE_COMPENSACIONES") > 0 Then
            Return True
        Else
            Dim DbComand As DbCommand
            Dim Db As Sql.SqlDatabase

            ' char(3) pads shorter codes with spaces, so 'AB' is stored as 'AB ' and a longer code
            ' does not fit.
            Dim Msg As String = "alter table DETALLE_COMPENSACIONES add CODIGO_BANCO char(3)"
            Db = New Sql.SqlDatabase(General.Conexion)
            DbComand = Db.GetSqlStringCommand(Msg)
            Try
                DbComand.CommandTimeout = 100000000
                Return (Db.ExecuteNonQuery(DbComand)) <> 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
    End Function


End Class
