' Reads, adds, renames and deletes rows in three lookup tables (zones, routes and modules) in SQL
' Server through Enterprise Library's SqlDatabase, which is built from General.Conexion on each
' call, so no state is shared between calls. Each table gets the same four operations. The read
' methods return the first result table with id, name and codigo_estado. The create methods pick
' the next id inside a transaction: they read the current highest id under UPDLOCK and HOLDLOCK,
' then insert with that value plus one. Edit and delete run one parameterized statement in a
' transaction and commit only when exactly one row is affected; any database error is rethrown as
' a plain Exception that keeps only the message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.Common
Imports System.Math
Imports TelviZo.BusinessEntities
Imports SPM.DataAccess
Imports SPM.Comun

''' <summary>
''' Every member is Shared, so callers use the class without creating an instance.
''' </summary>
Public Class Zonificacion_DAO

#Region "Zonificacion"
    ''' <summary>
    ''' Returns every zone row, with no filter and no ORDER BY, so row order is whatever SQL Server
    ''' returns; codigo_estado is read here but never written by this class.
    ''' </summary>
    Public Shared Function traerZonas() As DataTable
        Dim sql As String
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        sql = "select idzona,zona,codigo_estado from distribucion_zonas"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            ' CommandTimeout is in seconds, and the same value is set on every command in this
            ' class.
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Only the message survives; the original exception type, inner exception and stack
            ' trace are not passed on, so callers can only catch a plain Exception.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns True after the new zone row is committed and False if the insert affects a row count
    ''' other than one; database errors are thrown rather than returned as False. Only idzona and
    ''' zona are written.
    ''' </summary>
    Public Shared Function nuevaZona(ByVal zona As String) As Boolean
        Dim codigo As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim cmd As DbCommand
        Dim respuesta As Boolean
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                ' The transaction spans both the id lookup and the insert, so the lock taken by
                ' the lookup is held until Commit or Rollback.
                Dim trans = cn.BeginTransaction

                Try
                    'TRAER EL CORRELATIVO NUMERICO
                    sql = "SELECT TOP 1 idzona from distribucion_zonas WITH (UPDLOCK, HOLDLOCK) order by idzona desc  "
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    ' UPDLOCK with HOLDLOCK keeps the read range locked until the transaction
                    ' ends, so a second concurrent nuevaZona blocks here instead of reading the
                    ' same highest id and inserting a duplicate.
                    Using dr As DbDataReader = db.ExecuteReader(cmd, trans)
                        ' An empty table has no rows, so numbering starts at 1.
                        If dr.HasRows Then
                            Do While dr.Read
                                ' TOP 1 with ORDER BY DESC yields at most one row, so the loop
                                ' runs once; for example, if the highest idzona is 7, codigo
                                ' becomes 8.
                                codigo = dr.Item("idzona") + 1
                            Loop
                        Else
                            codigo = 1
                        End If
                        ' The reader must be closed before the insert runs on the same connection;
                        ' SqlClient does not allow a second command while a reader is open unless
                        ' MARS is enabled.
                        dr.Close()
                    End Using

                    cmd.Dispose()
                    sql = "insert into distribucion_zonas(idzona,zona) values(@1,@2)"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    ' @1 is typed Int and @2 VarChar with no explicit size, so the size is taken
                    ' from the value passed.
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = codigo
                    cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                    cmd.Parameters("@2").Value = zona

                    ' A count other than 1 is treated as failure and rolled back, so the caller
                    ' never sees a half-applied change.
                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        trans.Commit()
                        respuesta = True
                    Else
                        trans.Rollback()
                        respuesta = False
                    End If
                Catch ex As Exception
                    ' Rolls back before rethrowing; the outer Catch then wraps the exception
                    ' again, still keeping only the message.
                    trans.Rollback()
                    respuesta = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' Reached only on the paths that did not throw, so the value is True after a commit and
        ' False after a rollback.
        Return respuesta
    End Function

    ''' <summary>
    ''' Renames one zone by id. If no row has that idzona, for example 99 in a table holding ids 1
    ''' to 8, zero rows are updated, the transaction is rolled back and False is returned.
    ''' </summary>
    Public Shared Function editarZona(ByVal idzona As Integer, ByVal zona As String) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim cmd As DbCommand
        Dim respuesta As Boolean
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim trans = cn.BeginTransaction

                Try
                    ' The parameter order is the reverse of the insert: @1 carries the name and @2
                    ' the id.
                    sql = "update distribucion_zonas set zona=@1 where idzona=@2"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                    cmd.Parameters("@1").Value = zona
                    cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                    cmd.Parameters("@2").Value = idzona

                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        trans.Commit()
                        respuesta = True
                    Else
                        trans.Rollback()
                        respuesta = False
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    respuesta = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return respuesta
    End Function

    ''' <summary>
    ''' Deletes one zone by id, returning True only if exactly one row was removed. A missing id
    ''' deletes nothing, rolls back and returns False.
    ''' </summary>
    Public Shared Function EliminarZona(ByVal idzona As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim cmd As DbCommand
        Dim respuesta As Boolean
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim trans = cn.BeginTransaction

                Try
                    sql = "delete from  distribucion_zonas where idzona=@1"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = idzona

                    ' idzona is matched by equality, so at most one row is expected; if more rows
                    ' matched, the count would not be 1 and the delete would be undone.
                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        trans.Commit()
                        respuesta = True
                    Else
                        trans.Rollback()
                        respuesta = False
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    respuesta = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return respuesta
    End Function
#End Region

#Region "Rutas"
    ''' <summary>
    ''' Returns every route row unfiltered and unordered, with the same columns as the zone query.
    ''' </summary>
    Public Shared Function traerRutas() As DataTable
        Dim sql As String
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        sql = "select idruta,ruta,codigo_estado from DISTRIBUCION_RUTAS"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Renames one route by id. This follows the zone pattern: a missing idruta updates nothing,
    ''' rolls back and returns False, and database errors are thrown.
    ''' </summary>
    Public Shared Function editarRuta(ByVal idruta As Integer, ByVal ruta As String) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim cmd As DbCommand
        Dim respuesta As Boolean
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim trans = cn.BeginTransaction

                Try
                    ' Only the ruta column changes; idruta and codigo_estado are left as they are.
                    sql = "update DISTRIBUCION_RUTAS set ruta=@1 where idruta=@2"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                    cmd.Parameters("@1").Value = ruta
                    cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                    cmd.Parameters("@2").Value = idruta

                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        trans.Commit()
                        respuesta = True
                    Else
                        trans.Rollback()
                        respuesta = False
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    respuesta = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return respuesta
    End Function

    ''' <summary>
    ''' Adds a route with the next free idruta. The parameter named zona holds the route name and is
    ''' written to the ruta column.
    ''' </summary>
    Public Shared Function nuevaRuta(ByVal zona As String) As Boolean
        Dim codigo As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim cmd As DbCommand
        Dim respuesta As Boolean
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim trans = cn.BeginTransaction

                Try
                    'TRAER EL CORRELATIVO NUMERICO
                    sql = "SELECT TOP 1 idruta from DISTRIBUCION_RUTAS WITH (UPDLOCK, HOLDLOCK) order by idruta desc  "
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    Using dr As DbDataReader = db.ExecuteReader(cmd, trans)
                        If dr.HasRows Then
                            Do While dr.Read
                                ' With an existing highest idruta of 12, the new route gets 13; an
                                ' empty table takes the HasRows branch and gets 1.
                                codigo = dr.Item("idruta") + 1
                            Loop
                        Else
                            codigo = 1
                        End If
                        dr.Close()
                    End Using

                    ' The lookup command is disposed before the variable is reused for the insert
                    ' command.
                    cmd.Dispose()
                    sql = "insert into DISTRIBUCION_RUTAS(idruta,ruta) values(@1,@2)"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = codigo
                    cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                    cmd.Parameters("@2").Value = zona

                    ' Commit happens only after the insert reports exactly one row, so the locked
                    ' range is released together with the new row.
                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        trans.Commit()
                        respuesta = True
                    Else
                        trans.Rollback()
                        respuesta = False
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    respuesta = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return respuesta
    End Function

    ''' <summary>
    ''' Deletes one route by id, returning False with a rollback when no row has that idruta.
    ''' </summary>
    Public Shared Function EliminarRuta(ByVal idruta As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim cmd As DbCommand
        Dim respuesta As Boolean
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim trans = cn.BeginTransaction

                Try
                    ' The row is removed outright, so a later nuevaRuta can reuse this id only if
                    ' it was the highest one, because the next id is always taken from the current
                    ' maximum.
                    sql = "delete from  DISTRIBUCION_RUTAS where idruta=@1"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = idruta

                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        trans.Commit()
                        respuesta = True
                    Else
                        trans.Rollback()
                        respuesta = False
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    respuesta = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return respuesta
    End Function

#End Region

#Region "MODULOS"
    ''' <summary>
    ''' Returns every module row unfiltered and unordered, in the same shape as the zone and route
    ''' queries.
    ''' </summary>
    Public Shared Function traerModulos() As DataTable
        Dim sql As String
        Dim db As SqlDatabase
        Dim cmd As DbCommand

        sql = "select idmodulo,modulo,codigo_estado from DISTRIBUCION_MODULOS"

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a module with the next free idmodulo. The parameter named zona carries the module name
    ''' and is written to the modulo column.
    ''' </summary>
    Public Shared Function nuevoModulo(ByVal zona As String) As Boolean
        Dim codigo As Integer
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim cmd As DbCommand
        Dim respuesta As Boolean
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim trans = cn.BeginTransaction

                Try
                    'TRAER EL CORRELATIVO NUMERICO
                    sql = "SELECT TOP 1 idmodulo from DISTRIBUCION_MODULOS WITH (UPDLOCK, HOLDLOCK) order by idmodulo desc  "
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    Using dr As DbDataReader = db.ExecuteReader(cmd, trans)
                        If dr.HasRows Then
                            Do While dr.Read
                                ' For example, with modules 1 to 4 present, codigo becomes 5; if
                                ' module 4 had been deleted earlier, the highest would be 3 and 4
                                ' would be handed out again.
                                codigo = dr.Item("idmodulo") + 1
                            Loop
                        Else
                            codigo = 1
                        End If
                        ' The reader is closed so the same connection and transaction can run the
                        ' insert next.
                        dr.Close()
                    End Using

                    cmd.Dispose()
                    sql = "insert into DISTRIBUCION_MODULOS(idmodulo,modulo) values(@1,@2)"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = codigo
                    cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                    cmd.Parameters("@2").Value = zona

                    ' As with zones and routes, only an affected count of exactly 1 commits; any
                    ' other count rolls back and returns False.
                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        trans.Commit()
                        respuesta = True
                    Else
                        trans.Rollback()
                        respuesta = False
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    respuesta = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return respuesta
    End Function

    Public Shared Function editarModulo(ByVal idmodulo As Integer, ByVal modulo As String) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim cmd As DbCommand
        Dim respuesta As Boolean
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim trans = cn.BeginTransaction

                Try
                    sql = "update DISTRIBUCION_MODULOS set modulo=@1 where idmodulo=@2"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                    cmd.Parameters("@1").Value = modulo
                    cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                    cmd.Parameters("@2").Value = idmodulo

                    ' Because the update is keyed on idmodulo alone, a rename with the same name
                    ' still counts as one affected row and returns True.
                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        trans.Commit()
                        respuesta = True
                    Else
                        trans.Rollback()
                        respuesta = False
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    respuesta = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return respuesta
    End Function
    ''' <summary>
    ''' Deletes one module by id. This uses the same commit-on-one-row rule as the other deletes,
    ''' and errors are rethrown with only their message.
    ''' </summary>
    Public Shared Function EliminarModulo(ByVal idmodulo As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim cmd As DbCommand
        Dim respuesta As Boolean
        Try
            Using cn As DbConnection = db.CreateConnection()
                cn.Open()
                Dim trans = cn.BeginTransaction

                Try
                    sql = "delete from  DISTRIBUCION_MODULOS where idmodulo=@1"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = idmodulo

                    ' Zero affected rows, meaning the id is not present, leads to rollback and a
                    ' False result rather than an exception.
                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        trans.Commit()
                        respuesta = True
                    Else
                        trans.Rollback()
                        respuesta = False
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    respuesta = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return respuesta
    End Function

#End Region
End Class
