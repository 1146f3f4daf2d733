' Data access for the m_temporadas table: listing, counting, reading, inserting and updating
' season rows, plus a short list for selection controls. Each method opens a SqlDatabase on its
' own. Reads with Flag_SC set use the "conexion_central" app setting, and otherwise
' General.Conexion. Writes always use General.Conexion. Any error reaches callers as a plain
' Exception carrying only the original message.
Imports System.Configuration
Imports TelviZo.BusinessEntities
Imports TelviZo.BusinessEntities.Definiciones
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class Temporada_DAO

    ''' <summary>
    ''' Returns every column the entity needs; the text Concatenar builds from Codigo_Temporada is
    ''' appended right after the table name, so that call alone decides which rows come back.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Codigo_Temporada As String(), ByVal Flag_SC As Boolean) As DataTable
        ' IIf evaluates both branches, so the central setting is read even when Flag_SC is False;
        ' only the chosen string is used.
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim Query As String = "SELECT codigotemporada,temporada,abreviado,codigo_estado,flag_reposicion " &
                              "FROM m_temporadas " & Concatenar(Codigo_Temporada, "m_temporadas", "codigotemporada", False, "S") & " "

        Dim Comando As Common.DbCommand = db.GetSqlStringCommand(Query)
        Try
            Comando.CommandTimeout = 100000000

            Return db.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns how many rows share the code, so 0 means the code is free and 1 means it already
    ''' exists; the scalar is converted implicitly to Integer.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal CodigoTemporada As Integer) As Integer
        Dim Query As String = "SELECT COUNT(codigotemporada) FROM m_temporadas WHERE codigotemporada='" & CodigoTemporada & "' "
        Dim db As New SqlDatabase(General.Conexion)
        Dim Comando As Common.DbCommand = db.GetSqlStringCommand(Query)
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteScalar(Comando)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when exactly one row was inserted; flag_sincroniza and flag_nuevo always
    ''' start as 'N'.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Temporada_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim Query As String
        Try
            Query = "INSERT INTO m_temporadas (codigotemporada,temporada,abreviado,codigo_estado,flag_reposicion,flag_sincroniza,flag_nuevo,fecha_creacion,usuario_creacion,maquina_creacion) " &
                "VALUES (@codigotemporada,@temporada,@abreviado,@codigo_estado,@flag_reposicion,'N','N',@fecha_creacion,@usuario_creacion,@maquina_creacion)"

            Dim Comando As Common.DbCommand = db.GetSqlStringCommand(Query)
            ' The integer code is sent as a string, matching how the other queries compare
            ' codigotemporada against a quoted value.
            db.AddInParameter(Comando, "@codigotemporada", DbType.String, CStr(BE.CodigoTemporada))
            ' If() replaces a Nothing property with an empty string so the parameter is never
            ' null.
            db.AddInParameter(Comando, "@temporada", DbType.String, If(BE.Temporada, ""))
            db.AddInParameter(Comando, "@abreviado", DbType.String, If(BE.Abreviado, ""))
            db.AddInParameter(Comando, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
            db.AddInParameter(Comando, "@flag_reposicion", DbType.String, If(BE.Flag_Reposicion, ""))
            db.AddInParameter(Comando, "@fecha_creacion", DbType.String, If(MiFecha(Now), ""))
            ' The creating user comes from the "usuario_id" app setting, falling back to an empty
            ' string when the setting is absent.
            db.AddInParameter(Comando, "@usuario_creacion", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("usuario_id"), ""))
            db.AddInParameter(Comando, "@maquina_creacion", DbType.String, If(Maquina(), ""))

            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Fills a new Temporada_BE from the matching row; a CodigoTemporada of 0 on return signals
    ''' that no row was found.
    ''' </summary>
    Public Shared Function Obtener(ByVal CodigoTemporada As Integer, ByVal Flag_SC As Boolean) As BusinessEntities.Temporada_BE
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim Query As String = "SELECT codigotemporada,temporada,abreviado,codigo_estado,flag_reposicion " &
                              "FROM m_temporadas WHERE codigotemporada='" & CodigoTemporada & "' "
        Dim Comando As Common.DbCommand = db.GetSqlStringCommand(Query)
        Dim BE As New BusinessEntities.Temporada_BE
        Dim Dr As Common.DbDataReader = Nothing
        Try
            Comando.CommandTimeout = 100000000
            Dr = db.ExecuteReader(Comando)
            With Dr
                If Dr.HasRows Then
                    ' If several rows matched, each one overwrites the entity, so the last row
                    ' read wins.
                    While Dr.Read
                        BE.CodigoTemporada = IIf(IsDBNull(.Item("codigotemporada")), 0, .Item("codigotemporada"))
                        BE.Temporada = IIf(IsDBNull(.Item("temporada")), "", .Item("temporada"))
                        BE.Abreviado = IIf(IsDBNull(.Item("abreviado")), "", .Item("abreviado"))
                        ' A null status defaults to "01", the same value Lista_CB treats as
                        ' selectable, and a null reposition flag defaults to "N".
                        BE.Codigo_Estado = IIf(IsDBNull(.Item("codigo_estado")), "01", .Item("codigo_estado"))
                        BE.Flag_Reposicion = IIf(IsDBNull(.Item("flag_reposicion")), "N", .Item("flag_reposicion"))
                    End While
                Else
                    BE.CodigoTemporada = 0
                End If
            End With
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' The reader is disposed in Finally so its connection is released on both success and
            ' error.
            If Not Dr Is Nothing Then
                Dr.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Writes every editable column and the update audit fields, keyed by codigotemporada; returns
    ''' False when no row matched (for example, an unknown code gives 0 affected rows).
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Temporada_BE) As Boolean
        Dim Query As String = "UPDATE m_temporadas SET temporada=@temporada,abreviado=@abreviado,codigo_estado=@codigo_estado,flag_reposicion=@flag_reposicion" &
                              ",fecha_actualiza=@fecha_actualiza,usuario_actualiza=@usuario_actualiza,maquina_actualiza=@maquina_actualiza WHERE codigotemporada=@codigotemporada"
        Dim db As New SqlDatabase(General.Conexion)
        ' The parameters are added before the Try block, so an error while building them is not
        ' wrapped like execution errors are.
        Dim Comando As Common.DbCommand = db.GetSqlStringCommand(Query)
        db.AddInParameter(Comando, "@temporada", DbType.String, If(BE.Temporada, ""))
        db.AddInParameter(Comando, "@abreviado", DbType.String, If(BE.Abreviado, ""))
        db.AddInParameter(Comando, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        db.AddInParameter(Comando, "@flag_reposicion", DbType.String, If(BE.Flag_Reposicion, ""))
        db.AddInParameter(Comando, "@fecha_actualiza", DbType.String, If(MiFecha(Now), ""))
        db.AddInParameter(Comando, "@usuario_actualiza", DbType.String, If(System.Configuration.ConfigurationManager.AppSettings("usuario_id"), ""))
        db.AddInParameter(Comando, "@maquina_actualiza", DbType.String, If(Maquina(), ""))
        db.AddInParameter(Comando, "@codigotemporada", DbType.String, CStr(BE.CodigoTemporada))
        Try
            Comando.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(Comando) = 1

        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns only rows whose codigo_estado is '01', ordered by name, with just code and name
    ''' columns, as the first table typed as Object for binding to a list control.
    ''' </summary>
    Public Shared Function Lista_CB(Flag_SC As Boolean) As Object
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim Query As String = "SELECT codigotemporada,temporada FROM m_temporadas WHERE codigo_estado='01' ORDER BY temporada"
        Dim Comando As Common.DbCommand = db.GetSqlStringCommand(Query)
        Try
            Comando.CommandTimeout = 100000000

            Return db.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
