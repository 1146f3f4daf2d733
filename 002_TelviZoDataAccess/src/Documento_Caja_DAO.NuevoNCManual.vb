' Saves a manually entered credit-note-style cash document together with its sale kardex record,
' all keyed by a newly generated movement number. A locked read finds the company's highest
' movement number, and the next number is used for one header row and one detail row per item. The
' kardex header is then written inside the same transaction, which is committed before the kardex
' detail is written. The result is the document number, or "0" when any step reports an unexpected
' row count or result.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Configuration

Partial Public Class Documento_Caja_DAO


    ''' <summary>
    ''' Everything up to the kardex header shares one connection and transaction, so a failed check
    ''' rolls all of it back; the kardex detail runs after the commit and is not covered by it.
    ''' </summary>
    Public Shared Function NuevoNCManual(ByVal BE As Documento_Caja_BE, ByVal BE_Kardex As Kardex_POS_BE) As String
        Dim Sql As String
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        ''sacando el numero maximo
        Sql = "select top 1 codigo_movimiento_caja from cabecera_documento_caja with (updlock, holdlock) where codigo_empresa='" & configurationManager.AppSettings("codigo_empresa") & "' order by codigo_movimiento_caja desc"

        ' The UPDLOCK and HOLDLOCK hints keep the lock on the company's rows until the transaction
        ' ends, so concurrent callers wait here rather than reading the same maximum; the command
        ' is only built now and runs inside the transaction below.
        cmd = db.GetSqlStringCommand(Sql)

        Dim NroMax As Integer = 0
        Dim Cantidad_Filas As Integer = 0
        Dim confirmado As Boolean = False

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tx As DbTransaction = cn.BeginTransaction
                Try
                    ' With TOP 1 and descending order, at most one row is read: a highest stored
                    ' code of 57 gives NroMax 58, and a company with no rows starts at 1.
                    Dim dr As DbDataReader = db.ExecuteReader(cmd, tx)
                    If dr.HasRows Then
                        Do While dr.Read
                            NroMax = dr.Item("codigo_movimiento_caja") + 1
                        Loop
                    Else
                        NroMax = 1
                    End If
                    ' The reader must be closed before the connection can run the INSERT commands
                    ' that follow.
                    dr.Close()
                    cmd.Dispose()

                    ''CABECERA
                    Sql = ""
                    ' The reference columns become a literal NULL when the entity value is
                    ' Nothing, and are bound to a parameter otherwise; TIPO_AUXILIAR and
                    ' CODIGO_ESTADO are fixed at '01'.
                    Sql = "INSERT INTO CABECERA_DOCUMENTO_CAJA (CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA," _
                     & "CODIGO_MOVIMIENTO_CAJA_REF,CODIGO_TRANSACCION_REF," _
                     & "FECHA,CODIGO_DOCUMENTO,DOCUMENTO,TIPO_AUXILIAR,CODIGO_AUXILIAR, DESCRIPCION_AUXILIAR, " _
                     & "identidad_auxiliar,CODIGO_MONEDA, PORCENTAJE_IMPUESTO,IMPORTE_SUBTOTAL,IMPORTE_IMPUESTO,IMPORTE_DESCUENTO, " _
                     & "IMPORTE_TOTAL,CODIGO_ESTADO,CODIGO_BANCO, CUENTA_BANCO,FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION," _
                     & "TIPO_CAMBIO,PORCENTAJE_DESCUENTO,FLAG_OTROLOCAL,FLAG_DOCMANUAL,TOTAL_AFECTO,TOTAL_INAFECTO,IMPORTE_INAFECTO," _
                     & "IMPORTE_AFECTO,FLAG_ADELANTO,FLAG_VENTA_PERSONAL,FLAG_ENVIADO,CODIGO_DOCUMENTO_REF,DOCUMENTO_REF) VALUES ('" & configurationManager.AppSettings("codigo_empresa") & "','" & NroMax & "'," _
                     & IIf(BE.Codigo_Movimiento_Caja_Ref = Nothing, "NULL", "@Codigo_Movimiento_Caja_Ref") & "," _
                     & IIf(BE.Codigo_Transaccion_Ref = Nothing, "NULL", "@Codigo_Transaccion_Ref") & "," _
                     & "'"
                    ' Numeric amounts are embedded as quoted text from their default string
                    ' conversion, and dates go through Definiciones.MiFecha; FLAG_ADELANTO and
                    ' FLAG_ENVIADO are always written as 'N'.
                    Sql = Sql & Definiciones.MiFecha(BE.Fecha.Date) & "'," _
                    & "@Codigo_Documento," _
                     & "@Documento" _
                     & ",'01'," _
                     & "@Codigo_Auxiliar," _
                     & "@Descripcion_Auxiliar," _
                      & "@Identidad_Auxiliar," _
                       & "@Codigo_Moneda," _
                     & "'" & BE.Porcentaje_Impuesto & "','" _
                     & BE.Importe_SubTotal & "','" _
                     & BE.Importe_Impuesto & "'," _
                     & "'" & BE.Importe_Descuento & "','" _
                     & BE.Importe_Total & "'," _
                     & "'01'," _
                     & "@Codigo_Banco," _
                     & "@Cuenta_Banco," _
                     & "'" & Definiciones.MiFecha(Now) & "','" _
                     & ConfigurationManager.AppSettings("usuario_id") & "','" _
                     & Definiciones.Maquina & "'," _
                     & "'" & BE.Tipo_Cambio & "','" _
                     & BE.Porcentaje_Descuento & "'," _
                     & "@Flag_OtroLocal," _
                     & "@Flag_DocManual,'" _
                     & BE.Total_Afecto & "','" _
                     & BE.Total_InAfecto & "'," _
                     & "'" & BE.Importe_InAfecto & "','" _
                     & BE.Importe_Afecto & "','N'," _
                     & "@Flag_Venta_Personal,'N'," _
                     & IIf(BE.Codigo_Documento_Ref = "", "NULL", "@Codigo_Documento_Ref") & "," _
                     & IIf(BE.Documento_Ref = "", "NULL", "@Documento_Ref") & ")"

                    cmd = db.GetSqlStringCommand(Sql)
                    ' If(x, "") turns a Nothing string into an empty string, so every parameter
                    ' gets a value.
                    db.AddInParameter(cmd, "@Documento", DbType.String, If(BE.Documento, ""))
                    db.AddInParameter(cmd, "@Codigo_Auxiliar", DbType.String, If(BE.Codigo_Auxiliar, ""))
                    db.AddInParameter(cmd, "@Descripcion_Auxiliar", DbType.String, If(BE.Descripcion_Auxiliar, ""))
                    db.AddInParameter(cmd, "@Identidad_Auxiliar", DbType.String, If(BE.Identidad_Auxiliar, ""))
                    db.AddInParameter(cmd, "@Codigo_Documento_Ref", DbType.String, If(BE.Codigo_Documento_Ref, ""))
                    db.AddInParameter(cmd, "@Documento_Ref", DbType.String, If(BE.Documento_Ref, ""))
                    ' Concatenating with "" converts the value to text and turns Nothing into an
                    ' empty string; both reference parameters are added even when the SQL uses
                    ' NULL in their place.
                    db.AddInParameter(cmd, "@Codigo_Movimiento_Caja_Ref", DbType.String, "" & BE.Codigo_Movimiento_Caja_Ref)
                    db.AddInParameter(cmd, "@Codigo_Transaccion_Ref", DbType.String, "" & BE.Codigo_Transaccion_Ref)
                    db.AddInParameter(cmd, "@Codigo_Documento", DbType.String, "" & BE.Codigo_Documento)
                    db.AddInParameter(cmd, "@Codigo_Moneda", DbType.String, "" & BE.Codigo_Moneda)
                    db.AddInParameter(cmd, "@Codigo_Banco", DbType.String, "" & BE.Codigo_Banco)
                    db.AddInParameter(cmd, "@Cuenta_Banco", DbType.String, "" & BE.Cuenta_Banco)
                    db.AddInParameter(cmd, "@Flag_OtroLocal", DbType.String, "" & BE.Flag_OtroLocal)
                    db.AddInParameter(cmd, "@Flag_DocManual", DbType.String, "" & BE.Flag_DocManual)
                    db.AddInParameter(cmd, "@Flag_Venta_Personal", DbType.String, "" & BE.Flag_Venta_Personal)

                    Dim Sql_d As String = ""
                    Dim Productos As New List(Of String)
                    Dim Detalles As New List(Of String)

                    ' Details are written only when the header insert reports exactly one affected
                    ' row.
                    If db.ExecuteNonQuery(cmd, tx) = 1 Then
                        ' All detail INSERTs are joined into one batch separated by "; ", and each
                        ' row gets its own numbered parameters, so the second item uses
                        ' @Codigo_Detalle2 and @Codigo_Producto2.
                        For Each item In BE.Detalles
                            Cantidad_Filas += 1
                            ' Productos and Detalles are filled in item order, so position i in
                            ' both lists belongs to the row numbered i + 1.
                            Productos.Add(If(item.Codigo_Producto, ""))
                            Detalles.Add("" & item.Codigo_Detalle)
                            Sql_d = Sql_d & "INSERT INTO DETALLE_DOCUMENTO_CAJA (CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA,CODIGO_DETALLE," _
                                       & "CODIGO_PRODUCTO,CANTIDAD,PRECIO_UNITARIO,PORCENTAJE_DESCUENTO,IMPORTE_SUBTOTAL," _
                                       & "IMPORTE_IMPUESTO,IMPORTE_TOTAL,FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," _
                                       & "CANTIDAD_REGALO,PRECIO_UNITARIO_REAL,PORC_DESCUENTO_REAL,GLOSA_DESCUENTO,FLAG_ENVIADO) VALUES ('" & configurationManager.AppSettings("codigo_empresa") & "','" & NroMax & "',@Codigo_Detalle" & Cantidad_Filas & "," _
                                       & "@Codigo_Producto" & Cantidad_Filas & ",'" _
                                       & item.Cantidad & "','" _
                                       & item.Precio_Unitario & "','" _
                                       & item.Porcentaje_Descuento & "','" _
                                       & item.Importe_SubTotal & "','" _
                                       & item.Importe_Impuesto & "','" _
                                       & item.Importe_Total & "','" _
                                       & Definiciones.MiFecha(Now) & "','" _
                                       & ConfigurationManager.AppSettings("usuario_id") & "','" _
                                       & Definiciones.Maquina & "','" _
                                       & item.Cantidad_Regalo & "','" _
                                       & item.Precio_Unitario_Real & "','" _
                                       & item.Porc_Descuento_Real & "','','N'); "
                        Next

                        cmd = db.GetSqlStringCommand(Sql_d)
                        For i As Integer = 0 To Productos.Count - 1
                            ' The parameter suffix i + 1 has to match the Cantidad_Filas value
                            ' used when that row's SQL was built, or a placeholder would be left
                            ' without a value.
                            db.AddInParameter(cmd, "@Codigo_Producto" & (i + 1), DbType.String, Productos(i))
                            db.AddInParameter(cmd, "@Codigo_Detalle" & (i + 1), DbType.String, Detalles(i))
                        Next
                        ' The batch's affected-row total has to equal the item count; three items
                        ' that produce three rows pass this check.
                        If db.ExecuteNonQuery(cmd, tx) = Cantidad_Filas Then
                            ' The kardex header joins the same transaction, linked by the new
                            ' movement number and the document number, and a positive code counts
                            ' as success.
                            Dim codigo_kardex_pos As Int32 = Kardex_POS_DAO.NuevoVenta_Cabecera(BE_Kardex, NroMax, BE.Documento, tx)
                            If codigo_kardex_pos > 0 Then
                                tx.Commit()
                                ' Setting the flag after the commit keeps the later rollback calls
                                ' from running against a transaction that has already been
                                ' committed.
                                confirmado = True

                                If codigo_kardex_pos > 0 Then
                                    ' The kardex detail is written without the transaction, so
                                    ' returning False leaves the committed rows in place and the
                                    ' function falls through to return "0".
                                    Dim inserto As Boolean = Kardex_POS_DAO.NuevoVenta_Detalle(BE_Kardex, codigo_kardex_pos, False)
                                    If inserto Then
                                        Return BE.Documento
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' This point is reached on any failed check, and also after a commit when the
                    ' kardex detail insert fails; the flag decides whether a rollback is still
                    ' possible.
                    If Not confirmado Then tx.Rollback()
                    ' Because the function returns String, the Integer 0 is returned as "0".
                    Return 0
                Catch ex As Exception
                    ' Any error before the commit undoes the transaction; the new exception
                    ' carries only the original message.
                    If Not confirmado Then tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' This also catches failures from opening the connection and wraps them again, keeping
            ' only the message.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
