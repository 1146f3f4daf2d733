' Builds the payload that goes onto an order queue and writes document movement rows.
' ColaPedidoArrow puts the order, invoice and guide numbers and the Base64 PDF and ZIP into a
' one-element list, taking the guide number from ConcatenarNumeroDocumento. Nuevo_Movimiento works
' through each movement in turn: it works out the next movement number inside the caller's
' transaction and appends an INSERT to one SQL batch. It then runs that batch once in the same
' transaction. The per-transaction number dictionary exists only for one call, so numbering within
' a batch starts fresh each call.
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Documento_Transaccion_BE

Partial Public Class Documento_Transaccion_DAO

    Public Shared Function ColaPedidoArrow(BE As Kardex_BE, nroFactura As String, nroPedido As String, fileZIP As Byte(), fileDPF As Byte()) As List(Of TelviZo.BusinessEntities.RabbitMQ_BE.DetalleColaPedidoArrowBE)
        Dim listaCola As List(Of TelviZo.BusinessEntities.RabbitMQ_BE.DetalleColaPedidoArrowBE) = New List(Of TelviZo.BusinessEntities.RabbitMQ_BE.DetalleColaPedidoArrowBE)
        ' Resets a shared static flag to False on every call, before the payload is built, so any
        ' other code reading General.ListaDetMQ_Valor sees False after this runs.
        TelviZo.BusinessEntities.General.ListaDetMQ_Valor = False


        ' The returned list always holds exactly this one element.
        Dim obj = New TelviZo.BusinessEntities.RabbitMQ_BE.DetalleColaPedidoArrowBE

        obj.nroPedido = nroPedido
        obj.idorder = BE.IDORDER
        obj.nrofactura = nroFactura
        ' For example, Numero_Serie 1, Numero_Documento 245 and Codigo_Documento "005" give the
        ' guide number "GR 001-000245".
        obj.nroguia = ConcatenarNumeroDocumento(BE.Numero_Serie, BE.Numero_Documento, BE.Codigo_Documento)

        ' A Nothing file leaves pdf (and, below, zip) at its default value instead of an encoded
        ' string.
        If fileDPF IsNot Nothing Then
            obj.pdf = Convert.ToBase64String(fileDPF)
        End If

        If fileZIP IsNot Nothing Then
            obj.zip = Convert.ToBase64String(fileZIP)
        End If


        listaCola.Add(obj)

        Return listaCola

    End Function


    ''' <summary>
    ''' Picks a prefix from the document code and pads the series to three digits and the number to
    ''' six. Codes not listed get no prefix, so serie 12, numero 3456 with "067" gives "FT
    ''' 012-003456", but with "099" gives "012-003456". Values wider than the mask are not cut, so
    ''' serie 1234 prints as "1234".
    ''' </summary>
    Public Shared Function ConcatenarNumeroDocumento(serie As Integer, numero As Integer, documento As String) As String

        Dim td = String.Empty
        Select Case documento
            Case "067", "001"
                td = "FT "
            Case "068", "002"
                td = "BV "
            Case "005"
                td = "GR "
        End Select

        Dim numeroFinal As String = td & String.Format("{0:000}", serie) & "-" & String.Format("{0:000000}", numero)
        Return numeroFinal
    End Function


    Public Shared Function Nuevo_Movimiento(ByVal BE As List(Of TelviZo.BusinessEntities.Documento_Transaccion_BE.MovimientoBE), ByVal Cheque As Integer _
                                           , ByVal IdCompensacion As Integer, ByVal IdLiquidacion As Integer, ByVal IdFinanciamiento As Integer _
                                           , ByVal Chequera As Boolean, ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        ' Counts the items queued for insert; the batch result is later compared with this count.
        Dim retorno As Int32 = 0
        Dim ssql As String
        Dim contador As Integer = 0
        ' Keyed by idtransaccion as a string and shared by every item of this call, so several
        ' items for the same transaction get distinct numbers.
        Dim ultimoMovimiento As New Dictionary(Of String, Integer)
        Try
            ssql = ""
            Dim sQryMovimiento As String = ""
            ' With BE Nothing, nothing is queued and the function returns True without running any
            ' SQL.
            If Not IsNothing(BE) Then
                For Each item In BE
                    ' Every inserted row therefore carries idauditoria 0, whatever the caller set.
                    item.idauditoria = 0
                    retorno += 1
                    ' The new movement number is the highest number already stored for this
                    ' idtransaccion, or already given to an earlier item of this list, plus one,
                    ' or 1 when it has none. The read uses the caller's
                    ' transaction, so rows that transaction has written are counted.
                    sQryMovimiento = "SELECT TOP 1 movimiento" & _
                                       " FROM movimiento_documento" & _
                                       " WHERE idtransaccion=@idtransaccion" & _
                                       " ORDER BY movimiento DESC"
                    dbCommand = db.GetSqlStringCommand(sQryMovimiento)
                    db.AddInParameter(dbCommand, "@idtransaccion", DbType.String, CStr(item.idtransaccion))
                    dbCommand.CommandTimeout = 100000000
                    Using dr As DbDataReader = db.ExecuteReader(dbCommand, transaction)
                        If dr.HasRows Then
                            ' The query returns at most one row, so this loop sets contador to
                            ' that highest stored number plus one.
                            While dr.Read
                                contador = dr.Item("movimiento") + 1
                            End While
                        Else
                            contador = 1
                        End If
                    End Using
                    contador = Util.SiguienteEnLote(ultimoMovimiento, CStr(item.idtransaccion), contador)
                    dbCommand.Dispose()
                    sQryMovimiento = ""
                    ' All inserts are concatenated into one batch string. Text values have single
                    ' quotes doubled, and empty strings or zero numbers become NULL.
                    ' codigo_empresa is the idempresa setting with a leading "0", while idempresa
                    ' further on uses the setting as is.
                    ssql = ssql & "INSERT INTO movimiento_documento (" & _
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
                                ",numero_cheque" & _
                                ",banco_cheque" & _
                                ",iddistribucion" & _
                                ",codigo_moneda_cheque" & _
                                ",flag_cheque" & _
                                ",idtransaccion_notacredito" & _
                                ",fecha_creacion, usuario_creacion, maquina_creacion " & _
                                ",FLAG_DEVOLUCION_DINERO " & _
                                ")" & _
                                "VALUES ('0" & ConfigurationManager.AppSettings("idempresa") & "'," & _
                                "'" & Replace(CStr(item.idtransaccion), "'", "''") & "'" & _
                                ",'" & contador & "'," & _
                                "" & IIf(item.codigo_banco = "", "NULL", "'" & Replace(item.codigo_banco, "'", "''") & "'") & "," & _
                                "" & IIf(item.cuenta_banco = "", "NULL", "'" & Replace(item.cuenta_banco, "'", "''") & "'") & "," & _
                                "" & IIf(item.secuencia = 0, "NULL", "'" & item.secuencia & "'") & "," & _
                                 "'"
                    ' Only the date part of fecha is passed to Definiciones.MiFecha, so the time
                    ' of day is dropped before formatting.
                    ssql = ssql & Definiciones.MiFecha(item.fecha.Date) & "'" & _
                                ",'" & item.importe & "'," & _
                                "'" & item.importe_mn & "'" & _
                                ",'" & item.importe_me & "'," & _
                                "'" & item.tipo_cambio & "'" & _
                                ",'" & item.dif_tc & "'," & _
                                "'" & Replace(item.codigo_moneda, "'", "''") & "'" & _
                                ",'" & item.idauditoria & "',"
                    ' The compensation, liquidation and financing ids apply to every row of this
                    ' call, and each becomes NULL when 0. An empty flag_retencion is stored as
                    ' 'N'. Cheque dates equal to the default DateTime become NULL; otherwise the
                    ' first 8 characters of the formatted date are stored.
                    ssql = ssql & "" & IIf(IdCompensacion = 0, "NULL", "'" & IdCompensacion & "'") & "," & _
                            "" & IIf(IdLiquidacion = 0, "NULL", "'" & IdLiquidacion & "'") & "," & _
                            "'" & ConfigurationManager.AppSettings("idempresa") & "'," & _
                            "" & IIf(IdFinanciamiento = 0, "NULL", "'" & IdFinanciamiento & "'") & "," & _
                            "'" & IIf(item.flag_retencion = "", "N", Replace(item.flag_retencion, "'", "''")) & "'" & _
                            "," & IIf(item.codigo_forma_pagoventa = "", "NULL", "'" & Replace(item.codigo_forma_pagoventa, "'", "''") & "'") & "," & _
                            "" & IIf(item.flag_pos = "", "NULL", "'" & Replace(item.flag_pos, "'", "''") & "'") & "," & _
                            "" & IIf(item.fecha_emision_cheque = #12:00:00 AM#, "NULL", "'" & Left(Definiciones.MiFecha(item.fecha_emision_cheque), 8) & "'") & "," & _
                            "" & IIf(item.fecha_cobranza_cheque = #12:00:00 AM#, "NULL", "'" & Left(Definiciones.MiFecha(item.fecha_cobranza_cheque), 8) & "'") & "," & _
                            "" & IIf(item.numero_cheque = Nothing, "NULL", "'" & Replace(item.numero_cheque, "'", "''") & "'") & "," & _
                            "" & IIf(item.banco_cheque = "", "NULL", "'" & Replace(item.banco_cheque, "'", "''") & "'") & "," & _
                            "" & IIf(item.iddistribucion = 0, "NULL", "'" & item.iddistribucion & "'") & "," & _
                            "" & IIf(item.codigo_moneda_cheque = "", "NULL", "'" & Replace(item.codigo_moneda_cheque, "'", "''") & "'") & "," & _
                            "" & IIf(item.flag_cheque = "", "NULL", "'" & Replace(item.flag_cheque, "'", "''") & "'") & "," & _
                            "" & IIf(item.idtransaccion_notacredito = 0, "NULL", "'" & item.idtransaccion_notacredito & "'") & "" & _
                            "," & _
                            "getdate(), '" & ConfigurationManager.AppSettings("usuario_id") & "','" & Replace(Definiciones.Maquina, "'", "''") & "' " & _
                            "," & _
                            "" & IIf(item.FLAG_DEVOLUCION_DINERO = "", "NULL", "'" & Replace(item.FLAG_DEVOLUCION_DINERO, "'", "''") & "'") & "" & _
                            "); "
                Next

            End If
            ' ssql is still empty when BE is Nothing or an empty list; both cases count as
            ' success.
            If ssql = "" Then
                Return True
            Else
                dbCommand = db.GetSqlStringCommand(ssql)
                dbCommand.CommandTimeout = 100000000
                Dim retorno2 As Int32 = 0
                ' One round trip runs every queued INSERT under the caller's transaction. If it
                ' fails, the error surfaces through the Catch, and committing or rolling back
                ' stays with the caller.
                retorno2 = db.ExecuteNonQuery(dbCommand, transaction)

                ' Succeeds when the reported rows affected reach at least one per queued item, for
                ' example 3 items and a count of 3 or more.
                If retorno2 >= retorno Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            ' Only the message is carried into the new exception, so the original type and stack
            ' trace do not reach the caller.
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
