' Saves and reads photo rows in the produccion_fotos table, each one linked to an audit record.
' nuevo and actualizar first make sure BE carries an audit id, creating one through
' Auditoria_DAO.Nuevo when it is 0. They then log an audit movement and write the row only if that
' logging returns True, all on the caller's transaction. Both return 0 when any step does not
' complete. Obtener reads a single row without a transaction.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

Public Class Foto_Produccion_DAO

    ''' <summary>
    ''' Returns the new photo id. It returns 0 when no positive audit id is available, the movement
    ''' is not recorded, or the insert does not affect exactly one row.
    ''' </summary>
    Public Shared Function nuevo(ByVal BE As TelviZo.BusinessEntities.foto_produccion_be, transaction As System.Data.Common.DbTransaction) As Integer
        Dim _Sql As String = ""
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim objComando As DbCommand
        Dim Result As Integer
        Result = 0
        Try
            If BE.idauditoria = 0 Then
                ' The new audit id is written onto the caller's BE, so it stays there even if a
                ' later step returns 0.
                BE.idauditoria = Auditoria_DAO.Nuevo("Produccion_Fotos", transaction)
            End If
            If BE.idauditoria > 0 Then
                ' Movement code 1 is used here and code 2 in actualizar.
                If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, "", transaction) = True Then
                    _Sql = "insert into produccion_fotos (image,idauditoria) values(@image,@idauditoria)"
                    objComando = db.GetSqlStringCommand(_Sql)
                    objComando.CommandTimeout = 100000000
                    objComando.Parameters.Add(New SqlClient.SqlParameter("@image", SqlDbType.Image))
                    ' A Nothing image is stored as NULL.
                    objComando.Parameters("@image").Value = IIf(IsNothing(BE.image), DBNull.Value, BE.image)
                    objComando.Parameters.Add(New SqlClient.SqlParameter("@idauditoria", SqlDbType.Int))
                    objComando.Parameters("@idauditoria").Value = BE.idauditoria
                    ' Any affected-row count other than 1 falls through to the final Return 0.
                    If db.ExecuteNonQuery(objComando, transaction) = 1 Then
                        objComando.Dispose()
                        _Sql = ""
                        ' Read on the same transaction as the insert. The identity value this
                        ' insert generated becomes the returned id.
                        _Sql = "SELECT @@IDENTITY"
                        objComando = db.GetSqlStringCommand(_Sql)
                        objComando.CommandTimeout = 100000000
                        Result = CInt(db.ExecuteScalar(objComando, transaction))
                        Return Result
                    End If
                End If
            End If
            Return 0
        Catch ex As Exception
            ' Callers receive a plain Exception that keeps only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the row matching BE.idfoto and returns that id on success. An idfoto with no
    ''' matching row returns 0, but the audit movement has already been logged on the transaction by
    ''' then.
    ''' </summary>
    Public Shared Function actualizar(ByVal BE As TelviZo.BusinessEntities.foto_produccion_be, transaction As System.Data.Common.DbTransaction) As Integer
        Dim _Sql As String = ""
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim objComando As DbCommand
        Try
            If BE.idauditoria = 0 Then
                BE.idauditoria = Auditoria_DAO.Nuevo("PRODUCCION_FOTOS", transaction)
            End If
            If BE.idauditoria > 0 Then
                If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, "", transaction) = True Then
                    ' idauditoria is rewritten as well, so a row saved without an audit id picks
                    ' up the one created above.
                    _Sql = "update PRODUCCION_FOTOS set image=@image,idauditoria=@idauditoria where idfoto=@idfoto"
                    objComando = db.GetSqlStringCommand(_Sql)
                    objComando.CommandTimeout = 100000000
                    objComando.Parameters.Add(New SqlClient.SqlParameter("@image", SqlDbType.Image))
                    objComando.Parameters("@image").Value = IIf(IsNothing(BE.image), DBNull.Value, BE.image)
                    objComando.Parameters.Add(New SqlClient.SqlParameter("@idauditoria", SqlDbType.Int))
                    objComando.Parameters("@idauditoria").Value = BE.idauditoria
                    objComando.Parameters.Add(New SqlClient.SqlParameter("@idfoto", SqlDbType.Int))
                    objComando.Parameters("@idfoto").Value = BE.idfoto
                    If db.ExecuteNonQuery(objComando, transaction) = 1 Then
                        Return BE.idfoto
                    End If
                End If
            End If
            Return 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Runs outside any transaction, so rows inserted on an uncommitted transaction may not be
    ''' visible here.
    ''' </summary>
    Public Shared Function Obtener(ByVal IdFoto As Integer) As TelviZo.BusinessEntities.foto_produccion_be
        Dim _Sql As String = "SELECT idfoto,image,idauditoria FROM produccion_fotos WHERE idfoto=@idfoto "
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim objComando As DbCommand = db.GetSqlStringCommand(_Sql)
        Dim foto As New TelviZo.BusinessEntities.foto_produccion_be
        Try
            objComando.CommandTimeout = 100000000
            objComando.Parameters.Add(New SqlClient.SqlParameter("@idfoto", SqlDbType.Int))
            objComando.Parameters("@idfoto").Value = IdFoto
            Using rd As DbDataReader = db.ExecuteReader(objComando)
                If rd.HasRows Then
                    Do While rd.Read
                        ' NULL columns map to 0 or Nothing instead of raising a cast error.
                        foto.idfoto = IIf(IsDBNull(rd("idfoto")) = True, 0, rd("idfoto"))
                        foto.image = IIf(IsDBNull(rd("image")) = True, Nothing, rd("image"))
                        foto.idauditoria = IIf(IsDBNull(rd("idauditoria")) = True, 0, rd("idauditoria"))
                    Loop
                    Return foto
                End If
            End Using
            ' When no row is found, an entity with idfoto 0 is returned rather than Nothing, so
            ' callers check idfoto.
            foto.idfoto = 0
            Return foto
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
