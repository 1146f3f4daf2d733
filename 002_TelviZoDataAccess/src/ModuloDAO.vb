' Reads and writes program records in erp_programas and their access-type links in
' erp_programa_acceso, keyed by the integer idprograma, through the Enterprise Library
' SqlDatabase. Each shared function builds its own database object from General.Conexion, so no
' state is kept between calls. Actualiza and Nuevo write the program row and its access rows in
' one transaction and report failure through their return value. The read functions and Eliminar
' rethrow errors instead. Enum values from Definiciones.eTipoAcceso and General.eModulo become
' display text by replacing underscores with spaces.
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Public Class ModuloDAO

    Public Shared Function ListaTodos() As DataTable
        Dim BD As New SqlDatabase(General.Conexion)

        ' The LEFT JOIN yields one row per program and access pair. A program with three accesses
        ' appears three times, and one with no accesses appears once with idacceso null.
        Dim TSQL As String = "SELECT P.idmodulo,P.idprograma,P.programa,A.idacceso,P.codigo FROM erp_programas P LEFT JOIN erp_programa_acceso A ON P.idprograma=A.idprograma "

        Dim cm As DbCommand = BD.GetSqlStringCommand(TSQL)
        Dim DT As New DataTable
        Try
            DT = BD.ExecuteDataSet(cm).Tables(0)
            Dim dc As DataColumn = New DataColumn()
            dc.DataType = Type.GetType("System.String")
            dc.ColumnName = "acceso"
            DT.Columns.Add(dc)
            dc = New DataColumn()
            dc.DataType = Type.GetType("System.String")
            dc.ColumnName = "modulo"
            DT.Columns.Add(dc)
            For Each DR As DataRow In DT.Rows
                If Not IsDBNull(DR.Item("idacceso")) Then
                    ' The integer idacceso is converted to the enum; a value with no named member
                    ' prints as its number through ToString.
                    Dim ACC As Definiciones.eTipoAcceso = DR.Item("idacceso")
                    ' A member named X_Y shows as "X Y"; rows whose idacceso is null keep acceso
                    ' as DBNull.
                    DR.Item("acceso") = ACC.ToString.Replace("_", " ")
                End If
                Dim [MOD] As General.eModulo = DR.Item("idmodulo")
                DR.Item("modulo") = [MOD].ToString.Replace("_", " ")
            Next
            ' AcceptChanges marks the filled display columns as original data, so the caller sees
            ' no pending row edits.
            DT.AcceptChanges()
            Return DT
        Catch ex As Exception
            ' Wrapping keeps only the message; the original exception type and stack trace are not
            ' carried to the caller.
            Throw New Exception(ex.Message)
        End Try

    End Function
    Public Shared Function Actualiza(ByVal BE As ModuloBE) As Boolean
        Dim BD As New SqlDatabase(General.Conexion)
        Dim TSQL As String = "UPDATE erp_programas SET programa=@programa,codigo=" & BE.Codigo & ",idmodulo='" & BE.IDModulo & "' WHERE idprograma=" & BE.IDPrograma
        Dim cm As DbCommand = BD.GetSqlStringCommand(TSQL)
        ' A Programa of Nothing is stored as an empty string, not NULL.
        BD.AddInParameter(cm, "@programa", DbType.String, If(BE.Programa, String.Empty))
        Using TRANS As DbConnection = BD.CreateConnection()
            TRANS.Open()
            Dim TR As DbTransaction = TRANS.BeginTransaction()
            Try
                ' Any count other than exactly one updated row, such as zero for an unknown
                ' idprograma, rolls back and returns False before the accesses are touched.
                If BD.ExecuteNonQuery(cm, TR) <> 1 Then
                    TR.Rollback()
                    Return False
                End If
                'Eliminamos Accesos Existentes
                TSQL = "DELETE FROM erp_programa_acceso WHERE idprograma=" & BE.IDPrograma
                Dim cm1 As DbCommand = BD.GetSqlStringCommand(TSQL)
                ' The old accesses are removed inside the same transaction, so a later failure
                ' restores them on rollback; the count is not checked because zero deleted rows is
                ' valid.
                BD.ExecuteNonQuery(cm1, TR)
                'Agregamos los permisos
                TSQL = ""
                ' With an empty Accesos list the program is left with no access rows; if Accesos
                ' is Nothing, Count throws and the Catch rolls back and returns False.
                If BE.Accesos.Count > 0 Then
                    For Each ACC In BE.Accesos
                        ' The INSERT statements are joined with semicolons and sent as one batch.
                        TSQL = TSQL & "INSERT INTO erp_programa_acceso (idprograma,idacceso) VALUES (" & BE.IDPrograma & "," & ACC & ");"
                    Next
                    Dim cm2 As DbCommand = BD.GetSqlStringCommand(TSQL)
                    ' ExecuteNonQuery sums affected rows across the batch, so three accesses must
                    ' report 3 or everything is rolled back.
                    If BD.ExecuteNonQuery(cm2, TR) <> BE.Accesos.Count Then
                        TR.Rollback()
                        Return False
                    End If
                End If
                TR.Commit()
                Return True
            Catch ex As Exception
                TR.Rollback()
                Return False
            End Try
        End Using

    End Function
    Public Shared Function Nuevo(ByVal BE As ModuloBE) As Integer
        Dim BD As New SqlDatabase(General.Conexion)
        Dim NewID As Integer
        ' The new key is the highest existing idprograma plus one, so 41 gives 42, and an empty
        ' table gives 1. This read runs before, and outside, the transaction.
        Dim TSQL As String = "SELECT TOP 1 idprograma FROM erp_programas ORDER BY idprograma DESC"
        Dim cm As DbCommand = BD.GetSqlStringCommand(TSQL)
        Using DR As DbDataReader = BD.ExecuteReader(cm)
            If DR.HasRows Then
                DR.Read()
                NewID = DR.Item("idprograma") + 1
            Else
                NewID = 1
            End If
        End Using
        TSQL = "INSERT INTO erp_programas (idprograma,codigo,idmodulo,programa) VALUES (" & NewID & "," & BE.Codigo & "," & BE.IDModulo & ",@programa)"
        cm = BD.GetSqlStringCommand(TSQL)
        BD.AddInParameter(cm, "@programa", DbType.String, If(BE.Programa, String.Empty))
        Using TRANS As DbConnection = BD.CreateConnection()
            TRANS.Open()
            Dim TR As DbTransaction = TRANS.BeginTransaction()
            Try
                If BD.ExecuteNonQuery(cm, TR) <> 1 Then
                    TR.Rollback()
                    ' Returning Nothing from an Integer function yields 0. Because generated ids
                    ' start at 1, the caller can treat 0 as failure.
                    Return Nothing
                End If
                TSQL = ""
                If BE.Accesos.Count > 0 Then
                    For Each ACC In BE.Accesos
                        TSQL = TSQL & "INSERT INTO erp_programa_acceso (idprograma,idacceso) VALUES (" & NewID & "," & ACC & ");"
                    Next
                    Dim cm2 As DbCommand = BD.GetSqlStringCommand(TSQL)
                    If BD.ExecuteNonQuery(cm2, TR) <> BE.Accesos.Count Then
                        TR.Rollback()
                        Return Nothing
                    End If
                End If
                TR.Commit()
                Return NewID
            Catch ex As Exception
                TR.Rollback()
                Return Nothing
            End Try
        End Using
    End Function

    Public Shared Function Leer(ByVal IDPrograma As Integer) As ModuloBE
        Dim BD As New SqlDatabase(General.Conexion)
        Dim TSQL As String = "SELECT * FROM erp_programas WHERE idprograma=" & IDPrograma
        Dim cm As DbCommand = BD.GetSqlStringCommand(TSQL)
        Dim BE As New ModuloBE
        Dim LS As New List(Of Definiciones.eTipoAcceso)
        Try
            Using DR As DbDataReader = BD.ExecuteReader(cm)
                ' If no program matches, a fresh ModuloBE is returned with none of its properties
                ' read from the database.
                If DR.HasRows Then
                    DR.Read()
                    ' IIf evaluates both branches; null columns become Nothing, which for a
                    ' value-type property means its default.
                    BE.Programa = IIf(IsDBNull(DR.Item("programa")), Nothing, DR.Item("programa"))
                    BE.Codigo = IIf(IsDBNull(DR.Item("codigo")), Nothing, DR.Item("codigo"))
                    BE.IDPrograma = IDPrograma
                    BE.IDModulo = IIf(IsDBNull(DR.Item("idmodulo")), Nothing, DR.Item("idmodulo"))

                    'Buscamos los Accesos Registrados
                    TSQL = "SELECT idacceso FROM erp_programa_acceso WHERE idprograma=" & IDPrograma
                    cm = BD.GetSqlStringCommand(TSQL)
                    Using ACCDR As DbDataReader = BD.ExecuteReader(cm)
                        If ACCDR.HasRows Then
                            While ACCDR.Read
                                LS.Add(ACCDR.Item("idacceso"))
                            End While
                        End If
                    End Using
                    BE.Accesos = LS
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function AccesosPrograma(ByVal IDPrograma As String) As DataTable
        Dim BD As New SqlDatabase(General.Conexion)
        Dim TSQL As String = "SELECT A.idacceso FROM erp_programas P INNER JOIN erp_programa_acceso A ON P.idprograma=A.idprograma WHERE P.idprograma=@idprograma"
        Dim cm As DbCommand = BD.GetSqlStringCommand(TSQL)
        ' The id is bound as a string parameter and compared against idprograma on the server.
        BD.AddInParameter(cm, "@idprograma", DbType.String, If(IDPrograma, String.Empty))
        Dim DT As New DataTable
        Try
            DT = BD.ExecuteDataSet(cm).Tables(0)
            Dim dc As DataColumn = New DataColumn()
            dc.DataType = Type.GetType("System.Boolean")
            dc.ColumnName = "marca"
            DT.Columns.Add(dc)
            dc = New DataColumn()
            dc.DataType = Type.GetType("System.String")
            dc.ColumnName = "acceso"
            DT.Columns.Add(dc)
            Dim DR As DataRow
            ' Each enum value ends up with exactly one flagged row. For example, a program holding
            ' accesses 1 and 3, with an enum of four values, gives four rows, two marked True.
            ' Appended rows follow the fetched ones, and fetched rows matching no enum member keep
            ' marca null.
            For Each ACC As Definiciones.eTipoAcceso In [Enum].GetValues(GetType(Definiciones.eTipoAcceso))
                ' Concatenating the enum with a string uses its numeric value, so the filter reads
                ' like idacceso=3.
                Dim DRO() As DataRow = DT.Select("idacceso=" & ACC)
                If DRO.Length > 0 Then
                    DRO(0).Item("marca") = True
                    DRO(0).Item("acceso") = ACC.ToString.Replace("_", " ")
                Else
                    DR = DT.NewRow
                    DR.Item("idacceso") = ACC
                    DR.Item("marca") = False
                    DR.Item("acceso") = ACC.ToString.Replace("_", " ")
                    DT.Rows.Add(DR)
                End If
            Next
            DT.AcceptChanges()
            Return DT
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Eliminar(ByVal IDPrograma As Integer) As Boolean
        Dim BD As New SqlDatabase(General.Conexion)

        Dim TSQL As String = "DELETE FROM erp_programas WHERE idprograma=" & IDPrograma
        Dim cm As DbCommand = BD.GetSqlStringCommand(TSQL)
        Try
            ' True only when exactly one row is removed, and this statement targets only
            ' erp_programas; zero rows for an unknown id gives False.
            If BD.ExecuteNonQuery(cm) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
