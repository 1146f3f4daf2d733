Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration

''' <summary>
''' Reads and writes inventory movement headers (cabecera_kardex), their lines (detalle_kardex) and
''' the per-warehouse counters num_salida and num_ingreso in m_almacenes, building SQL as
''' concatenated text run through SqlDatabase. The database is the local one from General.Conexion
''' or the central one from the conexion_central setting, chosen by Flag_SC or a passed connection
''' string, with the matching company code setting. Inserts share one order: highest guide number
''' plus one, counter plus one, header insert, counter increment, then one batch of line inserts.
''' Methods taking a DbTransaction leave commit and rollback to the caller; the others own their
''' transaction. Nuevo_Guia_Despacho chains Anula and Nuevo locally with a central header update.
''' </summary>
Public Class Kardex_POS_DAO


#Region "  Lista Guia de Despacho  "
    ''' <summary>
    ''' Lists dispatch-guide headers with one row per header, adding its line count, summed quantity
    ''' and a formatted document label. The end bound is the end date at 23:59, so the last day is
    ''' included up to that minute. Rows in state '05', and rows whose movement type has
    ''' flag_nokardex_sucursal 'S', are left out. The other filters come from app settings, so the
    ''' same call returns different rows on differently configured installations.
    ''' </summary>
    Public Shared Function Listar_Todos_Guias_Despacho(ByVal Fecha_Incio As Date, ByVal Fecha_Fin As Date, ByVal Flag_SC As Boolean) As DataTable
        ' Flag_SC switches both the connection (conexion_central versus General.Conexion) and,
        ' further down, the company code, so the two always point at the same side.
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion()))
        Dim sqlcommand1 As String
        Dim sqlcommando As DbCommand

        ' The documento column zero-pads the series to three digits and the number to seven:
        ' abbreviation 'GR', series 1 and number 45 give 'GR 001-0000045'. DATALENGTH of the
        ' VARCHAR cast equals its character count, so REPLICATE adds exactly the missing zeros.
        ' COUNT(b.secuencia) is 0 for a header without lines, because the LEFT JOIN gives NULL
        ' secuencia, and ISNULL keeps that header's quantity sum at 0 instead of NULL.
        sqlcommand1 = "SELECT a.codigo_guia_almacen,a.codigo_almacen,a.fecha,a.codigo_estado,d.estado," & _
                      "c.abreviado AS doc,a.numero_serie,a.numero_documento,COUNT(b.secuencia) AS item," & _
                      "SUM(ISNULL(b.cantidad,0.0)) AS cant,e.almacen AS origen,a.documento_pos,a.fecha_pos," & _
                      "a.almacen_pos," & _
                      "f.codigo_anterior AS destino," & _
                       "c.abreviado+' '+REPLICATE('0', 3 - DATALENGTH(CAST(a.numero_serie AS VARCHAR(3)))) +" & _
                       " CAST(a.numero_serie AS VARCHAR(3))+'-'+REPLICATE('0', 7 - DATALENGTH(CAST(a.numero_documento AS VARCHAR(7)))) +" & _
                       " CAST(a.numero_documento AS VARCHAR(7)) AS documento" & _
                      " FROM cabecera_kardex a" & _
                      " LEFT JOIN detalle_kardex b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_guia_almacen=b.codigo_guia_almacen AND a.codigo_almacen=b.codigo_almacen" & _
                      " LEFT JOIN documentos c ON a.codigo_documento=c.codigo_documento LEFT JOIN m_estados d ON a.codigo_estado=d.codigo_estado" & _
                      " LEFT JOIN m_almacenes e ON a.codigo_empresa=e.codigo_empresa AND a.codigo_almacen=e.codigo_almacen" & _
                      " LEFT JOIN m_auxiliares f ON a.codigo_empresa=f.codigo_empresa AND a.tipo_auxiliar=f.tipo_auxiliar AND a.codigo_auxiliar=f.codigo_auxiliar" & _
                      " LEFT JOIN m_movimiento_almacenes g ON a.codigo_movimiento=g.codigo_movimiento" & _
                      " WHERE a.codigo_estado<>'05' AND ISNULL(g.flag_nokardex_sucursal,'N')<>'S' AND a.fecha BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' AND "

        ' Each filter clause ends in " AND " so the next one can be appended directly; the
        ' document-type clause added last has no trailing AND because GROUP BY follows it.
        sqlcommand1 = sqlcommand1 & "a.codigo_empresa='" & IIf(Flag_SC, ConfigurationManager.AppSettings("codigo_empresa_central"), ConfigurationManager.AppSettings("codigo_empresa")) & "' AND "

        ' With the credencial setting equal to the literal checked here, guides are matched by the
        ' auxiliary's numero_identidad against ruc_pos; otherwise by the header's
        ' codigo_punto_emision_referencia against punto_emision_central. Because f is LEFT JOINed,
        ' the first branch drops headers with no matching auxiliary, since a NULL numero_identidad
        ' never equals the setting.
        If ConfigurationManager.AppSettings("credencial") = "SELLAVEL" Then
            sqlcommand1 = sqlcommand1 & "f.numero_identidad='" & ConfigurationManager.AppSettings("ruc_pos") & "' AND "
        Else
            sqlcommand1 = sqlcommand1 & "a.codigo_punto_emision_referencia='" & ConfigurationManager.AppSettings("punto_emision_central") & "' AND "
        End If
        ' flag_central_pos 'S' widens the document filter to codes '005' and '008'; any other
        ' value, including a missing setting, keeps only '005'.
        If ConfigurationManager.AppSettings("flag_central_pos") = "S" Then
            sqlcommand1 = sqlcommand1 & " a.codigo_documento IN ('005','008') "
        Else
            sqlcommand1 = sqlcommand1 & " a.codigo_documento='005' "
        End If

        ' Every non-aggregated column of the select list appears here; a column added to the
        ' SELECT but not to this list makes SQL Server reject the query. Ordering by series and
        ' then number returns the guides in document sequence.
        sqlcommand1 = sqlcommand1 & "GROUP BY a.codigo_guia_almacen,a.codigo_almacen,a.fecha,c.abreviado,a.numero_serie,a.numero_documento," & _
                     "a.codigo_estado,d.estado,e.almacen,a.documento_pos,a.fecha_pos,a.almacen_pos," & _
                     "f.codigo_anterior " & _
                      "ORDER BY a.numero_serie,a.numero_documento "

        sqlcommando = db.GetSqlStringCommand(sqlcommand1)
        Try
            ' CommandTimeout is in seconds; this very large value keeps the client from abandoning
            ' slow queries, while commands that never set it keep the provider's default.
            sqlcommando.CommandTimeout = 100000000
            ' Only the first table of the DataSet is returned, which is the single result set this
            ' query produces.
            Return db.ExecuteDataSet(sqlcommando).Tables(0)

        Catch ex As Exception
            ' Only the message is carried over, so callers get a plain Exception without the
            ' original type or stack trace; the same rethrow pattern recurs across the class.
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the lines of one guide, identified by guide number, warehouse and company, with
    ''' product, movement type and unit names joined in. ISNULL turns missing optional values into
    ''' '' or 0 so callers can read those columns without DBNull checks; secuencia, codigo_producto,
    ''' producto, cantidad, movimiento_almacen and unidad_medida are not wrapped and can still be
    ''' DBNull.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal Codigo_Guia_Almacen As Integer, ByVal Codigo_Almacen As String, ByVal Flag_SC As Boolean) As DataTable
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion()))
        Dim sqlcommand1 As String
        Dim sqlcommando As DbCommand

        ' The unit name is found through the product's codigo_unimed (d joined on b), while the
        ' codigo_unimed column returned is the one stored on the line, so the two can refer to
        ' different units.
        sqlcommand1 = "SELECT a.secuencia,a.codigo_producto,b.producto,a.cantidad,c.movimiento_almacen," & _
        "d.unidad_medida,ISNULL(a.codigo_unimed,'') AS codigo_unimed,ISNULL(a.precio_unitario,0.0) AS precio_unitario," & _
        "ISNULL(b.codigo_categoria,'') AS codigo_categoria,ISNULL(b.codigo_linea,'') AS codigo_linea," & _
        "ISNULL(b.codigo_sublinea,'') AS codigo_sublinea,ISNULL(codigo_marca,0) AS codigo_marca," & _
        "ISNULL(b.codigotemporada,0) AS codigotemporada,ISNULL(b.flag_no_kardex,'') AS flag_no_kardex," & _
        "ISNULL(b.codigo_generico,'') AS codigo_generico" & _
        " FROM detalle_kardex a" & _
        " LEFT JOIN m_productos b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_producto=b.codigo_producto" & _
        " LEFT JOIN m_movimiento_almacenes c ON a.codigo_movimiento=c.codigo_movimiento" & _
        " LEFT JOIN m_unidadmedida d ON b.codigo_unimed=d.codigo_unimed" & _
        " WHERE a.codigo_guia_almacen='" & CType(Codigo_Guia_Almacen, String) & "' AND a.codigo_almacen='" & Codigo_Almacen & "' AND "

        ' The company code follows Flag_SC exactly as the connection does, so a central query
        ' filters by codigo_empresa_central.
        sqlcommand1 = sqlcommand1 & " a.codigo_empresa='" & IIf(Flag_SC, ConfigurationManager.AppSettings("codigo_empresa_central"), ConfigurationManager.AppSettings("codigo_empresa")) & "'"

        sqlcommando = db.GetSqlStringCommand(sqlcommand1)
        Try
            sqlcommando.CommandTimeout = 100000000
            Return db.ExecuteDataSet(sqlcommando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ' OLD
    Public Shared Function Anula(ByVal Codigo_Almacen As String, ByVal Codigo_Guia_Almacen As Integer) As Boolean
        ' Sets state '05' on a guide's header and then its lines, on its own connection and
        ' transaction against the local database and codigo_empresa. The header update has to hit
        ' exactly one row; otherwise everything is rolled back and False is returned, so lines are
        ' touched only when the header matched. The line update's count is not checked, so a guide
        ' without lines still commits and returns True.
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlcommand1 As String
        Dim sqlcommando As DbCommand

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                ' The transaction ties header and line updates together: an exception in either
                ' rolls both back before the message is rethrown.
                Dim tx As DbTransaction = cn.BeginTransaction()
                Try
                    sqlcommand1 = "UPDATE cabecera_kardex SET codigo_estado='05',fecha_actualiza='" & MiFecha(Now) & _
                    "',usuario_actualiza='" & ConfigurationManager.AppSettings("usuario_id") & _
                    "',maquina_actualiza='" & Definiciones.Maquina & _
                    "' WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & _
                    "' AND codigo_almacen='" & Codigo_Almacen & _
                    "' AND codigo_guia_almacen='" & CType(Codigo_Guia_Almacen, String) & "'"

                    sqlcommando = db.GetSqlStringCommand(sqlcommand1)
                    sqlcommando.CommandTimeout = 100000000
                    ' Requiring exactly one updated row means a missing guide, or a key that
                    ' matches more than one header, returns False after rollback.
                    If db.ExecuteNonQuery(sqlcommando, tx) = 1 Then
                        sqlcommand1 = ""
                        sqlcommando.Dispose()
                        sqlcommand1 = "UPDATE detalle_kardex SET codigo_estado='05',fecha_actualiza='" & MiFecha(Now) & _
                        "',usuario_actualiza='" & ConfigurationManager.AppSettings("usuario_id") & _
                        "',maquina_actualiza='" & Definiciones.Maquina & _
                        "' WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & _
                        "' AND codigo_almacen='" & Codigo_Almacen & _
                        "' AND codigo_guia_almacen='" & CType(Codigo_Guia_Almacen, String) & "'"
                        sqlcommando = db.GetSqlStringCommand(sqlcommand1)
                        sqlcommando.CommandTimeout = 100000000
                        ' Lines take the same state as their header; the number of rows changed
                        ' here is not examined.
                        db.ExecuteNonQuery(sqlcommando, tx)
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ' NEW (TRANSACCION)
    Public Shared Function Anula(ByVal Codigo_Almacen As String, ByVal Codigo_Guia_Almacen As Integer, ByVal transaction As DbTransaction) As Boolean
        ' ExecuteNonQuery with a transaction runs on that transaction's connection, so the
        ' caller's transaction has to belong to the local database this method addresses by
        ' codigo_empresa.
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlcommand1 As String
        Dim sqlcommando As DbCommand

        Try
            sqlcommand1 = "UPDATE cabecera_kardex SET codigo_estado='05',fecha_actualiza='" & MiFecha(Now) & _
            "',usuario_actualiza='" & ConfigurationManager.AppSettings("usuario_id") & _
            "',maquina_actualiza='" & Definiciones.Maquina & _
            "' WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & _
            "' AND codigo_almacen='" & Codigo_Almacen & _
            "' AND codigo_guia_almacen='" & CType(Codigo_Guia_Almacen, String) & "'"

            sqlcommando = db.GetSqlStringCommand(sqlcommand1)
            sqlcommando.CommandTimeout = 100000000
            ' Same exactly-one-row test as in the other overload; the line update runs only after
            ' it passes.
            If db.ExecuteNonQuery(sqlcommando, transaction) = 1 Then
                sqlcommand1 = ""
                sqlcommando.Dispose()
                sqlcommand1 = "UPDATE detalle_kardex SET codigo_estado='05',fecha_actualiza='" & MiFecha(Now) & _
                "',usuario_actualiza='" & ConfigurationManager.AppSettings("usuario_id") & _
                "',maquina_actualiza='" & Definiciones.Maquina & _
                "' WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & _
                "' AND codigo_almacen='" & Codigo_Almacen & _
                "' AND codigo_guia_almacen='" & CType(Codigo_Guia_Almacen, String) & "'"
                sqlcommando = db.GetSqlStringCommand(sqlcommand1)
                sqlcommando.CommandTimeout = 100000000
                db.ExecuteNonQuery(sqlcommando, transaction)
                ' True means the header changed; how many lines changed is not checked.
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts all lines of BE as one batched command under a guide number supplied by the caller,
    ''' with no transaction; Flag_SC picks the connection and the company code setting. Each line
    ''' gets valor_manual 'N' and state '01', and its date is the header date with the time dropped.
    ''' An empty Detalles builds no SQL and returns True without touching the database.
    ''' </summary>
    Public Shared Function NuevoVenta_Detalle(ByVal BE As Kardex_POS_BE, ByVal Codigo_Guia_Almacen As Integer, Flag_SC As Boolean) As Boolean
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion()))
        Dim sqlcommand1 As String
        Dim sqlcommando As DbCommand
        Dim reg_afec_insert As Integer = 0

        Try
            sqlcommand1 = ""
            ' Each pass appends a complete INSERT ending in "; ", so the batch holds one statement
            ' per line and reg_afec_insert counts them for the check after execution.
            For Each ITEM As Kardex_POS_BE.DetalleBE In BE.Detalles
                reg_afec_insert = reg_afec_insert + 1
                sqlcommand1 = sqlcommand1 + _
                "INSERT INTO detalle_kardex (" + _
                "codigo_empresa," + _
                "codigo_guia_almacen,codigo_almacen," + _
                "secuencia,codigo_movimiento,fecha," + _
                "cantidad,precio_unitario,codigo_producto," + _
                "valor_manual,codigo_estado,codigo_unimed," + _
                "fecha_creacion,usuario_creacion,maquina_creacion)" + _
                "VALUES ('" & ConfigurationManager.AppSettings(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "'," & _
                "'" & Codigo_Guia_Almacen & "'," & _
                "'" & BE.Codigo_Almacen & "'," & _
                "'" & ITEM.Secuencia & "'," & _
                "'" & ITEM.Codigo_Movimiento & "'," & _
                "'" & MiFecha(BE.Fecha.Date) & "'," & _
                "'" & ITEM.Cantidad & "'," & _
                "'" & ITEM.Precio_Unitario & "'," & _
                "'" & ITEM.Codigo_Producto & "'," & _
                "'" & "N" & "','" & "01" & "'," & IIf(Trim(ITEM.Codigo_UniMed) = "", "NULL", "'" + ITEM.Codigo_UniMed + "'") & "," & _
                "'" & MiFecha(Now) & "'," & _
                "'" & ConfigurationManager.AppSettings("usuario_id") & "'," & _
                "'" & Maquina() & "'); "
            Next

            ' An empty batch means there were no lines; executing empty command text would raise
            ' an error, so this returns before building a command.
            If sqlcommand1 = "" Then
                Return True
            Else

                sqlcommando = db.GetSqlStringCommand(sqlcommand1)
                sqlcommando.CommandTimeout = 100000000
                ' ExecuteNonQuery reports the total rows affected across the whole batch, so three
                ' lines need a result of at least 3, and >= also accepts higher totals. With no
                ' transaction, a statement that fails mid-batch can leave the earlier inserts in
                ' place.
                If db.ExecuteNonQuery(sqlcommando) >= reg_afec_insert Then
                    Return True
                Else
                    Return False
                End If
            End If


        Catch ex As Exception
            ' A message box with the message and stack trace is shown before the rethrow, so the
            ' call blocks until the dialog is dismissed.
            MsgBox(ex.Message & "*" & ex.StackTrace, MsgBoxStyle.OkOnly, "Kardex detalle")
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates a complete local movement inside the caller's transaction: next guide number and
    ''' document number, header insert, counter increment, and lines linked to the header's identity
    ''' value. The assigned numbers are written back into BE. False means some step did not affect
    ''' the expected rows; nothing is rolled back here, so the caller rolls back on False or on an
    ''' exception.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Kardex_POS_BE, ByVal Codigo_Movimiento_Caja As Integer, ByVal Documento As String, ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlcommand1, sqlcommando3 As String
        Dim sqlcommando As DbCommand
        Dim Codigo_Guia_Almacen, Numero_Documento, Reg_afec_insert As Integer
        Dim sqlcommando2 As DbCommand
        ' campo_bd_afectado holds the last stage reached ('cabecera', 'almacen' or 'detalle') so
        ' the error dialog shows where the failure happened; it stays empty for failures before
        ' the header insert.
        Dim campo_bd_afectado As String

        campo_bd_afectado = ""

        Try
            ' INICIANDO NUEVO CÓDIGO PARA: kardex_modifica_sin_IdKardex
            sqlcommand1 = "SELECT Name,is_identity,seed_value,increment_value,is_not_for_replication,last_value FROM sys.identity_columns where name='IDKARDEX'"
            sqlcommando = db.GetSqlStringCommand(sqlcommand1)
            sqlcommando.CommandTimeout = 100000000
            ' Without an identity IDKARDEX, the plain IDKARDEX column of CABECERA_KARDEX is dropped
            ' and added back as the identity, and the movement is then written. When there is no
            ' column to drop, the identity column is added and the error is raised.
            Using dr As DbDataReader = db.ExecuteReader(sqlcommando, transaction)
                If Not dr.HasRows Then
                    Dim sqlcommand_1 As String


                    sqlcommand_1 = "alter table CABECERA_KARDEX DROP COLUMN IDKARDEX"

                    ' The drop runs on a fresh connection outside the caller's transaction, so it
                    ' takes effect whether or not the movement is later committed.
                    Dim db_1 As New SqlDatabase(General.Conexion())
                    Dim sqlcommando_1 As DbCommand

                    sqlcommando_1 = db_1.GetSqlStringCommand(sqlcommand_1)
                    Try
                        sqlcommando_1.CommandTimeout = 100000000
                        db_1.ExecuteNonQuery(sqlcommando_1)
                        Actualizar_BD_DAO.Campo_Add_IdKardex_Cabecera_Kardex()

                    Catch a As Exception
                        Actualizar_BD_DAO.Campo_Add_IdKardex_Cabecera_Kardex()
                        Throw New Exception(a.Message)
                    End Try

                End If
            End Using
            sqlcommando.Dispose()

            sqlcommand1 = ""
            ' UPDLOCK with HOLDLOCK keeps the rows read locked until the caller's transaction
            ' ends, so a second caller numbering the same warehouse waits here instead of reading
            ' the same maximum. With 120 as the highest guide the new one is 121; a warehouse with
            ' no headers starts at 1.
            sqlcommand1 = "SELECT TOP 1 codigo_guia_almacen FROM cabecera_kardex WITH (UPDLOCK, HOLDLOCK) WHERE codigo_almacen='" & BE.Codigo_Almacen & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' ORDER BY codigo_guia_almacen DESC"
            sqlcommando = db.GetSqlStringCommand(sqlcommand1)
            sqlcommando.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(sqlcommando, transaction)
                If dr.HasRows Then
                    While dr.Read
                        Codigo_Guia_Almacen = dr("codigo_guia_almacen") + 1
                    End While
                Else
                    Codigo_Guia_Almacen = 1
                End If
                dr.Close()
            End Using
            sqlcommando.Dispose()

            sqlcommand1 = ""
            ' 'S' reads num_salida and 'I' reads num_ingreso; any other value leaves the command
            ' text empty, executing it raises an error, and that error reaches the catch below.
            If BE.Tipo_Mov_I_S = "S" Then
                sqlcommand1 = "SELECT num_salida AS numero_documento FROM m_almacenes WITH (UPDLOCK, HOLDLOCK) WHERE codigo_almacen='" & BE.Codigo_Almacen & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
            ElseIf BE.Tipo_Mov_I_S = "I" Then
                sqlcommand1 = "SELECT num_ingreso AS numero_documento FROM m_almacenes WITH (UPDLOCK, HOLDLOCK) WHERE codigo_almacen='" & BE.Codigo_Almacen & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
            End If
            sqlcommando = db.GetSqlStringCommand(sqlcommand1)
            sqlcommando.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(sqlcommando, transaction)
                If dr.HasRows Then
                    While dr.Read
                        ' The stored counter holds the last number issued, so a counter of 57
                        ' yields document 58, and the increment further down raises the counter to
                        ' 58 in the same transaction.
                        Numero_Documento = dr("numero_documento") + 1
                    End While
                Else
                    ' A warehouse without an m_almacenes row returns False before anything is
                    ' written; leaving the Using closes the reader.
                    Return False
                End If
                dr.Close()
            End Using
            sqlcommando.Dispose()
            sqlcommand1 = ""

            ' The header always gets series 1, tipo_auxiliar '01', state '01' and three 'N' flags.
            ' Zero or empty optional values (auxiliary, cash movement, POS fields, movement code)
            ' become SQL NULL, and Fecha_Pos equal to Date.MinValue stands for no POS date.
            ' Documento is appended to Glosa, and quotes in Nombre and the glosa are doubled so
            ' they stay inside their string literals.
            sqlcommand1 = "" + _
                            "INSERT INTO cabecera_kardex (" + _
                            "codigo_empresa,codigo_guia_almacen," + _
                            "codigo_almacen,codigo_documento," + _
                            "numero_serie,numero_documento," + _
                            "fecha,tipo_auxiliar," + _
                            "codigo_auxiliar,nombre," + _
                            "glosa,codigo_estado," + _
                            "fecha_creacion," + _
                            "usuario_creacion," + _
                            "maquina_creacion," + _
                            "codigo_movimiento_caja," + _
                            "flag_pos,flag_diferido,flag_rapido," + _
                            "id_pos,alm_pos,documento_pos," + _
                            "fecha_pos,almacen_pos,codigo_movimiento) " + _
                            "VALUES ('" + ConfigurationManager.AppSettings("codigo_empresa") + "'," + _
                            "'" + CType(Codigo_Guia_Almacen, String) + "'," + _
                              "'" & BE.Codigo_Almacen & "'," + _
                            "'" & BE.Codigo_Documento & "',1," + _
                              "'" & Numero_Documento & "'," + _
                            "'" & MiFecha(BE.Fecha.Date) & _
                              "','01'," & _
                              IIf(BE.Codigo_Auxiliar = 0, "NULL", "'" & BE.Codigo_Auxiliar & "'") & _
                              "," & _
                              "'" & Replace(BE.Nombre, "'", "''") & "','" & Replace(BE.Glosa & Documento, "'", "''") & "','01'," & _
                            "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," & _
                            "" & _
                            IIf(Codigo_Movimiento_Caja = 0, "NULL", "'" + CType(Codigo_Movimiento_Caja, String) + "'") & _
                            "," + _
                            "'N','N','N'," + _
                            "" & _
                            IIf(BE.Id_Pos = 0, "NULL", "'" & BE.Id_Pos & "'") & "," + _
                            "" & IIf(BE.Alm_Pos = "", "NULL", "'" & BE.Alm_Pos & "'") & "," + _
                            "" & IIf(BE.Documento_Pos = "", "NULL", "'" & BE.Documento_Pos & "'") & "," + _
                            "" & IIf(BE.Fecha_Pos = Date.MinValue, "NULL", "'" & MiFecha(BE.Fecha_Pos) & "'") & "," + _
                            "" & IIf(BE.Almacen_Pos = "", "NULL", "'" & BE.Almacen_Pos & "'") & "," + _
                            "" & IIf(BE.Codigo_Movimiento = "", "NULL", "'" & BE.Codigo_Movimiento & "'") & _
                            ")"

            sqlcommando = db.GetSqlStringCommand(sqlcommand1)
            sqlcommando.CommandTimeout = 100000000
            ' The stage marker is set before each step runs, so the dialog names the step that was
            ' executing when the exception occurred.
            campo_bd_afectado = "cabecera"
            If db.ExecuteNonQuery(sqlcommando, transaction) = 1 Then
                sqlcommando.Dispose()
                sqlcommand1 = ""

                ' @@IDENTITY returns the last identity value generated in this session, which is
                ' the header just inserted as long as no trigger inserts into another identity
                ' table; each line stores it in idkardex.
                sqlcommand1 = "SELECT @@IDENTITY"
                sqlcommando = db.GetSqlStringCommand(sqlcommand1)
                sqlcommando.CommandTimeout = 100000000
                ' If no identity value was generated in the session, @@IDENTITY is NULL and the
                ' conversion to Integer throws, which the dialog reports under 'cabecera'.
                Dim idKardex As Integer = CType(db.ExecuteScalar(sqlcommando, transaction), Integer)
                sqlcommand1 = ""
                ' BE gets the numbers before the lines are written, so callers such as
                ' Nuevo_Guia_Despacho read BE.Numero_Documento and BE.Codigo_Guia_Almacen after
                ' True; on a later False these fields already hold the new values.
                BE.Codigo_Guia_Almacen = Codigo_Guia_Almacen
                BE.Numero_Documento = Numero_Documento
                sqlcommand1 = ""
                sqlcommando3 = ""
                ' The loop only assembles the batch; it is executed after the counter update, and
                ' any earlier miss returns False before the lines are sent.
                For Each ITEM As Kardex_POS_BE.DetalleBE In BE.Detalles
                    Reg_afec_insert = Reg_afec_insert + 1
                    sqlcommand1 = sqlcommand1 + _
                    "INSERT INTO detalle_kardex (" + _
                    "idkardex,codigo_empresa,codigo_guia_almacen,codigo_almacen," + _
                   "secuencia,codigo_movimiento,fecha," + _
                   "cantidad,precio_unitario,codigo_producto," + _
                   "valor_manual,codigo_estado,codigo_unimed," + _
                   "fecha_creacion,usuario_creacion,maquina_creacion)" + _
                    "VALUES (" + CType(idKardex, String) + ",'" + ConfigurationManager.AppSettings("codigo_empresa") + _
                   "','" + CType(Codigo_Guia_Almacen, String) + _
                   "','" + BE.Codigo_Almacen + "'," + _
                   "'" + CType(ITEM.Secuencia, String) + _
                   "','" + ITEM.Codigo_Movimiento + "','" + MiFecha(BE.Fecha.Date) + _
                   "','" + CType(ITEM.Cantidad, String) + _
                   "','" + CType(ITEM.Precio_Unitario, String) + _
                   "','" + ITEM.Codigo_Producto + _
                   "','" + "N" + "','01'," & IIf(Trim(ITEM.Codigo_UniMed) = "", "NULL", "'" + ITEM.Codigo_UniMed + "'") & "," + _
                   "'" + MiFecha(Now) + "','" + ConfigurationManager.AppSettings("usuario_id") & _
                   "','" + Maquina() + "'); "
                Next

                ' Increments the same counter that was read above, so after the header insert the
                ' stored value equals the document number just used.
                If BE.Tipo_Mov_I_S = "S" Then
                    sqlcommando3 = "UPDATE m_almacenes SET num_salida = num_salida + 1 WHERE codigo_almacen='" & BE.Codigo_Almacen & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
                ElseIf BE.Tipo_Mov_I_S = "I" Then
                    sqlcommando3 = "UPDATE m_almacenes SET num_ingreso = num_ingreso + 1 WHERE codigo_almacen='" & BE.Codigo_Almacen & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
                End If

                sqlcommando2 = db.GetSqlStringCommand(sqlcommando3)
                sqlcommando2.CommandTimeout = 100000000
                campo_bd_afectado = "almacen"
                ' The counter update has to hit exactly one warehouse row before the lines are
                ' sent.
                If db.ExecuteNonQuery(sqlcommando2, transaction) = 1 Then

                    ' An empty Detalles leaves the batch empty, and the movement is complete with
                    ' only header and counter.
                    If sqlcommand1 = "" Then
                        Return True
                    Else
                        Dim sqlcommando0 As DbCommand
                        sqlcommando0 = db.GetSqlStringCommand(sqlcommand1)
                        sqlcommando0.CommandTimeout = 100000000
                        campo_bd_afectado = "detalle"
                        ' The batch has to report at least as many affected rows as there are
                        ' lines; a lower total falls through to the False below.
                        If db.ExecuteNonQuery(sqlcommando0, transaction) >= Reg_afec_insert Then
                            Return True
                        End If

                    End If
                End If
            End If
            ' Every path that did not return True ends here, with the caller's transaction still
            ' open and not rolled back.
            Return False
        Catch ex As Exception
            ' The stage name is appended to the dialog text, e.g. ending in "*almacen" when the
            ' counter update failed, and the error is then rethrown with only its message.
            MsgBox(ex.Message & "*" & ex.StackTrace & "*" & campo_bd_afectado, MsgBoxStyle.OkOnly, "Kardex cabecera local")
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Runs the same sequence as the four-argument Nuevo statement for statement: identity check,
    ''' locked numbering, header, counter, then the line batch, all in the caller's transaction with
    ''' the same False-and-rollback contract. Because the two bodies are identical, they give the
    ''' same results only as long as both are kept in step.
    ''' </summary>
    Public Shared Function NuevoInventarios(ByVal BE As Kardex_POS_BE, ByVal Codigo_Movimiento_Caja As Integer, ByVal Documento As String, ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlcommand1, sqlcommando3 As String
        Dim sqlcommando As DbCommand
        Dim Codigo_Guia_Almacen, Numero_Documento, Reg_afec_insert As Integer
        Dim sqlcommando2 As DbCommand
        Dim campo_bd_afectado As String

        campo_bd_afectado = ""

        Try
            ' INICIANDO NUEVO CÓDIGO PARA: kardex_modifica_sin_IdKardex
            sqlcommand1 = "SELECT Name,is_identity,seed_value,increment_value,is_not_for_replication,last_value FROM sys.identity_columns where name='IDKARDEX'"
            sqlcommando = db.GetSqlStringCommand(sqlcommand1)
            sqlcommando.CommandTimeout = 100000000
            ' Without an identity IDKARDEX, the plain IDKARDEX column of CABECERA_KARDEX is dropped
            ' and added back as the identity, and the movement is then written. When there is no
            ' column to drop, the identity column is added and the error is raised.
            Using dr As DbDataReader = db.ExecuteReader(sqlcommando, transaction)
                If Not dr.HasRows Then
                    Dim sqlcommand_1 As String


                    sqlcommand_1 = "alter table CABECERA_KARDEX DROP COLUMN IDKARDEX"

                    Dim db_1 As New SqlDatabase(General.Conexion())
                    Dim sqlcommando_1 As DbCommand

                    sqlcommando_1 = db_1.GetSqlStringCommand(sqlcommand_1)
                    Try
                        sqlcommando_1.CommandTimeout = 100000000
                        db_1.ExecuteNonQuery(sqlcommando_1)
                        Actualizar_BD_DAO.Campo_Add_IdKardex_Cabecera_Kardex()

                    Catch a As Exception
                        Actualizar_BD_DAO.Campo_Add_IdKardex_Cabecera_Kardex()
                        Throw New Exception(a.Message)
                    End Try

                End If
            End Using
            sqlcommando.Dispose()

            sqlcommand1 = ""
            ' Same locked read as in Nuevo: the warehouse's highest guide number plus one, or 1
            ' when the warehouse has no headers yet.
            sqlcommand1 = "SELECT TOP 1 codigo_guia_almacen FROM cabecera_kardex WITH (UPDLOCK, HOLDLOCK) WHERE codigo_almacen='" & BE.Codigo_Almacen & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' ORDER BY codigo_guia_almacen DESC"
            sqlcommando = db.GetSqlStringCommand(sqlcommand1)
            sqlcommando.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(sqlcommando, transaction)
                If dr.HasRows Then
                    While dr.Read
                        Codigo_Guia_Almacen = dr("codigo_guia_almacen") + 1
                    End While
                Else
                    Codigo_Guia_Almacen = 1
                End If
                dr.Close()
            End Using
            sqlcommando.Dispose()

            sqlcommand1 = ""
            If BE.Tipo_Mov_I_S = "S" Then
                ' As in Nuevo, 'S' takes num_salida, 'I' takes num_ingreso, and any other value
                ' leaves an empty command that raises an error when executed.
                sqlcommand1 = "SELECT num_salida AS numero_documento FROM m_almacenes WITH (UPDLOCK, HOLDLOCK) WHERE codigo_almacen='" & BE.Codigo_Almacen & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
            ElseIf BE.Tipo_Mov_I_S = "I" Then
                sqlcommand1 = "SELECT num_ingreso AS numero_documento FROM m_almacenes WITH (UPDLOCK, HOLDLOCK) WHERE codigo_almacen='" & BE.Codigo_Almacen & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
            End If
            sqlcommando = db.GetSqlStringCommand(sqlcommand1)
            sqlcommando.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(sqlcommando, transaction)
                If dr.HasRows Then
                    While dr.Read
                        ' The counter holds the last issued number, so the document number is one
                        ' higher; the increment below stores that same value.
                        Numero_Documento = dr("numero_documento") + 1
                    End While
                Else
                    Return False
                End If
                dr.Close()
            End Using
            sqlcommando.Dispose()
            sqlcommand1 = ""

            sqlcommand1 = "" + _
                            "INSERT INTO cabecera_kardex (" + _
                            "codigo_empresa,codigo_guia_almacen," + _
                            "codigo_almacen,codigo_documento," + _
                            "numero_serie,numero_documento," + _
                            "fecha,tipo_auxiliar," + _
                            "codigo_auxiliar,nombre," + _
                            "glosa,codigo_estado," + _
                            "fecha_creacion," + _
                            "usuario_creacion," + _
                            "maquina_creacion," + _
                            "codigo_movimiento_caja," + _
                            "flag_pos,flag_diferido,flag_rapido," + _
                            "id_pos,alm_pos,documento_pos," + _
                            "fecha_pos,almacen_pos,codigo_movimiento) " + _
                            "VALUES ('" + ConfigurationManager.AppSettings("codigo_empresa") + "'," + _
                            "'" + CType(Codigo_Guia_Almacen, String) + "'," + _
                              "'" & BE.Codigo_Almacen & "'," + _
                            "'" & BE.Codigo_Documento & "',1," + _
                              "'" & Numero_Documento & "'," + _
                            "'" & MiFecha(BE.Fecha.Date) & _
                              "','01'," & _
                              IIf(BE.Codigo_Auxiliar = 0, "NULL", "'" & BE.Codigo_Auxiliar & "'") & _
                              "," & _
                              "'" & Replace(BE.Nombre, "'", "''") & "','" & Replace(BE.Glosa & Documento, "'", "''") & "','01'," & _
                            "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," & _
                            "" & _
                            IIf(Codigo_Movimiento_Caja = 0, "NULL", "'" + CType(Codigo_Movimiento_Caja, String) + "'") & _
                            "," + _
                            "'N','N','N'," + _
                            "" & _
                            IIf(BE.Id_Pos = 0, "NULL", "'" & BE.Id_Pos & "'") & "," + _
                            "" & IIf(BE.Alm_Pos = "", "NULL", "'" & BE.Alm_Pos & "'") & "," + _
                            "" & IIf(BE.Documento_Pos = "", "NULL", "'" & BE.Documento_Pos & "'") & "," + _
                            "" & IIf(BE.Fecha_Pos = Date.MinValue, "NULL", "'" & MiFecha(BE.Fecha_Pos) & "'") & "," + _
                            "" & IIf(BE.Almacen_Pos = "", "NULL", "'" & BE.Almacen_Pos & "'") & "," + _
                            "" & IIf(BE.Codigo_Movimiento = "", "NULL", "'" & BE.Codigo_Movimiento & "'") & _
                            ")"

            sqlcommando = db.GetSqlStringCommand(sqlcommand1)
            sqlcommando.CommandTimeout = 100000000
            campo_bd_afectado = "cabecera"
            ' The header insert has to report exactly one row before the identity is read and the
            ' lines are prepared.
            If db.ExecuteNonQuery(sqlcommando, transaction) = 1 Then
                sqlcommando.Dispose()
                sqlcommand1 = ""

                sqlcommand1 = "SELECT @@IDENTITY"
                sqlcommando = db.GetSqlStringCommand(sqlcommand1)
                sqlcommando.CommandTimeout = 100000000
                ' The identity of the header just inserted is carried into every line's idkardex
                ' column.
                Dim idKardex As Integer = CType(db.ExecuteScalar(sqlcommando, transaction), Integer)
                sqlcommand1 = ""
                BE.Codigo_Guia_Almacen = Codigo_Guia_Almacen
                BE.Numero_Documento = Numero_Documento
                sqlcommand1 = ""
                sqlcommando3 = ""
                For Each ITEM As Kardex_POS_BE.DetalleBE In BE.Detalles
                    Reg_afec_insert = Reg_afec_insert + 1
                    sqlcommand1 = sqlcommand1 + _
                    "INSERT INTO detalle_kardex (" + _
                    "idkardex,codigo_empresa,codigo_guia_almacen,codigo_almacen," + _
                   "secuencia,codigo_movimiento,fecha," + _
                   "cantidad,precio_unitario,codigo_producto," + _
                   "valor_manual,codigo_estado,codigo_unimed," + _
                   "fecha_creacion,usuario_creacion,maquina_creacion)" + _
                    "VALUES (" + CType(idKardex, String) + ",'" + ConfigurationManager.AppSettings("codigo_empresa") + _
                   "','" + CType(Codigo_Guia_Almacen, String) + _
                   "','" + BE.Codigo_Almacen + "'," + _
                   "'" + CType(ITEM.Secuencia, String) + _
                   "','" + ITEM.Codigo_Movimiento + "','" + MiFecha(BE.Fecha.Date) + _
                   "','" + CType(ITEM.Cantidad, String) + _
                   "','" + CType(ITEM.Precio_Unitario, String) + _
                   "','" + ITEM.Codigo_Producto + _
                   "','" + "N" + "','01'," & IIf(Trim(ITEM.Codigo_UniMed) = "", "NULL", "'" + ITEM.Codigo_UniMed + "'") & "," + _
                   "'" + MiFecha(Now) + "','" + ConfigurationManager.AppSettings("usuario_id") & _
                   "','" + Maquina() + "'); "
                Next

                If BE.Tipo_Mov_I_S = "S" Then
                    sqlcommando3 = "UPDATE m_almacenes SET num_salida = num_salida + 1 WHERE codigo_almacen='" & BE.Codigo_Almacen & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
                ElseIf BE.Tipo_Mov_I_S = "I" Then
                    sqlcommando3 = "UPDATE m_almacenes SET num_ingreso = num_ingreso + 1 WHERE codigo_almacen='" & BE.Codigo_Almacen & "' AND codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
                End If

                sqlcommando2 = db.GetSqlStringCommand(sqlcommando3)
                sqlcommando2.CommandTimeout = 100000000
                campo_bd_afectado = "almacen"
                ' Exactly one warehouse row has to take the counter increment before the lines are
                ' sent.
                If db.ExecuteNonQuery(sqlcommando2, transaction) = 1 Then

                    If sqlcommand1 = "" Then
                        Return True
                    Else
                        Dim sqlcommando0 As DbCommand
                        sqlcommando0 = db.GetSqlStringCommand(sqlcommand1)
                        sqlcommando0.CommandTimeout = 100000000
                        campo_bd_afectado = "detalle"
                        If db.ExecuteNonQuery(sqlcommando0, transaction) >= Reg_afec_insert Then
                            Return True
                        End If

                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            ' The dialog title is the same one Nuevo uses, so only the stack trace tells which of
            ' the two methods failed.
            MsgBox(ex.Message & "*" & ex.StackTrace & "*" & campo_bd_afectado, MsgBoxStyle.OkOnly, "Kardex cabecera local")
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Replaces the local movement tied to a central dispatch guide and marks that guide on the
    ''' central side, returning the new local document number or 0. It holds two transactions, one
    ''' on the local connection and one on the central connection from conexion_central, and rolls
    ''' both back on any failure.
    ''' </summary>
    Public Shared Function Nuevo_Guia_Despacho(ByVal BE As Kardex_POS_BE) As Integer
        Dim db As New SqlDatabase(General.Conexion())

        ' db2 reaches the central database; the header update there uses codigo_empresa_central,
        ' while the local work uses codigo_empresa.
        Dim db2 As New SqlDatabase(ConfigurationManager.AppSettings("conexion_central"))


        Dim sqlcommand1, sqlcommand2, msg As String
        Dim sqlcommando, sqlcommando2 As DbCommand


        Dim dt_AConsultarSC As New DataTable
        'APERTURA DE TRANSACCIONES SC-PV

        Dim Tx_anula_param_consulta_PV As DbTransaction

        Dim Tx_anula_param_consulta_SC As DbTransaction

        msg = ""

        Try
            Using cn_anula_param_consulta_PV As DbConnection = db.CreateConnection
                cn_anula_param_consulta_PV.Open()
                Tx_anula_param_consulta_PV = cn_anula_param_consulta_PV.BeginTransaction()

                Using cn_anula_param_consulta_SC As DbConnection = db2.CreateConnection
                    cn_anula_param_consulta_SC.Open()
                    Tx_anula_param_consulta_SC = cn_anula_param_consulta_SC.BeginTransaction()


                    Try
                        ' SALIDA POR CANJE PV
                        sqlcommand1 = "SELECT codigo_almacen,codigo_guia_almacen FROM cabecera_kardex " & _
                        "WHERE codigo_empresa='" + ConfigurationManager.AppSettings("codigo_empresa") & "' " & _
                        "AND ISNULL(id_pos,0)='" & BE.Id_Pos & "' " & _
                        "AND ISNULL(alm_pos,'')='" & BE.Alm_Pos & "'"
                        sqlcommando = db.GetSqlStringCommand(sqlcommand1)
                        sqlcommando.CommandTimeout = 100000000
                        ' This read runs without either transaction, on a separate connection of
                        ' its own.
                        dt_AConsultarSC = db.ExecuteDataSet(sqlcommando).Tables(0)

                        For Each dr As DataRow In dt_AConsultarSC.Rows
                            msg = "ANULA"

                            ' Each earlier header goes to state '05' inside the local transaction;
                            ' one failure rolls back both sides and returns 0, so nothing stays
                            ' annulled unless the whole replacement succeeds.
                            If Not Anula(dr("codigo_almacen"), dr("codigo_guia_almacen"), Tx_anula_param_consulta_PV) Then
                                Tx_anula_param_consulta_PV.Rollback()
                                Tx_anula_param_consulta_SC.Rollback()
                                Return 0
                            End If

                        Next

                        msg = "NUEVO"
                        ' NUEVO PARA VENTA CORRECTO
                        If Nuevo(BE, 0, "", Tx_anula_param_consulta_PV) Then
                            ' The central header identified by Alm_Pos (warehouse) and Id_Pos
                            ' (guide number) gets documento_pos as 'PE ' plus the local document
                            ' number padded to seven digits, so 58 becomes 'PE 0000058', state
                            ' '15', and id_pos and alm_pos pointing back at the new local guide
                            ' and warehouse.
                            sqlcommand2 = "UPDATE cabecera_kardex SET documento_pos='PE " & _
                            Format(BE.Numero_Documento, "0000000") & "',codigo_estado='15',fecha_pos='" & MiFecha(BE.Fecha.Date) & "',almacen_pos='" & BE.Almacen & "',sucursal_pos='" & BE.Sucursal_Pos & "',id_pos='" & BE.Codigo_Guia_Almacen & "',alm_pos='" & BE.Codigo_Almacen & "',fecha_actualiza='" & MiFecha(Now) & "',usuario_actualiza='" & ConfigurationManager.AppSettings("usuario_id") & "',maquina_actualiza='" & Definiciones.Maquina & "' WHERE " & _
                            "codigo_almacen='" & BE.Alm_Pos & "' AND codigo_guia_almacen='" & BE.Id_Pos & "' AND "
                            sqlcommand2 = sqlcommand2 & "codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' "

                            sqlcommando2 = db2.GetSqlStringCommand(sqlcommand2)

                            sqlcommando2.CommandTimeout = 100000000
                            msg = "NUEVA GUIA"
                            ' Exactly one central row has to change; the local transaction is
                            ' committed first and the central one second, as two separate commits.
                            If db2.ExecuteNonQuery(sqlcommando2, Tx_anula_param_consulta_SC) = 1 Then
                                Tx_anula_param_consulta_PV.Commit()
                                Tx_anula_param_consulta_SC.Commit()
                                Return BE.Numero_Documento

                            End If
                        End If

                        ' Reached when Nuevo returns False or the central update does not hit
                        ' exactly one row.
                        Tx_anula_param_consulta_PV.Rollback()
                        Tx_anula_param_consulta_SC.Rollback()

                        Return 0

                    Catch exce As Exception
                        ' Shows a dialog tagged with the stage in msg, rolls back both sides and
                        ' rethrows; the outer handler then shows a second dialog and prefixes msg,
                        ' so the caller sees e.g. "NUEVO <message>".
                        MsgBox(exce.Message & "*" & exce.StackTrace & "*" & msg, MsgBoxStyle.OkOnly, "Kardex cabecera SC1")
                        Tx_anula_param_consulta_PV.Rollback()
                        Tx_anula_param_consulta_SC.Rollback()

                        Throw New Exception(exce.Message)
                    End Try

                End Using
            End Using
        Catch ex As Exception
            ' Also catches failures opening either connection, where msg is still empty and the
            ' rethrown message starts with a space.
            MsgBox(ex.Message & "*" & ex.StackTrace & "*" & msg, MsgBoxStyle.OkOnly, "Kardex cabecera SC2")

            Throw New Exception(msg & " " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads the header fields of one guide into a new Kardex_POS_BE, with defaults for NULL
    ''' columns (0, '' or state '01'). When no row matches, the returned object has
    ''' Codigo_Guia_Almacen 0, which is how a caller can tell the guide was not found. When several
    ''' rows match, the last one read wins.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Guia_Almacen As Integer, ByVal Codigo_Almacen As String, Flag_SC As Boolean) As Kardex_POS_BE
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion()))
        Dim sqlcommand1 As String
        Dim sqlcommando As DbCommand

        sqlcommand1 = "SELECT codigo_guia_almacen,codigo_almacen,codigo_estado,fecha,numero_serie,numero_documento" & _
                      " FROM cabecera_kardex WHERE codigo_guia_almacen='" & CType(Codigo_Guia_Almacen, String) & "' AND codigo_almacen='" & Codigo_Almacen & "' AND "

        sqlcommand1 = sqlcommand1 & " codigo_empresa='" & IIf(Flag_SC, ConfigurationManager.AppSettings("codigo_empresa_central"), ConfigurationManager.AppSettings("codigo_empresa")) & "'"

        sqlcommando = db.GetSqlStringCommand(sqlcommand1)
        Dim sePos As New Kardex_POS_BE

        Try
            sqlcommando.CommandTimeout = 100000000

            Using dr As DbDataReader = db.ExecuteReader(sqlcommando)
                If dr.HasRows Then
                    While dr.Read
                        sePos.Codigo_Guia_Almacen = IIf(IsDBNull(dr("codigo_guia_almacen")), 0, dr("codigo_guia_almacen"))
                        sePos.Codigo_Almacen = IIf(IsDBNull(dr("codigo_almacen")), "", dr("codigo_almacen"))
                        sePos.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                        ' IIf yields an Object, and Nothing assigned to a Date becomes
                        ' Date.MinValue, so a NULL fecha comes back as that value.
                        sePos.Fecha = IIf(IsDBNull(dr("fecha")), Nothing, dr("fecha"))
                        sePos.Numero_Serie = IIf(IsDBNull(dr("numero_serie")), 0, dr("numero_serie"))
                        sePos.Numero_Documento = IIf(IsDBNull(dr("numero_documento")), 0, dr("numero_documento"))
                    End While
                    Return sePos
                End If
            End Using
            sePos.Codigo_Guia_Almacen = 0
            ' The not-found result is a fresh object whose only meaningful field is the guide
            ' number of 0.
            Return sePos
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts only a sale header in the caller's transaction and advances the warehouse counter,
    ''' returning the new guide number. It returns 0 when the warehouse has no counter row or when
    ''' the header insert or the counter update does not hit exactly one row. Unlike Nuevo it reads
    ''' the numbers without lock hints and writes no lines; NuevoVenta_Detalle inserts those
    ''' separately.
    ''' </summary>
    Public Shared Function NuevoVenta_Cabecera(ByVal BE As Kardex_POS_BE, ByVal Codigo_Movimiento_Caja As Integer, ByVal Documento As String, ByVal transaction As DbTransaction) As Integer
        Dim sqlcommando As DbCommand
        Dim Codigo_Guia_Almacen, Numero_Documento As Integer

        Dim sqlcommando1 As String = "select top 1 codigo_guia_almacen from cabecera_kardex where codigo_empresa='" + ConfigurationManager.AppSettings("codigo_empresa") + "' and codigo_almacen='" & BE.Codigo_Almacen & "' order by codigo_guia_almacen desc"
        Dim db As New SqlDatabase(General.Conexion())

        sqlcommando = db.GetSqlStringCommand(sqlcommando1)
        Try
            ' The reader is not in a Using block, so it is closed by hand on each path; it has to
            ' be closed before the next command runs on the transaction's connection.
            Dim dr As DbDataReader = db.ExecuteReader(sqlcommando, transaction)
            If dr.HasRows Then
                While dr.Read
                    Codigo_Guia_Almacen = dr("codigo_guia_almacen") + 1
                End While
            Else
                Codigo_Guia_Almacen = 1
            End If
            dr.Close()
            sqlcommando.Dispose()

            sqlcommando1 = ""
            If BE.Tipo_Mov_I_S = "S" Then
                ' The company literal ends with a space before its closing quote; SQL Server
                ' ignores trailing blanks when comparing strings with =, so the match is
                ' unaffected.
                sqlcommando1 = "select num_salida as numero_documento from m_almacenes where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "' ORDER BY numero_documento"
            ElseIf BE.Tipo_Mov_I_S = "I" Then
                sqlcommando1 = "select num_ingreso as numero_documento from m_almacenes where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "' ORDER BY numero_documento"
            End If
            sqlcommando = db.GetSqlStringCommand(sqlcommando1)

            dr = db.ExecuteReader(sqlcommando, transaction)
            If dr.HasRows Then
                While dr.Read
                    Numero_Documento = dr("numero_documento") + 1
                End While
            Else
                dr.Close()
                Return 0

            End If

            dr.Close()
            sqlcommando.Dispose()

            sqlcommando1 = ""

            ' The header gets the fixed nombre 'PUNTO DE VENTA', and codigo_auxiliar and
            ' codigo_movimiento_caja are always quoted values, so 0 is stored rather than NULL as
            ' Nuevo would.
            sqlcommando1 = "" + _
            "INSERT INTO cabecera_kardex (CODIGO_EMPRESA,CODIGO_GUIA_ALMACEN,CODIGO_ALMACEN,CODIGO_DOCUMENTO,NUMERO_SERIE,NUMERO_DOCUMENTO,FECHA,TIPO_AUXILIAR,CODIGO_AUXILIAR,NOMBRE,GLOSA,CODIGO_ESTADO," + _
            "FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION,CODIGO_MOVIMIENTO_CAJA,FLAG_POS,CODIGO_MOVIMIENTO,FLAG_DIFERIDO)" + _
            " VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" + CType(Codigo_Guia_Almacen, String) + "','" & BE.Codigo_Almacen & "','" & BE.Codigo_Documento & "',1,'" & CType(Numero_Documento, String) & "','" & MiFecha(BE.Fecha.Date) & "','" & "01" & "','" & CType(BE.Codigo_Auxiliar, String) & "','" & "PUNTO DE VENTA" & "','" & Replace(BE.Glosa & Documento, "'", "''") & "','01'," & _
            "'" + MiFecha(Now) + "','" + ConfigurationManager.AppSettings("usuario_id") & "','" + Maquina() & "','" + CType(Codigo_Movimiento_Caja, String) + "','" & "N" & "','" + BE.Codigo_Movimiento + "','" & "N" & "')"

            sqlcommando = db.GetSqlStringCommand(sqlcommando1)
            If db.ExecuteNonQuery(sqlcommando, transaction) = 1 Then
                Dim sql_update_m_almacenes As String = ""
                If BE.Tipo_Mov_I_S = "S" Then
                    sql_update_m_almacenes = "update m_almacenes set num_salida=num_salida+1 where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "'"
                ElseIf BE.Tipo_Mov_I_S = "I" Then
                    sql_update_m_almacenes = "update m_almacenes set num_ingreso=num_ingreso+1 where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "'"
                End If

                sqlcommando = db.GetSqlStringCommand(sql_update_m_almacenes)
                ' When the counter update does not hit exactly one row, control reaches End
                ' Function and the function returns its default value, 0.
                If db.ExecuteNonQuery(sqlcommando, transaction) = 1 Then
                    ' Success returns the guide number, whereas Nuevo(BE) returns the document
                    ' number.
                    Return Codigo_Guia_Almacen
                End If
            Else
                Return 0
            End If


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Central counterpart of NuevoVenta_Cabecera: it runs on the connection string Con inside the
    ''' caller's transaction and uses codigo_empresa_central. With Flag_Central 'S' it first deletes
    ''' an earlier central header, with its lines, for the same cash movement, POS warehouse,
    ''' document and movement, so sending again replaces that header instead of adding a second one.
    ''' Returns the new guide number or 0.
    ''' </summary>
    Public Shared Function NuevoVenta_Cabecera_SedeCentral(ByVal Flag_Central As String, ByVal BE As Kardex_POS_BE, _
                                                           ByVal Codigo_Transaccion As Integer, ByVal Documento As String, _
                                                           ByVal transaction As DbTransaction, ByVal Con As String) As Integer
        Dim sqlcommando As DbCommand
        Dim Codigo_Guia_Almacen, Numero_Documento As Integer

        Dim sqlcommando1 As String = "select top 1 codigo_guia_almacen from cabecera_kardex where codigo_empresa='" + ConfigurationManager.AppSettings("codigo_empresa_central") + "' and codigo_almacen='" & BE.Codigo_Almacen & "' order by codigo_guia_almacen desc"
        ' The transaction passed in has to come from a connection to the same database that Con
        ' names, since the commands run on the transaction's connection.
        Dim db As New SqlDatabase(Con)

        sqlcommando = db.GetSqlStringCommand(sqlcommando1)
        Try
            Dim dr As DbDataReader = db.ExecuteReader(sqlcommando, transaction)
            If dr.HasRows Then
                While dr.Read
                    Codigo_Guia_Almacen = dr("codigo_guia_almacen") + 1
                End While
            Else
                Codigo_Guia_Almacen = 1
            End If
            dr.Close()
            sqlcommando.Dispose()

            sqlcommando1 = ""
            If BE.Tipo_Mov_I_S = "S" Then
                sqlcommando1 = "select num_salida as numero_documento from m_almacenes where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "' ORDER BY numero_documento"
            ElseIf BE.Tipo_Mov_I_S = "I" Then
                sqlcommando1 = "select num_ingreso as numero_documento from m_almacenes where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "' ORDER BY numero_documento"
            End If
            sqlcommando = db.GetSqlStringCommand(sqlcommando1)

            dr = db.ExecuteReader(sqlcommando, transaction)
            If dr.HasRows Then
                While dr.Read
                    Numero_Documento = dr("numero_documento") + 1
                End While
            Else
                dr.Close()
                Return 0
            End If
            dr.Close()
            sqlcommando.Dispose()

            sqlcommando1 = ""

            ' Guide and document numbers are computed before the delete, so removing an earlier
            ' header does not lower them: if the deleted header was the highest, 120, in the same
            ' warehouse, the new one still gets 121.
            If Flag_Central = "S" Then

                Dim cmm2 As String
                ' The lookup uses BE.Alm_Pos as the warehouse while the new header goes to
                ' BE.Codigo_Almacen; with several matches, the last row read is the one deleted.
                cmm2 = "select codigo_guia_almacen from cabecera_kardex where codigo_empresa='" + ConfigurationManager.AppSettings("codigo_empresa_central") + _
                        "' and codigo_movimiento_caja='" & BE.Codigo_Movimiento_Caja & _
                        "' and codigo_almacen='" & BE.Alm_Pos & _
                        "' and Codigo_Documento='" & BE.Codigo_Documento & _
                        "' and Codigo_Movimiento='" & BE.Codigo_Movimiento & _
                        "'"
                Dim cm2 As DbCommand
                cm2 = db.GetSqlStringCommand(cmm2)
                dr = db.ExecuteReader(cm2, transaction)
                Dim Codigo_Guia_Almacen_ant As Integer = 0
                If dr.HasRows Then
                    While dr.Read
                        Codigo_Guia_Almacen_ant = dr("codigo_guia_almacen")
                    End While
                End If
                dr.Close()
                cm2.Dispose()
                cmm2 = ""

                If Codigo_Guia_Almacen_ant > 0 Then
                    cmm2 = "delete from detalle_kardex where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and codigo_almacen='" & BE.Alm_Pos & "' and codigo_guia_almacen='" & CType(Codigo_Guia_Almacen_ant, String) & "'"
                    cm2 = db.GetSqlStringCommand(cmm2)
                    ' A DELETE reports zero or more rows, so this test passes every time and the
                    ' header delete follows even when the guide had no lines.
                    If db.ExecuteNonQuery(cm2, transaction) >= 0 Then
                        cm2.Dispose()
                        cmm2 = ""
                        cmm2 = "delete from cabecera_kardex where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and codigo_almacen='" & BE.Alm_Pos & "' and codigo_guia_almacen='" & CType(Codigo_Guia_Almacen_ant, String) & "'"
                        cm2 = db.GetSqlStringCommand(cmm2)
                        ' The row count is converted to Boolean and the branch is empty, so the
                        ' header delete's result does not change what happens next.
                        If db.ExecuteNonQuery(cm2, transaction) Then

                        End If
                    End If
                End If
            End If

            ' The central header stores Codigo_Transaccion in codigo_transaccion_destino, flag_pos
            ' 'S', the state carried in BE, and an empty nombre.
            sqlcommando1 = "" + _
            "INSERT INTO cabecera_kardex (CODIGO_EMPRESA,CODIGO_GUIA_ALMACEN,CODIGO_ALMACEN,CODIGO_DOCUMENTO,NUMERO_SERIE,NUMERO_DOCUMENTO,FECHA,TIPO_AUXILIAR,CODIGO_AUXILIAR,GLOSA,CODIGO_ESTADO," + _
            "FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION,CODIGO_TRANSACCION_DESTINO,FLAG_POS,CODIGO_MOVIMIENTO,flag_diferido,flag_rapido,nombre)" + _
            " VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa_central") & "','" + CType(Codigo_Guia_Almacen, String) + "','" & BE.Codigo_Almacen & "','" & BE.Codigo_Documento & "',1,'" & CType(Numero_Documento, String) & "','" & MiFecha(BE.Fecha.Date) & "','" & "01" & "','" & CType(BE.Codigo_Auxiliar, String) & "','" & Replace(BE.Glosa & Documento, "'", "''") & "','" & BE.Codigo_Estado & "'," & _
            "'" + MiFecha(Now) + "','" + ConfigurationManager.AppSettings("usuario_id") & "','" + Maquina() + "','" + CType(Codigo_Transaccion, String) & "','" & "S" & "','" + BE.Codigo_Movimiento + "','" & "N" & "','" & "N" & "','')"

            sqlcommando = db.GetSqlStringCommand(sqlcommando1)

            If db.ExecuteNonQuery(sqlcommando, transaction) = 1 Then
                Dim sql_update_m_almacenes As String = ""
                If BE.Tipo_Mov_I_S = "S" Then
                    sql_update_m_almacenes = "update m_almacenes set num_salida=num_salida+1 where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "'"
                ElseIf BE.Tipo_Mov_I_S = "I" Then
                    sql_update_m_almacenes = "update m_almacenes set num_ingreso=num_ingreso+1 where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "'"
                End If

                sqlcommando = db.GetSqlStringCommand(sql_update_m_almacenes)
                If db.ExecuteNonQuery(sqlcommando, transaction) = 1 Then
                    Return Codigo_Guia_Almacen
                End If

            Else
                Return 0
            End If


        Catch ex As Exception
            ' Shows the message and stack trace in a dialog before rethrowing, so the call waits
            ' until the dialog is dismissed.
            MsgBox(ex.Message & "*" & ex.StackTrace, MsgBoxStyle.OkOnly, "Kardex cabecera")
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates a local movement on its own connection and transaction and returns the new document
    ''' number, not the guide number, or 0. Before the lines it makes sure each product has a
    ''' saldos_almacen row for the warehouse, inserting zero stock and cost where one is missing.
    ''' When Codigo_Inventario is set, the header stores it and every line gets valor_manual 'S'.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Kardex_POS_BE) As Integer
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlcommand1 As String
        Dim sqlcommando As DbCommand
        Dim sqlcommando0 As DbCommand
        Dim sqlcommando1 As DbCommand
        Dim sqlcommando_m_almacenes As DbCommand


        Dim Codigo_Guia_Almacen, Numero_Documento, Reg_afec_insert, Reg_afec_update_Almacen As Integer

        sqlcommand1 = "select top 1 codigo_guia_almacen from cabecera_kardex where codigo_empresa='" + ConfigurationManager.AppSettings("codigo_empresa") + "' and codigo_almacen='" & BE.Codigo_Almacen & "' order by codigo_guia_almacen desc"
        sqlcommando = db.GetSqlStringCommand(sqlcommand1)
        Reg_afec_insert = 0
        Reg_afec_update_Almacen = 0
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction()

                Try
                    Dim dr As DbDataReader = db.ExecuteReader(sqlcommando, tx)
                    If dr.HasRows Then
                        While dr.Read
                            Codigo_Guia_Almacen = dr("codigo_guia_almacen") + 1
                        End While
                    Else
                        Codigo_Guia_Almacen = 1
                    End If
                    dr.Close()
                    sqlcommando.Dispose()

                    sqlcommand1 = ""
                    If BE.Tipo_Mov_I_S = "S" Then
                        sqlcommand1 = "select num_salida as numero_documento from m_almacenes where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "' ORDER BY numero_documento"
                    ElseIf BE.Tipo_Mov_I_S = "I" Then
                        sqlcommand1 = "select num_ingreso as numero_documento from m_almacenes where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "' ORDER BY numero_documento"
                    End If
                    sqlcommando = db.GetSqlStringCommand(sqlcommand1)


                    dr = db.ExecuteReader(sqlcommando, tx)
                    If dr.HasRows Then
                        While dr.Read
                            Numero_Documento = dr("numero_documento") + 1
                        End While
                    Else
                        ' Exit Try skips the rollback below; leaving the Using disposes the
                        ' connection, which ends the uncommitted transaction, and the function
                        ' returns the 0 assigned to its name.
                        Nuevo = 0
                        Exit Try

                    End If
                    dr.Close()

                    sqlcommando.Dispose()
                    sqlcommand1 = ""

                    sqlcommand1 = "" + _
                    "INSERT INTO cabecera_kardex (CODIGO_EMPRESA,CODIGO_GUIA_ALMACEN,CODIGO_ALMACEN,CODIGO_DOCUMENTO,NUMERO_SERIE,NUMERO_DOCUMENTO,FECHA,NOMBRE,GLOSA,CODIGO_ESTADO,CODIGO_INVENTARIO,FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION,Codigo_Movimiento,FLAG_POS,FLAG_DIFERIDO,FLAG_RAPIDO)" + _
                    " VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" + CType(Codigo_Guia_Almacen, String) + "','" & BE.Codigo_Almacen & "'," + _
                    "'" & BE.Codigo_Documento & "',1,'" & CType(Numero_Documento, String) + "','" + MiFecha(BE.Fecha.Date) + _
                    "'," & IIf(BE.Nombre = "", "NULL", "'" + Replace(BE.Nombre, "'", "''") + "'") & ",'" + Replace(BE.Glosa, "'", "''") & "','01'," & IIf(BE.Codigo_Inventario = 0, "NULL", "'" + CType(BE.Codigo_Inventario, String) + "'") & "," + _
                    "'" + MiFecha(Now) + "','" + ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," & _
                    "" & IIf(BE.Codigo_Movimiento = "", "NULL", "'" + BE.Codigo_Movimiento + "'") & ",'N','N','N')"


                    sqlcommando = db.GetSqlStringCommand(sqlcommand1)


                    Dim sqlcommand2 As String = ""
                    Dim sqlcommand_saldo_stock As String = ""
                    Dim sqlcommand_stock_saldo As String = ""
                    If db.ExecuteNonQuery(sqlcommando, tx) = 1 Then

                        ' A Detalles of Nothing is accepted and gives a header-only movement.
                        If BE.Detalles Is Nothing Then
                            sqlcommand2 = ""
                        Else
                            For Each ITEM As Kardex_POS_BE.DetalleBE In BE.Detalles
                                ' VERIFICAR SI EXISTE EN SALDOS, SINO INSERTAR EN SALDOS_ALMACEN
                                sqlcommand_stock_saldo = ""
                                sqlcommand_stock_saldo = "select * from saldos_almacen where codigo_producto='" & ITEM.Codigo_Producto & "' and codigo_almacen='" & BE.Codigo_Almacen & "' and codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
                                sqlcommando0 = db.GetSqlStringCommand(sqlcommand_stock_saldo)
                                ' This existence check runs without the transaction, on a separate
                                ' connection, so it does not see this transaction's uncommitted
                                ' rows. If one product appears on two lines, both checks find no
                                ' row and two inserts are queued for it.
                                dr = db.ExecuteReader(sqlcommando0)
                                If dr.HasRows Then
                                Else
                                    Reg_afec_update_Almacen = Reg_afec_update_Almacen + 1
                                    ' New balance rows start with stock and both costs at zero;
                                    ' Reg_afec_update_Almacen counts them so the batch result can
                                    ' be compared exactly.
                                    sqlcommand_saldo_stock = sqlcommand_saldo_stock & "insert into saldos_almacen (codigo_empresa,codigo_producto,codigo_almacen,stock_fecha,costo_mn,costo_me) values ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & ITEM.Codigo_Producto & "','" & BE.Codigo_Almacen & "',0,0,0); "
                                End If
                                dr.Close()
                                sqlcommando0.Dispose()
                            Next

                            For Each ITEM As Kardex_POS_BE.DetalleBE In BE.Detalles
                                Reg_afec_insert = Reg_afec_insert + 1

                                sqlcommand2 = sqlcommand2 + _
                                "INSERT INTO detalle_kardex (CODIGO_EMPRESA,CODIGO_GUIA_ALMACEN,CODIGO_ALMACEN,"
                                sqlcommand2 = sqlcommand2 + "SECUENCIA,CODIGO_MOVIMIENTO,FECHA,"
                                sqlcommand2 = sqlcommand2 + "CANTIDAD,PRECIO_UNITARIO,CODIGO_PRODUCTO,"
                                sqlcommand2 = sqlcommand2 + "VALOR_MANUAL,CODIGO_ESTADO,CODIGO_UNIMED,"
                                sqlcommand2 = sqlcommand2 + "FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION)"
                                sqlcommand2 = sqlcommand2 + "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & CType(Codigo_Guia_Almacen, String) & "','" & BE.Codigo_Almacen & "',"
                                sqlcommand2 = sqlcommand2 + "'" & CType(ITEM.Secuencia, String) & "','" & ITEM.Codigo_Movimiento & "','" & MiFecha(BE.Fecha.Date) & "',"
                                sqlcommand2 = sqlcommand2 + "'" & CType(ITEM.Cantidad, String) & "','" & CType(ITEM.Precio_Unitario, String) & "','" & ITEM.Codigo_Producto & "',"
                                ' valor_manual is 'S' when the movement carries an inventory code
                                ' and 'N' otherwise, matching the value-or-NULL choice for
                                ' CODIGO_INVENTARIO in the header.
                                sqlcommand2 = sqlcommand2 + "" & IIf(BE.Codigo_Inventario = 0, "'N'", "'S'") & ",'01'," & IIf(Trim(ITEM.Codigo_UniMed) = "", "NULL", "'" + ITEM.Codigo_UniMed + "'") & ","
                                sqlcommand2 = sqlcommand2 + "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'); "

                            Next
                        End If

                        Dim sql_update_m_almacenes As String = ""
                        If BE.Tipo_Mov_I_S = "S" Then
                            sql_update_m_almacenes = "update m_almacenes set num_salida=num_salida+1 where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "'"
                        ElseIf BE.Tipo_Mov_I_S = "I" Then
                            sql_update_m_almacenes = "update m_almacenes set num_ingreso=num_ingreso+1 where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "'"
                        End If

                        sqlcommando_m_almacenes = db.GetSqlStringCommand(sql_update_m_almacenes)

                        ' Steps run as header, counter, missing balance rows and then lines; a
                        ' miss at any step falls through to the rollback and 0.
                        If db.ExecuteNonQuery(sqlcommando_m_almacenes, tx) = 1 Then

                            If sqlcommand2 = "" Then
                                tx.Commit()
                                ' With no lines there is nothing more to write, so the transaction
                                ' commits right after the counter update.
                                Return Numero_Documento
                            Else

                                If sqlcommand_saldo_stock <> "" Then

                                    sqlcommando0 = db.GetSqlStringCommand(sqlcommand_saldo_stock)

                                    ' The balance batch has to report exactly one row per queued
                                    ' insert, while the line batch only needs at least as many
                                    ' rows as there are lines.
                                    If db.ExecuteNonQuery(sqlcommando0, tx) = Reg_afec_update_Almacen Then
                                        sqlcommando1 = db.GetSqlStringCommand(sqlcommand2)
                                        If db.ExecuteNonQuery(sqlcommando1, tx) >= Reg_afec_insert Then
                                            tx.Commit()
                                            Return Numero_Documento
                                        End If
                                    End If

                                Else

                                    sqlcommando1 = db.GetSqlStringCommand(sqlcommand2)
                                    If db.ExecuteNonQuery(sqlcommando1, tx) >= Reg_afec_insert Then
                                        tx.Commit()
                                        Return Numero_Documento
                                    End If
                                End If
                            End If

                        End If
                    End If
                    ' Rolls back every path that did not commit.
                    tx.Rollback()

                    Return 0

                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes a transfer as two linked movements in one transaction: one in BE.Codigo_Almacen and a
    ''' mirror in BE.Codigo_Almacen_Transferencia, each with its own guide number and document
    ''' counter. With Tipo_Mov_I_S 'S' the first warehouse takes a num_salida number and the second
    ''' a num_ingreso; with 'I' the roles swap. Returns the first movement's document number, or 0
    ''' after rollback.
    ''' </summary>
    Public Shared Function Nuevo_Tranferencia_Ajuste(ByVal BE As Kardex_POS_BE) As Integer
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlcommand1, sqlcommand_t As String
        Dim sqlcommando, sqlcommando_t2 As DbCommand
        Dim sqlcommando_m_almacenes As DbCommand
        Dim sqlcommando1 As DbCommand
        Dim sqlcommando_update_detalle_almacen As DbCommand
        Dim sqlcommando_update_sal_alm As DbCommand

        Dim Codigo_Guia_Almacen1, Codigo_Guia_Almacen2, Numero_Documento1, Numero_Documento2, Reg_afec_insert1, Reg_afec_insert2 As Integer
        Dim sqlcommand_3_42_detalle_kardex_Origen, sqlcommand_3_42_detalle_kardex_Destino As String

        sqlcommand1 = "select top 1 codigo_guia_almacen from cabecera_kardex where codigo_empresa='" + ConfigurationManager.AppSettings("codigo_empresa") + "' and codigo_almacen='" & BE.Codigo_Almacen & "' order by codigo_guia_almacen desc"
        ' Both guide-number queries are prepared up front; the second one runs only after the
        ' first warehouse's counter has been read.
        sqlcommand_t = "select top 1 codigo_guia_almacen from cabecera_kardex where codigo_empresa='" + ConfigurationManager.AppSettings("codigo_empresa") + "' and codigo_almacen='" & BE.Codigo_Almacen_Transferencia & "' order by codigo_guia_almacen desc"

        sqlcommando = db.GetSqlStringCommand(sqlcommand1)
        sqlcommando_t2 = db.GetSqlStringCommand(sqlcommand_t)

        Reg_afec_insert1 = 0
        Reg_afec_insert2 = 0
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction()

                Try
                    Dim dr As DbDataReader = db.ExecuteReader(sqlcommando, tx)
                    If dr.HasRows Then
                        While dr.Read
                            Codigo_Guia_Almacen1 = dr("codigo_guia_almacen") + 1
                        End While
                    Else
                        Codigo_Guia_Almacen1 = 1
                    End If
                    dr.Close()
                    sqlcommando.Dispose()
                    sqlcommand1 = ""
                    If BE.Tipo_Mov_I_S = "S" Then
                        sqlcommand1 = "select num_salida as numero_documento from m_almacenes where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "' ORDER BY numero_documento"
                    ElseIf BE.Tipo_Mov_I_S = "I" Then
                        sqlcommand1 = "select num_ingreso as numero_documento from m_almacenes where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "' ORDER BY numero_documento"
                    End If
                    sqlcommando = db.GetSqlStringCommand(sqlcommand1)

                    dr = db.ExecuteReader(sqlcommando, tx)
                    If dr.HasRows Then
                        While dr.Read
                            Numero_Documento1 = dr("numero_documento") + 1
                        End While
                    Else
                        ' As in Nuevo(BE), Exit Try skips the explicit rollback, disposing the
                        ' connection ends the transaction, and 0 is returned.
                        Nuevo_Tranferencia_Ajuste = 0
                        Exit Try
                    End If
                    dr.Close()
                    sqlcommando.Dispose()
                    sqlcommand1 = ""

                    dr = db.ExecuteReader(sqlcommando_t2, tx)
                    If dr.HasRows Then
                        While dr.Read
                            Codigo_Guia_Almacen2 = dr("codigo_guia_almacen") + 1
                        End While
                    Else
                        Codigo_Guia_Almacen2 = 1
                    End If
                    dr.Close()
                    sqlcommando_t2.Dispose()
                    sqlcommand_t = ""
                    If BE.Tipo_Mov_I_S = "S" Then
                        ' The second warehouse uses the opposite counter from the first:
                        ' num_ingreso for 'S' and num_salida for 'I'.
                        sqlcommand_t = "select num_ingreso as numero_documento from m_almacenes where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen_Transferencia & "' ORDER BY numero_documento"
                    ElseIf BE.Tipo_Mov_I_S = "I" Then
                        sqlcommand_t = "select num_salida as numero_documento from m_almacenes where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen_Transferencia & "' ORDER BY numero_documento"
                    End If
                    sqlcommando_t2 = db.GetSqlStringCommand(sqlcommand_t)

                    dr = db.ExecuteReader(sqlcommando_t2, tx)
                    If dr.HasRows Then
                        While dr.Read
                            Numero_Documento2 = dr("numero_documento") + 1
                        End While
                    Else
                        Nuevo_Tranferencia_Ajuste = 0
                        Exit Try
                    End If
                    dr.Close()
                    sqlcommando_t2.Dispose()

                    sqlcommand_t = ""

                    ' Each header points at the other. For 'S' the first gets
                    ' codigo_guia_almacen_destino set to the second guide and
                    ' codigo_almacen_transferencia to the second warehouse; for 'I' it gets
                    ' codigo_guia_almacen_origen and codigo_almacen_origen instead. Both use guide
                    ' type '02', and Codigo_Inventario is always quoted, so 0 is stored rather
                    ' than NULL.
                    sqlcommand1 = "" + _
                    "INSERT INTO cabecera_kardex (CODIGO_EMPRESA,CODIGO_GUIA_ALMACEN,CODIGO_ALMACEN,CODIGO_DOCUMENTO,NUMERO_SERIE,NUMERO_DOCUMENTO,FECHA,NOMBRE,GLOSA,CODIGO_ESTADO,CODIGO_INVENTARIO,FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION,codigo_guia_almacen_origen,codigo_guia_almacen_destino,codigo_guia_tipo,codigo_almacen_transferencia,codigo_almacen_origen,Codigo_Movimiento,FLAG_POS,FLAG_DIFERIDO,FLAG_RAPIDO)" + _
                    " VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" + CType(Codigo_Guia_Almacen1, String) + "','" & BE.Codigo_Almacen & "'," + _
                    "'" & BE.Codigo_Documento & "',1,'" & CType(Numero_Documento1, String) + "','" + MiFecha(BE.Fecha.Date) + _
                    "'," & IIf(BE.Nombre = "", "NULL", "'" + Replace(BE.Nombre, "'", "''") + "'") & ",'" + Replace(BE.Glosa, "'", "''") & "','01','" & CType(BE.Codigo_Inventario, String) & "'," + _
                    "'" + MiFecha(Now) + "','" + ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," & _
                    "" & IIf(BE.Tipo_Mov_I_S = "I", "'" & CType(Codigo_Guia_Almacen2, String) & "'", "NULL") & "," & _
                    "" & IIf(BE.Tipo_Mov_I_S = "S", "'" & CType(Codigo_Guia_Almacen2, String) & "'", "NULL") & "," & _
                    "'02'," & _
                    "" & IIf(BE.Tipo_Mov_I_S = "S", "'" & BE.Codigo_Almacen_Transferencia & "'", "NULL") & "," & _
                    "" & IIf(BE.Tipo_Mov_I_S = "I", "'" & BE.Codigo_Almacen_Transferencia & "'", "NULL") & "," & _
                    "" & IIf(BE.Codigo_Movimiento = "", "NULL", "'" + BE.Codigo_Movimiento + "'") & ",'N','N','N')"


                    sqlcommando = db.GetSqlStringCommand(sqlcommand1)

                    ' The mirror header fills the opposite pair of columns: for 'S' it gets
                    ' codigo_guia_almacen_origen set to the first guide and codigo_almacen_origen
                    ' to the first warehouse; for 'I' it gets the destino and transferencia
                    ' columns instead. Its document code is Codigo_Documento_Tranferencia.
                    sqlcommand_t = "" + _
                    "INSERT INTO cabecera_kardex (CODIGO_EMPRESA,CODIGO_GUIA_ALMACEN,CODIGO_ALMACEN,CODIGO_DOCUMENTO,NUMERO_SERIE,NUMERO_DOCUMENTO,FECHA,NOMBRE,GLOSA,CODIGO_ESTADO,CODIGO_INVENTARIO,FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION,codigo_guia_almacen_origen,codigo_guia_almacen_destino,codigo_guia_tipo,codigo_almacen_transferencia,codigo_almacen_origen,Codigo_Movimiento,FLAG_POS,FLAG_DIFERIDO,FLAG_RAPIDO)" + _
                    " VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" + CType(Codigo_Guia_Almacen2, String) + "','" & BE.Codigo_Almacen_Transferencia & "'," + _
                    "'" & BE.Codigo_Documento_Tranferencia & "',1,'" & CType(Numero_Documento2, String) + "','" + MiFecha(BE.Fecha.Date) + _
                    "'," & IIf(BE.Nombre = "", "NULL", "'" + Replace(BE.Nombre, "'", "''") + "'") & ",'" + Replace(BE.Glosa, "'", "''") & "','01','" & CType(BE.Codigo_Inventario, String) & "'," + _
                    "'" + MiFecha(Now) + "','" + ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," + _
                    "" & IIf(BE.Tipo_Mov_I_S = "I", "NULL", "'" + CType(Codigo_Guia_Almacen1, String) + "'") & "," & _
                    "" & IIf(BE.Tipo_Mov_I_S = "S", "NULL", "'" + CType(Codigo_Guia_Almacen1, String) + "'") & "," & _
                    "'02'," & _
                    "" & IIf(BE.Tipo_Mov_I_S = "S", "NULL", "'" & BE.Codigo_Almacen & "'") & "," & _
                    "" & IIf(BE.Tipo_Mov_I_S = "I", "NULL", "'" & BE.Codigo_Almacen & "'") & "," & _
                    "" & IIf(BE.Codigo_Movimiento = "", "NULL", "'" + BE.Codigo_Movimiento + "'") & ",'N','N','N')"


                    sqlcommando_t2 = db.GetSqlStringCommand(sqlcommand_t)

                    sqlcommand_3_42_detalle_kardex_Origen = ""
                    sqlcommand_3_42_detalle_kardex_Destino = ""
                    Dim sql_update_m_almacenes_Origen As String = ""
                    Dim sql_update_m_almacenes_Destino As String = ""

                    ' Both headers have to insert one row each before any line text is built.
                    If db.ExecuteNonQuery(sqlcommando, tx) = 1 Then
                        If db.ExecuteNonQuery(sqlcommando_t2, tx) = 1 Then
                            If BE.Detalles Is Nothing Then
                                sqlcommand_3_42_detalle_kardex_Origen = ""
                                sqlcommand_3_42_detalle_kardex_Destino = ""
                            Else
                                For Each ITEM As Kardex_POS_BE.DetalleBE In BE.Detalles
                                    Reg_afec_insert1 = Reg_afec_insert1 + 1

                                    ' Each line is written twice, once per warehouse, with its
                                    ' secuencia repeated in secuencia_origen and
                                    ' almacen_transferencia naming the other warehouse;
                                    ' valor_manual is 'S' on both copies.
                                    sqlcommand_3_42_detalle_kardex_Origen = sqlcommand_3_42_detalle_kardex_Origen + _
                                    "INSERT INTO detalle_kardex (CODIGO_EMPRESA,CODIGO_GUIA_ALMACEN,CODIGO_ALMACEN,"
                                    sqlcommand_3_42_detalle_kardex_Origen = sqlcommand_3_42_detalle_kardex_Origen + "SECUENCIA,CODIGO_MOVIMIENTO,FECHA,"
                                    sqlcommand_3_42_detalle_kardex_Origen = sqlcommand_3_42_detalle_kardex_Origen + "CANTIDAD,PRECIO_UNITARIO,CODIGO_PRODUCTO,"
                                    sqlcommand_3_42_detalle_kardex_Origen = sqlcommand_3_42_detalle_kardex_Origen + "VALOR_MANUAL,CODIGO_ESTADO,CODIGO_UNIMED,"
                                    sqlcommand_3_42_detalle_kardex_Origen = sqlcommand_3_42_detalle_kardex_Origen + "almacen_transferencia,secuencia_origen,"
                                    sqlcommand_3_42_detalle_kardex_Origen = sqlcommand_3_42_detalle_kardex_Origen + "FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION)"
                                    sqlcommand_3_42_detalle_kardex_Origen = sqlcommand_3_42_detalle_kardex_Origen + "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & CType(Codigo_Guia_Almacen1, String) & "','" & BE.Codigo_Almacen & "',"
                                    sqlcommand_3_42_detalle_kardex_Origen = sqlcommand_3_42_detalle_kardex_Origen + "'" & CType(ITEM.Secuencia, String) & "','" & ITEM.Codigo_Movimiento & "','" & MiFecha(BE.Fecha.Date) & "',"
                                    sqlcommand_3_42_detalle_kardex_Origen = sqlcommand_3_42_detalle_kardex_Origen + "'" & CType(ITEM.Cantidad, String) & "','" & CType(ITEM.Precio_Unitario, String) & "','" & ITEM.Codigo_Producto & "',"
                                    ' Codigo_UniMed is compared here without Trim, so a value made
                                    ' only of spaces is stored as it is instead of as NULL.
                                    sqlcommand_3_42_detalle_kardex_Origen = sqlcommand_3_42_detalle_kardex_Origen + "'S','01'," & IIf(ITEM.Codigo_UniMed = "", "NULL", "'" + ITEM.Codigo_UniMed + "'") & ","
                                    sqlcommand_3_42_detalle_kardex_Origen = sqlcommand_3_42_detalle_kardex_Origen + "'" & BE.Codigo_Almacen_Transferencia & "','" & ITEM.Secuencia & "',"
                                    sqlcommand_3_42_detalle_kardex_Origen = sqlcommand_3_42_detalle_kardex_Origen + "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'); "


                                    Reg_afec_insert2 = Reg_afec_insert2 + 1

                                    sqlcommand_3_42_detalle_kardex_Destino = sqlcommand_3_42_detalle_kardex_Destino + _
                                    "INSERT INTO detalle_kardex (CODIGO_EMPRESA,CODIGO_GUIA_ALMACEN,CODIGO_ALMACEN,"
                                    sqlcommand_3_42_detalle_kardex_Destino = sqlcommand_3_42_detalle_kardex_Destino + "SECUENCIA,CODIGO_MOVIMIENTO,FECHA,"
                                    sqlcommand_3_42_detalle_kardex_Destino = sqlcommand_3_42_detalle_kardex_Destino + "CANTIDAD,PRECIO_UNITARIO,CODIGO_PRODUCTO,"
                                    sqlcommand_3_42_detalle_kardex_Destino = sqlcommand_3_42_detalle_kardex_Destino + "VALOR_MANUAL,CODIGO_ESTADO,CODIGO_UNIMED,"
                                    sqlcommand_3_42_detalle_kardex_Destino = sqlcommand_3_42_detalle_kardex_Destino + "almacen_transferencia,secuencia_origen,"
                                    sqlcommand_3_42_detalle_kardex_Destino = sqlcommand_3_42_detalle_kardex_Destino + "FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION)"
                                    sqlcommand_3_42_detalle_kardex_Destino = sqlcommand_3_42_detalle_kardex_Destino + "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & CType(Codigo_Guia_Almacen2, String) & "','" & BE.Codigo_Almacen_Transferencia & "',"
                                    sqlcommand_3_42_detalle_kardex_Destino = sqlcommand_3_42_detalle_kardex_Destino + "'" & CType(ITEM.Secuencia, String) & "','" & ITEM.Codigo_Movimiento & "','" & MiFecha(BE.Fecha.Date) & "',"
                                    sqlcommand_3_42_detalle_kardex_Destino = sqlcommand_3_42_detalle_kardex_Destino + "'" & CType(ITEM.Cantidad, String) & "','" & CType(ITEM.Precio_Unitario, String) & "','" & ITEM.Codigo_Producto & "',"
                                    sqlcommand_3_42_detalle_kardex_Destino = sqlcommand_3_42_detalle_kardex_Destino + "'S','01'," & IIf(ITEM.Codigo_UniMed = "", "NULL", "'" + ITEM.Codigo_UniMed + "'") & ","
                                    sqlcommand_3_42_detalle_kardex_Destino = sqlcommand_3_42_detalle_kardex_Destino + "'" & BE.Codigo_Almacen & "','" & ITEM.Secuencia & "',"
                                    sqlcommand_3_42_detalle_kardex_Destino = sqlcommand_3_42_detalle_kardex_Destino + "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'); "

                                Next
                            End If


                            If BE.Tipo_Mov_I_S = "S" Then
                                sql_update_m_almacenes_Origen = "update m_almacenes set num_salida=num_salida+1 where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "'"
                            ElseIf BE.Tipo_Mov_I_S = "I" Then
                                sql_update_m_almacenes_Origen = "update m_almacenes set num_ingreso=num_ingreso+1 where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen & "'"
                            End If
                            sqlcommando_m_almacenes = db.GetSqlStringCommand(sql_update_m_almacenes_Origen)

                            If BE.Tipo_Mov_I_S = "S" Then
                                sql_update_m_almacenes_Destino = "update m_almacenes set num_ingreso=num_ingreso+1 where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen_Transferencia & "'"
                            ElseIf BE.Tipo_Mov_I_S = "I" Then
                                sql_update_m_almacenes_Destino = "update m_almacenes set num_salida=num_salida+1 where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & " ' and codigo_almacen='" & BE.Codigo_Almacen_Transferencia & "'"
                            End If
                            sqlcommando_update_sal_alm = db.GetSqlStringCommand(sql_update_m_almacenes_Destino)

                            ' Both counters have to move by exactly one row before any lines are
                            ' written.
                            If db.ExecuteNonQuery(sqlcommando_m_almacenes, tx) = 1 Then
                                If db.ExecuteNonQuery(sqlcommando_update_sal_alm, tx) = 1 Then

                                    If sqlcommand_3_42_detalle_kardex_Origen = "" Then
                                        tx.Commit()
                                        ' Assigning the function name and leaving with Exit Try
                                        ' skips the rollback and Return 0, so the function ends
                                        ' returning this document number.
                                        Nuevo_Tranferencia_Ajuste = Numero_Documento1
                                        Exit Try
                                    Else
                                        sqlcommando1 = db.GetSqlStringCommand(sqlcommand_3_42_detalle_kardex_Origen)
                                        sqlcommando_update_detalle_almacen = db.GetSqlStringCommand(sqlcommand_3_42_detalle_kardex_Destino)
                                        sqlcommando1.CommandTimeout = 100000000
                                        ' Only the two line batches get the long timeout here; the
                                        ' other commands of this method keep the provider default.
                                        sqlcommando_update_detalle_almacen.CommandTimeout = 100000000
                                        ' The origin batch and then the destination batch each
                                        ' have to report at least their line count; if either
                                        ' falls short, control drops to the rollback.
                                        If db.ExecuteNonQuery(sqlcommando1, tx) >= Reg_afec_insert1 Then


                                            If db.ExecuteNonQuery(sqlcommando_update_detalle_almacen, tx) >= Reg_afec_insert2 Then
                                                tx.Commit()
                                                Nuevo_Tranferencia_Ajuste = Numero_Documento1
                                                Exit Try
                                            End If

                                        End If
                                    End If

                                End If
                            End If

                        End If


                    End If
                    tx.Rollback()

                    Return 0

                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the product and warehouse pairs to recalculate for a year: those with kardex lines
    ''' dated in that year, plus those with opening balances for it. NULL products come back as ''.
    ''' </summary>
    Public Shared Function ListaDetalle_Recalculo(ByVal Codigo_Almacen As String, ByVal Anio As Integer) As DataTable
        Dim db As New SqlDatabase(General.Conexion())
        Dim sqlcommand1 As String
        Dim sqlcommando As DbCommand

        sqlcommand1 = "select isnull(codigo_producto,'') as codigo_producto,codigo_almacen" & _
        " from detalle_kardex where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & _
        "' and year(fecha)='" & CType(Anio, String) & "' "

        ' An empty Codigo_Almacen drops the warehouse filter, so every warehouse of the company is
        ' included.
        If Codigo_Almacen <> "" Then
            sqlcommand1 = sqlcommand1 & "and Codigo_Almacen='" & Codigo_Almacen & "' "
        End If
        sqlcommand1 = sqlcommand1 & "union all select isnull(codigo_producto,'') as codigo_producto,codigo_almacen" & _
        " from saldos_iniciales where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & _
        "' and anio='" & CType(Anio, String) & "' "

        If Codigo_Almacen <> "" Then
            sqlcommand1 = sqlcommand1 & "and Codigo_Almacen='" & Codigo_Almacen & "' "
        End If
        ' In a UNION ALL the GROUP BY applies only to the last SELECT, so saldos_iniciales pairs
        ' are grouped while detalle_kardex pairs come back once per line, and a pair present in
        ' both tables appears in both parts.
        sqlcommand1 = sqlcommand1 & "group by codigo_producto,codigo_almacen"

        sqlcommando = db.GetSqlStringCommand(sqlcommand1)

        Try
            Return db.ExecuteDataSet(sqlcommando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets state '05' on the header created for a given cash movement, warehouse, document and
    ''' movement type, within the caller's transaction, and returns its guide number. It returns 0
    ''' when no header matches and -1 when the update does not hit exactly one row. Lines are left
    ''' as they are, unlike Anula.
    ''' </summary>
    Public Shared Function Anular_Cabecera(ByVal Codigo_Movimiento_Caja As Integer, ByVal Codigo_Almacen As String, ByVal Codigo_Documento As String, ByVal Codigo_Movimiento As String, ByVal transaction As DbTransaction) As Integer
        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlcommand As String = "select codigo_guia_almacen from cabecera_kardex" & _
        " where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & _
        "' and Codigo_Documento='" & Codigo_Documento & _
        "' AND Codigo_Movimiento='" & Codigo_Movimiento & _
        "' and Codigo_Movimiento_Caja='" & CType(Codigo_Movimiento_Caja, String) & _
        "' and Codigo_Almacen='" & Codigo_Almacen & "'"

        Dim sqlcommando As DbCommand

        sqlcommando = db.GetSqlStringCommand(sqlcommand)
        Try
            Dim dr As DbDataReader
            Dim dr_guia_almacen As Integer

            dr = db.ExecuteReader(sqlcommando, transaction)
            If dr.HasRows Then
                ' With several matches the last row read is used; the query has no ORDER BY, so
                ' which one that is depends on the order the server returns.
                While dr.Read
                    dr_guia_almacen = dr("codigo_guia_almacen")
                End While
            Else
                dr.Close()

                Return 0
            End If
            dr.Close()
            sqlcommando.Dispose()

            sqlcommand = ""
            sqlcommand = "update cabecera_kardex set codigo_estado='05'," & _
            "fecha_actualiza='" & MiFecha(Now) & "',usuario_actualiza='" & ConfigurationManager.AppSettings("usuario_id") & "',maquina_actualiza='" & Maquina() & _
            "' where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & _
            "' and Codigo_Almacen='" & Codigo_Almacen & _
            "' and Codigo_Guia_Almacen='" & CType(dr_guia_almacen, String) & "'"

            sqlcommando = db.GetSqlStringCommand(sqlcommand)
            ' The update targets the guide found above by company, warehouse and guide number, so
            ' exactly one row is expected.
            If db.ExecuteNonQuery(sqlcommando, transaction) = 1 Then
                Return dr_guia_almacen
            Else
                Return -1
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the date and glosa of the latest header for a cash movement in a warehouse, inside
    ''' the caller's transaction. The new glosa is 'SALIDA POR VENTA ' followed by Documento, and
    ''' the date keeps only its date part.
    ''' </summary>
    Public Shared Function ActualizaVenta_Cabecera(ByVal Fecha As Date, ByVal Codigo_Movimiento_Caja As Integer, ByVal Codigo_Almacen As String, ByVal Documento As String, ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion())

        Dim sqlcommand As DbCommand
        Dim Codigo_Guia_Almacen As Integer

        ' "Latest" means the highest guide number, chosen by TOP 1 with ORDER BY
        ' codigo_guia_almacen DESC.
        Dim sqlcommand2 As String = "select top 1 codigo_guia_almacen from cabecera_kardex where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_almacen='" & Codigo_Almacen & "' and Codigo_Movimiento_Caja='" & CType(Codigo_Movimiento_Caja, String) & "' order by codigo_guia_almacen desc"

        sqlcommand = db.GetSqlStringCommand(sqlcommand2)
        Try
            Dim dr As DbDataReader
            dr = db.ExecuteReader(sqlcommand, transaction)
            If dr.HasRows Then
                While dr.Read
                    Codigo_Guia_Almacen = dr("codigo_guia_almacen")
                End While
            Else
                dr.Close()
                ' No header for this cash movement counts as success, so True comes back without
                ' any update.
                Return True
            End If
            dr.Close()
            sqlcommand.Dispose()
            sqlcommand2 = ""
            sqlcommand2 = "UPDATE cabecera_kardex set FECHA='" & MiFecha(Fecha.Date) & _
            "',GLOSA='SALIDA POR VENTA " & Documento & _
            "' where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & _
            "' and codigo_almacen='" & Codigo_Almacen & _
            "' and codigo_guia_almacen='" & CType(Codigo_Guia_Almacen, String) & "'"

            sqlcommand = db.GetSqlStringCommand(sqlcommand2)
            If db.ExecuteNonQuery(sqlcommand, transaction) = 1 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            ' Exceptions are not rethrown here: an error and an update that hit no row both return
            ' False, and the caller's transaction is left for the caller to finish.
            Return False
        End Try
    End Function


End Class
