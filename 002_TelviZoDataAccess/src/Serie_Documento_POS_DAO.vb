' Counts and inserts rows of the m_serie_documentos table, which holds document series. Both
' shared functions use Flag_SC to choose between the central connection with the
' codigo_empresa_central setting and the local connection with the codigo_empresa setting, so
' every read and write is scoped to one company in one database. Any failure is rethrown as a
' plain Exception that carries only the original message.
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class Serie_Documento_POS_DAO





    ''' <summary>
    ''' Returns how many series rows match the document code, series number and configured company
    ''' code. The result is 0 when none exist and would exceed 1 only on duplicate rows.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Documento As String, ByVal Numero_Serie As Integer, ByVal Flag_SC As Boolean) As Integer

        ' IIf evaluates both branches, so the central setting and
        ' BusinessEntities.General.Conexion are both read whatever the flag.
        Dim connectionstring As String = IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion)
        Dim db_General As Database = New SqlDatabase(connectionstring)
        Dim dbCommand As System.Data.Common.DbCommand
        Dim Sql As String = ""

        Sql = "SELECT COUNT(*) FROM m_serie_documentos WHERE codigo_documento=@codigo_documento" & _
              " AND numero_serie=@numero_serie AND " & _
              "codigo_empresa=@codigo_empresa"

        dbCommand = db_General.GetSqlStringCommand(Sql)
        db_General.AddInParameter(dbCommand, "@codigo_documento", DbType.String, Codigo_Documento & "")
        ' The integer series number is sent as text, so 5 is compared as "5".
        db_General.AddInParameter(dbCommand, "@numero_serie", DbType.String, CStr(Numero_Serie))
        db_General.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "")
        Try
            dbCommand.CommandTimeout = 100000000
            ' ExecuteScalar returns an Object, and that value is converted implicitly to the
            ' Integer result.
            Return db_General.ExecuteScalar(dbCommand)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Inserts a new series whose counters start fixed: numero_items, numero_inicio, numero_fin and
    ''' numero_actual are '0', codigo_estado is '01' and flag_packing is 'N'.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Serie_Documento_POS_BE, ByVal Flag_SC As Boolean) As Boolean
        Dim connectionstring As String = IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion)
        Dim db_General As Database = New SqlDatabase(connectionstring)
        Dim dbCommand As System.Data.Common.DbCommand
        Dim Sql As String = ""

        Try
            Sql = "INSERT INTO m_serie_documentos " & _
                                   "(codigo_empresa,codigo_documento,numero_serie," & _
                                   "numero_items,abreviado,codigo_estado,numero_inicio,numero_fin," & _
                                   "numero_actual,codigo_almacen,flag_packing,codigo_punto_emision," & _
                                   "fecha_creacion,usuario_creacion,maquina_creacion) " & _
                                   "VALUES (@codigo_empresa," & _
                                   "@codigo_documento,@numero_serie," & _
                                   "'0',@abreviado,'01','0','0','0'," & _
                                   "@codigo_almacen,'N',@codigo_punto_emision," & _
                                   "@fecha_creacion,@usuario_creacion,@maquina_creacion)"

            dbCommand = db_General.GetSqlStringCommand(Sql)
            db_General.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "")
            ' Appending "" turns a Nothing property into an empty string, so missing fields are
            ' stored as blanks rather than NULL.
            db_General.AddInParameter(dbCommand, "@codigo_documento", DbType.String, BE.Codigo_Documento & "")
            db_General.AddInParameter(dbCommand, "@numero_serie", DbType.String, BE.Numero_Serie & "")
            db_General.AddInParameter(dbCommand, "@abreviado", DbType.String, BE.Abreviado & "")
            db_General.AddInParameter(dbCommand, "@codigo_almacen", DbType.String, BE.Codigo_Almacen & "")
            db_General.AddInParameter(dbCommand, "@codigo_punto_emision", DbType.String, BE.Codigo_Punto_Emision & "")
            db_General.AddInParameter(dbCommand, "@fecha_creacion", DbType.String, MiFecha(Now) & "")
            ' The creating user comes from the usuario_id app setting, not from BE.
            db_General.AddInParameter(dbCommand, "@usuario_creacion", DbType.String, System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "")
            db_General.AddInParameter(dbCommand, "@maquina_creacion", DbType.String, Maquina() & "")
            dbCommand.CommandTimeout = 100000000
            ' Returns True only when exactly one row was inserted.
            Return (db_General.ExecuteNonQuery(dbCommand) = 1)

        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function


End Class
