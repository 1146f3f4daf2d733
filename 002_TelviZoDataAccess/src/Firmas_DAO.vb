' Reads and writes signature images in the firmas_imagenes table using Enterprise Library's
' SqlDatabase over the General.Conexion connection string. nuevo, actualizar and eliminar share
' one pattern: open a connection, begin a transaction, and reuse or create an audit id with
' Auditoria_DAO.Nuevo. Each then logs a movement with Nuevo_Movimientos (code 1 for insert, 2 for
' update, 5 for delete) and runs its statement on the same transaction. The change is committed
' only when exactly one row is affected. traerFirmas and the two buscar methods filter by the
' "idempresa" app setting. Every failure is rethrown as a plain Exception that keeps only the
' message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Public Class Firmas_DAO
    Public Function nuevo(ByVal BE As Firmas_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Dim resultado As Boolean

        Try
            Using connection As DbConnection = db.CreateConnection
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction

                Try
                    ' An id of 0 means the signature has no audit header yet. A new one is created
                    ' inside this transaction and written back onto BE, so the caller sees the id.
                    If BE.Idauditoria = 0 Then BE.Idauditoria = Auditoria_DAO.Nuevo("firmas_imagenes", transaction)

                    ' If no positive audit id is obtained, or the movement is not logged, nothing
                    ' is inserted and resultado stays False.
                    If BE.Idauditoria > 0 Then
                        'registramos el movimiento de auditoria
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 1, "", transaction) Then


                            sql = "insert into firmas_imagenes (idempresa,codigo_usuario,imagen,idauditoria) values(@1,@2,@3,@4)"

                            Dim comm As DbCommand = db.GetSqlStringCommand(sql)
                            ' CommandTimeout is in seconds, so this value puts no practical limit
                            ' on how long the statement can run.
                            comm.CommandTimeout = 100000000


                            comm.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                            comm.Parameters("@1").Value = BE.Idempresa

                            comm.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            comm.Parameters("@2").Value = BE.Codigo_usuario

                            ' The signature bytes are sent as SQL Image data.
                            comm.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.Image))
                            comm.Parameters("@3").Value = BE.Imagen

                            comm.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Int))
                            comm.Parameters("@4").Value = BE.Idauditoria

                            ' The insert must affect exactly one row. On any other count the
                            ' rollback also discards the audit header and movement written above.
                            If db.ExecuteNonQuery(comm, transaction) = 1 Then
                                transaction.Commit()

                                resultado = True
                            Else
                                resultado = False
                                transaction.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' The rollback removes any audit header created in this call, so the id is
                    ' cleared and a retry with the same BE will create a new one.
                    BE.Idauditoria = 0
                    resultado = False
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using
            Return resultado


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Function actualizar(ByVal BE As Firmas_BE) As Boolean
        Dim sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)

        Try
            Using connection As DbConnection = db.CreateConnection
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction

                Try
                    ' This follows the same audit-first pattern as nuevo, but logs movement code
                    ' 2.
                    If BE.Idauditoria = 0 Then BE.Idauditoria = Auditoria_DAO.Nuevo("FIRMAS_IMAGENES", transaction)

                    If BE.Idauditoria > 0 Then
                        'registramos el movimiento de auditoria
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 2, "", transaction) Then

                            ' Rows are matched on idfirma alone. The company and user columns are
                            ' overwritten with BE's values, so both must be set on BE, not only
                            ' the image.
                            sql = "update FIRMAS_IMAGENES set imagen=@1,idempresa=@2,codigo_usuario=@3 where idfirma=@4"

                            Dim comm As DbCommand = db.GetSqlStringCommand(sql)
                            comm.CommandTimeout = 100000000

                            comm.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Image))
                            comm.Parameters("@1").Value = BE.Imagen


                            comm.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int))
                            comm.Parameters("@2").Value = BE.Idempresa


                            comm.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                            comm.Parameters("@3").Value = BE.Codigo_usuario


                            comm.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Int))
                            comm.Parameters("@4").Value = BE.Idfirma


                            ' The transaction is committed only when exactly one row was updated.
                            ' When idfirma matches no row, control falls through to the rollback
                            ' below.
                            If db.ExecuteNonQuery(comm, transaction) = 1 Then
                                transaction.Commit()
                                Return True
                            End If

                        End If
                    End If
                    ' This is reached when the audit id is not positive, the movement fails, or
                    ' the row count is not 1. The rollback discards any audit rows written in this
                    ' call.
                    transaction.Rollback()
                    Return False

                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Function traerFirmas() As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        ' The left join keeps signatures whose codigo_usuario has no matching user, with usuario
        ' as NULL. The nolock hints let the read proceed without waiting on writers, so it may see
        ' uncommitted data.
        Dim sql As String = "select idfirma,imagen,nombre as usuario from firmas_imagenes a with (nolock) left join sys_usuarios b with(nolock) on a.codigo_usuario= b.codigo_usuario where idempresa=@1"

        Dim comm As DbCommand = db.GetSqlStringCommand(sql)
        Try
            comm.CommandTimeout = 100000000

            comm.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            ' The company id comes from configuration as a string and is set as the value of an
            ' Int parameter.
            comm.Parameters("@1").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")
            ' Only the first result table is returned; the query produces a single one.
            Return db.ExecuteDataSet(comm).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Function traerSeparacionPoriD(ByVal id As Integer) As Firmas_BE
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = "  "

        Dim comm As DbCommand = db.GetSqlStringCommand(sql)
        Dim fila As New Firmas_BE

        Try
            comm.CommandTimeout = 100000000

            Using reader As DbDataReader = db.ExecuteReader(comm)
                If reader.HasRows = True Then
                    Do While reader.Read

                    Loop
                    Return fila
                End If
                Return fila

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Function eliminar(ByVal id As Integer, ByVal idauditoria As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String



        Try
            Using connection As DbConnection = db.CreateConnection
                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction


                Try
                    If idauditoria = 0 Then idauditoria = Auditoria_DAO.Nuevo(" ", transaction)

                    If idauditoria > 0 Then

                        ' The delete movement is logged before the statement runs, in the same
                        ' transaction, so a rollback discards it along with the delete.
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, " ", transaction) Then


                            sql = " "

                            Dim comm As DbCommand = db.GetSqlStringCommand(sql)
                            comm.CommandTimeout = 100000000
                            ' As in the other write methods, the change is committed only when
                            ' exactly one row is affected.
                            If db.ExecuteNonQuery(comm, transaction) = 1 Then
                                transaction.Commit()
                                Return True
                            End If

                        End If

                    End If
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' An empty Firmas_BE is returned when no row matches, never Nothing. If several rows match,
    ''' the image from the last row read is kept.
    ''' </summary>
    Public Function buscarFirmaPorUsuario(codigo_usuario As String) As Firmas_BE
        Try
            Dim db As New SqlDatabase(General.Conexion)
            ' Only the image column is selected, so every other field of the returned object keeps
            ' its default value.
            Dim sql As String = "select imagen from firmas_imagenes where idempresa=@1 and codigo_usuario=@2"
            Dim respuesta As New Firmas_BE
            Dim comm As DbCommand = db.GetSqlStringCommand(sql)
            comm.CommandTimeout = 100000000
            comm.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            comm.Parameters("@1").Value = Configuration.ConfigurationManager.AppSettings("idempresa")
            comm.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
            comm.Parameters("@2").Value = codigo_usuario

            Using reader As DbDataReader = db.ExecuteReader(comm)
                If reader.HasRows Then
                    Do While reader.Read
                        'CARGAMOS LOS DATOS
                        respuesta.Imagen = IIf(IsDBNull(reader("imagen")) = True, Nothing, reader("imagen"))
                    Loop
                    'RETORNAMOS
                    Return respuesta
                End If
                'RETORNAMOS
                Return respuesta
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' A matching row fills the image, user, company, audit and id fields. With no match, an empty
    ''' object is returned.
    ''' </summary>
    Public Function buscarFirmaPorID(idfirma As Integer) As Firmas_BE
        Try
            Dim db As New SqlDatabase(General.Conexion)
            Dim sql As String = "select idfirma,imagen,idempresa,codigo_usuario,idauditoria from firmas_imagenes where idempresa=@1 and idfirma=@2"
            Dim respuesta As New Firmas_BE
            Dim comm As DbCommand = db.GetSqlStringCommand(sql)
            comm.CommandTimeout = 100000000
            comm.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            comm.Parameters("@1").Value = Configuration.ConfigurationManager.AppSettings("idempresa")
            comm.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
            comm.Parameters("@2").Value = idfirma

            Using reader As DbDataReader = db.ExecuteReader(comm)
                If reader.HasRows Then
                    Do While reader.Read
                        'CARGAMOS LOS DATOS
                        respuesta.Imagen = IIf(IsDBNull(reader("imagen")) = True, Nothing, reader("imagen"))
                        ' A NULL column is mapped to Nothing. Because IIf evaluates both branches,
                        ' the column is read twice, which has no side effect on the reader.
                        respuesta.Codigo_usuario = IIf(IsDBNull(reader("codigo_usuario")) = True, Nothing, reader("codigo_usuario"))
                        respuesta.Idempresa = IIf(IsDBNull(reader("idempresa")) = True, Nothing, reader("idempresa"))
                        respuesta.Idauditoria = IIf(IsDBNull(reader("idauditoria")) = True, Nothing, reader("idauditoria"))
                        respuesta.Idfirma = IIf(IsDBNull(reader("idfirma")) = True, Nothing, reader("idfirma"))
                    Loop
                    'RETORNAMOS
                    Return respuesta
                End If
                'RETORNAMOS
                Return respuesta
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
