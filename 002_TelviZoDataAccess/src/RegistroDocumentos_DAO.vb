Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.configuration
Imports System.Data.SqlClient
Imports Utilitarios
Imports Newtonsoft.Json
Imports System.Data.SqlServerCe

''' <summary>
''' Stores and reads document-archive records in SQL Server. Each record is a header row in
''' archivo_documento_cabecera plus detail rows in archivo_documento_detalle, linked by idarchivo.
''' nuevo and actualizar each run all their commands inside one transaction on one connection. They
''' take the next id as max+1 under UPDLOCK/HOLDLOCK, then send every detail insert in a single
''' batch, with each row's glosa passed as its own numbered parameter. eliminar deletes a record the
''' same way, while the read methods run plain commands with no transaction. Each method builds its
''' own SqlDatabase from BusinessEntities.General.Conexion.
''' </summary>
Public Class RegistroDocumentos_DAO
    ''' <summary>
    ''' Inserts one header and one detail row per TBDetalle row, then returns the new idarchivo, or
    ''' 0 when the header or the detail batch affected no rows. TBDetalle must have the columns
    ''' idempresa, ano_documento, mes_documento, idsucursal, idubicacion_tipo, numero_serie,
    ''' correlativo_inicial, correlativo_final and glosa, which are the same names traerDetalles
    ''' returns. Unlike actualizar, every row is read whatever its RowState.
    ''' </summary>
    Public Function nuevo(ByVal BE As BusinessEntities.RegistroDocumentos_BE, TBDetalle As DataTable) As Integer
        Dim Comando As Common.DbCommand
        Dim BD As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim IDMenu As Integer
        Dim Consulta As String = ""
        Dim Resultado As Boolean
        Try
            Using cn As Common.DbConnection = BD.CreateConnection
                cn.Open()
                ' Every command below passes ts, so the id reads and the inserts succeed or fail
                ' together on this one connection.
                Dim ts As Common.DbTransaction = cn.BeginTransaction
                Try

                    ' UPDLOCK with HOLDLOCK keeps the read range locked until the transaction
                    ' ends, so a concurrent nuevo waits instead of reading the same maximum. An
                    ' empty table gives isnull(NULL,0)+1 = 1, and a maximum of 41 gives 42.
                    Consulta = "SELECT isnull(max(idarchivo),0)+1 FROM archivo_documento_cabecera WITH (UPDLOCK, HOLDLOCK)"
                    Comando = BD.GetSqlStringCommand(Consulta)
                    Comando.CommandTimeout = 100000000
                    ' ExecuteScalar returns an Object, which is converted implicitly to Integer
                    ' here.
                    IDMenu = BD.ExecuteScalar(Comando, ts)
                    Comando.Dispose()

                    ' The id and location numbers and both dates are written into the SQL text;
                    ' each date is the first eight characters of MiFecha applied to the Date part,
                    ' in quotes. The two user names and glosa go as VarChar parameters, and
                    ' Nothing becomes an empty string.
                    Consulta = "INSERT INTO archivo_documento_cabecera (idarchivo,idarea,usuario_registro,usuario_responsable,fecha_registro,fecha_vencimiento,idubicacion_almacen,idubicacion_zona,idubicacion_area,idubicacion_fila,idubicacion,glosa) VALUES (" &
                                IDMenu & "," & BE.IdArea & ",@usuario_registro,@usuario_responsable,'" & MiFecha(BE.Fecha_Registro.Date).Substring(0, 8) & "','" & MiFecha(BE.Fecha_Vencimiento.Date).Substring(0, 8) & "'," &
                                   BE.IdUbicacion_Almacen & "," & BE.IdUbicacion_Zona & "," & BE.IdUbicacion_Area & "," & BE.IdUbicacion_fila & "," & BE.IdUbicacion & ",@glosa) "
                    Comando = BD.GetSqlStringCommand(Consulta)
                    Comando.Parameters.Add(New SqlClient.SqlParameter("@usuario_registro", SqlDbType.VarChar))
                    Comando.Parameters("@usuario_registro").Value = If(BE.Usuario_Registro, "")
                    Comando.Parameters.Add(New SqlClient.SqlParameter("@usuario_responsable", SqlDbType.VarChar))
                    Comando.Parameters("@usuario_responsable").Value = If(BE.Usuario_Responsable, "")
                    Comando.Parameters.Add(New SqlClient.SqlParameter("@glosa", SqlDbType.VarChar))
                    Comando.Parameters("@glosa").Value = If(BE.glosa, "")
                    Comando.CommandTimeout = 100000000
                    ' True when the insert reports at least one affected row. Only then are the
                    ' details written.
                    Resultado = (BD.ExecuteNonQuery(Comando, ts) >= 1)

                    If Resultado Then
                        Consulta = ""

                        ' idsecuencia is numbered across the whole detail table, not per archive.
                        ' With a current maximum of 10, three rows get 11, 12 and 13.
                        Consulta = "SELECT isnull(max(idsecuencia),0)+1 FROM archivo_documento_detalle WITH (UPDLOCK, HOLDLOCK)"
                        Comando = BD.GetSqlStringCommand(Consulta)
                        Comando.CommandTimeout = 100000000
                        Dim idDetalleArchivo As Integer = BD.ExecuteScalar(Comando, ts)
                        Comando.Dispose()
                        Consulta = ""
                        ' Collects one @glosa_N parameter per row. N is that row's idsecuencia, so
                        ' the names in the batch never collide.
                        Dim Parametros As New List(Of SqlClient.SqlParameter)
                        For Each rowm As DataRow In TBDetalle.Rows
                            ' Each row adds a full INSERT ending in ";", so Consulta grows into a
                            ' multi-statement batch that runs once. ValorSql turns each cell into
                            ' a SQL literal.
                            Consulta = Consulta & "insert into archivo_documento_detalle (" & "idarchivo" &
                                    ",idsecuencia" &
                                    ",idempresa" &
                                     ",ano_documento" &
                                    ",mes_documento" &
                                    ",idsucursal" &
                                    ",idubicacion_tipo" &
                                    ",numero_serie" &
                                    ",correlativo_inicial" &
                                    ",correlativo_final" &
                                    ",glosa" &
                                    ") " &
                                    "values(" & "" &
                                    IDMenu & "," &
                                    idDetalleArchivo & "," &
                                    ValorSql(rowm.Item("idempresa")) & "," &
                                    ValorSql(rowm.Item("ano_documento")) & "," &
                                    ValorSql(rowm.Item("mes_documento")) & "," &
                                    ValorSql(rowm.Item("idsucursal")) & "," &
                                    ValorSql(rowm.Item("idubicacion_tipo")) & "," &
                                    ValorSql(rowm.Item("numero_serie")) & "," &
                                    ValorSql(rowm.Item("correlativo_inicial")) & "," &
                                    ValorSql(rowm.Item("correlativo_final")) & "," &
                                     "@glosa_" & idDetalleArchivo & ");"
                            ' A DBNull glosa is sent as DBNull.Value; otherwise the raw cell value
                            ' is sent, and SqlParameter infers its type from that value.
                            Parametros.Add(New SqlClient.SqlParameter("@glosa_" & idDetalleArchivo, IIf(IsDBNull(rowm.Item("glosa")), DBNull.Value, rowm.Item("glosa"))))
                            idDetalleArchivo += 1
                        Next
                        ' An empty Consulta means TBDetalle had no rows, so the header alone is
                        ' committed.
                        If Consulta <> "" Then
                            Comando = BD.GetSqlStringCommand(Consulta)
                            For Each Parametro As SqlClient.SqlParameter In Parametros
                                Comando.Parameters.Add(Parametro)
                            Next
                            Comando.CommandTimeout = 100000000
                            ' For a batch, ExecuteNonQuery returns the affected-row count summed
                            ' over all statements, so one inserted row is enough.
                            Resultado = (BD.ExecuteNonQuery(Comando, ts) >= 1)
                            ' When this is false, no commit runs and Resultado stays false, so the
                            ' method returns 0 once the Using block disposes the connection.
                            If Resultado Then
                                Resultado = True
                                ts.Commit()
                            End If
                        Else
                            Resultado = True
                            ts.Commit()
                        End If
                    Else
                        Resultado = False
                        ' The header insert affected no rows, so nothing is kept.
                        ts.Rollback()
                    End If


                Catch ex As Exception
                    ' Rolls back whatever step failed, then rethrows. Callers receive a plain
                    ' Exception that carries only the original message.
                    Resultado = False
                    ts.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
            ' IDMenu is returned only if the transaction was committed along a path that left
            ' Resultado true.
            Return If(Resultado, IDMenu, 0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Updates the header with key BE.IdArchivo, then replaces all its details: it deletes them,
    ''' then reinserts the TBDetalle rows not marked Deleted with new idsecuencia values. It returns
    ''' True after a commit. If the update does not hit exactly one row, or the insert batch affects
    ''' none, no Return runs and the Boolean default False comes back.
    ''' </summary>
    Public Function actualizar(ByVal BE As BusinessEntities.RegistroDocumentos_BE, TBDetalle As DataTable) As Boolean
        Dim Comando As Common.DbCommand
        Dim Consulta As String = ""
        Dim BD As New SqlDatabase(BusinessEntities.General.Conexion)
        Try
            Using cn As Common.DbConnection = BD.CreateConnection
                cn.Open()
                Dim ts As Common.DbTransaction = cn.BeginTransaction
                Try
                    ' Every header column is parameterized here, with @1 as the key. Unlike nuevo,
                    ' Nothing in the string fields is not replaced by an empty string.
                    Consulta = "update archivo_documento_cabecera set " &
                                " idarea=@2" & "," &
                                "usuario_registro=@3" & "," &
                               "usuario_responsable=@4" & "," &
                                "fecha_registro=@5" & "," &
                                "fecha_vencimiento=@6" & "," &
                                "idubicacion_almacen=@7" & "," &
                                "idubicacion_zona=@8" & "," &
                                "idubicacion_area=@9" & "," &
                                "idubicacion_fila=@10" & "," &
                                "idubicacion=@11" & "," &
                                "glosa=@12" & " " &
                                " where idarchivo=@1 " & " "
                    Comando = BD.GetSqlStringCommand(Consulta)
                    Comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    Comando.Parameters("@1").Value = BE.IdArchivo
                    Comando.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int))
                    Comando.Parameters("@2").Value = BE.IdArea
                    Comando.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                    Comando.Parameters("@3").Value = BE.Usuario_Registro
                    Comando.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.VarChar))
                    Comando.Parameters("@4").Value = BE.Usuario_Responsable
                    Comando.Parameters.Add(New SqlClient.SqlParameter("@5", SqlDbType.VarChar))
                    ' Unlike nuevo, MiFecha receives the full DateTime rather than its Date part.
                    ' Left takes at most eight characters, so a shorter result passes whole.
                    Comando.Parameters("@5").Value = Left(MiFecha(BE.Fecha_Registro), 8)
                    Comando.Parameters.Add(New SqlClient.SqlParameter("@6", SqlDbType.VarChar))
                    Comando.Parameters("@6").Value = Left(MiFecha(BE.Fecha_Vencimiento), 8)
                    Comando.Parameters.Add(New SqlClient.SqlParameter("@7", SqlDbType.Int))
                    Comando.Parameters("@7").Value = BE.IdUbicacion_Almacen

                    Comando.Parameters.Add(New SqlClient.SqlParameter("@8", SqlDbType.Int))
                    Comando.Parameters("@8").Value = BE.IdUbicacion_Zona

                    Comando.Parameters.Add(New SqlClient.SqlParameter("@9", SqlDbType.Int))
                    Comando.Parameters("@9").Value = BE.IdUbicacion_Area

                    Comando.Parameters.Add(New SqlClient.SqlParameter("@10", SqlDbType.Int))
                    Comando.Parameters("@10").Value = BE.IdUbicacion_fila

                    Comando.Parameters.Add(New SqlClient.SqlParameter("@11", SqlDbType.Int))
                    Comando.Parameters("@11").Value = BE.IdUbicacion
                    Comando.Parameters.Add(New SqlClient.SqlParameter("@12", SqlDbType.VarChar))
                    Comando.Parameters("@12").Value = BE.glosa
                    Comando.CommandTimeout = 100000000
                    ' Exactly one row must change; zero means no header has this idarchivo, and
                    ' the details are then left as they were.
                    Dim Resultado As Boolean = (BD.ExecuteNonQuery(Comando, ts) = 1)
                    If Resultado Then
                        Comando.Dispose()
                        ' Removes every existing detail of the archive. The affected count is
                        ' ignored because an archive may have had no details.
                        Consulta = "delete from archivo_documento_detalle where idarchivo=" & BE.IdArchivo
                        Comando = BD.GetSqlStringCommand(Consulta)
                        Comando.CommandTimeout = 100000000
                        BD.ExecuteNonQuery(Comando, ts)
                        Consulta = ""

                        ' The sequence is read after the delete. If this archive held the highest
                        ' numbers, they are reused: deleting 5 and 6 when 6 was the maximum gives
                        ' 5 again.
                        Consulta = "SELECT isnull(max(idsecuencia),0)+1 FROM archivo_documento_detalle WITH (UPDLOCK, HOLDLOCK)"
                        Comando = BD.GetSqlStringCommand(Consulta)
                        Comando.CommandTimeout = 100000000
                        Dim idDetalleArchivo As Integer = BD.ExecuteScalar(Comando, ts)
                        Comando.Dispose()
                        Consulta = ""
                        Dim Parametros As New List(Of SqlClient.SqlParameter)
                        For Each rowm As DataRow In TBDetalle.Rows
                            ' Rows marked Deleted are skipped, since their current values cannot
                            ' be read through Item.
                            If rowm.RowState <> DataRowState.Deleted Then
                                Consulta = Consulta & "insert into archivo_documento_detalle (" & "idarchivo" &
                                        ",idsecuencia" &
                                        ",idempresa" &
                                         ",ano_documento" &
                                        ",mes_documento" &
                                        ",idsucursal" &
                                        ",idubicacion_tipo" &
                                        ",numero_serie" &
                                        ",correlativo_inicial" &
                                        ",correlativo_final" &
                                        ",glosa" &
                                        ") " &
                                        "values(" & "" &
                                        BE.IdArchivo & "," &
                                        idDetalleArchivo & "," &
                                        ValorSql(rowm.Item("idempresa")) & "," &
                                        ValorSql(rowm.Item("ano_documento")) & "," &
                                        ValorSql(rowm.Item("mes_documento")) & "," &
                                        ValorSql(rowm.Item("idsucursal")) & "," &
                                        ValorSql(rowm.Item("idubicacion_tipo")) & "," &
                                        ValorSql(rowm.Item("numero_serie")) & "," &
                                        ValorSql(rowm.Item("correlativo_inicial")) & "," &
                                        ValorSql(rowm.Item("correlativo_final")) & "," &
                                         "@glosa_" & idDetalleArchivo & ");"
                                Parametros.Add(New SqlClient.SqlParameter("@glosa_" & idDetalleArchivo, IIf(IsDBNull(rowm.Item("glosa")), DBNull.Value, rowm.Item("glosa"))))
                                idDetalleArchivo += 1
                            End If
                        Next
                        ' An empty batch means no surviving rows, so the header update and the
                        ' delete are committed on their own.
                        If Consulta <> "" Then
                            Comando = BD.GetSqlStringCommand(Consulta)
                            For Each Parametro As SqlClient.SqlParameter In Parametros
                                Comando.Parameters.Add(Parametro)
                            Next
                            Comando.CommandTimeout = 100000000
                            Resultado = (BD.ExecuteNonQuery(Comando, ts) >= 1)
                            If Resultado Then
                                ts.Commit()
                                Return True
                            End If
                        Else
                            ts.Commit()
                            Return True
                        End If
                    End If

                Catch ex As Exception
                    ts.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Reads the header with the given idarchivo into a new RegistroDocumentos_BE. When no row
    ''' matches, the freshly constructed entity comes back unchanged. If several rows matched, the
    ''' last one read would win.
    ''' </summary>
    Public Function traerRegistroDocumentoPoriD(ByVal id As Integer) As BusinessEntities.RegistroDocumentos_BE
        Dim BD As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Consulta As String = "select idarchivo," &
                                    "	idarea" &
                                    ", usuario_registro," &
                                    "  usuario_responsable" &
                                    ", fecha_registro" &
                                    ", fecha_vencimiento" &
                                    ", idubicacion_almacen" &
                                    ", idubicacion_zona" &
                                    ", idubicacion_area, " &
                                    " idubicacion_fila" &
                                    ", idubicacion" &
                                    ", glosa" &
                                 " from archivo_documento_cabecera where idarchivo=@1"
        Dim Comando As Common.DbCommand = BD.GetSqlStringCommand(Consulta)
        Dim Entidad As New BusinessEntities.RegistroDocumentos_BE

        Try
            Comando.CommandTimeout = 100000000
            Comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            Comando.Parameters("@1").Value = id

            Using Data As Common.DbDataReader = BD.ExecuteReader(Comando)
                If Data.HasRows Then
                    While Data.Read
                        ' NULL columns map to 0 for ids, to an empty string for user names, and to
                        ' Nothing for dates and glosa.
                        Entidad.IdArchivo = IIf(IsDBNull(Data.Item("idarchivo")), 0, Data.Item("idarchivo"))
                        Entidad.IdArea = IIf(IsDBNull(Data.Item("idarea")), 0, Data.Item("idarea"))
                        Entidad.Usuario_Registro = IIf(IsDBNull(Data.Item("usuario_registro")), "", Data.Item("usuario_registro"))
                        Entidad.Usuario_Responsable = IIf(IsDBNull(Data.Item("usuario_responsable")), "", Data.Item("usuario_responsable"))
                        Entidad.Fecha_Registro = IIf(IsDBNull(Data.Item("fecha_registro")), Nothing, Data.Item("fecha_registro"))
                        Entidad.Fecha_Vencimiento = IIf(IsDBNull(Data.Item("fecha_vencimiento")), Nothing, Data.Item("fecha_vencimiento"))
                        Entidad.IdUbicacion_Almacen = IIf(IsDBNull(Data.Item("idubicacion_almacen")), 0, Data.Item("idubicacion_almacen"))
                        Entidad.IdUbicacion_Zona = IIf(IsDBNull(Data.Item("idubicacion_zona")), 0, Data.Item("idubicacion_zona"))
                        Entidad.IdUbicacion_Area = IIf(IsDBNull(Data.Item("idubicacion_area")), 0, Data.Item("idubicacion_area"))
                        Entidad.IdUbicacion_fila = IIf(IsDBNull(Data.Item("idubicacion_fila")), 0, Data.Item("idubicacion_fila"))
                        Entidad.IdUbicacion = IIf(IsDBNull(Data.Item("idubicacion")), 0, Data.Item("idubicacion"))
                        Entidad.glosa = IIf(IsDBNull(Data.Item("glosa")), Nothing, Data.Item("glosa"))
                    End While
                Else
                    Return Entidad
                End If
            End Using
            Return Entidad
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Deletes an archive's detail rows and then its header in one batch inside a transaction.
    ''' Details go first so none are left pointing at a removed header. It returns False and rolls
    ''' back only when neither statement removed anything.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer) As Boolean
        Dim Comando As Common.DbCommand
        Dim BD As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Consulta As String
        Try
            Using cn As Common.DbConnection = BD.CreateConnection
                cn.Open()
                Dim ts As Common.DbTransaction = cn.BeginTransaction
                Try

                    Consulta = "delete from archivo_documento_detalle where idarchivo=" & id & "; delete from archivo_documento_cabecera where idarchivo=" & id
                    Comando = BD.GetSqlStringCommand(Consulta)
                    Comando.CommandTimeout = 100000000
                    ' The count is summed over both deletes, so detail rows alone, without a
                    ' header, are enough to return True.
                    Dim Resultado As Boolean = (BD.ExecuteNonQuery(Comando, ts)) >= 1
                    If Resultado Then
                        ts.Commit()
                        Return True
                    Else
                        ts.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ts.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the details of one archive as a DataTable, with NULL glosa turned into an empty
    ''' string. The column names match what nuevo and actualizar read, so the table can be edited
    ''' and passed back. An archive without details yields an empty table that keeps its columns.
    ''' </summary>
    Public Function traerDetalles(idarchivo As Integer) As DataTable
        Dim BD As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Consulta As String = "select idarchivo ,idsecuencia, idempresa, ano_documento,  mes_documento, IDSUCURSAL , idubicacion_tipo,  numero_serie, correlativo_inicial,   correlativo_final, isnull(glosa,'') as glosa from archivo_documento_detalle a where idarchivo=@1 "
        Dim Comando As Common.DbCommand = BD.GetSqlStringCommand(Consulta)
        Try
            Comando.CommandTimeout = 100000000
            Comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            Comando.Parameters("@1").Value = idarchivo

            Return BD.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns every header together with its location names and area name. Because every join is
    ''' an inner join, a header whose idubicacion or any other reference has no matching row is left
    ''' out, for example one saved with 0.
    ''' </summary>
    Public Function traerTodoDocumentoRegistro() As DataTable
        Dim BD As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Consulta As String = "select a.idarchivo,	a.idarea" &
                                   ", a.usuario_registro," &
                                   "  a.usuario_responsable" &
                                   ", a.fecha_registro" &
                                   ", a.fecha_vencimiento" &
                                   ", a.idubicacion_almacen" &
                                   ", a.idubicacion_zona" &
                                    ", a.idubicacion_area" &
                                    ", a.idubicacion_fila" &
                                    ", a.idubicacion" &
                                   ", a.glosa" &
                                   ", b.ubicacion" &
                                    ", c.ubicacion_almacen" &
                                    ", d.ubicacion_area" &
                                    ", e.ubicacion_fila" &
                                    ", f.ubicacion_zona" &
                                    ", g.area" &
                                    " from archivo_documento_cabecera a" &
                                    " inner join archivo_ubicacion b on b.idubicacion =a.idubicacion" &
                                    " inner join archivo_ubicacion_almacen c on c.idubicacion_almacen =a.idubicacion_almacen" &
                                    " inner join archivo_ubicacion_area d on d.idubicacion_area =a.idubicacion_area" &
                                    " inner join archivo_ubicacion_fila e on e.idubicacion_fila=a.idubicacion_fila" &
                                    " inner join archivo_ubicacion_zona f on f.idubicacion_zona=a.idubicacion_zona " &
                                    " inner join m_personas_trabajador_area g on g.idarea=a.idarea "
        Dim Comando As Common.DbCommand = BD.GetSqlStringCommand(Consulta)
        Try
            Comando.CommandTimeout = 100000000
            Return BD.ExecuteDataSet(Comando).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Turns a cell into a SQL literal for the detail batches. DBNull becomes the unquoted keyword
    ''' NULL. Any other value becomes a Unicode string literal that SQL Server converts to the
    ''' column's type, so O'Brien becomes N'O''Brien' and 3.5 becomes N'3.5' whatever the machine
    ''' culture.
    ''' </summary>
    Private Function ValorSql(ByVal valor As Object) As String
        If IsDBNull(valor) Then Return "NULL"
        ' InvariantCulture keeps decimal points and dates independent of the server's regional
        ' settings. A Nothing value gives Convert.ToString's empty string, so the result is N''.
        Return "N'" & Convert.ToString(valor, System.Globalization.CultureInfo.InvariantCulture).Replace("'", "''") & "'"
    End Function
End Class
