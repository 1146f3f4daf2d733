' Reads and writes the per-month closed ("S") or open flag of each accounting book for a year.
' Every query and write is filtered by the company id read from the idempresa app setting.
' Listar_Todos turns the stored rows into one row per book, with a flag column and an audit-id
' column for each month. Contar_Registro and Obtener_Periodo_Cerrado look up a single book, year
' and month. Nuevo and Actualiza insert or update that row in one transaction that first records
' an audit movement through Auditoria_DAO using the same transaction.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Public Class Libro_Contable_Cierre_Anio_DAO
    ''' <summary>
    ''' Returns the books from Libro_Contable_DAO.Lista_CB(False) as a grid for the requested year.
    ''' Each book row gets c_N, idauditoria_N and anio columns filled from the stored rows. Any
    ''' month with no stored row is reported as open ("N") with audit id 0.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Anio As Integer) As DataTable
        Dim sSQL As String = "SELECT codigo_libro,mes,ISNULL(cerrado,'N') AS cerrado,ISNULL(idauditoria,0) AS idauditoria " _
            & "FROM libro_contable_cierre_anio with (nolock) " _
            & "WHERE anio=@anio " _
            & "AND idempresa=@idempresa "

        Dim Db As New SqlDatabase(General.Conexion())
        Dim Comando As DbCommand = Db.GetSqlStringCommand(sSQL)
        Db.AddInParameter(Comando, "@anio", DbType.Int32, Anio)
        Db.AddInParameter(Comando, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        Dim Registros As New DataTable
        Dim RegistrosTemp As New DataTable
        Dim Columna As New DataColumn
        Try
            ' CommandTimeout is measured in seconds, so this value leaves the query with no
            ' practical time limit. The same value is used in every method.
            Comando.CommandTimeout = 100000000
            ' Holds only the rows stored for this year and company; it is used purely as a lookup
            ' source for the pivot below.
            RegistrosTemp = Db.ExecuteDataSet(Comando).Tables(0)

            Registros = Libro_Contable_DAO.Lista_CB(False)

            ' Column suffixes are the integer values of the eMeses members, so an enum member with
            ' value 3 produces the columns c_3 and idauditoria_3. Renumbering the enum changes the
            ' column names that callers read.
            For Each Mes As Definiciones.eMeses In [Enum].GetValues(GetType(Definiciones.eMeses))
                Columna = New DataColumn
                Columna.DataType = System.Type.GetType("System.String")
                Columna.ColumnName = "c_" & CInt(Mes)
                Registros.Columns.Add(Columna)

                Columna = New DataColumn
                Columna.DataType = System.Type.GetType("System.Int32")
                Columna.ColumnName = "idauditoria_" & CInt(Mes)
                Registros.Columns.Add(Columna)
            Next


            Columna = New DataColumn
            Columna.DataType = System.Type.GetType("System.Int32")
            Columna.ColumnName = "anio"
            Registros.Columns.Add(Columna)

            ' Commits the row state inherited from Lista_CB before the new cells are filled. The
            ' second AcceptChanges at the end leaves every returned row Unchanged, so the table
            ' reports no pending edits.
            Registros.AcceptChanges()

            Dim drBuscar() As DataRow
            For Each Fila As DataRow In Registros.Rows
                For Each Mes As Definiciones.eMeses In [Enum].GetValues(GetType(Definiciones.eMeses))
                    ' Matches the stored rows on book code and the month's numeric value. If
                    ' several rows match, only the first one is used.
                    drBuscar = RegistrosTemp.Select("codigo_libro='" & Fila("codigo_libro") & "' AND mes='" & Mes & "'")
                    If drBuscar.Length > 0 Then
                        Fila("c_" & Mes) = drBuscar(0)("cerrado")
                        Fila("idauditoria_" & Mes) = drBuscar(0)("idauditoria")
                    Else
                        Fila("c_" & Mes) = "N"
                        Fila("idauditoria_" & Mes) = 0
                    End If
                Next
                Fila("anio") = Anio
            Next

            Registros.AcceptChanges()

            Return Registros
        Catch ex As Exception
            ' Callers receive a new plain Exception that carries only the message. The original
            ' exception type and inner details are not passed on.
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns how many stored rows exist for the given book, year, month and company, so 0 means
    ''' no row has been saved yet. The scalar object from ExecuteScalar is converted implicitly to
    ''' Integer.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal Codigo_Libro As String, ByVal Anio As Integer,
                                           ByVal Mes As Integer) As Integer
        Dim sSQL As String = "SELECT COUNT(codigo_libro) " _
            & "FROM libro_contable_cierre_anio with (nolock) " _
            & "WHERE anio=@anio AND mes=@mes " _
            & "AND codigo_libro=@codigo_libro " _
            & "AND idempresa=@idempresa "

        Dim Db As New SqlDatabase(General.Conexion())
        Dim Comando As DbCommand = Db.GetSqlStringCommand(sSQL)
        Db.AddInParameter(Comando, "@anio", DbType.Int32, Anio)
        Db.AddInParameter(Comando, "@mes", DbType.Int32, Mes)
        Db.AddInParameter(Comando, "@codigo_libro", DbType.String, Codigo_Libro)
        Db.AddInParameter(Comando, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        Try
            Comando.CommandTimeout = 100000000
            Return Db.ExecuteScalar(Comando)
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one flag row. When BE.IdAuditoria is 0, a new audit header is created first and its
    ''' id is written back into the caller's BE. Next, a movement is logged: code 26 "CERRAR
    ''' PERIODO" when Cerrado is "S", otherwise code 25 "ABRIR PERIODO". For example, Cerrado "N"
    ''' logs 25. The method returns True only when the insert affects exactly one row.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Libro_Contable_Cierre_Anio_BE) As Boolean
        Dim Db As New SqlDatabase(General.Conexion())

        Dim sSQL As String
        Try
            Using cn As DbConnection = Db.CreateConnection
                cn.Open()
                ' The audit header, the audit movement and the insert all share this transaction,
                ' so either all of them commit or none do.
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("LIBRO_CONTABLE_CIERRE_ANIO", tr)
                    End If


                    ' If the audit header could not be obtained (an id of 0 or less), nothing is
                    ' written and control falls through to the rollback.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, IIf(BE.Cerrado = "S", 26, 25),
                                                           IIf(BE.Cerrado = "S", "CERRAR PERIODO", "ABRIR PERIODO"), tr) Then

                            sSQL = "INSERT INTO libro_contable_cierre_anio " _
                            & "(idempresa,codigo_libro,idauditoria,anio,mes,cerrado) " _
                            & "VALUES (@idempresa,@codigo_libro,@idauditoria,@anio,@mes,@cerrado)"

                            Dim Comando As DbCommand = Db.GetSqlStringCommand(sSQL)
                            Db.AddInParameter(Comando, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                            Db.AddInParameter(Comando, "@codigo_libro", DbType.String, BE.Codigo_Libro)
                            Db.AddInParameter(Comando, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            Db.AddInParameter(Comando, "@anio", DbType.Int32, BE.Anio)
                            Db.AddInParameter(Comando, "@mes", DbType.Int32, BE.Mes)
                            Db.AddInParameter(Comando, "@cerrado", DbType.String, BE.Cerrado)
                            Comando.CommandTimeout = 100000000
                            If Db.ExecuteNonQuery(Comando, tr) = 1 Then
                                tr.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit movement fails or the affected-row count is not 1.
                    ' The audit entries made above are discarded along with everything else.
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Returns the stored flag for one book, year and month. It returns "N" when no row exists or
    ''' when the column is NULL.
    ''' </summary>
    Public Shared Function Obtener_Periodo_Cerrado(ByVal Anio As Integer, ByVal Mes As Integer,
                                                   ByVal Codigo_Libro As String) As String
        Dim sSQL As String = "SELECT cerrado FROM libro_contable_cierre_anio with (nolock) " _
            & "WHERE anio=@anio AND mes=@mes " _
            & "AND codigo_libro=@codigo_libro " _
            & "AND idempresa=@idempresa "

        Dim Db As New SqlDatabase(General.Conexion())
        Dim Comando As DbCommand = Db.GetSqlStringCommand(sSQL)
        Db.AddInParameter(Comando, "@anio", DbType.Int32, Anio)
        Db.AddInParameter(Comando, "@mes", DbType.Int32, Mes)
        Db.AddInParameter(Comando, "@codigo_libro", DbType.String, Codigo_Libro)
        Db.AddInParameter(Comando, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
        Obtener_Periodo_Cerrado = "N"
        Try
            Comando.CommandTimeout = 100000000
            Using DR_SQL As DbDataReader = Db.ExecuteReader(Comando)
                If DR_SQL.HasRows Then
                    ' If several rows match, the loop keeps the value of the last row read. Exit
                    ' Function then returns that value, skipping the default assignment below.
                    While DR_SQL.Read
                        Obtener_Periodo_Cerrado = IIf(IsDBNull(DR_SQL("cerrado")), "N", DR_SQL("cerrado"))
                    End While
                    Exit Function
                End If
            End Using
            Obtener_Periodo_Cerrado = "N"
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same audit-then-write sequence as Nuevo, but updates the existing row instead.
    ''' When BE already carries an audit id, the new movement is added to that audit record and the
    ''' same id is written back to the row.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Libro_Contable_Cierre_Anio_BE) As Boolean
        Dim Comando As DbCommand
        Dim sSQL As String = ""
        Dim Db As New SqlDatabase(General.Conexion())

        Try
            Using cn As DbConnection = Db.CreateConnection
                cn.Open()
                Dim tr As DbTransaction = cn.BeginTransaction()
                Try
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("LIBRO_CONTABLE_CIERRE_ANIO", tr)
                    End If

                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, IIf(BE.Cerrado = "S", 26, 25),
                                                           IIf(BE.Cerrado = "S", "CERRAR PERIODO", "ABRIR PERIODO"), tr) Then

                            sSQL = "UPDATE libro_contable_cierre_anio " _
                                & "SET cerrado=@cerrado,idauditoria=@idauditoria " _
                                & "WHERE anio=@anio AND mes=@mes " _
                                & "AND codigo_libro=@codigo_libro " _
                                & "AND idempresa=@idempresa "

                            Comando = Db.GetSqlStringCommand(sSQL)
                            Db.AddInParameter(Comando, "@cerrado", DbType.String, BE.Cerrado)
                            Db.AddInParameter(Comando, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            Db.AddInParameter(Comando, "@anio", DbType.Int32, BE.Anio)
                            Db.AddInParameter(Comando, "@mes", DbType.Int32, BE.Mes)
                            Db.AddInParameter(Comando, "@codigo_libro", DbType.String, BE.Codigo_Libro)
                            Db.AddInParameter(Comando, "@idempresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                            Comando.CommandTimeout = 100000000
                            ' An update that matches no row affects 0 rows, so the transaction,
                            ' including any audit header and movement created in this call, is
                            ' rolled back and the method returns False.
                            If Db.ExecuteNonQuery(Comando, tr) = 1 Then
                                tr.Commit()
                                Return True
                            End If

                        End If
                    End If
                    tr.Rollback()
                    Return False
                Catch ex As Exception
                    tr.Rollback()
                    Throw New System.Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Function

End Class
