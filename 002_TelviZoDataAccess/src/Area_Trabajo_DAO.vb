' Reads and writes rows of the m_area_trabajo table through the Enterprise Library SqlDatabase
' wrapper, building a new wrapper from General.Conexion() on every call. Nuevo and Actualiza each
' open their own connection and transaction so that the Auditoria_DAO record, its movement entry
' and the table write either all commit or all roll back. The other methods run single statements
' without a transaction. Obtener signals a missing row by returning an entity with an empty
' area_trabajo. anular marks rows with codigo_estado '05', which Listar_Todos then leaves out.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

Public Class Area_Trabajo_DAO

    ''' <summary>
    ''' Returns every area except those marked by anular. idauditoria comes back as 0 instead of
    ''' DBNull, so callers always read a number even when no audit record is linked.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable
        Dim SQL As String = "SELECT area_trabajo,descripcion,codigo_estado,abreviado, ISNULL(idauditoria,0) AS idauditoria FROM m_area_trabajo where codigo_estado<>'05' "
        Dim BD As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim CMD As DbCommand = BD.GetSqlStringCommand(SQL)
        Try
            CMD.CommandTimeout = 100000000
            Dim myTable As DataTable = BD.ExecuteDataSet(CMD).Tables(0)
            Return myTable
        Catch ex As Exception
            ' Only the message is carried into the new Exception, so callers lose the original
            ' exception type and stack trace and can only catch Exception.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates an area with the next numeric code. Returns True only when both audit steps succeed
    ''' and the INSERT affects exactly one row. Every other outcome rolls back and returns False,
    ''' and errors roll back and are rethrown.
    ''' </summary>
    Public Shared Function Nuevo(BE As Area_Trabajo_BE) As Boolean
        Dim BD As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim CMD As DbCommand
        Dim Siguiente As String
        Siguiente = ""

        Dim SQL As String

        Try
            Using CN As DbConnection = BD.CreateConnection
                CN.Open()
                Dim TR As DbTransaction = CN.BeginTransaction
                Try

                    ' An idauditoria of 0 means the entity has no audit record yet, so one is
                    ' created inside the same transaction. If that call yields 0 or less, nothing
                    ' is inserted and the transaction rolls back.
                    If BE.idauditoria = 0 Then BE.idauditoria = Auditoria_DAO.Nuevo("AREA_TRABAJO", TR)
                    If BE.idauditoria > 0 Then
                        ' Logs a movement of type 1 against the audit record, where Actualiza uses
                        ' 2. A False result abandons the insert and falls through to the rollback.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, BE.descripcion, TR) Then
                            ' UPDLOCK with HOLDLOCK keeps the range locked until this transaction
                            ' ends. A second Nuevo running at the same time therefore waits here
                            ' instead of reading the same highest code and producing a duplicate.
                            SQL = "SELECT TOP 1 CAST(area_trabajo AS INT) AS area_trabajo FROM m_area_trabajo WITH (UPDLOCK, HOLDLOCK) ORDER BY CAST(area_trabajo AS INT) DESC"

                            CMD = BD.GetSqlStringCommand(SQL)
                            CMD.CommandTimeout = 100000000
                            Using DR As DbDataReader = BD.ExecuteReader(CMD, TR)
                                If DR.HasRows Then
                                    While DR.Read
                                        Dim Codigo As Double
                                        ' Worked case: a highest code of '07' casts to 7, and
                                        ' adding 1 gives 8, formatted as '08'. A highest code of
                                        ' '99' gives 100, which stays '100' because the '00'
                                        ' format only pads to at least two digits.
                                        Codigo = Val(DR("area_trabajo")) + 1
                                        Siguiente = Codigo.ToString("00")
                                    End While
                                Else
                                    ' An empty table starts numbering at '01'.
                                    Siguiente = "01"
                                End If
                            End Using

                            SQL = ""

                            CMD.Dispose()

                            ' The generated code and the audit id are spliced into the SQL text,
                            ' while the remaining fields go in as parameters with null strings
                            ' sent as empty strings.
                            SQL = "INSERT INTO m_area_trabajo (area_trabajo,descripcion,codigo_estado,idauditoria,flag_disponible,abreviado,flag_partida_obra ) VALUES ('" & Siguiente & "',@descripcion,@codigo_estado,'" & BE.idauditoria & "',@flag_disponible,@abreviado,@flag_partida_obra)"
                            CMD = BD.GetSqlStringCommand(SQL)
                            BD.AddInParameter(CMD, "@descripcion", DbType.String, If(BE.descripcion, ""))
                            BD.AddInParameter(CMD, "@codigo_estado", DbType.String, If(BE.codigo_estado, ""))
                            BD.AddInParameter(CMD, "@flag_disponible", DbType.String, If(BE.flag_disponible, ""))
                            BD.AddInParameter(CMD, "@abreviado", DbType.String, If(BE.abreviado, ""))
                            BD.AddInParameter(CMD, "@flag_partida_obra", DbType.String, If(BE.flag_partida_obra, ""))
                            CMD.CommandTimeout = 100000000
                            If BD.ExecuteNonQuery(CMD, TR) = 1 Then
                                TR.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit record or its movement could not be created, or when
                    ' the INSERT did not affect exactly one row.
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
    ''' Looks up one area by code and fills null columns with defaults: state '01', flag_disponible
    ''' 'S', flag_partida_obra 'N' and audit id 0. If no row matches, the returned entity has
    ''' area_trabajo set to "", which callers can test to detect absence.
    ''' </summary>
    Public Shared Function Obtener(Area_Trabajo As String) As Area_Trabajo_BE
        Dim SQL As String = "SELECT area_trabajo,descripcion,codigo_estado,idauditoria,flag_disponible,abreviado,flag_partida_obra FROM m_area_trabajo WHERE area_trabajo=@area_trabajo "
        Dim BD As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim CMD As DbCommand = BD.GetSqlStringCommand(SQL)
        BD.AddInParameter(CMD, "@area_trabajo", DbType.String, If(Area_Trabajo, ""))

        Dim BE As New Area_Trabajo_BE()
        Try
            CMD.CommandTimeout = 100000000
            Using DR As DbDataReader = BD.ExecuteReader(CMD)
                If DR.HasRows Then
                    ' If several rows matched the code, the values of the last row read would
                    ' remain in BE.
                    While DR.Read
                        BE.area_trabajo = IIf(IsDBNull(DR("area_trabajo")) = True, "", DR("area_trabajo"))
                        BE.descripcion = IIf(IsDBNull(DR("descripcion")) = True, "", DR("descripcion"))
                        BE.codigo_estado = IIf(IsDBNull(DR("codigo_estado")) = True, "01", DR("codigo_estado"))
                        BE.idauditoria = IIf(IsDBNull(DR("idauditoria")) = True, 0, DR("idauditoria"))
                        BE.flag_disponible = IIf(IsDBNull(DR("flag_disponible")) = True, "S", DR("flag_disponible"))
                        BE.abreviado = IIf(IsDBNull(DR("abreviado")) = True, "", DR("abreviado"))
                        BE.flag_partida_obra = IIf(IsDBNull(DR("flag_partida_obra")) = True, "N", DR("flag_partida_obra"))
                    End While
                    Return BE
                End If
            End Using
            BE.area_trabajo = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the row whose area_trabajo matches BE.area_trabajo, using the same audit-then-write
    ''' transaction as Nuevo but logging movement type 2. The code itself cannot be changed here
    ''' because it is the WHERE key.
    ''' </summary>
    Public Shared Function Actualiza(BE As Area_Trabajo_BE) As Boolean
        Dim BD As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())

        Dim SQL As String
        Try
            Using CN As DbConnection = BD.CreateConnection
                CN.Open()
                Dim TR As DbTransaction = CN.BeginTransaction
                Try

                    If BE.idauditoria = 0 Then BE.idauditoria = Auditoria_DAO.Nuevo("AREA_TRABAJO", TR)
                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, BE.descripcion, TR) Then

                            SQL = "UPDATE m_area_trabajo SET descripcion=@descripcion,codigo_estado=@codigo_estado,idauditoria='" & BE.idauditoria &
                                    "' ,flag_disponible=@flag_disponible ,abreviado=@abreviado ,flag_partida_obra=@flag_partida_obra where area_trabajo=@area_trabajo"
                            Dim CMD As DbCommand = BD.GetSqlStringCommand(SQL)
                            BD.AddInParameter(CMD, "@descripcion", DbType.String, If(BE.descripcion, ""))
                            BD.AddInParameter(CMD, "@codigo_estado", DbType.String, If(BE.codigo_estado, ""))
                            BD.AddInParameter(CMD, "@flag_disponible", DbType.String, If(BE.flag_disponible, ""))
                            BD.AddInParameter(CMD, "@abreviado", DbType.String, If(BE.abreviado, ""))
                            BD.AddInParameter(CMD, "@flag_partida_obra", DbType.String, If(BE.flag_partida_obra, ""))
                            BD.AddInParameter(CMD, "@area_trabajo", DbType.String, If(BE.area_trabajo, ""))
                            CMD.CommandTimeout = 100000000
                            ' Zero rows (an unknown code) or more than one row both roll back the
                            ' audit entries and return False.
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
    ''' Feeds selection lists with rows whose codigo_estado is '01' or null, sorted by description.
    ''' A null flag_partida_obra is reported as 'N'.
    ''' </summary>
    Public Shared Function Lista_CB() As Object
        Dim SQL As String = "SELECT area_trabajo,descripcion,flag_partida_obra=isnull(flag_partida_obra,'N') FROM m_area_trabajo WHERE ISNULL(codigo_estado,'01')='01' ORDER BY descripcion"
        Dim BD As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim CMD As DbCommand = BD.GetSqlStringCommand(SQL)
        Try
            CMD.CommandTimeout = 100000000
            Dim myTable As DataTable = BD.ExecuteDataSet(CMD).Tables(0)
            Return myTable
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Soft delete: the row stays in the table with codigo_estado '05', which hides it from both
    ''' Listar_Todos and Lista_CB. Returns True only when exactly one row changed, and no audit
    ''' movement is written here.
    ''' </summary>
    Public Shared Function anular(ByVal area_trabajo As String) As Boolean
        Dim SQL As String = "update m_area_trabajo set codigo_estado='05' where area_trabajo = @area_trabajo "
        Dim BD As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim CMD As DbCommand = BD.GetSqlStringCommand(SQL)
        BD.AddInParameter(CMD, "@area_trabajo", DbType.String, If(area_trabajo, ""))
        Dim ReturnBoolean As Boolean = False
        Try
            CMD.CommandTimeout = 100000000
            If BD.ExecuteNonQuery(CMD) = 1 Then ReturnBoolean = True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return ReturnBoolean
    End Function

    ''' <summary>
    ''' Lists the areas linked to a user through m_area_trabajo_jefe. Because of the ISNULL on
    ''' b.codigo_estado, a link whose area row does not exist still passes the filter and comes back
    ''' with a null descripcion.
    ''' </summary>
    Public Shared Function Lista_CB_Detalles(ByVal Codigo_Usuario As String) As Object
        Dim SQL As String = "SELECT a.area_trabajo,b.descripcion FROM m_area_trabajo_jefe a with (nolock) LEFT JOIN m_area_trabajo b with (nolock) ON a.area_trabajo=b.area_trabajo WHERE ISNULL(b.codigo_estado,'01')='01' AND a.codigo_usuario=@codigo_usuario ORDER BY b.descripcion"
        Dim BD As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion())
        Dim CMD As DbCommand = BD.GetSqlStringCommand(SQL)
        BD.AddInParameter(CMD, "@codigo_usuario", DbType.String, If(Codigo_Usuario, ""))
        Try
            CMD.CommandTimeout = 100000000
            Dim myTable As DataTable = BD.ExecuteDataSet(CMD).Tables(0)
            Return myTable
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
