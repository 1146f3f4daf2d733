Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports Newtonsoft.Json.Linq
Imports TelviZo.BusinessEntities.Provision_BE

Partial Public Class Provision_DAO

    ''' <summary>
    ''' Rewrites a provision in one transaction. It registers an audit movement, updates or creates
    ''' its voucher, updates the cabecera_provision row, then deletes the provision's child rows and
    ''' inserts them again from BE. It returns True only when every step reports the expected row
    ''' count and the transaction commits. A count mismatch rolls back and returns False, and an
    ''' exception rolls back and is rethrown as a new Exception that carries only the message.
    ''' BE.IdAuditoria and BE.IdVoucher are written back into BE even when the call ends in a
    ''' rollback.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Provision_BE, ByVal Be_Vou As BusinessEntities.Voucher_BE) As Boolean
        ' The Enterprise Library database is built over the connection string in General.Conexion.
        ' It only creates and runs commands here; the connection and transaction are opened
        ' explicitly below so that every statement shares them.
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        ' There is one command per batch: dbcmd1 for the header update and the deletes, dbcmd2 for
        ' details, dbcmd3 for SRI IVA lines, dbcmd4 for references, dbcmd5 for withholdings and
        ' dbcmd6 for the SRI header row.
        Dim dbcmd1, dbcmd2, dbcmd3, dbcmd4, dbcmd5, dbcmd6 As DbCommand
        ' These strings hold the SQL text of each batch. The child strings gather one INSERT per
        ' item, so each whole list is sent in a single round trip.
        Dim headerCommandString, detailInsertCommandString, sriBEInsertCommandString, sriIvaInsertCommandString, sriReferenciaInsertCommandString, sriRetencionInsertCommandString As String
        ' The Filas_ counters hold how many INSERT statements were placed in each batch. The
        ' _Ingresados counterparts hold what ExecuteNonQuery reported, and each pair must match
        ' before the next batch runs.
        Dim Filas_detalle, Filas_IVA, Filas_Referencia, Filas_Retencion As Integer
        Dim Filas_detalle_Ingresados, Filas_IVA_Ingresados, Filas_Referencia_Ingresados, Filas_Retencion_Ingresados As Integer
        Filas_detalle = 0 ' Controlar la cantidad de filas que debera tener la tabla detalle 
        Filas_IVA = 0
        Filas_Referencia = 0
        Filas_Retencion = 0

        ' The outer Try catches failures outside the transaction, such as opening the connection,
        ' and rethrows them keeping only the message.
        Try
            ' The Using block closes the connection on every exit path, including the Return
            ' statements and thrown exceptions.
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()
                ' This single transaction is passed to Auditoria_DAO, Voucher_DAO and every
                ' command. The audit entry, voucher, header and child rows are therefore committed
                ' or rolled back together.
                Dim transaction As DbTransaction = connection.BeginTransaction
                Try
                    '******************************** Actualizamos la Cabecera **********************************************
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_PROVISION", transaction)
                    ' A provision with IdAuditoria 0 first gets an audit record from
                    ' Auditoria_DAO.Nuevo inside the same transaction. If the id is still 0 or
                    ' negative, nothing else runs and the method falls through to rollback and
                    ' False.
                    If BE.IdAuditoria > 0 Then
                        ' Logs movement type 2 for this audit id, with the provision's Glosa as
                        ' its text. A False result skips all later work.
                        Dim movimientoRegistrado As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Glosa, transaction)
                        If movimientoRegistrado Then
                            ' A positive IdVoucher means the voucher already exists and is
                            ' updated; otherwise a new one is created. In both branches the
                            ' returned id replaces BE.IdVoucher.
                            If BE.IdVoucher > 0 Then
                                BE.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, transaction)
                            Else
                                ' Voucher_DAO.Nuevo receives the provision id and fixed zero,
                                ' empty-string and False arguments. The transaction is passed
                                ' last, so the new voucher belongs to the same unit of work.
                                BE.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, BE.IdProvision, 0, "", "", 0, 0, 0, 0, 0, 0, 0, False, transaction)
                            End If

                            ' Continues when the voucher call returned a positive id. It also
                            ' continues when the call returned 0 and no voucher object was
                            ' supplied, so a provision without a voucher is still saved with
                            ' idvoucher NULL. A 0 result while Be_Vou is present counts as
                            ' failure.
                            If BE.IdVoucher > 0 Or (BE.IdVoucher = 0 And IsNothing(Be_Vou)) Then

                                ' Builds the UPDATE as one literal string. Only Documento, Glosa
                                ' and Numero_Documento_Ref have their single quotes doubled. A
                                ' Vencimiento or Recepcion equal to #12:00:00 AM#, the default
                                ' Date value, is stored as NULL. A zero id or empty string becomes
                                ' NULL for idproyecto, forma_pago, idvoucher, codigo_detraccion,
                                ' the reference fields and idprovision_ref. Other values are
                                ' quoted in their default string form. The statement also stamps
                                ' the update date, the user from AppSettings "usuario_id" and the
                                ' machine, and stores the audit and voucher ids obtained above.
                                headerCommandString = "UPDATE cabecera_provision SET " _
                                                              & "tipo_persona='" & BE.Tipo_Persona & "'," _
                                                              & "idpersona='" & BE.IdPersona & "'," _
                                                              & "codigo_documento='" & BE.Codigo_Documento & "'," _
                                                              & "documento='" & Replace(BE.Documento, "'", "''") & "'," _
                                                              & "fecha='" & Definiciones.MiFecha(BE.Fecha.Date) & "'," _
                                                              & "vencimiento=" & IIf(BE.Vencimiento = #12:00:00 AM#, "NULL", "'" & Definiciones.MiFecha(BE.Vencimiento.Date) & "'") & "," _
                                                              & "recepcion=" & IIf(BE.Recepcion = #12:00:00 AM#, "NULL", "'" & Definiciones.MiFecha(BE.Recepcion.Date) & "'") & "," _
                                                              & "glosa='" & Replace(BE.Glosa, "'", "''") & "'," _
                                                              & "tipo_cambio='" & BE.Tipo_Cambio & "'," _
                                                              & "calculo_manual='" & BE.Calculo_Manual & "'," _
                                                              & "tiene_detraccion='" & BE.Tiene_Detraccion & "'," _
                                                              & "porcentaje_detraccion='" & BE.Porcentaje_Detraccion & "'," _
                                                              & "detraccion_soles='" & BE.Detraccion_Soles & "'," _
                                                              & "detraccion_dolares='" & BE.Detraccion_Dolares & "'," _
                                                              & "valor_venta_soles='" & BE.Valor_Venta_Soles & "'," _
                                                              & "valor_venta_dolares='" & BE.Valor_Venta_Dolares & "'," _
                                                              & "igv_soles='" & BE.IGV_Soles & "'," _
                                                              & "igv_dolares='" & BE.IGV_Dolares & "'," _
                                                              & "no_afecto_soles='" & BE.No_Afecto_Soles & "'," _
                                                              & "no_afecto_dolares='" & BE.No_Afecto_Dolares & "'," _
                                                              & "flag_fondo_garantia='" & BE.Flag_Fondo_Garantia & "'," _
                                                              & "porcentaje_fondo_garantia='" & BE.Porcentaje_Fondo_Garantia & "'," _
                                                              & "fondo_garantia_soles='" & BE.Fondo_Garantia_Soles & "'," _
                                                              & "fondo_garantia_dolares='" & BE.Fondo_Garantia_Dolares & "'," _
                                                              & "total_soles='" & BE.Total_Soles & "'," _
                                                              & "total_dolares='" & BE.Total_Dolares & "'," _
                                                              & "codigo_moneda='" & BE.Codigo_Moneda & "'," _
                                                              & "moneda='" & BE.Moneda & "'," _
                                                              & "idproyecto=" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," _
                                                              & "forma_pago=" & IIf(BE.Forma_Pago = "", "NULL", "'" & BE.Forma_Pago & "'") & "," _
                                                              & "aplicar_retencion='" & BE.Aplicar_Retencion & "'," _
                                                              & "porc_renta='" & BE.Porc_Renta & "'," _
                                                              & "imp_renta_soles='" & BE.Imp_Renta_Soles & "'," _
                                                              & "imp_renta_dolares='" & BE.Imp_Renta_Dolares & "'," _
                                                              & "fecha_actualizacion='" & Definiciones.MiFecha(Now) & "'," _
                                                              & "usuario_actualizacion='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," _
                                                              & "maquina_actualizacion='" & Definiciones.Maquina & "'," _
                                                              & "neto_pagar_soles='" & BE.Neto_Pagar_Soles & "'," _
                                                              & "neto_pagar_dolares='" & BE.Neto_Pagar_Dolares & "'," _
                                                              & "flag_noigv='" & BE.Flag_NoIGV & "'," _
                                                              & "idauditoria='" & BE.IdAuditoria & "'," _
                                                              & "idvoucher=" & IIf(BE.IdVoucher = 0, "NULL", "'" & BE.IdVoucher & "'") & "," _
                                                              & "isc_soles='" & BE.ISC_Soles & "'," _
                                                              & "isc_dolares='" & BE.ISC_Dolares & "'," _
                                                              & "codigo_detraccion=" & IIf(BE.Codigo_Detraccion = "", "NULL", "'" & BE.Codigo_Detraccion & "'") & "," _
                                                              & "codigo_documento_ref=" & IIf(BE.Codigo_Documento_Ref = "", "NULL", "'" & BE.Codigo_Documento_Ref & "'") & "," _
                                                              & "numero_documento_ref=" & IIf(BE.Numero_Documento_Ref = "", "NULL", "'" & Replace(BE.Numero_Documento_Ref, "'", "''") & "'") & "," _
                                                              & "idprovision_ref=" & IIf(BE.IdProvision_Ref = 0, "NULL", "'" & BE.IdProvision_Ref & "'") & " " _
                                                              & "WHERE idprovision='" & BE.IdProvision & "'"
                                ' The header command runs as plain SQL text inside the transaction
                                ' opened above.
                                dbcmd1 = db.GetSqlStringCommand(headerCommandString)
                                ' CommandTimeout is in seconds, so this value leaves the statement
                                ' effectively without a time limit. Every later command uses the
                                ' same value.
                                dbcmd1.CommandTimeout = 100000000

                                ' At least one affected row means a cabecera_provision row with
                                ' this idprovision exists. Zero rows skips the rest and ends in
                                ' rollback and False.
                                If db.ExecuteNonQuery(dbcmd1, transaction) >= 1 Then
                                    '******************************** Eliminamos todos los detalles **********************************************
                                    headerCommandString = ""
                                    ' The header command is disposed before dbcmd1 is reassigned
                                    ' to the delete batch.
                                    dbcmd1.Dispose()
                                    ' Child rows are replaced, not merged: everything stored for
                                    ' this provision is deleted and reinserted from BE. The delete
                                    ' count is ignored because a provision with no children
                                    ' legitimately deletes zero rows.
                                    headerCommandString = "DELETE FROM detalle_provision WHERE idprovision='" & BE.IdProvision & "'; "
                                    ' The four SRI tables are cleared only under the Localizacion
                                    ' credential. The SRI inserts below, however, are built
                                    ' whenever the corresponding lists are present.
                                    If General.CredencialSistema = General.eCredencial.Localizacion Then
                                        headerCommandString = headerCommandString & "DELETE FROM cabecera_provision_sri WHERE idprovision='" & BE.IdProvision & "'; " _
                                                                            & "DELETE FROM cabecera_provision_sri_iva WHERE idprovision='" & BE.IdProvision & "'; " _
                                                                            & "DELETE FROM cabecera_provision_sri_referencia WHERE idprovision='" & BE.IdProvision & "'; " _
                                                                            & "DELETE FROM cabecera_provision_sri_retenciones WHERE idprovision='" & BE.IdProvision & "'; "
                                    End If
                                    ' The delete batch runs inside the transaction, so the deleted
                                    ' rows come back on rollback if a later insert check fails.
                                    dbcmd1 = db.GetSqlStringCommand(headerCommandString)
                                    dbcmd1.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(dbcmd1, transaction)
                                    '******************************** Grabamos las SRIes ***************************************************
                                    sriBEInsertCommandString = ""
                                    ' Each batch string starts empty. A string still empty later
                                    ' means that batch is skipped and its expected count stays 0.
                                    sriIvaInsertCommandString = ""
                                    sriReferenciaInsertCommandString = ""
                                    sriRetencionInsertCommandString = ""
                                    detailInsertCommandString = ""
                                    ' A Nothing SRI list is skipped, leaving its string empty.
                                    If Not IsNothing(BE.Sris) Then
                                        ' Each pass assigns rather than appends, so the string
                                        ' holds only the INSERT for the last element of BE.Sris.
                                        ' This matches the later check that the SRI header insert
                                        ' affects exactly one row.
                                        For Each SriBE In BE.Sris

                                            sriBEInsertCommandString = "INSERT INTO cabecera_provision_sri (" _
                                                              & "idprovision," _
                                                              & "total_no_afecto," _
                                                              & "total_iva_cero," _
                                                              & "total_iva," _
                                                              & "porc_iva," _
                                                              & "total_afecto," _
                                                              & "total_ice," _
                                                              & "codigo_sustento," _
                                                              & "establecimiento," _
                                                              & "punto_emision," _
                                                              & "numero," _
                                                              & "autorizacion) " _
                                                              & "VALUES ('" _
                                                              & BE.IdProvision & "','" _
                                                              & SriBE.Total_No_Afecto & "','" _
                                                              & SriBE.Total_IVA_Cero & "','" _
                                                              & SriBE.Total_IVA & "','" _
                                                              & SriBE.Porc_IVA & "','" _
                                                              & SriBE.Total_Afecto & "','" _
                                                              & SriBE.Total_ICE & "','" _
                                                              & SriBE.Codigo_Sustento & "','" _
                                                              & SriBE.Establecimiento & "','" _
                                                              & SriBE.Punto_Emision & "','" _
                                                              & SriBE.Numero & "','" _
                                                              & SriBE.Autorizacion & "') "
                                        Next
                                    End If
                                    ' A Nothing IVA list leaves Filas_IVA at 0. Unlike the SRI
                                    ' header, each statement here is appended to the batch.
                                    If Not IsNothing(BE.SriIvas) Then
                                        For Each SriIvaLinea In BE.SriIvas
                                            ' Counts each IVA line as one expected row, and
                                            ' statements are joined with a space so the list runs
                                            ' as one batch. For three lines, Filas_IVA ends at 3
                                            ' and the batch must report 3 affected rows.
                                            Filas_IVA = Filas_IVA + 1
                                            sriIvaInsertCommandString = sriIvaInsertCommandString & "INSERT INTO cabecera_provision_sri_iva (" _
                                                              & "idprovision," _
                                                              & "parametro," _
                                                              & "base_imponible," _
                                                              & "porcentaje," _
                                                              & "total," _
                                                              & "secuencia) " _
                                                              & "VALUES ('" _
                                                              & BE.IdProvision & "','" _
                                                              & SriIvaLinea.Parametro & "','" _
                                                              & SriIvaLinea.Base_Imponible & "','" _
                                                              & SriIvaLinea.Porcentaje & "','" _
                                                              & SriIvaLinea.Total & "','" _
                                                              & SriIvaLinea.Secuencia & "') "
                                        Next
                                    End If

                                    ' A Nothing reference list leaves Filas_Referencia at 0 and
                                    ' the batch empty.
                                    If Not IsNothing(BE.SriReferencias) Then
                                        For Each Item In BE.SriReferencias
                                            ' References without a Codigo_Documento are neither
                                            ' inserted nor counted, so Filas_Referencia reflects
                                            ' only rows actually placed in the batch.
                                            If Item.Codigo_Documento <> "" Then
                                                Filas_Referencia = Filas_Referencia + 1
                                                ' idprovision_ref of 0 is written as NULL, and each
                                                ' statement ends with a semicolon.
                                                sriReferenciaInsertCommandString = sriReferenciaInsertCommandString & "INSERT INTO cabecera_provision_sri_referencia (" _
                                                                  & "idprovision," _
                                                                  & "codigo_documento," _
                                                                  & "establecimiento," _
                                                                  & "punto_emision," _
                                                                  & "numero," _
                                                                  & "autorizacion," _
                                                                  & "idprovision_ref) " _
                                                                  & "VALUES ('" _
                                                                  & BE.IdProvision & "','" _
                                                                  & Item.Codigo_Documento & "'," _
                                                                  & "'" & Item.Establecimiento & "','" _
                                                                  & Item.Punto_Emision & "'," _
                                                                  & "'" & Item.Numero & "','" _
                                                                  & Item.Autorizacion & "'," _
                                                                  & "" & IIf(Item.IdProvision_Ref = 0, "NULL", "'" & Item.IdProvision_Ref & "'") & "); "

                                            End If

                                        Next

                                    End If
                                    ' A Nothing withholding list leaves Filas_Retencion at 0, so
                                    ' the final check passes with no batch run.
                                    If Not IsNothing(BE.SriRetenciones) Then

                                        For Each Item In BE.SriRetenciones
                                            ' Every withholding is counted and inserted.
                                            ' Fecha_Emision is cut to its date and formatted
                                            ' through Definiciones.MiFecha, like the header dates.
                                            Filas_Retencion = Filas_Retencion + 1
                                            sriRetencionInsertCommandString = sriRetencionInsertCommandString & "INSERT INTO cabecera_provision_sri_retenciones (" _
                                                              & "idprovision," _
                                                              & "codigo_concepto_retencion," _
                                                              & "establecimiento," _
                                                              & "punto_emision," _
                                                              & "numero," _
                                                              & "autorizacion," _
                                                              & "base_imponible," _
                                                              & "porcentaje," _
                                                              & "total," _
                                                              & "fecha_emision," _
                                                              & "secuencia) " _
                                                              & "VALUES ('" _
                                                              & BE.IdProvision & "','" _
                                                              & Item.Codigo_Concepto_Retencion & "','" _
                                                              & Item.Establecimiento & "','" _
                                                              & Item.Punto_Emision & "','" _
                                                              & Item.Numero & "','" _
                                                              & Item.Autorizacion & "','" _
                                                              & Item.Base_Imponible & "','" _
                                                              & Item.Porcentaje & "','" _
                                                              & Item.Total & "','" _
                                                              & Definiciones.MiFecha(Item.Fecha_Emision.Date) & "','" _
                                                              & Item.Secuencia & "'); "
                                        Next

                                    End If
                                    '******************************** Grabamos los detalles **********************************************
                                    For Each Detail In BE.Detalles
                                        ' BE.Detalles is iterated without the Nothing check the
                                        ' SRI lists get. A Nothing list throws here, and the Catch
                                        ' below rolls back.
                                        Filas_detalle = Filas_detalle + 1
                                        ' The discount, freight, detalle_impuesto and
                                        ' detalle_total columns are written as 0.0, and the three
                                        ' flag columns as 'N', whatever BE holds. Creation date,
                                        ' user and machine take the current values. Empty strings
                                        ' and zero ids become NULL, and Glosa and Documento have
                                        ' their quotes doubled.
                                        detailInsertCommandString = detailInsertCommandString & "INSERT INTO detalle_provision (" _
                                                                    & "idprovision,secuencia," _
                                                                    & "dh,glosa," _
                                                                    & "porcentaje_descuento,cantidad," _
                                                                    & "pu_soles,pu_dolares," _
                                                                    & "importe_soles,importe_dolares," _
                                                                    & "no_afecto_soles,no_afecto_dolares," _
                                                                    & "descuento_soles,descuento_dolares,flete_soles,flete_dolares," _
                                                                    & "afecto_sencico,inafecto_igv,es_descuento," _
                                                                    & "centro_costo," _
                                                                    & "fecha_creacion,usuario_creacion,maquina_creacion," _
                                                                    & "tipo_calculo,detalle_impuesto,detalle_total," _
                                                                    & "partida," _
                                                                    & "codigo_concepto," _
                                                                    & "cuenta," _
                                                                    & "codigo_documento," _
                                                                    & "documento," _
                                                                    & "codigo_banco_ref," _
                                                                    & "cuenta_banco_ref," _
                                                                    & "transferencia,adelanto," _
                                                                    & "analitico_contable,tipo_persona,idpersona," _
                                                                    & "ice_soles,ice_dolares," _
                                                                    & "idanexo," _
                                                                    & "redondeo_soles,redondeo_dolares) " _
                                                                    & "VALUES ('" _
                                                                    & BE.IdProvision & "','" _
                                                                    & Detail.Secuencia & "'," _
                                                                    & "'" & Detail.DH & "','" _
                                                                    & Replace(Detail.Glosa, "'", "''") & "'," _
                                                                    & "'0.0','" _
                                                                    & Detail.Cantidad & "'," _
                                                                    & "'" & Detail.PU_Soles & "','" _
                                                                    & Detail.PU_Dolares & "'," _
                                                                    & "'" & Detail.Importe_Soles & "','" _
                                                                    & Detail.Importe_Dolares & "'," _
                                                                    & "'" & Detail.No_Afecto_Soles & "','" _
                                                                    & Detail.No_Afecto_Dolares & "'," _
                                                                    & "'0.0','0.0','0.0','0.0'," _
                                                                    & "'N','N','N'," _
                                                                    & "" & IIf(Detail.Centro_Costo = "", "NULL", "'" & Detail.Centro_Costo & "'") & "," _
                                                                    & "'" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina & "'," _
                                                                    & "'" & Detail.Tipo_Calculo & "','0.0','0.0'," _
                                                                    & "" & IIf(Detail.Partida = "", "NULL", "'" & Detail.Partida & "'") & "," _
                                                                    & "" & IIf(Detail.Codigo_Concepto = 0, "NULL", "'" & Detail.Codigo_Concepto & "'") & "," _
                                                                    & "" & IIf(Detail.Cuenta = "", "NULL", "'" & Detail.Cuenta & "'") & "," _
                                                                    & "" & IIf(Detail.Codigo_Documento = "", "NULL", "'" & Detail.Codigo_Documento & "'") & "," _
                                                                    & "" & IIf(Detail.Documento = "", "NULL", "'" & Replace(Detail.Documento, "'", "''") & "'") & "," _
                                                                    & "" & IIf(Detail.Codigo_Banco_Ref = "", "NULL", "'" & Detail.Codigo_Banco_Ref & "'") & "," _
                                                                    & "" & IIf(Detail.Cuenta_Banco_Ref = "", "NULL", "'" & Detail.Cuenta_Banco_Ref & "'") & "," _
                                                                    & "'" & Detail.Transferencia & "','" & Detail.Adelanto & "'," _
                                                                    & "'" & Detail.Analitico_Contable & "','" & Detail.Tipo_Persona & "','" & Detail.IdPersona & "'," _
                                                                    & "'" & Detail.ICE_Soles & "','" & Detail.ICE_Dolares & "'," _
                                                                    & "" & IIf(Detail.IdAnexo = 0, "NULL", "'" & Detail.IdAnexo & "'") & "," _
                                                                    & "'" & Detail.Redondeo_Soles & "','" & Detail.Redondeo_Dolares & "'); "
                                    Next
                                    ' All details go to the database in a single batch.
                                    ' ExecuteNonQuery returns the total rows affected by its
                                    ' statements.
                                    dbcmd2 = db.GetSqlStringCommand(detailInsertCommandString)
                                    dbcmd2.CommandTimeout = 100000000

                                    ' The batch must report exactly one row per detail: with five
                                    ' details, any result other than 5 leads to rollback. With no
                                    ' details the command text stays empty, which raises an
                                    ' exception and takes the rollback path.
                                    If db.ExecuteNonQuery(dbcmd2, transaction) = Filas_detalle Then
                                        ' Filas_detalle_Ingresados is reused to hold the SRI
                                        ' header result. Presetting it to 1 lets the check below
                                        ' pass when no SRI header was supplied.
                                        Filas_detalle_Ingresados = 1
                                        ' The SRI header insert runs only after the detail batch
                                        ' has matched its count.
                                        If sriBEInsertCommandString <> "" Then
                                            dbcmd6 = db.GetSqlStringCommand(sriBEInsertCommandString)
                                            dbcmd6.CommandTimeout = 100000000
                                            ' When an SRI header is present, the insert must
                                            ' report exactly one affected row.
                                            Filas_detalle_Ingresados = db.ExecuteNonQuery(dbcmd6, transaction)
                                        End If
                                        ' Any value other than 1 here skips the remaining batches
                                        ' and ends in rollback.
                                        If Filas_detalle_Ingresados = 1 Then
                                            ' Presetting to 0 makes a skipped IVA batch match
                                            ' Filas_IVA, which is also 0 in that case. References
                                            ' and withholdings repeat the same pattern.
                                            Filas_IVA_Ingresados = 0
                                            If sriIvaInsertCommandString <> "" Then
                                                dbcmd3 = db.GetSqlStringCommand(sriIvaInsertCommandString)
                                                dbcmd3.CommandTimeout = 100000000
                                                Filas_IVA_Ingresados = db.ExecuteNonQuery(dbcmd3, transaction)
                                            End If
                                            ' Expected and reported counts must agree; for
                                            ' example, 2 IVA lines require the batch to report 2.
                                            If Filas_IVA_Ingresados = Filas_IVA Then
                                                Filas_Referencia_Ingresados = 0
                                                If sriReferenciaInsertCommandString <> "" Then
                                                    dbcmd4 = db.GetSqlStringCommand(sriReferenciaInsertCommandString)
                                                    dbcmd4.CommandTimeout = 100000000
                                                    Filas_Referencia_Ingresados = db.ExecuteNonQuery(dbcmd4, transaction)
                                                End If
                                                ' Only references that carried a Codigo_Documento
                                                ' are expected here, so skipped entries do not cause
                                                ' a mismatch.
                                                If Filas_Referencia_Ingresados = Filas_Referencia Then
                                                    Filas_Retencion_Ingresados = 0
                                                    If sriRetencionInsertCommandString <> "" Then
                                                        dbcmd5 = db.GetSqlStringCommand(sriRetencionInsertCommandString)
                                                        dbcmd5.CommandTimeout = 100000000
                                                        Filas_Retencion_Ingresados = db.ExecuteNonQuery(dbcmd5, transaction)
                                                    End If
                                                    ' This is the last check. If the withholding count
                                                    ' also matches, every batch has been verified.
                                                    If Filas_Retencion_Ingresados = Filas_Retencion Then

                                                        ' This is the only commit in the method; every other
                                                        ' path rolls back.
                                                        transaction.Commit()
                                                        Return True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Reached when any nested check fails: no audit id, the movement not
                    ' registered, the voucher not saved, no header row updated, or a row-count
                    ' mismatch.
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolls back before rethrowing. The new Exception keeps only the message, so
                    ' callers do not receive the original exception type or stack trace.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch e As Exception
            ' Catches the exception rethrown above as well as connection failures, and wraps the
            ' message once more.
            Throw New Exception(e.Message)
        End Try
    End Function

End Class
