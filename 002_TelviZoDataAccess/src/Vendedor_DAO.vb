' Reads and writes seller rows in the m_vendedores table through Enterprise Library's SqlDatabase,
' and every query is limited to one company code taken from the application settings. Methods that
' take Flag_SC switch both the connection string and the company-code setting to their "central"
' entries, so the same code serves the local and the central database. Nuevo works out the next
' seller code and inserts the row inside one transaction. The lookups return a Vendedor_BE whose
' Codigo_Vendedor is 0 when no row matches. Every method rethrows a failure as a new Exception
' that carries only the original message.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlServerCe

Public Class Vendedor_DAO

    ''' <summary>
    ''' Returns the first table of the data set, holding code, name, identity document and status
    ''' for each seller of the configured company, with no filter on status.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable

        Dim Consulta As String = "SELECT codigo_vendedor,vendedor,documento_identidad,codigo_estado FROM m_vendedores " _
                               & "WHERE codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' "

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand = db.GetSqlStringCommand(Consulta)

        Try
            ' CommandTimeout is in seconds, so this large value lets a slow query keep running
            ' instead of timing out.
            dbCommand.CommandTimeout = 100000000

            Return db.ExecuteDataSet(dbCommand).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the new seller code, or 0 when the insert affects a row count other than one. With
    ''' Flag_SC set, the row goes to the central database under the central company and records
    ''' BE.Codigo_Punto_Emision_Origen; otherwise that column is written as NULL.
    ''' </summary>
    Public Shared Function Nuevo(BE As BusinessEntities.Vendedor_BE, Flag_SC As Boolean) As Integer


        Dim db As New SqlDatabase(IIf(Flag_SC, Configuration.ConfigurationManager.AppSettings("conexion_central"), TelviZo.BusinessEntities.General.Conexion))
        Dim dbCommand As System.Data.Common.DbCommand
        Dim Codigo As Integer
        ' UPDLOCK with HOLDLOCK keeps the lock taken on this read until the transaction ends. A
        ' concurrent Nuevo for the same company then waits here instead of reading the same
        ' highest code and inserting a duplicate.
        Dim Consulta As String = "SELECT TOP 1 codigo_vendedor " _
                                 & "FROM m_vendedores WITH (UPDLOCK, HOLDLOCK) WHERE codigo_empresa='" & Configuration.ConfigurationManager.AppSettings.Item(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "' " _
                                 & "ORDER BY codigo_vendedor DESC"
        
        dbCommand = db.GetSqlStringCommand(Consulta)
        Try
            dbCommand.CommandTimeout = 100000000
            Using cn As System.Data.Common.DbConnection = db.CreateConnection()
            cn.Open()
            Using tr As System.Data.Common.DbTransaction = cn.BeginTransaction()
            ' The read runs on transaction tr, so its locks belong to the same transaction as the
            ' insert below.
            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(dbCommand, tr)
                With dr
                    ' TOP 1 with descending order gives at most one row, which is the current
                    ' highest code. For example, if it is 41, Codigo becomes 42; a company with no
                    ' sellers starts at 1.
                    If .HasRows Then
                        While .Read()
                            Codigo = .Item("codigo_vendedor") + 1
                        End While
                    Else
                        Codigo = 1
                    End If
                    .Close()
                End With
            End Using
            ' The first command is disposed so that dbCommand can be reused for the insert on the
            ' same connection and transaction.
            dbCommand.Dispose()
            Consulta = ""
            ' The company code and the computed Codigo are concatenated into the text. Name,
            ' abbreviation, document and status are parameters, and Nothing becomes an empty
            ' string. Creation date, user and machine come from MiFecha, the usuario_id setting
            ' and Maquina.
            Consulta = "INSERT INTO m_vendedores (" _
                     & "codigo_empresa,codigo_vendedor,vendedor,abreviado,documento_identidad,codigo_estado,codigo_punto_emision_origen,fecha_creacion," _
                     & "usuario_creacion,maquina_creacion) VALUES ('" & Configuration.ConfigurationManager.AppSettings.Item(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "'," _
                     & "'" & Codigo & "',@vendedor,@abreviado" _
                     & ",@documento_identidad," _
                     & "@codigo_estado," _
                     & IIf(Flag_SC, "'" & BE.Codigo_Punto_Emision_Origen & "'", "NULL") & "," _
                     & "'" & TelviZo.BusinessEntities.Definiciones.MiFecha(Now()) & "','" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & TelviZo.BusinessEntities.Definiciones.Maquina & "') "
            dbCommand = db.GetSqlStringCommand(Consulta)
            db.AddInParameter(dbCommand, "@vendedor", DbType.String, If(BE.Vendedor, ""))
            db.AddInParameter(dbCommand, "@abreviado", DbType.String, If(BE.Abreviado, ""))
            db.AddInParameter(dbCommand, "@documento_identidad", DbType.String, If(BE.Documento_Identidad, ""))
            db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))

            dbCommand.CommandTimeout = 100000000
            ' The insert runs on tr, so the lock from the earlier read is held until Commit.
            Dim Filas As Integer = db.ExecuteNonQuery(dbCommand, tr)
            ' Commit happens before Filas is checked, so whatever the insert did is committed even
            ' when the method returns 0.
            tr.Commit()
            If Filas = 1 Then
                Return Codigo
            Else
                Return 0
            End If
            End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads one seller of the local company by code and maps NULL columns to 0 or an empty string.
    ''' If several rows matched, the last one read would overwrite the earlier ones.
    ''' </summary>
    Public Shared Function Obtener(Codigo_Vendedor As Integer) As BusinessEntities.Vendedor_BE
        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        Dim Consulta As String = "SELECT codigo_vendedor,vendedor,abreviado,documento_identidad,codigo_estado FROM m_vendedores " _
                                 & "WHERE codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND codigo_vendedor='" & Codigo_Vendedor & "'"
        dbCommand = db.GetSqlStringCommand(Consulta)
        Dim BE As New BusinessEntities.Vendedor_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(dbCommand)
                With dr
                    If .HasRows Then
                        While .Read()
                            BE.Codigo_Vendedor = IIf(IsDBNull(.Item("codigo_vendedor")), 0, .Item("codigo_vendedor"))
                            BE.Vendedor = IIf(IsDBNull(.Item("vendedor")), "", .Item("vendedor"))
                            BE.Abreviado = IIf(IsDBNull(.Item("abreviado")), "", .Item("abreviado"))
                            BE.Documento_Identidad = IIf(IsDBNull(.Item("documento_identidad")), "", .Item("documento_identidad"))
                            BE.Codigo_Estado = IIf(IsDBNull(.Item("codigo_estado")), "", .Item("codigo_estado"))
                        End While
                        ' Returning from inside the Using blocks still disposes the reader.
                        Return BE
                    End If
                End With
            End Using
            ' With no matching row, the caller gets an entity with code 0, and the other fields
            ' keep their defaults from Vendedor_BE.
            BE.Codigo_Vendedor = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Looks up a seller by identity document, in the central database when Flag_SC is set, and
    ''' fills only Codigo_Vendedor. The result is 0 when no seller has that document.
    ''' </summary>
    Public Shared Function Obtener_Vendedor_NroDoc(Documento_Identidad As String, Flag_SC As Boolean) As BusinessEntities.Vendedor_BE

        Dim db As New SqlDatabase(IIf(Flag_SC, Configuration.ConfigurationManager.AppSettings("conexion_central"), TelviZo.BusinessEntities.General.Conexion))
        Dim dbCommand As System.Data.Common.DbCommand
        Dim Consulta As String = "SELECT codigo_vendedor FROM m_vendedores WHERE documento_identidad=@documento_identidad AND " _
            & "codigo_empresa='" & Configuration.ConfigurationManager.AppSettings.Item(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "'"

        dbCommand = db.GetSqlStringCommand(Consulta)
        ' A Nothing document is sent as an empty string, so it matches only rows whose document is
        ' stored as empty.
        db.AddInParameter(dbCommand, "@documento_identidad", DbType.String, If(Documento_Identidad, ""))
        Dim BE As New BusinessEntities.Vendedor_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(dbCommand)
                With dr
                    If .HasRows Then
                        While .Read()
                            BE.Codigo_Vendedor = IIf(IsDBNull(.Item("codigo_vendedor")), 0, .Item("codigo_vendedor"))
                        End While
                        Return BE
                    End If
                End With
            End Using
            BE.Codigo_Vendedor = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as Obtener_Vendedor_NroDoc, but it compares the name exactly, and only the code
    ''' is returned. When several sellers share the name, the last row read decides the code.
    ''' </summary>
    Public Shared Function Obtener_Vendedor(Vendedor As String, Flag_SC As Boolean) As BusinessEntities.Vendedor_BE

        Dim db As New SqlDatabase(IIf(Flag_SC, Configuration.ConfigurationManager.AppSettings("conexion_central"), TelviZo.BusinessEntities.General.Conexion))
        Dim dbCommand As System.Data.Common.DbCommand
        Dim Consulta As String = "SELECT codigo_vendedor FROM m_vendedores WHERE vendedor=@vendedor AND " _
            & "codigo_empresa='" & Configuration.ConfigurationManager.AppSettings.Item(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa")) & "'"

        dbCommand = db.GetSqlStringCommand(Consulta)
        db.AddInParameter(dbCommand, "@vendedor", DbType.String, If(Vendedor, ""))
        Dim BE As New BusinessEntities.Vendedor_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = db.ExecuteReader(dbCommand)
                With dr
                    If .HasRows Then
                        While .Read()
                            BE.Codigo_Vendedor = IIf(IsDBNull(.Item("codigo_vendedor")), 0, .Item("codigo_vendedor"))
                        End While
                        Return BE
                    End If
                End With
            End Using
            ' Code 0 marks that no seller has this name in the chosen company.
            BE.Codigo_Vendedor = 0
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Updates name, document and status together with the update date, user and machine for one
    ''' seller of the local company. The abbreviation is left unchanged, and Flag_SC is not offered,
    ''' so only the local database is touched.
    ''' </summary>
    Public Shared Function Actualiza(BE As BusinessEntities.Vendedor_BE) As Boolean


        Dim Sql As String = "UPDATE m_vendedores SET vendedor=@vendedor,documento_identidad=@documento_identidad," _
                            & "codigo_estado=@codigo_estado,fecha_actualiza='" & TelviZo.BusinessEntities.Definiciones.MiFecha(Now()) & "',usuario_actualiza='" & Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," _
                            & "maquina_actualiza='" & TelviZo.BusinessEntities.Definiciones.Maquina & "' " _
                            & "WHERE codigo_vendedor='" & BE.Codigo_Vendedor & "' AND codigo_empresa='" & Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "'"

        Dim db As New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim dbCommand As System.Data.Common.DbCommand
        dbCommand = db.GetSqlStringCommand(Sql)
        db.AddInParameter(dbCommand, "@vendedor", DbType.String, If(BE.Vendedor, ""))
        db.AddInParameter(dbCommand, "@documento_identidad", DbType.String, If(BE.Documento_Identidad, ""))
        db.AddInParameter(dbCommand, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        Try
            dbCommand.CommandTimeout = 100000000

            ' True only when exactly one row changed, so a code that does not exist for this
            ' company gives False rather than an error.
            Return (db.ExecuteNonQuery(dbCommand) = 1)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
