' Supports a person entity's data access in four ways: reading a person-to-schedule link, clearing
' a worker's entry/exit record, resolving a country/department/province/district code chain, and
' registering social-network person records with their campaigns and promotions. Each method
' builds its own SqlDatabase from the shared connection string. The write methods open a
' connection, begin a transaction, and commit or roll back that transaction themselves.
' ProcesoPersonasRs relies on other Persona_DAO and Auditoria_DAO methods and collects its inserts
' into one SQL batch that runs at the end. Errors are rethrown as a new Exception that keeps only
' the message.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities.Persona_BE
Imports System.Data.OleDb
Imports Utilitarios

Partial Public Class Persona_DAO
#Region "FUNCIONES"


  ''' <summary>
  ''' Fills one personas_horarios from the rows matching both keys. If several rows match, the last
  ''' row read wins. With no match, the object is returned with its default values.
  ''' </summary>
  Public Shared Function traerPersonas_Horarios(ByVal idpersona As Integer, ByVal codigoHorario As Integer) As personas_horarios
    Dim Instruccion As String = " select IDPERSONA, CODIGO_HORARIO, IDAUDITORIA " & _
                              " from M_PERSONAS_HORARIOS  WITH (NOLOCK) " & _
                              " where IDPERSONA = " & idpersona & " and  CODIGO_HORARIO =  " & codigoHorario
    Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion())
    Dim cmd As DbCommand = db.GetSqlStringCommand(Instruccion)
    Dim PERSONA As New personas_horarios

    Try
      cmd.CommandTimeout = 100000000
      Using dr As DbDataReader = db.ExecuteReader(cmd)
        If dr.HasRows Then
          While dr.Read()


            ' IIf evaluates both branches. A NULL column yields the string "0", which is converted
            ' to the property's type on assignment.
            PERSONA.IdPersona = IIf(IsDBNull(dr.Item("IDPERSONA")), "0", dr.Item("IDPERSONA"))
            PERSONA.Codigo_Horario = IIf(IsDBNull(dr.Item("CODIGO_HORARIO")), "0", dr.Item("CODIGO_HORARIO"))

            PERSONA.IdAuditoria = IIf(IsDBNull(dr.Item("IDAUDITORIA")), "0", dr.Item("IDAUDITORIA"))


          End While

          Return PERSONA
        End If
      End Using
      ' Reached only when the reader has no rows.
      Return PERSONA
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Does not delete the row. It blanks the entry/exit record with this ID by setting branch 0,
  ''' flag 'N' and a NULL person, and records the user. Returns True and commits only when at least
  ''' one row changed; zero rows roll back and return False.
  ''' </summary>
  Public Shared Function Eliminar_Horario_Trabajador(ByVal ID As Int32, ByVal CODIGO_USUARIO As String) As Boolean
    Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion())
    Dim Instruccion As String
    Dim cnt As DbConnection

    Try
      cnt = db.CreateConnection
      Using cnt
        cnt.Open()
        Dim ts As DbTransaction = cnt.BeginTransaction
        Try
          Instruccion = "update INGRESO_SALIDA_TRABAJADOR " & _
                        "SET IDSUCURSAL = 0, " & _
                        "USUARIO_CREACION = @USUARIO_CREACION, " & _
                        "ENTRADA_SALIDA = 'N', " & _
                        "IDPERSONA = NULL " & _
                        "where ID = " & ID
          Dim cmd As DbCommand = db.GetSqlStringCommand(Instruccion)
          cmd.CommandTimeout = 100000000
          ' A Nothing user is sent as an empty string.
          db.AddInParameter(cmd, "@USUARIO_CREACION", DbType.String, If(CODIGO_USUARIO, ""))
          ' Passing ts enlists the update in the transaction opened above, so Commit or Rollback
          ' decides whether it stays.
          Dim rowsAffected As Integer = db.ExecuteNonQuery(cmd, ts)
          Dim result As Boolean = rowsAffected >= 1

          If result Then
            ts.Commit()
          Else
            ts.Rollback()
          End If

          Return result
        Catch ex As Exception
          ts.Rollback()
          Throw New Exception(ex.Message)
        End Try
      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Each level narrows the next. The country is matched by name (type 0). The department is
  ''' matched within that country (type 1). A province (type 2) must share the department real
  ''' code's first 2 characters, and a district (type 3) the province's first 4. For example, a
  ''' province real code starting "1501" accepts only districts whose real code starts "1501". If a
  ''' level finds nothing, its variable stays NULL and the final table is empty.
  ''' </summary>
  Public Shared Function GetUbigeo(ByVal pais As String, ByVal departamento As String, ByVal provincia As String, ByVal distrito As String) As DataTable
    Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion())
    Dim cmd As DbCommand
    Dim sql As String
    sql = "DECLARE @ubiPais varchar(8)  " &
          "DECLARE @ubiDpto varchar(8) " &
          "DECLARE @ubiProv varchar(8) " &
          "DECLARE @ubiDist varchar(8) " &
          "DECLARE @ubiRealPais varchar(8) " &
          "DECLARE @ubiRealDpto varchar(8) " &
          "DECLARE @ubiRealProv varchar(8) " &
          "SELECT @ubiPais = codigo_ubigeo,@ubiRealPais = codigo_ubigeo_real FROM m_ubicacion_geografica with (nolock) " &
          "WHERE NOT codigo_ubigeo IS NULL AND tipo_ubigeo=0  " &
          " AND ubicacion_geografica = @pais" &
          " SELECT @ubiDpto = codigo_ubigeo,@ubiRealDpto = codigo_ubigeo_real FROM m_ubicacion_geografica with (nolock) " &
          "WHERE NOT codigo_ubigeo IS NULL AND codigo_pais=@ubiPais and tipo_ubigeo=1 " &
          " AND ubicacion_geografica = @departamento" &
          " SELECT @ubiProv = codigo_ubigeo,@ubiRealProv = codigo_ubigeo_real FROM m_ubicacion_geografica with (nolock) " &
          "WHERE NOT codigo_ubigeo IS NULL AND codigo_pais=@ubiPais and tipo_ubigeo=2 and left(codigo_ubigeo_real,2)= left(@ubiRealDpto,2)" &
          " AND ubicacion_geografica = @provincia" &
          " SELECT @ubiPais AS ubiPais,@ubiRealPais AS ubiRealPais,@ubiDpto AS ubiDpto ,@ubiRealDpto AS ubiRealDpto ,@ubiProv AS ubiProv,@ubiRealProv AS ubiRealProv, codigo_ubigeo as ubiDistrito,codigo_ubigeo_real ubiRealDistrito FROM m_ubicacion_geografica with (nolock) " &
          "WHERE NOT codigo_ubigeo IS NULL AND codigo_pais=@ubiPais and tipo_ubigeo=3 and left(codigo_ubigeo_real,4)=left(@ubiRealProv,4)" &
          " AND ubicacion_geografica = @distrito "


    cmd = db.GetSqlStringCommand(sql)
    db.AddInParameter(cmd, "@pais", DbType.String, If(pais, ""))
    db.AddInParameter(cmd, "@departamento", DbType.String, If(departamento, ""))
    db.AddInParameter(cmd, "@provincia", DbType.String, If(provincia, ""))
    db.AddInParameter(cmd, "@distrito", DbType.String, If(distrito, ""))
    Try

      Dim _Resultado As DataSet
      cmd.CommandTimeout = 100000000
      _Resultado = db.ExecuteDataSet(cmd)
      ' The earlier SELECTs only assign variables and return no rows, so the first table is the
      ' district result.
      Return _Resultado.Tables(0)

    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function

#End Region


#Region "INSERTAR"
  ''' <summary>
  ''' For each record it skips repeated identity numbers, finds or creates the person, and checks
  ''' whether a person/lead row already exists. If not, it queues promotion and M_PERSONAS_RS
  ''' inserts. The whole batch runs once inside the transaction. Returns the last processed person
  ''' id on commit, or 0.
  ''' </summary>
  Public Shared Function ProcesoPersonasRs(BE As BusinessEntities.Persona_BE, Tipo_Persona As Integer, Cadena As String) As Integer

    Dim dt As DataTable
    Dim datos, flag_alta, Documento, sqlcampania, Sql, datos2 As String
    Dim cantidad, idcampania As Integer
    Dim abreviadoMarca As String
    Dim Result As Integer = 0
    Dim icorrelativo As Integer

    Dim db As Database = New SqlDatabase(BusinessEntities.General.Conexion())
    Dim cmd As DbCommand
    Dim BERs As New RsBE
    Dim Idpersona As String
    Dim json As String
    Dim Util As New Serializar
    Dim ARS As Boolean = False
    Dim i As Integer = 0
    Try
      ' Holds the trimmed identity numbers seen so far, one slot per record; i is the next free
      ' slot.
      Dim datos1(0 To BE.PersonasRs.Count - 1) As String
      Dim cnt As IDbConnection
      cnt = db.CreateConnection
      Using cnt

        cnt.Open()
        Dim ts As IDbTransaction = cnt.BeginTransaction
        Try

          ' An audit id is created only when the entity has none. If it is still not positive,
          ' nothing is queued and Result stays 0.
          If BE.IdAuditoria = 0 Then
            BE.IdAuditoria = Auditoria_DAO.Nuevo("M_PERSONAS_RS", ts)
          End If
          If BE.IdAuditoria > 0 Then

            If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "REGISTRO PERSONA RS", ts) Then


              For Each BERs In BE.PersonasRs

                If Not IsNothing(datos1) Then
                  ' Unfilled slots are Nothing and never match. Exit For keeps ARS True once a
                  ' match is found.
                  For Each Registro In datos1

                    If Registro = Trim(BERs.Numero_Identidad) Then

                      ARS = True
                      Exit For

                    Else

                      ARS = False
                    End If

                  Next

                End If

                ' Stored before i advances in both branches, so duplicates also take a slot. For
                ' example, the numbers A, B, A fill A, B, A, and the third record is skipped.
                datos1(i) = Trim(BERs.Numero_Identidad)


                If ARS = True Then

                  i = i + 1

                Else

                  json = Util.ConvertToJson(BERs)
                  ' Identity numbers of 15 or more characters are cut to their first 15 for both
                  ' the lookup and Documento.
                  If (Trim(BERs.Numero_Identidad).Length >= 15) Then


                    Idpersona = Obtener_IdPersona(0, "", "", Trim(BERs.Numero_Identidad).Substring(0, 15))
                    Documento = Trim(BERs.Numero_Identidad).Substring(0, 15)
                  Else

                    Idpersona = Obtener_IdPersona(0, "", "", Trim(BERs.Numero_Identidad))
                    Documento = Trim(BERs.Numero_Identidad)
                  End If


                  ' An existing person has contact data updated under ts and is marked 'N'.
                  ' Otherwise Nuevo inserts the person under ts and the record is marked 'S'.
                  If Idpersona > 0 Then

                    BERs.IdPersona = Idpersona
                    ActualizaPersonaContactoRS(BERs, ts)
                    flag_alta = "N"
                  Else

                    Idpersona = Nuevo(BERs, ts)

                    flag_alta = "S"
                  End If
                  '/******CAMPAÑA */


                  datos2 = "SELECT COUNT(*) FROM M_PERSONAS_RS_CAMPANIA WITH (NOLOCK) WHERE IDORDER = @IDORDER "
                  cmd = db.GetSqlStringCommand(datos2)
                  cmd.CommandTimeout = 100000000
                  db.AddInParameter(cmd, "@IDORDER", DbType.String, If(BERs.IdLead, ""))

                  ' These count queries are not given ts, so the library runs them on a separate
                  ' connection outside the transaction.
                  cantidad = CInt(db.ExecuteScalar(cmd))

                  'Cantidad_Persona
                  datos = "SELECT count(idpersona) FROM m_personas_rs with (nolock)" & _
                          "WHERE idpersona= " & BERs.IdPersona & "AND IDLEAD LIKE '%' + @IDLEAD + '%'"
                  cmd = db.GetSqlStringCommand(datos)
                  cmd.CommandTimeout = 100000000
                  db.AddInParameter(cmd, "@IDLEAD", DbType.String, If(BERs.IdLead, ""))

                  ' Continues only when no M_PERSONAS_RS row links BERs.IdPersona with a lead
                  ' containing this IdLead.
                  If db.ExecuteScalar(cmd) = 0 Then



                    sqlcampania = ""

                    sqlcampania = "SELECT isnull(max(SECUENCIA),0)+1 as persona from PROMOCION_MOTOR_DNI "
                    cmd = db.GetSqlStringCommand(sqlcampania)
                    cmd.CommandTimeout = 100000000

                    ' Read from the table once per call, then incremented in memory, because
                    ' queued inserts have not run yet. For example, a stored max of 7 gives 8,
                    ' then 9 for the next record.
                    If icorrelativo = 0 Then

                      icorrelativo = CInt(db.ExecuteScalar(cmd))
                    Else

                      icorrelativo = icorrelativo + 1

                    End If

                    ' Single quotes in IdLead are doubled before the filter is built.
                    dt = ListarRsCampania(" IDORDER = '" & Replace(BERs.IdLead, "'", "''") & "' ")

                    For Each row As DataRow In dt.Rows
                      ' Only harvest-flagged rows queue a promotion, valid from now until
                      ' DIAS_VIGENCIA days later. idcampania and abreviadoMarca keep the last
                      ' row's values.
                      If row("FLAG_COSECHA") = "S" Then
                        Sql += "" + "INSERT INTO PROMOCION_MOTOR_DNI (IDMOTOR,SECUENCIA ,NUMERO_IDENTIDAD ,IDPERSONA ,DESCUENTO ,FECHA_INICIO ,FECHA_FIN )" & "VALUES (" & row("IDMOTOR") & "," & icorrelativo & ",'" & Replace(Documento, "'", "''") & "' " & ",'" & Idpersona & "'" & "," & row("DESCUENTO") & "" & ",GETDATE()" & ",DATEADD(DAY," & row("DIAS_VIGENCIA") & ",GETDATE())" & "); "
                      End If

                      idcampania = row("IDCAMPANIA")
                      abreviadoMarca = row("ABREVIADO_MARCA")

                    Next

                    If cantidad <> 0 Then
                      ' REFERENCIA is the brand abbreviation followed by the current month and
                      ' year (MMyyyy), or NULL when the abbreviation is empty. Campaign 0 is
                      ' stored as NULL.
                      Sql += "INSERT INTO M_PERSONAS_RS (IDPERSONA,FECHA_CREACION,FECHA_ACTUALIZACION,FLAG_ALTA,REFERENCIA,IDCAMPANIA,JSON,IDLEAD ) VALUES (" & Idpersona & ",GETDATE() " & ",NULL " & ",'" & flag_alta & "'" & "," & IIf(abreviadoMarca = "", "NULL", "'" & Replace(abreviadoMarca, "'", "''") & "' +  FORMAT(GETDATE(),'MMyyyy')") & "" & "," & IIf(idcampania = "0", "NULL", "" & idcampania & "") & ",'" & Replace(json, "'", "''") & "'" & ",'" & Replace(BERs.IdLead, "'", "''") & "'" & "); "

                    Else
                      ' A lead with no campaign rows ends the whole call with 0 before the batch
                      ' runs, discarding everything queued.
                      Return 0
                    End If
                  End If
                  i = i + 1
                End If

              Next


              ' Sql starts as Nothing, so commit happens only if at least one insert was queued.
              ' Otherwise everything done under ts is rolled back.
              If Sql <> Nothing Then

                cmd = db.GetSqlStringCommand(Sql)
                cmd.CommandTimeout = 100000000
                db.ExecuteNonQuery(cmd, ts)
                ts.Commit()
                Result = Idpersona
              Else
                ts.Rollback()
                Result = 0
              End If


            Else
              ts.Rollback()
              Result = 0
            End If

          End If

        Catch ex As Exception
          ' Rolls back the audit rows, the new persons and the batch together before rethrowing.
          ts.Rollback()
          Throw New Exception(ex.Message)
        End Try
      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return Result

  End Function


#End Region

End Class
