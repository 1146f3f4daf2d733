' Records a birthday-discount use for a person by inserting one personas_onomastico row in its own
' transaction, and commits only when exactly one row is written.
Imports System.Data.Common
Imports System.Data.SqlTypes
Imports System.Data.SqlClient


Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess.CalculosDAO
Partial Public Class DocumentoVentaDAO

    ''' <summary>
    ''' Returns True after a commit when the insert affects one row, and False after a rollback
    ''' otherwise; any error rolls back and is rethrown as a new Exception that carries only the
    ''' original message.
    ''' </summary>
    Public Shared Function GrabarDescCumple(ByVal idPersona As Integer, ByVal ID As Integer, ByVal codigo_marca_sucursal As Integer) As Boolean


        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String

        Try

            Using connection As DbConnection = db.CreateConnection()

                connection.Open()
                Dim transaction As DbTransaction = connection.BeginTransaction()

                Try
                    ' The row gets the server's current date and codigo_estado '01', so idPersona
                    ' 5, ID 12 and codigo_marca_sucursal 3 give VALUES (5,getdate(),12,3,'01').
                    sql = "INSERT INTO personas_onomastico (idpersona,fecha,idtransaccion,codigo_marca,codigo_estado) VALUES (" &
                    idPersona & ",getdate()," & ID & "," & codigo_marca_sucursal & ",'01')"

                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000

                    Dim result As Boolean
                    ' Passing the transaction runs the command on the opened connection, so the
                    ' Commit or Rollback below covers it.
                    result = (db.ExecuteNonQuery(cmd, transaction) = 1)

                    If result Then
                        'Hacemos commit de la transaccion
                        transaction.Commit()
                        Return True
                    Else
                        transaction.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    'Hacemos rollback de la transaccion
                    transaction.Rollback()

                    Throw New Exception(ex.Message)
                End Try

            End Using

        Catch ex As Exception
            ' Also wraps errors raised while opening the connection or beginning the transaction.
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
