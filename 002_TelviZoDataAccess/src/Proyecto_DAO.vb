Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Configuration
Imports Utilitarios.Util
Imports TelviZo
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Shared data-access functions for the proyectos table; each call builds its own SqlDatabase from
''' General.Conexion, and the list queries restrict rows to the company id read from the idempresa
''' app setting.
''' </summary>
Public Class Proyecto_DAO
    ''' <summary>
    ''' Returns the projects of the configured company, joined with the company name; when filtro is
    ''' not empty it is appended after " and " as a raw SQL condition, so callers pass a predicate
    ''' on the aliases a (proyectos) or b (empresas), e.g. "a.codigo_estado='01'".
    ''' </summary>
    Public Shared Function Listar_Todos(filtro As String) As Data.DataTable
        Dim Sql As String = "SELECT a.idproyecto,proyecto,a.direccion,a.codigo_estado,a.idempresa,b.empresa " & _
            ",ISNULL(a.idauditoria,0) AS idauditoria " & _
            "FROM proyectos a left join empresas b on a.idempresa=b.idempresa " & _
            "WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        If filtro <> "" Then
            Sql = Sql & " and " & filtro
        End If

        Dim Db As New SqlDatabase(General.Conexion)

        Dim Cmd As System.Data.Common.DbCommand = Db.GetSqlStringCommand(Sql)

        Dim Dt As DataTable
        Try
            Cmd.CommandTimeout = 100000000
            Dt = Db.ExecuteDataSet(Cmd).Tables(0)
            ' Adds an unbound Boolean "ok" column, set to False on every row, for callers to mark
            ' selections; AcceptChanges afterwards leaves the rows Unchanged so the new values
            ' don't appear as pending edits.
            Dt.Columns.Add("ok", GetType(Boolean))
            Dim dr1 As DataRow
            For Each dr1 In Dt.Rows
                dr1("ok") = False
            Next
            Dt.AcceptChanges()
            ' When the flag_elige_proyecto setting is "S", only projects also present in
            ' General.TBProyectos are kept; e.g. if that table holds ids 2 and 5, a result with
            ' ids 1, 2 and 5 keeps 2 and 5.
            If (ConfigurationManager.AppSettings("flag_elige_proyecto") = "S") Then
                For Each Row As DataRow In Dt.Rows
                    ' The id is concatenated into a DataTable filter expression, producing e.g.
                    ' "idproyecto=7".
                    If General.TBProyectos.Select("idproyecto=" & Row("idproyecto")).Length = 0 Then
                        ' Delete on an Unchanged row only marks it Deleted, so the row stays in
                        ' the collection during this loop; the AcceptChanges below is what
                        ' actually removes it.
                        Row.Delete()
                    End If
                Next

                Dt.AcceptChanges()
            End If
            Return Dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new project in one transaction that also creates or reuses its audit record;
    ''' returns True only when the audit movement is written and exactly one row is inserted,
    ''' otherwise the transaction is rolled back and False is returned.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Proyecto_BE) As Boolean
        Dim nId As Integer
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Sql As String = ""
        Try
            Using cn As System.Data.Common.DbConnection = Db.CreateConnection()
                cn.Open()
                Dim Tx As DbTransaction = cn.BeginTransaction()
                Try

                    ' A project with no audit id gets a new audit header on the same transaction,
                    ' so a rollback also discards it; the assigned id is written back into BE.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("proyectos", Tx)
                    End If

                    If BE.IdAuditoria > 0 Then
                        ' Records movement type 1 against the audit id with the project name;
                        ' Actualiza makes the same call with type 2.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Proyecto, Tx) Then

                            ' The new id is the highest existing idproyecto plus one (e.g. 41
                            ' gives 42, an empty table gives 1); UPDLOCK and HOLDLOCK keep the
                            ' lock on what was read until the transaction ends, so another
                            ' transaction running this same query waits for the commit or
                            ' rollback.
                            Sql = "SELECT TOP 1 idproyecto FROM proyectos WITH (UPDLOCK, HOLDLOCK) ORDER BY idproyecto DESC"

                            Dim Cmd As DbCommand = Db.GetSqlStringCommand(Sql)
                            Cmd.CommandTimeout = 100000000

                            Using dr As DbDataReader = Db.ExecuteReader(Cmd, Tx)
                                If dr.HasRows Then
                                    ' TOP 1 with descending order returns at most one row, so this
                                    ' loop runs once.
                                    Do While dr.Read()
                                        nId = dr("idproyecto") + 1
                                    Loop
                                Else
                                    nId = 1
                                End If
                                dr.Close()
                            End Using

                            Sql = ""

                            Cmd.Dispose()
                            ' idempresa, the new id, the start date and the audit id are
                            ' concatenated as literals, with the start date cut to its date part
                            ' and formatted by Definiciones.MiFecha, while the text fields are
                            ' passed as parameters.
                            Sql = "INSERT INTO proyectos (idempresa,idproyecto,proyecto,responsable_proyecto," & _
                            "aprueba_programacion_pagos,entrega_programacion_pagos,recibe_programacion_pagos," & _
                            "fecha_inicio,idauditoria,direccion,obs,codigo_estado,centro_costo)" & _
                            " VALUES ('" & ConfigurationManager.AppSettings("idempresa") & "'," & _
                             "'" & nId & "',@proyecto," & _
                             "@responsable_proyecto,@aprueba_programacion_pagos," & _
                             "@entrega_programacion_pagos,@recibe_programacion_pagos," & _
                             "'" & Definiciones.MiFecha(BE.Fecha_Inicio.Date) & "','" & BE.IdAuditoria & "',"
                            Sql = Sql & "@direccion,@obs,@codigo_estado,"
                            Sql = Sql & "@centro_costo)"
                            Cmd = Db.GetSqlStringCommand(Sql)
                            ' If(x, "") turns Nothing strings into empty strings, so these text
                            ' parameters are never sent as null.
                            Db.AddInParameter(Cmd, "@proyecto", DbType.String, If(BE.Proyecto, ""))
                            Db.AddInParameter(Cmd, "@responsable_proyecto", DbType.String, If(BE.Responsable_Proyecto, ""))
                            Db.AddInParameter(Cmd, "@aprueba_programacion_pagos", DbType.String, If(BE.Aprueba_Programacion_Pagos, ""))
                            Db.AddInParameter(Cmd, "@entrega_programacion_pagos", DbType.String, If(BE.Entrega_Programacion_Pagos, ""))
                            Db.AddInParameter(Cmd, "@recibe_programacion_pagos", DbType.String, If(BE.Recibe_Programacion_Pagos, ""))
                            Db.AddInParameter(Cmd, "@direccion", DbType.String, If(BE.Direccion, ""))
                            Db.AddInParameter(Cmd, "@obs", DbType.String, If(BE.Obs, ""))
                            Db.AddInParameter(Cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            ' An empty cost center is stored as NULL rather than as an empty
                            ' string.
                            Db.AddInParameter(Cmd, "@centro_costo", DbType.String, IIf(BE.Centro_Costo = "", DBNull.Value, BE.Centro_Costo))

                            Cmd.CommandTimeout = 100000000
                            ' Any affected-row count other than 1 falls through to the rollback
                            ' below.
                            If Db.ExecuteNonQuery(Cmd, Tx) = 1 Then
                                Tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Tx.Rollback()
                    Return False
                Catch ex As Exception
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads one project by id; when no row matches, the returned entity has IdProyecto 0, which is
    ''' how a caller tells "not found" from a loaded project.
    ''' </summary>
    Public Shared Function Obtener(ByVal IdProyecto As Integer) As Proyecto_BE
        Dim Sql As String = "SELECT idproyecto,proyecto," & _
        "responsable_proyecto,aprueba_programacion_pagos,entrega_programacion_pagos," & _
        "recibe_programacion_pagos,fecha_inicio,idauditoria,direccion," & _
        "obs,codigo_estado,centro_costo FROM proyectos WHERE idproyecto='" & IdProyecto & "' "

        Dim Db As New SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = Db.GetSqlStringCommand(Sql)

        Dim BE As New Proyecto_BE

        Try
            Cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = Db.ExecuteReader(Cmd)
                If dr.HasRows Then
                    Do While dr.Read()
                        ' NULL columns map to defaults: 0 for ids, "" for text, Nothing for the
                        ' date, and "01" for codigo_estado, the same value Lista_CB treats as the
                        ' state of listed projects.
                        BE.IdProyecto = IIf(IsDBNull(dr("idproyecto")), 0, dr("idproyecto"))
                        BE.Proyecto = IIf(IsDBNull(dr("proyecto")), "", dr("proyecto"))
                        BE.Responsable_Proyecto = IIf(IsDBNull(dr("responsable_proyecto")), "", dr("responsable_proyecto"))
                        BE.Aprueba_Programacion_Pagos = IIf(IsDBNull(dr("aprueba_programacion_pagos")), "", dr("aprueba_programacion_pagos"))
                        BE.Entrega_Programacion_Pagos = IIf(IsDBNull(dr("entrega_programacion_pagos")), "", dr("entrega_programacion_pagos"))
                        BE.Recibe_Programacion_Pagos = IIf(IsDBNull(dr("recibe_programacion_pagos")), "", dr("recibe_programacion_pagos"))
                        BE.Fecha_Inicio = IIf(IsDBNull(dr("fecha_inicio")), Nothing, dr("fecha_inicio"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        BE.Direccion = IIf(IsDBNull(dr("direccion")), "", dr("direccion"))
                        BE.Obs = IIf(IsDBNull(dr("obs")), "", dr("obs"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                        BE.Centro_Costo = IIf(IsDBNull(dr("centro_costo")), "", dr("centro_costo"))
                    Loop
                    Return BE
                End If
            End Using
            ' Reached only when the reader returned no rows.
            BE.IdProyecto = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the project identified by BE.IdProyecto with the same audit pattern as Nuevo,
    ''' including creating an audit header when IdAuditoria is 0; it commits only if exactly one row
    ''' changes, so an id that matches no row rolls back and returns False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Proyecto_BE) As Boolean
        Dim Sql As String = ""
        Dim Db As New SqlDatabase(General.Conexion)
        Try
            Using cn As System.Data.Common.DbConnection = Db.CreateConnection

                cn.Open()

                Dim Tx As DbTransaction = cn.BeginTransaction()
                Try
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("proyectos", Tx)
                    End If

                    If BE.IdAuditoria > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Proyecto, Tx) Then

                            Sql = "UPDATE proyectos SET proyecto=@proyecto," & _
                             "responsable_proyecto=@responsable_proyecto," & _
                             "aprueba_programacion_pagos=@aprueba_programacion_pagos," & _
                             "entrega_programacion_pagos=@entrega_programacion_pagos," & _
                             "recibe_programacion_pagos=@recibe_programacion_pagos," & _
                             "fecha_inicio='" & Definiciones.MiFecha(BE.Fecha_Inicio.Date) & "'," & _
                             "idauditoria='" & BE.IdAuditoria & "'," & _
                             "direccion=@direccion," & _
                             "obs=@obs," & _
                             "codigo_estado=@codigo_estado," & _
                             "centro_costo=@centro_costo" & " " & _
                             "WHERE idproyecto='" & BE.IdProyecto & "' "
                            Dim Cmd As DbCommand = Db.GetSqlStringCommand(Sql)
                            Db.AddInParameter(Cmd, "@proyecto", DbType.String, If(BE.Proyecto, ""))
                            Db.AddInParameter(Cmd, "@responsable_proyecto", DbType.String, If(BE.Responsable_Proyecto, ""))
                            Db.AddInParameter(Cmd, "@aprueba_programacion_pagos", DbType.String, If(BE.Aprueba_Programacion_Pagos, ""))
                            Db.AddInParameter(Cmd, "@entrega_programacion_pagos", DbType.String, If(BE.Entrega_Programacion_Pagos, ""))
                            Db.AddInParameter(Cmd, "@recibe_programacion_pagos", DbType.String, If(BE.Recibe_Programacion_Pagos, ""))
                            Db.AddInParameter(Cmd, "@direccion", DbType.String, If(BE.Direccion, ""))
                            Db.AddInParameter(Cmd, "@obs", DbType.String, If(BE.Obs, ""))
                            Db.AddInParameter(Cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            ' As in Nuevo, an empty cost center is written as NULL, so an update
                            ' can clear a previously stored value.
                            Db.AddInParameter(Cmd, "@centro_costo", DbType.String, IIf(BE.Centro_Costo = "", DBNull.Value, BE.Centro_Costo))
                            Cmd.CommandTimeout = 100000000

                            If Db.ExecuteNonQuery(Cmd, Tx) = 1 Then
                                Tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Tx.Rollback()
                    Return False
                Catch ex As Exception
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Id and name of the configured company's projects whose codigo_estado is '01' or NULL, sorted
    ''' by name, for filling a selection list.
    ''' </summary>
    Public Shared Function Lista_CB() As DataTable
        Dim Sql As String = "SELECT idproyecto,proyecto " & _
        "FROM proyectos WHERE ISNULL(codigo_estado,'01')='01' AND idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' ORDER BY proyecto"
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        Try
            Cmd.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function proyectosPorUSuario(ByVal codigo_usuario As String) As DataTable
        Dim Sql As String = "SELECT idproyecto,codigo_usuario FROM erp_usuario_proyecto WHERE codigo_usuario=@1"
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        Try
            Cmd.CommandTimeout = 100000000

            Cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            Cmd.Parameters("@1").Value = codigo_usuario

            Return Db.ExecuteDataSet(Cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
