' Reads and updates rows of the contratos table through Enterprise Library's SqlDatabase, building
' a new database object from BusinessEntities.General.Conexion() in each call. traerContratoPorID
' maps one row into a Contratros_BE. actualizar writes that entity's Documento back inside a
' transaction that commits only when exactly one row changes. Both methods rethrow any failure as
' a plain Exception that carries only the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class Contratos_DAO

    Public Function traerContratoPorID(ByVal idcontrato As Integer) As BusinessEntities.Contratros_BE

        Dim sqlComand As System.Data.Common.DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim consulta As String = "SELECT idcontrato,contrato,documento from contratos where idcontrato = @1"
        sqlComand = db.GetSqlStringCommand(consulta)
        ' The id goes in as a typed parameter instead of being joined into the SQL text.
        sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", GetType(Integer)))
        sqlComand.Parameters("@1").Value = idcontrato
        ' The entity is created before the query, so an id with no matching row still returns an
        ' entity, just with no fields assigned from the database.
        Dim be As New BusinessEntities.Contratros_BE

        Try
            sqlComand.CommandTimeout = 100000000

            Using reader As System.Data.Common.DbDataReader = db.ExecuteReader(sqlComand)
                If reader.HasRows Then
                    ' If several rows come back, each pass overwrites be, so the last row read
                    ' wins.
                    While reader.Read()

                        ' Database NULLs become 0 for the id and empty strings for the text
                        ' columns, so none of the three properties is given DBNull.
                        be.Idcontrato = IIf(IsDBNull(reader("idcontrato")), 0, reader("idcontrato"))
                        be.Contrato = IIf(IsDBNull(reader("contrato")), "", reader("contrato"))
                        be.Documento = IIf(IsDBNull(reader("documento")), "", reader("documento"))
                    End While

                End If
            End Using

        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

        Return be

    End Function
    Public Function actualizar(ByVal BE As BusinessEntities.Contratros_BE) As Boolean


        Dim sqlComand As System.Data.Common.DbCommand

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion())
        Dim consulta As String = ""
        Dim rpta As Boolean

        Try
            Using connection As System.Data.Common.DbConnection = db.CreateConnection()
                connection.Open()

                Dim transaction As System.Data.Common.DbTransaction = connection.BeginTransaction()
                Try


                    consulta = "update contratos set documento=@1 where idcontrato=@2 "


                    sqlComand = db.GetSqlStringCommand(consulta)
                    sqlComand.CommandTimeout = 100000000

                    sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", GetType(String)))
                    sqlComand.Parameters("@1").Value = BE.Documento

                    sqlComand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", GetType(Integer)))
                    sqlComand.Parameters("@2").Value = BE.Idcontrato

                    ' Exactly one affected row counts as success. Zero rows means no contract has
                    ' that id, so the transaction rolls back and the method returns False.
                    If db.ExecuteNonQuery(sqlComand, transaction) = 1 Then
                        transaction.Commit()
                        rpta = True
                    Else
                        transaction.Rollback()
                        rpta = False
                    End If


                Catch ex As Exception
                    transaction.Rollback()
                    Throw New System.Exception(ex.Message)

                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

        Return rpta


    End Function

End Class
