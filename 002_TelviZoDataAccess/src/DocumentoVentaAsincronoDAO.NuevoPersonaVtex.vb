' Registers a person in the database named by the CENTRAL connection key, or returns the id of an
' active person who already has the same identity number. One transaction covers the whole method.
' It first looks for an existing active row. If none is found, it reads the highest idpersona
' under lock and adds one to get the next id. It then inserts the person row, a type row, an
' optional client row and, in one batched command, the person's contacts, and commits. Any error
' rolls back the inserts and is rethrown as a new Exception that carries only the original
' message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports Utilitarios.EntityLayer
Imports Utilitarios.Salida_Datos
Partial Public Class DocumentoVentaAsincronoDAO


    ''' <summary>
    ''' Returns the existing or newly assigned idpersona. Tipo_Persona is stored in m_personas_tipo,
    ''' and the value 1 also adds a m_personas_clientes row. If DAO.MPersonas is empty, no insert
    ''' runs, so _Resultado stays 0. The method then skips the commit, reaches its end and returns
    ''' the Integer default of 0.
    ''' </summary>
    Public Function NuevoPersonaVtex(ByVal DAO As DocumentoVentaAsincrono_BE, ByVal Tipo_Persona As Integer) As Integer
        Dim _Database As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(BusinessEntities.General.Conexion("CENTRAL"))
        Dim oDetalleEntityBE As New DocumentoVentaAsincrono_BE.MPersonasBE
        Dim oDetalleContactoBE As New DocumentoVentaAsincrono_BE.MPersonasContactoBE

        ' Holds the id of the matched person, or later the newly derived id. This is the value the
        ' method returns.
        Dim contador_personas As Integer = 0
        ' Counts the contacts as they are added to the batch. The count also gives each contact's
        ' parameter names a unique suffix.
        Dim totalregistro_contacto As Integer = 0
        Dim sSQL As String
        Dim cmd As DbCommand
        Try
            Using conection As DbConnection = _Database.CreateConnection()
                conection.Open()
                ' Every command below passes this transaction, so all inserts commit or roll back
                ' together.
                Dim Dbtransaction As DbTransaction = conection.BeginTransaction
                Try

                    ' Only rows with CODIGO_ESTADO '01' count as a match, so a person with the
                    ' same identity number but another state code gets a new id. The NOLOCK hint
                    ' reads without shared locks and can see rows that other transactions have not
                    ' committed.
                    sSQL = "select TOP 1 * from m_personas with(nolock) where CODIGO_ESTADO='01' and NUMERO_IDENTIDAD=@numero_identidad"
                    cmd = _Database.GetSqlStringCommand(sSQL)
                    ' CommandTimeout is in seconds, and every command in this method uses the same
                    ' value.
                    cmd.CommandTimeout = 100000000
                    ' The lookup uses DAO.Identidad. The inserted rows instead take
                    ' Numero_Identidad from each MPersonas item. Appending "" turns Nothing into
                    ' an empty string.
                    _Database.AddInParameter(cmd, "@numero_identidad", DbType.String, DAO.Identidad & "")
                    Dim readerDetalle As DbDataReader = _Database.ExecuteReader(cmd, Dbtransaction)
                    Using (readerDetalle)
                        ' TOP 1 limits the result to one row, so the loop runs at most once.
                        If readerDetalle.HasRows Then
                            While (readerDetalle.Read())
                                contador_personas = readerDetalle.Item("idpersona")
                            End While
                        Else
                            contador_personas = 0
                        End If
                        readerDetalle.Close()
                    End Using
                    sSQL = ""
                    cmd.Dispose()
                    ' Zero means no active person matched, so a new id must be derived and the
                    ' rows inserted.
                    If contador_personas = 0 Then
                        ' UPDLOCK with HOLDLOCK keeps the lock on this read until the transaction
                        ' ends. A concurrent call running the same statement waits here, so two
                        ' callers cannot derive the same next id.
                        sSQL = "SELECT TOP 1 idpersona FROM m_personas WITH (UPDLOCK, HOLDLOCK) ORDER BY idpersona DESC"
                        cmd = _Database.GetSqlStringCommand(sSQL)
                        cmd.CommandTimeout = 100000000
                        Dim readerDetalle3 As DbDataReader = _Database.ExecuteReader(cmd, Dbtransaction)
                        Using (readerDetalle3)
                            If readerDetalle3.HasRows Then
                                While (readerDetalle3.Read())
                                    ' For example, if the highest existing idpersona is 57, the
                                    ' new person gets 58.
                                    contador_personas = readerDetalle3.Item("idpersona") + 1
                                End While
                            Else
                                ' An empty table starts numbering at 1.
                                contador_personas = 1
                            End If
                            readerDetalle3.Close()
                        End Using
                        sSQL = ""
                        cmd.Dispose()

                        ' Holds the rows affected by the last insert of the last loop pass: the
                        ' client insert for type 1, otherwise the type insert. It decides whether
                        ' contacts are written and the transaction is committed.
                        Dim _Resultado As Integer = 0
                        ' contador_personas does not change inside this loop, so every item is
                        ' inserted with the id derived above.
                        For Each oDetailBE In DAO.MPersonas

                            ' The id is concatenated into the text as a number. An empty
                            ' cumpleanio, an idcalificacion of 0 or an idzona equal to Nothing
                            ' puts a literal NULL in the text instead of the placeholder.
                            ' observacion, idarea and idmodulo are always NULL, fecha_creacion
                            ' takes the server time from getdate(), and IDAGENCIA is always 0.
                            sSQL = "INSERT INTO m_personas (idpersona,persona,abreviado,apellido_paterno,apellido_materno,nombres,flag_pnatural,tipo_identidad,numero_identidad,direccion,telefono,telefono2,movil," _
                                & "contacto,flag_extranjero,codigo_pais,referencia,pagina_web,email1,email2,flag_multiple,flag_enviado,codigo_estado,nombre_comercial,codigo_forpag,direccion_entrega," _
                                & "minicodigo,ubigeo,cumpleanio,idcalificacion,flag_frecuencia,centro_costo,observacion ,idarea ,idmodulo ,flag_mailing, idsucursal_referencia, usuario_creacion, " _
                                & "maquina_creacion, fecha_creacion,IDAGENCIA,idzona, sexo, fecha_nacimiento, flag_fecha_nac  ) " _
                                & "VALUES (" & contador_personas & ",@persona," _
                                & "@abreviado,@apellido_paterno," _
                                & "@apellido_materno,@nombres," _
                                & "@flag_pnatural,@tipo_identidad," _
                                & "@numero_identidad,@direccion," _
                                & "@telefono,@telefono2," _
                                & "@movil,@contacto," _
                                & "@flag_extranjero,@codigo_pais," _
                                & "@referencia,@pagina_web," _
                                & "@email1,@email2," _
                                & "@flag_multiple,@flag_enviado," _
                                & "@codigo_estado," _
                                & "@nombre_comercial," _
                                & "@codigo_forpag," _
                                & "@direccion_entrega," _
                                & "@minicodigo," _
                                & "@ubigeo," _
                                & "" _
                                & IIf(oDetailBE.cumpleanio = "", "NULL", "@cumpleanio") & "," _
                                & "" _
                                & IIf(oDetailBE.idcalificacion = 0, "NULL", "@idcalificacion") & "," _
                                & "@flag_frecuencia" _
                                & ",@centro_costo" _
                                & ",NULL ,NULL,NULL,@flag_mailing, @idsucursal," _
                                & "@usuario_creacion,@maquina_creacion,getdate()," _
                                & " 0, " & IIf(oDetailBE.idzona = Nothing, "NULL", "@idzona") & ",@sexo," _
                                & "@fecha_nacimiento,@flag_fecha_nac); "

                            ' A new command is built on each pass because the SQL text can differ
                            ' per item, depending on which optional columns became NULL.
                            cmd = _Database.GetSqlStringCommand(sSQL)
                            cmd.CommandTimeout = 100000000
                            ' Appending "" turns a Nothing property into an empty string, so these
                            ' columns receive '' rather than NULL. Every value is sent as
                            ' DbType.String and converted by the server to the column's type.
                            _Database.AddInParameter(cmd, "@persona", DbType.String, oDetailBE.Persona & "")
                            _Database.AddInParameter(cmd, "@abreviado", DbType.String, oDetailBE.Abreviado & "")
                            _Database.AddInParameter(cmd, "@apellido_paterno", DbType.String, oDetailBE.Apellido_Paterno & "")
                            _Database.AddInParameter(cmd, "@apellido_materno", DbType.String, oDetailBE.Apellido_Materno & "")
                            _Database.AddInParameter(cmd, "@nombres", DbType.String, oDetailBE.Nombres & "")
                            _Database.AddInParameter(cmd, "@flag_pnatural", DbType.String, oDetailBE.Flag_PNatural & "")
                            _Database.AddInParameter(cmd, "@tipo_identidad", DbType.String, oDetailBE.Tipo_Identidad & "")
                            _Database.AddInParameter(cmd, "@numero_identidad", DbType.String, oDetailBE.Numero_Identidad & "")
                            _Database.AddInParameter(cmd, "@direccion", DbType.String, oDetailBE.Direccion & "")
                            _Database.AddInParameter(cmd, "@telefono", DbType.String, oDetailBE.Telefono & "")
                            _Database.AddInParameter(cmd, "@telefono2", DbType.String, oDetailBE.Telefono2 & "")
                            _Database.AddInParameter(cmd, "@movil", DbType.String, oDetailBE.Movil & "")
                            _Database.AddInParameter(cmd, "@contacto", DbType.String, oDetailBE.Contacto & "")
                            _Database.AddInParameter(cmd, "@flag_extranjero", DbType.String, oDetailBE.Flag_Extranjero & "")
                            _Database.AddInParameter(cmd, "@codigo_pais", DbType.String, oDetailBE.Codigo_Pais & "")
                            _Database.AddInParameter(cmd, "@referencia", DbType.String, oDetailBE.Referencia & "")
                            _Database.AddInParameter(cmd, "@pagina_web", DbType.String, oDetailBE.Pagina_WEB & "")
                            _Database.AddInParameter(cmd, "@email1", DbType.String, oDetailBE.EMail1 & "")
                            _Database.AddInParameter(cmd, "@email2", DbType.String, oDetailBE.EMail2 & "")
                            _Database.AddInParameter(cmd, "@flag_multiple", DbType.String, oDetailBE.Flag_Multiple & "")
                            _Database.AddInParameter(cmd, "@flag_enviado", DbType.String, oDetailBE.Flag_Enviado & "")
                            _Database.AddInParameter(cmd, "@codigo_estado", DbType.String, oDetailBE.Codigo_Estado & "")
                            _Database.AddInParameter(cmd, "@nombre_comercial", DbType.String, oDetailBE.Nombre_Comercial & "")
                            _Database.AddInParameter(cmd, "@codigo_forpag", DbType.String, oDetailBE.codigo_forpag & "")
                            _Database.AddInParameter(cmd, "@direccion_entrega", DbType.String, oDetailBE.direccion_entrega & "")
                            _Database.AddInParameter(cmd, "@minicodigo", DbType.String, oDetailBE.minicodigo & "")
                            _Database.AddInParameter(cmd, "@ubigeo", DbType.String, oDetailBE.ubigeo & "")
                            ' This parameter and those for idcalificacion and idzona are added
                            ' even when the text holds a literal NULL instead. A parameter that
                            ' the text does not reference is not used.
                            _Database.AddInParameter(cmd, "@cumpleanio", DbType.String, oDetailBE.cumpleanio & "")
                            _Database.AddInParameter(cmd, "@idcalificacion", DbType.String, oDetailBE.idcalificacion & "")
                            _Database.AddInParameter(cmd, "@flag_frecuencia", DbType.String, oDetailBE.flag_frecuencia & "")
                            _Database.AddInParameter(cmd, "@centro_costo", DbType.String, oDetailBE.centro_costo & "")
                            _Database.AddInParameter(cmd, "@flag_mailing", DbType.String, oDetailBE.flag_mailing & "")
                            _Database.AddInParameter(cmd, "@idsucursal", DbType.String, oDetailBE.idsucursal & "")
                            _Database.AddInParameter(cmd, "@usuario_creacion", DbType.String, DAO.Usuario_Creacion & "")
                            _Database.AddInParameter(cmd, "@maquina_creacion", DbType.String, DAO.Maquina_creacion & "")
                            _Database.AddInParameter(cmd, "@idzona", DbType.String, oDetailBE.idzona & "")
                            _Database.AddInParameter(cmd, "@sexo", DbType.String, oDetailBE.sexo & "")
                            ' Only the date part of fecha_nac is passed to MiFecha, and its string
                            ' result becomes the parameter value.
                            _Database.AddInParameter(cmd, "@fecha_nacimiento", DbType.String, TelviZo.BusinessEntities.Definiciones.MiFecha(oDetailBE.fecha_nac.Date) & "")
                            _Database.AddInParameter(cmd, "@flag_fecha_nac", DbType.String, oDetailBE.flag_fecha_nac & "")
                            _Database.ExecuteNonQuery(cmd, Dbtransaction)

                            ' The Integer Tipo_Persona is written inside quotes, so a value of 2
                            ' becomes the literal '2'.
                            sSQL = "INSERT INTO m_personas_tipo (idpersona,tipo_persona) VALUES (" & contador_personas & ",'" & Tipo_Persona & "'); "
                            cmd = _Database.GetSqlStringCommand(sSQL)
                            cmd.CommandTimeout = 100000000
                            _Resultado = _Database.ExecuteNonQuery(cmd, Dbtransaction)
                            ' Only type 1 also gets a client row. When it runs, its row count
                            ' replaces the one from the type insert in _Resultado.
                            If Tipo_Persona = 1 Then
                                sSQL = "insert into m_personas_clientes(idpersona) values(" & contador_personas & ");"
                                cmd = _Database.GetSqlStringCommand(sSQL)
                                cmd.CommandTimeout = 100000000
                                _Resultado = _Database.ExecuteNonQuery(cmd, Dbtransaction)
                            End If

                        Next
                        ' With at least one MPersonas item, the last insert normally reports 1, so
                        ' the contacts are written and the transaction commits.
                        If _Resultado > 0 Then

                            Dim contacto As String = ""
                            Dim origen As String = ""
                            Dim id_sucursal As String = ""
                            Dim email1 As String = ""
                            Dim email2 As String = ""
                            Dim telefono_general As String = ""
                            Dim lista As String = ""
                            Dim parametros As New List(Of KeyValuePair(Of String, String))

                            ' Every contact is attached to the same contador_personas.
                            For Each oDetailBE In DAO.MPersonasContacto

                                totalregistro_contacto += 1
                                ' The first contact gets suffix "1" and the second "2", giving
                                ' parameter names such as @contacto1 and @contacto2 that do not
                                ' clash in the shared command.
                                Dim sufijo As String = totalregistro_contacto.ToString()

                                ' Each contact's INSERT is appended to one SQL string so that all
                                ' of them run in a single command. codigo_estado is fixed at '01'
                                ' in the text.
                                lista = lista _
                                & "INSERT INTO m_personas_contacto (" _
                                & "idpersona,secuencia," _
                                & "contacto,email1," _
                                & "email2,codigo_estado," _
                                & "telefono,celular," _
                                & "telefono2,direccion," _
                                & "cargo,nextel,ciudad,flag_compras) " _
                                & "VALUES (" & contador_personas & ",@secuencia" & sufijo & "," _
                                & "@contacto" & sufijo & ",@email1" & sufijo & "," _
                                & "@email2" & sufijo & ",'01'," _
                                & "@telefono" & sufijo & ",@celular" & sufijo & "," _
                                & "@telefono2" & sufijo & ",@direccion" & sufijo & "," _
                                & "@cargo" & sufijo & ",@nextel" & sufijo & ",@ciudad" & sufijo & ",@flag_compras" & sufijo & "); "

                                ' Each key matches a placeholder written into lista above. Every
                                ' contact adds 12 parameters, so three contacts give 3 INSERT
                                ' statements and 36 parameters.
                                parametros.Add(New KeyValuePair(Of String, String)("@secuencia" & sufijo, oDetailBE.Secuencia & ""))
                                parametros.Add(New KeyValuePair(Of String, String)("@contacto" & sufijo, oDetailBE.Contacto & ""))
                                parametros.Add(New KeyValuePair(Of String, String)("@email1" & sufijo, oDetailBE.Email1 & ""))
                                parametros.Add(New KeyValuePair(Of String, String)("@email2" & sufijo, oDetailBE.Email2 & ""))
                                parametros.Add(New KeyValuePair(Of String, String)("@telefono" & sufijo, oDetailBE.Telefono & ""))
                                parametros.Add(New KeyValuePair(Of String, String)("@celular" & sufijo, oDetailBE.Celular & ""))
                                parametros.Add(New KeyValuePair(Of String, String)("@telefono2" & sufijo, oDetailBE.Telefono2 & ""))
                                parametros.Add(New KeyValuePair(Of String, String)("@direccion" & sufijo, oDetailBE.Direccion & ""))
                                parametros.Add(New KeyValuePair(Of String, String)("@cargo" & sufijo, oDetailBE.Cargo & ""))
                                parametros.Add(New KeyValuePair(Of String, String)("@nextel" & sufijo, oDetailBE.Nextel & ""))
                                parametros.Add(New KeyValuePair(Of String, String)("@ciudad" & sufijo, oDetailBE.Ciudad & ""))
                                ' A Flag_Compras equal to Nothing is stored as "N".
                                parametros.Add(New KeyValuePair(Of String, String)("@flag_compras" & sufijo, IIf(oDetailBE.Flag_Compras = Nothing, "N", oDetailBE.Flag_Compras) & ""))

                            Next
                            ' With no contacts the string stays empty, so no command is sent, but
                            ' the person rows are still committed below.
                            If lista <> "" Then
                                Dim comandDB As DbCommand = _Database.GetSqlStringCommand(lista)
                                comandDB.CommandTimeout = 100000000
                                ' Every value is added as DbType.String, in the order collected.
                                For Each parametro In parametros
                                    _Database.AddInParameter(comandDB, parametro.Key, DbType.String, parametro.Value)
                                Next
                                ' One round trip inserts all contacts within the same transaction
                                ' as the person rows.
                                _Database.ExecuteNonQuery(comandDB, Dbtransaction)
                            End If

                            ' The commit makes the person, type, client and contact rows visible
                            ' together and releases the lock taken on the idpersona read.
                            Dbtransaction.Commit()
                            Return contador_personas
                        End If
                    Else
                        ' An existing active person was found, so nothing was written and the
                        ' matched id is returned without a commit.
                        Return contador_personas
                    End If

                Catch ex As Exception
                    ' The rollback undoes every insert made so far in this call, including those
                    ' from earlier loop passes.
                    Dbtransaction.Rollback()
                    ' Callers get a plain Exception holding only the message. The original
                    ' exception type and stack trace are not passed on.
                    Throw New Exception(ex.Message)
                End Try

            End Using
        Catch ex As Exception
            ' Also catches errors from opening the connection or starting the transaction, and
            ' wraps the inner rethrow once more, again keeping only the message.
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
