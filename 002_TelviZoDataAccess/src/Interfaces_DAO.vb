Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities


''' <summary>
''' Reads and writes rows of the reposiciones_interfaces table (idinterfaces, interface, abreviado)
''' and builds a tracking report over transfer headers. Every method creates its own SqlDatabase
''' from General.Conexion, so no state is shared between calls and they can be made in any order.
''' The write methods open a connection, start a transaction, and commit only when exactly one row
''' is affected, rolling back otherwise or on error. Errors are rethrown as a new Exception that
''' carries only the original message text. The read methods return a DataTable, or a single
''' Interfaces_BE for a lookup by id.
''' </summary>
Public Class Interfaces_DAO


    ''' <summary>
    ''' Inserts one interface row and writes the new identity back into BE.IdInterfaces, which is
    ''' also the return value. When the insert affects a row count other than one, the transaction
    ''' is rolled back and the value already in BE.IdInterfaces is returned unchanged.
    ''' </summary>
    Public Function nuevo(ByVal BE As Interfaces_BE) As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim Cmd As Common.DbCommand
        Dim strSql As String = ""
        Dim rpta As Boolean
        Try
            Using cn As Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim t1 As Common.DbTransaction = cn.BeginTransaction
                Try
                    strSql = "insert into reposiciones_interfaces(interface, abreviado) values(@1,@2) "
                    Cmd = db.GetSqlStringCommand(strSql)
                    ' CommandTimeout is in seconds, so this value leaves the command with
                    ' practically no client-side time limit; the same setting is repeated in every
                    ' method.
                    Cmd.CommandTimeout = 100000000
                    Cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                    Cmd.Parameters("@1").Value = BE.Interfaces
                    Cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                    Cmd.Parameters("@2").Value = BE.Abreviado
                    ' Passing t1 runs the command on the transaction's own connection; comparing
                    ' the affected-row count to 1 turns it into the success flag.
                    rpta = db.ExecuteNonQuery(Cmd, t1) = 1
                    If rpta = True Then
                        Cmd.Dispose()
                        strSql = "SELECT @@IDENTITY" 'utlimo registro insertado
                        Cmd = db.GetSqlStringCommand(strSql)
                        Cmd.CommandTimeout = 100000000
                        ' The identity is read on the same connection and transaction, before
                        ' Commit, so it refers to this session's insert; CInt converts the numeric
                        ' scalar to Integer.
                        BE.IdInterfaces = CInt(db.ExecuteScalar(Cmd, t1))
                        t1.Commit()
                    Else
                        t1.Rollback()
                    End If
                Catch ex As Exception
                    ' Resetting the id to 0 before rethrowing means a caller that catches the
                    ' error and still reads BE does not see an id from an earlier call.
                    BE.IdInterfaces = 0
                    t1.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' The outer handler wraps the error again, so callers receive a plain Exception whose
            ' message matches the original, without the original type or stack trace.
            Throw New Exception(ex.Message)
        End Try
        Return BE.IdInterfaces
    End Function

    ''' <summary>
    ''' Updates interface and abreviado on the row whose idinterfaces equals BE.IdInterfaces.
    ''' Returns True only when exactly one row changed; an id that matches no row is rolled back and
    ''' returns False instead of throwing.
    ''' </summary>
    Public Function actualizar(ByVal BE As Interfaces_BE) As Boolean
        Dim strSql As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim Cmd As Common.DbCommand
        Dim rpta As Boolean
        Try
            Using cn As Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim t1 As Common.DbTransaction = cn.BeginTransaction
                Try
                    strSql = "update reposiciones_interfaces set interface=@2 , abreviado =@3 where idinterfaces=@1 "
                    Cmd = db.GetSqlStringCommand(strSql)
                    Cmd.CommandTimeout = 100000000
                    Cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    Cmd.Parameters("@1").Value = BE.IdInterfaces
                    Cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                    Cmd.Parameters("@2").Value = BE.Interfaces
                    Cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                    Cmd.Parameters("@3").Value = BE.Abreviado

                    rpta = db.ExecuteNonQuery(Cmd, t1) = 1
                    If rpta = True Then
                        t1.Commit()
                        Return True
                    Else
                        t1.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    t1.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns every interface row; ExecuteDataSet opens and closes its own connection, so no
    ''' transaction is involved.
    ''' </summary>
    Public Function traerInterfaces() As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim strSql As String = " select idinterfaces, interface, abreviado from reposiciones_interfaces"
        Dim Cmd As Common.DbCommand = db.GetSqlStringCommand(strSql)
        Try
            Cmd.CommandTimeout = 100000000
            Dim dt As DataTable = db.ExecuteDataSet(Cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same columns as traerInterfaces, but the row with idinterfaces 1 is left out.
    ''' </summary>
    Public Function traerInterfaces2() As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim strSql As String = " select idinterfaces, interface, abreviado from reposiciones_interfaces where idinterfaces <> 1"
        Dim Cmd As Common.DbCommand = db.GetSqlStringCommand(strSql)
        Try
            Cmd.CommandTimeout = 100000000
            Dim dt As DataTable = db.ExecuteDataSet(Cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same columns as traerInterfaces, but the row with idinterfaces 2 is left out instead.
    ''' </summary>
    Public Function traerInterfaces3() As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim strSql As String = " select idinterfaces, interface, abreviado from reposiciones_interfaces where idinterfaces <> 2"
        Dim Cmd As Common.DbCommand = db.GetSqlStringCommand(strSql)
        Try
            Cmd.CommandTimeout = 100000000
            Dim dt As DataTable = db.ExecuteDataSet(Cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a new Interfaces_BE filled from the matching row. If nothing matches, the entity
    ''' still comes back with its default values rather than Nothing, so callers must inspect its
    ''' fields; if several rows matched, the loop would keep the last one's values.
    ''' </summary>
    Public Function traerInterfacesPorId(id As Integer) As Interfaces_BE
        Dim db As New SqlDatabase(General.Conexion)
        Dim strSql As String = " select idinterfaces, interface, abreviado from reposiciones_interfaces where idinterfaces = " & id.ToString
        Dim Cmd As Common.DbCommand = db.GetSqlStringCommand(strSql)
        Dim BE As New Interfaces_BE

        Try
            Cmd.CommandTimeout = 100000000
            Using dr As Common.DbDataReader = db.ExecuteReader(Cmd)
                If dr.HasRows Then
                    While dr.Read
                        ' IIf evaluates both branches and returns Object; a database null becomes
                        ' Nothing, which converts to the property type's default on assignment,
                        ' for example 0 for a numeric property.
                        BE.IdInterfaces = IIf(IsDBNull(dr.Item("idinterfaces")) = True, Nothing, dr.Item("idinterfaces"))
                        BE.Interfaces = IIf(IsDBNull(dr.Item("interface")) = True, Nothing, dr.Item("interface"))
                        BE.Abreviado = IIf(IsDBNull(dr.Item("abreviado")) = True, Nothing, dr.Item("abreviado"))
                    End While
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row with the given id inside a transaction; returns True only when exactly one
    ''' row was removed, and rolls back returning False when none matched.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim strSql As String
        Dim Cmd As Common.DbCommand
        Dim rpta As Boolean
        Try
            Using cn As Common.DbConnection = db.CreateConnection()
                cn.Open()
                Dim t1 As Common.DbTransaction = cn.BeginTransaction
                Try
                    strSql = " delete from reposiciones_interfaces where idinterfaces = " & id.ToString
                    Cmd = db.GetSqlStringCommand(strSql)
                    Cmd.CommandTimeout = 100000000
                    rpta = db.ExecuteNonQuery(Cmd, t1) = 1
                    If rpta = True Then
                        t1.Commit()
                        Return True
                    Else
                        t1.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    t1.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds the transfer tracking report: one row per transfer header A with its type, state,
    ''' requested and delivered quantities, dates from linked kardex documents, origin and
    ''' destination warehouses, the child transfer K and a derived location label. Headers with
    ''' IDTIPO 9, state '05', or warehouse 18 or 19 on either side are always excluded.
    ''' </summary>
    Public Function traerInterfacesDetallado(Optional ByVal filtro As String = "") As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        ' Types 5, 6 and 8 sum CANTIDAD_ENTREGADA and take guide dates from G and H; other types
        ' sum CANTIDAD_DESPACHADA and get NULL there. Destination dates come from child transfer K
        ' through L and N for type 6, from A's own chain O and Q otherwise, and are NULL for 5 and
        ' 8. UBICACIÓN tests the latest stage first: P.E. destination date, then destination guide
        ' date, then H, then G's creation date, falling back to 'EMISIÓN'. For example, a type 5
        ' transfer with an H receipt shows 'INGRESÓ AL CD', since its destination dates are forced
        ' NULL.
        Dim strSql As String = "SELECT DISTINCT A.IDREPOSICION AS 'NRO. TRF.', C.TIPO, SUM(B.CANTIDAD) AS 'CANT. SOLICITADA', CASE WHEN A.IDTIPO IN ( 5, 6, 8 ) THEN SUM(B.CANTIDAD_ENTREGADA) ELSE SUM(B.CANTIDAD_DESPACHADA) END AS 'CANT. ENTREGADA', A.GLOSA, D.ESTADO, CAST(A.FECHA_EMISION AS DATE) AS 'FECHA CREACIÓN TRF', CASE WHEN A.IDTIPO IN ( 5, 6, 8 ) THEN CAST(G.FECHA_CREACION AS DATE) ELSE NULL END AS 'FECHA CREACIÓN GUÍA', CASE WHEN A.IDTIPO IN ( 5, 6, 8 ) THEN CAST(G.FECHA AS DATE) ELSE NULL END AS 'FECHA ACTUAL GUÍA', CASE WHEN A.IDTIPO IN ( 5, 6, 8 ) THEN CAST(H.FECHA AS DATE) ELSE NULL END AS 'FECHA RECEPCIÓN DINET', I.ALMACEN AS 'ALMACÉN ORIGEN', J.ALMACEN AS 'ALMACÉN DESTINO', K.IDREPOSICION AS 'TRF DESTINO', CASE A.IDTIPO WHEN 5 THEN NULL WHEN 8 THEN NULL WHEN 6 THEN CAST(L.FECHA AS DATE) ELSE CAST(O.FECHA AS DATE) END AS 'FECHA GUÍA DESTINO', CASE A.IDTIPO WHEN 5 THEN NULL WHEN 8 THEN NULL WHEN 6 THEN CAST(N.FECHA AS DATE) ELSE CAST(Q.FECHA AS DATE) END AS 'FECHA P.E. DESTINO', CASE WHEN ( CASE A.IDTIPO WHEN 5 THEN NULL WHEN 8 THEN NULL WHEN 6 THEN CAST(N.FECHA AS DATE) ELSE CAST(Q.FECHA AS DATE) END ) IS NULL THEN CASE WHEN ( CASE A.IDTIPO WHEN 5 THEN NULL WHEN 8 THEN NULL WHEN 6 THEN CAST(L.FECHA AS DATE) ELSE CAST(O.FECHA AS DATE) END ) IS NULL THEN CASE WHEN ( CASE WHEN A.IDTIPO IN ( 5, 6, 8 ) THEN CAST(H.FECHA AS DATE) ELSE NULL END ) IS NULL THEN CASE WHEN ( CASE WHEN A.IDTIPO IN ( 5, 6, 8 ) THEN CAST(G.FECHA_CREACION AS DATE) ELSE NULL END ) IS NULL THEN 'EMISIÓN' ELSE 'ATENCIÓN PICKING' END ELSE 'INGRESÓ AL CD' END ELSE 'MERCADERÍA EN TIENDA' END ELSE 'ATENCIÓN DEL INGRESO' END AS 'UBICACIÓN' FROM REPOSICIONES_CABECERA A WITH (NOLOCK) INNER JOIN REPOSICIONES_DETALLE B WITH (NOLOCK) ON A.IDREPOSICION = B.IDREPOSICION INNER JOIN REPOSICIONES_TIPO C WITH (NOLOCK) ON A.IDTIPO = C.IDTIPO INNER JOIN M_ESTADOS D WITH (NOLOCK) ON A.CODIGO_ESTADO = D.CODIGO_ESTADO INNER JOIN REPOSICIONES_LOCAL E WITH (NOLOCK) ON A.IDALMACEN_DESTINO = E.IDALMACEN LEFT JOIN REPOSICIONES_LOCAL_RUTAS F WITH (NOLOCK) ON E.IDLOCAL = F.IDLOCAL LEFT JOIN CABECERA_KARDEX G WITH (NOLOCK) ON A.IDREPOSICION = G.IDREPOSICION AND G.CODIGO_ESTADO <> '05' AND G.CODIGO_DOCUMENTO = '005' LEFT JOIN CABECERA_KARDEX H WITH (NOLOCK) ON A.IDREPOSICION = H.IDREPOSICION_ORIGEN AND H.CODIGO_ESTADO <> '05' AND H.CODIGO_DOCUMENTO = '007' LEFT JOIN ALMACENES I WITH (NOLOCK) ON A.IDALMACEN_ORIGEN = I.IDALMACEN LEFT JOIN ALMACENES J WITH (NOLOCK) ON A.IDALMACEN_DESTINO = J.IDALMACEN LEFT JOIN REPOSICIONES_CABECERA K WITH (NOLOCK) ON A.IDREPOSICION = K.IDREPOSICION_ORIGEN AND K.CODIGO_ESTADO <> '05' LEFT JOIN CABECERA_KARDEX L WITH (NOLOCK) ON K.IDREPOSICION = L.IDREPOSICION AND L.CODIGO_ESTADO <> '05' AND L.CODIGO_DOCUMENTO = '005' LEFT JOIN CABECERA_KARDEX M WITH (NOLOCK) ON L.IDKARDEX = M.IDKARDEX_ORIGEN_TRANSITO_IDKARDEXORIGEN AND M.CODIGO_ESTADO <> '05' AND M.CODIGO_DOCUMENTO = '008' LEFT JOIN CABECERA_KARDEX N WITH (NOLOCK) ON M.IDKARDEX_DESTINO = N.IDKARDEX AND N.CODIGO_ESTADO <> '05' AND N.CODIGO_DOCUMENTO = '007' LEFT JOIN CABECERA_KARDEX O WITH (NOLOCK) ON A.IDREPOSICION = O.IDREPOSICION AND O.CODIGO_ESTADO <> '05' AND O.CODIGO_DOCUMENTO = '005' LEFT JOIN CABECERA_KARDEX P WITH (NOLOCK) ON O.IDKARDEX = P.IDKARDEX_ORIGEN_TRANSITO_IDKARDEXORIGEN AND P.CODIGO_ESTADO <> '05' AND P.CODIGO_DOCUMENTO = '008' LEFT JOIN CABECERA_KARDEX Q WITH (NOLOCK) ON P.IDKARDEX_DESTINO = Q.IDKARDEX AND Q.CODIGO_ESTADO <> '05' AND Q.CODIGO_DOCUMENTO = '007' WHERE A.IDTIPO NOT IN ( 9 ) AND A.CODIGO_ESTADO <> '05' AND A.IDALMACEN_ORIGEN NOT IN ( 18, 19 ) AND A.IDALMACEN_DESTINO NOT IN ( 18, 19 ) "
        ' The filter is placed between the fixed WHERE conditions and GROUP BY, so it must begin
        ' with AND (or another continuation of the WHERE) and end with a space because GROUP BY
        ' follows it directly; an empty filter leaves only the base conditions.
        strSql += filtro
        ' Every non-aggregated select expression, including each CAST exactly as written, is
        ' listed here, so a column added to the select needs a matching entry; ordering by
        ' IDREPOSICION keeps transfers in number order.
        strSql += "GROUP BY A.IDREPOSICION, C.TIPO, A.GLOSA, D.ESTADO, A.IDTIPO, CAST(A.FECHA_EMISION AS DATE), CAST(G.FECHA_CREACION AS DATE), CAST(G.FECHA AS DATE), CAST(H.FECHA AS DATE), I.ALMACEN, J.ALMACEN, K.IDREPOSICION, CAST(L.FECHA AS DATE), CAST(N.FECHA AS DATE), CAST(O.FECHA AS DATE), CAST(Q.FECHA AS DATE) ORDER BY A.IDREPOSICION "

        Dim Cmd As Common.DbCommand = db.GetSqlStringCommand(strSql)
        Try
            Cmd.CommandTimeout = 100000000
            ' The single SELECT yields one result set, which is why Tables(0) is taken.
            Dim dt As DataTable = db.ExecuteDataSet(Cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
