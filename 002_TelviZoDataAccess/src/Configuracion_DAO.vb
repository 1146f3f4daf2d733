Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

''' <summary>
''' Reads and writes the Configuracion table, whose rows are identified by the pair IdTabla and
''' IdItem. Each method builds its own SqlDatabase from BusinessEntities.General.Conexion. Inserts,
''' updates and deletes each run in their own transaction, which commits only when exactly one row
''' changes.
''' </summary>
Public Class Configuracion_DAO


#Region "....Nuevo Configuracion....."

    ''' <summary>
    ''' Inserts one configuration row from BE. IdTabla, IdItem and bEstado are converted to strings
    ''' and sent as string parameters, so SQL Server converts them to the column types.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Configuracion_BE) As Boolean
        Dim objDataBase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)

        Dim strSQLString As String = ""
        Dim dbCommand As System.Data.Common.DbCommand
        Try
            Using dbConnection As System.Data.Common.DbConnection = objDataBase.CreateConnection()
                dbConnection.Open()
                Dim dbTransaction As System.Data.Common.DbTransaction = dbConnection.BeginTransaction()
                Try
                    ' The name soluflex_cpe..Configuracion addresses the table in that database
                    ' under the login's default schema, whatever the connection's current database
                    ' is.
                    strSQLString = "INSERT INTO soluflex_cpe..Configuracion (IdTabla, IdItem, vcValor, vcAbreviatura, bEstado)" _
                    & " VALUES (@IdTabla," _
                    & "@IdItem," _
                    & "@vcValor," _
                    & "@vcAbreviatura," _
                    & "@bEstado)"
                    dbCommand = objDataBase.GetSqlStringCommand(strSQLString)
                    objDataBase.AddInParameter(dbCommand, "@IdTabla", DbType.String, Convert.ToString(BE.IdTabla))
                    objDataBase.AddInParameter(dbCommand, "@IdItem", DbType.String, Convert.ToString(BE.IdItem))
                    objDataBase.AddInParameter(dbCommand, "@vcValor", DbType.String, BE.vcValor)
                    objDataBase.AddInParameter(dbCommand, "@vcAbreviatura", DbType.String, BE.vcAbreviatura)
                    objDataBase.AddInParameter(dbCommand, "@bEstado", DbType.String, Convert.ToString(BE.bEstado))
                    dbCommand.CommandTimeout = 100000000
                    Dim intNumeroRegistros As Boolean
                    ' A count other than 1 rolls back and returns False; errors roll back and are
                    ' rethrown as a plain Exception carrying only the message.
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
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

#Region "...Actualiza  Configuracion..."

    Public Shared Function Actualiza(BE As BusinessEntities.Configuracion_BE) As Boolean
        Dim strSQLString As String = ""
        Dim objDataBase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)

        Dim dbo As System.Data.Common.DbCommand


        Try
            Using dbConnection As System.Data.Common.DbConnection = objDataBase.CreateConnection()
                dbConnection.Open()
                Dim transaccion As System.Data.Common.DbTransaction = dbConnection.BeginTransaction()
                Try

                    strSQLString = "update soluflex_cpe..Configuracion set  IdItem =  " _
                          & "@IdItem," _
                          & " vcValor = @vcValor," _
                          & " vcAbreviatura = @vcAbreviatura," _
                          & " bEstado = @bEstado" _
                          & " where IdTabla = @IdTabla and IdItem = @IdItem"

                    dbo = objDataBase.GetSqlStringCommand(strSQLString)
                    ' Parameters are bound by name, so the order they are added in need not follow
                    ' the placeholders in the SQL text.
                    objDataBase.AddInParameter(dbo, "@IdItem", DbType.String, Convert.ToString(BE.IdItem))
                    objDataBase.AddInParameter(dbo, "@IdTabla", DbType.String, Convert.ToString(BE.IdTabla))
                    objDataBase.AddInParameter(dbo, "@vcValor", DbType.String, BE.vcValor)
                    objDataBase.AddInParameter(dbo, "@vcAbreviatura", DbType.String, BE.vcAbreviatura)
                    objDataBase.AddInParameter(dbo, "@bEstado", DbType.String, Convert.ToString(BE.bEstado))
                    dbo.CommandTimeout = 100000000
                    Dim intNumeroRegistros As Boolean
                    ' Returns False after rolling back when no row has this IdTabla and IdItem
                    ' pair.
                    intNumeroRegistros = objDataBase.ExecuteNonQuery(dbo, transaccion) = 1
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

#End Region

#Region "....Listar todos......"

    ''' <summary>
    ''' Returns every row of the qualified configuration table, with no filter, as the first table
    ''' of the DataSet.
    ''' </summary>
    Public Shared Function Listar_Todas_Configuraciones() As DataTable
        Dim strSQLString As String

        strSQLString = "select IdTabla, IdItem, vcValor, vcAbreviatura, bEstado from  soluflex_cpe..Configuracion"

        Dim dbo As System.Data.Common.DbCommand

        Dim objDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)

        dbo = objDatabase.GetSqlStringCommand(strSQLString)

        Try
            dbo.CommandTimeout = 100000000
            Dim dtLista As DataTable
            dtLista = objDatabase.ExecuteDataSet(dbo).Tables(0)
            Return dtLista
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "....Eliminar....."

    ''' <summary>
    ''' Deletes the row with the given IdTabla and IdItem. The result is kept in iReturn and
    ''' returned after the connection is closed, so a delete that matches no row rolls back and
    ''' yields False.
    ''' </summary>
    Public Shared Function eliminarConfiguracion(IdTabla As String, IdItem As String) As Boolean
        Dim objDataBase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)

        Dim strSQLString As String
        Dim dbCommand As System.Data.Common.DbCommand
        Dim iReturn As Boolean
        iReturn = False
        Try
            Using dbConnection As System.Data.Common.DbConnection = objDataBase.CreateConnection()
                dbConnection.Open()
                Dim dbTransaction As System.Data.Common.DbTransaction = dbConnection.BeginTransaction()
                Try
                    strSQLString = "delete from soluflex_cpe..Configuracion where IdTabla=@IdTabla " _
                                   & " And IdItem =@IdItem"
                    dbCommand = objDataBase.GetSqlStringCommand(strSQLString)
                    objDataBase.AddInParameter(dbCommand, "@IdTabla", DbType.String, IdTabla)
                    objDataBase.AddInParameter(dbCommand, "@IdItem", DbType.String, IdItem)
                    dbCommand.CommandTimeout = 100000000
                    Dim intNumeroRegistros As Boolean
                    intNumeroRegistros = objDataBase.ExecuteNonQuery(dbCommand, dbTransaction) = 1
                    If (intNumeroRegistros = True) Then
                        dbTransaction.Commit()
                        iReturn = True
                    Else
                        dbTransaction.Rollback()
                        iReturn = False
                    End If


                Catch ex As Exception
                    dbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' Reached only when no exception was thrown, since both Catch blocks rethrow.
        Return iReturn
    End Function

#End Region

#Region "...Listar Configurador filtrado..."

    ''' <summary>
    ''' Lists the configuration rows that equal every non-empty argument. An empty or Nothing
    ''' argument adds no condition, so calling with all five empty returns the whole table. The
    ''' table name here is unqualified, so it is looked up in the connection's current database.
    ''' </summary>
    Public Shared Function Listar_Configuracion_filtros(IdTabla As String, IdItem As String, vcValor As String, vcAbreviatura As String, bEstado As String) As DataTable

        Dim strSQLString As String
        strSQLString = "select IdTabla, IdItem, vcValor, vcAbreviatura, bEstado from  Configuracion WHERE 1=1"

        ' Example: with IdTabla "3" and bEstado "1" and the rest empty, the text becomes "...
        ' WHERE 1=1 and IdTabla = @IdTabla and bEstado = @bEstado".
        If IdTabla <> "" Then
            strSQLString = strSQLString & " and IdTabla = @IdTabla"
        End If
        If IdItem <> "" Then
            strSQLString = strSQLString & " and IdItem = @IdItem"
        End If
        If vcValor <> "" Then
            strSQLString = strSQLString & " and vcValor = @vcValor"
        End If
        If vcAbreviatura <> "" Then
            strSQLString = strSQLString & " and vcAbreviatura = @vcAbreviatura"
        End If
        If bEstado <> "" Then
            strSQLString = strSQLString & " and bEstado = @bEstado"
        End If


        Dim objDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)

        Dim dbo As System.Data.Common.DbCommand
        dbo = objDatabase.GetSqlStringCommand(strSQLString)

        ' These tests must stay the same as the ones that built the SQL text, because a
        ' placeholder with no parameter makes SQL Server reject the command. Every value is sent
        ' as a string.
        If IdTabla <> "" Then
            objDatabase.AddInParameter(dbo, "@IdTabla", DbType.String, IdTabla)
        End If
        If IdItem <> "" Then
            objDatabase.AddInParameter(dbo, "@IdItem", DbType.String, IdItem)
        End If
        If vcValor <> "" Then
            objDatabase.AddInParameter(dbo, "@vcValor", DbType.String, vcValor)
        End If
        If vcAbreviatura <> "" Then
            objDatabase.AddInParameter(dbo, "@vcAbreviatura", DbType.String, vcAbreviatura)
        End If
        If bEstado <> "" Then
            objDatabase.AddInParameter(dbo, "@bEstado", DbType.String, bEstado)
        End If

        Try
            dbo.CommandTimeout = 100000000
            Dim dtLista As DataTable
            dtLista = objDatabase.ExecuteDataSet(dbo).Tables(0)


            Return dtLista
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "....Cargar Parametros..."

    ''' <summary>
    ''' Adds the six parameters that the Configuracion_Mnt stored procedure receives to cmd and
    ''' returns the same command object, so the call can be nested inside ExecuteReader. The
    ''' SqlDatabase created here only adds parameters and opens no connection.
    ''' </summary>
    Public Shared Function GetPropiedades(ByVal cmd As System.Data.Common.DbCommand, ByVal oEntity As BusinessEntities.Configuracion_BE) As System.Data.Common.DbCommand

        Try
            Dim objDataBase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)

            ' IdTabla and IdItem are sent here as Int32, whereas Nuevo and Actualiza send them as
            ' strings.
            objDataBase.AddInParameter(cmd, "@IdTabla", DbType.Int32, oEntity.IdTabla)
            objDataBase.AddInParameter(cmd, "@IdItem", DbType.Int32, oEntity.IdItem)
            objDataBase.AddInParameter(cmd, "@vcValor", DbType.String, oEntity.vcValor)
            objDataBase.AddInParameter(cmd, "@vcAbreviatura", DbType.String, oEntity.vcAbreviatura)
            objDataBase.AddInParameter(cmd, "@bEstado", DbType.Object, oEntity.bEstado)

            ' TipoConsulta from the entity reaches the stored procedure as @Tipo.
            objDataBase.AddInParameter(cmd, "@Tipo", DbType.String, oEntity.TipoConsulta)

            Return cmd
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

#End Region

#Region "...Selecionar datos configuracion...."

    ''' <summary>
    ''' Runs the Configuracion_Mnt stored procedure with parameters taken from oEntity, and returns
    ''' lstList.
    ''' </summary>
    Public Shared Function fnGetConfiguracion(ByVal oEntity As BusinessEntities.Configuracion_BE) As List(Of BusinessEntities.Configuracion_BE)

        Dim objDataBase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion)
        ' GetStoredProcCommand makes a command of type StoredProcedure, so only the procedure name
        ' is given and the parameters are added by name.
        Dim objdbc As System.Data.Common.DbCommand = objDataBase.GetStoredProcCommand("Configuracion_Mnt")
        Dim lstList As New List(Of BusinessEntities.Configuracion_BE)
        Try
            ' GetPropiedades fills in objdbc's parameters before the reader opens. The Using block
            ' disposes the reader even when an exception is thrown.
            Using drd As System.Data.Common.DbDataReader = CType(objDataBase.ExecuteReader(GetPropiedades(objdbc, oEntity)), System.Data.Common.DbDataReader)
                If drd.HasRows Then
                    While drd.Read

                        oEntity = New BusinessEntities.Configuracion_BE
                    End While
                    drd.Close()
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return lstList
    End Function

#End Region

End Class
