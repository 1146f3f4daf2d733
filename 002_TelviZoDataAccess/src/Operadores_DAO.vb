Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' Reads and maintains operators in m_operadores (idoperador, operador). Each write opens its own
''' connection and transaction and commits only when exactly one row is affected.
''' </summary>
Public Class Operadores_DAO


    ''' <summary>
    ''' "where 1=1" lets the optional filter be appended with " and " whether or not it is present.
    ''' filtro is raw SQL condition text inserted as-is, for example "operador like 'A%'". In VB a
    ''' Nothing string compares equal to "", so Nothing and "" both list every operator ordered by
    ''' name.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sSQL As String = "SELECT idoperador, operador FROM m_operadores where 1=1 "
        If filtro <> "" Then
            sSQL &= " and  " & filtro
        End If
        sSQL &= " order by operador "

        Dim cmd As DbCommand
        cmd = db.GetSqlStringCommand(sSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns how many rows carry this id. A result of 0 means no such operator exists.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal idoperador As Integer) As Integer
        Dim sSQL As String = "SELECT COUNT(idoperador) FROM m_operadores WHERE idoperador=@idoperador"
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand
        cmd = db.GetSqlStringCommand(sSQL)
        cmd.Parameters.Add(New SqlParameter("@idoperador", idoperador))
        Try
            cmd.CommandTimeout = 100000000
            Return CInt(db.ExecuteScalar(cmd))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The insert supplies only the operador column. A Nothing name is stored as an empty string
    ''' rather than NULL.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As TelviZo.BusinessEntities.Operadores_BE) As Boolean

        'Instancio la base de datos
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sSQL As String = ""
        Dim idoperador As Integer = 0
        Dim cmd As DbCommand
        Try
            'Inicio conexion
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                'Comienzo transaccion
                Dim trx As DbTransaction
                trx = cn.BeginTransaction
                Try

                    sSQL = "INSERT INTO m_operadores (operador) VALUES (@1)"
                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                    cmd.Parameters("@1").Value = If(BE.Operador, "")

                    If db.ExecuteNonQuery(cmd, trx) = 1 Then
                        trx.Commit()
                        Return True
                    Else
                        trx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    trx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The integer id is embedded as a quoted literal, so the text is digits only and SQL Server
    ''' converts it for the comparison. When no row matches, the freshly constructed entity is
    ''' returned unchanged rather than Nothing, so callers must inspect its fields. If several rows
    ''' matched, the last one read would win.
    ''' </summary>
    Public Shared Function Obtener(ByVal idoperador As Integer) As TelviZo.BusinessEntities.Operadores_BE

        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sSQL As String = "SELECT idoperador, operador  FROM m_operadores WHERE idoperador='" & idoperador & "' order by operador "

        Dim cmd As DbCommand
        cmd = db.GetSqlStringCommand(sSQL)
        Dim rt As New TelviZo.BusinessEntities.Operadores_BE
        Try
            cmd.CommandTimeout = 100000000

            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read
                        ' DBNull columns become 0 and "" so the entity never holds DBNull.
                        rt.IdOperador = CType(IIf(IsDBNull(dr("idoperador")), 0, dr("idoperador")), Integer)
                        rt.Operador = CType(IIf(IsDBNull(dr("operador")), "", dr("operador")), String)
                    End While
                End If
            End Using
            Return rt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Actualiza(ByVal BE As TelviZo.BusinessEntities.Operadores_BE) As Boolean
        'Instancio la base de datos
        Dim sSQL As String = ""
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd As DbCommand
        Try
            'Inicio conexion
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                'Comienzo transaccion
                Dim trx As DbTransaction
                trx = cn.BeginTransaction
                Try
                    ' The id is embedded as a literal while the name is passed as a parameter. An
                    ' id that matches no row affects 0 rows, which rolls back and returns False.
                    sSQL = "UPDATE m_operadores SET operador=@1 WHERE idoperador='" & BE.IdOperador & "'"
                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                    cmd.Parameters("@1").Value = If(BE.Operador, "")

                    If db.ExecuteNonQuery(cmd, trx) = 1 Then
                        trx.Commit()
                        Return True
                    Else
                        trx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    trx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Eliminar(ByVal idoperador As Integer) As Boolean


        'Instancio la base de datos
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sSQL As String = ""
        Dim cmd As DbCommand
        Dim idusuario As Integer = 0
        Try
            'Inicio conexion
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                'Comienzo transaccion
                Dim trx As DbTransaction
                trx = cn.BeginTransaction
                Try

                    ' Deleting a missing id affects 0 rows and returns False rather than raising
                    ' an error.
                    sSQL = "delete m_operadores where idoperador ='" & idoperador & "'"

                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000

                    If db.ExecuteNonQuery(cmd, trx) = 1 Then
                        trx.Commit()
                        Return True
                    Else
                        trx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    trx.Rollback()
                    ' The bare Throw rethrows the original SqlException after the rollback. That
                    ' keeps its Number visible to the outer filter, and wrapping it here would
                    ' stop error 547 from ever matching.
                    Throw
                End Try
            End Using
        Catch ex As SqlException When ex.Number = 547
            Throw New Exception("No se puede eliminar este registro, esta siendo usado")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
