' Reads kardex headers and the highest document numbers used so far from the cabecera_kardex
' table. Each of the three shared functions opens its own SqlDatabase on the Conexion connection
' string, runs one SQL statement and converts the result into a Kardex_BE or an Integer. None of
' them depends on another's state or call order. The two maximum queries get the company from the
' "idempresa" app setting unless the caller supplies one.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.General

Partial Public Class Kardex_DAO

    ''' <summary>
    ''' Loads a single kardex header with all its columns. Columns that are DBNull get default
    ''' values. If the query finds no row, it returns an entity whose IdKardex is 0, which is how
    ''' callers can tell it was not found. If several rows came back, each one would overwrite the
    ''' same entity and the values from the last row read would remain.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal IdKardex As Integer) As TelviZo.BusinessEntities.Kardex_BE

        ' The SQL builds several text columns itself. comprobante takes the first sales document
        ' linked through detalle_documento.idkardex, prefixed 'FT ' when its codigo_documento is
        ' '001' and 'BV ' otherwise, followed by series and number formatted by dbo.formatnum.
        ' numero_guia has no ELSE branch, so for any code other than '005' the CASE yields NULL.
        ' Under SQL Server's default null concatenation the whole string is then NULL.
        Dim strSQL As String
        ' The correlated subqueries fill usuario_creador, idauditoria_voucher and idorder.
        ' usuario_creador is the name of the first auditoria_movimientos user with idestado=1 for
        ' this header's idauditoria. idauditoria_voucher is 0 when there is no voucher. idorder is
        ' the first order reached through DETALLE_KARDEX.IDPEDIDO. The id is inserted as a quoted
        ' literal, so 125 becomes WHERE idkardex='125'.
        strSQL = "SELECT idkardex,idalmacen,codigo_documento,numero_serie,numero_documento,fecha,tipo_cambio_almacen,tipo_persona,idpersona,nombre,glosa,codigo_estado,codigo_moneda,idmovimiento,idauditoria,flag_recepcionado,direccion_entrega,codigo_documento_factura,numero_documento_factura,idtransportista,idmaquinaria,iddistribucion " +
                 ",direccion_transportista,codigo_forpag,idvendedor " +
                 ",idkardex_origen,idalmacen_destino,idkardex_destino,idobra,flag_consignacion,idconsignacion " +
                 ",usuario_creador = (select nombre from sys_usuarios  with(nolock) where codigo_usuario=" +
                                     "(select top 1 usuario from auditoria_movimientos x  with(nolock) where x.idauditoria=a.idauditoria and idestado=1)) " +
                                     ",isnull(flag_separacion,'N') as flag_separacion,codigo_produccion " +
                                     ",idsucursal_referencia " +
                                     ",fecha_traslado " +
                                     ",modo_impresion " +
                                     ",idpersona_referencia " +
                                     ",idkardex_consignacion " +
                                     ",codigo_guia_almacen " +
                                     ",codigo_almacen " +
                                     ",codigo_empresa " +
                                     ",idpersona_referencia2 " +
                                     ",idlocal " +
                                     ",idot " +
                                     ",comprobante=(select top 1 (case when ax.codigo_documento='001' then 'FT ' else 'BV ' end)+dbo.formatnum(ax.numero_serie,'000')+'-'+dbo.formatnum(ax.numero_documento,'000000')  " +
                                              "from cabecera_documento ax with (nolock) inner join detalle_documento bx " +
                                              " with (nolock) on ax.idtransaccion=bx.idtransaccion " +
                                              "where bx.idkardex=a.idkardex) " +
                                     ",idvoucher=isnull(a.idvoucher,0) " +
                                     ",idauditoria_voucher=(case when isnull(a.idvoucher,0)=0 then 0 else (select top 1 idauditoria from cabecera_voucher  with(nolock) where idvoucher=a.idvoucher) end) " +
                                     " ,flag_precio_imponible" +
                                     " ,idreposicion" +
                                     " ,folio" +
                                     " , idorder = (SELECT top 1 idorder FROM PEDIDO_CABECERA C INNER JOIN DETALLE_KARDEX  D ON D.IDPEDIDO = C.IDPEDIDO " +
                                                    " WHERE D.IDKARDEX = a.IDKARDEX) " +
                                     " , numero_guia = (case when codigo_documento='005' then 'GR ' end) +dbo.formatnum(a.numero_serie,'000')+'-'+dbo.formatnum(a.numero_documento,'000000') " +
                                     " FROM cabecera_kardex a WITH (NOLOCK)" +
                                     " WHERE idkardex='" & IdKardex & "'"

        ' A new SqlDatabase is created on every call, so no connection object is shared between
        ' calls.
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

        Dim eb As New TelviZo.BusinessEntities.Kardex_BE
        Try
            ' CommandTimeout is measured in seconds.
            cmd.CommandTimeout = 100000000
            ' Using closes the reader on both the early Return and the fall-through path.
            Using da_reader As Data.Common.DbDataReader = db.ExecuteReader(cmd)
                With da_reader
                    ' HasRows decides which return path runs: the filled entity, or the fallback
                    ' below with IdKardex 0.
                    If .HasRows Then
                        While .Read
                            ' IIf returns Object, so each value is converted to the property's
                            ' type when it is assigned. Both branches are always evaluated, which
                            ' does no harm here because reading a DBNull item does not throw.
                            eb.IdKardex = IIf(IsDBNull(da_reader.Item("idkardex")), 0, da_reader.Item("idkardex"))
                            eb.IdAlmacen = IIf(IsDBNull(da_reader.Item("idalmacen")), 0, da_reader.Item("idalmacen"))
                            eb.Codigo_Documento = IIf(IsDBNull(da_reader.Item("codigo_documento")), "", da_reader.Item("codigo_documento"))
                            eb.Numero_Serie = IIf(IsDBNull(da_reader.Item("numero_serie")), 0, da_reader.Item("numero_serie"))
                            eb.Numero_Documento = IIf(IsDBNull(da_reader.Item("numero_documento")), 0, da_reader.Item("numero_documento"))
                            ' When the value is DBNull, Nothing gives the property its type's
                            ' default value.
                            eb.Fecha = IIf(IsDBNull(da_reader.Item("fecha")), Nothing, da_reader.Item("fecha"))
                            eb.Tipo_Cambio_Almacen = IIf(IsDBNull(da_reader.Item("tipo_cambio_almacen")), 0.0, da_reader.Item("tipo_cambio_almacen"))
                            eb.Tipo_Persona = IIf(IsDBNull(da_reader.Item("tipo_persona")), 0, da_reader.Item("tipo_persona"))
                            eb.IdPersona = IIf(IsDBNull(da_reader.Item("idpersona")), 0, da_reader.Item("idpersona"))
                            eb.Nombre = IIf(IsDBNull(da_reader.Item("nombre")), "", da_reader.Item("nombre"))
                            eb.Glosa = IIf(IsDBNull(da_reader.Item("glosa")), "", da_reader.Item("glosa"))
                            eb.Codigo_Estado = IIf(IsDBNull(da_reader.Item("codigo_estado")), "", da_reader.Item("codigo_estado"))
                            eb.Codigo_Moneda = IIf(IsDBNull(da_reader.Item("codigo_moneda")), "", da_reader.Item("codigo_moneda"))
                            eb.IdMovimiento = IIf(IsDBNull(da_reader.Item("idmovimiento")), 0, da_reader.Item("idmovimiento"))
                            eb.IdAuditoria = IIf(IsDBNull(da_reader.Item("idauditoria")), 0, da_reader.Item("idauditoria"))
                            ' Flags default to "N" when the column is null.
                            eb.Flag_Recepcionado = IIf(IsDBNull(da_reader.Item("flag_recepcionado")), "N", da_reader.Item("flag_recepcionado"))
                            eb.Codigo_Documento_Factura = IIf(IsDBNull(da_reader.Item("codigo_documento_factura")), "", da_reader.Item("codigo_documento_factura"))
                            eb.Numero_Documento_Factura = IIf(IsDBNull(da_reader.Item("numero_documento_factura")), "", da_reader.Item("numero_documento_factura"))
                            ' The idtransportista column is stored in Codigo_Transportista.
                            eb.Codigo_Transportista = IIf(IsDBNull(da_reader.Item("idtransportista")), 0, da_reader.Item("idtransportista"))
                            eb.Idmaquinaria = IIf(IsDBNull(da_reader.Item("idmaquinaria")), 0, da_reader.Item("idmaquinaria"))
                            eb.Iddistribucion = IIf(IsDBNull(da_reader.Item("iddistribucion")), 0, da_reader.Item("iddistribucion"))

                            eb.Direccion_entrega = IIf(IsDBNull(da_reader.Item("direccion_entrega")), "", da_reader.Item("direccion_entrega"))

                            eb.Idkardex_origen = IIf(IsDBNull(da_reader.Item("idkardex_origen")), 0, da_reader.Item("idkardex_origen"))
                            eb.Idalmacen_destino = IIf(IsDBNull(da_reader.Item("idalmacen_destino")), 0, da_reader.Item("idalmacen_destino"))
                            eb.Idkardex_destino = IIf(IsDBNull(da_reader.Item("idkardex_destino")), 0, da_reader.Item("idkardex_destino"))
                            eb.Idobra = IIf(IsDBNull(da_reader.Item("idobra")), 0, da_reader.Item("idobra"))
                            eb.Flag_consignacion = IIf(IsDBNull(da_reader.Item("flag_consignacion")), 0, da_reader.Item("flag_consignacion"))
                            eb.Codigo_forpag = IIf(IsDBNull(da_reader.Item("codigo_forpag")), "", da_reader.Item("codigo_forpag"))
                            eb.Idvendedor = IIf(IsDBNull(da_reader.Item("idvendedor")), 0, da_reader.Item("idvendedor"))
                            eb.Idconsignacion = IIf(IsDBNull(da_reader.Item("idconsignacion")), 0, da_reader.Item("idconsignacion"))
                            eb.Usuario_creador = IIf(IsDBNull(da_reader.Item("usuario_creador")), "", da_reader.Item("usuario_creador"))
                            eb.Flag_separacion = IIf(IsDBNull(da_reader.Item("flag_separacion")), "N", da_reader.Item("flag_separacion"))
                            eb.Codigo_produccion = IIf(IsDBNull(da_reader.Item("codigo_produccion")), 0, da_reader.Item("codigo_produccion"))
                            eb.Idsucursal_referencia = IIf(IsDBNull(da_reader.Item("idsucursal_referencia")), 0, da_reader.Item("idsucursal_referencia"))

                            ' Modo_impresion defaults to 1, not 0, when the column is null.
                            eb.Modo_impresion = IIf(IsDBNull(da_reader.Item("modo_impresion")), 1, da_reader.Item("modo_impresion"))

                            eb.Fecha_traslado = IIf(IsDBNull(da_reader.Item("fecha_traslado")), Nothing, da_reader.Item("fecha_traslado"))
                            ' These reference ids fall back to Nothing instead of 0.
                            eb.Idpersona_referencia = IIf(IsDBNull(da_reader.Item("idpersona_referencia")), Nothing, da_reader.Item("idpersona_referencia"))
                            eb.Idkardex_consignacion = IIf(IsDBNull(da_reader.Item("idkardex_consignacion")), Nothing, da_reader.Item("idkardex_consignacion"))
                            ' The codigo_guia_almacen column is stored in the property spelled
                            ' Codigo_guia_alamcen.
                            eb.Codigo_guia_alamcen = IIf(IsDBNull(da_reader.Item("codigo_guia_almacen")), 0, da_reader.Item("codigo_guia_almacen"))

                            eb.Codigo_almacen = IIf(IsDBNull(da_reader.Item("codigo_almacen")), Nothing, da_reader.Item("codigo_almacen"))
                            eb.Codigo_empresa = IIf(IsDBNull(da_reader.Item("codigo_empresa")), Nothing, da_reader.Item("codigo_empresa"))
                            eb.idpersona_referencia2 = IIf(IsDBNull(da_reader.Item("idpersona_referencia2")), Nothing, da_reader.Item("idpersona_referencia2"))
                            eb.idlocal = IIf(IsDBNull(da_reader.Item("idlocal")), 0, da_reader.Item("idlocal"))
                            eb.IDOT = IIf(IsDBNull(da_reader.Item("idot")), 0, da_reader.Item("idot"))
                            eb.comprobante = IIf(IsDBNull(da_reader.Item("comprobante")), "", da_reader.Item("comprobante"))
                            ' The SQL already wraps idvoucher in isnull(...,0), so this column
                            ' arrives as 0 rather than DBNull and the "" branch does not apply.
                            eb.idvoucher = IIf(IsDBNull(da_reader.Item("idvoucher")), "", da_reader.Item("idvoucher"))
                            eb.idauditoria_voucher = IIf(IsDBNull(da_reader.Item("idauditoria_voucher")), 0, da_reader.Item("idauditoria_voucher"))
                            ' This flag defaults to "S", unlike the other flags, which default to
                            ' "N".
                            eb.flag_precio_imponible = IIf(IsDBNull(da_reader.Item("flag_precio_imponible")), "S", da_reader.Item("flag_precio_imponible"))
                            eb.idreposicion = IIf(IsDBNull(da_reader.Item("idreposicion")), 0, da_reader.Item("idreposicion"))
                            eb.folio = IIf(IsDBNull(da_reader.Item("folio")), "", da_reader.Item("folio"))
                            ' IDORDER falls back to the string "0" when no order row matched.
                            eb.IDORDER = IIf(IsDBNull(da_reader.Item("idorder")), "0", da_reader.Item("idorder"))
                            ' For documents whose code is not '005', the CASE above makes this
                            ' NULL, so the entity receives "".
                            eb.Numero_Guia = IIf(IsDBNull(da_reader.Item("numero_guia")), "", da_reader.Item("numero_guia"))

                        End While
                        ' Returning here leaves the entity holding the values of the last row
                        ' read.
                        Return eb
                    End If
                End With
            End Using

            ' Only reached when the query returned no rows.
            eb.IdKardex = 0
            Return eb

        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the highest numero_documento among electronic headers (FLAG_ELECTRONICO='S') for one
    ''' document code, series and company, or 0 when there are none. A company of 0 means the
    ''' configured company is used.
    ''' </summary>
    Public Shared Function maximoNroDocumento(ByVal codigo_documento As String, ByVal numero_serie As Integer, Optional ByVal idempresa As Integer = 0) As Integer

        ' isnull turns the NULL that MAX returns over zero rows into 0, so an unused series yields
        ' 0.
        Dim strSQL = "SELECT isnull(max(numero_documento),0) FROM cabecera_kardex a  with(nolock)  WHERE codigo_documento=@1 and numero_serie=@2 and idempresa=@3  and FLAG_ELECTRONICO='S' "
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            ' The parameters are bound by name, so @1, @2 and @3 must match the placeholders in
            ' strSQL.
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = codigo_documento

            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters("@2").Value = numero_serie

            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
            ' With idempresa 0, the "idempresa" app setting string is passed and converted to Int
            ' when the command runs. For example, idempresa 0 and a setting of "3" filters
            ' idempresa=3, while idempresa 7 filters idempresa=7.
            cmd.Parameters("@3").Value = IIf(idempresa = 0, System.Configuration.ConfigurationManager.AppSettings("idempresa"), idempresa)

            ' ExecuteScalar returns Object, which is converted to the Integer return type.
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the highest numero_documento for one document code within one warehouse and the
    ''' configured company, or 0. Unlike maximoNroDocumento, it ignores series and FLAG_ELECTRONICO.
    ''' </summary>
    Public Shared Function maximoNroParte(ByVal codigo_documento As String, ByVal idalmacen As Integer) As Integer

        Dim strSQL = "SELECT isnull(max(numero_documento),0) FROM cabecera_kardex a  with(nolock) WHERE codigo_documento=@1 and idalmacen=@2 and idempresa=@3"
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(Conexion)
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000

            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = codigo_documento

            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters("@2").Value = idalmacen

            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
            ' The company always comes from the app setting here, because this function takes no
            ' company argument.
            cmd.Parameters("@3").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")

            ' The 0 that isnull produces for a warehouse with no documents of this code is
            ' returned as the Integer 0.
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            ' As in the other functions, only the message of the original exception is passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
