' Writes changes to kardex headers (cabecera_kardex) and their detail rows (detalle_kardex)
' through SqlDatabase commands built from concatenated SQL text. The print-flag, folio and voucher
' methods each open their own connection and transaction, commit when the statement reports at
' least one affected row, and otherwise roll back and return False. Actualiza works inside a
' transaction the caller supplies: it rewrites the header, then deletes and reinserts every detail
' line, and leaves commit or rollback to the caller. Recepciona first makes sure an audit record
' exists and logs a movement on it, then marks the header as received, all in one transaction.
Imports TelviZo.BusinessEntities.Definiciones
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient

Imports System.Data.Sql
Imports Microsoft.VisualBasic
Imports System.Windows.Forms


Imports System.Security.Cryptography


Imports Newtonsoft.Json

Partial Public Class Kardex_DAO

    ''' <summary>
    ''' Sets flag_impreso to 'S' for one kardex; for IdKardex 57 the text becomes "where idkardex =
    ''' '57'", and SQL Server converts the quoted value to the integer column.
    ''' </summary>
    Public Shared Function Actualiza_Imprimir_Externo(ByVal IdKardex As Integer) As Boolean
        Dim cmd As DbCommand

        Dim Sql As String = "update cabecera_kardex set flag_impreso = 'S' where idkardex = '" & IdKardex & "' "

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(Sql)

        Dim cn As DbConnection
        Dim tran As DbTransaction
        Try
            cn = db.CreateConnection()
            cn.Open()
            tran = cn.BeginTransaction

            Try
                cmd = db.GetSqlStringCommand(Sql)
                cmd.CommandTimeout = 100000000

                ' A count of zero means no header matched the id, so the transaction is rolled
                ' back and False is returned instead of committing an empty change.
                Dim kRegs As Boolean = (db.ExecuteNonQuery(cmd, tran) >= 1)
                If kRegs Then
                    tran.Commit()
                    Return True
                Else
                    tran.Rollback()
                    Return False
                End If

            Catch ex As Exception
                ' Any database error rolls back first; the outer handler then wraps it again, so
                ' the caller receives only the message text in a plain Exception.
                tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' The connection is disposed on every exit path, including the early Return statements
            ' inside the inner Try.
            If Not cn Is Nothing Then
                cn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Same commit-or-rollback pattern as the print flag, but it stores the given folio number on
    ''' the header row.
    ''' </summary>
    Public Shared Function Actualiza_Folio_Externo(ByVal IdKardex As Integer, ByVal Folio As Integer) As Boolean
        Dim cmd As DbCommand
        Dim Sql As String = "update cabecera_kardex set folio = '" & Folio & "' where idkardex = '" & IdKardex & "' "

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(Sql)

        Dim cn As DbConnection
        Dim tran As DbTransaction
        Try
            cn = db.CreateConnection()
            cn.Open()
            tran = cn.BeginTransaction

            Try
                cmd = db.GetSqlStringCommand(Sql)
                cmd.CommandTimeout = 100000000

                Dim kRegs As Boolean = (db.ExecuteNonQuery(cmd, tran) >= 1)
                If kRegs Then
                    tran.Commit()
                    Return True
                Else
                    tran.Rollback()
                    Return False
                End If

            Catch ex As Exception
                tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If Not cn Is Nothing Then
                cn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Runs the voucher stored procedure for the kardex with 0 as its second argument, inside its
    ''' own transaction.
    ''' </summary>
    Public Shared Function Genera_Voucher_Contable_Kardex_Movimiento(ByVal IdKardex As Integer) As Boolean

        Dim cmd As DbCommand
        Dim Sql As String = "exec USP_GENERA_VOUCHER_CONTABLE_KARDEX_MOVIMIENTO " & IdKardex & ",0"

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        cmd = db.GetSqlStringCommand(Sql)

        Dim cn As DbConnection
        Dim tran As DbTransaction
        Try
            cn = db.CreateConnection()
            cn.Open()
            tran = cn.BeginTransaction

            Try
                cmd = db.GetSqlStringCommand(Sql)
                cmd.CommandTimeout = 100000000

                ' The outcome depends on the row count the procedure reports; a count of 0 or -1
                ' (as when row counting is turned off) rolls the transaction back and returns
                ' False.
                Dim kRegs As Boolean = (db.ExecuteNonQuery(cmd, tran) >= 1)
                If kRegs Then
                    tran.Commit()
                    Return True
                Else
                    tran.Rollback()
                    Return False
                End If

            Catch ex As Exception
                tran.Rollback()
                Throw New Exception(ex.Message)
            End Try
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If Not cn Is Nothing Then
                cn.Dispose()
            End If
        End Try

    End Function

    '--Kardex---------------------------------------------------------------------------------------
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Kardex_BE, ByVal transaction As DbTransaction) As Integer
        ' Returns the kardex id on success and 0 when the header update does not touch exactly one
        ' row. Because it runs on the caller's transaction, a 0 result leaves any rollback to the
        ' caller.
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim cmd As DbCommand
        Dim kRegs As Integer = 0
        Try
            ' A missing entity yields 0 without touching the database.
            If IsNothing(BE) Then Return 0
            ' The caller's entity is changed here, and idauditoria is then written as 0.
            BE.IdAuditoria = 0
            ' Zero ids and empty document codes become SQL NULL rather than '0' or ''. Numeric
            ' amounts are formatted with the invariant culture, so an exchange rate of 3.75 is
            ' written as '3.75' even when the machine culture uses a comma as the decimal
            ' separator.
            Dim Sql As String = "UPDATE cabecera_kardex SET" & _
                                " fecha='" & MiFecha(BE.Fecha.Date) & "'," & _
                                "tipo_persona=" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," & _
                                "idpersona=" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," & _
                                "tipo_cambio_almacen='" & Convert.ToString(BE.Tipo_Cambio_Almacen, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                "nombre=@nombre," & _
                                "glosa=@glosa," & _
                                "codigo_moneda=@codigo_moneda," & _
                                "fecha_actualiza=getdate()," & _
                                "usuario_actualiza='" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," & _
                                "maquina_actualiza='" & Maquina() & "'," & _
                                "idauditoria='" & BE.IdAuditoria & "'," & _
                                "codigo_documento_factura=" & IIf(BE.Codigo_Documento_Factura = "", "NULL", "@codigo_documento_factura") & "," & _
                                "numero_documento_factura=" & IIf(BE.Numero_Documento_Factura = "", "NULL", "@numero_documento_factura") & "," & _
                                "codigo_transportista=" & IIf(BE.Codigo_Transportista = 0, "NULL", "'" & BE.Codigo_Transportista & "'") & " " & _
                                "WHERE idkardex='" & BE.IdKardex & "'"
            cmd = db.GetSqlStringCommand(Sql)
            cmd.CommandTimeout = 100000000
            ' All five parameters are added even when the SQL text writes NULL in place of the
            ' document-code placeholders; in that case they are simply not referenced. Null
            ' strings are sent as empty strings.
            db.AddInParameter(cmd, "@nombre", DbType.String, If(BE.Nombre, ""))
            db.AddInParameter(cmd, "@glosa", DbType.String, If(BE.Glosa, ""))
            db.AddInParameter(cmd, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
            db.AddInParameter(cmd, "@codigo_documento_factura", DbType.String, If(BE.Codigo_Documento_Factura, ""))
            db.AddInParameter(cmd, "@numero_documento_factura", DbType.String, If(BE.Numero_Documento_Factura, ""))

            'Actualiza Cabecera
            If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                'Elimina Detalle
                Sql = "DELETE FROM detalle_kardex WHERE idkardex='" & BE.IdKardex & "'"
                Dim Cmd2 As DbCommand = db.GetSqlStringCommand(Sql)
                Cmd2.CommandTimeout = 100000000

                ' Old detail rows are removed before reinsertion, so the detail set always ends up
                ' matching BE.Detalles exactly, with the same secuencia values the entity carries.
                db.ExecuteNonQuery(Cmd2, transaction)
                ' Sql is cleared so it can accumulate one INSERT per detail line, all sent as a
                ' single batch.
                Sql = ""
                Cmd2.Dispose()

                'Inserta Detalle
                For Each rw As BusinessEntities.Kardex_BE.DetalleBE In BE.Detalles
                    ' kRegs counts the detail lines so the batch result can be checked against it
                    ' below.
                    kRegs += 1
                    ' Every line takes fecha, tipo_cambio, tipo_persona and idpersona from the
                    ' header and gets codigo_estado '01' and valor_manual 'N'. Text fields have
                    ' single quotes doubled. A blank Partida, or a numero_lote that is Nothing or
                    ' empty, is stored as NULL.
                    Sql &= "INSERT INTO detalle_kardex (" & _
                          "secuencia,idmovimiento," & _
                          "fecha,codigo_estado," & _
                          "cantidad,precio_unitario," & _
                          "codigo_producto,valor_manual," & _
                          "codigo_unimed," & _
                          "tipo_cambio,costo_movimiento," & _
                          "tipo_persona," & _
                          "idpersona," & _
                          "idorden," & _
                          "cantidad_atendida_orden_compra," & _
                          "idrequerimiento," & _
                          "cantidad_atendida_requerimiento," & _
                          "partida," & _
                          "idkardex,numero_lote)" & _
                          "VALUES ('" & rw.Secuencia & "','" & BE.IdMovimiento & "'," & _
                          "'" & MiFecha(BE.Fecha.Date) & "','01'," & _
                          "'" & Convert.ToString(rw.Cantidad, System.Globalization.CultureInfo.InvariantCulture) & "','" & Convert.ToString(rw.Precio_Unitario, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                          "'" & Replace(rw.Codigo_Producto, "'", "''") & "','N'," & _
                          "" & IIf(rw.Codigo_UniMed = "", "NULL", "'" & Replace(rw.Codigo_UniMed, "'", "''") & "'") & "," & _
                          "'" & Convert.ToString(BE.Tipo_Cambio_Almacen, System.Globalization.CultureInfo.InvariantCulture) & "','" & Convert.ToString(rw.Costo_Movimiento, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                          "" & IIf(BE.Tipo_Persona = 0, "NULL", "'" & BE.Tipo_Persona & "'") & "," & _
                          "" & IIf(BE.IdPersona = 0, "NULL", "'" & BE.IdPersona & "'") & "," & _
                          "" & IIf(rw.IdOrden = 0, "NULL", "'" & rw.IdOrden & "'") & "," & _
                          "'" & Convert.ToString(rw.Cantidad_Atendida_Orden_Compra, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                          "" & IIf(rw.IdRequerimiento = 0, "NULL", "'" & rw.IdRequerimiento & "'") & "," & _
                          "'" & Convert.ToString(rw.Cantidad_Atendida_Requerimiento, System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                          "" & IIf(Trim(rw.Partida) = "", "NULL", "'" & Replace(rw.Partida, "'", "''") & "'") & "," & _
                          "'" & BE.IdKardex & "'," & IIf(rw.numero_lote = Nothing, "NULL", "'" & Replace(rw.numero_lote, "'", "''") & "'") & "" & _
                          "); "
                Next
                ' With no detail lines the header update and the delete stand on their own, and
                ' the id is returned without running an insert batch.
                If Sql = "" Then Return BE.IdKardex

                Cmd2 = db.GetSqlStringCommand(Sql)
                Cmd2.CommandTimeout = 100000000

                ' For a batch, ExecuteNonQuery returns the total number of rows affected; three
                ' lines each inserting one row give 3, which meets a kRegs of 3. A lower total
                ' falls through to return 0.
                If db.ExecuteNonQuery(Cmd2, transaction) >= kRegs Then
                    Return BE.IdKardex
                End If
            End If
            Return 0

        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try
    End Function


    ''' <summary>
    ''' Returns True only after the audit record, the audit movement and the header update all
    ''' succeed; any False step rolls everything back and returns False.
    ''' </summary>
    Public Shared Function Recepciona(ByVal IdKardex As Integer, ByVal IdAuditoria As Integer, ByVal Obs_Recepcionado As String) As Boolean
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Cmd As DbCommand
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tran As DbTransaction = cn.BeginTransaction

                Try

                    ' An audit id of 0 means the header has no audit record yet, so one is created
                    ' inside the same transaction. The header update below then stores that id.
                    If IdAuditoria = 0 Then IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_KARDEX", tran)

                    If IdAuditoria > 0 Then

                        ' Movement type 13 is logged with the reception observation. If this
                        ' fails, the header is left unchanged.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 13, Obs_Recepcionado, tran) Then
                            ' Sets codigo_estado to '23', flag_recepcionado to 'S' and stores the
                            ' observation through a parameter, sending an empty string when it is
                            ' Nothing. The update must affect exactly one row before anything is
                            ' committed.
                            Dim Sql As String = "UPDATE cabecera_kardex SET idauditoria='" & IdAuditoria & "',codigo_estado='23',flag_recepcionado='S',obs_recepcionado=@obs_recepcionado WHERE idkardex='" & IdKardex & "'"
                            Cmd = db.GetSqlStringCommand(Sql)
                            Cmd.CommandTimeout = 100000000
                            db.AddInParameter(Cmd, "@obs_recepcionado", DbType.String, If(Obs_Recepcionado, ""))

                            If db.ExecuteNonQuery(Cmd, tran) = 1 Then

                                tran.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tran.Rollback()

                    Return False

                Catch ex As Exception

                    ' The transaction is rolled back before the error is rethrown as a plain
                    ' Exception carrying only the message. The Using block then disposes the
                    ' connection.
                    tran.Rollback()
                    Throw New Exception(ex.Message)

                End Try
            End Using
        Catch ex As Exception

            Throw New Exception(ex.Message)

        End Try

    End Function
End Class
