' Reads and writes rows of the IMPRESORAS table through Enterprise Library's SqlDatabase, and each
' method opens a fresh connection from General.Conexion(). Inserts and updates share one
' transaction with Auditoria_DAO. If the entity has no audit id yet, one is created first, then a
' movement is logged, and the printer row is changed only after that movement is recorded, so the
' audit rows and the printer row commit or roll back together. Deletion runs in its own
' transaction and writes no audit rows, and the two read methods run outside any transaction.
' Failures reach the caller as a plain Exception that carries only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient


''' <summary>
''' Holds no fields, so each call is independent and builds its own database object and commands.
''' </summary>
Public Class Impresoras_DAO
    ''' <summary>
    ''' Inserts BE as a new printer and returns True only when exactly one row was inserted and the
    ''' transaction was committed. BE.Idauditoria is left set as a side effect.
    ''' </summary>
    Public Function nuevo(ByVal BE As Impresoras_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String = ""
        Dim cmd As Common.DbCommand
        Dim resultado As Boolean
        Try
            ' The Using block closes the connection on every exit path, after the commit or
            ' rollback below has run.
            Using conexion As Common.DbConnection = db.CreateConnection
                conexion.Open()
                Dim tx As Common.DbTransaction = conexion.BeginTransaction
                Try
                    ' An id of 0 means the entity has no audit record yet. Auditoria_DAO.Nuevo
                    ' creates one on the same transaction, and its id is written back into BE.
                    If BE.Idauditoria = 0 Then
                        BE.Idauditoria = Auditoria_DAO.Nuevo("impresoras", tx)
                    End If
                    ' If Auditoria_DAO.Nuevo returns anything not above zero, the insert is
                    ' skipped entirely.
                    If BE.Idauditoria > 0 Then
                        ' The movement text is cut to the first 100 characters. A 150-character
                        ' observation is logged as its first 100, while the full 150 still go into
                        ' the observaciones column below.
                        Dim NuevoMov As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 1, Left(BE.Observaciones, 100), tx)
                        If NuevoMov = True Then
                            ' Values are bound by name, @1 through @7, in the order of the column
                            ' list, and the new row stores the audit id from above.
                            sql = "INSERT INTO IMPRESORAS (marca,idauditoria,uso,observaciones,ruta,codigo,cantidad_columnas) values(@1,@2,@3,@4,@5,@6,@7)"
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                            cmd.Parameters("@1").Value = BE.Marca
                            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                            cmd.Parameters("@2").Value = BE.Idauditoria
                            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.Int))
                            cmd.Parameters("@3").Value = BE.Uso
                            cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                            cmd.Parameters("@4").Value = BE.Observaciones
                            cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.VarChar))
                            cmd.Parameters("@5").Value = BE.Ruta
                            cmd.Parameters.Add(New SqlParameter("@6", SqlDbType.VarChar))
                            cmd.Parameters("@6").Value = BE.Codigo
                            cmd.Parameters.Add(New SqlParameter("@7", SqlDbType.Int))
                            cmd.Parameters("@7").Value = BE.Cantidad_columnas
                            ' Success means exactly one affected row. Any other count also rolls
                            ' back the audit rows written above in this transaction.
                            resultado = db.ExecuteNonQuery(cmd, tx) = 1
                            If resultado = True Then
                                tx.Commit()
                                nuevo = True
                            Else
                                nuevo = False
                                tx.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Resetting the id makes a retry with the same BE create a new audit record
                    ' instead of reusing an id obtained inside the discarded transaction.
                    BE.Idauditoria = 0
                    nuevo = False
                    tx.Rollback()
                    ' Only the message is kept: the original exception type and stack trace are
                    ' dropped, and the outer catch wraps the message once more.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Updates the row whose idimpresora equals BE.Idimpresora. It follows the same audit sequence
    ''' as nuevo, but logs the movement with code 2 and the fixed text MODIFICADO instead of the
    ''' observations.
    ''' </summary>
    Public Function actualizar(ByVal BE As Impresoras_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String = ""
        Dim cmd As Common.DbCommand
        Dim resultado As Boolean
        Try
            Using conexion As Common.DbConnection = db.CreateConnection
                conexion.Open()
                Dim tx As Common.DbTransaction = conexion.BeginTransaction
                Try
                    ' A row saved without an audit id gets one here, and the update below stores
                    ' it through idauditoria=@8.
                    If BE.Idauditoria = 0 Then
                        BE.Idauditoria = Auditoria_DAO.Nuevo("impresoras", tx)
                    End If
                    If BE.Idauditoria > 0 Then
                        Dim NuevoMov As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 2, "MODIFICADO", tx)
                        If NuevoMov = True Then
                            ' The placeholder numbers do not follow column order. @6 is the key in
                            ' the WHERE clause and @7 and @8 come after it, so each value must be
                            ' bound to the matching name below.
                            sql = "update impresoras SET marca=@1 ,observaciones=@2 ,codigo=@3 ,uso=@4 ,ruta=@5 ,cantidad_columnas=@7 ,idauditoria=@8 where idimpresora=@6 "
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                            cmd.Parameters("@1").Value = BE.Marca
                            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                            cmd.Parameters("@2").Value = BE.Observaciones
                            cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            cmd.Parameters("@3").Value = BE.Codigo
                            cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.Int))
                            cmd.Parameters("@4").Value = BE.Uso
                            cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.VarChar))
                            cmd.Parameters("@5").Value = BE.Ruta
                            cmd.Parameters.Add(New SqlParameter("@6", SqlDbType.Int))
                            cmd.Parameters("@6").Value = BE.Idimpresora
                            cmd.Parameters.Add(New SqlParameter("@7", SqlDbType.Int))
                            cmd.Parameters("@7").Value = BE.Cantidad_columnas
                            cmd.Parameters.Add(New SqlParameter("@8", SqlDbType.Int))
                            cmd.Parameters("@8").Value = BE.Idauditoria
                            ' An id with no matching row affects 0 rows. The method then falls
                            ' through to the rollback and returns False, which also discards the
                            ' audit record and movement.
                            resultado = db.ExecuteNonQuery(cmd, tx) = 1
                            If resultado = True Then
                                tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached whenever an earlier check failed. The rollback undoes any audit work
                    ' done in this transaction.
                    tx.Rollback()
                    Return False
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns every printer row as a DataTable, taken from the first table of the returned
    ''' DataSet. A uso of 1 becomes 'ETIQUETA DE PRECIO', and any other value, NULL included,
    ''' becomes 'ETIQUETA DE COMPOSICION'. The codigo and cantidad_columnas columns are not
    ''' selected.
    ''' </summary>
    Public Function traerImpresoras() As DataTable
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String = "select idimpresora,marca,observaciones,case when uso=1 then 'ETIQUETA DE PRECIO' else 'ETIQUETA DE COMPOSICION' end as uso ,ruta,idauditoria from impresoras "
        Dim cmd As Common.DbCommand
        cmd = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads one printer into a new Impresoras_BE. When no row matches, the caller gets that object
    ''' with its default values rather than Nothing.
    ''' </summary>
    Public Function traerimpresoraPoriD(ByVal id As Integer) As Impresoras_BE
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String = "select idimpresora,marca,observaciones,uso,ruta,idauditoria,codigo,cantidad_columnas from impresoras where idimpresora=@1"
        Dim cmd As Common.DbCommand
        cmd = db.GetSqlStringCommand(sql)
        Dim BE As New Impresoras_BE
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id
            Using dr As Common.DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    ' Each row read overwrites every field, so if several rows came back the last
                    ' one would win.
                    While dr.Read
                        ' A NULL column becomes 0 for numeric fields and an empty string for text
                        ' fields.
                        BE.Idimpresora = IIf(IsDBNull(dr("idimpresora")) = True, 0, dr("idimpresora"))
                        BE.Idauditoria = IIf(IsDBNull(dr("idauditoria")) = True, 0, dr("idauditoria"))
                        BE.Marca = IIf(IsDBNull(dr("marca")) = True, "", dr("marca"))
                        BE.Observaciones = IIf(IsDBNull(dr("observaciones")) = True, "", dr("observaciones"))
                        BE.Ruta = IIf(IsDBNull(dr("ruta")) = True, "", dr("ruta"))
                        BE.Uso = IIf(IsDBNull(dr("uso")) = True, 0, dr("uso"))
                        BE.Codigo = IIf(IsDBNull(dr("codigo")) = True, "", dr("codigo"))
                        BE.Cantidad_columnas = IIf(IsDBNull(dr("cantidad_columnas")) = True, 0, dr("cantidad_columnas"))
                    End While
                    Return BE
                End If
            End Using
            ' Reached only when the reader had no rows, so BE is still untouched.
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the printer with the given id in its own transaction and returns True only when
    ''' exactly one row was removed. Unlike nuevo and actualizar, it writes no audit record or
    ''' movement. An id with no row deletes nothing, is rolled back and returns False.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String
        Dim cmd As Common.DbCommand
        Dim resultado As Boolean
        Dim exito As Boolean = False
        Try
            Using conexion As Common.DbConnection = db.CreateConnection
                conexion.Open()
                Dim tx As Common.DbTransaction = conexion.BeginTransaction
                Try
                    sql = "delete from impresoras where idimpresora=@1"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = id
                    resultado = db.ExecuteNonQuery(cmd, tx) = 1
                    If resultado = True Then
                        tx.Commit()
                        exito = True
                    Else
                        tx.Rollback()
                        exito = False
                    End If
                Catch ex As Exception
                    exito = False
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' exito stays False unless the commit ran. Exceptions never reach this line because both
        ' catch blocks rethrow.
        Return exito
    End Function


End Class
