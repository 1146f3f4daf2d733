Imports System.Data.Common
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.Definiciones


''' <summary>
''' Shared data-access methods that rewrite a transaction's rows in movimiento_documento and read a
''' short header from cabecera_documento.
''' </summary>
Public Class Documento_Transaccion_DAO

    ''' <summary>
    ''' Replaces every movimiento_documento row of idtransaccion with one INSERT per item in BE, on
    ''' the caller's transaction. It never commits or rolls back. The delete filters on the
    ''' idtransaccion argument, while each insert takes Item.idtransaccion, so the two must agree
    ''' for the rows to be replaced.
    ''' </summary>
    Public Shared Function actualiza_Movimiento(ByVal idtransaccion As Integer, ByVal BE As List(Of TelviZo.BusinessEntities.Documento_Transaccion_BE.MovimientoBE), ByVal Cheque As Integer, ByVal IdCompensacion As Integer, ByVal IdLiquidacion As Integer, ByVal IdFinanciamiento As Integer, ByVal Chequera As Boolean, ByVal transaction As System.Data.Common.DbTransaction) As Boolean
        Dim cmd As DbCommand
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim resultado As Integer = 0
        Dim Identity As Integer = 0
        Try
            Dim Sql As String = ""
            If Not IsNothing(BE) Then
                For Each Item As TelviZo.BusinessEntities.Documento_Transaccion_BE.MovimientoBE In BE
                    ' The caller's items are changed here, so every inserted row, and every item
                    ' after the call, has idauditoria 0.
                    Item.idauditoria = 0
                    ' codigo_empresa is a "0" put before the idempresa setting, so a setting of
                    ' "3" is stored as '03'. idtransaccion and movimiento are written as quoted
                    ' literals and SQL Server converts them to the column types.
                    Dim strComando As String = "INSERT INTO movimiento_documento (" & _
                                                        "codigo_empresa" & _
                                                        ",idtransaccion" & _
                                                        ",movimiento," & _
                                                        "codigo_banco," & _
                                                        "cuenta_banco," & _
                                                        "secuencia" & _
                                                        ",fecha" & _
                                                        ",importe," & _
                                                        "importe_mn" & _
                                                        ",importe_me," & _
                                                        "tipo_cambio" & _
                                                        ",dif_tc," & _
                                                        "codigo_moneda" & _
                                                        ",idauditoria," & _
                                                        "idcompensacion," & _
                                                        "idliquidacion," & _
                                                        "idempresa," & _
                                                        "idfinanciamiento" & _
                                                        ",flag_retencion" & _
                                                        ",codigo_forma_pagoventa" & _
                                                        ",flag_pos" & _
                                                        ",fecha_emision_cheque" & _
                                                        ",fecha_cobranza_cheque" & _
                                                        ",banco_cheque" & _
                                                        ",numero_cheque" & _
                                                        ",iddistribucion" & _
                                                        ",codigo_moneda_cheque" & _
                                                        ",flag_cheque" & _
                                                        ",idtransaccion_notacredito" & _
                                                        ",fecha_creacion, usuario_creacion, maquina_creacion" & _
                                                        ")" & _
                                                        "VALUES ('0" & _
                                                        System.Configuration.ConfigurationManager.AppSettings("idempresa") & _
                                                        "'," & _
                                                        "'" & _
                                                        Item.idtransaccion & _
                                                        "'" & _
                                                        ",'" & _
                                                        Item.movimiento & _
                                                        "',"
                    strComando = strComando & ""
                    ' An empty text value becomes NULL, and other text goes through EscaparTexto.
                    ' For example, D'A is written as 'D''A'.
                    strComando = strComando & IIf(Item.codigo_banco = "", "NULL", "'" & EscaparTexto(Item.codigo_banco) & "'") & "," & _
                                                    ""
                    strComando = strComando & IIf(Item.cuenta_banco = "", "NULL", "'" & EscaparTexto(Item.cuenta_banco) & "'") & "," & _
                                                    ""
                    ' A zero here, and in the id columns below, stands for no value and is stored
                    ' as NULL.
                    strComando = strComando & IIf(Item.secuencia = 0, "NULL", "'" & Item.secuencia & "'") & "," & _
                                                    "'"
                    ' .Date drops the time, so only the day of the movement is formatted by
                    ' MiFecha.
                    strComando = strComando & MiFecha(Item.fecha.Date) & "'" & _
                                                        ",'" & _
                                                        Item.importe & _
                                                        "',"
                    strComando = strComando & "'" & Item.importe_mn & "'" & _
                                                        ",'" & _
                                                        Item.importe_me & _
                                                        "',"
                    strComando = strComando & "'" & Item.tipo_cambio & "'" & _
                                                        ",'" & _
                                                        Item.dif_tc & _
                                                        "',"
                    strComando = strComando & "'" & EscaparTexto(Item.codigo_moneda) & "'" & _
                                                        ",'" & _
                                                        Item.idauditoria & _
                                                        "',"
                    ' The compensation, settlement and financing ids come from the method
                    ' arguments, not the item, so every row in the batch gets the same values.
                    strComando = strComando & IIf(IdCompensacion = 0, "NULL", "'" & IdCompensacion & "'") & "," & _
                                                    ""
                    strComando = strComando & IIf(IdLiquidacion = 0, "NULL", "'" & IdLiquidacion & "'") & "," & _
                                                    "'"
                    ' idempresa gets the raw setting, without the leading "0" that codigo_empresa
                    ' gets.
                    strComando = strComando & (System.Configuration.ConfigurationManager.AppSettings("idempresa")) & _
                                                    "',"
                    strComando = strComando & IIf(IdFinanciamiento = 0, "NULL", "'" & IdFinanciamiento & "'") & "," & _
                                                    "'"
                    ' Unlike the other flags, an empty flag_retencion is stored as 'N' instead of
                    ' NULL. Both branches go inside the surrounding quotes.
                    strComando = strComando & IIf(Item.flag_retencion = "", "N", EscaparTexto(Item.flag_retencion)) & _
                                                        "',"
                    strComando = strComando & IIf(Item.codigo_forma_pagoventa = "", "NULL", "'" & EscaparTexto(Item.codigo_forma_pagoventa) & "'") & _
                                                    ""
                    strComando = strComando & "," & _
                                                    IIf(Item.flag_pos = "", "NULL", "'" & EscaparTexto(Item.flag_pos) & "'") & _
                                                    ""
                    ' An unset date (Nothing) gives NULL. Otherwise only the first 8 characters of
                    ' the MiFecha text are kept.
                    strComando = strComando & "," & _
                                                    IIf(Item.fecha_emision_cheque = Nothing, "NULL", "'" & Left(MiFecha(Item.fecha_emision_cheque), 8) & "'") & _
                                                    ""
                    strComando = strComando & "," & _
                                                    IIf(Item.fecha_cobranza_cheque = Nothing, "NULL", "'" & Left(MiFecha(Item.fecha_cobranza_cheque), 8) & "'") & _
                                                    ""
                    strComando = strComando & "," & _
                                                    IIf(Item.banco_cheque = "", "NULL", "'" & EscaparTexto(Item.banco_cheque) & "'") & _
                                                    ""
                    strComando = strComando & "," & _
                                                    IIf(Item.numero_cheque = Nothing, "NULL", "'" & EscaparTexto(Item.numero_cheque) & "'") & _
                                                    ""
                    strComando = strComando & "," & _
                                                    IIf(Item.iddistribucion = 0, "NULL", "'" & Item.iddistribucion & "'") & _
                                                    ""
                    strComando = strComando & "," & _
                                                    IIf(Item.codigo_moneda_cheque = "", "NULL", "'" & EscaparTexto(Item.codigo_moneda_cheque) & "'") & _
                                                    ""
                    strComando = strComando & "," & _
                                                    IIf(Item.flag_cheque = "", "NULL", "'" & EscaparTexto(Item.flag_cheque) & "'") & _
                                                    ""
                    strComando = strComando & "," & _
                                                    IIf(Item.idtransaccion_notacredito = 0, "NULL", "'" & Item.idtransaccion_notacredito & "'") & _
                                                    ""
                    ' getdate() stamps the database server's time. The user and machine come from
                    ' the configuration and from Definiciones, not from the item.
                    strComando = strComando & ",getdate(), '" & _
                                                    (System.Configuration.ConfigurationManager.AppSettings("usuario_id")) & _
                                                    "'," & _
                                                    "'" & TelviZo.BusinessEntities.Definiciones.Maquina & "'"
                    ' Every statement ends in "; ", so joining them gives a single batch that is
                    ' sent in one call.
                    strComando = strComando & "); "

                    Sql = Sql & strComando
                Next
            End If
            ' With a Nothing or empty list nothing runs, and the existing rows are kept rather
            ' than deleted.
            If Sql = "" Then
                Return True
            End If
            ' The delete runs before the inserts, so rows of the same transaction are replaced
            ' instead of duplicated. Both commands use the caller's transaction, so a failed
            ' insert undoes the delete only if the caller rolls back.
            Dim SqlEliminar As String = "delete from movimiento_documento where idtransaccion = " & idtransaccion
            cmd = db.GetSqlStringCommand(SqlEliminar)
            ' The timeout is in seconds. 100000000 s is about 1157 days, so in practice there is
            ' no limit.
            cmd.CommandTimeout = 100000000
            db.ExecuteNonQuery(cmd, transaction)
            ' The delete command is disposed before the variable is reused for the insert batch.
            cmd.Dispose()
            cmd = db.GetSqlStringCommand(Sql)
            cmd.CommandTimeout = 100000000
            ' The row count of the whole insert batch is compared with resultado, which stays 0.
            Return db.ExecuteNonQuery(cmd, transaction) >= resultado
        Catch ex As Exception
            ' Only the message is passed on. The original exception type and stack trace are not
            ' kept.
            Throw New System.Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal. It does nothing
    ''' else.
    ''' </summary>
    Private Shared Function EscaparTexto(ByVal valor As Object) As String
        Return Replace(CStr(valor), "'", "''")
    End Function

    ''' <summary>
    ''' Reads five header columns without a transaction. NOLOCK means the read neither waits for nor
    ''' takes shared locks, so it can see uncommitted data. If no row matches, the result is a fresh
    ''' object with IdTransaccion 0, which callers can test for "not found".
    ''' </summary>
    Public Shared Function Obtener_Cabecera_Light(ByVal IdTransaccion As Integer) As TelviZo.BusinessEntities.Documento_Transaccion_BE
        Dim SQLConsulta As String = "" & _
                                    "SELECT idtransaccion,codigo_documento,numero_serie,numero_documento,fecha_documento " & _
                                    "FROM cabecera_documento WITH (NOLOCK) " & _
                                    "WHERE idtransaccion='" & IdTransaccion & "'"
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim Comando As System.Data.Common.DbCommand = db.GetSqlStringCommand(SQLConsulta)
        Dim objetoBE As New TelviZo.BusinessEntities.Documento_Transaccion_BE
        Dim dr As DbDataReader
        Try
            Comando.CommandTimeout = 100000000
            dr = db.ExecuteReader(Comando)
            ' Using closes the reader on every path, including the Return inside the block.
            Using dr
                If dr.HasRows Then
                    Do While dr.Read
                        ' NULL columns become 0, an empty string or Nothing. If several rows
                        ' matched, the last one read would win.
                        objetoBE.IdTransaccion = IIf(IsDBNull(dr("idtransaccion")), 0, dr("idtransaccion"))
                        objetoBE.Codigo_Documento = IIf(IsDBNull(dr("codigo_documento")), "", dr("codigo_documento"))
                        objetoBE.Numero_Serie = IIf(IsDBNull(dr("numero_serie")), 0, dr("numero_serie"))
                        objetoBE.Numero_Documento = IIf(IsDBNull(dr("numero_documento")), 0, dr("numero_documento"))
                        ' A NULL date is left as Nothing, which for a Date is its default value.
                        objetoBE.Fecha_Documento = IIf(IsDBNull(dr("fecha_documento")), Nothing, dr("fecha_documento"))
                    Loop
                    Return objetoBE
                End If
            End Using
            ' Reached only when the query returned no rows.
            objetoBE.IdTransaccion = 0
            Return objetoBE
        Catch ex As Exception
            ' Only the message is passed on. The original exception type and stack trace are not
            ' kept.
            Throw New System.Exception(ex.Message)
        End Try
    End Function


End Class
