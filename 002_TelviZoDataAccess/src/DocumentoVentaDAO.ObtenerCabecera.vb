' Reads sales and cash-document data from SQL Server through Enterprise Library's SqlDatabase, and
' each shared function builds its own database object from General.Conexion and a parameterised
' text command. ObtenerCBSerie and ObtenerCBNro work on cabecera_documento_caja. The first finds
' the highest series held in the first three characters of documento. The second, given that
' series, returns one more than the highest number in characters 5 to 11. ObtenerCabecera loads
' one cabecera_documento header with many derived columns, while ObtenerAuditoria reads only its
' idauditoria. Every function rethrows any failure as a plain Exception carrying only the original
' message.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Configuration

Partial Public Class DocumentoVentaDAO

    ''' <summary>
    ''' Returns a Documento_Caja_BE whose only filled field is Numero_Serie: the largest series
    ''' already used for this company, manual flag and document code, or 1 when no such document
    ''' exists yet.
    ''' </summary>
    Public Shared Function ObtenerCBSerie(ByVal Flag_DocManual As String, ByVal Codigo_Documento As String) As BusinessEntities.Documento_Caja_BE

        Dim _sql As String

        ' The series is the integer value of the first three characters of documento, so a
        ' documento such as "002-0001234" yields 2. Sorting on the cast alias compares numbers
        ' rather than text, so series 10 beats series 9. A row whose documento is NULL gives a
        ' NULL series, and SQL Server sorts that last in a descending order.
        _sql = "select top 1 cast(substring(documento,1,3) as integer) as serie from cabecera_documento_caja where codigo_empresa=@codigo_empresa and flag_docmanual=@flag_docmanual and codigo_documento=@codigo_documento order by serie desc"
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(_sql)
        ' A missing codigo_empresa setting or a Nothing argument is sent as an empty string rather
        ' than NULL, so the equality filters then match only rows holding empty text.
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, If(ConfigurationManager.AppSettings("codigo_empresa"), ""))
        db.AddInParameter(dbCommand, "@flag_docmanual", DbType.String, If(Flag_DocManual, ""))
        db.AddInParameter(dbCommand, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))

        Dim be As New BusinessEntities.Documento_Caja_BE
        Try
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
            If dr.HasRows = True Then
                Do While dr.Read()
                    ' TOP 1 limits the result to one row, so this body runs at most once. A NULL
                    ' series (every matching documento NULL) becomes 0 here, unlike the empty case
                    ' below.
                    be.Numero_Serie = IIf(IsDBNull(dr("serie")), 0, dr("serie"))
                Loop
            Else
                ' No matching document at all starts the sequence at series 1.
                be.Numero_Serie = 1
            End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return be
    End Function

    ''' <summary>
    ''' Returns a Documento_Caja_BE whose Numero_Documento is the next free number inside the given
    ''' series, or 1 when that series has no documents. Because the series filter casts the same
    ''' three characters as ObtenerCBSerie, its result fits the Serie argument directly.
    ''' </summary>
    Public Shared Function ObtenerCBNro(ByVal Serie As Integer, ByVal Flag_DocManual As String, ByVal Codigo_Documento As String) As BusinessEntities.Documento_Caja_BE

        Dim _sql As String

        ' The number is the seven characters starting at position 5, cast to integer. For
        ' "002-0001234" that is "0001234", or 1234. Any documento in the filtered set whose
        ' characters there or in the first three are not numeric makes the cast fail, and the
        ' error comes back through the catch below.
        _sql = "select top 1 cast(substring(documento,5,7) as integer) as numero_actual from cabecera_documento_caja where codigo_empresa=@codigo_empresa and flag_docmanual=@flag_docmanual and codigo_documento=@codigo_documento and cast(substring(documento,1,3) as integer)=@serie order by numero_actual desc"
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(_sql)
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, If(ConfigurationManager.AppSettings("codigo_empresa"), ""))
        db.AddInParameter(dbCommand, "@flag_docmanual", DbType.String, If(Flag_DocManual, ""))
        db.AddInParameter(dbCommand, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
        ' Serie is compared as an integer with the cast prefix, so 2 matches a documento beginning
        ' "002".
        db.AddInParameter(dbCommand, "@serie", DbType.Int32, Serie)

        Dim be As New BusinessEntities.Documento_Caja_BE
        Try
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
            If dr.HasRows = True Then
                Do While dr.Read()
                    ' Continuing the example, 1234 becomes 1235. A NULL current number counts as
                    ' 0, so the result is 1, the same as when no row exists.
                    be.Numero_Documento = IIf(IsDBNull(dr("numero_actual")), 0, dr("numero_actual")) + 1
                Loop
            Else
                be.Numero_Documento = 1
            End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return be
    End Function

    ''' <summary>
    ''' Loads the header of one sales document by idtransaccion for the company in the idempresa app
    ''' setting. When nothing matches, it returns an entity with Idtransaccion 0. Saldo and
    ''' Importe_Total2 are copied only when flag_igual_padre is "S"; otherwise they stay as the new
    ''' entity had them.
    ''' </summary>
    Public Shared Function ObtenerCabecera(ByVal idtransaccion As Integer, Optional ByVal flag_igual_padre As String = "") As BusinessEntities.DocumentoVenta_BE
        Dim _sql As String

        ' importe_total2 is the total with its sign flipped. saldo makes the total positive when
        ' it was negative and negative otherwise, then subtracts the absolute amount on account,
        ' with NULL counting as 0. A total of -100 with 30 on account gives 70, and a total of 100
        ' with 30 gives -130. When NOMBRE is NULL or empty, nombre falls back to the person's name
        ' in M_PERSONAS, and to 'CLIENTES VARIOS' when that is also missing or empty.
        _sql = "select " & _
                "codigo_documento," & _
                "fecha_documento," & _
                "idpersona," & _
                "importe_total2=(importe_total*-1), " & _
                "((case when importe_total<0 then  abs(importe_total) else abs(importe_total)*-1 end) - abs(isnull(importe_acuenta,0.0))) as saldo," & _
                "case isnull(NOMBRE,'') when '' then" & _
                vbTab & "case isnull(( select persona from M_PERSONAS  with(nolock) where IDPERSONA = a.IDPERSONA ),'') " & _
                "            when null then 'CLIENTES VARIOS' when '' then 'CLIENTES VARIOS' else ( select persona from M_PERSONAS  with(nolock) " & _
                "            where IDPERSONA = a.IDPERSONA ) End" & vbTab & _
                "            when ''" & _
                vbTab & "then case isnull(( select persona from M_PERSONAS  with(nolock) where IDPERSONA = a.IDPERSONA ),'') " & vbTab & _
                "            when null then 'CLIENTES VARIOS' when '' then 'CLIENTES VARIOS' else ( select persona from M_PERSONAS  with(nolock)" & _
                "                                                                                    where IDPERSONA = a.IDPERSONA ) End else NOMBRE end as nombre," & _
                "identidad, " & _
                "idvendedor, " & _
                "importe_subtotal, " & _
                "porc_impuesto," & _
                "importe_igv, " & _
                "porc_descuento," & _
                "importe_descuento," & _
                "importe_acuenta," & _
                "importe_total," & _
                "tipo_cambio = ( SELECT TOP 1 X1.TIPO_CAMBIO FROM MOVIMIENTO_DOCUMENTO X1 WITH (NOLOCK) WHERE X1.IDTRANSACCION = A.IDTRANSACCION ) ," & _
                "codigo_estado, " & _
                "glosa, " & _
                "codigo_banco, " & _
                "cuenta_banco, " & _
                "fecha_creacion, " & _
                "usuario_creacion, " & _
                "numero_serie,numero_documento," & _
                "flag_pos_manual," & _
                "flag_adelanto," & _
                "flag_venta_personal," & _
                "codigo_moneda," & _
                "flag_enviado," & _
                "idtransaccion," & _
                "codigo_gift," & _
                "importe_inafecto," & _
                "idauditoria " & _
                ",documento_referencia=" & _
                "(case when isnull(idtransaccion_referencia,0)=0 " & _
                "   then ''" & _
                "    else (select (select abreviado from documentos with(nolock) where codigo_documento=x.codigo_documento )" & _
                "+' '+dbo.formatnum(x.numero_serie,'000')+'-'+dbo.formatnum(x.numero_documento,'000000')" & _
                " from cabecera_documento x where x.idtransaccion=a.idtransaccion_referencia) " & _
                " end ) " & _
                ",documento_ref_fecha=" & _
                 "(case when isnull(idtransaccion_referencia,0)=0 " & _
                "   then null" & _
                "    else (select fecha_documento from cabecera_documento x with(nolock)  where x.idtransaccion=a.idtransaccion_referencia) " & _
                " end ) " & _
                ",documento_ref_sucursal=" & _
                 "(case when isnull(idtransaccion_referencia,0)=0 " & _
                "   then ''" & _
                "    else (select x1.SUCURSAL from cabecera_documento x with(nolock) inner join M_SUCURSALES x1 with(nolock)" & _
                " on x1.IDSUCURSAL = x.idsucursal where x.idtransaccion=a.idtransaccion_referencia) " & _
                " end ) " & _
                ",puntos_ganados, " & _
                "puntos_aplicados " & _
                ",idkardex=isnull((select idkardex from cabecera_kardex  with(nolock) where idmovimiento = 3 and codigo_estado<>'05' and idtransaccion=a.idtransaccion),0) " & _
                ",sucursal_origen=(select sucursal from m_sucursales with (nolock) where idsucursal=a.idsucursal) " & _
                ",flag_matricial=(select Convert(Varchar,IsNull(FLAG_MATRICIAL,0)) from m_sucursales with (nolock) where idsucursal=a.idsucursal) " & _
                ", (select ti.codigo_sunat from m_personas p with(nolock) inner join m_tipo_identidad ti on ti.tipo_identidad= p.tipo_identidad  " & _
                "where idpersona = a.idpersona ) as tipoIdentidadSunat" & _
                " ,idvoucher " & _
                ",idvoucher_cobranza, isnull(a.tipo_notacredito,0) as tipo_notacredito" & _
                " from cabecera_documento a  with(nolock) where idempresa=@idempresa and idtransaccion=@idtransaccion"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(_sql)
        ' The company filter comes from configuration rather than from an argument, so the same
        ' idtransaccion can resolve differently under another idempresa setting.
        db.AddInParameter(dbCommand, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        db.AddInParameter(dbCommand, "@idtransaccion", DbType.Int32, idtransaccion)

        Dim be As New BusinessEntities.DocumentoVenta_BE
        Try
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
            If dr.HasRows = True Then
                Do While dr.Read()
                    ' The id is taken from the argument, not the row, and is set on every row
                    ' read. If several rows matched, each later row overwrites the fields of the
                    ' earlier one.
                    be.Idtransaccion = idtransaccion
                    be.Codigo_Documento = IIf(IsDBNull(dr("codigo_documento")), "", dr("codigo_documento"))
                    be.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                    be.Fecha = IIf(IsDBNull(dr("fecha_documento")), Nothing, dr("fecha_documento"))
                    be.Idpersona = IIf(IsDBNull(dr("idpersona")), 0, dr("idpersona"))
                    be.Nombre = IIf(IsDBNull(dr("nombre")), "", dr("nombre"))
                    be.Identidad = IIf(IsDBNull(dr("identidad")), "", dr("identidad"))
                    be.Idvendedor = IIf(IsDBNull(dr("idvendedor")), 0, dr("idvendedor"))
                    be.Importe_SubTotal = IIf(IsDBNull(dr("importe_subtotal")), 0.0, dr("importe_subtotal"))
                    be.Porc_impuesto = IIf(IsDBNull(dr("porc_impuesto")), 0.0, dr("porc_impuesto"))
                    be.Importe_igv = IIf(IsDBNull(dr("importe_igv")), 0.0, dr("importe_igv"))
                    be.Porc_descuento = IIf(IsDBNull(dr("porc_descuento")), 0.0, dr("porc_descuento"))
                    be.Importe_ACuenta = IIf(IsDBNull(dr("importe_acuenta")), 0.0, dr("importe_acuenta"))
                    be.Importe_Descuento = IIf(IsDBNull(dr("importe_descuento")), 0.0, dr("importe_descuento"))
                    be.Importe_Total = IIf(IsDBNull(dr("importe_total")), 0.0, dr("importe_total"))
                    ' tipo_cambio comes from a single MOVIMIENTO_DOCUMENTO row of the same
                    ' transaction (TOP 1 with no ordering), and becomes 0.0 when there is none.
                    be.Tipo_Cambio = IIf(IsDBNull(dr("tipo_cambio")), 0.0, dr("tipo_cambio"))
                    be.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                    be.Glosa = IIf(IsDBNull(dr("glosa")), "", dr("glosa"))
                    be.Codigo_Banco = IIf(IsDBNull(dr("codigo_banco")), "", dr("codigo_banco"))
                    be.Cuenta_Banco = IIf(IsDBNull(dr("cuenta_banco")), "", dr("cuenta_banco"))
                    be.Fecha_Creacion = IIf(IsDBNull(dr("fecha_creacion")), Nothing, dr("fecha_creacion"))
                    be.Usuario_Creacion = IIf(IsDBNull(dr("usuario_creacion")), "", dr("usuario_creacion"))
                    be.Numero_Serie = IIf(IsDBNull(dr("numero_serie")), 0, dr("numero_serie"))
                    be.Numero_Documento = IIf(IsDBNull(dr("numero_documento")), 0, dr("numero_documento"))
                    ' The three flags default to "N" rather than empty text when the column is
                    ' NULL.
                    be.Flag_pos_manual = IIf(IsDBNull(dr("flag_pos_manual")), "N", dr("flag_pos_manual"))
                    be.Codigo_Moneda = IIf(IsDBNull(dr("codigo_moneda")), "", dr("codigo_moneda"))
                    be.Flag_Adelanto = IIf(IsDBNull(dr("flag_adelanto")), "N", dr("flag_adelanto"))
                    be.Flag_Venta_Personal = IIf(IsDBNull(dr("flag_venta_personal")), "N", dr("flag_venta_personal"))
                    be.Codigo_Gift = IIf(IsDBNull(dr("codigo_gift")), 0, dr("codigo_gift"))
                    be.Importe_InAfecto = IIf(IsDBNull(dr("importe_inafecto")), 0.0, dr("importe_inafecto"))
                    ' documento_referencia is empty text whenever idtransaccion_referencia is
                    ' NULL or 0. The branch follows the same rule, and the date is NULL then.
                    be.Documento_Ref = IIf(IsDBNull(dr("documento_referencia")), "", dr("documento_referencia"))
                    be.Puntos_ganados = IIf(IsDBNull(dr("puntos_ganados")), 0.0, dr("puntos_ganados"))
                    be.PuntosAplicados = IIf(IsDBNull(dr("puntos_aplicados")), 0.0, dr("puntos_aplicados"))
                    ' idkardex is the cabecera_kardex entry with idmovimiento 3 and a state other
                    ' than '05' for this transaction. The SQL already turns its absence into 0, so
                    ' the NULL branch here is a second guard.
                    be.idkardex = IIf(IsDBNull(dr("idkardex")), 0.0, dr("idkardex"))
                    be.documento_Ref_fecha = IIf(IsDBNull(dr("documento_ref_fecha")), Nothing, dr("documento_ref_fecha"))
                    ' The branch name follows the same referenced header as documento_referencia.
                    ' Unlike that column, a NULL here is stored as Nothing rather than empty text.
                    be.documento_ref_sucursal = IIf(IsDBNull(dr("documento_ref_sucursal")), Nothing, dr("documento_ref_sucursal"))
                    be.sucursal_origen = IIf(IsDBNull(dr("sucursal_origen")), Nothing, dr("sucursal_origen"))
                    ' flag_matricial is the branch's FLAG_MATRICIAL as text, with NULL shown as
                    ' "0". It is NULL only when the document's idsucursal has no M_SUCURSALES row,
                    ' and then it becomes "" here.
                    be.flag_matricial = IIf(IsDBNull(dr("flag_matricial")), "", dr("flag_matricial"))
                    ' Importe_Impuesto holds the same IGV amount read just above.
                    be.Importe_Impuesto = be.Importe_igv
                    ' The SUNAT identity code is found by joining the document's person to
                    ' m_tipo_identidad on tipo_identidad.
                    be.Tipo_Identidad_Sunat = IIf(IsDBNull(dr("tipoIdentidadSunat")), "", dr("tipoIdentidadSunat"))
                    be.idvoucher = IIf(IsDBNull(dr("idvoucher")), 0.0, dr("idvoucher"))

                    ' No DBNull check is needed here because the query wraps tipo_notacredito in
                    ' isnull(...,0).
                    be.tipo_notacredito = dr.Item("tipo_notacredito")

                    ' The string comparison is exact, so "s", "" or any other value skips both
                    ' derived amounts.
                    If flag_igual_padre = "S" Then
                        be.Saldo = IIf(IsDBNull(dr("saldo")), 0.0, dr("saldo"))
                        be.Importe_Total2 = IIf(IsDBNull(dr("importe_total2")), 0.0, dr("importe_total2"))

                    End If

                    be.idvoucher_cobranza = IIf(IsDBNull(dr("idvoucher_cobranza")), 0.0, dr("idvoucher_cobranza"))

                Loop
            Else
                ' The zero id is the only sign of a missing document. Every other field keeps the
                ' entity's defaults.
                be.Idtransaccion = 0
            End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return be

    End Function

    ''' <summary>
    ''' Lightweight lookup of a header's idauditoria, using the same company setting and the same
    ''' not-found rule as ObtenerCabecera. A NULL idauditoria on an existing row becomes 0 while
    ''' Idtransaccion stays set.
    ''' </summary>
    Public Shared Function ObtenerAuditoria(ByVal idtransaccion As Integer) As BusinessEntities.DocumentoVenta_BE

        Dim _sql As String

        _sql = "select idauditoria from cabecera_documento with (nolock) where idempresa=@idempresa and idtransaccion=@idtransaccion"

        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(_sql)
        db.AddInParameter(dbCommand, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        db.AddInParameter(dbCommand, "@idtransaccion", DbType.Int32, idtransaccion)

        Dim be As New BusinessEntities.DocumentoVenta_BE
        Try
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
            If dr.HasRows = True Then
                Do While dr.Read()
                    be.Idtransaccion = idtransaccion
                    be.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))

                Loop
            Else
                ' A zero Idtransaccion separates a missing header from one found with a NULL
                ' idauditoria, since both leave IdAuditoria at 0.
                be.Idtransaccion = 0
            End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return be


    End Function

End Class
