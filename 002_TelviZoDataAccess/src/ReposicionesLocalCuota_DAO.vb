Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities

Public Class ReposicionesLocalCuota_DAO


    ''' <summary>
    ''' Lists cuotas together with the name of their local. The inner join leaves out any cuota
    ''' whose idlocal has no local row. There is no company restriction here. The where 1=1 lets a
    ''' non-empty Filtro always be appended after "AND ", for example "a.idlocal = 3".
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Filtro As String) As DataTable
        Dim sql As String = "select idcuota, fecha, importe, a.idlocal, codigo_moneda, contribucion, b.LOCAL " & _
            " from reposiciones_local_cuota a  inner join reposiciones_local b with (nolock)  on a.idlocal = b.idlocal where 1=1 "

        If Filtro <> "" Then
            sql = sql & "AND " & Filtro
        End If

        ' The nolock hint on reposiciones_local reads that table without shared locks, so local
        ' rows that are not yet committed can show up in the result.
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
  
    ''' <summary>
    ''' Inserts one cuota in a transaction. It returns True after committing only when exactly one
    ''' row was inserted; otherwise it rolls back and returns False. Any exception rolls back and is
    ''' rethrown as a plain Exception holding only the message.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As ReposicionesLocalCuota_BE) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim idMovimiento As Integer
        Dim sql As String = ""
        Dim result As Boolean

        Try
            Using cnx As DbConnection = db.CreateConnection
                cnx.Open()
                Dim ttx As DbTransaction = cnx.BeginTransaction
                Try
                    sql = "select isnull(max(idlocal),0)+1 from reposiciones_local_cuota  "
                    Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000
                    idMovimiento = CInt(db.ExecuteScalar(cmd))
                    cmd.Dispose()
                    ' Idcuota is not in the column list, so its value must come from the table
                    ' itself. The date is formatted by Definiciones.MiFecha, while importe,
                    ' idlocal and contribucion are embedded as quoted literals for SQL Server to
                    ' convert.
                    sql = "INSERT INTO reposiciones_local_cuota (FECHA,IMPORTE,IDLOCAL,CODIGO_MONEDA,CONTRIBUCION)" & _
                                     " VALUES ('" & Definiciones.MiFecha(BE.Fecha) & "','" & CStr(BE.Importe) & _
                                               "','" & CStr(BE.IdLocal) & _
                                               "',@codigo_moneda," & _
                                               "'" & CStr(BE.Contribucion) & "')"
                    cmd = db.GetSqlStringCommand(sql)
                    ' Codigo_moneda is the only value sent as a parameter. If(BE.Codigo_Moneda,
                    ' "") turns Nothing into an empty string, so the column receives "" rather
                    ' than NULL.
                    db.AddInParameter(cmd, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                    cmd.CommandTimeout = 100000000
                    result = db.ExecuteNonQuery(cmd, ttx) = 1
                    If result Then

                        'Sql aditional
                        Dim AditionalSQL As String = ""
                        If AditionalSQL <> "" Then
                            cmd.Dispose()
                            cmd = db.GetSqlStringCommand(AditionalSQL)
                            cmd.CommandTimeout = 100000000
                            db.ExecuteNonQuery(cmd, ttx)
                        End If
                        'fin

                        ttx.Commit()
                        Return True
                    Else
                        ttx.Rollback()
                        Return False
                    End If

                Catch ex As Exception
                    ttx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads one cuota by idCuota with the local's name, without a company restriction. Because of
    ''' the inner join, a cuota whose local is missing counts as not found, and an unfilled entity
    ''' is returned.
    ''' </summary>
    Public Shared Function Obtener(ByVal idCuota As Integer) As ReposicionesLocalCuota_BE
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim sql As String = "select idcuota, fecha, importe, a.idlocal, codigo_moneda, contribucion, b.LOCAL " & _
           " from reposiciones_local_cuota a  inner join reposiciones_local b with (nolock)  on a.idlocal = b.idlocal where a.idCuota = " & _
           CStr(idCuota) & ""
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Dim BE As New ReposicionesLocalCuota_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read
                        BE.IdCuota = idCuota
                        ' Each null column gets a default of "" or 0. As in the other readers, the
                        ' last row read overwrites earlier ones.
                        BE.Fecha = IIf(IsDBNull(dr.Item("fecha")) = True, "", dr.Item("fecha"))
                        BE.Importe = IIf(IsDBNull(dr.Item("importe")) = True, 0, dr.Item("importe"))
                        BE.IdLocal = IIf(IsDBNull(dr.Item("idlocal")) = True, 0, dr.Item("idlocal"))
                        BE.Codigo_Moneda = IIf(IsDBNull(dr.Item("codigo_moneda")) = True, "", dr.Item("codigo_moneda"))
                        BE.Contribucion = IIf(IsDBNull(dr.Item("contribucion")) = True, 0, dr.Item("contribucion"))
                        BE.Local = IIf(IsDBNull(dr.Item("LOCAL")) = True, "", dr.Item("LOCAL"))
                    Loop
                    Return BE
                End If
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Updates fecha, importe, idlocal and contribucion by idcuota, leaving codigo_moneda
    ''' untouched. IdLocal, Contribucion and IdCuota are concatenated without quotes, so their
    ''' string form goes in as numeric SQL literals.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As ReposicionesLocalCuota_BE) As Boolean
        Dim db As Database
        Dim sql As String = ""
        Dim result As Boolean
        Dim cmd As DbCommand

        db = New SqlDatabase(General.Conexion)
        Try
            Using cnx As DbConnection = db.CreateConnection()
                cnx.Open()
                Dim ttx As DbTransaction = cnx.BeginTransaction
                Try
                    'Actualizo las cabeceras
                    sql = "UPDATE reposiciones_local_cuota SET " & _
                            " FECHA='" & Definiciones.MiFecha(BE.Fecha) & "', IMPORTE='" & CStr(BE.Importe) & _
                                    "', IDLOCAL=" & BE.IdLocal & _
                                    ", CONTRIBUCION=" & BE.Contribucion & _
                                    " WHERE IDCUOTA =" & BE.IdCuota & ""
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000

                    ' Success means exactly one changed row. A missing idcuota changes 0 rows,
                    ' which leads to a rollback and a False result.
                    result = db.ExecuteNonQuery(cmd, ttx) = 1


                    If result Then
                        ttx.Commit()
                        Return True
                    Else
                        ttx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ttx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Finds the row by idlocal and fecha instead of idcuota, and changes only importe and
    ''' contribucion. Anything other than exactly one match rolls back everything. For example, two
    ''' cuotas for local 3 on the same date make ExecuteNonQuery return 2, so neither is changed and
    ''' False is returned.
    ''' </summary>
    Public Shared Function ActualizaDesdeImportacion(ByVal BE As ReposicionesLocalCuota_BE) As Boolean
        Dim db As Database
        Dim sql As String = ""
        Dim result As Boolean
        Dim cmd As DbCommand

        db = New SqlDatabase(General.Conexion)
        Try
            Using cnx As DbConnection = db.CreateConnection()
                cnx.Open()
                Dim ttx As DbTransaction = cnx.BeginTransaction
                Try
                    'Actualizo las cabeceras
                    sql = "UPDATE reposiciones_local_cuota SET " & _
                            " IMPORTE='" & CStr(BE.Importe) & _
                                    "', CONTRIBUCION=" & BE.Contribucion & _
                                    " WHERE IDLOCAL =" & CStr(BE.IdLocal) & " and FECHA='" & Definiciones.MiFecha(BE.Fecha) & "'"
                    cmd = db.GetSqlStringCommand(sql)
                    cmd.CommandTimeout = 100000000

                    result = db.ExecuteNonQuery(cmd, ttx) = 1


                    If result Then
                        ttx.Commit()
                        Return True
                    Else
                        ttx.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    ttx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Fetches a cuota by idlocal and fecha, the same key used by ActualizaDesdeImportacion. There
    ''' is no join, so Local is never filled. The date goes through Definiciones.MiFecha, the same
    ''' formatting the writers use, so the text comparison matches stored dates written by this
    ''' class.
    ''' </summary>
    Public Shared Function ObtenerPorLocalyFecha(ByVal idLocal As Integer, ByVal fecha As DateTime) As ReposicionesLocalCuota_BE
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim sql As String = "select idcuota, fecha, importe, a.idlocal, codigo_moneda, contribucion  " & _
          " from reposiciones_local_cuota a  " & _
          " where a.idlocal = " & CStr(idLocal) & " and fecha ='" & Definiciones.MiFecha(fecha) & "'"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)
        Dim BE As New ReposicionesLocalCuota_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    Do While dr.Read
                        ' A null idcuota falls back to the string "0", which is implicitly
                        ' converted when assigned. When several rows share the local and date, the
                        ' last one read wins.
                        BE.IdCuota = IIf(IsDBNull(dr.Item("idcuota")) = True, "0", dr.Item("idcuota"))
                        BE.Fecha = IIf(IsDBNull(dr.Item("fecha")) = True, "", dr.Item("fecha"))
                        BE.Importe = IIf(IsDBNull(dr.Item("importe")) = True, 0, dr.Item("importe"))
                        BE.IdLocal = IIf(IsDBNull(dr.Item("idlocal")) = True, 0, dr.Item("idlocal"))
                        BE.Codigo_Moneda = IIf(IsDBNull(dr.Item("codigo_moneda")) = True, "", dr.Item("codigo_moneda"))
                        BE.Contribucion = IIf(IsDBNull(dr.Item("contribucion")) = True, 0, dr.Item("contribucion"))

                    Loop
                    Return BE
                End If
            End Using
            ' When nothing is found, IdLocal is forced to 0. Callers can test for IdLocal = 0,
            ' since a found row carries the queried idLocal.
            BE.IdLocal = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
