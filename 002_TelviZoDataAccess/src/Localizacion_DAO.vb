' Reads and writes the location hierarchy in MANTENIMIENTO_LOCALIZACION, and lists branches from
' M_SUCURSALES, through a SqlDatabase built from General.Conexion. The methods share no state. The
' list methods return the first table of a DataSet, Obtener maps one row into a Localizacion_BE,
' and Nuevo inserts inside a transaction that it commits or rolls back itself. Failures are
' rethrown as a new Exception carrying only the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Public Class Localizacion_DAO

    Public Shared Function Listar_Localizacion() As DataTable
        ' Flattens the three-level tree into one row per location. Type 1 rows fill only GRUPO.
        ' Type 2 rows put their parent's name in GRUPO and their own in ZONA. Type 3 rows put the
        ' grandparent, parent and own names in GRUPO, ZONA and SUCURSAL. LEFT JOIN keeps a row
        ' with NULL ancestor names when a parent id matches nothing, and rows of any other type
        ' are left out.
        Dim strCommand As String = "SELECT " & _
" IDLOCALIZACION," & _
" X.GRUPO," & _
" X.ZONA," & _
 " X.SUCURSAL" & _
" FROM (" & _
"SELECT M1.IDLOCALIZACION, M1.LOCALIZACION as GRUPO, '' as ZONA," & _
" '' as SUCURSAL" & _
 " FROM MANTENIMIENTO_LOCALIZACION M1" & _
 " WHERE M1.IDTIPO_LOCALIZACION = 1" & _
" UNION all" & _
 " SELECT M1.IDLOCALIZACION, M2.LOCALIZACION as GRUPO, M1.LOCALIZACION as ZONA," & _
 " '' as SUCURSAL" & _
 " FROM MANTENIMIENTO_LOCALIZACION M1" & _
 " LEFT JOIN MANTENIMIENTO_LOCALIZACION M2 ON M2.IDLOCALIZACION = M1.IDLOCALIZACION_PADRE" & _
    " WHERE M1.IDTIPO_LOCALIZACION =2" & _
 " UNION all" & _
" SELECT M1.IDLOCALIZACION, M3.LOCALIZACION as GRUPO, M2.LOCALIZACION as ZONA," & _
" M1.LOCALIZACION as SUCURSAL" & _
" FROM MANTENIMIENTO_LOCALIZACION M1" & _
" LEFT JOIN MANTENIMIENTO_LOCALIZACION M2 ON M2.IDLOCALIZACION = M1.IDLOCALIZACION_PADRE" & _
" LEFT JOIN MANTENIMIENTO_LOCALIZACION M3 ON M3.IDLOCALIZACION = M2.IDLOCALIZACION_PADRE" & _
  " WHERE M1.IDTIPO_LOCALIZACION = 3) X ORDER BY IDLOCALIZACION"

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCommand)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Listar_Sucursal() As DataTable
        Dim strCommand As String = "SELECT IDSUCURSAL, SUCURSAL FROM M_SUCURSALES"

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
    ''' Inserts a location whose id is computed inside the same transaction, returning True only
    ''' when the insert reports at least one affected row.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Localizacion_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using Conexion As IDbConnection = db.CreateConnection
                Conexion.Open()
                Dim Transaccion As IDbTransaction = Conexion.BeginTransaction

                Try
                    ' UPDLOCK with HOLDLOCK holds the lock until commit, so two concurrent calls
                    ' cannot read the same maximum. On an empty table ISNULL turns the NULL max
                    ' into 0, giving id 1; with max 7 the new id is 8.
                    Dim strCommand As String = "select isnull(max(idlocalizacion),0)+1 from MANTENIMIENTO_LOCALIZACION WITH (UPDLOCK, HOLDLOCK) "
                    Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCommand)
                    cmd.CommandTimeout = 100000000
                    Dim Codigo As Integer = db.ExecuteScalar(cmd, Transaccion)
                    ' The id, type, branch and parent values are written into the SQL text, and
                    ' only the name goes through a parameter, where Nothing is stored as an empty
                    ' string.
                    strCommand = "INSERT INTO MANTENIMIENTO_LOCALIZACION (" & _
                    "idlocalizacion," & _
                    " IDTIPO_LOCALIZACION," & _
                    " LOCALIZACION," & _
                    " IDSUCURSAL," & _
                    " IDLOCALIZACION_PADRE)" & _
                    " " & _
                    "VALUES (" & Codigo & "," & BE.IdTipoLocalizacion & ",@Localizacion, " & IIf(BE.IdSucursal = 0, 0, BE.IdSucursal) & ", " & BE.IdLocalizacionPadre & " );"

                    cmd = db.GetSqlStringCommand(strCommand)
                    db.AddInParameter(cmd, "@Localizacion", DbType.String, If(BE.Localizacion, ""))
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
                    ' Rolling back here undoes either statement and releases the lock taken by the
                    ' max query.
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' When no row matches, the new object comes back with its default values; NULL columns become
    ''' 0 or an empty string.
    ''' </summary>
    Public Shared Function Obtener(ByVal idLocalizacion As Integer) As Localizacion_BE
        Dim db As New SqlDatabase(General.Conexion)
        Dim strCommand As String = "SELECT IDLOCALIZACION, IDTIPO_LOCALIZACION," & _
                    " LOCALIZACION," & _
                    " IDSUCURSAL," & _
                    " IDLOCALIZACION_PADRE FROM MANTENIMIENTO_LOCALIZACION WHERE IDLOCALIZACION = " & idLocalizacion & " "
        Dim cmd As System.Data.Common.DbCommand = db.GetSqlStringCommand(strCommand)
        Dim BE As New Localizacion_BE
        Try
            cmd.CommandTimeout = 100000000
            Using reader As System.Data.Common.DbDataReader = db.ExecuteReader(cmd)
                If reader.HasRows Then
                    While (reader.Read)
                        BE.IdLocalizacion = IIf(IsDBNull(reader("IDLOCALIZACION")), 0, reader("IDLOCALIZACION"))
                        BE.IdTipoLocalizacion = IIf(IsDBNull(reader("IDTIPO_LOCALIZACION")), 0, reader("IDTIPO_LOCALIZACION"))
                        BE.Localizacion = IIf(IsDBNull(reader("LOCALIZACION")), "", reader("LOCALIZACION"))
                        BE.IdSucursal = IIf(IsDBNull(reader("IDSUCURSAL")), 0, reader("IDSUCURSAL"))
                        BE.IdLocalizacionPadre = IIf(IsDBNull(reader("IDLOCALIZACION_PADRE")), 0, reader("IDLOCALIZACION_PADRE"))
                    End While
                    Return BE
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
