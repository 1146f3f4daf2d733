' Reads and writes saved query templates in the erp_plantilla_consultas table through the
' Enterprise Library SqlDatabase, creating a new database object from General.Conexion in each
' method. Rows are never physically removed: deletion sets borrado=1, and listing filters on
' borrado=0. Listing and insertion tie templates to the current user through the usuarioid app
' setting. Template content is stored as text in the archivo column and is written out to a
' temporary .xml file when read. Errors that reach the outer catch are rethrown as a plain
' Exception with only the message, so the original type and stack trace are lost.
Imports System.Configuration
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones

Public Class PlantillaERP_DAO

    Public Function Lista(IDTipo As eTipoConsulta, Todos As Boolean) As DataTable

        Dim strsqlstring As String = "SELECT idplantilla,plantilla FROM erp_plantilla_consultas with(nolock) " &
            "WHERE borrado=0 " & IIf(Todos = True, "", "AND codigo_usuario=@usuario ") & "AND idtipo=" & IDTipo
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strsqlstring)
        ' @usuario is added only when the IIf above put it into the SQL text, so the parameter
        ' list matches the statement.
        If Not Todos Then
            db.AddInParameter(dbCommand, "@usuario", DbType.String, ConfigurationManager.AppSettings("usuarioid"))
        End If

        Try
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Function ObtenerArchivo(IDPlantilla As Integer) As String

        Dim strsqlstring As String = "SELECT archivo FROM erp_plantilla_consultas with(nolock) " &
           "WHERE idplantilla=" & IDPlantilla
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strsqlstring)

        ' GetTempFileName creates its own empty file, which is removed here. The .xml path is a
        ' second file that the caller must remove.
        Dim Temporal As String = My.Computer.FileSystem.GetTempFileName
        Dim Archivo As String = Temporal & ".xml"
        System.IO.File.Delete(Temporal)

        Try
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
                ' Only the first row is used. An id with no row gives an empty string rather than
                ' a path, so callers must check for that before opening the file.
                If dr.HasRows Then
                    dr.Read()


                    System.IO.File.WriteAllText(Archivo, dr.Item("archivo"))


                    Return Archivo
                Else
                    Return ""
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Soft delete. Returns True when at least one row was flagged and False for an id that matches
    ''' no row.
    ''' </summary>
    Public Function BorraPlantilla(IDPlantilla As Integer) As Boolean

        Dim strsqlstring As String = "UPDATE erp_plantilla_consultas SET borrado=1 " &
            "WHERE idplantilla=" & IDPlantilla
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strsqlstring)

        Try
            Return db.ExecuteNonQuery(dbCommand) > 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Function Agregar(BE As PlantillaERP_BE) As Boolean

        ' The next id is the highest existing idplantilla plus one, or 1 on an empty table; for
        ' example, a highest id of 41 gives 42. UPDLOCK and HOLDLOCK keep that read locked inside
        ' the transaction until the insert commits, so concurrent calls do not read the same
        ' maximum.
        Dim strsqlstring As String = "SELECT TOP 1 idplantilla FROM erp_plantilla_consultas WITH (UPDLOCK, HOLDLOCK) ORDER BY idplantilla DESC"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(strsqlstring)
        Dim IDPlantillas As Integer = 1
        Try
            Using varConexion As DbConnection = db.CreateConnection
                varConexion.Open()
                Dim varTransaccion As DbTransaction = varConexion.BeginTransaction()

                ' The reader is closed by its Using block before the insert runs on the same
                ' connection and transaction.
                Using reader As DbDataReader = db.ExecuteReader(dbCommand, varTransaccion)
                    If reader.HasRows Then
                        reader.Read()
                        IDPlantillas = reader.Item("idplantilla") + 1
                    End If
                End Using

                strsqlstring = "INSERT INTO erp_plantilla_consultas (idplantilla,idtipo,codigo_usuario,plantilla,archivo,borrado) " &
                    "VALUES (" & IDPlantillas & "," & BE.IDTipo & ",@usuario,@plantilla,@archivo,0)"
                dbCommand = db.GetSqlStringCommand(strsqlstring)
                db.AddInParameter(dbCommand, "@usuario", DbType.String, ConfigurationManager.AppSettings("usuarioid"))
                db.AddInParameter(dbCommand, "@plantilla", DbType.String, BE.Plantilla)
                db.AddInParameter(dbCommand, "@archivo", DbType.String, BE.Archivo)
                Dim resultado As Boolean = db.ExecuteNonQuery(dbCommand, varTransaccion) > 0
                ' The commit happens only after the insert. An exception before this point leaves
                ' the transaction uncommitted.
                varTransaccion.Commit()
                Return resultado
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Applies a DataTable's pending changes in one transaction. Deleted rows become soft deletes,
    ''' modified rows get their name updated, and rows in any other state are skipped. A failure of
    ''' any row undoes all of them and returns False.
    ''' </summary>
    Public Function Grabar(TBDatos As DataTable) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand
        Dim strsqlstring As String = ""
        Dim idPlantilla As Object = Nothing
        Dim nombrePlantilla As Object = Nothing

        Try
            Using varConexion As DbConnection = db.CreateConnection
                varConexion.Open()
                Dim varTransaccion As DbTransaction = varConexion.BeginTransaction()

                Try
                    For Each dr As DataRow In TBDatos.Rows

                        strsqlstring = ""
                        ' Reset on every row so that a delete following a modify does not bind a
                        ' stale @plantilla.
                        nombrePlantilla = Nothing
                        Select Case dr.RowState

                            Case DataRowState.Deleted
                                ' A deleted row's values cannot be read, so RejectChanges restores
                                ' it long enough to take idplantilla. Delete then marks it deleted
                                ' again, so the row still shows as deleted after the loop.
                                dr.RejectChanges()
                                idPlantilla = dr("idplantilla")
                                strsqlstring = "UPDATE erp_plantilla_consultas SET borrado=1 " &
                                    "WHERE idplantilla=@idplantilla;"
                                dr.Delete()
                            Case DataRowState.Modified
                                idPlantilla = dr("idplantilla")
                                nombrePlantilla = dr("plantilla")
                                strsqlstring = "UPDATE erp_plantilla_consultas SET plantilla=@plantilla " &
                                    "WHERE idplantilla=@idplantilla;"

                        End Select

                        If strsqlstring.Length > 0 Then
                            dbCommand = db.GetSqlStringCommand(strsqlstring)
                            db.AddInParameter(dbCommand, "@idplantilla", DbType.String, idPlantilla)
                            If nombrePlantilla IsNot Nothing Then
                                db.AddInParameter(dbCommand, "@plantilla", DbType.String, nombrePlantilla)
                            End If
                            ' Exactly one row must change. An id that is no longer in the table
                            ' gives 0 and rolls back the updates already made for earlier rows.
                            If db.ExecuteNonQuery(dbCommand, varTransaccion) <> 1 Then
                                varTransaccion.Rollback()
                                Return False
                            End If
                        End If


                    Next

                    varTransaccion.Commit()
                    Return True
                Catch ex As Exception
                    ' Exceptions inside the transaction are turned into a False result instead of
                    ' being rethrown.
                    varTransaccion.Rollback()
                    Return False
                End Try

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
