' Reads and writes admission records in the m_admision table through Enterprise Library's
' SqlDatabase. Agregar_Parametros binds the text fields that both Nuevo and Actualiza send as
' parameters. Nuevo and Actualiza each run in one transaction: they make sure the record has an
' audit id through Auditoria_DAO, log a movement, and only then write the row, rolling everything
' back if any step reports failure. Nuevo also derives two keys under locks, the next
' codigo_admision and a per-month codigo_alumno, and needs Imagen_DAO.Nuevo to succeed before it
' commits. Listar_Todos, Obtener, Elimina and Lista_CB each run a single statement without a
' transaction, and every method rethrows failures as a plain Exception that carries only the
' original message.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.Definiciones


''' <summary>
''' Every member is Shared, so the class keeps no state between calls; each call builds its own
''' SqlDatabase from Conexion.
''' </summary>
Public Class Admision_DAO


    ''' <summary>
    ''' Returns the list columns of every admission, or only of those whose fields contain Filtro. A
    ''' null idauditoria becomes 0 and a null codigo_alumno becomes an empty string, so callers can
    ''' read both without checking for DBNull.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Filtro As String, ByVal Tipo_Busqueda As eTipoBusqueda) As DataTable
        Dim strSQL As String = "SELECT codigo_admision,apellido_paterno,apellido_materno,nombres,telefonos,movil,codigo_estado," &
            "ISNULL(idauditoria,0) AS idauditoria,ISNULL(codigo_alumno,'') AS codigo_alumno " &
            "FROM m_admision "


        ' An empty Filtro adds no WHERE clause, so all rows come back. Tipo_Busqueda 1 searches
        ' codigo_alumno, 2 searches the three name columns and 3 searches all four; any other
        ' value also leaves the query unfiltered.
        If Filtro <> "" Then
            If Tipo_Busqueda = 1 Then 'Por codigo
                strSQL += "WHERE (codigo_alumno LIKE @Filtro) "
            ElseIf Tipo_Busqueda = 2 Then 'Por APELLIDOS NOMBRES
                strSQL += "WHERE (apellido_paterno LIKE @Filtro OR apellido_materno LIKE @Filtro OR nombres LIKE @Filtro) "
            ElseIf Tipo_Busqueda = 3 Then 'Codigo y apellidos
                strSQL += "WHERE (codigo_alumno LIKE @Filtro OR apellido_paterno LIKE @Filtro OR apellido_materno LIKE @Filtro OR nombres LIKE @Filtro) "
            End If
        End If

        Dim myDatabase As New SqlDatabase(Conexion)
        Dim myCommand As DbCommand = myDatabase.GetSqlStringCommand(strSQL)
        If Filtro <> "" Then
            ' The filter is wrapped in % on both sides, so LIKE matches it anywhere in a column:
            ' Filtro ram becomes %ram%. The one parameter serves every column in the OR list.
            myDatabase.AddInParameter(myCommand, "@Filtro", DbType.String, "%" & Filtro & "%")
        End If
        Try

            myCommand.CommandTimeout = 100000000

            ' Only the first result table is returned, and this statement produces just one.
            Return myDatabase.ExecuteDataSet(myCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts a new admission and returns its codigo_admision. It returns 0 when the audit id, the
    ''' audit movement, the insert or the image record fails, and it rolls back and rethrows on
    ''' database errors instead.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Admision_BE) As Integer

        Dim myDatabase As New SqlDatabase(Conexion)
        Dim myCommand As DbCommand

        Dim strSQL As String = ""
        Dim Codigo_Admision As Integer = 0
        Dim Codigo_Alumno As Integer = 0

        Try

            Using cn As DbConnection = myDatabase.CreateConnection
                cn.Open()
                Using tx As DbTransaction = cn.BeginTransaction
                    Try

                        ' An IdAuditoria supplied by the caller is reused. Only 0 creates a new
                        ' audit header inside the same transaction, and the new id is written back
                        ' onto BE.
                        If BE.IdAuditoria = 0 Then
                            BE.IdAuditoria = Auditoria_DAO.Nuevo("M_ADMISION", tx)
                        End If

                        ' A non-positive id from Auditoria_DAO.Nuevo falls through to the rollback
                        ' below. Nuevo passes 1 as the movement argument where Actualiza passes 2,
                        ' together with the full name built from the three name parts.
                        If BE.IdAuditoria > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Apellido_Paterno & " " & BE.Apellido_Materno & " " & BE.Nombres, tx) = True Then


                                ' TABLOCKX with HOLDLOCK keeps an exclusive lock on the whole
                                ' table until the transaction ends. Two concurrent Nuevo calls
                                ' therefore cannot read the same highest code and compute the same
                                ' next one, and other readers of m_admision wait until commit or
                                ' rollback.
                                strSQL = "SELECT TOP 1 codigo_admision FROM m_admision WITH (TABLOCKX, HOLDLOCK) ORDER BY codigo_admision DESC"
                                myCommand = myDatabase.GetSqlStringCommand(strSQL)
                                myCommand.CommandTimeout = 100000000


                                Using dr As DbDataReader = myDatabase.ExecuteReader(myCommand, tx)
                                    ' TOP 1 yields at most one row, so the loop assigns once: a
                                    ' highest code of 57 gives 58, and an empty table starts at 1.
                                    If dr.HasRows Then
                                        Do While dr.Read
                                            Codigo_Admision = dr.Item("codigo_admision") + 1
                                        Loop
                                    Else
                                        Codigo_Admision = 1
                                    End If
                                    dr.Close()
                                End Using
                                strSQL = ""
                                myCommand.Dispose()


                                ' Finds the highest counter among the codigo_alumno values of
                                ' admissions in the same year and month as BE.Fecha_Admision by
                                ' casting each code's last four characters to INT. For a
                                ' ten-character code ending in 0042, LEN is 10, SUBSTRING from
                                ' position 7 takes 0042, the cast gives 42 and the new counter is
                                ' 43. A null or empty code becomes '', which SQL Server casts to
                                ' 0.
                                strSQL = "SELECT TOP 1 CAST((SUBSTRING(ISNULL(codigo_alumno,''),LEN(ISNULL(codigo_alumno,''))-3,4)) AS INT) AS codigo_alumno FROM m_admision WITH (UPDLOCK, HOLDLOCK) WHERE YEAR(fecha_admision)='" & BE.Fecha_Admision.Year & "' AND MONTH(fecha_admision)='" & BE.Fecha_Admision.Month & "' ORDER BY CAST((SUBSTRING(ISNULL(codigo_alumno,''),LEN(ISNULL(codigo_alumno,''))-3,4)) AS INT) DESC"
                                myCommand = myDatabase.GetSqlStringCommand(strSQL)
                                myCommand.CommandTimeout = 100000000

                                Using dr_codigo As DbDataReader = myDatabase.ExecuteReader(myCommand, tx)
                                    ' When that month has no admission yet, the counter restarts
                                    ' at 1.
                                    If dr_codigo.HasRows Then
                                        Do While dr_codigo.Read
                                            Codigo_Alumno = dr_codigo.Item("codigo_alumno") + 1
                                        Loop
                                    Else
                                        Codigo_Alumno = 1
                                    End If
                                    dr_codigo.Close()
                                End Using
                                myCommand.Dispose()
                                strSQL = ""

                                ' codigo_admision, both dates, codigo_ubigeo, idauditoria and
                                ' codigo_alumno are concatenated into the text, while every other
                                ' column uses a parameter from Agregar_Parametros. A Codigo_Ubigeo
                                ' of 0 stores NULL. codigo_alumno is the year, then the month as
                                ' an unpadded number, then the counter padded to four digits, so
                                ' month 5 with counter 43 ends in 50043 and month 11 ends in
                                ' 110043. The counter query above reads only the last four
                                ' characters, so it handles both lengths.
                                strSQL = "INSERT INTO m_admision (codigo_admision,fecha_admision,fecha_nacimiento,apellido_paterno,apellido_materno,nombres,codigo_estado,domicilio,codigo_ubigeo,telefonos,movil,email,tipo_identidad,numero_identidad,sexo,referido_por,flag_docente,centro_laboral_estudio,tiene_hijos,enfermedad_respiratoria,enfermedad_respiratoria_especifica,enfermedad_cardiaca,enfermedad_cardiaca_especifica,operaciones_recientes,operaciones_recientes_especifica,otros,otros_especifica,idauditoria,codigo_alumno) " &
                                        "VALUES ('" & Codigo_Admision & "','" & MiFecha(BE.Fecha_Admision) & "','" & MiFecha(BE.Fecha_Nacimiento) & "'," &
                                        "@apellido_paterno,@apellido_materno,@nombres," &
                                        "@codigo_estado,@domicilio," &
                                        "" & IIf(BE.Codigo_Ubigeo = 0, "NULL", "'" & BE.Codigo_Ubigeo & "'") & "," &
                                        "" & "@telefonos,@movil,@email," &
                                        "" & "@tipo_identidad," &
                                        "" & "@numero_identidad," &
                                        "" & "@sexo,@referido_por," &
                                        "@flag_docente," &
                                        "" & "@centro_laboral_estudio," &
                                        "" & "@tiene_hijos," &
                                        "" & "@enfermedad_respiratoria,@enfermedad_respiratoria_especifica," &
                                        "" & "@enfermedad_cardiaca,@enfermedad_cardiaca_especifica," &
                                        "" & "@operaciones_recientes,@operaciones_recientes_especifica," &
                                        "" & "@otros,@otros_especifica," &
                                        "" & "'" & BE.IdAuditoria & "'," &
                                        "" & "'" & BE.Fecha_Admision.Year & BE.Fecha_Admision.Month & Codigo_Alumno.ToString("0000") & "')"

                                myCommand = myDatabase.GetSqlStringCommand(strSQL)
                                Agregar_Parametros(myDatabase, myCommand, BE)
                                myCommand.CommandTimeout = 100000000
                                ' Commit requires exactly one inserted row and a True result from
                                ' Imagen_DAO.Nuevo, which gets the new code inside the same
                                ' transaction. Otherwise control reaches the rollback and 0 is
                                ' returned.
                                If myDatabase.ExecuteNonQuery(myCommand, tx) = 1 Then
                                    If Imagen_DAO.Nuevo(1, Codigo_Admision, tx) = True Then
                                        tx.Commit()
                                        Return Codigo_Admision
                                    End If
                                End If
                            End If
                        End If
                        ' Every failed check above ends here, and the caller sees 0 rather than an
                        ' exception.
                        tx.Rollback()
                        Return 0
                    Catch ex As Exception
                        ' Undoes whatever the transaction had written, including the audit header
                        ' and movement, and releases its locks before rethrowing.
                        tx.Rollback()
                        Throw New Exception(ex.Message)

                    End Try
                End Using
            End Using
        Catch ex As Exception
            ' Catches failures from opening the connection or starting the transaction, as well as
            ' the rethrow above, and wraps the message once more.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one admission by code into a new Admision_BE. Null columns get defaults: empty strings
    ''' for text, 0 for numeric codes, Nothing for dates, '01' for codigo_estado, 'M' for sexo, and
    ''' 'N' for tiene_hijos, the three illness and operation columns, otros and flag_docente.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Admision As Integer) As Admision_BE

        Dim strSQL As String = "SELECT codigo_admision,fecha_admision,apellido_paterno,apellido_materno,nombres,codigo_estado," &
            "domicilio,codigo_ubigeo,telefonos,movil,tipo_identidad,numero_identidad,fecha_nacimiento,sexo,email,referido_por,centro_laboral_estudio," &
            "tiene_hijos,enfermedad_respiratoria,enfermedad_respiratoria_especifica,enfermedad_cardiaca,enfermedad_cardiaca_especifica," &
            "operaciones_recientes,operaciones_recientes_especifica,otros,otros_especifica,flag_docente,idauditoria,codigo_alumno " &
            "FROM m_admision WHERE codigo_admision='" & Codigo_Admision & "'"

        Dim myDatabase As New SqlDatabase(Conexion)
        Dim myCommand As DbCommand = myDatabase.GetSqlStringCommand(strSQL)
        Dim BE As New Admision_BE

        Try

            myCommand.CommandTimeout = 100000000
            Using dr As DbDataReader = myDatabase.ExecuteReader(myCommand)
                If dr.HasRows Then
                    Do While dr.Read
                        ' IIf evaluates both branches before choosing, so dr(...) is read even for
                        ' null columns. This works because reading a null column returns DBNull
                        ' rather than failing.
                        BE.Codigo_Admision = IIf(IsDBNull(dr("codigo_admision")) = True, 0, dr("codigo_admision"))
                        BE.Fecha_Admision = IIf(IsDBNull(dr("fecha_admision")) = True, Nothing, dr("fecha_admision"))
                        BE.Apellido_Paterno = IIf(IsDBNull(dr("apellido_paterno")) = True, "", dr("apellido_paterno"))
                        BE.Apellido_Materno = IIf(IsDBNull(dr("apellido_materno")) = True, "", dr("apellido_materno"))
                        BE.Nombres = IIf(IsDBNull(dr("nombres")) = True, "", dr("nombres"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")) = True, "01", dr("codigo_estado"))
                        BE.Domicilio = IIf(IsDBNull(dr("domicilio")) = True, "", dr("domicilio"))
                        BE.Codigo_Ubigeo = IIf(IsDBNull(dr("codigo_ubigeo")) = True, 0, dr("codigo_ubigeo"))
                        BE.Telefonos = IIf(IsDBNull(dr("telefonos")) = True, "", dr("telefonos"))
                        BE.Movil = IIf(IsDBNull(dr("movil")) = True, "", dr("movil"))
                        BE.Tipo_Identidad = IIf(IsDBNull(dr("tipo_identidad")) = True, "", dr("tipo_identidad"))
                        BE.Numero_Identidad = IIf(IsDBNull(dr("numero_identidad")) = True, "", dr("numero_identidad"))
                        BE.Fecha_Nacimiento = IIf(IsDBNull(dr("fecha_nacimiento")) = True, Nothing, dr("fecha_nacimiento"))
                        BE.Sexo = IIf(IsDBNull(dr("sexo")) = True, "M", dr("sexo"))
                        BE.Email = IIf(IsDBNull(dr("email")) = True, "", dr("email"))
                        BE.Referido_Por = IIf(IsDBNull(dr("referido_por")) = True, "", dr("referido_por"))

                        BE.Centro_Laboral_Estudio = IIf(IsDBNull(dr("centro_laboral_estudio")) = True, "", dr("centro_laboral_estudio"))

                        BE.Tiene_Hijos = IIf(IsDBNull(dr("tiene_hijos")) = True, "N", dr("tiene_hijos"))

                        BE.Enfermedad_Respiratoria = IIf(IsDBNull(dr("enfermedad_respiratoria")) = True, "N", dr("enfermedad_respiratoria"))
                        BE.Enfermedad_Respiratoria_Especifica = IIf(IsDBNull(dr("enfermedad_respiratoria_especifica")) = True, "", dr("enfermedad_respiratoria_especifica"))

                        BE.Enfermedad_Cardiaca = IIf(IsDBNull(dr("enfermedad_cardiaca")) = True, "N", dr("enfermedad_cardiaca"))
                        BE.Enfermedad_Cardiaca_Especifica = IIf(IsDBNull(dr("enfermedad_cardiaca_especifica")) = True, "", dr("enfermedad_cardiaca_especifica"))

                        BE.Operaciones_Recientes = IIf(IsDBNull(dr("operaciones_recientes")) = True, "N", dr("operaciones_recientes"))
                        BE.Operaciones_Recientes_Especifica = IIf(IsDBNull(dr("operaciones_recientes_especifica")) = True, "", dr("operaciones_recientes_especifica"))

                        BE.Otros = IIf(IsDBNull(dr("otros")) = True, "N", dr("otros"))
                        BE.Otros_Especifica = IIf(IsDBNull(dr("otros_especifica")) = True, "", dr("otros_especifica"))

                        BE.Flag_Docente = IIf(IsDBNull(dr("flag_docente")) = True, "N", dr("flag_docente"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")) = True, 0, dr("idauditoria"))
                        BE.Codigo_Alumno = IIf(IsDBNull(dr("codigo_alumno")) = True, "", dr("codigo_alumno"))

                    Loop
                    Return BE
                End If
            End Using
            ' Reached only when the reader had no rows, so a Codigo_Admision of 0 tells callers
            ' the record was not found.
            BE.Codigo_Admision = 0
            Return BE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Updates every editable column of the admission identified by BE.Codigo_Admision and returns
    ''' True only when exactly one row changed. codigo_admision and codigo_alumno are never
    ''' rewritten here. Like Nuevo, it first creates an audit header if IdAuditoria is 0 and logs a
    ''' movement, all in one transaction.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Admision_BE) As Boolean

        Dim strSQL As String = ""

        Dim myDatabase As New SqlDatabase(Conexion)
        Dim myCommand As DbCommand

        Try

            Using cn As DbConnection = myDatabase.CreateConnection
                cn.Open()
                Using tx As DbTransaction = cn.BeginTransaction
                    Try

                        If BE.IdAuditoria = 0 Then
                            BE.IdAuditoria = Auditoria_DAO.Nuevo("M_ADMISION", tx)
                        End If

                        If BE.IdAuditoria > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Apellido_Paterno & " " & BE.Apellido_Materno & " " & BE.Nombres, tx) = True Then

                                ' idauditoria is written back so that a record which had none gets
                                ' the header created above, and a Codigo_Ubigeo of 0 again becomes
                                ' NULL. The dates are concatenated and the other columns are
                                ' parameters.
                                strSQL = "UPDATE m_admision " &
                                "SET fecha_admision='" & MiFecha(BE.Fecha_Admision) & "'," &
                                "apellido_paterno=@apellido_paterno," &
                                "apellido_materno=@apellido_materno," &
                                "nombres=@nombres," &
                                "codigo_estado=@codigo_estado," &
                                "domicilio=@domicilio," &
                                "codigo_ubigeo=" & IIf(BE.Codigo_Ubigeo = 0, "NULL", "'" & BE.Codigo_Ubigeo & "'") & "," &
                                "" & "telefonos=@telefonos," &
                                "movil=@movil," &
                                "tipo_identidad=@tipo_identidad," &
                                "numero_identidad=@numero_identidad," &
                                "" & "fecha_nacimiento='" & MiFecha(BE.Fecha_Nacimiento) & "'," &
                                "sexo=@sexo," &
                                "" & "email=@email," &
                                "" & "referido_por=@referido_por," &
                                "" & "centro_laboral_estudio=@centro_laboral_estudio," &
                                "" & "tiene_hijos=@tiene_hijos," &
                                "" & "enfermedad_respiratoria=@enfermedad_respiratoria," &
                                "" & "enfermedad_respiratoria_especifica=@enfermedad_respiratoria_especifica," &
                                "" & "enfermedad_cardiaca=@enfermedad_cardiaca," &
                                "" & "enfermedad_cardiaca_especifica=@enfermedad_cardiaca_especifica," &
                                "" & "operaciones_recientes=@operaciones_recientes," &
                                "" & "operaciones_recientes_especifica=@operaciones_recientes_especifica," &
                                "" & "otros=@otros," &
                                "" & "otros_especifica=@otros_especifica," &
                                "" & "flag_docente=@flag_docente," &
                                "" & "idauditoria='" & BE.IdAuditoria & "' " &
                                "WHERE codigo_admision='" & BE.Codigo_Admision & "'"

                                myCommand = myDatabase.GetSqlStringCommand(strSQL)
                                Agregar_Parametros(myDatabase, myCommand, BE)
                                myCommand.CommandTimeout = 100000000
                                ' A code that matches no row affects 0 rows, which rolls back the
                                ' audit movement and returns False.
                                If myDatabase.ExecuteNonQuery(myCommand, tx) = 1 Then
                                    tx.Commit()
                                    Return True
                                End If
                            End If
                        End If
                        tx.Rollback()
                        Return False

                    Catch ex As Exception
                        tx.Rollback()
                        Throw New Exception(ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes one admission outside any transaction and without an audit movement. It returns True
    ''' only when exactly one row was removed, so an unknown code gives False.
    ''' </summary>
    Public Shared Function Elimina(ByVal Codigo_Admision As Integer) As Boolean

        Dim myDatabase As New SqlDatabase(Conexion)
        Dim myCommand As DbCommand
        Dim strSQL As String

        strSQL = ""

        Try

            strSQL = "DELETE FROM m_admision WHERE codigo_admision='" & Codigo_Admision & "'"
            myCommand = myDatabase.GetSqlStringCommand(strSQL)
            myCommand.CommandTimeout = 100000000

            Return myDatabase.ExecuteNonQuery(myCommand) = 1

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try


    End Function

    'Combo Box
    Public Shared Function Lista_CB()

        ' Lists records with flag_docente 'S' whose codigo_estado is '01' or null, ordered by
        ' paternal surname. The docente column joins the three name parts with spaces; under SQL
        ' Server's default settings, a null part makes the whole docente value null.
        Dim strSQL As String = "SELECT codigo_admision,(apellido_paterno+' '+apellido_materno+' '+nombres) AS docente,apellido_paterno,apellido_materno,nombres " &
            "FROM m_admision " &
            "WHERE  ISNULL(codigo_estado,'01')='01' AND flag_docente='S' ORDER BY apellido_paterno"

        Dim myDatabase As New SqlDatabase(Conexion)
        Dim myCommand As DbCommand = myDatabase.GetSqlStringCommand(strSQL)
        Try

            myCommand.CommandTimeout = 100000000

            Return myDatabase.ExecuteDataSet(myCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    'Valores de texto del registro como parametros
    Private Shared Sub Agregar_Parametros(ByVal myDatabase As SqlDatabase, ByVal myCommand As DbCommand, ByVal BE As Admision_BE)
        ' Binds the text fields shared by the INSERT in Nuevo and the UPDATE in Actualiza. Each
        ' parameter added here appears in both statements, so adding or renaming one means
        ' changing both SQL strings. If(x, "") sends an empty string in place of a null reference.
        myDatabase.AddInParameter(myCommand, "@apellido_paterno", DbType.String, If(BE.Apellido_Paterno, ""))
        myDatabase.AddInParameter(myCommand, "@apellido_materno", DbType.String, If(BE.Apellido_Materno, ""))
        myDatabase.AddInParameter(myCommand, "@nombres", DbType.String, If(BE.Nombres, ""))
        myDatabase.AddInParameter(myCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        myDatabase.AddInParameter(myCommand, "@domicilio", DbType.String, If(BE.Domicilio, ""))
        myDatabase.AddInParameter(myCommand, "@telefonos", DbType.String, If(BE.Telefonos, ""))
        myDatabase.AddInParameter(myCommand, "@movil", DbType.String, If(BE.Movil, ""))
        myDatabase.AddInParameter(myCommand, "@email", DbType.String, If(BE.Email, ""))
        ' Tipo_Identidad and Numero_Identidad are the exceptions. An empty value, and also Nothing
        ' because VB string equality treats Nothing as empty, is sent as DBNull, so the column
        ' stores NULL.
        myDatabase.AddInParameter(myCommand, "@tipo_identidad", DbType.String, IIf(BE.Tipo_Identidad = "", DBNull.Value, BE.Tipo_Identidad))
        myDatabase.AddInParameter(myCommand, "@numero_identidad", DbType.String, IIf(BE.Numero_Identidad = "", DBNull.Value, BE.Numero_Identidad))
        myDatabase.AddInParameter(myCommand, "@sexo", DbType.String, If(BE.Sexo, ""))
        myDatabase.AddInParameter(myCommand, "@referido_por", DbType.String, If(BE.Referido_Por, ""))
        myDatabase.AddInParameter(myCommand, "@flag_docente", DbType.String, If(BE.Flag_Docente, ""))
        myDatabase.AddInParameter(myCommand, "@centro_laboral_estudio", DbType.String, If(BE.Centro_Laboral_Estudio, ""))
        myDatabase.AddInParameter(myCommand, "@tiene_hijos", DbType.String, If(BE.Tiene_Hijos, ""))
        myDatabase.AddInParameter(myCommand, "@enfermedad_respiratoria", DbType.String, If(BE.Enfermedad_Respiratoria, ""))
        myDatabase.AddInParameter(myCommand, "@enfermedad_respiratoria_especifica", DbType.String, If(BE.Enfermedad_Respiratoria_Especifica, ""))
        myDatabase.AddInParameter(myCommand, "@enfermedad_cardiaca", DbType.String, If(BE.Enfermedad_Cardiaca, ""))
        myDatabase.AddInParameter(myCommand, "@enfermedad_cardiaca_especifica", DbType.String, If(BE.Enfermedad_Cardiaca_Especifica, ""))
        myDatabase.AddInParameter(myCommand, "@operaciones_recientes", DbType.String, If(BE.Operaciones_Recientes, ""))
        myDatabase.AddInParameter(myCommand, "@operaciones_recientes_especifica", DbType.String, If(BE.Operaciones_Recientes_Especifica, ""))
        myDatabase.AddInParameter(myCommand, "@otros", DbType.String, If(BE.Otros, ""))
        myDatabase.AddInParameter(myCommand, "@otros_especifica", DbType.String, If(BE.Otros_Especifica, ""))
    End Sub

End Class
