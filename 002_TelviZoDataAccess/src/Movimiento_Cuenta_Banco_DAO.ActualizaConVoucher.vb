' Updates a bank account movement and its voucher inside one database transaction. The voucher is
' saved first through Voucher_DAO, either updated or created, and the id it returns is stored on
' the movement. The movement header row is then updated by company, bank code, account and
' movement number. When detail lines are supplied, every stored detail of that movement is deleted
' and the lines are inserted again. The transaction commits only when each step reports the
' expected row counts; otherwise it rolls back, and exceptions are rethrown carrying only their
' message.
Imports System.Math
Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.SqlClient

Partial Public Class Movimiento_Cuenta_Banco_DAO

    ''' <summary>
    ''' Returns True only after a commit. It returns False after a rollback when no usable voucher
    ''' id comes back, when the header update does not hit exactly one row, or when the detail
    ''' inserts report a different total than the number of lines. It also changes the caller's BE:
    ''' IdAuditoria is reset and IdVoucher is replaced by the voucher DAO result.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Movimiento_Cuenta_Banco_BE, ByVal Be_Vou As Voucher_BE) As Boolean
        ' The connection string comes from General.Conexion, and the same SqlDatabase builds every
        ' command below.
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim dbCommand1 As DbCommand
        Dim Correlativo As Integer = 0
        Dim Filas As Integer = 0
        Dim Consulta_SQL As String
        Try
            Using connection As DbConnection = db.CreateConnection
                connection.Open()
                ' The same transaction is passed to Voucher_DAO, so voucher changes are rolled
                ' back together with the movement and its details.
                Dim transaction As DbTransaction = connection.BeginTransaction()
                Try
                    Dim Sql_Det As String = ""
                    ' IdAuditoria is forced to 0 before the update, so the idauditoria column is
                    ' always written as "0" whatever the caller set.
                    BE.IdAuditoria = 0
                    ' A positive IdVoucher means the movement is already linked to a voucher,
                    ' which is updated. Otherwise a new voucher is created from Be_Vou with the
                    ' movement's bank code, account and movement number. Either way the returned
                    ' id overwrites BE.IdVoucher.
                    If BE.IdVoucher > 0 Then
                        BE.IdVoucher = Voucher_DAO.Actualiza(Be_Vou, transaction)
                    Else
                        BE.IdVoucher = Voucher_DAO.Nuevo(Be_Vou, 0, 0, BE.Codigo_Banco, BE.Cuenta_Banco, 0, 0, 0, BE.Movimiento, 0, 0, 0, False, transaction)
                    End If
                    ' Proceeds when a positive voucher id came back, or when it is zero and no
                    ' voucher object was given, meaning a movement without a voucher. In that case
                    ' idvoucher is written as NULL. A zero id with a voucher object, or a negative
                    ' id, falls through to the rollback.
                    If BE.IdVoucher > 0 Or (BE.IdVoucher = 0 And IsNothing(Be_Vou)) Then

                        ' The WHERE clause identifies one movement by four columns. idempresa
                        ' comes from the idempresa app setting, not from BE.
                        Consulta_SQL = "UPDATE movimiento_cuenta_banco SET fecha=@fecha," &
                    "descripcion=@descripcion," &
                    "tipo_cambio=@tipo_cambio," &
                    "importe=@importe," &
                    "codigo_documento=@codigo_documento," &
                    "documento=@documento," &
                    "tipo_persona=@tipo_persona," &
                    "idpersona=@idpersona," &
                    "responsable=@responsable," &
                    "fecha_documento_caja=@fecha_documento_caja," &
                    "fecha_actualizacion=@fecha_actualizacion," &
                    "usuario_actualizacion=@usuario_actualizacion," &
                    "maquina_actualizacion=@maquina_actualizacion," &
                    "idproyecto=@idproyecto," &
                    "idauditoria=@idauditoria," &
                    "idvoucher=@idvoucher, " &
                    "anticipo_regularizacion=@anticipo_regularizacion " &
                    ",ingreso_egreso=@ingreso_egreso " &
                    "WHERE idempresa=@idempresa AND " &
                    "codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND " &
                    "movimiento=@movimiento "

                        dbCommand = db.GetSqlStringCommand(Consulta_SQL)
                        ' CommandTimeout is in seconds, so this value leaves the statement a very
                        ' long time before ADO.NET gives up.
                        dbCommand.CommandTimeout = 100000000
                        ' Every parameter is sent as DbType.String. Numbers go through CStr and
                        ' dates through Definiciones.MiFecha, which leaves the conversion to the
                        ' column types to the database.
                        db.AddInParameter(dbCommand, "@fecha", DbType.String, Definiciones.MiFecha(BE.Fecha.Date))
                        db.AddInParameter(dbCommand, "@descripcion", DbType.String, BE.Descripcion & "")
                        db.AddInParameter(dbCommand, "@tipo_cambio", DbType.String, CStr(BE.Tipo_Cambio))
                        db.AddInParameter(dbCommand, "@importe", DbType.String, CStr(BE.Importe))
                        ' Empty strings and zero ids are sent as DBNull, so the column stores NULL
                        ' instead of "" or "0". For example, Codigo_Documento "" becomes NULL,
                        ' while "01" is stored as is.
                        db.AddInParameter(dbCommand, "@codigo_documento", DbType.String, IIf(BE.Codigo_Documento = "", DBNull.Value, BE.Codigo_Documento))
                        db.AddInParameter(dbCommand, "@documento", DbType.String, IIf(BE.Documento = "", DBNull.Value, BE.Documento))
                        db.AddInParameter(dbCommand, "@tipo_persona", DbType.String, IIf(BE.Tipo_Persona = 0, DBNull.Value, CStr(BE.Tipo_Persona)))
                        db.AddInParameter(dbCommand, "@idpersona", DbType.String, IIf(BE.IdPersona = 0, DBNull.Value, CStr(BE.IdPersona)))
                        db.AddInParameter(dbCommand, "@responsable", DbType.String, BE.Responsable & "")
                        db.AddInParameter(dbCommand, "@fecha_documento_caja", DbType.String, Definiciones.MiFecha(BE.Fecha_Documento_Caja.Date))
                        db.AddInParameter(dbCommand, "@fecha_actualizacion", DbType.String, Definiciones.MiFecha(Now))
                        ' The updating user is read from the usuario_id app setting, not from the
                        ' business entity.
                        db.AddInParameter(dbCommand, "@usuario_actualizacion", DbType.String, ConfigurationManager.AppSettings("usuario_id") & "")
                        db.AddInParameter(dbCommand, "@maquina_actualizacion", DbType.String, Definiciones.Maquina & "")
                        db.AddInParameter(dbCommand, "@idproyecto", DbType.String, IIf(BE.IdProyecto = 0, DBNull.Value, CStr(BE.IdProyecto)))
                        db.AddInParameter(dbCommand, "@idauditoria", DbType.String, BE.IdAuditoria & "")
                        db.AddInParameter(dbCommand, "@idvoucher", DbType.String, IIf(BE.IdVoucher = 0, DBNull.Value, CStr(BE.IdVoucher)))
                        db.AddInParameter(dbCommand, "@anticipo_regularizacion", DbType.String, BE.Anticipo_regularizacion & "")
                        db.AddInParameter(dbCommand, "@ingreso_egreso", DbType.String, BE.Ingreso_Egreso & "")
                        db.AddInParameter(dbCommand, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa") & "")
                        db.AddInParameter(dbCommand, "@codigo_banco", DbType.String, BE.Codigo_Banco & "")
                        db.AddInParameter(dbCommand, "@cuenta_banco", DbType.String, BE.Cuenta_Banco & "")
                        db.AddInParameter(dbCommand, "@movimiento", DbType.String, CStr(BE.Movimiento))
                        ' Only an update of exactly one row continues. Zero rows means no movement
                        ' matched the key, and more than one would mean the key is not unique;
                        ' both cases end in the rollback below.
                        If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                            Sql_Det = ""
                            ' A Nothing Detalles leaves the stored details untouched. An empty
                            ' list deletes all details and inserts none, so Sql_Det stays "" and
                            ' the transaction still commits.
                            If Not IsNothing(BE.Detalles) Then
                                Consulta_SQL = "DELETE FROM movimiento_cuenta_banco_detalle WHERE idempresa=@idempresa AND " &
            "codigo_banco=@codigo_banco AND " &
            "cuenta_banco=@cuenta_banco AND " &
            "movimiento=@movimiento "
                                dbCommand1 = db.GetSqlStringCommand(Consulta_SQL)
                                dbCommand1.CommandTimeout = 100000000
                                db.AddInParameter(dbCommand1, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa") & "")
                                db.AddInParameter(dbCommand1, "@codigo_banco", DbType.String, BE.Codigo_Banco & "")
                                db.AddInParameter(dbCommand1, "@cuenta_banco", DbType.String, BE.Cuenta_Banco & "")
                                db.AddInParameter(dbCommand1, "@movimiento", DbType.String, CStr(BE.Movimiento))
                                ' The delete's row count is ignored: a movement with no stored
                                ' details is valid, and the inserts that follow rebuild the full
                                ' set.
                                db.ExecuteNonQuery(dbCommand1, transaction)
                                Sql_Det = ""
                                dbCommand1.Dispose()
                                ' Correlativo counts the lines while Filas sums the rows each
                                ' insert reports. With three details inserting one row each, both
                                ' reach 3 and the check below commits. The stored secuencia comes
                                ' from BeDet.Secuencia, not from Correlativo.
                                For Each BeDet As Movimiento_Cuenta_Banco_BE.DetalleBE In BE.Detalles
                                    Correlativo = Correlativo + 1
                                    Sql_Det = "INSERT INTO movimiento_cuenta_banco_detalle (" &
                    "idempresa,codigo_banco,cuenta_banco,movimiento,secuencia,partida,codigo_concepto,cuenta,tipo_persona,idpersona," &
                    "glosa,codigo_moneda,codigo_documento,documento,centro_costo,dh,importe,importe_soles,importe_dolares,fecha_emision,fecha_vence," &
                    "analitico_contable,idanexo) " &
                    "VALUES (@idempresa," &
                    "@codigo_banco,@cuenta_banco," &
                    "@movimiento,@secuencia," &
                    "@partida," &
                    "@codigo_concepto," &
                    "@cuenta," &
                    "@tipo_persona," &
                    "@idpersona," &
                    "@glosa,@codigo_moneda," &
                    "@codigo_documento," &
                    "@documento," &
                    "@centro_costo," &
                    "@dh,@importe," &
                    "@importe_soles,@importe_dolares," &
                    "@fecha_emision,@fecha_vence," &
                    "@analitico_contable," &
                    "@idanexo); "
                                    ' A fresh command is built for each detail and disposed right
                                    ' after executing, so parameters never carry over between
                                    ' lines.
                                    dbCommand1 = db.GetSqlStringCommand(Sql_Det)
                                    dbCommand1.CommandTimeout = 100000000
                                    db.AddInParameter(dbCommand1, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa") & "")
                                    db.AddInParameter(dbCommand1, "@codigo_banco", DbType.String, BE.Codigo_Banco & "")
                                    db.AddInParameter(dbCommand1, "@cuenta_banco", DbType.String, BE.Cuenta_Banco & "")
                                    db.AddInParameter(dbCommand1, "@movimiento", DbType.String, CStr(BE.Movimiento))
                                    db.AddInParameter(dbCommand1, "@secuencia", DbType.String, CStr(BeDet.Secuencia))
                                    ' The same NULL mapping as the header applies here: empty
                                    ' partida, cuenta, documento and centro_costo values and zero
                                    ' ids become DBNull.
                                    db.AddInParameter(dbCommand1, "@partida", DbType.String, IIf(BeDet.Partida = "", DBNull.Value, BeDet.Partida))
                                    db.AddInParameter(dbCommand1, "@codigo_concepto", DbType.String, IIf(BeDet.Codigo_Concepto = 0, DBNull.Value, CStr(BeDet.Codigo_Concepto)))
                                    db.AddInParameter(dbCommand1, "@cuenta", DbType.String, IIf(BeDet.Cuenta = "", DBNull.Value, BeDet.Cuenta))
                                    db.AddInParameter(dbCommand1, "@tipo_persona", DbType.String, IIf(BeDet.Tipo_Persona = 0, DBNull.Value, CStr(BeDet.Tipo_Persona)))
                                    db.AddInParameter(dbCommand1, "@idpersona", DbType.String, IIf(BeDet.IdPersona = 0, DBNull.Value, CStr(BeDet.IdPersona)))
                                    db.AddInParameter(dbCommand1, "@glosa", DbType.String, BeDet.Glosa & "")
                                    db.AddInParameter(dbCommand1, "@codigo_moneda", DbType.String, BeDet.Codigo_Moneda & "")
                                    db.AddInParameter(dbCommand1, "@codigo_documento", DbType.String, IIf(BeDet.Codigo_Documento = "", DBNull.Value, BeDet.Codigo_Documento))
                                    db.AddInParameter(dbCommand1, "@documento", DbType.String, IIf(BeDet.Documento = "", DBNull.Value, BeDet.Documento))
                                    db.AddInParameter(dbCommand1, "@centro_costo", DbType.String, IIf(BeDet.Centro_Costo = "", DBNull.Value, BeDet.Centro_Costo))
                                    db.AddInParameter(dbCommand1, "@dh", DbType.String, BeDet.DH & "")
                                    db.AddInParameter(dbCommand1, "@importe", DbType.String, BeDet.Importe & "")
                                    db.AddInParameter(dbCommand1, "@importe_soles", DbType.String, BeDet.Importe_Soles & "")
                                    db.AddInParameter(dbCommand1, "@importe_dolares", DbType.String, BeDet.Importe_Dolares & "")
                                    ' Both detail dates are cut to their date part before
                                    ' formatting, so any time of day is dropped.
                                    db.AddInParameter(dbCommand1, "@fecha_emision", DbType.String, Definiciones.MiFecha(BeDet.Fecha_Emision.Date))
                                    db.AddInParameter(dbCommand1, "@fecha_vence", DbType.String, Definiciones.MiFecha(BeDet.Fecha_Vence.Date))
                                    db.AddInParameter(dbCommand1, "@analitico_contable", DbType.String, BeDet.Analitico_Contable & "")
                                    db.AddInParameter(dbCommand1, "@idanexo", DbType.String, IIf(BeDet.IdAnexo = 0, DBNull.Value, CStr(BeDet.IdAnexo)))
                                    Filas = Filas + db.ExecuteNonQuery(dbCommand1, transaction)
                                    dbCommand1.Dispose()
                                Next
                            End If
                            ' Sql_Det is non-empty only when at least one insert was built.
                            ' Without details, or with an empty list, the commit happens without
                            ' any row check. If Filas differs from Correlativo, no branch returns
                            ' and control reaches the rollback.
                            If Sql_Det <> "" Then
                                If Filas = Correlativo Then
                                    transaction.Commit()
                                    Return True
                                End If
                            Else
                                transaction.Commit()
                                Return True
                            End If

                        End If

                    End If
                    ' Reached when the voucher id check fails, the header update does not touch
                    ' exactly one row, or the detail inserts report an unexpected total.
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' Any failure inside the transaction, including one raised by Voucher_DAO,
                    ' rolls everything back before rethrowing. Callers receive a plain Exception
                    ' carrying only the original message.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' This outer handler also catches failures from opening the connection or starting the
            ' transaction, and wraps the message again the same way.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
