' Records a new bank-account movement and its detail lines inside a transaction the caller
' supplies. Nuevo first reads the highest movement number for the bank, account and configured
' company under update and hold locks and adds one. It then inserts the header row with that
' number and sends all detail rows as one batched command that reuses the header keys. The result
' is the new movement number when every insert wrote its row, and 0 otherwise. The header is not
' removed here when the detail step falls short, so undoing it rests with whoever owns the
' transaction.
Imports Microsoft.VisualBasic
Imports System.Data.Common
Imports TelviZo.BusinessEntities.General
Imports System.Configuration
Imports Utilitarios.ManUti
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Newtonsoft.Json
Imports TelviZo.BusinessEntities

Imports System.Data.SqlClient
Imports SPM

Partial Public Class Movimiento_Cuenta_Banco_DAO
    ''' <summary>
    ''' BE supplies header and detail values; Cheque is the cheque number, where 0 means none, and
    ''' Chequera decides whether BE.Secuencia is stored. All three commands run on transaction, so
    ''' the number read at the start stays locked until that transaction commits or rolls back.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Movimiento_Cuenta_Banco_BE, ByVal Cheque As Integer, ByVal Chequera As Boolean, ByVal transaction As DbTransaction) As Integer
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Comando As DbCommand, Comando2 As DbCommand
        ' Correlativo2 is the movement number shared by the header and its details; Correlativo
        ' counts detail rows, and the final batch check depends on that count.
        Dim Correlativo As Integer : Correlativo = 0 : Dim Correlativo2 As Integer = 0
        ' Turns Nothing into an empty string so no parameter is built with a null value; real
        ' database nulls are sent as DBNull.Value through the IIf calls below.
        Dim Valor As Func(Of Object, Object) = Function(v As Object) If(v Is Nothing, CObj(""), v)
        Try
            ' The header is always written with idauditoria 0, and the caller's BE is changed to
            ' match.
            BE.IdAuditoria = 0

            ' UPDLOCK with HOLDLOCK keeps the selected key range locked for the rest of the
            ' transaction, so a concurrent caller for the same bank, account and company waits
            ' instead of reading the same highest number.
            Dim Sql As String = "SELECT TOP 1 movimiento FROM movimiento_cuenta_banco WITH (UPDLOCK, HOLDLOCK) WHERE codigo_banco=@codigo_banco AND cuenta_banco=@cuenta_banco AND idempresa=@idempresa ORDER BY movimiento DESC"
            Comando = db.GetSqlStringCommand(Sql)
            Comando.CommandTimeout = 100000000
            Comando.Parameters.Add(New SqlParameter("@codigo_banco", Valor(BE.Codigo_Banco)))
            Comando.Parameters.Add(New SqlParameter("@cuenta_banco", Valor(BE.Cuenta_Banco)))
            ' The company comes from the idempresa app setting, not from BE, here and in both
            ' inserts.
            Comando.Parameters.Add(New SqlParameter("@idempresa", Valor(ConfigurationManager.AppSettings("idempresa"))))
            Using Dr As DbDataReader = db.ExecuteReader(Comando, transaction)

                ' Because of TOP 1 the loop runs at most once, so a highest movement of 57 yields
                ' 58; an account with no movements starts at 1.
                If Dr.HasRows Then
                    While Dr.Read
                        Correlativo2 = Dr!movimiento + 1
                    End While
                Else
                    Correlativo2 = 1
                End If

                Dr.Close()
            End Using
            Comando.Dispose()

            Sql = ""

            ' The column order here must match the VALUES list built over the next three
            ' statements, including the literal flags.
            Sql = "INSERT INTO movimiento_cuenta_banco (" & _
                  "idempresa," & _
                  "codigo_banco," & _
                  "cuenta_banco," & _
                  "movimiento," & _
                  "fecha," & _
                  "secuencia," & _
                  "cheque," & _
                  "ingreso_egreso," & _
                  "descripcion," & _
                  "tipo_cambio," & _
                  "importe," & _
                  "codigo_concepto_movimiento," & _
                  "documento," & _
                  "flag_conciliado," & _
                  "flag_contabilizado," & _
                  "automatico," & _
                  "flag_inicial," & _
                  "responsable," & _
                  "tipo_persona," & _
                  "idpersona," & _
                  "idproyecto," & _
                  "idauditoria," & _
                  "fecha_creacion," & _
                  "usuario_creacion," & _
                  "maquina_creacion) " & _
                  "VALUES " & _
                  "(@idempresa," & _
                  "@codigo_banco,@cuenta_banco," & _
                  "@movimiento,@fecha,"
            Sql = Sql & _
                  "@secuencia," & _
                  "@cheque," & _
                  "@ingreso_egreso,@descripcion," & _
                  "@tipo_cambio,@importe," & _
                  "@codigo_concepto_movimiento,@documento,"
            ' The literals set flag_conciliado 'N', flag_contabilizado 'N', automatico 'S' and
            ' flag_inicial 'N', so every movement created here starts unreconciled, unposted and
            ' marked automatic; fecha_creacion comes from the server clock.
            Sql = Sql & _
                "'N','N'," & _
                "'S','N',@responsable," & _
                "@tipo_persona," & _
                "@idpersona," & _
                "@idproyecto," & _
                "@idauditoria," & _
                  "GETDATE(),@usuario_creacion," & _
                  "@maquina_creacion) "

            Comando = db.GetSqlStringCommand(Sql)
            Comando.CommandTimeout = 100000000
            Comando.Parameters.Add(New SqlParameter("@idempresa", Valor(ConfigurationManager.AppSettings("idempresa"))))
            Comando.Parameters.Add(New SqlParameter("@codigo_banco", Valor(BE.Codigo_Banco)))
            Comando.Parameters.Add(New SqlParameter("@cuenta_banco", Valor(BE.Cuenta_Banco)))
            Comando.Parameters.Add(New SqlParameter("@movimiento", Correlativo2))
            ' Only the date part of BE.Fecha is passed to MiFecha, so any time of day is dropped.
            Comando.Parameters.Add(New SqlParameter("@fecha", Valor(TelviZo.BusinessEntities.Definiciones.MiFecha(BE.Fecha.Date))))
            ' The sequence is stored only for cheque-book movements; otherwise the column is NULL.
            Comando.Parameters.Add(New SqlParameter("@secuencia", IIf(Not Chequera, DBNull.Value, BE.Secuencia)))
            ' Cheque 0 means no cheque and stores NULL.
            Comando.Parameters.Add(New SqlParameter("@cheque", IIf(Cheque = 0, DBNull.Value, Cheque)))
            Comando.Parameters.Add(New SqlParameter("@ingreso_egreso", Valor(BE.Ingreso_Egreso)))
            Comando.Parameters.Add(New SqlParameter("@descripcion", Valor(BE.Descripcion)))
            Comando.Parameters.Add(New SqlParameter("@tipo_cambio", Valor(BE.Tipo_Cambio)))
            Comando.Parameters.Add(New SqlParameter("@importe", Valor(BE.Importe)))
            Comando.Parameters.Add(New SqlParameter("@codigo_concepto_movimiento", Valor(BE.Codigo_Concepto_Movimiento)))
            ' The & operator turns the cheque number into text and treats a Nothing Documento as
            ' empty. Documento "CH-" with Cheque 125 stores "CH-125", and with Cheque 0 it stores
            ' "CH-0" even though the cheque column is NULL.
            Comando.Parameters.Add(New SqlParameter("@documento", Valor(BE.Documento & Cheque)))
            Comando.Parameters.Add(New SqlParameter("@responsable", Valor(BE.Responsable)))
            ' Zero for any of these three ids means none and is stored as NULL.
            Comando.Parameters.Add(New SqlParameter("@tipo_persona", IIf(BE.Tipo_Persona = 0, DBNull.Value, BE.Tipo_Persona)))
            Comando.Parameters.Add(New SqlParameter("@idpersona", IIf(BE.IdPersona = 0, DBNull.Value, BE.IdPersona)))
            Comando.Parameters.Add(New SqlParameter("@idproyecto", IIf(BE.IdProyecto = 0, DBNull.Value, BE.IdProyecto)))
            Comando.Parameters.Add(New SqlParameter("@idauditoria", Valor(BE.IdAuditoria)))
            Comando.Parameters.Add(New SqlParameter("@usuario_creacion", Valor(ConfigurationManager.AppSettings("usuario_id"))))
            Comando.Parameters.Add(New SqlParameter("@maquina_creacion", Valor(TelviZo.BusinessEntities.Definiciones.Maquina())))

            ' Details are written only after the header insert reports exactly one row; any other
            ' count falls through to return 0.
            If db.ExecuteNonQuery(Comando, transaction) = 1 Then
                Correlativo = 0 'Tabla MOVIMIENTO_CUENTA_BANCO_DETALLE
                Sql = ""
                ' The key parameters are added once and shared by every INSERT in the batch. Each
                ' detail's own values carry its running number as a suffix, so the first detail
                ' uses @secuencia1, the second @secuencia2, and so on, keeping names unique within
                ' one command.
                Dim Parametros As New List(Of SqlParameter)
                Parametros.Add(New SqlParameter("@idempresa", Valor(ConfigurationManager.AppSettings("idempresa"))))
                Parametros.Add(New SqlParameter("@codigo_banco", Valor(BE.Codigo_Banco)))
                Parametros.Add(New SqlParameter("@cuenta_banco", Valor(BE.Cuenta_Banco)))
                Parametros.Add(New SqlParameter("@movimiento", Correlativo2))
                ' The order of BE.Detalles sets the suffix numbers; Det.Secuencia is stored as
                ' given and does not depend on that counter.
                For Each Det As Movimiento_Cuenta_Banco_BE.DetalleBE In BE.Detalles
                    Correlativo = Correlativo + 1
                    Dim n As String = Correlativo.ToString()
                    Sql = Sql & "INSERT INTO movimiento_cuenta_banco_detalle (" & _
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
                        "VALUES " & _
                        "(@idempresa," & _
                        "@codigo_banco,@cuenta_banco," & _
                        "@movimiento,@secuencia" & n & "," & _
                        "@partida" & n & "," & _
                        "@codigo_concepto" & n & "," & _
                        "@cuenta" & n & "," & _
                        "@tipo_persona" & n & "," & _
                        "@idpersona" & n & "," & _
                        "@glosa" & n & ",@codigo_moneda" & n & "," & _
                        "@codigo_documento" & n & "," & _
                        "@documento" & n & "," & _
                        "@centro_costo" & n & "," & _
                        "@dh" & n & ",@importe" & n & "," & _
                        "@importe_soles" & n & ",@importe_dolares" & n & "," & _
                        "@fecha_emision" & n & ",@fecha_vence" & n & "," & _
                        "@analitico_contable" & n & "," & _
                        "@idanexo" & n & "); "
                    Parametros.Add(New SqlParameter("@secuencia" & n, Valor(Det.Secuencia)))
                    ' In VB a Nothing string compares equal to "", so an empty or missing text
                    ' becomes NULL here and in the other text fields tested the same way.
                    Parametros.Add(New SqlParameter("@partida" & n, IIf(Det.Partida = "", DBNull.Value, Det.Partida)))
                    Parametros.Add(New SqlParameter("@codigo_concepto" & n, IIf(Det.Codigo_Concepto = 0, DBNull.Value, Det.Codigo_Concepto)))
                    Parametros.Add(New SqlParameter("@cuenta" & n, IIf(Det.Cuenta = "", DBNull.Value, Det.Cuenta)))
                    Parametros.Add(New SqlParameter("@tipo_persona" & n, IIf(Det.Tipo_Persona = 0, DBNull.Value, Det.Tipo_Persona)))
                    Parametros.Add(New SqlParameter("@idpersona" & n, IIf(Det.IdPersona = 0, DBNull.Value, Det.IdPersona)))
                    Parametros.Add(New SqlParameter("@glosa" & n, Valor(Det.Glosa)))
                    Parametros.Add(New SqlParameter("@codigo_moneda" & n, Valor(Det.Codigo_Moneda)))
                    Parametros.Add(New SqlParameter("@codigo_documento" & n, IIf(Det.Codigo_Documento = "", DBNull.Value, Det.Codigo_Documento)))
                    Parametros.Add(New SqlParameter("@documento" & n, IIf(Det.Documento = "", DBNull.Value, Det.Documento)))
                    Parametros.Add(New SqlParameter("@centro_costo" & n, IIf(Det.Centro_Costo = "", DBNull.Value, Det.Centro_Costo)))
                    Parametros.Add(New SqlParameter("@dh" & n, Valor(Det.DH)))
                    Parametros.Add(New SqlParameter("@importe" & n, Valor(Det.Importe)))
                    Parametros.Add(New SqlParameter("@importe_soles" & n, Valor(Det.Importe_Soles)))
                    Parametros.Add(New SqlParameter("@importe_dolares" & n, Valor(Det.Importe_Dolares)))
                    ' Emission and due dates keep only their date part, like the header date.
                    Parametros.Add(New SqlParameter("@fecha_emision" & n, Valor(TelviZo.BusinessEntities.Definiciones.MiFecha(Det.Fecha_Emision.Date))))
                    Parametros.Add(New SqlParameter("@fecha_vence" & n, Valor(TelviZo.BusinessEntities.Definiciones.MiFecha(Det.Fecha_Vence.Date))))
                    Parametros.Add(New SqlParameter("@analitico_contable" & n, Valor(Det.Analitico_Contable)))
                    Parametros.Add(New SqlParameter("@idanexo" & n, IIf(Det.IdAnexo = 0, DBNull.Value, Det.IdAnexo)))
                Next

                ' With no detail lines the movement is kept with the header alone.
                If Correlativo = 0 Then Return Correlativo2
                ' All detail INSERTs go to the server as one command, one round trip for the whole
                ' list.
                Comando2 = db.GetSqlStringCommand(Sql)
                Comando2.CommandTimeout = 100000000
                Comando2.Parameters.AddRange(Parametros.ToArray())
                ' ExecuteNonQuery on the batch returns the rows affected summed over its
                ' statements, so three details must report 3. A shortfall returns 0 while the
                ' header stays written within the transaction.
                If db.ExecuteNonQuery(Comando2, transaction) = Correlativo Then
                    Return Correlativo2
                End If
            End If
            ' 0 is the failure value, since a real movement number is at least 1.
            Return 0
        Catch ex As Exception
            ' Wrapping keeps only the message, so the original exception type and stack trace do
            ' not reach the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
