' Manages the location types in MANTENIMIENTO_TIPO_LOCALIZACION, each a name with a NIVEL level,
' through a SqlDatabase built from General.Conexion. Listar_Tipo_Localizacion returns all types
' with a readable level label, and Obtener loads one into a TipoLocalizacion_BE. Nuevo and
' Actualiza each write one row inside their own transaction, committing on the expected row count
' and rolling back otherwise. Errors are rethrown as a new Exception with the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Public Class Tipo_Localizacion_DAO

    Public Shared Function Listar_Tipo_Localizacion() As DataTable
        ' NIVEL is compared to the strings '1', '2' and '3' and labelled RAIZ, INTERMEDIO and
        ' ULTIMO NIVEL; any other value, including NULL, gets an empty DESNIVEL. For example, a
        ' row with NIVEL 2 comes back with DESNIVEL INTERMEDIO.
        Dim strCommand As String = "SELECT " & _
                                      "IDTIPO_LOCALIZACION," & _
                                      " TIPO_LOCALIZACION," & _
                                      " NIVEL," & _
                                      " case nivel" & _
                                      " when '1' then 'RAIZ'" & _
                                      " WHEN '2' THEN 'INTERMEDIO'" & _
                                      " WHEN '3' THEN 'ULTIMO NIVEL'" & _
                                      " ELSE ''" & _
                                      " END AS DESNIVEL" & _
                                      " FROM MANTENIMIENTO_TIPO_LOCALIZACION"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCommand)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Inserts a new type and returns True when at least one row was inserted; no id is sent, so
    ''' IDTIPO_LOCALIZACION takes whatever value the table supplies.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As TipoLocalizacion_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using Conexion As IDbConnection = db.CreateConnection
                Conexion.Open()
                Dim Transaccion As IDbTransaction = Conexion.BeginTransaction

                Try
                    ' Nivel is concatenated into the statement as a number, while the name goes as
                    ' a parameter, with Nothing stored as an empty string.
                    Dim strCommand As String = "INSERT INTO MANTENIMIENTO_TIPO_LOCALIZACION" & _
                    " " & _
                    "(TIPO_LOCALIZACION," & _
                    " NIVEL)" & _
                    "values(@Tipo_Localizacion," & BE.Nivel & ");"

                    Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCommand)
                    db.AddInParameter(cmd, "@Tipo_Localizacion", DbType.String, If(BE.Tipo_Localizacion, ""))
                    cmd.CommandTimeout = 100000000
                    Dim Retorno As Boolean = (db.ExecuteNonQuery(cmd, Transaccion) >= 1)

                    If Retorno Then
                        Transaccion.Commit()
                        Return True
                    Else
                        Transaccion.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    ' Rolling back before rethrowing leaves nothing written when the insert fails.
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns the matching type, or a TipoLocalizacion_BE with default values when none matches;
    ''' NULL columns become 0 or an empty string.
    ''' </summary>
    Public Shared Function Obtener(ByVal idTipo_Localizacion As Integer) As TipoLocalizacion_BE
        Dim db As New SqlDatabase(General.Conexion)
        Dim strCommand As String = "SELECT IDTIPO_LOCALIZACION," & _
                                  " TIPO_LOCALIZACION," & _
                                  " NIVEL " & _
                                  " FROM MANTENIMIENTO_TIPO_LOCALIZACION WHERE IDTIPO_LOCALIZACION='" & idTipo_Localizacion & "' "
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCommand)
        Dim BE As New TipoLocalizacion_BE
        Try
            cmd.CommandTimeout = 100000000
            Using reader As System.Data.Common.DbDataReader = db.ExecuteReader(cmd)
                If reader.HasRows Then
                    While (reader.Read)
                        BE.IdTipo_Localizacion = IIf(IsDBNull(reader("IDTIPO_LOCALIZACION")), 0, reader("IDTIPO_LOCALIZACION"))
                        BE.Tipo_Localizacion = IIf(IsDBNull(reader("TIPO_LOCALIZACION")), "", reader("TIPO_LOCALIZACION"))
                        BE.Nivel = IIf(IsDBNull(reader("NIVEL")), 0, reader("NIVEL"))

                    End While
                    Return BE
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the name and level of the type identified by IdTipo_Localizacion, returning True
    ''' only when exactly one row changed.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As TipoLocalizacion_BE) As Boolean
        Dim strCommand As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using Conexion As System.Data.Common.DbConnection = db.CreateConnection
                Conexion.Open()
                Dim Transaccion As System.Data.Common.DbTransaction = Conexion.BeginTransaction
                Try
                    ' Nivel and the id are embedded as quoted literals, and only the name is a
                    ' parameter, with Nothing sent as an empty string.
                    strCommand = "UPDATE MANTENIMIENTO_TIPO_LOCALIZACION SET TIPO_lOCALIZACION=@Tipo_Localizacion, " & _
                    "NIVEL='" & BE.Nivel & "'" & _
                    " WHERE IDTIPO_LOCALIZACION='" & BE.IdTipo_Localizacion & "'"
                    Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCommand)
                    db.AddInParameter(cmd, "@Tipo_Localizacion", DbType.String, If(BE.Tipo_Localizacion, ""))
                    cmd.CommandTimeout = 100000000
                    ' Zero rows, as with an id that does not exist, roll back and return False
                    ' rather than raising an error.
                    Dim Retorno As Boolean = (db.ExecuteNonQuery(cmd, Transaccion) = 1)
                    If Retorno Then
                        Transaccion.Commit()
                        Return True
                    End If
                    Transaccion.Rollback()
                    Return False
                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
