Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Holds only shared functions with no instance state, so each call builds its own SqlDatabase and
''' commands. The read methods return a DataTable or a filled Documento_Caja_Sede_Central_BE, and
''' the write methods report success as Boolean. Company filtering comes from AppSettings: some
''' queries use "idempresa" and others "codigo_empresa_central". Several methods check syscolumns
''' for an IDTRANSACCION column on CABECERA_DOCUMENTO and pick the insert layout from the answer, so
''' the same code serves databases with and without that column.
''' </summary>
Public Class Documento_Caja_Sede_Central_DAO

    ''' <summary>
    ''' Lists headers of point-of-sale documents (flag_pos='S', TIPO_NOTACREDITO = 1) whose document
    ''' type carries flag_notacredito='S', leaving out estado '05' and keeping a date window. Each
    ''' row gets a display column, documento, built from the type's abbreviation, the series and the
    ''' number through dbo.FormatNum. descripcion_auxiliar comes back as an empty string instead of
    ''' null. The connection string is taken from General.Conexion().
    ''' </summary>
    Public Shared Function ListaCabecera_Documento(ByVal Codigo_documento As String, _
                                                   ByVal Fecha_Incio As Date, _
                                                   ByVal Fecha_Fin As Date, _
                                                   ByVal Con As String) As DataTable
        Dim sql As String
        sql = "select a.idtransaccion,a.codigo_transaccion,e.sucursal,a.codigo_documento,documento=(f.abreviado +' '+ dbo.FormatNum(a.numero_serie,'000') + '-' +  dbo.FormatNum(a.numero_documento,'0000000')) "
        sql += ",a.fecha_documento,a.importe_total,d.estado,isnull(a.nombre,'') as descripcion_auxiliar"
        sql += ",a.flag_pos_manual,a.codigo_documento_pos,a.numero_serie,a.numero_documento "
        sql += ",sucursal=(select sucursal from m_sucursales where idsucursal=a.idsucursal)"
        sql += " from cabecera_documento a left join m_estados d on a.codigo_estado=d.codigo_estado"
        sql += " left join m_sucursales e on a.idsucursal=e.idsucursal"
        sql += " left join documentos f on a.codigo_documento = f.codigo_documento"
        ' Codigo_documento goes inside IN ('...') with the outer quotes already written. One code
        ' works as is, but several must arrive pre-joined as A','B. The window runs from midnight
        ' of Fecha_Incio to 23:59 of Fecha_Fin, both passed through Definiciones.MiFecha; for
        ' example, days 1 to 3 of a month cover day 1 00:00 through day 3 23:59. The
        ' f.flag_notacredito test sits in WHERE, so rows whose left join to documentos found
        ' nothing are dropped.
        sql += " where a.idempresa='" + ConfigurationManager.AppSettings("idempresa") + "' and f.flag_notacredito='S' and a.codigo_estado<>'05' and a.fecha_documento between '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' and '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' and a.codigo_documento IN ('" & Codigo_documento & "')"
        sql += " and a.flag_pos='S' AND A.TIPO_NOTACREDITO = 1 "
        Dim db As New SqlDatabase(General.Conexion())
        Dim mCmd As Common.DbCommand = db.GetSqlStringCommand(sql)
        Try
            mCmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(mCmd).Tables(0)
        Catch ex As Exception
            ' The rethrow keeps only the message text, so callers get a plain Exception without
            ' the original type, stack trace or inner exception; the other readers that rethrow
            ' follow the same pattern.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct series numbers used by POS documents of one document type and manual
    ''' flag, highest first, in a column aliased serie. With no declared return type the function
    ''' returns Object, which at run time holds the DataTable or Nothing.
    ''' </summary>
    Public Shared Function ListaCBSerie(ByVal Flag_DocManual As String, ByVal Codigo_Documento As String, ByVal Con As String)
        Dim sql As String
        sql = "select numero_serie as serie from cabecera_documento where " & _
                "codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & " ' " & _
                "and flag_pos='S' and Flag_Pos_Manual=@Flag_Pos_Manual and codigo_documento_pos=@Codigo_Documento_Pos " & _
                "group by numero_serie order by serie desc"
        Dim db As New SqlDatabase(Con)
        Dim mCmd As Common.DbCommand = db.GetSqlStringCommand(sql)
        ' Both filters are bound as parameters. A Nothing argument becomes an empty string, which
        ' matches only rows whose column holds an empty string.
        db.AddInParameter(mCmd, "@Flag_Pos_Manual", DbType.String, If(Flag_DocManual, ""))
        db.AddInParameter(mCmd, "@Codigo_Documento_Pos", DbType.String, If(Codigo_Documento, ""))
        Try
            mCmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(mCmd).Tables(0)
        Catch ex As Exception
            ' Any failure yields Nothing instead of an exception, so callers must test for Nothing
            ' before using the result.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists POS headers of the central company with codigo_documento_pos '003' that are not in
    ''' estado '05' and still have a positive balance, newest document date first. aplicado is the
    ''' absolute importe_acuenta (0 when null), and saldo is the absolute total minus aplicado, so
    ''' the stored signs do not matter. For example, a total of -150 with -50 on account gives
    ''' aplicado 50 and saldo 100, and the row is kept; a fully applied header gives 0 and is
    ''' filtered out.
    ''' </summary>
    Public Shared Function ListaNotaCredito_Cabecera(ByVal Con As String) As DataTable
        Dim sql As String
        sql = "select a.codigo_transaccion,a.numero_serie,a.numero_documento" & _
              ",a.fecha_documento,(dbo.FormatNum(a.numero_serie,'000') + '-' +  dbo.FormatNum(a.numero_documento,'0000000')) as documento" & _
              ",b.auxiliar,c.abreviado as moneda,d.estado,abs(a.importe_total) as importe_total" & _
              ",e.punto_emision,a.flag_pos_manual,a.codigo_documento_pos" & _
              ",cast((isnull(abs(importe_acuenta),0.0)) as decimal) as aplicado" & _
              ",(abs(a.importe_total) - cast((isnull(abs(importe_acuenta),0.0)) as decimal)) as saldo" & _
              " from cabecera_documento a left join m_auxiliares b on a.codigo_empresa=b.codigo_empresa and a.tipo_auxiliar=b.tipo_auxiliar" & _
              " and a.codigo_auxiliar=b.codigo_auxiliar" & _
              " left join m_moneda c on a.codigo_moneda=c.codigo_moneda" & _
              " left join m_estados d on a.codigo_estado=d.codigo_estado" & _
              " left join m_punto_emision e on a.codigo_empresa=e.codigo_empresa and a.codigo_punto_emision=e.codigo_punto_emision" & _
              " where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and a.codigo_estado<>'05' and a.codigo_documento_pos='003' and a.flag_pos='S' and (abs(a.importe_total) - cast((isnull(abs(importe_acuenta),0.0)) as decimal))>0" & _
              " order by a.fecha_documento desc "
        Dim db As New SqlDatabase(Con)
        Dim mCmd As Common.DbCommand = db.GetSqlStringCommand(sql)
        Try
            mCmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(mCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the movements of one transaction in movimiento order. Each row carries the
    ''' series-number text of the header it points to through codigo_transaccion_ref, that header's
    ''' estado, and the emission point reached through the cash closing the movement belongs to. A
    ''' null reference is mapped to 0 for the join, which leaves those columns null unless a header
    ''' numbered 0 exists.
    ''' </summary>
    Public Shared Function ListaNotaCredito_Movimientos(ByVal Codigo_Transaccion As Integer, ByVal Con As String) As DataTable
        Dim sql As String
        sql = "select a.movimiento,a.fecha,a.importe"
        sql += ",a.usuario_creacion,a.maquina_creacion,c.estado,e.punto_emision"
        sql += ",(dbo.FormatNum(b.numero_serie,'000') + '-' +  dbo.FormatNum(b.numero_documento,'0000000')) as doc"
        sql += " from movimiento_documento a left join cabecera_documento b on a.codigo_empresa=b.codigo_empresa and isnull(a.codigo_transaccion_ref,0)=b.codigo_transaccion"
        sql += " left join m_estados c on b.codigo_estado=c.codigo_estado"
        sql += " left join cabecera_cierre_caja d on a.codigo_empresa=d.codigo_empresa and a.codigo_cierre_caja=d.codigo_cierre_caja"
        sql += " left join m_punto_emision e on a.codigo_empresa=e.codigo_empresa and d.codigo_punto_emision=e.codigo_punto_emision"
        sql += " where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and a.codigo_transaccion='" & Codigo_Transaccion & "'"
        sql += " order by a.movimiento"
        Dim db As New SqlDatabase(Con)
        Dim mCmd As Common.DbCommand = db.GetSqlStringCommand(sql)
        Try
            mCmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(mCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds the lines of an original document with quantities reduced by what later documents
    ''' already took from it. The first query finds the '003' POS headers, not in estado '05', whose
    ''' codigo_transaccion_origen is the given transaction. The second reads the original's lines
    ''' with absolute amounts, saldo starting at abs(cantidad), and stock taken from saldos_almacen
    ''' for the warehouse named in m_parametro_puntoventa.
    ''' </summary>
    Public Shared Function ListaDetalleNotaCredito(ByVal Codigo_Transaccion As Integer, ByVal Con As String) As DataTable
        Dim sql As String
        sql = "select codigo_transaccion from cabecera_documento where codigo_transaccion_origen='" & Codigo_Transaccion & "' and codigo_documento_pos='003' and flag_pos='S' and codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and codigo_estado<>'05'"
        Dim db As New SqlDatabase(Con)
        Dim mCmd As Common.DbCommand = db.GetSqlStringCommand(sql)
        Dim DTNC As New DataTable
        Dim mDT As New DataTable
        Dim mDTTot As New DataTable
        Dim mColumna As New DataColumn

        Try
            mCmd.CommandTimeout = 100000000
            DTNC = db.ExecuteDataSet(mCmd).Tables(0)


            ' total_afecto and total_inafecto both start as the line total, and
            ' precio_unitario_real and porc_descuento_real copy the price and discount, giving
            ' callers working columns they can change while the stored values stay in the row.
            sql = "select A.secuencia as codigo_detalle,A.codigo_producto,B.producto,isnull(b.flag_inafecto,'') as flag_inafecto,a.cantidad,abs(a.cantidad) as saldo,abs(a.precio_unitario) as precio_unitario,a.porc_descuento as porcentaje_descuento,abs(a.importe_subtotal) as importe_subtotal,abs(a.importe_impuesto) as importe_impuesto,abs(a.importe_total) as importe_total,abs(a.importe_total) as total_afecto,abs(a.importe_total) as total_inafecto,abs(a.precio_unitario) as precio_unitario_real, a.porc_descuento as porc_descuento_real,e.stock_fecha,e.stock_fecha as stock,isnull(b.flag_no_kardex,'') as flag_no_kardex from detalle_documento A LEFT JOIN m_productos b on a.CODIGO_PRODUCTO=b.CODIGO_PRODUCTO and a.CODIGO_EMPRESA=b.CODIGO_EMPRESA left join m_parametro_puntoventa d on a.codigo_empresa=d.codigo_empresa left join saldos_almacen e on a.codigo_empresa=e.codigo_empresa and d.codigo_almacen=e.codigo_almacen and a.codigo_producto=e.codigo_producto where a.codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and codigo_transaccion='" & Codigo_Transaccion & "'"

            Dim mCmd2 As Common.DbCommand = db.GetSqlStringCommand(sql)
            mCmd2.CommandTimeout = 100000000
            mDTTot = db.ExecuteDataSet(mCmd2).Tables(0)

            ' Appends an empty string column, codigo_unimed, for callers to fill; every row holds
            ' DBNull in it when returned.
            mColumna = New DataColumn
            mColumna.DataType = System.Type.GetType("System.String")
            mColumna.ColumnName = "codigo_unimed"
            mDTTot.Columns.Add(mColumna)

            ' For each derived document, every one of its lines is matched by product code against
            ' all original lines, and the original's cantidad is replaced by cantidad minus the
            ' derived quantity, so reductions add up. For example, 10 units followed by derived
            ' documents taking 3 and then 2 leave 7 and then 5, in both cantidad and saldo. A
            ' product that appears on several original lines is reduced on each of them.
            If DTNC.Rows.Count > 0 Then
                For Each row1 As DataRow In DTNC.Rows
                    sql = "select codigo_producto, cantidad from detalle_documento where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and " & _
                          "codigo_transaccion='" & row1("codigo_transaccion") & "'"
                    Dim mCmd1 As Common.DbCommand = db.GetSqlStringCommand(sql)
                    mCmd1.CommandTimeout = 100000000
                    mDT = db.ExecuteDataSet(mCmd1).Tables(0)
                    For Each row As DataRow In mDT.Rows
                        For Each row2 As DataRow In mDTTot.Rows
                            If row2("codigo_producto") = row("codigo_producto") Then
                                row2("saldo") = row2("cantidad") - row("cantidad")
                                row2("cantidad") = row2("saldo")
                            End If
                        Next
                    Next
                Next
                ' AcceptChanges marks the edited rows Unchanged, so a caller that later checks
                ' RowState or updates through an adapter does not see the reductions as pending
                ' changes.
                mDTTot.AcceptChanges()
                Return mDTTot
            Else
                Return mDTTot
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the lines of one document by idtransaccion, reached from cabecera_kardex filtered by
    ''' AppSettings "idempresa", on the General.Conexion() database. The WHERE on a.idtransaccion
    ''' keeps only kardex headers that have matching lines. Product name, unit and flags default to
    ''' empty strings, and codigo_vendedor and cantidad_regalo default to 0. descuento is the
    ''' discount per unit: 10 percent on a price of 25 gives 2.5.
    ''' </summary>
    Public Shared Function ListaDetalle(ByVal Codigo_Transaccion As Integer, ByVal Con As String) As DataTable
        Dim sql As String
        sql = "select a.secuencia as codigo_detalle,a.codigo_producto,isnull(B.producto,'') as producto," & _
              "isnull(b.flag_inafecto,'') as flag_inafecto,a.cantidad,a.precio_unitario," & _
              "a.porc_descuento as porcentaje_descuento,a.importe_subtotal,a.importe_impuesto," & _
              "a.importe_total,isnull(b.flag_no_kardex,'') as flag_no_kardex,((a.porc_descuento/100)*" & _
              " a.precio_unitario) as descuento,isnull(a.codigo_vendedor,0) as codigo_vendedor," & _
              "a.usuario_creacion,a.maquina_creacion,a.fecha_creacion," & _
              "isnull(b.codigo_unimed,'') as codigo_unimed,a.importe_total as total_afecto," & _
              "a.importe_total as total_inafecto,isnull(a.cantidad_regalo,0.0) as cantidad_regalo,a.precio_unitario as precio_unitario_real," & _
              "a.porc_descuento as porc_descuento_real" & _
              " from cabecera_kardex c left join detalle_documento a on c.idtransaccion = a.idtransaccion" & _
              " LEFT JOIN productos b on a.CODIGO_PRODUCTO=b.CODIGO_PRODUCTO where c.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and a.idtransaccion='" & Codigo_Transaccion & "'"

        Dim db As New SqlDatabase(General.Conexion())
        Dim mCmd As Common.DbCommand = db.GetSqlStringCommand(sql)
        Dim mDT As New DataTable
        Dim mColumna As New DataColumn
        Try
            mCmd.CommandTimeout = 100000000
            mDT = db.ExecuteDataSet(mCmd).Tables(0)
            ' Adds an empty Int32 column, codigo_ubicacion, as a slot each caller assigns; all
            ' rows start with DBNull there.
            mColumna = New DataColumn
            mColumna.DataType = System.Type.GetType("System.Int32")
            mColumna.ColumnName = "codigo_ubicacion"
            mDT.Columns.Add(mColumna)
            Return mDT
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the payment movements of one document by idtransaccion, with the header filtered by
    ''' AppSettings "idempresa". Payment code '004' shows the fixed label 'PAGO CON NC/' in both
    ''' text columns. Other codes show the payment form, or its abbreviation, followed by the
    ''' currency abbreviation.
    ''' </summary>
    Public Shared Function ListaMovimiento(ByVal Codigo_Transaccion As Integer, ByVal Con As String) As DataTable
        Dim sql As String
        ' importe_total is converted only for codigo_moneda '02', by multiplying by the row's
        ' tipo_cambio: 100 at 3.75 gives 375; any other currency returns importe unchanged. When
        ' the payment-form or currency join finds no row, the + concatenation yields null under
        ' SQL Server's default null-concatenation setting.
        sql = "select isnull(a.codigo_forma_pagoventa,'') as codigo_forma_pagoventa" & _
              ",a.codigo_moneda,movimiento as secuencia_movimiento,a.fecha," & _
        "forma_pagoventa=case when a.codigo_forma_pagoventa='004' then 'PAGO CON NC/' " & _
        " else b.forma_pagoventa + ' ' + c.abreviado end," & _
        "abreviado=case when a.codigo_forma_pagoventa='004' then 'PAGO CON NC/' " & _
        " else b.abreviado + ' ' + c.abreviado end," & _
        "importe_total=case when a.codigo_moneda='02' then a.importe * a.tipo_cambio" & _
        " else a.importe end,a.tipo_cambio,a.importe" & _
        " from movimiento_documento a left join  m_forma_pagoventa b on a.codigo_forma_pagoventa=b.codigo_forma_pagoventa" & _
        " left join m_moneda c on a.codigo_moneda=c.codigo_moneda" & _
        " left join cabecera_documento d on d.idtransaccion = a.idtransaccion" & _
        " where d.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and a.idtransaccion='" & Codigo_Transaccion & "'"
        Dim db As New SqlDatabase(General.Conexion())
        Dim mCmd As Common.DbCommand = db.GetSqlStringCommand(sql)
        Try
            mCmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(mCmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Finds a POS header by series, number, manual flag and one or more codigo_documento_pos
    ''' values, optionally restricted to one cash movement, and copies its key fields into a new
    ''' Documento_Caja_Sede_Central_BE. saldo is computed as in ListaNotaCredito_Cabecera. The
    ''' company literal is '0' followed by AppSettings "idempresa", so a setting of 1 searches
    ''' codigo_empresa '01'.
    ''' </summary>
    Public Shared Function ObtenerCabecera_Documento(ByVal Numero_Serie As Integer, ByVal Numero_Documento As Integer, ByVal Codigo_Documento_Pos As String, ByVal Flag_Pos_Manual As String, ByVal Codigo_Movimiento_Caja As Integer, ByVal Con As String) As Documento_Caja_Sede_Central_BE
        Dim sql As String
        ' Codigo_Documento_Pos is pasted inside IN ( ) with no quotes added, so the caller must
        ' supply a ready list such as '001','003'. Series and number are compared as quoted text,
        ' which relies on SQL Server's implicit conversion against the columns.
        sql = "select codigo_transaccion,numero_serie,numero_documento,fecha_documento," &
            "(abs(importe_total) - cast((isnull(abs(importe_acuenta),0.0)) as decimal)) as saldo," &
            "codigo_estado,codigo_auxiliar,porc_descuento,PORC_IMPUESTO from cabecera_documento where codigo_empresa='0" & ConfigurationManager.AppSettings("idempresa") &
            "' and numero_serie='" & Numero_Serie &
            "' and numero_documento='" & Numero_Documento &
            "' and flag_pos='S' and flag_pos_manual=@Flag_Pos_Manual" &
            " and codigo_documento_pos in (" & Codigo_Documento_Pos &
            ") "
        ' Zero or a negative value skips the cash-movement filter, so the lookup then spans every
        ' movement with that series and number.
        If Codigo_Movimiento_Caja > 0 Then
            sql += "and codigo_movimiento_caja='" & Codigo_Movimiento_Caja & "'"
        End If
        Dim db As New SqlDatabase(General.Conexion())
        Dim mCmd As Common.DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(mCmd, "@Flag_Pos_Manual", DbType.String, If(Flag_Pos_Manual, ""))
        Dim Documento_Caja_Sede_Central_BE As New Documento_Caja_Sede_Central_BE
        Try
            Using dr As Common.DbDataReader = db.ExecuteReader(mCmd)
                ' If several rows match, each read overwrites the fields, so the last row returned
                ' wins; the query has no ORDER BY, so which row that is remains undefined.
                If dr.HasRows Then
                    While dr.Read
                        Documento_Caja_Sede_Central_BE.Codigo_Transaccion = IIf(IsDBNull(dr.Item("codigo_transaccion")) = True, 0, dr.Item("codigo_transaccion"))
                        Documento_Caja_Sede_Central_BE.Numero_Serie = IIf(IsDBNull(dr.Item("numero_serie")) = True, 0, dr.Item("numero_serie"))
                        Documento_Caja_Sede_Central_BE.Numero_Documento = IIf(IsDBNull(dr.Item("numero_documento")) = True, 0, dr.Item("numero_documento"))
                        Documento_Caja_Sede_Central_BE.Fecha_Documento = IIf(IsDBNull(dr.Item("fecha_documento")) = True, Nothing, dr.Item("fecha_documento"))
                        Documento_Caja_Sede_Central_BE.Saldo = IIf(IsDBNull(dr.Item("saldo")) = True, 0.0, dr.Item("saldo"))
                        Documento_Caja_Sede_Central_BE.Codigo_Estado = IIf(IsDBNull(dr.Item("codigo_estado")) = True, "", dr.Item("codigo_estado"))
                        Documento_Caja_Sede_Central_BE.Codigo_Auxiliar = IIf(IsDBNull(dr.Item("codigo_auxiliar")) = True, 0, dr.Item("codigo_auxiliar"))
                        Documento_Caja_Sede_Central_BE.Porc_Descuento = IIf(IsDBNull(dr.Item("porc_descuento")) = True, 0.0, dr.Item("porc_descuento"))
                        Documento_Caja_Sede_Central_BE.Porc_Impuesto = IIf(IsDBNull(dr.Item("PORC_IMPUESTO")) = True, 0.0, dr.Item("PORC_IMPUESTO"))
                    End While
                    Return Documento_Caja_Sede_Central_BE
                Else
                    ' With no match, the fresh object comes back with keys and saldo zeroed and
                    ' Fecha_Documento set to Nothing, which is the Date default. Callers detect
                    ' "not found" by Codigo_Transaccion = 0. Codigo_Estado, Codigo_Auxiliar and
                    ' the percentages keep the object's initial values.
                    Documento_Caja_Sede_Central_BE.Codigo_Transaccion = 0
                    Documento_Caja_Sede_Central_BE.Numero_Serie = 0
                    Documento_Caja_Sede_Central_BE.Numero_Documento = 0
                    Documento_Caja_Sede_Central_BE.Fecha_Documento = Nothing
                    Documento_Caja_Sede_Central_BE.Saldo = 0.0
                    Return Documento_Caja_Sede_Central_BE
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a transaction number exists for the central company on the Con database. The
    ''' returned object carries that number when a row is found and 0 otherwise.
    ''' </summary>
    Public Shared Function ObtenerCabecera(ByVal Codigo_Transaccion As Integer, ByVal Con As String) As Documento_Caja_Sede_Central_BE
        Dim sql As String
        sql = "select codigo_transaccion" &
            " from cabecera_documento " &
            "where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") &
            "' and codigo_transaccion='" & Codigo_Transaccion &
            "' "
        Dim db As New SqlDatabase(Con)
        Dim mCmd As Common.DbCommand = db.GetSqlStringCommand(sql)
        Dim Documento_Caja_Sede_Central_BE As New Documento_Caja_Sede_Central_BE
        Try
            Using dr As Common.DbDataReader = db.ExecuteReader(mCmd)
                If dr.HasRows Then
                    While dr.Read
                        Documento_Caja_Sede_Central_BE.Codigo_Transaccion = IIf(IsDBNull(dr.Item("codigo_transaccion")) = True, 0, dr.Item("codigo_transaccion"))
                    End While
                    Return Documento_Caja_Sede_Central_BE
                Else
                    Documento_Caja_Sede_Central_BE.Codigo_Transaccion = 0
                    Return Documento_Caja_Sede_Central_BE
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the IDTRANSACCION of a central-company header, or 0 when the table has no such
    ''' column, no row matches or the value is null. It runs on its own connection, outside any
    ''' caller's transaction.
    ''' </summary>
    Public Shared Function ObTener_IdTransaccion(ByVal Codigo_Transaccion As Integer, ByVal Con As String) As Integer
        Dim sql As String = ""
        Dim db As New SqlDatabase(Con)
        Dim mCmd As Common.DbCommand
        Dim dr As Common.DbDataReader
        Dim mId As Integer = 0
        Try
            sql = "SELECT COUNT(*) FROM syscolumns WHERE name='IDTRANSACCION' AND [id]=object_id('CABECERA_DOCUMENTO')"
            mCmd = db.GetSqlStringCommand(sql)
            ' A count above 0 means the column exists; asking for idtransaccion without this check
            ' would raise an invalid-column error on databases that lack it.
            If db.ExecuteScalar(mCmd) > 0 Then
                sql = "select idtransaccion" & _
                " from cabecera_documento " & _
                "where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & _
                "' and codigo_transaccion='" & Codigo_Transaccion & _
                "' "
                mCmd = db.GetSqlStringCommand(sql)
                dr = db.ExecuteReader(mCmd)
                Using dr
                    If dr.HasRows Then
                        While dr.Read
                            mId = IIf(IsDBNull(dr.Item("idtransaccion")) = True, 0, dr.Item("idtransaccion"))
                        End While
                        Return mId
                    End If
                End Using
            End If
            ' Reached when the column is missing or no header matched.
            mId = 0
            Return mId
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new POS header and its lines under the next codigo_transaccion, creates the kardex
    ''' header, marks the cash document as sent, commits, and then adds the kardex detail. dbp (from
    ''' Con) carries every document and kardex write in mTransacionp, while db (from
    ''' General.Conexion()) carries only the Actualiza_Enviado call in mTransaccion. Returns True
    ''' only when every step succeeds, including the kardex detail that runs after commit. Failures
    ''' before the commits roll back both transactions.
    ''' </summary>
    Public Shared Function Nuevo(ByVal Flag_Central As String, ByVal BE As Documento_Caja_Sede_Central_BE, ByVal BE_Kardex As Kardex_POS_BE, ByVal Con As String) As Boolean
        Dim sql As String
        ' UPDLOCK with HOLDLOCK keeps a lock on the rows read, and the range behind them, until
        ' mTransacionp ends. A second Nuevo against the same database therefore waits here instead
        ' of reading the same maximum, which keeps the max-plus-one number unique.
        sql = "select top 1 codigo_transaccion from cabecera_documento WITH (UPDLOCK, HOLDLOCK) where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' order by codigo_transaccion desc"
        Dim db As New SqlDatabase(General.Conexion())
        Dim dbp As New SqlDatabase(Con)
        Dim mcmd As Common.DbCommand = dbp.GetSqlStringCommand(sql)
        Dim mCodigo_Kardex As Integer = 0
        Dim mDet As Integer = 0
        Dim mError As String = ""
        Dim msql As String
        Dim mConfirmado As Boolean = False

        Try
            Using mConexion As Common.DbConnection = db.CreateConnection
                mConexion.Open()
                Dim mTransaccion As Common.DbTransaction = mConexion.BeginTransaction
                Using mConexionp As Common.DbConnection = dbp.CreateConnection
                    mConexionp.Open()
                    Dim mTransacionp As Common.DbTransaction = mConexionp.BeginTransaction
                    Try
                        Dim dr As Common.DbDataReader
                        Dim mCodigo_Transaccion As Integer
                        ' The new number is the highest existing codigo_transaccion plus 1, or 1
                        ' when the company has none: a top value of 857 gives 858.
                        dr = dbp.ExecuteReader(mcmd, mTransacionp)
                        If dr.HasRows Then
                            While dr.Read
                                mCodigo_Transaccion = dr.Item("codigo_transaccion") + 1
                            End While
                        Else
                            mCodigo_Transaccion = 1
                        End If
                        ' The reader must be closed before the next command runs on the same
                        ' connection, because a SqlConnection without MARS refuses a second
                        ' command while a reader is open.
                        dr.Close()
                        mcmd.Dispose()
                        sql = ""
                        ' fecha_contable, fecha_vencimiento and fecha_entrega all take the date
                        ' part of Fecha_Documento, while fecha_cancelacion takes it with its time.
                        ' codigo_forpag is fixed to '001', codigo_vendedor and
                        ' codigo_transaccion_origen become NULL when 0, and Direccion fills both
                        ' address columns. Apostrophes in Nombre are replaced by double-quote
                        ' characters, so the stored name differs from the input. Other text goes
                        ' through Texto_Sql or an inline Replace, both of which double the
                        ' apostrophes.
                        sql = "INSERT INTO cabecera_documento (CODIGO_EMPRESA,codigo_transaccion,codigo_documento,numero_serie,numero_documento," &
                        "fecha_documento,codigo_moneda,tipo_auxiliar,codigo_auxiliar,fecha_CONTABLE," &
                        "FECHA_VENCIMIENTO,FECHA_ENTREGA,CODIGO_FORPAG," &
                        "CODIGO_VENDEDOR,IMPORTE_SUBTOTAL,IMPORTE_DESCUENTO,IMPORTE_RETENCION,PORC_IMPUESTO," &
                        "IMPORTE_IGV,IMPORTE_INAFECTO,IMPORTE_TOTAL,IMPORTE_ACUENTA," &
                        "FECHA_CANCELACION,CODIGO_ESTADO,TIPO_CAMBIO," &
                        "DOCUMENTO_REFERENCIA,GLOSA,NOMBRE,DIRECCION,DIRECCION_ENTREGA,FLAG_CONTABILIZADO,USUARIO_CREACION,MAQUINA_CREACION,FECHA_CREACION,FLAG_GENERICO,TELEFONO,CORREO_ELECTRONICO,FLAG_DESCUENTO,codigo_transaccion_origen,FLAG_PRECIO_IMPONIBLE,FLAG_PRECIO_EDITABLE,FLAG_DESCUENTO_EDITABLE,PORC_DESCUENTO,FLAG_IMPRIME_DETALLADO,CODIGO_DOCUMENTO_POS,CODIGO_MOVIMIENTO_CAJA,FLAG_POS,FLAG_POS_MANUAL,CODIGO_PUNTO_EMISION,FLAG_ENVIADO,FLAG_ENTREGADO,IDENTIDAD,FLAG_IMPRESO,FLAG_VENTA_PERSONAL,FLAG_MIGRADO) " &
                        "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa_central") & "','" & mCodigo_Transaccion & "'," &
                        "'" & Texto_Sql(BE.Codigo_Documento) & "','" & BE.Numero_Serie & "','" & BE.Numero_Documento & "'," &
                        "'" & Definiciones.MiFecha(BE.Fecha_Documento.Date) & "','" & Texto_Sql(BE.Codigo_Moneda) & "','" & Texto_Sql(BE.Tipo_Auxiliar) & "','" & BE.Codigo_Auxiliar & "'," &
                        "'" & Definiciones.MiFecha(BE.Fecha_Documento.Date) & "','" & Definiciones.MiFecha(BE.Fecha_Documento.Date) & "','" & Definiciones.MiFecha(BE.Fecha_Documento.Date) & "','001'," &
                        "" & IIf(BE.Codigo_Vendedor = 0, "NULL", "'" & BE.Codigo_Vendedor & "'") & ",'" & BE.Importe_SubTotal & "','" & BE.Importe_Descuento & "','0.0','" & BE.Porc_Impuesto & "','" & BE.Importe_IGV & "','" & BE.Importe_Inafecto & "','" & BE.Importe_Total & "'," &
                        "'" & BE.Importe_ACuenta & "','" & Definiciones.MiFecha(BE.Fecha_Documento) & "','" & Texto_Sql(BE.Codigo_Estado) & "','" & BE.Tipo_Cambio & "'," &
                        "'" & Replace(BE.Documento_Referencia, "'", "''") & "','" & Replace(BE.Glosa, "'", "''") & "','" & BE.Nombre.Replace("'", """") & "','" & Replace(BE.Direccion, "'", "''") & "','" & Replace(BE.Direccion, "'", "''") & "','N','" & Texto_Sql(BE.Usuario_Creacion) & "','" & Texto_Sql(BE.Maquina_Creacion) & "','" & Definiciones.MiFecha(BE.Fecha_Creacion) & "'," &
                        "'N','" & Replace(BE.Telefono, "'", "''") & "','" & Replace(BE.Correo_Electronico, "'", "''") & "','N'," &
                        "" & IIf(BE.Codigo_Transaccion_Origen = 0, "NULL", "'" & BE.Codigo_Transaccion_Origen & "'") & ",'N','N','N','" & BE.Porc_Descuento & "','N','" & Texto_Sql(BE.Codigo_Documento_Pos) & "','" & BE.Codigo_Movimiento_Caja & "','S','" & Texto_Sql(BE.Flag_Pos_Manual) & "','" & Texto_Sql(BE.Codigo_Punto_Emision) & "','N','N','" & Replace(BE.Identidad, "'", "''") & "','N','" & Texto_Sql(BE.Flag_Venta_Personal) & "','N') "

                        mcmd = dbp.GetSqlStringCommand(sql)
                        msql = ""
                        mError = "cabecera_documento"
                        ' ExecuteNonQuery returns the affected-row count, which can include rows
                        ' touched by triggers. A count above 2 rolls back both transactions and
                        ' returns False; counts of 0 to 2 continue.
                        If dbp.ExecuteNonQuery(mcmd, mTransacionp) > 2 Then
                            mTransaccion.Rollback()
                            mTransacionp.Rollback()
                            Return False
                        End If
                        mcmd.Dispose()
                        sql = ""
                        ' The IDTRANSACCION column test decides the line layout: with the column,
                        ' each line also stores the header's identity value; without it, lines
                        ' carry only codigo_transaccion.
                        sql = "SELECT COUNT(*) FROM syscolumns WHERE name='IDTRANSACCION' AND [id]=object_id('CABECERA_DOCUMENTO')"
                        mcmd = dbp.GetSqlStringCommand(sql)
                        If dbp.ExecuteScalar(mcmd, mTransacionp) > 0 Then
                            Dim mCodigo As Integer
                            mcmd.Dispose()
                            sql = ""
                            ' @@IDENTITY is read on the same connection and transaction that
                            ' inserted the header. It returns the last identity generated in that
                            ' session, which includes identities produced by triggers fired there.
                            sql = "SELECT @@IDENTITY"
                            mcmd = dbp.GetSqlStringCommand(sql)
                            mcmd.CommandTimeout = 100000000
                            mCodigo = dbp.ExecuteScalar(mcmd, mTransacionp)
                            ' Every line is appended to one batch of semicolon-ended INSERT
                            ' statements, and mDet counts them so the total can be checked after
                            ' execution. PRECIO_TITULO is fixed at 0.0, and PRECIO_PUBLICO and
                            ' PRECIO_BRUTO both repeat the unit price. A blank or whitespace-only
                            ' CODIGO_UNIMED and a zero vendor become NULL.
                            For Each detalle As Documento_Caja_Sede_Central_BE.DetalleBE In BE.Detalles
                                mDet += 1
                                msql += "INSERT INTO detalle_documento (CODIGO_EMPRESA,CODIGO_TRANSACCION," &
                                        "IdTransaccion,SECUENCIA,CODIGO_PRODUCTO,CANTIDAD," &
                                        "PRECIO_UNITARIO,DESCUENTO,CODIGO_ESTADO," &
                                        "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," &
                                        "CODIGO_UNIMED,CODIGO_ALMACEN," &
                                        "PORC_DESCUENTO,PORC_IMPUESTO,IMPORTE_SUBTOTAL,IMPORTE_IMPUESTO,IMPORTE_TOTAL," &
                                        "FLAG_TITULO,FLAG_MUESTRA,PRECIO_TITULO,PRECIO_PUBLICO,PRECIO_BRUTO," &
                                        "CODIGO_VENDEDOR,CANTIDAD_REGALO," &
                                        "FLAG_INAFECTO,CANTIDAD_REPORTE) " &
                                        "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa_central") & "','" & mCodigo_Transaccion & "'," &
                                        "'" & mCodigo & "','" & detalle.Secuencia & "','" & Texto_Sql(detalle.Codigo_Producto) & "','" & detalle.Cantidad & "'," &
                                        "'" & detalle.Precio_Unitario & "','" & detalle.Descuento & "','" & Texto_Sql(detalle.Codigo_Estado) & "'," &
                                        "'" & Definiciones.MiFecha(detalle.Fecha_Creacion) & "','" & Texto_Sql(detalle.Usuario_Creacion) & "','" & Texto_Sql(detalle.Maquina_Creacion) & "'," &
                                        "" & IIf(Trim(detalle.Codigo_UniMed) = "", "NULL", "'" & Texto_Sql(detalle.Codigo_UniMed) & "'") & ",'" & Texto_Sql(detalle.Codigo_Almacen) & "'," &
                                        "'" & detalle.Porc_Descuento & "','" & detalle.Porc_Impuesto & "','" & detalle.Importe_SubTotal & "','" & detalle.Importe_Impuesto & "','" & detalle.Importe_Total & "'," &
                                        "'N','N','0.0','" & detalle.Precio_Unitario & "','" & detalle.Precio_Unitario & "'," &
                                        "" & IIf(detalle.Codigo_Vendedor = 0, "NULL", "'" & detalle.Codigo_Vendedor & "'") & ",'" & detalle.Cantidad_Regalo & "'," &
                                        "'" & Texto_Sql(detalle.Flag_Inafecto) & "','" & detalle.Cantidad_Reporte & "'); "

                            Next
                        Else
                            ' Builds the same line layout minus IdTransaccion, for databases whose
                            ' header table lacks that column.
                            For Each detalle As Documento_Caja_Sede_Central_BE.DetalleBE In BE.Detalles
                                mDet += 1
                                msql += "INSERT INTO detalle_documento (CODIGO_EMPRESA,CODIGO_TRANSACCION," &
                                        "SECUENCIA,CODIGO_PRODUCTO,CANTIDAD," &
                                        "PRECIO_UNITARIO,DESCUENTO,CODIGO_ESTADO," &
                                        "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," &
                                        "CODIGO_UNIMED,CODIGO_ALMACEN," &
                                        "PORC_DESCUENTO,PORC_IMPUESTO,IMPORTE_SUBTOTAL,IMPORTE_IMPUESTO,IMPORTE_TOTAL," &
                                        "FLAG_TITULO,FLAG_MUESTRA,PRECIO_TITULO,PRECIO_PUBLICO,PRECIO_BRUTO," &
                                        "CODIGO_VENDEDOR,CANTIDAD_REGALO," &
                                        "FLAG_INAFECTO,CANTIDAD_REPORTE) " &
                                        "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa_central") & "','" & mCodigo_Transaccion & "'," &
                                        "'" & detalle.Secuencia & "','" & Texto_Sql(detalle.Codigo_Producto) & "','" & detalle.Cantidad & "'," &
                                        "'" & detalle.Precio_Unitario & "','" & detalle.Descuento & "','" & Texto_Sql(detalle.Codigo_Estado) & "'," &
                                        "'" & Definiciones.MiFecha(detalle.Fecha_Creacion) & "','" & Texto_Sql(detalle.Usuario_Creacion) & "','" & Texto_Sql(detalle.Maquina_Creacion) & "'," &
                                        "" & IIf(Trim(detalle.Codigo_UniMed) = "", "NULL", "'" & Texto_Sql(detalle.Codigo_UniMed) & "'") & ",'" & Texto_Sql(detalle.Codigo_Almacen) & "'," &
                                        "'" & detalle.Porc_Descuento & "','" & detalle.Porc_Impuesto & "','" & detalle.Importe_SubTotal & "','" & detalle.Importe_Impuesto & "','" & detalle.Importe_Total & "'," &
                                        "'N','N','0.0','" & detalle.Precio_Unitario & "','" & detalle.Precio_Unitario & "'," &
                                     "" & IIf(detalle.Codigo_Vendedor = 0, "NULL", "'" & detalle.Codigo_Vendedor & "'") & ",'" & detalle.Cantidad_Regalo & "'," &
                                        "'" & Texto_Sql(detalle.Flag_Inafecto) & "','" & detalle.Cantidad_Reporte & "'); "


                            Next
                        End If
                        mcmd = dbp.GetSqlStringCommand(msql)
                        mError = "detalle documento"
                        ' The batch's total affected rows must equal the number of lines exactly:
                        ' with 4 lines, any total other than 4 rolls back both transactions and
                        ' returns False.
                        If dbp.ExecuteNonQuery(mcmd, mTransacionp) <> mDet Then
                            mTransaccion.Rollback()
                            mTransacionp.Rollback()
                            Return False
                        End If
                        mError = "cabecera kardex"
                        ' The kardex header is written inside mTransacionp with the new
                        ' transaction number and a label built with .NET format strings: series 1
                        ' and number 245 become 001-0000245. A result of 0 or less rolls
                        ' everything back.
                        mCodigo_Kardex = Kardex_POS_DAO.NuevoVenta_Cabecera_SedeCentral(Flag_Central, BE_Kardex, mCodigo_Transaccion, BE.Numero_Serie.ToString("000") & "-" & BE.Numero_Documento.ToString("0000000"), mTransacionp, Con)
                        If mCodigo_Kardex <= 0 Then
                            mTransaccion.Rollback()
                            mTransacionp.Rollback()
                            Return False
                        End If
                        mError = "doc caja enviado"
                        ' Commits happen only after Actualiza_Enviado succeeds on the other
                        ' connection: mTransaccion commits first, then mTransacionp. mConfirmado
                        ' is set straight after, so the rollback paths below leave finished
                        ' transactions alone.
                        If Documento_Caja_DAO.Actualiza_Enviado(BE.Codigo_Movimiento_Caja, mCodigo_Transaccion, mDet, mTransaccion) Then
                            mTransaccion.Commit()
                            mTransacionp.Commit()
                            mConfirmado = True
                            ' The kardex detail runs after both commits, outside any transaction.
                            ' If it returns False, the method returns False even though the
                            ' header, lines, kardex header and sent mark are already stored.
                            If mCodigo_Kardex > 0 Then
                                mError = "detalle kardex"
                                If Kardex_POS_DAO.NuevoVenta_Detalle(BE_Kardex, mCodigo_Kardex, True) Then
                                    Return True
                                End If
                            End If
                        End If
                        ' Reached either when Actualiza_Enviado returns False, which rolls back
                        ' here, or when the post-commit kardex detail fails, which does not roll
                        ' back because mConfirmado is True.
                        If Not mConfirmado Then
                            mTransaccion.Rollback()
                            mTransacionp.Rollback()
                        End If

                        Return False
                    Catch ex As Exception
                        ' mError names the last stage started, so the modal dialog shows the
                        ' exception, its stack trace and that stage before any rollback and
                        ' rethrow; the rethrow passes on only the message.
                        MsgBox(ex.Message & "*" & ex.StackTrace & "*" & mError, , "Kardex cabecera")
                        If Not mConfirmado Then
                            mTransaccion.Rollback()
                            mTransacionp.Rollback()
                        End If
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ' Also receives failures in opening either connection or beginning a transaction, and
            ' shows the same dialog before rethrowing.
            MsgBox(ex.Message & "*" & ex.StackTrace & "*" & mError, , "Kardex cabecera")
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites an existing header, replaces its lines, brings the kardex header in line with the
    ''' document, marks the cash document sent, and adds kardex detail when needed, using the same
    ''' two connections and commit order as Nuevo. Every exception is caught and reported as False.
    ''' Actualiza_Enviado receives Nro_Items rather than the number of lines written.
    ''' </summary>
    Public Shared Function Actualiza(ByVal Flag_Central As String, ByVal BE As Documento_Caja_Sede_Central_BE, ByVal Nro_Items As Integer, ByVal BE_Kardex As Kardex_POS_BE, ByVal Con As String) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim dbp As New SqlDatabase(Con)
        Dim mDet As Integer = 0
        Dim mConfirmado As Boolean = False

        Try
            Using mConexion As Common.DbConnection = db.CreateConnection
                mConexion.Open()
                Dim mTransaccion As Common.DbTransaction = mConexion.BeginTransaction
                Using mConexionp As Common.DbConnection = dbp.CreateConnection
                    mConexionp.Open()
                    Dim mTransacionp As Common.DbTransaction = mConexionp.BeginTransaction
                    Try
                        Dim mcmd As Common.DbCommand
                        ' The IDTRANSACCION is read before any write, on a separate connection
                        ' outside both transactions. A value of 0 means the column is missing or
                        ' the header was not found, and it is acted on after the column test
                        ' below.
                        Dim mIdTransaccion As Integer = ObTener_IdTransaccion(BE.Codigo_Transaccion, Con)
                        Dim sql As String = ""
                        Dim mSqlDetalle As String = ""
                        Dim msql As String = ""

                        ' The two UPDATE texts differ only in codigo_estado: estado '05' is
                        ' written through, while any other state leaves the stored codigo_estado
                        ' as it was. Series, number and codigo_documento_pos are never changed
                        ' here.
                        If BE.Codigo_Estado = "05" Then
                            sql = "UPDATE cabecera_documento SET fecha_documento='" & Definiciones.MiFecha(BE.Fecha_Documento.Date) & "'," & _
                            "Importe_Inafecto='" & BE.Importe_Inafecto & "'," & _
                            "Importe_SubTotal='" & BE.Importe_SubTotal & "'," & _
                            "Importe_Total='" & BE.Importe_Total & "'," & _
                            "importe_igv='" & BE.Importe_IGV & "'," & _
                            "codigo_auxiliar='" & BE.Codigo_Auxiliar & "'," & _
                            "Nombre='" & BE.Nombre.Replace("'", """") & "'," & _
                            "identidad='" & Replace(BE.Identidad, "'", "''") & "'," & _
                            "direccion='" & Replace(BE.Direccion, "'", "''") & "'," & _
                            "telefono='" & Replace(BE.Telefono, "'", "''") & "'," & _
                            "Codigo_Estado='" & Texto_Sql(BE.Codigo_Estado) & "'," & _
                            "correo_electronico='" & Replace(BE.Correo_Electronico, "'", "''") & "'," & _
                            "FLAG_VENTA_PERSONAL='" & Texto_Sql(BE.Flag_Venta_Personal) & "'," & _
                            "CODIGO_DOCUMENTO='" & Texto_Sql(BE.Codigo_Documento) & "'," & _
                            "codigo_vendedor=" & IIf(BE.Codigo_Vendedor = 0, "NULL", "'" & BE.Codigo_Vendedor & "'") & " " & _
                            "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and " & _
                                "codigo_transaccion='" & BE.Codigo_Transaccion & "'"
                        Else
                            sql = "UPDATE cabecera_documento SET fecha_documento='" & Definiciones.MiFecha(BE.Fecha_Documento.Date) & "'," & _
                            "Importe_Inafecto='" & BE.Importe_Inafecto & "'," & _
                            "Importe_SubTotal='" & BE.Importe_SubTotal & "'," & _
                            "Importe_Total='" & BE.Importe_Total & "'," & _
                            "importe_igv='" & BE.Importe_IGV & "'," & _
                            "codigo_auxiliar='" & BE.Codigo_Auxiliar & "'," & _
                            "Nombre='" & BE.Nombre.Replace("'", """") & "'," & _
                            "identidad='" & Replace(BE.Identidad, "'", "''") & "'," & _
                            "direccion='" & Replace(BE.Direccion, "'", "''") & "'," & _
                            "telefono='" & Replace(BE.Telefono, "'", "''") & "'," & _
                            "correo_electronico='" & Replace(BE.Correo_Electronico, "'", "''") & "'," & _
                            "FLAG_VENTA_PERSONAL='" & Texto_Sql(BE.Flag_Venta_Personal) & "'," & _
                            "CODIGO_DOCUMENTO='" & Texto_Sql(BE.Codigo_Documento) & "'," & _
                            "codigo_vendedor=" & IIf(BE.Codigo_Vendedor = 0, "NULL", "'" & BE.Codigo_Vendedor & "'") & " " & _
                            "WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and " & _
                                "codigo_transaccion='" & BE.Codigo_Transaccion & "'"
                        End If
                        mcmd = dbp.GetSqlStringCommand(sql)
                        ' Applies the same rule as in Nuevo: more than 2 affected rows rolls back
                        ' both transactions and returns False.
                        If dbp.ExecuteNonQuery(mcmd, mTransacionp) > 2 Then
                            mTransaccion.Rollback()
                            mTransacionp.Rollback()
                            Return False
                        End If
                        mSqlDetalle = ""
                        ' All existing lines of the document are deleted and rebuilt from
                        ' BE.Detalles. The delete count is not tested, so a document that had no
                        ' lines goes on normally.
                        msql = "delete from detalle_documento WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and codigo_transaccion='" & BE.Codigo_Transaccion & "'"
                        Dim mcmd3 As Common.DbCommand = dbp.GetSqlStringCommand(msql)
                        dbp.ExecuteNonQuery(mcmd3, mTransacionp)
                        mcmd.Dispose()
                        sql = ""
                        sql = "SELECT COUNT(*) FROM syscolumns WHERE name='IDTRANSACCION' AND [id]=object_id('CABECERA_DOCUMENTO')"
                        mcmd = dbp.GetSqlStringCommand(sql)
                        ' When the column exists but no IDTRANSACCION was found, both transactions
                        ' roll back before any line is written.
                        If dbp.ExecuteScalar(mcmd, mTransacionp) > 0 Then
                            If mIdTransaccion = 0 Then
                                mTransaccion.Rollback()
                                mTransacionp.Rollback()
                                Return False
                            End If
                            For Each detalle As Documento_Caja_Sede_Central_BE.DetalleBE In BE.Detalles
                                mDet += 1
                                mSqlDetalle += "INSERT INTO detalle_documento (CODIGO_EMPRESA,CODIGO_TRANSACCION," &
                                        "IDTRANSACCION,SECUENCIA,CODIGO_PRODUCTO,CANTIDAD," &
                                        "PRECIO_UNITARIO,DESCUENTO,CODIGO_ESTADO," &
                                        "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," &
                                        "CODIGO_UNIMED,CODIGO_ALMACEN," &
                                        "PORC_DESCUENTO,PORC_IMPUESTO,IMPORTE_SUBTOTAL,IMPORTE_IMPUESTO,IMPORTE_TOTAL," &
                                        "FLAG_TITULO,FLAG_MUESTRA,PRECIO_TITULO,PRECIO_PUBLICO,PRECIO_BRUTO," &
                                        "CODIGO_VENDEDOR,CANTIDAD_REGALO," &
                                        "FLAG_INAFECTO,CANTIDAD_REPORTE) " &
                                        "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa_central") & "','" & BE.Codigo_Transaccion & "'," &
                                        "'" & mIdTransaccion & "','" & detalle.Secuencia & "','" & Texto_Sql(detalle.Codigo_Producto) & "','" & detalle.Cantidad & "'," &
                                        "'" & detalle.Precio_Unitario & "','" & detalle.Descuento & "','" & Texto_Sql(detalle.Codigo_Estado) & "'," &
                                        "'" & Definiciones.MiFecha(detalle.Fecha_Creacion) & "','" & Texto_Sql(detalle.Usuario_Creacion) & "','" & Texto_Sql(detalle.Maquina_Creacion) & "'," &
                                        "" & IIf(Trim(detalle.Codigo_UniMed) = "", "NULL", "'" & Texto_Sql(detalle.Codigo_UniMed) & "'") & ",'" & Texto_Sql(detalle.Codigo_Almacen) & "'," &
                                        "'" & detalle.Porc_Descuento & "','" & detalle.Porc_Impuesto & "','" & detalle.Importe_SubTotal & "','" & detalle.Importe_Impuesto & "','" & detalle.Importe_Total & "'," &
                                        "'N','N','0.0','" & detalle.Precio_Unitario & "','" & detalle.Precio_Unitario & "'," &
                                        "" & IIf(detalle.Codigo_Vendedor = 0, "NULL", "'" & detalle.Codigo_Vendedor & "'") & ",'" & detalle.Cantidad_Regalo & "'," &
                                        "'" & Texto_Sql(detalle.Flag_Inafecto) & "','" & detalle.Cantidad_Reporte & "'); "

                            Next
                        Else
                            For Each detalle As Documento_Caja_Sede_Central_BE.DetalleBE In BE.Detalles
                                mDet += 1
                                mSqlDetalle += "INSERT INTO detalle_documento (CODIGO_EMPRESA,CODIGO_TRANSACCION," &
                                        "SECUENCIA,CODIGO_PRODUCTO,CANTIDAD," &
                                        "PRECIO_UNITARIO,DESCUENTO,CODIGO_ESTADO," &
                                        "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," &
                                        "CODIGO_UNIMED,CODIGO_ALMACEN," &
                                        "PORC_DESCUENTO,PORC_IMPUESTO,IMPORTE_SUBTOTAL,IMPORTE_IMPUESTO,IMPORTE_TOTAL," &
                                        "FLAG_TITULO,FLAG_MUESTRA,PRECIO_TITULO,PRECIO_PUBLICO,PRECIO_BRUTO," &
                                        "CODIGO_VENDEDOR,CANTIDAD_REGALO," &
                                        "FLAG_INAFECTO,CANTIDAD_REPORTE) " &
                                        "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa_central") & "','" & BE.Codigo_Transaccion & "'," &
                                        "'" & detalle.Secuencia & "','" & Texto_Sql(detalle.Codigo_Producto) & "','" & detalle.Cantidad & "'," &
                                        "'" & detalle.Precio_Unitario & "','" & detalle.Descuento & "','" & Texto_Sql(detalle.Codigo_Estado) & "'," &
                                        "'" & Definiciones.MiFecha(detalle.Fecha_Creacion) & "','" & Texto_Sql(detalle.Usuario_Creacion) & "','" & Texto_Sql(detalle.Maquina_Creacion) & "'," &
                                        "" & IIf(Trim(detalle.Codigo_UniMed) = "", "NULL", "'" & Texto_Sql(detalle.Codigo_UniMed) & "'") & ",'" & Texto_Sql(detalle.Codigo_Almacen) & "'," &
                                        "'" & detalle.Porc_Descuento & "','" & detalle.Porc_Impuesto & "','" & detalle.Importe_SubTotal & "','" & detalle.Importe_Impuesto & "','" & detalle.Importe_Total & "'," &
                                        "'N','N','0.0','" & detalle.Precio_Unitario & "','" & detalle.Precio_Unitario & "'," &
                                        "" & IIf(detalle.Codigo_Vendedor = 0, "NULL", "'" & detalle.Codigo_Vendedor & "'") & ",'" & detalle.Cantidad_Regalo & "'," &
                                        "'" & Texto_Sql(detalle.Flag_Inafecto) & "','" & detalle.Cantidad_Reporte & "'); "

                            Next
                        End If

                        'Verificamos si existe el kardex y la cabecera de cab
                        Dim mCodigo_Transaccion As Integer
                        ' Looks for the kardex header already tied to this document through
                        ' CODIGO_TRANSACCION_DESTINO in BE_Kardex's warehouse. mCodigo_Transaccion
                        ' is reused to hold that codigo_guia_almacen rather than a document
                        ' number; with several matches, the last one read is kept.
                        msql = "SELECT codigo_guia_almacen FROM cabecera_kardex where CODIGO_TRANSACCION_DESTINO='" & BE.Codigo_Transaccion & "' AND codigo_almacen='" & Texto_Sql(BE_Kardex.Codigo_Almacen) & "' and CODIGO_EMPRESA='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' "
                        Dim drk As Common.DbDataReader
                        mCodigo_Transaccion = 0
                        mcmd = dbp.GetSqlStringCommand(msql)
                        drk = dbp.ExecuteReader(mcmd, mTransacionp)
                        If drk.HasRows Then
                            While drk.Read
                                mCodigo_Transaccion = drk.Item("codigo_guia_almacen")
                            End While
                            drk.Close()
                            ' When a kardex header is found, an estado '05' document also sets
                            ' that header to '05'. In both branches its CODIGO_DOCUMENTO and
                            ' CODIGO_MOVIMIENTO are refreshed from BE_Kardex.
                            If BE.Codigo_Estado = "05" Then
                                msql = ""
                                mcmd.Dispose()
                                msql = "UPDATE cabecera_kardex SET codigo_estado='05',CODIGO_DOCUMENTO='" & Texto_Sql(BE_Kardex.Codigo_Documento) & "',CODIGO_MOVIMIENTO='" & Texto_Sql(BE_Kardex.Codigo_Movimiento) & "' WHERE CODIGO_EMPRESA='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and codigo_almacen='" & Texto_Sql(BE_Kardex.Codigo_Almacen) & "' and codigo_guia_almacen='" & mCodigo_Transaccion & "'"
                                mcmd = dbp.GetSqlStringCommand(msql)
                                dbp.ExecuteNonQuery(mcmd, mTransacionp)
                            Else
                                msql = ""
                                mcmd.Dispose()
                                msql = "UPDATE cabecera_kardex SET CODIGO_DOCUMENTO='" & Texto_Sql(BE_Kardex.Codigo_Documento) & "',CODIGO_MOVIMIENTO='" & Texto_Sql(BE_Kardex.Codigo_Movimiento) & "' WHERE CODIGO_EMPRESA='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and codigo_almacen='" & Texto_Sql(BE_Kardex.Codigo_Almacen) & "' and codigo_guia_almacen='" & mCodigo_Transaccion & "'"
                                mcmd = dbp.GetSqlStringCommand(msql)
                                dbp.ExecuteNonQuery(mcmd, mTransacionp)
                            End If
                            msql = ""
                            mcmd.Dispose()
                            msql = "SELECT COUNT(codigo_guia_almacen) FROM detalle_kardex WHERE CODIGO_EMPRESA='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and codigo_almacen='" & Texto_Sql(BE_Kardex.Codigo_Almacen) & "' and codigo_guia_almacen='" & mCodigo_Transaccion & "'"
                            mcmd = dbp.GetSqlStringCommand(msql)
                            ' If the kardex header already has detail rows, the guide code is
                            ' zeroed so no kardex detail is added after commit, which prevents a
                            ' second set of rows. An existing header with no detail keeps its code
                            ' and receives detail later.
                            Dim mDetKar As Integer = dbp.ExecuteScalar(mcmd, mTransacionp)
                            If mDetKar > 0 Then
                                mCodigo_Transaccion = 0
                            End If
                        Else
                            drk.Close()
                            ' Without an existing kardex header, a new one is created inside
                            ' mTransacionp with the same series-number label as in Nuevo. A result
                            ' of 0 or less only means that no kardex detail is added later.
                            mCodigo_Transaccion = Kardex_POS_DAO.NuevoVenta_Cabecera_SedeCentral(Flag_Central, BE_Kardex, BE.Codigo_Transaccion, BE.Numero_Serie.ToString("000") & "-" & BE.Numero_Documento.ToString("0000000"), mTransacionp, Con)
                        End If

                        ' The rebuilt lines run only now, after the kardex steps, as one batch
                        ' whose affected-row total must equal the number of lines.
                        Dim mcmdd As Common.DbCommand = dbp.GetSqlStringCommand(mSqlDetalle)



                        If dbp.ExecuteNonQuery(mcmdd, mTransacionp) = mDet Then
                            If Documento_Caja_DAO.Actualiza_Enviado(BE.Codigo_Movimiento_Caja, BE.Codigo_Transaccion, Nro_Items, mTransaccion) Then
                                mTransaccion.Commit()
                                mTransacionp.Commit()
                                mConfirmado = True
                                ' After the commits, a positive guide code adds kardex detail
                                ' outside any transaction, and its result decides the return
                                ' value; a zero code returns True directly.
                                If mCodigo_Transaccion > 0 Then
                                    If Kardex_POS_DAO.NuevoVenta_Detalle(BE_Kardex, mCodigo_Transaccion, True) Then
                                        Return True
                                    End If
                                Else
                                    Return True
                                End If
                            End If
                        End If
                        If Not mConfirmado Then
                            mTransaccion.Rollback()
                            mTransacionp.Rollback()
                        End If
                        Return False

                    Catch ex As Exception
                        ' Exceptions roll back both transactions unless they were already
                        ' committed, and are reported as False. An exception from the post-commit
                        ' kardex detail therefore returns False with the document already saved.
                        If Not mConfirmado Then
                            mTransaccion.Rollback()
                            mTransacionp.Rollback()
                        End If
                        Return False
                    End Try

                End Using
            End Using
        Catch ex As Exception
            ' Failures in opening a connection or beginning a transaction also return False
            ' instead of throwing.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Records the payments of a document under the closing code returned by Cierre_Caja_DAO.Nuevo.
    ''' For each payment that points to another document, it also records a mirror movement on that
    ''' document. Nothing is written unless the code is positive and Existe_FlagCont returns "N".
    ''' All writes share one connection and one transaction on the Con database, opened only after
    ''' those checks pass.
    ''' </summary>
    Public Shared Function NuevoMovimiento(ByVal BE As Documento_Caja_Sede_Central_BE, ByVal BECierreCaja As Cierre_Caja_BE, ByVal Con As String) As Boolean
        Dim sql As String
        Dim db As New SqlDatabase(Con)
        Dim cmd As Common.DbCommand
        Dim cmdRef As Common.DbCommand
        Dim sqlRef As String
        Dim mItems As Integer = 0
        Dim mCodigo_Cierre_Caja As Integer = 0
        Dim mDet As Integer = 0
        Dim mDetRef As Integer = 0
        Dim mConexion As Common.DbConnection = db.CreateConnection
        Dim mTransaccion As Common.DbTransaction = Nothing
        Try
            Dim mCodigo_Transaccion As Integer
            ' mCodigo_Transaccion here holds the document's IDTRANSACCION, or 0 when absent, read
            ' before the transaction starts and on its own connection.
            mCodigo_Transaccion = ObTener_IdTransaccion(BE.Codigo_Transaccion, Con)
            mCodigo_Cierre_Caja = Cierre_Caja_DAO.Nuevo(BECierreCaja, Con)
            If mCodigo_Cierre_Caja > 0 Then
                Dim Flag_Contabilizacion_Auto As String
                Flag_Contabilizacion_Auto = Cierre_Caja_DAO.Existe_FlagCont(mCodigo_Cierre_Caja, Con)
                If Flag_Contabilizacion_Auto = "N" Then
                    mConexion.Open()
                    mTransaccion = mConexion.BeginTransaction
                    ' Deleting this document's movements for the same closing first makes a
                    ' repeated call replace them instead of adding duplicates; movements recorded
                    ' under other closings stay.
                    sql = "DELETE FROM movimiento_documento WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and CODIGO_TRANSACCION='" & BE.Codigo_Transaccion & "' and CODIGO_CIERRE_CAJA='" & mCodigo_Cierre_Caja & "'"
                    cmd = db.GetSqlStringCommand(sql)
                    db.ExecuteNonQuery(cmd, mTransaccion)
                    sql = ""
                    cmd.Dispose()
                    ' Numbering continues after the highest movimiento left for the document
                    ' across all closings: if 1 to 3 remain and two payments arrive, they get 4
                    ' and 5.
                    sql = "select top 1 movimiento from movimiento_documento WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and CODIGO_TRANSACCION='" & BE.Codigo_Transaccion & "' order by movimiento desc"
                    cmd = db.GetSqlStringCommand(sql)
                    Dim dr As Common.DbDataReader = db.ExecuteReader(cmd, mTransaccion)
                    If dr.HasRows Then
                        While dr.Read
                            mItems = dr.Item("movimiento") + 1
                        End While
                    Else
                        mItems = 1
                    End If
                    dr.Close()
                    Dim msql As String = ""
                    sql = ""
                    cmd.Dispose()
                    sql = "SELECT COUNT(*) FROM syscolumns WHERE name='IDTRANSACCION' AND [id]=object_id('CABECERA_DOCUMENTO')"
                    cmd = db.GetSqlStringCommand(sql)
                    If db.ExecuteScalar(cmd, mTransaccion) > 0 Then
                        msql = ""
                        cmd.Dispose()
                        ' In databases with the IDTRANSACCION column, a missing identity rolls
                        ' back and returns False; the Finally block still closes the connection.
                        If mCodigo_Transaccion = 0 Then
                            mTransaccion.Rollback()
                            NuevoMovimiento = False
                            Exit Function
                        End If
                        ' Each payment becomes one INSERT in a single batch, with estado '01',
                        ' creation time Now, the user from AppSettings "usuario_id" and the
                        ' machine from Definiciones.Maquina. codigo_movimiento_caja_ref is filled
                        ' only for payment form '006', and codigo_transaccion_ref becomes NULL
                        ' when 0.
                        For Each detalle As Documento_Caja_Sede_Central_BE.MovimientoBE In BE.Movimientos
                            mDet += 1
                            sql += "INSERT INTO movimiento_documento (CODIGO_EMPRESA,CODIGO_TRANSACCION," & _
                                                "IDTRANSACCION,MOVIMIENTO,FECHA,IMPORTE,IMPORTE_MN,IMPORTE_ME," & _
                                                "TIPO_CAMBIO,CODIGO_TRANSACCION_REF,CODIGO_ESTADO," & _
                                                "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," & _
                                                "CODIGO_MONEDA,GLOSA,FLAG_CONTABILIZADO,CODIGO_FORMA_PAGOVENTA,CODIGO_CIERRE_CAJA," & _
                                                "FLAG_CANCELACION_AUTO,FLAG_POS,FLAG_MIGRADO,codigo_movimiento_caja_ref) " &
                                                "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa_central") & "','" & BE.Codigo_Transaccion & "'," & _
                                                "'" & mCodigo_Transaccion & "','" & mItems & "','" & Definiciones.MiFecha(detalle.Fecha.Date) & "','" & detalle.Importe & "','" & detalle.Importe_MN & "','" & detalle.Importe_ME & "'," & _
                                                "'" & detalle.Tipo_Cambio & "'," & IIf(detalle.Codigo_Transaccion_Ref = 0, "NULL", "'" & detalle.Codigo_Transaccion_Ref & "'") & ",'01'," & _
                                                "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina & "'," & _
                                                "'" & Texto_Sql(detalle.Codigo_Moneda) & "','" & Texto_Sql(detalle.Glosa) & "','N','" & Texto_Sql(detalle.Codigo_Forma_PagoVenta) & "','" & mCodigo_Cierre_Caja & "'," & _
                                                "'N','N','N'," & IIf(detalle.Codigo_Forma_PagoVenta <> "006", "NULL", "'" & detalle.Codigo_Movimiento_Caja_Ref & "'") & "); "

                            mItems += 1
                        Next
                        ' For each payment that references another document, earlier form '006'
                        ' rows on that document for this closing and this cash movement are
                        ' deleted at once. The next movimiento of that document is then read, and
                        ' a form '006' insert is queued that points back through
                        ' codigo_transaccion_ref and codigo_movimiento_caja_ref. mDetRef counts
                        ' these mirror rows.
                        For Each detalle As Documento_Caja_Sede_Central_BE.MovimientoBE In BE.Movimientos
                            sqlRef = ""
                            If detalle.Codigo_Transaccion_Ref > 0 Then
                                sqlRef = "DELETE FROM movimiento_documento WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and CODIGO_TRANSACCION='" & detalle.Codigo_Transaccion_Ref & "' and CODIGO_CIERRE_CAJA='" & mCodigo_Cierre_Caja & "' and codigo_movimiento_caja_ref='" & BE.Codigo_Movimiento_Caja & "' and CODIGO_FORMA_PAGOVENTA='006' "
                                cmdRef = db.GetSqlStringCommand(sqlRef)
                                db.ExecuteNonQuery(cmdRef, mTransaccion)
                                sqlRef = ""
                                cmdRef.Dispose()
                                mDetRef += 1
                                sqlRef = "select top 1 MOVIMIENTO from movimiento_documento where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and CODIGO_TRANSACCION='" & detalle.Codigo_Transaccion_Ref & "' order by MOVIMIENTO desc"
                                Dim mMovRef As Integer = 0
                                cmdRef = db.GetSqlStringCommand(sqlRef)
                                dr = db.ExecuteReader(cmdRef, mTransaccion)
                                If dr.HasRows Then
                                    While dr.Read
                                        mMovRef = dr.Item("MOVIMIENTO") + 1
                                    End While
                                Else
                                    mMovRef = 1
                                End If
                                dr.Close()
                                cmdRef.Dispose()
                                ' The referenced document's IDTRANSACCION comes from
                                ' ObTener_IdTransaccion on a separate connection, while amount,
                                ' date, currency and exchange rate are copied from the payment
                                ' itself.
                                sql += "INSERT INTO movimiento_documento (CODIGO_EMPRESA,CODIGO_TRANSACCION," & _
                                                    "IDTRANSACCION,MOVIMIENTO,FECHA,IMPORTE,IMPORTE_MN,IMPORTE_ME," & _
                                                    "TIPO_CAMBIO,CODIGO_TRANSACCION_REF,codigo_movimiento_caja_ref,CODIGO_ESTADO," & _
                                                    "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," & _
                                                    "CODIGO_MONEDA,GLOSA,FLAG_CONTABILIZADO,CODIGO_FORMA_PAGOVENTA,CODIGO_CIERRE_CAJA," & _
                                                    "FLAG_CANCELACION_AUTO,FLAG_POS,FLAG_MIGRADO) " &
                                                    "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa_central") & "','" & detalle.Codigo_Transaccion_Ref & "'," & _
                                                    "'" & ObTener_IdTransaccion(detalle.Codigo_Transaccion_Ref, Con) & "','" & mMovRef & "','" & Definiciones.MiFecha(detalle.Fecha.Date) & "','" & detalle.Importe & "','" & detalle.Importe_MN & "','" & detalle.Importe_ME & "'," & _
                                                    "'" & detalle.Tipo_Cambio & "'," & IIf(BE.Codigo_Transaccion = 0, "NULL", "'" & BE.Codigo_Transaccion & "'") & "," & IIf(BE.Codigo_Movimiento_Caja = 0, "NULL", "'" & BE.Codigo_Movimiento_Caja & "'") & ",'01'," & _
                                                    "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina & "'," & _
                                                    "'" & Texto_Sql(detalle.Codigo_Moneda) & "','" & Texto_Sql(detalle.Glosa) & "','N','006','" & mCodigo_Cierre_Caja & "'," & _
                                                    "'N','N','N'); "
                            End If
                        Next

                    Else
                        ' Runs the same two loops without IDTRANSACCION, for databases whose
                        ' header table lacks that column.
                        msql = ""
                        cmd.Dispose()
                        For Each detalle As Documento_Caja_Sede_Central_BE.MovimientoBE In BE.Movimientos
                            mDet += 1
                            sql += "INSERT INTO movimiento_documento (CODIGO_EMPRESA,CODIGO_TRANSACCION," & _
                                                "MOVIMIENTO,FECHA,IMPORTE,IMPORTE_MN,IMPORTE_ME," & _
                                                "TIPO_CAMBIO,CODIGO_TRANSACCION_REF,CODIGO_ESTADO," & _
                                                "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," & _
                                                "CODIGO_MONEDA,GLOSA,FLAG_CONTABILIZADO,CODIGO_FORMA_PAGOVENTA,CODIGO_CIERRE_CAJA," & _
                                                "FLAG_CANCELACION_AUTO,FLAG_POS,FLAG_MIGRADO,codigo_movimiento_caja_ref) " &
                                                "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa_central") & "','" & BE.Codigo_Transaccion & "'," & _
                                                "'" & mItems & "','" & Definiciones.MiFecha(detalle.Fecha.Date) & "','" & detalle.Importe & "','" & detalle.Importe_MN & "','" & detalle.Importe_ME & "'," & _
                                                "'" & detalle.Tipo_Cambio & "'," & IIf(detalle.Codigo_Transaccion_Ref = 0, "NULL", "'" & detalle.Codigo_Transaccion_Ref & "'") & ",'01'," & _
                                                "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina & "'," & _
                                                "'" & Texto_Sql(detalle.Codigo_Moneda) & "','" & Texto_Sql(detalle.Glosa) & "','N','" & Texto_Sql(detalle.Codigo_Forma_PagoVenta) & "','" & mCodigo_Cierre_Caja & "'," & _
                                                "'N','N','N'," & IIf(detalle.Codigo_Forma_PagoVenta <> "006", "NULL", "'" & detalle.Codigo_Movimiento_Caja_Ref & "'") & "); "
                            mItems += 1
                        Next
                        For Each detalle As Documento_Caja_Sede_Central_BE.MovimientoBE In BE.Movimientos
                            sqlRef = ""
                            If detalle.Codigo_Transaccion_Ref > 0 Then
                                sqlRef = "DELETE FROM movimiento_documento WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and CODIGO_TRANSACCION='" & detalle.Codigo_Transaccion_Ref & "' and CODIGO_CIERRE_CAJA='" & mCodigo_Cierre_Caja & "' and codigo_movimiento_caja_ref='" & BE.Codigo_Movimiento_Caja & "' and CODIGO_FORMA_PAGOVENTA='006' "
                                cmdRef = db.GetSqlStringCommand(sqlRef)
                                db.ExecuteNonQuery(cmdRef, mTransaccion)
                                sqlRef = ""
                                cmdRef.Dispose()
                                mDetRef += 1
                                sqlRef = "select top 1 MOVIMIENTO from movimiento_documento where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and CODIGO_TRANSACCION='" & detalle.Codigo_Transaccion_Ref & "' order by MOVIMIENTO desc"
                                Dim mMovRef As Integer = 0
                                cmdRef = db.GetSqlStringCommand(sqlRef)
                                dr = db.ExecuteReader(cmdRef, mTransaccion)
                                If dr.HasRows Then
                                    While dr.Read
                                        mMovRef = dr.Item("MOVIMIENTO") + 1
                                    End While
                                Else
                                    mMovRef = 1
                                End If
                                dr.Close()
                                cmdRef.Dispose()
                                sql += "INSERT INTO movimiento_documento (CODIGO_EMPRESA,CODIGO_TRANSACCION," & _
                                                    "MOVIMIENTO,FECHA,IMPORTE,IMPORTE_MN,IMPORTE_ME," & _
                                                    "TIPO_CAMBIO,CODIGO_TRANSACCION_REF,codigo_movimiento_caja_ref,CODIGO_ESTADO," & _
                                                    "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," & _
                                                    "CODIGO_MONEDA,GLOSA,FLAG_CONTABILIZADO,CODIGO_FORMA_PAGOVENTA,CODIGO_CIERRE_CAJA," & _
                                                    "FLAG_CANCELACION_AUTO,FLAG_POS,FLAG_MIGRADO) " &
                                                    "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa_central") & "','" & detalle.Codigo_Transaccion_Ref & "'," & _
                                                    "'" & mMovRef & "','" & Definiciones.MiFecha(detalle.Fecha.Date) & "','" & detalle.Importe & "','" & detalle.Importe_MN & "','" & detalle.Importe_ME & "'," & _
                                                    "'" & detalle.Tipo_Cambio & "'," & IIf(BE.Codigo_Transaccion = 0, "NULL", "'" & BE.Codigo_Transaccion & "'") & "," & IIf(BE.Codigo_Movimiento_Caja = 0, "NULL", "'" & BE.Codigo_Movimiento_Caja & "'") & ",'01'," & _
                                                    "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina & "'," & _
                                                    "'" & Texto_Sql(detalle.Codigo_Moneda) & "','" & Texto_Sql(detalle.Glosa) & "','N','006','" & mCodigo_Cierre_Caja & "'," & _
                                                    "'N','N','N'); "
                            End If
                        Next
                    End If


                    cmd = db.GetSqlStringCommand(sql)
                    ' The batch total must reach at least mDet. The mirror inserts add to that
                    ' total, hence >= rather than =: two payments with one reference produce 3
                    ' rows against mDet 2 and pass.
                    If db.ExecuteNonQuery(cmd, mTransaccion) >= mDet Then
                        If msql <> "" Then
                            Dim cmd3 As Common.DbCommand = db.GetSqlStringCommand(msql)
                            If db.ExecuteNonQuery(cmd3, mTransaccion) >= mDetRef Then
                                mTransaccion.Commit()
                                Return True
                            End If
                        Else
                            mTransaccion.Commit()
                            Return True
                        End If
                    End If
                    ' A smaller total rolls back every delete and insert of this call and returns
                    ' False.
                    mTransaccion.Rollback()
                    Return False
                End If
            End If
            ' Reached when the closing code is 0 or less or the flag is not "N"; in both cases
            ' nothing has been written.
            Return False
        Catch ex As Exception
            ' Rollback runs only for a transaction that was begun and is still open. After Commit
            ' or Rollback, a SqlTransaction's Connection is Nothing, so a finished transaction is
            ' not rolled back again.
            If mTransaccion IsNot Nothing AndAlso mTransaccion.Connection IsNot Nothing Then mTransaccion.Rollback()
            Return False
        Finally
            ' Close does nothing on a connection that was never opened, which is the case when the
            ' closing checks fail.
            mConexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Records sale payments of a document under the closing code from Cierre_Caja_DAO.Nuevo, with
    ''' the same gate: a positive code and Existe_FlagCont = "N". It writes no mirror rows on other
    ''' documents and no IDTRANSACCION. codigo_movimiento_caja_ref is filled for any payment whose
    ''' reference is nonzero, whatever its payment form.
    ''' </summary>
    Public Shared Function NuevoMovimiento_Venta(ByVal BE As Documento_Caja_Sede_Central_BE, ByVal BECierreCaja As Cierre_Caja_BE, ByVal Con As String) As Boolean
        Dim sql As String
        Dim db As New SqlDatabase(Con)
        Dim cmd As Common.DbCommand
        Dim mDet As Integer = 0
        Dim mItems As Integer = 0
        Dim mCodigo_Cierre_Caja As Integer = 0
        Dim mConexion As Common.DbConnection = db.CreateConnection
        Dim mTransaccion As Common.DbTransaction = Nothing

        Try

            mCodigo_Cierre_Caja = Cierre_Caja_DAO.Nuevo(BECierreCaja, Con)
            If mCodigo_Cierre_Caja > 0 Then
                Dim Flag_Contabilizacion_Auto As String
                Flag_Contabilizacion_Auto = Cierre_Caja_DAO.Existe_FlagCont(mCodigo_Cierre_Caja, Con)
                If Flag_Contabilizacion_Auto = "N" Then
                    mConexion.Open()
                    mTransaccion = mConexion.BeginTransaction
                    sql = ""
                    ' Before inserting, the batch deletes only form '006' rows of this document
                    ' and closing that carry one of the incoming references, with one DELETE per
                    ' payment. Other earlier movements remain, and the numbering below continues
                    ' after them.
                    For Each detalle As Documento_Caja_Sede_Central_BE.MovimientoBE In BE.Movimientos
                        sql += "DELETE FROM movimiento_documento WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and CODIGO_TRANSACCION='" & BE.Codigo_Transaccion & "' and CODIGO_CIERRE_CAJA='" & mCodigo_Cierre_Caja & "' and codigo_movimiento_caja_ref='" & detalle.Codigo_Movimiento_Caja_Ref & "' and CODIGO_FORMA_PAGOVENTA='006'; "
                    Next
                    If sql <> "" Then
                        cmd = db.GetSqlStringCommand(sql)
                        db.ExecuteNonQuery(cmd, mTransaccion)
                        cmd.Dispose()
                    End If
                    sql = ""
                    sql = "select top 1 movimiento from movimiento_documento WHERE codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa_central") & "' and CODIGO_TRANSACCION='" & BE.Codigo_Transaccion & "' order by movimiento desc"
                    cmd = db.GetSqlStringCommand(sql)
                    Dim dr As Common.DbDataReader = db.ExecuteReader(cmd, mTransaccion)
                    If dr.HasRows Then
                        While dr.Read
                            mItems = dr.Item("movimiento") + 1
                        End While
                    Else
                        mItems = 1
                    End If
                    dr.Close()
                    sql = ""
                    cmd.Dispose()

                    ' Movement numbers run on from the highest remaining one, so with 5 left and
                    ' two payments, the new rows get 6 and 7.
                    For Each detalle As Documento_Caja_Sede_Central_BE.MovimientoBE In BE.Movimientos
                        mDet += 1
                        sql += "INSERT INTO movimiento_documento (CODIGO_EMPRESA,CODIGO_TRANSACCION," & _
                                            "MOVIMIENTO,FECHA,IMPORTE,IMPORTE_MN,IMPORTE_ME," & _
                                            "TIPO_CAMBIO,CODIGO_TRANSACCION_REF,CODIGO_ESTADO," & _
                                            "FECHA_CREACION,USUARIO_CREACION,MAQUINA_CREACION," & _
                                            "CODIGO_MONEDA,GLOSA,FLAG_CONTABILIZADO,CODIGO_FORMA_PAGOVENTA,CODIGO_CIERRE_CAJA," & _
                                            "FLAG_CANCELACION_AUTO,FLAG_POS,FLAG_MIGRADO,Codigo_Movimiento_Caja_Ref) " &
                                            "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa_central") & "','" & BE.Codigo_Transaccion & "'," & _
                                            "'" & mItems & "','" & Definiciones.MiFecha(detalle.Fecha.Date) & "','" & detalle.Importe & "','" & detalle.Importe_MN & "','" & detalle.Importe_ME & "'," & _
                                            "'" & detalle.Tipo_Cambio & "'," & IIf(detalle.Codigo_Transaccion_Ref = 0, "NULL", "'" & detalle.Codigo_Transaccion_Ref & "'") & ",'01'," & _
                                            "'" & Definiciones.MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina & "'," & _
                                            "'" & Texto_Sql(detalle.Codigo_Moneda) & "','" & Texto_Sql(detalle.Glosa) & "','N','" & Texto_Sql(detalle.Codigo_Forma_PagoVenta) & "','" & mCodigo_Cierre_Caja & "'," & _
                                            "'N','N','N'," & IIf(detalle.Codigo_Movimiento_Caja_Ref = 0, "NULL", "'" & detalle.Codigo_Movimiento_Caja_Ref & "'") & "); "
                        mItems += 1
                    Next
                    cmd = db.GetSqlStringCommand(sql)
                    ' The batch must affect at least one row per payment; otherwise the
                    ' transaction rolls back and False is returned.
                    If db.ExecuteNonQuery(cmd, mTransaccion) >= mDet Then
                        mTransaccion.Commit()
                        Return True
                    Else
                        mTransaccion.Rollback()
                        Return False
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            If mTransaccion IsNot Nothing AndAlso mTransaccion.Connection IsNot Nothing Then mTransaccion.Rollback()
            Return False
        Finally
            mConexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal: ab'c becomes
    ''' ab''c.
    ''' </summary>
    Private Shared Function Texto_Sql(ByVal Valor As String) As String
        Return Replace(Valor, "'", "''")
    End Function

End Class
