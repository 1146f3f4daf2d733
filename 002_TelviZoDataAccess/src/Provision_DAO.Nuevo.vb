Imports System.Data.SqlServerCe
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports TelviZo.SPM
Imports System.Data.Common
Imports Newtonsoft.Json
Imports System.Configuration
Partial Public Class Provision_DAO
    ''' <summary>
    ''' Inserts each provision header and then its detail lines, all on the caller's transaction. It
    ''' neither commits nor rolls back, so on False the caller must roll back to undo earlier
    ''' headers. A Nothing or empty list returns True without touching the database.
    ''' </summary>
    Public Shared Function Nuevo(BE As List(Of Provision_BE), Cheque As Integer, IdFinanciamiento As Integer, Chequera As Boolean, transaction As System.Data.Common.DbTransaction) As Boolean

        Dim cnx As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim dbCommand2 As DbCommand
        Dim Consulta As String
        Dim ConsultaDetalle As String
        Dim Resultado As Boolean
        Dim Registros As Integer
        Dim NumeroFila As Integer = 0
        ' Holds the identity of the header just inserted, which becomes idprovision for every
        ' detail line of that header.
        Dim NumeroDetalle As Integer

        Try
            If Not IsNothing(BE) Then
                For Each f In BE
                    ' The new audit id is stored on the caller's entity, so it stays there even if
                    ' the caller later rolls back.
                    If f.IdAuditoria = 0 Then
                        f.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_PROVISION", transaction)
                    End If
                    If f.IdAuditoria > 0 Then
                        ' Movement type 1 is logged with the document's glosa as its description,
                        ' before the header row exists.
                        Resultado = Auditoria_DAO.Nuevo_Movimientos(f.IdAuditoria, 1, f.Glosa, transaction)
                        If Resultado Then
                            ' Only documento, glosa, numero_documento_ref and obs_aprobado have
                            ' their single quotes doubled. Every other value is concatenated as it
                            ' stands. Several columns get fixed values: codigo_estado '09' and
                            ' programado 'N' (the same pair Quita_Programa restores), anulado,
                            ' cancelado, impreso and flag_cancelado_detraccion 'N', a_pagar and
                            ' flag_cheque 'S', a_cobrar 'N', and zero for the discount, gasto
                            ' financiero, a_cuenta, sencico and retention amounts. A value equal
                            ' to Nothing (0 for integers, Date.MinValue for dates) or an empty
                            ' string is written as NULL. When Chequera is False, secuencia is
                            ' NULL, which is what Cambio_Periodo_Movimiento matches with
                            ' "secuencia IS NULL".
                            Consulta = ("INSERT INTO cabecera_provision (idempresa,tipo_persona,idpersona,codigo_documento,documento,fecha,vencimiento,recepcion,glosa,tipo_cambio,tiene_detraccion,porcentaje_detraccion," & _
                                        "detraccion_soles,detraccion_dolares,tipo_cambio_detraccion,valor_venta_soles," & _
                                        "valor_venta_dolares,aplicar_retencion,porc_renta," & _
                                        "imp_renta_soles,imp_renta_dolares,porcentaje_igv,porcentaje_descuento,porcentaje_gasto_financiero,igv_soles,igv_dolares,retencion_igv_soles,retencion_igv_dolares,descuento_soles,descuento_dolares,no_afecto_soles,no_afecto_dolares,sencico_soles," & _
                               "sencico_dolares,porcentaje_fondo_garantia,fondo_garantia_soles,fondo_garantia_dolares,total_soles,total_dolares,importe_gasto_financiero_soles,importe_gasto_financiero_dolares,a_cuenta_soles,a_cuenta_dolares,a_cuentaa,impreso,calculo_manual,observacion,cancelado,programado,codigo_moneda," & _
                               "moneda,idproyecto,forma_pago,total_a,anulado,codigo_estado,flag_fondo_garantia,anio_contable,mes_contable,codigo_documento_ref,numero_documento_ref,idprovision_ref,a_cobrar,a_pagar,flag_cheque,obs_aprobado,codigo_recepcion,fecha_creacion,usuario_creacion," & _
                               "maquina_creacion,idauditoria,flag_cancelado_detraccion,neto_pagar_soles,neto_pagar_dolares,flag_noigv,isc_soles,isc_dolares,codigo_detraccion,codigo_banco,cuenta_banco,secuencia,cheque,idfinanciamiento) " & _
                               "VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'," & _
                                        "'" & f.Tipo_Persona & "','" & f.IdPersona & "'," & _
                                        "'" & f.Codigo_Documento & "','" & Replace(f.Documento, "'", "''") & "'," & _
                                        "'" & Definiciones.MiFecha(f.Fecha.Date) & "'," & _
                                        "" & IIf(f.Vencimiento = Nothing, "NULL", "'" & Definiciones.MiFecha(f.Vencimiento.Date) & "'") & "," & _
                                        "" & IIf(f.Recepcion = Nothing, "NULL", "'" & Definiciones.MiFecha(f.Recepcion.Date) & "'") & "," & _
                                        "'" & Replace(f.Glosa, "'", "''") & "','" & f.Tipo_Cambio & "','" & f.Tiene_Detraccion & "'," & _
                                        "'" & f.Porcentaje_Detraccion & "','" & f.Detraccion_Soles & "'," & _
                                        "'" & f.Detraccion_Dolares & "','0.0'," & _
                                        "'" & f.Valor_Venta_Soles & "','" & f.Valor_Venta_Dolares & "'," & _
                                        "'" & f.Aplicar_Retencion & "','" & f.Porc_Renta & "'," & _
                                        "'" & f.Imp_Renta_Soles & "','" & f.Imp_Renta_Dolares & "'," & _
                                        "'" & f.Porcentaje_IGV & "','0.0','0.0','" & f.IGV_Soles & "','" & f.IGV_Dolares & "'," & _
                                         "'0.0','0.0'," & _
                                         "'0.0','0.0'," & _
                                         "'" & f.No_Afecto_Soles & "','" & f.No_Afecto_Dolares & "'," & _
                                         "'0.0','0.0','" & f.Porcentaje_Fondo_Garantia & "'," & _
                                         "'" & f.Fondo_Garantia_Soles & "','" & f.Fondo_Garantia_Dolares & "'," & _
                                         "'" & f.Total_Soles & "','" & f.Total_Dolares & "'," & _
                                         "'0.0','0.0'," & _
                                         "'0.0','0.0','0.0','N'," & _
                                         "'" & f.Calculo_Manual & "','','N','N'," & _
                                         "'" & f.Codigo_Moneda & "','" & f.Moneda & "'," & _
                                         "" & IIf(f.IdProyecto = Nothing, "NULL", "'" & f.IdProyecto & "'") & "," & _
                                         "" & IIf(f.Forma_Pago = "", "NULL", "'" & f.Forma_Pago & "'") & "," & _
                                         "'0.0','N','09'," & _
                                         "'" & f.Flag_Fondo_Garantia & "','" & f.Anio_Contable & "','" & f.Mes_Contable & "'," & _
                                         "" & IIf(f.Codigo_Documento_Ref = "", "NULL", "'" & f.Codigo_Documento_Ref & "'") & "," & _
                                         "" & IIf(f.Numero_Documento_Ref = "", "NULL", "'" & Replace(f.Numero_Documento_Ref, "'", "''") & "'") & "," & _
                                         "" & IIf(f.IdProvision_Ref = Nothing, "NULL", "'" & f.IdProvision_Ref & "'") & "," & _
                                         "'N','S','S','" & Replace(f.Obs_Aprobado, "'", "''") & "'," & _
                                         "" & IIf(f.Codigo_Recepcion = Nothing, "NULL", "'" & f.Codigo_Recepcion & "'") & "," & _
                                         "'" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," & _
                                        "'" & Definiciones.Maquina & "'," & _
                                        "'" & f.IdAuditoria & "','N'," & _
                                         "'" & f.Neto_Pagar_Soles & "','" & f.Neto_Pagar_Dolares & "','" & f.Flag_NoIGV & "'," & _
                                        "'" & f.ISC_Soles & "','" & f.ISC_Dolares & "'," & _
                                        "" & IIf(f.Codigo_Detraccion = "", "NULL", "'" & f.Codigo_Detraccion & "'") & "," & _
                                        "" & IIf(f.Codigo_Banco = "", "NULL", "'" & f.Codigo_Banco & "'") & "," & _
                                        "" & IIf(f.Cuenta_Banco = "", "NULL", "'" & f.Cuenta_Banco & "'") & "," & _
                                        "" & IIf(Chequera = False, "NULL", "'" & f.Secuencia & "'") & "," & _
                                        "" & IIf(Cheque = Nothing, "NULL", "'" & Cheque & "'") & "," & _
                                        "" & IIf(IdFinanciamiento = Nothing, "NULL", "'" & IdFinanciamiento & "'") & ") ")

                            dbCommand = cnx.GetSqlStringCommand(Consulta)
                            dbCommand.CommandTimeout = 100000000
                            ' The header counts as written only if the INSERT reports at least one
                            ' affected row.
                            Resultado = cnx.ExecuteNonQuery(dbCommand, transaction) >= 1
                            If Resultado Then
                                ' The header command is disposed here, and the variable is reused
                                ' for the identity query.
                                dbCommand.Dispose()

                                Consulta = ""
                                ' @@IDENTITY is read on the same connection and transaction as the
                                ' INSERT, so it gives the identity generated in that session.
                                Consulta = "SELECT @@IDENTITY"
                                dbCommand = cnx.GetSqlStringCommand(Consulta)
                                dbCommand.CommandTimeout = 100000000
                                NumeroDetalle = CInt(cnx.ExecuteScalar(dbCommand, transaction))

                                ConsultaDetalle = ""
                                ' The counter restarts for each header, so it holds only the
                                ' number of detail statements queued for this document.
                                NumeroFila = 0
                                For Each it In f.Detalles

                                    NumeroFila += 1

                                    ' One INSERT per detail line is appended, and all of them run
                                    ' as one batch below. Several values are fixed:
                                    ' porcentaje_descuento, descuento, flete, detalle_impuesto and
                                    ' detalle_total are 0. afecto_sencico, inafecto_igv and
                                    ' es_descuento are 'N'. Empty centro_costo, partida, cuenta,
                                    ' codigo_documento, documento and bank references, and zero
                                    ' codigo_concepto or idanexo, are stored as NULL.
                                    ' Listar_Todos_Detalles turns these back into '' and 0. Only
                                    ' glosa, cuenta and documento have their quotes doubled.
                                    ConsultaDetalle = (ConsultaDetalle & ("" & _
                                    "INSERT INTO detalle_provision (" & _
                                    "idprovision,secuencia," & _
                                    "dh,glosa," & _
                                    "porcentaje_descuento,cantidad," & _
                                    "pu_soles,pu_dolares," & _
                                    "importe_soles,importe_dolares," & _
                                    "no_afecto_soles,no_afecto_dolares," & _
                                    "descuento_soles,descuento_dolares,flete_soles,flete_dolares," & _
                                    "afecto_sencico,inafecto_igv,es_descuento," & _
                                  "centro_costo," & _
                                  "fecha_creacion,usuario_creacion,maquina_creacion," & _
                                    "tipo_calculo,detalle_impuesto,detalle_total," & _
                                    "partida," & _
                                    "codigo_concepto," & _
                                    "cuenta," & _
                                    "codigo_documento," & _
                                    "documento," & _
                                    "codigo_banco_ref," & _
                                    "cuenta_banco_ref," & _
                                    "transferencia,adelanto," & _
                                    "analitico_contable,tipo_persona,idpersona," & _
                                    "ice_soles,ice_dolares," & _
                                    "idanexo," & _
                                    "redondeo_soles,redondeo_dolares) " & _
                                    "VALUES ('" & NumeroDetalle & "','" & it.Secuencia & "'," & _
                                        "'" & it.DH & "','" & Replace(it.Glosa, "'", "''") & "'," & _
                                        "'0.0','" & it.Cantidad & "'," & _
                                        "'" & it.PU_Soles & "','" & it.PU_Dolares & "'," & _
                                        "'" & it.Importe_Soles & "','" & it.Importe_Dolares & "'," & _
                                        "'" & it.No_Afecto_Soles & "','" & it.No_Afecto_Dolares & "'," & _
                                        "'0.0','0.0','0.0','0.0'," & _
                                        "'N','N','N'," & _
                                       "" & IIf(it.Centro_Costo = "", "NULL", "'" & it.Centro_Costo & "'") & "," & _
                                       "'" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," & _
                                       "'" & Definiciones.Maquina & "'," & _
                                       "'" & it.Tipo_Calculo & "','0.0','0.0'," & _
                                       "" & IIf(it.Partida = "", "NULL", "'" & it.Partida & "'") & "," & _
                                        "" & IIf(it.Codigo_Concepto = Nothing, "NULL", "'" & it.Codigo_Concepto & "'") & "," & _
                                        "" & IIf(it.Cuenta = "", "NULL", "'" & Replace(it.Cuenta, "'", "''") & "'") & "," & _
                                        "" & IIf(it.Codigo_Documento = "", "NULL", "'" & it.Codigo_Documento & "'") & "," & _
                                        "" & IIf(it.Documento = "", "NULL", "'" & Replace(it.Documento, "'", "''") & "'") & "," & _
                                         "" & IIf(it.Codigo_Banco_Ref = "", "NULL", "'" & it.Codigo_Banco_Ref & "'") & "," & _
                                        "" & IIf(it.Cuenta_Banco_Ref = "", "NULL", "'" & it.Cuenta_Banco_Ref & "'") & "," & _
                                        "'" & it.Transferencia & "','" & it.Adelanto & "'," & _
                                       "'" & it.Analitico_Contable & "','" & it.Tipo_Persona & "','" & it.IdPersona & "'," & _
                                       "'" & it.ICE_Soles & "','" & it.ICE_Dolares & "'," & _
                                       "" & IIf(it.IdAnexo = Nothing, "NULL", "'" & it.IdAnexo & "'") & "," & _
                                       "'" & it.Redondeo_Soles & "','" & it.Redondeo_Dolares & "'); "))
                                Next

                                dbCommand2 = cnx.GetSqlStringCommand(ConsultaDetalle)
                                dbCommand2.CommandTimeout = 100000000
                                ' ExecuteNonQuery returns the total rows affected by the whole
                                ' batch, not a count for each statement.
                                Registros = cnx.ExecuteNonQuery(dbCommand2, transaction)
                                ' Resultado is inverted here, so True means a mismatch. For
                                ' example, 3 detail lines that affect 3 rows give False and the
                                ' loop goes on, while 2 affected rows give True. The check needs
                                ' exact equality, unlike the at-least test in Programa.
                                Resultado = Not (Registros = NumeroFila)
                                If Resultado Then
                                    ' Returns without rolling back. Headers and details already
                                    ' inserted stay pending in the caller's transaction until the
                                    ' caller rolls back.
                                    Return False
                                End If
                            End If
                        Else
                            ' The audit movement could not be written, so the method stops before
                            ' inserting this header.
                            Return False
                        End If
                    Else
                        ' No positive audit id could be obtained for this header.
                        Return False
                    End If
                Next
            End If
            ' Reached after every entity in the list has gone through the loop, or when the list
            ' is Nothing.
            Return True
        Catch ex As Exception
            ' Only the message is passed on. Any rollback is left to the owner of the transaction.
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
