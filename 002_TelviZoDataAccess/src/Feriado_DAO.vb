' Maintains the m_feriados table, where each holiday is keyed by month and day rather than by a
' generated code. Listar_Todos adds a month-name column by matching rows in memory against the
' month list from Varios_DAO.Lista_CB_Mes. Nuevo and Actualiza wrap the Auditoria_DAO record, its
' movement and the table write in one transaction, while Contar_Registro, Obtener and Elimina run
' single statements. Unlike the area table, rows are removed physically by Elimina.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

Public Class Feriado_DAO
    ''' <summary>
    ''' Returns all holidays whatever their codigo_estado, plus a filled mes_nombre column.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable
        Dim SQL As String = "SELECT mes,dia,feriado,codigo_estado,ISNULL(idauditoria,0) AS idauditoria FROM m_feriados"
        Dim BD As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim CMD As DbCommand = BD.GetSqlStringCommand(SQL)

        Dim Dt2 As DataTable = New DataTable
        Dim Dt3 As DataTable = New DataTable()
        Dim myColumn As New DataColumn()

        Try
            CMD.CommandTimeout = 100000000
            Dt2 = BD.ExecuteDataSet(CMD).Tables(0)
            Dt3 = Varios_DAO.Lista_CB_Mes()

            myColumn = New DataColumn()
            myColumn.DataType = Type.GetType("System.String")
            myColumn.ColumnName = "mes_nombre"
            Dt2.Columns.Add(myColumn)

            ' For each holiday, selects the month rows whose id_mes equals its mes (mes 3 selects
            ' id_mes='3') and copies that row's mes text into mes_nombre. With no match the cell
            ' stays DBNull, and with several matches the last one wins.
            For Each dr As DataRow In Dt2.Rows
                Dim drsServ() As DataRow
                drsServ = Dt3.Select("id_mes='" & dr.Item("mes") & "'")
                For Each dr2 As DataRow In drsServ
                    dr("mes_nombre") = dr2.Item("mes")
                Next
            Next
            ' Marks the added month names as original values, so the returned table does not
            ' report them as pending changes.
            Dt2.AcceptChanges()

            Return Dt2
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts rows for a month/day pair. A caller can use this to see whether the date already
    ''' exists before calling Nuevo.
    ''' </summary>
    Public Shared Function Contar_Registro(Mes As Integer, Dia As Integer) As Integer
        Dim SQL As String = "SELECT COUNT(dia) FROM m_feriados WHERE mes='" & Mes & "' AND dia='" & Dia & "'"
        Dim BD As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim CMD As DbCommand = BD.GetSqlStringCommand(SQL)
        Try
            CMD.CommandTimeout = 100000000
            Return CInt(BD.ExecuteScalar(CMD))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a holiday under the same rules as the area Nuevo: create an audit record if
    ''' IdAuditoria is 0, log movement type 1 with the holiday text, then commit only if the INSERT
    ''' affects exactly one row. Mes and Dia form the key and come from the caller, so no code
    ''' generation or locking step is needed.
    ''' </summary>
    Public Shared Function Nuevo(BE As Feriado_BE) As Boolean
        Dim BD As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim CMD As DbCommand
        Dim SQL As String
        SQL = ""

        Try
            Using CN As DbConnection = BD.CreateConnection
                CN.Open()
                Dim TR As DbTransaction = CN.BeginTransaction
                Try

                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FERIADOS", TR)

                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Feriado, TR) Then
                            SQL = "INSERT INTO m_feriados (mes,dia,feriado,codigo_estado,idauditoria) VALUES ('" & BE.Mes & "','" & BE.Dia & "',@feriado,@codigo_estado,'" & BE.IdAuditoria & "')"
                            CMD = BD.GetSqlStringCommand(SQL)
                            BD.AddInParameter(CMD, "@feriado", DbType.String, If(BE.Feriado, ""))
                            BD.AddInParameter(CMD, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            CMD.CommandTimeout = 100000000
                            If BD.ExecuteNonQuery(CMD, TR) = 1 Then
                                TR.Commit()
                                Return True
                            End If
                        End If
                    End If
                    TR.Rollback()
                    Return False
                Catch ex As Exception
                    TR.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the holiday for a date, with null columns filled by defaults. When no row exists,
    ''' Mes is set to 0, which callers can test to detect absence.
    ''' </summary>
    Public Shared Function Obtener(Mes As Integer, Dia As Integer) As Feriado_BE
        Dim BD As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())

        Dim SQL As String = "SELECT mes,dia,feriado,codigo_estado,idauditoria FROM m_feriados WHERE mes='" & Mes & "' AND dia='" & Dia & "'"
        Dim CMD As DbCommand = BD.GetSqlStringCommand(SQL)
        Dim BE As New Feriado_BE
        Try
            CMD.CommandTimeout = 100000000
            Using DR As DbDataReader = BD.ExecuteReader(CMD)
                If DR.HasRows Then
                    While DR.Read
                        BE.Mes = IIf(IsDBNull(DR("mes")) = True, 0, DR("mes"))
                        BE.Dia = IIf(IsDBNull(DR("dia")) = True, 0, DR("dia"))
                        BE.Feriado = IIf(IsDBNull(DR("feriado")) = True, "", DR("feriado"))
                        BE.Codigo_Estado = IIf(IsDBNull(DR("codigo_estado")) = True, "01", DR("codigo_estado"))
                        BE.IdAuditoria = IIf(IsDBNull(DR("idauditoria")) = True, 0, DR("idauditoria"))
                    End While
                    Return BE
                End If
            End Using
            BE.Mes = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Mes and Dia select the row and cannot be changed here. Only feriado, codigo_estado and
    ''' idauditoria are rewritten, after movement type 2 has been logged.
    ''' </summary>
    Public Shared Function Actualiza(BE As Feriado_BE) As Boolean
        Dim BD As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())

        Dim SQL As String = ""
        Try
            Using CN As DbConnection = BD.CreateConnection
                CN.Open()
                Dim TR As DbTransaction = CN.BeginTransaction
                Try

                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FERIADOS", TR)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Feriado, TR) Then
                            SQL = "UPDATE m_feriados SET feriado=@feriado,codigo_estado=@codigo_estado,idauditoria='" & BE.IdAuditoria & "' WHERE mes='" & BE.Mes & "' AND dia='" & BE.Dia & "'"
                            Dim CMD As DbCommand = BD.GetSqlStringCommand(SQL)
                            BD.AddInParameter(CMD, "@feriado", DbType.String, If(BE.Feriado, ""))
                            BD.AddInParameter(CMD, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            CMD.CommandTimeout = 100000000
                            If BD.ExecuteNonQuery(CMD, TR) = 1 Then
                                TR.Commit()
                                Return True
                            End If
                        End If
                    End If
                    TR.Rollback()
                    Return False
                Catch ex As Exception
                    TR.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row for the date without writing any audit movement. Returns True only when
    ''' exactly one row was removed, so an unknown date returns False.
    ''' </summary>
    Public Shared Function Elimina(Mes As Integer, Dia As Integer) As Boolean
        Dim SQL As String = ""

        Dim BD As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Try
            SQL = "DELETE FROM m_feriados WHERE mes='" & Mes & "' AND dia='" & Dia & "'"
            Dim CMD As DbCommand = BD.GetSqlStringCommand(SQL)
            CMD.CommandTimeout = 100000000
            Return BD.ExecuteNonQuery(CMD) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
