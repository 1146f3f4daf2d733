Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Data.SqlTypes
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Newtonsoft.Json
Imports System.Math

Partial Public Class Movimiento_Cuenta_Banco_DAO
    ''' <summary>
    ''' Saves each movement in the list with its detail lines on the caller's transaction, and never
    ''' commits or rolls back. It returns True when every movement is handled. At the first failed
    ''' step it returns False, and the rows already written stay pending on the transaction for the
    ''' caller to decide.
    ''' </summary>
    Public Shared Function Nuevo(BE As List(Of Movimiento_Cuenta_Banco_BE), Cheque As Integer, Chequera As Boolean, IdLiquidacion As Integer, transaction As Data.Common.DbTransaction) As Boolean
        ' The database object only builds commands. Every command runs through the passed
        ' transaction, so it uses that transaction's connection.
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As Data.Common.DbCommand
        ' cant counts the detail lines of the current movement. i holds the movement number given
        ' to the current header and its lines.
        Dim cant As Integer = 0
        Dim i As Integer = 0

        Try
            If Not IsNothing(BE) Then
                For Each p As Movimiento_Cuenta_Banco_BE In BE

                    'Inserto Auditoria
                    p.IdAuditoria = Auditoria_DAO.Nuevo("MOVIMIENTO_CUENTA_BANCO", transaction)

                    ' An audit id of 0 or less stops the whole list with False. Movements saved
                    ' earlier in the loop are not undone here.
                    If p.IdAuditoria > 0 Then

                        'Si inserta en Auditoria el movimiento
                        If Auditoria_DAO.Nuevo_Movimientos(p.IdAuditoria, 1, p.Descripcion, transaction) Then

                            ' The next number is the highest movimiento for this bank, account and
                            ' company plus one. For example, a last movement of 57 gives 58.
                            ' Quotes in the bank and account codes are doubled so they stay inside
                            ' the SQL literals.
                            Dim query As String = "SELECT TOP 1 movimiento FROM movimiento_cuenta_banco " &
                                                  "WHERE codigo_banco='" & Replace(p.Codigo_Banco, "'", "''") & "' AND cuenta_banco='" & Replace(p.Cuenta_Banco, "'", "''") & "' " &
                                                  "AND idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' " &
                                                  "ORDER BY movimiento DESC"
                            dbCommand = db.GetSqlStringCommand(query)
                            dbCommand.CommandTimeout = 100000000

                            Using reader As Data.Common.DbDataReader = db.ExecuteReader(dbCommand, transaction)
                                If reader.HasRows Then
                                    ' TOP 1 with descending order means this loop runs at most
                                    ' once.
                                    Do While reader.Read
                                        i = reader("movimiento") + 1
                                    Loop
                                Else
                                    ' A bank account with no movements yet starts at 1.
                                    i = 1
                                End If

                                reader.Close()
                            End Using

                            dbCommand.Dispose()

                            query = ""
                            ' Values are placed straight into the SQL text. Each text field passes
                            ' through Replace, which doubles single quotes, so a value like A'B is
                            ' written as 'A''B'.
                            query &= "INSERT INTO movimiento_cuenta_banco " & _
                                     "(idempresa,codigo_banco,cuenta_banco,movimiento,fecha,secuencia,cheque,idliquidacion,ingreso_egreso,descripcion,tipo_cambio,importe,codigo_concepto_movimiento,documento,flag_conciliado,flag_contabilizado,automatico,flag_inicial,responsable,tipo_persona,idpersona,idproyecto,idauditoria,fecha_creacion,usuario_creacion,maquina_creacion,codigo_banco_ref,cuenta_banco_ref) " & _
                                     "VALUES ('" & ConfigurationManager.AppSettings("idempresa") & "'," & _
                                             "'" & Replace(p.Codigo_Banco, "'", "''") & "','" & Replace(p.Cuenta_Banco, "'", "''") & "'," & _
                                             "'" & i & "','"

                            ' Secuencia is stored only when Chequera is True. Cheque and
                            ' IdLiquidacion become NULL when zero. The documento column is the
                            ' movement's Documento followed by the cheque number when Cheque is
                            ' above 0, otherwise by IdLiquidacion. For example, "CH-" with cheque
                            ' 120 gives "CH-120".
                            query &= Definiciones.MiFecha(p.Fecha.Date) + "'," & _
                             "" & IIf(Chequera = False, "NULL", "'" & p.Secuencia & "'") & "," & _
                             "" & IIf(Cheque = 0, "NULL", "'" & Cheque & "'") & "," & _
                             "" & IIf(IdLiquidacion = 0, "NULL", "'" & IdLiquidacion & "'") & ",'" & _
                             p.Ingreso_Egreso & "','" & _
                             Replace(p.Descripcion, "'", "''") & "'," & _
                             "'" & p.Tipo_Cambio & "','" & _
                             p.Importe & "'," & _
                             "'" & p.Codigo_Concepto_Movimiento & "','" & _
                             Replace(p.Documento, "'", "''") & _
                             IIf(Cheque > 0, Cheque, IdLiquidacion) & "'," & _
                             "'N','N','S','N','" & _
                             p.Responsable & "'," & _
                             "" & IIf(p.Tipo_Persona = 0, "NULL", "'" & p.Tipo_Persona & "'") & "," & _
                             "" & IIf(p.IdPersona = 0, "NULL", "'" & p.IdPersona & "'") & "," & _
                             "" & IIf(p.IdProyecto = 0, "NULL", "'" & p.IdProyecto & "'") & ",'" & _
                             p.IdAuditoria & "'," & _
                             "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "'," & _
                             "" & IIf(p.Codigo_Banco_Ref = "", "NULL", "'" & Replace(p.Codigo_Banco_Ref, "'", "''") & "'") & "," & _
                             "" & IIf(p.Cuenta_Banco_Ref = "", "NULL", "'" & Replace(p.Cuenta_Banco_Ref, "'", "''") & "'") & ") "

                            dbCommand = db.GetSqlStringCommand(query)
                            dbCommand.CommandTimeout = 100000000
                            dbCommand = db.GetSqlStringCommand(query)
                            dbCommand.CommandTimeout = 100000000
                            ' Detail lines are written only when exactly one header row was
                            ' inserted. With any other count there is no Else, so no False is
                            ' returned and the loop moves on to the next movement.
                            If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then

                                ' cant is reset for each movement, so the row check below covers
                                ' only this movement's lines.
                                cant = 0
                                Dim query2 As String = ""
                                ' Each detail reuses the header's movement number i and keeps its
                                ' own Secuencia. Empty texts and zero ids become NULL.
                                For Each q In p.Detalles
                                    cant += 1
                                    ' Inserts are only collected here, joined by semicolons, and
                                    ' run later as one batch.
                                    query2 &= "INSERT INTO movimiento_cuenta_banco_detalle (" & _
                                                    "idempresa," & _
                                                    "codigo_banco,cuenta_banco," & _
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
                                                    "VALUES ('" & ConfigurationManager.AppSettings("idempresa") & "'," & _
                                                            "'" & Replace(p.Codigo_Banco, "'", "''") & "','" & Replace(p.Cuenta_Banco, "'", "''") & "'," & _
                                                            "'" & i & "','" & q.Secuencia & "'," & _
                                                            "" & IIf(q.Partida = "", "NULL", "'" & Replace(q.Partida, "'", "''") & "'") & "," & _
                                                            "" & IIf(q.Codigo_Concepto = 0, "NULL", "'" & q.Codigo_Concepto & "'") & "," & _
                                                            "" & IIf(q.Cuenta = "", "NULL", "'" & Replace(q.Cuenta, "'", "''") & "'") & "," & _
                                                            "" & IIf(q.Tipo_Persona = 0, "NULL", "'" & q.Tipo_Persona & "'") & "," & _
                                                            "" & IIf(q.IdPersona = 0, "NULL", "'" & q.IdPersona & "'") & ",'" & _
                                                             Replace(q.Glosa, "'", "''") & "','" & _
                                                             q.Codigo_Moneda & "'," & _
                                                             "" & IIf(q.Codigo_Documento = "", "NULL", "'" & Replace(q.Codigo_Documento, "'", "''") & "'") & "," & _
                                                             "" & IIf(q.Documento = "", "NULL", "'" & Replace(q.Documento, "'", "''") & "'") & "," & _
                                                             "" & IIf(q.Centro_Costo = "", "NULL", "'" & Replace(q.Centro_Costo, "'", "''") & "'") & ",'" & _
                                                             q.DH & "','" & _
                                                             q.Importe & "'," & _
                                                             "'" & q.Importe_Soles & "','" & _
                                                             q.Importe_Dolares & "'," & _
                                                             "'" & Definiciones.MiFecha(q.Fecha_Emision.Date) & "','" & _
                                                             Definiciones.MiFecha(q.Fecha_Vence.Date) & "'," & _
                                                             "'" & q.Analitico_Contable & "'," & _
                                                             "" & IIf(q.IdAnexo = 0, "NULL", "'" & q.IdAnexo & "'") & "); "

                                Next

                                ' A movement with no detail lines keeps its header alone, and no
                                ' batch is sent.
                                If cant > 0 Then
                                    dbCommand = db.GetSqlStringCommand(query2)
                                    dbCommand.CommandTimeout = 100000000
                                    ' A batch's ExecuteNonQuery returns the total rows across its
                                    ' statements, one per line. For example, three lines must
                                    ' report 3, or the method returns False.
                                    If db.ExecuteNonQuery(dbCommand, transaction) <> cant Then
                                        Return False
                                    End If
                                End If
                            End If
                        Else
                            ' Reached when the audit movement record could not be written for this
                            ' movement.
                            Return False
                        End If
                    Else
                        ' Reached when Auditoria_DAO.Nuevo returned no positive id.
                        Return False
                    End If

                Next
            End If

            ' Also returned when BE is Nothing or empty, since nothing was attempted.
            Return True
        Catch ex As Exception
            ' The caller gets a plain Exception carrying only the original message. The
            ' transaction is not rolled back here; that is left to its owner.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
