Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Public Class CentrosComerciales_DAO

    ''' <summary>
    ''' Returns the rows of m_centros_comerciales, narrowed by filtro when it is not empty. filtro
    ''' is added word for word as an SQL condition after "and", so it must be a complete condition
    ''' on the table's columns. For example, filtro "centro_comercial like 'A%'" gives "... where
    ''' 1=1  and  centro_comercial like 'A%'".
    ''' </summary>
    Public Shared Function Listar_Todos(filtro As String) As DataTable
        Dim objDatabase As New SqlDatabase(BusinessEntities.General.Conexion)

        Dim strSQLString As String
        ' "where 1=1" lets the optional condition always be joined with "and", without checking
        ' whether a WHERE clause already exists.
        strSQLString = "SELECT idcentro_comercial, centro_comercial FROM m_centros_comerciales where 1=1 "
        ' In Visual Basic a Nothing string compares equal to "", so a null filtro also lists every
        ' row.
        If filtro <> "" Then
            strSQLString = strSQLString & " and  " & filtro
        End If

        Dim dbCommand As DbCommand
        dbCommand = objDatabase.GetSqlStringCommand(strSQLString)

        Try
            ' CommandTimeout is in seconds; 100000000 seconds is more than three years, so the
            ' query waits on the server for as long as it runs.
            dbCommand.CommandTimeout = 100000000
            Dim dtLista As DataTable
            ' ExecuteDataSet fills a new DataSet, and only its first table is returned, which
            ' matches the single SELECT.
            dtLista = objDatabase.ExecuteDataSet(dbCommand).Tables(0)
            Return dtLista
        Catch ex As Exception
            ' Rethrowing as a plain Exception keeps only the message, so callers see neither the
            ' original exception type nor its stack trace.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Counts the rows whose key equals idcentro_comercial, so 0 means no such record exists.
    ''' </summary>
    Public Shared Function Contar_Registro(idcentro_comercial As Integer) As Integer

        Dim strSQLString As String
        strSQLString = "SELECT COUNT(idcentro_comercial) FROM m_centros_comerciales WHERE idcentro_comercial = @idcentro_comercial "

        Dim objDatabase As New SqlDatabase(BusinessEntities.General.Conexion)

        Dim dbCommand As DbCommand
        dbCommand = objDatabase.GetSqlStringCommand(strSQLString)
        objDatabase.AddInParameter(dbCommand, "@idcentro_comercial", DbType.Int32, idcentro_comercial)

        Try
            dbCommand.CommandTimeout = 100000000
            Dim num As Integer
            ' COUNT always produces exactly one row, so ExecuteScalar returns a number here and
            ' CInt always has a value to convert.
            num = CInt(objDatabase.ExecuteScalar(dbCommand))
            Return num
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts one row holding only BE.Centro_comercial; the key column is not supplied, so its
    ''' value comes from the database.
    ''' </summary>
    Public Shared Function Nuevo(BE As BusinessEntities.CentrosComerciales_BE) As Boolean
        Dim objDataBase As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim strSQLString As String = ""

        Dim dbCommand As DbCommand
        Dim i As Integer = 0
        Try
            ' The Using block closes the connection on every exit path, including the Return
            ' statements inside the transaction.
            Using dbConnection As DbConnection = objDataBase.CreateConnection()
                dbConnection.Open()
                Dim dbTransaction As DbTransaction = dbConnection.BeginTransaction()
                Try
                    strSQLString = "INSERT INTO m_centros_comerciales (centro_comercial) VALUES (@centro_comercial)"
                    dbCommand = objDataBase.GetSqlStringCommand(strSQLString)
                    objDataBase.AddInParameter(dbCommand, "@centro_comercial", DbType.String, BE.Centro_comercial)
                    dbCommand.CommandTimeout = 100000000
                    Dim intNumeroRegistros As Boolean
                    ' True only when exactly one row was written; any other count rolls back and
                    ' returns False instead of throwing.
                    intNumeroRegistros = objDataBase.ExecuteNonQuery(dbCommand, dbTransaction) = 1
                    If (intNumeroRegistros = True) Then
                        dbTransaction.Commit()
                        Return True
                    Else
                        dbTransaction.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' Rolls back before rethrowing, so a failed insert leaves no partial work; the
                    ' outer Catch wraps the exception again with the same message.
                    dbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one record by key into a new CentrosComerciales_BE. When no row matches, the object is
    ''' returned unfilled rather than as Nothing, so a null check cannot detect a miss.
    ''' </summary>
    Public Shared Function Obtener(idcentro_comercial As Integer) As BusinessEntities.CentrosComerciales_BE

        Dim objDatabase As New SqlDatabase(BusinessEntities.General.Conexion)
        ' The integer key is joined inside quotes, and SQL Server converts the quoted text back to
        ' a number when comparing; for example, 7 gives WHERE idcentro_comercial='7'.
        Dim strSQLString As String = "SELECT idcentro_comercial, centro_comercial  FROM m_centros_comerciales WHERE idcentro_comercial='" & idcentro_comercial & "' "

        Dim dbo As DbCommand
        dbo = objDatabase.GetSqlStringCommand(strSQLString)

        Dim obj As New BusinessEntities.CentrosComerciales_BE

        Try
            dbo.CommandTimeout = 100000000
            Using dr As DbDataReader = CType(objDatabase.ExecuteReader(dbo), DbDataReader)
                If dr.HasRows Then
                    ' If several rows come back, each one overwrites the same object, so the last
                    ' row wins.
                    While dr.Read
                        ' Database nulls become 0 and "", so the entity never holds DBNull. IIf
                        ' evaluates both arguments, and reading the column twice has no side
                        ' effect.
                        obj.Idcentro_comercial = CInt(IIf(IsDBNull(dr("idcentro_comercial")) = True, 0, dr("idcentro_comercial")))
                        obj.Centro_comercial = CStr(IIf(IsDBNull(dr("centro_comercial")) = True, "", dr("centro_comercial")))
                    End While
                End If
            End Using

            Return obj
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Renames the record identified by BE.Idcentro_comercial; only centro_comercial changes.
    ''' Returns False, after rolling back, when no row has that key.
    ''' </summary>
    Public Shared Function Actualiza(BE As BusinessEntities.CentrosComerciales_BE) As Boolean
        Dim strSQLString As String = ""
        Dim objDataBase As New SqlDatabase(BusinessEntities.General.Conexion)

        Dim dbo As DbCommand

        Try
            Using dbConnection As DbConnection = objDataBase.CreateConnection()
                dbConnection.Open()
                Dim transaccion As DbTransaction = dbConnection.BeginTransaction()
                Try
                    strSQLString = "UPDATE m_centros_comerciales SET centro_comercial=@centro_comercial" _
                                                   & " WHERE idcentro_comercial='" & BE.Idcentro_comercial & "'"

                    dbo = objDataBase.GetSqlStringCommand(strSQLString)
                    objDataBase.AddInParameter(dbo, "@centro_comercial", DbType.String, BE.Centro_comercial)
                    dbo.CommandTimeout = 100000000
                    Dim intNumeroRegistros As Boolean = objDataBase.ExecuteNonQuery(dbo, transaccion) = 1
                    If (intNumeroRegistros = True) Then
                        transaccion.Commit()
                        Return True
                    Else
                        transaccion.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes one record by key. Returns False when no row matched, and throws a readable message
    ''' when the row is still referenced.
    ''' </summary>
    Public Shared Function Eliminar(idcentro_comercial As Integer) As Boolean

        Dim objDataBase As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim strSQLString As String = ""

        Dim dbCommand As DbCommand
        Dim i As Integer = 0
        Try
            Using dbConnection As DbConnection = objDataBase.CreateConnection()
                dbConnection.Open()
                Dim dbTransaction As DbTransaction = dbConnection.BeginTransaction()
                Try
                    strSQLString = "delete m_centros_comerciales where idcentro_comercial = '" & idcentro_comercial & "'"
                    dbCommand = objDataBase.GetSqlStringCommand(strSQLString)
                    dbCommand.CommandTimeout = 100000000
                    Dim intNumeroRegistros As Boolean
                    intNumeroRegistros = objDataBase.ExecuteNonQuery(dbCommand, dbTransaction) = 1
                    If (intNumeroRegistros = True) Then
                        dbTransaction.Commit()
                        Return True
                    Else
                        dbTransaction.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    dbTransaction.Rollback()
                    ' SQL Server raises error 547 when a statement conflicts with a constraint,
                    ' such as a foreign key in another table that still points at this row. That
                    ' case becomes the Spanish "in use" message, which the outer Catch passes on
                    ' unchanged.
                    If TypeOf ex Is System.Data.SqlClient.SqlException AndAlso CType(ex, System.Data.SqlClient.SqlException).Number = 547 Then
                        Throw New Exception("No se puede eliminar este registro, esta siendo usado")
                    End If
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
