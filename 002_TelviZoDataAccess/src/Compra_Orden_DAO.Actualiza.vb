Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports SPM.Datos.DAConexion
Imports TelviZo.BusinessEntities

Partial Public Class Compra_Orden_DAO
    ''' <summary>
    ''' Rewrites an existing purchase order inside one transaction. It updates the header and
    ''' replaces the detail and distribution rows. It replaces cost-centre rows only when TBCC has
    ''' rows, and exterior criteria only for orders with Local_Exterior "E". It then creates or
    ''' updates the attachment. It returns True after commit and False after rollback when the
    ''' header update or a checked row count fails. Exceptions roll back and are rethrown unchanged.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Compra_Orden_BE, Optional TBCC As DataTable = Nothing, Optional BEAdjuntar As Adjuntar_BE = Nothing) As Boolean
        ' Counts the cost-centre rows appended to sSql1; the final batch must affect at least that
        ' many rows.
        Dim ini As Integer
        Dim sSql As String = ""
        Dim sSql1 As String = ""
        Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        ' cmd is reused for several successive statements and disposed before each new one is
        ' created.
        Dim cmd, cmd1, cmd2, cmd3 As Common.DbCommand
        Dim ExisteTabla As Integer = 0
        Dim dr As DataRow

        ' indice counts detail lines and indice2 counts distribution lines; both serve as expected
        ' row counts.
        Dim indice, indice1, indice2 As Integer
        indice = 0 : indice1 = 0 : indice2 = 0

        Try
            Using oConnection As Common.DbConnection = db.CreateConnection()
                oConnection.Open()
                Dim oTransaction As Common.DbTransaction = oConnection.BeginTransaction
                Try
                    ' An audit header is created only when the order has none yet, and its id is
                    ' written into the header update below.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA", oTransaction)
                    End If
                    If BE.IdAuditoria > 0 Then
                        ' Left keeps at most the first 100 characters of the observation as the
                        ' audit text.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, Left(BE.Observacion, 100), oTransaction) Then
                            ' Text values have single quotes doubled before being concatenated as
                            ' literals. An empty Codigo_ForPag becomes NULL, and
                            ' flag_complementaria keeps its value only when it is "S", otherwise
                            ' NULL. Several numeric fields, such as idproyecto and porcentaje, are
                            ' concatenated without quotes.
                            sSql = "UPDATE compras_orden_cabecera SET idpersona='" & Replace(BE.IdPersona, "'", "''") & "'," & _
                                                                  "fecha_emision='" & Definiciones.MiFecha(BE.Fecha_Emision.Date) & "'," & _
                                                                  "fecha_vencimiento='" & Definiciones.MiFecha(BE.Fecha_Vencimiento.Date) & "'," & _
                                                                  "fecha_entrega='" & Definiciones.MiFecha(BE.Fecha_Entrega.Date) & "'," & _
                                                                  "codigo_forpag=" & IIf(BE.Codigo_ForPag = "", "NULL", "'" & Replace(BE.Codigo_ForPag, "'", "''") & "'") & "," & _
                                                                  "local_exterior='" & Replace(BE.Local_Exterior, "'", "''") & "'," & _
                                                                  "codigo_moneda='" & Replace(BE.Codigo_Moneda, "'", "''") & "'," & _
                                                                  "condicion_pago='" & Replace(BE.Condicion_Pago, "'", "''") & "'," & _
                                                                  "direccion_entrega='" & Replace(BE.Direccion_Entrega, "'", "''") & "'," & _
                                                                  "observacion='" & Replace(BE.Observacion, "'", "''") & "'," & _
                                                                  "solicitante='" & Replace(BE.Solicitante, "'", "''") & "'," & _
                                                                  "incluye_impuesto='" & Replace(BE.Incluye_Impuesto, "'", "''") & "'," & _
                                                                  "tipo_cambio='" & BE.Tipo_Cambio & "'," & _
                                                                  "importe_subtotal='" & BE.Importe_SubTotal & "'," & _
                                                                  "importe_inafecto='" & BE.Importe_Inafecto & "'," & _
                                                                  "importe_descuento='" & BE.Importe_Descuento & "'," & _
                                                                  "importe_impuesto='" & BE.Importe_Impuesto & "'," & _
                                                                  "importe_total='" & BE.Importe_Total & "'," & _
                                                                  "idauditoria='" & BE.IdAuditoria & "', " & _
                                                                  "titulo_uso='" & Replace(BE.titulo_uso, "'", "''") & "', " & _
                                                                  "referencia='" & Replace(BE.referencia, "'", "''") & "', " & _
                                                                  "area_trabajo='" & Replace(BE.area_trabajo, "'", "''") & "', " & _
                                                                  "importe_descuento_global=" & BE.Importe_descuento_global & ", " & _
                                                                  "idproyecto=" & BE.Idproyecto & ", " & _
                                                                  "mes_gasto=" & BE.Mes_gasto & ", " & _
                                                                  "porcentaje=" & BE.Porcentaje & ", " & _
                                                                  "idtipo_costeo_importacion=" & BE.IdTipo_Costeo_Importacion & ", " & _
                                                                  "idtipo_embarque=" & BE.IdTipo_Embarque & ", " & _
                                                                  "codigo_documento='" & Replace(BE.Codigo_documento, "'", "''") & "', " & _
                                                                  "importe_percepcion='" & BE.importe_percepcion & "', " & _
                                                                  "porc_retencion='" & BE.porc_retencion & "', " & _
                                                                  "importe_retencion='" & BE.importe_retencion & "', " & _
                                                                  "flag_sin_interface='" & Replace(BE.flag_sin_interface, "'", "''") & "', " & _
                                                                  "flag_predistribuida='" & Replace(BE.Flag_PreDistribuida, "'", "''") & "', " & _
                                                                  "IdOrden_Origen=" & BE.IdOrden_Origen & ", " & _
                                                                  " flag_complementaria = " & IIf(BE.flag_complementaria = "S", "'" & BE.flag_complementaria & "'", "NULL ") & _
                                                                  " WHERE idorden='" & BE.IdOrden & "'"
                            cmd = db.GetSqlStringCommand(sSql)
                            cmd.CommandTimeout = 100000000
                            ' The update must affect exactly one row; 0 means no order matched
                            ' idorden, and the method rolls back and returns False.
                            If db.ExecuteNonQuery(cmd, oTransaction) = 1 Then
                                sSql = ""
                                cmd.Dispose()

                                ' Existing distribution and detail rows are deleted before being
                                ' rebuilt from BE.Detalles, so lines missing from that list
                                ' disappear. Zero deleted rows is accepted, because the affected
                                ' count is not checked.
                                sSql = "DELETE FROM compras_orden_detalle_distribucion WHERE idorden='" & BE.IdOrden & "'; " & _
                                        "DELETE FROM compras_orden_detalle WHERE idorden='" & BE.IdOrden & "'; "
                                cmd = db.GetSqlStringCommand(sSql)
                                cmd.CommandTimeout = 100000000
                                db.ExecuteNonQuery(cmd, oTransaction)

                                Dim strSQLdis As String = ""
                                Dim strSQLnew As String = ""

                                For Each oDet As Compra_Orden_BE.DetalleBE In BE.Detalles
                                    indice = indice + 1
                                    ' IIf evaluates both branches before choosing. Zero ids, an
                                    ' empty unit code or account, and zero Cantidad_Atendida
                                    ' become NULL. Comparing flag_inventario with Nothing is also
                                    ' True for an empty string, so "" is stored as NULL too.
                                    ' importe_ajuste is fixed to '0.0' and codigo_estado to '01'.
                                    strSQLnew = strSQLnew & "INSERT INTO compras_orden_detalle (" & _
                                                        "idorden," & _
                                                        "codigo_producto,idalmacen,descripcion_articulo," & _
                                                        "marca,flag_inafecto,cantidad," & _
                                                        "precio_unitario,porc_descuento," & _
                                                        "precio_total,codigo_estado," & _
                                                        "codigo_unimed," & _
                                                        "cantidad_atendida," & _
                                                        "importe_ajuste,obs," & _
                                                        "idsolicitud," & _
                                                        "idproforma," & _
                                                        "cantidad_atendida_solicitud,cantidad_atendida_proforma,fecha_entrega,centro_costo," & _
                                                        "flag_complementarios,cuenta " & _
                                                        ",idmaquinaria" & _
                                                        ",numero_solicitud" & _
                                                        ",partida" & _
                                                        ",idproyecto" & _
                                                        ",flag_inventario" & _
                                                        ") " & _
                                                        "VALUES ('" & BE.IdOrden & "'," & _
                                                        "'" & Replace(oDet.Codigo_Producto, "'", "''") & "'," & _
                                                        oDet.idalmacen & ",'" & Replace(oDet.Descripcion_Articulo, "'", "''") & "'," & _
                                                        "'" & Replace(oDet.Marca, "'", "''") & "','" & Replace(oDet.Flag_Inafecto, "'", "''") & "','" & oDet.Cantidad & "'," & _
                                                        "'" & oDet.Precio_Unitario & "','" & oDet.Porc_Descuento & "'," & _
                                                        "'" & oDet.Precio_Total & "','01'," & _
                                                        "" & IIf(Trim(oDet.Codigo_UniMed) = "", "NULL", "'" & Replace(oDet.Codigo_UniMed, "'", "''") & "'") & "," & _
                                                        "" & IIf(oDet.Cantidad_Atendida = 0, "NULL", "'" & oDet.Cantidad_Atendida & "'") & "," & _
                                                        "'0.0','" & Replace(oDet.Obs, "'", "''") & "'," & _
                                                        "" & oDet.IdSolicitud & "," & _
                                                        "" & IIf(oDet.IdProforma = 0, "NULL", "'" & oDet.IdProforma & "'") & "," & _
                                                        "'" & oDet.Cantidad_Atendida_Solicitud & "','" & oDet.Cantidad_Atendida_Proforma & "','" & Definiciones.MiFecha(oDet.fecha_entrega.Date) & "','" & Replace(oDet.Centro_costo, "'", "''") & "'," & _
                                                        "'" & Replace(oDet.Flag_complementario, "'", "''") & "'," & _
                                                        "" & IIf(oDet.Cuenta = "", "NULL", "'" & Replace(oDet.Cuenta, "'", "''") & "'") & " ," & _
                                                        "" & IIf(oDet.Idmquinaria = 0, "NULL", "'" & oDet.Idmquinaria & "'") & "," & _
                                                        "" & IIf(oDet.Numero_solicitud = 0, "NULL", "'" & oDet.Numero_solicitud & "'") & "" & _
                                                        ",'" & Replace(oDet.Partida, "'", "''") & "'" & _
                                                        "," & IIf(oDet.idproyecto = 0, "NULL", "'" & oDet.idproyecto & "'") & _
                                                        "," & IIf(oDet.flag_inventario = Nothing, "NULL", "'" & Replace(oDet.flag_inventario, "'", "''") & "'") & _
                                                        "); "

                                    ' Each distribution of the line adds its INSERT text and one
                                    ' to indice2.
                                    For Each oDisDet As Compra_Orden_BE.DetalleBE.DetalleDistribucionBE In oDet.Distribuciones
                                        indice2 = indice2 + 1
                                        strSQLdis = strSQLdis & InsertDistribucion(BE.IdOrden, oDet.Codigo_Producto, oDisDet)
                                    Next
                                Next oDet

                                ' Cost-centre rows are replaced only when TBCC exists and has at
                                ' least one row; a null or empty table leaves the stored rows
                                ' untouched.
                                ExisteTabla = 0
                                If Not IsNothing(TBCC) Then
                                    If Not TBCC.Rows.Count <= 0 Then
                                        ExisteTabla = 1
                                    End If
                                End If
                                If ExisteTabla = 1 Then
                                    cmd.Dispose()
                                    sSql = "DELETE FROM compras_orden_detalle_centrocosto WHERE idorden='" & BE.IdOrden & "'; "
                                    cmd = db.GetSqlStringCommand(sSql)
                                    cmd.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(cmd, oTransaction)
                                    ' Rows whose codigo_producto is empty are skipped. Null text
                                    ' cells become NULL, null numeric cells become 0, and each
                                    ' included row adds one to ini.
                                    For Each dr In TBCC.Select("codigo_producto<>''")
                                        ini = ini + 1
                                        sSql1 = sSql1 & "INSERT INTO compras_orden_detalle_centrocosto (" & _
                                                        "idorden,codigo_producto," & _
                                                        "centro_costo," & _
                                                        "idalmacen," & _
                                                        "cantidad," & _
                                                        "porcentaje,importe," & _
                                                        "peso," & _
                                                        "idempresa)" & _
                                                        " VALUES ('" & BE.IdOrden & "','" & Replace(Convert.ToString(dr("Codigo_Producto")), "'", "''") & "'," & _
                                                        "" & IIf(IsDBNull(dr("Centro_Costo")), "NULL", "'" & Replace(Convert.ToString(dr("Centro_Costo")), "'", "''") & "'") & "," & _
                                                        "" & IIf(IsDBNull(dr("idAlmacen")), "NULL", "'" & Replace(Convert.ToString(dr("idAlmacen")), "'", "''") & "'") & "," & _
                                                        "" & IIf(IsDBNull(dr("cantidad")), 0, dr("cantidad")) & ", " & _
                                                        "" & IIf(IsDBNull(dr("porcentaje")), 0, dr("porcentaje")) & ", " & _
                                                        "" & IIf(IsDBNull(dr("importe")), 0, dr("importe")) & "," & _
                                                        "" & IIf(IsDBNull(dr("peso")), 0, dr("peso")) & ", " & _
                                                        "" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "); "
                                    Next dr
                                End If

                                ' cmd1 is created only when there is detail SQL; OrElse below
                                ' ensures it is executed only in that case.
                                If Not strSQLnew = "" Then
                                    cmd1 = db.GetSqlStringCommand(strSQLnew)
                                    cmd1.CommandTimeout = 100000000
                                End If
                                ' The detail batch must affect at least one row per line. For
                                ' example, 4 lines need 4 or more affected rows, otherwise nothing
                                ' else runs and the transaction rolls back.
                                If strSQLnew = "" OrElse db.ExecuteNonQuery(cmd1, oTransaction) >= indice Then
                                    If Not strSQLdis = "" Then
                                        cmd2 = db.GetSqlStringCommand(strSQLdis)
                                        cmd2.CommandTimeout = 100000000
                                        If db.ExecuteNonQuery(cmd2, oTransaction) = indice2 Then
                                        End If
                                    End If

                                    ' For exterior orders, the criteria are deleted and rebuilt
                                    ' from BE.criterios in one batch; idorden and idcriterio are
                                    ' concatenated without quotes.
                                    If BE.Local_Exterior = "E" Then
                                        Dim BE_criterio As New Compra_Orden_BE.CriteriosExterior_BE
                                        Dim Sqldel As String = "delete from compras_orden_criterios_exterior where idorden='" & BE.IdOrden & "';"
                                        For Each BE_criterio In BE.criterios
                                            Sqldel += "insert into compras_orden_criterios_exterior (idorden,idcriterio,observacion,flag_impresion) values( " &
                                                        BE.IdOrden & "," &
                                                        BE_criterio.idcriterio & ",'" & Replace(BE_criterio.observacion, "'", "''") & "','" & Replace(BE_criterio.flag_impresion, "'", "''") & "');"

                                        Next
                                        If Not Sqldel = Nothing Then
                                            cmd.Dispose()
                                            cmd = db.GetSqlStringCommand(Sqldel)
                                            cmd.CommandTimeout = 100000000
                                            db.ExecuteNonQuery(cmd, oTransaction)
                                        End If
                                    End If
                                    ' A new attachment (IdAdjuntar 0) gets its new id in K, which
                                    ' is then written into the header's idadjuntar. For an
                                    ' existing attachment, the Actualiza result goes to
                                    ' BE.idadjuntar and K stays 0, so the header is not rewritten.
                                    If Not IsNothing(BEAdjuntar) Then

                                        Dim K = 0
                                        If BEAdjuntar.IdAdjuntar = 0 Then
                                            K = Adjuntar_DAO.Nuevo(BEAdjuntar, "COMPRAS_ORDEN_CABECERA", oTransaction)
                                        Else
                                            BE.idadjuntar = Adjuntar_DAO.Actualiza(BEAdjuntar, oTransaction)
                                        End If
                                        If K > 0 Then
                                            cmd.Dispose()
                                            Dim sqlAdjunt = "update compras_orden_cabecera set idadjuntar='" & K & "' where idorden='" & BE.IdOrden & "'"
                                            cmd = db.GetSqlStringCommand(sqlAdjunt)
                                            cmd.CommandTimeout = 100000000
                                            db.ExecuteNonQuery(cmd, oTransaction)
                                        End If
                                    End If
                                    ' The cost-centre batch runs last. The commit needs at least
                                    ' ini affected rows, for example 3 or more for 3 rows. With no
                                    ' cost-centre SQL, the order commits directly.
                                    If Not sSql1 = "" Then
                                        cmd3 = db.GetSqlStringCommand(sSql1)
                                        cmd3.CommandTimeout = 100000000
                                        If db.ExecuteNonQuery(cmd3, oTransaction) >= ini Then
                                            oTransaction.Commit()
                                            Return True
                                        End If
                                    Else
                                        oTransaction.Commit()
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached when the audit, the header update or a checked batch count fails;
                    ' the caller receives False.
                    oTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' Throw with no argument rethrows the original exception with its stack trace
                    ' after the rollback.
                    oTransaction.Rollback()
                    Throw
                End Try
            End Using
        Catch ex As Exception
            ' Also passes on failures raised before the transaction exists, such as opening the
            ' connection.
            Throw
        End Try
    End Function


End Class
