' Reads membership payment movements and class attendance from SQL Server through the Enterprise
' Library data block and returns them as DataTables. Each shared function opens a SqlDatabase on
' General.Conexion. It binds the company code from app settings and date bounds formatted by
' Definiciones.MiFecha, then takes the first table of the result set. The movements report also
' reworks the fetched rows in memory: it folds each '000' payment row into the '001' rows of the
' same membership and admission, then removes the '000' rows. Any failure is rethrown as a plain
' Exception that keeps only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration

Public Class Con_Matricula_DAO
    ''' <summary>
    ''' Returns payment movements of memberships dated in the range, with '000' amounts already
    ''' spread over the matching '001' soles and dollar rows.
    ''' </summary>
    Public Shared Function Listar_Membresia_Movimientos(ByVal Fecha_Inicio As DateTime, ByVal Fecha_Fin As DateTime) As System.Data.DataTable
        ' imp_s and imp_d split importe_total by currency ('01' or '02'). The document label comes
        ' from codigo_documento and flag_docmanual. Ordering by membership, payment form and
        ' currency puts a membership's soles row before its dollar row within the same payment
        ' form, which the Dolares state below relies on.
        Dim Sql As String = "SELECT (b.apellido_paterno+' '+b.apellido_materno+' '+b.nombres) AS alumno,d.programa,e.curso,f.sede,g.ubicacion,(i.forma_pagoventa + ' ' + j.abreviado) AS forma_pagoventa,imp_s=CASE WHEN h.codigo_moneda='01' THEN  h.importe_total ELSE 0.0 END,imp_d=CASE WHEN h.codigo_moneda='02' THEN  h.importe_total ELSE 0.0 END,h.fecha,h.tipo_cambio,documento=CASE a.codigo_documento WHEN '001' THEN CASE WHEN a.flag_docmanual='True' THEN 'FT' ELSE 'TF' END WHEN '002' THEN CASE WHEN a.flag_docmanual='True' THEN 'BV' ELSE 'TB' END WHEN '003' THEN CASE WHEN a.flag_docmanual='True' THEN 'NC' ELSE 'TN' END END + ' ' + dbo.FormatNum(a.numero_serie,'000') + '-' +  dbo.FormatNum(a.numero_documento,'0000000'),h.importe_total,a.importe_acuenta,a.codigo_membresia,a.codigo_admision,h.codigo_forma_pagoventa,h.codigo_moneda,a.importe_total AS total FROM membresia_cabecera a LEFT JOIN m_admision b ON a.codigo_admision=b.codigo_admision LEFT JOIN matricula_curso c ON a.codigo_matricula=c.codigo_matricula AND a.codigo_empresa=c.codigo_empresa LEFT JOIN m_programas d ON c.codigo_programa=d.codigo_programa LEFT JOIN m_programas_cursos e ON c.codigo_programa=e.codigo_programa AND c.codigo_curso=e.codigo_curso LEFT JOIN m_sedes f ON c.codigo_sede=f.codigo_sede LEFT JOIN m_sede_ubicacion g ON c.codigo_sede=g.codigo_sede AND c.codigo_ubicacion=g.codigo_ubicacion LEFT JOIN membresia_movimiento h ON a.codigo_empresa=h.codigo_empresa AND a.codigo_admision=h.codigo_admision AND a.codigo_membresia=h.codigo_membresia LEFT JOIN m_forma_pagoventa i ON h.codigo_forma_pagoventa=i.codigo_forma_pagoventa LEFT JOIN m_moneda j ON h.codigo_moneda=j.codigo_moneda WHERE h.codigo_forma_pagoventa<>'004' AND h.codigo_forma_pagoventa<>'006' AND a.codigo_documento<>'003' AND a.codigo_estado<>'05' AND a.codigo_empresa=@codigo_empresa AND a.fecha BETWEEN @fecha_inicio AND @fecha_fin ORDER BY a.codigo_membresia,h.codigo_forma_pagoventa,h.codigo_moneda "

        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim taux As New Data.DataTable, t As New Data.DataTable
        cmd = db.GetSqlStringCommand(Sql)
        db.AddInParameter(cmd, "@codigo_empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa"))
        db.AddInParameter(cmd, "@fecha_inicio", DbType.String, Definiciones.MiFecha(Fecha_Inicio.Date))
        ' The upper bound is 23:59 of Fecha_Fin, so records stamped in the last minute of that
        ' day, from 23:59:00 on, fall outside the range.
        db.AddInParameter(cmd, "@fecha_fin", DbType.String, Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))

        Try
            ' CommandTimeout is in seconds, so this value is far longer than any report run.
            cmd.CommandTimeout = 100000000
            t = db.ExecuteDataSet(cmd).Tables(0)

            ' The '000' rows are read from the copy, while the '001' rows edited below belong to
            ' t, which is the table returned.
            taux = t.Copy()
            Dim filas_membresia_acuenta() As DataRow = taux.Select("codigo_forma_pagoventa='000'")
            Dim filas_asistencia() As DataRow = t.Select("codigo_forma_pagoventa='001'")
            ' Dolares tracks one '000' row. -1 means no soles row has absorbed it yet, 0 means a
            ' soles row absorbed all of it, and a positive value is the remainder still owed by
            ' the dollar row.
            Dim Dolares As Decimal
            For Each cfila As DataRow In filas_membresia_acuenta
                Dolares = -1
                For Each masistencia As DataRow In filas_asistencia
                    'S/.
                    If masistencia("codigo_membresia") = cfila("codigo_membresia") And masistencia("codigo_admision") = cfila("codigo_admision") And masistencia("codigo_moneda") = "01" And Dolares = -1 Then
                        ' With a '000' amount of -30 and a soles amount of 100, 30 <= 100, so the
                        ' soles row becomes 70 and Dolares is 0. With a soles amount of 20,
                        ' Dolares = |20 - 30| = 10 and the soles row drops to 0.
                        If Math.Abs(cfila("importe_total")) <= masistencia("importe_total") Then
                            Dolares = 0
                            masistencia("importe_total") += cfila("importe_total")
                        Else
                            Dolares = Math.Abs(masistencia("importe_total") + cfila("importe_total"))
                            masistencia("importe_total") = 0.0
                        End If
                        ' imp_s was computed in SQL from the old importe_total, so it is refreshed
                        ' to match the adjusted amount.
                        masistencia("imp_s") = masistencia("importe_total")
                        'US$
                    ElseIf masistencia("codigo_membresia") = cfila("codigo_membresia") And masistencia("codigo_admision") = cfila("codigo_admision") And masistencia("codigo_moneda") = "02" Then
                        If Dolares = 0.0 Then
                        Else
                            If Dolares = -1 Then
                                masistencia("importe_total") = ((masistencia("importe_total") * masistencia("tipo_cambio")) + cfila("importe_total")) / masistencia("tipo_cambio")
                            Else
                                masistencia("importe_total") = ((masistencia("importe_total") * masistencia("tipo_cambio")) - Dolares) / masistencia("tipo_cambio")
                            End If
                        End If
                        ' imp_d is refreshed for the same reason as imp_s, including when Dolares
                        ' was 0 and the amount did not change.
                        masistencia("imp_d") = masistencia("importe_total")
                    End If
                Next
            Next
            t.AcceptChanges()

            ' The '000' rows are no longer shown once their amounts are folded in. Select returns
            ' a separate array, so deleting inside the loop does not disturb the iteration, and
            ' the following AcceptChanges removes the rows physically.
            Dim filas() As DataRow = t.Select("codigo_forma_pagoventa='000'")
            For Each cfila As DataRow In filas
                cfila.Delete()
            Next
            t.AcceptChanges()

            Return t
        Catch ex As Exception
            ' The new exception carries only the message, so the original type and stack trace do
            ' not reach the caller.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists attendance sessions that start within the range, with student, course, location and a
    ''' "DE hh:mm:ss A hh:mm:ss" schedule from CONVERT style 108.
    ''' </summary>
    Public Shared Function Listar_Membresia_Asistencias(ByVal Fecha_Inicio As DateTime, ByVal Fecha_Fin As DateTime) As System.Data.DataTable
        ' The WHERE test on h.fecha_inicio rejects NULL, so memberships with no attendance rows
        ' are left out despite the LEFT JOIN.
        Dim Sql As String = "SELECT (b.apellido_paterno+' '+b.apellido_materno+' '+b.nombres) AS alumno,d.programa,e.curso,f.sede,g.ubicacion,h.fecha_inicio,h.fecha_fin,h.flag_asistio,('DE ' + CONVERT(VARCHAR,h.fecha_inicio,108) + ' A ' + CONVERT(VARCHAR,h.fecha_fin,108)) AS horario,h.flag_reprogramo,a.fecha,documento=CASE a.codigo_documento WHEN '001' THEN CASE WHEN a.flag_docmanual='True' THEN 'FT' ELSE 'TF' END WHEN '002' THEN CASE WHEN a.flag_docmanual='True' THEN 'BV' ELSE 'TB' END WHEN '003' THEN CASE WHEN a.flag_docmanual='True' THEN 'NC' ELSE 'TN' END END + ' ' + dbo.FormatNum(a.numero_serie,'000') + '-' +  dbo.FormatNum(a.numero_documento,'0000000'),a.importe_total,a.importe_acuenta,a.clases_mes FROM membresia_cabecera a LEFT JOIN m_admision b ON a.codigo_admision=b.codigo_admision LEFT JOIN matricula_curso c ON a.codigo_matricula=c.codigo_matricula AND a.codigo_empresa=c.codigo_empresa LEFT JOIN m_programas d ON c.codigo_programa=d.codigo_programa LEFT JOIN m_programas_cursos e ON c.codigo_programa=e.codigo_programa AND c.codigo_curso=e.codigo_curso LEFT JOIN m_sedes f ON c.codigo_sede=f.codigo_sede LEFT JOIN m_sede_ubicacion g ON c.codigo_sede=g.codigo_sede AND c.codigo_ubicacion=g.codigo_ubicacion LEFT JOIN membresia_asistencia h ON a.codigo_empresa=h.codigo_empresa AND a.codigo_admision=h.codigo_admision AND a.codigo_membresia=h.codigo_membresia WHERE a.codigo_empresa=@codigo_empresa AND h.fecha_inicio BETWEEN @fecha_inicio AND @fecha_fin "
        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(Sql)
        db.AddInParameter(cmd, "@codigo_empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa"))
        db.AddInParameter(cmd, "@fecha_inicio", DbType.String, Definiciones.MiFecha(Fecha_Inicio.Date))
        db.AddInParameter(cmd, "@fecha_fin", DbType.String, Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)))
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Lists the attendance rows of one matricula for one exact session. Only memberships whose
    ''' state is not '05' and where importe_acuenta equals importe_total are included. nro_clase
    ''' reads like "n DE m CLASES", where n counts the membership's attended classes.
    ''' </summary>
    Public Shared Function Listar_Membresia_Asistencias(ByVal Codigo_Matricula As Integer, ByVal Fecha_Inicio As DateTime, ByVal Fecha_Fin As DateTime) As System.Data.DataTable

        ' Codigo_Matricula is concatenated into the SQL text as a quoted literal rather than bound
        ' as a parameter like the dates.
        Dim Sql As String = "SELECT a.codigo_admision,a.codigo_membresia,a.clase,a.flag_asistio,a.fecha_inicio AS fecha,a.fecha_inicio,a.fecha_fin,(c.apellido_paterno+' '+c.apellido_materno+' '+c.nombres) AS alumno,c.apellido_paterno,c.apellido_materno,c.nombres,(CAST((SELECT COUNT(d.clase) FROM membresia_asistencia d WHERE d.codigo_empresa=a.codigo_empresa AND d.codigo_admision=a.codigo_admision AND d.codigo_membresia=a.codigo_membresia AND d.flag_asistio='TRUE') AS VARCHAR) + ' DE ' + CAST(b.clases_mes AS VARCHAR) + ' CLASES') AS nro_clase,ISNULL(b.idauditoria,0) AS idauditoria FROM membresia_asistencia a LEFT JOIN membresia_cabecera b ON a.codigo_empresa=b.codigo_empresa AND a.codigo_admision=b.codigo_admision AND a.codigo_membresia=b.codigo_membresia LEFT JOIN m_admision c ON a.codigo_admision=c.codigo_admision WHERE a.codigo_empresa=@codigo_empresa AND b.codigo_estado<>'05' AND a.codigo_matricula='" & Codigo_Matricula & "' AND b.importe_total=b.importe_acuenta AND a.fecha_inicio=@fecha_inicio AND a.fecha_fin=@fecha_fin "

        Dim cmd As DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim t As New Data.DataTable
        Dim colImg As New DataColumn
        cmd = db.GetSqlStringCommand(Sql)
        db.AddInParameter(cmd, "@codigo_empresa", DbType.String, ConfigurationManager.AppSettings("codigo_empresa"))
        ' The dates keep their time parts, unlike the other overload, because the query compares
        ' fecha_inicio and fecha_fin for exact equality.
        db.AddInParameter(cmd, "@fecha_inicio", DbType.String, Definiciones.MiFecha(Fecha_Inicio))
        db.AddInParameter(cmd, "@fecha_fin", DbType.String, Definiciones.MiFecha(Fecha_Fin))

        Try

            cmd.CommandTimeout = 100000000
            t = db.ExecuteDataSet(cmd).Tables(0)
            ' Adds an empty "imagen" column of type Object. It stays null in every row, and
            ' callers can fill it after the data is read.
            colImg = New DataColumn
            colImg.DataType = Type.GetType("System.Object")
            colImg.ColumnName = "imagen"
            t.Columns.Add(colImg)

            Return t
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
