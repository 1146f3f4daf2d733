' Reads and writes production orders: a header row in CABECERA_PRODUCCION keyed by IDOT, with
' product rows in produccion_productos, phase moves in PRODUCCION_FASES_MOVIMIENTO and service
' costs in produccion_costos. The audited write methods (nuevo, actualizar, Actualizar_Fase,
' Anula, actualizarConsumo) share one shape: open a connection, begin a transaction, obtain or
' create an audit id through Auditoria_DAO, record an audit movement, then run their statements in
' that same DbTransaction and commit only when the row counts they check come out as expected.
' eliminar uses the same transaction shape without the audit steps. The read methods each run one
' parameterised query or stored procedure and return a DataTable or a filled Produccion_BE. The
' class holds no state, so every method builds its own SqlDatabase from General.Conexion.
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

''' <summary>
''' Has no fields, so an instance carries nothing from one call to the next; the Shared report
''' methods at the end need no instance at all.
''' </summary>
Public Class Produccion_DAO

    ''' <summary>
    ''' Turns any entity value into the text sent as a DbType.String parameter: Nothing becomes an
    ''' empty string and anything else goes through CStr, so numbers and dates are sent as their
    ''' CStr text under the current culture and SQL Server converts that text to the column's type.
    ''' </summary>
    Private Shared Function Valor(ByVal dato As Object) As String
        If dato Is Nothing Then Return ""
        Return CStr(dato)
    End Function

    ''' <summary>
    ''' Inserts a new production header and its product rows in one transaction and returns the new
    ''' IDOT, or 0 when any checked step does not succeed; errors roll back and reach the caller as
    ''' a new Exception that carries only the original message.
    ''' </summary>
    Public Function nuevo(ByVal BE As Produccion_BE) As Integer
        ' Each call creates its own SqlDatabase; CreateConnection below then gives a connection
        ' used only by this method's transaction.
        Dim db As New SqlDatabase(General.Conexion)
        Dim id As Integer
        Dim codigo As Integer
        Dim cmd As DbCommand
        Dim sql As String = ""
        ' The loops below reuse this variable as their For Each control variable, so each item of
        ' BE.DETALLES is assigned to a variable of the inferred type Produccion_BE.DetalleBE.
        Dim detalleBE = New Produccion_BE.DetalleBE
        Try
            Using cnx As DbConnection = db.CreateConnection
                cnx.Open()
                ' Every statement below is given dbt, so the audit rows, the header and the
                ' products are committed or rolled back together; a path that neither commits nor
                ' rolls back leaves the transaction open until the Using block disposes the
                ' connection, which discards its work.
                Dim dbt As DbTransaction = cnx.BeginTransaction
                Dim rpta As Boolean
                Try
                    ' The incoming audit id is cleared, so the following test always holds and
                    ' each new order gets a freshly created audit record from Auditoria_DAO.Nuevo,
                    ' whatever BE carried.
                    BE.IDAUDITORIA = 0
                    If BE.IDAUDITORIA = 0 Then

                        BE.IDAUDITORIA = Auditoria_DAO.Nuevo("CABECERA_PRODUCCION", dbt)


                    End If

                    ' A non-positive audit id or a failed movement skips all inserts; id is still
                    ' 0, so the method returns 0 and the transaction is discarded with the
                    ' connection.
                    If BE.IDAUDITORIA > 0 Then
                        ' This method records movement code 1; actualizar, Actualizar_Fase and
                        ' actualizarConsumo pass 2, and Anula passes 5.
                        rpta = Auditoria_DAO.Nuevo_Movimientos(BE.IDAUDITORIA, 1, "", dbt)

                        If rpta Then
                            ' Next order number is the highest codigo_produccion plus one, or 1 on
                            ' an empty table because ISNULL turns the NULL maximum into 0; with 41
                            ' as the current maximum the new code is 42. UPDLOCK with HOLDLOCK
                            ' keeps the read range locked until this transaction ends, so a
                            ' concurrent nuevo waits here instead of reading the same maximum.
                            sql = "SELECT isnull(max(codigo_produccion),0)+1 FROM CABECERA_PRODUCCION WITH (UPDLOCK, HOLDLOCK) "
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            codigo = db.ExecuteScalar(cmd, dbt)
                            cmd.Dispose()

                            ' Some values are written straight into the text (codigo, the company
                            ' code, the two dates, IDEMPRESA, IDAUDITORIA), the rest are
                            ' parameters. CODIGO_EMPRESA is the idempresa app setting behind a
                            ' leading '0', so a setting of 1 gives '01' and a missing setting
                            ' gives '0'; IDEMPRESA gets the setting as it stands. FECHA_INICIO and
                            ' FECHA_CIERRE keep the first eight characters of
                            ' Definiciones.MiFecha. Fecha_Inicio_Fase, FECHA_TERMINO_PROYECTADO
                            ' and FECHA_CIERRE_USER are written as NULL when they compare equal to
                            ' '#12:00:00 AM#', otherwise as their parameter.
                            sql = "insert into CABECERA_PRODUCCION (CODIGO_PRODUCCION,CODIGO_EMPRESA," &
                                "TIPO_AUXILIAR,CODIGO_AUXILIAR," &
                                "FECHA_INICIO,FECHA_CIERRE," &
                                "COSTO_DIRECTO,COSTO_INDIRECTO," &
                                "PRODUCCION,GLOSA," &
                                "CODIGO_ESTADO,idfase," &
                                "Fecha_Inicio_Fase," &
                                "NUMERO_LOTES,TIPO_CAMBIO,IMPRESION,GASTOS_MENSUALES_MN,GASTOS_MENSUALES_ME,COSTO_DIRECTO_ME,COSTO_INDIRECTO_ME," &
                            "FECHA_TERMINO_PROYECTADO,OBS,COSTO_DIRECTO_MN,COSTO_INDIRECTO_MN,CODIGO_MARCA,CODIGO_PLANTA,ANIO,ORDEN,CODIGO_TIPO_PRODUCCION," &
                            "USUARIO_CIERRE,MAQUINA_CIERRE,FECHA_CIERRE_USER,USUARIO_EXTORNO,MAQUINA_EXTORNO,FECHA_EXTORNO,FLAG_GASTOFABRIL,IDPERSONA,IDEMPRESA,IDAUDITORIA) " &
                                "values(" &
                                " '" & codigo & "', " &
                                " '0" & ConfigurationManager.AppSettings("idempresa") & "', " &
                                " @tipo_auxiliar, " &
                                " @codigo_auxiliar, " &
                                " '" & Left(Definiciones.MiFecha(BE.FECHA_INICIO), 8) & "', " &
                                " '" & Left(Definiciones.MiFecha(BE.FECHA_CIERRE), 8) & "', " &
                                " @costo_directo, " &
                                " @costo_indirecto, " &
                                " @produccion, " &
                                " @glosa, " &
                                " @codigo_estado,@idfase, " & IIf(BE.Fecha_Inicio_Fase = "#12:00:00 AM#", "NULL", "@fecha_inicio_fase") & ", @numero_lotes, @tipo_cambio, @impresion, @gastos_mensuales_mn, @gastos_mensuales_me, @costo_directo_me, @costo_indirecto_me, " & IIf(BE.FECHA_TERMINO_PROYECTADO = "#12:00:00 AM#", "NULL", "@fecha_termino_proyectado") & ", @obs, @costo_directo_mn, @costo_indirecto_mn, @codigo_marca, @codigo_planta, @anio, @orden, @codigo_tipo_produccion, @usuario_cierre, @maquina_cierre, " & IIf(BE.FECHA_CIERRE_USER = "#12:00:00 AM#", "NULL", "@fecha_cierre_user") & ", @usuario_extorno, @maquina_extorno, @fecha_extorno, @flag_gastofabril, @idpersona, '" & ConfigurationManager.AppSettings("idempresa") & "', '" & BE.IDAUDITORIA & "');"
                            ' Every parameter is added as DbType.String whatever its column type,
                            ' so SQL Server converts the text on insert; string fields go through
                            ' If(x, "") and the others through Valor, so a Nothing field is sent
                            ' as an empty string, not as NULL.
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            db.AddInParameter(cmd, "@tipo_auxiliar", DbType.String, If(BE.TIPO_AUXILIAR, ""))
                            db.AddInParameter(cmd, "@glosa", DbType.String, If(BE.GLOSA, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.CODIGO_ESTADO, ""))
                            db.AddInParameter(cmd, "@impresion", DbType.String, If(BE.IMPRESION, ""))
                            db.AddInParameter(cmd, "@obs", DbType.String, If(BE.OBS, ""))
                            db.AddInParameter(cmd, "@usuario_cierre", DbType.String, If(BE.USUARIO_CIERRE, ""))
                            db.AddInParameter(cmd, "@maquina_cierre", DbType.String, If(BE.MAQUINA_CIERRE, ""))
                            db.AddInParameter(cmd, "@fecha_cierre_user", DbType.String, If(BE.FECHA_CIERRE_USER, ""))
                            db.AddInParameter(cmd, "@usuario_extorno", DbType.String, If(BE.USUARIO_EXTORNO, ""))
                            db.AddInParameter(cmd, "@maquina_extorno", DbType.String, If(BE.MAQUINA_EXTORNO, ""))
                            db.AddInParameter(cmd, "@fecha_extorno", DbType.String, If(BE.FECHA_EXTORNO, ""))
                            db.AddInParameter(cmd, "@flag_gastofabril", DbType.String, If(BE.FLAG_GASTOFABRIL, ""))
                            db.AddInParameter(cmd, "@codigo_auxiliar", DbType.String, Valor(BE.CODIGO_AUXILIAR))
                            db.AddInParameter(cmd, "@costo_directo", DbType.String, Valor(BE.COSTO_DIRECTO))
                            db.AddInParameter(cmd, "@costo_indirecto", DbType.String, Valor(BE.COSTO_INDIRECTO))
                            db.AddInParameter(cmd, "@produccion", DbType.String, Valor(BE.PRODUCCION))
                            db.AddInParameter(cmd, "@idfase", DbType.String, Valor(BE.IdFase))
                            ' Added even when the text above writes NULL instead of
                            ' @fecha_inicio_fase; SQL Server accepts a declared parameter that the
                            ' statement never references, and the same holds for the other two
                            ' date parameters.
                            db.AddInParameter(cmd, "@fecha_inicio_fase", DbType.String, Valor(BE.Fecha_Inicio_Fase))
                            db.AddInParameter(cmd, "@numero_lotes", DbType.String, Valor(BE.NUMERO_LOTES))
                            db.AddInParameter(cmd, "@tipo_cambio", DbType.String, Valor(BE.TIPO_CAMBIO))
                            db.AddInParameter(cmd, "@gastos_mensuales_mn", DbType.String, Valor(BE.GASTOS_MENSUALES_MN))
                            db.AddInParameter(cmd, "@gastos_mensuales_me", DbType.String, Valor(BE.GASTOS_MENSUALES_ME))
                            db.AddInParameter(cmd, "@costo_directo_me", DbType.String, Valor(BE.COSTO_DIRECTO_ME))
                            db.AddInParameter(cmd, "@costo_indirecto_me", DbType.String, Valor(BE.COSTO_INDIRECTO_ME))
                            db.AddInParameter(cmd, "@fecha_termino_proyectado", DbType.String, Valor(BE.FECHA_TERMINO_PROYECTADO))
                            db.AddInParameter(cmd, "@costo_directo_mn", DbType.String, Valor(BE.COSTO_DIRECTO_MN))
                            db.AddInParameter(cmd, "@costo_indirecto_mn", DbType.String, Valor(BE.COSTO_INDIRECTO_MN))
                            db.AddInParameter(cmd, "@codigo_marca", DbType.String, Valor(BE.CODIGO_MARCA))
                            db.AddInParameter(cmd, "@codigo_planta", DbType.String, Valor(BE.CODIGO_PLANTA))
                            db.AddInParameter(cmd, "@anio", DbType.String, Valor(BE.ANIO))
                            db.AddInParameter(cmd, "@orden", DbType.String, Valor(BE.ORDEN))
                            db.AddInParameter(cmd, "@codigo_tipo_produccion", DbType.String, Valor(BE.CODIGO_TIPO_PRODUCCION))
                            db.AddInParameter(cmd, "@idpersona", DbType.String, Valor(BE.IDPERSONA))
                            ' The header counts as inserted only when exactly one row is reported;
                            ' any other count goes to the rollback below with id still 0.
                            rpta = db.ExecuteNonQuery(cmd, dbt) = 1
                            If rpta Then
                                cmd.Dispose()

                                sql = ""
                                ' @@IDENTITY returns the identity value this session last generated,
                                ' that of this insert. The value read here becomes the idot of every product
                                ' row below and is also the method's return value.
                                sql = "SELECT @@IDENTITY"
                                cmd = db.GetSqlStringCommand(sql)
                                cmd.CommandTimeout = 100000000
                                id = db.ExecuteScalar(cmd, dbt)

                                sql = ""

                                ' cont numbers the product inserts from 1 so each statement has
                                ' its own parameter names: two details give @codigo_producto1,
                                ' @produccion1, @codigo_producto2 and @produccion2, all in one
                                ' batch that shares the header's id and codigo.
                                Dim cont = 0

                                For Each detalleBE In BE.DETALLES
                                    cont += 1

                                    ' codigo_empresa is built the same way as in the header, so
                                    ' header and products carry the same company code.
                                    sql &= "insert into produccion_productos (idot,codigo_produccion,codigo_empresa,codigo_producto,produccion) values('" & id & "','" & codigo & "','0" & ConfigurationManager.AppSettings("idempresa") & "' ,@codigo_producto" & cont & ",@produccion" & cont & ");"

                                Next


                                cmd = db.GetSqlStringCommand(sql)
                                cmd.CommandTimeout = 100000000

                                ' This second pass must visit BE.DETALLES in the same order and
                                ' count the same way as the first, because item n binds the values
                                ' for the names that statement n refers to.
                                Dim item = 0
                                For Each detalleBE In BE.DETALLES
                                    item += 1
                                    db.AddInParameter(cmd, "@codigo_producto" & item, DbType.String, Valor(detalleBE.CODIGO_PRODUCTO))
                                    db.AddInParameter(cmd, "@produccion" & item, DbType.String, Valor(detalleBE.PRODUCCION))
                                Next

                                ' ExecuteNonQuery returns the rows affected by the whole batch,
                                ' one per insert, so this check needs at least one row per detail;
                                ' with three details it needs 3 or more. Otherwise id is reset to
                                ' 0, so the caller gets 0 and nothing is kept. An order without
                                ' details runs no batch and keeps its header.
                                If cont = 0 OrElse db.ExecuteNonQuery(cmd, dbt) >= cont Then
                                    dbt.Commit()
                                Else
                                    id = 0
                                    dbt.Rollback()
                                End If

                            Else
                                ' Reached when the header insert did not report exactly one row;
                                ' the audit rows written earlier are undone too.
                                dbt.Rollback()
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' Undoes everything written so far, then rethrows as a plain Exception built
                    ' from the message alone, so the original exception type and stack trace do
                    ' not reach the caller.
                    dbt.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            ' Also covers failures while creating or opening the connection, and rewraps what the
            ' inner handler threw, again keeping only the message text.
            Throw New Exception(ex.Message)
        End Try
        ' 0 means nothing was kept; any other value is the IDOT read after the header insert.
        Return id 'Id de la produccion

    End Function

    ''' <summary>
    ''' Overwrites every listed column of the header whose IDOT equals BE.IDOT with the values in
    ''' BE, including codigo_produccion, the creation fields and IDOT itself, under a new audit
    ''' movement; product rows are not touched. Returns True only when exactly one row was updated.
    ''' </summary>
    Public Function actualizar(ByVal BE As Produccion_BE) As Boolean
        Dim sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)

        Dim cmd As DbCommand
        Try

            Using cnx As DbConnection = db.CreateConnection
                cnx.Open()
                Dim dbt As DbTransaction = cnx.BeginTransaction
                Dim rpta As Boolean
                Try
                    ' Inicializar Auditoria
                    If BE.IDAUDITORIA = 0 Then

                        ' An order that arrives without an audit id gets one here, and the new id
                        ' is written back into BE as well as into the row.
                        BE.IDAUDITORIA = Auditoria_DAO.Nuevo("CABECERA_PRODUCCION", dbt)


                    End If

                    ' If no audit id is obtained or the movement fails, no branch returns, so the
                    ' function runs to its end and yields False, the Boolean default, while the
                    ' uncommitted transaction is discarded with the connection.
                    If BE.IDAUDITORIA > 0 Then
                        rpta = Auditoria_DAO.Nuevo_Movimientos(BE.IDAUDITORIA, 2, "", dbt)
                        If rpta Then

                            ' Only IDAUDITORIA is written into the text; the rest come from
                            ' parameters. Because the SET list covers every column, a field left
                            ' Nothing in BE replaces the stored value with an empty string, so the
                            ' entity passed in must carry every value that is to be kept.
                            sql = "UPDATE CABECERA_PRODUCCION " & _
                                         "SET CODIGO_PRODUCCION=@codigo_produccion," & _
                                         "CODIGO_EMPRESA=@codigo_empresa," & _
                                         "TIPO_AUXILIAR=@tipo_auxiliar," & _
                                         "CODIGO_AUXILIAR=@codigo_auxiliar," & _
                                         "FECHA_INICIO=@fecha_inicio," & _
                                         "FECHA_CIERRE=@fecha_cierre," & _
                                         "COSTO_DIRECTO=@costo_directo," & _
                                         "COSTO_INDIRECTO=@costo_indirecto," & _
                                         "PRODUCCION=@produccion," & _
                                         "GLOSA=@glosa," & _
                                         "USUARIO_CREACION=@usuario_creacion," & _
                                         "MAQUINA_CREACION=@maquina_creacion," & _
                                         "CODIGO_ESTADO=@codigo_estado," & _
                                         "FECHA_CREACION=@fecha_creacion," & _
                                         "USUARIO_ACTUALIZA=@usuario_actualiza," & _
                                         "MAQUINA_ACTUALIZA=@maquina_actualiza," & _
                                         "FECHA_ACTUALIZA=@fecha_actualiza," & _
                                         "idfase=@idfase," & _
                                         "Fecha_Inicio_Fase=@fecha_inicio_fase," & _
                                         "NUMERO_LOTES=@numero_lotes," & _
                                         "TIPO_CAMBIO=@tipo_cambio," & _
                                         "IMPRESION=@impresion," & _
                                         "GASTOS_MENSUALES_MN=@gastos_mensuales_mn," & _
                                         "GASTOS_MENSUALES_ME=@gastos_mensuales_me," & _
                                         "COSTO_DIRECTO_ME=@costo_directo_me," & _
                                         "COSTO_INDIRECTO_ME=@costo_indirecto_me," & _
                                         "FECHA_TERMINO_PROYECTADO=@fecha_termino_proyectado," & _
                                         "OBS=@obs," & _
                                         "COSTO_DIRECTO_MN=@costo_directo_mn," & _
                                         "COSTO_INDIRECTO_MN=@costo_indirecto_mn," & _
                                         "CODIGO_MARCA=@codigo_marca," & _
                                         "CODIGO_PLANTA=@codigo_planta," & _
                                         "ANIO=@anio," & _
                                         "ORDEN=@orden," & _
                                         "CODIGO_TIPO_PRODUCCION=@codigo_tipo_produccion," & _
                                         "USUARIO_CIERRE=@usuario_cierre," & _
                                         "MAQUINA_CIERRE=@maquina_cierre," & _
                                         "FECHA_CIERRE_USER=@fecha_cierre_user," & _
                                         "USUARIO_EXTORNO=@usuario_extorno," & _
                                         "MAQUINA_EXTORNO=@maquina_extorno," & _
                                         "FECHA_EXTORNO=@fecha_extorno," & _
                                         "FLAG_GASTOFABRIL=@flag_gastofabril," & _
                                         "IDPERSONA=@idpersona," & _
                                         "IDOT=@idot," & _
                                         "IDEMPRESA=@idempresa," & _
                                         "IDAUDITORIA='" & BE.IDAUDITORIA & "' " & _
                                         "WHERE IDOT=@idot"

                            ' @idot appears both in SET and in WHERE with one value, so IDOT is
                            ' rewritten with the same number it is matched on.
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            ' Here CODIGO_EMPRESA and IDEMPRESA come from BE, not from the
                            ' idempresa app setting that nuevo uses.
                            db.AddInParameter(cmd, "@codigo_empresa", DbType.String, If(BE.CODIGO_EMPRESA, ""))
                            db.AddInParameter(cmd, "@tipo_auxiliar", DbType.String, If(BE.TIPO_AUXILIAR, ""))
                            db.AddInParameter(cmd, "@glosa", DbType.String, If(BE.GLOSA, ""))
                            db.AddInParameter(cmd, "@usuario_creacion", DbType.String, If(BE.USUARIO_CREACION, ""))
                            db.AddInParameter(cmd, "@maquina_creacion", DbType.String, If(BE.MAQUINA_CREACION, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.CODIGO_ESTADO, ""))
                            db.AddInParameter(cmd, "@fecha_creacion", DbType.String, If(BE.FECHA_CREACION, ""))
                            db.AddInParameter(cmd, "@usuario_actualiza", DbType.String, If(BE.USUARIO_ACTUALIZA, ""))
                            db.AddInParameter(cmd, "@maquina_actualiza", DbType.String, If(BE.MAQUINA_ACTUALIZA, ""))
                            db.AddInParameter(cmd, "@fecha_actualiza", DbType.String, If(BE.FECHA_ACTUALIZA, ""))
                            db.AddInParameter(cmd, "@impresion", DbType.String, If(BE.IMPRESION, ""))
                            db.AddInParameter(cmd, "@obs", DbType.String, If(BE.OBS, ""))
                            db.AddInParameter(cmd, "@usuario_cierre", DbType.String, If(BE.USUARIO_CIERRE, ""))
                            db.AddInParameter(cmd, "@maquina_cierre", DbType.String, If(BE.MAQUINA_CIERRE, ""))
                            db.AddInParameter(cmd, "@fecha_cierre_user", DbType.String, If(BE.FECHA_CIERRE_USER, ""))
                            db.AddInParameter(cmd, "@usuario_extorno", DbType.String, If(BE.USUARIO_EXTORNO, ""))
                            db.AddInParameter(cmd, "@maquina_extorno", DbType.String, If(BE.MAQUINA_EXTORNO, ""))
                            db.AddInParameter(cmd, "@fecha_extorno", DbType.String, If(BE.FECHA_EXTORNO, ""))
                            db.AddInParameter(cmd, "@flag_gastofabril", DbType.String, If(BE.FLAG_GASTOFABRIL, ""))
                            db.AddInParameter(cmd, "@codigo_produccion", DbType.String, Valor(BE.CODIGO_PRODUCCION))
                            db.AddInParameter(cmd, "@codigo_auxiliar", DbType.String, Valor(BE.CODIGO_AUXILIAR))
                            db.AddInParameter(cmd, "@fecha_inicio", DbType.String, Valor(BE.FECHA_INICIO))
                            db.AddInParameter(cmd, "@fecha_cierre", DbType.String, Valor(BE.FECHA_CIERRE))
                            db.AddInParameter(cmd, "@costo_directo", DbType.String, Valor(BE.COSTO_DIRECTO))
                            db.AddInParameter(cmd, "@costo_indirecto", DbType.String, Valor(BE.COSTO_INDIRECTO))
                            db.AddInParameter(cmd, "@produccion", DbType.String, Valor(BE.PRODUCCION))
                            db.AddInParameter(cmd, "@idfase", DbType.String, Valor(BE.IdFase))
                            db.AddInParameter(cmd, "@fecha_inicio_fase", DbType.String, Valor(BE.Fecha_Inicio_Fase))
                            db.AddInParameter(cmd, "@numero_lotes", DbType.String, Valor(BE.NUMERO_LOTES))
                            db.AddInParameter(cmd, "@tipo_cambio", DbType.String, Valor(BE.TIPO_CAMBIO))
                            db.AddInParameter(cmd, "@gastos_mensuales_mn", DbType.String, Valor(BE.GASTOS_MENSUALES_MN))
                            db.AddInParameter(cmd, "@gastos_mensuales_me", DbType.String, Valor(BE.GASTOS_MENSUALES_ME))
                            db.AddInParameter(cmd, "@costo_directo_me", DbType.String, Valor(BE.COSTO_DIRECTO_ME))
                            db.AddInParameter(cmd, "@costo_indirecto_me", DbType.String, Valor(BE.COSTO_INDIRECTO_ME))
                            db.AddInParameter(cmd, "@fecha_termino_proyectado", DbType.String, Valor(BE.FECHA_TERMINO_PROYECTADO))
                            db.AddInParameter(cmd, "@costo_directo_mn", DbType.String, Valor(BE.COSTO_DIRECTO_MN))
                            db.AddInParameter(cmd, "@costo_indirecto_mn", DbType.String, Valor(BE.COSTO_INDIRECTO_MN))
                            db.AddInParameter(cmd, "@codigo_marca", DbType.String, Valor(BE.CODIGO_MARCA))
                            db.AddInParameter(cmd, "@codigo_planta", DbType.String, Valor(BE.CODIGO_PLANTA))
                            db.AddInParameter(cmd, "@anio", DbType.String, Valor(BE.ANIO))
                            db.AddInParameter(cmd, "@orden", DbType.String, Valor(BE.ORDEN))
                            db.AddInParameter(cmd, "@codigo_tipo_produccion", DbType.String, Valor(BE.CODIGO_TIPO_PRODUCCION))
                            db.AddInParameter(cmd, "@idpersona", DbType.String, Valor(BE.IDPERSONA))
                            db.AddInParameter(cmd, "@idot", DbType.String, Valor(BE.IDOT))
                            db.AddInParameter(cmd, "@idempresa", DbType.String, Valor(BE.IDEMPRESA))
                            ' Any count other than one (an unknown IDOT gives 0) rolls back, and
                            ' the audit movement recorded above goes with it.
                            rpta = db.ExecuteNonQuery(cmd, dbt) = 1
                            If rpta Then
                                dbt.Commit()
                                Return True
                            Else
                                dbt.Rollback()
                                Return False
                            End If


                        End If

                    End If
                Catch ex As Exception
                    dbt.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Moves an order to a new phase and responsible person and logs the move in
    ''' PRODUCCION_FASES_MOVIMIENTO with the server's current date and the previous phase. The audit
    ''' movement and both statements share one transaction; the result is True only when each
    ''' statement affected exactly one row.
    ''' </summary>
    Public Function Actualizar_Fase(ByVal IdOT As Integer, ByVal IdAuditoria As Integer, ByVal IdFase As Integer, idresponsable As Integer, Idfase_Anterior As Integer) As Boolean
        Dim sql As String = ""
        Dim db As New SqlDatabase(General.Conexion)

        Dim cmd As DbCommand


        Try

            Using cnx As DbConnection = db.CreateConnection
                cnx.Open()
                Dim dbt As DbTransaction = cnx.BeginTransaction
                Dim rpta As Boolean
                Try
                    ' Inicializar Auditoria
                    If IdAuditoria = 0 Then

                        IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_PRODUCCION", dbt)


                    End If

                    If IdAuditoria > 0 Then
                        ' The movement carries the text 'ACTUALIZAR FASE', while the other write
                        ' methods pass an empty text.
                        rpta = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 2, "ACTUALIZAR FASE", dbt)
                        If rpta Then

                            ' All values are Integers concatenated into the text, so no parameters
                            ' are bound; the audit id replaces the one stored on the row.
                            sql = "UPDATE CABECERA_PRODUCCION " & _
                                         "SET idauditoria='" & IdAuditoria & "'," & _
                                         "idfase='" & IdFase & "', " & _
                                         "idresponsable='" & idresponsable & "' " & _
                                         "WHERE idot='" & IdOT & "'"
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            rpta = db.ExecuteNonQuery(cmd, dbt) = 1
                            If rpta Then
                                cmd.Dispose()

                                ' Idfase_Anterior is stored as given; traerTodos measures
                                ' DIAS_FASE from the latest movement whose Idfase_Anterior is 0,
                                ' so the rows written when 0 is passed here feed that column.
                                sql = "INSERT INTO PRODUCCION_FASES_MOVIMIENTO (idot,fecha,idfase,Idfase_Anterior) VALUES (" & IdOT & ",GETDATE()," & IdFase & ", " & Idfase_Anterior & ")"
                                cmd = db.GetSqlStringCommand(sql)
                                cmd.CommandTimeout = 100000000
                                rpta = db.ExecuteNonQuery(cmd, dbt) = 1
                                If rpta Then
                                    dbt.Commit()
                                    Return True
                                End If
                            End If

                        End If

                    End If
                    ' Reached on every path that did not commit: no audit id, a failed movement,
                    ' or a statement that did not affect exactly one row.
                    dbt.Rollback()
                    Return False
                Catch ex As Exception
                    dbt.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Deletes the header row with the given IDOT in its own transaction, with no audit movement;
    ''' this method issues no statement for produccion_productos, produccion_costos or
    ''' PRODUCCION_FASES_MOVIMIENTO. True only when exactly one row was deleted.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer) As Boolean
        Dim sql As String
        Dim db As New SqlDatabase(General.Conexion)

        Dim cmd As DbCommand
        Try

            Using cnx As DbConnection = db.CreateConnection
                cnx.Open()
                Dim dbt As DbTransaction = cnx.BeginTransaction
                Dim rpta As Boolean
                Try

                    sql = "DELETE FROM CABECERA_PRODUCCION " & _
                                 "WHERE IDOT=@1"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    ' The id is bound as an Int parameter rather than written into the text, so it
                    ' reaches SQL Server as an integer.
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = id
                    rpta = db.ExecuteNonQuery(cmd, dbt) = 1
                    If rpta Then
                        dbt.Commit()
                        Return True
                    Else
                        dbt.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    dbt.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Sets idestado to '2' and stamps a new audit id on the header with IDOT = Id, after recording
    ''' movement code 5. Unlike the other writers it accepts any count of one or more updated rows
    ''' as success.
    ''' </summary>
    Public Function Anula(ByVal Id As Integer, ByVal IdAuditoria As Integer) As Boolean

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String
        Dim dt As New DataTable
        Try
            Using cnx As DbConnection = db.CreateConnection
                cnx.Open()
                Dim dbt As DbTransaction = cnx.BeginTransaction
                Dim rpta As Boolean
                Try
                    ' Inicializar Auditoria
                    If IdAuditoria = 0 Then

                        IdAuditoria = Auditoria_DAO.Nuevo("CABECERA_PRODUCCION", dbt)


                    End If

                    If IdAuditoria > 0 Then
                        rpta = Auditoria_DAO.Nuevo_Movimientos(IdAuditoria, 5, "", dbt)
                        If rpta Then
                            ' Both values are written into the text with quotes, so SQL Server
                            ' converts '123' back to the column's type when comparing and storing.
                            sql = "UPDATE CABECERA_PRODUCCION SET idauditoria='" & IdAuditoria & "',idestado='2' WHERE IDOT='" & Id & "'"
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            rpta = db.ExecuteNonQuery(cmd, dbt) >= 1
                            If rpta Then
                                dbt.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached without a commit when the audit id, the movement or the update
                    ' fails; no rollback is issued on this path, so the open transaction is
                    ' discarded when the connection is disposed.
                    Return False
                Catch ex As Exception
                    dbt.Rollback()

                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Loads one header by IDOT into a new Produccion_BE through Util.llenaEntidad. ISNULL wrappers
    ''' make a NULL gloss, observation or flag arrive as '', NULL cost and expense columns as 0 and
    ''' a NULL audit id as 0, instead of DBNull. The entity is returned whether or not a row
    ''' matched.
    ''' </summary>
    Public Function traerPorID(ByVal id As Integer) As Produccion_BE
        Dim produccionBE = New Produccion_BE

        Dim sql As String = "select " & _
                                    "CODIGO_EMPRESA," & _
                                    "CODIGO_PRODUCCION," & _
                                    "ISNULL(TIPO_AUXILIAR,''),CODIGO_AUXILIAR," & _
                                    "FECHA_INICIO,FECHA_CIERRE," & _
                                    "COSTO_DIRECTO,COSTO_INDIRECTO," & _
                                    "PRODUCCION,GLOSA=ISNULL(glosa,'')," & _
                                    "CODIGO_ESTADO,idfase," & _
                                    "Fecha_Inicio_Fase," & _
                                    "NUMERO_LOTES,TIPO_CAMBIO," & _
                                    "GASTOS_MENSUALES_MN=isnull(GASTOS_MENSUALES_MN,0),GASTOS_MENSUALES_ME=ISNULL(GASTOS_MENSUALES_ME,0),COSTO_DIRECTO_ME=ISNULL(COSTO_DIRECTO_ME,0),COSTO_INDIRECTO_ME=ISNULL(COSTO_INDIRECTO_ME,0)," & _
                                    "FECHA_TERMINO_PROYECTADO,OBS=isnull(obs,'')," & _
                                    "COSTO_DIRECTO_MN=ISNULL(COSTO_DIRECTO_MN,0),COSTO_INDIRECTO_MN=ISNULL(COSTO_INDIRECTO_MN,0),FLAG_GASTOFABRIL=ISNULL(FLAG_GASTOFABRIL,'')," & _
                                    "IDPERSONA,IDOT,IDEMPRESA,ISNULL(IDAUDITORIA,0) " & _
                                    ",IdFase " & _
                                "from CABECERA_PRODUCCION " & _
                                "where IDOT=@1 "

        Dim dt As New DataTable
        Dim db As New SqlDatabase(General.Conexion)

        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id
            ' No transaction is used: ExecuteDataSet opens and closes its own connection, and only
            ' the first result table is kept.
            dt = db.ExecuteDataSet(cmd).Tables(0)

            Util.llenaEntidad(produccionBE, dt)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return produccionBE
    End Function


    ''' <summary>
    ''' Lists headers whose codigo_estado is '06' and whose fecha_inicio falls between the two
    ''' dates, adding the phase name, brand, responsible person, workshop, auditor, parent product
    ''' code and DIAS_FASE for each row.
    ''' </summary>
    Public Function traerTodos(ByVal desde As Date, ByVal hasta As Date) As DataTable
        ' DIAS_FASE is DATEDIFF(day, now, latest movement with Idfase_Anterior = 0), so a move
        ' logged ten days ago gives -10 and an order with no such move gives NULL. taller, auditor
        ' and codigo use TOP 1 over produccion_lotes or produccion_productos with no ORDER BY, so
        ' with several matches which row is used is not fixed. Each scalar subquery must return at
        ' most one row, or SQL Server raises an error and the whole query fails.
        Dim sql As String = "SELECT CODIGO_PRODUCCION,TIPO_AUXILIAR,CODIGO_AUXILIAR,FECHA_INICIO,FECHA_CIERRE,COSTO_DIRECTO," &
                            "COSTO_INDIRECTO,PRODUCCION,DIAS_FASE=(select datediff(day,getdate(),max(fecha)) from  PRODUCCION_FASES_MOVIMIENTO where idot=a.idot and Idfase_Anterior=0),RESPONSABLE=(select responsable from fase_responsable with (nolock) where idresponsable=a.idresponsable) ," &
                            "GLOSA,a.CODIGO_ESTADO,fecha_inicio_fase,NUMERO_LOTES,TIPO_CAMBIO,IMPRESION,GASTOS_MENSUALES_MN,GASTOS_MENSUALES_ME," &
                            "COSTO_DIRECTO_ME,COSTO_INDIRECTO_ME,FECHA_TERMINO_PROYECTADO,OBS,COSTO_DIRECTO_MN,COSTO_INDIRECTO_MN,CODIGO_PLANTA,ANIO,a.ORDEN,CODIGO_TIPO_PRODUCCION," &
                            "a.USUARIO_CREACION,FECHA_EXTORNO,FLAG_GASTOFABRIL,a.IDPERSONA,a.IDOT " &
                            ",a.IDEMPRESA,a.IDAUDITORIA ,ISNULL(a.idfase,0) AS idfase,b.FASE ,c.marca " &
                            ",taller=(select persona from m_personas with(nolock) " &
                                     " where idpersona=(select  idpersona from m_auxiliares with (nolock) " &
                                                        "where codigo_auxiliar=(select top 1 codigo_auxiliar from produccion_lotes with (nolock) where idot=a.idot) and tipo_auxiliar='01' " &
                                                        " and codigo_empresa=a.codigo_empresa)) " &
                            ",auditor=(select auditor from m_auditores with (nolock) " &
                                    "where codigo_empresa=a.codigo_empresa and codigo_auditor=(select top 1 codigo_auditor from produccion_lotes with (nolock) where idot=a.idot )) " &
                            ",codigo=(select top 1 p.codigo_padre from produccion_productos pp with (nolock) inner join productos p with (nolock) on pp.codigo_producto=p.codigo_producto and pp.idot=a.idot ) " &
                            "FROM CABECERA_PRODUCCION a with (nolock) " &
                            "left join ProduccionFases b  with (nolock) on a.IdFase = b.IdFase " &
                            "left join m_marcas c with (nolock) on a.codigo_marca=c.codigo_marca " &
                            "where  a.codigo_estado='06' and fecha_inicio between @1 and @2"

        Dim dt As New DataTable
        Dim db As New SqlDatabase(General.Conexion)

        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            ' Both bounds are the first eight characters of Definiciones.MiFecha, sent as VarChar;
            ' SQL Server converts them for the comparison with fecha_inicio, and BETWEEN includes
            ' both ends.
            cmd.Parameters("@1").Value = Left(Definiciones.MiFecha(desde), 8)
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            cmd.Parameters("@2").Value = Left(Definiciones.MiFecha(hasta), 8)
            dt = db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Same columns and date filter as traerTodos, but for codigo_estado '07', with the state name
    ''' from m_estados and without DIAS_FASE; the RESPONSABLE, taller, auditor and codigo subqueries
    ''' follow the same one-row rules.
    ''' </summary>
    Public Function Traer_Historial(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim sql As String = "SELECT CODIGO_PRODUCCION,TIPO_AUXILIAR,CODIGO_AUXILIAR,FECHA_INICIO,FECHA_CIERRE,COSTO_DIRECTO," &
                            "COSTO_INDIRECTO,PRODUCCION,RESPONSABLE=(select responsable from fase_responsable with (nolock) where idresponsable=a.idresponsable) ," &
                            "GLOSA,a.CODIGO_ESTADO,d.ESTADO,fecha_inicio_fase,NUMERO_LOTES,TIPO_CAMBIO,IMPRESION,GASTOS_MENSUALES_MN,GASTOS_MENSUALES_ME," &
                            "COSTO_DIRECTO_ME,COSTO_INDIRECTO_ME,FECHA_TERMINO_PROYECTADO,OBS,COSTO_DIRECTO_MN,COSTO_INDIRECTO_MN,CODIGO_PLANTA,ANIO,a.ORDEN,CODIGO_TIPO_PRODUCCION," &
                            "a.USUARIO_CREACION,FECHA_EXTORNO,FLAG_GASTOFABRIL,a.IDPERSONA,a.IDOT " &
                            ",a.IDEMPRESA,a.IDAUDITORIA ,ISNULL(a.idfase,0) AS idfase,b.FASE ,c.marca " &
                            ",taller=(select persona from m_personas with(nolock) " &
                                     " where idpersona=(select  idpersona from m_auxiliares with (nolock) " &
                                                        "where codigo_auxiliar=(select top 1 codigo_auxiliar from produccion_lotes with (nolock) where idot=a.idot) and tipo_auxiliar='01' " &
                                                        " and codigo_empresa=a.codigo_empresa)) " &
                            ",auditor=(select auditor from m_auditores with (nolock) " &
                                    "where codigo_empresa=a.codigo_empresa and codigo_auditor=(select top 1 codigo_auditor from produccion_lotes with (nolock) where idot=a.idot )) " &
                            ",codigo=(select top 1 p.codigo_padre from produccion_productos pp with (nolock) inner join productos p with (nolock) on pp.codigo_producto=p.codigo_producto and pp.idot=a.idot ) " &
                            "FROM CABECERA_PRODUCCION a with (nolock) " &
                            "left join ProduccionFases b  with (nolock) on a.IdFase = b.IdFase " &
                            "left join m_marcas c with (nolock) on a.codigo_marca=c.codigo_marca " &
                            "left join m_estados d with (nolock) on a.codigo_estado=d.codigo_estado " &
                            "where a.codigo_estado='07' and fecha_inicio between @1 and @2"

        Dim dt As New DataTable
        Dim db As New SqlDatabase(General.Conexion)

        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = Left(Definiciones.MiFecha(desde), 8)
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            cmd.Parameters("@2").Value = Left(Definiciones.MiFecha(hasta), 8)
            dt = db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Returns every header with codigo_estado '06', with codigo_produccion repeated under the
    ''' alias idproduccion, in ascending order; there is no company or date filter.
    ''' </summary>
    Public Function traerListaOP() As DataTable
        Dim sql As String
        Dim dt As New DataTable

        sql = "select codigo_produccion,codigo_produccion as idproduccion  from cabecera_produccion where codigo_estado='06' order by codigo_produccion  asc"


        Dim db As New SqlDatabase(General.Conexion)

        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Reads the lots of a production code from produccion_lotes and copies code, auxiliary, its
    ''' name and person into one Produccion_BE. The loop overwrites the same fields on each row, so
    ''' with several lots the last row read wins; with no lots the entity keeps its initial values.
    ''' </summary>
    Public Function traerOPPorID(ByVal codigo_produccion As Integer) As Produccion_BE
        ' The '02' filter sits in the join condition, so a lot whose auxiliary has no type '02'
        ' entry still comes back, with NULL auxiliar and idpersona.
        Dim sql = "select codigo_produccion,a.codigo_auxiliar,b.auxiliar,b.idpersona from produccion_lotes a left join m_auxiliares b on a.codigo_auxiliar=b.codigo_auxiliar and b.tipo_auxiliar='02' where codigo_produccion=@1 "


        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Dim auxiliar As New Produccion_BE
        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = codigo_produccion
        Try
            cmd.CommandTimeout = 100000000
            Using dr = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read
                        ' IIf evaluates both branches, which does no harm here because reading a
                        ' DBNull column returns DBNull.Value; NULL numbers become 0 and a NULL
                        ' name becomes ''.
                        auxiliar.CODIGO_PRODUCCION = IIf(IsDBNull(dr("codigo_produccion")), 0, dr("codigo_produccion"))
                        auxiliar.CODIGO_AUXILIAR = IIf(IsDBNull(dr("codigo_auxiliar")), 0, dr("codigo_auxiliar"))
                        auxiliar.Auxiliar = IIf(IsDBNull(dr("auxiliar")), "", dr("auxiliar"))
                        auxiliar.IDPERSONA = IIf(IsDBNull(dr("idpersona")), 0, dr("idpersona"))
                    End While
                    ' Using still disposes the reader on this early Return; the later Return hands
                    ' back the same object unchanged when no rows came back.
                    Return auxiliar
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return auxiliar
    End Function

    ''' <summary>
    ''' Lists headers of any state whose fecha_inicio lies between the bounds, with brand, phase and
    ''' state names from left joins, so a missing brand, phase or state gives NULL rather than
    ''' dropping the row; ordered by codigo_produccion.
    ''' </summary>
    Public Function traerProduccion(ByVal desde As Date, ByVal hasta As Date) As DataTable

        Dim sql As String

        Dim dt As DataTable
        sql = "select codigo_produccion,fecha_inicio,fecha_cierre,a.codigo_estado,fecha_inicio_fase ,b.marca ,fase ,estado" & _
            " from cabecera_produccion a left join m_marcas b on a.codigo_marca=b.codigo_marca left join ProduccionFases c on a.IdFase=c.IdFase left join m_estados d on a.codigo_estado = d.codigo_estado where " & _
            " fecha_inicio between @1 and @2 " & _
            " order by codigo_produccion  asc"

        Dim db As New SqlDatabase(General.Conexion)

        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = Left(Definiciones.MiFecha(desde), 8)
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            cmd.Parameters("@2").Value = Left(Definiciones.MiFecha(hasta), 8)

            dt = db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return dt

    End Function


    ''' <summary>
    ''' Returns the product rows of one order with each product's name; a product code with no match
    ''' in productos still returns its row with a NULL name.
    ''' </summary>
    Public Function traerDetallePorID(ByVal IDOT As Integer) As DataTable
        Dim sql = "select idot,a.codigo_producto,b.producto,produccion from produccion_productos  a left join productos b on a.codigo_producto=b.codigo_producto where idot=@1"
        Dim dt As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = IDOT

            dt = db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Lists the cabecera_kardex rows linked to an order with a document label: the document
    ''' abbreviation, a space, then only for codigo_documento '005' the series formatted by
    ''' dbo.FormatNum with '000' and a hyphen, then the number formatted with '0000000'. With no
    ''' matching documentos row the abbreviation is NULL, and under SQL Server's default
    ''' concatenation rules the whole label is NULL.
    ''' </summary>
    Public Function CabeceraConsumosPorOT(ByVal IDOT As Integer) As DataTable
        Dim sql As String = "select idot,documento=(b.abreviado + ' ' +" & _
                            " case when a.codigo_documento='005' then" & _
                            " dbo.FormatNum((case when a.numero_serie =0 then '' else a.numero_serie end),'000') + '-' " & _
                            " else '' end  +  dbo.FormatNum(a.numero_documento,'0000000')),a.fecha ,a.glosa ,idalmacen ,a.idkardex" & _
                            " from cabecera_kardex  a" & _
                            " left join documentos b on a.codigo_documento = b.codigo_documento where idot=@1"

        Dim dt As New DataTable

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = IDOT
            dt = db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


        Return dt
    End Function


    ''' <summary>
    ''' Lists the purchase orders tied to an order through produccion_costos, with supplier,
    ''' currency, state, summed quantity and the amount in both currencies. The left join is
    ''' filtered on c.idot in WHERE, so only orders with a cost row for this IDOT appear, and an
    ''' order with several such cost rows appears once per row.
    ''' </summary>
    Public Function traerServiciosPorOT(ByVal id As Integer) As DataTable
        ' importe_soles keeps importe_total when codigo_moneda is '01' and otherwise multiplies by
        ' tipo_cambio; importe_dolares keeps it when codigo_moneda is '02' and otherwise divides.
        ' A tipo_cambio of 0 is treated as 1: 100 in '02' at 3.5 gives 350 and 100, at 0 gives 100
        ' and 100. A NULL codigo_documento falls back to '013' for tipo_documento.
        Dim sql = "select a.idorden,b.persona,a.fecha_emision,a.fecha_entrega,a.fecha_vencimiento,d.abreviado AS mon,f.estado,observacion,(dbo.FormatNum(a.numero_orden,'000000')) AS documento,(SELECT SUM(g.cantidad) FROM compras_orden_detalle g with (nolock) WHERE a.idorden=g.idorden) AS cantidad" & _
                    ",importe_soles=CASE WHEN a.codigo_moneda='01' THEN" & _
                    " a.importe_total ELSE a.importe_total * (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end)" & _
                    " end ,importe_dolares=CASE WHEN a.codigo_moneda='02' THEN a.importe_total" & _
                    " ELSE  a.importe_total / (case when a.tipo_cambio=0 then 1 else a.tipo_cambio end) END " & _
                    ",moneda=d.abreviado,a.codigo_moneda" & _
                    " ,tipo_documento=(select top 1 abreviado from documentos with (nolock) where codigo_documento=isnull(a.codigo_documento,'013')) FROM compras_orden_cabecera a with (nolock) LEFT JOIN m_personas b with (nolock) ON a.idpersona=b.idpersona LEFT JOIN m_moneda d with (nolock) ON a.codigo_moneda=d.codigo_moneda LEFT JOIN m_estados f with (nolock) ON a.codigo_estado=f.codigo_estado left join produccion_costos c " & _
                    "with (nolock) on a.idorden=c.idorden WHERE c.idot=@1"
        Dim dt As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id

            dt = db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Records service costs in produccion_costos for BE.IDOT under an audit record. nro_item
    ''' continues after the highest existing item of that order, so with items 1 to 4 present the
    ''' first new one is 5. Returns True only when one row is inserted per service.
    ''' </summary>
    Public Function actualizarConsumo(ByVal BE As Produccion_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Dim sql As String = ""
        Dim detalleBE = New Produccion_BE.DetalleOS
        Try

            Using cnx As DbConnection = db.CreateConnection
                cnx.Open()
                Dim dbt As DbTransaction = cnx.BeginTransaction
                Dim rpta As Boolean
                Dim id As Integer
                Try
                    ' Inicializar Auditoria
                    If BE.IDAUDITORIA = 0 Then

                        BE.IDAUDITORIA = Auditoria_DAO.Nuevo("CABECERA_PRODUCCION", dbt)


                    End If

                    ' If no audit id is obtained or the movement fails, no branch returns, so the
                    ' function yields the Boolean default False and the open transaction is
                    ' discarded with the connection.
                    If BE.IDAUDITORIA > 0 Then
                        rpta = Auditoria_DAO.Nuevo_Movimientos(BE.IDAUDITORIA, 2, "", dbt)
                        If rpta Then

                            ' This read is not given dbt, so ExecuteScalar runs it on a connection
                            ' of its own outside the transaction; with no cost rows yet, ISNULL
                            ' yields 0 and the first new item is 1.
                            sql = "select isnull(max(nro_item),0)  from produccion_costos where idot =@1 "
                            cmd = db.GetSqlStringCommand(sql)
                            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                            cmd.Parameters("@1").Value = BE.IDOT
                            id = db.ExecuteScalar(cmd)
                            cmd.Dispose()
                            Dim cont = 0
                            sql = ""
                            ' Each service gets the next nro_item and numbered parameter names, as
                            ' in nuevo's product batch; the date goes into the text as the whole
                            ' Definiciones.MiFecha string, not cut to eight characters, and IDOT
                            ' and CODIGO_PRODUCCION are concatenated as they stand.
                            For Each detalleBE In BE.Servicios
                                id = id + 1
                                cont += 1
                                sql &= "insert into produccion_costos(idot ,codigo_empresa,codigo_produccion,nro_item,fecha,precio_unitario,cantidad,tipo_cambio,idorden,codigo_producto) " & _
                                        "values(" & BE.IDOT & ",@codigo_empresa," & BE.CODIGO_PRODUCCION & "," & id & ",'" & Definiciones.MiFecha(detalleBE.fecha) & "',@precio_unitario" & cont & ",@cantidad" & cont & ",@tipo_cambio" & cont & ",@idorden" & cont & ",@codigo_producto" & cont & ");"
                            Next

                            cmd = db.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            db.AddInParameter(cmd, "@codigo_empresa", DbType.String, If(BE.CODIGO_EMPRESA, ""))
                            Dim item = 0
                            ' Must walk BE.Servicios in the same order as the loop above so that
                            ' parameter set n matches insert n; @codigo_empresa is one parameter
                            ' shared by every statement.
                            For Each detalleBE In BE.Servicios
                                item += 1
                                db.AddInParameter(cmd, "@idorden" & item, DbType.String, If(detalleBE.idorden, ""))
                                db.AddInParameter(cmd, "@codigo_producto" & item, DbType.String, If(detalleBE.codigo_producto, ""))
                                db.AddInParameter(cmd, "@precio_unitario" & item, DbType.String, Valor(detalleBE.precio_unitario))
                                db.AddInParameter(cmd, "@cantidad" & item, DbType.String, Valor(detalleBE.cantidad))
                                db.AddInParameter(cmd, "@tipo_cambio" & item, DbType.String, Valor(detalleBE.tipo_Cambio))
                            Next
                            ' The batch reports the rows of all its inserts together; a total
                            ' other than the number of services rolls back every cost row and the
                            ' audit movement.
                            rpta = db.ExecuteNonQuery(cmd, dbt) = cont
                            If rpta Then
                                dbt.Commit()
                                Return True
                            Else
                                dbt.Rollback()
                                Return False
                            End If


                        End If

                    End If
                Catch ex As Exception
                    ' Any failure in the batch, including a conversion error on one of the text
                    ' parameters, undoes the audit movement and every cost row before rethrowing
                    ' with the message only.
                    dbt.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    'Consulta Que Retorna Los Datos para la tabla Presupestado Vs Ejecutado ,Funcion Estática

    Public Shared Function Presupuestado_Ejecutado(ByVal Fecha_Inicio As Date, Fecha_Fin As Date) As DataTable

        Dim Db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = Db.GetStoredProcCommand("USP_PRODUCCION_PRESUPUESTADO_EJECUTADO ")
        Dim dt As DataTable
        Try

            cmd.CommandTimeout = 100000000

            ' The company id comes from the idempresa app setting as an Int32 parameter, and both
            ' dates are cut to midnight with .Date, so any time of day passed in is dropped.
            Db.AddInParameter(cmd, "@idempresa", DbType.Int32, ConfigurationManager.AppSettings("idempresa"))
            Db.AddInParameter(cmd, "@fecha_ini", DbType.DateTime, Fecha_Inicio.Date)
            Db.AddInParameter(cmd, "@fecha_fin", DbType.DateTime, Fecha_Fin.Date)

            dt = Db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return dt
    End Function
    'Consulta Que Retrona el reporte detallado por OP 

    Public Shared Function Listar_Reporte_OP(ByVal idempresa As Integer, ByVal proceso As String) As DataTable

        Dim Db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = Db.GetStoredProcCommand("USP_CONSULTA_CUADRO_ORDEN_PRODUCCION")
        Dim dt As New DataTable()
        Try
            Dim dc As New DataColumn
            cmd.CommandTimeout = 100000000
            ' idempresa is passed as given, as an Int64 parameter, and proceso goes into @filtro;
            ' how filter values select rows is decided by the stored procedure.
            Db.AddInParameter(cmd, "@idempresa", DbType.Int64, idempresa)
            Db.AddInParameter(cmd, "@filtro", DbType.String, proceso)
            dt = Db.ExecuteDataSet(cmd).Tables(0)
            ' AcceptChanges marks every loaded row as unchanged, so GetChanges or a DataAdapter
            ' update on this table later sees only edits the caller makes.
            dt.AcceptChanges()
            Return dt

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
        Return dt
    End Function


    Public Shared Function Presupuestado_Ejecutado_Textil(Optional ByVal filtro As String = "*") As DataTable

        Dim Db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = Db.GetStoredProcCommand("USP_PRODUCCION_TEXTIL_PRESUPUESTADO_EJECUTADO ")
        Dim dt As DataTable
        Try

            cmd.CommandTimeout = 100000000

            ' @idot is fixed at 0 and @codigo_estado at '06'; filtro goes to @codigo_producto, and
            ' callers that give no argument send '*'.
            Db.AddInParameter(cmd, "@idot", DbType.Int32, 0)
            Db.AddInParameter(cmd, "@codigo_estado", DbType.String, "06")
            Db.AddInParameter(cmd, "@codigo_producto", DbType.String, filtro)

            dt = Db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return dt
    End Function


End Class
