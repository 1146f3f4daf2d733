Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Configuration

Partial Public Class Chequera_DAO


    
    ''' <summary>
    ''' Looks up one detalle_chequera row for the company set in the idempresa app setting, matched
    ''' by bank code, account, sequence and cheque number. It always returns a DetalleBE object.
    ''' When a row is found, the object is filled from that row. When no row matches, a fresh object
    ''' with Cheque set to 0 is returned, so callers can test Cheque to tell the two cases apart.
    ''' </summary>
    Public Shared Function Obtener_Detalles(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia As Integer, ByVal Cheque As Integer) As Chequera_BE.DetalleBE

        ' The column list here matches the fields copied in the read loop below, so adding a
        ' column means changing both places.
        Dim Sql As String = "SELECT codigo_banco,cuenta_banco,secuencia,cheque,responsable,tipo_cambio,concepto,fecha_emision,tipo_persona,idpersona," & _
                            "movimiento,recibo,pago_diferido,idauditoria,idproyecto,codigo_estado,flag_emitido,flag_firmado,entregado,flag_conciliado," & _
                            "flag_anulado,idvoucher,importe,aplicar_retencion_igv,importe_retencion FROM detalle_chequera WHERE idempresa=@idempresa AND codigo_banco=@codigo_banco " & _
                            "AND cuenta_banco=@cuenta_banco AND secuencia=@secuencia AND cheque=@cheque"

        Dim db As Database
        Dim dbcommand As DbCommand
        Dim Resultados As Chequera_BE.DetalleBE

        db = New SqlDatabase(BusinessEntities.General.Conexion())
        dbcommand = db.GetSqlStringCommand(Sql)
        ' If(x, "") turns a missing app setting or a Nothing argument into an empty string, so
        ' every parameter gets a value. The integer keys are sent as text, so Secuencia 3 is
        ' passed as "3".
        db.AddInParameter(dbcommand, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        db.AddInParameter(dbcommand, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
        db.AddInParameter(dbcommand, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
        db.AddInParameter(dbcommand, "@secuencia", DbType.String, CStr(Secuencia))
        db.AddInParameter(dbcommand, "@cheque", DbType.String, CStr(Cheque))
        ' Creating the result before the query means both the found and not-found paths return a
        ' non-null object.
        Resultados = New Chequera_BE.DetalleBE

        Try

            ' CommandTimeout is in seconds, so 100000000 is a little over three years.
            dbcommand.CommandTimeout = 100000000

            Using dr As DbDataReader = db.ExecuteReader(dbcommand)

                ' If several rows match, each pass overwrites every field, so the last row read
                ' wins. Each DBNull becomes a fixed default: "" for text, 0 for numbers, "N" for
                ' flags and Nothing for dates.
                If dr.HasRows Then
                    While dr.Read
                        Resultados.Codigo_Banco = IIf(IsDBNull(dr("codigo_banco")), "", dr("codigo_banco"))
                        Resultados.Cuenta_Banco = IIf(IsDBNull(dr("cuenta_banco")), "", dr("cuenta_banco"))
                        Resultados.Secuencia = IIf(IsDBNull(dr("secuencia")), 0, dr("secuencia"))
                        Resultados.Cheque = IIf(IsDBNull(dr("cheque")), 0, dr("cheque"))
                        Resultados.Responsable = IIf(IsDBNull(dr("responsable")), "", dr("responsable"))
                        Resultados.Tipo_Cambio = IIf(IsDBNull(dr("tipo_cambio")), 0.0, dr("tipo_cambio"))
                        Resultados.Concepto = IIf(IsDBNull(dr("concepto")), "", dr("concepto"))
                        Resultados.Fecha_Emision = IIf(IsDBNull(dr("fecha_emision")), Nothing, dr("fecha_emision"))
                        Resultados.Tipo_Persona = IIf(IsDBNull(dr("tipo_persona")), 0, dr("tipo_persona"))
                        Resultados.IdPersona = IIf(IsDBNull(dr("idpersona")), 0, dr("idpersona"))
                        Resultados.Movimiento = IIf(IsDBNull(dr("movimiento")), 0, dr("movimiento"))
                        Resultados.Recibo = IIf(IsDBNull(dr("recibo")), "N", dr("recibo"))
                        Resultados.Pago_Diferido = IIf(IsDBNull(dr("pago_diferido")), Nothing, dr("pago_diferido"))
                        Resultados.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        Resultados.IdProyecto = IIf(IsDBNull(dr("idproyecto")), 0, dr("idproyecto"))
                        Resultados.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                        Resultados.Flag_Emitido = IIf(IsDBNull(dr("flag_emitido")), "N", dr("flag_emitido"))
                        Resultados.Flag_Firmado = IIf(IsDBNull(dr("flag_firmado")), "N", dr("flag_firmado"))
                        Resultados.Entregado = IIf(IsDBNull(dr("entregado")), "N", dr("entregado"))
                        Resultados.Flag_Conciliado = IIf(IsDBNull(dr("flag_conciliado")), "N", dr("flag_conciliado"))
                        Resultados.Flag_Anulado = IIf(IsDBNull(dr("flag_anulado")), "N", dr("flag_anulado"))
                        Resultados.IdVoucher = IIf(IsDBNull(dr("idvoucher")), 0, dr("idvoucher"))
                        Resultados.Importe = IIf(IsDBNull(dr("importe")), 0.0, dr("importe"))
                        Resultados.Aplicar_Retencion_IGV = IIf(IsDBNull(dr("aplicar_retencion_igv")), "N", dr("aplicar_retencion_igv"))
                        Resultados.Importe_Retencion = IIf(IsDBNull(dr("importe_retencion")), 0.0, dr("importe_retencion"))

                    End While

                    ' This return is reached only after at least one row has been read.
                    Return Resultados

                End If

            End Using


            ' This is reached only when the reader has no rows. Setting Cheque to 0 is the
            ' not-found marker described above.
            Resultados.Cheque = 0
            Return Resultados


        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message text,
            ' without the original exception type or an inner exception.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sums importe over detalle_chequera for the configured company. Filtro is a raw SQL condition
    ''' appended after AND. For example, Filtro "codigo_banco='01'" yields "WHERE idempresa='…' AND
    ''' codigo_banco='01'".
    ''' </summary>
    Public Shared Function Obener_Importe(ByVal Filtro As String) As Decimal

        ' ISNULL makes null amounts count as zero. SUM over no matching rows still returns one row
        ' holding NULL, and the read loop maps that NULL to 0.
        Dim Sql As String = "SELECT SUM(ISNULL(importe,0.0)) AS importe FROM detalle_chequera WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

        ' An empty Filtro adds nothing, and in VB a Nothing string compares equal to "", so it is
        ' skipped too. A non-empty Filtro must be a complete condition without a leading AND.
        If Filtro <> "" Then
            Sql = Sql & "AND " & Filtro
        End If

        Dim db As Database
        Dim dbcommand As DbCommand
        Dim Resultados As Decimal

        db = New SqlDatabase(BusinessEntities.General.Conexion())
        dbcommand = db.GetSqlStringCommand(Sql)

        Try

            dbcommand.CommandTimeout = 100000000

            Using dr As DbDataReader = db.ExecuteReader(dbcommand)

                If dr.HasRows Then
                    While dr.Read
                        ' The aggregate yields exactly one row, so this loop runs once.
                        Resultados = IIf(IsDBNull(dr("importe")), 0.0, dr("importe"))
                    End While
                    Return Resultados
                End If

            End Using

            ' This is a fallback for the case where the reader reports no rows.
            Resultados = 0.0
            Return Resultados


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Calls the scalar SQL function dbo.obtiene_partida_cheque with the same five keys used by
    ''' Obtener_Details's lookup and returns its text. ISNULL turns a NULL result into ''.
    ''' </summary>
    Public Shared Function Obener_Partida(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia As Integer, ByVal Cheque As Integer) As String

        Dim Sql As String = "SELECT ISNULL(dbo.obtiene_partida_cheque (@idempresa,@codigo_banco,@cuenta_banco,@secuencia,@cheque),'')"

        Dim db As Database
        Dim dbcommand As DbCommand
        Dim Resultados As String

        db = New SqlDatabase(BusinessEntities.General.Conexion())
        dbcommand = db.GetSqlStringCommand(Sql)
        db.AddInParameter(dbcommand, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        db.AddInParameter(dbcommand, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
        db.AddInParameter(dbcommand, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
        db.AddInParameter(dbcommand, "@secuencia", DbType.String, CStr(Secuencia))
        db.AddInParameter(dbcommand, "@cheque", DbType.String, CStr(Cheque))

        Try
            dbcommand.CommandTimeout = 100000000
            ' A SELECT without FROM always returns one row, and the object ExecuteScalar returns
            ' is converted implicitly to String.
            Resultados = db.ExecuteScalar(dbcommand)
            Return Resultados
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Marks one chequera sequence as the default for its bank and account and logs audit movement
    ''' 23. The audit records and the update run in one transaction. Returns True after commit, or
    ''' False after rollback when no audit id is available or the movement is not recorded.
    ''' </summary>
    Public Shared Function Predetermina(ByVal Codigo_Banco As String, ByVal Cuenta_Banco As String, ByVal Secuencia As Integer, ByVal IdAuditoria As Integer) As Boolean

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim dbcommand As DbCommand
        Dim Sql As String

        Try

            Using connection As DbConnection = db.CreateConnection()
                connection.Open()
                ' The same transaction is handed to the audit calls and the update, so they all
                ' commit or roll back together.
                Dim transaction As DbTransaction = connection.BeginTransaction()

                Try

                    ' An IdAuditoria of 0 means no audit header exists yet, so one is created for
                    ' CABECERA_CHEQUERA inside this transaction.
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_CHEQUERA", transaction)
                    End If

                    ' A zero or negative id, whether passed in or returned by Nuevo, skips
                    ' straight to the rollback below.
                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 23, "CHEQUERA PREDETERMINADA", transaction) = True Then

                            'Actualizar a S
                            Sql = "UPDATE cabecera_chequera SET flag_predeterminado='S' WHERE idempresa=@idempresa AND secuencia=@secuencia AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco; "

                            'Actualizar a N
                            Sql = Sql & "UPDATE cabecera_chequera SET flag_predeterminado='N' WHERE idempresa=@idempresa AND secuencia<>@secuencia AND codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco"

                            ' The batch first sets 'S' on the chosen sequence, then sets 'N' on
                            ' every other sequence of the same bank and account. With sequences 1,
                            ' 2 and 3 and Secuencia 2, sequence 2 becomes 'S' while 1 and 3 become
                            ' 'N'.
                            dbcommand = db.GetSqlStringCommand(Sql)
                            db.AddInParameter(dbcommand, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
                            db.AddInParameter(dbcommand, "@secuencia", DbType.String, CStr(Secuencia))
                            db.AddInParameter(dbcommand, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
                            db.AddInParameter(dbcommand, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
                            dbcommand.CommandTimeout = 100000000

                            ' Passing the transaction runs the batch on that transaction's open
                            ' connection.
                            db.ExecuteNonQuery(dbcommand, transaction)
                            transaction.Commit()

                            Return True
                        End If
                    End If

                    ' Rolling back here also removes any audit header created above when the
                    ' movement was not recorded.
                    transaction.Rollback()
                    Return False

                Catch ex As Exception
                    ' The inner catch undoes partial work before rethrowing. The outer catch then
                    ' wraps the message again and also covers failures in opening the connection.
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


End Class
