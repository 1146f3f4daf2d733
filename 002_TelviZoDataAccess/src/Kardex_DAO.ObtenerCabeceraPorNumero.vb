Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Data.Common

Partial Public Class Kardex_DAO

    ''' <summary>
    ''' Loads one stock movement header by series, number and the configured company. An empty
    ''' codigo_documento means no filter on document type. A missing header gives an object with
    ''' IdKardex 0, never Nothing.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal numero_serie As Integer, ByVal numero_documento As Integer, Optional ByVal codigo_documento As String = "") As TelviZo.BusinessEntities.Kardex_BE

        ' Every column read from drd below must appear in this select list, or the lookup throws
        ' and the caller gets the rewrapped Exception. usuario_creador comes from the audit
        ' movement with idestado=1 for the header's idauditoria. Its TOP 1 has no ORDER BY, so
        ' when several movements match, the one chosen is not fixed. A missing movement or user
        ' gives NULL. Columns that only the id-based overload selects, such as modo_impresion or
        ' comprobante, are not filled here and keep the values of a new Kardex_BE.
        Dim strSQL As String = "SELECT idkardex,idalmacen,codigo_documento,numero_serie,numero_documento,fecha," & _
                             "tipo_cambio_almacen,tipo_persona,idpersona,nombre,glosa,codigo_estado,codigo_moneda,idmovimiento,idauditoria," & _
                             "flag_recepcionado,direccion_entrega,codigo_documento_factura,numero_documento_factura,idtransportista,idmaquinaria,iddistribucion ," & _
                             "direccion_transportista,codigo_forpag,idvendedor, idreposicion ," & _
                             "idkardex_origen,idalmacen_destino,idkardex_destino,idobra,flag_consignacion,idconsignacion ," & _
                             "usuario_creador = (select nombre from sys_usuarios  with(nolock) where codigo_usuario=(select top 1 usuario from auditoria_movimientos x with(nolock)  where x.idauditoria=a.idauditoria and idestado=1)) ," & _
                             "isnull(flag_separacion,'N') as flag_separacion,codigo_produccion,idsucursal_referencia,fecha_traslado" + " " & _
                             "FROM cabecera_kardex a  with(nolock) WHERE numero_serie=@1 and numero_documento=@2 and idempresa=@3 "


        ' This clause and the @4 parameter further down depend on the same test. Both must change
        ' together, or the command will be missing a parameter or carry an unused one.
        If Not codigo_documento = "" Then strSQL = strSQL & " and a.codigo_documento=@4"


        Dim drd As DbDataReader
        Dim cmd As DbCommand
        Try
            Dim obj_Be As New TelviZo.BusinessEntities.Kardex_BE
            ' A new SqlDatabase is built on each call from General.Conexion(). The connection is
            ' opened by ExecuteReader, not by this line.
            Dim db = New SqlDatabase(General.Conexion())
            cmd = db.GetSqlStringCommand(strSQL)
            ' CommandTimeout is in seconds, and this value is so large that a slow or blocked
            ' query waits instead of timing out.
            cmd.CommandTimeout = 100000000

            ' The names @1 to @4 are matched by name to the placeholders in strSQL, so renaming
            ' one side alone breaks the command.
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = numero_serie

            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters("@2").Value = numero_documento

            ' AppSettings returns text, so a non-numeric idempresa fails only when the command
            ' executes, and it reaches the caller as the rewrapped Exception.
            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
            ' The company comes from the idempresa app setting, so headers from other companies
            ' are never returned.
            cmd.Parameters("@3").Value = ConfigurationManager.AppSettings("idempresa")

            If Not codigo_documento = "" Then
                ' No size is given, so SqlClient sizes the VarChar from the value sent.
                cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                cmd.Parameters("@4").Value = codigo_documento
            End If


            ' The Using block below disposes the reader, so it is closed on every return path and
            ' when an exception is thrown.
            drd = db.ExecuteReader(cmd)


            Using drd
                If drd.HasRows Then
                    ' When more than one row matches, each row overwrites the fields and the last
                    ' row read wins. That can happen when no document type is given.
                    While drd.Read

                        ' A NULL column becomes 0, "" or "N" instead of DBNull.
                        obj_Be.IdKardex = IIf(IsDBNull(drd("idkardex")), 0, drd("idkardex"))
                        ' Each column is read twice, once for the DBNull test and once for the
                        ' value, because IIf evaluates both arguments. The Object result is then
                        ' converted late-bound to the property's type.
                        obj_Be.IdAlmacen = IIf(IsDBNull(drd("idalmacen")), 0, drd("idalmacen"))
                        obj_Be.Codigo_Documento = IIf(IsDBNull(drd("codigo_documento")), "", drd("codigo_documento"))
                        obj_Be.Numero_Serie = IIf(IsDBNull(drd("numero_serie")), 0, drd("numero_serie"))
                        obj_Be.Numero_Documento = IIf(IsDBNull(drd("numero_documento")), 0, drd("numero_documento"))
                        ' Nothing converts to the default value of the property's type, so a NULL
                        ' date does not stay null.
                        obj_Be.Fecha = IIf(IsDBNull(drd("fecha")), Nothing, drd("fecha"))
                        obj_Be.Tipo_Cambio_Almacen = IIf(IsDBNull(drd("tipo_cambio_almacen")), 0.0, drd("tipo_cambio_almacen"))
                        obj_Be.Tipo_Persona = IIf(IsDBNull(drd("tipo_persona")), 0, drd("tipo_persona"))
                        obj_Be.IdPersona = IIf(IsDBNull(drd("idpersona")), 0, drd("idpersona"))
                        obj_Be.Nombre = IIf(IsDBNull(drd("nombre")), "", drd("nombre"))
                        obj_Be.Glosa = IIf(IsDBNull(drd("glosa")), "", drd("glosa"))
                        obj_Be.Codigo_Estado = IIf(IsDBNull(drd("codigo_estado")), "", drd("codigo_estado"))
                        obj_Be.Codigo_Moneda = IIf(IsDBNull(drd("codigo_moneda")), "", drd("codigo_moneda"))
                        obj_Be.IdMovimiento = IIf(IsDBNull(drd("idmovimiento")), 0, drd("idmovimiento"))
                        obj_Be.IdAuditoria = IIf(IsDBNull(drd("idauditoria")), 0, drd("idauditoria"))
                        obj_Be.Flag_Recepcionado = IIf(IsDBNull(drd("flag_recepcionado")), "N", drd("flag_recepcionado"))
                        obj_Be.Codigo_Documento_Factura = IIf(IsDBNull(drd("codigo_documento_factura")), "", drd("codigo_documento_factura"))
                        obj_Be.Numero_Documento_Factura = IIf(IsDBNull(drd("numero_documento_factura")), "", drd("numero_documento_factura"))
                        ' The column idtransportista is stored in Codigo_Transportista, so the
                        ' property name does not match the column.
                        obj_Be.Codigo_Transportista = IIf(IsDBNull(drd("idtransportista")), 0, drd("idtransportista"))
                        obj_Be.Idmaquinaria = IIf(IsDBNull(drd("idmaquinaria")), 0, drd("idmaquinaria"))
                        obj_Be.Iddistribucion = IIf(IsDBNull(drd("iddistribucion")), 0, drd("iddistribucion"))

                        obj_Be.Direccion_entrega = IIf(IsDBNull(drd("direccion_entrega")), "", drd("direccion_entrega"))

                        obj_Be.Idkardex_origen = IIf(IsDBNull(drd("idkardex_origen")), 0, drd("idkardex_origen"))
                        obj_Be.Idalmacen_destino = IIf(IsDBNull(drd("idalmacen_destino")), 0, drd("idalmacen_destino"))
                        obj_Be.Idkardex_destino = IIf(IsDBNull(drd("idkardex_destino")), 0, drd("idkardex_destino"))
                        obj_Be.Idobra = IIf(IsDBNull(drd("idobra")), 0, drd("idobra"))
                        ' Unlike the other flags, a NULL flag_consignacion becomes the number 0,
                        ' not "N".
                        obj_Be.Flag_consignacion = IIf(IsDBNull(drd("flag_consignacion")), 0, drd("flag_consignacion"))
                        obj_Be.Codigo_forpag = IIf(IsDBNull(drd("codigo_forpag")), "", drd("codigo_forpag"))
                        obj_Be.Idvendedor = IIf(IsDBNull(drd("idvendedor")), 0, drd("idvendedor"))
                        obj_Be.Idconsignacion = IIf(IsDBNull(drd("idconsignacion")), 0, drd("idconsignacion"))
                        obj_Be.Usuario_creador = IIf(IsDBNull(drd("usuario_creador")), "", drd("usuario_creador"))
                        ' The SQL already applies ISNULL(flag_separacion,'N'), so this DBNull
                        ' fallback is not reached.
                        obj_Be.Flag_separacion = IIf(IsDBNull(drd("flag_separacion")), "N", drd("flag_separacion"))
                        ' Codigo_produccion falls back to the number 0, while the text columns
                        ' around it fall back to "".
                        obj_Be.Codigo_produccion = IIf(IsDBNull(drd("codigo_produccion")), 0, drd("codigo_produccion"))
                        obj_Be.Idsucursal_referencia = IIf(IsDBNull(drd("idsucursal_referencia")), 0, drd("idsucursal_referencia"))
                        obj_Be.Fecha_traslado = IIf(IsDBNull(drd("fecha_traslado")), Nothing, drd("fecha_traslado"))
                        obj_Be.idreposicion = IIf(IsDBNull(drd("idreposicion")), 0, drd("idreposicion"))

                    End While
                    Return obj_Be

                Else
                    ' IdKardex 0 is the not-found marker callers can test.
                    obj_Be.IdKardex = 0
                    Return obj_Be
                End If
            End Using

        Catch ex As Exception
            ' Callers get a plain Exception carrying only the message text.
            Throw New Exception(ex.Message)
        End Try


    End Function


    ''' <summary>
    ''' Returns the header's idauditoria, or 0 when the header is missing or the column is NULL.
    ''' </summary>
    Public Shared Function Obtener_IdAuditoria(ByVal IdKardex As Integer) As Integer


        ' IdKardex is an Integer, so only digits and a sign reach the text. For 57 the clause is
        ' idkardex='57', which SQL Server compares after implicit conversion. ISNULL turns a NULL
        ' idauditoria into 0 before the reader sees it.
        Dim strSQL As String = "SELECT ISNULL(idauditoria,0) AS idauditoria FROM cabecera_kardex  with(nolock) WHERE idkardex='" & IdKardex & "'"

        ' Unlike Obtener_Cabecera, the database and command are created before Try, so a failure
        ' here reaches the caller without being rewrapped.
        Dim db = New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand
        cmd = db.GetSqlStringCommand(strSQL)


        Dim drd As DbDataReader
        Try
            cmd.CommandTimeout = 100000000

            drd = DirectCast(db.ExecuteReader(cmd), DbDataReader)


            Using drd
                If drd.HasRows Then
                    While drd.Read
                        ' When several rows match, the last one read is returned.
                        Obtener_IdAuditoria = IIf(IsDBNull(drd("idauditoria")), 0, drd("idauditoria"))
                    End While
                    ' This line is reached only after at least one row was read, because HasRows
                    ' was true.
                    Return Obtener_IdAuditoria

                Else
                    Obtener_IdAuditoria = 0
                    Return Obtener_IdAuditoria
                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function


End Class
