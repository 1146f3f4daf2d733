' Reads and writes collection rows in m_colecciones with Enterprise Library's SqlDatabase, using
' only shared functions and no state kept between calls. Flag_SC switches Listar_Todos and Obtener
' to the central connection from app settings, and the other functions use only the local one.
' Nuevo and Actualiza open one transaction that creates an audit header through Auditoria_DAO if
' needed, logs a movement, then inserts or updates the row. Anything other than exactly one
' affected row rolls everything back. Caught errors are rethrown as new Exceptions holding only
' the message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class Colecciones_DAO
    ''' <summary>
    ''' Returns every collection sorted by name, read with NOLOCK. A NULL idauditoria is mapped to 0
    ''' so it matches the "no header" test in Nuevo and Actualiza.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Flag_SC As Boolean) As DataTable
        Dim db As New SqlDatabase(IIf(Flag_SC = True, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion))
        Dim strSQL As String = "SELECT idcoleccion,coleccion,abreviado,codigo_estado,ISNULL(idauditoria,0) AS idauditoria FROM m_colecciones  with (nolock) order by coleccion asc"
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Counts rows with this idcoleccion, so any value above 0 means the id exists.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal idcoleccion As Integer) As Integer
        Dim strSQL As String = "SELECT COUNT(idcoleccion) FROM m_colecciones WHERE idcoleccion='" & idcoleccion & "' "
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            ' The Object from ExecuteScalar is implicitly converted to the Integer return type.
            Return db.ExecuteScalar(dbCommand)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Cod_Def True inserts the caller's idcoleccion unchanged; False derives the next id from the
    ''' current highest. Any step that reports failure leads to rollback and a False result.
    ''' Exceptions also roll back and are rethrown.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Colecciones_BE, ByVal Cod_Def As Boolean) As Boolean
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand
        Dim strSQL As String = "" : Dim Codigo As Integer = 0
        Try
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tx As Common.DbTransaction = cn.BeginTransaction
                Try
                    ' The header is created inside the same transaction, so it disappears on
                    ' rollback. BE.idauditoria still keeps the new id afterwards.
                    If BE.idauditoria = 0 Then BE.idauditoria = Auditoria_DAO.Nuevo("M_COLECCIONES", tx)
                    If BE.idauditoria > 0 Then
                        ' Movement type 1 marks an insert, and Actualiza uses 2 for updates.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, BE.coleccion, tx) = True Then
                            If Cod_Def = True Then
                                Codigo = BE.idcoleccion
                            Else
                                ' Reads the highest id through the open transaction. For example,
                                ' a highest id of 42 gives 43, and an empty table gives 1.
                                strSQL = "SELECT TOP 1 idcoleccion FROM m_colecciones ORDER BY idcoleccion DESC"
                                dbCommand = db.GetSqlStringCommand(strSQL)
                                dbCommand.CommandTimeout = 100000000
                                Using dr As Common.DbDataReader = db.ExecuteReader(dbCommand, tx)
                                    If dr.HasRows = True Then
                                        Do While dr.Read
                                            Codigo = dr.Item("idcoleccion") + 1
                                        Loop
                                    Else
                                        Codigo = 1
                                    End If
                                End Using
                                dbCommand.Dispose()
                                strSQL = ""
                            End If
                            ' Five columns are written. The id and audit header are concatenated
                            ' into the text, while the name, abbreviation and estado are
                            ' parameters with Nothing sent as an empty string.
                            strSQL = "INSERT INTO m_colecciones (idcoleccion,coleccion,abreviado,codigo_estado,idauditoria) VALUES ('" & Codigo & "',@coleccion,@abreviado,@codigo_estado,'" & BE.idauditoria & "')"
                            dbCommand = db.GetSqlStringCommand(strSQL)
                            dbCommand.CommandTimeout = 100000000
                            db.AddInParameter(dbCommand, "@coleccion", DbType.String, If(BE.coleccion, ""))
                            db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.abreviado, ""))
                            db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.codigo_estado, ""))
                            ' Commits only on exactly one inserted row; other counts fall through
                            ' to the rollback.
                            If db.ExecuteNonQuery(dbCommand, tx) = 1 Then
                                tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tx.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolling back here also discards the audit header and movement from this
                    ' transaction before the error is rethrown.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' A matching row fills a new entity, with NULL columns replaced by 0, an empty string or
    ''' estado "01".
    ''' </summary>
    Public Shared Function Obtener(ByVal idcoleccion As Integer, ByVal Flag_SC As Boolean) As BusinessEntities.Colecciones_BE
        Dim db As New SqlDatabase(IIf(Flag_SC = True, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion))
        Dim strSQL As String = "SELECT idcoleccion,coleccion,abreviado,codigo_estado,idauditoria FROM m_colecciones WHERE idcoleccion='" & idcoleccion & "' "
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Dim BE As New BusinessEntities.Colecciones_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using reader As Common.DbDataReader = db.ExecuteReader(dbCommand)
                If reader.HasRows Then
                    Do While reader.Read
                        BE.idcoleccion = IIf(IsDBNull(reader("idcoleccion")), 0, reader("idcoleccion"))
                        BE.coleccion = IIf(IsDBNull(reader("coleccion")), "", reader("coleccion"))
                        BE.abreviado = IIf(IsDBNull(reader("abreviado")), "", reader("abreviado"))
                        BE.codigo_estado = IIf(IsDBNull(reader("codigo_estado")), "01", reader("codigo_estado"))
                        BE.idauditoria = IIf(IsDBNull(reader("idauditoria")), 0, reader("idauditoria"))
                    Loop
                    Return BE
                End If
            End Using
            ' When nothing matched, idcoleccion 0 on the returned entity is the not-found signal.
            BE.idcoleccion = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Mirrors Nuevo with movement type 2 and an UPDATE keyed on idcoleccion. An id with no row
    ''' affects zero rows, so the method rolls back and returns False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Colecciones_BE) As Boolean
        Dim strSQL As String = ""
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand
        Try
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tx As Common.DbTransaction = cn.BeginTransaction
                Try
                    ' A collection stored without an audit header receives a new one here, and the
                    ' UPDATE below saves it on the row.
                    If BE.idauditoria = 0 Then BE.idauditoria = Auditoria_DAO.Nuevo("M_COLECCIONES", tx)
                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, BE.coleccion, tx) = True Then
                            strSQL = "UPDATE m_colecciones SET coleccion=@coleccion,abreviado=@abreviado,codigo_estado=@codigo_estado,idauditoria='" & BE.idauditoria & "' WHERE idcoleccion='" & BE.idcoleccion & "'"
                            dbCommand = db.GetSqlStringCommand(strSQL)
                            dbCommand.CommandTimeout = 100000000
                            db.AddInParameter(dbCommand, "@coleccion", DbType.String, If(BE.coleccion, ""))
                            db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.abreviado, ""))
                            db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.codigo_estado, ""))
                            If db.ExecuteNonQuery(dbCommand, tx) = 1 Then
                                tx.Commit()
                                Return True
                            End If
                        End If
                    End If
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
    Public Shared Function Lista_CB() As DataTable
        ' Returns the id and name of collections with codigo_estado '01', sorted by name. The
        ' quote closing '01' ends the token, so ORDER BY parses without a space before it.
        Dim strSQL As String = "SELECT idcoleccion,coleccion FROM m_colecciones with (nolock) where codigo_estado='01'ORDER BY coleccion"
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
