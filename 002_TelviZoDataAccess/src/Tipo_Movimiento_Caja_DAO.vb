''' <summary>
''' Reads and writes rows of the m_tipo_movimientocaja table through the Enterprise Library
''' SqlDatabase wrapper, using the connection string from General.Conexion(). Each shared function
''' builds its own SqlDatabase and command, so no state is kept between calls and they can be called
''' in any order. Nuevo works out the next three-digit code itself before inserting. Obtener marks a
''' missing row with an empty code, and Nuevo and Actualiza report success only when exactly one row
''' changed. Every failure is rethrown as a plain Exception carrying only the original message.
''' </summary>
Public Class Tipo_Movimiento_Caja_DAO


    ''' <summary>
    ''' Returns every row, with the stored ingreso_egreso flag replaced by a readable label, as the
    ''' first table of the result set.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable

        Dim oDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim oDbCommand As System.Data.Common.DbCommand

        Dim strSQL As String
        ' The CASE maps 'I' to INGRESO and any other value, NULL included, to EGRESO, so a listing
        ' never shows the raw flag.
        strSQL = "SELECT codigo_tipo_movimientocaja,tipo_movimientocaja,abreviado,codigo_estado," & _
                 "ingreso_egreso=CASE WHEN ingreso_egreso='I' " & _
                 "THEN 'INGRESO' ELSE 'EGRESO' " & _
                    "END " & _
                 "FROM m_tipo_movimientocaja "
        oDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        oDbCommand = oDatabase.GetSqlStringCommand(strSQL)

        Try

            oDbCommand.CommandTimeout = 100000000
            Return oDatabase.ExecuteDataSet(oDbCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Inserts a new type under the next free code and returns True when the insert affected
    ''' exactly one row.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As TelviZo.BusinessEntities.Tipo_Movimiento_Caja_BE) As Boolean

        Dim oDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim oDbCommand As System.Data.Common.DbCommand
        Dim oDbDataReader As System.Data.Common.DbDataReader

        Dim strSQL As String

        ' Casting to INT makes the order numeric, so '010' sorts above '009' and TOP 1 yields the
        ' current highest code.
        strSQL = "SELECT TOP 1 CAST(codigo_tipo_movimientocaja AS INT) AS codigo_tipo_movimientocaja FROM m_tipo_movimientocaja " & _
                 "ORDER BY CAST(codigo_tipo_movimientocaja AS INT) DESC"

        oDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        oDbCommand = oDatabase.GetSqlStringCommand(strSQL)

        Dim codigo As String = ""
        Dim autonumerico As Double

        Try

            oDbCommand.CommandTimeout = 100000000

            oDbDataReader = oDatabase.ExecuteReader(oDbCommand)
            Using (oDbDataReader)
                If (oDbDataReader.HasRows) Then
                    While oDbDataReader.Read()
                        ' Val turns the highest code into a number and one is added; a highest
                        ' code of '007' gives 8.
                        autonumerico = Val(oDbDataReader("codigo_tipo_movimientocaja")) + 1
                        ' The format pads to at least three digits, so 8 becomes '008', while 1000
                        ' stays '1000' with four digits.
                        codigo = autonumerico.ToString("000")
                    End While
                Else
                    ' An empty table starts numbering at '001'.
                    codigo = "001"
                End If
            End Using

            strSQL = ""

            ' The read command is discarded and a fresh one is built from the insert text, so its
            ' parameters and timeout start empty.
            oDbCommand.Dispose()

            ' The computed code goes into the text directly, and every other value travels as a
            ' parameter.
            strSQL = "INSERT INTO m_tipo_movimientocaja (codigo_tipo_movimientocaja,tipo_movimientocaja,abreviado,ingreso_egreso,codigo_estado,fecha_creacion,usuario_creacion,maquina_creacion) " & _
                                                "VALUES ('" & codigo & "',@tipo_movimientocaja,@abreviado,@ingreso_egreso,@codigo_estado," & _
                                                   "@fecha_creacion,@usuario_creacion,@maquina_creacion)"

            oDbCommand = oDatabase.GetSqlStringCommand(strSQL)
            ' Each If(x, "") sends an empty string instead of Nothing, so a missing field is
            ' stored as ''.
            oDatabase.AddInParameter(oDbCommand, "@tipo_movimientocaja", DbType.String, If(BE.Tipo_MovimientoCaja, ""))
            oDatabase.AddInParameter(oDbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
            oDatabase.AddInParameter(oDbCommand, "@ingreso_egreso", DbType.String, If(BE.Ingreso_Egreso, ""))
            oDatabase.AddInParameter(oDbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
            ' The creation audit columns are filled from the current time via
            ' Definiciones.MiFecha, the usuario_id application setting and Definiciones.Maquina.
            oDatabase.AddInParameter(oDbCommand, "@fecha_creacion", DbType.String, If(TelviZo.BusinessEntities.Definiciones.MiFecha(Now), ""))
            oDatabase.AddInParameter(oDbCommand, "@usuario_creacion", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings.Item("usuario_id"), ""))
            oDatabase.AddInParameter(oDbCommand, "@maquina_creacion", DbType.String, If(TelviZo.BusinessEntities.Definiciones.Maquina(), ""))
            ' The timeout is set again because the new command does not inherit it from the read
            ' command.
            oDbCommand.CommandTimeout = 100000000
            Return oDatabase.ExecuteNonQuery(oDbCommand) = 1


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Looks up one type by code; a Nothing code is sent as an empty string.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Tipo_MovimientoCaja As String) As TelviZo.BusinessEntities.Tipo_Movimiento_Caja_BE

        Dim oDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim oDbCommand As System.Data.Common.DbCommand
        Dim oDbDataReader As System.Data.Common.DbDataReader

        Dim strSQL As String
        strSQL = "SELECT codigo_tipo_movimientocaja,tipo_movimientocaja,abreviado,ingreso_egreso,codigo_estado " & _
                 "FROM m_tipo_movimientocaja WHERE codigo_tipo_movimientocaja=@codigo_tipo_movimientocaja "
        oDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        oDbCommand = oDatabase.GetSqlStringCommand(strSQL)
        oDatabase.AddInParameter(oDbCommand, "@codigo_tipo_movimientocaja", DbType.String, If(Codigo_Tipo_MovimientoCaja, ""))

        Dim BE As New TelviZo.BusinessEntities.Tipo_Movimiento_Caja_BE

        Try

            oDbCommand.CommandTimeout = 100000000

            oDbDataReader = oDatabase.ExecuteReader(oDbCommand)
            Using (oDbDataReader)
                If (oDbDataReader.HasRows) Then
                    ' When several rows share the code, each read overwrites the entity, leaving
                    ' the values of the last row.
                    While oDbDataReader.Read()

                        ' DBNull columns become empty strings, so the entity's properties never
                        ' receive DBNull.
                        BE.Codigo_Tipo_MovimientoCaja = IIf(IsDBNull(oDbDataReader("codigo_tipo_movimientocaja")), "", oDbDataReader("codigo_tipo_movimientocaja"))
                        BE.Tipo_MovimientoCaja = IIf(IsDBNull(oDbDataReader("tipo_movimientocaja")), "", oDbDataReader("tipo_movimientocaja"))
                        BE.Abreviado = IIf(IsDBNull(oDbDataReader("abreviado")), "", oDbDataReader("abreviado"))
                        BE.Ingreso_Egreso = IIf(IsDBNull(oDbDataReader("ingreso_egreso")), "", oDbDataReader("ingreso_egreso"))
                        BE.Codigo_Estado = IIf(IsDBNull(oDbDataReader("codigo_estado")), "", oDbDataReader("codigo_estado"))

                    End While

                    Return BE

                End If
            End Using

            ' No row matched: an empty Codigo_Tipo_MovimientoCaja on the returned entity is how
            ' callers tell that the code does not exist.
            BE.Codigo_Tipo_MovimientoCaja = ""
            Return BE

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Overwrites the editable fields and the update audit columns of the row whose code is
    ''' BE.Codigo_Tipo_MovimientoCaja, leaving the creation columns written by Nuevo alone.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As TelviZo.BusinessEntities.Tipo_Movimiento_Caja_BE) As Boolean

        Dim strSQL As String
        strSQL = "UPDATE m_tipo_movimientocaja SET tipo_movimientocaja=@tipo_movimientocaja,abreviado=@abreviado," & _
                 "ingreso_egreso=@ingreso_egreso,codigo_estado=@codigo_estado," & _
                 "fecha_actualizacion=@fecha_actualizacion,usuario_actualizacion=@usuario_actualizacion," & _
             "maquina_actualizacion=@maquina_actualizacion" & _
                 " WHERE codigo_tipo_movimientocaja=@codigo_tipo_movimientocaja"

        Dim oDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim oDbCommand As System.Data.Common.DbCommand

        oDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        oDbCommand = oDatabase.GetSqlStringCommand(strSQL)
        oDatabase.AddInParameter(oDbCommand, "@tipo_movimientocaja", DbType.String, If(BE.Tipo_MovimientoCaja, ""))
        oDatabase.AddInParameter(oDbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
        oDatabase.AddInParameter(oDbCommand, "@ingreso_egreso", DbType.String, If(BE.Ingreso_Egreso, ""))
        oDatabase.AddInParameter(oDbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        oDatabase.AddInParameter(oDbCommand, "@fecha_actualizacion", DbType.String, If(TelviZo.BusinessEntities.Definiciones.MiFecha(Now), ""))
        oDatabase.AddInParameter(oDbCommand, "@usuario_actualizacion", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings.Item("usuario_id"), ""))
        oDatabase.AddInParameter(oDbCommand, "@maquina_actualizacion", DbType.String, If(TelviZo.BusinessEntities.Definiciones.Maquina(), ""))
        oDatabase.AddInParameter(oDbCommand, "@codigo_tipo_movimientocaja", DbType.String, If(BE.Codigo_Tipo_MovimientoCaja, ""))

        Try

            oDbCommand.CommandTimeout = 100000000

            ' A code that matches no row affects zero rows, so the result is False rather than an
            ' error.
            Return oDatabase.ExecuteNonQuery(oDbCommand) = 1

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns code and name of the active types (codigo_estado '01') for one direction, sorted by
    ''' name.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Ingreso_Egreso As String)
        Dim oDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim oDbCommand As System.Data.Common.DbCommand

        Dim strSQL As String
        strSQL = "SELECT codigo_tipo_movimientocaja,tipo_movimientocaja FROM m_tipo_movimientocaja " & _
                 "WHERE codigo_estado='01' AND ingreso_egreso=@ingreso_egreso " & _
                 "ORDER BY tipo_movimientocaja "

        oDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        oDbCommand = oDatabase.GetSqlStringCommand(strSQL)
        ' The argument is compared with the stored flag itself, such as 'I', not with the INGRESO
        ' or EGRESO labels that Listar_Todos produces.
        oDatabase.AddInParameter(oDbCommand, "@ingreso_egreso", DbType.String, If(Ingreso_Egreso, ""))

        Try

            oDbCommand.CommandTimeout = 100000000

            Return oDatabase.ExecuteDataSet(oDbCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


End Class
