' Reads and writes budget headers (presupuesto_cabecera) and their monthly detail amounts
' (presupuesto_detalle). Every query is scoped to the company code in the codigo_empresa app
' setting, and every row is keyed by budget code plus project code. Each method opens its own
' SqlDatabase on General.Conexion and keeps no state between calls. Nuevo and Actualiza write the
' header and its details inside one transaction and commit only when every statement reports the
' expected row count. Listar_Detalles_Partidas turns the flat detail rows into a grid with one row
' per budget line and one column per month of the span that Obtener_Cabecera returns.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Holds only Shared functions. Errors from the provider are re-raised as plain Exception objects
''' that carry only the original message.
''' </summary>
Public Class Presupuestos_DAO

    ''' <summary>
    ''' Returns every header of the configured company with its currency abbreviation, project name
    ''' and state description. The LEFT JOINs keep headers whose lookup rows are missing, with nulls
    ''' in those columns. There is no state filter, so headers marked by Anular are listed too.
    ''' </summary>
    Public Shared Function Listar_Cabecera() As DataTable
        Dim Consulta As String = "SELECT a.codigo_presupuesto,a.codigo_proyecto,b.abreviado as mon,version,c.proyecto,a.codigo_estado,d.estado FROM presupuesto_cabecera a LEFT JOIN m_moneda b ON a.codigo_moneda=b.codigo_moneda LEFT JOIN proyectos c ON a.codigo_proyecto=c.idproyecto LEFT JOIN m_estados d ON a.codigo_estado=d.codigo_estado WHERE a.codigo_empresa=@codigo_empresa "
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(Consulta)
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a header with the next free budget code for the project and inserts its detail
    ''' lines. It returns the new code, or 0 after rolling back when the header insert or any detail
    ''' insert does not report one row. Any exception also rolls back and is rethrown.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Presupuesto_BE) As Integer
        ' Runs inside the transaction below. UPDLOCK with HOLDLOCK keeps the read range locked
        ' until commit, so two concurrent calls for the same project cannot both read the same
        ' highest code.
        Dim Consulta As String = "SELECT TOP 1 codigo_presupuesto FROM presupuesto_cabecera WITH (UPDLOCK, HOLDLOCK) WHERE codigo_empresa=@codigo_empresa AND codigo_proyecto=@codigo_proyecto ORDER BY codigo_presupuesto DESC"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(Consulta)
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        db.AddInParameter(dbCommand, "@codigo_proyecto", DbType.Int32, BE.Codigo_Proyecto)
        Dim Nuevo_Codigo As Integer = 0
        Dim contador_items As Integer = 0
        Try
            Using dbConnection As DbConnection = db.CreateConnection
                dbConnection.Open()
                Using dbTransaction As DbTransaction = dbConnection.BeginTransaction
                    Try
                        dbCommand.CommandTimeout = 100000000
                        Using dataReader As DbDataReader = db.ExecuteReader(dbCommand, dbTransaction)
                            ' TOP 1 with ORDER BY DESC yields at most the highest existing code.
                            ' For example, with codes 3 and 7 already stored for the project, 7 is
                            ' read and the new code is 8. A project with no headers starts at 1.
                            If dataReader.HasRows Then
                                Do While dataReader.Read
                                    Nuevo_Codigo = dataReader("codigo_presupuesto") + 1
                                Loop
                            Else
                                Nuevo_Codigo = 1
                            End If
                            ' The reader must be closed before another command runs on this same
                            ' connection and transaction.
                            dataReader.Close()
                        End Using
                        dbCommand.Dispose()


                        ' New headers always start with version '1' and state '01'; only the month
                        ' span and currency come from the entity.
                        Consulta = "INSERT INTO presupuesto_cabecera (codigo_empresa,codigo_presupuesto,codigo_proyecto,codigo_moneda,version,codigo_estado,anio_inicio,mes_inicio,mes_duracion,fecha_creacion,usuario_creacion,maquina_creacion) VALUES (@codigo_empresa,@codigo_presupuesto,@codigo_proyecto,@codigo_moneda,'1','01',@anio_inicio,@mes_inicio,@mes_duracion,@fecha_creacion,@usuario_creacion,@maquina_creacion)"
                        dbCommand = db.GetSqlStringCommand(Consulta)
                        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                        db.AddInParameter(dbCommand, "@codigo_presupuesto", DbType.Int32, Nuevo_Codigo)
                        db.AddInParameter(dbCommand, "@codigo_proyecto", DbType.Int32, BE.Codigo_Proyecto)
                        db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, BE.Codigo_Moneda)
                        db.AddInParameter(dbCommand, "@anio_inicio", DbType.Int32, BE.Anio_Inicio)
                        db.AddInParameter(dbCommand, "@mes_inicio", DbType.Int32, BE.Mes_Inicio)
                        db.AddInParameter(dbCommand, "@mes_duracion", DbType.Int32, BE.Mes_Duracion)
                        ' Audit columns take the formatted current time from Definiciones.MiFecha,
                        ' the user id from app settings and Definiciones.Maquina. The same pattern
                        ' is used for every write in this class.
                        db.AddInParameter(dbCommand, "@fecha_creacion", DbType.String, Definiciones.MiFecha(Now))
                        db.AddInParameter(dbCommand, "@usuario_creacion", DbType.String, System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
                        db.AddInParameter(dbCommand, "@maquina_creacion", DbType.String, Definiciones.Maquina)

                        ' Detail rows are written with version '1' to match the header inserted
                        ' above.
                        Dim InsertaDetalles As String = "INSERT INTO presupuesto_detalle (codigo_empresa,codigo_presupuesto,codigo_proyecto,version,anio,mes,partida,importe,fecha_creacion,usuario_creacion,maquina_creacion) VALUES (@codigo_empresa,@codigo_presupuesto,@codigo_proyecto,'1',@anio,@mes,@partida,@importe,@fecha_creacion,@usuario_creacion,@maquina_creacion)"
                        Dim filas_insertadas As Integer = 0

                        dbCommand.CommandTimeout = 100000000
                        ' Details are inserted only when the header insert affected exactly one
                        ' row; otherwise control falls through to the rollback.
                        If db.ExecuteNonQuery(dbCommand, dbTransaction) = 1 Then
                            ' Each detail gets its own command on the shared transaction, and the
                            ' count of items is compared with the rows reported. An empty Detalles
                            ' list gives 0 = 0 and commits the header alone.
                            For Each rDetalle As Presupuesto_BE.DetalleBE In BE.Detalles
                                contador_items += 1
                                Dim dbCommandDetalles As DbCommand = db.GetSqlStringCommand(InsertaDetalles)
                                db.AddInParameter(dbCommandDetalles, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                                db.AddInParameter(dbCommandDetalles, "@codigo_presupuesto", DbType.Int32, Nuevo_Codigo)
                                db.AddInParameter(dbCommandDetalles, "@codigo_proyecto", DbType.Int32, BE.Codigo_Proyecto)
                                db.AddInParameter(dbCommandDetalles, "@anio", DbType.Int32, rDetalle.Anio)
                                db.AddInParameter(dbCommandDetalles, "@mes", DbType.Int32, rDetalle.Mes)
                                db.AddInParameter(dbCommandDetalles, "@partida", DbType.String, rDetalle.Partida)
                                db.AddInParameter(dbCommandDetalles, "@importe", DbType.Decimal, rDetalle.Importe)
                                db.AddInParameter(dbCommandDetalles, "@fecha_creacion", DbType.String, Definiciones.MiFecha(Now))
                                db.AddInParameter(dbCommandDetalles, "@usuario_creacion", DbType.String, System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
                                db.AddInParameter(dbCommandDetalles, "@maquina_creacion", DbType.String, Definiciones.Maquina)
                                dbCommandDetalles.CommandTimeout = 100000000
                                filas_insertadas += db.ExecuteNonQuery(dbCommandDetalles, dbTransaction)
                            Next
                            ' Example: 12 detail items where one insert reports 0 rows gives 11
                            ' against 12, so nothing is committed and 0 is returned.
                            If filas_insertadas = contador_items Then
                                dbTransaction.Commit()
                                Return Nuevo_Codigo
                            End If
                        End If
                        ' Reached both when the header insert did not affect one row and when the
                        ' detail counts differ.
                        dbTransaction.Rollback()
                        Return 0
                    Catch Ex As Exception
                        dbTransaction.Rollback()
                        Throw New Exception(Ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one header into a new Presupuesto_BE and replaces database nulls with defaults: 0 for
    ''' codes, an empty string for currency and version, the current year and month for the start,
    ''' and 1 for the duration. When no row matches, the entity is returned with Codigo_Presupuesto
    ''' set to 0, which callers can test as "not found".
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal Codigo_Presupuesto As Integer, ByVal Codigo_Proyecto As Integer) As Presupuesto_BE
        Dim Consulta As String = "SELECT codigo_presupuesto,codigo_proyecto,codigo_moneda,version,anio_inicio,mes_inicio,mes_duracion FROM presupuesto_cabecera WHERE codigo_empresa=@codigo_empresa AND codigo_presupuesto=@codigo_presupuesto AND codigo_proyecto=@codigo_proyecto"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(Consulta)
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        db.AddInParameter(dbCommand, "@codigo_presupuesto", DbType.Int32, Codigo_Presupuesto)
        db.AddInParameter(dbCommand, "@codigo_proyecto", DbType.Int32, Codigo_Proyecto)

        Dim row As New Presupuesto_BE
        Try
            dbCommand.CommandTimeout = 100000000
            Using dataReader As DbDataReader = db.ExecuteReader(dbCommand)
                ' If more than one row matched, each read overwrites the previous values, so the
                ' last row wins.
                If dataReader.HasRows Then
                    Do While dataReader.Read
                        row.Codigo_Presupuesto = IIf(IsDBNull(dataReader("codigo_presupuesto")), 0, dataReader("codigo_presupuesto"))
                        row.Codigo_Proyecto = IIf(IsDBNull(dataReader("codigo_proyecto")), 0, dataReader("codigo_proyecto"))
                        row.Codigo_Moneda = IIf(IsDBNull(dataReader("codigo_moneda")), "", dataReader("codigo_moneda"))
                        row.Version = IIf(IsDBNull(dataReader("version")), "", dataReader("version"))
                        row.Anio_Inicio = IIf(IsDBNull(dataReader("anio_inicio")), Now.Year, dataReader("anio_inicio"))
                        row.Mes_Inicio = IIf(IsDBNull(dataReader("mes_inicio")), Now.Month, dataReader("mes_inicio"))
                        row.Mes_Duracion = IIf(IsDBNull(dataReader("mes_duracion")), 1, dataReader("mes_duracion"))
                    Loop
                    Return row
                End If
            End Using
            ' Fields other than the code keep whatever Presupuesto_BE's constructor gives them.
            row.Codigo_Presupuesto = 0
            Return row
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds the editing grid for one budget. It returns one row per active catalog line plus two
    ''' root rows, a Total column, one decimal column per month starting at Anio_Inicio/Mes_Inicio
    ''' for Mes_Duracion months, a computed remainder column and an edit flag.
    ''' </summary>
    Public Shared Function Listar_Detalles_Partidas(ByVal Codigo_Presupuesto As Integer, ByVal Codigo_Proyecto As Integer, ByVal Anio_Inicio As Integer, ByVal Mes_Inicio As Integer, ByVal Mes_Duracion As Integer) As DataTable
        Dim Consulta_Partidas As String = "SELECT a.partida,a.partida_nombre,a.nivel,0 AS c_0_0,(a.ingreso_egreso+'.'+a.partida) AS partida_codigo,(ISNULL((a.ingreso_egreso+'.'+a.partida_padre),a.ingreso_egreso)) AS partida_padre,valor=CAST(CASE WHEN a.nivel=1 THEN a.partida+'0' ELSE REPLACE(a.partida,'.','') END AS INT),padre=CASE WHEN (SELECT COUNT(b.partida) FROM m_partidas b WHERE b.partida_padre=a.partida AND b.codigo_estado<>'05')>0 THEN 'True' ELSE 'False' END FROM m_partidas a WHERE a.codigo_estado<>'05' ORDER BY valor"
        Dim Consulta_Detalle_Presupuesto As String = "SELECT anio,mes,partida,importe FROM presupuesto_detalle WHERE codigo_empresa=@codigo_empresa AND codigo_presupuesto=@codigo_presupuesto AND codigo_proyecto=@codigo_proyecto"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand_Partidas As DbCommand = db.GetSqlStringCommand(Consulta_Partidas)
        Dim dbCommand_Detalles As DbCommand = db.GetSqlStringCommand(Consulta_Detalle_Presupuesto)
        db.AddInParameter(dbCommand_Detalles, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        db.AddInParameter(dbCommand_Detalles, "@codigo_presupuesto", DbType.Int32, Codigo_Presupuesto)
        db.AddInParameter(dbCommand_Detalles, "@codigo_proyecto", DbType.Int32, Codigo_Proyecto)

        Dim Estructura As New DataColumn

        Try
            dbCommand_Partidas.CommandTimeout = 100000000
            dbCommand_Detalles.CommandTimeout = 100000000

            ' The catalog and detail queries run separately and outside any transaction.
            Dim partidas As DataTable = db.ExecuteDataSet(dbCommand_Partidas).Tables(0)
            Dim detalles As DataTable = db.ExecuteDataSet(dbCommand_Detalles).Tables(0)

            ' The two root rows are appended after the rows ordered by valor, so they sit at the
            ' end of the row collection even though their valor is 0.
            Dim row_partida As DataRow
            row_partida = partidas.NewRow()
            row_partida("partida") = "INGRESOS"
            row_partida("partida_nombre") = ""
            row_partida("nivel") = "0"
            row_partida("c_0_0") = "0"
            row_partida("partida_codigo") = "I"
            row_partida("partida_padre") = ""
            row_partida("valor") = 0
            row_partida("padre") = True
            partidas.Rows.Add(row_partida)

            row_partida = partidas.NewRow()
            row_partida("partida") = "EGRESOS"
            row_partida("partida_nombre") = ""
            row_partida("nivel") = "0"
            row_partida("c_0_0") = "0"
            row_partida("partida_codigo") = "E"
            row_partida("partida_padre") = ""
            row_partida("valor") = 0
            row_partida("padre") = True
            partidas.Rows.Add(row_partida)

            ' Marks the added rows as unchanged, so later change tracking sees only edits made by
            ' the caller.
            partidas.AcceptChanges()

            Dim mes_actual As Integer = Mes_Inicio
            Dim anio_actual As Integer = Anio_Inicio

            ' Adds one column per month, moving forward and wrapping December to January of the
            ' next year. For example, a start of month 11 of year Y with a duration of 4 gives
            ' c_11_Y, c_12_Y, c_1_(Y+1) and c_2_(Y+1). With a duration of 0 or less no month
            ' column is added, and building the remainder expression below then throws.
            For index As Integer = 0 To Mes_Duracion - 1
                ' The first column uses the start month as given; the increment applies only from
                ' the second month on.
                If index > 0 Then
                    If mes_actual = 12 Then
                        mes_actual = 1
                        anio_actual += 1
                    Else
                        mes_actual += 1
                    End If
                End If

                Estructura = New DataColumn
                Estructura.DataType = System.Type.GetType("System.Decimal")
                Estructura.ColumnName = "c_" & mes_actual & "_" & anio_actual
                ' Rows already in the table take this 0 when the column is added, so months with
                ' no detail hold 0 rather than DBNull and the remainder expression stays numeric.
                Estructura.DefaultValue = 0
                ' The month number is cast to Definiciones.eMeses, and the caption is the first
                ' three letters of the member name in upper case, followed by a dash and the year.
                Dim nMes As Definiciones.eMeses = mes_actual
                Estructura.Caption = nMes.ToString.Substring(0, 3).ToUpper & "-" & anio_actual
                partidas.Columns.Add(Estructura)
            Next

            partidas.AcceptChanges()
            anio_actual = 0
            mes_actual = 0
            Dim Formula_Totales_Acumulados As String = ""
            Dim campo_total As String = ""

            ' Fixed columns only get captions. All other columns, c_0_0 and the month columns, are
            ' filled from the details by parsing their names.
            For Each columnas As DataColumn In partidas.Columns
                If columnas.ColumnName = "partida" Then
                    columnas.Caption = "Partida"
                ElseIf columnas.ColumnName = "partida_nombre" Then
                    columnas.Caption = "Descripcion"
                ElseIf columnas.ColumnName = "nivel" Then
                    columnas.Caption = "nivel"
                ElseIf columnas.ColumnName = "partida_codigo" Then
                    columnas.Caption = "partida_codigo"
                ElseIf columnas.ColumnName = "partida_padre" Then
                    columnas.Caption = "partida_padre"
                ElseIf columnas.ColumnName = "valor" Then
                    columnas.Caption = "valor"
                ElseIf columnas.ColumnName = "padre" Then
                    columnas.Caption = "padre"
                Else
                    ' c_0_0 is left out of the sum formula because it is the value the months are
                    ' subtracted from.
                    If columnas.ColumnName = "c_0_0" Then
                        columnas.Caption = "Total"
                        campo_total = columnas.ColumnName
                    Else
                        Formula_Totales_Acumulados = Formula_Totales_Acumulados & " + " & columnas.ColumnName
                    End If

                    ' The name "c_0_0" splits into year 0 and month 0, so the Total of a line
                    ' comes from the detail row stored with anio 0 and mes 0. "c_11_Y" gives month
                    ' 11 and year Y.
                    Dim cadenas() As String = columnas.ColumnName.Split("_")
                    mes_actual = cadenas(1)
                    anio_actual = cadenas(2)

                    ' For each detail of that year and month, the amount is copied into every grid
                    ' row with the same partida. Details whose partida is not an active catalog
                    ' line find no row and are dropped.
                    For Each row_detalle As DataRow In detalles.Select("anio='" & anio_actual & "' AND mes='" & mes_actual & "'")
                        For Each fila_partida As DataRow In partidas.Select("partida='" & row_detalle("partida") & "'")
                            fila_partida("" & columnas.ColumnName & "") = row_detalle("importe")
                        Next
                    Next
                End If
            Next

            Estructura = New DataColumn
            Estructura.DataType = System.Type.GetType("System.Decimal")
            Estructura.ColumnName = "diferencia"
            Estructura.Caption = "Por Aplicar"
            ' Produces an expression such as "c_0_0 - ( c_11_Y + c_12_Y)", where Substring removes
            ' the leading " +". The DataTable recomputes it when cells change; for example, a
            ' Total of 1000 with months of 300 and 200 gives 500 under "Por Aplicar".
            Estructura.Expression = campo_total & " - (" & Formula_Totales_Acumulados.Substring(2, Formula_Totales_Acumulados.Length - 2) & ")"
            partidas.Columns.Add(Estructura)

            ' A Boolean column that starts as False on every row.
            Estructura = New DataColumn
            Estructura.DataType = System.Type.GetType("System.Boolean")
            Estructura.ColumnName = "editado"
            Estructura.DefaultValue = False
            partidas.Columns.Add(Estructura)

            ' Clears the modified state left by filling the month cells, so the returned rows are
            ' all unchanged.
            partidas.AcceptChanges()
            Return partidas
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the header's currency, month span and audit fields, then replaces all of its detail
    ''' rows (delete, then insert) in one transaction. It returns True after commit only if the
    ''' update hit exactly one row and every insert reported one row; otherwise it rolls back and
    ''' returns False. Version and state are not changed here.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Presupuesto_BE) As Boolean
        Dim Consulta As String = "UPDATE presupuesto_cabecera SET codigo_moneda=@codigo_moneda,anio_inicio=@anio_inicio,mes_inicio=@mes_inicio,mes_duracion=@mes_duracion,fecha_actualiza=@fecha_actualiza,usuario_actualiza=@usuario_actualiza,maquina_actualiza=@maquina_actualiza WHERE codigo_empresa=@codigo_empresa AND codigo_presupuesto=@codigo_presupuesto AND codigo_proyecto=@codigo_proyecto"
        Dim Consulta_Detalle As String = ""
        Dim Consulta_Detalle_Insert As String = ""
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(Consulta)
        Dim contador_items As Integer = 0
        Dim filas_insertadas As Integer = 0

        Try
            Using dbConnection As DbConnection = db.CreateConnection
                dbConnection.Open()
                Using dbTransaction As DbTransaction = dbConnection.BeginTransaction
                    Try
                        dbCommand = db.GetSqlStringCommand(Consulta)
                        db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, BE.Codigo_Moneda)
                        db.AddInParameter(dbCommand, "@anio_inicio", DbType.Int32, BE.Anio_Inicio)
                        db.AddInParameter(dbCommand, "@mes_inicio", DbType.Int32, BE.Mes_Inicio)
                        db.AddInParameter(dbCommand, "@mes_duracion", DbType.Int32, BE.Mes_Duracion)
                        db.AddInParameter(dbCommand, "@fecha_actualiza", DbType.String, Definiciones.MiFecha(Now))
                        db.AddInParameter(dbCommand, "@usuario_actualiza", DbType.String, System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
                        db.AddInParameter(dbCommand, "@maquina_actualiza", DbType.String, Definiciones.Maquina)
                        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                        db.AddInParameter(dbCommand, "@codigo_presupuesto", DbType.Int32, BE.Codigo_Presupuesto)
                        db.AddInParameter(dbCommand, "@codigo_proyecto", DbType.Int32, BE.Codigo_Proyecto)

                        dbCommand.CommandTimeout = 100000000
                        ' When no header matches the key (or more than one does), nothing is
                        ' deleted or inserted and the method rolls back.
                        If db.ExecuteNonQuery(dbCommand, dbTransaction) = 1 Then
                            Consulta_Detalle = "DELETE FROM presupuesto_detalle WHERE codigo_empresa=@codigo_empresa AND codigo_presupuesto=@codigo_presupuesto AND codigo_proyecto=@codigo_proyecto"
                            dbCommand = db.GetSqlStringCommand(Consulta_Detalle)
                            db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                            db.AddInParameter(dbCommand, "@codigo_presupuesto", DbType.Int32, BE.Codigo_Presupuesto)
                            db.AddInParameter(dbCommand, "@codigo_proyecto", DbType.Int32, BE.Codigo_Proyecto)
                            dbCommand.CommandTimeout = 100000000
                            ' The number of deleted rows is not checked, so a budget that had no
                            ' details is handled like any other.
                            db.ExecuteNonQuery(dbCommand, dbTransaction)
                            Consulta_Detalle = ""

                            dbCommand.Dispose()

                            ' Unlike Nuevo, the detail rows take their version from the entity
                            ' rather than the fixed '1'.
                            Consulta_Detalle = "INSERT INTO presupuesto_detalle (codigo_empresa,codigo_presupuesto,codigo_proyecto,version,anio,mes,partida,importe,fecha_creacion,usuario_creacion,maquina_creacion) VALUES (@codigo_empresa,@codigo_presupuesto,@codigo_proyecto,@version,@anio,@mes,@partida,@importe,@fecha_creacion,@usuario_creacion,@maquina_creacion)"

                            For Each rDetalle As Presupuesto_BE.DetalleBE In BE.Detalles
                                contador_items += 1
                                dbCommand = db.GetSqlStringCommand(Consulta_Detalle)
                                db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
                                db.AddInParameter(dbCommand, "@codigo_presupuesto", DbType.Int32, BE.Codigo_Presupuesto)
                                db.AddInParameter(dbCommand, "@codigo_proyecto", DbType.Int32, BE.Codigo_Proyecto)
                                ' Version is sent as Int32, while Obtener_Cabecera fills it from
                                ' the version column with an empty-string default.
                                db.AddInParameter(dbCommand, "@version", DbType.Int32, BE.Version)
                                db.AddInParameter(dbCommand, "@anio", DbType.Int32, rDetalle.Anio)
                                db.AddInParameter(dbCommand, "@mes", DbType.Int32, rDetalle.Mes)
                                db.AddInParameter(dbCommand, "@partida", DbType.String, rDetalle.Partida)
                                db.AddInParameter(dbCommand, "@importe", DbType.Decimal, rDetalle.Importe)
                                db.AddInParameter(dbCommand, "@fecha_creacion", DbType.String, Definiciones.MiFecha(Now))
                                db.AddInParameter(dbCommand, "@usuario_creacion", DbType.String, System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
                                db.AddInParameter(dbCommand, "@maquina_creacion", DbType.String, Definiciones.Maquina)

                                dbCommand.CommandTimeout = 100000000
                                filas_insertadas += db.ExecuteNonQuery(dbCommand, dbTransaction)
                            Next

                            ' An empty Detalles list gives 0 = 0 and commits, leaving the budget
                            ' with no detail rows because of the delete above.
                            If filas_insertadas = contador_items Then
                                dbTransaction.Commit()
                                Return True
                            End If
                        End If
                        dbTransaction.Rollback()
                        Return False
                    Catch Ex As Exception
                        dbTransaction.Rollback()
                        Throw New Exception(Ex.Message)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks a header with state '05' and stamps the update audit fields. Detail rows are untouched
    ''' and no transaction is used. It returns True only when exactly one header matched, which
    ''' includes a header that already has that state, since the UPDATE still matches it.
    ''' </summary>
    Public Shared Function Anular(ByVal Codigo_Presupuesto As Integer, ByVal Codigo_Proyecto As Integer) As Boolean
        Dim Consulta As String = "UPDATE presupuesto_cabecera SET codigo_estado='05',fecha_actualiza=@fecha_actualiza,usuario_actualiza=@usuario_actualiza,maquina_actualiza=@maquina_actualiza WHERE codigo_empresa=@codigo_empresa AND codigo_presupuesto=@codigo_presupuesto AND codigo_proyecto=@codigo_proyecto"
        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(Consulta)
        db.AddInParameter(dbCommand, "@fecha_actualiza", DbType.String, Definiciones.MiFecha(Now))
        db.AddInParameter(dbCommand, "@usuario_actualiza", DbType.String, System.Configuration.ConfigurationManager.AppSettings("usuario_id"))
        db.AddInParameter(dbCommand, "@maquina_actualiza", DbType.String, Definiciones.Maquina)
        db.AddInParameter(dbCommand, "@codigo_empresa", DbType.String, System.Configuration.ConfigurationManager.AppSettings("codigo_empresa"))
        db.AddInParameter(dbCommand, "@codigo_presupuesto", DbType.Int32, Codigo_Presupuesto)
        db.AddInParameter(dbCommand, "@codigo_proyecto", DbType.Int32, Codigo_Proyecto)
        Try
            dbCommand.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(dbCommand) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
