' Builds and runs the SQL queries that list cash-register document headers, their payment
' movements and the movement codes behind them, counts documents per bank series, and stages
' temporary detail rows. Each method concatenates a query filtered by the company and, where used,
' the branch code taken from AppSettings. It opens a SqlDatabase on General.Conexion(), binds
' caller strings as parameters, and returns the first result table or a scalar. Date ranges go
' through Definiciones.MiFecha with the end day pushed to 23:59 so that day is included. Query
' errors reach the caller as a plain Exception carrying only the original message, while
' NuevoTemporal reports failure by returning False.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities

Partial Public Class Documento_Caja_DAO


    ''' <summary>
    ''' Returns cash document headers with auxiliary, seller and state data from left joins, so a
    ''' header is kept even when no joined row matches. A positive Codigo_Movimiento_Caja selects
    ''' that movement alone, and then both dates and Flag_Enviado are ignored; zero or a negative
    ''' value switches to the date range.
    ''' </summary>
    Public Shared Function ListaCabecera(Codigo_Movimiento_Caja As Integer, Flag_Enviado As String, Fecha_Incio As Date, Fecha_Fin As Date) As DataTable
        ' The documento label gets a prefix by code ('001' gives 'FT ', '002' gives 'BV ', '003'
        ' gives 'NC '), and any other code yields NULL because the CASE has no ELSE. numero_serie
        ' casts characters 1-3 and numero_documento characters 5-11, so "001-0000123" gives 1 and
        ' 123. A non-numeric slice makes the cast fail. Description and identity come from the
        ' header unless blank, else from m_auxiliares, else ''.
        Dim Consulta As String = "select " _
                                     & "documento=case when a.codigo_documento='001' then 'FT ' + a.documento when a.codigo_documento='002' then 'BV ' + a.documento when a.codigo_documento='003' then 'NC ' + a.documento END," _
                                     & "a.flag_enviado,a.documento as doc,a.codigo_documento,cast(substring(a.documento,1,3) as integer) as numero_serie,cast(substring(a.documento,5,7) as integer) as numero_documento,a.fecha,isnull(a.codigo_transaccion,0) as codigo_transaccion,a.codigo_moneda," _
                                     & "a.tipo_auxiliar,isnull(a.codigo_auxiliar,0) as codigo_auxiliar,isnull(a.codigo_vendedor_caja,0) as codigo_vendedor_caja,a.importe_subtotal," _
                                     & "a.importe_descuento,a.porcentaje_impuesto,a.importe_impuesto,isnull(a.importe_inafecto,0.0) as importe_inafecto,isnull(a.importe_afecto,0.0) as importe_afecto," _
                                     & "a.importe_total,isnull(a.importe_acuenta,0.0) as importe_acuenta,a.codigo_estado,a.tipo_cambio,isnull(case when a.descripcion_auxiliar='' then isnull(b.auxiliar,'')" _
                                     & " else a.descripcion_auxiliar end,isnull(b.auxiliar,'')) as descripcion_auxiliar," _
                                     & "isnull(case when a.identidad_auxiliar='' then isnull(b.numero_identidad,'') else a.identidad_auxiliar end,isnull(b.numero_identidad,'')) as identidad_auxiliar," _
                                    & "isnull(a.documento_ref,'') as documento_ref,isnull(b.direccion,'') as direccion,a.usuario_creacion,a.maquina_creacion,a.fecha_creacion,isnull(b.telefono,'') as telefono," _
                                    & "isnull(b.email1,'') as email1,a.porcentaje_descuento,a.codigo_movimiento_caja,a.flag_docmanual,a.flag_venta_personal,isnull(a.codigo_movimiento_caja_ref,0) as codigo_movimiento_caja_ref,isnull(a.codigo_transaccion_ref,0) as codigo_transaccion_ref," _
                                    & "isnull(b.flag_multiple,'N') as flag_multiple,isnull(c.vendedor,'') as vendedor,isnull(c.documento_identidad,'') as documento_identidad," _
                                    & "d.estado " _
                                    & "from cabecera_documento_caja a  with (nolock) left join m_auxiliares b  with (nolock) on a.codigo_empresa=b.codigo_empresa and a.tipo_auxiliar=b.tipo_auxiliar and a.codigo_auxiliar=b.codigo_auxiliar " _
                                    & "left join m_vendedores c  with (nolock) on a.codigo_empresa=c.codigo_empresa and a.codigo_vendedor_caja=c.codigo_vendedor " _
                                    & "left join m_estados d  with (nolock) on a.codigo_estado=d.codigo_estado " _
            & "where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' "
        If Codigo_Movimiento_Caja > 0 Then
            Consulta = Consulta & "and a.codigo_movimiento_caja='" & Codigo_Movimiento_Caja & "'"
        Else
            ' The end bound is Fecha_Fin at 23:59, so rows stamped during the last day up to that
            ' minute fall inside the range.
            Consulta = Consulta & "and a.fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
            ' The sent-flag filter is only reachable in the date branch, and an empty Flag_Enviado
            ' means no flag filter.
            If Flag_Enviado <> "" Then
                Consulta = Consulta & "and a.flag_enviado=@flag_enviado"
            End If
        End If

        Dim sqldb As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = sqldb.GetSqlStringCommand(Consulta)
        ' The parameter is always added, even when the query text does not reference it, and
        ' Nothing is turned into "" before binding.
        sqldb.AddInParameter(cmd, "@flag_enviado", DbType.String, If(Flag_Enviado, ""))
        Try
            Return sqldb.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Lists headers from cabecera_documento, keyed by idempresa and idsucursal rather than
    ''' codigo_empresa. The label is abbreviation, series padded with dbo.formatnum to three digits
    ''' and number padded to six, joined by hyphens. The name comes from the header unless blank,
    ''' otherwise from m_personas.
    ''' </summary>
    Public Shared Function ListaCabecera_Documento(Codigo_Producto As String, Fecha_Incio As Date, Fecha_Fin As Date, codigo_documento As String) As DataTable
        Dim Consulta As String = "select " _
                                     & "documento=(e.abreviado+'-'+dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000')),a.fecha_documento,a.importe_total,d.estado,a.idtransaccion,a.codigo_documento,a.flag_pos_manual,isnull(case when a.nombre='' then isnull(b.persona,'') else a.nombre end,'') as nombre ,numero_documento ,numero_serie ,a.idtransaccion " _
                                     & "from cabecera_documento a left join m_personas b on a.idpersona=b.idpersona " _
                                    & "left join m_estados d on a.codigo_estado=d.codigo_estado " _
                                    & "left join documentos e on a.codigo_documento = e.codigo_documento " _
                                    & "where a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "

        ' An empty codigo_documento falls back to the two document codes configured as
        ' doc_notacredito_manual and doc_ticket_notacredito. Otherwise the bound parameter is the
        ' only code. Headers in state '05' are always excluded.
        Consulta = Consulta & "and a.codigo_documento in (" & IIf(codigo_documento <> "", "@codigo_documento", "'" & ConfigurationManager.AppSettings("doc_notacredito_manual") & "','" & ConfigurationManager.AppSettings("doc_ticket_notacredito") & "'") & ") " _
                                        & "and a.codigo_estado<>'05' " _
                                        & "and a.fecha_documento between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' " _
                                        & "and a.idsucursal='" & ConfigurationManager.AppSettings("idsucursal") & "' "
        ' The tipo_notacredito = 1 filter depends on the literal argument, so the empty-code
        ' fallback never adds it even though it lists configured codes.
        If codigo_documento = "003" Or codigo_documento = "069" Then Consulta = Consulta & "and a.tipo_notacredito = 1 "
        If Codigo_Producto <> "" Then

            ' EXISTS keeps each header once when it has at least one detail line for the product,
            ' where a join would repeat the header per matching line.
            Consulta = Consulta & " and exists (select 1 from detalle_documento c where c.idtransaccion=a.idtransaccion and c.codigo_producto=@codigo_producto) "
        End If
        Dim sqldb As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = sqldb.GetSqlStringCommand(Consulta)
        sqldb.AddInParameter(cmd, "@codigo_documento", DbType.String, If(codigo_documento, ""))
        sqldb.AddInParameter(cmd, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
        ' CommandTimeout is in seconds, so this value leaves the query practically without a time
        ' limit.
        cmd.CommandTimeout = 100000000
        Try
            Return sqldb.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct movement codes with a movement dated in the range. Although the header
    ''' join is LEFT, the codigo_estado test in WHERE drops movements without a header, because NULL
    ''' &lt;&gt; '05' is not true. GROUP BY gives one row per code in ascending order.
    ''' </summary>
    Public Shared Function ListaCod_Mov_Caja_Fecha(Fecha_Incio As Date, Fecha_Fin As Date) As DataTable
        Dim Consulta As String = "select a.codigo_movimiento_caja" _
                                    & " from movimiento_documento_caja a" _
                                    & " left join cabecera_documento_caja b on a.codigo_empresa=b.codigo_empresa and a.codigo_movimiento_caja=b.codigo_movimiento_caja" _
                                    & " where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "'" _
                                    & " and b.codigo_estado<>'05'" _
                                    & " and a.fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "'" _
                                    & " group by a.codigo_movimiento_caja" _
                                    & " order by a.codigo_movimiento_caja"
        Dim sqldb As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = sqldb.GetSqlStringCommand(Consulta)
        Try
            Return sqldb.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the payment lines of one movement within the date range, leaving out forms flagged
    ''' for personal sale. Amounts of form '000' are folded into the same movement's form '001'
    ''' lines before the '000' rows are deleted, so the caller never sees '000' lines.
    ''' </summary>
    Public Shared Function ListaMovimiento_Caja(Codigo_Movimiento_Caja As Integer, Fecha_Incio As Date, Fecha_Fin As Date) As DataTable
        Dim Consulta As String = "select a.codigo_movimiento_caja,isnull(a.codigo_forma_pagoventa,'') as codigo_forma_pagoventa," _
                                    & "a.codigo_moneda,a.secuencia_movimiento,a.fecha," _
                                    & "forma_pagoventa=case when a.codigo_forma_pagoventa='004' then 'PAGO CON NC/' +  a.nc_documento else b.forma_pagoventa + ' ' + c.abreviado end," _
                                    & "abreviado=case when a.codigo_forma_pagoventa='004' then 'PAGO CON NC/' +  a.nc_documento else b.abreviado + ' ' + c.abreviado end," _
                                    & "a.tipo_cambio,a.importe_total,isnull(a.nc_documento,'') as nc_documento,a.nc_fecha,isnull(a.gift_card,'') as gift_card," _
                                    & "a.gift_fecha,isnull(a.nc_origen,'') as nc_origen,isnull(a.codigo_movimiento_caja_ref,0) as codigo_movimiento_caja_ref," _
                                    & "isnull(a.codigo_transaccion_ref,0) as codigo_transaccion_ref,a.flag_nc_otro_pos," _
                                    & "isnull(a.nc_saldo,0.0) as nc_importe_total,isnull(a.nc_saldo,0.0) as nc_saldo,isnull(a.nc_saldo,0.0) as nc_diferencia," _
                                    & "isnull(a.gift_saldo,0.0) as gift_importe_total,isnull(a.gift_saldo,0.0) as gift_saldo,isnull(a.gift_saldo,0.0) as gift_diferencia" _
                                    & " from movimiento_documento_caja a left join " _
                                    & " m_forma_pagoventa b on a.codigo_forma_pagoventa=b.codigo_forma_pagoventa" _
                                    & " left join m_moneda c on a.codigo_moneda=c.codigo_moneda" _
                                    & " where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "'" _
                                    & " and a.codigo_movimiento_caja='" & Codigo_Movimiento_Caja & "'" _
                                    & " and ISNULL(b.flag_venta_personal,'N')<>'S'"
        Consulta = Consulta & " and a.fecha between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        Dim sqldb As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = sqldb.GetSqlStringCommand(Consulta)
        Dim lista As New DataTable
        Dim listaFormasPago As New DataTable
        Try
            ' Running the command twice gives two independent tables: lista is edited and
            ' returned, listaFormasPago is only read to find the '000' rows.
            lista = sqldb.ExecuteDataSet(cmd).Tables(0)
            listaFormasPago = sqldb.ExecuteDataSet(cmd).Tables(0)
            Dim dr2 As DataRow() = listaFormasPago.Select("codigo_forma_pagoventa='000'")
            For Each row As DataRow In dr2
                ' The movement code is quoted as text inside the DataTable filter expression.
                Dim dr1 As DataRow() = lista.Select("codigo_movimiento_caja='" & row("codigo_movimiento_caja") & "' and codigo_forma_pagoventa='001'")

                'Obtenemos el importe menor
                Dim ctSoles = 0D
                ' When several '001' lines share a currency, only the last one's value is kept in
                ' ctSoles or ctOtros.
                Dim ctOtros = 0D
                Dim ctImporteMenor = 0D
                ' The comparisons use the absolute '000' amount, but the signed amount is what
                ' gets added.
                ctImporteMenor = Math.Abs(row("importe_total"))
                For Each drow As DataRow In dr1
                    If drow("codigo_moneda") = "01" Then
                        ctSoles = drow("importe_total")
                    ElseIf drow("codigo_moneda") = "02" Then
                        ' Currency '02' amounts are converted with the line's tipo_cambio so both
                        ' currencies can be compared on one scale.
                        ctOtros = drow("importe_total") * drow("tipo_cambio")
                    End If
                Next
                For Each drow As DataRow In dr1
                    If ctImporteMenor > ctSoles Then
                        If ctOtros > ctSoles Then
                            If ctImporteMenor >= ctOtros Then
                                If drow("codigo_moneda") = "01" Then
                                    drow("importe_total") = drow("importe_total") + row("importe_total")
                                End If
                            Else
                                If drow("codigo_moneda") = "02" Then
                                    ' The '02' line is converted, shifted by the signed '000'
                                    ' amount and converted back. Example: '000' = -40, '01' = 30,
                                    ' '02' = 20 at 3.5 gives ctOtros 70 > 30 and 40 < 70, so (70 -
                                    ' 40) / 3.5 ≈ 8.57.
                                    drow("importe_total") = ((drow("importe_total") * drow("tipo_cambio")) + row("importe_total")) / drow("tipo_cambio")
                                End If
                            End If
                        Else
                            If ctImporteMenor > ctSoles Then
                                If drow("codigo_moneda") = "01" Then
                                    drow("importe_total") = drow("importe_total") + row("importe_total")
                                End If
                            Else
                                If drow("codigo_moneda") = "01" Then
                                    drow("importe_total") = drow("importe_total") + row("importe_total")
                                End If
                            End If
                        End If
                    Else
                        If drow("codigo_moneda") = "01" Then
                            drow("importe_total") = drow("importe_total") + row("importe_total")
                        End If
                    End If
                Next
            Next
            ' Accepting the edits first makes the later AcceptChanges deal only with the row
            ' deletions.
            lista.AcceptChanges()

            Dim dr As DataRow() = lista.Select("codigo_forma_pagoventa='000'")
            For Each r As DataRow In dr
                r.Delete()
            Next
            ' After this AcceptChanges the deleted '000' rows are physically removed, not merely
            ' marked Deleted.
            lista.AcceptChanges()

            Return lista
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the movement code of a header by its document text, document code and manual flag.
    ''' The result can hold zero rows or several.
    ''' </summary>
    Public Shared Function Listar_CodMovCaja(Documento As String, Codigo_Documento As String, Flag_DocManual As String) As DataTable
        Dim Consulta As String = "select codigo_movimiento_caja from cabecera_documento_caja where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_documento=@codigo_documento and documento=@documento and flag_docmanual=@flag_docmanual "
        Dim sqldb As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = sqldb.GetSqlStringCommand(Consulta)
        sqldb.AddInParameter(cmd, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
        sqldb.AddInParameter(cmd, "@documento", DbType.String, If(Documento, ""))
        sqldb.AddInParameter(cmd, "@flag_docmanual", DbType.String, If(Flag_DocManual, ""))
        Try
            Return sqldb.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts the headers of one bank, account and document code whose first three document
    ''' characters equal Serie. The scalar result is converted implicitly to Integer on return.
    ''' </summary>
    Public Shared Function ContarRegistro_Serie(Codigo_Banco As String, Cuenta_Banco As String, Codigo_Documento As String, Serie As String) As Integer
        Dim Consulta As String = "select count(documento) from cabecera_documento_caja where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "' and codigo_banco=@codigo_banco and cuenta_banco=@cuenta_banco and codigo_documento=@codigo_documento and substring(documento,1,3)=@serie"
        Dim DBD As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = DBD.GetSqlStringCommand(Consulta)
        DBD.AddInParameter(cmd, "@codigo_banco", DbType.String, If(Codigo_Banco, ""))
        DBD.AddInParameter(cmd, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
        DBD.AddInParameter(cmd, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
        DBD.AddInParameter(cmd, "@serie", DbType.String, If(Serie, ""))
        Try
            Return DBD.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Stages every detail of BE as one row in tmp_detalle_documento, sending all INSERTs as a
    ''' single batch inside a transaction. It returns True only when the rows affected equal the
    ''' detail count, and otherwise rolls back. Any exception, including failure to open the
    ''' connection, yields False instead of being thrown.
    ''' </summary>
    Public Shared Function NuevoTemporal(BE As Documento_Caja_BE, GlosaReserva As String) As Boolean
        Dim Resultado As Boolean
        Dim sqldb As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand
        Dim con As DbConnection
        Dim cont As Integer = 0
        ' One time string is computed before the loop, so every staged row gets the same
        ' hora_reserva.
        Dim hora_registro As String = Format(Now, "Medium Time")


        Try
            con = sqldb.CreateConnection()
            Try
                con.Open()
                Dim tran As DbTransaction
                tran = con.BeginTransaction
                Try

                    Dim Detalles As String = ""
                    For Each item In BE.Detalles
                        cont = cont + 1
                        ' Each row is written with codigo_transaccion '0', state '01', the
                        ' configured user and branch, and a session string of machine name plus
                        ' unpadded day, month, year, hour, minute and second. Text fields use
                        ' numbered parameters such as @glosa_descuento1 that match cont.
                        Detalles = Detalles & "INSERT INTO tmp_detalle_documento (codigo_transaccion,secuencia,usuario,maquina,cantidad,precio_unitario,glosa_descuento,codigo_estado,codigo_producto,codigo_empresa,porc_descuento,importe_subtotal,importe_impuesto,importe_total,cantidad_regalo,precio_unitario_real, porc_descuento_real, sesion,fecha_reserva,glosa_reserva,hora_reserva,idsucursal) VALUES ('0','" & item.Codigo_Detalle & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina() & "','" & item.Cantidad & "','" & item.Precio_Unitario & "',@glosa_descuento" & cont & ",'01',@codigo_producto" & cont & ",'" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & item.Porcentaje_Descuento & "','" & item.Importe_SubTotal & "','" & item.Importe_Impuesto & "','" & item.Importe_Total & "','" & item.Cantidad_Regalo & "','" & item.Precio_Unitario_Real & "','" & item.Porc_Descuento_Real & "','" & Definiciones.Maquina() & Now.Day & Now.Month & Now.Year & Now.Hour & Now.Minute & Now.Second & "','" & Definiciones.MiFecha(Now) & "',@glosa_reserva,'" & hora_registro & "','" & ConfigurationManager.AppSettings("idsucursal") & "');"
                    Next


                    cmd = sqldb.GetSqlStringCommand(Detalles)
                    Dim indice As Integer = 0
                    ' This loop numbers parameters in the same order as the text-building loop, so
                    ' index N here binds to the placeholders of detail N.
                    For Each item In BE.Detalles
                        indice = indice + 1
                        sqldb.AddInParameter(cmd, "@glosa_descuento" & indice, DbType.String, If(item.Glosa_Descuento, ""))
                        sqldb.AddInParameter(cmd, "@codigo_producto" & indice, DbType.String, If(item.Codigo_Producto, ""))
                    Next
                    ' One @glosa_reserva parameter is shared by every INSERT in the batch.
                    sqldb.AddInParameter(cmd, "@glosa_reserva", DbType.String, If(GlosaReserva, ""))
                    ' ExecuteNonQuery sums the rows affected across the whole batch, so comparing
                    ' it with cont checks that each INSERT added exactly one row.
                    If sqldb.ExecuteNonQuery(cmd, tran) = cont Then
                        tran.Commit()
                        Resultado = True
                    Else
                        tran.Rollback()
                        Resultado = False
                    End If
                Catch ex As Exception
                    ' Any error while building or running the batch rolls back the rows already
                    ' inserted in this transaction.
                    tran.Rollback()
                    Resultado = False
                End Try
            Finally
                ' Disposing the connection runs whether the commit, the rollback or an exception
                ' happened.
                If Not con Is Nothing Then con.Dispose()
            End Try
        Catch ex As Exception
            ' This outer handler covers connection creation and open failures, which occur before
            ' any transaction exists.
            Resultado = False
        End Try
        Return Resultado
    End Function
End Class
