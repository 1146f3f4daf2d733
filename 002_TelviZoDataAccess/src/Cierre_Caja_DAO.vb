' Reads and writes cash-register closings in cabecera_cierre_caja and their detail lines, always
' scoped to the central company code from the application settings. Nuevo allocates the next
' closing number inside a transaction. Before inserting, it asks Obtener_SedeCentral whether the
' same emission point already has a closing on that date, and reuses that number if so.
' NuevoDetalle then replaces a closing's movement lines and currency-exchange lines wholesale,
' inside one transaction. The two Existe_ functions report a closing's accounting and approval
' flags, and Texto turns values into the strings most detail parameters are sent as.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports SPM

''' <summary>
''' All members are shared and each builds its own SqlDatabase from the connection string in Con, so
''' no state is kept between calls.
''' </summary>
Public Class Cierre_Caja_DAO
    ''' <summary>
    ''' Returns the closing code to use: a freshly inserted one, the code of an existing closing for
    ''' the same emission point and date, or 0 on any failure.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Cierre_Caja_BE, ByVal Con As String) As Integer

        ' Picks the highest existing closing code for the company. The new code is that value plus
        ' one, for example 41 becomes 42, or 1 when the company has no closings yet.
        ' The read holds its locks until the insert below commits, so two sales points cannot take
        ' the same code.
        Dim SQL As String = "select top 1 codigo_cierre_caja from cabecera_cierre_caja with (updlock, holdlock) where codigo_empresa=@codigo_empresa order by codigo_cierre_caja desc"

        Dim cmdSQL As DbCommand
        Dim db As New SqlDatabase(Con)
        Dim i As Integer
        cmdSQL = db.GetSqlStringCommand(SQL)
        ' Every query in this class filters on this setting, so closings of other company codes
        ' are never seen or numbered here.
        db.AddInParameter(cmdSQL, "@codigo_empresa", DbType.AnsiString, ConfigurationManager.AppSettings("codigo_empresa_central"))

        Try
            Using cn As DbConnection = db.CreateConnection
            cn.Open()
            Dim cc As DbTransaction = cn.BeginTransaction

            Dim drDatos As DbDataReader = db.ExecuteReader(cmdSQL, cc)
            If drDatos.HasRows Then
                ' The query returns at most one row because of top 1, so this loop assigns i once,
                ' from the highest code.
                Do While drDatos.Read
                    i = drDatos("codigo_cierre_caja") + 1
                Loop
            Else
                i = 1
            End If
            ' The reader has to be closed before the insert runs on the same connection, which
            ' cannot carry two active commands at once.
            drDatos.Close()
            cmdSQL.Dispose()

            SQL = ""

            SQL = SQL & "INSERT INTO cabecera_cierre_caja (CODIGO_EMPRESA,CODIGO_CIERRE_CAJA,FECHA,CODIGO_PUNTO_EMISION,CODIGO_ESTADO,FLAG_APROBADO,FLAG_CONTABILIZADO) " & _
                                                    "VALUES (@codigo_empresa,@codigo_cierre_caja,@fecha,@codigo_punto_emision,'01','N','N') "
            ' The date and emission point are taken out first because the next line replaces BE
            ' with the lookup result, which only carries the closing code and accounting flag.
            Dim Fecha As String = MiFecha(BE.Fecha.Date)
            Dim Punto_Emision As String = CStr(BE.Codigo_Punto_Emision)

            ' This lookup opens its own connection, so it runs outside the transaction held here.
            BE = Obtener_SedeCentral(BE.Codigo_Punto_Emision, BE.Fecha, Con)

            ' For example, if emission point 3 already has closing 17 on that date, 17 is returned
            ' and nothing is inserted. The uncommitted transaction is dropped when the connection
            ' is disposed, which also releases the read locks.
            If BE.Codigo_Cierre_Caja > 0 Then
                Nuevo = BE.Codigo_Cierre_Caja
                Exit Try
            End If

            cmdSQL = db.GetSqlStringCommand(SQL)
            db.AddInParameter(cmdSQL, "@codigo_empresa", DbType.AnsiString, ConfigurationManager.AppSettings("codigo_empresa_central"))
            db.AddInParameter(cmdSQL, "@codigo_cierre_caja", DbType.AnsiString, CStr(i))
            db.AddInParameter(cmdSQL, "@fecha", DbType.AnsiString, Fecha)
            db.AddInParameter(cmdSQL, "@codigo_punto_emision", DbType.AnsiString, Punto_Emision)
            ' The transaction is committed only when exactly one row was inserted. Otherwise 0 is
            ' returned and the transaction is discarded with the connection.
            If db.ExecuteNonQuery(cmdSQL, cc) = 1 Then
                Nuevo = i
                cc.Commit()
            Else
                Nuevo = 0
            End If
            End Using
        Catch e As Exception
            ' Errors rethrown by Obtener_SedeCentral also land here, so a caller sees 0 for every
            ' kind of failure and cannot tell them apart.
            Nuevo = 0
        End Try
    End Function
    ''' <summary>
    ''' Looks up the closing for one emission point and date. It returns a new entity with
    ''' Codigo_Cierre_Caja 0 and Flag_Contabilizado "N" when there is none, which is the signal
    ''' Nuevo uses to decide whether to insert.
    ''' </summary>
    Public Shared Function Obtener_SedeCentral(ByVal Codigo_Punto_Emision As Integer, ByVal Fecha As Date, ByVal Con As String) As Cierre_Caja_BE
        Dim DB As New SqlDatabase(Con)
        Dim SQL As String = "select codigo_cierre_caja,flag_contabilizado from cabecera_cierre_caja " & _
                            "where codigo_empresa=@codigo_empresa and codigo_punto_emision=@codigo_punto_emision and fecha=@fecha"

        Dim cmdSQL As DbCommand = DB.GetSqlStringCommand(SQL)
        DB.AddInParameter(cmdSQL, "@codigo_empresa", DbType.AnsiString, ConfigurationManager.AppSettings("codigo_empresa_central"))
        DB.AddInParameter(cmdSQL, "@codigo_punto_emision", DbType.AnsiString, CStr(Codigo_Punto_Emision))
        DB.AddInParameter(cmdSQL, "@fecha", DbType.AnsiString, MiFecha(Fecha.Date))

        Dim BE As New Cierre_Caja_BE

        Try
            Dim drDatos As DbDataReader = DB.ExecuteReader(cmdSQL)
            If drDatos.HasRows Then
                While drDatos.Read
                    ' NULL columns fall back to 0 and "N". If several rows match, the last one
                    ' read wins.
                    BE.Codigo_Cierre_Caja = IIf(IsDBNull(drDatos("codigo_cierre_caja")), 0, drDatos("codigo_cierre_caja"))
                    BE.Flag_Contabilizado = IIf(IsDBNull(drDatos("flag_contabilizado")), "N", drDatos("flag_contabilizado"))
                End While
            Else
                BE.Codigo_Cierre_Caja = 0
                BE.Flag_Contabilizado = "N"
            End If
            drDatos.Close()
            Return BE
        Catch ex As Exception
            ' Only the message is kept in the new exception; the original exception type and stack
            ' trace are lost.
            Throw New System.Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored accounting flag, with "N" when the column is NULL. When no closing
    ''' matches, ExecuteScalar yields Nothing, so the result is Nothing rather than "N". A query
    ''' error gives "".
    ''' </summary>
    Public Shared Function Existe_FlagCont(ByVal Codigo_Cierre_Caja As Integer, ByVal Con As String) As String
        Dim SQL As String = "select isnull(flag_contabilizado,'N') as flag_contabilizado from cabecera_cierre_caja where codigo_empresa=@codigo_empresa and codigo_cierre_caja=@codigo_cierre_caja"
        Dim db As New SqlDatabase(Con)
        Dim cmdSQL As DbCommand = db.GetSqlStringCommand(SQL)
        db.AddInParameter(cmdSQL, "@codigo_empresa", DbType.AnsiString, ConfigurationManager.AppSettings("codigo_empresa_central"))
        db.AddInParameter(cmdSQL, "@codigo_cierre_caja", DbType.AnsiString, CStr(Codigo_Cierre_Caja))
        Dim Rpta As String

        Try
            Rpta = db.ExecuteScalar(cmdSQL)
        Catch ex As Exception
            Rpta = ""
        End Try
        Return Rpta
    End Function
    ''' <summary>
    ''' Same contract as Existe_FlagCont but for the approval flag: "N" for NULL, Nothing when the
    ''' closing does not exist, "" on error.
    ''' </summary>
    Public Shared Function Existe_FlagAprobado(ByVal Codigo_Cierre_Caja As Integer, ByVal Con As String) As String
        Dim SQL As String = "select isnull(flag_aprobado,'N') as flag_aprobado from cabecera_cierre_caja where codigo_empresa=@codigo_empresa and codigo_cierre_caja=@codigo_cierre_caja"
        Dim db As New SqlDatabase(Con)
        Dim cmdSQL As DbCommand = db.GetSqlStringCommand(SQL)
        db.AddInParameter(cmdSQL, "@codigo_empresa", DbType.AnsiString, ConfigurationManager.AppSettings("codigo_empresa_central"))
        db.AddInParameter(cmdSQL, "@codigo_cierre_caja", DbType.AnsiString, CStr(Codigo_Cierre_Caja))
        Dim Rpta As String

        Try
            Rpta = db.ExecuteScalar(cmdSQL)
        Catch ex As Exception
            Rpta = ""
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Rewrites all detail lines of an existing closing and returns True only if every delete and
    ''' insert succeeded and the transaction committed.
    ''' </summary>
    Public Shared Function NuevoDetalle(ByVal BE As Cierre_Caja_BE, ByVal Con As String) As Boolean
        Dim db As New SqlDatabase(Con)
        Dim cmdSQL, cmdSQL2 As DbCommand
        Dim cont As Integer = 0
        Dim cont_cambio_moneda As Integer = 0

        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim cc As DbTransaction = cn.BeginTransaction
                With db
                    Try
                        Dim SQL As String

                        ' Old lines of both kinds are deleted first, so saving a closing again
                        ' replaces its details instead of duplicating secuencia values.
                        SQL = "DELETE FROM detalle_cierre_caja where codigo_empresa=@codigo_empresa and codigo_cierre_caja=@codigo_cierre_caja"
                        cmdSQL = db.GetSqlStringCommand(SQL)
                        db.AddInParameter(cmdSQL, "@codigo_empresa", DbType.AnsiString, ConfigurationManager.AppSettings("codigo_empresa_central"))
                        db.AddInParameter(cmdSQL, "@codigo_cierre_caja", DbType.AnsiString, CStr(BE.Codigo_Cierre_Caja))
                        db.ExecuteNonQuery(cmdSQL, cc)
                        cmdSQL.Dispose()

                        SQL = ""
                        Dim SQL2 As String = "DELETE FROM detalle_cierre_caja_cambio_moneda where codigo_empresa=@codigo_empresa and codigo_cierre_caja=@codigo_cierre_caja"

                        cmdSQL2 = db.GetSqlStringCommand(SQL2)
                        db.AddInParameter(cmdSQL2, "@codigo_empresa", DbType.AnsiString, ConfigurationManager.AppSettings("codigo_empresa_central"))
                        db.AddInParameter(cmdSQL2, "@codigo_cierre_caja", DbType.AnsiString, CStr(BE.Codigo_Cierre_Caja))
                        db.ExecuteNonQuery(cmdSQL2, cc)
                        cmdSQL2.Dispose()

                        SQL2 = ""

                        ' A list that is Nothing is skipped, so after the commit that closing has
                        ' no lines of that kind at all.
                        If BE.Detalles IsNot Nothing Then
                            SQL = "INSERT INTO detalle_cierre_caja (CODIGO_EMPRESA,CODIGO_CIERRE_CAJA," & _
                                                                    "SECUENCIA,GLOSA,CODIGO_MONEDA," & _
                                                                    "CODIGO_TIPO_MOVIMIENTOCAJA,CODIGO_TRANSACCION,TIPO_CAMBIO," & _
                                                                    "INDICADOR,IMPORTE,FLAG_AUTOMATICO," & _
                                                                    "FLAG_TRANSFERENCIA_BANCO,TRANSFERENCIA_CODIGO_BANCO,TRANSFERENCIA_CUENTA_BANCO) " & _
                                  "VALUES (@codigo_empresa,@codigo_cierre_caja," & _
                                          "@secuencia,@glosa,@codigo_moneda," & _
                                          "@codigo_tipo_movimientocaja,@codigo_transaccion,@tipo_cambio," & _
                                          "@indicador,@importe,@flag_automatico," & _
                                          "@flag_transferencia_banco,@transferencia_codigo_banco,@transferencia_cuenta_banco)"
                            For Each item As Cierre_Caja_BE.DetalleBE In BE.Detalles
                                cont = cont + 1

                                cmdSQL = db.GetSqlStringCommand(SQL)
                                db.AddInParameter(cmdSQL, "@codigo_empresa", DbType.AnsiString, ConfigurationManager.AppSettings("codigo_empresa_central"))
                                db.AddInParameter(cmdSQL, "@codigo_cierre_caja", DbType.AnsiString, CStr(BE.Codigo_Cierre_Caja))
                                ' Every value is sent as ANSI text, which leaves any conversion to
                                ' the column types to the server.
                                db.AddInParameter(cmdSQL, "@secuencia", DbType.AnsiString, Texto(item.Secuencia))
                                db.AddInParameter(cmdSQL, "@glosa", DbType.AnsiString, Texto(item.Glosa))
                                db.AddInParameter(cmdSQL, "@codigo_moneda", DbType.AnsiString, Texto(item.Codigo_Moneda))
                                db.AddInParameter(cmdSQL, "@codigo_tipo_movimientocaja", DbType.AnsiString, Texto(item.Codigo_Tipo_MovimientoCaja))
                                ' A transaction code of 0 is stored as NULL instead of "0".
                                db.AddInParameter(cmdSQL, "@codigo_transaccion", DbType.AnsiString, IIf(item.Codigo_Transaccion = 0, DBNull.Value, Texto(item.Codigo_Transaccion)))
                                db.AddInParameter(cmdSQL, "@tipo_cambio", DbType.AnsiString, Texto(item.Tipo_Cambio))
                                db.AddInParameter(cmdSQL, "@indicador", DbType.AnsiString, Texto(item.Indicador))
                                db.AddInParameter(cmdSQL, "@importe", DbType.AnsiString, Texto(item.Importe))
                                db.AddInParameter(cmdSQL, "@flag_automatico", DbType.AnsiString, Texto(item.Flag_Automatico))
                                db.AddInParameter(cmdSQL, "@flag_transferencia_banco", DbType.AnsiString, Texto(item.Flag_Transferencia_Banco))
                                db.AddInParameter(cmdSQL, "@transferencia_codigo_banco", DbType.AnsiString, Texto(item.Transferencia_Codigo_Banco))
                                db.AddInParameter(cmdSQL, "@transferencia_cuenta_banco", DbType.AnsiString, Texto(item.Transferencia_Cuenta_Banco))
                                ' If, say, the second line inserts no row, the rollback also
                                ' undoes the two deletes above, so the closing keeps its previous
                                ' details and False is returned.
                                If db.ExecuteNonQuery(cmdSQL, cc) <> 1 Then
                                    cmdSQL.Dispose()
                                    cc.Rollback()
                                    Return False
                                End If
                                cmdSQL.Dispose()
                            Next
                        End If

                        If BE.Detalles_Cambio_Moneda IsNot Nothing Then
                            SQL2 = "INSERT INTO detalle_cierre_caja_cambio_moneda (" & _
                              "CODIGO_EMPRESA," & _
                              "CODIGO_CIERRE_CAJA," & _
                              "SECUENCIA," & _
                              "CODIGO_CAMBIO_POS," & _
                              "GLOSA_POS," & _
                              "MONEDA_ORIGEN," & _
                              "MONEDA_CAMBIO," & _
                              "TIPO_CAMBIO," & _
                              "IMPORTE_ORIGEN," & _
                              "IMPORTE_CAMBIO) " & _
                                   "VALUES (@codigo_empresa," & _
                                           "@codigo_cierre_caja," & _
                                           "@secuencia," & _
                                           "@codigo_cambio_pos," & _
                                           "@glosa_pos," & _
                                           "@moneda_origen," & _
                                           "@moneda_cambio," & _
                                           "@tipo_cambio," & _
                                           "@importe_origen," & _
                                           "@importe_cambio)"
                            For Each item As Cierre_Caja_BE.Detalle_CambioMoneda_BE In BE.Detalles_Cambio_Moneda
                                cont_cambio_moneda = cont_cambio_moneda + 1

                                cmdSQL2 = db.GetSqlStringCommand(SQL2)
                                db.AddInParameter(cmdSQL2, "@codigo_empresa", DbType.AnsiString, ConfigurationManager.AppSettings("codigo_empresa_central"))
                                db.AddInParameter(cmdSQL2, "@codigo_cierre_caja", DbType.AnsiString, CStr(BE.Codigo_Cierre_Caja))
                                db.AddInParameter(cmdSQL2, "@secuencia", DbType.AnsiString, Texto(item.Secuencia))
                                db.AddInParameter(cmdSQL2, "@codigo_cambio_pos", DbType.AnsiString, Texto(item.Codigo_Cambio_Pos))
                                db.AddInParameter(cmdSQL2, "@glosa_pos", DbType.AnsiString, Texto(item.Glosa_Pos))
                                db.AddInParameter(cmdSQL2, "@moneda_origen", DbType.AnsiString, Texto(item.Moneda_Origen))
                                db.AddInParameter(cmdSQL2, "@moneda_cambio", DbType.AnsiString, Texto(item.Moneda_Cambio))
                                db.AddInParameter(cmdSQL2, "@tipo_cambio", DbType.AnsiString, Texto(item.Tipo_Cambio))
                                db.AddInParameter(cmdSQL2, "@importe_origen", DbType.AnsiString, Texto(item.Importe_Origen))
                                db.AddInParameter(cmdSQL2, "@importe_cambio", DbType.AnsiString, Texto(item.Importe_Cambio))
                                ' Same rule as the movement lines: any exchange line that does not
                                ' insert exactly one row rolls back everything done so far,
                                ' deletes included.
                                If db.ExecuteNonQuery(cmdSQL2, cc) <> 1 Then
                                    cmdSQL2.Dispose()
                                    cc.Rollback()
                                    Return False
                                End If
                                cmdSQL2.Dispose()
                            Next
                        End If

                        ' Reached only after both lists were written, or skipped because they were
                        ' Nothing.
                        cc.Commit()
                        Return True
                    Catch ex As Exception
                        ' Any error while deleting or inserting undoes the whole batch. The outer
                        ' catch below only covers failures to open the connection or begin the
                        ' transaction.
                        cc.Rollback()
                        Return False
                    End Try
                End With
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts a value with CStr and maps a Nothing result to an empty string, so optional text
    ''' properties are sent as "" rather than as a missing parameter value.
    ''' </summary>
    Private Shared Function Texto(ByVal Valor As Object) As String
        Dim Cadena As String = CStr(Valor)
        ' CStr of a Nothing object yields Nothing, which is the case handled here.
        If Cadena Is Nothing Then
            Return ""
        End If
        Return Cadena
    End Function
End Class
