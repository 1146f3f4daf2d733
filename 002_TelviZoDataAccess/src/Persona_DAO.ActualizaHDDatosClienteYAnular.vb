' Data-access routines for person records on SQL Server, built on Enterprise Library's
' SqlDatabase, which each method creates afresh from General.Conexion() so no state is shared and
' no call order is required. Two write paths run inside their own transaction: Actualiza_HD
' rewrites a person's main row and can replace the whole contact list, and anular deletes the
' person and the rows keyed to it in several tables. Three readers fill entity objects from
' m_personas_representantes, and three lookups return a document label that shows whether a person
' appears in document or kardex headers. Verifica_RUC is a pure check-digit test that never
' touches the database.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Partial Public Class Persona_DAO

    ''' <summary>
    ''' Updates the m_personas row and, when BE.Contactos is set, deletes and reinserts every
    ''' contact for the person, all on one connection and one transaction. Returns True only after a
    ''' commit; it rolls back and returns False when the UPDATE does not hit exactly one row or when
    ''' the batch's row count differs from the number of contacts queued.
    ''' </summary>
    Public Shared Function Actualiza_HD(ByVal BE As Persona_BE, Tipo_Persona As Integer) As Boolean

        'Se crea una nueva instancia de la base de datos a trabajar
        Dim db As Database = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim objCmdDelCli As System.Data.Common.DbCommand
        Dim objCmdInsCliContac As System.Data.Common.DbCommand

        ' Counts the contacts queued. The same counter supplies the parameter-name suffix and the
        ' row count the batch must report.
        Dim filas_actualizadas As Integer
        Dim sqlActualizaPer As String
        Dim SQLNuevoCliCont As String
        Dim sqlEliCli As String

        ' Rows reported by the contact batch; this is compared with filas_actualizadas before
        ' committing.
        Dim filas_Actualizadas_PC As Integer

        Dim obj_be As Persona_BE.ContactoBE
        ' Holds each contact's parameters until the batch command exists; they are attached to
        ' that command in one pass further down.
        Dim parametrosContacto As New List(Of SqlParameter)

        'Establecemos el contador de filas en cero
        filas_actualizadas = 0

        Try
            'Se abre la conexion
            Using objetoConexion As DbConnection = db.CreateConnection
                'Se abre la transaccion
                objetoConexion.Open()
                ' Every command below receives this transaction, so the UPDATE, the DELETE and the
                ' INSERT batch commit or roll back together.
                Dim objetoTransaccion As DbTransaction = objetoConexion.BeginTransaction()
                Try

                    sqlActualizaPer = "UPDATE m_personas SET persona=@persona,apellido_paterno=@apellido_paterno,apellido_materno=@apellido_materno,nombres=@nombres," & _
                                       "flag_pnatural=@flag_pnatural, nombre_comercial=@nombre_comercial, direccion=@direccion, cumpleanio=@cumpleanio ," & _
                                       "sexo = @sexo ,fecha_nacimiento = @fecha_nacimiento WHERE idpersona=@idpersona"

                    'Se crea el objeto Command con los datos de la consulta
                    Dim ObjCmdPer As System.Data.Common.DbCommand
                    ObjCmdPer = db.GetSqlStringCommand(sqlActualizaPer)
                    ObjCmdPer.CommandTimeout = 100000000
                    ' If(x, "") sends an empty string instead of NULL for any missing text field.
                    ' Only fecha_nacimiento can be written as NULL.
                    db.AddInParameter(ObjCmdPer, "@persona", DbType.String, If(BE.Persona, ""))
                    db.AddInParameter(ObjCmdPer, "@apellido_paterno", DbType.String, If(BE.Apellido_Paterno, ""))
                    db.AddInParameter(ObjCmdPer, "@apellido_materno", DbType.String, If(BE.Apellido_Materno, ""))
                    db.AddInParameter(ObjCmdPer, "@nombres", DbType.String, If(BE.Nombres, ""))
                    db.AddInParameter(ObjCmdPer, "@flag_pnatural", DbType.String, If(BE.Flag_PNatural, ""))
                    db.AddInParameter(ObjCmdPer, "@nombre_comercial", DbType.String, If(BE.Nombre_Comercial, ""))
                    db.AddInParameter(ObjCmdPer, "@direccion", DbType.String, If(BE.Direccion, ""))
                    db.AddInParameter(ObjCmdPer, "@cumpleanio", DbType.String, If(BE.Cumpleanio, ""))
                    db.AddInParameter(ObjCmdPer, "@sexo", DbType.String, If(BE.Sexo, ""))
                    ' CObj gives both branches of If the type Object, so either the value returned
                    ' by Definiciones.MiFecha or DBNull can be passed.
                    db.AddInParameter(ObjCmdPer, "@fecha_nacimiento", DbType.String, If(BE.fecha_nac.HasValue, CObj(Definiciones.MiFecha(BE.fecha_nac.Value)), DBNull.Value))
                    db.AddInParameter(ObjCmdPer, "@idpersona", DbType.String, CStr(BE.IdPersona))

                    'se ejecuta las sentencias SQL en la base de datos

                    If (db.ExecuteNonQuery(ObjCmdPer, objetoTransaccion) = 1) Then

                        ' The string stays empty only when Contactos is Nothing, and that skips
                        ' the batch below. A non-Nothing but empty list still leaves the DELETE
                        ' text here.
                        sqlEliCli = ""

                        ' When Contactos is Nothing, the existing contacts are left as they are.
                        ' When the list is empty, all contacts are deleted and none are inserted.
                        If Not IsNothing(BE.Contactos) Then

                            sqlEliCli = "DELETE FROM m_personas_contacto WHERE idpersona=@idpersona"

                            objCmdDelCli = db.GetSqlStringCommand(sqlEliCli)
                            objCmdDelCli.CommandTimeout = 100000000
                            db.AddInParameter(objCmdDelCli, "@idpersona", DbType.String, CStr(BE.IdPersona))
                            ' The DELETE runs at once, but sqlEliCli keeps its text, so the batch
                            ' repeats it. Inside the same transaction the rows are already gone,
                            ' so the repeat affects 0 rows and does not change the count checked
                            ' later.
                            db.ExecuteNonQuery(objCmdDelCli, objetoTransaccion)
                            objCmdDelCli.Dispose()

                            For Each obj_be In BE.Contactos
                                filas_actualizadas = filas_actualizadas + 1

                                ' Contacts are numbered from 1. For example, the third contact
                                ' gets "3", which gives @secuencia3, @contacto3 and so on, so
                                ' every INSERT in the single batch has distinct parameter names.
                                Dim n As String = CStr(filas_actualizadas)

                                ' Each contact appends one INSERT that reuses the one shared
                                ' @idpersona. Names that end in a digit get an underscore: without
                                ' it, contact 1's @telefono2 plus "1" and contact 21's @telefono
                                ' plus "21" would both become @telefono21.
                                sqlEliCli = sqlEliCli & "; INSERT INTO m_personas_contacto " & _
                                                            "(idpersona,secuencia,contacto,email1,email2,codigo_estado,telefono,celular,telefono2,direccion," & _
                                                            "cargo,nextel,ciudad,flag_compras) VALUES (@idpersona,@secuencia" & n & ",@contacto" & n & _
                                                            ",@email1_" & n & ",@email2_" & n & ",@codigo_estado" & n & ",@telefono" & n & _
                                                            ",@celular" & n & ",@telefono2_" & n & ",@direccion" & n & ",@cargo" & n & _
                                                            ",@nextel" & n & ",@ciudad" & n & ",@flag_compras" & n & "); "

                                ' The stored secuencia comes from the entity, not from n, so the
                                ' caller decides the sequence values.
                                parametrosContacto.Add(New SqlParameter("@secuencia" & n, CStr(obj_be.Secuencia)))
                                parametrosContacto.Add(New SqlParameter("@contacto" & n, If(obj_be.Contacto, "")))
                                parametrosContacto.Add(New SqlParameter("@email1_" & n, If(obj_be.Email1, "")))
                                parametrosContacto.Add(New SqlParameter("@email2_" & n, If(obj_be.Email2, "")))
                                parametrosContacto.Add(New SqlParameter("@codigo_estado" & n, If(obj_be.Codigo_Estado, "")))
                                parametrosContacto.Add(New SqlParameter("@telefono" & n, If(obj_be.Telefono, "")))
                                parametrosContacto.Add(New SqlParameter("@celular" & n, If(obj_be.Celular, "")))
                                parametrosContacto.Add(New SqlParameter("@telefono2_" & n, If(obj_be.Telefono2, "")))
                                parametrosContacto.Add(New SqlParameter("@direccion" & n, If(obj_be.Direccion, "")))
                                parametrosContacto.Add(New SqlParameter("@cargo" & n, If(obj_be.Cargo, "")))
                                parametrosContacto.Add(New SqlParameter("@nextel" & n, If(obj_be.Nextel, "")))
                                parametrosContacto.Add(New SqlParameter("@ciudad" & n, If(obj_be.Ciudad, "")))
                                parametrosContacto.Add(New SqlParameter("@flag_compras" & n, If(obj_be.Flag_Compras, "")))
                            Next
                        End If

                        ' Reset here so that the path without a batch compares 0 with 0 and
                        ' commits.
                        filas_Actualizadas_PC = 0

                        'Se verifica si la consulta es diferente de vacio
                        If sqlEliCli <> "" Then

                            ' The command text is the DELETE followed by the INSERTs, separated by
                            ' semicolons, and it is sent as one batch.
                            objCmdInsCliContac = db.GetSqlStringCommand(sqlEliCli)
                            objCmdInsCliContac.CommandTimeout = 100000000
                            ' @idpersona is added once and serves the DELETE and every INSERT in
                            ' the batch.
                            db.AddInParameter(objCmdInsCliContac, "@idpersona", DbType.String, CStr(BE.IdPersona))
                            For Each parametro As SqlParameter In parametrosContacto
                                objCmdInsCliContac.Parameters.Add(parametro)
                            Next
                            ' For a SQL Server batch, ExecuteNonQuery returns the sum of rows
                            ' affected across its statements. The repeated DELETE adds 0, so N
                            ' contacts should give N.
                            filas_Actualizadas_PC = db.ExecuteNonQuery(objCmdInsCliContac, objetoTransaccion)
                        End If

                        ' Worked example: with 3 contacts, filas_actualizadas is 3 and the batch
                        ' reports 0 + 3 = 3, so the code commits. With Contactos Nothing, both
                        ' values are 0 and it also commits.
                        If filas_Actualizadas_PC = filas_actualizadas Then
                            objetoTransaccion.Commit()
                            Return True

                        ElseIf filas_Actualizadas_PC = 0 Then
                            ' This branch also commits when the batch reports zero rows even
                            ' though contacts were queued.
                            objetoTransaccion.Commit()
                            Return True
                        End If
                    End If
                    ' Reached when the UPDATE matched zero rows or more than one row, for example
                    ' when the idpersona does not exist, or when the two counts differ. Nothing
                    ' written in the transaction is kept.
                    objetoTransaccion.Rollback()
                    Return False

                Catch ex As Exception
                    ' The transaction is rolled back before rethrowing. Only the message is
                    ' carried on, as a plain Exception.
                    objetoTransaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches failures that happen while opening the connection or starting the
            ' transaction.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Checks an 11-character identifier against its weighted check digit. Surrounding spaces are
    ''' ignored, and any other length returns False.
    ''' </summary>
    Public Shared Function Verifica_RUC(ByVal Numero_Identidad As String) As Boolean

        Dim i As Long
        Dim ar() As Long
        Dim Suma As Long
        Dim Cociente As Double

        Try
            ' Index 0 is never used, so digit positions 1 to 11 match Mid's 1-based positions.
            ReDim ar(0 To 11)
            ' Trim of Nothing gives an empty string, whose length is 0, so Nothing returns False
            ' instead of failing.
            Numero_Identidad = Trim(Numero_Identidad)
            If Len(Numero_Identidad) <> 11 Then
                Return False
            End If
            For i = 1 To 11
                ' Val returns 0 for a character that is not a digit, so a letter counts as zero
                ' instead of raising an error.
                ar(i) = Val(Mid(Numero_Identidad, i, 1))
            Next i
            ' The weights 5,4,3,2,7,6,5,4,3,2 apply to the first ten digits only. The eleventh
            ' digit is the check digit.
            Suma = ar(1) * 5 + ar(2) * 4 + ar(3) * 3 + ar(4) * 2 + ar(5) * 7 + ar(6) * 6 + ar(7) * 5 + ar(8) * 4 + ar(9) * 3 + ar(10) * 2
            Cociente = Suma / 11
            Cociente = Int(Cociente)
            ' Subtracting Int(Suma/11)*11 leaves Suma mod 11. For example, 27 gives 27 - 2*11 = 5.
            Suma = Suma - Cociente * 11
            Suma = 11 - Suma
            ' 11 minus the remainder ranges from 1 to 11, and 10 and 11 are folded to 0 and 1 so
            ' the result is one digit. Worked example: "10000000006" gives a sum of 5 and a
            ' remainder of 5, and 11 - 5 = 6 matches the last digit, so the result is True.
            If Suma = 10 Then Suma = 0 Else If Suma = 11 Then Suma = 1
            If ar(11) <> Suma Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fills a ReferenciaVentasBE from m_personas_representantes. Each row read overwrites the
    ''' fields, so the last row read wins, and DBNull becomes "". With no rows, the new, unfilled
    ''' object is returned.
    ''' </summary>
    Public Shared Function traerReferenciasPorPersona(ByVal idpersona As Integer) As Clientes_BE.ReferenciaVentasBE

        Dim sqlconsulta As String = "SELECT idpersona,primer_nombre,segundo_nombre,apellido_paterno,apellido_materno,fecha_nacimiento,observaciones FROM m_personas_representantes  WITH (NOLOCK) WHERE idpersona=" & idpersona
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim objcmd As DbCommand = db.GetSqlStringCommand(sqlconsulta)
        Dim objbe As New Clientes_BE.ReferenciaVentasBE

        Try
            objcmd.CommandTimeout = 100000000
            Using lector As DbDataReader = CType(db.ExecuteReader(objcmd), DbDataReader)
                If lector.HasRows Then
                    While lector.Read
                        objbe.PrimerNombre = IIf(IsDBNull(lector("primer_nombre")), "", lector("primer_nombre"))
                        objbe.SegundoNombre = IIf(IsDBNull(lector("segundo_nombre")), "", lector("segundo_nombre"))
                        objbe.ApellidoPaterno = IIf(IsDBNull(lector("apellido_paterno")), "", lector("apellido_paterno"))
                        objbe.ApellidoMaterno = IIf(IsDBNull(lector("apellido_materno")), "", lector("apellido_materno"))
                        objbe.FechaNacimiento = IIf(IsDBNull(lector("fecha_nacimiento")), "", lector("fecha_nacimiento"))
                        objbe.Observaciones = IIf(IsDBNull(lector("observaciones")), "", lector("observaciones"))
                    End While
                    Return objbe
                End If
            End Using
            Return objbe
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same table and the same pattern as traerReferenciasPorPersona for the distribution
    ''' columns. The last row read wins, NULL becomes "", and no match returns an unfilled object.
    ''' </summary>
    Public Shared Function traerDistribucionPorPersona(ByVal idPersona As Integer) As Clientes_BE.DistribucionBE

        Dim sqlconsulta As String = "SELECT idpersona,idcluster,idcanal,idtipo_negocio,idtipo_cliente," & _
                            "ubigeo,idzona,idruta,idmodulo,dias_visita FROM m_personas_representantes  WITH (NOLOCK) WHERE idpersona=" & idPersona
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim objcmd As DbCommand = db.GetSqlStringCommand(sqlconsulta)
        Dim objbe As New Clientes_BE.DistribucionBE

        Try
            objcmd.CommandTimeout = 100000000
            Using lector As DbDataReader = CType(db.ExecuteReader(objcmd), DbDataReader)
                If lector.HasRows Then
                    While lector.Read
                        objbe.Idcluster = IIf(IsDBNull(lector("idcluster")), "", lector("idcluster"))
                        objbe.IdCanal = IIf(IsDBNull(lector("idcanal")), "", lector("idcanal"))
                        objbe.IdTipoNegocio = IIf(IsDBNull(lector("idtipo_negocio")), "", lector("idtipo_negocio"))
                        objbe.IdTipoCliente = IIf(IsDBNull(lector("idtipo_cliente")), "", lector("idtipo_cliente"))
                        objbe.Ubigeo = IIf(IsDBNull(lector("ubigeo")), "", lector("ubigeo"))
                        objbe.IdZona = IIf(IsDBNull(lector("idzona")), "", lector("idzona"))
                        objbe.IdRuta = IIf(IsDBNull(lector("idruta")), "", lector("idruta"))
                        objbe.IdModulo = IIf(IsDBNull(lector("idmodulo")), "", lector("idmodulo"))
                        objbe.DiasVisita = IIf(IsDBNull(lector("dias_visita")), "", lector("dias_visita"))
                    End While
                    Return objbe
                End If
            End Using
            Return objbe
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Uses the same pattern again for the credit columns of m_personas_representantes, so it has
    ''' the same last-row and empty-object behaviour.
    ''' </summary>
    Public Shared Function traerCreditoPorPersona(ByVal idPersona As Integer) As Clientes_BE.CreditosBE

        Dim sqlconsulta As String = "SELECT idpersona,flag_aprobado,linea_credito,idgarantia,vencimiento_garantia," & _
                            "entidad,kardex,notario,documento_referencia,observaciones FROM m_personas_representantes  WITH (NOLOCK) WHERE idpersona=" & idPersona

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim objcmd As DbCommand = db.GetSqlStringCommand(sqlconsulta)
        Dim objbe As New Clientes_BE.CreditosBE

        Try
            objcmd.CommandTimeout = 100000000
            Using lector As DbDataReader = CType(db.ExecuteReader(objcmd), DbDataReader)
                If lector.HasRows Then
                    While lector.Read
                        objbe.FlagAprobado = IIf(IsDBNull(lector("flag_aprobado")), "", lector("flag_aprobado"))
                        objbe.LineaCredito = IIf(IsDBNull(lector("linea_credito")), "", lector("linea_credito"))
                        objbe.Idgarantia = IIf(IsDBNull(lector("idgarantia")), "", lector("idgarantia"))
                        objbe.VencimientioGarantia = IIf(IsDBNull(lector("vencimiento_garantia")), "", lector("vencimiento_garantia"))
                        objbe.Entidad = IIf(IsDBNull(lector("entidad")), "", lector("entidad"))
                        objbe.Kardex = IIf(IsDBNull(lector("kardex")), "", lector("kardex"))
                        objbe.Notario = IIf(IsDBNull(lector("notario")), "", lector("notario"))
                        objbe.DocumentoReferencia = IIf(IsDBNull(lector("documento_referencia")), "", lector("documento_referencia"))
                        objbe.Observaciones = IIf(IsDBNull(lector("observaciones")), "", lector("observaciones"))
                    End While
                    Return objbe
                End If
            End Using
            Return objbe
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the abbreviation, a space and the document number for the last matching
    ''' cabecera_documento row, or "" when no row matches. The LEFT JOIN keeps headers whose code
    ''' has no row in documentos, and isnull turns their missing abbreviation into an empty prefix.
    ''' </summary>
    Public Shared Function buscarPersonaEnDocumentos(ByVal idPersona As Integer) As String

        Dim consulta As String = "SELECT documento=(isnull(abreviado,'') + ' '+ a.numero_documento)  from cabecera_documento a  WITH (NOLOCK) left join documentos b  WITH (NOLOCK) on a.codigo_documento=b.codigo_documento where a.idpersona='" & idPersona & "'"
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim objcmd As DbCommand = db.GetSqlStringCommand(consulta)
        Dim doc As String = ""

        Try
            objcmd.CommandTimeout = 100000000
            Using lector As DbDataReader = CType(db.ExecuteReader(objcmd), DbDataReader)
                If lector.HasRows Then
                    While lector.Read
                        doc = lector("documento")
                    End While
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return doc
    End Function

    ''' <summary>
    ''' Same as buscarPersonaEnDocumentos, but it searches cabecera_kardex.
    ''' </summary>
    Public Shared Function buscarPersonaEnAlmacen(ByVal idPersona As Integer) As String

        Dim consulta As String = "SELECT documento=(isnull(abreviado,'') + ' '+ a.numero_documento)  from cabecera_kardex a  WITH (NOLOCK) left join documentos b  WITH (NOLOCK) on a.codigo_documento=b.codigo_documento where a.idpersona='" & idPersona & "'"
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim objcmd As DbCommand = db.GetSqlStringCommand(consulta)
        Dim doc As String = ""

        Try
            objcmd.CommandTimeout = 100000000
            Using lector As DbDataReader = CType(db.ExecuteReader(objcmd), DbDataReader)
                If lector.HasRows Then
                    While lector.Read
                        doc = lector("documento")
                    End While
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return doc
    End Function

    ''' <summary>
    ''' TOP 1 returns at most one row, so the loop runs at most once. Without ORDER BY, the server
    ''' decides which matching row comes back. The number is passed through dbo.formatnum with the
    ''' pattern '000000'.
    ''' </summary>
    Public Shared Function buscarPersonaEnDocumentosInventarios(ByVal idPersona As Integer) As String

        Dim consulta As String = "SELECT top 1 documento=(isnull(abreviado,'') + ' '+ dbo.formatnum(a.numero_documento,'000000'))  from cabecera_kardex a  WITH (NOLOCK) left join documentos b  WITH (NOLOCK) on a.codigo_documento=b.codigo_documento where a.idpersona=" & idPersona

        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim objcmd As DbCommand = db.GetSqlStringCommand(consulta)
        Dim doc As String = ""

        Try
            objcmd.CommandTimeout = 100000000
            Using lector As DbDataReader = CType(db.ExecuteReader(objcmd), DbDataReader)
                If lector.HasRows Then
                    While lector.Read
                        doc = lector("documento")
                    End While
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return doc
    End Function

    ''' <summary>
    ''' Deletes the person's rows from eight tables in one batch inside a transaction. Returns True
    ''' when at least one row in any of those tables was removed.
    ''' </summary>
    Public Shared Function anular(ByVal idpersona As Object) As Boolean
        Dim nSqlOperacion As String = ""
        Dim obj As DbCommand
        Dim db As Database = New SqlDatabase(General.Conexion())
        Dim nResultado As Boolean = False
        Try
            Using objetoConexion As DbConnection = db.CreateConnection
                objetoConexion.Open()
                Dim objetoTransaccion As DbTransaction = objetoConexion.BeginTransaction()
                Try
                    'se anula la persona
                    nSqlOperacion = "delete from M_PERSONAS_LOCALES where idpersona=@1 ;" & _
                    "delete from M_PERSONAS_PROVEEDORES where idpersona=@1;" & _
                    "delete from M_PERSONAS_TIPO where idpersona=@1;" & _
                    "delete from M_PERSONAS_CONTACTO where idpersona=@1; " & _
"delete from M_PERSONAS_CLIENTES_CANAL_VENTA where idpersona=@1 ;" & _
"delete from M_PERSONAS_CLIENTES_VENDEDORES where idpersona=@1 ;" & _
"delete from m_personas_clientes where idpersona=@1 ;" & _
"delete from m_personas  where idpersona=@1 "
                    ' The deletes run from the detail tables first to m_personas last. Putting
                    ' m_personas earlier would fail if any of those tables reference it by key.
                    ' Every statement shares the one parameter @1.
                    obj = db.GetSqlStringCommand(nSqlOperacion)
                    ' @1 is typed Int, so idpersona must convert to an integer when the command
                    ' runs. A value that cannot convert raises an error, which reaches the
                    ' rollback below.
                    obj.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    obj.Parameters("@1").Value = idpersona
                    obj.CommandTimeout = 100000000
                    'se ejecuta las sentencias SQL en la base de datos
                    If db.ExecuteNonQuery(obj, objetoTransaccion) >= 1 Then

                        ' The row count is summed over all eight deletes. For example, a person
                        ' with 2 contacts and the m_personas row gives 3, so the result is True.
                        nResultado = True
                    End If
                    ' The transaction commits even when no rows were deleted. In that case
                    ' nResultado stays False.
                    objetoTransaccion.Commit()
                Catch ex As Exception
                    objetoTransaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return nResultado
    End Function
End Class
