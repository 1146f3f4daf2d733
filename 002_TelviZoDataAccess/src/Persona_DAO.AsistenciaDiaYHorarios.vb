Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary
Imports Newtonsoft.Json
Imports Newtonsoft

Partial Public Class Persona_DAO

    ''' <summary>
    ''' Builds one attendance row per person and date from the entry ('E') and exit ('S') marks in
    ''' INGRESO_SALIDA_TRABAJADOR. Each row adds the worker's company, gerencia, area, cargo and
    ''' hire date, and the first result table is returned. ingreso is the earliest 'E' time and
    ''' salida the latest 'S' time as hh:mm, or '' when no such mark exists. Every time column comes
    ''' from correlated subqueries keyed on the outer idpersona and fecha, so SELECT DISTINCT folds
    ''' all mark rows of one day into a single row.
    ''' </summary>
    Public Shared Function listaRegAsistenciaDia(ByVal filtro As String) As DataTable
        ' strSQL is assembled in order: select list, FROM with joins, optional filter, ordering.
        ' The last column, tardanzas, evaluates one inner expression twice. That expression gives
        ' 'NO MARCÓ INGRESO' with no 'E' mark, '' when the first entry hour is below 9, and
        ' otherwise the earliest mark of the day of either kind minus 09:00 as hh:mm. An inner
        ' result of '00:00' becomes ''. Entry 09:20 gives 00:20; 09:00 and 08:50 both give ''.
        Dim strSQL As String
        Dim cmd As DbCommand
        Dim db As SqlDatabase

        ' SET DATEFIRST 1 runs in the same batch, so datepart(weekday) returns 1 for Monday,
        ' matching the LUNES..DOMINGO CASE; it also sets where datepart(week) starts each semana.
        ' horas_trabajadas subtracts the first 'E' from the last 'S', both rebuilt as datetimes
        ' from hh:mm and reformatted with style 108. Entry 08:15 and exit 17:45 give 09:30, so
        ' horas_trabajadas1 = 9, minutos_trabajados = 30 and total_horas = 9 + 30/60 = 9.5. A
        ' missing mark makes the subtraction NULL, so every duration becomes '00:00' or 0.
        strSQL = "SET DATEFIRST 1;select distinct fecha ,numero_identidad ,persona ,d.empresa, c.gerencia, e.area, f.cargo ,c.fecha_ingreso ,semana = datepart(week,fecha) " &
        ",dia_semana=case datepart(weekday,fecha) " &
               " when 1 then 'LUNES'" &
                " when 2 then 'MARTES'" &
               " when 3 then 'MIERCOLES'" &
            " when 4 then 'JUEVES'" &
            " when 5 then 'VIERNES'" &
            " when 6 then 'SABADO'" &
            " when 7 then 'DOMINGO' End" &
            " ,ingreso=isnull((select top 1 convert( varchar(5), hora,108) from INGRESO_SALIDA_TRABAJADOR with(nolock) where entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc),'')" &
            " ,salida=isnull((select top 1  convert(varchar(5), hora,108) from INGRESO_SALIDA_TRABAJADOR with(nolock) " &
            " where entrada_salida='S' and idpersona=a.idpersona" &
            " and fecha=a.fecha order by hora desc),'')" &
            " ,horas_trabajadas= isnull(convert(varchar(5),(select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock) " &
            " where  entrada_salida='S' and idpersona=a.idpersona" &
            " and fecha=a.fecha order by hora desc) " &
            " - (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock) " &
            " where  entrada_salida='E' and idpersona=a.idpersona" &
            " and fecha=a.fecha order by hora asc) " &
            " ,108),'00:00')" &
        " , total_horas = (datepart( hour, (CAST( ( isnull(convert(varchar(5),(select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='S' and idpersona=a.idpersona and fecha=a.fecha order by hora desc) " &
            " - (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc) " &
            " ,108),'00:00') ) AS time ) ) ) )" &
            " + ((CAST(" &
            " (datepart( minute, (CAST( ( isnull(convert(varchar(5),(select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='S' and idpersona=a.idpersona and fecha=a.fecha order by hora desc) " &
            " - (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc) " &
            " ,108),'00:00') ) AS time ) ) ) ) AS DECIMAL ) ) / 60) " &
            ",horas_trabajadas1=" &
            " datepart( hour, (CAST( ( isnull(convert(varchar(5),(select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='S' and idpersona=a.idpersona and fecha=a.fecha order by hora desc) " &
            " - (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc) " &
            " ,108),'00:00') ) AS time ) ) )" &
            ",minutos_trabajados =" &
            " datepart( minute, (CAST( ( isnull(convert(varchar(5),(select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='S' and idpersona=a.idpersona and fecha=a.fecha order by hora desc) " &
            " - (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc) " &
            " ,108),'00:00') ) AS time ) ) )" &
            " ,tardanzas = CASE WHEN ( CASE isnull((select top 1 convert( varchar(5), hora,108) from INGRESO_SALIDA_TRABAJADOR with(nolock) where entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc),'') WHEN '' THEN 'NO MARCÓ INGRESO' ELSE CASE WHEN (datepart(hour, (CAST( ( isnull(convert(	varchar(5),	(select top 1 (	case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end)" &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc) " &
            " ,108),	'00:00') ) AS time ) ) )) < 9 THEN '' ELSE ( isnull( convert( varchar(5), (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  idpersona=a.idpersona and fecha=a.fecha order by hora asc) - ('09:00') " &
            " ,108),'00:00') ) END END ) = '00:00' THEN '' ELSE ( CASE isnull((select top 1 convert( varchar(5), hora,108) from INGRESO_SALIDA_TRABAJADOR with(nolock) where entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc),'') WHEN '' THEN 'NO MARCÓ INGRESO' ELSE CASE WHEN (datepart(hour, (CAST( ( isnull(convert(	varchar(5),	(select top 1 (	case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end)" &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc) " &
            " ,108),	'00:00') ) AS time ) ) )) < 9 THEN '' ELSE ( isnull( convert( varchar(5), (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  idpersona=a.idpersona and fecha=a.fecha order by hora asc) - ('09:00') " &
            " ,108),'00:00') ) END END ) END"

        ' The derived table personas pairs each idpersona that has marks with its numero_identidad
        ' and name from m_personas, and is joined back to every mark row a. The worker, company,
        ' area and cargo joins are LEFT joins, so a person without a M_PERSONAS_TRABAJADOR row
        ' still appears with NULL labels.
        strSQL = strSQL + " from (select  distinct a.idpersona ,numero_identidad ,b.persona from INGRESO_SALIDA_TRABAJADOR a with(nolock) inner join m_personas b with(nolock) on a.idpersona = b.idpersona ) as personas  inner join INGRESO_SALIDA_TRABAJADOR " &
            " a with(nolock) on a.idpersona = personas.idpersona left join m_sucursales b with(nolock) on a.idsucursal = b.idsucursal" &
            " LEFT JOIN M_PERSONAS_TRABAJADOR C WITH (NOLOCK) ON A.IDPERSONA = C.IDPERSONA" &
            " LEFT JOIN EMPRESAS D WITH (NOLOCK) ON C.IDEMPRESA = D.IDEMPRESA" &
            " LEFT JOIN M_PERSONAS_TRABAJADOR_AREA E WITH (NOLOCK) ON C.IDAREA = E.IDAREA" &
            " LEFT JOIN M_PERSONAS_TRABAJADOR_CARGO F WITH (NOLOCK) ON C.IDCARGO = F.IDCARGO "

        ' filtro is appended after WHERE 1 = 1, so a non-empty filter must begin with a connector
        ' such as AND and may refer to the aliases a, b, c, d, e, f or personas. An empty filter
        ' omits the WHERE entirely.
        If filtro <> "" Then
            strSQL = strSQL & " WHERE 1 = 1 " & filtro & " "
        End If

        ' The ordinal 4 refers to the fourth select column, d.empresa, so rows sort by name, then
        ' date, then company.
        strSQL = strSQL + " order by persona,fecha,4 asc "
        ' A new SqlDatabase is built from General.Conexion on every call; ExecuteDataSet opens and
        ' closes its own connection.
        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            ' CommandTimeout is in seconds, so this value lets the query run for as long as the
            ' server takes.
            cmd.CommandTimeout = 100000000
            Dim dsListado As DataSet = db.ExecuteDataSet(cmd)
            Return dsListado.Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the message; the original exception
            ' type and stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same per-person, per-day attendance report as listaRegAsistenciaDia, but each row also
    ''' carries the branch name from m_sucursales. Because sucursal is part of the DISTINCT key, a
    ''' person who marked in two branches on one date yields two rows with identical time columns.
    ''' </summary>
    Public Shared Function listaRegAsistenciaDiaSucursal(ByVal filtro As String) As DataTable
        Dim strSQL As String
        Dim cmd As DbCommand
        Dim db As SqlDatabase

        ' Differs from the daily query only in the select list: sucursal replaces semana. Every
        ' ingreso, salida, duration and tardanzas subquery is still keyed only on person and date,
        ' not on branch.
        strSQL = "SET DATEFIRST 1;select distinct fecha ,numero_identidad ,persona ,d.empresa, c.gerencia, e.area, f.cargo ,c.fecha_ingreso ,sucursal " &
        ",dia_semana=case datepart(weekday,fecha) " &
               " when 1 then 'LUNES'" &
                " when 2 then 'MARTES'" &
               " when 3 then 'MIERCOLES'" &
            " when 4 then 'JUEVES'" &
            " when 5 then 'VIERNES'" &
            " when 6 then 'SABADO'" &
            " when 7 then 'DOMINGO' End" &
            " ,ingreso=isnull((select top 1 convert( varchar(5), hora,108) from INGRESO_SALIDA_TRABAJADOR with(nolock) where entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc),'')" &
            " ,salida=isnull((select top 1  convert(varchar(5), hora,108) from INGRESO_SALIDA_TRABAJADOR with(nolock) " &
            " where entrada_salida='S' and idpersona=a.idpersona" &
            " and fecha=a.fecha order by hora desc),'')" &
            " ,horas_trabajadas= isnull(convert(varchar(5),(select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock) " &
            " where  entrada_salida='S' and idpersona=a.idpersona" &
            " and fecha=a.fecha order by hora desc) " &
            " - (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock) " &
            " where  entrada_salida='E' and idpersona=a.idpersona" &
            " and fecha=a.fecha order by hora asc) " &
            " ,108),'00:00')" &
        " , total_horas = (datepart( hour, (CAST( ( isnull(convert(varchar(5),(select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='S' and idpersona=a.idpersona and fecha=a.fecha order by hora desc) " &
            " - (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc) " &
            " ,108),'00:00') ) AS time ) ) ) )" &
            " + ((CAST(" &
            " (datepart( minute, (CAST( ( isnull(convert(varchar(5),(select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='S' and idpersona=a.idpersona and fecha=a.fecha order by hora desc) " &
            " - (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc) " &
            " ,108),'00:00') ) AS time ) ) ) ) AS DECIMAL ) ) / 60) " &
            ",horas_trabajadas1=" &
            " datepart( hour, (CAST( ( isnull(convert(varchar(5),(select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='S' and idpersona=a.idpersona and fecha=a.fecha order by hora desc) " &
            " - (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc) " &
            " ,108),'00:00') ) AS time ) ) )" &
            ",minutos_trabajados =" &
            " datepart( minute, (CAST( ( isnull(convert(varchar(5),(select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='S' and idpersona=a.idpersona and fecha=a.fecha order by hora desc) " &
            " - (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc) " &
            " ,108),'00:00') ) AS time ) ) )" &
            " ,tardanzas = CASE WHEN ( CASE isnull((select top 1 convert( varchar(5), hora,108) from INGRESO_SALIDA_TRABAJADOR with(nolock) where entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc),'') WHEN '' THEN 'NO MARCÓ INGRESO' ELSE CASE WHEN (datepart(hour, (CAST( ( isnull(convert(	varchar(5),	(select top 1 (	case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end)" &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc) " &
            " ,108),	'00:00') ) AS time ) ) )) < 9 THEN '' ELSE ( isnull( convert( varchar(5), (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  idpersona=a.idpersona and fecha=a.fecha order by hora asc) - ('09:00') " &
            " ,108),'00:00') ) END END ) = '00:00' THEN '' ELSE ( CASE isnull((select top 1 convert( varchar(5), hora,108) from INGRESO_SALIDA_TRABAJADOR with(nolock) where entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc),'') WHEN '' THEN 'NO MARCÓ INGRESO' ELSE CASE WHEN (datepart(hour, (CAST( ( isnull(convert(	varchar(5),	(select top 1 (	case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end)" &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  entrada_salida='E' and idpersona=a.idpersona and fecha=a.fecha order by hora asc) " &
            " ,108),	'00:00') ) AS time ) ) )) < 9 THEN '' ELSE ( isnull( convert( varchar(5), (select top 1 (case when isnull(hora,'')='' then '1900-01-01 00:00:00.000' else convert(datetime,convert(varchar(5), hora,108)) end) " &
            " from INGRESO_SALIDA_TRABAJADOR with(nolock)  where  idpersona=a.idpersona and fecha=a.fecha order by hora asc) - ('09:00') " &
            " ,108),'00:00') ) END END ) END"

        ' Alias b is the branch table; its sucursal column is what separates rows per branch in
        ' this variant.
        strSQL = strSQL + " from (select  distinct a.idpersona ,numero_identidad ,b.persona from INGRESO_SALIDA_TRABAJADOR a with(nolock) inner join m_personas b with(nolock) on a.idpersona = b.idpersona ) as personas  inner join INGRESO_SALIDA_TRABAJADOR " &
            " a with(nolock) on a.idpersona = personas.idpersona left join m_sucursales b with(nolock) on a.idsucursal = b.idsucursal" &
            " LEFT JOIN M_PERSONAS_TRABAJADOR C WITH (NOLOCK) ON A.IDPERSONA = C.IDPERSONA" &
            " LEFT JOIN EMPRESAS D WITH (NOLOCK) ON C.IDEMPRESA = D.IDEMPRESA" &
            " LEFT JOIN M_PERSONAS_TRABAJADOR_AREA E WITH (NOLOCK) ON C.IDAREA = E.IDAREA" &
            " LEFT JOIN M_PERSONAS_TRABAJADOR_CARGO F WITH (NOLOCK) ON C.IDCARGO = F.IDCARGO "

        ' Same filter rule as the daily report: a non-empty filtro must start with a connector
        ' because it follows WHERE 1 = 1.
        If filtro <> "" Then
            strSQL = strSQL & " WHERE 1 = 1 " & filtro & " "
        End If

        ' Column 4 is again d.empresa, since sucursal was added at the end of the fixed columns.
        strSQL = strSQL + " order by persona,fecha,4 asc "
        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Dim dsListado As DataSet = db.ExecuteDataSet(cmd)
            Return dsListado.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns the persona name for an id, or "" when no row matches or the stored name is NULL.
    ''' </summary>
    Public Shared Function Obtener_Persona(ByVal idPersona As Integer) As String

        Dim strSQL As String
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        ' idPersona is an Integer, so the concatenated value is always a plain number.
        strSQL = "SELECT a.persona " &
                 "FROM m_personas a  WITH (NOLOCK) " &
                 "WHERE a.idpersona = " & idPersona

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                ' When several rows come back, each read overwrites the function's value, so the
                ' last row wins. With rows present, the result is that assigned value once the
                ' reader is disposed.
                If dr.HasRows Then
                    While dr.Read
                        ' IIf evaluates both branches and returns Object; the result is converted
                        ' to String when assigned to the function's value.
                        Obtener_Persona = IIf(IsDBNull(dr("persona")), "", dr("persona"))
                    End While
                Else
                    Return ""
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Lists every schedule assignment in m_personas_horarios with the worker's name, identity
    ''' document type, number and schedule description.
    ''' </summary>
    Public Shared Function ListarAsignacionHorario() As DataTable
        Dim strSQL As String
        Dim cmd As DbCommand
        Dim db As SqlDatabase

        ' The inner joins drop assignments whose person, document type or CODIGO_HORARIO has no
        ' match. The filter keeps only people with a tipo_persona 3 row, and a person with several
        ' such rows appears once per row.
        strSQL = "select c.idpersona, a.persona as trabajador, d.IDENTIDAD as tipodocumento, numero_identidad , e.horario, c.idauditoria , c.codigo_horario  from m_personas_horarios c  WITH (NOLOCK) " &
                " inner join  m_personas a  WITH (NOLOCK) on c.IDPERSONA = a.IDPERSONA " &
                " inner join m_personas_tipo b  WITH (NOLOCK) on a.idpersona = b.idpersona " &
                " inner join M_TIPO_IDENTIDAD d  WITH (NOLOCK) on a.TIPO_IDENTIDAD = d.TIPO_IDENTIDAD " &
                " inner join M_HORARIOS e  WITH (NOLOCK) on e.CODIGO_HORARIO = c.CODIGO_HORARIO " &
                " where tipo_persona=3 "

        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim dsListado As DataSet = db.ExecuteDataSet(cmd)
            Return dsListado.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Changes a person's schedule inside one transaction, together with an audit movement. Returns
    ''' True only when the audit steps succeed and at least one row is updated; otherwise it rolls
    ''' back and returns False.
    ''' </summary>
    Public Shared Function Actualiza_Personas_Horarios(ByVal BE As Persona_BE.personas_horarios) As Boolean
        Dim strSQL As String
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim trans As DbTransaction
        db = New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                trans = cn.BeginTransaction
                Try
                    ' The new audit id is written into the caller's BE object and stays there even
                    ' if the transaction is rolled back later.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_PERSONAS_HORARIOS", trans)
                    End If
                    ' A value of 0 or less from Auditoria_DAO.Nuevo skips the update and falls
                    ' through to the rollback.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "ACTUALIZANDO M_PERSONAS_HORARIOS", trans) Then
                            ' The update is keyed on IDPERSONA alone, so every schedule row of
                            ' that person gets the new CODIGO_HORARIO, DNI and IDAUDITORIA.
                            strSQL = "update M_PERSONAS_HORARIOS set  " &
                                     "CODIGO_HORARIO = " & BE.Codigo_Horario & ", " &
                                      "DNI = @DNI, " &
                                      "IDAUDITORIA =" & BE.IdAuditoria &
                                      " where IDPERSONA = " & BE.IdPersona
                            cmd = db.GetSqlStringCommand(strSQL)
                            ' A Nothing DNI is stored as an empty string.
                            db.AddInParameter(cmd, "@DNI", DbType.String, If(BE.DNI, ""))
                            cmd.CommandTimeout = 100000000
                            ' Zero affected rows, for example a person with no schedule row yet,
                            ' leaves the transaction uncommitted and ends in the rollback below.
                            If db.ExecuteNonQuery(cmd, trans) >= 1 Then
                                trans.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached whenever any audit step or the update did not succeed; the
                    ' connection is disposed afterwards by the Using block.
                    trans.Rollback()
                    Return False
                Catch ex As Exception
                    ' Any failure inside the transaction undoes the audit rows as well as the
                    ' schedule change before the exception is rethrown.
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a schedule assignment for a person under the same audit-then-write transaction pattern
    ''' as Actualiza_Personas_Horarios. The audit movement text differs, but the movement type is
    ''' the same 1.
    ''' </summary>
    Public Shared Function Nuevo_Personas_Horarios(ByVal BE As Persona_BE.personas_horarios) As Boolean
        Dim strSQL As String
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim trans As DbTransaction
        db = New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                trans = cn.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_PERSONAS_HORARIOS", trans)
                    End If
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, "INSERTANDO M_PERSONAS_HORARIOS", trans) Then
                            ' IdPersona, Codigo_Horario and IdAuditoria are concatenated as
                            ' numbers; only DNI travels as a parameter.
                            strSQL = "INSERT INTO M_PERSONAS_HORARIOS ( IDPERSONA, CODIGO_HORARIO, DNI, IDAUDITORIA " &
                                        ") VALUES (" &
                                        BE.IdPersona & "," &
                                        BE.Codigo_Horario & " ," &
                                        "@DNI," &
                                        BE.IdAuditoria & "); "
                            cmd = db.GetSqlStringCommand(strSQL)
                            db.AddInParameter(cmd, "@DNI", DbType.String, If(BE.DNI, ""))
                            cmd.CommandTimeout = 100000000
                            ' The insert affects one row on success; an insert that fails raises
                            ' an exception, which the catch block rolls back.
                            If db.ExecuteNonQuery(cmd, trans) >= 1 Then
                                trans.Commit()
                                Return True
                            End If
                        End If
                    End If
                    trans.Rollback()
                    Return False
                Catch ex As Exception
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows matching both idpersona and codigo_horario; the table is empty when that
    ''' pair is not assigned.
    ''' </summary>
    Public Shared Function Listar_Personas_Horarios_X_Key(ByVal BE As Persona_BE.personas_horarios) As DataTable
        Dim strSQL As String
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        strSQL = "select idpersona, codigo_horario from M_PERSONAS_HORARIOS  WITH (NOLOCK) where idpersona =" & BE.IdPersona &
                " and codigo_horario =" & BE.Codigo_Horario
        db = New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(strSQL)
        Try
            cmd.CommandTimeout = 100000000
            Dim dsListado As DataSet = db.ExecuteDataSet(cmd)
            Return dsListado.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes one person/schedule pair with no audit record. Returns False and rolls back when
    ''' nothing matched.
    ''' </summary>
    Public Shared Function Eliminar_Personas_Horarios(ByVal idpersona As Integer, ByVal codigoHorario As Integer) As Boolean
        Dim strSQL As String
        Dim cmd As DbCommand
        Dim db As SqlDatabase
        Dim trans As DbTransaction
        db = New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                trans = cn.BeginTransaction
                Try
                    strSQL = "delete from M_PERSONAS_HORARIOS  where IDPERSONA = " & idpersona &
                                " and  CODIGO_HORARIO =  " & codigoHorario
                    cmd = db.GetSqlStringCommand(strSQL)
                    cmd.CommandTimeout = 100000000
                    ' Commit happens only when at least one row was deleted.
                    If db.ExecuteNonQuery(cmd, trans) >= 1 Then
                        trans.Commit()
                        Return True
                    End If
                    trans.Rollback()
                    Return False
                Catch ex As Exception
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
