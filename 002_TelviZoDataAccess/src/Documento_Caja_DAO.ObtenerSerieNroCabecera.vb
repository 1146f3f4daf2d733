' These queries read cash document headers from cabecera_documento_caja, always filtered by the
' company code in the codigo_empresa app setting. ObtenerCBSerie finds the highest series in use.
' ObtenerCBNro finds the next number within a given series. ObtenerCabecera loads one full header
' by its movement code. Each method opens a SqlDatabase on General.Conexion, reads into a new
' Documento_Caja_BE and closes the reader in Finally. The document string is read as a
' three-character series, one separator and a seven-character number, for example "002-0000045".
Imports System.Configuration

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Imports TelviZo.BusinessEntities
Imports Utilitarios

Partial Public Class Documento_Caja_DAO


#Region "Consultas"

    ''' <summary>
    ''' Returns the series from the highest matching series prefix, for the given manual flag and
    ''' document type; only Numero_Serie is filled in.
    ''' </summary>
    Public Shared Function ObtenerCBSerie(ByVal Flag_DocManual As String, ByVal Codigo_Documento As String) As Documento_Caja_BE
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim dr As DbDataReader
        Dim strSQL As String
        Dim oReporteBE As Documento_Caja_BE

        ' The first three characters are cast to integer and sorted by that alias, so "010-..."
        ' ranks above "009-..."; top 1 keeps only the largest.
        strSQL = "select top 1 cast(substring(documento,1,3) as integer) as serie from cabecera_documento_caja where codigo_empresa=@codigo_empresa and flag_docmanual=@flag_docmanual and codigo_documento=@codigo_documento order by serie desc"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@codigo_empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa"))
        db.AddInParameter(cmd, "@flag_docmanual", DbType.String, Flag_DocManual)
        db.AddInParameter(cmd, "@codigo_documento", DbType.String, Codigo_Documento)

        oReporteBE = New Documento_Caja_BE

        Try

            dr = db.ExecuteReader(cmd)

            ' With top 1 the loop runs at most once. A NULL series becomes 0. If no document
            ' matches yet, series 1 is returned. Unlike ObtenerCBNro, the value found is returned
            ' as-is and not incremented.
            If dr.HasRows Then
                Do While dr.Read
                    oReporteBE.Numero_Serie = IIf(IsDBNull(dr("serie")), 0, dr("serie"))
                Loop
                Return oReporteBE
            Else
                oReporteBE.Numero_Serie = 1
                Return oReporteBE
            End If

        Catch ex As Exception
            ' Any failure is rethrown as a plain System.Exception that carries only the original
            ' message, so callers cannot catch specific data exceptions.
            Throw New System.Exception(ex.Message)
        Finally
            ' dr stays Nothing if ExecuteReader itself threw, hence the check. Otherwise the
            ' reader is closed on both the return and the error paths.
            If dr IsNot Nothing Then dr.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the next free document number within series Serie, for the given manual flag and
    ''' document type. Only Numero_Documento is filled in.
    ''' </summary>
    Public Shared Function ObtenerCBNro(ByVal Serie As Integer, ByVal Flag_DocManual As String, ByVal Codigo_Documento As String) As Documento_Caja_BE
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim dr As DbDataReader
        Dim strSQL As String
        Dim oReporteBE As Documento_Caja_BE

        ' substring(documento,5,7) skips the series and separator and takes the seven-digit
        ' number. Serie is embedded as a quoted literal, which SQL Server converts to int to
        ' compare with the cast series. Example: the highest document "002-0000045" with Serie 2
        ' gives numero_actual 45.
        strSQL = "select top 1 cast(substring(documento,5,7) as integer) as numero_actual from cabecera_documento_caja where codigo_empresa=@codigo_empresa and flag_docmanual=@flag_docmanual and codigo_documento=@codigo_documento and cast(substring(documento,1,3) as integer)='" & Serie & "' order by numero_actual desc"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@codigo_empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa"))
        db.AddInParameter(cmd, "@flag_docmanual", DbType.String, Flag_DocManual)
        db.AddInParameter(cmd, "@codigo_documento", DbType.String, Codigo_Documento)

        oReporteBE = New Documento_Caja_BE

        Try

            dr = db.ExecuteReader(cmd)

            If dr.HasRows Then
                Do While dr.Read
                    ' The maximum is incremented, so 45 becomes 46. A NULL maximum becomes 0 + 1 =
                    ' 1. IIf returns Object, so the addition is late-bound.
                    oReporteBE.Numero_Documento = IIf(IsDBNull(dr("numero_actual")), 0, dr("numero_actual")) + 1
                Loop
                Return oReporteBE
            Else
                ' An empty series starts at number 1, the same result as the NULL case above.
                oReporteBE.Numero_Documento = 1
                Return oReporteBE
            End If

        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            If dr IsNot Nothing Then dr.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads every header column for one Codigo_Movimiento_Caja into a Documento_Caja_BE. A
    ''' Codigo_Movimiento_Caja of 0 in the result means nothing was found.
    ''' </summary>
    Public Shared Function ObtenerCabecera(ByVal Codigo_Movimiento_Caja As Integer) As Documento_Caja_BE
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim dr As DbDataReader
        Dim strSQL As String
        Dim oReporteBE As Documento_Caja_BE

        ' Here the series and number are cut relative to the string's length instead of at fixed
        ' offsets. The number is the last seven characters (from LEN-6). The series is everything
        ' except the last eight. For "001-0000123" (length 11) that gives 1 and 123. For a
        ' four-digit series such as "0001-0000123" (length 12) it still works, whereas
        ' ObtenerCBSerie only reads three characters.
        strSQL = "select codigo_documento,documento,fecha,codigo_auxiliar,descripcion_auxiliar,identidad_auxiliar,codigo_vendedor_caja,importe_subtotal, porcentaje_impuesto, importe_impuesto, porcentaje_descuento,importe_descuento,importe_acuenta,importe_total,tipo_cambio,codigo_estado,motivo_anulacion,codigo_banco,cuenta_banco,fecha_creacion,usuario_creacion,CAST(SUBSTRING(documento,1,LEN(documento)-8) AS INT) AS numero_serie,CAST(SUBSTRING(documento,LEN(documento)-6,7) AS INT) AS numero_documento,flag_docmanual,igv_adelantado,codigo_moneda,codigo_movimiento_caja_ref,codigo_transaccion_ref,flag_otrolocal,flag_adelanto,flag_venta_personal,flag_enviado,flag_delivery,codigo_transaccion,codigo_gift,importe_afecto,importe_inafecto,total_afecto,total_inafecto,codigo_documento_ref,documento_ref from cabecera_documento_caja where codigo_empresa=@codigo_empresa and Codigo_Movimiento_Caja='" & Codigo_Movimiento_Caja & "'"

        db = New SqlDatabase(General.Conexion)

        cmd = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@codigo_empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa"))

        oReporteBE = New Documento_Caja_BE

        Try

            dr = db.ExecuteReader(cmd)

            ' If more than one row matched, the values from the last row read are the ones that
            ' remain.
            If dr.HasRows Then
                Do While dr.Read
                    ' The movement code comes from the argument rather than from a column, since
                    ' the query does not select it.
                    oReporteBE.Codigo_Movimiento_Caja = Codigo_Movimiento_Caja
                    ' Every column is null-guarded with a type-appropriate default: "" for text, 0
                    ' or 0.0 for codes and amounts, Nothing for dates, and "N" for the
                    ' single-character flags.
                    oReporteBE.Codigo_Documento = IIf(IsDBNull(dr("codigo_documento")), "", dr("codigo_documento"))
                    oReporteBE.Documento = IIf(IsDBNull(dr("documento")), "", dr("documento"))
                    oReporteBE.Fecha = IIf(IsDBNull(dr("fecha")), Nothing, dr("fecha"))
                    oReporteBE.Codigo_Auxiliar = IIf(IsDBNull(dr("codigo_auxiliar")), 0, dr("codigo_auxiliar"))
                    oReporteBE.Descripcion_Auxiliar = IIf(IsDBNull(dr("descripcion_auxiliar")), "", dr("descripcion_auxiliar"))
                    oReporteBE.Identidad_Auxiliar = IIf(IsDBNull(dr("identidad_auxiliar")), "", dr("identidad_auxiliar"))
                    oReporteBE.Codigo_Vendedor_Caja = IIf(IsDBNull(dr("codigo_vendedor_caja")), 0, dr("codigo_vendedor_caja"))
                    oReporteBE.Importe_SubTotal = IIf(IsDBNull(dr("importe_subtotal")), 0.0, dr("importe_subtotal"))
                    oReporteBE.Porcentaje_Impuesto = IIf(IsDBNull(dr("porcentaje_impuesto")), 0.0, dr("porcentaje_impuesto"))
                    oReporteBE.Importe_Impuesto = IIf(IsDBNull(dr("importe_impuesto")), 0.0, dr("importe_impuesto"))
                    oReporteBE.Porcentaje_Descuento = IIf(IsDBNull(dr("porcentaje_descuento")), 0.0, dr("porcentaje_descuento"))
                    oReporteBE.Importe_ACuenta = IIf(IsDBNull(dr("importe_acuenta")), 0.0, dr("importe_acuenta"))
                    oReporteBE.Importe_Descuento = IIf(IsDBNull(dr("importe_descuento")), 0.0, dr("importe_descuento"))
                    oReporteBE.Importe_Total = IIf(IsDBNull(dr("importe_total")), 0.0, dr("importe_total"))
                    oReporteBE.Tipo_Cambio = IIf(IsDBNull(dr("tipo_cambio")), 0.0, dr("tipo_cambio"))
                    oReporteBE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                    oReporteBE.Motivo_Anulacion = IIf(IsDBNull(dr("motivo_anulacion")), "", dr("motivo_anulacion"))
                    oReporteBE.Codigo_Banco = IIf(IsDBNull(dr("codigo_banco")), "", dr("codigo_banco"))
                    oReporteBE.Cuenta_Banco = IIf(IsDBNull(dr("cuenta_banco")), "", dr("cuenta_banco"))
                    oReporteBE.Fecha_Creacion = IIf(IsDBNull(dr("fecha_creacion")), Nothing, dr("fecha_creacion"))
                    oReporteBE.Usuario_Creacion = IIf(IsDBNull(dr("usuario_creacion")), "", dr("usuario_creacion"))
                    oReporteBE.Numero_Serie = IIf(IsDBNull(dr("numero_serie")), 0, dr("numero_serie"))
                    oReporteBE.Numero_Documento = IIf(IsDBNull(dr("numero_documento")), 0, dr("numero_documento"))
                    ' Flags default to "N" rather than "", so a NULL flag reads as the negative
                    ' value.
                    oReporteBE.Flag_DocManual = IIf(IsDBNull(dr("flag_docmanual")), "N", dr("flag_docmanual"))
                    oReporteBE.IGV_Adelantado = IIf(IsDBNull(dr("igv_adelantado")), 0.0, dr("igv_adelantado"))
                    oReporteBE.Codigo_Moneda = IIf(IsDBNull(dr("codigo_moneda")), "", dr("codigo_moneda"))
                    oReporteBE.Codigo_Movimiento_Caja_Ref = IIf(IsDBNull(dr("codigo_movimiento_caja_ref")), 0, dr("codigo_movimiento_caja_ref"))
                    oReporteBE.Codigo_Transaccion_Ref = IIf(IsDBNull(dr("codigo_transaccion_ref")), 0, dr("codigo_transaccion_ref"))
                    oReporteBE.Flag_OtroLocal = IIf(IsDBNull(dr("flag_otrolocal")), "N", dr("flag_otrolocal"))
                    oReporteBE.Flag_Adelanto = IIf(IsDBNull(dr("flag_adelanto")), "N", dr("flag_adelanto"))
                    oReporteBE.Flag_Venta_Personal = IIf(IsDBNull(dr("flag_venta_personal")), "N", dr("flag_venta_personal"))
                    oReporteBE.Flag_Enviado = IIf(IsDBNull(dr("flag_enviado")), "N", dr("flag_enviado"))
                    oReporteBE.Flag_Delivery = IIf(IsDBNull(dr("flag_delivery")), "N", dr("flag_delivery"))
                    oReporteBE.Codigo_Transaccion = IIf(IsDBNull(dr("codigo_transaccion")), 0, dr("codigo_transaccion"))
                    oReporteBE.Codigo_Gift = IIf(IsDBNull(dr("codigo_gift")), 0, dr("codigo_gift"))
                    oReporteBE.Importe_Afecto = IIf(IsDBNull(dr("importe_afecto")), 0.0, dr("importe_afecto"))
                    oReporteBE.Importe_InAfecto = IIf(IsDBNull(dr("importe_inafecto")), 0.0, dr("importe_inafecto"))
                    oReporteBE.Total_Afecto = IIf(IsDBNull(dr("total_afecto")), 0.0, dr("total_afecto"))
                    oReporteBE.Total_InAfecto = IIf(IsDBNull(dr("total_inafecto")), 0.0, dr("total_inafecto"))
                    oReporteBE.Codigo_Documento_Ref = IIf(IsDBNull(dr("codigo_documento_ref")), "", dr("codigo_documento_ref"))
                    oReporteBE.Documento_Ref = IIf(IsDBNull(dr("documento_ref")), "", dr("documento_ref"))
                Loop
                Return oReporteBE
            Else
                ' No row found is signalled by a movement code of 0. All other properties keep the
                ' defaults of a new Documento_Caja_BE.
                oReporteBE.Codigo_Movimiento_Caja = 0
                Return oReporteBE
            End If

        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            If dr IsNot Nothing Then dr.Close()
        End Try

    End Function

#End Region

End Class
