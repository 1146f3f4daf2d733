' Records a daily point-of-sale closing as one header row plus detail rows for the company set in
' the application settings, and counts the headers already stored for a date. Nuevo opens a
' transaction and reads the highest secuencia for that company and date. It inserts the header
' with the next number, then sends every detail insert as one batched command that reuses the
' header's company, secuencia and date. The transaction commits only when the row counts match
' what was sent; otherwise it rolls back. All parameters pass through one helper as strings, and
' dates are formatted by Definiciones.MiFecha.
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration

Public Class Cierre_Diario_Pos_DAO

    ''' <summary>
    ''' Every parameter is typed DbType.String, and a Nothing value becomes an empty string. Numeric
    ''' values such as secuencia and the amounts are therefore converted with CStr by the callers
    ''' before they arrive here.
    ''' </summary>
    Private Shared Sub Agregar_Parametro(ByVal CnSql As SqlDatabase, ByVal Cmd As DbCommand, ByVal Nombre As String, ByVal Valor As String)
        CnSql.AddInParameter(Cmd, Nombre, DbType.String, If(Valor, ""))
    End Sub

    ''' <summary>
    ''' Counts the header rows for the configured company on the day part of Fecha. The time of day
    ''' is dropped through .Date before formatting.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Fecha As Date) As Integer
        Dim Sql As String = "SELECT COUNT(fecha) FROM cabecera_cierre_diario_pos WHERE codigo_empresa=@codigo_empresa AND fecha=@fecha "
        Dim CnSql As New SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = CnSql.GetSqlStringCommand(Sql)
        Dim Cantidad As Integer

        Agregar_Parametro(CnSql, Cmd, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(CnSql, Cmd, "@fecha", Definiciones.MiFecha(Fecha.Date))

        Try
            Cmd.CommandTimeout = 100000000
            ' The COUNT comes back from ExecuteScalar as an Object and is converted to Integer
            ' when assigned.
            Cantidad = CnSql.ExecuteScalar(Cmd)
            Return Cantidad
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Nuevo(ByVal BE As Cierre_Diario_Pos_BE) As Boolean
        ' This query runs inside the same transaction as the inserts that follow, so the number it
        ' reads is used on that one connection.
        Dim Sql As String = "SELECT TOP 1 secuencia FROM cabecera_cierre_diario_pos WHERE codigo_empresa=@codigo_empresa AND fecha=@fecha ORDER BY secuencia DESC"
        Dim CnSql As New SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = CnSql.GetSqlStringCommand(Sql)
        Dim CmdTran2 As DbCommand
        Dim Cont As Integer = 0
        Dim Secuencia As Integer = 0
        Dim sqlrn As String
        Dim Parametros As New List(Of KeyValuePair(Of String, String))

        Agregar_Parametro(CnSql, Cmd, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
        Agregar_Parametro(CnSql, Cmd, "@fecha", Definiciones.MiFecha(BE.Fecha.Date))

        Try
            Using Cn As DbConnection = CnSql.CreateConnection
                Cn.Open()
                Dim Tx As DbTransaction = Cn.BeginTransaction
                Try
                    Cmd.CommandTimeout = 100000000
                    Using dr As DbDataReader = CnSql.ExecuteReader(Cmd, Tx)
                        ' If the highest stored secuencia is 4, the DESC ordering returns 4 first
                        ' and Secuencia becomes 5. With no rows, numbering starts at 1.
                        If dr.HasRows Then
                            While dr.Read
                                Secuencia = dr("secuencia") + 1
                            End While
                        Else
                            Secuencia = 1
                        End If
                        dr.Close()
                    End Using
                    Cmd.Dispose()
                    Sql = ""
                    Sql = "INSERT INTO cabecera_cierre_diario_pos (codigo_empresa,secuencia,fecha,estado,fecha_creacion,usuario_creacion,maquina_creacion) VALUES (@codigo_empresa,@secuencia,@fecha,@estado,@fecha_creacion,@usuario_creacion,@maquina_creacion)"
                    Cmd = CnSql.GetSqlStringCommand(Sql)
                    Agregar_Parametro(CnSql, Cmd, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                    Agregar_Parametro(CnSql, Cmd, "@secuencia", CStr(Secuencia))
                    Agregar_Parametro(CnSql, Cmd, "@fecha", Definiciones.MiFecha(BE.Fecha.Date))
                    Agregar_Parametro(CnSql, Cmd, "@estado", BE.Estado)
                    Agregar_Parametro(CnSql, Cmd, "@fecha_creacion", Definiciones.MiFecha(Now))
                    Agregar_Parametro(CnSql, Cmd, "@usuario_creacion", ConfigurationManager.AppSettings("usuario_id"))
                    Agregar_Parametro(CnSql, Cmd, "@maquina_creacion", Definiciones.Maquina)
                    sqlrn = ""
                    Cmd.CommandTimeout = 100000000
                    ' Details are written only when the header insert reports exactly one affected
                    ' row.
                    If CnSql.ExecuteNonQuery(Cmd, Tx) = 1 Then
                        For Each obj As Cierre_Diario_Pos_BE.DetalleBE In BE.Detalles
                            Cont += 1
                            ' Each detail's parameter names are suffixed with its position, so all
                            ' the statements can share one command. For example, the second detail
                            ' uses @item_2 and @importe_soles_2.
                            sqlrn = sqlrn & "INSERT INTO detalle_cierre_diario_pos (codigo_empresa,secuencia,fecha,item,codigo_formapago," &
                                                    "forma_pago,importe_soles,importe_dolares) " &
                                    "VALUES (@codigo_empresa,@secuencia,@fecha,@item_" & Cont & ",@codigo_formapago_" & Cont & ",@forma_pago_" & Cont & ",@importe_soles_" & Cont & ",@importe_dolares_" & Cont & "); "
                            Parametros.Add(New KeyValuePair(Of String, String)("@item_" & Cont, CStr(obj.Item)))
                            Parametros.Add(New KeyValuePair(Of String, String)("@codigo_formapago_" & Cont, obj.Codigo_FormaPago))
                            Parametros.Add(New KeyValuePair(Of String, String)("@forma_pago_" & Cont, obj.Forma_Pago))
                            Parametros.Add(New KeyValuePair(Of String, String)("@importe_soles_" & Cont, CStr(obj.Importe_Soles)))
                            Parametros.Add(New KeyValuePair(Of String, String)("@importe_dolares_" & Cont, CStr(obj.Importe_Dolares)))
                        Next
                        ' When there are no details, the header alone is committed.
                        If Cont = 0 Then
                            Tx.Commit()
                            Return True
                        End If
                        CmdTran2 = CnSql.GetSqlStringCommand(sqlrn)
                        ' The company, secuencia and date parameters are added once, because every
                        ' statement in the batch refers to the same names.
                        Agregar_Parametro(CnSql, CmdTran2, "@codigo_empresa", ConfigurationManager.AppSettings("codigo_empresa"))
                        Agregar_Parametro(CnSql, CmdTran2, "@secuencia", CStr(Secuencia))
                        Agregar_Parametro(CnSql, CmdTran2, "@fecha", Definiciones.MiFecha(BE.Fecha.Date))
                        For Each p As KeyValuePair(Of String, String) In Parametros
                            Agregar_Parametro(CnSql, CmdTran2, p.Key, p.Value)
                        Next
                        CmdTran2.CommandTimeout = 100000000
                        ' The batch's total affected rows must equal the number of details. With 3
                        ' details, three single-row inserts give 3, and the transaction commits.
                        If CnSql.ExecuteNonQuery(CmdTran2, Tx) = Cont Then
                            Tx.Commit()
                            Return True
                        End If
                    End If
                    ' This line is reached when the header did not affect exactly one row or the
                    ' detail count differed. Nothing is kept, and the method returns False.
                    Tx.Rollback()
                    Return False
                Catch ex As Exception
                    ' On any error, the header and any inserted details are rolled back together
                    ' before the message is rethrown.
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
