' Reads a pedido header and its lines from SQL Server, and turns a pedido's lines into reposicion
' headers and details. Obtener_Cabecera loads one header into a Pedidos_BE, and
' Listar_Todos_Detalles returns the lines as a DataTable. AgregarTransferencia takes a Pedidos_BE
' and a table with idcategoria, codigo_producto and cantidad columns, which Listar_Todos_Detalles
' also returns. It writes through Reposiciones_DAO inside the caller's transaction, one header per
' category, with categories over 30 lines split across further headers. The target local comes
' from the idempresa app setting and the pedido's interface id, and is written back into
' BE.IDLOCAL.
Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Pedidos_DAO


    ''' <summary>
    ''' Creates the reposicion records for a pedido: it picks the target local, groups the lines of
    ''' TB by idcategoria, and saves headers and details through Reposiciones_DAO using the given
    ''' transaction. BE is changed in place, because IDLOCAL is overwritten for the mapped company
    ''' and interface pairs.
    ''' </summary>
    Public Shared Function AgregarTransferencia(ByVal BE As Pedidos_BE, ByVal TB As DataTable, ByVal transaction As DbTransaction, secuencia As Integer) As Boolean
        Dim resultado As Boolean
        Dim _Reposiciones_Cabecera_BE As New ReposicionesCabecera_BE
        Dim _Reposiciones_Detalle_BE As New ReposicionesDetalle_BE
        Dim codigo_local As String


        ' TB_STOCK_LOCAL gets at most one row below, so the header loop further down runs once, or
        ' not at all if building that row failed.
        Dim TB_STOCK_LOCAL As New DataTable
        TB_STOCK_LOCAL.Columns.Add("codigo", GetType(System.String))
        TB_STOCK_LOCAL.Columns.Add("local_origen", GetType(System.String))
        TB_STOCK_LOCAL.Columns.Add("local_destino", GetType(System.String))
        TB_STOCK_LOCAL.Columns.Add("abreviado", GetType(System.String))
        TB_STOCK_LOCAL.Columns.Add("idempresa", GetType(Integer))
        TB_STOCK_LOCAL.AcceptChanges()

        Dim idempresa As Integer
        ' The app setting is converted implicitly to Integer outside any Try, so a missing or
        ' non-numeric value fails here before anything is written.
        idempresa = System.Configuration.ConfigurationManager.AppSettings("idempresa")

        Dim _codigo_empresa As New Collection

        Try
            ' Each company maps interface 1 and interface 3 to a fixed local code and IDLOCAL. Any
            ' other interface, or company 4, leaves codigo_local unset and BE.IDLOCAL as it came
            ' in.
            Select Case idempresa
                Case 1
                    If BE.IDINTERFACE_PEDIDO = 1 Then
                        codigo_local = "1903"
                        BE.IDLOCAL = 271

                    ElseIf BE.IDINTERFACE_PEDIDO = 3 Then '3 = tiendas ok
                        codigo_local = "1904"
                        BE.IDLOCAL = 272
                    End If
                Case 3
                    If BE.IDINTERFACE_PEDIDO = 1 Then
                        codigo_local = "1901"
                        BE.IDLOCAL = 257
                    ElseIf BE.IDINTERFACE_PEDIDO = 3 Then '3 = tiendas ok
                        codigo_local = "1902"
                        BE.IDLOCAL = 258
                    End If

                Case 4

                Case 5
                    If BE.IDINTERFACE_PEDIDO = 1 Then
                        codigo_local = "1905"
                        BE.IDLOCAL = 317
                    ElseIf BE.IDINTERFACE_PEDIDO = 3 Then '3 = tiendas ok
                        codigo_local = "1906"
                        BE.IDLOCAL = 318
                    End If
            End Select

            ' Any exception in this block is only written to the console. If the row is never
            ' added, the header loop does nothing and the method returns False.
            Dim DRC As DataRow

            DRC = TB_STOCK_LOCAL.NewRow

            DRC("codigo") = codigo_local
            DRC("abreviado") = "MAYORISTA ITINERANTE"
            ' The origin local is fixed at 31 whatever the company. The destination is the IDLOCAL
            ' chosen above.
            DRC("local_origen") = 31
            DRC("local_destino") = BE.IDLOCAL
            DRC("idempresa") = BE.IDEMPRESA

            TB_STOCK_LOCAL.Rows.Add(DRC)

        Catch ex As Exception
            Console.Write(ex.Message)
        End Try

        Dim codigo_empresa As String
        Try

            ' This collects the distinct categories of TB in first-seen order. The Collection is
            ' keyed by the category text, so Contains tests the key and a repeated category is
            ' added only once.
            For Each row In TB.Rows
                Try
                    codigo_empresa = row("idcategoria")
                    If Not _codigo_empresa.Contains(codigo_empresa) Then
                        _codigo_empresa.Add(codigo_empresa, codigo_empresa)
                    End If
                Catch ex As Exception
                    ' A row whose idcategoria cannot be read as a string is logged and skipped, so
                    ' its lines never get a header.
                    Console.Write(ex.Message)
                End Try
            Next

        Catch ex As Exception
            Console.Write(ex.Message)
        End Try

        Dim idReposicion As New Integer
        For Each DR As DataRow In TB_STOCK_LOCAL.Rows
            idReposicion = 0

            ' One header BE is filled once and reused for every category. Each Nuevo_Cabecera call
            ' inserts the same field values and returns a new id.
            _Reposiciones_Cabecera_BE.IdReposicion = 0
            _Reposiciones_Cabecera_BE.Fecha_Emision = Now
            _Reposiciones_Cabecera_BE.Fecha_Vence = DateAdd(DateInterval.Day, 15, Now)
            ' A pedido without a warehouse (IDALMACEN = 0) takes warehouse 116 as the origin.
            _Reposiciones_Cabecera_BE.IdAlmacen_Origen = IIf(BE.IDALMACEN = 0, 116, BE.IDALMACEN)
            _Reposiciones_Cabecera_BE.Codigo_Estado = "01"
            _Reposiciones_Cabecera_BE.IdLocal = BE.IDLOCAL
            _Reposiciones_Cabecera_BE.Flag_Automatico = "N"
            _Reposiciones_Cabecera_BE.Usuario_Creacion = System.Configuration.ConfigurationManager.AppSettings.Item("usuario_id")
            _Reposiciones_Cabecera_BE.Usuario_Maquina = Definiciones.Maquina
            _Reposiciones_Cabecera_BE.Fecha_Creacion = Now()
            _Reposiciones_Cabecera_BE.IdTipo = 3

            ' The gloss is the fixed abbreviation, plus " | " and the agency identifier when there
            ' is one. For example, "MAYORISTA ITINERANTE | X", or just "MAYORISTA ITINERANTE" when
            ' IDENTIFICADO is empty.
            _Reposiciones_Cabecera_BE.Glosa = TB_STOCK_LOCAL.Rows(0)("abreviado") & _
            IIf(BE.IDENTIFICADO = "", "", " | " & BE.IDENTIFICADO)

            _Reposiciones_Cabecera_BE.IdEmpresa = BE.IDEMPRESA
            _Reposiciones_Cabecera_BE.IdPedido = BE.IDPEDIDO
            _Reposiciones_Cabecera_BE.Ubigeo_Dinet = BE.UBIGEO_DINET
            _Reposiciones_Cabecera_BE.IdInterface = BE.IDINTERFACE_PEDIDO

            For Each o In _codigo_empresa
                Dim cont As Integer = 0
                ' The category value is concatenated unquoted into the filter expression, so it is
                ' compared as written. The count only decides whether this category needs a
                ' header.
                For Each row As DataRow In TB.Select("idcategoria =" & o)
                    cont = cont + 1
                Next
                If cont > 0 Then
                    ' idReposicion is the new header id. It stays 0 if no header was created, and
                    ' in that case no details are written for this category.
                    idReposicion = Reposiciones_DAO.Nuevo_Cabecera(_Reposiciones_Cabecera_BE, transaction)
                End If

                If idReposicion <> 0 And cont > 0 Then
                    Dim item As Integer = 0
                    Dim detalles As New List(Of ReposicionesDetalle_BE)

                    For Each fila As DataRow In TB.Select("idcategoria =" & o)
                        _Reposiciones_Detalle_BE = New ReposicionesDetalle_BE
                        item = item + 1
                        ' Each header holds at most 30 items. With 65 lines in one category:
                        ' header A gets rows 1–30; row 31 flushes those 30, opens header B and is
                        ' saved alone as item 1; rows 32–60 become items 2–30. Row 61 opens header
                        ' C the same way, and rows 62–65 end as items 2–5. That gives 30, 30 and 5
                        ' lines.
                        If item <= 30 Then
                            _Reposiciones_Detalle_BE.IdReposicion = idReposicion
                            _Reposiciones_Detalle_BE.IdItem = item
                            _Reposiciones_Detalle_BE.Codigo_Producto = fila("codigo_producto").ToString().ToUpper()
                            _Reposiciones_Detalle_BE.Cantidad = fila("cantidad")
                            _Reposiciones_Detalle_BE.Cantidad_Atendida = fila("cantidad")
                            _Reposiciones_Detalle_BE.Cantidad_Asignada = fila("cantidad")
                            _Reposiciones_Detalle_BE.Cantidad_Entregada = 0
                            _Reposiciones_Detalle_BE.Cantidad_Despachada = 0
                            detalles.Add(_Reposiciones_Detalle_BE)
                        Else
                            ' The collected lines still carry the previous idReposicion, so they must be
                            ' saved before Nuevo_Cabecera replaces it.
                            resultado = Reposiciones_DAO.Nuevo_Detalle(detalles, transaction)
                            idReposicion = Reposiciones_DAO.Nuevo_Cabecera(_Reposiciones_Cabecera_BE, transaction)
                            detalles.Clear()
                            ' The row that overflowed is written at once, as item 1 of the new
                            ' header, in its own single-item batch.
                            _Reposiciones_Detalle_BE.IdReposicion = idReposicion
                            _Reposiciones_Detalle_BE.IdItem = 1
                            _Reposiciones_Detalle_BE.Codigo_Producto = fila("codigo_producto").ToString().ToUpper()
                            _Reposiciones_Detalle_BE.Cantidad = fila("cantidad")
                            _Reposiciones_Detalle_BE.Cantidad_Atendida = fila("cantidad")
                            _Reposiciones_Detalle_BE.Cantidad_Asignada = fila("cantidad")
                            _Reposiciones_Detalle_BE.Cantidad_Entregada = 0
                            _Reposiciones_Detalle_BE.Cantidad_Despachada = 0
                            detalles.Add(_Reposiciones_Detalle_BE)
                            resultado = Reposiciones_DAO.Nuevo_Detalle(detalles, transaction)
                            detalles.Clear()
                            ' Resetting to 1 makes the next row item 2 under the new header, so
                            ' each further header also reaches 30 items before splitting.
                            item = 1
                        End If
                    Next

                    ' This saves the last partial batch of the category, the rows collected since
                    ' the most recent header.
                    If detalles.Count > 0 Then
                        resultado = Reposiciones_DAO.Nuevo_Detalle(detalles, transaction)
                    End If
                End If
            Next
        Next


        ' The result is whatever the last Nuevo_Detalle call returned, or False if no detail was
        ' ever saved. Earlier results are overwritten.
        Return resultado


    End Function

    ''' <summary>
    ''' Loads one pedido header by id into a Pedidos_BE. NULL columns are replaced with 0, "", "N"
    ''' or Nothing. A pedido that is not found comes back as a BE with IDPEDIDO = 0, not as Nothing.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal IdPedido As Integer) As Pedidos_BE

        ' identificado comes from a correlated lookup on the pedido's agency in
        ' pedido_agencia_transporte. All reads use nolock, so they do not wait on concurrent
        ' writers.
        Dim cadena As String = "SELECT  identificado = ( select identificado from pedido_agencia_transporte where idagencia = a.idagencia ) ,idpedido,idempresa,numero_serie,numero_pedido,codigo_documento,idpersona,codigo_moneda,codigo_forpag,idalmacen,idvendedor" & _
                   " ,idsucursal,idlista,porcentaje_impuesto,importe_neto,importe_descuento,importe_impuesto,importe_total,codigo_documento_generar, importe_inafecto" & _
                   ",comentario,flag_aprobado,codigo_estado,idauditoria,orden_cliente,fecha,idlocal,fecha_vencimiento,descuento_importe " & _
                   ",flag_rechazado,usuario_aprobacion,flag_precio_imponible,idpersona_cajero,tipo_cambio,ubigeo_dinet,idagencia,idpedido_tipo" & _
                   ", idinterface_pedido,idtipo_transferencia,idecommerce,idorder,flag_canje_letras,OBS_RECHAZADO,FLAG_CANJE_LETRAS,IDECOMMERCE ,IDPERSONA_LOCAL ,IMPORTE_FLETE ,FLAG_CLIENTE,CONTACTO_NOMBRE,CONTACTO_EMAIL  " & _
                   "FROM pedido_cabecera a with(nolock)  WHERE idpedido=@idpedido"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(cadena)
        db.AddInParameter(dbCommand, "@idpedido", DbType.Int32, IdPedido)
        Dim _Pedidos_BE As New Pedidos_BE

        Try
            dbCommand.CommandTimeout = 100000000
            Using dataReader As DbDataReader = db.ExecuteReader(dbCommand)
                If dataReader.HasRows Then
                    ' If several rows matched, each one overwrites the same BE, and the values of
                    ' the last row read are returned.
                    While dataReader.Read()
                        _Pedidos_BE.IDPEDIDO = IIf(IsDBNull(dataReader("idpedido")), 0, dataReader("idpedido"))
                        _Pedidos_BE.IDLOCAL = IIf(IsDBNull(dataReader("idlocal")), 0, dataReader("idlocal"))
                        _Pedidos_BE.CODIGO_DOCUMENTO = IIf(IsDBNull(dataReader("codigo_documento")), "", dataReader("codigo_documento"))
                        _Pedidos_BE.NUMERO_SERIE = IIf(IsDBNull(dataReader("numero_serie")), 0, dataReader("numero_serie"))
                        _Pedidos_BE.NUMERO_PEDIDO = IIf(IsDBNull(dataReader("numero_pedido")), 0, dataReader("numero_pedido"))
                        _Pedidos_BE.FECHA = IIf(IsDBNull(dataReader("fecha")), Nothing, dataReader("fecha"))
                        _Pedidos_BE.IDPERSONA = IIf(IsDBNull(dataReader("idpersona")), 0, dataReader("idpersona"))
                        _Pedidos_BE.COMENTARIO = IIf(IsDBNull(dataReader("comentario")), "", dataReader("comentario"))
                        _Pedidos_BE.IDALMACEN = IIf(IsDBNull(dataReader("idalmacen")), 0, dataReader("idalmacen"))
                        _Pedidos_BE.CODIGO_ESTADO = IIf(IsDBNull(dataReader("codigo_estado")), "", dataReader("codigo_estado"))
                        _Pedidos_BE.FLAG_APROBADO = IIf(IsDBNull(dataReader("flag_aprobado")), "N", dataReader("flag_aprobado"))
                        _Pedidos_BE.IDAUDITORIA = IIf(IsDBNull(dataReader("idauditoria")), 0, dataReader("idauditoria"))
                        _Pedidos_BE.IDEMPRESA = IIf(IsDBNull(dataReader("idempresa")), 0, dataReader("idempresa"))
                        _Pedidos_BE.UBIGEO_DINET = IIf(IsDBNull(dataReader("ubigeo_dinet")), 0, dataReader("ubigeo_dinet"))
                        _Pedidos_BE.IDENTIFICADO = IIf(IsDBNull(dataReader("identificado")), "", dataReader("identificado"))
                        _Pedidos_BE.IDINTERFACE_PEDIDO = IIf(IsDBNull(dataReader("idinterface_pedido")), 0, dataReader("idinterface_pedido"))
                        _Pedidos_BE.OBS_RECHAZADO = IIf(IsDBNull(dataReader("OBS_RECHAZADO")), "", dataReader("OBS_RECHAZADO"))
                        _Pedidos_BE.FLAG_CANJE_LETRAS = IIf(IsDBNull(dataReader("FLAG_CANJE_LETRAS")), "N", dataReader("FLAG_CANJE_LETRAS"))
                        _Pedidos_BE.IDECOMMERCE = IIf(IsDBNull(dataReader("IDECOMMERCE")), 0, dataReader("IDECOMMERCE"))
                        _Pedidos_BE.IDORDER = IIf(IsDBNull(dataReader("IDORDER")), 0, dataReader("IDORDER"))
                        _Pedidos_BE.IDPERSONA_LOCAL = IIf(IsDBNull(dataReader("IDPERSONA_LOCAL")), 0, dataReader("IDPERSONA_LOCAL"))
                        _Pedidos_BE.IMPORTE_FLETE = IIf(IsDBNull(dataReader("IMPORTE_FLETE")), 0, dataReader("IMPORTE_FLETE"))
                        _Pedidos_BE.IDVENDEDOR = IIf(IsDBNull(dataReader("idvendedor")), 0, dataReader("idvendedor"))
                        _Pedidos_BE.IDSUCURSAL = IIf(IsDBNull(dataReader("idsucursal")), 0, dataReader("idsucursal"))
                        _Pedidos_BE.IDPEDIDO_TIPO = IIf(IsDBNull(dataReader("idpedido_tipo")), 0, dataReader("idpedido_tipo"))
                        _Pedidos_BE.IDINTERFACE_PEDIDO = IIf(IsDBNull(dataReader("idinterface_pedido")), 0, dataReader("idinterface_pedido"))
                        _Pedidos_BE.CONTACTO_NOMBRE = IIf(IsDBNull(dataReader("CONTACTO_NOMBRE")), "", dataReader("CONTACTO_NOMBRE"))
                        _Pedidos_BE.CONTACTO_EMAIL = IIf(IsDBNull(dataReader("CONTACTO_EMAIL")), "", dataReader("CONTACTO_EMAIL"))

                        _Pedidos_BE.IDAGENCIA = IIf(IsDBNull(dataReader("idagencia")), 0, dataReader("idagencia"))

                    End While

                    ' Returning inside the Using block still disposes the reader before control
                    ' leaves the method.
                    Return _Pedidos_BE
                End If

            End Using

            ' This is reached only when the query returned no rows. IDPEDIDO = 0 is the not-found
            ' signal for callers.
            _Pedidos_BE.IDPEDIDO = 0
            Return _Pedidos_BE

        Catch e As Exception
            ' The rethrown exception carries only the original message, not the original exception
            ' type.
            Throw New Exception(e.Message)
        End Try




    End Function

    ''' <summary>
    ''' Returns every line of a pedido, ordered by product code, with product, unit and
    ''' purchase-code data joined in. Each line also gets its quantity already moved by reposiciones
    ''' and the latest reposicion id for that product.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(ByVal IdPedido As Integer) As DataTable

        Dim cadena As String

        ' cantidad_atendida adds dispatched quantities from every reposicion of this pedido for
        ' the product. Type 3 counts as positive and any other type as negative, so 10 dispatched
        ' under type 3 and 4 under another type gives 6. When there are none, the value is 0. Left
        ' joins keep lines whose product or purchase data is missing, with '' or 'NO DEFINIDO' as
        ' defaults.
        cadena = "SELECT a.codigo_producto,ISNULL(b.producto,'') AS producto," & _
        "  b.CODIGO_PADRE, a.cantidad,ISNULL(c.idauditoria,0) AS idauditoria " & _
        ",cantidad_atendida=" & _
                "isnull((select sum(case when idtipo=3 then cantidad_despachada else cantidad_despachada*-1 end)" & _
                " from reposiciones_detalle ax  with(nolock) inner join reposiciones_cabecera bx  with(nolock) " & _
                "on ax.idreposicion = bx.idreposicion where bx.idpedido = c.idpedido And ax.codigo_producto = a.codigo_producto ),0)" & _
               " ,nro_trf=(select top 1 ax.idreposicion from reposiciones_detalle ax with(nolock) inner join reposiciones_cabecera bx  with(nolock)" & _
               " on ax.idreposicion = bx.idreposicion where bx.idpedido = c.idpedido And ax.codigo_producto = a.codigo_producto order by ax.idreposicion desc )" & _
               " ,ISNULL(b.codigo_unimed,'') AS codigo_unimed, ISNULL(d.codigo_compra,'NO DEFINIDO') AS codigo_compra" & _
                " ,unidad_medida=e.abreviado" & _
               " ,b.idcategoria " & _
        " ,a.IDPEDIDO,a.SECUENCIA,a.PRECIO_UNITARIO,a.PORCENTAJE_DESCUENTO,a.IMPORTE,a.PRECIO_BRUTO,a.DESCUENTO,a.FLAG_INAFECTO,a.PRECIO_UNITARIO_NC,a.CANTIDAD_ATENDIDA,a.CODIGO_ESTADO,a.SKU_CLIENTE" & _
        ",a.PRECIO_PUBLICO,a.IDEMPRESA,a.FLAG_TITULO,a.IDOFERTA,a.OBS,a.PRECIO_TITULO,a.PORCENTAJE_IMPUESTO,a.IMPORTE_NETO,a.IMPORTE_IMPUESTO,a.IMPORTE_TOTAL" & _
       " FROM pedido_detalle a with(nolock) " & _
       "LEFT JOIN productos b with(nolock)  ON a.codigo_producto=b.codigo_producto " & _
       "LEFT JOIN pedido_cabecera c with(nolock)  ON a.idpedido=c.idpedido " & _
       "LEFT JOIN productos_compras d with(nolock)  ON a.codigo_producto=d.codigo_producto " & _
       "left join m_unidadmedida e with(nolock)  on b.codigo_unimed=e.codigo_unimed " & _
        "WHERE a.idpedido=@idpedido order by a.codigo_producto "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(cadena)
        db.AddInParameter(dbCommand, "@idpedido", DbType.Int32, IdPedido)

        Try
            dbCommand.CommandTimeout = 100000000
            ' The query yields a single result set, so the first table of the DataSet holds all
            ' the lines.
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch e As Exception
            Throw New Exception(e.Message)
        End Try

    End Function

End Class
