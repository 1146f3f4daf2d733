Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Stores error incidents (message, stack trace, screenshot, user and machine data) in
''' SYS_INCIDENCIAS, reads them back by date range, and grabs window or screen images through the
''' clipboard for attaching to an incident.
''' </summary>
Public Class Incidencas_DAO
    Private Declare Sub keybd_event Lib "user32" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Long, ByVal dwExtraInfo As Long)
    Private Const VK_SNAPSHOT = &H2C '// PRINT SCREEN key for capturing screen


    ''' <summary>
    ''' Inserts one incident in its own connection and transaction. The new id and the insert share
    ''' the transaction, so the key lock taken while computing the id lasts until commit. Returns
    ''' True only when exactly one row is inserted. Otherwise it rolls back and returns False. Any
    ''' exception is rolled back and rethrown as a plain Exception that carries only the original
    ''' message, not its type or stack trace.
    ''' </summary>
    Public Shared Function nuevo(ByVal BE As TelviZo.BusinessEntities.Incidencias_BE) As Boolean

        'Instancio la base de datos
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sSQL As String = ""
        Dim cmd As DbCommand
        Try
            'Inicio conexion
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                'Comienzo transaccion
                Dim trx As DbTransaction
                trx = cn.BeginTransaction
                Try

                    Dim idauditoria As Integer
                    ' UPDLOCK with HOLDLOCK keeps the read range locked until the transaction
                    ' ends, so two concurrent callers cannot both read the same maximum and insert
                    ' the same id. An empty table yields isnull(NULL,0)+1 = 1, and a maximum of 41
                    ' yields 42.
                    sSQL = "SELECT isnull(max(idincidencia),0)+1 FROM SYS_INCIDENCIAS WITH (UPDLOCK, HOLDLOCK) "
                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000
                    ' Runs on trx so the lock belongs to the same transaction as the following
                    ' insert.
                    idauditoria = CInt(db.ExecuteScalar(cmd, trx))
                    cmd.Dispose()
                    ' Every new incident gets codigo_estado '06' as a literal. The parameter names
                    ' jump from @6 to @8, so no @7 is ever bound.
                    sSQL = "insert into sys_incidencias (idincidencia,message,stack_trace,target_site,inner_exception,data,imagen,codigo_estado,codigo_usuario,maquina,ip,email_usuario,fecha_emision,idmodulo) values(@1,@2,@3,@4,@5,@6,@8,'06',@9,@10,@11,@12,@13,@14)"
                    cmd = db.GetSqlStringCommand(sSQL)
                    cmd.CommandTimeout = 100000000
                    cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
                    cmd.Parameters("@1").Value = idauditoria

                    cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                    cmd.Parameters("@2").Value = BE.message

                    cmd.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                    cmd.Parameters("@3").Value = BE.stack_trace

                    cmd.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                    cmd.Parameters("@4").Value = BE.target_site

                    cmd.Parameters.Add(New SqlParameter("@5", SqlDbType.VarChar))
                    cmd.Parameters("@5").Value = BE.inner_exception

                    cmd.Parameters.Add(New SqlParameter("@6", SqlDbType.VarChar))
                    cmd.Parameters("@6").Value = BE.Data

                    ' Receives raw image bytes, such as the JPEG array returned by
                    ' capturarPantalla.
                    cmd.Parameters.Add(New SqlParameter("@8", SqlDbType.Image))
                    cmd.Parameters("@8").Value = BE.imagen


                    cmd.Parameters.Add(New SqlParameter("@9", SqlDbType.VarChar))
                    cmd.Parameters("@9").Value = BE.codigo_usuario

                    cmd.Parameters.Add(New SqlParameter("@10", SqlDbType.VarChar))
                    cmd.Parameters("@10").Value = BE.maquina

                    cmd.Parameters.Add(New SqlParameter("@11", SqlDbType.VarChar))
                    cmd.Parameters("@11").Value = BE.IP

                    cmd.Parameters.Add(New SqlParameter("@12", SqlDbType.VarChar))
                    cmd.Parameters("@12").Value = BE.Email

                    cmd.Parameters.Add(New SqlParameter("@13", SqlDbType.VarChar))
                    ' fecha_emision is written in the MiFecha text format. traerIncidencias
                    ' filters on the first eight characters of that same format, so both places
                    ' must keep using it.
                    cmd.Parameters("@13").Value = BusinessEntities.Definiciones.MiFecha(Now)


                    cmd.Parameters.Add(New SqlParameter("@14", SqlDbType.Int))
                    cmd.Parameters("@14").Value = BE.Idmodulo

                    If db.ExecuteNonQuery(cmd, trx) = 1 Then
                        trx.Commit()
                        Return True

                    Else
                        ' Assigning to the function name sets the return value, so execution
                        ' leaves the Using and the method returns False after the rollback.
                        nuevo = False
                        trx.Rollback()
                    End If
                Catch ex As Exception
                    nuevo = False
                    trx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' Instance method with the same transaction pattern as nuevo. It commits and returns True only
    ''' when the command affects exactly one row, and rolls back and returns False otherwise.
    ''' Exceptions are rolled back and rethrown with only their message.
    ''' </summary>
    Public Function actualizar(ByVal BE As TelviZo.BusinessEntities.Incidencias_BE) As Boolean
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
                    sSQL = " "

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
                    actualizar = False
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns incidents whose fecha_emision lies from the start of desde up to the end of hasta.
    ''' Both bounds are the first eight characters of MiFecha output, and the upper bound uses the
    ''' day after hasta with a strict less-than. So passing the same day as desde and hasta returns
    ''' that day's rows, including ones stamped late in the day.
    ''' </summary>
    Public Shared Function traerIncidencias(ByVal desde As DateTime, ByVal hasta As DateTime) As DataTable
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sSQL As String = "select  idincidencia,message,stack_trace,target_site,inner_exception,data,imagen,codigo_estado,codigo_usuario,maquina,ip,email_usuario,fecha_emision ,idmodulo from sys_incidencias where fecha_emision >= @1 and fecha_emision < @2 "
        Dim cmd As DbCommand
        cmd = db.GetSqlStringCommand(sSQL)
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            cmd.Parameters("@1").Value = Left(BusinessEntities.Definiciones.MiFecha(desde), 8)
            cmd.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            cmd.Parameters("@2").Value = Left(BusinessEntities.Definiciones.MiFecha(hasta.AddDays(1)), 8)

            ' A range with no matches gives a table with zero rows, not Nothing.
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function traerSeparacionPoriD(ByVal id As Integer) As Incidencas_DAO
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sSQL As String = "  "

        Dim cmd As DbCommand
        cmd = db.GetSqlStringCommand(sSQL)
        Dim rt As New Incidencas_DAO
        Try
            cmd.CommandTimeout = 100000000

            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read

                    End While
                End If
            End Using
            Return rt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletion that must be audited first, all within one transaction. If no audit id is supplied,
    ''' Auditoria_DAO.Nuevo creates one on the same trx. A movement of type 5 is then recorded, and
    ''' only after that does the delete run. The audit rows and the delete commit together or roll
    ''' back together.
    ''' </summary>
    Public Function eliminar(ByVal id As Integer, ByVal idauditoria As Integer) As Boolean
        'Instancio la base de datos
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sSQL As String
        Dim cmd As DbCommand
        Try
            'Inicio conexion
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                'Comienzo transaccion
                Dim trx As DbTransaction
                trx = cn.BeginTransaction
                Try
                    ' A caller that already holds an audit id can pass it in, so several
                    ' operations share one audit record instead of creating a new one.
                    If idauditoria = 0 Then
                        idauditoria = Auditoria_DAO.Nuevo(" ", trx)
                    End If
                    If idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, " ", trx) = True Then
                            sSQL = " "
                            cmd = db.GetSqlStringCommand(sSQL)
                            cmd.CommandTimeout = 100000000

                            If db.ExecuteNonQuery(cmd, trx) = 1 Then

                                trx.Commit()
                                Return True

                            End If

                        End If
                    End If
                    ' Reached when the audit id is not positive, the movement is not recorded, or
                    ' the command does not affect exactly one row. In each case the audit work
                    ' done so far is undone.
                    trx.Rollback()
                    Return False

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
    ''' Clearing the clipboard first keeps an older bitmap from being mistaken for the new capture.
    ''' The active window is captured and written to Ventana.jpg in the current working directory.
    ''' It is then captured a second time, and that second image is returned as JPEG bytes.
    ''' </summary>
    Public Shared Function capturarPantalla() As Byte()
        Clipboard.Clear()
        ' Using disposes the first bitmap once it has been saved, because only the second capture
        ' is returned.
        Using captura As System.Drawing.Image = GetWindowCapture()
            If captura IsNot Nothing Then captura.Save("Ventana.jpg", System.Drawing.Imaging.ImageFormat.Jpeg)
        End Using

        Dim imagen As System.Drawing.Image
        imagen = GetWindowCapture()

        Using imagen
            Return GetJpegBytesForImage(imagen)
        End Using

    End Function
    Public Shared Function GetWindowCapture() As System.Drawing.Image
        ' "%{PRTSC}" is Alt+Print Screen, which puts just the active window on the clipboard.
        ' SendWait blocks until the keystroke has been processed, and then the clipboard is read.
        ' If no bitmap is present, GetData yields Nothing.
        SendKeys.SendWait("%{PRTSC}")
        Dim iData As System.Windows.Forms.IDataObject
        iData = Clipboard.GetDataObject()
        Return CType(iData.GetData(DataFormats.Bitmap), System.Drawing.Image)
    End Function
    Public Function GetScreenCapture() As System.Drawing.Image
        ' "{PRTSC 2}" uses the SendKeys repeat syntax to press Print Screen twice, capturing the
        ' whole screen rather than one window.
        SendKeys.SendWait("{PRTSC 2}")

        Dim iData As System.Windows.Forms.IDataObject
        iData = Clipboard.GetDataObject()
        Return CType(iData.GetData(DataFormats.Bitmap), System.Drawing.Image)

    End Function
    ''' <summary>
    ''' Encodes the image as JPEG in memory. ToArray copies the stream's contents, so the returned
    ''' array stays valid after the stream is disposed.
    ''' </summary>
    Public Shared Function GetJpegBytesForImage(ByVal theImage As Image) As Byte()
        Dim result() As Byte
        Using MemoryStream As New MemoryStream
            theImage.Save(MemoryStream, System.Drawing.Imaging.ImageFormat.Jpeg)
            result = MemoryStream.ToArray
        End Using
        Return result
    End Function

End Class
