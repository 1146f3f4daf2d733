' Registers a customer in the active data-update promotion for a brand, and creates or refreshes
' that customer's person record, all on one connection from the ASINCRONO connection string.
' Actualizar first finds the promotion header. It then reads the next sequence, the existing
' person id and any existing promotion entry. From those numbers it builds one batch of SQL and
' runs it at the end. AgregarParametro supplies every bound value, turning null strings into empty
' text.
Imports System.Data.SqlClient
Public Class ActualizacionDatos_DAO
    ''' <summary>
    ''' Returns True whenever an active promotion header matched, and False with no writes
    ''' otherwise; exceptions from any query pass to the caller after the Finally closes the
    ''' connection.
    ''' </summary>
    Public Shared Function Actualizar(ByVal BE As BusinessEntities.ActualizacionDatos_BE) As Boolean
        Dim cmd As SqlCommand
        Dim cnn As New SqlConnection(BusinessEntities.General.Conexion("ASINCRONO"))
        Dim drd As SqlDataReader

        Dim sql As String = ""
        Dim maxmotor As Integer = 0
        Dim maxpersona As Integer = 0
        Dim max As Integer = 0
        Dim maxsecuencia As Integer = 0
        Dim existepromo As Boolean = False

        Try
        If cnn.State = ConnectionState.Closed Then cnn.Open()

        ' Matches headers whose description starts with the fixed prefix plus the upper-cased
        ' brand and whose state is '01'; if several match, the loop keeps the IDMOTOR of the last
        ' row read.
        sql = "select * from [dbo].PROMOCION_MOTOR_CABECERA with(nolock) where DESCRIPCION LIKE 'ACTUALIZACION DE DATOS ' + @MARCA + '%' AND CODIGO_ESTADO='01' "
        cmd = New SqlCommand(sql, cnn)
        cmd.CommandType = CommandType.Text
        ' The substring exit_marca is replaced by exit before upper-casing, so both spellings of
        ' the brand search the same prefix.
        AgregarParametro(cmd, "@MARCA", BE.MARCA.Replace("exit_marca", "exit").ToUpper)
        drd = cmd.ExecuteReader
        While drd.Read
            maxmotor = IIf(IsDBNull(drd!IDMOTOR), 0, drd!IDMOTOR)
        End While
        drd.Close()

        If maxmotor = 0 Then
            existepromo = False
        Else
            existepromo = True

            ' MAX over no rows gives NULL, so a promotion with no entries yet yields sequence 0,
            ' while one with entries up to 7 yields 8.
            sql = "select MAX(SECUENCIA) + 1 AS  SECUENCIA from [dbo].PROMOCION_MOTOR_DNI with(nolock) where IDMOTOR=" & maxmotor
            cmd = New SqlCommand(sql, cnn)
            cmd.CommandType = CommandType.Text
            drd = cmd.ExecuteReader
            While drd.Read
                maxsecuencia = IIf(IsDBNull(drd!SECUENCIA), 0, drd!SECUENCIA)
            End While
            drd.Close()
            'MAX DE PERSONAS
            sql = "select * from [dbo].M_PERSONAS with(nolock) where NUMERO_IDENTIDAD=@NUMERO_IDENTIDAD"
            cmd = New SqlCommand(sql, cnn)
            cmd.CommandType = CommandType.Text
            AgregarParametro(cmd, "@NUMERO_IDENTIDAD", BE.NUMERO_IDENTIDAD)
            drd = cmd.ExecuteReader
            While drd.Read
                maxpersona = IIf(IsDBNull(drd!IDPERSONA), 0, drd!IDPERSONA)
            End While
            drd.Close()

            ' max stays 0 when the document number has no entry under this promotion, or when its
            ' entry has a null IDPERSONA; only then is a new entry appended below.
            sql = "select * from [dbo].PROMOCION_MOTOR_DNI with(nolock) where IDMOTOR=" & maxmotor & " and NUMERO_IDENTIDAD=@NUMERO_IDENTIDAD;"
            cmd = New SqlCommand(sql, cnn)
            cmd.CommandType = CommandType.Text
            AgregarParametro(cmd, "@NUMERO_IDENTIDAD", BE.NUMERO_IDENTIDAD)
            drd = cmd.ExecuteReader
            While drd.Read
                max = IIf(IsDBNull(drd!IDPERSONA), 0, drd!IDPERSONA)
            End While
            drd.Close()

            If maxpersona = 0 Then


                ' The new person id is one above the current highest, for example 41 when the
                ' highest is 40, or 0 for an empty table; the same id goes into all three inserts
                ' and into the promotion entry.
                sql = "select MAX(IDPERSONA) + 1 AS  IDPERSONA from [dbo].M_PERSONAS with(nolock)"
                cmd = New SqlCommand(sql, cnn)
                cmd.CommandType = CommandType.Text
                drd = cmd.ExecuteReader
                While drd.Read
                    maxpersona = IIf(IsDBNull(drd!IDPERSONA), 0, drd!IDPERSONA)
                End While
                drd.Close()
                ' Without a birth date the cumpleanio and FECHA_NACIMIENTO columns are left out;
                ' otherwise cumpleanio takes the first four characters of the formatted date with
                ' its slashes removed.
                If BE.FECHA_NACIMIENTO = "" Then
                    sql = "INSERT INTO M_PERSONAS (IDPERSONA,PERSONA,UBIGEO,APELLIDO_PATERNO,APELLIDO_MATERNO,NOMBRES,NUMERO_IDENTIDAD,TIPO_IDENTIDAD,DIRECCION,MOVIL,EMAIL1,CORREO_VENTA_ELECTRONICA,CODIGO_ESTADO,FLAG_MULTIPLE)  VALUES(" & maxpersona & ",@PERSONA,@UBIGEO,@APELLIDO_PATERNO,@APELLIDO_MATERNO,@NOMBRES,@NUMERO_IDENTIDAD,'02',@DIRECCION,@MOVIL,@EMAIL1,@EMAIL1,'01','N'); " & "  INSERT INTO M_PERSONAS_CLIENTES (IDPERSONA) VALUES (" & maxpersona & ") ; " & "  INSERT INTO m_personas_tipo (IDPERSONA,TIPO_PERSONA) VALUES (" & maxpersona & ",1);"
                Else
                    ' If MiFechaDDMMYYY returns 25/12/1990, cumpleanio becomes 2512 and
                    ' FECHA_NACIMIENTO gets the full text; output shorter than four characters
                    ' after removing slashes makes Substring throw.
                    sql = "INSERT INTO M_PERSONAS (IDPERSONA,PERSONA,UBIGEO,APELLIDO_PATERNO,APELLIDO_MATERNO,NOMBRES,NUMERO_IDENTIDAD,TIPO_IDENTIDAD,DIRECCION,MOVIL,EMAIL1,CORREO_VENTA_ELECTRONICA,CODIGO_ESTADO,cumpleanio,FECHA_NACIMIENTO,FLAG_MULTIPLE)  VALUES(" & maxpersona & ",@PERSONA,@UBIGEO,@APELLIDO_PATERNO,@APELLIDO_MATERNO,@NOMBRES,@NUMERO_IDENTIDAD,'02',@DIRECCION,@MOVIL,@EMAIL1,@EMAIL1,'01','" & BusinessEntities.Definiciones.MiFechaDDMMYYY(BE.FECHA_NACIMIENTO).Replace("/", "").Substring(0, 4) & "','" & BusinessEntities.Definiciones.MiFechaDDMMYYY(BE.FECHA_NACIMIENTO) & "','N'); " & "  INSERT INTO M_PERSONAS_CLIENTES (IDPERSONA) VALUES (" & maxpersona & ") ; " & "  INSERT INTO m_personas_tipo (IDPERSONA,TIPO_PERSONA) VALUES (" & maxpersona & ",1);"
                End If
            Else
                ' An existing person keeps its id and document data; only the name, location,
                ' contact and optional birth fields are overwritten.
                If BE.FECHA_NACIMIENTO = "" Then
                    sql = "UPDATE M_PERSONAS SET PERSONA=@PERSONA ,UBIGEO=@UBIGEO,APELLIDO_PATERNO=@APELLIDO_PATERNO,APELLIDO_MATERNO=@APELLIDO_MATERNO,NOMBRES=@NOMBRES,DIRECCION=@DIRECCION,MOVIL=@MOVIL,EMAIL1=@EMAIL1,CORREO_VENTA_ELECTRONICA=@EMAIL1   WHERE IDPERSONA=" & maxpersona & ";"
                Else
                    sql = "UPDATE M_PERSONAS SET PERSONA=@PERSONA ,UBIGEO=@UBIGEO,APELLIDO_PATERNO=@APELLIDO_PATERNO,APELLIDO_MATERNO=@APELLIDO_MATERNO,NOMBRES=@NOMBRES,DIRECCION=@DIRECCION,MOVIL=@MOVIL,EMAIL1=@EMAIL1,CORREO_VENTA_ELECTRONICA=@EMAIL1,cumpleanio='" & BusinessEntities.Definiciones.MiFechaDDMMYYY(BE.FECHA_NACIMIENTO).Replace("/", "").Substring(0, 4) & "',FECHA_NACIMIENTO='" & BusinessEntities.Definiciones.MiFechaDDMMYYY(BE.FECHA_NACIMIENTO) & "'    WHERE IDPERSONA=" & maxpersona & ";"
                End If
            End If

            If max = 0 Then
                ' The entry is appended to the same batch, so the person write and the
                ' registration go out in one ExecuteNonQuery. It copies DESCUENTO from the
                ' promotion's sequence-1 entry and the start and end dates from its header.
                sql = sql & " INSERT INTO PROMOCION_MOTOR_DNI (IDMOTOR,SECUENCIA,NUMERO_IDENTIDAD,IDPERSONA,DESCUENTO,FECHA_INICIO,FECHA_FIN)  VALUES (" & maxmotor & "," & maxsecuencia & ",@NUMERO_IDENTIDAD," & maxpersona & ",  (select DESCUENTO from [dbo].PROMOCION_MOTOR_DNI with(nolock) where IDMOTOR=" & maxmotor & " AND SECUENCIA=1),  (select FECHA_INICIO from [dbo].PROMOCION_MOTOR_CABECERA with(nolock) where IDMOTOR=" & maxmotor & "),  (select FECHA_FIN from [dbo].PROMOCION_MOTOR_CABECERA with(nolock) where IDMOTOR=" & maxmotor & "));"
            End If

            cmd = New SqlCommand(sql, cnn)
            cmd.CommandType = CommandType.Text
            ' All nine parameters are added whichever statements the batch holds, because the
            ' batch text varies; each placeholder the batch does use therefore has a value.
            AgregarParametro(cmd, "@PERSONA", BE.PERSONA)
            AgregarParametro(cmd, "@UBIGEO", BE.UBIGEO)
            AgregarParametro(cmd, "@APELLIDO_PATERNO", BE.APELLIDO_PATERNO)
            AgregarParametro(cmd, "@APELLIDO_MATERNO", BE.APELLIDO_MATERNO)
            AgregarParametro(cmd, "@NOMBRES", BE.NOMBRES)
            AgregarParametro(cmd, "@NUMERO_IDENTIDAD", BE.NUMERO_IDENTIDAD)
            AgregarParametro(cmd, "@DIRECCION", BE.DIRECCION)
            AgregarParametro(cmd, "@MOVIL", BE.MOVIL)
            AgregarParametro(cmd, "@EMAIL1", BE.EMAIL1)
            cmd.ExecuteNonQuery()
        End If

        Finally
            cnn.Close()
        End Try
        Return existepromo

    End Function
    Private Shared Sub AgregarParametro(ByVal cmd As SqlCommand, ByVal nombre As String, ByVal valor As String)
        ' Coalesces Nothing to an empty string so every placeholder gets a value; AddWithValue
        ' infers the SQL type from the String.
        cmd.Parameters.AddWithValue(nombre, If(valor, ""))
    End Sub
End Class
