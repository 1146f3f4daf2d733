Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary
Imports TelviZo.BusinessEntities


Partial Public Class Pedidos_DAO

    ''' <summary>
    ''' Returns one row per order line, joining the line to its order header (B), product (C),
    ''' customer (D) and branch (E). Only products whose FLAG_NO_KARDEX is null or 'N' are kept.
    ''' Besides the raw columns, it splits the free-text D.DIRECCION_ENTREGA into a recipient, an
    ''' identity number, a phone number and address pieces.
    ''' </summary>
    Public Function traerPedidosDetalle(ByVal desde As DateTime, ByVal hasta As DateTime, ByVal filtro As String) As DataTable

        Dim db As New Data.Sql.SqlDatabase(General.Conexion())
        Dim dbCommand As Common.DbCommand, sqlCommand As String
        Dim c = ""
        c = """"
        ' For entregar_a, when 'ENTREGAR A:' is absent the customer name D.PERSONA is used.
        ' Otherwise the text starts 12 characters after the marker, which is 11 characters plus a
        ' space. It runs up to ' NUMERO IDENTIDAD', or for 10000 characters when that marker is
        ' missing, and is then trimmed. With the first marker at position 14 and the second at 40,
        ' it takes 40 - 26 = 14 characters from position 26. identidad works the same way: it
        ' starts 16 after 'NUMERO IDENTIDAD', ends at ', CON CELULAR' and falls back to
        ' D.NUMERO_IDENTIDAD. celular starts 13 after ', CON CELULAR', runs to the end and falls
        ' back to D.MOVIL.
        sqlCommand = "SELECT A.idpedido, E.sucursal, B.idorder, A.codigo_producto, C.producto, A.cantidad, B.idpersona, D.persona, D.direccion_entrega, D.movil " & _
                           ",CASE (CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA ) ) WHEN 0 THEN D.PERSONA " & _
                             "ELSE LTRIM(RTRIM( SUBSTRING (D.DIRECCION_ENTREGA, (CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA ) + 12 ), " & _
                            "(CASE (CHARINDEX( 'NUMERO IDENTIDAD', D.DIRECCION_ENTREGA ) ) " & _
                                        "WHEN 0 THEN 10000 " & _
                                        "ELSE (CHARINDEX( ' NUMERO IDENTIDAD', D.DIRECCION_ENTREGA ) ) END ) " & _
                              "- (CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA ) + 12 ) ) )) END " & _
                           "AS 'entregar_a', CASE (CHARINDEX( 'NUMERO IDENTIDAD', D.DIRECCION_ENTREGA ) ) " & _
                           "WHEN 0 THEN D.NUMERO_IDENTIDAD " & _
                             "ELSE LTRIM(RTRIM( SUBSTRING (D.DIRECCION_ENTREGA, (CHARINDEX( 'NUMERO IDENTIDAD', D.DIRECCION_ENTREGA ) + 16 ), " & _
                            "(CASE (CHARINDEX( ', CON CELULAR', D.DIRECCION_ENTREGA ) ) " & _
                                        "WHEN 0 THEN 10000 " & _
                                        "ELSE (CHARINDEX( ', CON CELULAR', D.DIRECCION_ENTREGA ) ) END ) " & _
                              "- (CHARINDEX( 'NUMERO IDENTIDAD', D.DIRECCION_ENTREGA ) + 16 ) ) )) END " & _
                           "AS 'identidad', CASE (CHARINDEX( ', CON CELULAR', D.DIRECCION_ENTREGA ) ) " & _
                             "WHEN 0 THEN D.MOVIL " & _
                             "ELSE LTRIM(RTRIM( SUBSTRING (D.DIRECCION_ENTREGA, (CHARINDEX( ', CON CELULAR', D.DIRECCION_ENTREGA ) + 13 ), " & _
                             "Len(D.DIRECCION_ENTREGA) ) )) END " & _
                           "AS 'celular'" & _
                           ", 'direccion_entrega2' = CASE CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA ) " & _
                             "WHEN 0 THEN D.direccion_entrega " & _
                             "ELSE SUBSTRING(D.direccion_entrega,0,CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA )) END" & _
                           ", 'direccion_entrega21' = SUBSTRING(CASE CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA ) " & _
                             "WHEN 0 THEN D.direccion_entrega " & _
                             "ELSE SUBSTRING(D.direccion_entrega,0,CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA )) END,0,44)" & _
                           ", 'direccion_entrega22' = SUBSTRING(CASE CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA ) " & _
                             "WHEN 0 THEN D.direccion_entrega " & _
                             "ELSE SUBSTRING(D.direccion_entrega,0,CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA )) END,44,44)" & _
                           ", 'direccion_entrega23' = SUBSTRING(CASE CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA ) " & _
                             "WHEN 0 THEN D.direccion_entrega " & _
                             "ELSE SUBSTRING(D.direccion_entrega,0,CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA )) END,88,44)" & _
                           ", 'direccion_entrega24' = SUBSTRING(CASE CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA ) " & _
                             "WHEN 0 THEN D.direccion_entrega " & _
                             "ELSE SUBSTRING(D.direccion_entrega,0,CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA )) END,132,44)" & _
                           ", 'direccion_entrega25' = SUBSTRING(CASE CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA ) " & _
                             "WHEN 0 THEN D.direccion_entrega " & _
                             "ELSE SUBSTRING(D.direccion_entrega,0,CHARINDEX( 'ENTREGAR A:', D.DIRECCION_ENTREGA )) END,176,44) " & _
                           "FROM PEDIDO_DETALLE A WITH (NOLOCK) " & _
                           "INNER JOIN PEDIDO_CABECERA B WITH (NOLOCK) ON A.IDPEDIDO = B.IDPEDIDO " & _
                           "INNER JOIN PRODUCTOS C WITH (NOLOCK) ON A.CODIGO_PRODUCTO = C.CODIGO_PRODUCTO " & _
                           "INNER JOIN M_PERSONAS D WITH (NOLOCK) ON B.IDPERSONA = D.IDPERSONA " & _
                           "INNER JOIN M_SUCURSALES E WITH (NOLOCK) ON B.IDALMACEN = E.IDALMACEN " & _
                           "WHERE ISNULL(C.FLAG_NO_KARDEX, 'N') = 'N' "
        ' The date range applies only when both dates differ from Nothing, which for DateTime is
        ' DateTime.MinValue. Setting only one bound applies no date filter at all. The first 8
        ' characters of Definiciones.MiFecha are placed in quotes and compared with the
        ' unqualified column fecha.
        If desde <> Nothing And hasta <> Nothing Then
            sqlCommand = sqlCommand & " and fecha between '" & Definiciones.MiFecha(desde).Substring(0, 8) & "' and '" & Definiciones.MiFecha(hasta).Substring(0, 8) & "'"
        End If

        ' filtro is appended verbatim after ' and ', so it must be a complete SQL condition
        ' written against the aliases A to E used above.
        If filtro <> "" Then sqlCommand = sqlCommand & " and " & filtro

        dbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            ' CommandTimeout is in seconds, so this value leaves long-running reports effectively
            ' without a timeout.
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Rewrapping keeps only the message. The original exception type, inner exception and
            ' stack trace do not reach the caller.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per order header of the company set in the idempresa app setting, newest
    ''' idpedido first. Left joins keep orders whose currency, customer, state, payment form or zona
    ''' is missing, with nulls in those columns. Same filters and error handling as
    ''' traerPedidosDetalle.
    ''' </summary>
    Public Function traerPedidos_Online(ByVal desde As DateTime, ByVal hasta As DateTime, ByVal filtro As String) As DataTable

        Dim db As New Data.Sql.SqlDatabase(General.Conexion())
        Dim dbCommand As Common.DbCommand, sqlCommand As String
        Dim c = ""
        c = """"

        ' importe_total and cantidad are recomputed as sums over the order's pedido_detalle rows
        ' rather than read from the header. An order without lines gets NULL for both.
        ' fecha_aprobacion is the latest auditoria_movimientos date with the approval glosa, or
        ' NULL if none exists. flag_cola comes from the order's PEDIDO_TIPO. It becomes 'N' when
        ' that flag is null, but NULL when the order has no matching type row.
        sqlCommand = "select c.NUMERO_IDENTIDAD ,fecha,a.idpedido,a.idempresa,a.idsucursal,numero_serie	 ,numero_pedido	 ,orden_cliente	 " & _
                    ",local=(select nombre_local from m_personas_locales with (nolock) where idlocal=a.idlocal) " & _
                    ",codigo_documento " & _
                    ",almacen=(select almacen from almacenes with (nolock) where idalmacen=a.idalmacen) " & _
                    ",vendedor=(select vendedor from clientes_vendedores with (nolock) where idvendedor=a.idvendedor) " & _
                    ",idlista	 ,porcentaje_impuesto	 ,importe_neto	 ,importe_descuento	 " & _
                    ",importe_impuesto	 ,importe_total=(select sum(importe_total) from pedido_detalle with (nolock) where idpedido=a.idpedido) " & _
                    "	 ,codigo_documento_generar	 ,importe_inafecto	 ,comentario	 ,flag_aprobado	 " & _
                    ",a.idauditoria	 ,orden_cliente	 ,b.moneda ,persona ,d.estado ,e.forma_pago " & _
                    ",cantidad=(select sum(cantidad) from pedido_detalle with (nolock) where idpedido=a.idpedido) " & _
                    ",a.codigo_estado " & _
                    ",a.codigo_moneda " & _
                    ",a.codigo_forpag " & _
                    ",a.idalmacen " & _
                    ",a.idvendedor " & _
                    ",a.flag_precio_imponible " & _
                    ",a.idpersona " & _
                    ",a.comentario " & _
                    ", a.IDECOMMERCE, ISNULL(a.IDORDER,0) AS IDORDER " & _
                    ",a.flag_canje_letras " & _
                    ",f.zona " & _
                    ", A.idpedido_tipo " & _
                    ",fecha_aprobacion = ( select top 1 x1.fecha from auditoria_movimientos x1 with (nolock) where x1.idauditoria = a.idauditoria and x1.glosa = 'APROBACIÓN DE PEDIDO' order by x1.fecha desc ) " & _
                    ",porc_descuento,metodo_pago,payment_gateway," & _
                    "  isnull(vales,'') as vales  " & _
                    " , flag_cola =(select  isnull(bx.flag_cola,'N') from pedido_cabecera ax" & _
                    " inner join PEDIDO_TIPO bx on bx.IDPEDIDO_TIPO= ax.IDPEDIDO_TIPO where ax.IDPEDIDO= a.IDPEDIDO)" & _
                    " from pedido_cabecera a with (nolock)" & _
                    " left join m_moneda b with (nolock) on a.codigo_moneda=b.codigo_moneda" & _
                    " left join m_personas c with (nolock) on  c.idpersona=a.idpersona" & _
                    " left join m_estados d with (nolock) on a.codigo_estado=d.codigo_estado" & _
                    " left join m_formapago  e with (nolock) on a.codigo_forpag = e.codigo_forpag" & _
                    " left join planificacion_zona f with (nolock) on c.idzona = f.idzona" & _
                    " where a.idempresa=@1 "


        If desde <> Nothing And hasta <> Nothing Then
            sqlCommand = sqlCommand & " and fecha between '" & Definiciones.MiFecha(desde).Substring(0, 8) & "' and '" & Definiciones.MiFecha(hasta).Substring(0, 8) & "'"
        End If

        If filtro <> "" Then sqlCommand = sqlCommand & " and " & filtro

        ' The ORDER BY is added after filtro, so filtro must not contain its own ORDER BY or
        ' anything that ends the WHERE clause.
        sqlCommand = sqlCommand & " order by a.idpedido desc"

        dbCommand = db.GetSqlStringCommand(sqlCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            ' @1 is the only bound parameter. Its value is the raw string from the idempresa app
            ' setting, sent as an Int parameter.
            dbCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            dbCommand.Parameters("@1").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Function traerSeparacionPoriD(ByVal id As Integer) As BusinessEntities.Pedidos_BE
        Dim Entidad As BusinessEntities.Pedidos_BE
        Dim db As New Data.Sql.SqlDatabase(General.Conexion())
        Dim dbCommand As Common.DbCommand, sqlCommand As String

        sqlCommand = "  "

        dbCommand = db.GetSqlStringCommand(sqlCommand)
        Entidad = New BusinessEntities.Pedidos_BE
        Try
            dbCommand.CommandTimeout = 100000000

            Using r As Common.DbDataReader = db.ExecuteReader(dbCommand)
                If r.HasRows Then
                    While r.Read
                    End While
                End If
            End Using

            Return Entidad

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes an order's lines and then its header in one transaction on a dedicated connection.
    ''' Returns True when anything was removed, False when nothing matched.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer) As Boolean
        Dim db As New Data.Sql.SqlDatabase(General.Conexion())
        Dim dbCommand As Common.DbCommand, sqlCommand As String

        Try
            Using dbConnection As Common.DbConnection = db.CreateConnection
                dbConnection.Open()
                Dim dbTransaction As Common.DbTransaction = dbConnection.BeginTransaction

                Try

                    ' Both statements run in a single batch with the same @1. The detail rows are
                    ' removed before the header row that they reference through idpedido.
                    sqlCommand = "delete from pedido_detalle where idpedido=@1;delete from pedido_cabecera where idpedido=@1"

                    dbCommand = db.GetSqlStringCommand(sqlCommand)
                    dbCommand.CommandTimeout = 100000000
                    dbCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    dbCommand.Parameters("@1").Value = id

                    ' ExecuteNonQuery reports the rows affected by both statements together. For
                    ' example, 3 lines plus 1 header give 4, and a header without lines still
                    ' gives 1; in both cases the transaction commits. An unknown id gives 0, so
                    ' the empty transaction is rolled back and False is returned.
                    If db.ExecuteNonQuery(dbCommand, dbTransaction) >= 1 Then
                        dbTransaction.Commit()
                        Return True
                    Else
                        dbTransaction.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    ' Rolling back here undoes a detail delete that succeeded when the header
                    ' delete then fails, so lines are never left removed from a surviving header.
                    ' The Using block then closes the connection.
                    dbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            ' This outer handler also catches the exception rethrown at the inner handler and
            ' wraps it a second time, again keeping only the message.
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
