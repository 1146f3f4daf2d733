' Stores an order's payment movements and builds two order-analysis reports over SQL Server.
' Nuevo_Movimiento runs inside a transaction the caller supplies: for each movement it secures an
' audit record, works out the next movement number for the order and appends an INSERT to one SQL
' string, which runs as a single batch at the end. analisisPedido and analisisPedido2 each build a
' SELECT from fixed text plus optional filters and return the first table of the result. All three
' methods open their database from BusinessEntities.General.Conexion() and read the company id
' from the "idempresa" app setting.
Imports Newtonsoft.Json
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports TelviZo.BusinessEntities.Definiciones
Imports Utilitarios


Imports TelviZo.BusinessEntities.Pedidos_BE
Partial Public Class Pedidos_DAO

#Region "Nuevo Registro"
    ''' <summary>
    ''' Returns True when there is nothing to insert, False as soon as a movement's audit step
    ''' fails, and otherwise whether the batch reported at least as many affected rows as movements
    ''' were queued. Every read and write uses the caller's transaction, so the caller decides
    ''' whether to commit or roll back.
    ''' </summary>
    Public Shared Function Nuevo_Movimiento(ByVal BE As List(Of MovimientoBE), ByVal transaction As DbTransaction) As Boolean
        Dim db = New SqlDatabase(BusinessEntities.General.Conexion())

        ' Counts the INSERT statements appended to sCommand, and this count is the threshold
        ' checked after the batch runs.
        Dim movimiento As Integer = 0
        Dim movimiento_get As Integer = 0
        ' Passed to SiguienteEnLote together with each movement's idpedido, and kept for the whole
        ' loop so that numbers given earlier in this call carry forward.
        Dim ultimoMovimiento As New Dictionary(Of Integer, Integer)

        Try
            Dim sCommand As String = ""
            If Not IsNothing(BE) Then
                For Each movi As MovimientoBE In BE
                    ' A movement that arrives with idauditoria 0 gets a new audit record. The new
                    ' id is written back onto the caller's object, so the caller can see it after
                    ' the call.
                    If movi.idauditoria = 0 Then
                        movi.idauditoria = Auditoria_DAO.Nuevo("PEDIDO_MOVIMIENTO", transaction)
                    End If
                    ' If Auditoria_DAO.Nuevo did not give a positive id, the method returns False.
                    ' None of the queued INSERTs have been executed at that point.
                    If movi.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(movi.idauditoria, 1, " ", transaction) Then
                            movimiento = movimiento + 1
                            ' The next number is the highest movimiento already stored for the
                            ' order plus one, or past a number already given to an earlier movement
                            ' of this list. For example, stored 1, 2 and 3 give 4, and an order
                            ' with no rows starts at 1.
                            Dim sCommandGet = "SELECT TOP 1 movimiento FROM PEDIDO_MOVIMIENTO  WITH(NOLOCK)  WHERE idpedido='" & movi.idpedido & "' ORDER BY movimiento DESC"
                            Dim dbCommandGet = db.GetSqlStringCommand(sCommandGet)
                            dbCommandGet.CommandTimeout = 100000000
                            ' The read runs on the same transaction, but it cannot see any
                            ' movement from this list, because those INSERTs only execute once the
                            ' loop has finished.
                            Using dtrGet As DbDataReader = db.ExecuteReader(dbCommandGet, transaction)
                                If dtrGet.HasRows Then
                                    ' TOP 1 with ORDER BY movimiento DESC returns at most one row,
                                    ' so this loop sets movimiento_get once, to the highest stored
                                    ' number plus one.
                                    While dtrGet.Read()
                                        movimiento_get = dtrGet.Item("movimiento") + 1
                                    End While
                                Else
                                    movimiento_get = 1
                                End If
                            End Using
                            ' The database maximum alone would give every movement of the same
                            ' order the same number within one call. The dictionary lets repeated
                            ' orders in the list keep counting upward instead.
                            movimiento_get = Util.SiguienteEnLote(ultimoMovimiento, movi.idpedido, movimiento_get)
                            dbCommandGet.Dispose()

                            sCommandGet = ""

                            ' The column list and the VALUES list below must stay in the same
                            ' order. Text values have each ' doubled, so A'B is written as 'A''B'.
                            ' Empty strings and zero ids become NULL, and numeric values are
                            ' written inside quotes.
                            sCommand = sCommand & "INSERT INTO pedido_movimiento (" &
                                "idpedido" &
                                ",movimiento," &
                                "codigo_banco," &
                                "cuenta_banco," &
                                "secuencia" &
                                ",fecha" &
                                ",importe," &
                                "importe_mn" &
                                ",importe_me," &
                                "tipo_cambio" &
                                ",dif_tc," &
                                "codigo_moneda" &
                                ",idauditoria," &
                                "idcompensacion," &
                                "idliquidacion," &
                                "idempresa," &
                                "idfinanciamiento" &
                                ",flag_retencion" &
                                ",codigo_forma_pagoventa" &
                                ",flag_pos" &
                                ",fecha_emision_cheque" &
                                ",fecha_cobranza_cheque" &
                                ",numero_cheque" &
                                ",banco_cheque" &
                                ",iddistribucion" &
                                ",codigo_moneda_cheque" &
                                ",flag_cheque" &
                                ",idtransaccion_notacredito" &
                                ")" &
                                "VALUES ('" & movi.idpedido & "'" &
                                ",'" & movimiento_get & "'," & "" &
                                IIf(movi.codigo_banco = "", "NULL", "'" & Replace(movi.codigo_banco, "'", "''") & "'") & "," & "" &
                                IIf(movi.cuenta_banco = "", "NULL", "'" & Replace(movi.cuenta_banco, "'", "''") & "'") & "," & "" &
                                IIf(movi.secuencia = 0, "NULL", "'" & movi.secuencia & "'") & "," &
                                "'"
                            ' Only the date part of fecha is passed to MiFecha, so any time of day
                            ' is dropped.
                            sCommand = sCommand & MiFecha(movi.fecha.Date) & "'" & ",'" & movi.importe & "'," & "'" & movi.importe_mn & "'" & ",'" & movi.importe_me & "'," &
                                "'" & movi.tipo_cambio & "'" & ",'" & movi.dif_tc & "'," &
                                "'" & Replace(movi.codigo_moneda, "'", "''") & "'" & ",'" & movi.idauditoria & "',"
                            ' idcompensacion and idliquidacion are always NULL, idempresa always
                            ' comes from the app setting, and idfinanciamiento is always NULL.
                            sCommand = sCommand & "" & "NULL" & "," & "" & "NULL" & "," &
                                "'" & ConfigurationManager.AppSettings("idempresa") & "'," & "" &
                                "NULL" & ","
                            ' An empty flag_retencion is stored as 'N' rather than NULL, unlike
                            ' the other optional text columns.
                            sCommand = sCommand & "'" & IIf(movi.flag_retencion = "", "N", Replace(movi.flag_retencion, "'", "''")) & "',"
                            ' The cheque dates are NULL when they equal Nothing; otherwise only
                            ' the first eight characters of MiFecha's output are used. Each INSERT
                            ' ends with "; " so that the statements can be joined into one batch.
                            sCommand = sCommand & "" & IIf(movi.codigo_forma_pagoventa = "", "NULL", "'" & Replace(movi.codigo_forma_pagoventa, "'", "''") & "'") & "" & "," & IIf(movi.flag_pos = "", "NULL", "'" & Replace(movi.flag_pos, "'", "''") & "'") & "" & "," & IIf(movi.fecha_emision_cheque = Nothing, "NULL", "'" & Left(MiFecha(movi.fecha_emision_cheque), 8) & "'") & "" & "," & IIf(movi.fecha_cobranza_cheque = Nothing, "NULL", "'" & Left(MiFecha(movi.fecha_cobranza_cheque), 8) & "'") & "" & "," & IIf(movi.numero_cheque = Nothing, "NULL", "'" & Replace(movi.numero_cheque, "'", "''") & "'") & "" & "," & IIf(movi.banco_cheque = "", "NULL", "'" & Replace(movi.banco_cheque, "'", "''") & "'") & "" & "," & IIf(movi.iddistribucion = 0, "NULL", "'" & movi.iddistribucion & "'") & "" & "," & IIf(movi.codigo_moneda_cheque = "", "NULL", "'" & Replace(movi.codigo_moneda_cheque, "'", "''") & "'") & "" & "," & IIf(movi.flag_cheque = "", "NULL", "'" & Replace(movi.flag_cheque, "'", "''") & "'") & "" & "," & IIf(movi.idtransaccion_notacredito = 0, "NULL", "'" & movi.idtransaccion_notacredito & "'") & "" & "); "
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Next
            End If

            ' This happens when BE is Nothing or empty, and no command is sent to the database.
            If sCommand = "" Then
                Return True
            End If

            Dim dbCommand = db.GetSqlStringCommand(sCommand)
            dbCommand.CommandTimeout = 100000000
            ' ExecuteNonQuery returns the total number of rows affected across the whole batch.
            ' For example, three queued movements need a result of at least 3.
            Return db.ExecuteNonQuery(dbCommand, transaction) >= movimiento
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message.
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region
    ''' <summary>
    ''' Returns one row per order line, guide date and the other grouped columns. Each row holds
    ''' counts of transfers, guides and invoices and the sum of document subtotals.
    ''' </summary>
    Public Function analisisPedido(ByVal desde As Date, ByVal hasta As Date, ByVal idpersona As Integer, ByVal idzona As Integer, ByVal IDPEDIDO_TIPO As Integer) As DataTable
        ' The state conditions for transfers, kardex and documents sit in the ON clauses of the
        ' left joins. An order line with no matching transfer, guide or invoice is therefore still
        ' returned, with zero counts and a NULL IMPORTE_SUBTOTAL. Orders in state '05' and
        ' products in category 8 are always excluded.
        Dim sCommand As String = "select a.idempresa,i.COLECCION,a.IDPERSONA,p.NUMERO_IDENTIDAD,p.PERSONA,i.CODIGO_PRODUCTO,i.PRODUCTO,b.CANTIDAD, b.IMPORTE, i.IDCATEGORIA,dat.CATEGORIA,i.IDLINEA,dat.LINEA,dat.IDSUBLINEA,dat.SUBLINEA, v.IDVENDEDOR, v.VENDEDOR, g.DEPARTAMENTO,g.PROVINCIA, g.DISTRITO, dat.MARCA, dat.TEMPORADA, fp.codigo_forpag, fp.FORMA_PAGO, ccv.IDCANAL, ccv.CANAL, dat.HECHO_EN, dat.TIPO_COMPRA, e.CODIGO_ESTADO, e.ESTADO,a.FECHA as'FECHA_PEDIDO',CONVERT(CHAR(10), d1.FECHA, 103) as 'FECHA_GR' " & _
              " ,zona.zona, pt.tipo " & _
             ",a.CODIGO_DOCUMENTO AS TPEDIDO, a.IDPEDIDO, a.NUMERO_PEDIDO " & _
              ",count(d.IDREPOSICION) as 'CANTIDAD_NRO_TRANSFERENCIA', " & _
              "COUNT(d1.NUMERO_DOCUMENTO) as 'CANTIDAD_NRO_GUIA',  COUNT(X2.NUMERO_DOCUMENTO)  as 'CANTIDAD_NRO_FACTURA' , " & _
              " sum(D2.IMPORTE_SUBTOTAL)  as IMPORTE_SUBTOTAL " & _
              "from pedido_cabecera a with (nolock)  inner join pedido_detalle b with (nolock) on a.idpedido=b.idpedido  " & _
              " inner join productos i with (nolock) on i.codigo_producto = b.codigo_producto " & _
              " left join REPOSICIONES_CABECERA d with (nolock) on d.IDPEDIDO=a.IDPEDIDO and d.CODIGO_ESTADO in ('25','10')  " & _
              " left join REPOSICIONES_DETALLE c with (nolock) on d.IDREPOSICION=c.IDREPOSICION and b.CODIGO_PRODUCTO=c.CODIGO_PRODUCTO " & _
              " left join CABECERA_KARDEX d1 with (nolock) on d.IDREPOSICION=d1.IDREPOSICION and d1.CODIGO_ESTADO in ('25','10') " & _
              " left join DETALLE_KARDEX c2 with (nolock) on d1.IDKARDEX=c2.IDKARDEX and  c2.codigo_producto=b.codigo_producto and c2.CODIGO_ESTADO in ('01')  " & _
              " left join DETALLE_DOCUMENTO d2 with (nolock) on d2.IDKARDEX=d1.IDKARDEX and d2.CODIGO_PRODUCTO=b.CODIGO_PRODUCTO  and d2.CODIGO_ESTADO in ('01') " & _
              " left join cabecera_documento x2 with (nolock) on d2.idtransaccion=x2.idtransaccion and x2.CODIGO_ESTADO in ('12','03')  " & _
              " left join CLIENTES_VENDEDORES v with (nolock) on v.IDVENDEDOR=a.IDVENDEDOR " & _
              " left join M_PERSONAS p with (nolock) on p.IDPERSONA=a.IDPERSONA " & _
              " left join (select dist.CODIGO_UBIGEO,dist.CODIGO_PAIS,dept.UBICACION_GEOGRAFICA as DEPARTAMENTO, prov.UBICACION_GEOGRAFICA as PROVINCIA, " & _
              " dist.UBICACION_GEOGRAFICA as DISTRITO,dist.CODIGO_UBIGEO_REAL " & _
              " from M_UBICACION_GEOGRAFICA dist with (nolock) " & _
              " left join M_UBICACION_GEOGRAFICA prov with (nolock) on  prov.TIPO_UBIGEO =2 and substring(prov.CODIGO_UBIGEO_REAL,1,4)=SUBSTRING(dist.CODIGO_UBIGEO_REAL,1,4) " & _
              " left join M_UBICACION_GEOGRAFICA dept with (nolock) on  dept.TIPO_UBIGEO =1 and substring(dept.CODIGO_UBIGEO_REAL,1,2)=SUBSTRING(dist.CODIGO_UBIGEO_REAL,1,2) " & _
              " where dist.TIPO_UBIGEO =3) g  on p.ubigeo= g.CODIGO_UBIGEO " & _
              " left join M_PERSONAS_CLIENTES_CANAL_VENTA pcv with (nolock) on p.IDPERSONA=pcv.IDPERSONA " & _
              " left join CLIENTES_CANAL_VENTA ccv with (nolock) on pcv.IDCANAL=ccv.IDCANAL  " & _
              "left join M_ESTADOS e with (nolock) on e.CODIGO_ESTADO=a.CODIGO_ESTADO  " & _
              "left join M_FORMAPAGO fp with (nolock) on fp.CODIGO_FORPAG=a.CODIGO_FORPAG  " & _
              "left join torberio_faro_reporting..DATAMART_LOGISTICA_PRODUCTOS  dat with (nolock) on dat.codigo_producto = b.codigo_producto " & _
              " left join PLANIFICACION_ZONA zona with (nolock) on zona.idzona =p.idzona  " & _
              "  left join pedido_tipo pt with (nolock) on pt.IDPEDIDO_TIPO =a.IDPEDIDO_TIPO  " & _
              " where 1 = 1 " & _
              "and a.CODIGO_ESTADO not in ('05') " & _
            " and i.IDCATEGORIA not in (8)   "

        ' An unset Date equals Nothing (Date.MinValue). Each bound is added only when it is set.
        If desde <> Nothing Then
            sCommand &= " and a.FECHA >= '" & Left(MiFecha(desde), 8) & "' "
        End If
        If hasta <> Nothing Then
            sCommand &= " and a.FECHA <= '" & Left(MiFecha(hasta), 8) & "' "
        End If

        ' Any value of zero or less leaves out the person filter; the same rule applies to idzona
        ' and IDPEDIDO_TIPO below.
        If idpersona > 0 Then
            sCommand &= " and P.idpersona= " & idpersona
        End If

        If idzona > 0 Then
            sCommand &= " and p.idzona = " & idzona & " and p.idzona is not null "
        End If

        If IDPEDIDO_TIPO > 0 Then
            sCommand &= " and a.IDPEDIDO_TIPO= " & IDPEDIDO_TIPO
        End If
        ' The company filter is always added, unlike the optional filters above.
        sCommand &= " and a.IDEMPRESA= '" & ConfigurationManager.AppSettings("idempresa") & "' "

        ' Every column in the SELECT that is not aggregated must also appear in this GROUP BY.
        ' d1.FECHA is listed so that FECHA_GR can be formatted with CONVERT style 103
        ' (dd/mm/yyyy).
        sCommand &= "group by a.idempresa,i.COLECCION,a.IDPERSONA,p.NUMERO_IDENTIDAD,p.PERSONA,i.CODIGO_PRODUCTO,i.PRODUCTO,b.CANTIDAD, b.IMPORTE, " & _
                " i.IDCATEGORIA, dat.CATEGORIA, i.IDLINEA, dat.LINEA, dat.IDSUBLINEA, dat.SUBLINEA, v.IDVENDEDOR, v.VENDEDOR, g.DEPARTAMENTO," & _
                " g.PROVINCIA, g.DISTRITO, dat.MARCA, dat.TEMPORADA, fp.codigo_forpag, fp.FORMA_PAGO, ccv.IDCANAL, ccv.CANAL, dat.HECHO_EN, dat.TIPO_COMPRA," & _
                " e.CODIGO_ESTADO, e.ESTADO,a.FECHA,zona.zona, pt.tipo ,a.CODIGO_DOCUMENTO,a.IDPEDIDO,a.NUMERO_PEDIDO,d1.FECHA"
        ' No transaction is used here; the query runs on its own connection.
        Dim db = New SqlDatabase(BusinessEntities.General.Conexion())
        Dim dbCommand = db.GetSqlStringCommand(sCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            ' Only the first table of the DataSet is returned.
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns order lines without grouping or counts, filtered only by optional order dates and
    ''' person. There is no company, state or category filter.
    ''' </summary>
    Public Function analisisPedido2(ByVal desde As Date, ByVal hasta As Date, ByVal idpersona As Integer) As DataTable
        ' Every join is a LEFT JOIN starting from pedido_cabecera, so an order with no detail
        ' lines still appears with NULL product columns. Kardex detail is matched by order and
        ' product with no state condition, and FECHA_GR is the raw kardex date rather than
        ' formatted text. The geography subquery takes district rows (TIPO_UBIGEO 3). It matches
        ' provinces on the first four characters and departments on the first two: for a district
        ' code 150101, the province code starts with 1501 and the department code with 15.
        Dim sCommand As String = "select a.idempresa,i.COLECCION,a.IDPERSONA,p.NUMERO_IDENTIDAD,p.PERSONA,i.CODIGO_PRODUCTO,i.PRODUCTO,b.CANTIDAD, b.IMPORTE, i.IDCATEGORIA,dat.CATEGORIA,i.IDLINEA,dat.LINEA,dat.IDSUBLINEA,dat.SUBLINEA, v.IDVENDEDOR, v.VENDEDOR, g.DEPARTAMENTO,g.PROVINCIA,g.DISTRITO,dat.MARCA,dat.TEMPORADA,fp.codigo_forpag,fp.FORMA_PAGO,ccv.IDCANAL,ccv.CANAL, dat.HECHO_EN,dat.TIPO_COMPRA,e.CODIGO_ESTADO,e.ESTADO,a.FECHA as'FECHA_PEDIDO', d.FECHA as 'FECHA_GR' " & _
              "from pedido_cabecera a with (nolock) " & _
              "left join pedido_detalle b with (nolock) on a.idpedido=b.idpedido " & _
              "left join productos i with (nolock) on i.codigo_producto = b.codigo_producto " & _
              "left join DETALLE_KARDEX c with (nolock) on c.idpedido=a.IDPEDIDO and c.codigo_producto=b.codigo_producto " & _
              "left join CABECERA_KARDEX d with (nolock) on d.IDKARDEX=c.IDKARDEX " & _
              "left join CLIENTES_VENDEDORES v with (nolock) on v.IDVENDEDOR=a.IDVENDEDOR " & _
              "left join M_PERSONAS p with (nolock) on p.IDPERSONA=a.IDPERSONA " & _
              "left join (select dist.CODIGO_UBIGEO,dist.CODIGO_PAIS,dept.UBICACION_GEOGRAFICA as DEPARTAMENTO, prov.UBICACION_GEOGRAFICA as PROVINCIA, " & _
              "dist.UBICACION_GEOGRAFICA as DISTRITO,dist.CODIGO_UBIGEO_REAL from M_UBICACION_GEOGRAFICA dist with (nolock) " & _
              "left join M_UBICACION_GEOGRAFICA prov with (nolock) on  prov.TIPO_UBIGEO =2 and substring(prov.CODIGO_UBIGEO_REAL,1,4)=SUBSTRING(dist.CODIGO_UBIGEO_REAL,1,4) " & _
              "left join M_UBICACION_GEOGRAFICA dept with (nolock) on  dept.TIPO_UBIGEO =1 and substring(dept.CODIGO_UBIGEO_REAL,1,2)=SUBSTRING(dist.CODIGO_UBIGEO_REAL,1,2) " & _
              "where dist.TIPO_UBIGEO =3) g  on p.ubigeo= g.CODIGO_UBIGEO " & _
              "left join M_PERSONAS_CLIENTES_CANAL_VENTA pcv with (nolock) on p.IDPERSONA=pcv.IDPERSONA " & _
              "left join CLIENTES_CANAL_VENTA ccv with (nolock) on pcv.IDCANAL=ccv.IDCANAL " & _
              "left join M_ESTADOS e with (nolock) on e.CODIGO_ESTADO=a.CODIGO_ESTADO " & _
              "left join M_FORMAPAGO fp with (nolock) on fp.CODIGO_FORPAG=a.CODIGO_FORPAG " & _
              "left join torberio_faro_reporting..DATAMART_LOGISTICA_PRODUCTOS  dat with (nolock) on dat.codigo_producto = b.codigo_producto where 1=1 "

        ' Uses the same date rule as analisisPedido: each bound is added only when it is set.
        If desde <> Nothing Then
            sCommand &= " and a.FECHA >= '" & Left(MiFecha(desde), 8) & "' "
        End If
        If hasta <> Nothing Then
            sCommand &= " and a.FECHA <= '" & Left(MiFecha(hasta), 8) & "' "
        End If

        ' A value of zero or less leaves out the person filter.
        If idpersona > 0 Then
            sCommand &= " and P.idpersona= " & idpersona
        End If

        Dim db = New SqlDatabase(BusinessEntities.General.Conexion())
        Dim dbCommand = db.GetSqlStringCommand(sCommand)
        Try
            dbCommand.CommandTimeout = 100000000
            ' As in analisisPedido, the query runs without a transaction and only the first table
            ' is returned.
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
