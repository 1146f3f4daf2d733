' Inserts a supplier design record into M_DISENO_PROVEEDOR inside a transaction. When none is
' given, it creates an audit record through Auditoria_DAO, then records movement type 1 against
' it. The identity value generated by the insert is read back through an output parameter and
' returned.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Public Class DisenioProveedor_DAO

    ''' <summary>
    ''' Returns the new Iddisenio and also sets it on BE. The creada flag marks whether this call
    ''' made the audit record. That way BE.Idauditoria goes back to 0 on every path that does not
    ''' commit, while an id supplied by the caller is kept.
    ''' </summary>
    Public Function nuevo(BE As DisenioProveedor_BE) As Integer
        Dim dbc As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Dim creada As Boolean = False
        Try
            Using cx As DbConnection = db.CreateConnection()
                cx.Open()
                Dim trx As DbTransaction = cx.BeginTransaction()
                Try
                    If BE.Idauditoria = 0 Then
                        BE.Idauditoria = Auditoria_DAO.Nuevo("M_DISENO_PROVEEDOR", trx)
                        creada = True
                    End If
                    If BE.Idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 1, "", trx) Then

                            ' SCOPE_IDENTITY gives the identity generated by this insert in this
                            ' scope, and it is copied into the output parameter @5.
                            sql = "insert into M_DISENO_PROVEEDOR (diseno,codigo,idpersona,idauditoria,codigo_estado,codigo_empresa) values(@1,@2,@3,@4,'01','01'); SET @5 = SCOPE_IDENTITY() "
                            dbc = db.GetSqlStringCommand(sql)
                            dbc.CommandTimeout = 100000000
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
                            ' An empty design name is stored as NULL.
                            dbc.Parameters("@1").Value = IIf(BE.Disenio = "", DBNull.Value, BE.Disenio)
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            dbc.Parameters("@2").Value = BE.Codigo
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.Int))
                            dbc.Parameters("@3").Value = BE.Idpersona
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Int))
                            dbc.Parameters("@4").Value = BE.Idauditoria
                            dbc.Parameters.Add(New SqlClient.SqlParameter("@5", SqlDbType.Int))
                            dbc.Parameters("@5").Direction = ParameterDirection.Output
                            If db.ExecuteNonQuery(dbc, trx) = 1 Then

                                BE.Iddisenio = dbc.Parameters("@5").Value
                                dbc.Dispose()

                                trx.Commit()
                                creada = False

                            Else
                                trx.Rollback()
                            End If

                        End If
                    End If
                    ' After a commit creada is already False; after a rollback or an unrecorded
                    ' movement, an audit id created here is cleared.
                    If creada Then BE.Idauditoria = 0
                Catch ex As Exception
                    ' On an exception the returned id is 0.
                    BE.Iddisenio = 0
                    If creada Then BE.Idauditoria = 0
                    trx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return BE.Iddisenio

    End Function


End Class
