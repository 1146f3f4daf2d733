Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

''' <summary>
''' Data access for the plantillas table. Each shared method builds its own SqlDatabase from
''' General.Conexion. The two write methods share one transaction with Auditoria_DAO, so the audit
''' movement and the row change commit or roll back together.
''' </summary>
Public Class Plantilla_DAO

    ''' <summary>
    ''' Returns every row of the given type whatever its codigo_estado. Errors are rethrown as a
    ''' plain Exception that carries only the message.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal IdTipo As Integer) As DataTable

        Dim objDB As Database = New SqlDatabase(General.Conexion)
        ' ISNULL turns a missing audit id into 0, the value Nuevo and Actualiza read as "no audit
        ' header yet".
        Dim sql As String = "SELECT idplantilla,plantilla,flag_predeterminado,idtipo, codigo_estado,ISNULL(idauditoria,0) AS idauditoria" & _
                            " FROM plantillas WHERE idtipo=@1"

        Dim cmd As DbCommand = objDB.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = IdTipo
            ' The single SELECT yields one table, so index 0 is always the result.
            Return objDB.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts one template in this order: ensure an audit header, log movement 1 with the template
    ''' name, compute the next id, insert. It returns True only when the insert affects exactly one
    ''' row. Every other outcome rolls back and returns False.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Plantilla_BE) As Boolean
        Dim objDB As Database = New SqlDatabase(General.Conexion)
        Dim sql As String = ""

        Try

            ' Despite its name, objCommand is the connection; the Using block closes it after
            ' commit or rollback.
            Using objCommand As DbConnection = objDB.CreateConnection
                objCommand.Open()
                Dim objTrans As DbTransaction = objCommand.BeginTransaction
                ' Saved so the Finally block can undo the audit id written into BE when nothing is
                ' committed.
                Dim idAuditoriaPrevio As Integer = BE.IdAuditoria

                Try
                    ' A new audit header is created only when the entity has none. The id is
                    ' written back into BE and restored to its earlier value when this
                    ' transaction is rolled back.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("PLANTILLAS", objTrans)

                    ' If Auditoria_DAO.Nuevo yields a value not above 0, nothing is written and
                    ' the transaction is rolled back.
                    If BE.IdAuditoria > 0 Then
                        ' Movement code 1 is passed here, while Actualiza passes 2.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Plantilla, objTrans) Then

                            Dim newIdTabla As Integer = 0

                            'OBTENER EL ID
                            sql = "SELECT TOP 1 idplantilla FROM plantillas WITH (UPDLOCK, HOLDLOCK) ORDER BY idplantilla DESC"
                            ' The new id is the highest idplantilla plus one. UPDLOCK with
                            ' HOLDLOCK keeps the lock on the read range until the transaction
                            ' ends, so this read and the insert below run under the same lock.
                            ' Example: a highest id of 41 gives 42, and an empty table gives 1.
                            Dim cmd As DbCommand = objDB.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            ' Passing objTrans makes the read part of the same transaction as the
                            ' audit rows and the insert.
                            Using drLastId As DbDataReader = objDB.ExecuteReader(cmd, objTrans)
                                ' TOP 1 returns at most one row, so the loop body runs at most
                                ' once.
                                If drLastId.HasRows Then
                                    While drLastId.Read
                                        newIdTabla = drLastId("idplantilla") + 1
                                    End While
                                Else
                                    newIdTabla = 1
                                End If
                            End Using
                            ' Disposed before cmd is reassigned to the insert command.
                            cmd.Dispose()

                            'INSERTANDO ENCABEZADO DE plantillas
                            sql = ""

                            ' idplantilla, idauditoria and idtipo are numbers embedded as quoted
                            ' literals, which SQL Server converts to the column types. archivo
                            ' passes through Definiciones.TextoLimpio before being placed between
                            ' quotes. Name, state and flag go through parameters.
                            sql = "INSERT INTO plantillas (" & _
                                  "idplantilla" & _
                                  ",plantilla" & _
                                  ",archivo" & _
                                  ",codigo_estado" & _
                                  ",idauditoria" & _
                                  ",idtipo" & _
                                  ",flag_predeterminado" & _
                                  ") VALUES (" & _
                                  "'" & newIdTabla & "'," & _
                                  "@plantilla," & _
                                  "'" & Definiciones.TextoLimpio(BE.Archivo) & "'," & _
                                  "@codigo_estado," & _
                                  "'" & BE.IdAuditoria & "'," & _
                                  "'" & BE.IdTipo & "'," & _
                                  "@flag_predeterminado" & _
                                  ")"

                            cmd = objDB.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@plantilla", SqlDbType.VarChar))
                            ' If(x, "") binds an empty string in place of Nothing, so a missing
                            ' value is stored as ''.
                            cmd.Parameters("@plantilla").Value = If(BE.Plantilla, "")
                            cmd.Parameters.Add(New SqlParameter("@codigo_estado", SqlDbType.VarChar))
                            cmd.Parameters("@codigo_estado").Value = If(BE.Codigo_Estado, "")
                            cmd.Parameters.Add(New SqlParameter("@flag_predeterminado", SqlDbType.VarChar))
                            cmd.Parameters("@flag_predeterminado").Value = If(BE.Flag_Predeterminado, "")

                            ' Exactly one affected row is the only case that commits; anything
                            ' else also discards the audit rows added above.
                            If objDB.ExecuteNonQuery(cmd, objTrans) = 1 Then

                                objTrans.Commit()
                                Nuevo = True
                            Else
                                objTrans.Rollback()
                                Nuevo = False
                            End If
                        Else
                            objTrans.Rollback()
                            Nuevo = False
                        End If
                    Else
                        objTrans.Rollback()
                        Nuevo = False
                    End If
                Catch ex As Exception
                    ' Any error, including one raised inside Auditoria_DAO, rolls back the whole
                    ' unit before being rethrown with only its message.
                    objTrans.Rollback()
                    Throw New Exception(ex.Message)
                Finally
                    ' Nuevo is still False on every path that did not commit, including the
                    ' exception path. Example: BE enters with audit id 0 and a header 57 is
                    ' assigned; if the insert fails, BE.IdAuditoria returns to 0.
                    If Not Nuevo Then BE.IdAuditoria = idAuditoriaPrevio
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one template by id into a new Plantilla_BE. Nulls become defaults: 0 for ids, "" for
    ''' text, "01" for state and "N" for the flag. When no row matches, the returned object has
    ''' IdPlantilla 0, not Nothing.
    ''' </summary>
    Public Shared Function Obtener(ByVal IdPlantilla As Integer) As Plantilla_BE
        Dim objDB As Database = New SqlDatabase(General.Conexion)
        Dim sql As String = "SELECT idplantilla,plantilla,archivo,codigo_estado,idauditoria,idtipo,flag_predeterminado FROM plantillas WHERE idplantilla='" & IdPlantilla & "' "

        Dim cmd As DbCommand = objDB.GetSqlStringCommand(sql)

        Dim Plantilla_BE As Plantilla_BE = New Plantilla_BE()

        Try
            cmd.CommandTimeout = 100000000

            Using dr As DbDataReader = objDB.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read
                        ' IIf evaluates both branches and returns Object; the assignment converts
                        ' that Object to the property type.
                        Plantilla_BE.IdPlantilla = IIf(IsDBNull(dr("idplantilla")), 0, dr("idplantilla"))
                        Plantilla_BE.Plantilla = IIf(IsDBNull(dr("plantilla")), "", dr("plantilla"))
                        Plantilla_BE.Archivo = IIf(IsDBNull(dr("archivo")), "", dr("archivo"))
                        ' A null state defaults to "01", the same value Lista_CB and
                        ' traerPlantilla treat as matching through ISNULL.
                        Plantilla_BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                        Plantilla_BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        Plantilla_BE.IdTipo = IIf(IsDBNull(dr("idtipo")), 0, dr("idtipo"))
                        Plantilla_BE.Flag_Predeterminado = IIf(IsDBNull(dr("flag_predeterminado")), "N", dr("flag_predeterminado"))
                    End While
                Else
                    ' An IdPlantilla of 0 is how the caller learns that no row was found.
                    Plantilla_BE.IdPlantilla = 0
                End If
            End Using

            Return Plantilla_BE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same transaction pattern as Nuevo, but logs movement 2 and updates the row matched
    ''' by BE.IdPlantilla; idtipo is left unchanged. A missing id updates 0 rows, which rolls back
    ''' the audit entries and returns False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Plantilla_BE) As Boolean
        Dim objDB As Database = New SqlDatabase(General.Conexion)
        Dim sql As String = ""

        Try

            Using objCommand As DbConnection = objDB.CreateConnection
                objCommand.Open()
                Dim objTrans As DbTransaction = objCommand.BeginTransaction
                Dim idAuditoriaPrevio As Integer = BE.IdAuditoria

                Try
                    ' An entity read through Obtener with a stored audit id reuses it, so only a
                    ' movement row is added.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("PLANTILLAS", objTrans)

                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Plantilla, objTrans) Then

                            ' Uses the same split as Nuevo: archivo cleaned and quoted inline, ids
                            ' embedded as literals, and the rest bound as parameters. Writing
                            ' idauditoria back lets a row that had none gain the new header.
                            sql = "UPDATE plantillas SET " & _
                                  "plantilla=@plantilla" & _
                                  ",archivo='" & Definiciones.TextoLimpio(BE.Archivo) & "'" & _
                                  ",flag_predeterminado=@flag_predeterminado" & _
                                  ",codigo_estado=@codigo_estado" & _
                                  ",idauditoria='" & BE.IdAuditoria & "'" & _
                                  " WHERE idplantilla='" & BE.IdPlantilla & "'"

                            Dim cmd As DbCommand = objDB.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New SqlParameter("@plantilla", SqlDbType.VarChar))
                            cmd.Parameters("@plantilla").Value = If(BE.Plantilla, "")
                            cmd.Parameters.Add(New SqlParameter("@flag_predeterminado", SqlDbType.VarChar))
                            cmd.Parameters("@flag_predeterminado").Value = If(BE.Flag_Predeterminado, "")
                            cmd.Parameters.Add(New SqlParameter("@codigo_estado", SqlDbType.VarChar))
                            cmd.Parameters("@codigo_estado").Value = If(BE.Codigo_Estado, "")

                            If objDB.ExecuteNonQuery(cmd, objTrans) = 1 Then
                                objTrans.Commit()
                                Actualiza = True
                            Else
                                objTrans.Rollback()
                                Actualiza = False
                            End If
                        Else
                            objTrans.Rollback()
                            Actualiza = False
                        End If
                    Else
                        objTrans.Rollback()
                        Actualiza = False
                    End If
                Catch ex As Exception
                    objTrans.Rollback()
                    Throw New Exception(ex.Message)
                Finally
                    ' Restores the entry audit id on every path that did not commit, exactly as
                    ' Nuevo does.
                    If Not Actualiza Then BE.IdAuditoria = idAuditoriaPrevio
                End Try
            End Using


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists the templates of a type whose state is "01" or null, sorted by name. The flag filter
    ''' applies only when predeterminado is exactly "S". Any other value, including Nothing, returns
    ''' all such templates.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal IdTipo As Integer, ByVal predeterminado As String) As DataTable
        Dim objDB As Database = New SqlDatabase(General.Conexion)
        Dim sql As String = "SELECT idplantilla,plantilla,archivo,flag_predeterminado FROM plantillas WHERE ISNULL(codigo_estado,'01')='01' AND idtipo='" & IdTipo & "' "

        If predeterminado = "S" Then
            ' The only value that can reach this line is "S", so the fragment is always
            ' flag_predeterminado='S'.
            sql = sql & " and flag_predeterminado='" & predeterminado & "'"
        End If

        sql = sql & " ORDER BY plantilla"

        Dim cmd As DbCommand = objDB.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000

            Return objDB.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same filter as Lista_CB but returns only archivo.
    ''' </summary>
    Public Shared Function traerPlantilla(ByVal IdTipo As Integer, ByVal predeterminado As String) As String
        Dim objDB As Database = New SqlDatabase(General.Conexion)
        Dim sql As String = "SELECT  archivo  FROM plantillas WHERE ISNULL(codigo_estado,'01')='01' AND idtipo='" & IdTipo & "' "

        If predeterminado = "S" Then
            sql = sql & " and flag_predeterminado='" & predeterminado & "'"
        End If

        sql = sql & " ORDER BY plantilla"

        Dim cmd As DbCommand = objDB.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000

            ' ExecuteScalar takes the first column of the first row in plantilla order, so with
            ' several matches the alphabetically first template wins. With no matching row it
            ' returns Nothing.
            Return CStr(objDB.ExecuteScalar(cmd))

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
