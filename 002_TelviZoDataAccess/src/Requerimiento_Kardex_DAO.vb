Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.Common

Imports Microsoft.Practices.EnterpriseLibrary
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common

Imports TelviZo.BusinessEntities

''' <summary>
''' Shared data-access routines for requirement headers (requerimiento_kardex_cabecera) and their
''' lines (requerimiento_kardex_detalle). They list, read, insert and update requirements, move a
''' requirement between codigo_estado values, and create reposition documents from a requirement.
''' Each state change writes an audit movement through Auditoria_DAO in the same transaction as the
''' row update. Most methods open their own connection from General.Conexion. Atiende and
''' Des_Atiende instead work inside a transaction the caller owns.
''' </summary>
Public Class Requerimiento_Kardex_DAO

    ''' <summary>
    ''' Returns one row per requirement header of the company set in the idempresa app setting. Each
    ''' row carries lookups for area, project, warehouse, status and document prefix, summed line
    ''' quantities, the destination local's short name, and a label that reads TRANSFERENCIA when
    ''' idTipo_transferencia is 17 and VENTA for any other value. The two sums are NULL for a header
    ''' with no lines. Filtro, when not empty, is appended verbatim after AND, so it must be a
    ''' complete predicate on the aliased tables, such as a.idalmacen=3.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(Fecha_Inicio As Date, Fecha_Fin As Date, Filtro As String) As DataTable
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strsql As String
        Dim ex As Exception

        'cabera requerimiento tipo transferencia
        strsql = "SELECT a.obs, a.idrequerimiento,c.descripcion AS area_trabajo,g.proyecto,a.fecha_requerimiento,a.fecha_entrega,d.almacen,e.estado,a.codigo_estado," _
        & " a.idproveedor, a.idTipo_transferencia, (f.abreviado + ' ' + dbo.FormatNum(a.numero_serie,'000') + '-' + " _
        & " dbo.FormatNum(a.numero_documento,'0000000')) AS documento,ISNULL(a.idauditoria,0) AS idauditoria,ISNULL(a.flag_recepcionado,'N') AS flag_recepcionado," _
        & "ISNULL(a.flag_rechazado,'N') AS flag_rechazado,ISNULL(a.flag_aprobado,'N') AS flag_aprobado," _
        & "ISNULL(idlocal_origen,0) AS idlocal_origen, ISNULL(idlocal_destino,0) AS idlocal_destino," _
        & " ISNULL(idalmacen_origen,0) AS idalmacen_origen, ISNULL(idalmacen_destino,0) AS idalmacen_destino," _
        & " ISNULL(idinterface,0) AS idinterface, ISNULL(idtipo_reposicion,0) AS idtipo_reposicion, ISNULL(idpersona_cliente,0) AS idpersona_cliente, " _
        & " cantidad=(SELECT SUM(h.cantidad) FROM requerimiento_kardex_detalle h WHERE a.idrequerimiento=h.idrequerimiento)," _
        & "cantidad_atendida=(SELECT SUM(j.cantidad_atendida) FROM requerimiento_kardex_detalle j WHERE a.idrequerimiento=j.idrequerimiento) " _
        & " , a.usuario_creacion," _
        & " local_destino = ( select ABREVIADO from REPOSICIONES_LOCAL where IDLOCAL = a.IDLOCAL_DESTINO ) " _
        & ",tipotransferencia=(case when A.idTipo_transferencia=17 then 'TRANSFERENCIA' ELSE 'VENTA' END)" _
        & " FROM requerimiento_kardex_cabecera a" _
        & " LEFT JOIN area_trabajo c ON a.area_trabajo=c.area_trabajo" _
        & " LEFT JOIN almacenes d ON a.idalmacen=d.idalmacen" _
        & " LEFT JOIN m_estados e ON a.codigo_estado=e.codigo_estado" _
        & " LEFT JOIN documentos f ON a.codigo_documento=f.codigo_documento" _
        & " LEFT JOIN proyectos g ON a.idproyecto=g.idproyecto" _
        & " left join almacenes_empresas h on h.idalmacen=d.idalmacen and h.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'" _
        & " WHERE a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' "

        ' Comparing a Date with Nothing tests for the default Date value. Passing the default for
        ' either bound therefore skips the date range entirely; both bounds must be set for it to
        ' apply.
        If (Fecha_Inicio <> Nothing And Fecha_Fin <> Nothing) Then
            ' The start bound is the start day at midnight and the end bound is the end day at
            ' 23:59. A single day D asked as both bounds covers D 00:00 through D 23:59. Both
            ' values go through MiFecha before being quoted into the text.
            strsql = strsql & "AND a.fecha_requerimiento BETWEEN '" & MiFecha(Fecha_Inicio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' Filtro is inserted raw after "AND ". Nothing is added before it and no space is added
        ' after it.
        If (Filtro <> "") Then
            strsql = strsql & "AND " & Filtro
        End If

        ' The company and date clauses end with a space, but a caller's Filtro must end with
        ' whitespace itself, or it runs straight into ORDER BY. Rows come back ordered by series,
        ' then document number.
        strsql = strsql & "order by a.numero_serie, a.numero_documento"

        ' A new SqlDatabase is built from General.Conexion on every call. No connection or
        ' transaction is shared with the other methods of this class.
        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strsql)

        Try
            ' CommandTimeout is in seconds. The same value is set on every command in this class.
            cmd.CommandTimeout = 100000000
            ' ExecuteDataSet fills a new DataSet, and only its first table is returned. A query
            ' matching nothing still returns a table with the columns defined.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex
            ' Only the message is carried into the new Exception; the original exception type and
            ' stack trace are dropped. Every method here rethrows in this way.
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns the lines of one requirement with product name, unit, purchase code and the header's
    ''' idauditoria. Two values are derived from reposition documents linked to the requirement:
    ''' cantidad_atendida and nro_trf. The stored cantidad_atendida column of the line table is not
    ''' returned; it is recomputed. StockDisponible is always 0.0 in this result. Aprueba reads
    ''' lines through this method, and Des_Atiende uses it to match products and fetch the audit id.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(IdRequerimiento As Integer) As DataTable
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strsql As String
        Dim ex As Exception

        ' cantidad_atendida sums cantidad_despachada over reposition lines whose header points at
        ' this requirement and product. Documents with idtipo 3 count as positive and every other
        ' type as negative. For example, a type-3 document dispatching 10 and another dispatching
        ' 4 give 6, and no documents give 0 through ISNULL. nro_trf is the highest idreposicion
        ' holding the product, or NULL when there is none. The with(nolock) hints let these reads
        ' proceed without waiting on locks held by open transactions.
        strsql = "SELECT a.codigo_producto,ISNULL(b.producto,'') AS producto,IsNull(b.flag_no_kardex,'N') as flag_no_kardex,ISNULL(a.partida,'') AS partida,a.cantidad,ISNULL(c.idauditoria,0) AS idauditoria," _
        & "cantidad_atendida=isnull((select sum(case when idtipo=3 then cantidad_despachada else cantidad_despachada*-1 end) " _
        & " from reposiciones_detalle ax  with(nolock) inner join reposiciones_cabecera bx  with(nolock) on ax.idreposicion = bx.idreposicion where bx.idrequerimiento=c.idrequerimiento" _
        & " and ax.codigo_producto=a.codigo_producto ),0) ,nro_trf=(select top 1 ax.idreposicion from reposiciones_detalle ax with(nolock) inner join reposiciones_cabecera bx  with(nolock)" _
        & " on ax.idreposicion = bx.idreposicion where bx.idrequerimiento=c.idrequerimiento and ax.codigo_producto=a.codigo_producto  order by ax.idreposicion desc ) ," _
        & "ISNULL(b.codigo_unimed,'') AS codigo_unimed,ISNULL(d.codigo_compra,'NO DEFINIDO') AS codigo_compra,isnull(idmaquinaria,0) as idmaquinaria ," _
        & "unidad_medida=e.abreviado, CAST(0.0 AS DECIMAL) AS StockDisponible" _
        & " FROM requerimiento_kardex_detalle a with(nolock)" _
        & " LEFT JOIN productos b with(nolock)  ON a.codigo_producto=b.codigo_producto" _
        & " LEFT JOIN requerimiento_kardex_cabecera c with(nolock)  ON a.idrequerimiento=c.idrequerimiento" _
        & " LEFT JOIN productos_compras d with(nolock)  ON a.codigo_producto=d.codigo_producto" _
        & " left join m_unidadmedida e with(nolock)  on b.codigo_unimed=e.codigo_unimed" _
        & " WHERE a.idrequerimiento='" & IdRequerimiento & "'"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strsql)

        Try
            cmd.CommandTimeout = 100000000
            ' An unknown IdRequerimiento yields an empty table rather than an exception, so
            ' callers iterating its rows simply do nothing.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Creates reposition documents from a requirement's lines. When BE.NroItems is positive, no
    ''' document gets more than NroItems lines. Nothing is written unless Idlocal_destino is
    ''' positive and at least one of the origin or destination warehouse ids is positive, and that
    ''' case still returns True. Any exception is swallowed and reported as False, which Aprueba
    ''' uses to roll back both its transactions. The secuencia argument is stamped on every header
    ''' created in one call.
    ''' </summary>
    Public Shared Function AgregarTransferenciaV2(BE As Requerimiento_Kardex_BE, BEdet As List(Of Requerimiento_Kardex_BE.DetalleBE), transaction As System.Data.Common.DbTransaction, secuencia As Integer) As Boolean
        Dim db As SqlDatabase
        Dim bedetA As Requerimiento_Kardex_BE.DetalleBE
        Dim cmd As DbCommand
        Try
            db = New SqlDatabase(General.Conexion)
            Dim idlocal_destino As Integer = 0
            idlocal_destino = BE.Idlocal_destino
            ' Both sides of the And and Or operators are evaluated. With Idlocal_destino 4,
            ' IdAlmacen_destino 0 and IdAlmacen_origen 2, documents are created. With
            ' Idlocal_destino 0, nothing happens whatever the warehouses hold.
            If (idlocal_destino > 0 And (BE.IdAlmacen_destino > 0 Or BE.IdAlmacen_origen > 0)) Then
                ' One header object is reused for every document created below, so all of them
                ' share its dates, warehouses, type, glosa, audit id and secuencia. Codigo_Estado
                ' "01" and Flag_Automatico "S" are fixed here.
                Dim cabreposicionestrf = New ReposicionesCabecera_BE With {
                                                        .Codigo_Estado = "01" _
                                                       , .IdLocal = idlocal_destino _
                                                       , .Fecha_Emision = BE.Fecha_Requerimiento _
                                                       , .Fecha_Vence = BE.Fecha_Entrega _
                                                       , .Flag_Automatico = "S" _
                                                       , .IdAlmacen_Destino = BE.IdAlmacen_destino _
                                                       , .IdAlmacen_Origen = BE.IdAlmacen_origen _
                                                       , .IdAuditoria = BE.IdAuditoria _
                                                       , .IdEmpresa = System.Configuration.ConfigurationManager.AppSettings("idempresa") _
                                                       , .IdTipo = BE.Idtipo_reposicion _
                                                       , .Usuario_Creacion = System.Configuration.ConfigurationManager.AppSettings("usuario_id") _
                                                       , .Usuario_Maquina = Maquina(), .Fecha_Creacion = Now _
                                                       , .IdInterface = BE.Idinterface _
                                                       , .IdRequerimiento = BE.IdRequerimiento _
                                                       , .Secuencia = secuencia _
                                                       , .Glosa = BE.Obs _
                                                       , .NroItem = BE.NroItems _
                                                       }

                ' det collects the lines of the document currently open. seqID is the position of
                ' the current line within that document.
                Dim det As New List(Of ReposicionesDetalle_BE)
                Dim bedetU As New ReposicionesDetalle_BE
                Dim seqID As Integer = 0
                Dim resChk As Boolean = True
                ' The first document is created before the loop, so an empty BEdet still produces
                ' one header with no lines. Its id is put on every detail of that document.
                Dim idtrf As Integer = Reposiciones_DAO.Nuevo_Cabecera(cabreposicionestrf)
                For Each bedetA In BEdet
                    ' A fresh detail object is made for each line, because det holds references to
                    ' the objects added and Nuevo_Detalle reads them later.
                    bedetU = New ReposicionesDetalle_BE
                    seqID += 1

                    ' A NroItems of zero or less disables splitting, so every line lands in the
                    ' first document. Otherwise a line stays in the current document while its
                    ' position does not exceed NroItems.
                    If (BE.NroItems <= 0 Or seqID <= BE.NroItems) Then
                        bedetU.IdReposicion = idtrf
                        bedetU.IdItem = seqID
                        bedetU.Codigo_Producto = bedetA.Codigo_Producto
                        bedetU.Cantidad = bedetA.Cantidad
                        bedetU.Cantidad_Atendida = bedetA.Cantidad_Atendida
                        bedetU.Cantidad_Asignada = 0
                        bedetU.Cantidad_Entregada = 0
                        bedetU.Cantidad_Despachada = 0

                        det.Add(bedetU)
                    Else
                        ' Overflow path: the lines gathered so far are written to the current
                        ' document before a new document replaces idtrf.
                        resChk = Reposiciones_DAO.Nuevo_Detalle(det)
                        idtrf = Reposiciones_DAO.Nuevo_Cabecera(cabreposicionestrf)
                        det.Clear()
                        bedetU.IdReposicion = idtrf
                        ' The overflowing line opens the new document as item 1 and is written at
                        ' once. det is then empty again and seqID restarts at 1, so the next line
                        ' becomes item 2 of this same document.
                        bedetU.IdItem = 1
                        bedetU.Codigo_Producto = bedetA.Codigo_Producto
                        bedetU.Cantidad = bedetA.Cantidad
                        bedetU.Cantidad_Atendida = bedetA.Cantidad_Atendida
                        bedetU.Cantidad_Asignada = 0
                        bedetU.Cantidad_Entregada = 0
                        bedetU.Cantidad_Despachada = 0
                        det.Add(bedetU)
                        resChk = Reposiciones_DAO.Nuevo_Detalle(det)
                        det.Clear()
                        seqID = 1
                    End If

                Next
                ' Writes the last partial group. det is already empty when the final line took the
                ' overflow path, since that path wrote and cleared it.
                If det.Count > 0 Then
                    resChk = Reposiciones_DAO.Nuevo_Detalle(det)
                End If

            End If
            ' True is also returned when the location and warehouse check failed and no document
            ' was created.
            Return True
        Catch ex As Exception
            ' Exceptions raised by Reposiciones_DAO end here as False, and their details are not
            ' passed on.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Creates one reposition document holding the single line BEdet, through
    ''' Reposiciones_DAO.Nuevo_Cabeceratrx. That call receives the header, the caller's transaction
    ''' and the line together. The same location and warehouse check as AgregarTransferenciaV2
    ''' applies, returning True without writing when it fails. Any exception becomes False.
    ''' GenerarTransferenciasCD calls this once per requirement line, each call under its own
    ''' transaction.
    ''' </summary>
    Public Shared Function AgregarTransferencia(BE As Requerimiento_Kardex_BE, BEdet As Requerimiento_Kardex_BE.DetalleBE, transaction As System.Data.Common.DbTransaction, secuencia As Integer) As Boolean
        Dim db As SqlDatabase
        Dim cmd As DbCommand
        Try

            db = New SqlDatabase(General.Conexion)
            Dim idlocal_destino As Integer = 0
            idlocal_destino = BE.Idlocal_destino
            If (idlocal_destino > 0 And (BE.IdAlmacen_destino > 0 Or BE.IdAlmacen_origen > 0)) Then
                ' The header is built as in AgregarTransferenciaV2, with state "01",
                ' Flag_Automatico "S" and NroItem copied from BE.NroItems.
                Dim cabreposicionestrf = New ReposicionesCabecera_BE With {
                                                         .Codigo_Estado = "01" _
                                                       , .IdLocal = idlocal_destino _
                                                       , .Fecha_Emision = BE.Fecha_Requerimiento _
                                                       , .Fecha_Vence = BE.Fecha_Entrega _
                                                       , .Flag_Automatico = "S" _
                                                       , .IdAlmacen_Destino = BE.IdAlmacen_destino _
                                                       , .IdAlmacen_Origen = BE.IdAlmacen_origen _
                                                       , .IdAuditoria = BE.IdAuditoria _
                                                       , .IdEmpresa = System.Configuration.ConfigurationManager.AppSettings("idempresa") _
                                                       , .IdTipo = BE.Idtipo_reposicion _
                                                       , .Usuario_Creacion = System.Configuration.ConfigurationManager.AppSettings("usuario_id") _
                                                       , .Usuario_Maquina = Maquina(), .Fecha_Creacion = Now _
                                                       , .IdInterface = BE.Idinterface _
                                                       , .IdRequerimiento = BE.IdRequerimiento _
                                                       , .Secuencia = secuencia _
                                                       , .Glosa = BE.Obs _
                                                       , .NroItem = BE.NroItems _
                                                       }
                ' The line is always item 1. Cantidad_Atendida takes BEdet.Cantidad, not
                ' BEdet.Cantidad_Atendida. Assigned, delivered and dispatched quantities start at
                ' 0.
                Dim bedetU = New ReposicionesDetalle_BE With {
                                                      .IdItem = 1 _
                                                    , .Codigo_Producto = BEdet.Codigo_Producto _
                                                    , .Cantidad = BEdet.Cantidad _
                                                    , .Cantidad_Atendida = BEdet.Cantidad _
                                                    , .Cantidad_Asignada = 0 _
                                                    , .Cantidad_Entregada = 0 _
                                                    , .Cantidad_Despachada = 0
                                                    }
                Dim res As Integer = Reposiciones_DAO.Nuevo_Cabeceratrx(cabreposicionestrf, transaction, bedetU)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a requirement with IsReqTela False; see the two-argument overload.
    ''' </summary>
    Public Shared Function Nuevo(BE As Requerimiento_Kardex_BE) As Integer
        Return Nuevo(BE, False)
    End Function
    ''' <summary>
    ''' Inserts a requirement header and all of BE.Detalles in one transaction. Returns the new
    ''' idrequerimiento, or 0 when any step reports failure; exceptions roll back and are rethrown.
    ''' The steps run in a fixed order: audit record, audit movement 1, next id under lock, next
    ''' document number, header insert, batch line insert, then the series counter update. IsReqTela
    ''' selects which optional header columns are written and the codigo_estado value stored.
    ''' </summary>
    Public Shared Function Nuevo(BE As Requerimiento_Kardex_BE, IsReqTela As Boolean) As Integer
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim strsql As String
        Dim serie As String
        Dim Cont_det As Integer = 0
        Dim IdRequerimiento As Integer = 0
        Dim Cont_aux As Integer = 0
        Dim cmd2 As DbCommand
        Dim beSerie = New Documento_Serie_BE
        Dim Numero_Actual As Integer = 0
        Dim auxSerie = String.Empty
        Try

            ' The connection and transaction are local to this call. Every command below must be
            ' passed tr, or it would run on another connection outside this transaction.
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()

                Try

                    ' An IdAuditoria of 0 means BE has no audit record yet. A new one is created
                    ' for the header table and written back into BE, so the caller's object keeps
                    ' that id even if the transaction is later rolled back.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("REQUERIMIENTO_KARDEX_CABECERA", tr)
                    End If


                    ' A non-positive id from Auditoria_DAO.Nuevo, or False from Nuevo_Movimientos,
                    ' skips straight to the rollback and a return value of 0.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Obs, tr) Then

                            ' UpdLock and HoldLock keep what this query read locked until tr ends.
                            ' Two concurrent inserts therefore cannot both read the same highest
                            ' id: the second waits for the first to commit or roll back.
                            strsql = "SELECT TOP 1 idrequerimiento FROM requerimiento_kardex_cabecera With(UpdLock, HoldLock) ORDER BY idrequerimiento DESC"
                            cmd = db.GetSqlStringCommand(strsql)
                            cmd.CommandTimeout = 100000000
                            ' TOP 1 yields at most one row. The new id is that id plus one, so 41
                            ' gives 42, and an empty table gives 1.
                            Using dr As DbDataReader = db.ExecuteReader(cmd, tr)
                                If dr.HasRows Then
                                    While dr.Read()
                                        Cont_aux = dr("idrequerimiento") + 1
                                    End While
                                Else
                                    Cont_aux = 1
                                End If
                                dr.Close()
                            End Using
                            cmd.Dispose()

                            strsql = ""
                            ' The document number is the series' NumeroActual plus one, so 120
                            ' becomes 121. The series counter itself only advances through
                            ' Actualiza_Numero_Actual at the end, inside tr.
                            beSerie = Documento_Serie_DAO.traerSerie(BE.Codigo_Documento, BE.Numero_Serie, 0)
                            Numero_Actual = beSerie.NumeroActual + 1

                            ' One of the two tails below completes this column list. Its order
                            ' must match the VALUES list built afterwards, column for column.
                            strsql = "INSERT INTO requerimiento_kardex_cabecera" _
                            & " (idempresa,idrequerimiento,codigo_documento,numero_serie,numero_documento,area_trabajo,fecha_requerimiento,fecha_entrega,tipo_persona," _
                            & "flag_aprobado,obs,codigo_estado,idauditoria,flag_recepcionado,flag_rechazado,idTipo_transferencia, usuario_creacion "
                            ' With IsReqTela, location, warehouse, interface, reposition type,
                            ' client and persona columns are added, and codigo_estado receives
                            ' "03". Otherwise warehouse, project, supplier, persona, cost centre
                            ' and requester columns are written, and codigo_estado is "09".
                            If IsReqTela = True Then
                                strsql = strsql & ", idlocal_origen, idlocal_destino, idalmacen_origen, idalmacen_destino, idinterface, idtipo_reposicion, idalmacen, idpersona_cliente, idpersona ) "
                                auxSerie = "03"
                            Else
                                strsql = strsql & ", idalmacen, idproyecto, idproveedor, idpersona, centro_costo, nombre_solicitante)"
                                auxSerie = "09"
                            End If

                            ' An empty Area_Trabajo, and a Tipo_Persona equal to its default,
                            ' become NULL literals; otherwise the named parameter is referenced.
                            ' fecha_entrega keeps only its date part, while fecha_requerimiento
                            ' keeps its time. flag_aprobado, flag_recepcionado and flag_rechazado
                            ' all start as "N". idTipo_transferencia is written unquoted from
                            ' BE.IdTipo_Transferencia.
                            strsql = strsql & "VALUES ('" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "'," _
                            & "'" & Cont_aux & "'," _
                            & "@codigo_documento," _
                            & "'" & BE.Numero_Serie & "','" & Numero_Actual & "'," _
                            & "" & IIf(BE.Area_Trabajo = "", "NULL", "@area_trabajo") & "," _
                            & "'" & MiFecha(BE.Fecha_Requerimiento) & "','" & MiFecha(BE.Fecha_Entrega.Date) & "'," _
                            & "" & IIf(BE.Tipo_Persona = Nothing, "NULL", "@tipo_persona") & "," _
                            & "'N',@obs, '" & auxSerie & "'," _
                            & "'" & BE.IdAuditoria & "'," _
                            & "'N','N'," _
                            & "" & "" & "" & BE.IdTipo_Transferencia & "" _
                            & ",'" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'"

                            ' Each optional id equal to its default becomes NULL: Idlocal_origen 0
                            ' gives NULL and 5 gives 5. The idalmacen column takes
                            ' IdAlmacen_origen, the same value as idalmacen_origen.
                            If IsReqTela = True Then
                                strsql = strsql & "," _
                                & "" & IIf(BE.Idlocal_origen = Nothing, "NULL", BE.Idlocal_origen) & "" & ", " _
                                & "" & IIf(BE.Idlocal_destino = Nothing, "NULL", BE.Idlocal_destino) & "" & ", " _
                                & "" & IIf(BE.IdAlmacen_origen = Nothing, "NULL", BE.IdAlmacen_origen) & "" & ", " _
                                & "" & IIf(BE.IdAlmacen_destino = Nothing, "NULL", BE.IdAlmacen_destino) & "" & ", " _
                                & "" & IIf(BE.Idinterface = Nothing, "NULL", BE.Idinterface) & "" & ", " _
                                & "" & IIf(BE.Idtipo_reposicion = Nothing, "NULL", BE.Idtipo_reposicion) & "" & ", " _
                                & "" & IIf(BE.IdAlmacen_origen = Nothing, "NULL", BE.IdAlmacen_origen) & "" & ", " _
                                & "" & IIf(BE.IdPersona_cliente = Nothing, "NULL", BE.IdPersona_cliente) & "" & ", " _
                                & "" & IIf(BE.IdPersona = Nothing, "NULL", BE.IdPersona) & ")"
                            Else
                                ' IdProveedor is concatenated as it stands, with no NULL
                                ' substitution. IdAlmacen, IdProyecto and IdPersona become NULL at
                                ' their default and a quoted value otherwise. An empty
                                ' Centro_Costo becomes NULL.
                                strsql = strsql & "," _
                                & "" & IIf(BE.IdAlmacen = Nothing, "NULL", "'" & BE.IdAlmacen & "'") & "," _
                                & "" & IIf(BE.IdProyecto = Nothing, "NULL", "'" & BE.IdProyecto & "'") & " " & ", " & BE.IdProveedor & "," _
                                & "" & IIf(BE.IdPersona = Nothing, "NULL", "'" & BE.IdPersona & "'") & "," _
                                & "" & IIf(BE.Centro_Costo = "", "NULL", "@centro_costo") & "," _
                                & "@nombre_solicitante)"
                            End If


                            cmd = db.GetSqlStringCommand(strsql)
                            ' All six parameters are added whichever branch ran. A parameter the
                            ' text does not reference, such as @centro_costo in IsReqTela mode, is
                            ' sent but not used by the statement. Nothing values become empty
                            ' strings.
                            db.AddInParameter(cmd, "@codigo_documento", DbType.String, If(BE.Codigo_Documento, ""))
                            db.AddInParameter(cmd, "@area_trabajo", DbType.String, If(BE.Area_Trabajo, ""))
                            db.AddInParameter(cmd, "@obs", DbType.String, If(BE.Obs, ""))
                            db.AddInParameter(cmd, "@tipo_persona", DbType.String, Convert.ToString(BE.Tipo_Persona))
                            db.AddInParameter(cmd, "@centro_costo", DbType.String, If(BE.Centro_Costo, ""))
                            db.AddInParameter(cmd, "@nombre_solicitante", DbType.String, If(BE.Nombre_Solicitante, ""))
                            Dim Consulta_detalle As String = ""
                            cmd.CommandTimeout = 100000000
                            ' Exactly one inserted header row is required before the lines are
                            ' written. Any other count falls through to the rollback.
                            If db.ExecuteNonQuery(cmd, tr) = 1 Then

                                'DETALLE
                                For Each bedet In BE.Detalles
                                    ' Cont_det numbers each line's parameters (@codigo_producto1,
                                    ' @partida1, @codigo_producto2 and so on) and ends as the
                                    ' count of INSERT statements in the batch. Lines get the new
                                    ' header id and cantidad_atendida 0.0. An empty Partida or a
                                    ' default Idmaquinaria is written as NULL.
                                    Cont_det = Cont_det + 1
                                    Consulta_detalle = Consulta_detalle & "INSERT INTO requerimiento_kardex_detalle (" _
                                    & "idrequerimiento,codigo_producto," _
                                    & "cantidad,cantidad_atendida," _
                                    & "partida,idmaquinaria) " _
                                    & "VALUES ('" & Cont_aux & "',@codigo_producto" & Cont_det & "," _
                                    & "'" & bedet.Cantidad & "','0.0'," _
                                    & "" & IIf(bedet.Partida = "", "NULL", "@partida" & Cont_det) & "," _
                                    & "" & IIf(bedet.Idmaquinaria = Nothing, "NULL", "'" & bedet.Idmaquinaria & "'") & "); "
                                Next

                                ' All line inserts reach the server as one batch command. The loop
                                ' below walks BE.Detalles in the same order, so nro matches the
                                ' suffixes used in the text.
                                cmd2 = db.GetSqlStringCommand(Consulta_detalle)
                                Dim nro As Integer = 0
                                For Each bedet In BE.Detalles
                                    nro = nro + 1
                                    db.AddInParameter(cmd2, "@codigo_producto" & nro, DbType.String, If(bedet.Codigo_Producto, ""))
                                    ' @partida is added for every line, even for a line whose text
                                    ' used NULL instead.
                                    db.AddInParameter(cmd2, "@partida" & nro, DbType.String, If(bedet.Partida, ""))
                                Next
                                cmd2.CommandTimeout = 100000000
                                ' The total affected-row count of the batch must equal the number
                                ' of lines, so three lines must report 3. A mismatch rolls
                                ' everything back, header included.
                                If db.ExecuteNonQuery(cmd2, tr) = Cont_det Then
                                    ' The series counter is stored inside tr as Numero_Actual, and
                                    ' a zero result also leads to rollback. tr is committed, and
                                    ' the new id returned, only after all three checks pass.
                                    If (Documento_Serie_DAO.Actualiza_Numero_Actual(BE.Numero_Serie, BE.Codigo_Documento, Numero_Actual, tr, 0, "", 0) <> 0) Then
                                        tr.Commit()
                                        Return Cont_aux
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Reached whenever a check above fails; 0 tells the caller nothing was saved.
                    tr.Rollback()
                    Return 0
                Catch ex As Exception
                    ' Rolling back before rethrowing also releases the locks taken while reading
                    ' the next id.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads one header into a new Requerimiento_Kardex_BE, mapping each NULL column to 0, an empty
    ''' string, "N" or Nothing. NroItems comes from reposiciones_tipo for the header's
    ''' idtipo_reposicion, and is 0 when that type has no row or a NULL value. When no header
    ''' matches, the returned object has IdRequerimiento 0. Detalles is not filled here; Aprueba
    ''' fills it before passing the object to AgregarTransferenciaV2.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(IdRequerimiento As Integer) As Requerimiento_Kardex_BE
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strsql As String
        strsql = "SELECT idrequerimiento,codigo_documento,centro_costo,numero_serie,numero_documento,area_trabajo,fecha_requerimiento,tipo_persona,idpersona,fecha_entrega,obs,idalmacen," _
        & "codigo_estado,flag_aprobado,idauditoria,nombre_solicitante,flag_recepcionado,flag_rechazado,idproyecto , idproveedor, idTipo_transferencia," _
        & " idlocal_origen, idlocal_destino, idalmacen_origen, idalmacen_destino, idinterface, idtipo_reposicion, idpersona_cliente, " _
        & " (Select NRO_ITEMS = IsNull(NRO_ITEMS,0) From reposiciones_tipo with(nolock) Where IDTIPO = idtipo_reposicion) As NRO_ITEMS " _
        & " FROM requerimiento_kardex_cabecera with(nolock) WHERE idrequerimiento='" & IdRequerimiento & "'"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strsql)

        Dim be = New Requerimiento_Kardex_BE
        Try
            cmd.CommandTimeout = 100000000
            ' The query runs on its own connection without a transaction. with(nolock) lets it
            ' read header rows that an open transaction elsewhere has changed but not yet
            ' committed.
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    ' idrequerimiento identifies one header, so this loop normally runs once; if
                    ' several rows came back, the last one would win.
                    Do While dr.Read()
                        be.Idlocal_origen = IIf(IsDBNull(dr.Item("idlocal_origen")), 0, dr.Item("idlocal_origen"))
                        be.Idlocal_destino = IIf(IsDBNull(dr.Item("idlocal_destino")), 0, dr.Item("idlocal_destino"))
                        be.IdAlmacen_origen = IIf(IsDBNull(dr.Item("idalmacen_origen")), 0, dr.Item("idalmacen_origen"))
                        be.IdAlmacen_destino = IIf(IsDBNull(dr.Item("idalmacen_destino")), 0, dr.Item("idalmacen_destino"))
                        be.Idinterface = IIf(IsDBNull(dr.Item("idinterface")), 0, dr.Item("idinterface"))
                        be.Idtipo_reposicion = IIf(IsDBNull(dr.Item("idtipo_reposicion")), 0, dr.Item("idtipo_reposicion"))

                        be.IdRequerimiento = IIf(IsDBNull(dr.Item("idrequerimiento")), 0, dr.Item("idrequerimiento"))
                        be.Codigo_Documento = IIf(IsDBNull(dr.Item("codigo_documento")), "", dr.Item("codigo_documento"))
                        be.Centro_Costo = IIf(IsDBNull(dr.Item("centro_costo")), "", dr.Item("centro_costo"))
                        be.Numero_Serie = IIf(IsDBNull(dr.Item("numero_serie")), 0, dr.Item("numero_serie"))
                        be.Numero_Documento = IIf(IsDBNull(dr.Item("numero_documento")), 0, dr.Item("numero_documento"))
                        be.Area_Trabajo = IIf(IsDBNull(dr.Item("area_trabajo")), "", dr.Item("area_trabajo"))
                        ' IIf evaluates both of its arguments before choosing. A NULL date yields
                        ' Nothing, which becomes the default Date on the entity.
                        be.Fecha_Requerimiento = IIf(IsDBNull(dr.Item("fecha_requerimiento")), Nothing, dr.Item("fecha_requerimiento"))
                        be.Tipo_Persona = IIf(IsDBNull(dr.Item("tipo_persona")), 0, dr.Item("tipo_persona"))
                        be.IdPersona = IIf(IsDBNull(dr.Item("idpersona")), 0, dr.Item("idpersona"))
                        be.Fecha_Entrega = IIf(IsDBNull(dr.Item("fecha_entrega")), Nothing, dr.Item("fecha_entrega"))
                        be.Obs = IIf(IsDBNull(dr.Item("obs")), "", dr.Item("obs"))
                        be.IdAlmacen = IIf(IsDBNull(dr.Item("idalmacen")), 0, dr.Item("idalmacen"))
                        be.Codigo_Estado = IIf(IsDBNull(dr.Item("codigo_estado")), "", dr.Item("codigo_estado"))
                        be.Flag_Aprobado = IIf(IsDBNull(dr.Item("flag_aprobado")), "N", dr.Item("flag_aprobado"))
                        be.IdAuditoria = IIf(IsDBNull(dr.Item("idauditoria")), 0, dr.Item("idauditoria"))
                        be.Nombre_Solicitante = IIf(IsDBNull(dr.Item("nombre_solicitante")), "", dr.Item("nombre_solicitante"))
                        be.Flag_Recepcionado = IIf(IsDBNull(dr.Item("flag_recepcionado")), "N", dr.Item("flag_recepcionado"))
                        be.Flag_Rechazado = IIf(IsDBNull(dr.Item("flag_rechazado")), "N", dr.Item("flag_rechazado"))
                        be.IdProyecto = IIf(IsDBNull(dr.Item("idproyecto")), 0, dr.Item("idproyecto"))
                        be.IdProveedor = IIf(IsDBNull(dr.Item("idproveedor")), 0, dr.Item("idproveedor"))
                        be.IdTipo_Transferencia = IIf(IsDBNull(dr.Item("idTipo_transferencia")), 0, dr.Item("idTipo_transferencia"))

                        be.IdPersona_cliente = IIf(IsDBNull(dr.Item("idpersona_cliente")), 0, dr.Item("idpersona_cliente"))
                        ' NroItems is what AgregarTransferenciaV2 uses to split lines into
                        ' documents; 0 means no split.
                        be.NroItems = IIf(IsDBNull(dr.Item("NRO_ITEMS")), 0, dr.Item("NRO_ITEMS"))

                    Loop
                    Return be
                End If
            End Using

            ' No row found: the object keeps its defaults, and IdRequerimiento 0 marks it as
            ' missing.
            be.IdRequerimiento = 0
            Return be
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns the latest fecha_requerimiento among the company's headers. With no headers, or a
    ''' NULL latest value, it returns Nothing, which as a DateTime is DateTime.MinValue.
    ''' </summary>
    Public Shared Function Obtener_Fecha() As DateTime
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim strsql As String
        strsql = "SELECT TOP 1 fecha_requerimiento FROM requerimiento_kardex_cabecera " _
        & "WHERE idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' ORDER BY fecha_requerimiento DESC"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strsql)

        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read()
                        ' The first row read is returned at once. TOP 1 with descending order
                        ' makes it the most recent date.
                        Return IIf(IsDBNull(dr.Item("fecha_requerimiento")), Nothing, dr.Item("fecha_requerimiento"))
                    Loop
                End If
            End Using

            Return Nothing
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates a requirement with IsReqTela False; see the two-argument overload.
    ''' </summary>
    Public Shared Function Actualiza(BE As Requerimiento_Kardex_BE) As Boolean
        Return Actualiza(BE, False)
    End Function
    ''' <summary>
    ''' Rewrites a requirement in one transaction: audit movement 2, header UPDATE, deletion of
    ''' every existing line, then re-insertion of BE.Detalles as one batch. Returns True only when
    ''' the header update touched one row and the batch inserted one row per line; otherwise
    ''' everything rolls back and False is returned. The reinsert resets cantidad_atendida of every
    ''' line to 0.0. IsReqTela decides which group of optional columns is updated, and the other
    ''' group keeps its stored values.
    ''' </summary>
    Public Shared Function Actualiza(BE As Requerimiento_Kardex_BE, IsReqTela As Boolean) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim strsql As String
        Dim cmd2 As DbCommand
        Dim b As Integer = 0
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try


                    ' As in Nuevo, a missing audit record is created inside tr and its id is
                    ' written back into BE.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("REQUERIMIENTO_KARDEX_CABECERA", tr)
                    End If

                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Obs, tr) Then

                            ' Dates, persona, obs, audit id and transfer type are updated in both
                            ' modes. NULL rules match Nuevo: empty strings and default numbers
                            ' become NULL.
                            strsql = "UPDATE requerimiento_kardex_cabecera SET " _
                            & "fecha_requerimiento='" & MiFecha(BE.Fecha_Requerimiento) & "'," _
                            & "fecha_entrega='" & MiFecha(BE.Fecha_Entrega.Date) & "'," _
                            & "area_trabajo=" & IIf(BE.Area_Trabajo = "", "NULL", "@area_trabajo") & "," _
                            & "tipo_persona=" & IIf(BE.Tipo_Persona = Nothing, "NULL", "@tipo_persona") & "," _
                            & "idpersona=" & IIf(BE.IdPersona = Nothing, "NULL", "'" & BE.IdPersona & "'") & "," _
                            & "obs=@obs," _
                            & "idauditoria='" & BE.IdAuditoria & "', " _
                            & "IdTipo_Transferencia ='" & BE.IdTipo_Transferencia & "',"

                            ' The IsReqTela list ends with idinterface and a space, and the other
                            ' list ends with IdProveedor and a space. Either way no comma is left
                            ' before WHERE.
                            If (IsReqTela) Then
                                strsql = strsql _
                                & "idlocal_origen=" & IIf(BE.Idlocal_origen = Nothing, "NULL", "'" & BE.Idlocal_origen & "'") & "," _
                                & "idlocal_destino=" & IIf(BE.Idlocal_destino = Nothing, "NULL", "'" & BE.Idlocal_destino & "'") & "," _
                                & "idalmacen_origen=" & IIf(BE.IdAlmacen_origen = Nothing, "NULL", "'" & BE.IdAlmacen_origen & "'") & "," _
                                & "idalmacen_destino=" & IIf(BE.IdAlmacen_destino = Nothing, "NULL", "'" & BE.IdAlmacen_destino & "'") & "," _
                                & "idtipo_reposicion=" & IIf(BE.Idtipo_reposicion = Nothing, "NULL", "'" & BE.Idtipo_reposicion & "'") & "," _
                                & "IdPersona_cliente=" & IIf(BE.IdPersona_cliente = Nothing, "NULL", "'" & BE.IdPersona_cliente & "'") & "," _
                                & "idinterface=" & IIf(BE.Idinterface = Nothing, "NULL", "'" & BE.Idinterface & "'") & " "
                            Else
                                strsql = strsql _
                                & "nombre_solicitante=@nombre_solicitante," _
                                & "idalmacen=" & IIf(BE.IdAlmacen = Nothing, "NULL", "'" & BE.IdAlmacen & "'") & "," _
                                & "centro_costo=" & IIf(BE.Centro_Costo = "", "NULL", "@centro_costo") & "," _
                                & "idproyecto=" & IIf(BE.IdProyecto = Nothing, "NULL", "'" & BE.IdProyecto & "'") & "," _
                                & "IdProveedor='" & BE.IdProveedor & "' "
                            End If

                            ' If IdRequerimiento matches no header, the count check below fails
                            ' and the transaction is rolled back.
                            strsql &= "WHERE idrequerimiento='" & BE.IdRequerimiento & "'"

                            cmd = db.GetSqlStringCommand(strsql)
                            db.AddInParameter(cmd, "@area_trabajo", DbType.String, If(BE.Area_Trabajo, ""))
                            db.AddInParameter(cmd, "@obs", DbType.String, If(BE.Obs, ""))
                            db.AddInParameter(cmd, "@tipo_persona", DbType.String, Convert.ToString(BE.Tipo_Persona))
                            db.AddInParameter(cmd, "@nombre_solicitante", DbType.String, If(BE.Nombre_Solicitante, ""))
                            db.AddInParameter(cmd, "@centro_costo", DbType.String, If(BE.Centro_Costo, ""))
                            cmd.CommandTimeout = 100000000
                            ' Only a single updated header row allows the lines to be replaced.
                            If db.ExecuteNonQuery(cmd, tr) = 1 Then

                                Dim str As String

                                ' All existing lines are deleted without checking how many there
                                ' were. A requirement that had no lines passes this step.
                                str = "DELETE FROM requerimiento_kardex_detalle WHERE idrequerimiento='" & BE.IdRequerimiento & "';"
                                cmd2 = db.GetSqlStringCommand(str)
                                cmd2.CommandTimeout = 100000000
                                db.ExecuteNonQuery(cmd2, tr)
                                str = ""
                                cmd2.Dispose()

                                'DETALLE
                                For Each bedet In BE.Detalles
                                    ' b numbers the parameters and ends as the number of INSERT
                                    ' statements. That number must match the affected-row count
                                    ' below.
                                    b = b + 1
                                    str = str & "INSERT INTO requerimiento_kardex_detalle (" _
                                    & "idrequerimiento,codigo_producto," _
                                    & "cantidad,cantidad_atendida," _
                                    & "partida,idmaquinaria) " _
                                    & "VALUES ('" & BE.IdRequerimiento & "',@codigo_producto" & b & "," _
                                    & "'" & bedet.Cantidad & "','0.0'," _
                                    & "" & IIf(bedet.Partida = "", "NULL", "@partida" & b) & "," _
                                    & "" & IIf(bedet.Idmaquinaria = Nothing, "NULL", "'" & bedet.Idmaquinaria & "'") & "); "
                                Next

                                cmd2 = db.GetSqlStringCommand(str)
                                Dim nro As Integer = 0
                                For Each bedet In BE.Detalles
                                    nro = nro + 1
                                    db.AddInParameter(cmd2, "@codigo_producto" & nro, DbType.String, If(bedet.Codigo_Producto, ""))
                                    db.AddInParameter(cmd2, "@partida" & nro, DbType.String, If(bedet.Partida, ""))
                                Next
                                cmd2.CommandTimeout = 100000000
                                ' Committing here makes the audit movement, header update, delete
                                ' and inserts visible together.
                                If db.ExecuteNonQuery(cmd2, tr) = b Then
                                    tr.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sets a requirement's approval fields and, when IsReqTela is set, creates its reposition
    ''' documents. Two connections are used: cn with tr carries the audit movement and header
    ''' update, and trx with trx2 carries the documents through AgregarTransferenciaV2. trx2 is
    ''' committed before tr. A False from AgregarTransferenciaV2 rolls back both. Returns False
    ''' without changes when the audit step fails or the header update does not touch exactly one
    ''' row.
    ''' </summary>
    Public Shared Function Aprueba(IdRequerimiento As Integer _
                                   , IdAuditoria As Integer _
                                   , Obs_Aprobado As String _
                                   , IsReqTela As Boolean) As Boolean
        Dim trx2 As DbTransaction = Nothing
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbx As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim strsql As String = ""
        ' trx is opened inside the Using block but disposed in Finally, so the second connection
        ' is closed on every exit path.
        Dim trx As DbConnection = dbx.CreateConnection
        Try
            Using cn As DbConnection = db.CreateConnection
                Dim tr As DbTransaction
                Dim order As DbCommand
                cn.Open()
                trx.Open()
                tr = cn.BeginTransaction

                Try

                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("REQUERIMIENTO_KARDEX_CABECERA", tr)
                    End If

                    If IdAuditoria > 0 Then
                        ' Movement 7 is written with Obs_Aprobado as its text before the header is
                        ' changed.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 7, Obs_Aprobado, tr) Then
                            ' Sets codigo_estado "25", flag_aprobado "S", obs_aprobado and the
                            ' audit id on one header.
                            strsql = "UPDATE requerimiento_kardex_cabecera SET idauditoria='" & IdAuditoria & "'" _
                            & ",codigo_estado='25',flag_aprobado='S',obs_aprobado=@obs_aprobado" _
                            & " WHERE idrequerimiento='" & IdRequerimiento & "' "

                            order = db.GetSqlStringCommand(strsql)
                            db.AddInParameter(order, "@obs_aprobado", DbType.String, If(Obs_Aprobado, ""))
                            order.CommandTimeout = 100000000
                            order.Dispose()
                            ' The update must affect exactly one row for the method to continue.
                            If db.ExecuteNonQuery(order, tr) = 1 Then

                                If (IsReqTela) Then

                                    Dim lstDetalle As New List(Of Requerimiento_Kardex_BE.DetalleBE)
                                    Dim detalle As Requerimiento_Kardex_BE.DetalleBE
                                    Dim cmd As DbCommand
                                    ' The next Secuencia is the highest value in
                                    ' reposiciones_cabecera plus one: 7 gives 8, and an empty
                                    ' table gives 1. It runs on db without tr, and every document
                                    ' created below shares this value.
                                    Dim str3 As String = "select isnull(max(Secuencia),0)+1 from reposiciones_cabecera  "
                                    cmd = db.GetSqlStringCommand(str3)
                                    cmd.CommandTimeout = 100000000
                                    Dim SEQ As Integer = db.ExecuteScalar(cmd)
                                    cmd.Dispose()
                                    ' Header and lines are read back through separate calls on
                                    ' their own connections. Their with(nolock) hints let them
                                    ' read the header row tr has just updated without waiting for
                                    ' tr to finish.
                                    Dim be As Requerimiento_Kardex_BE = Obtener_Cabecera(IdRequerimiento)
                                    Dim dtdetalle As DataTable = Listar_Todos_Detalles(IdRequerimiento)

                                    For Each dr As DataRow In dtdetalle.Rows
                                        detalle = New Requerimiento_Kardex_BE.DetalleBE
                                        detalle.Codigo_Producto = dr.Item("codigo_producto")
                                        ' Cantidad passes through Format with "n4", a four-decimal
                                        ' number, so 12.5 becomes 12.5000.
                                        detalle.Cantidad = Format(dr.Item("cantidad"), "n4")
                                        ' Listar_Todos_Detalles already maps a NULL partida to an
                                        ' empty string, so this mainly trims surrounding blanks.
                                        If dr.Item("partida") IsNot DBNull.Value Then
                                            detalle.Partida = Trim(dr.Item("partida"))
                                        End If
                                        ' Idmaquinaria of a NULL row becomes 0, matching the
                                        ' NULL-at-default rule that Nuevo applies when writing it
                                        ' back.
                                        detalle.Idmaquinaria = IIf(IsDBNull(dr.Item("idmaquinaria")), 0, dr.Item("idmaquinaria"))
                                        lstDetalle.Add(detalle)
                                    Next
                                    be.Detalles = lstDetalle
                                    ' trx2 starts only after header and lines have been read and
                                    ' the list is built, so the second connection's transaction
                                    ' covers only document creation.
                                    trx2 = trx.BeginTransaction
                                    ' AgregarTransferenciaV2 returns False only when it caught an
                                    ' exception, and then both transactions are rolled back.
                                    If Not AgregarTransferenciaV2(be, be.Detalles, trx2, SEQ) Then
                                        trx2.Rollback()
                                        tr.Rollback()
                                        Return False
                                    End If
                                    trx2.Commit()
                                End If
                                ' Reached once the header update succeeded, with or without
                                ' IsReqTela.
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' On these failure paths no document transaction was started, so trx2 is
                    ' Nothing and only tr is rolled back.
                    If trx2 IsNot Nothing Then trx2.Rollback()
                    tr.Rollback()
                    Return False


                Catch ex As Exception
                    If trx2 IsNot Nothing Then trx2.Rollback()
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            trx.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Records reception against a requirement in one transaction. Writes audit movement 13 with
    ''' Obs_Recepcionado, then sets codigo_estado "06", flag_recepcionado "S" and obs_recepcionado
    ''' on the header. Returns True only when exactly one header row changed; otherwise it rolls
    ''' back and returns False. Extorna sets these two fields back.
    ''' </summary>
    Public Shared Function Recepciona(IdRequerimiento As Integer, IdAuditoria As Integer, Obs_Recepcionado As String) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim strsql As String
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try


                    ' As in every state method here, a zero IdAuditoria gets a new audit record
                    ' created within tr. The new id lives only in the local parameter and is not
                    ' returned to the caller.
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("REQUERIMIENTO_KARDEX_CABECERA", tr)
                    End If

                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 13, Obs_Recepcionado, tr) Then
                            strsql = "UPDATE requerimiento_kardex_cabecera SET idauditoria='" & IdAuditoria & "'" _
                            & ",codigo_estado='06',flag_recepcionado='S',obs_recepcionado=@obs_recepcionado" _
                            & " WHERE idrequerimiento='" & IdRequerimiento & "'"

                            cmd = db.GetSqlStringCommand(strsql)
                            db.AddInParameter(cmd, "@obs_recepcionado", DbType.String, If(Obs_Recepcionado, ""))
                            cmd.CommandTimeout = 100000000
                            ' A count other than one, for example an unknown IdRequerimiento,
                            ' leaves the method through the rollback below.
                            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Writes audit movement 9 with Obs_Rechazado, then sets codigo_estado "26", flag_rechazado "S"
    ''' and obs_rechazado, in one transaction. The observation comes before IdAuditoria in this
    ''' signature, unlike Recepciona. ReEnvia clears the flag and the note again.
    ''' </summary>
    Public Shared Function Rechaza(IdRequerimiento As Integer, Obs_Rechazado As String, IdAuditoria As Integer) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim strsql As String = ""
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try

                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("REQUERIMIENTO_KARDEX_CABECERA", tr)
                    End If

                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 9, Obs_Rechazado, tr) Then
                            strsql = "UPDATE requerimiento_kardex_cabecera SET idauditoria='" & IdAuditoria & "'" _
                            & ",codigo_estado='26',flag_rechazado='S',obs_rechazado=@obs_rechazado" _
                            & " WHERE idrequerimiento='" & IdRequerimiento & "'"

                            cmd = db.GetSqlStringCommand(strsql)
                            db.AddInParameter(cmd, "@obs_rechazado", DbType.String, If(Obs_Rechazado, ""))
                            cmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Writes audit movement 5 with a fixed text, then sets codigo_estado "05" on the header. Flags
    ''' and observations stay as they were. Returns True only when exactly one row changed.
    ''' </summary>
    Public Shared Function Anula(IdRequerimiento As Integer, IdAuditoria As Integer) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim strsql As String = ""
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try

                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("REQUERIMIENTO_KARDEX_CABECERA", tr)
                    End If

                    If IdAuditoria > 0 Then
                        ' The audit text is a fixed string; no observation from the caller is
                        ' taken.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "ANULACION DE UN REQUERIMIENT0", tr) Then
                            strsql = "UPDATE requerimiento_kardex_cabecera SET idauditoria='" & IdAuditoria & "'," _
                            & "codigo_estado='05' WHERE idrequerimiento='" & IdRequerimiento & "'"

                            cmd = db.GetSqlStringCommand(strsql)
                            cmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes audit movement 11 with a fixed text, then sets codigo_estado back to "25",
    ''' flag_recepcionado to "N" and empties obs_recepcionado. These are the reception fields
    ''' Recepciona set, and "25" is the same status Aprueba writes.
    ''' </summary>
    Public Shared Function Extorna(IdRequerimiento As Integer, IdAuditoria As Integer) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim strsql As String
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try

                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("REQUERIMIENTO_KARDEX_CABECERA", tr)
                    End If

                    If IdAuditoria > 0 Then
                        ' Movement 11 is also the code Des_Atiende writes when it reduces served
                        ' quantities.
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 11, "EXTORNACION DE UN REQUERIMIENT0 RECEPCIONADO", tr) Then
                            strsql = "UPDATE requerimiento_kardex_cabecera SET idauditoria='" & IdAuditoria & "'," _
                            & "codigo_estado='25',flag_recepcionado='N',obs_recepcionado='' WHERE idrequerimiento='" & IdRequerimiento & "'"

                            cmd = db.GetSqlStringCommand(strsql)
                            cmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes audit movement 12 with Obs_ReEnviado, then sets codigo_estado "25", obs_reenviado,
    ''' flag_rechazado "N" and an empty obs_rechazado. This undoes the fields Rechaza set and
    ''' returns the header to the status Aprueba writes.
    ''' </summary>
    Public Shared Function ReEnvia(IdRequerimiento As Integer, IdAuditoria As Integer, Obs_ReEnviado As String) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim strsql As String = ""
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try

                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("REQUERIMIENTO_KARDEX_CABECERA", tr)
                    End If

                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 12, Obs_ReEnviado, tr) Then
                            strsql = "UPDATE requerimiento_kardex_cabecera SET idauditoria='" & IdAuditoria & "'" _
                            & ",codigo_estado='25',obs_reenviado=@obs_reenviado,flag_rechazado='N',obs_rechazado='' WHERE idrequerimiento='" & IdRequerimiento & "'"

                            cmd = db.GetSqlStringCommand(strsql)
                            db.AddInParameter(cmd, "@obs_reenviado", DbType.String, If(Obs_ReEnviado, ""))
                            cmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds served quantities to a requirement's lines and recalculates its status, inside the
    ''' caller's transaction. It never commits or rolls back, so the caller must roll back on False.
    ''' BE being Nothing, or having no lines, returns True without writing. Each line's
    ''' Cantidad_Atendida is added to the stored value of the row matching idrequerimiento and
    ''' codigo_producto.
    ''' </summary>
    Public Shared Function Atiende(Obs As String, BE As Requerimiento_Kardex_BE, transaction As System.Data.Common.DbTransaction) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim cmd2 As DbCommand
        Dim b As Integer = 0
        Dim str As String
        Try
            If Not IsNothing(BE) Then
                str = ""

                ' b counts the lines and ends as the number of UPDATE statements in the batch.
                For Each bedet In BE.Detalles
                    b = b + 1
                    ' The increment is quoted into the text, and SQL Server converts it for the
                    ' addition. Lines are matched by product code only, through @codigo_producto1
                    ' onward.
                    str = str & "UPDATE requerimiento_kardex_detalle SET " _
                    & "cantidad_atendida=cantidad_atendida+'" & bedet.Cantidad_Atendida & "' WHERE " _
                    & "idrequerimiento='" & BE.IdRequerimiento & "' AND codigo_producto=@codigo_producto" & b & "; "
                Next
                ' An empty BE.Detalles leaves str empty, so nothing is applied and no audit
                ' movement is written.
                If str = "" Then
                    Return True
                End If
                If BE.IdAuditoria = 0 Then
                    BE.IdAuditoria = Auditoria_DAO.Nuevo("REQUERIMIENTO_KARDEX_CABECERA", transaction)
                End If

                If BE.IdAuditoria > 0 Then
                    ' Obs is appended to the fixed text after its trailing space, as movement 14
                    ' in the caller's transaction.
                    If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 14, "ATENCION DEL REQUERIMIENTO EN EL PARTE DE SALIDA Nº " & Obs, transaction) Then
                        cmd2 = db.GetSqlStringCommand(str)
                        Dim nro As Integer = 0
                        For Each bedet In BE.Detalles
                            nro = nro + 1
                            db.AddInParameter(cmd2, "@codigo_producto" & nro, DbType.String, If(bedet.Codigo_Producto, ""))
                        Next
                        cmd2.CommandTimeout = 100000000
                        ' The batch must report one affected row per line. A product code missing
                        ' from the requirement, or present twice, changes the count. The method
                        ' then returns False, leaving the partial updates in the caller's
                        ' transaction.
                        If db.ExecuteNonQuery(cmd2, transaction) = b Then
                            Dim strsql As String = ""
                            ' Status is recomputed from all of the requirement's lines. A served
                            ' total at or above the requested total gives "10", a served total of
                            ' 0 gives "06", and anything between gives "37". For lines requesting
                            ' 10 and 5: 15 served gives "10", 6 served gives "37", and 0 served
                            ' gives "06".
                            strsql = "update requerimiento_kardex_cabecera  " _
                            & "set idauditoria=" & BE.IdAuditoria _
                            & ",codigo_estado=" _
                            & "(select (case when isnull(sum(cantidad_atendida),0)>=isnull(sum(cantidad),0) " _
                            & "then '10' else (case when isnull(sum(cantidad_atendida),0)=0 then '06' else '37' end) end) from requerimiento_kardex_detalle where idrequerimiento=" & BE.IdRequerimiento & ") " _
                            & "where idrequerimiento=" & BE.IdRequerimiento
                            cmd = db.GetSqlStringCommand(strsql)
                            cmd.CommandTimeout = 100000000
                            ' True follows regardless of how many rows this status update
                            ' affected; only the line count above decides.
                            db.ExecuteNonQuery(cmd, transaction)
                            Return True
                        End If
                    End If
                End If
            Else
                Return True
            End If
            ' Reached when an audit step fails or the line count does not match.
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Subtracts previously served quantities from one requirement's lines inside the caller's
    ''' transaction, and sets the header to codigo_estado "06". TB_Kardex must hold columns
    ''' idrequerimiento, codigo_producto and cantidad_atendida_requerimiento. No rows with a
    ''' positive requirement id, or no matching products, returns True without writing. Like
    ''' Atiende, it never commits or rolls back.
    ''' </summary>
    Public Shared Function Des_Atiende(TB_Kardex As DataTable, Obs As String, transaction As System.Data.Common.DbTransaction) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim strsql As String
        Dim Cont_det As Integer
        Dim TB_detalle As New DataTable
        Dim cmd2 As DbCommand
        Dim idauditoria As Integer
        Dim codigos As New List(Of String)
        Try
            strsql = ""
            Cont_det = 0
            idauditoria = 0
            ' Rows with idrequerimiento 0 or less are ignored. Only the first positive id found is
            ' processed: with rows for requirements 12 and 15, the rows of whichever comes first
            ' are used and the others are skipped.
            Dim TB_aux() As DataRow = TB_Kardex.Select("idrequerimiento>0")
            If TB_aux.Length > 0 Then
                TB_detalle = Listar_Todos_Detalles(TB_aux(0).Item("idrequerimiento"))
                Dim ROW() As DataRow
                ROW = TB_Kardex.Select("idrequerimiento='" & TB_aux(0).Item("idrequerimiento") & "'")

                For Each DR As DataRow In ROW
                    ' A product of TB_Kardex that is absent from the requirement's lines is
                    ' skipped. Its quantity is never subtracted and it does not count toward
                    ' Cont_det.
                    Dim DR_kardex() As DataRow = TB_detalle.Select("codigo_producto='" & DR.Item("codigo_producto") & "'")
                    If DR_kardex.Length > 0 Then
                        Cont_det = Cont_det + 1
                        strsql = strsql & "UPDATE requerimiento_kardex_detalle SET " _
                            & "cantidad_atendida=cantidad_atendida-'" & DR.Item("cantidad_atendida_requerimiento") & "' " _
                            & "WHERE idrequerimiento='" & TB_aux(0).Item("idrequerimiento") & "' AND " _
                            & "codigo_producto=@codigo_producto" & Cont_det & "; "
                        ' codigos keeps the product codes in the same order as the numbered
                        ' parameters, so the later loop binds @codigo_producto1 onward correctly.
                        codigos.Add(DR.Item("codigo_producto").ToString())
                        ' The audit id comes from the idauditoria column of Listar_Todos_Detalles,
                        ' which is the header's. Each matched row overwrites it with that same
                        ' value.
                        idauditoria = DR_kardex(0).Item("idauditoria")
                    End If
                Next

                If strsql = "" Then
                    Return True
                End If
                ' A header with no audit record gets a new one, created in the caller's
                ' transaction.
                If idauditoria = 0 Then
                    idauditoria = Auditoria_DAO.Nuevo("REQUERIMIENTO_KARDEX_CABECERA", transaction)
                End If

                If idauditoria > 0 Then
                    ' Obs is appended directly after the fixed text with no space between them.
                    If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 11, "EXTORNACION DE REQUERIMIENTO" & Obs, transaction) Then
                        ' The header becomes "06" before the line quantities are reduced, whatever
                        ' served totals remain. No recalculation like Atiende's is made.
                        Dim strsql2 As String = "UPDATE requerimiento_kardex_cabecera SET idauditoria='" & idauditoria & "'," _
                        & "codigo_estado='06' " _
                        & "WHERE idrequerimiento='" & TB_aux(0).Item("idrequerimiento") & "'"
                        cmd = db.GetSqlStringCommand(strsql2)
                        cmd.CommandTimeout = 100000000
                        If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                            cmd2 = db.GetSqlStringCommand(strsql)
                            For i As Integer = 0 To codigos.Count - 1
                                db.AddInParameter(cmd2, "@codigo_producto" & (i + 1), DbType.String, codigos(i))
                            Next
                            cmd2.CommandTimeout = 100000000
                            ' One affected row per subtracted product is required for True.
                            ' Otherwise False is returned, with the header change already made in
                            ' the caller's transaction.
                            If db.ExecuteNonQuery(cmd2, transaction) = Cont_det Then
                                Return True
                            End If
                        End If
                    End If
                End If
            Else
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Writes audit movement 37 with a fixed text and sets codigo_estado "37", in its own
    ''' transaction. Returns True only when exactly one header row changed. "37" is also the status
    ''' Atiende assigns when a requirement is partly served.
    ''' </summary>
    Public Shared Function Retornar(IdRequerimiento As Integer, IdAuditoria As Integer) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim strsql As String = ""
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try

                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("REQUERIMIENTO_KARDEX_CABECERA", tr)
                    End If

                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 37, "RETORNO DE UN REQUERIMIENT0", tr) Then
                            strsql = "UPDATE requerimiento_kardex_cabecera SET idauditoria='" & IdAuditoria & "'," _
                            & "codigo_estado='37' WHERE idrequerimiento='" & IdRequerimiento & "'"

                            cmd = db.GetSqlStringCommand(strsql)
                            cmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes audit movement 26 with a fixed text and sets codigo_estado "15", in its own
    ''' transaction. It rolls back and returns False unless exactly one header row changed.
    ''' </summary>
    Public Shared Function Cerrar(IdRequerimiento As Integer, IdAuditoria As Integer) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim strsql As String = ""
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction
                Try

                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("REQUERIMIENTO_KARDEX_CABECERA", tr)
                    End If

                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 26, "CIERRO DE UN REQUERIMIENT0", tr) Then
                            strsql = "UPDATE requerimiento_kardex_cabecera SET idauditoria='" & IdAuditoria & "'," _
                            & "codigo_estado='15' WHERE idrequerimiento='" & IdRequerimiento & "'"

                            cmd = db.GetSqlStringCommand(strsql)
                            cmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Creates one single-line reposition document per entry of BE.Detalles through
    ''' AgregarTransferencia, all stamped with the same Secuencia. An audit record on
    ''' REPOSICIONES_CABECERA and movement 7 are written on tr first. Each line gets its own trx2 on
    ''' the second connection trx, committed right after its document. A failure on a later line
    ''' therefore leaves earlier documents committed, while tr and the current trx2 are rolled back
    ''' and False is returned.
    ''' </summary>
    Public Shared Function GenerarTransferenciasCD(BE As Requerimiento_Kardex_BE _
                                   , BEdet As Requerimiento_Kardex_BE.DetalleBE) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim dbx As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim strsql As String = ""
        Dim trx As DbConnection = dbx.CreateConnection
        Dim trx2 As DbTransaction = Nothing
        Try
            Using cn As DbConnection = db.CreateConnection
                Dim tr As DbTransaction
                Dim cmd As DbCommand
                Dim IdAuditoria As Integer
                cn.Open()
                trx.Open()
                tr = cn.BeginTransaction

                Try

                    ' IdAuditoria is a local declared above with no value, so it is 0 here and a
                    ' new audit record is always created.
                    If IdAuditoria = 0 Then
                        IdAuditoria = Auditoria_DAO.Nuevo("REPOSICIONES_CABECERA", tr)
                    End If

                    If IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 7, "GENERAR TRANSFERENCIAS CD", tr) Then

                            Dim codigoTransferencia As Integer

                            ' The Secuencia rule is the same as in Aprueba: the highest value plus
                            ' one, or 1 on an empty table, read outside tr.
                            Dim str3 As String = "select isnull(max(Secuencia),0)+1 from reposiciones_cabecera  "
                            cmd = db.GetSqlStringCommand(str3)
                            cmd.CommandTimeout = 100000000
                            codigoTransferencia = db.ExecuteScalar(cmd)
                            cmd.Dispose()
                            For Each BEdet In BE.Detalles
                                ' A new transaction is begun on trx for each line, after the
                                ' previous one was committed.
                                trx2 = trx.BeginTransaction
                                If Not AgregarTransferencia(BE, BEdet, trx2, codigoTransferencia) Then
                                    ' A transaction's Connection becomes Nothing once it has been
                                    ' committed or rolled back, so this rolls back only a trx2
                                    ' that is still open.
                                    If trx2.Connection IsNot Nothing Then trx2.Rollback()
                                    tr.Rollback()
                                    Return False
                                End If
                                trx2.Commit()
                            Next
                            ' tr holds only the audit record and movement, and it is committed
                            ' after every document transaction.
                            tr.Commit()
                            Return True
                        End If
                    End If
                    If trx2 IsNot Nothing Then trx2.Rollback()
                    tr.Rollback()
                    Return False

                Catch ex As Exception
                    If trx2 IsNot Nothing Then trx2.Rollback()
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' Disposing trx closes the second connection on every exit path, including a failure
            ' before tr was begun.
            trx.Dispose()
        End Try
    End Function
End Class
