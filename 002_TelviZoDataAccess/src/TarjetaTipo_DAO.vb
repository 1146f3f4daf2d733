' Reads and writes card-type rows in TARJETA_TIPO through the Enterprise Library SqlDatabase,
' built from the connection string that General.Conexion returns. Each write method opens its own
' connection and transaction and first records an audit entry through Auditoria_DAO inside that
' transaction. The audit header is created only when the caller's id is 0; an audit movement is
' then logged. Only after that does the write run its SQL, committing when exactly one row is
' affected. Reads run without a transaction and map NULL columns to defaults. Errors are rethrown
' as new plain Exceptions carrying only the original message, so the original exception type and
' stack trace do not reach callers.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlServerCe

Public Class TarjetaTipo_DAO
   
    ''' <summary>
    ''' Inserts a new card type under a key computed inside the same transaction and returns True
    ''' only when the insert commits; the audit header id is written back to BE.idauditoria for the
    ''' caller.
    ''' </summary>
    Public Function nuevo(ByVal BE As TarjetaTipo_BE) As Boolean

        Dim sSQL As String = ""        

        Dim db As New SqlDatabase(General.Conexion())
        Dim dbcommand As DbCommand
        Dim id As Integer


        Dim resultado As Boolean = False

        Try

            Using cn As DbConnection = db.CreateConnection

                cn.Open()

                Dim tc As DbTransaction
                tc = cn.BeginTransaction

                Try
                    ' The audit header must exist before the movement is logged; a nonzero id
                    ' supplied by the caller is reused as is.
                    If BE.idauditoria = 0 Then BE.idauditoria = Auditoria_DAO.Nuevo("TARJETA_TIPO", tc)
                    ' If Auditoria_DAO.Nuevo yields 0 or less, or the movement is not recorded, no
                    ' card SQL runs, neither Commit nor Rollback is called, and the method returns
                    ' False, so nothing here is committed.
                    If BE.idauditoria > 0 Then
                        Dim resp As Boolean
                        resp = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, "NUEVA TARJETA", tc)

                        If resp = True Then
                            ' updlock with holdlock keeps the lock on TARJETA_TIPO until the
                            ' transaction ends, so two concurrent calls cannot both read the same
                            ' maximum. Example: existing ids 1, 2 and 5 give 6; an empty table
                            ' gives isnull(NULL,0)+1 = 1.
                            sSQL = "SELECT isnull(max(idtipotarjeta),0)+1 from TARJETA_TIPO with (updlock, holdlock) "
                            dbcommand = db.GetSqlStringCommand(sSQL)
                            ' CommandTimeout counts seconds; 100000000 is over three years, so in
                            ' practice the command does not time out.
                            dbcommand.CommandTimeout = 100000000

                            ' This query is executed within tc.
                            id = db.ExecuteScalar(dbcommand, tc)
                            dbcommand.Dispose()

                            ' The column list has no idauditoria, so this statement leaves the new
                            ' row's audit column unset.
                            sSQL = "insert into TARJETA_TIPO(idtipotarjeta,nombre,color,importe,porc_descuento,codigo_estado,flag_dscto_primera_compra) values (@1,@2,@3,@4,@5,@6,@7)"
                            dbcommand = db.GetSqlStringCommand(sSQL)
                            dbcommand.CommandTimeout = 100000000

                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                            dbcommand.Parameters("@1").Value = id
                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            dbcommand.Parameters("@2").Value = BE.Nombre
                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.Int))
                            dbcommand.Parameters("@3").Value = BE.Color
                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Decimal))
                            dbcommand.Parameters("@4").Value = BE.Importe
                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@5", SqlDbType.Decimal))
                            dbcommand.Parameters("@5").Value = BE.Porc_descuento
                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@6", SqlDbType.VarChar))
                            dbcommand.Parameters("@6").Value = BE.Codigo_estado
                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@7", SqlDbType.VarChar))
                            dbcommand.Parameters("@7").Value = BE.Flag_dscto_primera_compra
                            ' Exactly one affected row counts as success; any other count rolls
                            ' back the audit entries together with the insert.
                            resp = db.ExecuteNonQuery(dbcommand, tc) = 1

                            If resp = True Then
                                tc.Commit()
                                resultado = True
                            Else
                                resultado = False
                                tc.Rollback()
                            End If

                        End If
                    End If
                Catch ex As Exception
                    resultado = False
                    tc.Rollback()
                    ' The audit id is reset to 0 even when the caller passed a nonzero one, so a
                    ' retry creates a fresh header instead of pointing at one that was rolled
                    ' back.
                    BE.idauditoria = 0
                    ' Only the message survives this rethrow, and the outer catch wraps it once
                    ' more.
                    Throw New Exception(ex.Message)
                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado

    End Function
    ''' <summary>
    ''' Updates the editable columns of one card type by Idtipotarjeta and logs movement type 2 in
    ''' the same transaction. Returns True only when exactly one row changes and the commit runs.
    ''' </summary>
    Public Function actualizar(ByVal BE As TarjetaTipo_BE) As Boolean

        Dim sSQL As String = ""        

        Dim db As New SqlDatabase(General.Conexion())
        Dim dbcommand As DbCommand

        Dim resultado As Boolean = False

        Try

            Using cn As DbConnection = db.CreateConnection

                cn.Open()

                Dim tc As DbTransaction
                tc = cn.BeginTransaction

                ' Kept so that a failure hands the caller back its original audit id rather than
                ' one from a rolled-back header.
                Dim idauditoriaInicial As Integer = BE.idauditoria

                Try
                    If BE.idauditoria = 0 Then BE.idauditoria = Auditoria_DAO.Nuevo("TARJETA_TIPO", tc)
                    If BE.idauditoria > 0 Then
                        Dim resp As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, "TARJETA MODIFICADA", tc)

                        If resp = True Then
                            sSQL = "update TARJETA_TIPO set nombre=@2 ,color=@3 ,importe=@4 ,porc_descuento=@5 ,codigo_estado=@6 ,flag_dscto_primera_compra=@7 where idtipotarjeta=@1 "
                            dbcommand = db.GetSqlStringCommand(sSQL)
                            dbcommand.CommandTimeout = 100000000

                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                            dbcommand.Parameters("@1").Value = BE.Idtipotarjeta
                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            dbcommand.Parameters("@2").Value = BE.Nombre
                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.Int))
                            dbcommand.Parameters("@3").Value = BE.Color
                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Decimal))
                            dbcommand.Parameters("@4").Value = BE.Importe
                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@5", SqlDbType.Decimal))
                            dbcommand.Parameters("@5").Value = BE.Porc_descuento
                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@6", SqlDbType.VarChar))
                            dbcommand.Parameters("@6").Value = BE.Codigo_estado
                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@7", SqlDbType.VarChar))
                            dbcommand.Parameters("@7").Value = BE.Flag_dscto_primera_compra
                            ' An Idtipotarjeta that matches no row gives 0 affected rows, so the
                            ' audit entries are rolled back and False is returned.
                            resp = db.ExecuteNonQuery(dbcommand, tc) = 1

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
                    BE.idauditoria = idauditoriaInicial
                    Throw New Exception(ex.Message)
                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado

    End Function

    ''' <summary>
    ''' Returns every card type, whatever its codigo_estado, as the first table of the result.
    ''' codigo_estado and flag_dscto_primera_compra are not among the columns, while idauditoria is.
    ''' </summary>
    Public Function traerTarejtas() As DataTable
        Dim db As New SqlDatabase(General.Conexion())

        Dim sSQL As String = "select idtipotarjeta,nombre,importe,color,porc_descuento,idauditoria from TARJETA_TIPO"
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSQL)
        Try           

            dbCommand.CommandTimeout = 100000000            

            Return db.ExecuteDataSet(dbCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one card type into a new TarjetaTipo_BE; when no row matches, that object is returned
    ''' with its default values rather than Nothing.
    ''' </summary>
    Public Function traerTarjetaPoriD(ByVal id As Integer) As TarjetaTipo_BE

        Dim db As New SqlDatabase(General.Conexion())
        '           1                2           3       4           5              6                       7                        
        Dim sSQL As String = "select idtipotarjeta,nombre,importe,color,porc_descuento,codigo_estado,flag_dscto_primera_compra from TARJETA_TIPO where idtipotarjeta=@1"
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(sSQL)        
        Dim dr As System.Data.Common.DbDataReader
        Dim be As New TarjetaTipo_BE

        Try

            dbCommand.CommandTimeout = 100000000

            dbCommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            dbCommand.Parameters("@1").Value = id

            dr = db.ExecuteReader(dbCommand)

            Using dr
                ' If several rows matched, each Read overwrites the same object and the last row
                ' wins. NULL columns become 0 or an empty string, except the discount flag, which
                ' becomes N.
                If dr.HasRows Then
                    While dr.Read
                        ' IIf evaluates both branches, which works here because reading a DBNull
                        ' column does not throw; the Object result is converted implicitly to each
                        ' property's type.
                        be.Idtipotarjeta = IIf(IsDBNull(dr("idtipotarjeta")), 0, dr("idtipotarjeta"))
                        be.Nombre = IIf(IsDBNull(dr("nombre")), "", dr("nombre"))

                        be.Importe = IIf(IsDBNull(dr("importe")), 0, dr("importe"))

                        be.Color = IIf(IsDBNull(dr("color")), 0, dr("color"))
                        be.Porc_descuento = IIf(IsDBNull(dr("porc_descuento")), 0, dr("porc_descuento"))
                        be.Codigo_estado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                        be.Flag_dscto_primera_compra = IIf(IsDBNull(dr("flag_dscto_primera_compra")), "N", dr("flag_dscto_primera_compra"))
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
    ''' Marks a card type with codigo_estado '05' and logs movement type 5; the row itself is kept.
    ''' </summary>
    Public Function anular(ByVal id As Integer, ByVal idauditoria As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim dbcommand As DbCommand
        Dim sSQL As String
        Dim resultado As Boolean = False

        Try

            Using cn As DbConnection = db.CreateConnection

                cn.Open()

                Dim tc As DbTransaction
                tc = cn.BeginTransaction

                Try
                    ' idauditoria is passed ByVal, so a header created here is not handed back to
                    ' the caller.
                    If idauditoria = 0 Then idauditoria = Auditoria_DAO.Nuevo("TARJETA_TIPO", tc)
                    If idauditoria > 0 Then
                        Dim resp As Boolean
                        resp = Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, "ANULADO", tc)

                        If resp = True Then
                            sSQL = "update TARJETA_TIPO set codigo_estado='05' where idtipotarjeta=@1"
                            dbcommand = db.GetSqlStringCommand(sSQL)
                            dbcommand.CommandTimeout = 100000000

                            dbcommand.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                            dbcommand.Parameters("@1").Value = id
                            ' Exactly one affected row commits. Otherwise False is returned
                            ' without an explicit Rollback, and the uncommitted work ends when the
                            ' Using block disposes the connection.
                            resp = db.ExecuteNonQuery(dbcommand, tc) = 1

                            If resp = True Then
                                tc.Commit()
                                resultado = True

                            Else
                                resultado = False
                            End If

                        End If
                    End If
                Catch ex As Exception
                    tc.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return resultado
    End Function

End Class
