' Registers a cash-box sale document (header, details, series numbering and stock movement) and
' returns its printed number. It runs inside one database transaction: it reserves the next
' movement code under a lock and reads the current series and number from one of two numerator
' tables. It then inserts the header and all detail rows, bumps the numerator and writes the stock
' movement header. After the commit, the stock movement detail is written outside the transaction.
' AgregarParametrosCuenta supplies the account parameters shared by the numerator queries and the
' header insert. TextoParametro turns every value into text before it is bound.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlClient.SqlParameterCollection
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Data.DataView
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Partial Public Class DocumentoVentaDAO

#Region "Metodos Adicionados"


    ''' <summary>
    ''' Returns the new document number as "serie-number" when every step succeeds, and an empty
    ''' string when a lookup or row-count check fails. Exceptions are rethrown as a plain Exception
    ''' that carries only the original message. The flag_numerador_caja value "S" selects the
    ''' per-account numerator; any other value selects the per-document series.
    ''' </summary>
    Public Shared Function NuevoNotaCredito(ByVal BE As Documento_Caja_BE, ByVal flag_numerador_caja As String, ByVal BE_Kardex As Kardex_POS_BE) As String
        Dim nuevoCodigo As Integer

        Dim sqlQuery As String

        ' The updlock and holdlock hints keep the lock on the highest movement code until the
        ' transaction ends, so concurrent callers queue here instead of reading the same maximum.
        ' This only works because the query runs inside dbTransaction.
        sqlQuery = "select top 1 codigo_movimiento_caja from cabecera_documento_caja with (updlock, holdlock) " _
                    & "where codigo_empresa=@codigo_empresa " _
                    & "order by codigo_movimiento_caja desc"

        ' All commands below share this connection and transaction, so the header, details,
        ' numerator update and stock header commit or roll back together.
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(sqlQuery)
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, TextoParametro(ConfigurationManager.AppSettings("codigo_empresa")))
        Dim filasInsertados As Integer = 0
        Dim filasActualizados As Integer = 0
        Dim sSql As String
        Dim sSql2 As String
        Dim resultado As Integer
        Dim resultado_detalle_kardex As Boolean
        Dim dbConnection As DbConnection
        Dim dbTransaction As DbTransaction
        ' Set once Commit has run, so the rollback paths below do not try to roll back a
        ' transaction that is already committed.
        Dim confirmado As Boolean = False

        Try
            dbConnection = db.CreateConnection()

            Try
                dbConnection.Open()

                dbTransaction = dbConnection.BeginTransaction()

                Try
                    Dim dr As DbDataReader
                    dr = db.ExecuteReader(dbCommand, dbTransaction)

                    ' With "top 1" the loop reads one row at most. For example, a highest code of
                    ' 41 gives nuevoCodigo 42, and a company with no documents starts at 1.
                    If dr.HasRows Then
                        While dr.Read()
                            nuevoCodigo = dr("codigo_movimiento_caja") + 1
                        End While
                    Else
                        nuevoCodigo = 1
                    End If

                    ' The reader must be closed before the next command runs on the same
                    ' connection.
                    dr.Close()
                    dbCommand.Dispose()

                    sqlQuery = ""

                    ' Both queries filter on the same keys that the later UPDATE uses, so the
                    ' number read here is the one that gets incremented.
                    If flag_numerador_caja = "S" Then
                        sqlQuery = "select serie_documento as serie," _
                                   & "numero_actual" _
                                   & " from m_cuenta_banco where flag_pos='S' and codigo_empresa=@codigo_empresa" _
                                   & " and codigo_banco=@codigo_banco" _
                                   & " and cuenta_banco=@cuenta_banco" _
                                   & " ORDER BY serie_documento"
                    Else
                        sqlQuery = "select serie,numero_actual" _
                                   & " from m_caja_banco_documento where codigo_estado<>'05' and PREDETERMINADO='S' and codigo_empresa=@codigo_empresa" _
                                   & " and codigo_documento=@codigo_documento" _
                                   & " and codigo_banco=@codigo_banco" _
                                   & " and cuenta_banco=@cuenta_banco order by codigo_serie"
                    End If

                    Dim documento As String = ""

                    ' The per-account query does not reference @codigo_documento, but the helper
                    ' still adds it. SQL Server accepts an unused parameter.
                    dbCommand = db.GetSqlStringCommand(sqlQuery)
                    AgregarParametrosCuenta(db, dbCommand, BE)
                    dr = db.ExecuteReader(dbCommand, dbTransaction)

                    ' If several series match, the loop keeps the last row in sort order. For
                    ' example, serie "F001" with numero_actual 57 becomes "F001-0000058". Numbers
                    ' wider than seven digits are not cut.
                    If dr.HasRows Then
                        While dr.Read()
                            documento = dr("serie") & "-" & Format(dr("numero_actual") + 1, "0000000")
                        End While
                    Else
                        ' No numerator row was found, so nothing has been inserted yet and the
                        ' caller gets an empty string.
                        Return ""
                    End If

                    dr.Close()
                    dbCommand.Dispose()
                    sqlQuery = ""

                    ' TIPO_AUXILIAR, CODIGO_ESTADO, FLAG_ADELANTO and FLAG_ENVIADO are fixed
                    ' literals here and are not taken from BE.
                    sqlQuery =
                        "INSERT INTO CABECERA_DOCUMENTO_CAJA " &
                        "(CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA,CODIGO_MOVIMIENTO_CAJA_REF,CODIGO_TRANSACCION_REF," &
                        "FECHA,CODIGO_DOCUMENTO,DOCUMENTO,TIPO_AUXILIAR,CODIGO_AUXILIAR, DESCRIPCION_AUXILIAR," &
                                " identidad_auxiliar," &
                        "CODIGO_MONEDA, PORCENTAJE_IMPUESTO,IMPORTE_SUBTOTAL,IMPORTE_IMPUESTO,IMPORTE_DESCUENTO, IMPORTE_TOTAL," &
                        "CODIGO_ESTADO,CODIGO_BANCO, CUENTA_BANCO,FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION," &
                        "TIPO_CAMBIO,PORCENTAJE_DESCUENTO,FLAG_OTROLOCAL,FLAG_DOCMANUAL,TOTAL_AFECTO,TOTAL_INAFECTO," &
                        "IMPORTE_INAFECTO,IMPORTE_AFECTO,FLAG_ADELANTO,FLAG_VENTA_PERSONAL,FLAG_ENVIADO,CODIGO_DOCUMENTO_REF,DOCUMENTO_REF)" &
                        " VALUES (@codigo_empresa,@codigo_movimiento_caja,@codigo_movimiento_caja_ref,@codigo_transaccion_ref," _
                        & "@fecha,@codigo_documento,@documento,'01'," _
                        & "@codigo_auxiliar,@descripcion_auxiliar,@identidad_auxiliar,@codigo_moneda," _
                        & "@porcentaje_impuesto,@importe_subtotal,@importe_impuesto," _
                        & "@importe_descuento,@importe_total," _
                        & "'01',@codigo_banco,@cuenta_banco," _
                        & "@fecha_creacion,@usuario_creacion,@maquina_creacion," _
                        & "@tipo_cambio,@porcentaje_descuento,@flag_otrolocal," _
                        & "@flag_docmanual,@total_afecto,@total_inafecto," _
                        & "@importe_inafecto,@importe_afecto,'N'," _
                        & "@flag_venta_personal,'N'," _
                        & "@codigo_documento_ref," _
                        & "@documento_ref)"

                    dbCommand = db.GetSqlStringCommand(sqlQuery)
                    AgregarParametrosCuenta(db, dbCommand, BE)
                    db.AddInParameter(dbCommand, "@codigo_movimiento_caja", DbType.String, CStr(nuevoCodigo))
                    ' A reference code of 0 is stored as NULL instead of the text "0". IIf
                    ' evaluates both branches, which is harmless here because CStr of an integer
                    ' cannot fail.
                    db.AddInParameter(dbCommand, "@codigo_movimiento_caja_ref", DbType.String, IIf(BE.Codigo_Movimiento_Caja_Ref = 0, DBNull.Value, CStr(BE.Codigo_Movimiento_Caja_Ref)))
                    db.AddInParameter(dbCommand, "@codigo_transaccion_ref", DbType.String, IIf(BE.Codigo_Transaccion_Ref = 0, DBNull.Value, CStr(BE.Codigo_Transaccion_Ref)))
                    ' Every value is bound as DbType.String, so SQL Server converts the text to
                    ' each column's type. The date text produced by MiFecha must therefore be in a
                    ' form the server can convert.
                    db.AddInParameter(dbCommand, "@fecha", DbType.String, TextoParametro(MiFecha(BE.Fecha.Date)))
                    db.AddInParameter(dbCommand, "@documento", DbType.String, TextoParametro(documento))
                    db.AddInParameter(dbCommand, "@codigo_auxiliar", DbType.String, TextoParametro(BE.Codigo_Auxiliar))
                    db.AddInParameter(dbCommand, "@descripcion_auxiliar", DbType.String, TextoParametro(BE.Descripcion_Auxiliar))
                    db.AddInParameter(dbCommand, "@identidad_auxiliar", DbType.String, TextoParametro(BE.Identidad_Auxiliar))
                    db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, TextoParametro(BE.Codigo_Moneda))
                    db.AddInParameter(dbCommand, "@porcentaje_impuesto", DbType.String, TextoParametro(BE.Porcentaje_Impuesto))
                    db.AddInParameter(dbCommand, "@importe_subtotal", DbType.String, TextoParametro(BE.Importe_SubTotal))
                    db.AddInParameter(dbCommand, "@importe_impuesto", DbType.String, TextoParametro(BE.Importe_Impuesto))
                    db.AddInParameter(dbCommand, "@importe_descuento", DbType.String, TextoParametro(BE.Importe_Descuento))
                    db.AddInParameter(dbCommand, "@importe_total", DbType.String, TextoParametro(BE.Importe_Total))
                    db.AddInParameter(dbCommand, "@fecha_creacion", DbType.String, TextoParametro(MiFecha(Now)))
                    db.AddInParameter(dbCommand, "@usuario_creacion", DbType.String, TextoParametro(ConfigurationManager.AppSettings("usuario_id")))
                    db.AddInParameter(dbCommand, "@maquina_creacion", DbType.String, TextoParametro(Maquina()))
                    db.AddInParameter(dbCommand, "@tipo_cambio", DbType.String, TextoParametro(BE.Tipo_Cambio))
                    db.AddInParameter(dbCommand, "@porcentaje_descuento", DbType.String, TextoParametro(BE.Porcentaje_Descuento))
                    db.AddInParameter(dbCommand, "@flag_otrolocal", DbType.String, TextoParametro(BE.Flag_OtroLocal))
                    db.AddInParameter(dbCommand, "@flag_docmanual", DbType.String, TextoParametro(BE.Flag_DocManual))
                    db.AddInParameter(dbCommand, "@total_afecto", DbType.String, TextoParametro(BE.Total_Afecto))
                    db.AddInParameter(dbCommand, "@total_inafecto", DbType.String, TextoParametro(BE.Total_InAfecto))
                    db.AddInParameter(dbCommand, "@importe_inafecto", DbType.String, TextoParametro(BE.Importe_InAfecto))
                    db.AddInParameter(dbCommand, "@importe_afecto", DbType.String, TextoParametro(BE.Importe_Afecto))
                    db.AddInParameter(dbCommand, "@flag_venta_personal", DbType.String, TextoParametro(BE.Flag_Venta_Personal))
                    ' In VB, a Nothing string compares equal to "", so both an empty and a missing
                    ' reference are stored as NULL.
                    db.AddInParameter(dbCommand, "@codigo_documento_ref", DbType.String, IIf(BE.Codigo_Documento_Ref = "", DBNull.Value, BE.Codigo_Documento_Ref))
                    db.AddInParameter(dbCommand, "@documento_ref", DbType.String, IIf(BE.Documento_Ref = "", DBNull.Value, BE.Documento_Ref))
                    sSql = ""
                    ' The details and the numerator update are attempted only when the header
                    ' insert reports exactly one row.
                    If db.ExecuteNonQuery(dbCommand, dbTransaction) = 1 Then
                        ' All detail inserts are concatenated into one batch. Each row's
                        ' parameters get a numeric suffix, while the company, movement code and
                        ' audit values are shared. For example, three details give
                        ' @codigo_producto1 to @codigo_producto3, and filasInsertados ends at 3.
                        For Each _det As Documento_Caja_BE.DetalleBE In BE.Detalles
                            filasInsertados += 1
                            Dim sufijo As String = CStr(filasInsertados)
                            sSql += "INSERT INTO DETALLE_DOCUMENTO_CAJA " &
                                "(CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA,CODIGO_DETALLE," &
                                "CODIGO_PRODUCTO,CANTIDAD,PRECIO_UNITARIO,PORCENTAJE_DESCUENTO," &
                                "IMPORTE_SUBTOTAL,IMPORTE_IMPUESTO,IMPORTE_TOTAL," &
                                "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION,PRECIO_UNITARIO_REAL,PORC_DESCUENTO_REAL,GLOSA_DESCUENTO,FLAG_ENVIADO) " &
                                "VALUES (@codigo_empresa" &
                                ",@codigo_movimiento_caja" &
                                ",@codigo_detalle" & sufijo &
                                ",@codigo_producto" & sufijo &
                                ",@cantidad" & sufijo &
                                ",@precio_unitario" & sufijo &
                                ",@porcentaje_descuento" & sufijo & "," &
                                "@importe_subtotal" & sufijo & ",@importe_impuesto" & sufijo &
                                ",@importe_total" & sufijo &
                                ",@fecha_creacion,@usuario_creacion" &
                                ",@maquina_creacion,@precio_unitario_real" & sufijo & ",@porc_descuento_real" & sufijo & ",'','N'); "
                        Next

                        ' Increments the same numerator row that supplied the number, using the
                        ' same filters as the earlier SELECT.
                        If flag_numerador_caja = "S" Then

                            sSql2 = "update m_cuenta_banco set numero_actual=numero_actual+1" _
                                & " where flag_pos='S' and codigo_empresa=@codigo_empresa" _
                                & " and codigo_banco=@codigo_banco" _
                                & " and cuenta_banco=@cuenta_banco"
                        Else

                            sSql2 = "update m_caja_banco_documento set numero_actual=numero_actual+1" _
                                    & " where codigo_estado<>'05' and PREDETERMINADO='S' and codigo_empresa=@codigo_empresa" _
                                    & " and codigo_documento=@codigo_documento" _
                                    & " and codigo_banco=@codigo_banco" _
                                    & " and cuenta_banco=@cuenta_banco"

                        End If

                        ' The shared parameters are added once. They must use the unsuffixed names
                        ' that the batch text references.
                        Dim dbCommandDetalle As DbCommand = db.GetSqlStringCommand(sSql)
                        db.AddInParameter(dbCommandDetalle, "@codigo_empresa", DbType.String, TextoParametro(ConfigurationManager.AppSettings("codigo_empresa")))
                        db.AddInParameter(dbCommandDetalle, "@codigo_movimiento_caja", DbType.String, CStr(nuevoCodigo))
                        db.AddInParameter(dbCommandDetalle, "@fecha_creacion", DbType.String, TextoParametro(MiFecha(Now)))
                        db.AddInParameter(dbCommandDetalle, "@usuario_creacion", DbType.String, TextoParametro(ConfigurationManager.AppSettings("usuario_id")))
                        db.AddInParameter(dbCommandDetalle, "@maquina_creacion", DbType.String, TextoParametro(Maquina()))
                        ' This loop must walk BE.Detalles in the same order as the text-building
                        ' loop so that suffix n binds to the row whose statement used n.
                        Dim indiceDetalle As Integer = 0
                        For Each _det As Documento_Caja_BE.DetalleBE In BE.Detalles
                            indiceDetalle += 1
                            Dim sufijo As String = CStr(indiceDetalle)
                            db.AddInParameter(dbCommandDetalle, "@codigo_detalle" & sufijo, DbType.String, TextoParametro(_det.Codigo_Detalle))
                            db.AddInParameter(dbCommandDetalle, "@codigo_producto" & sufijo, DbType.String, TextoParametro(_det.Codigo_Producto))
                            db.AddInParameter(dbCommandDetalle, "@cantidad" & sufijo, DbType.String, TextoParametro(_det.Cantidad))
                            db.AddInParameter(dbCommandDetalle, "@precio_unitario" & sufijo, DbType.String, TextoParametro(_det.Precio_Unitario))
                            db.AddInParameter(dbCommandDetalle, "@porcentaje_descuento" & sufijo, DbType.String, TextoParametro(_det.Porcentaje_Descuento))
                            db.AddInParameter(dbCommandDetalle, "@importe_subtotal" & sufijo, DbType.String, TextoParametro(_det.Importe_SubTotal))
                            db.AddInParameter(dbCommandDetalle, "@importe_impuesto" & sufijo, DbType.String, TextoParametro(_det.Importe_Impuesto))
                            db.AddInParameter(dbCommandDetalle, "@importe_total" & sufijo, DbType.String, TextoParametro(_det.Importe_Total))
                            db.AddInParameter(dbCommandDetalle, "@precio_unitario_real" & sufijo, DbType.String, TextoParametro(_det.Precio_Unitario_Real))
                            db.AddInParameter(dbCommandDetalle, "@porc_descuento_real" & sufijo, DbType.String, TextoParametro(_det.Porc_Descuento_Real))
                        Next

                        ' ExecuteNonQuery returns the total rows affected by the whole batch, so
                        ' the check passes only when every detail statement inserted its row.
                        If db.ExecuteNonQuery(dbCommandDetalle, dbTransaction) = filasInsertados Then
                            Dim dbCommand2 = db.GetSqlStringCommand(sSql2)
                            AgregarParametrosCuenta(db, dbCommand2, BE)
                            ' The numerator update must touch exactly one row. If more than one
                            ' row matches the filters, the count differs and everything rolls
                            ' back.
                            If db.ExecuteNonQuery(dbCommand2, dbTransaction) = 1 Then

                                ' The stock movement header joins the same transaction and
                                ' receives the new movement code and document number. A positive
                                ' result is treated as its identifier.
                                resultado = Kardex_POS_DAO.NuevoVenta_Cabecera(BE_Kardex, nuevoCodigo, documento, dbTransaction)
                                If resultado > 0 Then
                                    ' The commit happens before the stock detail is written. If
                                    ' NuevoVenta_Detalle returns False, the method returns an
                                    ' empty string even though the document is already committed.
                                    dbTransaction.Commit()
                                    confirmado = True

                                    If resultado > 0 Then
                                        ' The detail call does not receive dbTransaction. It gets
                                        ' the identifier returned by the header call plus the
                                        ' literal False.
                                        resultado_detalle_kardex = Kardex_POS_DAO.NuevoVenta_Detalle(BE_Kardex, resultado, False)
                                        If resultado_detalle_kardex = True Then
                                            Return documento
                                        End If
                                    End If

                                End If

                            End If
                        End If
                    End If

                    ' Reached when any row-count or result check fails. The work is rolled back
                    ' unless the commit has already happened.
                    If Not confirmado Then dbTransaction.Rollback()
                    Return ""

                Catch ex As Exception
                    ' An exception raised after the commit, for example from the stock detail
                    ' call, skips the rollback and only propagates.
                    If Not confirmado Then dbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            Finally
                ' Disposing the connection closes it on every exit path, including the early
                ' empty-string return.
                If dbConnection IsNot Nothing Then
                    dbConnection.Dispose()
                End If
            End Try

        Catch ex As Exception
            ' The exception is wrapped again here, so callers see one generic Exception with the
            ' message text.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Binds the four parameters used by the numerator SELECT, the header INSERT and the numerator
    ''' UPDATE. Any SQL text it serves must use exactly these names. The company code comes from
    ''' application settings, not from BE.
    ''' </summary>
    Private Shared Sub AgregarParametrosCuenta(ByVal db As Database, ByVal comando As DbCommand, ByVal BE As Documento_Caja_BE)
        db.AddInParameter(comando, "@codigo_empresa", DbType.String, TextoParametro(ConfigurationManager.AppSettings("codigo_empresa")))
        db.AddInParameter(comando, "@codigo_documento", DbType.String, TextoParametro(BE.Codigo_Documento))
        db.AddInParameter(comando, "@codigo_banco", DbType.String, TextoParametro(BE.Codigo_Banco))
        db.AddInParameter(comando, "@cuenta_banco", DbType.String, TextoParametro(BE.Cuenta_Banco))
    End Sub

    ''' <summary>
    ''' Concatenating with an empty string turns Nothing into "" and numbers into text in the
    ''' current culture. As a result, missing values are sent as empty strings, not NULL, and under
    ''' a comma-decimal culture 18.5 is sent as "18,5".
    ''' </summary>
    Private Shared Function TextoParametro(ByVal valor As Object) As String
        Return CStr(valor & "")
    End Function


#End Region

End Class
