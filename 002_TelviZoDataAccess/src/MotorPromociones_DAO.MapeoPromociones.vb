' Turns a DataSet of thirteen tables into a list of promotion entities. Each row of the first
' table becomes one entity, filled with its parameter row and with child collections taken from
' the other eleven tables. When the selector is "ACTIVAS" or "ONOMASTICO", it first hands all
' thirteen tables to a matching set of shared properties on General, so other code can reach the
' raw tables. Any other selector skips that step and only maps. Tables are read by position, so
' the DataSet must hold at least thirteen tables in this fixed order.
Imports TelviZo.BusinessEntities.General
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

Partial Public Class MotorPromociones_DAO

    ''' <summary>
    ''' The DataSet is passed ByRef but never reassigned here, so the caller's reference is left as
    ''' it was. The valor argument only decides which General properties receive the tables. It has
    ''' no effect on the mapping itself.
    ''' </summary>
    Public Function MapToMotorPromociones_BE(ByRef promData As DataSet, ByVal valor As String) As List(Of MotorPromociones_BE)
        Dim mpLST As New List(Of MotorPromociones_BE)
        ' Positions 0 to 12 are the contract with whatever filled the DataSet. A DataSet with
        ' fewer tables throws on these reads, before General is touched or anything is mapped.
        Dim promocionesTable As DataTable = promData.Tables(0)
        Dim psTable As DataTable = promData.Tables(1)
        Dim pcTable As DataTable = promData.Tables(2)
        Dim pclTable As DataTable = promData.Tables(3)
        Dim pmarcasTable As DataTable = promData.Tables(4)
        Dim pprodTable As DataTable = promData.Tables(5)
        Dim pdnTable As DataTable = promData.Tables(6)
        Dim pdniTable As DataTable = promData.Tables(7)
        Dim pgTable As DataTable = promData.Tables(8)
        Dim pcombTable As DataTable = promData.Tables(9)
        Dim pmanuTable As DataTable = promData.Tables(10)
        Dim pcTable2 As DataTable = promData.Tables(11)
        Dim pprodTable2 As DataTable = promData.Tables(12)

        ' Both branches use the same indices as the locals above, so reordering tables means
        ' changing all three places. The ACTIVAS and ONOMASTICO property sets are separate, so
        ' loading one never replaces the other.
        If valor = "ACTIVAS" Then
            BusinessEntities.General.PromocionesActivas_promTable = promData.Tables(0)
            BusinessEntities.General.PromocionesActivas_promParamTable = promData.Tables(1)
            BusinessEntities.General.PromocionesActivas_promParamCaractTable = promData.Tables(2)
            BusinessEntities.General.PromocionesActivas_promCategLineaTable = promData.Tables(3)
            BusinessEntities.General.PromocionesActivas_promMarcaTable = promData.Tables(4)
            BusinessEntities.General.PromocionesActivas_promProdTable = promData.Tables(5)
            BusinessEntities.General.PromocionesActivas_promConvenioTable = promData.Tables(6)
            BusinessEntities.General.PromocionesActivas_promDNITable = promData.Tables(7)
            BusinessEntities.General.PromocionesActivas_promGlobalCantidadTicket = promData.Tables(8)
            BusinessEntities.General.PromocionesActivas_promComboTable = promData.Tables(9)
            BusinessEntities.General.PromocionesActivas_promManualesTable = promData.Tables(10)
            BusinessEntities.General.PromocionesActivas_promCategLineaTable2 = promData.Tables(11)
            BusinessEntities.General.PromocionesActivas_promProdTable2 = promData.Tables(12)
        ElseIf valor = "ONOMASTICO" Then
            BusinessEntities.General.PromocionesOnomastico_promTable = promData.Tables(0)
            BusinessEntities.General.PromocionesOnomastico_promParamTable = promData.Tables(1)
            BusinessEntities.General.PromocionesOnomastico_promParamCaractTable = promData.Tables(2)
            BusinessEntities.General.PromocionesOnomastico_promCategLineaTable = promData.Tables(3)
            BusinessEntities.General.PromocionesOnomastico_promMarcaTable = promData.Tables(4)
            BusinessEntities.General.PromocionesOnomastico_promProdTable = promData.Tables(5)
            BusinessEntities.General.PromocionesOnomastico_promConvenioTable = promData.Tables(6)
            BusinessEntities.General.PromocionesOnomastico_promDNITable = promData.Tables(7)
            BusinessEntities.General.PromocionesOnomastico_promGlobalCantidadTicket = promData.Tables(8)
            BusinessEntities.General.PromocionesOnomastico_promComboTable = promData.Tables(9)
            BusinessEntities.General.PromocionesOnomastico_promManualesTable = promData.Tables(10)
            BusinessEntities.General.PromocionesOnomastico_promCategLineaTable2 = promData.Tables(11)
            BusinessEntities.General.PromocionesOnomastico_promProdTable2 = promData.Tables(12)
        End If

        ' An empty promotion table gives an empty list, but the General assignments above have
        ' already run by then.
        If promocionesTable.Rows.Count > 0 Then
            For Each proRow As DataRow In promocionesTable.Rows
                Dim mpItem As New MotorPromociones_BE()
                ' These columns are converted without a DBNull check, so a null in any of them
                ' throws InvalidCastException. IDMOTOR2 is always set to 0 whatever the data
                ' holds.
                mpItem.IDMOTOR = CInt(proRow("IDMOTOR"))
                mpItem.IDMOTOR2 = 0
                mpItem.IDTIPO_PROMOCION = CInt(proRow("IDTIPO_PROMOCION"))
                mpItem.TIPO_PROMOCION = CStr(proRow("TIPO_PROMOCION"))
                mpItem.GLOSA = CStr(proRow("GLOSA"))
                mpItem.PORC_DESCUENTO_MINIMO = CDec(proRow("PORC_DESCUENTO_MINIMO"))
                mpItem.PRECIO_OFERTA = CDec(proRow("PRECIO_OFERTA"))
                mpItem.CANTIDAD_MINIMA_UNIDADES = CInt(proRow("CANTIDAD_MINIMA_UNIDADES"))
                mpItem.ONOMASTICO_CANTIDAD_ITEMS_MAXIMO = CInt(proRow("ONOMASTICO_CANTIDAD_ITEMS_MAXIMO"))
                mpItem.CANTIDAD_TICKET_MAXIMO = CInt(proRow("CANTIDAD_TICKET_MAXIMO"))
                mpItem.CANTIDAD_TICKET = CInt(proRow("CANTIDAD_TICKET"))
                ' Only CANTIDAD_COMPRA and CANTIDAD_PAGO tolerate nulls. A DBNull becomes 0 and
                ' any other value passes through, so a stored 3 stays 3.
                mpItem.CANTIDAD_COMPRA = CInt(IIf(IsDBNull(proRow("CANTIDAD_COMPRA")), 0, proRow("CANTIDAD_COMPRA")))
                mpItem.CANTIDAD_PAGO = CInt(IIf(IsDBNull(proRow("CANTIDAD_PAGO")), 0, proRow("CANTIDAD_PAGO")))

                ' Takes the first parameter row with the same IDMOTOR, and any further matches are
                ' ignored. If no row matches, psRow is Nothing and the next line throws
                ' NullReferenceException, so every promotion needs a parameter row.
                Dim psRow As DataRow = psTable.AsEnumerable().FirstOrDefault(Function(proR As DataRow) CInt(proR("IDMOTOR")) = CInt(proRow("IDMOTOR")))
                ' Writes straight into PARAMETROS without creating it, so the entity must already
                ' provide that object.
                mpItem.PARAMETROS.IDMOTOR_PARAMETRO = CInt(psRow("IDMOTOR_PARAMETRO"))
                mpItem.PARAMETROS.FLAG_CATEGORIAS = CStr(psRow("FLAG_CATEGORIAS"))
                mpItem.PARAMETROS.FLAG_ACUMULA_PUNTOS = CStr(psRow("FLAG_ACUMULA_PUNTOS"))
                mpItem.PARAMETROS.FLAG_LISTA_PRODUCTOS = CStr(psRow("FLAG_LISTA_PRODUCTOS"))
                mpItem.PARAMETROS.FLAG_MARCA = CStr(psRow("FLAG_MARCA"))
                mpItem.PARAMETROS.FLAG_TEMPORADAS = CStr(psRow("FLAG_TEMPORADAS"))
                mpItem.PARAMETROS.FLAG_TIPOCOMPRA = CStr(psRow("FLAG_TIPOCOMPRA"))
                mpItem.PARAMETROS.FLAG_TIPO_COMPRA = CStr(psRow("FLAG_TIPO_COMPRA"))
                mpItem.PARAMETROS.FLAG_LISTA_NEGRA = CStr(psRow("FLAG_LISTA_NEGRA"))
                mpItem.PARAMETROS.FLAG_CONVENIOS = CStr(psRow("FLAG_CONVENIOS"))
                mpItem.PARAMETROS.FLAG_GLOBAL = CStr(psRow("FLAG_GLOBAL"))
                mpItem.PARAMETROS.FLAG_DNI = CStr(psRow("FLAG_DNI"))
                mpItem.PARAMETROS.FLAG_LISTA_PRECIO_OFERTA = CStr(psRow("FLAG_LISTA_PRECIO_OFERTA"))
                mpItem.PARAMETROS.FLAG_COMBO = CStr(psRow("FLAG_COMBO"))
                mpItem.PARAMETROS.FLAG_2DO_PRODUCTO = CStr(psRow("FLAG_2DO_PRODUCTO"))
                mpItem.PARAMETROS.FLAG_LISTA_PRODUCTOS2 = CStr(psRow("FLAG_LISTA_PRODUCTOS2"))
                mpItem.PARAMETROS.FLAG_CATEGORIAS2 = CStr(psRow("FLAG_CATEGORIAS2"))
                mpItem.PARAMETROS.FLAG_GRATIS = CStr(psRow("FLAG_GRATIS"))
                mpItem.PARAMETROS.FLAG_VALE_AUTO = CStr(psRow("FLAG_VALE_AUTO"))
                mpItem.PARAMETROS.FLAG_VALE_GENERICO = CStr(psRow("FLAG_VALE_GENERICO"))
                ' Every flag, including CODIGO_VALE_GENERICO, goes through CStr with no DBNull
                ' check. A null in any parameter column therefore aborts the whole mapping.
                mpItem.PARAMETROS.CODIGO_VALE_GENERICO = CStr(psRow("CODIGO_VALE_GENERICO"))

                ' The characteristics are joined on the parameter row's IDMOTOR_PARAMETRO; tables 3
                ' to 12 carry only IDMOTOR and are joined on it. Each query scans its whole table
                ' once per promotion, and children keep the table's row order.
                For Each pcRow As DataRow In (From proR As DataRow In pcTable Where CInt(proR("IDMOTOR_PARAMETRO")) = CInt(psRow("IDMOTOR_PARAMETRO")) Select proR)
                    Dim pcItem As New MotorPromocionesParametrosCaracteristicas_BE()
                    pcItem.IDMOTOR_PARAMETRO = CInt(pcRow("IDMOTOR_PARAMETRO"))
                    pcItem.IDITEM = CInt(pcRow("IDITEM"))
                    pcItem.IDENTIFICADOR = CStr(pcRow("IDENTIFICADOR"))
                    ' The child lists are appended to and never created here. Each new
                    ' MotorPromociones_BE must start with these collections non-null.
                    mpItem.CARACTERISTICAS.Add(pcItem)
                Next
                ' For example, two line rows with IDMOTOR 5 become two entries on promotion 5, in
                ' table order. A null DESCUENTO becomes 0, while SECUENCIA, IDCATEGORIA and
                ' IDLINEA must be non-null.
                For Each csRow As DataRow In (From proR As DataRow In pclTable Where CInt(proR("IDMOTOR")) = mpItem.IDMOTOR Select proR)
                    Dim cItem As New MotorPromocionesCategoriasLineas_BE()
                    cItem.SECUENCIA = CInt(csRow("SECUENCIA"))
                    cItem.IDCATEGORIA = CInt(csRow("IDCATEGORIA"))
                    cItem.IDLINEA = CInt(csRow("IDLINEA"))
                    cItem.DESCUENTO = CDec(IIf(IsDBNull(csRow("DESCUENTO")), 0, csRow("DESCUENTO")))
                    mpItem.CATEGORIASLINEAS.Add(cItem)
                Next
                For Each mrRow As DataRow In (From proR As DataRow In pmarcasTable Where CInt(proR("IDMOTOR")) = mpItem.IDMOTOR Select proR)
                    Dim mItem As New MotorPromocionesMarcas_BE()
                    mItem.CODIGO_MARCA = CInt(mrRow("CODIGO_MARCA"))
                    mpItem.MARCAS.Add(mItem)
                Next
                ' Each product keeps its own FLAG_LISTA_NEGRA string next to the promotion-level
                ' flag. DESCUENTO and PRECIO_OFERTA default to 0 when null.
                For Each prRow As DataRow In (From proR As DataRow In pprodTable Where CInt(proR("IDMOTOR")) = mpItem.IDMOTOR Select proR)
                    Dim prItem As New MotorPromocionesProductos_BE()
                    prItem.CODIGO_PRODUCTO = CStr(prRow("CODIGO_PRODUCTO"))
                    prItem.FLAG_LISTA_NEGRA = CStr(prRow("FLAG_LISTA_NEGRA"))
                    prItem.DESCUENTO = CDec(IIf(IsDBNull(prRow("DESCUENTO")), 0, prRow("DESCUENTO")))
                    prItem.PRECIO_OFERTA = CDec(IIf(IsDBNull(prRow("PRECIO_OFERTA")), 0, prRow("PRECIO_OFERTA")))
                    mpItem.PRODUCTO.Add(prItem)
                Next
                ' In agreement rows, RUC and NOMBRE must be non-null. DESCUENTO and TOPEMAXIMO
                ' fall back to 0.
                For Each pdnRow As DataRow In (From proR As DataRow In pdnTable Where CInt(proR("IDMOTOR")) = mpItem.IDMOTOR Select proR)
                    Dim pdnItem As New MotorPromocionesConvenio_BE()
                    pdnItem.SECUENCIA = CInt(pdnRow("SECUENCIA"))
                    pdnItem.RUC = CStr(pdnRow("RUC"))
                    pdnItem.NOMBRE = CStr(pdnRow("NOMBRE"))
                    pdnItem.DESCUENTO = CDec(IIf(IsDBNull(pdnRow("DESCUENTO")), 0, pdnRow("DESCUENTO")))
                    pdnItem.TOPEMAXIMO = CDec(IIf(IsDBNull(pdnRow("TOPEMAXIMO")), 0, pdnRow("TOPEMAXIMO")))
                    mpItem.CONVENIO.Add(pdnItem)
                Next
                ' Identity rows keep NUMERO_IDENTIDAD and IDPERSONA as strings. Only DESCUENTO is
                ' null-tolerant.
                For Each pdniRow As DataRow In (From proR As DataRow In pdniTable Where CInt(proR("IDMOTOR")) = mpItem.IDMOTOR Select proR)
                    Dim pdniItem As New MotorPromocionesDNI_BE()
                    pdniItem.SECUENCIA = CInt(pdniRow("SECUENCIA"))
                    pdniItem.NUMERO_IDENTIDAD = CStr(pdniRow("NUMERO_IDENTIDAD"))
                    pdniItem.IDPERSONA = CStr(pdniRow("IDPERSONA"))
                    pdniItem.DESCUENTO = CDec(IIf(IsDBNull(pdniRow("DESCUENTO")), 0, pdniRow("DESCUENTO")))
                    mpItem.DNI.Add(pdniItem)
                Next
                ' The Where clause already applies CInt to IDMOTOR, so a null there throws before
                ' the body runs. Rows that reach the body therefore always carry the promotion's
                ' own IDMOTOR.
                For Each pgRow As DataRow In (From proR As DataRow In pgTable Where CInt(proR("IDMOTOR")) = mpItem.IDMOTOR Select proR)
                    Dim pgItem As New MotorPromocionesGlobalCantidadTicket_BE()
                    ' Every field here turns null into 0.
                    pgItem.IDMOTOR = CInt(IIf(IsDBNull(pgRow("IDMOTOR")), 0, pgRow("IDMOTOR")))
                    pgItem.CANTIDAD_TICKET = CInt(IIf(IsDBNull(pgRow("CANTIDAD_TICKET")), 0, pgRow("CANTIDAD_TICKET")))
                    pgItem.CANTIDAD_TICKET_MAXIMO = CInt(IIf(IsDBNull(pgRow("CANTIDAD_TICKET_MAXIMO")), 0, pgRow("CANTIDAD_TICKET_MAXIMO")))
                    mpItem.GLOBALMAXIMO.Add(pgItem)
                Next
                ' The CODIGO_PRODUCTO column lands in CODIGO_PRODUCTO1, while the integer PRODUCTO
                ' column is a separate value. Only PRECIO_OFERTA may be null.
                For Each pfRow As DataRow In (From proR As DataRow In pcombTable Where CInt(proR("IDMOTOR")) = mpItem.IDMOTOR Select proR)
                    Dim pfItem As New MotorPromocionesCombo_BE()
                    pfItem.IDMOTOR = CInt(pfRow("IDMOTOR"))
                    pfItem.SECUENCIA = CInt(pfRow("SECUENCIA"))
                    pfItem.PRODUCTO = CInt(pfRow("PRODUCTO"))
                    pfItem.CODIGO_PRODUCTO1 = CStr(pfRow("CODIGO_PRODUCTO"))
                    pfItem.PRECIO_OFERTA = CDec(IIf(IsDBNull(pfRow("PRECIO_OFERTA")), 0, pfRow("PRECIO_OFERTA")))
                    mpItem.COMBO.Add(pfItem)
                Next
                ' Manual entries need non-null DESCRIPCION, IDEMPRESA and IDSUCURSAL.
                For Each pmanuRow As DataRow In (From proR As DataRow In pmanuTable Where CInt(proR("IDMOTOR")) = mpItem.IDMOTOR Select proR)
                    Dim pmanuItem As New MotorPromocionesManuales_BE()
                    pmanuItem.IDMOTOR = CInt(pmanuRow("IDMOTOR"))
                    pmanuItem.DESCRIPCION = CStr(pmanuRow("DESCRIPCION"))
                    pmanuItem.IDEMPRESA = CInt(pmanuRow("IDEMPRESA"))
                    pmanuItem.IDSUCURSAL = CInt(pmanuRow("IDSUCURSAL"))
                    mpItem.MANUALES.Add(pmanuItem)
                Next
                ' Table 11 has the shape of table 3 plus PRECIO_OFERTA. It fills CATEGORIASLINEAS2
                ' and leaves CATEGORIASLINEAS alone.
                For Each pcRow2 As DataRow In (From proR As DataRow In pcTable2 Where CInt(proR("IDMOTOR")) = mpItem.IDMOTOR Select proR)
                    Dim pcItem As New MotorPromocionesCategoriasLineas2_BE()
                    pcItem.SECUENCIA = CInt(pcRow2("SECUENCIA"))
                    pcItem.IDCATEGORIA = CInt(pcRow2("IDCATEGORIA"))
                    pcItem.IDLINEA = CInt(pcRow2("IDLINEA"))
                    pcItem.DESCUENTO = CDec(IIf(IsDBNull(pcRow2("DESCUENTO")), 0, pcRow2("DESCUENTO")))
                    pcItem.PRECIO_OFERTA = CDec(IIf(IsDBNull(pcRow2("PRECIO_OFERTA")), 0, pcRow2("PRECIO_OFERTA")))
                    mpItem.CATEGORIASLINEAS2.Add(pcItem)
                Next
                ' Table 12 mirrors table 5 and fills PRODUCTO2, with the same null defaults for
                ' DESCUENTO and PRECIO_OFERTA.
                For Each prRow2 As DataRow In (From proR As DataRow In pprodTable2 Where CInt(proR("IDMOTOR")) = mpItem.IDMOTOR Select proR)
                    Dim prItem As New MotorPromocionesProductos2_BE()
                    prItem.CODIGO_PRODUCTO = CStr(prRow2("CODIGO_PRODUCTO"))
                    prItem.FLAG_LISTA_NEGRA = CStr(prRow2("FLAG_LISTA_NEGRA"))
                    prItem.DESCUENTO = CDec(IIf(IsDBNull(prRow2("DESCUENTO")), 0, prRow2("DESCUENTO")))
                    prItem.PRECIO_OFERTA = CDec(IIf(IsDBNull(prRow2("PRECIO_OFERTA")), 0, prRow2("PRECIO_OFERTA")))
                    mpItem.PRODUCTO2.Add(prItem)
                Next

                ' The entity is added only after all its children are mapped, so the list follows
                ' the first table's row order. An exception in any child aborts the call, and no
                ' partial list is returned.
                mpLST.Add(mpItem)
            Next
        End If

        ' A new list is built on every call, so callers never share results between calls through
        ' this return value.
        Return mpLST
    End Function

End Class
