' Handles period changes, reactivation and payment-file text for detalle_chequera entries, each
' found by company (idempresa from app settings), bank code, bank account, sequence and cheque
' number. Cambio_Periodo and ReActiva_Detalles run their audit, voucher and table steps on one
' connection inside one transaction. They commit only when every step reports success and roll
' back otherwise. The two Generar_ functions read the items of one entry with a joined query and
' format them as fixed-width text: a header line, then one line per item. Errors caught inside the
' Try blocks are rethrown as a new Exception carrying only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Configuration
Imports TelviZo.BusinessEntities.Definiciones

Partial Public Class Chequera_DAO

    ''' <summary>
    ''' Moves a chequera entry to a new emission date by annulling its current voucher, creating a
    ''' replacement from Be_Vou and pointing the row at it. Returns True after commit and False
    ''' after rollback when any step reports failure.
    ''' </summary>
    Public Shared Function Cambio_Periodo(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia As Integer, ByVal Cheque As Integer, ByVal IdAuditoria As Integer, _
                                          ByVal IdVoucher As Integer, ByVal IdAuditoria_Vou As Integer, ByVal Be_Vou As Voucher_BE, ByVal Fecha As Date, ByVal Glosa As String, ByVal Codigo_Estado As String) As Boolean
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tx As DbTransaction
                tx = cn.BeginTransaction
                Try
                    ' An IdAuditoria of zero means no audit record exists yet, so one is created
                    ' inside the same transaction. The reassignment stays local because the
                    ' parameter is ByVal, and a non-positive result falls through to the rollback.
                    If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", tx)
                    If IdAuditoria > 0 Then
                        ' Each following step runs on tx and nests inside the previous step's
                        ' success. The first False or non-positive result therefore skips to the
                        ' rollback, which undoes everything already written.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, Auditoria_DAO.Tipo_movimiento.CAMBIO_PERIODO, "CAMBIO DE PERIODO", tx) Then
                            ' Annuls the voucher currently linked to the entry under
                            ' IdAuditoria_Vou. The nested IIf maps Secuencia to a label: 0 RECIBO,
                            ' -1 CHEQUE DE GERENCIA, -2 PAGO MASIVO, -3 PAGO DE DETRACCION, any
                            ' other value CHEQUE. For example, Secuencia -2 with Cheque 15 gives
                            ' 'EL CAMBIO DE PERIODO DEL PAGO MASIVO #15'.
                            If Voucher_DAO.Anula(IdVoucher, IdAuditoria_Vou, "EL CAMBIO DE PERIODO DEL " & IIf(Secuencia = 0, "RECIBO #", IIf(Secuencia = -1, "CHEQUE DE GERENCIA #", IIf(Secuencia = -2, "PAGO MASIVO #", IIf(Secuencia = -3, "PAGO DE DETRACCION #", "CHEQUE #")))) & Cheque, tx) Then
                                ' The replacement voucher carries this entry's bank, account,
                                ' sequence and cheque. Its returned id overwrites IdVoucher, so
                                ' the UPDATE and any later annulment use the new voucher.
                                IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, Codigo_Banco, Cuenta_Banco, Secuencia, Cheque, 0, 0, 0, 0, 0, True, tx)
                                If IdVoucher > 0 Then
                                    ' Rewrites the entry's audit id, emission date (date part
                                    ' only, formatted by MiFecha), concept and voucher id. A
                                    ' Nothing Glosa is stored as an empty concept.
                                    Dim SQLCad As String = "UPDATE detalle_chequera SET idauditoria='" & IdAuditoria & "',fecha_emision='" & MiFecha(Fecha.Date) & "',concepto=@concepto,idvoucher='" & IdVoucher & "' WHERE idempresa=@idempresa AND codigo_banco=" & _
                                    "@codigo_banco AND cuenta_banco=@cuenta_banco AND secuencia='" & Secuencia & "' AND cheque='" & Cheque & "'; "
                                    Dim cmd As DbCommand = db.GetSqlStringCommand(SQLCad)
                                    db.AddInParameter(cmd, "@concepto", DbType.String, If(Glosa, ""))
                                    db.AddInParameter(cmd, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
                                    db.AddInParameter(cmd, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
                                    db.AddInParameter(cmd, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
                                    cmd.CommandTimeout = 100000000
                                    ' Exactly one affected row is required. Zero or several
                                    ' matching rows roll back the whole change, including both
                                    ' voucher operations.
                                    If db.ExecuteNonQuery(cmd, tx) = 1 Then
                                        ' When Codigo_Estado is '05', the voucher just created is
                                        ' annulled at once under Be_Vou.IdAuditoria, so the entry
                                        ' ends up linked to an annulled voucher. Any other state
                                        ' commits as is.
                                        If Codigo_Estado = "05" Then
                                            If Voucher_DAO.Anula(IdVoucher, Be_Vou.IdAuditoria, "LA ANULACION DEL " & IIf(Secuencia = 0, "RECIBO #", IIf(Secuencia = -1, "CHEQUE DE GERENCIA #", IIf(Secuencia = -2, "PAGO MASIVO #", IIf(Secuencia = -3, "PAGO DE DETRACCION #", "CHEQUE #")))) & Cheque, tx) Then
                                                tx.Commit()
                                                Return True
                                            End If
                                        Else
                                            tx.Commit()
                                            Return True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached when a step above returned a failure value: nothing is kept, and the
                    ' caller gets False instead of an exception.
                    tx.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolling back before rethrowing leaves no partial audit or voucher changes.
                    ' The Using block then closes the connection.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the fixed-width detraccion payment text for one chequera entry. An entry with no
    ''' qualifying items yields an empty string.
    ''' </summary>
    Public Shared Function Generar_Pago_Detraccion(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia As Integer, ByVal Cheque As Integer) As String
        ' Each row is one detalle_chequera_item joined to its company, chequera header, person
        ' bank account and provision. The d.flag_detraccion='S' condition drops items without a
        ' flagged account row. importe adds the item amount, dtc and a rounding column chosen by
        ' codigo_moneda: '02' takes redondeo_dolares, and anything else, null included, takes
        ' redondeo_soles. For example, 100.40 + 5.00 + 0.10 gives 105.50.
        Dim SQLCad As String = "SELECT ISNULL(b.ruc,'') AS ruc,ISNULL(b.empresa,'') AS empresa,YEAR(c.fecha_emision) AS anio,ISNULL(c.importe,0.0) AS importe_total,ISNULL(a.analitico_contable,'') AS analitico_contable,ISNULL(e.codigo_detraccion,'') AS codigo_detraccion,ISNULL(d.numero_cuenta,'') AS numero_cuenta,(ISNULL(a.importe,0.0) + ISNULL(a.dtc,0.0) + CASE WHEN e.codigo_moneda='02' THEN ISNULL(a.redondeo_dolares,0.0) ELSE ISNULL(a.redondeo_soles,0.0) END) AS importe FROM detalle_chequera_item a " & _
        "LEFT JOIN empresas b ON a.idempresa=b.idempresa LEFT JOIN detalle_chequera c ON a.idempresa=c.idempresa AND a.codigo_banco=c.codigo_banco AND a.cuenta_banco=c.cuenta_banco AND a.secuencia=c.secuencia AND a.cheque=c.cheque " & _
        "LEFT JOIN m_personas_cuenta_banco d ON a.idpersona=d.idpersona " & _
        "LEFT JOIN cabecera_provision e ON a.idprovision=e.idprovision LEFT JOIN m_cuentabanco f ON a.idempresa=f.idempresa AND a.codigo_banco=f.codigo_banco AND a.cuenta_banco=f.cuenta_banco " & _
        "WHERE a.idempresa=@idempresa" & _
        " AND a.codigo_banco=@codigo_banco AND a.cuenta_banco=@cuenta_banco" & _
        " AND a.secuencia='" & Secuencia & "' AND a.cheque='" & Cheque & "' AND d.flag_detraccion='S'"
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQLCad)
        db.AddInParameter(cmd, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        db.AddInParameter(cmd, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
        db.AddInParameter(cmd, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
        Dim dt As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            ' SQLCad is reused from here on as the output buffer, so with no rows the function
            ' returns an empty string.
            SQLCad = ""
            Dim correlativo As Integer
            ' correlativo counts rows from 1. This lets the header be written only before the
            ' first item and the line break be skipped after the last one.
            For Each row As DataRow In dt.Rows
                correlativo += 1
                ' Header line of 68 characters: '*', the RUC cut or space-padded to 11, the
                ' company name cut or space-padded to 35, the last two digits of the year (2024
                ' gives '24'), '0000', and the total padded to 15. Values come from the first row,
                ' and the company and header columns repeat across items of the same entry.
                If correlativo = 1 Then
                    'INICIO
                    SQLCad = "*"
                    'RUC
                    If row("ruc").ToString.Length > 11 Then
                        SQLCad &= row("ruc").ToString.Substring(0, 11)
                    Else
                        ' A RUC shorter than 11 characters is padded with spaces on the right,
                        ' unlike the zero-padded numeric fields.
                        SQLCad &= row("ruc").ToString.PadRight(11)
                    End If
                    'NOMBRE EMPRESA
                    If row("empresa").ToString.Length > 35 Then
                        SQLCad &= row("empresa").ToString.Substring(0, 35)
                    Else
                        SQLCad &= row("empresa").ToString.PadRight(35)
                    End If
                    'PERIODO
                    SQLCad &= row("anio").ToString.Substring(row("anio").ToString.Length - 2)
                    SQLCad &= "0000"
                    'TOTAL
                    If CInt(row("importe_total")).ToString.Length > 15 Then
                        SQLCad &= CInt(row("importe_total")).ToString.Substring(0, 15)
                    Else
                        ' CInt rounds the decimal total to a whole number with banker's rounding:
                        ' 1234.50 gives 1234 and 1234.56 gives 1235, which becomes
                        ' '000000000001235'. A value outside the Integer range throws and reaches
                        ' the Catch.
                        SQLCad &= CInt(row("importe_total")).ToString.PadLeft(15, "0"c)
                    End If
                    SQLCad &= vbNewLine
                End If
                'CUENTA GASTO
                If row("analitico_contable").ToString.Length > 11 Then
                    ' Detail line of 51 characters: expense account 11, nine zeros, detraccion
                    ' code 3, supplier account 11, amount 15, and '00'. Codes are zero-padded on
                    ' the left, so '421201' becomes '00000421201', and longer values keep their
                    ' leftmost 11 characters.
                    SQLCad &= row("analitico_contable").ToString.Substring(0, 11)
                Else
                    SQLCad &= row("analitico_contable").ToString.PadLeft(11, "0"c)
                End If
                'CUENTA DETRACCION
                SQLCad &= "000000000"
                'CODIGO DE RECURSO DETRACCION
                If row("codigo_detraccion").ToString.Length > 3 Then
                    SQLCad &= row("codigo_detraccion").ToString.Substring(0, 3)
                Else
                    SQLCad &= row("codigo_detraccion").ToString.PadLeft(3, "0"c)
                End If
                'NUMERO DE CUENTA DEL PROVEEDOR
                If row("numero_cuenta").ToString.Length > 11 Then
                    SQLCad &= row("numero_cuenta").ToString.Substring(0, 11)
                Else
                    ' An empty numero_cuenta, as produced by ISNULL, is written as eleven zeros.
                    SQLCad &= row("numero_cuenta").ToString.PadLeft(11, "0"c)
                End If
                'IMPORTE NETO Y REDONDEO
                If CInt(row("importe")).ToString.Length > 15 Then
                    SQLCad &= CInt(row("importe")).ToString.Substring(0, 15)
                Else
                    ' Uses the same rounding as the header total, so 105.50 rounds to the even 106
                    ' and is written as '000000000000106'.
                    SQLCad &= CInt(row("importe")).ToString.PadLeft(15, "0"c)
                End If
                'TIPO
                SQLCad &= "00"
                ' No break follows the final item, so the returned text does not end with a
                ' newline.
                If correlativo <> dt.Rows.Count Then
                    SQLCad &= vbNewLine
                End If
            Next
            Return SQLCad
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns a chequera entry to state '04' with a zero amount, clears its voucher, signature,
    ''' delivery and reconciliation fields, deletes its items, and calls Voucher_DAO.Extorna on
    ''' IdVoucher. Everything runs in one transaction: True after commit, False after rollback.
    ''' </summary>
    Public Shared Function ReActiva_Detalles(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia As Integer, ByVal Cheque As Integer, ByVal IdAuditoria As Integer, _
                                          ByVal IdVoucher As Integer) As Boolean
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tx As DbTransaction
                tx = cn.BeginTransaction
                Try
                    If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("DETALLE_CHEQUERA", tx)
                    If IdAuditoria > 0 Then
                        ' Records audit movement type 28 using the same Secuencia label mapping as
                        ' Cambio_Periodo. For example, Secuencia 0 with Cheque 7 gives
                        ' 'RE-ACTIVACION DE UN RECIBO #7'.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 28, "RE-ACTIVACION DE UN " & IIf(Secuencia = 0, "RECIBO #", IIf(Secuencia = -1, "CHEQUE DE GERENCIA #", IIf(Secuencia = -2, "PAGO MASIVO #", IIf(Secuencia = -3, "PAGO DE DETRACCION #", "CHEQUE #")))) & Cheque, tx) Then
                            ' The UPDATE and the DELETE of the entry's items run as one batch
                            ' sharing the three parameters. Both are undone together if Extorna
                            ' later fails.
                            Dim SQLCad As String = "UPDATE detalle_chequera SET idauditoria='" & IdAuditoria & "',codigo_estado='04',flag_anulado='N',importe='0.0',idvoucher=NULL,codigo_voucher_egreso=NULL,flag_firmado='N',fecha_firma=NULL,entregado='N',fecha_entrega=NULL,flag_conciliado='N',fecha_cobro=NULL" & _
                                " WHERE idempresa=@idempresa" & _
                                " AND codigo_banco=@codigo_banco" & _
                                " AND cuenta_banco=@cuenta_banco" & _
                                " AND secuencia='" & Secuencia & _
                                "' AND cheque='" & Cheque & "'; DELETE FROM detalle_chequera_item WHERE idempresa=@idempresa AND codigo_banco=" & _
                                             "@codigo_banco AND cuenta_banco=@cuenta_banco AND secuencia='" & Secuencia & "' AND cheque='" & Cheque & "'; "
                            Dim cmd As DbCommand = db.GetSqlStringCommand(SQLCad)
                            db.AddInParameter(cmd, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
                            db.AddInParameter(cmd, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
                            db.AddInParameter(cmd, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
                            cmd.CommandTimeout = 100000000
                            ' The count sums the rows of both statements, so an entry with no
                            ' items still passes with 1. Only a batch that touches nothing fails.
                            If db.ExecuteNonQuery(cmd, tx) >= 1 Then
                                ' IdVoucher is the value the caller passed in, not read back from
                                ' the row. The UPDATE has already set idvoucher to NULL, so the
                                ' caller must supply the voucher to reverse.
                                If Voucher_DAO.Extorna(IdVoucher, tx) Then
                                    tx.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    tx.Rollback()
                    Return False
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' For the same inputs, returns exactly what Generar_Pago_Detraccion returns. It uses the same
    ''' query, including the d.flag_detraccion filter, and the same header and detail layout.
    ''' Changing one of the two does not change the other.
    ''' </summary>
    Public Shared Function Generar_Pago_Masivo(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia As Integer, ByVal Cheque As Integer) As String
        Dim SQLCad As String = "SELECT ISNULL(b.ruc,'') AS ruc,ISNULL(b.empresa,'') AS empresa,YEAR(c.fecha_emision) AS anio,ISNULL(c.importe,0.0) AS importe_total,ISNULL(a.analitico_contable,'') AS analitico_contable,ISNULL(e.codigo_detraccion,'') AS codigo_detraccion,ISNULL(d.numero_cuenta,'') AS numero_cuenta,(ISNULL(a.importe,0.0) + ISNULL(a.dtc,0.0) + CASE WHEN e.codigo_moneda='02' THEN ISNULL(a.redondeo_dolares,0.0) ELSE ISNULL(a.redondeo_soles,0.0) END) AS importe FROM detalle_chequera_item a " & _
        "LEFT JOIN empresas b ON a.idempresa=b.idempresa LEFT JOIN detalle_chequera c ON a.idempresa=c.idempresa AND a.codigo_banco=c.codigo_banco AND a.cuenta_banco=c.cuenta_banco AND a.secuencia=c.secuencia AND a.cheque=c.cheque " & _
        "LEFT JOIN m_personas_cuenta_banco d ON a.idpersona=d.idpersona " & _
        "LEFT JOIN cabecera_provision e ON a.idprovision=e.idprovision LEFT JOIN m_cuentabanco f ON a.idempresa=f.idempresa AND a.codigo_banco=f.codigo_banco AND a.cuenta_banco=f.cuenta_banco " & _
        "WHERE a.idempresa=@idempresa" & _
        " AND a.codigo_banco=@codigo_banco AND a.cuenta_banco=@cuenta_banco" & _
        " AND a.secuencia='" & Secuencia & "' AND a.cheque='" & Cheque & "' AND d.flag_detraccion='S'"
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQLCad)
        db.AddInParameter(cmd, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        db.AddInParameter(cmd, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
        db.AddInParameter(cmd, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
        Dim dt As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)
            SQLCad = ""
            Dim correlativo As Integer
            ' As in the detraccion file, the header comes from the first row and each row adds one
            ' detail line, with no trailing newline.
            For Each row As DataRow In dt.Rows
                correlativo += 1
                If correlativo = 1 Then
                    'INICIO
                    SQLCad = "*"
                    'RUC
                    If row("ruc").ToString.Length > 11 Then
                        SQLCad &= row("ruc").ToString.Substring(0, 11)
                    Else
                        SQLCad &= row("ruc").ToString.PadRight(11)
                    End If
                    'NOMBRE EMPRESA
                    If row("empresa").ToString.Length > 35 Then
                        SQLCad &= row("empresa").ToString.Substring(0, 35)
                    Else
                        SQLCad &= row("empresa").ToString.PadRight(35)
                    End If
                    'PERIODO
                    SQLCad &= row("anio").ToString.Substring(row("anio").ToString.Length - 2)
                    SQLCad &= "0000"
                    'TOTAL
                    If CInt(row("importe_total")).ToString.Length > 15 Then
                        SQLCad &= CInt(row("importe_total")).ToString.Substring(0, 15)
                    Else
                        ' A null header amount becomes 0.0 in the query and is written as fifteen
                        ' zeros.
                        SQLCad &= CInt(row("importe_total")).ToString.PadLeft(15, "0"c)
                    End If
                    SQLCad &= vbNewLine
                End If
                'CUENTA GASTO
                If row("analitico_contable").ToString.Length > 11 Then
                    SQLCad &= row("analitico_contable").ToString.Substring(0, 11)
                Else
                    SQLCad &= row("analitico_contable").ToString.PadLeft(11, "0"c)
                End If
                'CUENTA DETRACCION
                SQLCad &= "000000000"
                'CODIGO DE RECURSO DETRACCION
                If row("codigo_detraccion").ToString.Length > 3 Then
                    SQLCad &= row("codigo_detraccion").ToString.Substring(0, 3)
                Else
                    ' A detraccion code '5' becomes '005', and an empty code becomes '000'.
                    SQLCad &= row("codigo_detraccion").ToString.PadLeft(3, "0"c)
                End If
                'NUMERO DE CUENTA DEL PROVEEDOR
                If row("numero_cuenta").ToString.Length > 11 Then
                    SQLCad &= row("numero_cuenta").ToString.Substring(0, 11)
                Else
                    SQLCad &= row("numero_cuenta").ToString.PadLeft(11, "0"c)
                End If
                'IMPORTE NETO Y REDONDEO
                If CInt(row("importe")).ToString.Length > 15 Then
                    SQLCad &= CInt(row("importe")).ToString.Substring(0, 15)
                Else
                    ' An importe of 99.99 rounds to 100 and is written as '000000000000100'.
                    SQLCad &= CInt(row("importe")).ToString.PadLeft(15, "0"c)
                End If
                'TIPO
                SQLCad &= "00"
                ' A single-row result therefore produces exactly two lines: the header and one
                ' detail line.
                If correlativo <> dt.Rows.Count Then
                    SQLCad &= vbNewLine
                End If
            Next
            Return SQLCad
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
