' Reads and saves each location's weekly route flags, one Char(1) value per weekday, in SQL Server
' through an Enterprise Library SqlDatabase built from the shared connection string. CargarRutas
' returns the channel '1' locations left-joined to their route rows, with absent flags shown as
' 'N'. ActualizaLocalRutas takes a DataTable with those same column names and writes back the
' edited rows in one transaction. The table loaded by CargarRutas is therefore the expected input
' for ActualizaLocalRutas once its rows have been edited.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities.General
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Public Class ReposicionesLocalRutas_DAO

#Region " Métodos "

    ''' <summary>
    ''' Returns True only after the commit and never returns False. On any error it rolls back, and
    ''' the caller gets a new plain Exception that carries only the original message.
    ''' </summary>
    Public Shared Function ActualizaLocalRutas(dtRutas As DataTable) As Boolean
        Dim ostmt As DbCommand
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Try
            Using tx As DbConnection = db.CreateConnection()
                tx.Open()
                Dim trans1 As DbTransaction = tx.BeginTransaction()
                Try
                    Dim dtrFila As DataRow
                    For Each dtrFila In dtRutas.Select
                        ' Only rows whose state is Modified are written. Unchanged rows and rows
                        ' in the Added state cause no statement at all.
                        If dtrFila.RowState = DataRowState.Modified Then
                            Dim stmtSelect = "SELECT COUNT(*) FROM REPOSICIONES_LOCAL_RUTAS with(nolock) WHERE IDLOCAL=@IdLocal"
                            Dim DbCommand = db.GetSqlStringCommand(stmtSelect)
                            DbCommand.Parameters.Add(New SqlParameter("@IdLocal", SqlDbType.VarChar))
                            DbCommand.Parameters("@IdLocal").Value = dtrFila("idlocal").ToString()
                            DbCommand.CommandTimeout = 100000000
                            ' The count runs through db.ExecuteScalar without trans1, so this
                            ' existence check is not part of the transaction whose write it
                            ' chooses.
                            Dim retlistrepos = db.ExecuteScalar(DbCommand)
                            ' A DBNull result becomes 0 so that the comparison below always has a
                            ' number to work with.
                            retlistrepos = Convert.ToDecimal(IIf(IsDBNull(retlistrepos), 0, retlistrepos))

                            Dim strInsert As String
                            ' Upsert by count. For example, a count of 1 means the location
                            ' already has a route row, so all seven flags are updated. A count of
                            ' 0 inserts a new row with IDLOCAL and the seven flags.
                            If retlistrepos > 0 Then
                                strInsert = "UPDATE REPOSICIONES_LOCAL_RUTAS SET FLAG_LUNES=@Lunes, FLAG_MARTES = @Martes, FLAG_MIERCOLES = @Miercoles" & _
                                            ", FLAG_JUEVES = @Jueves, FLAG_VIERNES = @Viernes, FLAG_SABADO = @Sabado, FLAG_DOMINGO = @Domingo " & _
                                                "   WHERE IDLOCAL = @IdLocal"
                            Else
                                strInsert = " INSERT INTO REPOSICIONES_LOCAL_RUTAS (IDLOCAL,FLAG_LUNES,FLAG_MARTES,FLAG_MIERCOLES,FLAG_JUEVES,FLAG_VIERNES,FLAG_SABADO,FLAG_DOMINGO ) " &
                                            "VALUES (@IdLocal,@Lunes,@Martes,@Miercoles,@Jueves,@Viernes,@Sabado,@Domingo)"
                            End If
                            ostmt = db.GetSqlStringCommand(strInsert)
                            ostmt.Parameters.Add(New SqlParameter("@IdLocal", SqlDbType.VarChar))
                            ostmt.Parameters("@IdLocal").Value = dtrFila("idlocal").ToString()
                            ' Each weekday flag is bound as Char(1) from the row column that has
                            ' the matching name, so values such as 'S' or 'N' fit the column.
                            ostmt.Parameters.Add(New SqlParameter("@Lunes", SqlDbType.Char, 1))
                            ostmt.Parameters("@Lunes").Value = dtrFila("flag_lunes").ToString()
                            ostmt.Parameters.Add(New SqlParameter("@Martes", SqlDbType.Char, 1))
                            ostmt.Parameters("@Martes").Value = dtrFila("flag_martes").ToString()
                            ostmt.Parameters.Add(New SqlParameter("@Miercoles", SqlDbType.Char, 1))
                            ostmt.Parameters("@Miercoles").Value = dtrFila("flag_miercoles").ToString()
                            ostmt.Parameters.Add(New SqlParameter("@Jueves", SqlDbType.Char, 1))
                            ostmt.Parameters("@Jueves").Value = dtrFila("flag_jueves").ToString()
                            ostmt.Parameters.Add(New SqlParameter("@Viernes", SqlDbType.Char, 1))
                            ostmt.Parameters("@Viernes").Value = dtrFila("flag_viernes").ToString()
                            ostmt.Parameters.Add(New SqlParameter("@Sabado", SqlDbType.Char, 1))
                            ostmt.Parameters("@Sabado").Value = dtrFila("flag_sabado").ToString()
                            ostmt.Parameters.Add(New SqlParameter("@Domingo", SqlDbType.Char, 1))
                            ostmt.Parameters("@Domingo").Value = dtrFila("flag_domingo").ToString()

                            ostmt.CommandTimeout = 100000000
                            ' Only this write is enlisted in trans1. The writes for all modified
                            ' rows become permanent together at the commit, or are undone together
                            ' by the rollback.
                            db.ExecuteNonQuery(ostmt, trans1)
                            ostmt.Dispose()

                        End If
                    Next
                    trans1.Commit() 'commit los cambios

                    Return True
                Catch e As Exception
                    ' The rollback happens before the rethrow, so no partial set of row writes
                    ' remains. The outer Catch then wraps the exception a second time.
                    trans1.Rollback()
                    Throw New Exception(e.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public  Shared Function CargarRutas (Filtro as string) as DataTable
        ' Every matching REPOSICIONES_LOCAL row appears even when it has no route row; ISNULL
        ' turns the missing flags into 'N'. FLAG_REPOSICION is reduced to 'S' or 'N'. The filter
        ' keeps locations in channel '1' where either flag_corner or flag_Cd is 'N'.
        Dim strSelect As String = " SELECT E.ABREVIADO AS EMPRESA, F.MARCA, RL.ABREVIADO as LOCAL, RL.IDLOCAL,  " & _
                            "ISNULL(RR.FLAG_LUNES,'N') AS FLAG_LUNES, ISNULL(RR.FLAG_MARTES,'N') AS FLAG_MARTES, ISNULL(RR.FLAG_MIERCOLES,'N') AS FLAG_MIERCOLES, " & _
                            " ISNULL(RR.FLAG_JUEVES,'N') AS FLAG_JUEVES, ISNULL(RR.FLAG_VIERNES,'N') AS FLAG_VIERNES,  ISNULL(RR.FLAG_SABADO,'N') AS FLAG_SABADO," & _
                            " ISNULL(RR.FLAG_DOMINGO,'N') AS FLAG_DOMINGO , CASE RL.FLAG_REPOSICION WHEN 'S' THEN 'S' ELSE 'N' END AS FLAG_REPOSICION  " & _
                            " FROM REPOSICIONES_LOCAL RL  " & _
                            " LEFT JOIN REPOSICIONES_LOCAL_RUTAS RR ON RL.IDLOCAL = RR.IDLOCAL " & _
                            " LEFT JOIN empresas E  With (nolock) On RL.idempresa = E.idempresa " & _
                            " LEFT JOIN m_sucursales B   With (nolock) On RL.idsucursal = B.idsucursal " & _
                            " LEFT JOIN m_marcas F With (nolock) On b.codigo_marca = F.codigo_marca " & _
                            " where (flag_corner ='N' or flag_Cd = 'N') and RL.IDCANAL='1' "
        Dim db1 As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim DbCommand As DbCommand = db1.GetSqlStringCommand(strSelect)
        Try
            DbCommand.CommandTimeout = 100000000
            ' The query yields a single result set, and its first table is returned as-is for
            ' binding and editing.
            Return db1.ExecuteDataSet(DbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End function
#End Region

End Class
