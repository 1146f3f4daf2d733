' Reads and writes stock-count records held as a header row in cabecera_inventario and line rows
' in detalle_inventario. All of them are scoped to the codigo_empresa app setting and to a
' warehouse code passed as the @codigo_almacen parameter. The list and get methods each run a
' single command. Nuevo, Actualiza and Anular open their own connection and transaction, run
' several statements in order, and commit only when the row counts match what they expect;
' otherwise they roll back and return False. Anular also calls Kardex_POS_DAO.Anula inside its
' transaction for each linked kardex movement. Errors inside the Try blocks are rethrown as a
' plain Exception carrying only the original message.
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration

Public Class InventarioNuevo_DAO

    ''' <summary>
    ''' Returns headers for one warehouse whose fecha lies between the start date at midnight and
    ''' the end date at 23:59. For an end date of some day at 10:15, the upper bound becomes that
    ''' same day at 23:59, so counts later that day are included. The LEFT JOIN keeps headers whose
    ''' codigo_estado has no row in m_estados, with estado left null.
    ''' </summary>
    Public Shared Function Listar_Todos_Cabecera(Codigo_Almacen As String, Fecha_Incio As Date, Fecha_Fin As Date) As DataTable

        Dim Comando As DbCommand
        Dim Consulta As String
        Dim Base_de_Datos As SqlDatabase

        Consulta = "SELECT " & _
                    "a.codigo_inventario," & _
                    "a.codigo_almacen," & _
                    "a.fecha," & _
                    "a.glosa," & _
                    "a.codigo_estado," & _
                    "b.estado FROM cabecera_inventario a LEFT JOIN m_estados b ON a.codigo_estado=b.codigo_estado WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' AND a.codigo_almacen=@codigo_almacen AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "

        Base_de_Datos = New SqlDatabase(General.Conexion)
        Comando = Base_de_Datos.GetSqlStringCommand(Consulta)
        ' A Nothing warehouse code is sent as an empty string, not as NULL, so the filter then
        ' matches only rows whose codigo_almacen is empty.
        Base_de_Datos.AddInParameter(Comando, "@codigo_almacen", DbType.String, If(Codigo_Almacen, ""))

        Try
            Comando.CommandTimeout = 100000000
            Return Base_de_Datos.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Returns the lines of one count. The product join also matches on company, so only that
    ''' company's product names are used. Lines with an unmatched product still appear, with
    ''' producto null.
    ''' </summary>
    Public Shared Function Listar_Todos_Detalles(Codigo_Inventario As Integer, Codigo_Almacen As String) As DataTable

        Dim Comando As DbCommand
        Dim Consulta As String
        Dim Base_de_Datos As SqlDatabase

        Consulta = "SELECT " & _
                "a.secuencia," & _
                "a.codigo_producto," & _
                "a.cantidad," & _
                "b.producto FROM detalle_inventario a LEFT JOIN m_productos b ON a.codigo_producto=b.codigo_producto AND a.codigo_empresa=b.codigo_empresa WHERE a.codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' AND a.codigo_inventario='" & Codigo_Inventario & "' AND a.codigo_almacen=@codigo_almacen"

        Base_de_Datos = New SqlDatabase(General.Conexion)
        Comando = Base_de_Datos.GetSqlStringCommand(Consulta)
        Base_de_Datos.AddInParameter(Comando, "@codigo_almacen", DbType.String, If(Codigo_Almacen, ""))

        Try
            Comando.CommandTimeout = 100000000
            Return Base_de_Datos.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Creates a new count in one transaction: it numbers the count, inserts the header, then
    ''' inserts all the lines. Returns True only after commit. If the header insert does not affect
    ''' exactly one row, or the line batch reports a total different from the number of lines, it
    ''' rolls back and returns False. The new number is not written back into BE.
    ''' </summary>
    Public Shared Function Nuevo(BE As Inventario_BE) As Boolean

        Dim Comando As DbCommand
        Dim Consulta As String
        Dim Base_de_Datos As SqlDatabase
        Dim Conexion As DbConnection
        Dim Transaccion As DbTransaction
        Dim Codigo_Inventario As Integer
        Dim n = 0

        ' UPDLOCK with HOLDLOCK keeps the read range locked until the transaction ends. Two
        ' concurrent Nuevo calls for the same company and warehouse therefore cannot both read the
        ' same highest number before one of them inserts.
        Consulta = "SELECT TOP 1 codigo_inventario FROM cabecera_inventario WITH (UPDLOCK, HOLDLOCK) WHERE codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' AND codigo_almacen=@codigo_almacen ORDER BY codigo_inventario DESC"

        Base_de_Datos = New SqlDatabase(General.Conexion)
        Comando = Base_de_Datos.GetSqlStringCommand(Consulta)
        Base_de_Datos.AddInParameter(Comando, "@codigo_almacen", DbType.String, If(BE.Codigo_Almacen, ""))

        Codigo_Inventario = 0
        n = 0

        Try
            Conexion = Base_de_Datos.CreateConnection
            Using Conexion
                Conexion.Open()
                Transaccion = Conexion.BeginTransaction
                Try
                    'aqui va la transaccion  
                    Comando.CommandTimeout = 100000000
                    ' The reader must run on Transaccion so that the locks taken above belong to
                    ' the same transaction as the inserts that follow.
                    Using Lector = DirectCast(Base_de_Datos.ExecuteReader(Comando, Transaccion), DbDataReader)
                        If Lector.HasRows = True Then
                            While Lector.Read
                                ' TOP 1 with descending order yields at most one row, so this loop
                                ' runs once: a highest code of 41 gives 42.
                                Codigo_Inventario = Lector.Item("codigo_inventario") + 1
                            End While
                        Else
                            ' With no rows for this company and warehouse, numbering starts at 1.
                            Codigo_Inventario = 1
                        End If
                        Lector.Close()
                    End Using
                    Comando.Dispose()

                    'inserta la cabecera
                    Consulta = ""
                    ' New headers start in state '01' and carry creation audit values: the current
                    ' time, the usuario_id app setting and Definiciones.Maquina. Glosa and the
                    ' warehouse go as parameters; the other values are inlined.
                    Consulta = "INSERT INTO cabecera_inventario " & _
                               "(codigo_empresa,codigo_inventario,codigo_almacen,fecha,glosa,codigo_estado,fecha_creacion,usuario_creacion,maquina_creacion) VALUES " & _
                               "('" & _
                               ConfigurationManager.AppSettings.Item("codigo_empresa") & "','" & _
                               Codigo_Inventario & "',@codigo_almacen,'" & _
                               Definiciones.MiFecha(BE.Fecha.Date) & "',@glosa,'01','" & _
                               Definiciones.MiFecha(Now) & "','" & _
                               ConfigurationManager.AppSettings.Item("usuario_id") & "','" & _
                               Definiciones.Maquina & "')"

                    Comando = Base_de_Datos.GetSqlStringCommand(Consulta)
                    Base_de_Datos.AddInParameter(Comando, "@codigo_almacen", DbType.String, If(BE.Codigo_Almacen, ""))
                    Base_de_Datos.AddInParameter(Comando, "@glosa", DbType.String, If(BE.Glosa, ""))

                    Dim Detalle = ""
                    Comando.CommandTimeout = 100000000
                    If Base_de_Datos.ExecuteNonQuery(Comando, Transaccion) = 1 Then
                        ' All lines are concatenated into one batch of INSERT statements separated
                        ' by semicolons, each reading the single @codigo_almacen parameter. n
                        ' counts the statements so the batch result can be checked.
                        For Each elemento In BE.Detalles
                            n += 1
                            ' Single quotes in the product code are doubled so the code stays one
                            ' literal inside its statement.
                            Detalle = Detalle & "INSERT INTO detalle_inventario " & _
                               "(codigo_empresa,codigo_inventario,codigo_almacen,secuencia,codigo_producto,cantidad,codigo_estado,fecha_creacion,usuario_creacion,maquina_creacion)" & _
                               "VALUES ('" & _
                                ConfigurationManager.AppSettings.Item("codigo_empresa") & "','" & _
                                Codigo_Inventario & "',@codigo_almacen,'" & _
                                elemento.Secuencia & "','" & _
                                Replace(elemento.Codigo_Producto, "'", "''") & "','" & _
                                elemento.Cantidad & "','01','" & _
                                Definiciones.MiFecha(Now) & "','" & _
                                ConfigurationManager.AppSettings.Item("usuario_id") & "','" & _
                                Definiciones.Maquina & "'); "
                        Next

                        ' With no lines, the header alone is committed and the call returns True.
                        If Detalle = "" Then
                            Transaccion.Commit()
                            Return True
                        End If

                        Comando = Base_de_Datos.GetSqlStringCommand(Detalle)
                            Base_de_Datos.AddInParameter(Comando, "@codigo_almacen", DbType.String, If(BE.Codigo_Almacen, ""))
                            Comando.CommandTimeout = 100000000
                            ' ExecuteNonQuery returns the total rows affected by the whole batch.
                            ' Three lines must report 3; otherwise the header insert is rolled
                            ' back as well.
                            If Base_de_Datos.ExecuteNonQuery(Comando, Transaccion) = n Then
                                Transaccion.Commit()
                                Return True
                            End If
                    End If

                    Transaccion.Rollback()
                    Return False

                    'termina la transansaccion
                Catch ex As Exception
                    ' Any error rolls back before rethrowing. The outer handler below wraps the
                    ' message once more.
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one header. If several rows match, the last one read wins, and null columns become 0,
    ''' empty text or Nothing. When nothing matches, it returns an empty entity with
    ''' Codigo_Inventario 0, so callers test that value rather than checking for Nothing.
    ''' </summary>
    Public Shared Function Obtener_Cabecera(Codigo_Inventario As Integer, Codigo_Almacen As String) As Inventario_BE

        Dim Comando As DbCommand
        Dim Consulta As String
        Dim Base_de_Datos As SqlDatabase
        Dim oInventarioBE As New Inventario_BE

        Consulta = "SELECT codigo_inventario,codigo_almacen,fecha,glosa FROM cabecera_inventario WHERE codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' AND codigo_inventario='" & Codigo_Inventario & "' AND codigo_almacen=@codigo_almacen"

        Base_de_Datos = New SqlDatabase(General.Conexion)
        Comando = Base_de_Datos.GetSqlStringCommand(Consulta)
        Base_de_Datos.AddInParameter(Comando, "@codigo_almacen", DbType.String, If(Codigo_Almacen, ""))

        Try
            Comando.CommandTimeout = 100000000
            Using Lector = DirectCast(Base_de_Datos.ExecuteReader(Comando), DbDataReader)
                If Lector.HasRows = True Then
                    While Lector.Read
                        oInventarioBE.Codigo_Inventario = IIf(IsDBNull(Lector.Item("codigo_inventario")), 0, Lector.Item("codigo_inventario"))
                        oInventarioBE.Codigo_Almacen = IIf(IsDBNull(Lector.Item("codigo_almacen")), "", Lector.Item("codigo_almacen"))
                        oInventarioBE.Fecha = IIf(IsDBNull(Lector.Item("fecha")), Nothing, Lector.Item("fecha"))
                        oInventarioBE.Glosa = IIf(IsDBNull(Lector.Item("glosa")), "", Lector.Item("glosa"))
                    End While
                    Return oInventarioBE
                End If
            End Using

            oInventarioBE.Codigo_Inventario = 0
            Return oInventarioBE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites a count in one transaction. It updates the header date, glosa and update audit
    ''' fields, deletes every existing line, and inserts the lines in BE.Detalles. The header update
    ''' must hit exactly one row; otherwise nothing changes and the method returns False.
    ''' </summary>
    Public Shared Function Actualiza(BE As Inventario_BE) As Boolean

        Dim Comando As DbCommand
        Dim Consulta As String
        Dim Base_de_Datos As SqlDatabase
        Dim Conexion As DbConnection
        Dim Transaccion As DbTransaction
        Dim n = 0


        Consulta = "UPDATE cabecera_inventario SET " & _
                   "fecha='" & Definiciones.MiFecha(BE.Fecha.Date) & "'," & _
                   "glosa=@glosa," & _
                   "fecha_actualiza='" & Definiciones.MiFecha(Now) & "'," & _
                   "usuario_actualiza='" & ConfigurationManager.AppSettings.Item("usuario_id") & "'," & _
                   "maquina_actualiza='" & Definiciones.Maquina & "' " & _
                   "WHERE codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' AND codigo_inventario='" & BE.Codigo_Inventario & "' AND codigo_almacen=@codigo_almacen"

        Base_de_Datos = New SqlDatabase(General.Conexion)
        Comando = Base_de_Datos.GetSqlStringCommand(Consulta)
        Base_de_Datos.AddInParameter(Comando, "@glosa", DbType.String, If(BE.Glosa, ""))
        Base_de_Datos.AddInParameter(Comando, "@codigo_almacen", DbType.String, If(BE.Codigo_Almacen, ""))

        n = 0

        Try
            Conexion = Base_de_Datos.CreateConnection
            Using Conexion
                Conexion.Open()
                Transaccion = Conexion.BeginTransaction
                Try
                    'aqui va la transaccion  

                    Consulta = ""
                    Comando.CommandTimeout = 100000000
                    If Base_de_Datos.ExecuteNonQuery(Comando, Transaccion) = 1 Then
                        ' The delete's row count is not checked, so a header that had no lines
                        ' still proceeds.
                        Consulta = "DELETE FROM detalle_inventario WHERE codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' AND codigo_inventario='" & BE.Codigo_Inventario & "' AND codigo_almacen=@codigo_almacen"

                        Comando = Base_de_Datos.GetSqlStringCommand(Consulta)
                        Base_de_Datos.AddInParameter(Comando, "@codigo_almacen", DbType.String, If(BE.Codigo_Almacen, ""))
                        Comando.CommandTimeout = 100000000
                        Base_de_Datos.ExecuteNonQuery(Comando, Transaccion)

                        Consulta = ""
                        Comando.Dispose()

                        ' Reinserted lines get state '01' and fresh creation audit values, because
                        ' the old rows and their audit fields were deleted above.
                        For Each elemento In BE.Detalles
                            n += 1
                            Consulta = Consulta & "INSERT INTO detalle_inventario " & _
                               "(codigo_empresa,codigo_inventario,codigo_almacen,secuencia,codigo_producto,cantidad,codigo_estado,fecha_creacion,usuario_creacion,maquina_creacion)" & _
                               "VALUES ('" & _
                                ConfigurationManager.AppSettings.Item("codigo_empresa") & "','" & _
                                BE.Codigo_Inventario & "',@codigo_almacen,'" & _
                                elemento.Secuencia & "','" & _
                                Replace(elemento.Codigo_Producto, "'", "''") & "','" & _
                                elemento.Cantidad & "','01','" & _
                                Definiciones.MiFecha(Now) & "','" & _
                                ConfigurationManager.AppSettings.Item("usuario_id") & "','" & _
                                Definiciones.Maquina & "'); "
                        Next

                        'la actualizacion si solo viene cabecera
                        If Consulta = "" Then
                            ' An empty Detalles list commits the header update together with the
                            ' deletion, leaving the count with no lines.
                            Transaccion.Commit()
                            Return True
                        End If
                        Comando = Base_de_Datos.GetSqlStringCommand(Consulta)
                        Base_de_Datos.AddInParameter(Comando, "@codigo_almacen", DbType.String, If(BE.Codigo_Almacen, ""))
                        Comando.CommandTimeout = 100000000
                        ' As in Nuevo, the batch must report one affected row per line; otherwise
                        ' the header update and the delete are rolled back.
                        If Base_de_Datos.ExecuteNonQuery(Comando, Transaccion) = n Then
                            Transaccion.Commit()
                            Return True
                        End If
                    End If

                    Transaccion.Rollback()
                    Return False

                    'termina la transansaccion
                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Annuls a count in one transaction. It first annuls each kardex movement tied to the count,
    ''' then sets state '05' on the header and its lines. Returns False when a movement cannot be
    ''' annulled or the header row is not found.
    ''' </summary>
    Public Shared Function Anular(Codigo_Almacen As String, Codigo_Inventario As Integer) As Boolean

        Dim Consulta_Cabecera As String
        Dim Consulta_Detalles As String
        Dim Base_de_Datos As SqlDatabase
        Dim Comando_Cabecera As DbCommand
        Dim Comando_Detalles As DbCommand
        Dim Consulta_Kardex As String
        Dim Comando_Kardex As DbCommand
        Dim Dt_Movimientos As DataTable
        Dim Conexion As DbConnection
        Dim Transaccion As DbTransaction

        Consulta_Cabecera = "UPDATE cabecera_inventario SET " & _
                    "codigo_estado='05'," & _
                    "fecha_actualiza='" & Definiciones.MiFecha(Now) & "'," & _
                    "usuario_actualiza='" & ConfigurationManager.AppSettings.Item("usuario_id") & "'," & _
                    "maquina_actualiza='" & Definiciones.Maquina & "' " & _
                    "WHERE codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' AND codigo_almacen=@codigo_almacen AND codigo_inventario='" & Codigo_Inventario & "'"

        Consulta_Detalles = "UPDATE detalle_inventario SET " & _
                    "codigo_estado='05'," & _
                    "fecha_actualiza='" & Definiciones.MiFecha(Now) & "'," & _
                    "usuario_actualiza='" & ConfigurationManager.AppSettings.Item("usuario_id") & "'," & _
                    "maquina_actualiza='" & Definiciones.Maquina & "' " & _
                    "WHERE codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' AND codigo_almacen=@codigo_almacen AND codigo_inventario='" & Codigo_Inventario & "'"

        ' Finds the kardex headers created from this count. Each codigo_guia_almacen is passed to
        ' Kardex_POS_DAO.Anula with this transaction, so its changes commit or roll back together
        ' with the count.
        Consulta_Kardex = "select codigo_guia_almacen from cabecera_kardex WHERE codigo_empresa='" & ConfigurationManager.AppSettings.Item("codigo_empresa") & "' and Codigo_Almacen=@codigo_almacen and codigo_inventario='" & Codigo_Inventario & "'"
        Base_de_Datos = New SqlDatabase(General.Conexion)

        Try
            ' All three commands are built before the connection opens. Each is bound to the
            ' transaction only when it is executed with Transaccion.
            Comando_Cabecera = Base_de_Datos.GetSqlStringCommand(Consulta_Cabecera)
            Comando_Detalles = Base_de_Datos.GetSqlStringCommand(Consulta_Detalles)
            Comando_Kardex = Base_de_Datos.GetSqlStringCommand(Consulta_Kardex)
            Base_de_Datos.AddInParameter(Comando_Cabecera, "@codigo_almacen", DbType.String, If(Codigo_Almacen, ""))
            Base_de_Datos.AddInParameter(Comando_Detalles, "@codigo_almacen", DbType.String, If(Codigo_Almacen, ""))
            Base_de_Datos.AddInParameter(Comando_Kardex, "@codigo_almacen", DbType.String, If(Codigo_Almacen, ""))

            Conexion = Base_de_Datos.CreateConnection
            Using Conexion
                Conexion.Open()
                Transaccion = Conexion.BeginTransaction
                Try
                    ' These steps share one transaction. A False from Kardex_POS_DAO.Anula, or a
                    ' header that does not change, rolls back the movements already annulled.
                    Dt_Movimientos = Base_de_Datos.ExecuteDataSet(Comando_Kardex, Transaccion).Tables(0)
                    If Dt_Movimientos.Rows.Count > 0 Then
                        For Each fila As DataRow In Dt_Movimientos.Rows
                            If Kardex_POS_DAO.Anula(Codigo_Almacen, fila.Item("codigo_guia_almacen"), Transaccion) = False Then
                                Transaccion.Rollback()
                                Return False
                            End If
                        Next

                    End If

                    ' The header must change exactly one row. A count with no lines is still annulled
                    ' and returns True.
                    If Base_de_Datos.ExecuteNonQuery(Comando_Cabecera, Transaccion) = 1 Then
                        Base_de_Datos.ExecuteNonQuery(Comando_Detalles, Transaccion)
                        Transaccion.Commit()
                        Return True
                    End If

                    Transaccion.Rollback()
                    Return False
                Catch ex As Exception
                    ' On an exception, this rollback also undoes any movements
                    ' Kardex_POS_DAO.Anula already changed, because they ran on this same
                    ' transaction.
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

End Class
