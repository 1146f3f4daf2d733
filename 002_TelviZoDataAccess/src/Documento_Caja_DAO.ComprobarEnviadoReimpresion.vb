Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Documento_Caja_DAO

    ''' <summary>
    ''' Reads one cash-document header for the configured company, matched by document code,
    ''' document number and manual flag. A NULL flag_docmanual in the table counts as 'N', so
    ''' passing "N" also matches rows with no flag. NULL columns become defaults such as 0, "" or
    ''' "N". Filtro is appended as an extra AND condition, and an empty string leaves the query
    ''' unchanged.
    ''' </summary>
    Public Shared Function ObtenerCabecera_Documento(ByVal Documento As String, ByVal Codigo_Documento As String, ByVal Flag_DocManual As String, ByVal Filtro As String) As BusinessEntities.Documento_Caja_BE

        ' The saldo column is importe_total minus importe_acuenta, with a NULL acuenta counted as
        ' zero. For example, a total of 100 with no acuenta gives a saldo of 100, and with an
        ' acuenta of 40 it gives 60.
        Dim SQL As String = "select codigo_movimiento_caja,documento,codigo_auxiliar,descripcion_auxiliar,identidad_auxiliar," _
                     & "porcentaje_descuento,fecha,(importe_total - isnull(importe_acuenta,0.0)) as saldo," _
                     & "flag_venta_personal,codigo_vendedor_caja,PORCENTAJE_IMPUESTO from cabecera_documento_caja where codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_documento=@codigo_documento and documento=@documento and ISNULL(flag_docmanual,'N')=@flag_docmanual "

        ' Filtro goes into the SQL text exactly as given, so it must be a complete SQL condition.
        ' A Nothing Filtro compares equal to "" and so adds nothing.
        If Filtro <> "" Then SQL = SQL & "AND " & Filtro & " "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(SQL)
        ' Concatenating with "" turns a Nothing argument into an empty string, so the parameter
        ' always has a value.
        db.AddInParameter(dbCommand, "@codigo_documento", DbType.String, "" & Codigo_Documento)
        db.AddInParameter(dbCommand, "@documento", DbType.String, "" & Documento)
        db.AddInParameter(dbCommand, "@flag_docmanual", DbType.String, "" & Flag_DocManual)
        Dim Cabecera As BusinessEntities.Documento_Caja_BE
        Dim drCabecera As DbDataReader = Nothing

        Cabecera = New BusinessEntities.Documento_Caja_BE

        Try

            ' The connection opened for the reader stays in use until the reader is closed in the
            ' Finally block.
            drCabecera = db.ExecuteReader(dbCommand)

            If drCabecera.HasRows Then
                While drCabecera.Read
                    ' If more than one row matches, each pass overwrites the same object, so the
                    ' values of the last row read are returned.
                    Cabecera.Codigo_Movimiento_Caja = IIf(IsDBNull(drCabecera("codigo_movimiento_caja")), 0, drCabecera("codigo_movimiento_caja"))
                    Cabecera.Documento = IIf(IsDBNull(drCabecera("documento")), "", drCabecera("documento"))
                    Cabecera.Codigo_Auxiliar = IIf(IsDBNull(drCabecera("codigo_auxiliar")), 0, drCabecera("codigo_auxiliar"))
                    Cabecera.Descripcion_Auxiliar = IIf(IsDBNull(drCabecera("descripcion_auxiliar")), "", drCabecera("descripcion_auxiliar"))
                    Cabecera.Identidad_Auxiliar = IIf(IsDBNull(drCabecera("identidad_auxiliar")), "", drCabecera("identidad_auxiliar"))
                    Cabecera.Porcentaje_Descuento = IIf(IsDBNull(drCabecera("porcentaje_descuento")), 0, drCabecera("porcentaje_descuento"))
                    Cabecera.Fecha = IIf(IsDBNull(drCabecera("fecha")), Nothing, drCabecera("fecha"))
                    Cabecera.Saldo = IIf(IsDBNull(drCabecera("saldo")), 0.0, drCabecera("saldo"))
                    Cabecera.Flag_Venta_Personal = IIf(IsDBNull(drCabecera("flag_venta_personal")), "N", drCabecera("flag_venta_personal"))
                    Cabecera.Codigo_Vendedor_Caja = IIf(IsDBNull(drCabecera("codigo_vendedor_caja")), 0, drCabecera("codigo_vendedor_caja"))
                    Cabecera.Porcentaje_Impuesto = IIf(IsDBNull(drCabecera("PORCENTAJE_IMPUESTO")), 0.0, drCabecera("PORCENTAJE_IMPUESTO"))
                End While
            Else
                ' When no row matches, the identifying fields and Fecha are reset, with Fecha set
                ' to Date.MinValue. Saldo, Flag_Venta_Personal, Codigo_Vendedor_Caja and
                ' Porcentaje_Impuesto are not set here and keep whatever the new entity holds.
                Cabecera.Codigo_Movimiento_Caja = 0
                Cabecera.Documento = ""
                Cabecera.Codigo_Auxiliar = 0
                Cabecera.Descripcion_Auxiliar = ""
                Cabecera.Identidad_Auxiliar = ""
                Cabecera.Porcentaje_Descuento = 0D
                Cabecera.Fecha = Date.MinValue
            End If

            ' Returning inside the Try still runs the Finally block, so the reader is closed on
            ' both the found and the not-found paths.
            Return Cabecera

        Catch ex As Exception
            ' The caller receives a plain Exception with the same message; the original exception
            ' type and stack trace are lost.
            Throw New Exception(ex.Message)
        Finally
            If drCabecera IsNot Nothing Then drCabecera.Close()
        End Try

    End Function


    ''' <summary>
    ''' Looks up a document in cabecera_documento, a different table from the cash header, using the
    ''' configured idempresa plus document code, number and series. It returns the document date as
    ''' dd/mm/yyyy text (SQL style 103), or 'SIN DATOS' when there is no match.
    ''' </summary>
    Public Shared Function Comprobar_Documento(ByVal Serie As String, ByVal Documento As String, ByVal Codigo_Documento As String) As String

        ' The outer isnull means the query returns 'SIN DATOS' rather than NULL when nothing
        ' matches. If the inner select finds more than one row, SQL Server raises an error, and
        ' that error is rethrown below.
        Dim SQL As String = "select isnull( ( select convert(varchar(10),fecha_documento,103) from cabecera_documento with (nolock) where idempresa=" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & " and codigo_documento=@codigo_documento and numero_documento=@numero_documento and numero_serie = @numero_serie), 'SIN DATOS' ) "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(SQL)
        db.AddInParameter(dbCommand, "@codigo_documento", DbType.String, "" & Codigo_Documento)
        ' Documento and Serie arrive as strings but are sent as Int64 values, so they must hold
        ' numeric text. A series of "001", for example, is compared as the number 1.
        db.AddInParameter(dbCommand, "@numero_documento", DbType.Int64, Documento)
        db.AddInParameter(dbCommand, "@numero_serie", DbType.Int64, Serie)
        ' This starting value is always replaced by the query result; the 'SIN DATOS' text
        ' normally comes from the SQL itself.
        Dim cRes As String = "SIN DATOS"

        Try

            cRes = db.ExecuteScalar(dbCommand)
            Return cRes

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Marks a cash header and its detail lines as sent, stamping the time, user and machine; the
    ''' header also gets the transaction code. Both updates run in the caller's transaction, and
    ''' this method never commits or rolls back. It returns True only when exactly one header row
    ''' and exactly Nro_Items detail rows were updated. The caller must roll back on False, because
    ''' the updates have already been executed inside the transaction.
    ''' </summary>
    Public Shared Function Actualiza_Enviado(ByVal Codigo_Movimiento_Caja As Integer, ByVal Codigo_Transaccion As Integer, ByVal Nro_Items As Integer, ByVal transaction As DbTransaction) As Boolean

        Dim SQLCabecera As String = "update cabecera_documento_caja set flag_enviado='S', Codigo_Transaccion='" & CStr(Codigo_Transaccion) & "',fecha_actualizacion='" & Definiciones.MiFecha(Now) & "',usuario_actualizacion='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "',maquina_actualizacion='" & BusinessEntities.Definiciones.Maquina & "' where codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_movimiento_caja='" & CStr(Codigo_Movimiento_Caja) & "'"
        Dim SQLDetalle As String = "update detalle_documento_caja set flag_enviado='S', fecha_actualizacion='" & Definiciones.MiFecha(Now) & "',usuario_actualizacion='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "',maquina_actualizacion='" & BusinessEntities.Definiciones.Maquina & "' where codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_movimiento_caja='" & CStr(Codigo_Movimiento_Caja) & "'"

        Dim db As New SqlDatabase(General.Conexion)

        Try

            Dim dbCommand1 As DbCommand = db.GetSqlStringCommand(SQLCabecera)
            Dim dbCommand2 As DbCommand = db.GetSqlStringCommand(SQLDetalle)

            ' The detail update runs only when exactly one header row changed. For example, with
            ' Nro_Items = 3 but only 2 detail rows updated, the method returns False after both
            ' updates have run.
            If db.ExecuteNonQuery(dbCommand1, transaction) = 1 Then
                If db.ExecuteNonQuery(dbCommand2, transaction) = Nro_Items Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Adds a numbered history row that records a reprint of the cash document described by
    ''' BE_Back. It first finds the next HISTORIAL number for the movement, then inserts a copy of
    ''' the entity's fields with FLAG_REIMPRESO set to 'S'. Unlike the other methods, any exception
    ''' returns False instead of being rethrown.
    ''' </summary>
    Public Shared Function Actualiza_Reimpresion(ByVal BE_Back As BusinessEntities.Documento_Caja_Historial_BE) As Boolean

        Dim dbCommand As DbCommand
        Dim drCabecera As DbDataReader
        Dim nroItems As Integer
        Dim SQL As String
        Dim db As New SqlDatabase(General.Conexion)

        Try

            ' Ordering by HISTORIAL descending with top 1 picks the highest existing number. If a
            ' movement already has histories 1, 2 and 3, the new row gets 4; a movement with no
            ' history gets 1.
            SQL = "select top 1 HISTORIAL from CABECERA_DOCUMENTO_CAJA_HISTORIAL where codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' and CODIGO_MOVIMIENTO_CAJA='" & BE_Back.Codigo_Movimiento_Caja & "' order by HISTORIAL desc"

            nroItems = 0
            dbCommand = db.GetSqlStringCommand(SQL)
            drCabecera = db.ExecuteReader(dbCommand)

            If drCabecera.HasRows Then
                While drCabecera.Read
                    ' Because of top 1, this loop reads at most one row.
                    nroItems = drCabecera("HISTORIAL") + 1
                End While
            Else
                nroItems = 1
            End If

            ' The reader is closed before the INSERT runs, which releases its connection first.
            drCabecera.Close()
            dbCommand.Dispose()

            SQL = ""
            ' Codes of zero for the reference movement, reference transaction, transaction, vendor
            ' and gift are stored as NULL instead of 0. TIPO_AUXILIAR is always '01', FECHA keeps
            ' only the date part, and the last four flags are fixed as modified 'N', reprinted
            ' 'S', cancelled 'N' and deleted 'N'. Amounts and numeric codes are written into the
            ' SQL as quoted text, and the text fields are sent as parameters.
            SQL = "INSERT INTO CABECERA_DOCUMENTO_CAJA_HISTORIAL " _
              & "(CODIGO_EMPRESA,CODIGO_MOVIMIENTO_CAJA,HISTORIAL,CODIGO_MOVIMIENTO_CAJA_REF,CODIGO_TRANSACCION_REF,FECHA,CODIGO_DOCUMENTO,DOCUMENTO,TIPO_AUXILIAR,IGV_ADELANTADO,CODIGO_AUXILIAR, " _
              & "DESCRIPCION_AUXILIAR, identidad_auxiliar,CODIGO_MONEDA, PORCENTAJE_IMPUESTO,IMPORTE_SUBTOTAL,IMPORTE_IMPUESTO,IMPORTE_DESCUENTO,IMPORTE_TOTAL," _
              & "Codigo_Transaccion,CODIGO_ESTADO,CODIGO_BANCO, CUENTA_BANCO,FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION,TIPO_CAMBIO,PORCENTAJE_DESCUENTO," _
              & "FLAG_OTROLOCAL,FLAG_DOCMANUAL,TOTAL_AFECTO,TOTAL_INAFECTO,Importe_ACuenta,IMPORTE_INAFECTO,IMPORTE_AFECTO,FLAG_ADELANTO,FLAG_VENTA_PERSONAL," _
              & "FLAG_ENVIADO,codigo_vendedor_caja,Flag_Delivery,Motivo_Anulacion,Codigo_Gift,FLAG_MODIFICADO,FLAG_REIMPRESO,FLAG_ANULADO,FLAG_ELIMINADO) VALUES " _
              & "('" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "','" _
              & CStr(BE_Back.Codigo_Movimiento_Caja) & "'," _
              & "'" & nroItems & "'," _
              & IIf(BE_Back.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & CStr(BE_Back.Codigo_Movimiento_Caja_Ref) & "'") & "," _
              & IIf(BE_Back.Codigo_Transaccion_Ref = 0, "NULL", "'" & CStr(BE_Back.Codigo_Transaccion_Ref) & "'") & "," _
              & "'" & Definiciones.MiFecha(BE_Back.Fecha.Date) & "'," _
              & "@codigo_documento," _
              & "@documento,'" _
              & "01" & "'," _
              & "@igv_adelantado," _
              & "'" & BE_Back.Codigo_Auxiliar & "'," _
              & "@descripcion_auxiliar," _
              & "@identidad_auxiliar," _
              & "@codigo_moneda," _
              & "'" & BE_Back.Porcentaje_Impuesto & "','" _
              & BE_Back.Importe_SubTotal & "','" _
              & BE_Back.Importe_Impuesto & "'," _
              & "'" & BE_Back.Importe_Descuento & "','" _
              & BE_Back.Importe_Total & "'," _
              & IIf(BE_Back.Codigo_Transaccion = 0, "NULL", "'" & CStr(BE_Back.Codigo_Transaccion) & "'") & "," _
              & "@codigo_estado," _
              & "@codigo_banco," _
              & "@cuenta_banco," _
              & "'" & Definiciones.MiFecha(Now) & "','" _
              & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" _
              & BusinessEntities.Definiciones.Maquina & "'," _
              & "'" & BE_Back.Tipo_Cambio & "','" _
              & BE_Back.Porcentaje_Descuento & "'," _
              & "@flag_otrolocal," _
              & "@flag_docmanual,'" _
              & BE_Back.Total_Afecto & "','" _
              & BE_Back.Total_InAfecto & "'," _
              & "'" & BE_Back.Importe_ACuenta & "','" _
              & BE_Back.Importe_InAfecto & "','" _
              & BE_Back.Importe_Afecto & "'," _
              & "@flag_adelanto," _
              & "@flag_venta_personal," _
              & "@flag_enviado," _
              & IIf(BE_Back.Codigo_Vendedor_Caja = 0, "NULL", "'" & CStr(BE_Back.Codigo_Vendedor_Caja) & "'") & "," _
              & "@flag_delivery," _
              & "@motivo_anulacion," _
              & IIf(BE_Back.Codigo_Gift = 0, "NULL", "'" & CStr(BE_Back.Codigo_Gift) & "'") & ",'N','S','N','N')"

            ' Every text parameter is made non-null by concatenating with "".
            dbCommand = db.GetSqlStringCommand(SQL)
            db.AddInParameter(dbCommand, "@descripcion_auxiliar", DbType.String, "" & BE_Back.Descripcion_Auxiliar)
            db.AddInParameter(dbCommand, "@identidad_auxiliar", DbType.String, "" & BE_Back.Identidad_Auxiliar)
            db.AddInParameter(dbCommand, "@motivo_anulacion", DbType.String, "" & BE_Back.Motivo_Anulacion)
            db.AddInParameter(dbCommand, "@codigo_documento", DbType.String, "" & BE_Back.Codigo_Documento)
            db.AddInParameter(dbCommand, "@documento", DbType.String, "" & BE_Back.Documento)
            db.AddInParameter(dbCommand, "@igv_adelantado", DbType.String, "" & BE_Back.IGV_Adelantado)
            db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, "" & BE_Back.Codigo_Moneda)
            db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, "" & BE_Back.Codigo_Estado)
            db.AddInParameter(dbCommand, "@codigo_banco", DbType.String, "" & BE_Back.Codigo_Banco)
            db.AddInParameter(dbCommand, "@cuenta_banco", DbType.String, "" & BE_Back.Cuenta_Banco)
            db.AddInParameter(dbCommand, "@flag_otrolocal", DbType.String, "" & BE_Back.Flag_OtroLocal)
            db.AddInParameter(dbCommand, "@flag_docmanual", DbType.String, "" & BE_Back.Flag_DocManual)
            db.AddInParameter(dbCommand, "@flag_adelanto", DbType.String, "" & BE_Back.Flag_Adelanto)
            db.AddInParameter(dbCommand, "@flag_venta_personal", DbType.String, "" & BE_Back.Flag_Venta_Personal)
            db.AddInParameter(dbCommand, "@flag_enviado", DbType.String, "" & BE_Back.Flag_Enviado)
            db.AddInParameter(dbCommand, "@flag_delivery", DbType.String, "" & BE_Back.Flag_Delivery)

            ' A successful insert affects exactly one row; any other count returns False.
            If db.ExecuteNonQuery(dbCommand) = 1 Then Return True
            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
