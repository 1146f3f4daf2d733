' Reads and writes rows of the sri_t5_sustento_comprobante table through Enterprise Library's
' SqlDatabase. The insert path differs from the update path because the code is not taken from the
' caller. Nuevo creates the code itself by reading the highest existing numeric code under locks
' inside its transaction. It then inserts the row with the next number, after the audit id and
' audit movement are in place. Actualiza and Obtener find rows by that code.
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Public Class SRI_Sustento_Comprobante_DAO

    ''' <summary>
    ''' Returns every row with no filter, and ISNULL turns a missing idauditoria into 0.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable
        Dim strsql As String
        strsql = "SELECT codigo_sustento,tipo_sustento," & _
                 "ISNULL(idauditoria,0) AS idauditoria,codigo_estado " & _
                 "FROM sri_t5_sustento_comprobante"
        Dim db As New Sql.SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new row under a generated code and returns True only after commit. It ignores any
    ''' code already set on the entity and does not write the generated code back to it.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As SRI_Sustento_Comprobante_BE) As Boolean
        Dim db As New Sql.SqlDatabase(General.Conexion())
        Dim Query As String = ""
        Dim resultado As String = ""
        Try
            Using Conn As DbConnection = db.CreateConnection
                Conn.Open()
                Dim Transaccion As DbTransaction = Conn.BeginTransaction()
                Try
                    Dim cmd As DbCommand
                    ' If the audit id is 0, this method creates it and assigns it to the entity. A
                    ' later rollback in this method does not reset it.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("SRI_T5_SUSTENTO_COMPROBANTE", Transaccion)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Tipo_Sustento, Transaccion) Then
                            ' CAST to INT sorts the codes numerically, so "10" ranks above "9".
                            ' UPDLOCK and HOLDLOCK keep the range locked until commit, which stops
                            ' two concurrent inserts from both reading the same maximum.
                            Query = "SELECT TOP 1 CAST(codigo_sustento AS INT) AS codigo_sustento FROM sri_t5_sustento_comprobante WITH (UPDLOCK, HOLDLOCK) ORDER BY CAST(codigo_sustento AS INT) DESC"
                            cmd = db.GetSqlStringCommand(Query)
                            cmd.CommandTimeout = 100000000
                            Using rd As DbDataReader = db.ExecuteReader(cmd, Transaccion)
                                ' An empty table starts the numbering at "01". Otherwise, for
                                ' example, a maximum of 7 gives 8 and then "08", while 99 gives
                                ' 100 and then "100", because "00" only pads up to two digits.
                                If rd.HasRows Then
                                    Do While rd.Read
                                        Dim numero As Double = Val(rd("codigo_sustento")) + 1.0
                                        resultado = numero.ToString("00")
                                    Loop
                                Else : resultado = "01"
                                End If
                            End Using
                            ' The reader is disposed before this, so the same connection is free
                            ' to run the INSERT inside the transaction.
                            cmd.Dispose()
                            Query = "INSERT INTO sri_t5_sustento_comprobante " & _
                                      "(codigo_sustento,tipo_sustento,codigo_estado,idauditoria) " & _
                                      "VALUES (@codigo_sustento,@tipo_sustento,@codigo_estado,@idauditoria)"
                            cmd = db.GetSqlStringCommand(Query)
                            db.AddInParameter(cmd, "@codigo_sustento", DbType.String, If(resultado, ""))
                            db.AddInParameter(cmd, "@tipo_sustento", DbType.String, If(BE.Tipo_Sustento, ""))
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            cmd.CommandTimeout = 100000000
                            ' The insert commits only when it affects exactly one row. Any other
                            ' result rolls back the audit entries together with the locks.
                            If db.ExecuteNonQuery(cmd, Transaccion) = 1 Then
                                Transaccion.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Transaccion.Rollback()
                    Return False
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
    ''' Loads one entity by code and returns an entity whose code is empty when no row matches.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Sustento As String) As SRI_Sustento_Comprobante_BE
        Dim strsql As String
        strsql = "SELECT codigo_sustento,tipo_sustento,idauditoria,codigo_estado FROM sri_t5_sustento_comprobante WHERE codigo_sustento=@codigo_sustento "
        Dim db As New Sql.SqlDatabase(General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(strsql)
        db.AddInParameter(cmd, "@codigo_sustento", DbType.String, If(Codigo_Sustento, ""))
        Dim BE As New SRI_Sustento_Comprobante_BE
        Try
            cmd.CommandTimeout = 100000000
            Using Dr As DbDataReader = db.ExecuteReader(cmd)
                If Dr.HasRows Then
                    Do While Dr.Read
                        BE.Codigo_Sustento = IIf(IsDBNull(Dr("codigo_sustento")) = True, "", Dr("codigo_sustento"))
                        BE.Tipo_Sustento = IIf(IsDBNull(Dr("tipo_sustento")) = True, "", Dr("tipo_sustento"))
                        BE.IdAuditoria = IIf(IsDBNull(Dr("idauditoria")) = True, 0, Dr("idauditoria"))
                        ' When codigo_estado is DBNull it defaults to "01". The other columns
                        ' default to "" or 0.
                        BE.Codigo_Estado = IIf(IsDBNull(Dr("codigo_estado")) = True, "01", Dr("codigo_estado"))
                    Loop
                    Return (BE)
                End If
            End Using
            BE.Codigo_Sustento = ""
            Return (BE)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the type, audit id and status of the row matching the entity's code. It commits only
    ''' when exactly one row changes, so an unknown code returns False after rolling back the audit
    ''' entries.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As SRI_Sustento_Comprobante_BE) As Boolean
        Dim strsql As String
        strsql = ""
        Dim db As New Sql.SqlDatabase(General.Conexion())
        Try
            Using Conn As DbConnection = db.CreateConnection
                Conn.Open()
                Dim Transaccion As DbTransaction = Conn.BeginTransaction()
                Try
                    Dim cmd As DbCommand
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("SRI_T5_SUSTENTO_COMPROBANTE", Transaccion)
                    If BE.IdAuditoria > 0 Then
                        ' Records movement type 2 for the update and passes the type text as its
                        ' description.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Tipo_Sustento, Transaccion) Then
                            strsql = "UPDATE sri_t5_sustento_comprobante SET tipo_sustento=@tipo_sustento," & _
                                    "idauditoria=@idauditoria," & _
                                    "codigo_estado=@codigo_estado " & _
                                    "WHERE codigo_sustento=@codigo_sustento"
                            cmd = db.GetSqlStringCommand(strsql)
                            db.AddInParameter(cmd, "@tipo_sustento", DbType.String, If(BE.Tipo_Sustento, ""))
                            db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            db.AddInParameter(cmd, "@codigo_sustento", DbType.String, If(BE.Codigo_Sustento, ""))
                            cmd.CommandTimeout = 100000000
                            If db.ExecuteNonQuery(cmd, Transaccion) = 1 Then
                                Transaccion.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Transaccion.Rollback()
                    Return False
                Catch ex As Exception
                    Transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
