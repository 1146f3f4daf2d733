' Reads, inserts and updates gift-card sale rows in the gift_pos table, always scoped by company
' values read from application settings. Listar_Todos builds a joined listing with optional date
' and sent-flag filters. Nuevo writes an audit entry, takes the next codigo_gift under a lock,
' inserts the row, links it to its sale document and passes the card to
' Gift_Card_Sede_Central_DAO, all within one transaction. Nuevo2 turns each queued gift into a
' Gift_Pos_BE and calls Nuevo in order, stopping at the first failure. Obtener and Anular read or
' update a single row by its code.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Configuration
Imports TelviZo.BusinessEntities

Public Class Gift_Pos_DAO

    Public Shared Function Listar_Todos(Flag_Enviado As String,
                                        Fecha_Incio As DateTime,
                                        Fecha_Fin As DateTime) As DataTable

        ' importe reports 0.0 for rows in state '05'. importe_total multiplies codigo_moneda '02'
        ' amounts by the row's tipo_cambio, or by the linked document's rate when the row has
        ' none; for example, 10 at 3.5 gives 35. documento joins the document abbreviation, the
        ' series padded to three digits and the number padded to seven.
        Dim consulta As String = "SELECT a.codigo_gift,a.gift_card,a.fecha,a.codigo_estado,a.nombre," &
"a.codigo_movimiento_caja,c.abreviado AS mon,d.estado,e.vendedor,importe=CASE WHEN a.codigo_estado='05' THEN 0.0 ELSE a.importe END," &
"importe_total=CASE WHEN a.codigo_moneda='02' THEN a.importe*ISNULL(a.tipo_cambio,b.tipo_cambio) ELSE a.importe END,a.flag_enviado," &
"documento=((select abreviado from documentos where codigo_Documento = b.codigo_documento)+ +dbo.formatnum(b.numero_serie,'000')+'-'+dbo.formatnum(b.numero_documento,'0000000')) " &
"FROM gift_pos a with (nolock)" &
" LEFT JOIN cabecera_documento b with (nolock) ON a.idtransaccion = b.idtransaccion" &
" LEFT JOIN m_moneda c with (nolock) ON a.codigo_moneda=c.codigo_moneda LEFT JOIN m_estados d with (nolock) ON a.codigo_estado=d.codigo_estado" &
" LEFT JOIN clientes_vendedores e with (nolock) ON a.idvendedor=e.idvendedor" &
" WHERE a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
        'Se debe filtrar por fechas o por estado enviado o ambos.
        If Fecha_Incio <> #12:00:00 AM# And Fecha_Fin <> #12:00:00 AM# Then
            ' The date filter is added only when neither date is the default DateTime value. The
            ' end bound is moved to 23:59 of the end day, so the last day's rows are included up
            ' to that minute.
            consulta += "AND a.fecha BETWEEN '" & Definiciones.MiFecha(Fecha_Incio.Date) & "' AND '" & Definiciones.MiFecha(Fecha_Fin.Date.AddHours(23).AddMinutes(59)) & "' "
        End If
        ' The placeholder is added under the same non-empty test as the parameter below. If only
        ' one of them were present, the command would fail.
        If Flag_Enviado <> "" Then consulta += "AND a.flag_enviado=@flag_enviado"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(consulta)
        If Flag_Enviado <> "" Then db.AddInParameter(dbCommand, "@flag_enviado", DbType.String, Flag_Enviado)
        Try
            dbCommand.CommandTimeout = 100000000
            ' The statement is a single SELECT, so its rows are in the first table.
            Return db.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            ' Only the message is passed on; the original exception type and stack are dropped.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns True without inserting when BE is Nothing or Importe is zero or less. Returns False
    ''' after a rollback when the audit steps or the insert fail.
    ''' </summary>
    Public Shared Function Nuevo(BE As Gift_Pos_BE, idtransaccion As Integer, Optional transaccion As DbTransaction = Nothing) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using cn As DbConnection = db.CreateConnection
                cn.Open()
                Dim tran As DbTransaction
                ' A caller's transaction is reused so this insert joins the caller's work.
                ' Otherwise a new transaction is started on cn, and this method owns its commit.
                If Not IsNothing(transaccion) Then
                    tran = transaccion
                Else
                    tran = cn.BeginTransaction()
                End If

                Using cn2 As DbConnection = db.CreateConnection
                    cn2.Open()
                    If Not IsNothing(BE) Then
                        ' Non-positive amounts count as success, so Nuevo2 moves on to the next
                        ' gift instead of stopping.
                        If Convert.ToDouble(BE.Importe) <= 0 Then
                            Return True
                        End If
                        ' Setting idauditoria to zero forces a new audit header for every inserted
                        ' gift.
                        BE.idauditoria = 0
                        If BE.idauditoria = 0 Then BE.idauditoria = Auditoria_DAO.Nuevo("gift_pos", tran)
                        If BE.idauditoria > 0 Then
                            If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, tipo_movimiento_auditoria.Nuevo_registro, "NUEVO GIFT CARD", tran) Then
                                Dim consulta As String
                                ' UPDLOCK with HOLDLOCK keeps the highest-code range locked until
                                ' tran ends. A concurrent Nuevo for the same company therefore
                                ' waits instead of reading the same maximum.
                                consulta = "SELECT TOP 1 codigo_gift FROM gift_pos WITH (UPDLOCK, HOLDLOCK) WHERE idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' ORDER BY codigo_gift DESC"
                                Dim dbCommand = db.GetSqlStringCommand(consulta)
                                dbCommand.CommandTimeout = 100000000
                                Dim Codigo_Gift As Integer
                                Using dr As DbDataReader = db.ExecuteReader(dbCommand, tran)
                                    If dr.HasRows Then
                                        Do While dr.Read
                                            ' TOP 1 yields at most one row, so the highest code
                                            ' plus one is taken; a highest code of 41 gives 42.
                                            Codigo_Gift = dr("codigo_gift") + 1
                                        Loop
                                    Else
                                        ' A company with no gift rows starts numbering at 1.
                                        Codigo_Gift = 1
                                    End If
                                    dr.Close()
                                End Using
                                dbCommand.Dispose()

                                consulta = ""
                                ' New rows always start with codigo_estado '01' and flag_enviado
                                ' 'N'. codigo_empresa is "0" followed by idempresa. Zero values
                                ' for idtransaccion, idvendedor and idsucursal are stored as NULL,
                                ' and text fields that are Nothing become empty strings.
                                consulta = "" &
                    "INSERT INTO gift_pos (idempresa,codigo_empresa,codigo_gift,codigo_moneda,fecha,importe,nombre,tipo_cambio," &
                    "codigo_estado,flag_enviado,idtransaccion,gift_card,idvendedor,idauditoria,idsucursal) " &
                    "VALUES (" &
                    "'" & ConfigurationManager.AppSettings("idempresa") & "'," &
                    "'" & "0" & ConfigurationManager.AppSettings("idempresa") & "'," &
                    "'" & Codigo_Gift & "',@codigo_moneda,'" & Definiciones.MiFecha(BE.Fecha.Date) & "'," &
                    "'" & BE.Importe & "',@nombre,'" & BE.Tipo_Cambio & "'," &
                    "'" & "01" & "','" & "N" & "'," &
                    IIf(idtransaccion = 0, "NULL", "'" & idtransaccion & "'") & ",@gift_card," &
                    "" & IIf(BE.idvendedor = 0, "NULL", "'" & BE.idvendedor & "'") & "," &
                    "'" & BE.idauditoria & "'," &
                    "" & IIf(BE.idsucursal = 0, "NULL", "'" & BE.idsucursal & "'") & "" &
");"

                                Dim consulta2 As String = ""
                                ' The sale document is updated only when the gift belongs to a
                                ' transaction.
                                If idtransaccion > 0 Then
                                    consulta2 = "UPDATE cabecera_documento SET codigo_gift='" & Codigo_Gift & "' WHERE idtransaccion='" & idtransaccion & "' AND idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' "
                                End If
                                dbCommand = db.GetSqlStringCommand(consulta)
                                db.AddInParameter(dbCommand, "@codigo_moneda", DbType.String, If(BE.Codigo_Moneda, ""))
                                db.AddInParameter(dbCommand, "@nombre", DbType.String, If(BE.Nombre, ""))
                                db.AddInParameter(dbCommand, "@gift_card", DbType.String, If(BE.Gift_Card, ""))
                                dbCommand.CommandTimeout = 100000000
                                ' Only exactly one inserted row leads on; any other count falls
                                ' through to the rollback below.
                                If db.ExecuteNonQuery(dbCommand, tran) = 1 Then
                                    If consulta2 <> "" Then
                                        Dim dbCommand2 = db.GetSqlStringCommand(consulta2)
                                        dbCommand2.CommandTimeout = 100000000
                                        ' Its row count is not checked, so finding no matching
                                        ' document still counts as success.
                                        db.ExecuteNonQuery(dbCommand2, tran)
                                    End If
                                    ' Runs on the same transaction, so a rollback also undoes its
                                    ' work; its return value is not checked.
                                    Gift_Card_Sede_Central_DAO.Nuevo(BE, False, tran)
                                    ' This commits only when the transaction was opened here.
                                    If IsNothing(transaccion) Then tran.Commit()
                                    Return True
                                End If
                            End If
                        End If
                    Else
                        Return True
                    End If
                    ' Reached when the audit header, the movement or the insert fails. It rolls
                    ' back even a transaction passed in by the caller.
                    tran.Rollback()
                    Return False
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Never returns Nothing. When no row matches, Gift_Card is an empty string, and when several
    ''' rows match, the last one read wins.
    ''' </summary>
    Public Shared Function Obtener(Codigo_Gift As String) As Gift_Pos_BE
        Dim consulta As String = "select " &
                    "a.gift_card,nombre " &
                    "from gift_pos a with (nolock) " &
                    "where a.idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' " &
                    "and a.Codigo_Gift=@codigo_gift "

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(consulta)
        db.AddInParameter(dbCommand, "@codigo_gift", DbType.String, If(Codigo_Gift, ""))
        Dim Gift_Pos_BE As New Gift_Pos_BE
        Try
            Using dr As DbDataReader = db.ExecuteReader(dbCommand)
                If dr.HasRows Then
                    Do While dr.Read
                        Gift_Pos_BE.Gift_Card = IIf(IsDBNull(dr("gift_card")), "", dr("gift_card"))
                        Gift_Pos_BE.Nombre = IIf(IsDBNull(dr("nombre")), "", dr("nombre"))
                    Loop
                    Return Gift_Pos_BE
                Else
                    Gift_Pos_BE.Gift_Card = ""
                    Return Gift_Pos_BE
                End If
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sets state '05' and resets flag_enviado to 'N' for one code, filtering by the codigo_empresa
    ''' setting rather than idempresa. Returns True only when exactly one row changed.
    ''' </summary>
    Public Shared Function Anular(Codigo_Gift As Integer, transaction As DbTransaction) As Boolean

        Dim consulta As String = "UPDATE gift_pos" &
        " SET codigo_estado='05', flag_enviado='N'" &
        " where codigo_empresa='" & ConfigurationManager.AppSettings("codigo_empresa") & "'" &
        " and Codigo_Gift='" & Codigo_Gift & "'"

        Dim db As New SqlDatabase(General.Conexion)
        Dim dbCommand As DbCommand = db.GetSqlStringCommand(consulta)
        Try
            Return db.ExecuteNonQuery(dbCommand, transaction) = 1
        Catch ex As Exception
            ' Errors are not thrown. The caller's transaction is rolled back here and False is
            ' returned, so the caller must not use that transaction afterwards.
            transaction.Rollback()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Nuevo for a sale received through the asynchronous queue: each gift sold (BE.GiftPOS).
    ''' </summary>
    Public Shared Function Nuevo2(BE As DocumentoVentaAsincrono_BE, idtransaccion As Integer, Optional transaccion As DbTransaction = Nothing) As Boolean
        ' Every gift shares the same idtransaccion and transaccion. With no transaction passed in,
        ' each Nuevo call commits on its own, so gifts saved earlier stay saved if a later one
        ' fails.
        For Each g As DocumentoVentaAsincrono_BE.GiftPOSBE In BE.GiftPOS
            Dim Gift As New Gift_Pos_BE
            Gift.Codigo_Moneda = g.Codigo_Moneda
            Gift.Fecha = g.Fecha
            Gift.Importe = g.Importe
            Gift.Nombre = g.Nombre
            Gift.Tipo_Cambio = g.Tipo_Cambio
            Gift.Gift_Card = g.Gift_Card
            Gift.idvendedor = g.idvendedor
            Gift.idsucursal = g.idsucursal
            If Not Nuevo(Gift, idtransaccion, transaccion) Then Return False
        Next
        Return True
    End Function

End Class
