' Manages the catalog in sunat_detracciones_tipo_bien_servicio, where each row has a three-digit
' code, a description, a percentage, edit flags, a status code, a cap amount and an audit id.
' Nuevo and Actualiza write through one transaction per call. When the entity has no audit id yet,
' they first create an audit header with Auditoria_DAO.Nuevo, then log a movement with
' Auditoria_DAO.Nuevo_Movimientos, and only then touch the catalog row. The audit rows and the
' catalog change commit or roll back together. Obtener loads one code into an entity with defaults
' for nulls, while Listar_Todos and Lista_CB return DataTables for grids and combo boxes.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data.Common

Public Class Detraccion_Tipo_Bien_Servicio_DAO

    Public Shared Function Listar_Todos() As DataTable
        Dim dr As Common.DbCommand
        Dim db As SqlDatabase
        Dim dt As DataTable
        Dim cad As String

        cad = "SELECT codigo_detraccion," & _
              "descripcion," & _
              "porcentaje," & _
              "flag_editar_porcentaje," & _
              "flag_editar_importe," & _
              "codigo_estado," & _
              "ISNULL(idauditoria, 0) As idauditoria," & _
              "tope_detraccion " & _
              "FROM sunat_detracciones_tipo_bien_servicio"

        db = New SqlDatabase(General.Conexion)
        dr = db.GetSqlStringCommand(cad)

        Try
            dr.CommandTimeout = 100000000
            dt = db.ExecuteDataSet(dr).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Nuevo(ByVal BE As Detraccion_Tipo_Bien_Servicio_BE) As Boolean
        Dim dr As Common.DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String = ""
        Dim Codigo_Detraccion As String = ""

        Try
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As Common.DbTransaction = cn.BeginTransaction
                Try
                    ' When no audit header exists yet, one is created on the same transaction and
                    ' its id is written back into the caller's entity.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO", tr)
                    End If

                    ' A non-positive id or a failed movement insert skips the catalog write and
                    ' falls through to the rollback, which returns False.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Descripcion, tr) = True Then

                            'codigo
                            sql = "SELECT TOP 1 CAST(codigo_detraccion AS INT) AS codigo_detraccion FROM sunat_detracciones_tipo_bien_servicio ORDER BY CAST(codigo_detraccion AS INT) DESC"
                            dr = db.GetSqlStringCommand(sql)
                            dr.CommandTimeout = 100000000
                            Using dtr As Common.DbDataReader = db.ExecuteReader(dr, tr)
                                If dtr.HasRows Then
                                    ' TOP 1 means at most one row. If the highest code is "041",
                                    ' Val gives 41 and adding 1 gives "042". Format "000" only
                                    ' sets a minimum width, so 999 becomes "1000".
                                    While dtr.Read
                                        Dim inc_cod As Double
                                        inc_cod = Val(dtr.Item("codigo_detraccion")) + 1
                                        Codigo_Detraccion = inc_cod.ToString("000")
                                    End While
                                Else
                                    ' An empty table starts numbering at "001".
                                    Codigo_Detraccion = "001"
                                End If
                            End Using
                            sql = ""
                            dr.Dispose()

                            'FIN CODIGO 

                            sql = "INSERT INTO sunat_detracciones_tipo_bien_servicio" & _
                                            " (codigo_detraccion,descripcion,flag_editar_porcentaje,flag_editar_importe,idauditoria,codigo_estado,porcentaje,tope_detraccion)" & _
                                            " VALUES (@codigo_detraccion,@descripcion,@flag_editar_porcentaje,@flag_editar_importe,@idauditoria,@codigo_estado,@porcentaje,@tope_detraccion)"
                            dr = db.GetSqlStringCommand(sql)
                            ' The generated code is always used here. Any Codigo_Detraccion
                            ' already set on the entity is ignored on insert.
                            db.AddInParameter(dr, "@codigo_detraccion", DbType.String, If(Codigo_Detraccion, ""))
                            db.AddInParameter(dr, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                            db.AddInParameter(dr, "@flag_editar_porcentaje", DbType.String, If(BE.Flag_Editar_Porcentaje, ""))
                            db.AddInParameter(dr, "@flag_editar_importe", DbType.String, If(BE.Flag_Editar_Importe, ""))
                            db.AddInParameter(dr, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            db.AddInParameter(dr, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(dr, "@porcentaje", DbType.Decimal, BE.Porcentaje)
                            db.AddInParameter(dr, "@tope_detraccion", DbType.Decimal, BE.Tope_Detraccion)
                            dr.CommandTimeout = 100000000
                            ' The insert must report exactly one row before the audit rows and the
                            ' new catalog row commit together.
                            If (db.ExecuteNonQuery(dr, tr) = 1) Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If

                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Always returns an entity and never Nothing. When the code is not found, the result has
    ''' Codigo_Detraccion set to "", and callers detect the miss through that empty code.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Detraccion As String) As Detraccion_Tipo_Bien_Servicio_BE
        Dim dr As Common.DbCommand
        Dim db As New SqlDatabase(General.Conexion)
        Dim sql As String
        Dim obj As New Detraccion_Tipo_Bien_Servicio_BE

        sql = "SELECT codigo_detraccion," & _
              "descripcion," & _
              "flag_editar_porcentaje," & _
              "flag_editar_importe," & _
              "idauditoria," & _
              "codigo_estado," & _
              "porcentaje," & _
              "tope_detraccion " & _
              "FROM sunat_detracciones_tipo_bien_servicio WHERE codigo_detraccion=@codigo_detraccion"

        dr = db.GetSqlStringCommand(sql)
        db.AddInParameter(dr, "@codigo_detraccion", DbType.String, If(Codigo_Detraccion, ""))

        Try
            dr.CommandTimeout = 100000000
            Using dtr As Common.DbDataReader = db.ExecuteReader(dr)
                If dtr.HasRows Then
                    ' Null columns get defaults: "" for texts, "N" for both edit flags, "01" for
                    ' status, and 0 for the audit id, percentage and cap. IIf evaluates both
                    ' branches, which is harmless here because reading a DBNull item does not
                    ' throw.
                    While dtr.Read
                        obj.Codigo_Detraccion = IIf(IsDBNull(dtr.Item("codigo_detraccion")) = True, "", dtr.Item("codigo_detraccion"))
                        obj.Descripcion = IIf(IsDBNull(dtr.Item("descripcion")) = True, "", dtr.Item("descripcion"))
                        obj.Flag_Editar_Porcentaje = IIf(IsDBNull(dtr.Item("flag_editar_porcentaje")) = True, "N", dtr.Item("flag_editar_porcentaje"))
                        ' Only the flag_editar_importe value is trimmed, so padded values still
                        ' compare as single letters.
                        obj.Flag_Editar_Importe = Trim(IIf(IsDBNull(dtr.Item("flag_editar_importe")) = True, "N", dtr.Item("flag_editar_importe")))
                        obj.IdAuditoria = IIf(IsDBNull(dtr.Item("idauditoria")) = True, 0, dtr.Item("idauditoria"))
                        obj.Codigo_Estado = IIf(IsDBNull(dtr.Item("codigo_estado")) = True, "01", dtr.Item("codigo_estado"))
                        obj.Porcentaje = IIf(IsDBNull(dtr.Item("porcentaje")) = True, 0.0, dtr.Item("porcentaje"))
                        obj.Tope_Detraccion = IIf(IsDBNull(dtr.Item("tope_detraccion")) = True, 0.0, dtr.Item("tope_detraccion"))
                    End While
                    Return obj
                End If
            End Using
            ' This point is reached only when no row matched, so the empty code marks a miss.
            obj.Codigo_Detraccion = ""
            Return obj
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Actualiza(ByVal BE As Detraccion_Tipo_Bien_Servicio_BE) As Boolean
        Dim sql As String = ""
        Dim dr As Common.DbCommand
        Dim db As New SqlDatabase(General.Conexion)

        Try
            Using cn As Common.DbConnection = db.CreateConnection
                cn.Open()
                Dim tr As Common.DbTransaction = cn.BeginTransaction
                Try
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("SUNAT_DETRACCIONES_TIPO_BIEN_SERVICIO", tr)
                    End If

                    If BE.IdAuditoria > 0 Then
                        ' Actualiza logs its movement with 2, while Nuevo passes 1, against the
                        ' same audit id.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Descripcion, tr) = True Then

                            sql = "UPDATE sunat_detracciones_tipo_bien_servicio SET" & _
                                 " descripcion=@descripcion," & _
                                 "flag_editar_porcentaje=@flag_editar_porcentaje," & _
                                 "flag_editar_importe=@flag_editar_importe," & _
                                 "porcentaje=@porcentaje," & _
                                 "idauditoria=@idauditoria," & _
                                 "codigo_estado=@codigo_estado," & _
                                 "tope_detraccion=@tope_detraccion" & _
                                 " WHERE codigo_detraccion=@codigo_detraccion"

                            dr = db.GetSqlStringCommand(sql)
                            db.AddInParameter(dr, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                            db.AddInParameter(dr, "@flag_editar_porcentaje", DbType.String, If(BE.Flag_Editar_Porcentaje, ""))
                            db.AddInParameter(dr, "@flag_editar_importe", DbType.String, If(BE.Flag_Editar_Importe, ""))
                            db.AddInParameter(dr, "@porcentaje", DbType.Decimal, BE.Porcentaje)
                            db.AddInParameter(dr, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            db.AddInParameter(dr, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(dr, "@tope_detraccion", DbType.Decimal, BE.Tope_Detraccion)
                            ' The row to change is chosen by Codigo_Detraccion, so the code itself
                            ' is never updated.
                            db.AddInParameter(dr, "@codigo_detraccion", DbType.String, If(BE.Codigo_Detraccion, ""))
                            dr.CommandTimeout = 100000000
                            ' Exactly one updated row commits. An unknown code updates nothing and
                            ' rolls back the audit movement as well, returning False.
                            If (db.ExecuteNonQuery(dr, tr) = 1) Then
                                tr.Commit()
                                Return True
                            End If

                        End If
                    End If

                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Shared Function Lista_CB() As Object
        Dim dr As Common.DbCommand
        Dim db As SqlDatabase

        Dim dt As DataTable
        Dim cad As String

        ' Returns only rows whose status is '01', treating a null status as '01'. The list is
        ' ordered by description for display, and a null cap comes back as 0.0.
        cad = "SELECT codigo_detraccion,descripcion,porcentaje,flag_editar_porcentaje,flag_editar_importe,ISNULL(tope_detraccion,0.0) AS tope_detraccion FROM sunat_detracciones_tipo_bien_servicio WHERE ISNULL(codigo_estado,'01')='01' ORDER BY descripcion"

        db = New SqlDatabase(General.Conexion)
        dr = db.GetSqlStringCommand(cad)

        Try
            ' No CommandTimeout is set here, so the provider's default timeout applies.
            dt = db.ExecuteDataSet(dr).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
