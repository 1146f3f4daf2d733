Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities

Public Class Estado_DAO
    ''' <summary>
    ''' Returns every row of m_estados as a DataTable, read from the first table of the DataSet.
    ''' Each call builds a new SqlDatabase from General.Conexion, as every method in this class
    ''' does.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable
        ' ISNULL turns a missing id_color or idauditoria into 0, so consumers of the table can
        ' read both columns as integers without checking for DBNull.
        Dim Consulta As String = "SELECT codigo_estado,estado,abreviado,ISNULL(id_color,0) AS id_color,ISNULL(idauditoria,0) AS idauditoria FROM m_estados"
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim command As System.Data.Common.DbCommand = _Database.GetSqlStringCommand(Consulta)

        Try
            ' CommandTimeout is measured in seconds, so in practice this value never stops a slow
            ' query.
            command.CommandTimeout = 100000000
            Return _Database.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            ' Callers receive a new plain Exception that carries only the original message; the
            ' original exception type is not passed on.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts rows whose codigo_estado equals the argument. The Estados_NN seeders use a result of
    ''' 0 to decide that the code is absent.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Estado As String) As Integer
        Dim Consulta As String = "SELECT COUNT(codigo_estado) FROM m_estados WHERE codigo_estado=@codigo_estado "
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim command As System.Data.Common.DbCommand = _Database.GetSqlStringCommand(Consulta)
        _Database.AddInParameter(command, "@codigo_estado", DbType.String, Codigo_Estado)

        Try
            command.CommandTimeout = 100000000
            ' ExecuteScalar returns an Object holding the COUNT, and VB converts it implicitly to
            ' the Integer return type. An existing code normally yields 1 and a missing one yields
            ' 0.
            Return _Database.ExecuteScalar(command)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a state together with its audit records in one transaction. It returns True only
    ''' when the insert affects exactly one row, and False after a rollback otherwise.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Estado_BE) As Boolean
        Dim _Database As New SqlDatabase(General.Conexion)
        Dim Consulta As String = ""

        Try
            ' The Using block closes the connection on every exit path, including the early Return
            ' after Commit.
            Using Cn As System.Data.Common.DbConnection = _Database.CreateConnection()
                Cn.Open()
                ' Both Auditoria_DAO calls and the INSERT receive this transaction. The audit
                ' writes and the new row therefore commit or roll back as a unit.
                Dim Trans As System.Data.Common.DbTransaction = Cn.BeginTransaction
                Try
                    ' When BE has no audit header yet, one is created for the table name
                    ' "M_ESTADOS", and the returned id is written back into BE.IdAuditoria. An id
                    ' passed in by the caller is reused unchanged.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_ESTADOS", Trans)
                    ' An id of 0 or less from Auditoria_DAO.Nuevo skips every step that follows
                    ' and ends in the rollback below.
                    If BE.IdAuditoria > 0 Then
                        ' Records a movement under the audit id, with the state text as its
                        ' description. Nuevo passes 1 as the second argument, whereas Actualiza
                        ' passes 2.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Estado, Trans) = True Then
                            ' id_color is not part of the INSERT, so the new row gets whatever the
                            ' table supplies. The listing queries report a NULL there as 0.
                            Consulta = "INSERT INTO m_estados (codigo_estado,estado,abreviado,idauditoria) VALUES (@codigo_estado,@estado,@abreviado,@idauditoria)"
                            Dim command As System.Data.Common.DbCommand = _Database.GetSqlStringCommand(Consulta)
                            _Database.AddInParameter(command, "@codigo_estado", DbType.String, BE.Codigo_Estado)
                            _Database.AddInParameter(command, "@estado", DbType.String, BE.Estado)
                            _Database.AddInParameter(command, "@abreviado", DbType.String, BE.Abreviado)
                            _Database.AddInParameter(command, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            command.CommandTimeout = 100000000
                            ' Commit happens only on exactly one affected row. Any other count
                            ' falls through to the rollback.
                            If _Database.ExecuteNonQuery(command, Trans) = 1 Then
                                Trans.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when any of the three checks fails. The rollback also discards an
                    ' audit header created earlier in this call.
                    Trans.Rollback()
                    Return False
                Catch ex As Exception
                    ' On an exception, the transaction is rolled back before the error is
                    ' rethrown. The outer Catch wraps it again with the same message.
                    Trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one state by code into an Estado_BE, mapping DBNull to "" for text columns and to 0
    ''' for numeric ones. A missing code does not raise an error; instead Codigo_Estado comes back
    ''' as "".
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Estado As String) As Estado_BE
        Dim Consulta As String = "SELECT codigo_estado,estado,abreviado,id_color,idauditoria FROM m_estados WHERE codigo_estado=@codigo_estado "
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim command As System.Data.Common.DbCommand = _Database.GetSqlStringCommand(Consulta)
        _Database.AddInParameter(command, "@codigo_estado", DbType.String, Codigo_Estado)
        Dim BE As New Estado_BE

        Try
            command.CommandTimeout = 100000000
            Using DR As System.Data.Common.DbDataReader = _Database.ExecuteReader(command)
                If DR.HasRows Then
                    ' If more than one row matched, each Read overwrites the same BE, so the
                    ' values of the last row are the ones returned.
                    While DR.Read
                        BE.Codigo_Estado = IIf(IsDBNull(DR("codigo_estado")) = True, "", DR("codigo_estado"))
                        BE.Estado = IIf(IsDBNull(DR("estado")) = True, "", DR("estado"))
                        BE.Abreviado = IIf(IsDBNull(DR("abreviado")) = True, "", DR("abreviado"))
                        BE.Id_Color = IIf(IsDBNull(DR("id_color")) = True, 0, DR("id_color"))
                        BE.IdAuditoria = IIf(IsDBNull(DR("idauditoria")) = True, 0, DR("idauditoria"))
                    End While
                    Return BE
                End If
            End Using
            ' With no rows, the returned object has an empty Codigo_Estado. Callers test that
            ' field to tell "not found" apart from a loaded state.
            BE.Codigo_Estado = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates estado, abreviado, id_color and idauditoria for an existing codigo_estado. It uses
    ''' the same audit-then-write transaction as Nuevo and the same True or False result.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Estado_BE) As Boolean
        Dim Consulta As String = ""
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim command As System.Data.Common.DbCommand

        Try
            Using Cn As System.Data.Common.DbConnection = _Database.CreateConnection()
                Cn.Open()  'Abrimos la conexion !
                Dim Trans As System.Data.Common.DbTransaction = Cn.BeginTransaction 'Inicio la transaccion !
                Try


                    ' An existing row that has no audit header gets one created here. The UPDATE
                    ' then stores the new id in the row's idauditoria column.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("M_ESTADOS", Trans)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Estado, Trans) = True Then
                            ' codigo_estado is used only as the key in the WHERE clause, so this
                            ' method cannot change a state's code.
                            Consulta = "UPDATE m_estados SET estado=@estado,abreviado=@abreviado,id_color=@id_color,idauditoria=@idauditoria WHERE codigo_estado=@codigo_estado"
                            command = _Database.GetSqlStringCommand(Consulta)
                            _Database.AddInParameter(command, "@estado", DbType.String, BE.Estado)
                            _Database.AddInParameter(command, "@abreviado", DbType.String, BE.Abreviado)
                            _Database.AddInParameter(command, "@id_color", DbType.Int32, BE.Id_Color)
                            _Database.AddInParameter(command, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            _Database.AddInParameter(command, "@codigo_estado", DbType.String, BE.Codigo_Estado)
                            command.CommandTimeout = 100000000
                            ' An unknown code matches zero rows. The transaction is then rolled
                            ' back, the audit writes are undone with it, and the method returns
                            ' False.
                            If _Database.ExecuteNonQuery(command, Trans) = 1 Then
                                Trans.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Trans.Rollback()
                    Return False
                Catch ex As Exception
                    Trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Ensures that state "27" exists with the text FIRMADO. It inserts the state through Nuevo
    ''' only when Contar_Registro finds no row, and it returns True without any write when the code
    ''' is already present. The Estados_NN methods below all follow this pattern; only the code and
    ''' texts differ.
    ''' </summary>
    Public Shared Function Estados_27() As Boolean
        Try
            Dim BE As New Estado_BE
            ' IdAuditoria is left as the new Estado_BE holds it. When that value is 0, Nuevo
            ' creates the audit header itself.
            BE.Codigo_Estado = "27"
            BE.Estado = "FIRMADO"
            BE.Abreviado = "FIRMADO"
            ' The existence check and the insert run on separate connections, and the insert
            ' happens outside the check.
            If Contar_Registro(BE.Codigo_Estado) = 0 Then
                Return Nuevo(BE)
            Else
                ' An existing row is left untouched, even if its estado or abreviado text differs
                ' from the values set above.
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds code "28" as COBRADO when it is absent.
    ''' </summary>
    Public Shared Function Estados_28() As Boolean
        Try
            Dim BE As New Estado_BE
            BE.Codigo_Estado = "28"
            BE.Estado = "COBRADO"
            BE.Abreviado = "COBRADO"
            If Contar_Registro(BE.Codigo_Estado) = 0 Then
                Return Nuevo(BE)
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Seeds code "29" as POR APROBAR when it is absent.
    ''' </summary>
    Public Shared Function Estados_29() As Boolean
        Try
            Dim BE As New Estado_BE
            BE.Codigo_Estado = "29"
            BE.Estado = "POR APROBAR"
            BE.Abreviado = "POR APROBAR"
            If Contar_Registro(BE.Codigo_Estado) = 0 Then
                Return Nuevo(BE)
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds code "30" as EXTRAORDINARIO when it is absent.
    ''' </summary>
    Public Shared Function Estados_30() As Boolean
        Try
            Dim BE As New Estado_BE
            BE.Codigo_Estado = "30"
            BE.Estado = "EXTRAORDINARIO"
            BE.Abreviado = "EXTRAORDINARIO"
            If Contar_Registro(BE.Codigo_Estado) = 0 Then
                Return Nuevo(BE)
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Seeds code "31" with the text PEND. ENTREGA when it is absent.
    ''' </summary>
    Public Shared Function Estados_31() As Boolean
        Try
            Dim BE As New Estado_BE
            BE.Codigo_Estado = "31"
            BE.Estado = "PEND. ENTREGA"
            BE.Abreviado = "PEND. ENTREGA"
            If Contar_Registro(BE.Codigo_Estado) = 0 Then
                Return Nuevo(BE)
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds code "32" as ENTREGA PARCIAL when it is absent.
    ''' </summary>
    Public Shared Function Estados_32() As Boolean
        Try
            Dim BE As New Estado_BE
            BE.Codigo_Estado = "32"
            BE.Estado = "ENTREGA PARCIAL"
            BE.Abreviado = "ENTREGA PARCIAL"
            If Contar_Registro(BE.Codigo_Estado) = 0 Then
                Return Nuevo(BE)
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds code "33" as PPTO APROBADO when it is absent.
    ''' </summary>
    Public Shared Function Estados_33() As Boolean
        Try
            Dim BE As New Estado_BE
            BE.Codigo_Estado = "33"
            BE.Estado = "PPTO APROBADO"
            BE.Abreviado = "PPTO APROBADO"
            If Contar_Registro(BE.Codigo_Estado) = 0 Then
                Return Nuevo(BE)
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds code "35". Unlike most seeders, its abreviado (PARC. EN OC) is shorter than its estado
    ''' text.
    ''' </summary>
    Public Shared Function Estados_35() As Boolean
        Try
            Dim BE As New Estado_BE
            BE.Codigo_Estado = "35"
            BE.Estado = "PARCIAL EN ORDEN DE COMPRA"
            BE.Abreviado = "PARC. EN OC"
            If Contar_Registro(BE.Codigo_Estado) = 0 Then
                Return Nuevo(BE)
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds code "36" as TOTAL EN OC when it is absent.
    ''' </summary>
    Public Shared Function Estados_36() As Boolean
        Try
            Dim BE As New Estado_BE
            BE.Codigo_Estado = "36"
            BE.Estado = "TOTAL EN OC"
            BE.Abreviado = "TOTAL EN OC"
            If Contar_Registro(BE.Codigo_Estado) = 0 Then
                Return Nuevo(BE)
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds code "37" with the shortened abreviado PARC. ATENDIDO.
    ''' </summary>
    Public Shared Function Estados_37() As Boolean
        Try
            Dim BE As New Estado_BE
            BE.Codigo_Estado = "37"
            BE.Estado = "PARCIAL ATENDIDO"
            BE.Abreviado = "PARC. ATENDIDO"
            If Contar_Registro(BE.Codigo_Estado) = 0 Then
                Return Nuevo(BE)
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds code "38" as TOTAL ATENDIDO when it is absent.
    ''' </summary>
    Public Shared Function Estados_38() As Boolean
        Try
            Dim BE As New Estado_BE
            BE.Codigo_Estado = "38"
            BE.Estado = "TOTAL ATENDIDO"
            BE.Abreviado = "TOTAL ATENDIDO"
            If Contar_Registro(BE.Codigo_Estado) = 0 Then
                Return Nuevo(BE)
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds code "40" as LIQUIDADO when it is absent.
    ''' </summary>
    Public Shared Function Estados_40() As Boolean
        Try
            Dim BE As New Estado_BE
            BE.Codigo_Estado = "40"
            BE.Estado = "LIQUIDADO"
            BE.Abreviado = "LIQUIDADO"
            If Contar_Registro(BE.Codigo_Estado) = 0 Then
                Return Nuevo(BE)
            Else
                Return True
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same columns and ISNULL mapping as Listar_Todos, restricted to the two fixed codes '01' and
    ''' '02'. The comparison is on the text values, so the leading zeros must match exactly.
    ''' </summary>
    Public Shared Function Listar_Activo_E_Inactivo() As DataTable
        Dim Consulta As String = "SELECT codigo_estado,estado,abreviado,ISNULL(id_color,0) AS id_color,ISNULL(idauditoria,0) AS idauditoria FROM m_estados where codigo_estado in ('01','02')"
        Dim _Database As SqlDatabase = New SqlDatabase(General.Conexion)
        Dim command As System.Data.Common.DbCommand = _Database.GetSqlStringCommand(Consulta)

        Try
            command.CommandTimeout = 100000000
            Return _Database.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' This overload appends a caller-supplied SQL fragment after "where 1=1 ". The fragment must
    ''' therefore begin with a connective. For example, "AND estado='COBRADO'" produces "... where
    ''' 1=1 AND estado='COBRADO'".
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal filtro As String) As DataTable
        Dim Consulta As String = "SELECT codigo_estado,estado,abreviado,ISNULL(id_color,0) AS id_color,ISNULL(idauditoria,0) AS idauditoria FROM m_estados where 1=1 "
        ' An empty filtro leaves "where 1=1", which matches every row, so the result equals that
        ' of the parameterless Listar_Todos.
        If filtro <> "" Then
            Consulta = Consulta & filtro
        End If
        Dim _Database As SqlDatabase = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion)
        Dim command As System.Data.Common.DbCommand = _Database.GetSqlStringCommand(Consulta)

        Try
            command.CommandTimeout = 100000000
            Return _Database.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
