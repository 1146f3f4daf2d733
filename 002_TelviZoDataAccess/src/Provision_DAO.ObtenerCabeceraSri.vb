' Loads one provision's header and its SRI tax figures from SQL Server by provision id, copying
' each column onto business entities and substituting fixed defaults where a column is NULL. Each
' function builds its own query with the id inlined, opens a database from General.Conexion, reads
' the rows and fills a new entity. The two functions share no state and can be called in any order
' or separately. When no row matches, each still returns an entity rather than Nothing. Any error
' reaches the caller as a plain Exception with the original message and no inner exception.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Provision_DAO

    ''' <summary>
    ''' Returns a Provision_BE filled from cabecera_provision, or an unfilled one when the id has no
    ''' row.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal IdProvision As Integer) As Provision_BE
        ' The currency code is derived in SQL when codigo_moneda is NULL: a NULL or 'S' moneda
        ' gives '01' and any other letter, e.g. 'D', gives '02'. The integer id is formatted into
        ' a quoted literal, e.g. 15 becomes WHERE idprovision='15'.
        Dim _strSQL As String = "SELECT idprovision,tipo_persona,idpersona,codigo_documento,documento,fecha," & _
                                    "vencimiento,recepcion,glosa,tipo_cambio,tiene_detraccion,porcentaje_detraccion," & _
                                    "detraccion_soles,detraccion_dolares,flag_fondo_garantia,porcentaje_fondo_garantia," & _
                                    "fondo_garantia_soles,fondo_garantia_dolares,ISNULL(codigo_moneda,CASE WHEN ISNULL(moneda,'S')='S' THEN '01' ELSE '02' END) AS codigo_moneda," & _
                                    "forma_pago,calculo_manual,anulado,cancelado," & _
                                    "programado,aplicar_retencion,valor_venta_soles," & _
                                    "valor_venta_dolares,idproyecto,anio_contable," & _
                                    "mes_contable,codigo_documento_ref,numero_documento_ref," & _
                                    "idprovision_ref,idauditoria,neto_pagar_soles," & _
                                    "neto_pagar_dolares,porcentaje_igv,igv_soles," & _
                                    "igv_dolares,flag_noigv,idvoucher,moneda," & _
                                    "total_soles,total_dolares," & _
                                    "imp_renta_soles,imp_renta_dolares,isc_soles,isc_dolares,codigo_detraccion,codigo_recepcion " & _
                                    "FROM cabecera_provision " & _
                                    "WHERE idprovision='" & IdProvision & "'"
        ' A new SqlDatabase is built on every call from the shared connection string, so nothing
        ' is cached between calls.
        Dim _Database As Database = New SqlDatabase(General.Conexion)
        Dim _cmd As Common.DbCommand = _Database.GetSqlStringCommand(_strSQL)
        Dim Provision As New Provision_BE
        Try
            ' CommandTimeout is in seconds, so this value lets the query run far longer than any
            ' practical wait.
            _cmd.CommandTimeout = 100000000
            Using _drd As Common.DbDataReader = _Database.ExecuteReader(_cmd)
                If _drd.HasRows Then
                    ' Each Read overwrites the same entity, so if several rows share the id, the
                    ' last row read is the one returned.
                    While _drd.Read
                        ' IIf evaluates both branches, but reading a NULL column only yields
                        ' DBNull. The IsDBNull test keeps that DBNull away from CInt, which would
                        ' otherwise throw.
                        Provision.IdProvision = CInt(IIf(IsDBNull(_drd("idprovision")), 0, _drd("idprovision")))
                        Provision.Tipo_Persona = CInt(IIf(IsDBNull(_drd("tipo_persona")), 0, _drd("tipo_persona")))
                        Provision.IdPersona = CInt(IIf(IsDBNull(_drd("idpersona")), 0, _drd("idpersona")))
                        Provision.Codigo_Documento = CStr(IIf(IsDBNull(_drd("codigo_documento")), "", _drd("codigo_documento")))
                        Provision.Documento = CStr(IIf(IsDBNull(_drd("documento")), "", _drd("documento")))
                        ' A NULL date becomes CDate(Nothing), which is Date.MinValue rather than
                        ' an empty value. Callers must compare against that to detect a missing
                        ' fecha, vencimiento or recepcion.
                        Provision.Fecha = CDate(IIf(IsDBNull(_drd("fecha")), Nothing, _drd("fecha")))
                        Provision.Vencimiento = CDate(IIf(IsDBNull(_drd("vencimiento")), Nothing, _drd("vencimiento")))
                        Provision.Recepcion = CDate(IIf(IsDBNull(_drd("recepcion")), Nothing, _drd("recepcion")))
                        Provision.Glosa = CStr(IIf(IsDBNull(_drd("glosa")), "", _drd("glosa")))
                        Provision.Tipo_Cambio = CDec(IIf(IsDBNull(_drd("tipo_cambio")), 0, _drd("tipo_cambio")))
                        ' Yes/no flag columns default to "N" when NULL, so a missing flag reads as
                        ' off.
                        Provision.Tiene_Detraccion = CStr(IIf(IsDBNull(_drd("tiene_detraccion")), "N", _drd("tiene_detraccion")))
                        Provision.Porcentaje_Detraccion = CDec(IIf(IsDBNull(_drd("porcentaje_detraccion")), 0, _drd("porcentaje_detraccion")))
                        Provision.Detraccion_Soles = CDec(IIf(IsDBNull(_drd("detraccion_soles")), 0, _drd("detraccion_soles")))
                        Provision.Detraccion_Dolares = CDec(IIf(IsDBNull(_drd("detraccion_dolares")), 0, _drd("detraccion_dolares")))
                        Provision.Flag_Fondo_Garantia = CStr(IIf(IsDBNull(_drd("flag_fondo_garantia")), "N", _drd("flag_fondo_garantia")))
                        Provision.Porcentaje_Fondo_Garantia = CDec(IIf(IsDBNull(_drd("porcentaje_fondo_garantia")), 0, _drd("porcentaje_fondo_garantia")))
                        Provision.Fondo_Garantia_Soles = CDec(IIf(IsDBNull(_drd("fondo_garantia_soles")), 0, _drd("fondo_garantia_soles")))
                        Provision.Fondo_Garantia_Dolares = CDec(IIf(IsDBNull(_drd("fondo_garantia_dolares")), 0, _drd("fondo_garantia_dolares")))
                        ' Because the query already replaces a NULL codigo_moneda, this value is
                        ' normally '01' or '02'. The raw moneda letter is still read separately
                        ' below.
                        Provision.Codigo_Moneda = CStr(IIf(IsDBNull(_drd("codigo_moneda")), "01", _drd("codigo_moneda")))
                        Provision.Forma_Pago = CStr(IIf(IsDBNull(_drd("forma_pago")), "", _drd("forma_pago")))
                        Provision.Calculo_Manual = CStr(IIf(IsDBNull(_drd("calculo_manual")), "N", _drd("calculo_manual")))
                        Provision.Anulado = CStr(IIf(IsDBNull(_drd("anulado")), "N", _drd("anulado")))
                        Provision.Cancelado = CStr(IIf(IsDBNull(_drd("cancelado")), "N", _drd("cancelado")))
                        Provision.Programado = CStr(IIf(IsDBNull(_drd("programado")), "N", _drd("programado")))
                        Provision.Aplicar_Retencion = CStr(IIf(IsDBNull(_drd("aplicar_retencion")), "N", _drd("aplicar_retencion")))
                        Provision.Valor_Venta_Soles = CDec(IIf(IsDBNull(_drd("valor_venta_soles")), 0, _drd("valor_venta_soles")))
                        Provision.Valor_Venta_Dolares = CDec(IIf(IsDBNull(_drd("valor_venta_dolares")), 0, _drd("valor_venta_dolares")))
                        Provision.IdProyecto = CInt(IIf(IsDBNull(_drd("idproyecto")), 0, _drd("idproyecto")))
                        Provision.Anio_Contable = CInt(IIf(IsDBNull(_drd("anio_contable")), 0, _drd("anio_contable")))
                        Provision.Mes_Contable = CInt(IIf(IsDBNull(_drd("mes_contable")), 0, _drd("mes_contable")))
                        Provision.Codigo_Documento_Ref = CStr(IIf(IsDBNull(_drd("codigo_documento_ref")), "", _drd("codigo_documento_ref")))
                        Provision.Numero_Documento_Ref = CStr(IIf(IsDBNull(_drd("numero_documento_ref")), "", _drd("numero_documento_ref")))
                        Provision.IdProvision_Ref = CInt(IIf(IsDBNull(_drd("idprovision_ref")), 0, _drd("idprovision_ref")))
                        Provision.IdAuditoria = CInt(IIf(IsDBNull(_drd("idauditoria")), 0, _drd("idauditoria")))
                        Provision.Neto_Pagar_Soles = CDec(IIf(IsDBNull(_drd("neto_pagar_soles")), 0, _drd("neto_pagar_soles")))
                        Provision.Neto_Pagar_Dolares = CDec(IIf(IsDBNull(_drd("neto_pagar_dolares")), 0, _drd("neto_pagar_dolares")))
                        Provision.Porcentaje_IGV = CDec(IIf(IsDBNull(_drd("porcentaje_igv")), 0, _drd("porcentaje_igv")))
                        Provision.IGV_Soles = CDec(IIf(IsDBNull(_drd("igv_soles")), 0, _drd("igv_soles")))
                        Provision.IGV_Dolares = CDec(IIf(IsDBNull(_drd("igv_dolares")), 0, _drd("igv_dolares")))
                        Provision.Flag_NoIGV = CStr(IIf(IsDBNull(_drd("flag_noigv")), "N", _drd("flag_noigv")))
                        Provision.IdVoucher = CInt(IIf(IsDBNull(_drd("idvoucher")), 0, _drd("idvoucher")))
                        ' Moneda keeps the raw column and defaults to an empty string, unlike the
                        ' derived Codigo_Moneda above.
                        Provision.Moneda = CStr(IIf(IsDBNull(_drd("moneda")), "", _drd("moneda")))
                        Provision.Total_Soles = CDec(IIf(IsDBNull(_drd("total_soles")), 0, _drd("total_soles")))
                        Provision.Total_Dolares = CDec(IIf(IsDBNull(_drd("total_dolares")), 0, _drd("total_dolares")))
                        Provision.Imp_Renta_Soles = CDec(IIf(IsDBNull(_drd("imp_renta_soles")), 0, _drd("imp_renta_soles")))
                        Provision.Imp_Renta_Dolares = CDec(IIf(IsDBNull(_drd("imp_renta_dolares")), 0, _drd("imp_renta_dolares")))
                        Provision.ISC_Soles = CDec(IIf(IsDBNull(_drd("isc_soles")), 0, _drd("isc_soles")))
                        Provision.ISC_Dolares = CDec(IIf(IsDBNull(_drd("isc_dolares")), 0, _drd("isc_dolares")))
                        Provision.Codigo_Detraccion = CStr(IIf(IsDBNull(_drd("codigo_detraccion")), "", _drd("codigo_detraccion")))
                        ' Unlike Codigo_Detraccion, which stays a string, codigo_recepcion is
                        ' converted to Integer, and NULL becomes 0.
                        Provision.Codigo_Recepcion = CInt(IIf(IsDBNull(_drd("codigo_recepcion")), 0, _drd("codigo_recepcion")))
                    End While
                    ' Both return points hand back the same instance. This one is taken only after
                    ' at least one row was read.
                    Return Provision
                End If
            End Using
            ' Reached only when the reader has no rows. Fields then keep whatever Provision_BE's
            ' constructor leaves, so an IdProvision of 0 or unset is the caller's only hint that
            ' nothing was found.
            Return Provision
        Catch ex As Exception
            ' Wrapping keeps the message but drops the original exception type and stack, so
            ' callers can only catch Exception here.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the SRI tax breakdown for a provision from cabecera_provision_sri, using the same
    ''' read-and-default pattern as Obtener_Cabecera.
    ''' </summary>
    Public Shared Function Obtener_Sri(ByVal IdProvision As Integer) As Provision_BE.SriBE
        Dim _strSQL As String = "SELECT total_no_afecto,total_iva_cero,total_iva,porc_iva,total_afecto,total_ice," & _
                                "codigo_sustento,establecimiento,punto_emision,numero,autorizacion " & _
                                "FROM cabecera_provision_sri " & _
                                "WHERE idprovision='" & IdProvision & "'"
        Dim _Database As Database = New SqlDatabase(General.Conexion)
        Dim _cmd As Common.DbCommand = _Database.GetSqlStringCommand(_strSQL)
        Dim Sri As New Provision_BE.SriBE
        Try
            ' The timeout is the same seconds-based value used for the header query.
            _cmd.CommandTimeout = 100000000
            Using _drd As Common.DbDataReader = _Database.ExecuteReader(_cmd)
                If _drd.HasRows Then
                    ' As with the header, several matching rows would leave only the last row's
                    ' values in Sri.
                    While _drd.Read
                        ' Every amount and the IVA percentage fall back to 0 when NULL, so a
                        ' missing total cannot be told apart from a real zero.
                        Sri.Total_No_Afecto = CDec(IIf(IsDBNull(_drd("total_no_afecto")), 0, _drd("total_no_afecto")))
                        Sri.Total_IVA_Cero = CDec(IIf(IsDBNull(_drd("total_iva_cero")), 0, _drd("total_iva_cero")))
                        Sri.Total_IVA = CDec(IIf(IsDBNull(_drd("total_iva")), 0, _drd("total_iva")))
                        Sri.Porc_IVA = CDec(IIf(IsDBNull(_drd("porc_iva")), 0, _drd("porc_iva")))
                        Sri.Total_Afecto = CDec(IIf(IsDBNull(_drd("total_afecto")), 0, _drd("total_afecto")))
                        Sri.Total_ICE = CDec(IIf(IsDBNull(_drd("total_ice")), 0, _drd("total_ice")))
                        Sri.Codigo_Sustento = CStr(IIf(IsDBNull(_drd("codigo_sustento")), "", _drd("codigo_sustento")))
                        ' Establecimiento, punto de emision and numero are converted to Integer.
                        ' If the column holds text such as "001", CInt yields 1 and the leading
                        ' zeros are lost.
                        Sri.Establecimiento = CInt(IIf(IsDBNull(_drd("establecimiento")), 0, _drd("establecimiento")))
                        Sri.Punto_Emision = CInt(IIf(IsDBNull(_drd("punto_emision")), 0, _drd("punto_emision")))
                        Sri.Numero = CInt(IIf(IsDBNull(_drd("numero")), 0, _drd("numero")))
                        ' Autorizacion stays a string and defaults to an empty string when NULL.
                        Sri.Autorizacion = CStr(IIf(IsDBNull(_drd("autorizacion")), "", _drd("autorizacion")))
                    End While
                    Return Sri
                End If
            End Using
            ' On the no-row path only Codigo_Sustento is set explicitly to an empty string. The
            ' other fields keep the SriBE constructor's values.
            Sri.Codigo_Sustento = ""
            Return Sri
        Catch ex As Exception
            ' As in Obtener_Cabecera, only the message survives the rethrow.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
