' Maintains the m_tipo_embarque table with an insert, an update, a full listing, a lookup by id
' and an annul that sets codigo_estado to '02'. Each write opens its own connection and
' transaction and gets or reuses an audit id from Auditoria_DAO.Nuevo. It then records a movement
' with Auditoria_DAO.Nuevo_Movimientos under that same transaction, runs its statement, and
' commits only when exactly one row is affected. nuevo passes movement code 1, actualizar passes 2
' and anular passes 5. Reads go through SqlDatabase without a transaction, and every failure is
' rethrown as a plain Exception holding only the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Public Class TipoEmbarque_DAO

    ''' <summary>
    ''' Inserts a new m_tipo_embarque row and returns True only when the audit entry, the movement
    ''' and the insert all succeed inside one transaction.
    ''' </summary>
    Public Function nuevo(ByVal BE As BusinessEntities.TipoEmbarque_BE) As Boolean


        Dim sqlComand As System.Data.Common.DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())

        Dim data As Integer
        Dim consulta As String = ""
        Dim rpta As Boolean

        Try
            Using connection As System.Data.Common.DbConnection = db.CreateConnection()
                connection.Open()

                Dim transaction As System.Data.Common.DbTransaction = connection.BeginTransaction()
                Try

                    ' The incoming audit id is forced to zero, so the check below always passes
                    ' and every insert gets a new audit record, whatever the caller set.
                    BE.idauditoria = 0
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("M_TIPO_EMBARQUE", transaction)
                    End If


                    ' If Auditoria_DAO.Nuevo returns a non-positive id, or Nuevo_Movimientos
                    ' returns False, the insert is skipped and rpta stays False.
                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, "", transaction) Then
                            consulta = ""
                            consulta = "insert into m_tipo_embarque (" & _
                            "concepto,abreviado,idauditoria,codigo_estado" & _
                            ") " & _
                            "values(@concepto,@abreviado,@idauditoria,@codigo_estado);"


                            sqlComand = db.GetSqlStringCommand(consulta)
                            sqlComand.CommandTimeout = 100000000

                            sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@concepto", GetType(String)))
                            ' If() replaces a Nothing string with an empty string, so the column
                            ' receives '' instead of Nothing.
                            sqlComand.Parameters("@concepto").Value = If(BE.concepto, "")
                            sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@abreviado", GetType(String)))
                            sqlComand.Parameters("@abreviado").Value = If(BE.abreviado, "")
                            sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idauditoria", GetType(Integer)))
                            sqlComand.Parameters("@idauditoria").Value = BE.idauditoria
                            sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@codigo_estado", GetType(String)))
                            sqlComand.Parameters("@codigo_estado").Value = If(BE.codigo_estado, "")

                            ' Any count other than one rolls back the whole transaction, including
                            ' whatever the audit calls wrote through it.
                            If db.ExecuteNonQuery(sqlComand, transaction) = 1 Then
                                transaction.Commit()
                                rpta = True
                            Else
                                rpta = False
                                transaction.Rollback()
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' The rollback runs before the rethrow, so the audit calls and the insert are
                    ' undone together before the error reaches the caller.
                    rpta = False
                    transaction.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

        Return rpta


    End Function

    ''' <summary>
    ''' Updates the row identified by BE.idTipo_Embarque with the entity's text fields and audit id,
    ''' and returns True only when exactly one row changes.
    ''' </summary>
    Public Function actualizar(ByVal BE As BusinessEntities.TipoEmbarque_BE) As Boolean

        Dim sqlComand As System.Data.Common.DbCommand

        Dim rpta As Boolean
        Dim consulta As String = ""

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Try
            Using connection As System.Data.Common.DbConnection = db.CreateConnection()
                connection.Open()

                Dim transaction As System.Data.Common.DbTransaction = connection.BeginTransaction()
                Try

                    ' Unlike nuevo, this keeps an existing audit id. Only an entity with
                    ' idauditoria 0 gets a new audit record, and that new id is written back into
                    ' BE.
                    If BE.idauditoria = 0 Then
                        BE.idauditoria = Auditoria_DAO.Nuevo("m_tipo_embarque", transaction)
                    End If

                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, "", transaction) Then


                            ' idauditoria is part of the SET list, so a newly created audit id is
                            ' stored on the row.
                            consulta = "update m_tipo_embarque set concepto=@concepto,abreviado=@abreviado,codigo_estado=@codigo_estado,idauditoria=@idauditoria where idtipo_embarque=@idtipo_embarque "

                            sqlComand = db.GetSqlStringCommand(consulta)

                            sqlComand.CommandTimeout = 100000000

                            sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@concepto", GetType(String)))
                            sqlComand.Parameters("@concepto").Value = If(BE.concepto, "")
                            sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@abreviado", GetType(String)))
                            sqlComand.Parameters("@abreviado").Value = If(BE.abreviado, "")
                            sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@codigo_estado", GetType(String)))
                            sqlComand.Parameters("@codigo_estado").Value = If(BE.codigo_estado, "")
                            sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idauditoria", GetType(Integer)))
                            sqlComand.Parameters("@idauditoria").Value = BE.idauditoria
                            sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@idtipo_embarque", GetType(Integer)))
                            sqlComand.Parameters("@idtipo_embarque").Value = BE.idTipo_Embarque

                            ' An id that matches no row affects 0 rows. In that case the
                            ' transaction is rolled back, including the audit movement, and False
                            ' is returned.
                            If db.ExecuteNonQuery(sqlComand, transaction) = 1 Then
                                transaction.Commit()

                                rpta = True
                            Else

                                transaction.Rollback()

                                rpta = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    transaction.Rollback()
                    rpta = False
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

        Return rpta

    End Function
    ''' <summary>
    ''' Returns every row of m_tipo_embarque ordered by id, including annulled ones, because no
    ''' codigo_estado filter is applied.
    ''' </summary>
    Public Function traerTodos() As DataTable

        Dim sqlComand As System.Data.Common.DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        ' with (nolock) reads without taking shared locks, so rows from uncommitted transactions
        ' may appear.
        Dim consulta As String = "select idtipo_embarque,concepto,abreviado,codigo_estado,idauditoria from m_tipo_embarque with (nolock) order by idtipo_embarque asc"
        sqlComand = db.GetSqlStringCommand(consulta)
        Try
            sqlComand.CommandTimeout = 100000000

            ' Tables(0) is the single result set that the select produces.
            Return db.ExecuteDataSet(sqlComand).Tables(0)

        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    Public Function traerPoriD(id As Int32) As BusinessEntities.TipoEmbarque_BE
        Dim sqlComand As System.Data.Common.DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        ' isnull supplies defaults for NULL columns: '' for the text columns, '01' for
        ' codigo_estado and 0 for idauditoria. The entity fill therefore sees no NULLs in those
        ' columns.
        Dim consulta As String = "select idtipo_embarque,concepto=isnull(concepto,''),abreviado=isnull(abreviado,''),codigo_estado=isnull(codigo_estado,'01'),idauditoria=isnull(idauditoria,0) from m_tipo_embarque with(nolock) where idtipo_embarque=@1"
        sqlComand = db.GetSqlStringCommand(consulta)
        sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", GetType(Integer)))
        sqlComand.Parameters("@1").Value = id
        Dim be As New BusinessEntities.TipoEmbarque_BE
        Try
            sqlComand.CommandTimeout = 100000000

            ' be is returned after Util.llenaEntidad fills it from the result table.
            Util.llenaEntidad(be, db.ExecuteDataSet(sqlComand).Tables(0))
            Return be
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Marks a row as annulled by setting codigo_estado to '02' and recording movement 5. Returns
    ''' True only after a commit on exactly one updated row.
    ''' </summary>
    Public Function anular(id As Integer, idauditoria As Integer) As Boolean

        Dim sqlComand As System.Data.Common.DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim consulta As String
        Try
            Using connection As System.Data.Common.DbConnection = db.CreateConnection()
                connection.Open()
                Dim transaction As System.Data.Common.DbTransaction = connection.BeginTransaction()
                Try

                    ' idauditoria is a ByVal copy, so replacing it with a new audit id here does
                    ' not change the caller's value.
                    If idauditoria = 0 Then
                        idauditoria = Auditoria_DAO.Nuevo("m_tipo_embarque", transaction)
                    End If
                    If idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, "", transaction) Then
                            consulta = "update m_tipo_embarque set codigo_estado='02',idauditoria=@1 where idtipo_embarque=@2"
                            sqlComand = db.GetSqlStringCommand(consulta)
                            sqlComand.CommandTimeout = 100000000
                            sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", GetType(Integer)))
                            sqlComand.Parameters("@1").Value = idauditoria
                            sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", GetType(Integer)))
                            sqlComand.Parameters("@2").Value = id
                            If db.ExecuteNonQuery(sqlComand, transaction) = 1 Then
                                transaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' This point is reached when the audit id is not positive, the movement fails,
                    ' or the update touches a number of rows other than one. In each case the
                    ' transaction rolls back and the method returns False.
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function
End Class
