' Reads and writes sales channel rows in CLIENTES_CANAL_VENTA through an Enterprise Library
' SqlDatabase built from General.Conexion for each call. The three write methods follow the same
' pattern. Each opens its own connection and transaction, reuses or creates an audit id with
' Auditoria_DAO.Nuevo, records an audit movement, and then runs its SQL in that transaction. Each
' commits only when exactly one row is affected, so the audit entries and the data change are kept
' or undone together. The read methods return either a DataTable of all channels with joined
' descriptions or a single Canal_BE. No state is kept between calls.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class Canal_DAO
    ''' <summary>
    ''' Inserts a channel whose id it computes itself as the current highest idcanal plus one,
    ''' inside the transaction. It returns True only after a commit. Any exception is rethrown after
    ''' a rollback.
    ''' </summary>
    Public Function nuevo(ByVal BE As Canal_BE) As Boolean
        Dim ID As Integer
        Dim DATABASE As New SqlDatabase(General.Conexion)
        Dim SQL As String = ""
        Try
            Using CONN As DbConnection = DATABASE.CreateConnection
                CONN.Open()
                Dim TRAN As DbTransaction = CONN.BeginTransaction
                Try
                    ' An Idauditoria of 0 means the entity has no audit header yet. The new id is
                    ' written back into BE, so the caller sees it after the call, and it is
                    ' created in the same transaction so a rollback removes it too.
                    If BE.Idauditoria = 0 Then BE.Idauditoria = Auditoria_DAO.Nuevo("CLIENTES_CANAL_VENTA", TRAN)
                    If BE.Idauditoria > 0 Then
                        ' Movement code 1 marks a creation. Left caps the description at 100
                        ' characters.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 1, Left("NUEVO CANAL", 100), TRAN) Then
                            ' UPDLOCK with HOLDLOCK keeps the lock on the read rows until the
                            ' transaction ends. A concurrent nuevo therefore waits instead of
                            ' reading the same maximum and producing a duplicate id.
                            SQL = "SELECT TOP 1 idcanal  FROM  CLIENTES_CANAL_VENTA WITH (UPDLOCK, HOLDLOCK) ORDER BY idcanal  DESC"
                            Dim COMMAND As DbCommand = DATABASE.GetSqlStringCommand(SQL)
                            ' CommandTimeout is in seconds, so this value effectively never times
                            ' out.
                            COMMAND.CommandTimeout = 100000000
                            Using rd = DATABASE.ExecuteReader(COMMAND, TRAN)
                                If rd.HasRows Then
                                    ' TOP 1 returns at most one row, so the loop body runs once.
                                    ' For example, if the highest idcanal is 7, ID becomes 8.
                                    While rd.Read 'asignar id
                                        ID = rd("idcanal") + 1
                                    End While
                                Else
                                    ' An empty table starts numbering at 1.
                                    ID = 1
                                End If
                            End Using
                            COMMAND.Dispose()
                            SQL = ""
                            SQL = "insert into CLIENTES_CANAL_VENTA (idcanal,canal,abreviado,codigo_estado,porc_descuento,flag_precio,idauditoria,tipo_precio) values(@1,@2,@3,@4,@5,@6,@7,@8)"
                            COMMAND = DATABASE.GetSqlStringCommand(SQL)
                            COMMAND.CommandTimeout = 100000000
                            COMMAND.Parameters.Add(New SqlClient.SqlParameter("@1", GetType(System.Int32)))
                            COMMAND.Parameters("@1").Value = ID
                            COMMAND.Parameters.Add(New SqlClient.SqlParameter("@2", GetType(System.String)))
                            COMMAND.Parameters("@2").Value = BE.Canal
                            COMMAND.Parameters.Add(New SqlClient.SqlParameter("@3", GetType(System.String)))
                            COMMAND.Parameters("@3").Value = BE.Abreviado
                            COMMAND.Parameters.Add(New SqlClient.SqlParameter("@4", GetType(System.String)))
                            COMMAND.Parameters("@4").Value = BE.Codigo_estado
                            COMMAND.Parameters.Add(New SqlClient.SqlParameter("@5", GetType(System.Int32)))
                            COMMAND.Parameters("@5").Value = BE.Porc_descuento
                            COMMAND.Parameters.Add(New SqlClient.SqlParameter("@6", GetType(System.String)))
                            COMMAND.Parameters("@6").Value = BE.Flag_precio
                            COMMAND.Parameters.Add(New SqlClient.SqlParameter("@7", GetType(System.Int32)))
                            COMMAND.Parameters("@7").Value = BE.Idauditoria
                            COMMAND.Parameters.Add(New SqlClient.SqlParameter("@8", GetType(System.Int32)))
                            COMMAND.Parameters("@8").Value = BE.Tipo_precios
                            ' Exactly one inserted row commits both the audit records and the
                            ' insert. Any other count rolls everything back and leaves the result
                            ' False.
                            If DATABASE.ExecuteNonQuery(COMMAND, TRAN) = 1 Then
                                TRAN.Commit()
                                Return True
                            Else
                                Nuevo = False
                                TRAN.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' The rollback also undoes any audit header and movement created above. The
                    ' new Exception carries only the message, so the original exception type and
                    ' stack trace are lost.
                    Nuevo = False
                    TRAN.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' This outer handler also covers failures in opening the connection or starting the
            ' transaction, which happen before TRAN exists.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Changes only canal, abreviado and porc_descuento for BE.Idcanal. The state code, price flag,
    ''' price type and audit id stored in the row are left untouched. The audit movement uses code
    ''' 2.
    ''' </summary>
    Public Function actualizar(ByVal BE As Canal_BE) As Boolean
        Dim COMMAND As DbCommand
        Dim SQL As String = ""
        Dim DATABASE As Database = New SqlDatabase(General.Conexion)
        Actualizar = False
        Try
            Using CONN As DbConnection = DATABASE.CreateConnection
                CONN.Open()
                Dim TRAN As DbTransaction = CONN.BeginTransaction
                Try
                    If BE.Idauditoria = 0 Then BE.Idauditoria = Auditoria_DAO.Nuevo("CLIENTES_CANAL_VENTA", TRAN)
                    If BE.Idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 2, "CANAL MODIFICADO", TRAN) Then
                            SQL = "update CLIENTES_CANAL_VENTA set canal=@1, abreviado=@2, porc_descuento=@3 where idcanal=@4 "
                            COMMAND = DATABASE.GetSqlStringCommand(SQL)
                            COMMAND.CommandTimeout = 100000000
                            COMMAND.Parameters.Add(New SqlClient.SqlParameter("@1", GetType(System.String)))
                            COMMAND.Parameters("@1").Value = BE.Canal
                            COMMAND.Parameters.Add(New SqlClient.SqlParameter("@2", GetType(System.String)))
                            COMMAND.Parameters("@2").Value = BE.Abreviado
                            COMMAND.Parameters.Add(New SqlClient.SqlParameter("@3", GetType(System.Decimal)))
                            COMMAND.Parameters("@3").Value = BE.Porc_descuento
                            COMMAND.Parameters.Add(New SqlClient.SqlParameter("@4", GetType(System.Decimal)))
                            COMMAND.Parameters("@4").Value = BE.Idcanal
                            ' If no row has that idcanal, zero rows are affected. The rollback
                            ' then also discards the audit movement just written, and the method
                            ' returns False.
                            If DATABASE.ExecuteNonQuery(COMMAND, TRAN) = 1 Then
                                TRAN.Commit()
                                Return True
                            Else
                                TRAN.Rollback()
                                Return False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    TRAN.Rollback()
                    Actualizar = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns every channel with its state description from m_estados and its warehouse name from
    ''' almacenes. The LEFT JOINs keep channels that have no matching state or warehouse, with NULL
    ''' in those columns. A NULL porc_descuento comes back as 0.
    ''' </summary>
    Public Function traerCanales(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim DATABASE As Database = New SqlDatabase(General.Conexion)
        Dim SQL As String = "select idcanal,canal,a.idauditoria,a.abreviado,b.estado,a.codigo_estado,isnull(porc_descuento,0) as porc_descuento, a.idalmacen, c.almacen  from CLIENTES_CANAL_VENTA a left join m_estados b on a.codigo_estado=b.codigo_estado left join almacenes c on c.idalmacen= a.idalmacen "
        Dim COMMAND As System.Data.Common.DbCommand = DATABASE.GetSqlStringCommand(SQL)
        Try
            COMMAND.CommandTimeout = 100000000
            Return DATABASE.ExecuteDataSet(COMMAND).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This is a shared version of the same query, so it can be called without a Canal_DAO
    ''' instance. Its DataTable has the same columns as the instance overload.
    ''' </summary>
    Public Shared Function traerCanales() As DataTable
        Dim DATABASE As Database = New SqlDatabase(General.Conexion)
        Dim SQL As String = "select idcanal,canal,a.idauditoria,a.abreviado,b.estado,a.codigo_estado,isnull(porc_descuento,0) as porc_descuento, a.idalmacen, c.almacen  from CLIENTES_CANAL_VENTA a left join m_estados b on a.codigo_estado=b.codigo_estado left join almacenes c on c.idalmacen= a.idalmacen "
        Dim COMMAND As System.Data.Common.DbCommand = DATABASE.GetSqlStringCommand(SQL)
        Try
            COMMAND.CommandTimeout = 100000000
            Return DATABASE.ExecuteDataSet(COMMAND).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads one channel by id into a new Canal_BE. If no row matches, the Canal_BE is returned
    ''' without any field set from the database. The NOLOCK hint reads without taking shared locks,
    ''' so uncommitted changes from other transactions can be seen.
    ''' </summary>
    Public Function traerCanalPoriD(ByVal id As Integer) As Canal_BE
        Dim DATABASE As Database = New SqlDatabase(General.Conexion)
        Dim SQL As String = "select idcanal,canal,a.idauditoria,a.abreviado,a.codigo_estado,porc_descuento,tipo_precio from CLIENTES_CANAL_VENTA a with (nolock) where idcanal=@1"
        Dim COMMAND As System.Data.Common.DbCommand = DATABASE.GetSqlStringCommand(SQL)
        COMMAND.Parameters.Add(New SqlClient.SqlParameter("@1", GetType(System.Int32)))
        COMMAND.Parameters("@1").Value = id
        Dim BE As New Canal_BE
        Try
            COMMAND.CommandTimeout = 100000000
            ' The reader is not enlisted in a transaction, so this query uses a connection opened
            ' by the Database object for this call.
            Using rd = DATABASE.ExecuteReader(COMMAND)
                If rd.HasRows Then
                    While rd.Read
                        ' IIf evaluates both of its arguments before choosing. This is harmless
                        ' here because reading a DBNull column does not throw, and every NULL
                        ' column is replaced by 0.
                        BE.Idcanal = IIf(IsDBNull(rd("idcanal")), 0, rd("idcanal"))
                        BE.Canal = IIf(IsDBNull(rd("canal")), 0, rd("canal"))
                        BE.Idauditoria = IIf(IsDBNull(rd("idauditoria")), 0, rd("idauditoria"))
                        BE.Abreviado = IIf(IsDBNull(rd("abreviado")), 0, rd("abreviado"))
                        BE.Codigo_estado = IIf(IsDBNull(rd("codigo_estado")), 0, rd("codigo_estado"))
                        BE.Porc_descuento = IIf(IsDBNull(rd("porc_descuento")), 0, rd("porc_descuento"))
                        BE.Tipo_precios = IIf(IsDBNull(rd("tipo_precio")), 0, rd("tipo_precio"))
                    End While
                    ' Because idcanal is the lookup key, at most one row is expected, and the last
                    ' row read wins if there are more.
                    Return BE
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a channel only when no client in M_PERSONAS_CLIENTES_CANAL_VENTA references it. It
    ''' logs audit movement code 5 with a blank description first. It returns True only when exactly
    ''' one row is deleted.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer, ByVal idauditoria As Integer) As Boolean
        Dim COMMAND As DbCommand
        Dim DATABASE As Database = New SqlDatabase(General.Conexion)
        Dim cantidad As Integer = 0
        Dim SQL As String
        eliminar = False
        Try
            Using CONN As DbConnection = DATABASE.CreateConnection
                CONN.Open()
                Dim TRAN As DbTransaction = CONN.BeginTransaction
                Try
                    ' This is the same audit pattern as nuevo, but the id is a local copy, so a
                    ' newly created audit id is not returned to the caller.
                    If idauditoria = 0 Then idauditoria = Auditoria_DAO.Nuevo("CLIENTES_CANAL_VENTA", TRAN)
                    If idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, " ", TRAN) Then
                            SQL = "select count(idpersona) from M_PERSONAS_CLIENTES_CANAL_VENTA where idcanal=@1"
                            COMMAND = DATABASE.GetSqlStringCommand(SQL)
                            COMMAND.CommandTimeout = 100000000
                            COMMAND.Parameters.Add(New SqlClient.SqlParameter("@1", GetType(System.Int32)))
                            COMMAND.Parameters("@1").Value = id
                            ' COUNT always yields a number, never NULL, so the scalar converts
                            ' directly to Integer. The query runs inside TRAN, so it sees this
                            ' transaction's own audit writes.
                            cantidad = DATABASE.ExecuteScalar(COMMAND, TRAN)
                            COMMAND.Dispose()
                            SQL = ""
                            ' For example, if 3 clients are linked to the channel, cantidad is 3,
                            ' no delete runs, and the function result stays False.
                            If cantidad = 0 Then
                                SQL = "delete from CLIENTES_CANAL_VENTA where idcanal=@1"
                                COMMAND = DATABASE.GetSqlStringCommand(SQL)
                                COMMAND.CommandTimeout = 100000000
                                COMMAND.Parameters.Add(New SqlClient.SqlParameter("@1", GetType(System.Int32)))
                                COMMAND.Parameters("@1").Value = id
                                ' A result other than one deleted row, such as an id that does not
                                ' exist, rolls back the audit movement as well.
                                If DATABASE.ExecuteNonQuery(COMMAND, TRAN) = 1 Then
                                    TRAN.Commit()
                                    Return True
                                Else
                                    TRAN.Rollback()
                                    Return False
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure in the count or the delete undoes the audit entries before the
                    ' message is rethrown as a new Exception.
                    TRAN.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
