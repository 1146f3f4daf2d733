' Reads and writes comodato documents, which are a header row in inventarios_comodato_cabecera
' plus item rows in inventarios_comodato_detalle. Most queries filter or stamp rows with the
' idempresa app setting. The list and print functions build SELECT text, run it through an
' Enterprise Library SqlDatabase and return the first table of the DataSet. nuevo, actualizar and
' anular each open one connection and transaction and log an audit movement through Auditoria_DAO
' first. They then write the header and, for nuevo and actualizar, one batched item command,
' committing only when every row-count check passes and rolling back otherwise. Every function
' rethrows failures as a plain System.Exception carrying only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data

''' <summary>
''' Holds only Shared functions, each building its own SqlDatabase from General.Conexion(), so no
''' state is kept between calls.
''' </summary>
Public Class Comodato_DAO


  ''' <summary>
  ''' Returns headers whose fecha_emision falls between desde and hasta, inclusive at both ends as
  ''' BETWEEN is, with person, seller and state names joined in. The left joins keep headers whose
  ''' references have no match and show NULL names for them.
  ''' </summary>
  Public Shared Function listaCabecerasPorFecha(ByVal desde As DateTime, ByVal hasta As DateTime) As DataTable
    ' The documento column gets the prefix 'NP ' when codigo_documento is '033' and 'NE ' for any
    ' other code. That prefix is followed by serie and numero_documento passed through
    ' dbo.formatnum with the masks '000' and '000000'. Both dates are inlined as text produced by
    ' MiFecha.
    Dim cadena As String = "select (case when codigo_documento='033' then 'NP ' else 'NE ' end)+dbo.formatnum(serie,'000')+'-'+dbo.formatNum(numero_documento,'000000') as documento," _
                            & "idcomodato,a.idpersona,d.persona,a.idvendedor ,b.vendedor,a.fecha_emision,flag_cerrado,a.idauditoria," _
                            & "a.codigo_estado,c.estado from inventarios_comodato_cabecera a with (nolock) left join m_personas d with (nolock) on" _
                            & " a.idpersona=d.idpersona left join clientes_vendedores b with (nolock) on a.idvendedor = b.idvendedor " _
                            & "left join m_estados c with (nolock) on a.codigo_estado = c.codigo_estado" _
                            & " WHERE fecha_emision between '" & MiFecha(desde) & "' and '" & MiFecha(hasta) & "' and   a.idempresa=" & ConfigurationManager.AppSettings("idempresa")
    Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
    Dim cmd As DbCommand = db.GetSqlStringCommand(cadena)
    Try
      ' CommandTimeout is in seconds, so this value sets no practical limit; the same value is
      ' repeated on every command in the class.
      cmd.CommandTimeout = 100000000
      Return db.ExecuteDataSet(cmd).Tables(0)
    Catch ex As System.Exception
      ' Only the message is carried over; the new exception keeps neither the original exception
      ' type nor its stack trace.
      Throw New System.Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Lists the headers tied to one distribution order, leaving out rows with codigo_estado '05',
  ''' the value anular writes. documento uses the abbreviation from the documentos table, and a
  ''' missing documentos row leaves f.abreviado NULL, which makes the + concatenation NULL under
  ''' default SQL Server settings.
  ''' </summary>
  Public Shared Function liquidacionComodato(ByVal idOrdenDistribucion As Integer) As DataTable
    Dim Cadena As String = "select idcomodato, idcomodato as iddocumento,serie, ( f.abreviado +' ' +dbo.formatNum(serie,'000')+'-'+dbo.formatNum(numero_documento,'000000')) as documento,numero_documento,a.idpersona,d.persona," _
                            & "a.idvendedor ,b.vendedor,a.fecha_emision,flag_cerrado,a.idauditoria,a.codigo_estado,c.estado from inventarios_comodato_cabecera a with (nolock) left join m_personas d with" _
                            & " (nolock) on a.idpersona=d.idpersona left join clientes_vendedores b with (nolock) on a.idvendedor = b.idvendedor left join m_estados" _
                            & " c with (nolock) on a.codigo_estado = c.codigo_estado left join documentos f with (nolock) on a.codigo_documento = f.codigo_documento " _
                            & " WHERE a.codigo_estado<>'05' " _
                            & " and  iddistribucion=" & idOrdenDistribucion _
                            & " and a.idempresa=" & ConfigurationManager.AppSettings("idempresa")
    Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
    Dim cmd As DbCommand = db.GetSqlStringCommand(Cadena)
    Try
      cmd.CommandTimeout = 100000000
      Return db.ExecuteDataSet(cmd).Tables(0)
    Catch ex As System.Exception
      Throw New System.Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Loads one header by id into a Comodato_BE, replacing each NULL column with 0, an empty string
  ''' or Nothing. When no row matches, the new, unfilled Comodato_BE is returned rather than
  ''' Nothing.
  ''' </summary>
  Public Shared Function traerCabeceraPorID(ByVal idcomodato As Integer) As Comodato_BE
    ' The zero-padded documento column selected here is never copied into the entity; flag_cerrado
    ' and codigo_estado are also selected but not read below.
    Dim Cadena As String = "select dbo.formatNum(idcomodato,'000000') documento,codigo_documento,serie,numero_documento, idcomodato,idpersona,idvendedor," _
                          & " fecha_emision,flag_cerrado,idauditoria,codigo_estado,observaciones,referencia,iddistribucion from inventarios_comodato_cabecera where idcomodato=" & idcomodato
    Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
    Dim cmd As DbCommand = db.GetSqlStringCommand(Cadena)
    Dim dr As DbDataReader
    Dim BE As New Comodato_BE
    Try
      cmd.CommandTimeout = 100000000
      dr = db.ExecuteReader(cmd)
      Using dr
        If dr.HasRows = True Then
          ' The filter is on idcomodato alone; if several rows came back, the last one read would
          ' set the fields.
          While dr.Read()
            ' IIf evaluates both branches before choosing, so each column is read even when it is
            ' NULL; the Object result is converted on assignment to each property's type.
            BE.Idcomodato = IIf(IsDBNull(dr("idcomodato")), 0, dr("idcomodato"))
            BE.Fecha_emision = IIf(IsDBNull(dr("fecha_emision")), 0, dr("fecha_emision"))
            BE.Numero_documento = IIf(IsDBNull(dr("numero_documento")), 0, dr("numero_documento"))
            BE.Serie = IIf(IsDBNull(dr("serie")), 0, dr("serie"))
            BE.Idvendedor = IIf(IsDBNull(dr("idvendedor")), Nothing, dr("idvendedor"))
            BE.Idpersona = IIf(IsDBNull(dr("idpersona")), Nothing, dr("idpersona"))

            BE.Observacion = IIf(IsDBNull(dr("observaciones")), "", dr("observaciones"))
            BE.Referencia = IIf(IsDBNull(dr("referencia")), "", dr("referencia"))
            BE.IdOrdenDistribucion = IIf(IsDBNull(dr("iddistribucion")), 0, dr("iddistribucion"))
            BE.Idauditoria = IIf(IsDBNull(dr("idauditoria")), "", dr("idauditoria"))
            BE.Codigo_documento = IIf(IsDBNull(dr("codigo_documento")), 0, dr("codigo_documento"))

          End While
          Return BE
        End If
      End Using
      Return BE
    Catch ex As System.Exception
      Throw New System.Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Inserts a new comodato and its items in one transaction and returns the new idcomodato, or 0
  ''' when a check fails. With no As clause the return type is Object, so callers receive a boxed
  ''' Integer.
  ''' </summary>
  Public Shared Function nuevo(ByVal BE As Comodato_BE)
    Dim DB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
    Dim cmd As DbCommand
    Dim nCorrelativo As Integer = 0
    Dim nFilasAfectadas As Integer = 0
    Dim Cadena As String = ""
    Try
      Using cn As DbConnection = DB.CreateConnection
        cn.Open()
        Dim Tx As DbTransaction = cn.BeginTransaction
        Try
          ' When Idauditoria is 0, a new audit record is created inside this transaction and
          ' stored back on BE; a result of 0 or less skips straight to the rollback below.
          If BE.Idauditoria = 0 Then BE.Idauditoria = Auditoria_DAO.Nuevo("INVENTARIOS_COMODATO_CABECERA", Tx)
          If BE.Idauditoria > 0 Then
            ' Logs movement code 1 with the observation text; an Integer tested as a Boolean is
            ' True for any non-zero value, so only a 0 id stops the insert.
            Dim idDetalle As Integer = Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 1, BE.Observacion, Tx)
            If idDetalle Then
              'ASIGNAR CORRELATIVO
              Cadena = "SELECT TOP 1 idcomodato FROM inventarios_comodato_cabecera WITH (UPDLOCK, HOLDLOCK) ORDER BY idcomodato DESC"
              cmd = DB.GetSqlStringCommand(Cadena)
              cmd.CommandTimeout = 100000000
              Using dr As DbDataReader = DB.ExecuteReader(cmd, Tx)
                If dr.HasRows = True Then
                  While dr.Read()
                    ' The next id is the current maximum plus one, e.g. a maximum of 100245 gives
                    ' 100246.
                    nCorrelativo = dr("idcomodato") + 1
                  End While
                Else
                  ' An empty table starts numbering at 100000.
                  nCorrelativo = 100000
                End If
                dr.Close()
              End Using
              cmd.Dispose()
              '=========================================================================
              '       CABECERA
              '=========================================================================
              Cadena = ""
              ' The new header always starts with codigo_estado '09' and flag_cerrado 'N'. Numbers
              ' and the date are concatenated into the SQL text, while the three string fields go
              ' through parameters. A zero IdOrdenDistribucion or Idtransaccion is written as
              ' NULL, e.g. 0 gives NULL and 57 gives 57.
              Cadena = "insert into inventarios_comodato_cabecera (idcomodato,serie,numero_documento,codigo_documento,idpersona,idvendedor,fecha_emision,observaciones,idempresa,idauditoria,codigo_estado,flag_cerrado,referencia,iddistribucion,idtransaccion) " _
                 & "values(" & nCorrelativo & "," _
                 & BE.Serie & "," _
                 & BE.Numero_documento & ",@codigo_documento," _
                 & BE.Idpersona & ",'" _
                 & BE.Idvendedor & "','" _
                 & MiFecha(BE.Fecha_emision) & "',@observaciones," _
                 & ConfigurationManager.AppSettings("idempresa") & "," _
                 & BE.Idauditoria & "," _
                 & "'09'," _
                 & "'N',@referencia," _
                 & IIf(BE.IdOrdenDistribucion = 0, "NULL", BE.IdOrdenDistribucion) & "," _
                 & IIf(BE.Idtransaccion = 0, "NULL", BE.Idtransaccion) & ") "

              cmd = DB.GetSqlStringCommand(Cadena)
              ' If(x, "") turns a Nothing string into an empty one, so these three parameters do
              ' not carry a null value.
              DB.AddInParameter(cmd, "@codigo_documento", DbType.String, If(BE.Codigo_documento, ""))
              DB.AddInParameter(cmd, "@observaciones", DbType.String, If(BE.Observacion, ""))
              DB.AddInParameter(cmd, "@referencia", DbType.String, If(BE.Referencia, ""))
              cmd.CommandTimeout = 100000000
              ' The header insert must affect exactly one row; any other count falls through to
              ' the rollback at the end.
              If DB.ExecuteNonQuery(cmd, Tx) = 1 Then
                '===========================================================================
                '     detalles
                '===========================================================================
                Dim CadenaInsert As String = ""
                ' All item inserts are concatenated into one batch, and each insert's parameter
                ' names carry its 1-based position so they stay unique. With two items, for
                ' example, the batch references @codigo_producto1 and @codigo_producto2. cantidad
                ' is inlined as quoted text.
                For Each item As Comodato_BE.detalleBE In BE.Detalles
                  nFilasAfectadas = nFilasAfectadas + 1

                  CadenaInsert = CadenaInsert + "INSERT INTO inventarios_comodato_detalle (idcomodato,idempresa,codigo_producto,codigo_unimed,cantidad,descripcion) " _
                                     & "VALUES ('" & nCorrelativo & "'," _
                                     & ConfigurationManager.AppSettings("idempresa") _
                                     & ",@codigo_producto" & nFilasAfectadas _
                                     & ",@codigo_unimed" & nFilasAfectadas _
                                     & ",'" & item.Cantidad _
                                     & "',@descripcion" & nFilasAfectadas _
                                     & ");"

                Next
                ' With no items, no batch is built and cmd stays the header command; the OrElse
                ' check below then short-circuits, so nothing more runs against it.
                If nFilasAfectadas > 0 Then cmd = DB.GetSqlStringCommand(CadenaInsert)
                Dim nItem As Integer = 0
                ' This second pass must walk Detalles in the same order as the first so each
                ' counter matches the number written into the SQL text.
                For Each item As Comodato_BE.detalleBE In BE.Detalles
                  nItem = nItem + 1
                  DB.AddInParameter(cmd, "@codigo_producto" & nItem, DbType.String, If(item.codigo_producto, ""))
                  DB.AddInParameter(cmd, "@codigo_unimed" & nItem, DbType.String, If(item.Codigo_unimed, ""))
                  DB.AddInParameter(cmd, "@descripcion" & nItem, DbType.String, If(item.Descripcion, ""))
                Next
                cmd.CommandTimeout = 100000000
                ' ExecuteNonQuery on a batch returns the rows affected summed across its
                ' statements, so reaching the item count confirms every insert ran.
                If nFilasAfectadas = 0 OrElse DB.ExecuteNonQuery(cmd, Tx) >= nFilasAfectadas Then
                  'ACTUALIZAR CORRELATIVO
                  If Documento_Serie_DAO.Actualiza_Numero_Actual(BE.Serie, BE.Codigo_documento, BE.Numero_documento, Tx, BE.Idempresa, "", 0) Then
                    Tx.Commit()
                    Return nCorrelativo
                  End If
                End If
              End If
            End If
          End If
          ' Reached when any check above fails: everything written through Tx is undone, and 0
          ' tells the caller nothing was saved.
          Tx.Rollback()
          Return 0
        Catch ex As System.Exception
          ' Rolling back before rethrowing releases the locks held by the correlative SELECT; the
          ' outer Catch wraps the message once more.
          Tx.Rollback()
          Throw New System.Exception(ex.Message)
        End Try
      End Using
    Catch ex As System.Exception
      Throw New System.Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Rewrites an existing comodato in one transaction by updating the header in place, deleting all
  ''' its items and inserting the current BE.Detalles again. Returns True on commit.
  ''' </summary>
  Public Shared Function actualizar(ByVal BE As Comodato_BE) As Boolean
    Dim DB As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
    Dim cmd As DbCommand
    Dim nFilasAfectadas As Integer = 0
    Dim nCorrelativo As Integer = 0
    Dim Cadena As String = ""
    Try
      Using cn As DbConnection = DB.CreateConnection
        cn.Open()
        Dim Tx As DbTransaction = cn.BeginTransaction
        Try
          If BE.Idauditoria = 0 Then BE.Idauditoria = Auditoria_DAO.Nuevo("INVENTARIOS_COMODATO_CABECERA", Tx)
          If BE.Idauditoria > 0 Then
            ' Movement code 2 is logged against the audit record, which is created first when
            ' Idauditoria is 0, as in nuevo.
            Dim idDetalle As Integer = Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 2, BE.Observacion, Tx)
            If idDetalle Then
              ' The existing id is reused so the reinserted items point at the same header.
              nCorrelativo = BE.Idcomodato
              '=========================================================================
              '       CABECERA
              '=========================================================================
              Cadena = "update inventarios_comodato_cabecera set serie=" & BE.Serie & " ,codigo_documento=" _
                                         & "@codigo_documento ,numero_documento=" _
                                         & BE.Numero_documento & " ,idpersona=" _
                                         & BE.Idpersona & " ,idvendedor=" _
                                         & BE.Idvendedor & " ,fecha_emision='" _
                                         & MiFecha(BE.Fecha_emision) & "' ,observaciones=" _
                                         & "@observaciones ,idauditoria=" _
                                         & BE.Idauditoria & " ,referencia=" _
                                         & "@referencia ,iddistribucion=" _
                                         & IIf(BE.IdOrdenDistribucion = 0, "NULL", BE.IdOrdenDistribucion) & " ,idtransaccion=" _
                                         & IIf(BE.Idtransaccion = 0, "NULL", BE.Idtransaccion) _
                                         & " where idcomodato=" & BE.Idcomodato & "  and idempresa=" & ConfigurationManager.AppSettings("idempresa") & " "
              cmd = DB.GetSqlStringCommand(Cadena)
              DB.AddInParameter(cmd, "@codigo_documento", DbType.String, If(BE.Codigo_documento, ""))
              DB.AddInParameter(cmd, "@observaciones", DbType.String, If(BE.Observacion, ""))
              DB.AddInParameter(cmd, "@referencia", DbType.String, If(BE.Referencia, ""))
              cmd.CommandTimeout = 100000000
              If DB.ExecuteNonQuery(cmd, Tx) = 1 Then
                '===========================================================================
                '     borrar antiguos detalles
                '===========================================================================
                Cadena = "DELETE FROM inventarios_comodato_detalle where idcomodato=" & BE.Idcomodato & "  and idempresa=" & ConfigurationManager.AppSettings("idempresa") & " "
                cmd = DB.GetSqlStringCommand(Cadena)
                cmd.CommandTimeout = 100000000
                ' The delete's row count is not checked, so a header that had no items is still
                ' updated.
                DB.ExecuteNonQuery(cmd, Tx)
                Cadena = ""
                cmd.Dispose()
                '===========================================================================
                '     detalles
                '===========================================================================
                Dim CadenaInsert As String = ""
                ' This is the same numbered batch as in nuevo; with no items, the OrElse below
                ' skips running any command.
                For Each item As Comodato_BE.detalleBE In BE.Detalles
                  nFilasAfectadas = nFilasAfectadas + 1


                  CadenaInsert = CadenaInsert + "INSERT INTO inventarios_comodato_detalle (idcomodato,idempresa,codigo_producto,codigo_unimed,cantidad,descripcion) " _
                                     & "VALUES ('" & nCorrelativo & "'," _
                                     & ConfigurationManager.AppSettings("idempresa") _
                                     & ",@codigo_producto" & nFilasAfectadas _
                                     & ",@codigo_unimed" & nFilasAfectadas _
                                     & ",'" & item.Cantidad _
                                     & "',@descripcion" & nFilasAfectadas _
                                     & ");"

                Next
                If nFilasAfectadas > 0 Then cmd = DB.GetSqlStringCommand(CadenaInsert)
                Dim nItem As Integer = 0
                For Each item As Comodato_BE.detalleBE In BE.Detalles
                  nItem = nItem + 1
                  DB.AddInParameter(cmd, "@codigo_producto" & nItem, DbType.String, If(item.codigo_producto, ""))
                  DB.AddInParameter(cmd, "@codigo_unimed" & nItem, DbType.String, If(item.Codigo_unimed, ""))
                  DB.AddInParameter(cmd, "@descripcion" & nItem, DbType.String, If(item.Descripcion, ""))
                Next
                cmd.CommandTimeout = 100000000
                ' No serie number is advanced on update; committing needs only the item count
                ' check.
                If nFilasAfectadas = 0 OrElse DB.ExecuteNonQuery(cmd, Tx) >= nFilasAfectadas Then
                  Tx.Commit()
                  Return True
                End If
              End If
            End If
          End If
          Tx.Rollback()
          ' Nothing converts to False for this Boolean function, so callers see False when any
          ' check failed.
          Return Nothing
        Catch ex As System.Exception
          Tx.Rollback()
          Throw New System.Exception(ex.Message)
        End Try
      End Using
    Catch ex As System.Exception
      Throw New System.Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Returns the item rows of one comodato for the configured company, with descripcion renamed to
  ''' producto; there is no ORDER BY, so row order is not guaranteed.
  ''' </summary>
  Public Shared Function listaDetallesPorID(ByVal idcomodato As Integer) As DataTable
    Dim cadena As String = "SELECT a.idcomodato,a.codigo_producto, descripcion as producto,cantidad,a.codigo_unimed,secuencia FROM inventarios_comodato_detalle a left join m_unidadmedida c on a.codigo_unimed=c.codigo_unimed WHERE a.idcomodato=" & idcomodato & " and a.idempresa = " & ConfigurationManager.AppSettings("idempresa")
    Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
    Dim cmd As DbCommand = db.GetSqlStringCommand(cadena)
    Try
      cmd.CommandTimeout = 100000000
      Return db.ExecuteDataSet(cmd).Tables(0)
    Catch ex As System.Exception
      Throw New System.Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Annuls a comodato by setting codigo_estado to '05', the value the liquidation queries exclude,
  ''' after logging movement code 5 with fixed text. A non-zero idauditoria from the caller is used
  ''' as given; otherwise a new audit record is created inside the transaction. Returns True only
  ''' when exactly one header row changed.
  ''' </summary>
  Public Shared Function anular(ByVal idcomodato As Integer, ByVal idauditoria As Integer) As Boolean
    Dim db As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
    Dim cmd As DbCommand
    Try
      Using cn As DbConnection = db.CreateConnection
        cn.Open()
        Dim Tx As DbTransaction = cn.BeginTransaction
        Try
          If idauditoria = 0 Then idauditoria = Auditoria_DAO.Nuevo("INVENTARIOS_COMODATO_CABECERA", Tx)
          If idauditoria > 0 Then
            Dim idDetalle As Integer = Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, "ANULACION DE UN COMODATO", Tx)
            If idDetalle Then ' AGREGAMOS DETALLE DEL MOVIMIENTO DE LA MODIFICACION
              ' Both ids are written as quoted strings, which SQL Server converts to the column
              ' types; the filter is on idcomodato alone.
              Dim cadena As String = "UPDATE inventarios_comodato_cabecera SET idauditoria='" & idauditoria & "',codigo_estado='05' WHERE idcomodato='" & idcomodato & "'"
              cmd = db.GetSqlStringCommand(cadena)
              cmd.CommandTimeout = 100000000
              If db.ExecuteNonQuery(cmd, Tx) = 1 Then
                Tx.Commit()
                Return True
              End If
            End If
          End If
          Tx.Rollback()
          Return False
        Catch ex As System.Exception
          Tx.Rollback()
          Throw New System.Exception(ex.Message)
        End Try
      End Using
    Catch ex As System.Exception
      Throw New System.Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Returns the same headers as liquidacionComodato flattened with their items, one row per item,
  ''' adding product category and unit abbreviation. Because the item join is a left join on
  ''' idcomodato and idempresa, a header without items still appears once with NULL item columns.
  ''' </summary>
  Public Shared Function liquidacionComodatoPrint(ByVal idOrdenDistribucion As Integer) As DataTable
    ' The category is reached through productos, so a missing product or category row leaves
    ' j.categoria NULL without dropping the item.
    Dim Cadena As String = "select a.idcomodato, a.idcomodato as iddocumento,serie, ( f.abreviado +' ' +dbo.formatNum(serie,'000')+'-'+dbo.formatNum(numero_documento,'000000')) as documento,numero_documento,a.idpersona,d.persona," _
                            & "a.idvendedor ,b.vendedor,a.fecha_emision,flag_cerrado,a.idauditoria,a.codigo_estado,j.categoria,c.estado,g.descripcion as producto,g.codigo_producto,cantidad,g.codigo_unimed,i.abreviado as unidad_medida from inventarios_comodato_cabecera a with (nolock) left join inventarios_comodato_detalle g with (nolock) on a.idcomodato = g.idcomodato and a.idempresa = g.idempresa left join m_personas d with" _
                            & " (nolock) on a.idpersona=d.idpersona left join clientes_vendedores b with (nolock) on a.idvendedor = b.idvendedor left join m_estados" _
                            & " c with (nolock) on a.codigo_estado = c.codigo_estado left join documentos f with (nolock) on a.codigo_documento = f.codigo_documento " _
                            & " left join productos h with (nolock) on g.codigo_producto = h.codigo_producto" _
                            & " left join m_unidadmedida i with (nolock) on g.codigo_unimed = i.codigo_unimed" _
                            & " left join m_familia_categorias j with (nolock) on h.codigo_categoria=j.codigo_categoria WHERE a.codigo_estado<>'05' " _
                            & " and  iddistribucion=" & idOrdenDistribucion _
                            & " and a.idempresa=" & ConfigurationManager.AppSettings("idempresa")
    Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
    Dim cmd As DbCommand = db.GetSqlStringCommand(Cadena)
    Try
      cmd.CommandTimeout = 100000000
      Return db.ExecuteDataSet(cmd).Tables(0)
    Catch ex As System.Exception
      Throw New System.Exception(ex.Message)
    End Try
  End Function


End Class
