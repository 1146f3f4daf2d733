Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports System.Data.Common

Public Class Almacen_Privilegio_DAO


    ''' <summary>
    ''' Lista Los Privilegios Segun el almacen
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal IdAlmacen As Integer) As DataTable


        ' Loads the privilege rows of one warehouse for the company named by the "idempresa" app
        ' setting. The join to ALMACENES_MOVIMIENTOS adds each movement's name, and the rows are
        ' ordered by movement id. The nolock hints read without shared locks, so rows from
        ' transactions that have not committed can appear.
        Dim query As String = "select P.IDEMPRESA, P.IDALMACEN, P.IDMOVIMIENTO, M.MOVIMIENTO_ALMACEN, P.CODIGO_USUARIO," & _
                                     " P.FLAG_R, P.FLAG_W, P.FLAG_D " & _
                                     " from ALMACENES_PRIVILEGIOS P with (nolock) " & _
                                     " join ALMACENES_MOVIMIENTOS M with (nolock) on P.IDMOVIMIENTO = M.IDMOVIMIENTO " & _
                                     " where P.IDEMPRESA = " & ConfigurationManager.AppSettings.Item("idempresa") & _
                                     " AND P.IDALMACEN = " & IdAlmacen & _
                                     " ORDER BY idmovimiento"

        Dim db = New SqlDatabase(General.Conexion)
        Dim dbCmd As DbCommand
        dbCmd = db.GetSqlStringCommand(query)
        Try
            dbCmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCmd).Tables(0)
        Catch ex As Exception
            ' Only the message is kept, so callers receive a plain Exception without the original
            ' type or stack trace.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces every privilege row of the warehouse with the rows in TB, inside one transaction
    ''' opened here. The steps run in order: an audit record, a delete of the existing rows, then a
    ''' bulk insert of TB.
    ''' </summary>
    Public Shared Function Actualizar(ByRef TB As DataTable, ByVal IdAlmacen As Integer) As Boolean
        Dim Respuesta As Boolean
        Dim query As String = ""


        Dim db = New SqlDatabase(General.Conexion)
        Dim dbCmd As DbCommand
        Using cn As DbConnection = db.CreateConnection()
            cn.Open()
            Dim tr As DbTransaction = cn.BeginTransaction()
            Try
                ' The open transaction is handed to both audit calls so they run inside it. The
                ' movement entry and everything after it run only when the returned id is
                ' positive.
                Dim Id As Integer = Auditoria_DAO.Nuevo("ALMACENES_PRIVILEGIOS", tr)
                If Id > 0 Then
                    Dim ok As Boolean = Auditoria_DAO.Nuevo_Movimientos(Id, 2, "", tr)

                    If ok Then

                        query = "DELETE ALMACENES_PRIVILEGIOS " & _
                                " where IDEMPRESA = " & ConfigurationManager.AppSettings.Item("idempresa") & _
                                " AND IDALMACEN = " & IdAlmacen & "; "

                        dbCmd = db.GetSqlStringCommand(query)
                        dbCmd.CommandTimeout = 100000000
                        ' ExecuteNonQuery returns the number of rows deleted, so a warehouse with
                        ' no privileges yet (zero rows) still counts as success.
                        ok = (db.ExecuteNonQuery(dbCmd, tr) >= 0)

                        If ok Then

                            ' No column mappings are set, so SqlBulkCopy matches TB's columns to
                            ' the table by position and TB must follow the table's column order.
                            ' Passing tr puts every 1000-row batch under the same commit.
                            Using Bk As New SqlClient.SqlBulkCopy(cn, SqlClient.SqlBulkCopyOptions.Default, tr)
                                With Bk
                                    .BatchSize = 1000
                                    .BulkCopyTimeout = 999999999
                                    .DestinationTableName = "ALMACENES_PRIVILEGIOS"
                                    .WriteToServer(TB)
                                End With

                            End Using

                        End If

                        tr.Commit()
                        Respuesta = True
                    Else
                        tr.Rollback()
                        Respuesta = False
                    End If

                End If

            Catch ex As Exception
                ' A failure in the audit, delete or bulk copy step undoes all of them together.
                tr.Rollback()
                Throw New Exception(ex.Message)
            End Try
        End Using
        Return Respuesta

    End Function


    Public Shared Function ValidarPrivilegios(ByVal IdAlmacen As Integer, ByVal IdMovimiento As Integer, ByVal Flag As String) As Boolean
        ' Any other flag value returns False before a query runs, which also limits the column
        ' read below to FLAG_R, FLAG_W or FLAG_D.
        If Flag <> "R" And Flag <> "W" And Flag <> "D" Then
            Return False
        End If
        Dim query As String = "select P.FLAG_R, P.FLAG_W, P.FLAG_D " & _
                                     " from ALMACENES_PRIVILEGIOS P with (nolock) " & _
                                     " where P.IDEMPRESA = " & ConfigurationManager.AppSettings.Item("idempresa") & "" & _
                                     " AND P.IDALMACEN = " & IdAlmacen & "" & _
                                     " AND P.IDMOVIMIENTO = " & IdMovimiento & "" & _
                                     " AND P.CODIGO_USUARIO = @CODIGO_USUARIO"

        Dim db = New SqlDatabase(General.Conexion)
        Dim dbCmd As DbCommand = db.GetSqlStringCommand(query)
        ' The user code comes from the "usuario_id" app setting, or an empty string when that
        ' setting is missing.
        db.AddInParameter(dbCmd, "@CODIGO_USUARIO", DbType.String, If(ConfigurationManager.AppSettings.Item("usuario_id"), ""))
        Try
            dbCmd.CommandTimeout = 100000000
            Dim dt As DataTable
            dt = db.ExecuteDataSet(dbCmd).Tables(0)
            ' No matching row is treated as no right granted.
            If dt.Rows.Count = 0 Then
                Return False
            End If
            ' Only the first row is read. For example, Flag "W" reads FLAG_W, and the right holds
            ' only when that value equals "S".
            Return dt.Rows(0).Item("FLAG_" & Flag) = "S"
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
