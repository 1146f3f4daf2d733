Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.VisualBasic
Imports System.Data.Common
Imports SPM = TelviZo.BusinessEntities

Public Class AlmacenesPermisosQueue_DAO
#Region "Consultas"
    ''' <summary>
    ''' Returns the QUEUE value for the company, warehouse and movement by joining
    ''' ALMACENES_PERMISOS_QUEUE to QUEUE_INVENTORY in the torberio_queue database. Returns "" when
    ''' no row matches. A non-empty filtro is appended after AND as a raw SQL condition, so it must
    ''' be valid against aliases A and B.
    ''' </summary>
    Public Shared Function VerificarPermisoCola(ByVal idempresa As Integer, ByVal idalmacen As Integer, ByVal idmovimiento As Integer, filtro As String) As String
        Dim cmd As DbCommand
        Dim obj As SqlDatabase
        Dim StrSQL As String
        StrSQL = "SELECT B.QUEUE FROM ALMACENES_PERMISOS_QUEUE A " +
            "WITH (NOLOCK) INNER JOIN torberio_queue.DBO.QUEUE_INVENTORY B WITH (NOLOCK) ON " +
            "A.IDQUEUE = B.IDQUEUE WHERE A.idalmacen = '" & idalmacen & "' And " +
            "A.idempresa = '" & idempresa & "' And A.idmovimiento ='" & idmovimiento & "' "
        If filtro <> "" Then
            StrSQL += " AND " + filtro
        End If
        obj = New SqlDatabase(General.Conexion())
        Try
            cmd = obj.GetSqlStringCommand(StrSQL)
            cmd.CommandTimeout = 100000000

            Using oDr As DbDataReader = obj.ExecuteReader(cmd)
                If oDr.HasRows Then
                    While oDr.Read
                        ' Return leaves on the first row read, so the loop never moves to a second
                        ' row. With several matches, the server's row order decides which QUEUE is
                        ' returned.
                        Return oDr.Item("QUEUE")
                    End While
                End If

                Return ""
            End Using

        Catch ex As Exception
            ' Only the message is rethrown, so the original exception type and stack trace are
            ' lost.
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region

End Class
