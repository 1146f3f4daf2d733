' Updates existing rows of cabecera_kardex, and in two of the three functions also detail_kardex,
' inside one SQL transaction per call, using the connection string in General.Conexion. Each
' shared function opens its own connection, begins a transaction, and runs its commands on that
' transaction. It commits only when the affected-row count meets its rule; otherwise it rolls back
' and returns False. Any exception rolls back and is rethrown as a plain Exception carrying only
' the original message. The first two rewrite a few header columns; the third writes an audit
' entry, rewrites almost the whole header, and then replaces every detail row with BE.Detalles.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports TelviZo.BusinessEntities.Definiciones
Imports TelviZo.BusinessEntities


Partial Public Class Kardex_DAO
    ''' <summary>
    ''' Overwrites only the invoice code and number on the header row BE.IdKardex, and stamps the
    ''' update with server time, the usuario_id app setting and Maquina(). Returns True only when
    ''' exactly one row changed; an unknown idkardex changes zero rows, so it rolls back and returns
    ''' False.
    ''' </summary>
    Public Shared Function ActualizaDocumentoReferencia(ByVal BE As Kardex_BE) As Boolean

        
        ' dpa both creates the connection and runs the command, so the command and the transaction
        ' share one connection.
        Dim dpa As New SqlDatabase(General.Conexion)

        Dim dp As New SqlDatabase(General.Conexion)

        Dim cmd As DbCommand
        Dim str As String
        Dim k As Integer = 0

        Dim cn As DbConnection
        Dim tr As DbTransaction

        Try
            cn = dpa.CreateConnection

            Try

                cn.Open()
                ' Passing tr to ExecuteNonQuery below puts the UPDATE inside this transaction, so
                ' the Commit or Rollback that follows decides whether it persists.
                tr = cn.BeginTransaction

                Try


                    ' This writes to the caller's object: after the call, BE.IdAuditoria reads 0
                    ' whatever it held before. No audit row is written here.
                    BE.IdAuditoria = 0


                    str = "UPDATE cabecera_kardex SET codigo_documento_factura=@1,"
                    str += "numero_documento_factura=@2 ,fecha_actualiza=getdate(), usuario_actualiza=@3, maquina_actualiza=@4 WHERE idkardex=@5"

                    cmd = dpa.GetSqlStringCommand(str)
                    ' CommandTimeout is in seconds, so this value lets the command wait far longer
                    ' than any real update takes.
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                    cmd.Parameters.Item("@1").Value = BE.Codigo_Documento_Factura
                    cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                    cmd.Parameters.Item("@2").Value = BE.Numero_Documento_Factura
                    cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                    cmd.Parameters.Item("@3").Value = configurationmanager.appsettings("usuario_id")
                    cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                    cmd.Parameters.Item("@4").Value = Maquina()
                    cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.Int))
                    cmd.Parameters.Item("@5").Value = BE.IdKardex

                    ' A count of exactly 1 is required, because idkardex is expected to match a
                    ' single header row.
                    If dpa.ExecuteNonQuery(cmd, tr) = 1 Then
                        tr.Commit()
                        Return True
                    Else
                        ' Nothing was changed, but the rollback still ends the open transaction
                        ' before the connection is disposed.
                        tr.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    ' The rollback runs before the rethrow, so a failed UPDATE never stays
                    ' half-applied. Callers get only ex.Message, without the original exception
                    ' type or stack.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            Finally
                ' Runs on commit, rollback and exception alike, so the connection is always closed
                ' on the way out.
                If Not cn Is Nothing Then cn.Dispose()
            End Try

        Catch ex As Exception
            ' Also catches failures from CreateConnection, Open and BeginTransaction, which happen
            ' outside the inner handler and so need no rollback.
            Throw New Exception(ex.Message)
        End Try



    End Function

    ''' <summary>
    ''' Rewrites the header's date, document number, warehouse and folio, and optionally its series.
    ''' In the same batch it sets codigo_estado on every detail row of that kardex. Both statements
    ''' commit or roll back together.
    ''' </summary>
    Public Shared Function ActualizaCabecera(ByVal BE As Kardex_BE) As Boolean


        Dim dpa As New SqlDatabase(General.Conexion)

        Dim dp As New SqlDatabase(General.Conexion)

        Dim cmd As DbCommand
        Dim str As String
        Dim k As Integer = 0

        Dim cn As DbConnection
        Dim tr As DbTransaction

        Try
            cn = dpa.CreateConnection

            Try

                cn.Open()
                tr = cn.BeginTransaction

                Try


                    BE.IdAuditoria = 0


                    str = "UPDATE cabecera_kardex SET fecha=@1,"
                    ' For document codes "007" and "008", numero_serie is left out of the SET
                    ' list, so the stored series keeps its value. For any other code it is
                    ' overwritten with BE.Numero_Serie.
                    If BE.Codigo_Documento <> "007" And BE.Codigo_Documento <> "008" Then
                        str &= "numero_serie=@2, "
                    End If
                    ' @5 appears in both statements, so the header and its details are always
                    ' selected by the same idkardex.
                    str &= "numero_documento=@3, idalmacen=@4 ,fecha_actualiza=getdate(), usuario_actualiza=@6, maquina_actualiza=@7, folio=@8 WHERE idkardex=@5"

                    ' The semicolon makes one two-statement batch. The count returned below is the
                    ' sum of rows changed by both statements.
                    str &= ";update detalle_kardex set codigo_estado = @9 where idkardex=@5"


                    cmd = dpa.GetSqlStringCommand(str)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                    ' The date goes in as a VarChar, so the server converts whatever string
                    ' MiFecha produces to the column's type.
                    cmd.Parameters.Item("@1").Value = MiFecha(BE.Fecha)


                    ' @2 is added even when the 007/008 branch removed it from the text. SQL
                    ' Server accepts a parameter that the statement never references.
                    cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                    cmd.Parameters.Item("@2").Value = BE.Numero_Serie
                    cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
                    cmd.Parameters.Item("@3").Value = BE.Numero_Documento
                    cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.Int))
                    cmd.Parameters.Item("@4").Value = BE.IdAlmacen


                    cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.Int))
                    cmd.Parameters.Item("@5").Value = BE.IdKardex
                    cmd.Parameters.Add(New SqlParameter("@6", SqlDbType.VarChar))
                    cmd.Parameters.Item("@6").Value = configurationmanager.appsettings("usuario_id")
                    cmd.Parameters.Add(New SqlParameter("@7", SqlDbType.VarChar))
                    cmd.Parameters.Item("@7").Value = Maquina()
                    cmd.Parameters.Add(New SqlParameter("@8", SqlDbType.VarChar))
                    cmd.Parameters.Item("@8").Value = BE.folio
                    cmd.Parameters.Add(New SqlParameter("@9", SqlDbType.VarChar))
                    ' A Nothing Codigo_Estado becomes an empty string, so the detail rows receive
                    ' '' rather than NULL.
                    cmd.Parameters.Item("@9").Value = If(BE.Codigo_Estado, "")

                    ' At least one row must change in total. For example, a header with 3 details
                    ' gives 1 + 3 = 4 and commits. A header with no details gives 1, which still
                    ' commits.
                    If dpa.ExecuteNonQuery(cmd, tr) >= 1 Then
                        tr.Commit()
                        Return True
                    Else
                        tr.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            Finally
                If Not cn Is Nothing Then cn.Dispose()
            End Try

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Saves a full edit of a kardex. It ensures an audit id and logs a movement under it, rewrites
    ''' the header, then deletes all detail rows and reinserts one per BE.Detalles entry. All of
    ''' this runs in a single transaction.
    ''' </summary>
    Public Shared Function ActualizaConsignacion(ByVal BE As Kardex_BE) As Boolean
        Dim dp As New SqlDatabase(General.Conexion)

        Dim cnn As DbConnection
        Dim tr As DbTransaction

        Dim cmd As DbCommand
        Dim cmdd As DbCommand
        Dim str As String
        Dim sqlDetalle As String
        Dim k As Integer = 0
        ' prms collects the parameters of every detail INSERT. The suffix k keeps their names
        ' unique within the single batch.
        Dim prms As New List(Of SqlParameter)

        Try
            cnn = dp.CreateConnection

            Dim de As Kardex_BE.DetalleBE

            Try

                cnn.Open()
                tr = cnn.BeginTransaction()

                Try

                    ' An audit record is created only when the entity has none, and it is created
                    ' on tr, so it is undone too if any later step rolls back. The new id stays on
                    ' BE even after a rollback.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_KARDEX", tr)
                    End If

                    ' A non-positive audit id, or a False from Nuevo_Movimientos, skips all
                    ' updates and falls through to the rollback at the end.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Glosa, tr) Then

                            ' A zero id becomes SQL NULL instead of '0', and an empty invoice code
                            ' or number becomes NULL. The free-text columns go through parameters.
                            ' Idmaquinaria, IdMovimiento, Numero_Serie and Iddistribucion are
                            ' written as they are, with no NULL mapping.
                            str = "UPDATE cabecera_kardex SET idalmacen='" & BE.IdAlmacen & "',"

                            str &= "fecha='" & MiFecha(BE.Fecha.Date) & "' , " &
                            "tipo_persona=" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," &
                            "idpersona=" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," &
                            "tipo_cambio_almacen='" & BE.Tipo_Cambio_Almacen & "'," &
                            "nombre=@nombre," &
                            "glosa=@glosa," &
                            "codigo_moneda=@codigo_moneda," &
                            "direccion_entrega=@direccion_entrega," &
                            "fecha_actualiza='" & MiFecha(Now) & "'," &
                            "usuario_actualiza=@usuario_actualiza," &
                            "maquina_actualiza=@maquina_actualiza," &
                            "idauditoria='" & BE.IdAuditoria & "'," &
                            "codigo_documento_factura=" & IIf(BE.Codigo_Documento_Factura = "", "NULL", "@codigo_documento_factura") & "," &
                            "numero_documento_factura=" & IIf(BE.Numero_Documento_Factura = "", "NULL", "@numero_documento_factura") & "," &
                            "codigo_transportista=" & IIf(BE.Codigo_Transportista = 0, "NULL", "'" & BE.Codigo_Transportista & "'") & ", " &
                            "idmaquinaria=" & BE.Idmaquinaria & ", " &
                            "idmovimiento=" & BE.IdMovimiento & ", " &
                            "numero_serie=" & BE.Numero_Serie & ", " &
                            "iddistribucion=" & BE.Iddistribucion & ", " &
                            "idkardex_origen=" & IIf(BE.Idkardex_origen = 0, "NULL", "'" & BE.Idkardex_origen & "'") & ", " &
                            "idalmacen_destino=" & IIf(BE.Idalmacen_destino = 0, "NULL", "'" & BE.Idalmacen_destino & "'") & ", " &
                            "codigo_forpag=@codigo_forpag, " &
                            "idvendedor=" & IIf(BE.Idvendedor = 0, "NULL", "'" & BE.Idvendedor & "'") & ", " &
                            "idobra=" & IIf(BE.Idobra = 0, "NULL", "'" & BE.Idobra & "'") & ", " &
                            "fecha_traslado='" & MiFecha(BE.Fecha_traslado) & "', " &
                            "flag_precio_imponible='" & BE.flag_precio_imponible & "' " &
                            "WHERE idkardex='" & BE.IdKardex & "'"

                            ' Every text parameter is added even when the SQL uses NULL for that
                            ' column. Nothing values become empty strings.
                            cmd = dp.GetSqlStringCommand(str)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@nombre", SqlDbType.VarChar))
                            cmd.Parameters.Item("@nombre").Value = If(BE.Nombre, "")
                            cmd.Parameters.Add(New SqlParameter("@glosa", SqlDbType.VarChar))
                            cmd.Parameters.Item("@glosa").Value = If(BE.Glosa, "")
                            cmd.Parameters.Add(New SqlParameter("@direccion_entrega", SqlDbType.VarChar))
                            cmd.Parameters.Item("@direccion_entrega").Value = If(BE.Direccion_entrega, "")
                            cmd.Parameters.Add(New SqlParameter("@codigo_documento_factura", SqlDbType.VarChar))
                            cmd.Parameters.Item("@codigo_documento_factura").Value = If(BE.Codigo_Documento_Factura, "")
                            cmd.Parameters.Add(New SqlParameter("@numero_documento_factura", SqlDbType.VarChar))
                            cmd.Parameters.Item("@numero_documento_factura").Value = If(BE.Numero_Documento_Factura, "")
                            cmd.Parameters.Add(New SqlParameter("@codigo_moneda", SqlDbType.VarChar))
                            cmd.Parameters.Item("@codigo_moneda").Value = If(BE.Codigo_Moneda, "")
                            cmd.Parameters.Add(New SqlParameter("@codigo_forpag", SqlDbType.VarChar))
                            cmd.Parameters.Item("@codigo_forpag").Value = If(BE.Codigo_forpag, "")
                            cmd.Parameters.Add(New SqlParameter("@usuario_actualiza", SqlDbType.VarChar))
                            cmd.Parameters.Item("@usuario_actualiza").Value = If(configurationmanager.appsettings("usuario_id"), "")
                            cmd.Parameters.Add(New SqlParameter("@maquina_actualiza", SqlDbType.VarChar))
                            cmd.Parameters.Item("@maquina_actualiza").Value = If(Maquina(), "")

                            ' Detail rows are touched only after exactly one header row has been
                            ' updated. Any other count rolls back.
                            If dp.ExecuteNonQuery(cmd, tr) = 1 Then

                                ' All existing details are removed first, and the deleted count is
                                ' not checked. A header that had no details therefore proceeds the
                                ' same way.
                                sqlDetalle = "DELETE FROM detalle_kardex WHERE idkardex='" & BE.IdKardex & "'"

                                cmdd = dp.GetSqlStringCommand(sqlDetalle)
                                cmdd.CommandTimeout = 100000000
                                dp.ExecuteNonQuery(cmdd, tr)
                                ' sqlDetalle is cleared so it can be reused to build the INSERT
                                ' batch.
                                sqlDetalle = ""

                                cmdd.Dispose()

                                ' Each detail appends one INSERT to a single batch. With 3
                                ' details, k ends at 3 and the parameters run @cp1 through @gu3,
                                ' 15 in all.
                                For Each de In BE.Detalles
                                    k += 1
                                    ' Each row takes its date, movement, exchange rate, person and
                                    ' idkardex from the header. codigo_estado is fixed at '01' and
                                    ' valor_manual at 'N'. A blank Partida, Idmaquinaria or
                                    ' Idguia, or a zero order, requirement or discount, is written
                                    ' as NULL.
                                    sqlDetalle &= "INSERT INTO detalle_kardex (" &
                                    "secuencia" &
                                    ",idmovimiento," &
                                    "fecha" &
                                    ",codigo_estado," &
                                    "cantidad" &
                                    ",precio_unitario," &
                                    "codigo_producto" &
                                    ",valor_manual," &
                                    "codigo_unimed," &
                                    "tipo_cambio" &
                                    ",costo_movimiento," &
                                    "tipo_persona," &
                                    "idpersona," &
                                    "idorden," &
                                    "cantidad_atendida_orden_compra," &
                                    "idrequerimiento," &
                                    "cantidad_atendida_requerimiento," &
                                    "partida," &
                                    "idkardex" &
                                    ",idmaquinaria" &
                                    ",idguia" &
                                    ",porc_descuento" &
                                    ")" &
                                    "VALUES ('" & de.Secuencia & "','" & BE.IdMovimiento & "'," &
                                    "'" & MiFecha(BE.Fecha.Date) & "','01'," &
                                    "'" & de.Cantidad & "','" & de.Precio_Unitario & "'," &
                                    "@cp" & k & ",'N'," &
                                    "" & IIf(de.Codigo_UniMed = "", "NULL", "@um" & k) & "," &
                                    "'" & BE.Tipo_Cambio_Almacen & "','" & de.Costo_Movimiento & "'," &
                                    "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," &
                                    "" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," &
                                    "" & IIf(de.IdOrden = 0, "NULL", "'" & de.IdOrden & "'") & "," &
                                    "'" & de.Cantidad_Atendida_Orden_Compra & "'," &
                                    "" & IIf(de.IdRequerimiento = 0, "NULL", "'" & de.IdRequerimiento & "'") & "," &
                                    "'" & de.Cantidad_Atendida_Requerimiento & "'," &
                                    "" & IIf(Trim(de.Partida) = "", "NULL", "@pa" & k) & "," &
                                    "'" & BE.IdKardex & "'," &
                                    IIf(Trim(de.Idmaquinaria) = "", "NULL", "@mq" & k) & "," &
                                    "" & IIf(Trim(de.Idguia) = "", "NULL", "@gu" & k) & "" &
                                    "," & IIf(de.Porc_descuento = 0, "NULL", "'" & de.Porc_descuento & "'") & ")" &
                                    "; "

                                    ' All five parameters are added for every row, even where that
                                    ' row's text used NULL. For example, an empty Codigo_UniMed
                                    ' writes NULL, yet @umK is still sent.
                                    prms.Add(New SqlParameter("@cp" & k, SqlDbType.VarChar) With {.Value = If(de.Codigo_Producto, "")})
                                    prms.Add(New SqlParameter("@um" & k, SqlDbType.VarChar) With {.Value = If(de.Codigo_UniMed, "")})
                                    prms.Add(New SqlParameter("@pa" & k, SqlDbType.VarChar) With {.Value = If(de.Partida, "")})
                                    prms.Add(New SqlParameter("@mq" & k, SqlDbType.VarChar) With {.Value = If(de.Idmaquinaria, "")})
                                    prms.Add(New SqlParameter("@gu" & k, SqlDbType.VarChar) With {.Value = If(de.Idguia, "")})

                                Next
                                cmdd = dp.GetSqlStringCommand(sqlDetalle)
                                cmdd.CommandTimeout = 100000000
                                For Each prm As SqlParameter In prms
                                    cmdd.Parameters.Add(prm)
                                Next
                                ' Each INSERT adds one row, so k details should report k rows.
                                ' Only then is the whole edit committed.
                                If dp.ExecuteNonQuery(cmdd, tr) >= k Then

                                    tr.Commit()
                                    Return True

                                End If
                            End If

                        End If

                    End If


                    ' Reached when the audit id is not positive, the movement log fails, the
                    ' header count is not 1, or fewer than k detail rows were inserted.
                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    ' The rollback also undoes any audit record and movement created earlier in
                    ' this call.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            Finally
                ' The connection is disposed on every exit path, after the transaction has been
                ' committed or rolled back.
                If Not cnn Is Nothing Then cnn.Dispose()
            End Try

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


End Class
