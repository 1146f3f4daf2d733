' Reads and writes driver rows in FLOTA_VEHICULAR.CONDUCTORES through Enterprise Library's
' SqlDatabase, building a new database object from General.Conexion in each method. The write
' methods open a connection and start a transaction. They then create an audit record with
' Auditoria_DAO.Nuevo, log a movement with Auditoria_DAO.Nuevo_Movimientos, and run their own
' statement on that same transaction, so the audit rows and the data change commit or roll back
' together. The read methods run without a transaction and return either a DataTable or a
' Conductores_BE whose null columns become 0 or empty strings. Every method rethrows errors as a
' plain Exception that carries only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.Common
''' <summary>
''' Holds no fields, so nothing is shared between calls and each method stands on its own
''' connection.
''' </summary>
Public Class Conductores_DAO
    ''' <summary>
    ''' Inserts BE as a new driver under a generated id and returns True only when both audit steps
    ''' succeed and exactly one row is inserted. BE.Idauditoria is overwritten with the new audit
    ''' id, but BE.Idconductor is not updated with the generated id. If either audit step does not
    ''' succeed, the function returns False without committing.
    ''' </summary>
    Public Function nuevo(ByVal BE As Conductores_BE) As Boolean
        Dim sql As String = ""
        Dim conexion As New SqlDatabase(General.Conexion)
        Dim Id As Integer
        Try
            Using cn As DbConnection = conexion.CreateConnection()
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    ' Zeroing first makes the following If always call Auditoria_DAO.Nuevo, so
                    ' each insert gets its own audit record whatever the caller passed in.
                    BE.Idauditoria = 0
                    BE.Idauditoria = If(BE.Idauditoria = 0, Auditoria_DAO.Nuevo("FLOTA_VEHICULAR.CONDUCTORES", tr), BE.Idauditoria)
                    ' A non-positive id from Auditoria_DAO.Nuevo skips the insert, and nuevo keeps
                    ' its default value of False.
                    If BE.Idauditoria > 0 Then
                        Dim i As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 1, "", tr)

                        If i = True Then
                            ' UPDLOCK with HOLDLOCK keeps the read range locked until the
                            ' transaction ends, so a concurrent nuevo reading the same maximum
                            ' waits instead of taking the same id. ISNULL covers an empty table,
                            ' where no rows gives 0+1 = 1; a highest IDCONDUCTOR of 7 gives 8.
                            sql = "SELECT ISNULL(MAX(IDCONDUCTOR),0)+1 FROM FLOTA_VEHICULAR.CONDUCTORES WITH (UPDLOCK, HOLDLOCK) "
                            Dim cmd As DbCommand = conexion.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            Id = conexion.ExecuteScalar(cmd, tr)
                            cmd.Dispose()
                            'INSERT
                            sql = "INSERT INTO FLOTA_VEHICULAR.CONDUCTORES(IDCONDUCTOR,NOMBRES,APELLIDO_PATERNO,APELLIDO_MATERNO,NUMERO_LICENCIA,NUMERO_IDENTIDAD,CODIGO_ESTADO,IDAUDITORIA) VALUES(@1,@2,@3,@4,@5,@6,@7,@8)"
                            'PASO PARÁMETROS
                            cmd = conexion.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
                            cmd.Parameters("@1").Value = Id
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            ' Empty strings are sent as SQL NULL. Because VB's = treats Nothing
                            ' like "", a property set to Nothing also becomes NULL, and the same
                            ' rule applies to @3 through @7.
                            cmd.Parameters("@2").Value = IIf(BE.Nombres = "", DBNull.Value, BE.Nombres)
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                            cmd.Parameters("@3").Value = IIf(BE.Apellido_paterno = "", DBNull.Value, BE.Apellido_paterno)
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@4", SqlDbType.VarChar))
                            cmd.Parameters("@4").Value = IIf(BE.Apellido_materno = "", DBNull.Value, BE.Apellido_materno)
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@5", SqlDbType.VarChar))
                            cmd.Parameters("@5").Value = IIf(BE.Numero_licencia = "", DBNull.Value, BE.Numero_licencia)
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@6", SqlDbType.VarChar))
                            cmd.Parameters("@6").Value = IIf(BE.Numero_identidad = "", DBNull.Value, BE.Numero_identidad)
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@7", SqlDbType.VarChar))
                            cmd.Parameters("@7").Value = IIf(BE.Codigo_estado = "", DBNull.Value, BE.Codigo_estado)
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@8", SqlDbType.Int))
                            ' An audit id of 0 would be stored as NULL, although this point is
                            ' only reached with a positive id.
                            cmd.Parameters("@8").Value = IIf(BE.Idauditoria = 0, DBNull.Value, BE.Idauditoria)
                            ' Success means exactly one affected row. Any other count rolls back,
                            ' which also discards the audit record and movement created above.
                            i = conexion.ExecuteNonQuery(cmd, tr) = 1
                            If i = True Then
                                tr.Commit()
                                nuevo = True
                            Else
                                nuevo = False
                                tr.Rollback()
                            End If
                        End If
                    End If
                Catch ex As Exception
                    nuevo = False
                    ' Rolling back undoes the audit rows as well. The new Exception keeps the
                    ' message but not the original exception type or stack trace.
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every editable column of the row whose IDCONDUCTOR equals BE.Idconductor and
    ''' links that row to a fresh audit record with movement type 2, where nuevo uses 1. It rolls
    ''' back and returns False when an audit step does not succeed or when the count of affected
    ''' rows is not exactly one, for example when Idconductor matches no row.
    ''' </summary>
    Public Function actualizar(ByVal BE As Conductores_BE) As Boolean
        Dim sql As String = ""
        Dim conexion As New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = conexion.CreateConnection()
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    BE.Idauditoria = 0
                    BE.Idauditoria = If(BE.Idauditoria = 0, Auditoria_DAO.Nuevo("FLOTA_VEHICULAR.CONDUCTORES", tr), BE.Idauditoria)
                    If BE.Idauditoria > 0 Then
                        Dim i As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.Idauditoria, 2, "", tr)
                        If i = True Then
                            'UPDATE
                            sql = "UPDATE  FLOTA_VEHICULAR.CONDUCTORES SET NOMBRES=@2,APELLIDO_PATERNO=@3,APELLIDO_MATERNO=@4,NUMERO_LICENCIA=@5,NUMERO_IDENTIDAD=@6,CODIGO_ESTADO=@7,IDAUDITORIA=@8 WHERE IDCONDUCTOR=@1"
                            'PASO PARÁMETROS
                            Dim cmd As DbCommand = conexion.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
                            ' @1 only selects the row to change, and IDCONDUCTOR itself is never
                            ' in the SET list.
                            cmd.Parameters("@1").Value = BE.Idconductor
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@2", SqlDbType.VarChar))
                            cmd.Parameters("@2").Value = IIf(BE.Nombres = "", DBNull.Value, BE.Nombres)
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@3", SqlDbType.VarChar))
                            cmd.Parameters("@3").Value = IIf(BE.Apellido_paterno = "", DBNull.Value, BE.Apellido_paterno)
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@4", SqlDbType.VarChar))
                            cmd.Parameters("@4").Value = IIf(BE.Apellido_materno = "", DBNull.Value, BE.Apellido_materno)
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@5", SqlDbType.VarChar))
                            cmd.Parameters("@5").Value = IIf(BE.Numero_licencia = "", DBNull.Value, BE.Numero_licencia)
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@6", SqlDbType.VarChar))
                            cmd.Parameters("@6").Value = IIf(BE.Numero_identidad = "", DBNull.Value, BE.Numero_identidad)
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@7", SqlDbType.VarChar))
                            cmd.Parameters("@7").Value = IIf(BE.Codigo_estado = "", DBNull.Value, BE.Codigo_estado)
                            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@8", SqlDbType.Int))
                            cmd.Parameters("@8").Value = IIf(BE.Idauditoria = 0, DBNull.Value, BE.Idauditoria)
                            'EJECUTO SQL
                            i = conexion.ExecuteNonQuery(cmd, tr) = 1
                            If i = True Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Every unsuccessful check above falls through to here, and the rollback
                    ' removes the audit record and movement so nothing is left behind by an update
                    ' that did not happen.
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns every driver row, unfiltered and unordered, as the first table of the DataSet. Null
    ''' columns stay DBNull here, unlike in traerConductorPoriD.
    ''' </summary>
    Public Function traerConductores() As DataTable
        Dim sql As String = "SELECT IDCONDUCTOR,NOMBRES,APELLIDO_PATERNO,APELLIDO_MATERNO,NUMERO_LICENCIA,NUMERO_IDENTIDAD,CODIGO_ESTADO,IDAUDITORIA FROM FLOTA_VEHICULAR.CONDUCTORES"
        Dim conexion As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = conexion.GetSqlStringCommand(sql)
        Try
            cmd.CommandTimeout = 100000000
            Return conexion.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Always returns a Conductores_BE and never Nothing: when no row matches, the object keeps its
    ''' defaults, so callers must check Idconductor to tell a miss from a hit. Null columns become 0
    ''' for ids and "" for text, the reverse of the empty-string-to-NULL rule used when writing.
    ''' </summary>
    Public Function traerConductorPoriD(ByVal id As Integer) As Conductores_BE
        Dim sql As String = "SELECT IDCONDUCTOR,NOMBRES,APELLIDO_PATERNO,APELLIDO_MATERNO,NUMERO_LICENCIA,NUMERO_IDENTIDAD,CODIGO_ESTADO,IDAUDITORIA FROM FLOTA_VEHICULAR.CONDUCTORES WHERE IDCONDUCTOR=@1"
        Dim conexion As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = conexion.GetSqlStringCommand(sql)
        Dim Conductores_BE As New Conductores_BE
        Try
            cmd.CommandTimeout = 100000000
            cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = id
            Using rd As DbDataReader = conexion.ExecuteReader(cmd)
                If rd.HasRows Then
                    ' Each row read overwrites the same object, so if several rows matched, the
                    ' last one read would remain.
                    While rd.Read()
                        Conductores_BE.Idconductor = IIf(IsDBNull(rd("IDCONDUCTOR")), 0, rd("IDCONDUCTOR"))
                        Conductores_BE.Nombres = IIf(IsDBNull(rd("NOMBRES")), "", rd("NOMBRES"))
                        Conductores_BE.Apellido_paterno = IIf(IsDBNull(rd("APELLIDO_PATERNO")), "", rd("APELLIDO_PATERNO"))
                        Conductores_BE.Apellido_materno = IIf(IsDBNull(rd("APELLIDO_MATERNO")), "", rd("APELLIDO_MATERNO"))
                        Conductores_BE.Numero_licencia = IIf(IsDBNull(rd("NUMERO_LICENCIA")), "", rd("NUMERO_LICENCIA"))
                        Conductores_BE.Numero_identidad = IIf(IsDBNull(rd("NUMERO_IDENTIDAD")), "", rd("NUMERO_IDENTIDAD"))
                        Conductores_BE.Codigo_estado = IIf(IsDBNull(rd("CODIGO_ESTADO")), "", rd("CODIGO_ESTADO"))
                        Conductores_BE.Idauditoria = IIf(IsDBNull(rd("IDAUDITORIA")), 0, rd("IDAUDITORIA"))
                    End While
                    Return Conductores_BE
                End If
            End Using
            Return Conductores_BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Logs a movement of type 5 under the given audit id and runs its statement in the same
    ''' transaction, creating an audit record first when 0 is passed. It returns True only when that
    ''' statement affects exactly one row.
    ''' </summary>
    Public Function anular(ByVal id As Integer, ByVal idauditoria As Integer) As Boolean
        Dim sql As String = ""
        Dim conexion As New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = conexion.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    ' Unlike nuevo and actualizar, this method reuses a nonzero idauditoria
                    ' supplied by the caller instead of always creating a new audit record.
                    idauditoria = If(idauditoria = 0, Auditoria_DAO.Nuevo(" ", tr), idauditoria)
                    If idauditoria > 0 Then
                        Dim i As Boolean = Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, " ", tr)
                        If i = True Then
                            sql = " "
                            Dim cmd As DbCommand = conexion.GetSqlStringCommand(sql)
                            cmd.CommandTimeout = 100000000
                            i = conexion.ExecuteNonQuery(cmd, tr) = 1
                            If i = True Then
                                tr.Commit()
                                Return True
                            End If
                        End If

                    End If
                    ' Rolls back the audit record and movement whenever a step above does not
                    ' succeed, so a False result leaves no audit trace.
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
