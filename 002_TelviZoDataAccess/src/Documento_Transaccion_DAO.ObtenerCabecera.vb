' Reads document headers from the cabecera_documento table through Enterprise Library's
' SqlDatabase. Obtener_Cabecera loads one full header by transaction id into a
' Documento_Transaccion_BE, replacing each NULL column with a fixed default. Obener_Id_Transaccion
' goes the other way: it finds the newest transaction id matching a document code, series and
' number for the configured company. Both methods open their own database object and reader and
' return 0 in the id when no row matches. Both rethrow any failure as a new Exception that carries
' only the original message.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Configuration

Partial Public Class Documento_Transaccion_DAO


    ''' <summary>
    ''' Returns an entity in every case; callers tell a missing header from a found one by
    ''' IdTransaccion being 0.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal IdTransaccion As Integer) As Documento_Transaccion_BE
        Dim sql As String
        Dim cmd As DbCommand

        ' The isnull calls in the select list give idpromocion 0, idcanal 1, referencia an empty
        ' string, and the two flag columns 'N' when they are NULL. The id is written into the
        ' WHERE text as a quoted literal, so SQL Server converts it for the comparison.
        sql = "SELECT " & _
        "idtransaccion,codigo_documento,numero_serie,numero_documento," & _
        "tipo_persona,idpersona,fecha_documento,codigo_moneda,glosa,tipo_cambio," & _
        "porc_impuesto,importe_subtotal,importe_inafecto,importe_descuento,importe_igv," & _
        "importe_total,codigo_estado,idauditoria,direccion_entrega,fecha_vencimiento," & _
        "fecha_entrega,codigo_forpag,documento_referencia,nombre,direccion,telefono," & _
        "correo_electronico,identidad,codigo_documento_pos,flag_venta_personal," & _
        "flag_pos,flag_pos_manual,porc_descuento,idtransaccion_origen," & _
        "numero_establecimiento,numero_punto_emision,idvendedor,idproyecto,autorizacion," & _
        "flag_precio_imponible,idkardex,idvoucher,flag_afecta_inventario,idalmacen," & _
        "flag_igv_diferido,importe_transporte,iddistribucion,importe_acuenta," & _
        "flag_consignacion ,isnull(flag_venta_inafecta,'N') as flag_venta_inafecta " & _
        ",isnull(flag_transferencia_gratuita,'N') as flag_transferencia_gratuita " & _
        ",idliqconripley " & _
        ",codigo_motivo " & _
        ",idmovimiento " & _
        ",modo_impresion " & _
        ",porc_percepcion,importe_percepcion " & _
        ",idpromocion=isnull(idpromocion,0) " & _
        ",idcanal=isnull(idcanal,1), referencia=isnull(referencia,'') " & _
        "FROM cabecera_documento WITH (NOLOCK) WHERE idtransaccion='" & IdTransaccion & "'"
        ' The connection comes from General.Conexion(); SqlDatabase and the command are created
        ' fresh on each call and are not shared.
        Dim db As New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(sql)

        Dim ent As New Documento_Transaccion_BE
        Try
            ' Applies the same timeout as Obener_Id_Transaccion, so a slow header read waits
            ' instead of failing early.
            cmd.CommandTimeout = 100000000
            ' The Using block closes the reader, and with it the connection that ExecuteReader
            ' opened, on both the Return inside the block and on exceptions.
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    ' Each row overwrites the same entity, so if the id matched more than one row,
                    ' the values of the last row read would be the ones returned.
                    Do While dr.Read
                        ' IIf evaluates both branches, so dr(...) is always read; that is harmless
                        ' because reading a NULL column yields DBNull rather than throwing. The
                        ' Object result is converted to the property's type on assignment, and a
                        ' value that cannot convert throws into the Catch below.
                        ent.IdTransaccion = IIf(IsDBNull(dr("idtransaccion")) = True, 0, dr("idtransaccion"))
                        ent.Codigo_Documento = IIf(IsDBNull(dr("codigo_documento")) = True, "", dr("codigo_documento"))
                        ent.Numero_Serie = IIf(IsDBNull(dr("numero_serie")) = True, 0, dr("numero_serie"))
                        ent.Numero_Documento = IIf(IsDBNull(dr("numero_documento")) = True, 0, dr("numero_documento"))


                        ent.Tipo_Persona = IIf(IsDBNull(dr("tipo_persona")) = True, 0, dr("tipo_persona"))
                        ent.IdPersona = IIf(IsDBNull(dr("idpersona")) = True, 0, dr("idpersona"))
                        ' Nothing assigned to a Date property becomes Date.MinValue, which is what
                        ' callers see for a NULL date; the same applies to the two dates below.
                        ent.Fecha_Documento = IIf(IsDBNull(dr("fecha_documento")) = True, Nothing, dr("fecha_documento"))
                        ent.Codigo_Moneda = IIf(IsDBNull(dr("codigo_moneda")) = True, "", dr("codigo_moneda"))
                        ent.Glosa = IIf(IsDBNull(dr("glosa")) = True, "", dr("glosa"))
                        ent.Tipo_Cambio = IIf(IsDBNull(dr("tipo_cambio")) = True, 0, dr("tipo_cambio"))
                        ent.Porc_Impuesto = IIf(IsDBNull(dr("porc_impuesto")) = True, 0, dr("porc_impuesto"))
                        ent.Importe_SubTotal = IIf(IsDBNull(dr("importe_subtotal")) = True, 0, dr("importe_subtotal"))
                        ent.Importe_Inafecto = IIf(IsDBNull(dr("importe_inafecto")) = True, 0, dr("importe_inafecto"))
                        ent.Importe_Descuento = IIf(IsDBNull(dr("importe_descuento")) = True, 0, dr("importe_descuento"))
                        ent.Importe_IGV = IIf(IsDBNull(dr("importe_igv")) = True, 0, dr("importe_igv"))
                        ent.Importe_Total = IIf(IsDBNull(dr("importe_total")) = True, 0, dr("importe_total"))
                        ' Columns are read by name, so their order here need not match the select
                        ' list, but every name used must appear in the query text above.
                        ent.Importe_ACuenta = IIf(IsDBNull(dr("importe_acuenta")) = True, 0, dr("importe_acuenta"))
                        ent.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")) = True, "", dr("codigo_estado"))
                        ent.IdAuditoria = IIf(IsDBNull(dr("idauditoria")) = True, 0, dr("idauditoria"))
                        ent.Direccion_Entrega = IIf(IsDBNull(dr("direccion_entrega")) = True, "", dr("direccion_entrega"))
                        ent.Fecha_Vencimiento = IIf(IsDBNull(dr("fecha_vencimiento")) = True, Nothing, dr("fecha_vencimiento"))
                        ent.Fecha_Entrega = IIf(IsDBNull(dr("fecha_entrega")) = True, Nothing, dr("fecha_entrega"))
                        ent.Codigo_ForPag = IIf(IsDBNull(dr("codigo_forpag")) = True, "", dr("codigo_forpag"))
                        ent.Documento_Referencia = IIf(IsDBNull(dr("documento_referencia")) = True, "", dr("documento_referencia"))
                        ent.Nombre = IIf(IsDBNull(dr("nombre")) = True, "", dr("nombre"))
                        ent.Direccion = IIf(IsDBNull(dr("direccion")) = True, "", dr("direccion"))
                        ent.Telefono = IIf(IsDBNull(dr("telefono")) = True, "", dr("telefono"))
                        ent.Correo_Electronico = IIf(IsDBNull(dr("correo_electronico")) = True, "", dr("correo_electronico"))
                        ent.Identidad = IIf(IsDBNull(dr("identidad")) = True, "", dr("identidad"))
                        ent.Codigo_Documento_Pos = IIf(IsDBNull(dr("codigo_documento_pos")) = True, "", dr("codigo_documento_pos"))
                        ' Flag columns default to "N" when NULL, so callers can compare against
                        ' "S"/"N" without a null check.
                        ent.Flag_Venta_Personal = IIf(IsDBNull(dr("flag_venta_personal")) = True, "N", dr("flag_venta_personal"))
                        ent.Flag_Pos = IIf(IsDBNull(dr("flag_pos")) = True, "N", dr("flag_pos"))
                        ent.Flag_Pos_Manual = IIf(IsDBNull(dr("flag_pos_manual")) = True, "N", dr("flag_pos_manual"))
                        ent.Porc_Descuento = IIf(IsDBNull(dr("porc_descuento")) = True, 0, dr("porc_descuento"))
                        ent.IdTransaccion_Origen = IIf(IsDBNull(dr("idtransaccion_origen")) = True, 0, dr("idtransaccion_origen"))
                        ent.Numero_Establecimiento = IIf(IsDBNull(dr("numero_establecimiento")) = True, 0, dr("numero_establecimiento"))
                        ent.Numero_Punto_Emision = IIf(IsDBNull(dr("numero_punto_emision")) = True, 0, dr("numero_punto_emision"))
                        ent.IdVendedor = IIf(IsDBNull(dr("idvendedor")) = True, 0, dr("idvendedor"))
                        ent.IdProyecto = IIf(IsDBNull(dr("idproyecto")) = True, 0, dr("idproyecto"))
                        ent.Autorizacion = IIf(IsDBNull(dr("autorizacion")) = True, "", dr("autorizacion"))
                        ent.Flag_Precio_Imponible = IIf(IsDBNull(dr("flag_precio_imponible")) = True, "N", dr("flag_precio_imponible"))
                        ent.IdKardex = IIf(IsDBNull(dr("idkardex")) = True, 0, dr("idkardex"))
                        ent.IdVoucher = IIf(IsDBNull(dr("idvoucher")) = True, 0, dr("idvoucher"))
                        ent.Flag_Afecta_Inventario = IIf(IsDBNull(dr("flag_afecta_inventario")) = True, "N", dr("flag_afecta_inventario"))
                        ent.IdAlmacen = IIf(IsDBNull(dr("idalmacen")) = True, 0, dr("idalmacen"))
                        ent.Flag_IGV_Diferido = IIf(IsDBNull(dr("flag_igv_diferido")) = True, "N", dr("flag_igv_diferido"))
                        ent.Importe_transporte = IIf(IsDBNull(dr("importe_transporte")) = True, 0, dr("importe_transporte"))
                        ent.IdDistribucion = IIf(IsDBNull(dr("iddistribucion")) = True, 0, dr("iddistribucion"))
                        ' The query already substitutes 'N' for NULL in this column and the next,
                        ' so the 0 fallback is not reached and a NULL value arrives here as "N".
                        ent.FlagVentaInafecta = IIf(IsDBNull(dr("flag_venta_inafecta")) = True, 0, dr("flag_venta_inafecta"))
                        ent.FlagTransferenciaGratuita = IIf(IsDBNull(dr("flag_transferencia_gratuita")) = True, 0, dr("flag_transferencia_gratuita"))
                        ent.Idliqconripley = IIf(IsDBNull(dr("Idliqconripley")) = True, 0, dr("Idliqconripley"))
                        ent.Flag_consignacion = IIf(IsDBNull(dr("flag_consignacion")) = True, "N", dr("flag_consignacion"))
                        ' A missing reason code becomes "00" and a missing print mode becomes 1,
                        ' not the 0/"" defaults used elsewhere.
                        ent.Codigo_motivo = IIf(IsDBNull(dr("codigo_motivo")) = True, "00", dr("codigo_motivo"))
                        ent.Idmovimiento = IIf(IsDBNull(dr("idmovimiento")) = True, 0, dr("idmovimiento"))
                        ent.modo_impresion = IIf(IsDBNull(dr("modo_impresion")) = True, 1, dr("modo_impresion"))
                        ent.porc_percepcion = IIf(IsDBNull(dr("porc_percepcion")) = True, 0, dr("porc_percepcion"))
                        ent.idpromocion = IIf(IsDBNull(dr("idpromocion")) = True, 0, dr("idpromocion"))
                        ent.idcanal = IIf(IsDBNull(dr("idcanal")) = True, 1, dr("idcanal"))
                        ent.Referencia = IIf(IsDBNull(dr("referencia")) = True, "", dr("referencia"))
                    Loop
                    ' Returning from inside the Using still disposes the reader before control
                    ' leaves the method.
                    Return ent
                End If
            End Using

            ' Reached only when the query returned no rows; the otherwise empty entity is marked
            ' with id 0 as the not-found signal.
            ent.IdTransaccion = 0
            Return ent

        Catch ex As Exception
            ' The new Exception keeps only the message text, not the original exception type or
            ' stack trace.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Result is an idtransaccion or 0. An empty code, or a series or number of 0 or less, drops
    ''' that filter, so ("FAC", 0, 125) matches any series of FAC number 125 and returns the highest
    ''' id among them.
    ''' </summary>
    Public Shared Function Obener_Id_Transaccion(ByVal Codigo_Documento As String, ByVal Numero_Serie As Integer, ByVal Numero_Documento As Integer) As Integer
        Dim sql As String
        Dim cmd As DbCommand

        ' The LEFT JOIN to documentos adds no condition to the WHERE clause, so it does not limit
        ' which headers match.
        sql = "SELECT TOP 1 a.idtransaccion FROM cabecera_documento a " & _
        "LEFT JOIN documentos b ON a.codigo_documento=b.codigo_documento " & _
        "WHERE a.idempresa=@idempresa "

        ' Each optional clause starts with AND and ends with a space, so the pieces can be
        ' appended in any combination after the company filter.
        If Codigo_Documento <> "" Then sql = sql & "AND a.codigo_documento=@codigo_documento "
        If Numero_Serie > 0 Then sql = sql & "AND a.numero_serie='" & Numero_Serie & "' "
        If Numero_Documento > 0 Then sql = sql & "AND a.numero_documento='" & Numero_Documento & "' "
        ' Rows whose flag_saldo_anterior is NULL count as 'N' and stay in, while rows with any
        ' other flag value are excluded.
        sql &= " AND isnull(a.flag_saldo_anterior,'N') = 'N' "
        ' Together with TOP 1, descending order picks the newest matching transaction when several
        ' share the same code, series and number.
        sql = sql & "ORDER BY a.idtransaccion DESC"

        Dim db As New SqlDatabase(General.Conexion())
        cmd = db.GetSqlStringCommand(sql)
        ' The company id comes from the idempresa appSetting; if the key is missing, an empty
        ' string is bound, and no row will match unless idempresa is empty in the data.
        db.AddInParameter(cmd, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        ' The parameter is added only under the same condition that added @codigo_documento to the
        ' SQL, keeping placeholders and parameters in step.
        If Codigo_Documento <> "" Then db.AddInParameter(cmd, "@codigo_documento", DbType.String, Codigo_Documento)
        Dim Id_Transacion As Integer = 0
        Try

            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    ' TOP 1 limits the result to one row, so this loop runs at most once.
                    Do While dr.Read
                        Id_Transacion = IIf(IsDBNull(dr("idtransaccion")) = True, 0, dr("idtransaccion"))
                    Loop
                    Return Id_Transacion
                End If
            End Using

            ' No matching row, or a matching row with a NULL id, both give 0 to the caller.
            Id_Transacion = 0
            Return Id_Transacion

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
