Option Strict On
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data
Partial Public Class Documento_Transaccion_DAO


    ''' <summary>
    ''' Actualiza el movimiento del voucher
    ''' </summary>
    ''' <param name="IdTransaccion">Identificador de la transaccion</param>
    ''' <param name="Movimiento">Identifcador de rechazo de voucher</param>
    ''' <param name="Idvoucher">Identificador del voucher</param>
    ''' <returns>True o False</returns>
    Public Shared Function actualizaVoucherCobranzaCredito(ByVal IdTransaccion As Integer, ByVal Movimiento As Integer, ByVal Idvoucher As Integer, ByVal Fecha As DateTime) As Boolean
        Dim Instancia_db As New SqlDatabase(General.Conexion())
        Dim Retorno As Boolean = False '|_Se establece la bandera en falso'|
        Dim Consulta1 As String = " "
        Dim ConsultaSQL1 As DbCommand = Instancia_db.GetSqlStringCommand(Consulta1)

        ' A movement counts as existing only if it is dated on the document's own date; a movement
        ' for this transaction on any other date still lets the insert run. If cabecera_documento
        ' has no row for the transaction, nothing matches and the insert runs.
        Dim Consulta As String = "Select fecha from movimiento_documento_voucher  with(nolock) where idtransaccion = @IdTransaccion" & " and fecha = (select fecha_documento from cabecera_documento with(nolock) where idtransaccion = @IdTransaccion)" '|_Se crea la consulta para verificar si la transaccion existe'|
        Dim ConsultaSQL As DbCommand = Instancia_db.GetSqlStringCommand(Consulta)
        Instancia_db.AddInParameter(ConsultaSQL, "@IdTransaccion", DbType.Int32, IdTransaccion)

        Try
            ConsultaSQL.CommandTimeout = 100000000

            Using resultado As DbDataReader = CType(Instancia_db.ExecuteReader(ConsultaSQL), DbDataReader)
                If resultado.HasRows Then       '|_Se verifica si existe la transaccion en la tabla movimiento_documento_voucher, si no existe se guarda el movimiento
                Else
                    ' The insert has no column list, so the values must follow the table's column
                    ' order: transaction, movement, voucher, date.
                    Dim Consulta2 As String = "insert into movimiento_documento_voucher values (@IdTransaccion,@Movimiento,@Idvoucher,@Fecha)"
                    Dim ConsultaSQL2 As DbCommand = Instancia_db.GetSqlStringCommand(Consulta2)
                    Instancia_db.AddInParameter(ConsultaSQL2, "@IdTransaccion", DbType.Int32, IdTransaccion)
                    Instancia_db.AddInParameter(ConsultaSQL2, "@Movimiento", DbType.Int32, Movimiento)
                    Instancia_db.AddInParameter(ConsultaSQL2, "@Idvoucher", DbType.Int32, Idvoucher)
                    ' The date is sent as text in the form that Definiciones.MiFecha returns, not
                    ' as a DateTime.
                    Instancia_db.AddInParameter(ConsultaSQL2, "@Fecha", DbType.String, Definiciones.MiFecha(Fecha))
                    Try
                        Using Cnx As DbConnection = Instancia_db.CreateConnection '|_Abre una conexion a la base de datos'|
                            Cnx.Open() '|_Se abre la conexion'|
                            Dim Transaccion As DbTransaction = Cnx.BeginTransaction '|_Se inicia una transaccion'|
                            Try
                                ConsultaSQL2.CommandTimeout = 100000000
                                ' The commit happens only when at least one row was written;
                                ' otherwise nothing is committed and the result stays False.
                                If Instancia_db.ExecuteNonQuery(ConsultaSQL2, Transaccion) >= 1 Then '|_La consulta debe devolver al menos uno'|
                                    Transaccion.Commit()   '|_Se confirma la transaccion'|
                                    ' Retorno is still False here, so this sets it to True.
                                    Retorno = Not Retorno
                                End If
                            Catch EX As Exception
                                Transaccion.Rollback() '|_Si ocurre un error se hace un rollback'|
                                Retorno = False
                                Throw New Exception(EX.Message)    '|_Se devuelve el mensaje de error'|
                            End Try
                        End Using
                    Catch ex As Exception
                        Throw New Exception(ex.Message)    '|_Si ocurre un error se devuelve el mensaje de error'|
                    End Try
                End If

            End Using
            ' Returns False when a movement already exists on the document's date.
            Return Retorno
        Catch ex As Exception
            Throw New Exception(ex.Message)  '|_Si ocurre un error se devuelve el mensaje de error'|
        End Try

    End Function

End Class
