Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Configuration
Imports System.Data.SqlClient

Partial Public Class DocumentoVentaDAO

#Region "Tablas Temporales"

#Region "Tablas Soporte"


    Public Shared Function ObtenerCabecera_Documento(ByVal codigo_documento As String,
                                                     ByVal numero_documento As Integer,
                                                     ByVal numero_serie As Integer,
                                                     ByVal Filtro As String) As DocumentoVenta_BE
        Dim db As Database
        Dim dbCommand As DbCommand
        Dim sSQL As String

        ' A Nothing code becomes an empty string before splitting. The split marker is "','", so a
        ' list such as "024','067" gives "024" and "067", and each code is bound to its own
        ' parameter, @codigo_documento0, @codigo_documento1 and so on.
        Dim codigos As String() = ("" & codigo_documento).Split(New String() {"','"}, StringSplitOptions.None)
        ' One parameter name per code, so the IN list below has as many placeholders as the split
        ' produced.
        Dim nombresCodigos(codigos.Length - 1) As String
        For i As Integer = 0 To codigos.Length - 1
            nombresCodigos(i) = "@codigo_documento" & i
        Next

        ' Saldo is 0 when importe_total is at least importe_acuenta, with a null acuenta read as
        ' 0. Otherwise it is the absolute total, negated when the total is not negative, minus the
        ' absolute acuenta. For example, a total of -50 with an acuenta of 20 gives 50 - 20 = 30.
        ' Rows flagged with flag_saldo_anterior are excluded, and a null flag counts as 'N'.
        sSQL = "select codigo_documento," &
" idtransaccion,numero_documento,numero_serie," &
"idpersona,nombre,identidad," &
"porc_descuento,fecha_documento," &
"case when importe_total >= isnull(importe_acuenta,0) then 0 else" &
" ((case when importe_total<0 then  abs(importe_total) else abs(importe_total)*-1 end) - abs(isnull(importe_acuenta,0.0))) end as saldo,flag_venta_personal,codigo_vendedor,PORC_IMPUESTO ,tipo_doc=(select abreviado from documentos  with(nolock) where codigo_documento=a.codigo_documento )" &
" from cabecera_documento a  with(nolock)" &
" where isnull(flag_saldo_anterior,'N') = 'N' and idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and codigo_documento IN ( " & String.Join(",", nombresCodigos) & ") " &
" and numero_documento ='" & numero_documento & "' and numero_serie='" & numero_serie & "'  "

        ' Filtro is appended verbatim after AND, so it must be a complete SQL condition. An empty
        ' string adds nothing.
        If Filtro <> "" Then
            sSQL = sSQL & "AND " & Filtro & " "
        End If

        db = New SqlDatabase(Conexion)
        dbCommand = db.GetSqlStringCommand(sSQL)
        ' The values are bound in the same order as the names, so nombresCodigos(i) always carries
        ' codigos(i).
        For i As Integer = 0 To codigos.Length - 1
            db.AddInParameter(dbCommand, nombresCodigos(i), DbType.String, codigos(i))
        Next
        Dim BE_Comprobante As New DocumentoVenta_BE
        Dim dr As System.Data.Common.DbDataReader = Nothing

        Try

            dr = db.ExecuteReader(dbCommand)
            ' When several rows match, each Read overwrites the same entity, so the last row read
            ' is returned.
            If dr.HasRows = True Then
                Do While dr.Read
                    ' Null columns fall back to 0, "", "N" or Nothing. Codigo_Documento alone is
                    ' copied without a null check.
                    BE_Comprobante.Idtransaccion = IIf(IsDBNull(dr.Item("idtransaccion")) = True, 0, dr.Item("idtransaccion"))
                    BE_Comprobante.Numero_Documento = IIf(IsDBNull(dr.Item("numero_documento")) = True, "", dr.Item("numero_documento"))
                    BE_Comprobante.Numero_Serie = IIf(IsDBNull(dr.Item("numero_serie")) = True, "", dr.Item("numero_serie"))
                    BE_Comprobante.Idpersona = IIf(IsDBNull(dr.Item("idpersona")) = True, 0, dr.Item("idpersona"))
                    BE_Comprobante.Nombre = IIf(IsDBNull(dr.Item("nombre")) = True, "", dr.Item("nombre"))
                    BE_Comprobante.Identidad = IIf(IsDBNull(dr.Item("identidad")) = True, "", dr.Item("identidad"))

                    BE_Comprobante.Porcentaje_Descuento = IIf(IsDBNull(dr.Item("porc_descuento")) = True, 0, dr.Item("porc_descuento"))
                    BE_Comprobante.Fecha = IIf(IsDBNull(dr.Item("fecha_documento")) = True, Nothing, dr.Item("fecha_documento"))
                    BE_Comprobante.Saldo = IIf(IsDBNull(dr.Item("saldo")) = True, 0.0, dr.Item("saldo"))
                    BE_Comprobante.Flag_Venta_Personal = IIf(IsDBNull(dr.Item("flag_venta_personal")) = True, "N", dr.Item("flag_venta_personal"))
                    BE_Comprobante.Idvendedor = IIf(IsDBNull(dr.Item("codigo_vendedor")) = True, 0, dr.Item("codigo_vendedor"))
                    BE_Comprobante.Porcentaje_Impuesto = IIf(IsDBNull(dr.Item("PORC_IMPUESTO")) = True, 0.0, dr.Item("PORC_IMPUESTO"))
                    BE_Comprobante.tipo_doc = IIf(IsDBNull(dr.Item("tipo_doc")) = True, "", dr.Item("tipo_doc"))
                    BE_Comprobante.Codigo_Documento = dr.Item("codigo_documento")
                Loop
            Else
                ' With no match, the fields are reset and Idtransaccion is 0, which is the value
                ' callers can test for "not found".
                BE_Comprobante.Codigo_Movimiento_Caja = 0
                BE_Comprobante.Documento = ""
                BE_Comprobante.Codigo_Auxiliar = 0
                BE_Comprobante.Descripcion_Auxiliar = ""
                BE_Comprobante.Identidad_Auxiliar = ""
                BE_Comprobante.Porcentaje_Descuento = 0
                BE_Comprobante.Idtransaccion = 0
                BE_Comprobante.Fecha = Nothing
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' The reader is closed on both the normal and the exception path.
            If dr IsNot Nothing Then dr.Close()
        End Try

        Return BE_Comprobante
    End Function

#Region "Estados Uploader"


    Public Shared Function Actualiza_Enviado(ByVal Codigo_Movimiento_Caja As Integer,
                                             ByVal Codigo_Transaccion As Integer,
                                             ByVal Nro_Items As Integer,
                                             ByVal transaction As DbTransaction) As Boolean

        Dim sSQLCabecera As String
        Dim sSQLDetalle As String

        ' Marks one cash-document header as sent and records the transaction code, timestamp, user
        ' and machine from settings. The row is found by the configured codigo_empresa and the
        ' movement id.
        sSQLCabecera = "update cabecera_documento_caja set " &
                       "flag_enviado='S', Codigo_Transaccion='" & Codigo_Transaccion & "'," &
                       "fecha_actualizacion='" & MiFecha(Now) & "'," &
                       "usuario_actualizacion='" & ConfigurationManager.AppSettings("usuario_id") & "'," &
                       "maquina_actualizacion='" & Maquina() & "' " &
                       "where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_movimiento_caja='" & Codigo_Movimiento_Caja & "'"

        ' Applies the same sent flag and audit fields to every detail line of that movement.
        sSQLDetalle = "update detalle_documento_caja set" &
                     " flag_enviado='S'," &
                     " fecha_actualizacion='" & MiFecha(Now) & "'," &
                     "usuario_actualizacion='" & ConfigurationManager.AppSettings("usuario_id") & "'," &
                     "maquina_actualizacion='" & Maquina() & "' " &
                     "where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_movimiento_caja='" & Codigo_Movimiento_Caja & "'"

        Dim db As Database
        db = New SqlDatabase(Conexion)
        Try
            Dim dbCommandCabecera As DbCommand
            Dim dbCommandDetalle As DbCommand
            dbCommandCabecera = db.GetSqlStringCommand(sSQLCabecera)
            dbCommandDetalle = db.GetSqlStringCommand(sSQLDetalle)

            Dim Filas_Cabecera_Actualizados As Integer

            ' Both updates run on the caller's transaction. This method never commits or rolls
            ' back, so a False result leaves the caller to undo any header change.
            Filas_Cabecera_Actualizados = db.ExecuteNonQuery(dbCommandCabecera, transaction)
            ' The header must match exactly one row. Zero or several skips the detail update.
            If Filas_Cabecera_Actualizados = 1 Then
                Dim Filas_Detalle_Actualizados As Integer
                Filas_Detalle_Actualizados = db.ExecuteNonQuery(dbCommandDetalle, transaction)
                ' Success requires the updated detail count to equal Nro_Items. For example, with
                ' 3 items and 2 lines updated, the result is False even though the header and both
                ' lines are already changed inside the transaction.
                If Filas_Detalle_Actualizados = Nro_Items Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

#End Region
    ''' <summary>
    ''' Writes a reprint snapshot of a cash document into the history table under the next history
    ''' number. The fixed trailing flags mark the row as reprinted and as not modified, voided or
    ''' deleted.
    ''' </summary>
    Public Shared Function Actualiza_Reimpresion(ByVal BE_Back As Documento_Caja_Historial_BE) As Boolean
        Dim db As New SqlDatabase(Conexion)
        Try
            Dim dbCommand As DbCommand
            Dim dr As DbDataReader
            ' Reads the highest existing history number for this movement and company. This read
            ' runs outside any transaction.
            Dim sSQL As String = "select top 1 HISTORIAL from CABECERA_DOCUMENTO_CAJA_HISTORIAL where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and CODIGO_MOVIMIENTO_CAJA='" & BE_Back.Codigo_Movimiento_Caja & "' order by HISTORIAL desc"
            Dim nuevo As Integer = 0

            dbCommand = db.GetSqlStringCommand(sSQL)
            dr = db.ExecuteReader(dbCommand)
            If dr.HasRows = True Then
                Do While dr.Read
                    ' The next number is the highest plus one. For example, 3 gives 4, and a
                    ' movement with no history starts at 1.
                    nuevo = dr.Item("HISTORIAL") + 1
                Loop
            Else
                nuevo = 1
            End If

            ' The reader is closed before the insert reuses the connection settings of the same
            ' database object.
            dr.Close()
            dbCommand.Dispose()
            sSQL = ""
            ' References, vendor and gift card ids of 0 are written as NULL. The date keeps only
            ' its date part, and TIPO_AUXILIAR is always '01'.
            sSQL = "INSERT INTO CABECERA_DOCUMENTO_CAJA_HISTORIAL " &
        "" &
        "(CODIGO_EMPRESA," &
        "CODIGO_MOVIMIENTO_CAJA," &
        "HISTORIAL," &
        "CODIGO_MOVIMIENTO_CAJA_REF," &
        "CODIGO_TRANSACCION_REF," &
        "FECHA," &
        "CODIGO_DOCUMENTO," &
        "DOCUMENTO," &
        "TIPO_AUXILIAR," &
        "IGV_ADELANTADO," &
        "CODIGO_AUXILIAR, " &
        "DESCRIPCION_AUXILIAR, " &
        "identidad_auxiliar," &
        "CODIGO_MONEDA, " &
        "PORCENTAJE_IMPUESTO," &
        "IMPORTE_SUBTOTAL," &
        "IMPORTE_IMPUESTO," &
        "IMPORTE_DESCUENTO," &
        "IMPORTE_TOTAL," &
        "Codigo_Transaccion," &
        "CODIGO_ESTADO," &
        "CODIGO_BANCO, " &
        "CUENTA_BANCO," &
        "FECHA_CREACION, " &
        "USUARIO_CREACION, " &
        "MAQUINA_CREACION," &
        "TIPO_CAMBIO," &
        "PORCENTAJE_DESCUENTO," &
        "FLAG_OTROLOCAL," &
        "FLAG_DOCMANUAL," &
        "TOTAL_AFECTO," &
        "TOTAL_INAFECTO," &
        "Importe_ACuenta," &
        "IMPORTE_INAFECTO," &
        "IMPORTE_AFECTO," &
        "FLAG_ADELANTO," &
        "FLAG_VENTA_PERSONAL," &
        "FLAG_ENVIADO," &
        "codigo_vendedor_caja," &
        "Flag_Delivery," &
        "Motivo_Anulacion," &
        "Codigo_Gift," &
        "FLAG_MODIFICADO," &
        "FLAG_REIMPRESO," &
        "FLAG_ANULADO," &
        "FLAG_ELIMINADO) VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" &
        "" & BE_Back.Codigo_Movimiento_Caja & "'," &
        "'" & nuevo & "'," &
        IIf(BE_Back.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & BE_Back.Codigo_Movimiento_Caja_Ref & "'") & "," &
        IIf(BE_Back.Codigo_Transaccion_Ref = 0, "NULL", "'" & BE_Back.Codigo_Transaccion_Ref & "'") & "," &
        "'" & MiFecha(BE_Back.Fecha.Date) & "',@codigo_documento,@documento," &
        "'01'," &
        "'" & BE_Back.IGV_Adelantado & "'," &
        "" &
        "'" & BE_Back.Codigo_Auxiliar & "'," &
        "@descripcion_auxiliar," &
        "@identidad_auxiliar," &
        "'" & BE_Back.Codigo_Moneda & "'," &
        "" &
        "'" & BE_Back.Porcentaje_Impuesto & "','" & BE_Back.Importe_SubTotal & "','" & BE_Back.Importe_Impuesto & "'," &
        "" &
        "'" & BE_Back.Importe_Descuento & "','" & BE_Back.Importe_Total & "'," &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        "" &
        IIf(BE_Back.Codigo_Transaccion = 0, "NULL", "'" & BE_Back.Codigo_Transaccion & "'") & "," &
        "" &
        "'" & BE_Back.Codigo_Estado & "','" & BE_Back.Codigo_Banco & "',@cuenta_banco," &
        "" &
        "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," &
        "" &
        "'" & BE_Back.Tipo_Cambio & "','" & BE_Back.Porcentaje_Descuento & "','" & BE_Back.Flag_OtroLocal & "'," &
        "" &
        "'" & BE_Back.Flag_DocManual & "','" & BE_Back.Total_Afecto & "','" & BE_Back.Total_InAfecto & "'," &
        "" &
        "'" & BE_Back.Importe_ACuenta & "','" & BE_Back.Importe_InAfecto & "','" & BE_Back.Importe_Afecto & "','" & BE_Back.Flag_Adelanto & "'," &
        "" &
        "'" & BE_Back.Flag_Venta_Personal & "','" & BE_Back.Flag_Enviado & "'," &
        "" &
        IIf(BE_Back.Codigo_Vendedor_Caja = 0, "NULL", "'" & BE_Back.Codigo_Vendedor_Caja & "'") & "," &
        "" &
        "'" & BE_Back.Flag_Delivery & "',@motivo_anulacion," &
        "" &
        IIf(BE_Back.Codigo_Gift = 0, "NULL", "'" & BE_Back.Codigo_Gift & "'") & ",'N','S','N','N'" &
        ")"
            dbCommand = db.GetSqlStringCommand(sSQL)
            ' Text fields are bound as parameters, and the "" & prefix turns a Nothing value into
            ' an empty string.
            db.AddInParameter(dbCommand, "@codigo_documento", DbType.String, "" & BE_Back.Codigo_Documento)
            db.AddInParameter(dbCommand, "@documento", DbType.String, "" & BE_Back.Documento)
            db.AddInParameter(dbCommand, "@cuenta_banco", DbType.String, "" & BE_Back.Cuenta_Banco)
            db.AddInParameter(dbCommand, "@descripcion_auxiliar", DbType.String, "" & BE_Back.Descripcion_Auxiliar)
            db.AddInParameter(dbCommand, "@identidad_auxiliar", DbType.String, "" & BE_Back.Identidad_Auxiliar)
            db.AddInParameter(dbCommand, "@motivo_anulacion", DbType.String, "" & BE_Back.Motivo_Anulacion)
            ' Exactly one inserted row counts as success.
            If db.ExecuteNonQuery(dbCommand) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any failure, including the history read, is reported as False instead of an
            ' exception, so callers cannot tell a database error from an insert that affected no
            ' row.
            Return False
        End Try
    End Function

#End Region
End Class
