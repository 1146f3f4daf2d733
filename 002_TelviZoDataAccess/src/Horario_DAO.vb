Imports System
Imports System.Data
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports System.Data.Common
''' <summary>
''' All members are Shared and keep no state between calls; each one builds its own SqlDatabase from
''' BusinessEntities.General.Conexion. Writes come in two forms. Nuevo and Actualiza run inside a
''' DbTransaction that the caller supplies and must commit or roll back. NuevoHorario and
''' ActualizaHorario open their own connection and transaction, register an audit movement through
''' Auditoria_DAO first, and commit only when the row write affects the expected number of rows.
''' Every error is rethrown as a plain Exception that carries only the original message.
''' </summary>
Public Class Horario_DAO

    ''' <summary>
    ''' Column list that Obtener appends to its SELECT when its filtro argument is not Nothing. It
    ''' holds one flag and two times per weekday for the second set of day columns, the set that
    ''' NuevoHorario and ActualizaHorario write, plus idauditoria: 22 columns in total. The leading
    ''' comma lets it follow the last weekday column directly. If a column is added here, Obtener
    ''' must also read it, or it is fetched and then ignored.
    ''' </summary>
    Private Const Campos_Empresa As String = ",lunract,lunring,lunrsal" _
                & ",marract,marring,marrsal" _
                & ",mieract,miering,miersal" _
                & ",jueract,juering,juersal" _
                & ",vieract,viering,viersal" _
                & ",sabract,sabring,sabrsal" _
                & ",domract,domring,domrsal" _
                & ",idauditoria"

    ''' <summary>
    ''' Returns m_horarios data in one of two shapes. Codigo_Horario chooses one schedule (nonzero)
    ''' or all of them (zero). Armar_Tabla chooses between the raw query result and a seven-row
    ''' table, one row per weekday, built from the first row of that result. Example:
    ''' Listar_Todos(5, True) yields rows Lunes through Domingo, whose activo, fecha_ini and
    ''' fecha_fin come from lunact/luning/lunsal through domact/doming/domsal of schedule 5.
    ''' </summary>
    Public Shared Function Listar_Todos(Codigo_Horario As Integer, Armar_Tabla As Boolean) As DataTable

        Dim Str_Sql As String = ""
        Dim Tbl_Paso As Data.DataTable
        Dim Tbl_Datos As Data.DataTable
        Dim Fila_Tabla As Data.DataRow

        ' Zero means all schedules, and only that branch also returns horario and idauditoria, so
        ' callers of the single-schedule form must not read those columns. With zero and
        ' Armar_Tabla True, the weekday table is built from whichever row the server returns
        ' first, because the list query has no ORDER BY.
        If Codigo_Horario <> 0 Then
            'SOLO DA LOS DETOS DE UN HORARIO
            Str_Sql = "SELECT codigo_horario," _
                    & "lunact,luning,lunsal," _
                    & "maract,maring,marsal," _
                    & "mieact,mieing,miesal," _
                    & "jueact,jueing,juesal," _
                    & "vieact,vieing,viesal," _
                    & "sabact,sabing,sabsal," _
                    & "domact,doming,domsal " _
                    & "FROM m_horarios " _
                    & "WHERE codigo_horario='" & Codigo_Horario & "' "
        Else
            'DA LISTA DE TODOS LOS HORARIOS
            Str_Sql = "SELECT codigo_horario,horario," _
                    & "lunact,luning,lunsal," _
                    & "maract,maring,marsal," _
                    & "mieact,mieing,miesal," _
                    & "jueact,jueing,juesal," _
                    & "vieact,vieing,viesal," _
                    & "sabact,sabing,sabsal," _
                    & "domact,doming,domsal," _
                    & "idauditoria " _
                    & "FROM m_horarios"
        End If

        Dim Db_TelviZo As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Dbcmd_Comando As DbCommand = Db_TelviZo.GetSqlStringCommand(Str_Sql)

        ' The same variable is given a fresh DataColumn before each Add, because a DataColumn can
        ' belong to only one table and cannot be added twice.
        Dim ClmTipoFecha = New System.Data.DataColumn()

        Try
            Dbcmd_Comando.CommandTimeout = 100000000
            ' ExecuteDataSet fills a DataSet and only its first table is used. An empty result
            ' still gives a table with the selected columns and zero rows, which the weekday
            ' branch below handles.
            Tbl_Datos = Db_TelviZo.ExecuteDataSet(Dbcmd_Comando).Tables(0)

            If Armar_Tabla Then
                'RETORNA UNA TABLA HORIZONTAL
                Tbl_Paso = Tbl_Datos.Clone
                ' Clone copies only the schema of the query result. Clearing its columns leaves an
                ' empty table that keeps the source table's name, so the five columns defined next
                ' are the only ones in the weekday shape.
                Tbl_Paso.Columns.Clear()
                'DIAS
                ClmTipoFecha = New System.Data.DataColumn()
                ' The types are given by name: dia is String, activo Boolean, fecha_ini and
                ' fecha_fin DateTime, nro Int16. Values copied from the query are converted to
                ' these column types on assignment, so a database value that cannot convert raises
                ' an error, which is rethrown below.
                ClmTipoFecha.DataType = System.Type.GetType("System.String")
                ClmTipoFecha.ColumnName = "dia"
                Tbl_Paso.Columns.Add(ClmTipoFecha)
                'ACTIVO
                ClmTipoFecha = New System.Data.DataColumn()
                ClmTipoFecha.DataType = System.Type.GetType("System.Boolean")
                ClmTipoFecha.ColumnName = "activo"
                ' The default makes a new row start with activo False even before the branch below
                ' sets it.
                ClmTipoFecha.DefaultValue = False
                Tbl_Paso.Columns.Add(ClmTipoFecha)
                'FECHAS
                ClmTipoFecha = New System.Data.DataColumn()
                ClmTipoFecha.DataType = System.Type.GetType("System.DateTime")
                ClmTipoFecha.ColumnName = "fecha_ini"
                Tbl_Paso.Columns.Add(ClmTipoFecha)
                ClmTipoFecha = New System.Data.DataColumn()
                ClmTipoFecha.DataType = System.Type.GetType("System.DateTime")
                ClmTipoFecha.ColumnName = "fecha_fin"
                Tbl_Paso.Columns.Add(ClmTipoFecha)
                'NUMERO
                ClmTipoFecha = New System.Data.DataColumn()
                ClmTipoFecha.DataType = System.Type.GetType("System.Int16")
                ' nro numbers the days Monday 1 through Saturday 6 and Sunday 0, the same values
                ' System.DayOfWeek uses, while the rows themselves are added Monday first and
                ' Sunday last.
                ClmTipoFecha.ColumnName = "nro"
                Tbl_Paso.Columns.Add(ClmTipoFecha)

                'LUNES
                Fila_Tabla = Tbl_Paso.NewRow
                Fila_Tabla.Item("dia") = "Lunes"
                ' The same test is repeated for each of the seven days. When the query found no
                ' schedule (an unknown code, or an empty table in the list form), every day gets
                ' placeholder values instead of reading Rows(0), which would throw on an empty
                ' table.
                If Tbl_Datos.Rows.Count = 0 Then
                    ' Si no tiene horario los marca en negativo (0) 
                    ' por defecto, de tal manera que al grabar una 
                    ' sola vez los marque en no activos (0) por defecto
                    Fila_Tabla.Item("activo") = False
                    ' Both times are set to the current moment, so a placeholder day starts where
                    ' it ends; Now is read separately for each assignment.
                    Fila_Tabla.Item("fecha_ini") = Now
                    Fila_Tabla.Item("fecha_fin") = Now
                    Fila_Tabla.Item("nro") = 1
                Else
                    'Tiene horario los llena con los datos que encuentra
                    Fila_Tabla.Item("activo") = Tbl_Datos.Rows(0).Item("lunact")
                    ' Columns that are NULL in the database arrive as DBNull and are stored as
                    ' DBNull in the new row, since the added columns allow nulls. Only the
                    ' placeholder branch guarantees non-null times.
                    Fila_Tabla.Item("fecha_ini") = Tbl_Datos.Rows(0).Item("luning")
                    Fila_Tabla.Item("fecha_fin") = Tbl_Datos.Rows(0).Item("lunsal")
                    Fila_Tabla.Item("nro") = 1
                End If
                ' Each row is added before the next one is created, so the row order of the result
                ' is the order of these blocks.
                Tbl_Paso.Rows.Add(Fila_Tabla)

                'MARTES
                Fila_Tabla = Tbl_Paso.NewRow
                Fila_Tabla.Item("dia") = "Martes"
                If Tbl_Datos.Rows.Count = 0 Then
                    ' Si no tiene horario los marca en negativo (0) 
                    ' por defecto, de tal manera que al grabar una 
                    ' sola vez los marque en no activos (0) por defecto
                    Fila_Tabla.Item("activo") = False
                    Fila_Tabla.Item("fecha_ini") = Now
                    Fila_Tabla.Item("fecha_fin") = Now
                    Fila_Tabla.Item("nro") = 2
                Else
                    'Tiene horario los llena con los datos que encuentra
                    Fila_Tabla.Item("activo") = Tbl_Datos.Rows(0).Item("maract")
                    Fila_Tabla.Item("fecha_ini") = Tbl_Datos.Rows(0).Item("maring")
                    Fila_Tabla.Item("fecha_fin") = Tbl_Datos.Rows(0).Item("marsal")
                    Fila_Tabla.Item("nro") = 2
                End If
                Tbl_Paso.Rows.Add(Fila_Tabla)

                'MIERCOLES
                Fila_Tabla = Tbl_Paso.NewRow
                Fila_Tabla.Item("dia") = "Miercoles"
                If Tbl_Datos.Rows.Count = 0 Then
                    ' Si no tiene horario los marca en negativo (0) 
                    ' por defecto, de tal manera que al grabar una 
                    ' sola vez los marque en no activos (0) por defecto
                    Fila_Tabla.Item("activo") = False
                    Fila_Tabla.Item("fecha_ini") = Now
                    Fila_Tabla.Item("fecha_fin") = Now
                    Fila_Tabla.Item("nro") = 3
                Else
                    'Tiene horario los llena con los datos que encuentra
                    Fila_Tabla.Item("activo") = Tbl_Datos.Rows(0).Item("mieact")
                    Fila_Tabla.Item("fecha_ini") = Tbl_Datos.Rows(0).Item("mieing")
                    Fila_Tabla.Item("fecha_fin") = Tbl_Datos.Rows(0).Item("miesal")
                    Fila_Tabla.Item("nro") = 3
                End If
                Tbl_Paso.Rows.Add(Fila_Tabla)

                'JUEVES
                Fila_Tabla = Tbl_Paso.NewRow
                Fila_Tabla.Item("dia") = "Jueves"
                If Tbl_Datos.Rows.Count = 0 Then
                    ' Si no tiene horario los marca en negativo (0) 
                    ' por defecto, de tal manera que al grabar una 
                    ' sola vez los marque en no activos (0) por defecto
                    Fila_Tabla.Item("activo") = False
                    Fila_Tabla.Item("fecha_ini") = Now
                    Fila_Tabla.Item("fecha_fin") = Now
                    Fila_Tabla.Item("nro") = 4
                Else
                    'Tiene horario los llena con los datos que encuentra
                    Fila_Tabla.Item("activo") = Tbl_Datos.Rows(0).Item("jueact")
                    Fila_Tabla.Item("fecha_ini") = Tbl_Datos.Rows(0).Item("jueing")
                    Fila_Tabla.Item("fecha_fin") = Tbl_Datos.Rows(0).Item("juesal")
                    Fila_Tabla.Item("nro") = 4
                End If
                Tbl_Paso.Rows.Add(Fila_Tabla)

                'VIERNES
                Fila_Tabla = Tbl_Paso.NewRow
                Fila_Tabla.Item("dia") = "Viernes"
                If Tbl_Datos.Rows.Count = 0 Then
                    ' Si no tiene horario los marca en negativo (0) 
                    ' por defecto, de tal manera que al grabar una 
                    ' sola vez los marque en no activos (0) por defecto
                    Fila_Tabla.Item("activo") = False
                    Fila_Tabla.Item("fecha_ini") = Now
                    Fila_Tabla.Item("fecha_fin") = Now
                    Fila_Tabla.Item("nro") = 5
                Else
                    'Tiene horario los llena con los datos que encuentra
                    Fila_Tabla.Item("activo") = Tbl_Datos.Rows(0).Item("vieact")
                    Fila_Tabla.Item("fecha_ini") = Tbl_Datos.Rows(0).Item("vieing")
                    Fila_Tabla.Item("fecha_fin") = Tbl_Datos.Rows(0).Item("viesal")
                    Fila_Tabla.Item("nro") = 5
                End If
                Tbl_Paso.Rows.Add(Fila_Tabla)

                'SABADO
                Fila_Tabla = Tbl_Paso.NewRow
                Fila_Tabla.Item("dia") = "Sabado"
                If Tbl_Datos.Rows.Count = 0 Then
                    ' Si no tiene horario los marca en negativo (0) 
                    ' por defecto, de tal manera que al grabar una 
                    ' sola vez los marque en no activos (0) por defecto
                    Fila_Tabla.Item("activo") = False
                    Fila_Tabla.Item("fecha_ini") = Now
                    Fila_Tabla.Item("fecha_fin") = Now
                    Fila_Tabla.Item("nro") = 6
                Else
                    'Tiene horario los llena con los datos que encuentra
                    Fila_Tabla.Item("activo") = Tbl_Datos.Rows(0).Item("sabact")
                    Fila_Tabla.Item("fecha_ini") = Tbl_Datos.Rows(0).Item("sabing")
                    Fila_Tabla.Item("fecha_fin") = Tbl_Datos.Rows(0).Item("sabsal")
                    Fila_Tabla.Item("nro") = 6
                End If
                Tbl_Paso.Rows.Add(Fila_Tabla)

                'DOMINGO
                Fila_Tabla = Tbl_Paso.NewRow
                Fila_Tabla.Item("dia") = "Domingo"
                If Tbl_Datos.Rows.Count = 0 Then
                    ' Si no tiene horario los marca en negativo (0) 
                    ' por defecto, de tal manera que al grabar una 
                    ' sola vez los marque en no activos (0) por defecto
                    Fila_Tabla.Item("activo") = False
                    Fila_Tabla.Item("fecha_ini") = Now
                    Fila_Tabla.Item("fecha_fin") = Now
                    ' Sunday's nro is 0 even though its row comes last; sorting by nro would move
                    ' it to the top.
                    Fila_Tabla.Item("nro") = 0
                Else
                    'Tiene horario los llena con los datos que encuentra
                    Fila_Tabla.Item("activo") = Tbl_Datos.Rows(0).Item("domact")
                    Fila_Tabla.Item("fecha_ini") = Tbl_Datos.Rows(0).Item("doming")
                    Fila_Tabla.Item("fecha_fin") = Tbl_Datos.Rows(0).Item("domsal")
                    Fila_Tabla.Item("nro") = 0
                End If
                Tbl_Paso.Rows.Add(Fila_Tabla)

            Else
                ' RETORNA UNA TABLA VERTICAL
                Tbl_Paso = Tbl_Datos.Copy
            End If

            ' Marking every row Unchanged means the caller's GetChanges or RowState checks on the
            ' returned table report only edits made after this method returns, not the rows added
            ' here.
            Tbl_Paso.AcceptChanges()
            Return Tbl_Paso

        Catch ex As Exception
            ' Only the message goes into the new Exception; the original exception type and stack
            ' trace are not kept, so callers can tell failures apart only by message text.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a schedule with the 21 basic weekday columns and the creation audit fields inside
    ''' the caller's transaction. Returns the new codigo_horario, or 0 when the insert did not
    ''' affect exactly one row. Nothing is committed or rolled back here, and Transaction must be
    ''' open on a connection to the same database.
    ''' </summary>
    Public Shared Function Nuevo(BE As BusinessEntities.Horario_BE, Transaction As DbTransaction) As Integer

        Dim Rdr_Datos As DbDataReader
        Dim Codigo_Horario As Integer
        Dim Str_Sql As String
        Dim Exito As Integer

        Dim Db_TelviZo As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Dbcmd_Comando As DbCommand

        Try
            ' ______________________________________________________________________
            '               BUSCANDO CORRELATIVO PARA ASIGNAR 
            Str_Sql = "SELECT TOP 1 codigo_horario " _
                    & "FROM m_horarios " _
                    & "ORDER BY codigo_horario DESC"
            ' The next code is the highest existing codigo_horario plus one, read through the
            ' caller's transaction; an empty table starts at 1. Example: if the largest code is
            ' 41, the new schedule gets 42.
            Dbcmd_Comando = Db_TelviZo.GetSqlStringCommand(Str_Sql)
            Dbcmd_Comando.CommandTimeout = 100000000
            ' Passing Transaction makes the reader run on that transaction's connection and inside
            ' it, so the read and the INSERT below belong to the same unit of work.
            Rdr_Datos = Db_TelviZo.ExecuteReader(Dbcmd_Comando, Transaction)
            Using (Rdr_Datos)
                If Rdr_Datos.HasRows Then
                    ' TOP 1 returns at most one row, so the loop body runs at most once; the + 1
                    ' is applied to the column value, converted at run time.
                    Do While Rdr_Datos.Read
                        Codigo_Horario = Rdr_Datos("codigo_horario") + 1
                    Loop
                Else
                    Codigo_Horario = 1
                End If
                ' The reader must be closed before the INSERT runs on the same connection; the
                ' Using block then disposes it too.
                Rdr_Datos.Close()
            End Using
            Str_Sql = ""
            ' The SELECT command is released here, and a new command is built for the INSERT.
            Dbcmd_Comando.Dispose()
            ' ______________________________________________________________________
            'GRABANDO EL NUEVO REGISTRO
            Str_Sql = "INSERT INTO m_horarios " _
                    & "(codigo_horario,lunact,luning,lunsal,maract,maring,marsal,mieact,mieing,miesal,jueact,jueing,juesal,vieact,vieing,viesal,sabact,sabing,sabsal,domact,doming,domsal," _
                    & "fecha_creacion,usuario_creacion,maquina_creacion) " _
                    & "VALUES " _
                    & "('" & Codigo_Horario & "'," _
                    & "'" & BE.LunAct & "'," _
                    & "" & IIf(BE.LunIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.LunIng) & "'") & "," _
                    & "" & IIf(BE.LunSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.LunSal) & "'") & "," _
                    & "'" & BE.MarAct & "'," _
                    & "" & IIf(BE.MarIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MarIng) & "'") & "," _
                    & "" & IIf(BE.MarSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MarSal) & "'") & "," _
                    & "'" & BE.MieAct & "'," _
                    & "" & IIf(BE.MieIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MieIng) & "'") & "," _
                    & "" & IIf(BE.MieSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MieSal) & "'") & "," _
                    & "'" & BE.JueAct & "'," _
                    & "" & IIf(BE.JueIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.JueIng) & "'") & "," _
                    & "" & IIf(BE.JueSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.JueSal) & "'") & "," _
                    & "'" & BE.VieAct & "'," _
                    & "" & IIf(BE.VieIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.VieIng) & "'") & "," _
                    & "" & IIf(BE.VieSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.VieSal) & "'") & "," _
                    & "'" & BE.SabAct & "'," _
                    & "" & IIf(BE.SabIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.SabIng) & "'") & "," _
                    & "" & IIf(BE.SabSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.SabSal) & "'") & "," _
                    & "'" & BE.DomAct & "'," _
                    & "" & IIf(BE.DomIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.DomIng) & "'") & "," _
                    & "" & IIf(BE.DomSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.DomSal) & "'") & "," _
                    & "'" & Definiciones.MiFecha(Now) & "'," _
                    & "'" & ConfigurationManager.AppSettings("usuario_id") & "'," _
                    & "'" & Definiciones.Maquina & "'" _
                    & " " _
                    & ")"
            ' Every value is placed directly in the SQL text. Flags go inside quotes. Each entry
            ' or exit time is either the literal NULL, when it equals Nothing (its type's
            ' default), or a quoted string from Definiciones.MiFecha. Then come the creation time,
            ' the usuario_id application setting and Definiciones.Maquina. IIf evaluates both of
            ' its arguments, so MiFecha is called even for values written as NULL. The name, the
            ' second weekday set, idauditoria and codigo_estado are not written, so they get the
            ' table's defaults or NULL.
            Dbcmd_Comando = Db_TelviZo.GetSqlStringCommand(Str_Sql)
            Dbcmd_Comando.CommandTimeout = 100000000
            Exito = Db_TelviZo.ExecuteNonQuery(Dbcmd_Comando, Transaction)
            ' ExecuteNonQuery returns the affected row count. Only exactly one counts as success;
            ' 0 tells the caller the insert did not take place even though no exception was
            ' raised.
            If Exito = 1 Then
                Nuevo = Codigo_Horario
            Else
                Nuevo = 0
            End If

        Catch ex As Exception
            ' The caller's transaction is left as it is; rolling it back after this exception is
            ' the caller's decision.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Self-contained insert. It opens its own connection and transaction, creates an audit record
    ''' for M_HORARIOS, logs movement 1 for it, reserves the next code under lock, and inserts the
    ''' full row, including the name, the second weekday set, idauditoria and codigo_estado. Returns
    ''' True only after Commit, and False after a rollback or when the audit steps fail.
    ''' </summary>
    Public Shared Function NuevoHorario(BE As BusinessEntities.Horario_BE) As Boolean

        Dim Rdr_Datos As DbDataReader
        Dim Codigo_Horario As Integer
        Dim Str_Sql As String
        Dim Exito As Integer

        Dim Db_TelviZo As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Dbcmd_Comando As DbCommand

        Dim Conexion As IDbConnection
        Dim Transaccion As IDbTransaction

        Try

            ' CreateConnection gives an unopened connection. The Using block disposes it on every
            ' exit path, including the Return statements inside it.
            Conexion = Db_TelviZo.CreateConnection
            Using Conexion

                Conexion.Open()
                ' Every command below passes this transaction, so the audit rows and the schedule
                ' row commit or roll back together.
                Transaccion = Conexion.BeginTransaction
                Try

                    ' Clearing IdAuditoria makes the following check always pass. Every insert
                    ' therefore asks Auditoria_DAO for a new audit id, whatever the caller had put
                    ' in BE, and the new id is stored back in BE.
                    BE.IdAuditoria = 0
                    If BE.IdAuditoria = 0 Then
                        'FORZARLO A UNO SI ES QUE LO HAN DENEGADO POR UACCESS
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_HORARIOS", Transaccion)
                    End If

                    ' When the audit id is not positive, or Nuevo_Movimientos returns False,
                    ' nothing below runs. The function returns its default False with no explicit
                    ' Commit or Rollback, and the transaction ends uncommitted when the connection
                    ' is disposed.
                    If BE.IdAuditoria > 0 Then
                        ' Movement code 1 is passed here, and 2 in ActualizaHorario.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "", Transaccion) Then

                            ' ______________________________________________________________________
                            '               BUSCANDO CORRELATIVO PARA ASIGNAR 
                            Str_Sql = "SELECT TOP 1 codigo_horario " _
                                & "FROM m_horarios WITH (UPDLOCK, HOLDLOCK) " _
                                & "ORDER BY codigo_horario DESC"
                            ' UPDLOCK with HOLDLOCK keeps the locks from this read until the
                            ' transaction ends. Two concurrent NuevoHorario calls therefore cannot
                            ' both read the same highest code: the second waits until the first
                            ' commits and then computes the next number. Example: with codes up to
                            ' 41, the first call inserts 42, and the waiting call then reads 42
                            ' and inserts 43.
                            Dbcmd_Comando = Db_TelviZo.GetSqlStringCommand(Str_Sql)
                            Dbcmd_Comando.CommandTimeout = 100000000
                            Rdr_Datos = Db_TelviZo.ExecuteReader(Dbcmd_Comando, Transaccion)
                            Using (Rdr_Datos)
                                ' Same maximum-plus-one rule as Nuevo; an empty table starts at 1.
                                If Rdr_Datos.HasRows Then
                                    Do While Rdr_Datos.Read
                                        Codigo_Horario = Rdr_Datos("codigo_horario") + 1
                                    Loop
                                Else
                                    Codigo_Horario = 1
                                End If
                                ' Closed here so the INSERT can reuse the connection.
                                Rdr_Datos.Close()
                            End Using
                            Str_Sql = ""
                            ' ______________________________________________________________________
                            ' GRABANDO EL NUEVO REGISTRO
                            Str_Sql = "INSERT INTO m_horarios " _
                                    & "(codigo_horario,horario,lunact," _
                                    & "luning,lunsal," _
                                    & "maract,maring,marsal," _
                                    & "mieact,mieing,miesal," _
                                    & "jueact,jueing,juesal," _
                                    & "vieact,vieing,viesal," _
                                    & "sabact,sabing,sabsal," _
                                    & "domact,doming,domsal," _
                                    & "fecha_creacion,usuario_creacion,maquina_creacion " _
                                    & ",lunract,lunring,lunrsal " _
                                    & ",marract,marring,marrsal " _
                                    & ",mieract,miering,miersal " _
                                    & ",jueract,juering,juersal " _
                                    & ",vieract,viering,viersal " _
                                    & ",sabract,sabring,sabrsal " _
                                    & ",domract,domring,domrsal" _
                                    & ", idauditoria, codigo_estado ) " _
                                    & "VALUES " _
                                    & "('" & Codigo_Horario & "'," _
                                    & "@horario," _
                                    & "'" & BE.LunAct & "'," _
                                    & "" & IIf(BE.LunIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.LunIng) & "'") & "," _
                                    & "" & IIf(BE.LunSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.LunSal) & "'") & "," _
                                    & "'" & BE.MarAct & "'," _
                                    & "" & IIf(BE.MarIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MarIng) & "'") & "," _
                                    & "" & IIf(BE.MarSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MarSal) & "'") & "," _
                                    & "'" & BE.MieAct & "'," _
                                    & "" & IIf(BE.MieIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MieIng) & "'") & "," _
                                    & "" & IIf(BE.MieSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MieSal) & "'") & "," _
                                    & "'" & BE.JueAct & "'," _
                                    & "" & IIf(BE.JueIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.JueIng) & "'") & "," _
                                    & "" & IIf(BE.JueSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.JueSal) & "'") & "," _
                                    & "'" & BE.VieAct & "'," _
                                    & "" & IIf(BE.VieIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.VieIng) & "'") & "," _
                                    & "" & IIf(BE.VieSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.VieSal) & "'") & "," _
                                    & "'" & BE.SabAct & "'," _
                                    & "" & IIf(BE.SabIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.SabIng) & "'") & "," _
                                    & "" & IIf(BE.SabSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.SabSal) & "'") & "," _
                                    & "'" & BE.DomAct & "'," _
                                    & "" & IIf(BE.DomIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.DomIng) & "'") & "," _
                                    & "" & IIf(BE.DomSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.DomSal) & "'") & "," _
                                    & "'" & Definiciones.MiFecha(Now) & "'," _
                                    & "'" & ConfigurationManager.AppSettings("usuario_id") & "'," _
                                    & "'" & Definiciones.Maquina & "'" _
                                    & ",'" & BE.LunRact & "'," _
                                    & "" & IIf(BE.LunRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.LunRIng) & "'") & "," _
                                    & "" & IIf(BE.LunRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.LunRSal) & "'") & "," _
                                    & " '" & BE.MarRAct & "'," _
                                    & "" & IIf(BE.MarRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MarRIng) & "'") & "," _
                                    & "" & IIf(BE.MarRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MarRSal) & "'") & "," _
                                    & " '" & BE.MieRAct & "'," _
                                    & "" & IIf(BE.MieRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MieRIng) & "'") & "," _
                                    & "" & IIf(BE.MieRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MieRSal) & "'") & "," _
                                    & " '" & BE.JueRAct & "'," _
                                    & "" & IIf(BE.JueRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.JueRIng) & "'") & "," _
                                    & "" & IIf(BE.JueRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.JueRSal) & "'") & "," _
                                    & " '" & BE.VieRAct & "'," _
                                    & "" & IIf(BE.VieRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.VieRIng) & "'") & "," _
                                    & "" & IIf(BE.VieRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.VieRSal) & "'") & "," _
                                    & " '" & BE.SabRAct & "'," _
                                    & "" & IIf(BE.SabRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.SabRIng) & "'") & "," _
                                    & "" & IIf(BE.SabRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.SabRSal) & "'") & "," _
                                    & " '" & BE.DomRAct & "'," _
                                    & "" & IIf(BE.DomRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.DomRIng) & "'") & "," _
                                    & "" & IIf(BE.DomRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.DomRSal) & "'") & "," _
                                    & "" & BE.IdAuditoria & ",'" & BE.CodigoEstado & "' )"

                            ' Only the schedule name is sent as a bound parameter (@horario). All
                            ' other values, formatted as in Nuevo, are part of the SQL text,
                            ' including the second weekday flags and times, idauditoria as a bare
                            ' number, and codigo_estado in quotes.
                            Dbcmd_Comando = Db_TelviZo.GetSqlStringCommand(Str_Sql)
                            ' If(BE.Horario, "") turns a Nothing name into an empty string, so
                            ' this call never writes NULL to the column.
                            Db_TelviZo.AddInParameter(Dbcmd_Comando, "@horario", DbType.String, If(BE.Horario, ""))
                            Dbcmd_Comando.CommandTimeout = 100000000
                            Exito = Db_TelviZo.ExecuteNonQuery(Dbcmd_Comando, Transaccion)
                            ' Any positive count commits. Zero rows rolls back, and the audit rows
                            ' written earlier are undone with it.
                            If Exito >= 1 Then
                                Transaccion.Commit()
                                Return True
                            Else
                                Transaccion.Rollback()
                                Return False
                            End If
                        End If
                    End If
                Catch Ex As Exception
                    ' Rolling back here undoes the audit record and the movement along with any
                    ' partial insert. The outer handler then wraps the exception once more,
                    ' keeping the same message.
                    Transaccion.Rollback()
                    Throw New Exception(Ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one schedule into a Horario_BE. filtro is only tested for Nothing: any other value,
    ''' even an empty string, adds the Campos_Empresa columns and fills the matching properties plus
    ''' IdAuditoria. An unknown code returns a Horario_BE whose Codigo_Horario is 0, so callers test
    ''' that field rather than Nothing.
    ''' </summary>
    Public Shared Function Obtener(Codigo_Horario As Integer, filtro As String) As BusinessEntities.Horario_BE

        Dim Str_Sql As String
        Dim Rdr_Datos As DbDataReader

        ' The IIf puts either nothing or the comma-prefixed Campos_Empresa list between the last
        ' weekday column and FROM, so both forms remain valid SQL.
        Str_Sql = "SELECT codigo_horario,horario," _
                & "lunact,luning,lunsal," _
                & "maract,maring,marsal," _
                & "mieact,mieing,miesal," _
                & "jueact,jueing,juesal," _
                & "vieact,vieing,viesal," _
                & "sabact,sabing,sabsal," _
                & "domact,doming,domsal " _
                & "" & IIf(IsNothing(filtro) = True, "", Campos_Empresa) & " " _
                & "FROM m_horarios " _
                & "WHERE codigo_horario='" & Codigo_Horario & "' "

        Dim Db_TelviZo As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Dbcmd_Comando As DbCommand = Db_TelviZo.GetSqlStringCommand(Str_Sql)

        Dim Horario As New BusinessEntities.Horario_BE

        Try
            Dbcmd_Comando.CommandTimeout = 100000000
            ' No transaction is passed, so this read runs outside any caller transaction.
            Rdr_Datos = Db_TelviZo.ExecuteReader(Dbcmd_Comando)

            Using (Rdr_Datos)
                If Rdr_Datos.HasRows Then
                    ' Each row read overwrites the same object, so if the query returned several
                    ' rows, the last one would win.
                    Do While Rdr_Datos.Read

                        ' Each NULL column maps to a fixed default: 0 for the code, "" for the
                        ' name, False for a flag, and Nothing for a time. Nuevo, NuevoHorario and
                        ' the two updates use the same Nothing test to write NULL, so a NULL time
                        ' survives a load followed by a save.
                        Horario.Codigo_Horario = IIf(IsDBNull(Rdr_Datos("codigo_horario")) = True, 0, Rdr_Datos("codigo_horario"))
                        Horario.Horario = IIf(IsDBNull(Rdr_Datos("horario")) = True, "", Rdr_Datos("horario"))
                        Horario.LunAct = IIf(IsDBNull(Rdr_Datos("lunact")) = True, False, Rdr_Datos("lunact"))
                        Horario.LunIng = IIf(IsDBNull(Rdr_Datos("luning")) = True, Nothing, Rdr_Datos("luning"))
                        Horario.LunSal = IIf(IsDBNull(Rdr_Datos("lunsal")) = True, Nothing, Rdr_Datos("lunsal"))

                        Horario.MarAct = IIf(IsDBNull(Rdr_Datos("maract")) = True, False, Rdr_Datos("maract"))
                        Horario.MarIng = IIf(IsDBNull(Rdr_Datos("maring")) = True, Nothing, Rdr_Datos("maring"))
                        Horario.MarSal = IIf(IsDBNull(Rdr_Datos("marsal")) = True, Nothing, Rdr_Datos("marsal"))

                        Horario.MieAct = IIf(IsDBNull(Rdr_Datos("mieact")) = True, False, Rdr_Datos("mieact"))
                        Horario.MieIng = IIf(IsDBNull(Rdr_Datos("mieing")) = True, Nothing, Rdr_Datos("mieing"))
                        Horario.MieSal = IIf(IsDBNull(Rdr_Datos("miesal")) = True, Nothing, Rdr_Datos("miesal"))

                        Horario.JueAct = IIf(IsDBNull(Rdr_Datos("jueact")) = True, False, Rdr_Datos("jueact"))
                        Horario.JueIng = IIf(IsDBNull(Rdr_Datos("jueing")) = True, Nothing, Rdr_Datos("jueing"))
                        Horario.JueSal = IIf(IsDBNull(Rdr_Datos("juesal")) = True, Nothing, Rdr_Datos("juesal"))

                        Horario.VieAct = IIf(IsDBNull(Rdr_Datos("vieact")) = True, False, Rdr_Datos("vieact"))
                        Horario.VieIng = IIf(IsDBNull(Rdr_Datos("vieing")) = True, Nothing, Rdr_Datos("vieing"))
                        Horario.VieSal = IIf(IsDBNull(Rdr_Datos("viesal")) = True, Nothing, Rdr_Datos("viesal"))

                        Horario.SabAct = IIf(IsDBNull(Rdr_Datos("sabact")) = True, False, Rdr_Datos("sabact"))
                        Horario.SabIng = IIf(IsDBNull(Rdr_Datos("sabing")) = True, Nothing, Rdr_Datos("sabing"))
                        Horario.SabSal = IIf(IsDBNull(Rdr_Datos("sabsal")) = True, Nothing, Rdr_Datos("sabsal"))

                        Horario.DomAct = IIf(IsDBNull(Rdr_Datos("domact")) = True, False, Rdr_Datos("domact"))
                        Horario.DomIng = IIf(IsDBNull(Rdr_Datos("doming")) = True, Nothing, Rdr_Datos("doming"))
                        Horario.DomSal = IIf(IsDBNull(Rdr_Datos("domsal")) = True, Nothing, Rdr_Datos("domsal"))

                        ' si se solicitan los campos de la empresa
                        If Not IsNothing(filtro) Then

                            ' These columns are in the reader only when Campos_Empresa was added
                            ' to the SELECT. This test must therefore match the IIf that built the
                            ' query, or reading the absent columns would fail.
                            Horario.LunRact = IIf(IsDBNull(Rdr_Datos("lunract")) = True, False, Rdr_Datos("lunract"))
                            Horario.LunRIng = IIf(IsDBNull(Rdr_Datos("lunring")) = True, Nothing, Rdr_Datos("lunring"))
                            Horario.LunRSal = IIf(IsDBNull(Rdr_Datos("lunrsal")) = True, Nothing, Rdr_Datos("lunrsal"))

                            Horario.MarRAct = IIf(IsDBNull(Rdr_Datos("marract")) = True, False, Rdr_Datos("marract"))
                            Horario.MarRIng = IIf(IsDBNull(Rdr_Datos("marring")) = True, Nothing, Rdr_Datos("marring"))
                            Horario.MarRSal = IIf(IsDBNull(Rdr_Datos("marrsal")) = True, Nothing, Rdr_Datos("marrsal"))

                            Horario.MieRAct = IIf(IsDBNull(Rdr_Datos("mieract")) = True, False, Rdr_Datos("mieract"))
                            Horario.MieRIng = IIf(IsDBNull(Rdr_Datos("miering")) = True, Nothing, Rdr_Datos("miering"))
                            Horario.MieRSal = IIf(IsDBNull(Rdr_Datos("miersal")) = True, Nothing, Rdr_Datos("miersal"))

                            Horario.JueRAct = IIf(IsDBNull(Rdr_Datos("jueract")) = True, False, Rdr_Datos("jueract"))
                            Horario.JueRIng = IIf(IsDBNull(Rdr_Datos("juering")) = True, Nothing, Rdr_Datos("juering"))
                            Horario.JueRSal = IIf(IsDBNull(Rdr_Datos("juersal")) = True, Nothing, Rdr_Datos("juersal"))

                            Horario.VieRAct = IIf(IsDBNull(Rdr_Datos("vieract")) = True, False, Rdr_Datos("vieract"))
                            Horario.VieRIng = IIf(IsDBNull(Rdr_Datos("viering")) = True, Nothing, Rdr_Datos("viering"))
                            Horario.VieRSal = IIf(IsDBNull(Rdr_Datos("viersal")) = True, Nothing, Rdr_Datos("viersal"))

                            Horario.SabRAct = IIf(IsDBNull(Rdr_Datos("sabract")) = True, False, Rdr_Datos("sabract"))
                            Horario.SabRIng = IIf(IsDBNull(Rdr_Datos("sabring")) = True, Nothing, Rdr_Datos("sabring"))
                            Horario.SabRSal = IIf(IsDBNull(Rdr_Datos("sabrsal")) = True, Nothing, Rdr_Datos("sabrsal"))

                            Horario.DomRAct = IIf(IsDBNull(Rdr_Datos("domract")) = True, False, Rdr_Datos("domract"))
                            Horario.DomRIng = IIf(IsDBNull(Rdr_Datos("domring")) = True, Nothing, Rdr_Datos("domring"))
                            Horario.DomRSal = IIf(IsDBNull(Rdr_Datos("domrsal")) = True, Nothing, Rdr_Datos("domrsal"))

                            ' IdAuditoria is read only in the filtro form; otherwise it keeps the
                            ' value a new Horario_BE starts with. This matters because
                            ' ActualizaHorario reuses a nonzero IdAuditoria instead of creating a
                            ' new audit record.
                            Horario.IdAuditoria = IIf(IsDBNull(Rdr_Datos("idauditoria")) = True, 0, Rdr_Datos("idauditoria"))

                        End If

                    Loop
                Else
                    ' Marks the schedule as not found; the other properties keep their initial
                    ' values.
                    Horario.Codigo_Horario = 0
                End If
                ' Returning inside Using still disposes the reader first.
                Return Horario
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Updates the 21 basic weekday columns and the update audit fields of BE.Codigo_Horario inside
    ''' the caller's transaction. The name, the second weekday set, codigo_estado and idauditoria
    ''' are left untouched. Returns True only when exactly one row changed, so an unknown code gives
    ''' False; Commit or Rollback stays with the caller.
    ''' </summary>
    Public Shared Function Actualiza(BE As BusinessEntities.Horario_BE, Transaction As DbTransaction) As Boolean

        Dim Exito As Integer

        ' Values are formatted as in Nuevo: NULL for a time equal to Nothing, otherwise a quoted
        ' MiFecha string. The update is stamped with the current time, the usuario_id setting and
        ' Definiciones.Maquina.
        Dim Str_Sql As String = "UPDATE m_horarios SET " _
                        & "lunact='" & BE.LunAct & "'," _
                        & "luning=" & IIf(BE.LunIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.LunIng) & "'") & "," _
                        & "lunsal=" & IIf(BE.LunSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.LunSal) & "'") & "," _
                        & "maract='" & BE.MarAct & "'," _
                        & "maring=" & IIf(BE.MarIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MarIng) & "'") & "," _
                        & "marsal=" & IIf(BE.MarSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MarSal) & "'") & "," _
                        & "mieact='" & BE.MieAct & "'," _
                        & "mieing=" & IIf(BE.MieIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MieIng) & "'") & "," _
                        & "miesal=" & IIf(BE.MieSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MieSal) & "'") & "," _
                        & "jueact='" & BE.JueAct & "'," _
                        & "jueing=" & IIf(BE.JueIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.JueIng) & "'") & "," _
                        & "juesal=" & IIf(BE.JueSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.JueSal) & "'") & "," _
                        & "vieact='" & BE.VieAct & "'," _
                        & "vieing=" & IIf(BE.VieIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.VieIng) & "'") & "," _
                        & "viesal=" & IIf(BE.VieSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.VieSal) & "'") & "," _
                        & "sabact='" & BE.SabAct & "'," _
                        & "sabing=" & IIf(BE.SabIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.SabIng) & "'") & "," _
                        & "sabsal=" & IIf(BE.SabSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.SabSal) & "'") & "," _
                        & "domact='" & BE.DomAct & "'," _
                        & "doming=" & IIf(BE.DomIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.DomIng) & "'") & "," _
                        & "domsal=" & IIf(BE.DomSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.DomSal) & "'") & "," _
                        & "fecha_actualiza='" & Definiciones.MiFecha(Now) & "'," _
                        & "usuario_actualiza='" & ConfigurationManager.AppSettings("usuario_id") & "'," _
                        & "maquina_actualiza='" & Definiciones.Maquina & "'" _
                        & "WHERE codigo_horario='" & BE.Codigo_Horario & "' "

        Dim Db_TelviZo As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Dbcmd_Comando As DbCommand = Db_TelviZo.GetSqlStringCommand(Str_Sql)

        Try
            Dbcmd_Comando.CommandTimeout = 100000000
            Exito = Db_TelviZo.ExecuteNonQuery(Dbcmd_Comando, Transaction)
            ' Zero rows (no such code) returns False without an exception, and the caller decides
            ' whether to roll back.
            If Exito = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Self-contained update of every editable column, including the name, the second weekday set
    ''' and codigo_estado, under its own transaction and with audit movement 2. Unlike NuevoHorario,
    ''' it keeps a nonzero IdAuditoria from BE, so a schedule loaded through Obtener with filtro set
    ''' keeps using its existing audit record. Only a zero id makes it create a new one.
    ''' </summary>
    Public Shared Function ActualizaHorario(BE As BusinessEntities.Horario_BE) As Boolean

        Dim Str_Sql As String = ""
        Dim Dbcmd_Comando As DbCommand

        Dim Db_TelviZo As Database = New SqlDatabase(BusinessEntities.General.Conexion)

        Dim Conexion As DbConnection
        Dim Transaccion As DbTransaction

        Try

            Conexion = Db_TelviZo.CreateConnection
            Using Conexion

                Conexion.Open()
                Transaccion = Conexion.BeginTransaction
                Try

                    ' Zero means BE carries no audit record yet, for example one loaded by Obtener
                    ' without filtro. A new record is created and stored in BE before the movement
                    ' is logged.
                    If BE.IdAuditoria = 0 Then
                        'FORZARLO A UNO SI ES QUE LO HAN DENEGADO POR UACCESS
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_HORARIOS", Transaccion)
                    End If

                    ' Same fall-through as NuevoHorario: a non-positive id or a failed movement
                    ' returns False, and neither Commit nor Rollback is called here.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, "", Transaccion) Then

                            'Armando la sentencia
                            Str_Sql = "UPDATE m_horarios SET " _
                                    & "horario=@horario," _
                                    & "lunact='" & BE.LunAct & "'," _
                                    & "luning=" & IIf(BE.LunIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.LunIng) & "'") & "," _
                                    & "lunsal=" & IIf(BE.LunSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.LunSal) & "'") & "," _
                                    & "maract='" & BE.MarAct & "'," _
                                    & "maring=" & IIf(BE.MarIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MarIng) & "'") & "," _
                                    & "marsal=" & IIf(BE.MarSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MarSal) & "'") & "," _
                                    & "mieact='" & BE.MieAct & "'," _
                                    & "mieing=" & IIf(BE.MieIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MieIng) & "'") & "," _
                                    & "miesal=" & IIf(BE.MieSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MieSal) & "'") & "," _
                                    & "jueact='" & BE.JueAct & "'," _
                                    & "jueing=" & IIf(BE.JueIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.JueIng) & "'") & "," _
                                    & "juesal=" & IIf(BE.JueSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.JueSal) & "'") & "," _
                                    & "vieact='" & BE.VieAct & "'," _
                                    & "vieing=" & IIf(BE.VieIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.VieIng) & "'") & "," _
                                    & "viesal=" & IIf(BE.VieSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.VieSal) & "'") & "," _
                                    & "sabact='" & BE.SabAct & "'," _
                                    & "sabing=" & IIf(BE.SabIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.SabIng) & "'") & "," _
                                    & "sabsal=" & IIf(BE.SabSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.SabSal) & "'") & "," _
                                    & "domact='" & BE.DomAct & "'," _
                                    & "doming=" & IIf(BE.DomIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.DomIng) & "'") & "," _
                                    & "domsal=" & IIf(BE.DomSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.DomSal) & "'") & "," _
                                    & "lunract='" & BE.LunRact & "'," _
                                    & "lunring=" & IIf(BE.LunRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.LunRIng) & "'") & "," _
                                    & "lunrsal=" & IIf(BE.LunRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.LunRSal) & "'") & "," _
                                    & "marract='" & BE.MarRAct & "'," _
                                    & "marring=" & IIf(BE.MarRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MarRIng) & "'") & "," _
                                    & "marrsal=" & IIf(BE.MarRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MarRSal) & "'") & "," _
                                    & "mieract='" & BE.MieRAct & "'," _
                                    & "miering=" & IIf(BE.MieRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MieRIng) & "'") & "," _
                                    & "miersal=" & IIf(BE.MieRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.MieRSal) & "'") & "," _
                                    & "jueract='" & BE.JueRAct & "'," _
                                    & "juering=" & IIf(BE.JueRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.JueRIng) & "'") & "," _
                                    & "juersal=" & IIf(BE.JueRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.JueRSal) & "'") & "," _
                                    & "vieract='" & BE.VieRAct & "'," _
                                    & "viering=" & IIf(BE.VieRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.VieRIng) & "'") & "," _
                                    & "viersal=" & IIf(BE.VieRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.VieRSal) & "'") & "," _
                                    & "sabract='" & BE.SabRAct & "'," _
                                    & "sabring=" & IIf(BE.SabRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.SabRIng) & "'") & "," _
                                    & "sabrsal=" & IIf(BE.SabRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.SabRSal) & "'") & "," _
                                    & "domract='" & BE.DomRAct & "'," _
                                    & "domring=" & IIf(BE.DomRIng = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.DomRIng) & "'") & "," _
                                    & "domrsal=" & IIf(BE.DomRSal = Nothing, "NULL", "'" & Definiciones.MiFecha(BE.DomRSal) & "'") & "," _
                                    & "codigo_estado='" & BE.CodigoEstado & "'," _
                                    & "fechamod='" & Definiciones.MiFecha(Now) & "'," _
                                    & "fecha_actualiza='" & Definiciones.MiFecha(Now) & "'," _
                                    & "usuario_actualiza='" & ConfigurationManager.AppSettings("usuario_id") & "'," _
                                    & "maquina_actualiza='" & Definiciones.Maquina & "', idauditoria=" & BE.IdAuditoria & " " _
                                    & "WHERE codigo_horario='" & BE.Codigo_Horario & "' "

                            ' Only the name is a bound parameter. The current idauditoria is
                            ' written to the row, and fechamod and fecha_actualiza both get a
                            ' MiFecha(Now) value, with Now read once for each.
                            Dbcmd_Comando = Db_TelviZo.GetSqlStringCommand(Str_Sql)
                            Db_TelviZo.AddInParameter(Dbcmd_Comando, "@horario", DbType.String, If(BE.Horario, ""))
                            Dbcmd_Comando.CommandTimeout = 100000000
                            ' Exactly one row must change. An unknown code changes none, so the
                            ' transaction, including the audit movement just logged, is rolled
                            ' back and False is returned.
                            If Db_TelviZo.ExecuteNonQuery(Dbcmd_Comando, Transaccion) = 1 Then
                                Transaccion.Commit()
                                Return True
                            Else
                                Transaccion.Rollback()
                                Return False
                            End If
                        End If
                    End If
                Catch Ex As Exception
                    ' Rolling back before rethrowing keeps the audit movement from outliving a
                    ' failed update.
                    Transaccion.Rollback()
                    Throw New Exception(Ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the code and name of schedules whose codigo_estado is '01', in whatever order the
    ''' server returns them; every other state is excluded. The result is the first table of the
    ''' DataSet, empty when no schedule matches.
    ''' </summary>
    Public Shared Function ListarHorarios() As DataTable

        Dim Db_TelviZo As Database
        Dim Dbcmd_Comando As DbCommand
        Dim Str_Sql As String

        Str_Sql = "SELECT codigo_horario, horario FROM M_HORARIOS where CODIGO_ESTADO ='01' "

        Db_TelviZo = New SqlDatabase(BusinessEntities.General.Conexion)
        Dbcmd_Comando = Db_TelviZo.GetSqlStringCommand(Str_Sql)

        Try
            Dbcmd_Comando.CommandTimeout = 100000000
            Return Db_TelviZo.ExecuteDataSet(Dbcmd_Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

End Class
