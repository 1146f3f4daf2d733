Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Mantenimiento_BE
Imports System.Data.Common

Public Class Modalidad_DAO

    ''' <summary>
    ''' Returns every modalidad row that matches filtro, which is appended verbatim as a SQL
    ''' condition. The fixed 1=1 lets it follow " and " without checking for an existing WHERE, so
    ''' filtro "modalidad='X'" yields ...where 1=1  and  modalidad='X'.
    ''' </summary>
    Public Shared Function Listar_Todos(filtro As String) As DataTable
        Dim DB As New SqlDatabase(General.Conexion)
        Dim strComando As String = "SELECT idmodalidad, modalidad FROM m_personas_trabajador_modalidad where 1=1 "
        ' VB compares Nothing as equal to "", so both a null and an empty filtro return the whole
        ' table.
        If filtro <> "" Then
            strComando += " and  " + filtro
        End If
        Dim cmd As DbCommand = DB.GetSqlStringCommand(strComando)
        Try
            cmd.CommandTimeout = 100000000
            ' Only the first table of the returned DataSet is used, since the command holds a
            ' single SELECT.
            Return DB.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts every row whose idmodalidad is not null, across the whole table with no filter.
    ''' </summary>
    Public Shared Function Contar_Registro() As Integer
        Dim DB As New SqlDatabase(General.Conexion)
        Dim strComando As String
        Dim cmd As DbCommand
        strComando = "SELECT COUNT(idmodalidad) FROM m_personas_trabajador_modalidad "
        cmd = DB.GetSqlStringCommand(strComando)
        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one modalidad inside its own transaction and commits only if exactly one row was
    ''' written. The insert does not supply idmodalidad, and the method does not read back or return
    ''' any new id.
    ''' </summary>
    Public Shared Function Nuevo(BE As ModalidadBE) As Boolean
        Dim DB As New SqlDatabase(General.Conexion)
        Dim strComando As String = ""
        Dim cmd As DbCommand
        Dim filas As Integer = 0
        Try
            Using cnx As DbConnection = DB.CreateConnection()
                cnx.Open()
                Dim tx As DbTransaction = cnx.BeginTransaction()
                Try
                    strComando = "INSERT INTO m_personas_trabajador_modalidad (modalidad) VALUES (@modalidad)"
                    cmd = DB.GetSqlStringCommand(strComando)
                    DB.AddInParameter(cmd, "@modalidad", DbType.String, If(BE.Modalidad, ""))
                    cmd.CommandTimeout = 100000000
                    ' Passing tx makes the command run on the transaction's open connection; the
                    ' Using block closes that connection on every exit, including the early
                    ' Returns.
                    Dim ok As Boolean = DB.ExecuteNonQuery(cmd, tx) = 1
                    If ok = True Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ' The rollback runs before the rethrow so that a failed insert ends its
                    ' transaction before the connection is disposed.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one modalidad by id. With no matching row it returns a fresh ModalidadBE whose
    ''' properties are not set here, and with several rows the last row read wins.
    ''' </summary>
    Public Shared Function Obtener(idmodalidad As Integer) As ModalidadBE
        Dim DB As New SqlDatabase(General.Conexion)
        Dim strComando As String = "SELECT idmodalidad, modalidad " _
                                 & " FROM m_personas_trabajador_modalidad" _
                                 & " WHERE idmodalidad='" & idmodalidad & "' "
        Dim cmd As DbCommand = DB.GetSqlStringCommand(strComando)
        Dim _be As New ModalidadBE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = DB.ExecuteReader(cmd)
                If dr.HasRows = True Then
                    Do While dr.Read()
                        ' DBNull columns become 0 and "", so the entity never holds DBNull values.
                        _be.Idmodalidad = IIf(IsDBNull(dr("idmodalidad")), 0, dr("idmodalidad"))
                        _be.Modalidad = IIf(IsDBNull(dr("modalidad")), "", dr("modalidad"))
                    Loop
                End If
            End Using
            Return _be
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the label of one modalidad in a transaction, committing only when exactly one row
    ''' matched; an unknown Idmodalidad gives zero rows, a rollback and False.
    ''' </summary>
    Public Shared Function Actualiza(BE As ModalidadBE) As Boolean
        Dim DB As New SqlDatabase(General.Conexion)
        Dim strComando As String = ""
        Dim cmd As DbCommand
        Try
            Using cnx As DbConnection = DB.CreateConnection()
                cnx.Open()
                Dim tx As DbTransaction = cnx.BeginTransaction()
                Try
                    strComando = "UPDATE m_personas_trabajador_modalidad " _
                                    & "SET modalidad=@modalidad" _
                                    & " WHERE idmodalidad='" & BE.Idmodalidad & "'"
                    cmd = DB.GetSqlStringCommand(strComando)
                    DB.AddInParameter(cmd, "@modalidad", DbType.String, If(BE.Modalidad, ""))
                    cmd.CommandTimeout = 100000000
                    Dim ok As Boolean = DB.ExecuteNonQuery(cmd, tx) = 1
                    If ok = True Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes one modalidad by id in a transaction, returning False after a rollback when no row
    ''' had that id.
    ''' </summary>
    Public Shared Function Eliminar(idmodalidad As Integer) As Boolean
        Dim DB As New SqlDatabase(General.Conexion)
        Dim strComando As String = ""
        Dim cmd As DbCommand
        Dim filas As Integer = 0
        Try
            Using cnx As DbConnection = DB.CreateConnection()
                cnx.Open()
                Dim tx As DbTransaction = cnx.BeginTransaction()
                Try
                    strComando = "delete m_personas_trabajador_modalidad" &
                        " where idmodalidad='" & idmodalidad & "'"
                    cmd = DB.GetSqlStringCommand(strComando)
                    cmd.CommandTimeout = 100000000
                    Dim ok As Boolean = DB.ExecuteNonQuery(cmd, tx) = 1
                    If ok = True Then
                        tx.Commit()
                        Return True
                    Else
                        tx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    tx.Rollback()
                    ' A bare Throw keeps the original SqlException, which the outer filter needs
                    ' in order to read its Number; wrapping it here would send every error to the
                    ' generic handler.
                    Throw
                End Try
            End Using
        Catch ex As SqlClient.SqlException When ex.Number = 547
            Throw New Exception("No se puede eliminar este registro, esta siendo usado")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
