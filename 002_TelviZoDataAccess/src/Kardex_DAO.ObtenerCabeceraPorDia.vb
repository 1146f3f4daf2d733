' Looks up one warehouse kardex header by series, document number, configured company and day,
' optionally narrowed by document code, and copies that row into a Kardex_BE. The SQL text is
' built first, then parameters are bound, the reader is drained and each column is copied with a
' fallback for database nulls. The creator's name is resolved inside the query rather than in
' code. When nothing matches, the caller still gets an entity, marked by IdKardex = 0, instead of
' Nothing.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlClient

Partial Public Class Kardex_DAO

#Region "TRANSFERENCIA ENTRE ALMACENES"
    Public Shared Function Obtener_Cabecera_Por_Dia(ByVal numero_serie As Integer, ByVal numero_documento As Integer, ByVal codigo_documento As String, fecha As Date) As Kardex_BE
        ' usuario_creador comes from a correlated subquery: the user of the first
        ' auditoria_movimientos row with the header's idauditoria and idestado = 1, mapped to its
        ' name in sys_usuarios, or null when there is none. flag_separacion is already defaulted
        ' to 'N' in SQL. The day filter is not a parameter: the first eight characters returned by
        ' Definiciones.MiFecha are placed in the text as a literal and compared with the fecha
        ' column.
        Dim ssql As String = "SELECT idkardex,idalmacen,codigo_documento,numero_serie,numero_documento,fecha,tipo_cambio_almacen,tipo_persona,idpersona,nombre,glosa,codigo_estado,codigo_moneda,idmovimiento,idauditoria,flag_recepcionado,direccion_entrega,codigo_documento_factura,numero_documento_factura,idtransportista,idmaquinaria,iddistribucion " & _
          ",direccion_transportista,codigo_forpag,idvendedor, idreposicion ,idkardex_origen,idalmacen_destino,idkardex_destino,idobra,flag_consignacion,idconsignacion " & _
          ",usuario_creador = (select nombre from sys_usuarios  with(nolock) where codigo_usuario=(select top 1 usuario from auditoria_movimientos x with(nolock) " & _
          " where x.idauditoria=a.idauditoria and idestado=1)) " & _
          ",isnull(flag_separacion,'N') as flag_separacion,codigo_produccion,idsucursal_referencia,fecha_traslado FROM cabecera_kardex a  with(nolock) WHERE numero_serie=@1 and numero_documento=@2 and idempresa=@3 and fecha = substring ('" & Definiciones.MiFecha(fecha) & "',1,8) "

        ' An empty codigo_documento means no filter on document code. This test must match the one
        ' that binds @4, so the placeholder is added to the SQL only when its parameter is also
        ' supplied.
        If Not codigo_documento = "" Then
            ssql = ssql & " and a.codigo_documento=@4"
        End If

        Try
            Dim L_Detalle_DE As New Kardex_BE
            Dim db As Database = New SqlDatabase(General.Conexion())
            Dim cmd As DbCommand = db.GetSqlStringCommand(ssql)
            ' CommandTimeout is in seconds, so this value lets the query run for a very long time
            ' before ADO.NET cancels it.
            cmd.CommandTimeout = 100000000

            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = numero_serie
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters("@2").Value = numero_documento
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@3", SqlDbType.Int))
            ' The company filter is read from the appSettings key idempresa, so every lookup is
            ' limited to the company this application is configured for.
            cmd.Parameters("@3").Value = ConfigurationManager.AppSettings("idempresa")
            If Not codigo_documento = "" Then
                cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@4", SqlDbType.VarChar))
                cmd.Parameters("@4").Value = codigo_documento
            End If

            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    ' The SQL has no ORDER BY. If several rows match, each pass overwrites the
                    ' same entity, so the result holds whichever row the server returns last.
                    While dr.Read
                        ' Each column falls back to a type-shaped default on null: 0 for ids and
                        ' numbers, "" for text, and Nothing for dates. Flag_Recepcionado and
                        ' Flag_separacion default to "N", but Flag_consignacion defaults to 0. IIf
                        ' evaluates both branches, so the column is always read even when it is
                        ' null.
                        L_Detalle_DE.IdKardex = IIf(IsDBNull(dr("idkardex")) = True, 0, dr("idkardex"))
                        L_Detalle_DE.IdAlmacen = IIf(IsDBNull(dr("idalmacen")) = True, 0, dr("idalmacen"))
                        L_Detalle_DE.Codigo_Documento = IIf(IsDBNull(dr("codigo_documento")) = True, "", dr("codigo_documento"))
                        L_Detalle_DE.Numero_Serie = IIf(IsDBNull(dr("numero_serie")) = True, 0, dr("numero_serie"))
                        L_Detalle_DE.Numero_Documento = IIf(IsDBNull(dr("numero_documento")) = True, 0, dr("numero_documento"))
                        L_Detalle_DE.Fecha = IIf(IsDBNull(dr("fecha")) = True, Nothing, dr("fecha"))
                        L_Detalle_DE.Tipo_Cambio_Almacen = IIf(IsDBNull(dr("tipo_cambio_almacen")) = True, 0.0, dr("tipo_cambio_almacen"))
                        L_Detalle_DE.Tipo_Persona = IIf(IsDBNull(dr("tipo_persona")) = True, 0, dr("tipo_persona"))
                        L_Detalle_DE.IdPersona = IIf(IsDBNull(dr("idpersona")) = True, 0, dr("idpersona"))
                        L_Detalle_DE.Nombre = IIf(IsDBNull(dr("nombre")) = True, "", dr("nombre"))
                        L_Detalle_DE.Glosa = IIf(IsDBNull(dr("glosa")) = True, "", dr("glosa"))
                        L_Detalle_DE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")) = True, "", dr("codigo_estado"))
                        L_Detalle_DE.Codigo_Moneda = IIf(IsDBNull(dr("codigo_moneda")) = True, "", dr("codigo_moneda"))
                        L_Detalle_DE.IdMovimiento = IIf(IsDBNull(dr("idmovimiento")) = True, 0, dr("idmovimiento"))
                        L_Detalle_DE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")) = True, 0, dr("idauditoria"))
                        L_Detalle_DE.Flag_Recepcionado = IIf(IsDBNull(dr("flag_recepcionado")) = True, "N", dr("flag_recepcionado"))
                        L_Detalle_DE.Codigo_Documento_Factura = IIf(IsDBNull(dr("codigo_documento_factura")) = True, "", dr("codigo_documento_factura"))
                        L_Detalle_DE.Numero_Documento_Factura = IIf(IsDBNull(dr("numero_documento_factura")) = True, "", dr("numero_documento_factura"))
                        L_Detalle_DE.Codigo_Transportista = IIf(IsDBNull(dr("idtransportista")) = True, 0, dr("idtransportista"))
                        L_Detalle_DE.Idmaquinaria = IIf(IsDBNull(dr("idmaquinaria")) = True, 0, dr("idmaquinaria"))
                        L_Detalle_DE.Iddistribucion = IIf(IsDBNull(dr("iddistribucion")) = True, 0, dr("iddistribucion"))
                        L_Detalle_DE.Direccion_entrega = IIf(IsDBNull(dr("direccion_entrega")) = True, "", dr("direccion_entrega"))
                        L_Detalle_DE.Idkardex_origen = IIf(IsDBNull(dr("idkardex_origen")) = True, 0, dr("idkardex_origen"))
                        L_Detalle_DE.Idalmacen_destino = IIf(IsDBNull(dr("idalmacen_destino")) = True, 0, dr("idalmacen_destino"))
                        L_Detalle_DE.Idkardex_destino = IIf(IsDBNull(dr("idkardex_destino")) = True, 0, dr("idkardex_destino"))
                        L_Detalle_DE.Idobra = IIf(IsDBNull(dr("idobra")) = True, 0, dr("idobra"))
                        L_Detalle_DE.Flag_consignacion = IIf(IsDBNull(dr("flag_consignacion")) = True, 0, dr("flag_consignacion"))
                        L_Detalle_DE.Codigo_forpag = IIf(IsDBNull(dr("codigo_forpag")) = True, "", dr("codigo_forpag"))
                        L_Detalle_DE.Idvendedor = IIf(IsDBNull(dr("idvendedor")) = True, 0, dr("idvendedor"))
                        L_Detalle_DE.Idconsignacion = IIf(IsDBNull(dr("idconsignacion")) = True, 0, dr("idconsignacion"))
                        L_Detalle_DE.Usuario_creador = IIf(IsDBNull(dr("usuario_creador")) = True, "", dr("usuario_creador"))
                        L_Detalle_DE.Flag_separacion = IIf(IsDBNull(dr("flag_separacion")) = True, "N", dr("flag_separacion"))
                        L_Detalle_DE.Codigo_produccion = IIf(IsDBNull(dr("codigo_produccion")) = True, 0, dr("codigo_produccion"))
                        L_Detalle_DE.Idsucursal_referencia = IIf(IsDBNull(dr("idsucursal_referencia")) = True, 0, dr("idsucursal_referencia"))
                        L_Detalle_DE.Fecha_traslado = IIf(IsDBNull(dr("fecha_traslado")) = True, Nothing, dr("fecha_traslado"))
                        L_Detalle_DE.idreposicion = IIf(IsDBNull(dr("idreposicion")) = True, 0, dr("idreposicion"))
                    End While
                    ' Returning inside Using still disposes the reader before the caller receives
                    ' the entity.
                    Return L_Detalle_DE
                End If
            End Using
            ' This is reached only when the reader had no rows. IdKardex is set to 0 explicitly so
            ' callers can test it as the "not found" signal.
            L_Detalle_DE.IdKardex = 0
            Return L_Detalle_DE
        Catch ex As Exception
            ' Any failure, whether in connection, SQL or conversion, is rethrown as a plain
            ' Exception that carries only the original message. The original exception type and
            ' stack trace do not reach the caller.
            Throw (New Exception(ex.Message))
        End Try
    End Function
#End Region

End Class
