' Reads and writes rows of the m_auxiliares table: filtered listings, inserts with a newly
' computed code, single-record loads into an Auxiliar_BE, code lookups, updates, and a
' linked-server synchronisation. Each public method builds its own SqlDatabase, either from
' General.Conexion or, when a central flag is set, from the "conexion_central" app setting. Rows
' are scoped by the company code read from configuration ("codigo_empresa", or
' "codigo_empresa_central" in central mode). Entity values go in as AnsiString parameters through
' Agregar_Parametro. Company codes, numeric codes, dates and the audit user and machine are
' concatenated into the SQL text. New codes come from reading the highest existing codigo_auxiliar
' for the type, adding one, and then inserting with that value.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.Definiciones
Imports System.Configuration
Imports System.Data.Common

''' <summary>
''' Every member is Shared and the class keeps no fields, so each call creates its own database
''' object and commands and shares no state with other calls.
''' </summary>
Public Class Auxiliar_DAO

    ''' <summary>
    ''' Every parameter is declared as AnsiString whatever the runtime type of Valor. If(Valor, "")
    ''' replaces only Nothing, with an empty string. DBNull.Value is not Nothing, so it passes
    ''' through unchanged and reaches the database as NULL, which the identity lines in
    ''' Agregar_Parametros_Auxiliar rely on.
    ''' </summary>
    Private Shared Sub Agregar_Parametro(ByVal db As SqlDatabase, ByVal cmd As DbCommand, ByVal Nombre As String, ByVal Valor As Object)
        db.AddInParameter(cmd, Nombre, DbType.AnsiString, If(Valor, ""))
    End Sub

    ''' <summary>
    ''' Supplies the 24 parameters used by both INSERT statements and by the UPDATE in Actualiza.
    ''' Each of those statements refers to every one of these names, so a placeholder added to any
    ''' of them needs its parameter added here, or execution fails with an undeclared variable.
    ''' </summary>
    Private Shared Sub Agregar_Parametros_Auxiliar(ByVal db As SqlDatabase, ByVal cmd As DbCommand, ByVal BE As TelviZo.BusinessEntities.Auxiliar_BE)
        Agregar_Parametro(db, cmd, "@tipo_auxiliar", BE.Tipo_Auxiliar)
        ' TextoLimpio is applied only to the name and the three personal-name fields; all other
        ' strings are sent as they are.
        Agregar_Parametro(db, cmd, "@auxiliar", TelviZo.BusinessEntities.Definiciones.TextoLimpio(BE.Auxiliar))
        ' VB string comparison treats Nothing and "" alike, so an empty or missing identity type
        ' is sent as DBNull and stored as NULL. Other fields in the same state pass through
        ' Agregar_Parametro and are stored as ''.
        Agregar_Parametro(db, cmd, "@tipo_identidad", IIf(BE.Tipo_Identidad = "", DBNull.Value, BE.Tipo_Identidad))
        Agregar_Parametro(db, cmd, "@numero_identidad", IIf(BE.Numero_Identidad = "", DBNull.Value, BE.Numero_Identidad))
        Agregar_Parametro(db, cmd, "@direccion", BE.Direccion)
        Agregar_Parametro(db, cmd, "@telefono", BE.Telefono)
        Agregar_Parametro(db, cmd, "@direccion_entrega", BE.Direccion_Entrega)
        Agregar_Parametro(db, cmd, "@email1", BE.Email1)
        Agregar_Parametro(db, cmd, "@codigo_estado", BE.Codigo_Estado)
        Agregar_Parametro(db, cmd, "@flag_multiple", BE.Flag_Multiple)
        Agregar_Parametro(db, cmd, "@talla_ropa", BE.Talla_Ropa)
        Agregar_Parametro(db, cmd, "@talla_calzado", BE.Talla_Calzado)
        Agregar_Parametro(db, cmd, "@cumpleanio", BE.Cumpleanio)
        Agregar_Parametro(db, cmd, "@apellido_paterno", TelviZo.BusinessEntities.Definiciones.TextoLimpio(BE.Apellido_Paterno))
        Agregar_Parametro(db, cmd, "@apellido_materno", TelviZo.BusinessEntities.Definiciones.TextoLimpio(BE.Apellido_Materno))
        Agregar_Parametro(db, cmd, "@nombres", TelviZo.BusinessEntities.Definiciones.TextoLimpio(BE.Nombres))
        Agregar_Parametro(db, cmd, "@flag_pnatural", BE.Flag_PNatural)
        Agregar_Parametro(db, cmd, "@flag_extranjero", BE.Flag_Extranjero)
        Agregar_Parametro(db, cmd, "@movil", BE.Movil)
        Agregar_Parametro(db, cmd, "@obs_auxiliar", BE.Obs_Auxiliar)
        Agregar_Parametro(db, cmd, "@flag_madre", BE.Flag_Madre)
        Agregar_Parametro(db, cmd, "@flag_nomailing", BE.Flag_NoMailing)
        Agregar_Parametro(db, cmd, "@flag_taller", BE.Flag_Taller)
        Agregar_Parametro(db, cmd, "@contacto", BE.Contacto)
    End Sub

    ''' <summary>
    ''' Returns the first result table of one dynamically built SELECT. The base conditions are
    ''' always the configured company and the given type. Up to three optional conditions are
    ''' appended: the text filter, the birthday range and the creation-date range. Each optional
    ''' condition is added only when its inputs are present, and the same tests decide which
    ''' parameters are attached later.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Filtro As String, ByVal Tipo_Busqueda As eTipoBusqueda, ByVal Cumpleanio_Dia_Inicio As String, ByVal Cumpleanio_Mes_Inicio As String, ByVal Cumpleanio_Dia_Fin As String, ByVal Cumpleanio_Mes_Fin As String, ByVal Fecha_Incio As DateTime, ByVal Fecha_Fin As DateTime, ByVal Tipo_Auxiliar As String) As DataTable
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Cadena_SQL As String
        ' The LEFT JOINs keep records that have no identity type or location. A location row joins
        ' only when it matches the code prefixes and tipo_ubigeo=3 in the ON clause; otherwise
        ' ubicacion_geografica comes back NULL. cumpleanio holds the day in characters 1–2 and the
        ' month in 3–4, so a stored "0503" is shown as "05/03" and an empty or NULL value as ''.
        Cadena_SQL = "SELECT a.codigo_auxiliar,a.auxiliar,b.identidad,a.numero_identidad,a.direccion,a.telefono,a.movil,a.email1,ISNULL(a.flag_nomailing,'N') AS flag_nomailing,ISNULL(a.flag_madre,'N') AS flag_madre,ISNULL(a.talla_ropa,'') AS talla_ropa,ISNULL(a.talla_calzado,'') AS talla_calzado,a.codigo_estado,cumpleanio=CASE WHEN ISNULL(a.cumpleanio,'')='' THEN '' ELSE SUBSTRING(a.cumpleanio,1,2) + '/' + SUBSTRING(a.cumpleanio,3,2) END,a.apellido_paterno,a.apellido_materno,a.nombres,c.ubicacion_geografica " & _
                        "FROM m_auxiliares a with (nolock) LEFT JOIN m_tipo_identidad b with (nolock) ON a.codigo_empresa=b.codigo_empresa AND a.tipo_identidad=b.tipo_identidad LEFT JOIN m_ubicacion_geografica c with (nolock) ON a.codigo_ubigeo=c.codigo_ubigeo AND (c.codigo_ubigeo_real like '1501%' OR c.codigo_ubigeo_real like '0701%') AND c.tipo_ubigeo=3 " & _
                        "WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' " & _
                        "AND a.tipo_auxiliar=@tipo_auxiliar "

        ' An empty Filtro adds no condition. A Tipo_Busqueda other than the four handled values
        ' also adds none, even with a non-empty Filtro.
        If Filtro <> "" Then
            If Tipo_Busqueda = eTipoBusqueda.Codigo Then
                ' The filter is a substring match, so Filtro "12" matches codes such as 12, 120 or
                ' 312.
                Cadena_SQL += "AND (a.codigo_auxiliar LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Auxiliar Then
                Cadena_SQL += "AND (a.auxiliar LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.NumeroIdentidad Then
                Cadena_SQL += "AND (a.numero_identidad LIKE '%' + @filtro + '%') "
            ElseIf Tipo_Busqueda = eTipoBusqueda.Todos Then
                Cadena_SQL += "AND (a.codigo_auxiliar LIKE '%' + @filtro + '%' " & _
                                "OR a.auxiliar LIKE '%' + @filtro + '%' " & _
                                "OR a.numero_identidad LIKE '%' + @filtro + '%') "
            End If

        End If

        ' All four birthday values are required; if any one is empty, the range is ignored. The
        ' comparison is on text, so the values must be two-digit zero-padded, like the stored
        ' data. Day and month are tested independently: days "10"–"20" with months "03"–"04" match
        ' a stored "1504" but not "2503".
        If Cumpleanio_Dia_Inicio <> "" And Cumpleanio_Dia_Fin <> "" And Cumpleanio_Mes_Inicio <> "" And Cumpleanio_Mes_Fin <> "" Then
            Cadena_SQL += "AND ISNULL(SUBSTRING(a.cumpleanio,1,2),'') BETWEEN @dia_inicio AND @dia_fin AND ISNULL(SUBSTRING(a.cumpleanio,3,2),'') BETWEEN @mes_inicio AND @mes_fin "
        End If


        ' A DateTime compared with Nothing is compared with its default value, so both dates must
        ' be set for the range to apply. The end is moved to 23:59 of Fecha_Fin's day; for
        ' example, a Fecha_Fin at 15:30 covers records created up to 23:59 that day.
        If Fecha_Incio <> Nothing And Fecha_Fin <> Nothing Then
            Cadena_SQL += "AND a.fecha_creacion BETWEEN '" & MiFecha(Fecha_Incio.Date) & "' AND '" & MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If

        Cadena_SQL += "ORDER BY a.auxiliar"

        ' Parameters are attached after the text is final, under the same tests that added each
        ' clause. The birthday test below must stay identical to the one above, or a placeholder
        ' will lack its parameter.
        Dim cmd As DbCommand = db.GetSqlStringCommand(Cadena_SQL)
        Try
            ' CommandTimeout is in seconds; this value keeps long queries from timing out in
            ' practice. The same setting is repeated on every command in the class.
            cmd.CommandTimeout = 100000000
            Agregar_Parametro(db, cmd, "@tipo_auxiliar", Tipo_Auxiliar)
            If Filtro <> "" Then Agregar_Parametro(db, cmd, "@filtro", Filtro)
            If Cumpleanio_Dia_Inicio <> "" And Cumpleanio_Dia_Fin <> "" And Cumpleanio_Mes_Inicio <> "" And Cumpleanio_Mes_Fin <> "" Then
                Agregar_Parametro(db, cmd, "@dia_inicio", Cumpleanio_Dia_Inicio)
                Agregar_Parametro(db, cmd, "@dia_fin", Cumpleanio_Dia_Fin)
                Agregar_Parametro(db, cmd, "@mes_inicio", Cumpleanio_Mes_Inicio)
                Agregar_Parametro(db, cmd, "@mes_fin", Cumpleanio_Mes_Fin)
            End If
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Callers receive only the message text; the original exception type and stack trace
            ' are not carried along. The other public methods handle their exceptions the same
            ' way.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Flag_SC switches both the connection and the company code to their central settings. The
    ''' method first reads the highest code for BE.Tipo_Auxiliar, then inserts BE under that code
    ''' plus one. It returns the new code when exactly one row was inserted, and 0 otherwise.
    ''' Compared with the transaction overload, it writes a different codigo_canal literal and also
    ''' fills codigo_punto_emision_origen.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As TelviZo.BusinessEntities.Auxiliar_BE, ByVal Flag_SC As Boolean) As Integer
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings.Item("conexion_central"), TelviZo.BusinessEntities.General.Conexion))
        Dim Codigo_Auxiliar As Integer
        Dim Cadena_SQL As String
        ' TOP 1 with ORDER BY codigo_auxiliar DESC yields the current highest code. For example, a
        ' highest code of 57 makes the new record 58.
        Cadena_SQL = "SELECT TOP 1 codigo_auxiliar FROM m_auxiliares WHERE tipo_auxiliar=@tipo_auxiliar AND " & _
                     "codigo_empresa='" & ConfigurationManager.AppSettings.Item(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "' " & _
                     "ORDER BY codigo_auxiliar DESC"

        Dim cmd As DbCommand = db.GetSqlStringCommand(Cadena_SQL)
        Try
            cmd.CommandTimeout = 100000000
            Agregar_Parametro(db, cmd, "@tipo_auxiliar", BE.Tipo_Auxiliar)
            ' This read runs on its own command outside any transaction, separately from the
            ' INSERT that follows.
            Dim dr As DbDataReader = db.ExecuteReader(cmd)
            Using dr
                If dr.HasRows Then
                    'Si existe algún auxiliar entonces se le aumentará 1 al código de auxiliar del último registro.
                    While dr.Read
                        Codigo_Auxiliar = dr("codigo_auxiliar") + 1
                    End While
                Else
                    'Si no existe ningun cliente entonces el código de auxiliar será del nuevo auxiliar será 1.
                    Codigo_Auxiliar = 1
                End If
                dr.Close()
            End Using
            cmd.Dispose()
            Cadena_SQL = ""

            ' Columns that BE does not supply are filled with fixed literals. Codigo_Vendedor,
            ' Codigo_Ubigeo, Codigo_Pais and Codigo_Ubigeo_Entrega are written as NULL when they
            ' are 0, and quoted otherwise. The creation stamp combines the current time, the
            ' "usuario_id" setting and Maquina(). codigo_punto_emision_origen is written only in
            ' central mode.
            Cadena_SQL += "INSERT INTO m_auxiliares (codigo_empresa,tipo_auxiliar,codigo_auxiliar,auxiliar,tipo_identidad,numero_identidad,direccion,telefono,direccion_entrega,email1,codigo_vendedor,codigo_estado,flag_multiple,fecha_creacion,usuario_creacion,maquina_creacion,codigo_canal,flag_agente_retencion,flag_buen_contribuyente,porc_impuesto,porc_descuento,codigo_ubigeo,talla_ropa,talla_calzado,cumpleanio,importe_credito,apellido_paterno,apellido_materno,nombres,flag_pnatural,flag_enviado,flag_personal,flag_web,flag_central,pais,flag_extranjero,codigo_pais,codigo_punto_emision_origen,movil,obs_auxiliar,flag_madre,flag_nomailing,flag_taller,contacto,codigo_ubigeo_entrega) " & _
                           "VALUES ('" & ConfigurationManager.AppSettings.Item(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "'," & _
                           "@tipo_auxiliar,'" & Codigo_Auxiliar & "',@auxiliar," & _
                           "@tipo_identidad," & _
                           "@numero_identidad," & _
                           "@direccion,@telefono," & _
                           "@direccion_entrega,@email1," & _
                           "" & IIf(BE.Codigo_Vendedor = 0, "NULL", "'" & BE.Codigo_Vendedor & "'") & "," & _
                           "@codigo_estado,@flag_multiple," & _
                           "'" & MiFecha(DateAndTime.Now) & "','" & ConfigurationManager.AppSettings.Item("usuario_id") & "','" & TelviZo.BusinessEntities.Definiciones.Maquina() & "'," & _
                           "'02','N','N','0.0','0.0'," & _
                           "" & IIf(BE.Codigo_Ubigeo = 0, "NULL", "'" & BE.Codigo_Ubigeo & "'") & "," & _
                           "@talla_ropa,@talla_calzado," & _
                           "@cumpleanio,'0.0'," & _
                           "@apellido_paterno,@apellido_materno," & _
                           "@nombres,@flag_pnatural," & _
                           "'N','N','N','N','0080'," & _
                           "@flag_extranjero," & _
                           "" & IIf(BE.Codigo_Pais = 0, "NULL", "'" & BE.Codigo_Pais & "'") & "," & _
                           "" & IIf(Flag_SC = True, "'" & BE.Codigo_Punto_Emision_Origen & "'", "NULL") & "," & _
                           "@movil,@obs_auxiliar,@flag_madre," & _
                           "@flag_nomailing,@flag_taller,@contacto," & _
                           "" & IIf(BE.Codigo_Ubigeo_Entrega = 0, "NULL", "'" & BE.Codigo_Ubigeo_Entrega & "'") & ") "

            cmd = db.GetSqlStringCommand(Cadena_SQL)
            cmd.CommandTimeout = 100000000
            ' The shared parameter set also provides @tipo_auxiliar, so no separate call is needed
            ' for it here.
            Agregar_Parametros_Auxiliar(db, cmd, BE)
            ' ExecuteNonQuery returns the affected row count. Because codes start at 1, a return
            ' value of 0 cannot be mistaken for a real code and signals that no row was inserted.
            If db.ExecuteNonQuery(cmd) = 1 Then
                Return Codigo_Auxiliar
            Else
                Return 0
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Always uses the local connection and company. Both the code read and the INSERT run on the
    ''' caller's transaction, so a second insert in the same transaction sees the first uncommitted
    ''' row and receives the next code. The caller owns the commit or rollback; the method returns
    ''' the new code or 0 like the other overload.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As TelviZo.BusinessEntities.Auxiliar_BE, ByVal transaction As DbTransaction) As Integer
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Codigo_Auxiliar As Integer
        Dim Cadena_SQL As String
        Cadena_SQL = "SELECT TOP 1 codigo_auxiliar FROM m_auxiliares WHERE tipo_auxiliar=@tipo_auxiliar AND " & _
                     "codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' " & _
                     "ORDER BY codigo_auxiliar DESC"

        Dim cmd As DbCommand = db.GetSqlStringCommand(Cadena_SQL)
        Try
            cmd.CommandTimeout = 100000000
            Agregar_Parametro(db, cmd, "@tipo_auxiliar", BE.Tipo_Auxiliar)
            ' Passing the transaction makes Enterprise Library run the reader on that
            ' transaction's connection, not on a newly opened one.
            Dim dr As DbDataReader = db.ExecuteReader(cmd, transaction)
            Using dr
                If dr.HasRows Then
                    'Si existe algún auxiliar entonces se le aumentará 1 al código de auxiliar del último registro.
                    While dr.Read
                        Codigo_Auxiliar = dr("codigo_auxiliar") + 1
                    End While
                Else
                    'Si no existe ningun cliente entonces el código de auxiliar será del nuevo auxiliar será 1.
                    Codigo_Auxiliar = 1
                End If
                dr.Close()
            End Using
            cmd.Dispose()
            Cadena_SQL = ""

            Cadena_SQL = ""
            ' Same column list as the other overload except codigo_punto_emision_origen, which
            ' this overload never writes.
            Cadena_SQL += "INSERT INTO m_auxiliares (codigo_empresa,tipo_auxiliar,codigo_auxiliar,auxiliar,tipo_identidad,numero_identidad,direccion,telefono,direccion_entrega,email1,codigo_vendedor,codigo_estado,flag_multiple,fecha_creacion,usuario_creacion,maquina_creacion,codigo_canal,flag_agente_retencion,flag_buen_contribuyente,porc_impuesto,porc_descuento,codigo_ubigeo,talla_ropa,talla_calzado,cumpleanio,importe_credito,apellido_paterno,apellido_materno,nombres,flag_pnatural,flag_enviado,flag_personal,flag_web,flag_central,pais,flag_extranjero,codigo_pais,movil,obs_auxiliar,flag_madre,flag_nomailing,flag_taller,contacto,codigo_ubigeo_entrega) " & _
                            "VALUES ('" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "'," & _
                            "@tipo_auxiliar,'" & Codigo_Auxiliar & "',@auxiliar," & _
                            "@tipo_identidad," & _
                            "@numero_identidad," & _
                            "@direccion,@telefono," & _
                            "@direccion_entrega,@email1," & _
                            "" & IIf(BE.Codigo_Vendedor = 0, "NULL", "'" & BE.Codigo_Vendedor & "'") & "," & _
                            "@codigo_estado,@flag_multiple," & _
                           "'" & MiFecha(DateAndTime.Now) & "','" & ConfigurationManager.AppSettings.Item("usuario_id") & "','" & TelviZo.BusinessEntities.Definiciones.Maquina() & "'," & _
                            "'01','N','N','0.0','0.0'," & _
                            "" & IIf(BE.Codigo_Ubigeo = 0, "NULL", "'" & BE.Codigo_Ubigeo & "'") & "," & _
                            "@talla_ropa,@talla_calzado," & _
                            "@cumpleanio,'0.0'," & _
                            "@apellido_paterno,@apellido_materno," & _
                            "@nombres,@flag_pnatural," & _
                            "'N','N','N','N','0080'," & _
                            "@flag_extranjero," & _
                            "" & IIf(BE.Codigo_Pais = 0, "NULL", "'" & BE.Codigo_Pais & "'") & "," & _
                            "@movil,@obs_auxiliar,@flag_madre," & _
                            "@flag_nomailing,@flag_taller,@contacto," & _
                            "" & IIf(BE.Codigo_Ubigeo_Entrega = 0, "NULL", "'" & BE.Codigo_Ubigeo_Entrega & "'") & ") "

            cmd = db.GetSqlStringCommand(Cadena_SQL)
            cmd.CommandTimeout = 100000000
            Agregar_Parametros_Auxiliar(db, cmd, BE)
            ' The INSERT joins the same transaction as the read, so a rollback by the caller
            ' discards this row as well.
            If db.ExecuteNonQuery(cmd, transaction) = 1 Then
                Return Codigo_Auxiliar
            Else
                Return 0
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads the record for this type and code in the local or, with flag_sc, the central database.
    ''' When a row is found, NULL columns are mapped to defaults: "" for text, 0 for numeric codes,
    ''' "N" for several flags and "02" for tipo_identidad. When no row matches, the returned entity
    ''' has Codigo_Auxiliar 0, which is how callers can detect "not found".
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Auxiliar As Integer, ByVal Tipo_Auxiliar As String, Optional ByVal flag_sc As Boolean = False) As TelviZo.BusinessEntities.Auxiliar_BE
        Dim BE As New TelviZo.BusinessEntities.Auxiliar_BE
        Dim Cadena_SQL As String
        ' cumpleanio_dia and cumpleanio_mes are split out in SQL. Because one CASE branch is the
        ' integer 0, SQL Server converts the substrings to integers, so a stored "0503" yields 5
        ' and 3, and an empty value yields 0 and 0.
        Cadena_SQL = "SELECT codigo_auxiliar,auxiliar,tipo_identidad,numero_identidad,direccion,telefono,direccion_entrega,codigo_vendedor,codigo_estado,email1,talla_ropa,talla_calzado,ISNULL(cumpleanio,'') AS cumpleanio,cumpleanio_dia=CASE WHEN ISNULL(cumpleanio,'')='' THEN 0 ELSE SUBSTRING(cumpleanio,1,2) END,cumpleanio_mes=CASE WHEN ISNULL(cumpleanio,'')='' THEN 0 ELSE SUBSTRING(cumpleanio,3,2) END,codigo_ubigeo,apellido_paterno,apellido_materno,nombres,flag_pnatural,movil,flag_madre,obs_auxiliar,flag_nomailing,flag_multiple,flag_extranjero,codigo_pais,flag_taller,contacto,codigo_ubigeo_entrega FROM m_auxiliares " & _
                     "WHERE codigo_empresa='" & ConfigurationManager.AppSettings.Item(IIf(flag_sc, "codigo_empresa_central", "codigo_empresa")) & "' " & _
                     "AND tipo_auxiliar=@tipo_auxiliar " & _
                     "AND codigo_auxiliar='" & Codigo_Auxiliar & "'"

        Dim db As New SqlDatabase(IIf(flag_sc, ConfigurationManager.AppSettings.Item("conexion_central"), TelviZo.BusinessEntities.General.Conexion))
        Dim cmd As DbCommand = db.GetSqlStringCommand(Cadena_SQL)
        Try
            cmd.CommandTimeout = 100000000
            Agregar_Parametro(db, cmd, "@tipo_auxiliar", Tipo_Auxiliar)
            Dim dr As DbDataReader = db.ExecuteReader(cmd)
            Using dr
                If dr.HasRows Then
                    While dr.Read
                        ' The key fields are copied from the arguments, not read from the row.
                        BE.Codigo_Auxiliar = Codigo_Auxiliar
                        BE.Tipo_Auxiliar = Tipo_Auxiliar
                        BE.Auxiliar = IIf(IsDBNull(dr("auxiliar")), "", dr("auxiliar"))
                        BE.Tipo_Identidad = IIf(IsDBNull(dr("tipo_identidad")), "02", dr("tipo_identidad"))
                        BE.Numero_Identidad = IIf(IsDBNull(dr("numero_identidad")), "", dr("numero_identidad"))
                        BE.Direccion = IIf(IsDBNull(dr("direccion")), "", dr("direccion"))
                        BE.Telefono = IIf(IsDBNull(dr("telefono")), "", dr("telefono"))
                        BE.Direccion_Entrega = IIf(IsDBNull(dr("direccion_entrega")), "", dr("direccion_entrega"))
                        BE.Codigo_Vendedor = IIf(IsDBNull(dr("codigo_vendedor")), 0, dr("codigo_vendedor"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                        BE.Email1 = IIf(IsDBNull(dr("email1")), "", dr("email1"))
                        BE.Talla_Ropa = IIf(IsDBNull(dr("talla_ropa")), "", dr("talla_ropa"))
                        BE.Talla_Calzado = IIf(IsDBNull(dr("talla_calzado")), "", dr("talla_calzado"))
                        BE.Cumpleanio = IIf(IsDBNull(dr("cumpleanio")), "", dr("cumpleanio"))
                        BE.Cumpleanio_Dia = IIf(IsDBNull(dr("cumpleanio_dia")), 0, dr("cumpleanio_dia"))
                        BE.Cumpleanio_Mes = IIf(IsDBNull(dr("cumpleanio_mes")), 0, dr("cumpleanio_mes"))
                        BE.Codigo_Ubigeo = IIf(IsDBNull(dr("codigo_ubigeo")), 0, dr("codigo_ubigeo"))
                        BE.Apellido_Paterno = IIf(IsDBNull(dr("apellido_paterno")), "", dr("apellido_paterno"))
                        BE.Apellido_Materno = IIf(IsDBNull(dr("apellido_materno")), "", dr("apellido_materno"))
                        BE.Nombres = IIf(IsDBNull(dr("nombres")), "", dr("nombres"))
                        BE.Flag_PNatural = IIf(IsDBNull(dr("flag_pnatural")), "", dr("flag_pnatural"))
                        BE.Movil = IIf(IsDBNull(dr("movil")), "", dr("movil"))
                        BE.Flag_Madre = IIf(IsDBNull(dr("flag_madre")), "", dr("flag_madre"))
                        BE.Obs_Auxiliar = IIf(IsDBNull(dr("obs_auxiliar")), "", dr("obs_auxiliar"))
                        BE.Flag_NoMailing = IIf(IsDBNull(dr("flag_nomailing")), "N", dr("flag_nomailing"))
                        BE.Flag_Multiple = IIf(IsDBNull(dr("flag_multiple")), "N", dr("flag_multiple"))
                        BE.Flag_Extranjero = IIf(IsDBNull(dr("flag_extranjero")), "N", dr("flag_extranjero"))
                        BE.Codigo_Pais = IIf(IsDBNull(dr("codigo_pais")), 0, dr("codigo_pais"))
                        BE.Flag_Taller = IIf(IsDBNull(dr("flag_taller")), "N", dr("flag_taller"))
                        BE.Contacto = IIf(IsDBNull(dr("contacto")), "", dr("contacto"))
                        BE.Codigo_Ubigeo_Entrega = IIf(IsDBNull(dr("codigo_ubigeo_entrega")), 0, dr("codigo_ubigeo_entrega"))
                    End While
                    ' The key matches at most one record in practice. If several rows came back,
                    ' the loop would leave the values of the last one.
                    Return BE
                End If
            End Using
            ' Reached only when the reader had no rows; the zero code marks the entity as not
            ' found.
            BE.Codigo_Auxiliar = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns one code of the given type whose name, identity number and flag_multiple equal the
    ''' non-empty arguments; empty arguments impose no condition. The query has no ORDER BY, so when
    ''' several rows match, the query does not determine which code is returned. It returns 0 when
    ''' nothing matches or the column is NULL. With all three criteria empty, it returns some code
    ''' of that type if one exists.
    ''' </summary>
    Public Shared Function Obtener_Codigo_Auxiliar(ByVal Tipo_Auxiliar As String, ByVal Auxiliar As String, ByVal Numero_Identidad As String, ByVal Flag_Multiple As String, ByVal Flag_SC As Boolean) As Integer
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings.Item("conexion_central"), TelviZo.BusinessEntities.General.Conexion))
        Dim Codigo_Auxiliar As Integer
        Dim Cadena_SQL As String
        Cadena_SQL = "SELECT TOP 1 codigo_auxiliar FROM m_auxiliares WHERE tipo_auxiliar=@tipo_auxiliar AND " & _
                     "codigo_empresa='" & ConfigurationManager.AppSettings.Item(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "' "
        ' These are exact equality tests, unlike the LIKE matching in Listar_Todos; each clause
        ' here is matched by a parameter added under the same test below.
        If Auxiliar <> "" Then Cadena_SQL += "AND auxiliar=@auxiliar "
        If Numero_Identidad <> "" Then Cadena_SQL += "AND numero_identidad=@numero_identidad "
        If Flag_Multiple <> "" Then Cadena_SQL += "AND flag_multiple=@flag_multiple "

        Dim cmd As DbCommand = db.GetSqlStringCommand(Cadena_SQL)
        Try
            cmd.CommandTimeout = 100000000
            Agregar_Parametro(db, cmd, "@tipo_auxiliar", Tipo_Auxiliar)
            If Auxiliar <> "" Then Agregar_Parametro(db, cmd, "@auxiliar", Auxiliar)
            If Numero_Identidad <> "" Then Agregar_Parametro(db, cmd, "@numero_identidad", Numero_Identidad)
            If Flag_Multiple <> "" Then Agregar_Parametro(db, cmd, "@flag_multiple", Flag_Multiple)
            Dim dr As DbDataReader = db.ExecuteReader(cmd)
            Using dr
                If dr.HasRows Then
                    While dr.Read
                        Codigo_Auxiliar = IIf(IsDBNull(dr("codigo_auxiliar")), 0, dr("codigo_auxiliar"))
                    End While
                    Return Codigo_Auxiliar
                End If
            End Using
            Return 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the record identified by BE.Tipo_Auxiliar and BE.Codigo_Auxiliar in the local
    ''' company, or with Flag_SC in the central one. Returns True only when exactly one row
    ''' changed. Creation columns are left as they were; the actualiza columns are stamped with
    ''' the current time, user and machine.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As TelviZo.BusinessEntities.Auxiliar_BE, Optional ByVal Flag_SC As Boolean = False) As Boolean
        Dim Cadena_SQL As String

        ' Zero numeric codes become NULL, as in the inserts, so clearing a seller or location
        ' means setting it to 0 in BE.
        Cadena_SQL = "UPDATE m_auxiliares SET auxiliar=@auxiliar," & _
                     "tipo_identidad=@tipo_identidad," & _
                     "numero_identidad=@numero_identidad," & _
                     "direccion=@direccion," & _
                     "telefono=@telefono," & _
                     "Direccion_Entrega=@direccion_entrega," & _
                     "codigo_vendedor=" & IIf(BE.Codigo_Vendedor = 0, "NULL", "'" & BE.Codigo_Vendedor & "'") & "," & _
                     "codigo_estado=@codigo_estado," & _
                     "email1=@email1," & _
                     "talla_ropa=@talla_ropa," & _
                     "talla_calzado=@talla_calzado," & _
                     "CUMPLEANIO=@cumpleanio," & _
                     "codigo_ubigeo=" & IIf(BE.Codigo_Ubigeo = 0, "NULL", "'" & BE.Codigo_Ubigeo & "'") & "," & _
                     "apellido_paterno=@apellido_paterno," & _
                     "apellido_materno=@apellido_materno," & _
                     "nombres=@nombres," & _
                     "flag_pnatural=@flag_pnatural," & _
                     "movil=@movil," & _
                     "flag_madre=@flag_madre," & _
                     "obs_auxiliar=@obs_auxiliar," & _
                     "flag_nomailing=@flag_nomailing," & _
                     "fecha_actualiza='" & MiFecha(DateAndTime.Now) & "'," & _
                     "usuario_actualiza='" & ConfigurationManager.AppSettings.Item("usuario_id") & "'," & _
                     "maquina_actualiza='" & TelviZo.BusinessEntities.Definiciones.Maquina() & "',"
        Cadena_SQL += "flag_multiple=@flag_multiple,"
        Cadena_SQL += "flag_extranjero=@flag_extranjero,"
        Cadena_SQL += "codigo_pais=" & IIf(BE.Codigo_Pais = 0, "NULL", "'" & BE.Codigo_Pais & "'") & ","
        Cadena_SQL += "flag_taller=@flag_taller,"
        Cadena_SQL += "contacto=@contacto,"
        Cadena_SQL += "codigo_ubigeo_entrega=" & IIf(BE.Codigo_Ubigeo_Entrega = 0, "NULL", "'" & BE.Codigo_Ubigeo_Entrega & "'") & " "

        ' The row is identified by company, BE.Tipo_Auxiliar (through the shared parameter set)
        ' and BE.Codigo_Auxiliar.
        Cadena_SQL += "WHERE codigo_empresa='" & ConfigurationManager.AppSettings.Item(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "' AND " & _
                      "tipo_auxiliar=@tipo_auxiliar AND codigo_auxiliar='" & BE.Codigo_Auxiliar & "'"

        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings.Item("conexion_central"), TelviZo.BusinessEntities.General.Conexion))
        Dim cmd As DbCommand = db.GetSqlStringCommand(Cadena_SQL)
        Try
            cmd.CommandTimeout = 100000000
            Agregar_Parametros_Auxiliar(db, cmd, BE)
            If db.ExecuteNonQuery(cmd) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#Region "Auxiliares"
   

    ''' <summary>
    ''' Marks one local record with flag_personal='S' and stamps the actualiza columns with the
    ''' current time, the configured user and the machine. No other columns change. It returns True
    ''' only when exactly one row was updated.
    ''' </summary>
    Public Shared Function Actualiza_Personal(ByVal Codigo_Auxiliar As Integer, ByVal Tipo_Auxiliar As String) As Boolean

        Dim Cadena_SQL As String
        Cadena_SQL = "UPDATE m_auxiliares SET flag_personal='S',fecha_actualiza='" & MiFecha(DateAndTime.Now) & "',usuario_actualiza='" & ConfigurationManager.AppSettings.Item("usuario_id") & "',maquina_actualiza='" & TelviZo.BusinessEntities.Definiciones.Maquina() & "' " & _
                     "WHERE codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' AND " & _
                     "tipo_auxiliar=@tipo_auxiliar AND codigo_auxiliar='" & Codigo_Auxiliar & "'"

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(Cadena_SQL)
        Try
            cmd.CommandTimeout = 100000000
            Agregar_Parametro(db, cmd, "@tipo_auxiliar", Tipo_Auxiliar)
            If db.ExecuteNonQuery(cmd) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Prepares a linked server and then runs the stored procedure
    ''' USP_SINCRONIZA_CLIENTES_SEDE_CENTRAL. Connection details come from
    ''' Sede_Central_DAO.Obtener() and are passed through ClaveMostrar before use. The order
    ''' matters: any existing linked server with the same name is dropped first, because
    ''' sp_addlinkedserver fails when the name already exists.
    ''' </summary>
    Public Shared Function Importar_Nuevos() As Boolean
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Cadena_SQL As String
        Dim cmd As DbCommand
        Dim dt As New DataTable
        Dim sede_central_be As New TelviZo.BusinessEntities.Sede_Central_BE

        Try
            sede_central_be = Sede_Central_DAO.Obtener()
            ' master..sysservers lists the linked servers known to the instance; a matching row
            ' means the name is already registered.
            Cadena_SQL = "SELECT * FROM master..sysservers WHERE srvname='TorberioRemoto' "
            cmd = db.GetSqlStringCommand(Cadena_SQL)
            cmd.CommandTimeout = 100000000

            dt = db.ExecuteDataSet(cmd).Tables(0)
            If dt.Rows.Count > 0 Then
                cmd.Dispose()
                cmd = db.GetStoredProcCommand("sp_dropserver")
                cmd.CommandTimeout = 100000000
                db.AddInParameter(cmd, "@server", DbType.String, "TorberioRemoto")
                ' The "droplogins" argument also removes the login mappings tied to that linked
                ' server, which sp_dropserver otherwise refuses to leave behind.
                db.AddInParameter(cmd, "@droplogins", DbType.String, "droplogins")
                db.ExecuteNonQuery(cmd)
            End If
            cmd.Dispose()

            cmd = db.GetStoredProcCommand("sp_addlinkedserver")
            cmd.CommandTimeout = 100000000
            db.AddInParameter(cmd, "@server", DbType.String, "TorberioRemoto")
            db.AddInParameter(cmd, "@srvproduct", DbType.String, "TORBERIO CENTRAL")
            db.AddInParameter(cmd, "@provider", DbType.String, "MSDASQL")
            ' The linked server goes through the MSDASQL provider, with an ODBC connection string
            ' naming the central server, user and password.
            db.AddInParameter(cmd, "@provstr", DbType.String, "DRIVER={SQL Server};SERVER=" & TelviZo.BusinessEntities.Definiciones.ClaveMostrar(sede_central_be.Server) & ";UID=" & TelviZo.BusinessEntities.Definiciones.ClaveMostrar(sede_central_be.Usuario) & ";PWD=" & TelviZo.BusinessEntities.Definiciones.ClaveMostrar(sede_central_be.PWD) & ";")
            ' The Integer row count is converted to Boolean: zero means False and any other value
            ' means True. The same conversion applies to the value returned from the
            ' synchronisation call.
            If db.ExecuteNonQuery(cmd) Then
                cmd.Dispose()
                cmd = db.GetStoredProcCommand("USP_SINCRONIZA_CLIENTES_SEDE_CENTRAL")
                cmd.CommandTimeout = 100000000
                Return db.ExecuteNonQuery(cmd)
            End If
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates one generic local customer record of type '01', named 'CLIENTES VARIOS', with
    ''' flag_multiple 'S'. Its code is computed from the highest existing code plus one, as in
    ''' Nuevo. It returns that code when one row is inserted, and 0 otherwise.
    ''' </summary>
    Public Shared Function Nuevo_Cliente_Varios() As Integer
        Dim Codigo_Auxiliar As Integer
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim Cadena_SQL As String
        Cadena_SQL = "SELECT TOP 1 codigo_auxiliar FROM m_auxiliares WHERE tipo_auxiliar='" & "01" & "' AND " & _
                     "codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' " & _
                     "ORDER BY codigo_auxiliar DESC"

        Dim cmd As DbCommand = db.GetSqlStringCommand(Cadena_SQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim dr As DbDataReader = db.ExecuteReader(cmd)
            Using dr
                If dr.HasRows Then
                    'Si existe algún auxiliar entonces se le aumentará 1 al código de auxiliar del último registro.
                    While dr.Read
                        Codigo_Auxiliar = dr("codigo_auxiliar") + 1
                    End While
                Else
                    'Si no existe ningun cliente entonces el código de auxiliar será del nuevo auxiliar será 1.
                    Codigo_Auxiliar = 1
                End If
                dr.Close()
            End Using
            cmd.Dispose()
            Cadena_SQL = ""
            ' Only the key, name, identity, state, flag_multiple and creation-stamp columns are
            ' written; every other column keeps its database default.
            Cadena_SQL += "INSERT INTO m_auxiliares (codigo_empresa,tipo_auxiliar,codigo_auxiliar,auxiliar,tipo_identidad,numero_identidad,codigo_estado,flag_multiple,fecha_creacion,usuario_creacion,maquina_creacion) " & _
                            "VALUES ('" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "','01','" & Codigo_Auxiliar & "','CLIENTES VARIOS','02',''," & _
                            "'01','S','" & MiFecha(DateAndTime.Now) & "','" & ConfigurationManager.AppSettings.Item("usuario_id") & "','" & TelviZo.BusinessEntities.Definiciones.Maquina() & "') "

            cmd = db.GetSqlStringCommand(Cadena_SQL)
            cmd.CommandTimeout = 100000000
            If db.ExecuteNonQuery(cmd) = 1 Then
                Return Codigo_Auxiliar
            Else
                Return 0
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

End Class
