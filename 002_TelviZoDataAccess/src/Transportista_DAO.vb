' Reads and writes carrier rows in the m_transportistas table through Enterprise Library's
' SqlDatabase, with each shared function building its own database object from General.Conexion.
' nuevo derives the next code from the current highest one and inserts under one transaction,
' editar rewrites a row by code, eliminar only sets codigo_estado to '05', and the two readers
' return either all rows in state '01' or one row by code. Because inserts write '01' and the list
' filters on it, a row passed to eliminar drops out of traerTransportistas but is still returned
' by traerTransportistaPorID. Every function turns a database exception into a new Exception
' carrying only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class Transportista_DAO

    ''' <summary>
    ''' Returns the code given to the new row, or 0 when the insert does not affect exactly one row
    ''' or any step inside the transaction fails; only failures outside that inner block, such as
    ''' opening the connection or a failing rollback, reach the caller as exceptions.
    ''' </summary>
    Public Shared Function nuevo(ByVal be As Transportista_BE) As Int32

        'Inicializando variables de inserciones
        Dim cmd As DbCommand
        Dim DB As New SqlDatabase(General.Conexion)
        Dim strSQL As String
        Dim resultado As Int32 = 0
        Dim correlativo As Int32
        Dim myConnection As DbConnection
        Dim myTransaction As DbTransaction
        Dim dr As DbDataReader

        Try
            ' The connection is created here rather than by each SqlDatabase call so that the
            ' SELECT and the INSERT share it and the same transaction; the Using block closes it
            ' whether the work commits or rolls back.
            myConnection = DB.CreateConnection

            Using (myConnection)
                myConnection.Open()
                myTransaction = myConnection.BeginTransaction

                Try

                    ' Reads the highest existing code inside the same transaction as the insert
                    ' that will use the next value.
                    strSQL = "SELECT TOP 1 codigo_transportista  FROM m_transportistas ORDER BY codigo_transportista DESC"
                    cmd = DB.GetSqlStringCommand(strSQL)
                    cmd.CommandTimeout = 100000000

                    'Generando correlativo
                    dr = DB.ExecuteReader(cmd, myTransaction)
                    Using (dr)
                        ' TOP 1 yields at most one row, so the loop body runs once: a highest code
                        ' of 41 gives 42, and an empty table skips to 1.
                        If dr.HasRows Then
                            While dr.Read

                                correlativo = dr("codigo_transportista") + 1

                            End While

                        Else
                            correlativo = 1
                        End If
                        dr.Close()
                    End Using
                    cmd.Dispose()


                    'Generando insercion
                    strSQL = "insert into m_transportistas ( codigo_transportista,tipo_identidad,numero_identidad,conductor,direccion,telefono,numero_licencia,inscripcion,placa,vehiculo,constancia_inscripcion,codigo_estado) values (@1,@2,@3,@4,@5,@6,@7,@8,@9,@10,@12,'01') "
                    cmd = DB.GetSqlStringCommand(strSQL)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = correlativo
                    cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                    cmd.Parameters("@2").Value = be.Tipo_identidad
                    cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                    cmd.Parameters("@3").Value = be.Numero_identidad
                    cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@4", SqlDbType.VarChar))
                    ' IIf evaluates both branches and returns Object, so the parameter receives
                    ' either DBNull.Value or the original string.
                    cmd.Parameters("@4").Value = IIf(be.Conductor = "", DBNull.Value, be.Conductor)
                    cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@5", SqlDbType.VarChar))
                    cmd.Parameters("@5").Value = IIf(be.Direccion = "", DBNull.Value, be.Direccion)
                    cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@6", SqlDbType.VarChar))
                    cmd.Parameters("@6").Value = IIf(be.Telefono = "", DBNull.Value, be.Telefono)
                    cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@7", SqlDbType.VarChar))
                    cmd.Parameters("@7").Value = IIf(be.Numero_licencia = "", DBNull.Value, be.Numero_licencia)
                    cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@8", SqlDbType.VarChar))
                    cmd.Parameters("@8").Value = IIf(be.Inscripcion = "", DBNull.Value, be.Inscripcion)
                    cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@9", SqlDbType.VarChar))
                    cmd.Parameters("@9").Value = IIf(be.Placa = "", DBNull.Value, be.Placa)
                    cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@10", SqlDbType.VarChar))
                    cmd.Parameters("@10").Value = IIf(be.Vehiculo = "", DBNull.Value, be.Vehiculo)
                    cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@12", SqlDbType.VarChar))
                    cmd.Parameters("@12").Value = IIf(be.Constancia_inscripcion = "", DBNull.Value, be.Constancia_inscripcion)

                    ' Commits only when exactly one row was inserted, and only then does the
                    ' caller get the new code; otherwise the transaction is undone and 0 signals
                    ' failure.
                    If DB.ExecuteNonQuery(cmd, myTransaction) = 1 Then
                        myTransaction.Commit()
                        resultado = correlativo
                    Else
                        myTransaction.Rollback()
                        resultado = 0
                    End If

                Catch ex As Exception
                    ' Any error from the SELECT or INSERT is absorbed here: the transaction is
                    ' rolled back and 0 is returned instead of an exception.
                    resultado = 0
                    myTransaction.Rollback()
                End Try
            End Using

            Return resultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Overwrites every editable column of the row whose code is be.Codigo_transportista and
    ''' returns True only when exactly one row was updated, so an unknown code gives False. Unlike
    ''' nuevo, empty strings are stored as they are rather than as NULL, and no transaction is used.
    ''' </summary>
    Public Shared Function editar(ByVal be As Transportista_BE) As Boolean

        'Inicializando variables de inserciones
        Dim cmd As DbCommand
        Dim DB As New SqlDatabase(General.Conexion)
        Dim strSQL As String
        Dim resultado As Boolean = False

        Try

            'Generando insercion
            strSQL = "update m_transportistas set transportista=@1,tipo_identidad=@2,numero_identidad=@3,conductor=@4,direccion=@5,telefono=@6,numero_licencia=@7,inscripcion=@8,placa=@9,vehiculo=@10,constancia_inscripcion=@12  where codigo_transportista=@11"
            cmd = DB.GetSqlStringCommand(strSQL)
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = be.Transportista
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.VarChar))
            cmd.Parameters("@2").Value = be.Tipo_identidad
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@3", SqlDbType.VarChar))
            cmd.Parameters("@3").Value = be.Numero_identidad
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@4", SqlDbType.VarChar))
            cmd.Parameters("@4").Value = be.Conductor
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@5", SqlDbType.VarChar))
            cmd.Parameters("@5").Value = be.Direccion
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@6", SqlDbType.VarChar))
            cmd.Parameters("@6").Value = be.Telefono
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@7", SqlDbType.VarChar))
            cmd.Parameters("@7").Value = be.Numero_licencia
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@8", SqlDbType.VarChar))
            cmd.Parameters("@8").Value = be.Inscripcion
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@9", SqlDbType.VarChar))
            cmd.Parameters("@9").Value = be.Placa
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@10", SqlDbType.VarChar))
            cmd.Parameters("@10").Value = be.Vehiculo
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@12", SqlDbType.VarChar))
            cmd.Parameters("@12").Value = be.Constancia_inscripcion
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@11", SqlDbType.Int))
            ' @11 carries the key that selects the row; SqlClient matches parameters by name, so
            ' adding it last does not matter.
            cmd.Parameters("@11").Value = be.Codigo_transportista

            If DB.ExecuteNonQuery(cmd) = 1 Then
                resultado = True
            Else
                resultado = False
            End If

            Return resultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Soft delete: the row stays in the table with codigo_estado set to '05', so it no longer
    ''' matches the '01' filter of traerTransportistas. Returns True only when exactly one row had
    ''' the given code.
    ''' </summary>
    Public Shared Function eliminar(ByVal idtransportista As Integer) As Boolean

        'Inicializando variables de inserciones
        Dim cmd As DbCommand
        Dim DB As New SqlDatabase(General.Conexion)
        Dim strSQL As String
        Dim resultado As Boolean = False

        Try

            'Generando insercion
            strSQL = "update m_transportistas set codigo_estado='05' where codigo_transportista=@1"
            cmd = DB.GetSqlStringCommand(strSQL)
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idtransportista


            If DB.ExecuteNonQuery(cmd) = 1 Then
                resultado = True
            Else
                resultado = False
            End If

            Return resultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first table of the result: every row in state '01', ordered by the first column,
    ''' codigo_transportista. ISNULL turns NULL into an empty string only for conductor, direccion,
    ''' inscripcion, placa and constancia_inscripcion; telefono, numero_licencia and vehiculo can
    ''' still arrive as DBNull, and callers must allow for that.
    ''' </summary>
    Public Shared Function traerTransportistas() As DataTable
        'Inicializando variables
        Dim cmd As DbCommand
        Dim DB As SqlDatabase
        Dim strSQL As String = "select codigo_transportista,transportista,tipo_identidad,numero_identidad,isnull(conductor,'') as conductor,isnull(direccion,'') as direccion,telefono,numero_licencia,isnull(inscripcion,'') as inscripcion,isnull(placa,'') as placa,vehiculo,isnull(constancia_inscripcion,'') as constancia_inscripcion from m_transportistas WITH (NOLOCK)  where codigo_estado='01' order by 1 asc"

        DB = New SqlDatabase(General.Conexion)
        cmd = DB.GetSqlStringCommand(strSQL)

        Try
            cmd.CommandTimeout = 100000000
            Return DB.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fills a new Transportista_BE from the row with the given code, whatever its codigo_estado,
    ''' mapping NULL text columns to an empty string and a NULL code to 0. When no row matches, the
    ''' freshly constructed object is returned untouched rather than Nothing.
    ''' </summary>
    Public Shared Function traerTransportistaPorID(idtransportista As Integer) As Transportista_BE
        'Inicializando variables
        Dim be As Transportista_BE
        Dim cmd As DbCommand
        Dim DB As SqlDatabase
        Dim strSQL As String = "select codigo_transportista,transportista,tipo_identidad,numero_identidad,conductor,direccion,telefono,numero_licencia,inscripcion,placa,vehiculo,constancia_inscripcion from m_transportistas where codigo_transportista=@1"

        DB = New SqlDatabase(General.Conexion)
        cmd = DB.GetSqlStringCommand(strSQL)
        cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
        cmd.Parameters("@1").Value = idtransportista

        be = New Transportista_BE
        Dim dr As DbDataReader

        Try
            cmd.CommandTimeout = 100000000
            dr = DB.ExecuteReader(cmd)

            Using (dr)
                If (dr.HasRows) Then
                    ' The query filters on equality with the code, so one row is expected; if
                    ' several shared it, each pass overwrites the fields and the last row read
                    ' wins.
                    While (dr.Read)
                        be.Codigo_transportista = IIf(IsDBNull(dr("codigo_transportista")), 0, dr("codigo_transportista"))
                        be.Transportista = IIf(IsDBNull(dr("transportista")), "", dr("transportista"))
                        be.Tipo_identidad = IIf(IsDBNull(dr("tipo_identidad")), "", dr("tipo_identidad"))
                        be.Numero_identidad = IIf(IsDBNull(dr("numero_identidad")), "", dr("numero_identidad"))
                        be.Conductor = IIf(IsDBNull(dr("conductor")), "", dr("conductor"))
                        be.Direccion = IIf(IsDBNull(dr("direccion")), "", dr("direccion"))
                        be.Telefono = IIf(IsDBNull(dr("telefono")), "", dr("telefono"))
                        be.Numero_licencia = IIf(IsDBNull(dr("numero_licencia")), "", dr("numero_licencia"))
                        be.Inscripcion = IIf(IsDBNull(dr("inscripcion")), "", dr("inscripcion"))
                        be.Placa = IIf(IsDBNull(dr("placa")), "", dr("placa"))
                        be.Vehiculo = IIf(IsDBNull(dr("vehiculo")), "", dr("vehiculo"))
                        be.Constancia_inscripcion = IIf(IsDBNull(dr("constancia_inscripcion")), "", dr("constancia_inscripcion"))
                    End While
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return be
    End Function
End Class
