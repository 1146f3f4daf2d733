Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration

Partial Public Class Movimiento_Cuenta_Banco_DAO

    ''' <summary>
    ''' Inserts a new bank movement and its detail lines in the caller's transaction. The movement
    ''' is numbered as the highest existing one for the company, bank and account plus one. Returns
    ''' that number, or rolls back the caller's transaction and returns 0 when a row count differs;
    ''' an exception also triggers a rollback. Because the transaction is finished in both cases,
    ''' the caller must not commit or roll it back again.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Movimiento_Cuenta_Banco_BE, ByVal transaction As Data.Common.DbTransaction) As Integer
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim nro As Integer = 0
        Dim c, c3 As Common.DbCommand
        ' Counts the detail lines queued, to compare with the rows the batch reports.
        Dim pdetalle As Integer = 0
        ' nro2 stays 0 in this method, so idvoucher is always written as NULL.
        Dim nro2 As Integer = 0
        Try
            Using cn = db.CreateConnection

                cn.Open()
                Try
                    ' Every movement is created with idauditoria 0, overwriting whatever the
                    ' caller set in BE.
                    BE.IdAuditoria = 0

                    'obtenemos nro
                    Dim cad As String = "SELECT TOP 1 movimiento FROM movimiento_cuenta_banco   with (nolock) WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' AND codigo_banco='" & EscaparSql(BE.Codigo_Banco) & "' AND cuenta_banco='" & EscaparSql(BE.Cuenta_Banco) & "'ORDER BY movimiento DESC"
                    ' The query reads with NOLOCK through the caller's transaction. TOP 1 with
                    ' descending order returns the current highest number.
                    c = db.GetSqlStringCommand(cad)
                    c.CommandTimeout = 100000000
                    Using dr As Data.Common.DbDataReader = db.ExecuteReader(c, transaction)
                        If dr.HasRows Then
                            Do While dr.Read

                                ' For example, a highest movimiento of 7 gives 8. The loop runs at
                                ' most once because of TOP 1.
                                nro = dr("movimiento") + 1
                            Loop
                        Else
                            ' An account with no movements starts at 1.
                            nro = 1
                        End If
                        dr.Close()
                    End Using
                    c.Dispose()
                    'insert

                    cad = ""

                    ' flag_conciliado and flag_contabilizado are fixed to 'N'. Here flag_inicial
                    ' and automatico come from BE, whereas the cheque overload fixes them.
                    cad &= "INSERT INTO movimiento_cuenta_banco (idempresa,codigo_banco,cuenta_banco,movimiento,fecha,ingreso_egreso,descripcion,tipo_cambio,importe,codigo_concepto_movimiento,codigo_documento,documento,flag_conciliado,flag_contabilizado,flag_inicial,automatico,codigo_moneda,tipo_persona,idpersona,responsable,fecha_documento_caja,idauditoria,idvoucher,idproyecto,fecha_creacion,usuario_creacion,maquina_creacion,idtransaccion) VALUES ('" & ConfigurationManager.AppSettings("idempresa") & "'," & _
                    "'" & EscaparSql(BE.Codigo_Banco) & "','" & EscaparSql(BE.Cuenta_Banco) & "'," & _
                        "'" & nro & "','"

                    ' A zero Codigo_Concepto_Movimiento, Tipo_Persona, IdPersona or IdProyecto
                    ' becomes NULL, as does an empty Codigo_Documento or Documento. idtransaccion
                    ' is written without quotes when non-zero. The creation stamp uses the current
                    ' time, the configured user and the machine.
                    cad &= Definiciones.MiFecha(BE.Fecha.Date) & "'," & _
                        "'" & EscaparSql(BE.Ingreso_Egreso) & "','" & EscaparSql(BE.Descripcion) & "'," & _
                        "'" & BE.Tipo_Cambio & "','" & BE.Importe & "'," & _
                        "" & IIf(BE.Codigo_Concepto_Movimiento = 0, "NULL", "'" & BE.Codigo_Concepto_Movimiento & "'") & "," & _
                        "" & IIf(BE.Codigo_Documento = "", "NULL", "'" & EscaparSql(BE.Codigo_Documento) & "'") & "," & _
                        "" & IIf(BE.Documento = "", "NULL", "'" & EscaparSql(BE.Documento) & "'") & "," & _
                        "'N','N','" & EscaparSql(BE.Flag_Inicial) & "'," & _
                        "'" & EscaparSql(BE.Automatico) & "','" & EscaparSql(BE.Codigo_Moneda) & "'," & _
                        "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," & _
                        "" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," & _
                        "'" & EscaparSql(BE.Responsable) & "'," & _
                        "'" & Definiciones.MiFecha(BE.Fecha_Documento_Caja.Date) & "','" & BE.IdAuditoria & "'," & _
                        "" & IIf(nro2 = 0, "NULL", "'" & nro2 & "'") & "," & _
                        "" & IIf(BE.IdProyecto = 0, "NULL", "'" & BE.IdProyecto & "'") & "," & _
                        "'" & Definiciones.MiFecha(Now) & "'," & _
                         "'" & ConfigurationManager.AppSettings("usuario_id") & "'" & _
                        ",'" & Definiciones.Maquina & "'" & _
                        "," & IIf(BE.Idtransaccion = 0, "NULL", BE.Idtransaccion) & "" & _
                    ") "


                    c = db.GetSqlStringCommand(cad)
                    c.CommandTimeout = 100000000
                    ' Details are written only if exactly one header row was inserted; otherwise
                    ' control reaches the rollback below.
                    If db.ExecuteNonQuery(c, transaction) = 1 Then

                        'DETALLE
                        Dim cad2 As String = ""
                        ' Nothing or an empty list leaves cad2 empty, and the header alone is
                        ' kept.
                        If Not IsNothing(BE.Detalles) Then

                            For Each det In BE.Detalles

                                pdetalle += 1
                                ' Every line uses the header's number nro and its own Secuencia.
                                ' Empty text and zero ids become NULL, and dates are stored
                                ' without their time part.
                                cad2 &= "INSERT INTO movimiento_cuenta_banco_detalle (" & _
                                "idempresa,codigo_banco,cuenta_banco," & _
                                "movimiento,secuencia," & _
                                "partida," & _
                                "codigo_concepto," & _
                                "cuenta," & _
                                "tipo_persona," & _
                                "idpersona," & _
                                "glosa,codigo_moneda," & _
                                "codigo_documento," & _
                                "documento," & _
                                "centro_costo," & _
                                "dh,importe," & _
                                "importe_soles,importe_dolares," & _
                                "fecha_emision,fecha_vence," & _
                                "analitico_contable," & _
                                "idanexo) " & _
                                "VALUES (" & _
                                "'" & ConfigurationManager.AppSettings("idempresa") & "'," & _
                                "'" & EscaparSql(BE.Codigo_Banco) & "','" & EscaparSql(BE.Cuenta_Banco) & "'," & _
                                "'" & nro & "','" & det.Secuencia & "'," & _
                                "" & IIf(det.Partida = "", "NULL", "'" & EscaparSql(det.Partida) & "'") & "," & _
                                "" & IIf(det.Codigo_Concepto = 0, "NULL", "'" & det.Codigo_Concepto & "'") & "," & _
                                "" & IIf(det.Cuenta = "", "NULL", "'" & EscaparSql(det.Cuenta) & "'") & "," & _
                                "" & IIf(det.Tipo_Persona = 0, "NULL", "'" & det.Tipo_Persona & "'") & "," & _
                                "" & IIf(det.IdPersona = 0, "NULL", "'" & det.IdPersona & "'") & "," & _
                                "'" & EscaparSql(det.Glosa) & "','" & EscaparSql(det.Codigo_Moneda) & "'," & _
                                "" & IIf(det.Codigo_Documento = "", "NULL", "'" & EscaparSql(det.Codigo_Documento) & "'") & "," & _
                                "" & IIf(det.Documento = "", "NULL", "'" & EscaparSql(det.Documento) & "'") & "," & _
                                "" & IIf(det.Centro_Costo = "", "NULL", "'" & EscaparSql(det.Centro_Costo) & "'") & "," & _
                                "'" & EscaparSql(det.DH) & "','" & det.Importe & "'," & _
                                "'" & det.Importe_Soles & "','" & det.Importe_Dolares & "'," & _
                                "'" & Definiciones.MiFecha(det.Fecha_Emision.Date) & "','" & Definiciones.MiFecha(det.Fecha_Vence.Date) & "'," & _
                                "'" & EscaparSql(det.Analitico_Contable) & "'," & _
                                "" & IIf(det.IdAnexo = 0, "NULL", "'" & det.IdAnexo & "'") & "); "

                            Next


                        End If

                        If cad2 <> "" Then
                            c3 = db.GetSqlStringCommand(cad2)
                            c3.CommandTimeout = 100000000
                            ' The batch returns the sum of rows from all its INSERTs. With 3 lines
                            ' it must return 3, or the method rolls back and returns 0.
                            If db.ExecuteNonQuery(c3, transaction) = pdetalle Then
                                Return nro

                            End If
                        Else

                            Return nro

                        End If
                    End If
                    ' Reached when the header or detail counts did not match.
                    transaction.Rollback()
                    Return 0

                Catch ex As Exception
                    ' Rolls back and rethrows with only the message, and the outer handler wraps
                    ' it again.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)

                End Try
            End Using


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal; for example, it's
    ''' becomes it''s. Any object is converted with CStr first.
    ''' </summary>
    Private Shared Function EscaparSql(ByVal valor As Object) As String
        Return Replace(CStr(valor), "'", "''")
    End Function

    ''' <summary>
    ''' Nuevo for a sale received through the asynchronous queue: the bank movement Mov with its
    ''' lines, the entries of BE.MovimientoCuentaBancoDetalle under the same bank, account and
    ''' movement number. Returns the new movement number, 0 when it was not recorded.
    ''' </summary>
    Public Shared Function Nuevo2(ByVal Mov As DocumentoVentaAsincrono_BE.MovimientoCuentaBancoBE, ByVal BE As DocumentoVentaAsincrono_BE, ByVal transaction As Data.Common.DbTransaction) As Integer
        ' Copies the header fields of Mov into the entity that Nuevo expects.
        Dim Movimiento As New Movimiento_Cuenta_Banco_BE
        Movimiento.Codigo_Banco = Mov.Codigo_Banco
        Movimiento.Cuenta_Banco = Mov.Cuenta_Banco
        Movimiento.Fecha = Mov.Fecha
        Movimiento.Ingreso_Egreso = Mov.Ingreso_Egreso
        Movimiento.Descripcion = Mov.Descripcion
        Movimiento.Tipo_Cambio = Mov.Tipo_Cambio
        Movimiento.Importe = Mov.Importe
        Movimiento.Codigo_Concepto_Movimiento = Mov.Codigo_Concepto_Movimiento
        Movimiento.Codigo_Documento = Mov.Codigo_Documento
        Movimiento.Documento = Mov.Documento
        Movimiento.Flag_Inicial = Mov.Flag_Inicial
        Movimiento.Automatico = Mov.Automatico
        Movimiento.Codigo_Moneda = Mov.Codigo_Moneda
        Movimiento.Tipo_Persona = Mov.Tipo_Persona
        Movimiento.IdPersona = Mov.IdPersona
        Movimiento.Responsable = Mov.Responsable
        Movimiento.Fecha_Documento_Caja = Mov.Fecha_Documento_Caja
        ' Carrying Idtransaccion lets the Elimina overload that takes idtransaccion remove this
        ' movement later.
        Movimiento.Idtransaccion = Mov.Idtransaccion
        ' A fresh list, so a sale with no matching lines still yields a header-only movement.
        Movimiento.Detalles = New List(Of Movimiento_Cuenta_Banco_BE.DetalleBE)
        For Each d As DocumentoVentaAsincrono_BE.MovimientoCuentaBancoDetalleBE In BE.MovimientoCuentaBancoDetalle
            ' Lines belong to this movement when bank, account and the sale's movement number all
            ' match. Mov.Movimiento only groups the lines here. Nuevo assigns a new number and
            ' stores them under it, so lines tagged 1 may end up under 42.
            If d.Codigo_Banco = Mov.Codigo_Banco AndAlso d.Cuenta_Banco = Mov.Cuenta_Banco AndAlso d.Movimiento = Mov.Movimiento Then
                Dim Detalle As New Movimiento_Cuenta_Banco_BE.DetalleBE
                Detalle.Secuencia = d.Secuencia
                Detalle.Cuenta = d.Cuenta
                Detalle.Codigo_Concepto = d.Codigo_Concepto
                Detalle.Tipo_Persona = d.Tipo_Persona
                Detalle.IdPersona = d.IdPersona
                Detalle.Glosa = d.Glosa
                Detalle.Codigo_Moneda = d.Codigo_Moneda
                Detalle.Codigo_Documento = d.Codigo_Documento
                Detalle.DH = d.DH
                Detalle.Importe = d.Importe
                Detalle.Importe_Soles = d.Importe_Soles
                Detalle.Importe_Dolares = d.Importe_Dolares
                Detalle.Fecha_Emision = d.Fecha_Emision
                Detalle.Fecha_Vence = d.Fecha_Vence
                Detalle.Analitico_Contable = d.Analitico_Contable
                Movimiento.Detalles.Add(Detalle)
            End If
        Next
        ' Resolves to the two-argument Nuevo in this file, which numbers the movement and rolls
        ' back the transaction itself on failure.
        Return Nuevo(Movimiento, transaction)
    End Function

End Class
