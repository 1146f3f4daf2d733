Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports TelviZo.BusinessEntities
''' <summary>
''' Reads, inserts and updates rows of CONSIGNATARIO_CLIENTE_PARAMETRO, the table that links a
''' client, an identity number and a warehouse. Each shared method builds its own SqlDatabase from
''' General.Conexion, so the methods share no state and can be called in any order. Listar_Todos
''' joins that table with ALMACENES and M_PERSONAS, optionally narrowed by a caller-supplied SQL
''' condition. Nuevo and Actualizar each open a fresh connection, work inside a transaction and
''' commit only when exactly one row is affected. Any failure is rethrown as a plain Exception that
''' carries only the original message.
''' </summary>
Public Class ConfiguracionConsignaciones_DAO

    Public Shared Function Listar_Todos(Filtro As String) As DataTable

        Dim comando As DbCommand
        Dim db As SqlDatabase
        ' The trailing "where 1=1" lets a filter be appended with a leading AND without checking
        ' whether a WHERE clause already exists.
        Dim strSQL As String = "select a.IDSECUENCIA, a.IDCLIENTE,c.PERSONA, a.NUMERO_IDENTIDAD,b.IDALMACEN, b.ALMACEN from CONSIGNATARIO_CLIENTE_PARAMETRO a with (nolock) inner join ALMACENES B with (nolock) ON B.IDALMACEN=A.IDALMACEN inner join M_PERSONAS c with (nolock) ON a.idcliente=c.IDPERSONA where 1=1  "

        If Filtro <> "" Then
            ' Filtro is appended verbatim, so it must be a complete SQL boolean condition that
            ' uses the aliases a, b or c, for example "a.IDCLIENTE='X'".
            strSQL = strSQL & "AND " & Filtro
        End If

        db = New SqlDatabase(General.Conexion)

        comando = db.GetSqlStringCommand(strSQL)

        Try
            comando.CommandTimeout = 100000000
            ' Only the first table of the returned data set is used.
            Return db.ExecuteDataSet(comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Nuevo(IDCLIENTE As String, NUMERO_IDENTIDAD As String, IDALMACEN As String) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim strSQL As String = ""
        Dim comando As DbCommand
        Dim IDSECUENCIA As Integer = 0


        Try
            Using cnx As DbConnection = db.CreateConnection()
                cnx.Open()
                Dim tx As DbTransaction = cnx.BeginTransaction
                Try


                    ' The updlock and holdlock hints keep the read range locked until the
                    ' transaction ends, so two concurrent calls cannot get the same number. An
                    ' empty table gives 0+1 = 1, and a current maximum of 7 gives 8.
                    strSQL = "Select isnull(max(idsecuencia),0)+1 from CONSIGNATARIO_CLIENTE_PARAMETRO with (updlock, holdlock) "
                    comando = db.GetSqlStringCommand(strSQL)
                    comando.CommandTimeout = 100000000
                    ' Passing tx runs the query on the transaction's connection, and the scalar is
                    ' converted to Integer on assignment.
                    IDSECUENCIA = db.ExecuteScalar(comando, tx)
                    comando.Dispose()

                    strSQL = "INSERT INTO CONSIGNATARIO_CLIENTE_PARAMETRO (IDSECUENCIA,IDCLIENTE,NUMERO_IDENTIDAD,IDALMACEN ) VALUES ( @IDSECUENCIA,@IDCLIENTE,@NUMERO_IDENTIDAD,@IDALMACEN) "
                    comando = db.GetSqlStringCommand(strSQL)
                    comando.CommandTimeout = 100000000
                    db.AddInParameter(comando, "@IDSECUENCIA", DbType.Int32, IDSECUENCIA)
                    ' An IDCLIENTE, NUMERO_IDENTIDAD or IDALMACEN passed as Nothing is stored as
                    ' an empty string rather than NULL.
                    db.AddInParameter(comando, "@IDCLIENTE", DbType.String, If(IDCLIENTE, ""))
                    db.AddInParameter(comando, "@NUMERO_IDENTIDAD", DbType.String, If(NUMERO_IDENTIDAD, ""))
                    db.AddInParameter(comando, "@IDALMACEN", DbType.String, If(IDALMACEN, ""))

                    ' The transaction commits only when exactly one row was inserted; otherwise it
                    ' is rolled back and the method returns False.
                    Dim Resultado As Boolean = db.ExecuteNonQuery(comando, tx) = 1

                    If Resultado Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    tx.Rollback()
                    ' Rolling back before rethrowing also releases the locks taken by the maximum
                    ' query.
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    Public Shared Function Actualizar(IDSECUENCIA As String, IDCLIENTE As String, NUMERO_IDENTIDAD As String, IDALMACEN As String) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim strSQL As String = ""
        Dim comando As DbCommand
        Dim Resultado As Boolean
        Try
            Using cnx As DbConnection = db.CreateConnection()
                cnx.Open()
                Dim tx As DbTransaction = cnx.BeginTransaction
                Try

                    strSQL = "  update CONSIGNATARIO_CLIENTE_PARAMETRO SET IDCLIENTE=@IDCLIENTE, NUMERO_IDENTIDAD=@NUMERO_IDENTIDAD, IDALMACEN=@IDALMACEN WHERE IDSECUENCIA=@IDSECUENCIA "

                    comando = db.GetSqlStringCommand(strSQL)
                    comando.CommandTimeout = 100000000
                    db.AddInParameter(comando, "@IDCLIENTE", DbType.String, If(IDCLIENTE, ""))
                    db.AddInParameter(comando, "@NUMERO_IDENTIDAD", DbType.String, If(NUMERO_IDENTIDAD, ""))
                    db.AddInParameter(comando, "@IDALMACEN", DbType.String, If(IDALMACEN, ""))
                    ' IDSECUENCIA is sent as a string parameter, and SQL Server converts it when
                    ' comparing it with the key column.
                    db.AddInParameter(comando, "@IDSECUENCIA", DbType.String, If(IDSECUENCIA, ""))

                    ' When no row matches IDSECUENCIA, Resultado stays False, nothing is
                    ' committed, and the method returns False.
                    Resultado = db.ExecuteNonQuery(comando, tx) = 1

                    If Resultado Then
                        Resultado = True
                        tx.Commit()
                    End If

                Catch ex As Exception
                    Resultado = False
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        ' This line is reached only when no exception occurred.
        Return Resultado

    End Function


End Class
