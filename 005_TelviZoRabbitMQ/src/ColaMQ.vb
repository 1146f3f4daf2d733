Imports RabbitMQ.Client
Imports Newtonsoft.Json

Namespace RabbitMQ

    ''' <summary>
    ''' What the senders share: the connection to the RabbitMQ server named in the program's
    ''' settings (appSettings "conexion_rabbitmq", an amqp:// address; without it the client's
    ''' defaults, localhost with guest/guest), the publishing, and the record of each message in the
    ''' QUEUE_MQ table of the SQL connection the caller hands.
    ''' </summary>
    Friend Class ColaMQ

        Friend Shared Function Json(ByVal entidad As Object) As String
            Return JsonConvert.SerializeObject(entidad)
        End Function

        ''' <summary>
        ''' Sends txt with its detail "IDORDER,group". When its first part is not a number (a
        ''' document key such as "01F001123"), the message takes the next IDORDER of its queue in
        ''' QUEUE_MQ. With a SQL connection the message is recorded there (validado as given) in
        ''' the same transaction, which is committed only once the server has confirmed the message.
        ''' </summary>
        Friend Shared Sub Enviar(ByVal exchange As String, ByVal queue As String, ByVal routing As String, ByVal txt As String, ByVal detalle As String, ByVal conexion As String, ByVal maquina As String, ByVal validado As String)
            Dim partes() As String = (detalle & "").Split(","c)
            Dim idorder As String = partes(0).Trim()
            Dim grupo As String = If(partes.Length > 1, partes(1).Trim(), "")

            If String.IsNullOrEmpty(conexion) Then
                Publicar(exchange, queue, routing, txt, idorder, grupo, maquina, Hash(queue, idorder, grupo, txt))
                Exit Sub
            End If

            Using cn As New SqlConnection(conexion)
                cn.Open()
                Using tx As SqlTransaction = cn.BeginTransaction()
                    If Not IsNumeric(idorder) Then
                        Using cmd As New SqlCommand("SELECT ISNULL(MAX(IDORDER),0)+1 FROM QUEUE_MQ WHERE [queue]=@queue", cn, tx)
                            cmd.Parameters.AddWithValue("@queue", queue)
                            idorder = cmd.ExecuteScalar().ToString()
                        End Using
                    End If

                    Dim idhash As String = Hash(queue, idorder, grupo, txt)
                    Using cmd As New SqlCommand("INSERT INTO QUEUE_MQ ([queue],[IDORDER],[fecha],[group],[txt],[idqueue],[MAQUINA],[validado],[IDHASH]) " &
                                                "VALUES (@queue,@IDORDER,@fecha,@group,@txt,1,@MAQUINA,@validado,@IDHASH)", cn, tx)
                        cmd.Parameters.AddWithValue("@queue", queue)
                        cmd.Parameters.AddWithValue("@IDORDER", CLng(idorder))
                        cmd.Parameters.AddWithValue("@fecha", Now)
                        cmd.Parameters.AddWithValue("@group", grupo)
                        cmd.Parameters.AddWithValue("@txt", txt)
                        cmd.Parameters.AddWithValue("@MAQUINA", If(maquina, ""))
                        cmd.Parameters.AddWithValue("@validado", validado)
                        cmd.Parameters.AddWithValue("@IDHASH", idhash)
                        cmd.ExecuteNonQuery()
                    End Using

                    Publicar(exchange, queue, routing, txt, idorder, grupo, maquina, idhash)
                    tx.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Publishes to a durable queue of that name (exchange "", routing key queue). When an
        ''' exchange is given it is declared fanout, with the durable queue bound to it, so nothing
        ''' published is lost before its reader binds its own. The detail goes in the headers.
        ''' </summary>
        Private Shared Sub Publicar(ByVal exchange As String, ByVal queue As String, ByVal routing As String, ByVal txt As String, ByVal idorder As String, ByVal grupo As String, ByVal maquina As String, ByVal idhash As String)
            Dim factory As New ConnectionFactory()
            Dim direccion As String = ConfigurationManager.AppSettings("conexion_rabbitmq")
            If Not String.IsNullOrEmpty(direccion) Then factory.Uri = New Uri(direccion)

            Using cn As IConnection = factory.CreateConnection()
                Using canal As IModel = cn.CreateModel()
                    canal.ConfirmSelect()
                    canal.QueueDeclare(queue, True, False, False, Nothing)
                    If exchange <> "" Then
                        canal.ExchangeDeclare(exchange, ExchangeType.Fanout, True, False, Nothing)
                        canal.QueueBind(queue, exchange, "", Nothing)
                    Else
                        routing = queue
                    End If

                    Dim props As IBasicProperties = canal.CreateBasicProperties()
                    props.Persistent = True
                    props.ContentType = "application/json"
                    props.MessageId = idhash
                    props.Headers = New Dictionary(Of String, Object) From {{"IDORDER", idorder}, {"group", grupo}, {"MAQUINA", If(maquina, "")}}
                    canal.BasicPublish(exchange, routing, props, New ReadOnlyMemory(Of Byte)(Encoding.UTF8.GetBytes(txt)))
                    canal.WaitForConfirmsOrDie(TimeSpan.FromSeconds(30))
                End Using
            End Using
        End Sub

        Private Shared Function Hash(ByVal queue As String, ByVal idorder As String, ByVal grupo As String, ByVal txt As String) As String
            Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(queue & "|" & idorder & "|" & grupo & "|" & txt))).Replace("-", "")
            End Using
        End Function

    End Class

End Namespace
