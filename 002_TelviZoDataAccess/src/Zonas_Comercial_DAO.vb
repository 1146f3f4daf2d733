Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Shared helpers that list, count, insert, read, rename and delete rows of PLANIFICACION_ZONA
''' (idzona, zona) through Enterprise Library's SqlDatabase. Reads run directly on the database
''' object. Each write opens its own connection and transaction, commits only when exactly one row
''' is affected, and otherwise rolls back and returns False. Failures surface as a new Exception
''' with the original message, except in Eliminar, which turns a constraint conflict into a fixed
''' message.
''' </summary>
Public Class Zonas_Comercial_DAO
    ''' <summary>
    ''' filtro is appended verbatim as an extra SQL condition after the constant 1=1, so the base
    ''' WHERE stays valid when filtro is empty; e.g. filtro "zona like 'N%'" yields "... where 1=1
    ''' and zona like 'N%'". Callers pass a complete predicate.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String = "SELECT idzona, zona FROM PLANIFICACION_ZONA where 1=1 "

        If Not (filtro = "") Then
            sql = sql & " and  " & filtro
        End If

        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns how many rows carry the given idzona, 0 when none; the scalar is converted
    ''' implicitly to Integer.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal idZona As Integer) As Integer
        Dim sql As String = "SELECT COUNT(idzona) FROM PLANIFICACION_ZONA WHERE idzona=@idzona"
        Dim db As New SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        db.AddInParameter(cmd, "@idzona", DbType.Int32, idZona)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteScalar(cmd)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Nuevo(ByVal BE As Zonas_Comercial_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim cantidad_rows As Integer
        Dim sql As String = ""
        Dim id_venta As Integer = 0
        Dim cmd As DbCommand
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    ' The next idzona is the maximum plus one, or 1 when the table is empty; e.g.
                    ' a max of 12 gives 13. The UPDLOCK, HOLDLOCK hints hold the lock until
                    ' commit, so two concurrent Nuevo calls cannot pick the same id.
                    sql = "select isnull(max(idzona),0)+1 from PLANIFICACION_ZONA WITH (UPDLOCK, HOLDLOCK) "
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cantidad_rows = CInt(db.ExecuteScalar(cmd, trans))
                    cmd.Dispose()
                    sql = "INSERT INTO PLANIFICACION_ZONA ( idzona, zona ) VALUES (@1,@2)"

                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                    cmd.Parameters("@1").Value = cantidad_rows
                    ' A Nothing zona is stored as an empty string.
                    cmd.Parameters("@2").Value = If(BE.Zona, "")
                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        trans.Commit()
                        Return True
                    Else
                        trans.Rollback()
                        Return False
                    End If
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
  ''' Fills a new Zonas_Comercial_BE from the row with the given idzona. If several rows match, each
  ''' iteration overwrites the fields and the last row read wins. With no match, the entity is
  ''' returned as freshly constructed.
  ''' </summary>
  Public Shared Function Obtener(ByVal idZona As Integer) As Zonas_Comercial_BE
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String = "SELECT idzona, zona  FROM PLANIFICACION_ZONA WHERE idzona=@1 "
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Dim BE As New Zonas_Comercial_BE
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idZona
            Using Dr As DbDataReader = db.ExecuteReader(cmd)
                If Dr.HasRows Then
                    While Dr.Read
                        ' IIf evaluates both branches, which is harmless here since both only read
                        ' the current row; DBNull becomes 0 or an empty string.
                        BE.IdZona = IIf(IsDBNull(Dr("idzona")) = True, 0, Dr("idzona"))
                        BE.Zona = IIf(IsDBNull(Dr("Zona")) = True, "", Dr("Zona"))

                    End While
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Renames the zone identified by BE.IdZona; an id that matches no row gives False after
    ''' rollback.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Zonas_Comercial_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String = ""

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    sql = "UPDATE PLANIFICACION_ZONA SET zona=@1" & _
                          " WHERE idzona=@2"

                    Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar))
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int))
                    cmd.Parameters("@1").Value = If(BE.Zona, "")
                    cmd.Parameters("@2").Value = BE.IdZona

                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        trans.Commit()
                        Return True
                    Else
                        trans.Rollback()
                        Return False
                    End If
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
  ''' Deletes one zone; any affected-row count other than one rolls back and returns False.
  ''' </summary>
  Public Shared Function Eliminar(ByVal idZona As Integer) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String = ""
        Dim id_venta As Integer = 0
        Dim cmd As DbCommand
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim trans As DbTransaction = cn.BeginTransaction
                Try
                    sql = "DELETE FROM PLANIFICACION_ZONA WHERE idzona=@1"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = idZona
                    If db.ExecuteNonQuery(cmd, trans) = 1 Then
                        trans.Commit()
                        Return True
                    Else
                        trans.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    trans.Rollback()
                    ' A bare Throw keeps the original SqlException, so the outer When filter can
                    ' still inspect its Number; wrapping it here would hide it.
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
