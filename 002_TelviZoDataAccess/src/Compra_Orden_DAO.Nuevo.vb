Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports Utility
Imports System.Configuration

Partial Public Class Compra_Orden_DAO

    ''' <summary>
    ''' Turns any value into text for a quoted T-SQL literal. Concatenating with "" makes Nothing an
    ''' empty string, and each single quote is doubled so the literal closes where intended, e.g.
    ''' ab'c becomes ab''c.
    ''' </summary>
    Private Shared Function SqlTexto(ByVal valor As Object) As String
        Return ("" & valor).Replace("'", "''")
    End Function

    ''' <summary>The insert of one line distribution of an order, as Nuevo and Actualiza write it.</summary>
    Private Shared Function InsertDistribucion(ByVal idorden As Integer, ByVal codigo_producto As String, ByVal rowDist As Compra_Orden_BE.DetalleBE.DetalleDistribucionBE) As String
        ' Builds one INSERT ending in "; " so Nuevo can chain any number of them into a single
        ' batch. Blank or whitespace-only Centro_Costo and Partida, zero IdAlmacen and IdProyecto,
        ' and an empty IdCentroGestion are written as NULL. The idempresa column takes the
        ' configured company only when IdAlmacen is nonzero, so a row with IdAlmacen 0 stores NULL
        ' in both columns. Secuencia and Cantidad_Solicitada are written as quoted text.
        Return "INSERT INTO compras_orden_detalle_distribucion " & _
            "(idorden,codigo_producto," & _
            "secuencia,fecha_entrega," & _
            "centro_costo," & _
            "partida," & _
            "idalmacen,idproyecto,cantidad_solicitada,idempresa,idcentrogestion" & _
            ") " & _
            "VALUES ('" & idorden & "','" & SqlTexto(codigo_producto) & "'," & _
            "'" & SqlTexto(rowDist.Secuencia) & "','" & Definiciones.MiFecha(rowDist.Fecha_Entrega.Date) & "'," & _
            "" & IIf(Trim(rowDist.Centro_Costo) = "", "NULL", "'" & SqlTexto(rowDist.Centro_Costo) & "'") & "," & _
            "" & IIf(Trim(rowDist.Partida) = "", "NULL", "'" & SqlTexto(rowDist.Partida) & "'") & "," & _
            "" & IIf(rowDist.IdAlmacen = 0, "NULL", "'" & rowDist.IdAlmacen & "'") & "," & _
            "" & IIf(rowDist.IdProyecto = 0, "NULL", "'" & rowDist.IdProyecto & "'") & "," & _
            "'" & rowDist.Cantidad_Solicitada & "'," & _
            "" & IIf(rowDist.IdAlmacen = 0, "NULL", "'" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'") & "," & _
            "" & IIf(rowDist.IdCentroGestion = "", "NULL", "'" & SqlTexto(rowDist.IdCentroGestion) & "'") & "); "
    End Function

    ''' <summary>
    ''' Inserts an order header, its detail lines with their distributions, exterior criteria, an
    ''' attachment link and the cost-center rows of TBCC, all on one connection and one transaction.
    ''' Returns the new idorden after commit. Returns 0 when a check fails and the transaction is
    ''' rolled back. Throws when a step raises an error. BE.IdAuditoria and BE.idadjuntar are
    ''' written back into BE as they are obtained.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Compra_Orden_BE, Optional ByVal TBCC As DataTable = Nothing, Optional ByVal BEAdjuntar As Adjuntar_BE = Nothing) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        ' cont counts detail lines so the detail batch's reported row count can be checked against
        ' it.
        Dim cont As Integer = 0
        Dim cont2 As Integer = 0
        Dim sqlAlmacen As String = ""
        Dim idorden As Integer = 0
        Dim NumeroOrden As Integer = 0
        Dim OrdenDist As Integer = 0
        Dim sql As String
        Dim contCC As Integer = 0, sqlCentroCosto As String = ""
        Try
            Using cnx As DbConnection = db.CreateConnection
                cnx.Open()
                ' Every command below runs with Trans, so the audit movement, header, lines,
                ' distributions, criteria, attachment and cost-center rows are committed or rolled
                ' back together.
                Dim Trans As DbTransaction = cnx.BeginTransaction
                Try
                    ' A zero IdAuditoria means the order has no audit record yet. One is created
                    ' for COMPRAS_ORDEN_CABECERA inside this transaction and stored in BE, where
                    ' the value stays even if the transaction later rolls back.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("COMPRAS_ORDEN_CABECERA", Trans)
                    End If
                    ' A nonpositive id from Auditoria_DAO.Nuevo, or a failed movement below, skips
                    ' every insert and ends in the rollback that returns 0.
                    If BE.IdAuditoria > 0 Then
                        ' Logs movement 1 for the audit record with at most the first 100
                        ' characters of Observacion; Left returns shorter text unchanged.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, Microsoft.VisualBasic.Left(BE.Observacion, 100), Trans) Then
                            'buscar id 
                            sql = "SELECT TOP 1 idorden FROM compras_orden_cabecera WITH (UPDLOCK, HOLDLOCK) ORDER BY idorden DESC"
                            ' The next idorden is the highest existing one plus 1, e.g. 100457
                            ' gives 100458, or 100000 on an empty table. UPDLOCK with HOLDLOCK
                            ' keeps the lock on what was read until the transaction ends. A
                            ' concurrent Nuevo therefore waits here instead of reading the same
                            ' maximum.
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            Using drIdMax As DbDataReader = db.ExecuteReader(cmd, Trans)
                                If drIdMax.HasRows Then
                                    ' TOP 1 returns at most one row, so this loop assigns at most
                                    ' once.
                                    While drIdMax.Read
                                        idorden = drIdMax("idorden") + 1
                                    End While
                                Else
                                    idorden = 100000
                                End If
                                drIdMax.Close()
                            End Using
                            cmd.Dispose()
                            sql = ""
                            'para el numero 
                            sql = "SELECT TOP 1 numero_orden FROM compras_orden_cabecera WITH (UPDLOCK, HOLDLOCK) WHERE idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' ORDER BY numero_orden DESC"
                            ' numero_orden is counted per company, filtered by the configured
                            ' idempresa, while idorden is counted over the whole table. Both start
                            ' at 100000 when nothing matches and are locked the same way.
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            Using drIdMax As DbDataReader = db.ExecuteReader(cmd, Trans)
                                If drIdMax.HasRows Then
                                    While drIdMax.Read
                                        NumeroOrden = drIdMax("numero_orden") + 1
                                    End While
                                Else
                                    NumeroOrden = 100000
                                End If
                                drIdMax.Close()
                            End Using
                            cmd.Dispose()
                            sql = ""
                            'fin 
                            sql = "INSERT INTO compras_orden_cabecera " & _
                                    "(idempresa,idorden,numero_orden,tipo_persona,idpersona,fecha_emision,fecha_vencimiento," & _
                                    "fecha_entrega,codigo_forpag,codigo_moneda,condicion_pago,direccion_entrega," & _
                                    "observacion,tipo_cambio,porc_impuesto,importe_subtotal,importe_inafecto," & _
                                    "importe_descuento,importe_impuesto,importe_total,importe_ajuste," & _
                                    "codigo_estado,local_exterior,incluye_impuesto,idauditoria,flag_aprobado,titulo_uso,referencia,area_trabajo," & _
                                    "importe_descuento_global,flag_comparativo, idproyecto,mes_gasto,flag_ppto,codigo_documento,importe_percepcion,porc_retencion,importe_retencion,flag_predistribuida,IdOrden_Origen ,flag_sin_interface ,flag_complementaria , solicitante, porcentaje, idtipo_costeo_importacion, idtipo_embarque  " & _
                                    ") VALUES " & _
                                    "('" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'," & _
                                    "'" & idorden & "','" & NumeroOrden & "','2'," & _
                                    "'" & SqlTexto(BE.IdPersona) & "','" & Definiciones.MiFecha(BE.Fecha_Emision.Date) & "'," & _
                                    "'" & Definiciones.MiFecha(BE.Fecha_Vencimiento.Date) & "'," & _
                                    "'" & Definiciones.MiFecha(BE.Fecha_Entrega.Date) & "'," & _
                                    "" & IIf(BE.Codigo_ForPag = "", "NULL", "'" & SqlTexto(BE.Codigo_ForPag) & "'") & "," & _
                                    "'" & SqlTexto(BE.Codigo_Moneda) & "','" & Replace(BE.Condicion_Pago, "'", "''") & "'," & _
                                    "'" & Replace(BE.Direccion_Entrega, "'", "''") & "','" & Replace(BE.Observacion, "'", "''") & "'," & _
                                    "'" & BE.Tipo_Cambio & "','" & BE.Porc_Impuesto & "'," & _
                                    "'" & BE.Importe_SubTotal & "','" & BE.Importe_Inafecto & "'," & _
                                    "'" & BE.Importe_Descuento & "','" & BE.Importe_Impuesto & "'," & _
                                    "'" & BE.Importe_Total & "','0.0','" & IIf(BE.Codigo_Estado = "", "03", SqlTexto(BE.Codigo_Estado)) & "'," & _
                                    "'" & SqlTexto(BE.Local_Exterior) & "','" & SqlTexto(BE.Incluye_Impuesto) & "'," & _
                                    "'" & BE.IdAuditoria & "','N','" & Replace(BE.titulo_uso, "'", "''") & "','" & Replace(BE.referencia, "'", "''") & "','" & Replace(BE.area_trabajo, "'", "''") & "'," & BE.Importe_descuento_global & ",'" & IIf(BE.Flag_comparativo = "", "N", SqlTexto(BE.Flag_comparativo)) & "'," & _
                                    "" & IIf(BE.Idproyecto = 0, "NULL", "'" & BE.Idproyecto & "'") & "," & IIf(BE.Mes_gasto = 0, "NULL", "'" & BE.Mes_gasto & "'") & ",'N'" & ",'" & SqlTexto(BE.Codigo_documento) & "'" & ",'" & BE.importe_percepcion & "'" & ",'" & BE.porc_retencion & "'" & ",'" & BE.importe_retencion & "'" & ",'" & SqlTexto(BE.Flag_PreDistribuida) & "'," & BE.IdOrden_Origen & ",'" & SqlTexto(BE.flag_sin_interface) & "'," & IIf(BE.flag_complementaria = "S", "'" & BE.flag_complementaria & "'", "NULL") & ",'" & Replace(BE.Solicitante, "'", "''") & "'," & IIf(BE.Porcentaje = 0, "NULL", "'" & BE.Porcentaje & "'") & "," & IIf(BE.IdTipo_Costeo_Importacion = 0, "NULL", "'" & BE.IdTipo_Costeo_Importacion & "'") & "," & IIf(BE.IdTipo_Embarque = 0, "NULL", "'" & BE.IdTipo_Embarque & "'") & ")"
                            ' The header gets fixed values: tipo_persona '2', importe_ajuste 0.0,
                            ' flag_aprobado 'N' and flag_ppto 'N'. A blank Codigo_Estado becomes
                            ' '03' and a blank Flag_comparativo becomes 'N'. flag_complementaria
                            ' is stored only when it is "S", otherwise NULL. Zero Idproyecto,
                            ' Mes_gasto, Porcentaje, IdTipo_Costeo_Importacion and
                            ' IdTipo_Embarque, and an empty Codigo_ForPag, become NULL.
                            ' Importe_descuento_global and IdOrden_Origen go in unquoted.
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            ' Only a header insert that reports exactly one row lets the dependent
                            ' rows be built; any other count ends in rollback and 0.
                            If db.ExecuteNonQuery(cmd, Trans) = 1 Then
                                Dim sqlDetalle As String = ""
                                Dim sqlDistribucion As String = ""
                                'det
                                For Each row As Compra_Orden_BE.DetalleBE In BE.Detalles
                                    ' cont ends equal to the number of detail lines, the minimum
                                    ' row count expected from the detail batch.
                                    cont += 1
                                    ' Each line adds its own INSERT to one batch, which runs only
                                    ' after the criteria and attachment steps. codigo_estado is
                                    ' fixed at '01', and cantidad_atendida and importe_ajuste at
                                    ' 0.0. A zero IdSolicitud is written as 0, while a zero
                                    ' IdProforma or idproyecto and an empty Cuenta or
                                    ' Codigo_UniMed become NULL. flag_inventario compared with
                                    ' Nothing is true for both Nothing and "", so either gives
                                    ' NULL. idalmacen is written unquoted.
                                    sqlDetalle = sqlDetalle & "INSERT INTO compras_orden_detalle " & _
                                    "(" & _
                                    "idorden," & _
                                    "codigo_producto,idalmacen,descripcion_articulo," & _
                                    "marca,flag_inafecto,cantidad," & _
                                    "precio_unitario,porc_descuento," & _
                                    "precio_total,codigo_estado," & _
                                    "codigo_unimed," & _
                                    "cantidad_atendida,importe_ajuste,obs," & _
                                    "idsolicitud," & _
                                    "idproforma," & _
                                    "cantidad_atendida_solicitud,cantidad_atendida_proforma,fecha_entrega,centro_costo,partida " & _
                                    ",flag_complementarios,cuenta,numero_solicitud " & _
                                    ",idmaquinaria" & _
                                    ",flag_acuerdo" & _
                                    ",idproyecto" & _
                                    ",flag_inventario" & _
                                  ") " & _
                                    "VALUES ('" & idorden & "'," & _
                                    "'" & SqlTexto(row.Codigo_Producto) & "'," & _
                                    "" & row.idalmacen & ",'" & Replace(row.Descripcion_Articulo, "'", "''") & "'," & _
                                    "'" & Replace(row.Marca, "'", "''") & "','" & SqlTexto(row.Flag_Inafecto) & "','" & row.Cantidad & "'," & _
                                    "'" & row.Precio_Unitario & "','" & row.Porc_Descuento & "'," & _
                                    "'" & row.Precio_Total & "','01'," & _
                                    "" & IIf(Trim(row.Codigo_UniMed) = "", "NULL", "'" & SqlTexto(row.Codigo_UniMed) & "'") & _
                                    ",'0.0','0.0','" & Replace(row.Obs, "'", "''") & "'," & _
                                    "" & IIf(row.IdSolicitud = 0, 0, "'" & row.IdSolicitud & "'") & "," & _
                                    "" & IIf(row.IdProforma = 0, "NULL", "'" & row.IdProforma & "'") & "," & _
                                    "'" & row.Cantidad_Atendida_Solicitud & "','" & row.Cantidad_Atendida_Proforma & "','" & Definiciones.MiFecha(row.fecha_entrega.Date) & "','" & SqlTexto(row.Centro_costo) & "','" & SqlTexto(row.Partida) & "'" & ",'" & SqlTexto(row.Flag_complementario) & "'" & "," & IIf(row.Cuenta = "", "NULL", "'" & SqlTexto(row.Cuenta) & "'") & ",'" & SqlTexto(row.Numero_solicitud) & "', " & _
                                    "'" & SqlTexto(row.Idmquinaria) & "'" & _
                                    ",'" & SqlTexto(row.Flag_acuerdo) & "'" & _
                                    "," & IIf(row.idproyecto = 0, "NULL", "'" & row.idproyecto & "'") & _
                                    "," & IIf(row.flag_inventario = Nothing, "NULL", "'" & SqlTexto(row.flag_inventario) & "'") & _
                                    "); "

                                    ' Distributions are tied to their line only through idorden
                                    ' and the line's Codigo_Producto, so two lines with the same
                                    ' product code share that key in the distribution rows.
                                    For Each rowDist As Compra_Orden_BE.DetalleBE.DetalleDistribucionBE In row.Distribuciones
                                        OrdenDist += 1
                                        ' The distribution batch runs after the detail batch
                                        ' succeeds, and its row count is not compared with
                                        ' anything.
                                        sqlDistribucion = sqlDistribucion & InsertDistribucion(idorden, row.Codigo_Producto, rowDist)
                                    Next

                                Next
                                'fin det

                                'criterios
                                If BE.Local_Exterior = "E" Then
                                    Dim crit As New Compra_Orden_BE.CriteriosExterior_BE
                                    Dim sqlCriterios As String = ""
                                    ' Criteria are written only when Local_Exterior is "E" and
                                    ' criterios is not Nothing; each becomes one INSERT with
                                    ' idcriterio unquoted.
                                    If Not IsNothing(BE.criterios) Then
                                        For Each crit In BE.criterios
                                            sqlCriterios = sqlCriterios & "insert into compras_orden_criterios_exterior (idorden,idcriterio,observacion,flag_impresion) values( " & idorden & "," & crit.idcriterio & ",'" & Replace(crit.observacion, "'", "''") & "','" & SqlTexto(crit.flag_impresion) & "');"
                                        Next
                                        ' VB compares a String with Nothing as if it were "", so
                                        ' this runs only when at least one criterion was added.
                                        If sqlCriterios <> Nothing Then
                                            ' The previous command is disposed before the variable
                                            ' is reused; the criteria batch's row count is not
                                            ' checked.
                                            cmd.Dispose()
                                            cmd = db.GetSqlStringCommand(sqlCriterios)
                                            cmd.CommandTimeout = 100000000
                                            db.ExecuteNonQuery(cmd, Trans)
                                        End If
                                    End If
                                End If
                                'fin criterio

                                'adjuntos
                                If Not IsNothing(BEAdjuntar) Then
                                    ' Adjuntar_DAO.Nuevo saves the attachment in the same
                                    ' transaction. A positive id is stored in BE and then linked
                                    ' on the header row just inserted.
                                    BE.idadjuntar = Adjuntar_DAO.Nuevo(BEAdjuntar, "COMPRAS_ORDEN_CABECERA", Trans)
                                    If BE.idadjuntar > 0 Then

                                        cmd.Dispose()
                                        Dim sqlAdjunt As String = "update compras_orden_cabecera set idadjuntar='" & BE.idadjuntar & "' where idorden='" & idorden & "'"
                                        cmd = db.GetSqlStringCommand(sqlAdjunt)
                                        cmd.CommandTimeout = 100000000
                                        db.ExecuteNonQuery(cmd, Trans)

                                    End If
                                End If
                                'fin adjuntos

                                'rowCC
                                If Not IsNothing(TBCC) Then
                                    Dim filasCC As DataRow()
                                    Dim contador As Integer
                                    ' DataTable.Select keeps only rows whose codigo_producto is
                                    ' not the empty string, before any INSERT is built.
                                    filasCC = TBCC.Select("codigo_producto<>''")
                                    For contador = 0 To filasCC.Length - 1
                                        ' contCC counts the rows kept, the minimum row count
                                        ' required from the cost-center batch.
                                        contCC += 1
                                        Dim rowCC As DataRow = filasCC(contador)
                                        ' Null cantidad, porcentaje, importe and peso become 0. A
                                        ' null idAlmacen and a blank Centro_Costo become NULL.
                                        ' idempresa comes from configuration and is written
                                        ' unquoted, like the numeric columns.
                                        sqlCentroCosto = sqlCentroCosto & "INSERT INTO compras_orden_detalle_centrocosto " & _
                                        "(idorden,codigo_producto," & _
                                        "centro_costo," & _
                                        "idalmacen," & _
                                        "cantidad," & _
                                        "porcentaje,importe," & _
                                        "peso," & _
                                        "idempresa) " & _
                                      "VALUES ('" & idorden & "'," & _
                                      "'" & SqlTexto(rowCC.Item("Codigo_Producto")) & "'," & _
                                      "" & IIf(Trim(rowCC.Item("Centro_Costo")) = "", "NULL", "'" & SqlTexto(rowCC.Item("Centro_Costo")) & "'") & "," & _
                                      "" & IIf(IsDBNull(rowCC.Item("idAlmacen")), "NULL", "'" & SqlTexto(rowCC.Item("idAlmacen")) & "'") & "," & _
                                      "" & IIf(IsDBNull(rowCC.Item("cantidad")), 0, rowCC.Item("cantidad")) & ", " & _
                                      "" & IIf(IsDBNull(rowCC.Item("porcentaje")), 0, rowCC.Item("porcentaje")) & ", " & _
                                      "" & IIf(IsDBNull(rowCC.Item("importe")), 0, rowCC.Item("importe")) & "," & _
                                      "" & IIf(IsDBNull(rowCC.Item("peso")), 0, rowCC.Item("peso")) & ", " & _
                                      "" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "); "
                                    Next
                                End If
                                'fin cc

                                cmd = db.GetSqlStringCommand(sqlDetalle)
                                cmd.CommandTimeout = 100000000
                                ' ExecuteNonQuery returns the rows affected by the whole batch.
                                ' With 3 lines, at least 3 must be reported; extra rows counted by
                                ' the server still pass the test. Fewer rows lead to rollback and
                                ' 0.
                                If db.ExecuteNonQuery(cmd, Trans) >= cont Then
                                    ' Distribution rows run after the lines they belong to, and
                                    ' only when at least one was built.
                                    If sqlDistribucion <> "" Then
                                        Dim cmdDistribucion As DbCommand = db.GetSqlStringCommand(sqlDistribucion)
                                        cmdDistribucion.CommandTimeout = 100000000
                                        db.ExecuteNonQuery(cmdDistribucion, Trans)
                                    End If
                                    If sqlCentroCosto <> "" Then
                                        Dim cmdCentroCosto As DbCommand = db.GetSqlStringCommand(sqlCentroCosto)
                                        cmdCentroCosto.CommandTimeout = 100000000
                                        ' Cost-center rows must report at least contCC rows before
                                        ' the commit.
                                        If db.ExecuteNonQuery(cmdCentroCosto, Trans) >= contCC Then
                                            If sqlAlmacen <> "" Then
                                                Dim cmdAlmacen As DbCommand = db.GetSqlStringCommand(sqlAlmacen)
                                                cmdAlmacen.CommandTimeout = 100000000
                                                If db.ExecuteNonQuery(cmdAlmacen, Trans) >= cont2 Then
                                                    Trans.Commit()
                                                    Return idorden
                                                End If
                                            Else
                                                ' After this commit the audit movement, attachment
                                                ' and all order rows are durable, and the new
                                                ' idorden goes back to the caller.
                                                Trans.Commit()
                                                Return idorden
                                            End If
                                        End If
                                    Else
                                        If sqlAlmacen <> "" Then
                                            Dim cmdAlmacen As DbCommand = db.GetSqlStringCommand(sqlAlmacen)
                                            cmdAlmacen.CommandTimeout = 100000000
                                            If db.ExecuteNonQuery(cmdAlmacen, Trans) >= cont2 Then
                                                Trans.Commit()
                                                Return idorden
                                            End If
                                        Else
                                            Trans.Commit()
                                            Return idorden
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached when the audit record, the audit movement, the header insert or a
                    ' row-count check fails. Everything done in the transaction is undone, and 0
                    ' signals the failure without an exception.
                    Trans.Rollback()
                    Return 0
                Catch ex As Exception
                    ' The rollback runs before rethrowing. Only the message is carried into the
                    ' new Exception, so the original type and stack trace are not kept.
                    Trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches errors from creating or opening the connection, again keeping only the
            ' message.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
