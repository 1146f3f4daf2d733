' Reads and writes price-type rows in m_precios through the Enterprise Library SqlDatabase; every
' method is Shared, so no instance state is kept between calls. The two write methods share one
' pattern. They open a connection and transaction, create an audit header under "M_PRECIOS" when
' the entity's Idauditoria is 0, and log an audit movement. They then run one statement and commit
' only when exactly one row is affected. Whenever a write does not commit, the entity's
' Idauditoria is put back to the value it had on entry. The reads use nolock hints and run outside
' any transaction.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Data

Public Class TipoPrecio_DAO

    ''' <summary>
    ''' Inserts a new price type under a key derived inside the same transaction and, unlike the
    ''' update, stores the audit header id in the new row's idauditoria column.
    ''' </summary>
    Public Shared Function nuevo(ByVal be As TipoPrecio_BE) As Boolean

        Dim db As New SqlDatabase(General.Conexion())
        Dim dbCommand As Common.DbCommand
        Dim sSQL As String = ""
        Dim resultado As Boolean = False
        Dim id As Integer = 0
        Dim idAuditoriaPrevia As Integer = be.Idauditoria
        Try
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tc As Common.DbTransaction
                tc = cn.BeginTransaction
                Try
                    If be.Idauditoria = 0 Then be.Idauditoria = Auditoria_DAO.Nuevo("M_PRECIOS", tc)
                    If be.Idauditoria > 0 Then
                        Dim resp As Boolean
                        resp = Auditoria_DAO.Nuevo_Movimientos(be.Idauditoria, 1, "NUEVO TIPO PRECIO", tc)

                        If resp = True Then
                           
                            ' updlock with holdlock keeps the lock until commit or rollback, so
                            ' concurrent inserts cannot pick the same key. Example: highest
                            ' idprecio 7 gives 8; an empty table gives 1.
                            sSQL = "SELECT TOP 1 idprecio FROM m_precios with (updlock, holdlock) order by idprecio desc "
                            dbCommand = db.GetSqlStringCommand(sSQL)

                            dbCommand.CommandTimeout = 100000000
                            ' The reader must be closed before the insert runs on the same
                            ' connection, and the Using block ensures that.
                            Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand, tc)
                                If dr.HasRows Then
                                    While dr.Read
                                        id = dr("idprecio") + 1
                                    End While
                                Else
                                    id = 1
                                End If
                            End Using
                            sSQL = ""
                            dbCommand.Dispose()


                            sSQL = "insert into m_precios (idprecio,descripcion,identificador,incluye_impuesto,idauditoria) values(@1,@2,@3,@4,@5)"


                            dbCommand = db.GetSqlStringCommand(sSQL)
                            dbCommand.CommandTimeout = 100000000
                            dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            dbCommand.Parameters("@1").Value = id
                            dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            ' Nothing values are sent as empty strings, so these columns receive
                            ' '' rather than NULL.
                            dbCommand.Parameters("@2").Value = If(be.Descripcion, "")
                            dbCommand.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            dbCommand.Parameters("@3").Value = If(be.Identificador, "")
                            dbCommand.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                            dbCommand.Parameters("@4").Value = If(be.Impuesto, "")
                            dbCommand.Parameters.Add(New SqlParameter("@5", SqlDbType.Int))
                            dbCommand.Parameters("@5").Value = be.Idauditoria
                            ' Exactly one affected row commits; any other count rolls back the
                            ' audit entries with the insert.
                            resp = db.ExecuteNonQuery(dbCommand, tc) = 1
                            If resp = True Then
                                tc.Commit()
                                resultado = True
                            Else
                                tc.Rollback()
                                resultado = False
                            End If

                        End If
                    End If
                Catch ex As Exception
                    tc.Rollback()
                    be.Idauditoria = idAuditoriaPrevia
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' Covers the paths that return False without an exception, including a failed audit step,
        ' so the caller's entity does not keep a header id from uncommitted work.
        If Not resultado Then be.Idauditoria = idAuditoriaPrevia
        Return resultado

    End Function
    ''' <summary>
    ''' Loads one price type; when no row matches, a new TipoPrecio_BE with its default values is
    ''' returned rather than Nothing.
    ''' </summary>
    Public Shared Function traerPrecioPorID(ByVal idprecio As Integer) As TipoPrecio_BE
        Dim sSQL As String
        Dim db As New SqlDatabase(General.Conexion())
        ' nolock lets this read see uncommitted changes from other transactions without waiting on
        ' their locks.
        sSQL = "SELECT  idprecio,descripcion,identificador,incluye_impuesto,idauditoria from m_precios with (nolock) where idprecio=@1"
        Dim dbCommand As Common.DbCommand
        dbCommand = db.GetSqlStringCommand(sSQL)
        Dim be As New TipoPrecio_BE
        Dim dr As Common.DbDataReader
        Try
            dbCommand.CommandTimeout = 100000000
            dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            dbCommand.Parameters("@1").Value = idprecio

            dr = db.ExecuteReader(dbCommand)
            Using dr
                If dr.HasRows Then
                    ' If several rows matched, the last one read fills the object.
                    While dr.Read


                        ' NULL text columns are given "" here; NULL numeric columns are given 0.
                        be.Descripcion = IIf(IsDBNull(dr("descripcion")), "", dr("descripcion"))

                        be.Identificador = IIf(IsDBNull(dr("identificador")), "", dr("identificador"))
                        be.Impuesto = IIf(IsDBNull(dr("incluye_impuesto")), "", dr("incluye_impuesto"))
                        be.Idauditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        be.Idprecio = IIf(IsDBNull(dr("idprecio")), 0, dr("idprecio"))
                    End While
                    Return be
                End If
            End Using
            Return be
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns every price type as the first table of the result, read with nolock so it neither
    ''' waits on nor holds locks.
    ''' </summary>
    Public Shared Function traerPrecios() As DataTable
        Dim sSQL As String
        sSQL = "SELECT  idprecio,descripcion,identificador,incluye_impuesto,idauditoria from m_precios with (nolock) "
        Dim db As New SqlDatabase(General.Conexion())
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            dbCommand.CommandTimeout = 100000000            
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Updates descripcion, identificador and incluye_impuesto of one price type by Idprecio,
    ''' leaving the row's idauditoria column unchanged. The entity's Descripcion is the text logged
    ''' with the audit movement.
    ''' </summary>
    Public Shared Function actualiza(ByVal be As TipoPrecio_BE) As Boolean
        Dim sSQL As String = ""
        Dim db As New SqlDatabase(General.Conexion())
        Dim dbCommand As Common.DbCommand
        Dim idAuditoriaPrevia As Integer = be.Idauditoria
        Try
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tc As Common.DbTransaction
                tc = cn.BeginTransaction
                Try
                    ' A header is created only when the caller passes 0, and it is registered
                    ' under "M_PRECIOS".
                    If be.Idauditoria = 0 Then be.Idauditoria = Auditoria_DAO.Nuevo("M_PRECIOS", tc)
                    If be.Idauditoria > 0 Then
                        Dim resp As Boolean = Auditoria_DAO.Nuevo_Movimientos(be.Idauditoria, 2, be.Descripcion, tc)
                        If resp = True Then
                            sSQL = "UPDATE m_precios SET descripcion=@1," & _
                                    "identificador=@2," & _
                                    "incluye_impuesto=@3 WHERE idprecio=@4"
                            dbCommand = db.GetSqlStringCommand(sSQL)
                            dbCommand.CommandTimeout = 100000000
                            dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                            dbCommand.Parameters("@1").Value = If(be.Descripcion, "")
                            dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            dbCommand.Parameters("@2").Value = If(be.Identificador, "")
                            dbCommand.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            dbCommand.Parameters("@3").Value = If(be.Impuesto, "")
                            dbCommand.Parameters.Add(New SqlParameter("@4", SqlDbType.Int))
                            dbCommand.Parameters("@4").Value = be.Idprecio
                            ' Commit and True happen only for exactly one affected row; every
                            ' other path drops to the rollback below.
                            resp = db.ExecuteNonQuery(dbCommand, tc) = 1
                            If resp = True Then
                                tc.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit header or movement fails or the update matches no
                    ' row; the header id is restored so the caller does not keep one that was
                    ' rolled back.
                    tc.Rollback()
                    be.Idauditoria = idAuditoriaPrevia
                    Return False
                Catch ex As Exception
                    tc.Rollback()
                    be.Idauditoria = idAuditoriaPrevia
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
