' Reads and writes accounting books in the libro_contable table, and the rows in
' libro_contable_automatico that map a concept to a book, on SQL Server through an Enterprise
' Library SqlDatabase built from General.Conexion. The read methods return DataTables, entities or
' label strings, and they fill NULL columns with defaults. Each write opens its own connection and
' transaction, makes sure there is an audit id through Auditoria_DAO.Nuevo, and logs a movement
' with Auditoria_DAO.Nuevo_Movimientos before it runs its statement. It commits only when exactly
' one row was affected. The Libro_Contable_Automatico_* methods seed fixed concept-to-book
' mappings, and each inserts only when Contar_Registro_Detalles finds no row for its concept.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common

''' <summary>
''' Every member is Shared and builds its own SqlDatabase per call, so the class keeps no state
''' between calls and callers need no setup order.
''' </summary>
Public Class Libro_Contable_DAO
    Public Shared Function Listar_Todos() As DataTable
        ' ISNULL turns a missing audit id into 0, the same value that makes Nuevo and Actualiza
        ' create a fresh audit header. There is no ORDER BY, so row order is whatever the server
        ' returns.
        Dim Sql As String = "SELECT codigo_libro,descripcion,abreviado,ISNULL(idauditoria,0) AS idauditoria,codigo_estado,flag_compras,flag_ventas,flag_noextorno " & _
                            "FROM libro_contable"
        Dim Db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        Try
            ' CommandTimeout is measured in seconds, so this value lets the query run for years
            ' and the call in effect waits until the server finishes.
            cmd.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message. The
            ' original exception type and stack are not passed on, so callers can test only the
            ' text.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Listar_Todos_Detalles() As DataTable
        ' The LEFT JOIN keeps mappings whose book is missing, and for those b.descripcion is NULL.
        ' With SQL Server's default NULL concatenation the libro label is then NULL. When the book
        ' exists, codigo_libro '003' with descripcion 'COMPRAS' gives '003 COMPRAS'.
        Dim Sql As String = "SELECT a.codigo_libro,a.concepto,ISNULL(a.idauditoria,0) AS idauditoria,a.codigo_estado,(a.codigo_libro + ' ' + b.descripcion) AS libro " & _
                            "FROM libro_contable_automatico a LEFT JOIN libro_contable b ON a.codigo_libro=b.codigo_libro"
        Dim Db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        Try
            cmd.CommandTimeout = 100000000
            Return Db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Contar_Registro_Detalles(ByVal Concepto As String) As Integer
        ' Counts the mappings for one concept. The seeding methods use a result of 0 to decide
        ' whether to insert. A Nothing concept is sent as '', so it counts rows whose concept is
        ' the empty string.
        Dim Sql As String = "SELECT COUNT(codigo_libro) FROM libro_contable_automatico WHERE concepto=@concepto "
        Dim Db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(cmd, "@concepto", DbType.String, If(Concepto, ""))
        Try
            cmd.CommandTimeout = 100000000
            ' COUNT always returns one row, so ExecuteScalar yields a number here and CInt does
            ' not see DBNull.
            Return CInt(Db.ExecuteScalar(cmd))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a book under the next free three-digit code. The audit header, the audit movement,
    ''' the code lookup and the INSERT all share one transaction, so they commit or roll back
    ''' together. The method returns False, with nothing saved, when any step reports failure.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Libro_Contable_BE) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Sql As String = ""
        Dim Codigo_Libro As String = ""
        ' Double because Val returns Double. The integer part is formatted into the code below.
        Dim I As Double
        Try
            Using Cn As DbConnection = Db.CreateConnection
                Cn.Open()
                Dim Tx As DbTransaction = Cn.BeginTransaction
                Dim cmd As DbCommand
                Try
                    ' An entity that arrives without an audit id gets a new header created inside
                    ' this transaction, and the id is stored on BE before the INSERT uses it.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("LIBRO_CONTABLE", Tx)
                    If BE.IdAuditoria > 0 Then
                        ' Movement type 1 is used for creations and 2 for updates (see Actualiza).
                        ' The description is the detail recorded here.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Descripcion, Tx) = True Then
                            ' Finds the highest numeric code and leaves '999' out of the maximum.
                            ' For example, with codes 001, 002, 015 and 999 it returns 15. CAST AS
                            ' INT raises an error if any other code is not numeric, and that error
                            ' ends in the Catch and a rollback.
                            Sql = "SELECT TOP 1 CAST(codigo_libro AS INT) AS codigo_libro FROM libro_contable WHERE codigo_libro<>'999' ORDER BY CAST(codigo_libro AS INT) DESC"
                            cmd = Db.GetSqlStringCommand(Sql)
                            cmd.CommandTimeout = 100000000
                            ' The reader runs on Tx so it uses the transaction's connection.
                            ' Closing it at End Using frees that connection before the INSERT runs
                            ' on it.
                            Using dr As DbDataReader = Db.ExecuteReader(cmd, Tx)
                                If dr.HasRows = True Then
                                    While dr.Read
                                        ' TOP 1 means the loop body runs at most once. Continuing
                                        ' the example, 15 + 1 gives I = 16.
                                        I = Val(dr("codigo_libro")) + 1
                                        ' The "000" format pads to three digits, so 16 becomes
                                        ' "016" and 5 becomes "005". Past 999 it gives four
                                        ' digits, such as "1000".
                                        Codigo_Libro = I.ToString("000")
                                    End While
                                Else
                                    ' This branch runs when the table is empty or holds only
                                    ' '999', so numbering starts at "001".
                                    Codigo_Libro = "001"
                                End If
                            End Using
                            cmd.Dispose()
                            Sql = "INSERT INTO libro_contable (codigo_libro,descripcion,abreviado,codigo_estado,idauditoria,aplica_relleno,flag_compras,flag_ventas,flag_omite_amarre,flag_noextorno) " & _
                                  "VALUES (@codigo_libro,@descripcion,@abreviado,@codigo_estado,@idauditoria,@aplica_relleno,@flag_compras,@flag_ventas,@flag_omite_amarre,@flag_noextorno)"
                            cmd = Db.GetSqlStringCommand(Sql)
                            Db.AddInParameter(cmd, "@codigo_libro", DbType.String, If(Codigo_Libro, ""))
                            Db.AddInParameter(cmd, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                            Db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            Db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            Db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            Db.AddInParameter(cmd, "@aplica_relleno", DbType.String, If(BE.Aplica_Relleno, ""))
                            Db.AddInParameter(cmd, "@flag_compras", DbType.String, If(BE.Flag_Compras, ""))
                            Db.AddInParameter(cmd, "@flag_ventas", DbType.String, If(BE.Flag_Ventas, ""))
                            Db.AddInParameter(cmd, "@flag_omite_amarre", DbType.String, If(BE.Flag_Omite_Amarre, ""))
                            Db.AddInParameter(cmd, "@flag_noextorno", DbType.String, If(BE.Flag_NoExtorno, ""))
                            cmd.CommandTimeout = 100000000
                            ' The commit happens only when exactly one row was inserted. Any other
                            ' count falls through to the rollback below.
                            If Db.ExecuteNonQuery(cmd, Tx) = 1 Then
                                Tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit id is not positive, the movement log returns False,
                    ' or the row count is not 1. Everything done in the transaction, including any
                    ' new audit header, is undone.
                    Tx.Rollback()
                    Return False
                Catch ex As Exception
                    ' Rolls back before rethrowing so the connection is not disposed with an open
                    ' transaction. The outer Catch then wraps the message a second time.
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one concept-to-book mapping using the caller's codigo_libro, with the same
    ''' audit-then-insert transaction as Nuevo. It does not check here whether the concept already
    ''' exists; the seeding methods call Contar_Registro_Detalles first.
    ''' </summary>
    Public Shared Function Nuevo_Detalles(ByVal BE As Libro_Contable_BE.DetalleBE) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Sql As String
        Try
            Using Cn As DbConnection = Db.CreateConnection
                Cn.Open()
                Dim Tx As DbTransaction = Cn.BeginTransaction
                Dim cmd As DbCommand
                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("LIBRO_CONTABLE_AUTOMATICO", Tx)
                    If BE.IdAuditoria > 0 Then
                        ' Here the concept, not the book code, is logged as the movement detail.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Concepto, Tx) = True Then
                            Sql = "INSERT INTO libro_contable_automatico (codigo_libro,concepto,codigo_estado,idauditoria) " & _
                                  "VALUES (@codigo_libro,@concepto,@codigo_estado,@idauditoria)"
                            cmd = Db.GetSqlStringCommand(Sql)
                            Db.AddInParameter(cmd, "@codigo_libro", DbType.String, If(BE.Codigo_Libro, ""))
                            Db.AddInParameter(cmd, "@concepto", DbType.String, If(BE.Concepto, ""))
                            Db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            Db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            cmd.CommandTimeout = 100000000
                            If Db.ExecuteNonQuery(cmd, Tx) = 1 Then
                                Tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Tx.Rollback()
                    Return False
                Catch ex As Exception
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one book by code and fills NULL columns with defaults: 'N' for flags and relleno, '01'
    ''' for estado and 0 for the audit id. If no row matches, it returns a new entity whose
    ''' Codigo_Libro is "", and callers should test that to detect "not found".
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Libro As String) As Libro_Contable_BE
        Dim Sql As String = "SELECT codigo_libro,descripcion,abreviado,aplica_relleno,flag_compras,flag_ventas,codigo_estado,idauditoria,flag_noextorno,flag_omite_amarre " & _
                            "FROM libro_contable WHERE codigo_libro=@codigo_libro "
        Dim Db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(cmd, "@codigo_libro", DbType.String, If(Codigo_Libro, ""))
        Dim Libro_Contable_BE As New Libro_Contable_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = Db.ExecuteReader(cmd)
                If dr.HasRows = True Then
                    While dr.Read
                        ' IIf evaluates both branches. That is harmless here because reading a
                        ' NULL column returns DBNull without throwing. The Object result is
                        ' converted implicitly to the property's type.
                        Libro_Contable_BE.Codigo_Libro = IIf(IsDBNull(dr("codigo_libro")) = True, "", dr("codigo_libro"))
                        Libro_Contable_BE.Descripcion = IIf(IsDBNull(dr("descripcion")) = True, "", dr("descripcion"))
                        Libro_Contable_BE.Abreviado = IIf(IsDBNull(dr("abreviado")) = True, "", dr("abreviado"))
                        Libro_Contable_BE.Aplica_Relleno = IIf(IsDBNull(dr("aplica_relleno")) = True, "N", dr("aplica_relleno"))
                        Libro_Contable_BE.Flag_Compras = IIf(IsDBNull(dr("flag_compras")) = True, "N", dr("flag_compras"))
                        Libro_Contable_BE.Flag_Ventas = IIf(IsDBNull(dr("flag_ventas")) = True, "N", dr("flag_ventas"))
                        Libro_Contable_BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")) = True, "01", dr("codigo_estado"))
                        ' A default of 0 means a later Actualiza on this entity will create an
                        ' audit header.
                        Libro_Contable_BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")) = True, 0, dr("idauditoria"))
                        Libro_Contable_BE.Flag_NoExtorno = IIf(IsDBNull(dr("flag_noextorno")) = True, "N", dr("flag_noextorno"))
                        Libro_Contable_BE.Flag_Omite_Amarre = IIf(IsDBNull(dr("flag_omite_amarre")) = True, "N", dr("flag_omite_amarre"))
                    End While
                    Return Libro_Contable_BE
                End If
            End Using
            ' An empty code is the "not found" signal. The other properties keep whatever defaults
            ' the entity starts with.
            Libro_Contable_BE.Codigo_Libro = ""
            Return Libro_Contable_BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the "code description" label for one book; for example, '004' and 'VENTAS' give '004
    ''' VENTAS'. It returns "" when the book is missing or the label is NULL, for instance when
    ''' descripcion is NULL.
    ''' </summary>
    Public Shared Function Obtener_Libro(ByVal Codigo_Libro As String) As String
        Dim Sql As String = "SELECT (codigo_libro + ' ' + descripcion) AS libro FROM libro_contable WHERE codigo_libro=@codigo_libro"
        Dim Db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(cmd, "@codigo_libro", DbType.String, If(Codigo_Libro, ""))
        Dim Libro_Contable_BE As String = ""
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = Db.ExecuteReader(cmd)
                If dr.HasRows = True Then
                    While dr.Read
                        Libro_Contable_BE = IIf(IsDBNull(dr("libro")) = True, "", dr("libro"))
                    End While
                    Return Libro_Contable_BE
                End If
            End Using
            Libro_Contable_BE = ""
            Return Libro_Contable_BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Obtener_Detalles(ByVal Concepto As String) As Libro_Contable_BE.DetalleBE
        ' WITH(NOLOCK) reads without waiting on locks, so it can return a mapping inserted or
        ' changed by a transaction that has not committed yet.
        Dim Sql As String = "SELECT concepto,codigo_libro,codigo_estado,idauditoria FROM libro_contable_automatico with(nolock) WHERE concepto=@concepto"
        Dim Db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(cmd, "@concepto", DbType.String, If(Concepto, ""))
        Dim BE As New Libro_Contable_BE.DetalleBE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = Db.ExecuteReader(cmd)
                If dr.HasRows = True Then
                    While dr.Read
                        BE.Concepto = IIf(IsDBNull(dr("concepto")) = True, "", dr("concepto"))
                        BE.Codigo_Libro = IIf(IsDBNull(dr("codigo_libro")) = True, "", dr("codigo_libro"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")) = True, "01", dr("codigo_estado"))
                        ' When several rows share the concept, the loop keeps the values of the
                        ' last row read.
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")) = True, 0, dr("idauditoria"))
                    End While
                    Return BE
                End If
            End Using
            ' An empty Concepto tells the caller that no mapping exists for the requested concept.
            BE.Concepto = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates every editable column of a book, found by codigo_libro, and logs movement type 2.
    ''' The code itself is never changed. An unknown code updates 0 rows, which rolls back the audit
    ''' work and returns False.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Libro_Contable_BE) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Sql As String = ""
        Try
            Using Cn As DbConnection = Db.CreateConnection
                Cn.Open()
                Dim Tx As DbTransaction = Cn.BeginTransaction
                Dim cmd As DbCommand
                Try
                    ' Entities loaded with an audit id of 0 get a header here, and the UPDATE
                    ' below stores that new id on the row.
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("LIBRO_CONTABLE", Tx)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Descripcion, Tx) = True Then
                            Sql = "UPDATE libro_contable SET descripcion=@descripcion,abreviado=@abreviado,aplica_relleno=@aplica_relleno," & _
                                  "flag_compras=@flag_compras,flag_ventas=@flag_ventas,idauditoria=@idauditoria,codigo_estado=@codigo_estado," & _
                                  "flag_omite_amarre=@flag_omite_amarre,flag_noextorno=@flag_noextorno WHERE codigo_libro=@codigo_libro"
                            cmd = Db.GetSqlStringCommand(Sql)
                            Db.AddInParameter(cmd, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                            Db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            Db.AddInParameter(cmd, "@aplica_relleno", DbType.String, If(BE.Aplica_Relleno, ""))
                            Db.AddInParameter(cmd, "@flag_compras", DbType.String, If(BE.Flag_Compras, ""))
                            Db.AddInParameter(cmd, "@flag_ventas", DbType.String, If(BE.Flag_Ventas, ""))
                            Db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            Db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                            Db.AddInParameter(cmd, "@flag_omite_amarre", DbType.String, If(BE.Flag_Omite_Amarre, ""))
                            Db.AddInParameter(cmd, "@flag_noextorno", DbType.String, If(BE.Flag_NoExtorno, ""))
                            Db.AddInParameter(cmd, "@codigo_libro", DbType.String, If(BE.Codigo_Libro, ""))
                            cmd.CommandTimeout = 100000000
                            ' A count other than 1 means the code did not match exactly one row,
                            ' and the whole transaction is undone.
                            If Db.ExecuteNonQuery(cmd, Tx) = 1 Then
                                Tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    Tx.Rollback()
                    Return False
                Catch ex As Exception
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces a concept's mapping by deleting the row for that concept and inserting it again in
    ''' the same transaction. Here the book code, not the concept, is the movement detail.
    ''' </summary>
    Public Shared Function Actualiza_Detalles(ByVal BE As Libro_Contable_BE.DetalleBE) As Boolean
        Dim Db As New SqlDatabase(General.Conexion)
        Dim Sql As String = ""
        Try
            Using Cn As DbConnection = Db.CreateConnection
                Cn.Open()
                Dim Tx As DbTransaction = Cn.BeginTransaction
                Dim cmd As DbCommand
                Try
                    If BE.IdAuditoria = 0 Then BE.IdAuditoria = Auditoria_DAO.Nuevo("LIBRO_CONTABLE_AUTOMATICO", Tx)
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Codigo_Libro, Tx) = True Then
                            Sql = "DELETE FROM libro_contable_automatico WHERE concepto=@concepto"
                            cmd = Db.GetSqlStringCommand(Sql)
                            Db.AddInParameter(cmd, "@concepto", DbType.String, If(BE.Concepto, ""))
                            cmd.CommandTimeout = 100000000
                            ' The method goes on only if exactly one row was deleted. A missing
                            ' concept (0 rows) or a duplicated one (more than 1) leads to a
                            ' rollback and False, leaving the table unchanged.
                            If Db.ExecuteNonQuery(cmd, Tx) = 1 Then
                                Sql = ""
                                cmd.Dispose()
                                Sql = "INSERT INTO libro_contable_automatico (codigo_libro,concepto,codigo_estado,idauditoria) " & _
                                      "VALUES (@codigo_libro,@concepto,@codigo_estado,@idauditoria)"
                                cmd = Db.GetSqlStringCommand(Sql)
                                Db.AddInParameter(cmd, "@codigo_libro", DbType.String, If(BE.Codigo_Libro, ""))
                                Db.AddInParameter(cmd, "@concepto", DbType.String, If(BE.Concepto, ""))
                                Db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                                ' The re-inserted row carries BE.IdAuditoria, which may be the
                                ' header just created above instead of the one the deleted row
                                ' had.
                                Db.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                                cmd.CommandTimeout = 100000000
                                If Db.ExecuteNonQuery(cmd, Tx) = 1 Then
                                    Tx.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    End If
                    Tx.Rollback()
                    Return False
                Catch ex As Exception
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds a combo source of active books, meaning estado '01' or NULL, with a "code
    ''' description" label and flag_noextorno defaulting to 'N'. The return type is Object, so
    ''' callers must cast it to DataTable.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Flag_Todos As Boolean) As Object
        ' ORDER BY descripcion refers to the concatenated alias, so rows sort by the label text,
        ' which starts with the code. For example, '002 ...' comes before '010 ...'.
        Dim Sql As String = "SELECT codigo_libro,(codigo_libro + ' ' + descripcion) AS descripcion,ISNULL(flag_noextorno,'N') AS flag_noextorno " & _
                            "FROM libro_contable WHERE ISNULL(codigo_estado,'01')='01' ORDER BY descripcion"
        Dim Db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        Dim Dts As New DataTable
        Try
            cmd.CommandTimeout = 100000000
            Dts = Db.ExecuteDataSet(cmd).Tables(0)
            If Flag_Todos = True Then
                Dim Dtr As DataRow = Dts.NewRow
                Dtr("codigo_libro") = ""
                Dtr("descripcion") = "TODOS LOS LIBROS"
                Dts.Rows.Add(Dtr)
                ' AcceptChanges marks the added row as unchanged, so the table does not report it
                ' as a pending insert.
                Dts.AcceptChanges()
            End If
            Return Dts
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Makes sure concept "CAJA Y BANCOS - EGRESOS" maps to book 002. It returns True when a
    ''' mapping already exists; otherwise it returns the result of Nuevo_Detalles. An IdAuditoria of
    ''' 0 makes the insert create a new audit header.
    ''' </summary>
    Public Shared Function Libro_Contable_Automatico_002() As Boolean
        Try
            Dim BE As New Libro_Contable_BE.DetalleBE
            BE.Codigo_Libro = "002"
            BE.Concepto = "CAJA Y BANCOS - EGRESOS"
            BE.Codigo_Estado = "01"
            BE.IdAuditoria = 0
            ' The check matches on concept only. If the concept already exists under another book,
            ' nothing changes and the method still returns True.
            If Libro_Contable_DAO.Contar_Registro_Detalles(BE.Concepto) = 0 Then
                Return Libro_Contable_DAO.Nuevo_Detalles(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Seeds "REGISTRO DE COMPRAS" to book 003. Running it again is harmless because the count
    ''' check skips the insert.
    ''' </summary>
    Public Shared Function Libro_Contable_Automatico_003() As Boolean
        Try
            Dim BE As New Libro_Contable_BE.DetalleBE
            BE.Codigo_Libro = "003"
            BE.Concepto = "REGISTRO DE COMPRAS"
            BE.Codigo_Estado = "01"
            BE.IdAuditoria = 0
            If Libro_Contable_DAO.Contar_Registro_Detalles(BE.Concepto) = 0 Then
                Return Libro_Contable_DAO.Nuevo_Detalles(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Seeds "REGISTRO DE VENTAS" to book 004, following the same count-then-insert steps as the
    ''' methods above.
    ''' </summary>
    Public Shared Function Libro_Contable_Automatico_004() As Boolean
        Try
            Dim BE As New Libro_Contable_BE.DetalleBE
            BE.Codigo_Libro = "004"
            BE.Concepto = "REGISTRO DE VENTAS"
            BE.Codigo_Estado = "01"
            BE.IdAuditoria = 0
            If Libro_Contable_DAO.Contar_Registro_Detalles(BE.Concepto) = 0 Then
                Return Libro_Contable_DAO.Nuevo_Detalles(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Seeds "LETRAS POR COBRAR" to book 005. The count check and the insert run in separate calls
    ''' and separate transactions.
    ''' </summary>
    Public Shared Function Libro_Contable_Automatico_005() As Boolean
        Try
            Dim BE As New Libro_Contable_BE.DetalleBE
            BE.Codigo_Libro = "005"
            BE.Concepto = "LETRAS POR COBRAR"
            BE.Codigo_Estado = "01"
            BE.IdAuditoria = 0
            If Libro_Contable_DAO.Contar_Registro_Detalles(BE.Concepto) = 0 Then
                Return Libro_Contable_DAO.Nuevo_Detalles(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Seeds "LETRAS POR PAGAR" to book 006. The book row does not have to exist, since
    ''' Nuevo_Detalles inserts the code as given.
    ''' </summary>
    Public Shared Function Libro_Contable_Automatico_006() As Boolean
        Try
            Dim BE As New Libro_Contable_BE.DetalleBE
            BE.Codigo_Libro = "006"
            BE.Concepto = "LETRAS POR PAGAR"
            BE.Codigo_Estado = "01"
            BE.IdAuditoria = 0
            If Libro_Contable_DAO.Contar_Registro_Detalles(BE.Concepto) = 0 Then
                Return Libro_Contable_DAO.Nuevo_Detalles(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Seeds "CAJA Y BANCOS - INGRESOS" to book 007. An exception from the count or the insert
    ''' reaches the caller as a plain Exception with the message.
    ''' </summary>
    Public Shared Function Libro_Contable_Automatico_007() As Boolean
        Try
            Dim BE As New Libro_Contable_BE.DetalleBE
            BE.Codigo_Libro = "007"
            BE.Concepto = "CAJA Y BANCOS - INGRESOS"
            BE.Codigo_Estado = "01"
            BE.IdAuditoria = 0
            If Libro_Contable_DAO.Contar_Registro_Detalles(BE.Concepto) = 0 Then
                Return Libro_Contable_DAO.Nuevo_Detalles(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Seeds "COMPENSACIONES" to book 009. The new mapping gets estado '01', so it counts as
    ''' active.
    ''' </summary>
    Public Shared Function Libro_Contable_Automatico_009() As Boolean
        Try
            Dim BE As New Libro_Contable_BE.DetalleBE
            BE.Codigo_Libro = "009"
            BE.Concepto = "COMPENSACIONES"
            BE.Codigo_Estado = "01"
            BE.IdAuditoria = 0
            If Libro_Contable_DAO.Contar_Registro_Detalles(BE.Concepto) = 0 Then
                Return Libro_Contable_DAO.Nuevo_Detalles(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Seeds "REGISTRO DE HONORARIOS" to book 012. The result is False only when Nuevo_Detalles
    ''' rolls back without an exception.
    ''' </summary>
    Public Shared Function Libro_Contable_Automatico_012() As Boolean
        Try
            Dim BE As New Libro_Contable_BE.DetalleBE
            BE.Codigo_Libro = "012"
            BE.Concepto = "REGISTRO DE HONORARIOS"
            BE.Codigo_Estado = "01"
            BE.IdAuditoria = 0
            If Libro_Contable_DAO.Contar_Registro_Detalles(BE.Concepto) = 0 Then
                Return Libro_Contable_DAO.Nuevo_Detalles(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Seeds "CAJA Y BANCOS - TRANSFERENCIAS" to book 020. Like the other seeders, it ignores an
    ''' existing mapping of the concept to a different book.
    ''' </summary>
    Public Shared Function Libro_Contable_Automatico_020() As Boolean
        Try
            Dim BE As New Libro_Contable_BE.DetalleBE
            BE.Codigo_Libro = "020"
            BE.Concepto = "CAJA Y BANCOS - TRANSFERENCIAS"
            BE.Codigo_Estado = "01"
            BE.IdAuditoria = 0
            If Libro_Contable_DAO.Contar_Registro_Detalles(BE.Concepto) = 0 Then
                Return Libro_Contable_DAO.Nuevo_Detalles(BE)
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
