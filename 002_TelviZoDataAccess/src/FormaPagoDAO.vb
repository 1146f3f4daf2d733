' Reads and writes payment-method rows in m_formapago through Enterprise Library's SqlDatabase,
' and each shared method opens its own connection from General.Conexion. The two list methods and
' traerFormaPago only read. nuevo and actualizaFormaPago run in one transaction: they get or reuse
' an audit id through Auditoria_DAO, record a movement, and then write the row, so the audit
' entries and the data commit or roll back together. eliminaFormaPago deletes by code in a
' transaction of its own. Errors are rethrown as a new Exception that carries only the original
' message.
Imports TelviZo.BusinessEntities
Imports SPM.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Utilitarios.Fecha
Imports System.Data.SqlClient
Imports System.Data.Common
Public Class FormaPagoDAO

    ''' <summary>
    ''' Returns every payment method whatever its codigo_estado, with its flag columns, as the first
    ''' table of the result set.
    ''' </summary>
    Public Shared Function listarTodos() As System.Data.DataTable

        ' NOLOCK reads without waiting on writers, so the list can include rows from uncommitted
        ' transactions.
        Dim sql As String = "select codigo_forpag," _
                            & "forma_pago,codigo_estado," _
                            & "idauditoria,flag_predeterminado,flag_credito,flag_efectivo,flag_gift_Card,flag_vale,flag_tarjeta_credito," _
                            & "flag_tarjeta_debito" _
                            & " from m_formapago with(nolock) "

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return db.ExecuteDataSet(cmd).Tables(0)
    End Function

    ''' <summary>
    ''' Reads m_forma_pagoventa, a separate table from the one the other methods use, and returns
    ''' only its name and code columns.
    ''' </summary>
    Public Shared Function listarTodosPOS() As System.Data.DataTable

        Dim sql As String = "select forma_pagoventa,codigo_forma_pagoventa" _
                            & " from m_forma_pagoventa WITH(nolock) "

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return db.ExecuteDataSet(cmd).Tables(0)
    End Function
    ''' <summary>
    ''' Inserts a new payment method and returns True only when exactly one row was inserted and
    ''' committed. If the audit step fails, it returns False and nothing is inserted.
    ''' </summary>
    Public Shared Function nuevo(ByVal be As FormaPagoBE) As Boolean
        Dim Resultado As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        Dim sql As String = ""
        Dim codigo = ""
        Using connection As DbConnection = db.CreateConnection
            connection.Open()
            Dim T As DbTransaction = connection.BeginTransaction()
            Try

                ' Passing Idauditoria = 0 asks Auditoria_DAO.Nuevo to create an audit header
                ' inside the same transaction. A nonzero value is reused as it is.
                If be.Idauditoria = 0 Then be.Idauditoria = Auditoria_DAO.Nuevo("m_formapago", T)
                Dim res As Boolean
                If be.Idauditoria > 0 Then

                    ' Movement type 1 marks a creation, and actualizaFormaPago logs type 2 for the
                    ' same audit id.
                    res = Auditoria_DAO.Nuevo_Movimientos(be.Idauditoria, 1, "NUEVA FORMA DE PAGO", T)


                    If res Then
                        'obtenemos un código nuevo
                        sql = "SELECT TOP 1 CAST(codigo_forpag AS INT) AS codigo_forpag FROM m_formapago WITH (UPDLOCK, HOLDLOCK) ORDER BY CAST(codigo_forpag AS INT) DESC"
                        cmd = db.GetSqlStringCommand(sql)
                        cmd.CommandTimeout = 100000000
                        Using dr As DbDataReader = db.ExecuteReader(cmd, T)
                            If dr.HasRows Then
                                While dr.Read

                                    ' The code column is text, so it is converted to a number,
                                    ' incremented, and zero-padded again. For example, a maximum
                                    ' of "041" gives 42 and then "042". Values of 1000 and above
                                    ' are not cut to three digits.
                                    Dim cod As Double = Val(dr("codigo_forpag")) + 1
                                    codigo = cod.ToString("000")
                                End While
                            Else
                                ' An empty table starts the codes at "000".
                                codigo = "000"
                            End If
                        End Using
                        cmd.Dispose()
                        ' New rows always start with codigo_estado '01'. The generated code, the
                        ' day count and the audit id are placed straight into the SQL text, and
                        ' only the name is passed as a parameter.
                        sql = "INSERT INTO m_formapago " _
                               & "(codigo_forpag,forma_pago,codigo_estado,nro_cuotas,idauditoria) " _
                               & "values('" & codigo & "',@forma_pago,'01'," & be.Nro_dias & "," & be.Idauditoria & ")"
                        cmd = db.GetSqlStringCommand(sql)
                        db.AddInParameter(cmd, "@forma_pago", DbType.String, be.forma_pago)
                        cmd.CommandTimeout = 100000000
                        If db.ExecuteNonQuery(cmd, T) = 1 Then
                            T.Commit()
                            Resultado = True
                        Else
                            T.Rollback()
                            Resultado = False
                        End If
                    Else
                        T.Rollback()
                        be.Idauditoria = 0
                    End If
                End If


            Catch ex As Exception
                ' Resetting the id keeps the caller's entity from holding an audit id whose row
                ' was just rolled back.
                be.Idauditoria = 0
                T.Rollback()
                Throw New Exception(ex.Message)
            End Try
        End Using
        Return Resultado
    End Function
    ''' <summary>
    ''' Returns a FormaPagoBE that is never Nothing. If no row matches, the caller gets a default
    ''' entity, and NULL columns become "" or 0.
    ''' </summary>
    Public Shared Function traerFormaPago(ByVal codigo_forpag As String) As FormaPagoBE
        Dim sql As String = "select codigo_forpag," _
                            & "forma_pago,nro_cuotas,codigo_estado," _
                            & "idauditoria " _
                            & " from m_formapago where codigo_forpag=@codigo_forpag"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        cmd = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@codigo_forpag", DbType.String, codigo_forpag)
        Dim be As New FormaPagoBE
        Try

            cmd.CommandTimeout = 100000000
            Using DR As DbDataReader = db.ExecuteReader(cmd)
                If DR.HasRows Then
                    While DR.Read
                        be.codigo_forpag = IIf(IsDBNull(DR("codigo_forpag")), "", DR("codigo_forpag"))
                        be.forma_pago = IIf(IsDBNull(DR("forma_pago")), "", DR("forma_pago"))
                        ' The nro_cuotas column is loaded into Nro_dias, the same property that
                        ' nuevo and actualizaFormaPago write back to nro_cuotas.
                        be.Nro_dias = IIf(IsDBNull(DR("nro_cuotas")), 0, DR("nro_cuotas"))
                        be.Codigo_estado = IIf(IsDBNull(DR("codigo_estado")), "", DR("codigo_estado"))
                        be.Idauditoria = IIf(IsDBNull(DR("idauditoria")), 0, DR("idauditoria"))
                    End While

                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return be
    End Function
    ''' <summary>
    ''' Updates the name, status and day count of an existing code, and logs a type 2 movement in
    ''' the same transaction.
    ''' </summary>
    Public Shared Function actualizaFormaPago(
            ByVal BE As FormaPagoBE) As Boolean
        Dim actualizo As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        Dim sql As String

        Using connection As DbConnection = db.CreateConnection
            connection.Open()
            Dim T As DbTransaction = connection.BeginTransaction()
            Try

                If BE.Idauditoria = 0 Then BE.Idauditoria = Auditoria_DAO.Nuevo("m_formapago", T)
                Dim res As Boolean
                If BE.Idauditoria > 0 Then

                    res = Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 2, "FORMA DE PAGO MODIFICADA", T)

                    If res Then
                        ' The audit id is written as well, because a row that had none receives
                        ' the one created above.
                        sql = "update m_formapago set idauditoria='" & BE.Idauditoria _
                            & "',codigo_estado=@codigo_estado" _
                            & ", forma_pago=@forma_pago,nro_cuotas=" & BE.Nro_dias _
                            & " where codigo_forpag = @codigo_forpag"
                        Try

                            cmd = db.GetSqlStringCommand(sql)
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, BE.Codigo_estado)
                            db.AddInParameter(cmd, "@forma_pago", DbType.String, BE.forma_pago)
                            db.AddInParameter(cmd, "@codigo_forpag", DbType.String, BE.codigo_forpag)
                            cmd.CommandTimeout = 100000000
                            ' An unknown code updates 0 rows, and a duplicated code updates more
                            ' than 1. Both cases roll back the update and the audit movement
                            ' together and return False.
                            If db.ExecuteNonQuery(cmd, T) = 1 Then

                                T.Commit()
                                actualizo = True
                            Else
                                T.Rollback()
                                actualizo = False
                            End If
                        Catch ex As Exception
                            Throw New Exception(ex.Message)
                        End Try
                    Else
                        T.Rollback()
                        ' The id is cleared after the rollback so the entity does not point at an
                        ' audit row that was discarded.
                        BE.Idauditoria = 0
                    End If
                End If

            Catch ex As Exception
                BE.Idauditoria = 0
                T.Rollback()
                Throw New Exception(ex.Message)
            End Try
        End Using
        Return actualizo
    End Function
    ''' <summary>
    ''' Deletes by code without any audit record. Anything other than exactly one affected row is
    ''' rolled back and returns False, and any error is rethrown.
    ''' </summary>
    Public Shared Function eliminaFormaPago(
        ByVal codigo_forpag As String) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand
        Dim sql As String = "delete from m_formapago where codigo_forpag = @codigo_forpag"

        Try
            Using connection = db.CreateConnection
                connection.Open()
                Dim transaccion = connection.BeginTransaction()
                cmd = db.GetSqlStringCommand(sql)
                db.AddInParameter(cmd, "@codigo_forpag", DbType.String, codigo_forpag)
                cmd.CommandTimeout = 100000000
                If db.ExecuteNonQuery(cmd, transaccion) = 1 Then
                    transaccion.Commit()
                Else
                    transaccion.Rollback()
                    Return False
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' True is returned only when a row was removed.
        Return True
    End Function

End Class
