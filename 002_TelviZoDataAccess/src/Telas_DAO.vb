' Writes records of m_insumos_linea_proveedor and pairs each insert or delete with an audit entry
' made through Auditoria_DAO inside the same transaction. A write first reuses or creates an audit
' id, then logs a movement (1 for the insert, 5 for the delete), and only if both succeed runs the
' data statement; the audit rows and the data change therefore commit or roll back together. The
' insert reads the new identity on the same transaction and stores it on the entity. The
' composition update runs without an audit entry, and the two read methods run their query text
' without a transaction.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports System.Data.SqlClient
Public Class Telas_DAO

    ''' <summary>
    ''' Returns BE.Idtela: the new identity after a committed insert, 0 after an exception, and the
    ''' incoming value when the audit steps do not succeed or the insert does not affect exactly one
    ''' row.
    ''' </summary>
    Public Function nuevo(ByVal BE As Telas_BE) As Integer
        Dim query As String = ""
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Try
            Using con As DbConnection = db.CreateConnection()
                con.Open()
                Dim AccesoDatos As DbTransaction = con.BeginTransaction()
                Try
                    ' The created audit id is written back onto BE, so the caller sees it and a
                    ' later call with the same entity reuses it instead of creating another.
                    If BE.Idauditoria = 0 Then BE.Idauditoria = Auditoria_DAO.Nuevo("m_insumos_linea_proveedor", AccesoDatos)
                    If BE.Idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 1, "", AccesoDatos) Then
                            ' codigo_empresa is fixed to '01' in the statement text, and the
                            ' identity column is not supplied, so the database assigns it.
                            query = "insert into m_insumos_linea_proveedor(idpersona,descripcion,composicion,idcategoria," & _
                                     "idlinea,codigo_empresa,codigo_estado) " & _
                                     "values(@2,@3,@4,@5,@6,'01',@7) "
                            dbCommand = db.GetSqlStringCommand(query)
                            dbCommand.CommandTimeout = 100000000
                            dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            dbCommand.Parameters("@1").Value = BE.Idtela

                            dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
                            dbCommand.Parameters("@2").Value = BE.Idpersona

                            dbCommand.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                            dbCommand.Parameters("@3").Value = BE.Descripcion

                            dbCommand.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                            dbCommand.Parameters("@4").Value = BE.Composicion

                            dbCommand.Parameters.Add(New SqlParameter("@5", SqlDbType.Int))
                            dbCommand.Parameters("@5").Value = BE.Idcategoria

                            dbCommand.Parameters.Add(New SqlParameter("@6", SqlDbType.Int))
                            dbCommand.Parameters("@6").Value = BE.Idlinea

                            dbCommand.Parameters.Add(New SqlParameter("@7", SqlDbType.VarChar))
                            dbCommand.Parameters("@7").Value = BE.Codigo_estado


                            If db.ExecuteNonQuery(dbCommand, AccesoDatos) = 1 Then
                                dbCommand.Dispose()
                                ' @@IDENTITY returns the last identity value generated on this
                                ' connection in any scope, including any made by triggers, and it
                                ' runs on the same transaction as the insert.
                                query = "SELECT @@IDENTITY"
                                dbCommand = db.GetSqlStringCommand(query)
                                dbCommand.CommandTimeout = 100000000
                                ' Commit happens only after the id is read, so the audit rows, the
                                ' insert and the returned id belong to one unit of work.
                                BE.Idtela = CInt(db.ExecuteScalar(dbCommand, AccesoDatos))
                                AccesoDatos.Commit()
                            Else
                                AccesoDatos.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' The entity is reset to 0 before the rethrow, so a caller that catches the
                    ' exception can still inspect BE and see that no row was saved.
                    BE.Idtela = 0
                    AccesoDatos.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return BE.Idtela
    End Function

    ''' <summary>
    ''' Sets composicion on the row whose codigo_insumos_linea_proveedor matches, requiring exactly
    ''' one affected row; a key that matches no rows or two rows gives a count other than 1, so the
    ''' change is rolled back and False is returned.
    ''' </summary>
    Public Function actualizarComposicion(ByVal BE As Telas_BE) As Boolean
        Dim query As String = ""
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Try
            Using con As DbConnection = db.CreateConnection()
                con.Open()
                Dim AccesoDatos As DbTransaction = con.BeginTransaction()
                Try
                    query = "update m_insumos_linea_proveedor set composicion=@2 where codigo_insumos_linea_proveedor=@1 "
                    dbCommand = db.GetSqlStringCommand(query)
                    dbCommand.CommandTimeout = 100000000

                    dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                    dbCommand.Parameters("@1").Value = BE.codigo_insumos_linea_proveedor

                    dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                    dbCommand.Parameters("@2").Value = BE.Composicion

                    If db.ExecuteNonQuery(dbCommand, AccesoDatos) = 1 Then
                        AccesoDatos.Commit()
                        Return True
                    Else
                        AccesoDatos.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    AccesoDatos.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs through ExecuteDataSet on a connection the library opens and closes itself, with no
    ''' transaction, and returns only the first table of the result.
    ''' </summary>
    Public Function traerSeparaciones(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim query As String = " "
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(query)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' When no exception occurs, the caller always gets a new Telas_BE instance, never Nothing,
    ''' whether or not the reader returns rows; the Using block disposes the reader in both cases.
    ''' </summary>
    Public Function traerSeparacionPoriD(ByVal id As Integer) As Telas_BE
        Dim query As String = "  "
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim BE As Telas_BE
        Dim dbCommand As DbCommand
        dbCommand = db.GetSqlStringCommand(query)
        BE = New Telas_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using entidad As DbDataReader = db.ExecuteReader(dbCommand)
                If entidad.HasRows Then
                    While entidad.Read()

                    End While
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Follows the insert's audit pattern with movement type 5: reuse idauditoria when non-zero,
    ''' otherwise create one, then commit only when the statement affects exactly one row.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer, ByVal idauditoria As Integer) As Boolean
        Dim query As String
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim dbCommand As DbCommand
        Try
            Using con As DbConnection = db.CreateConnection()
                con.Open()
                Dim AccesoDatos As DbTransaction = con.BeginTransaction
                Try
                    If idauditoria = 0 Then idauditoria = Auditoria_DAO.Nuevo(" ", AccesoDatos)
                    If idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, " ", AccesoDatos) Then
                            query = " "
                            dbCommand = db.GetSqlStringCommand(query)
                            dbCommand.CommandTimeout = 100000000

                            If db.ExecuteNonQuery(dbCommand, AccesoDatos) = 1 Then
                                AccesoDatos.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit id is not positive, when logging the movement returns
                    ' False, or when the affected-row count is not 1; in each case the audit rows
                    ' written so far are undone too.
                    AccesoDatos.Rollback()
                    Return False
                Catch ex As Exception
                    AccesoDatos.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
