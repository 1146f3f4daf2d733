Imports System.Data.Common
Imports System.Drawing
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.General

''' <summary>
''' Data access for the m_forma_pagoventa table through Enterprise Library's SqlDatabase. Each
''' method builds its own SqlDatabase from Conexion() and runs one SQL text command, so no state is
''' shared between calls. The read methods return the first table of the result set. Nuevo and
''' Actualiza run their audit calls and their write in one transaction. Every method catches any
''' exception and rethrows a plain Exception carrying only the original message, so callers cannot
''' catch provider-specific exception types.
''' </summary>
Public Class FormaPagoComercial_DAO


    Public Function Listar_Todos() As DataTable
        Dim sqlQuery As String
        Dim cmd As DbCommand
        ' Returns every row whatever its codigo_estado. ISNULL maps missing flags to 'N' and a
        ' missing idauditoria to 0, so callers can compare flags to 'N' without checking for
        ' DBNull.
        sqlQuery = "SELECT codigo_forma_pagoventa,forma_pagoventa,abreviado,ISNULL(flag_gift_card,'N') AS flag_gift_card,ISNULL(flag_vale,'N') AS flag_vale,ISNULL(flag_venta_personal,'N') AS flag_venta_personal,codigo_estado,ISNULL(idauditoria,0) AS idauditoria " _
 & ",flag_efectivo=isnull(flag_efectivo,'N') " _
 & ",flag_tarjeta_credito=isnull(flag_tarjeta_credito,'N') " _
 & ",flag_tarjeta_debito=isnull(flag_tarjeta_debito,'N') " _
 & ",flag_canje=isnull(flag_canje,'N') " _
 & ",flag_notacredito=isnull(flag_notacredito,'N') " _
 & "FROM m_forma_pagoventa with (nolock) "
        Dim sqlDatabase As New SqlDatabase(Conexion())
        cmd = sqlDatabase.GetSqlStringCommand(sqlQuery)
        Try
            ' The same very large timeout is set before every command in this class.
            cmd.CommandTimeout = 100000000
            Dim a = sqlDatabase.ExecuteDataSet(cmd)
            Return a.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Function ListarTodosPos() As DataTable
        Dim sqlQuery As String
        Dim cmd As DbCommand
        ' Unlike Listar_Todos, this query keeps only rows whose codigo_estado is exactly '01', so
        ' a NULL codigo_estado is excluded. It returns only the code and the flag columns, adding
        ' flag_credito but not flag_tarjeta_debito or flag_tarjeta_credito.
        sqlQuery = "SELECT codigo_forma_pagoventa,ISNULL(flag_gift_card,'N') AS flag_gift_card,ISNULL(flag_vale,'N') AS flag_vale,ISNULL(flag_efectivo,'N') AS flag_efectivo,ISNULL(flag_credito,'N') AS flag_credito,ISNULL(flag_venta_personal,'N') AS flag_venta_personal FROM m_forma_pagoventa with (nolock)  where codigo_estado='01' "
        Dim sqlDatabase As New SqlDatabase(Conexion())
        cmd = sqlDatabase.GetSqlStringCommand(sqlQuery)
        Try
            cmd.CommandTimeout = 100000000
            Dim a = sqlDatabase.ExecuteDataSet(cmd)
            Return a.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function Listar_Todos_Tarjetas_Credito() As DataTable
        Dim sqlQuery As String
        Dim cmd As DbCommand
        ' Keeps rows with flag_credito 'S' and drops code '011'. A NULL codigo_estado counts as
        ' '01' here. The query selects imagen unconditionally, whereas the overload below includes
        ' it only on request, and it orders the rows by name only.
        sqlQuery = "SELECT codigo_forma_pagoventa,forma_pagoventa,abreviado, imagen , ISNULL(flag_tarjeta_debito,'N') AS flag_tarjeta_debito,ISNULL(flag_tarjeta_credito,'N') AS flag_tarjeta_credito FROM m_forma_pagoventa WITH (NOLOCK) WHERE ISNULL(codigo_estado,'01')='01' AND ISNULL(flag_credito,'N')='S' and CODIGO_FORMA_PAGOVENTA<>'011' ORDER BY forma_pagoventa"
        Dim sqlDatabase As New SqlDatabase(Conexion())
        cmd = sqlDatabase.GetSqlStringCommand(sqlQuery)
        Dim dt As DataTable
        dt = New DataTable
        Dim tempColumn As New DataColumn()
        Try
            cmd.CommandTimeout = 100000000

            ' The DataTable created above is discarded; the result set's own table replaces it.
            dt = sqlDatabase.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Overload that builds the same card list from pieces. It also adds flag_solicita_ap and lets
    ''' the caller drop the image column or add a condition.
    ''' </summary>
    Public Function Listar_Todos_Tarjetas_Credito(flag_imagen As String, Optional filtro As String = "") As DataTable
        Dim sqlQuery As String
        Dim cmd As DbCommand
        sqlQuery = "SELECT codigo_forma_pagoventa,forma_pagoventa,abreviado, "
        ' Any non-empty flag_imagen, whatever its value, adds the imagen column. Passing "" omits
        ' it, so callers that read "imagen" must pass a non-empty value.
        If flag_imagen <> "" Then
            sqlQuery += "imagen, "
        Else
        End If
        sqlQuery += "ISNULL(flag_tarjeta_debito,'N') AS flag_tarjeta_debito,ISNULL(flag_tarjeta_credito,'N') AS flag_tarjeta_credito, ISNULL(flag_solicita_ap,'N') AS flag_solicita_ap " _
                    & "FROM m_forma_pagoventa WITH (NOLOCK) " _
                    & "WHERE ISNULL(codigo_estado,'01')='01' " _
                    & "AND ISNULL(flag_credito,'N')='S' and CODIGO_FORMA_PAGOVENTA<>'011' "
        ' filtro is appended to the WHERE clause as raw SQL after " and ". It must be a complete
        ' condition on m_forma_pagoventa columns, for example "flag_tarjeta_debito='S'".
        If filtro <> "" Then
            sqlQuery += " and " & filtro
        End If
        ' Ordinal 1 is codigo_forma_pagoventa, so rows sort by code first. forma_pagoventa only
        ' breaks ties between equal codes.
        sqlQuery += " ORDER BY 1, forma_pagoventa"

        Dim sqlDatabase As New SqlDatabase(Conexion())
        cmd = sqlDatabase.GetSqlStringCommand(sqlQuery)
        Dim dt As DataTable
        dt = New DataTable
        Dim tempColumn As New DataColumn()
        Try
            cmd.CommandTimeout = 100000000

            dt = sqlDatabase.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function Listar_Todos_Cheques() As DataTable
        Dim sqlQuery As String
        Dim cmd As DbCommand
        ' Keeps rows whose flag_cheque is 'S', treating a NULL codigo_estado as '01', ordered by
        ' name.
        sqlQuery = "SELECT codigo_forma_pagoventa,forma_pagoventa,abreviado FROM m_forma_pagoventa with (nolock) WHERE ISNULL(codigo_estado,'01')='01' AND ISNULL(flag_cheque,'N')='S' ORDER BY forma_pagoventa"
        Dim sqlDatabase As New SqlDatabase(Conexion())
        cmd = sqlDatabase.GetSqlStringCommand(sqlQuery)
        Dim dt As DataTable
        dt = New DataTable
        Dim tempColumn As New DataColumn()
        Try
            cmd.CommandTimeout = 100000000

            dt = sqlDatabase.ExecuteDataSet(cmd).Tables(0)

            ' Appends an Object-typed "imagen" column to the loaded table. Existing rows get
            ' DBNull in it, so the result has the same imagen column as the card lists without
            ' reading images from the database.
            tempColumn = New DataColumn()
            tempColumn.DataType = Type.GetType("System.Object")
            tempColumn.ColumnName = "imagen"
            dt.Columns.Add(tempColumn)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new payment form and returns its generated code, or "" when the audit step fails
    ''' or the insert does not affect exactly one row. In both of those cases the transaction is
    ''' rolled back.
    ''' </summary>
    Public Function Nuevo(ByVal BE As BusinessEntities.FormaPagoComercial_BE) As String
        Dim sqlQuery As String
        Dim sqlQuery1 As String
        Dim cmd As DbCommand
        Dim Codigo_Forma_PagoVenta As String
        Dim cod As Double

        Dim sqlDatabase As New SqlDatabase(Conexion())
        sqlQuery = ""
        Codigo_Forma_PagoVenta = ""

        Try
            Using oConnection As DbConnection = sqlDatabase.CreateConnection
                oConnection.Open()
                Dim oTransaction As DbTransaction = oConnection.BeginTransaction
                Try

                    ' A BE without an audit id gets a new one created inside this transaction. The
                    ' id is written back into BE and stays there even if the transaction is later
                    ' rolled back.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FORMA_PAGOVENTA", oTransaction)
                    End If

                    ' The insert runs only if an audit id was obtained and the audit movement
                    ' (action 1) was recorded. Otherwise control falls through to the rollback
                    ' below.
                    If BE.IdAuditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Forma_PagoVenta, oTransaction) = True Then

                            ' Reads the highest code by its numeric value, so '010' beats '009'
                            ' even though both are strings. The query runs on the open
                            ' transaction.
                            sqlQuery = "SELECT TOP 1 CAST(codigo_forma_pagoventa AS INT) AS codigo_forma_pagoventa FROM m_forma_pagoventa with (nolock) ORDER BY CAST(codigo_forma_pagoventa AS INT) DESC"

                            cmd = sqlDatabase.GetSqlStringCommand(sqlQuery)
                            cmd.CommandTimeout = 100000000

                            Using dr As DbDataReader = sqlDatabase.ExecuteReader(cmd, oTransaction)
                                If dr.HasRows Then
                                    While dr.Read = True
                                        ' The next code is the maximum plus one, padded to at
                                        ' least three digits. For example, a maximum of 7 gives
                                        ' "008" and 123 gives "124", while 999 gives "1000", which
                                        ' has four characters. TOP 1 means the loop body runs
                                        ' once.
                                        cod = Val(dr("codigo_forma_pagoventa")) + 1
                                        Codigo_Forma_PagoVenta = cod.ToString("000")
                                    End While
                                Else
                                    ' An empty table yields "000" rather than "001".
                                    Codigo_Forma_PagoVenta = "000"
                                End If
                            End Using

                            cmd.Dispose()

                            '-- Nuevo Registro
                            sqlQuery1 = "INSERT INTO m_forma_pagoventa" & _
                                    " (codigo_forma_pagoventa,forma_pagoventa,abreviado,flag_efectivo,flag_credito,flag_notacredito,flag_canje,flag_pagocredito,flag_vale,flag_cheque,flag_solicita_ap,flag_gift_card,codigo_estado,flag_tarjeta_debito,flag_tarjeta_credito,cheque_dias,flag_venta_personal,idauditoria,imagen )" & _
                                    " VALUES ('" & Codigo_Forma_PagoVenta & "',@forma_pagoventa,@abreviado,@flag_efectivo,@flag_credito,@flag_notacredito," & _
                                    "@flag_canje,@flag_pagocredito,@flag_vale,@flag_cheque,@flag_solicita_ap,@flag_gift_card,'01',@flag_tarjeta_debito,@flag_tarjeta_credito,@cheque_dias,@flag_venta_personal,@idauditoria,@1)"

                            cmd = sqlDatabase.GetSqlStringCommand(sqlQuery1)

                            cmd.CommandTimeout = 100000000

                            ' Null strings on BE are sent as "" rather than NULL. Flags left unset
                            ' are therefore stored as empty strings, not 'N'.
                            sqlDatabase.AddInParameter(cmd, "@forma_pagoventa", DbType.String, If(BE.Forma_PagoVenta, ""))
                            sqlDatabase.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_efectivo", DbType.String, If(BE.Flag_Efectivo, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_credito", DbType.String, If(BE.Flag_Credito, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_notacredito", DbType.String, If(BE.Flag_NotaCredito, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_canje", DbType.String, If(BE.Flag_Canje, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_pagocredito", DbType.String, If(BE.Flag_PagoCredito, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_vale", DbType.String, If(BE.Flag_Vale, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_cheque", DbType.String, If(BE.Flag_Cheque, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_solicita_ap", DbType.String, If(BE.Flag_Solicita_AP, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_gift_card", DbType.String, If(BE.Flag_Gift_Card, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_tarjeta_debito", DbType.String, If(BE.Flag_Tarjeta_Debito, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_tarjeta_credito", DbType.String, If(BE.Flag_Tarjeta_Credito, ""))
                            sqlDatabase.AddInParameter(cmd, "@cheque_dias", DbType.Int32, BE.Cheque_Dias)
                            sqlDatabase.AddInParameter(cmd, "@flag_venta_personal", DbType.String, If(BE.Flag_Venta_Personal, ""))
                            sqlDatabase.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)

                            ' The image is bound as a SqlClient parameter of type SqlDbType.Image.
                            ' AddInParameter takes only a generic DbType.
                            Dim imageparam As New SqlClient.SqlParameter("@1", SqlDbType.Image)
                            cmd.Parameters.Add(imageparam)

                            ' A BE without an image stores NULL. Actualiza behaves differently and
                            ' stores a generated placeholder.
                            cmd.Parameters("@1").Value = IIf(IsNothing(BE.Imagen), DBNull.Value, BE.Imagen)

                            ' Commits and returns the code only when exactly one row was inserted.
                            If sqlDatabase.ExecuteNonQuery(cmd, oTransaction) = 1 Then
                                oTransaction.Commit()
                                Return Codigo_Forma_PagoVenta
                            End If
                        End If
                    End If

                    oTransaction.Rollback()
                    Return ""

                Catch ex As Exception
                    ' Any failure inside the transaction rolls it back before rethrowing, so no
                    ' audit rows or insert from this call remain.
                    oTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads one payment form by code. The result is never Nothing: when no row matches, the
    ''' returned entity has Codigo_Forma_PagoVenta set to "", which callers can test.
    ''' </summary>
    Public Function Obtener(ByVal Codigo_Forma_PagoVenta As String) As BusinessEntities.FormaPagoComercial_BE
        Dim sqlQuery As String
        Dim cmd As DbCommand

        sqlQuery = "SELECT codigo_forma_pagoventa,forma_pagoventa,abreviado,flag_efectivo,flag_credito,flag_notacredito,flag_canje,flag_pagocredito,flag_vale,flag_cheque,flag_gift_card,flag_tarjeta_debito,flag_tarjeta_credito,cheque_dias,flag_venta_personal,idauditoria,imagen, flag_solicita_ap FROM m_forma_pagoventa with (nolock) WHERE codigo_forma_pagoventa=@codigo_forma_pagoventa "


        Dim sqlDatabase As New SqlDatabase(Conexion())
        cmd = sqlDatabase.GetSqlStringCommand(sqlQuery)
        ' A Nothing code is sent as "", which matches no row unless a row has an empty code.
        sqlDatabase.AddInParameter(cmd, "@codigo_forma_pagoventa", DbType.String, If(Codigo_Forma_PagoVenta, ""))
        Dim obj As New BusinessEntities.FormaPagoComercial_BE()
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = sqlDatabase.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read = True
                        ' DBNull columns map to defaults: "" for texts, "N" for flags, 0 for
                        ' cheque_dias and idauditoria, and Nothing for imagen. IIf evaluates both
                        ' branches, but reading dr(...) does not throw on DBNull, so this is
                        ' harmless.
                        obj.Codigo_Forma_PagoVenta = IIf(IsDBNull(dr("codigo_forma_pagoventa")), "", dr("codigo_forma_pagoventa"))
                        obj.Forma_PagoVenta = IIf(IsDBNull(dr("forma_pagoventa")), "", dr("forma_pagoventa"))
                        obj.Abreviado = IIf(IsDBNull(dr("abreviado")), "", dr("abreviado"))
                        obj.Flag_Efectivo = IIf(IsDBNull(dr("flag_efectivo")), "N", dr("flag_efectivo"))
                        obj.Flag_Credito = IIf(IsDBNull(dr("flag_credito")), "N", dr("flag_credito"))
                        obj.Flag_NotaCredito = IIf(IsDBNull(dr("flag_notacredito")), "N", dr("flag_notacredito"))
                        obj.Flag_Canje = IIf(IsDBNull(dr("flag_canje")), "N", dr("flag_canje"))
                        obj.Flag_PagoCredito = IIf(IsDBNull(dr("flag_pagocredito")), "N", dr("flag_pagocredito"))
                        obj.Flag_Vale = IIf(IsDBNull(dr("flag_vale")), "N", dr("flag_vale"))
                        obj.Flag_Cheque = IIf(IsDBNull(dr("flag_cheque")), "N", dr("flag_cheque"))
                        obj.Flag_Gift_Card = IIf(IsDBNull(dr("flag_gift_card")), "N", dr("flag_gift_card"))
                        obj.Flag_Tarjeta_Debito = IIf(IsDBNull(dr("flag_tarjeta_debito")), "N", dr("flag_tarjeta_debito"))
                        obj.Flag_Tarjeta_Credito = IIf(IsDBNull(dr("flag_tarjeta_credito")), "N", dr("flag_tarjeta_credito"))
                        obj.Cheque_Dias = IIf(IsDBNull(dr("cheque_dias")), 0, dr("cheque_dias"))
                        obj.Flag_Venta_Personal = IIf(IsDBNull(dr("flag_venta_personal")), "N", dr("flag_venta_personal"))
                        obj.IdAuditoria = IIf(IsDBNull(dr("idauditoria")), 0, dr("idauditoria"))
                        obj.Imagen = IIf(IsDBNull(dr("imagen")), Nothing, dr("imagen"))
                        obj.Flag_Solicita_AP = IIf(IsDBNull(dr("flag_solicita_ap")), "N", dr("flag_solicita_ap"))

                    End While
                    ' If several rows shared the code, the fields from the last row read would
                    ' win.
                    Return obj
                End If
            End Using
            ' Only reached when no row matched. The entity then holds constructor defaults apart
            ' from the emptied code.
            obj.Codigo_Forma_PagoVenta = ""
            Return obj
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates every editable column of the row identified by BE.Codigo_Forma_PagoVenta.
    ''' codigo_estado and the code itself are not changed. Returns True only when exactly one row
    ''' was updated and committed, and False after a rollback otherwise.
    ''' </summary>
    Public Function Actualiza(ByVal BE As BusinessEntities.FormaPagoComercial_BE) As Boolean
        Dim sqlQuery As String
        Dim cmd As DbCommand

        sqlQuery = ""

        Dim sqlDatabase As New SqlDatabase(Conexion())

        Try
            Using oConnection As DbConnection = sqlDatabase.CreateConnection
                oConnection.Open()
                Dim oTransaction As DbTransaction = oConnection.BeginTransaction
                Try

                    ' Same audit handling as Nuevo. A missing audit id is created in this
                    ' transaction and kept on BE.
                    If BE.IdAuditoria = 0 Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FORMA_PAGOVENTA", oTransaction)
                    End If

                    If BE.IdAuditoria > 0 Then
                        ' The audit movement is recorded with action 2, where Nuevo passes 1.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Forma_PagoVenta, oTransaction) = True Then

                            sqlQuery = "UPDATE m_forma_pagoventa SET forma_pagoventa=@forma_pagoventa,abreviado=@abreviado,flag_efectivo=@flag_efectivo,flag_credito=@flag_credito,flag_notacredito=@flag_notacredito,flag_canje=@flag_canje,flag_pagocredito=@flag_pagocredito,flag_solicita_ap=@flag_solicita_ap,flag_vale=@flag_vale,flag_cheque=@flag_cheque,flag_gift_card=@flag_gift_card,flag_tarjeta_debito=@flag_tarjeta_debito,flag_tarjeta_credito=@flag_tarjeta_credito,cheque_dias=@cheque_dias,flag_venta_personal=@flag_venta_personal,idauditoria=@idauditoria, imagen=@1 WHERE codigo_forma_pagoventa=@codigo_forma_pagoventa"

                            cmd = sqlDatabase.GetSqlStringCommand(sqlQuery)
                            cmd.CommandTimeout = 100000000

                            sqlDatabase.AddInParameter(cmd, "@forma_pagoventa", DbType.String, If(BE.Forma_PagoVenta, ""))
                            sqlDatabase.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_efectivo", DbType.String, If(BE.Flag_Efectivo, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_credito", DbType.String, If(BE.Flag_Credito, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_notacredito", DbType.String, If(BE.Flag_NotaCredito, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_canje", DbType.String, If(BE.Flag_Canje, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_pagocredito", DbType.String, If(BE.Flag_PagoCredito, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_solicita_ap", DbType.String, If(BE.Flag_Solicita_AP, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_vale", DbType.String, If(BE.Flag_Vale, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_cheque", DbType.String, If(BE.Flag_Cheque, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_gift_card", DbType.String, If(BE.Flag_Gift_Card, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_tarjeta_debito", DbType.String, If(BE.Flag_Tarjeta_Debito, ""))
                            sqlDatabase.AddInParameter(cmd, "@flag_tarjeta_credito", DbType.String, If(BE.Flag_Tarjeta_Credito, ""))
                            sqlDatabase.AddInParameter(cmd, "@cheque_dias", DbType.Int32, BE.Cheque_Dias)
                            sqlDatabase.AddInParameter(cmd, "@flag_venta_personal", DbType.String, If(BE.Flag_Venta_Personal, ""))
                            sqlDatabase.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            ' A code that matches no row makes ExecuteNonQuery return 0, which
                            ' leads to the rollback and False below.
                            sqlDatabase.AddInParameter(cmd, "@codigo_forma_pagoventa", DbType.String, If(BE.Codigo_Forma_PagoVenta, ""))

                            Dim imageparam As New SqlClient.SqlParameter("@1", SqlDbType.Image)
                            cmd.Parameters.Add(imageparam)

                            Dim img As Bitmap
                            Dim MemoryStream As System.IO.MemoryStream
                            Dim img1 As Image

                            ' Builds the JPEG bytes of a blank 1x1 bitmap to use when BE has no
                            ' image. After an update, imagen is therefore never NULL, unlike a row
                            ' inserted by Nuevo without an image.
                            img = New System.Drawing.Bitmap(1, 1)
                            img1 = img
                            MemoryStream = New System.IO.MemoryStream
                            img1.Save(MemoryStream, System.Drawing.Imaging.ImageFormat.Jpeg)

                            Dim TheByte() As Byte
                            TheByte = MemoryStream.ToArray()
                            ' The stream and bitmap are disposed once their bytes are copied,
                            ' because ToArray returns an independent array.
                            MemoryStream.Dispose()
                            img.Dispose()

                            ' IIf evaluates both arguments, so the placeholder bytes above are
                            ' built even when BE.Imagen is used.
                            cmd.Parameters("@1").Value = IIf(IsNothing(BE.Imagen), TheByte, BE.Imagen)

                            If sqlDatabase.ExecuteNonQuery(cmd, oTransaction) = 1 Then
                                oTransaction.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit id is 0 or negative, the movement was not recorded,
                    ' or the update did not affect exactly one row.
                    oTransaction.Rollback()
                    Return False
                Catch ex As Exception
                    oTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataTable typed as Object. It holds the code, name and abbreviation of rows with
    ''' codigo_estado '01' or NULL, ordered by name.
    ''' </summary>
    Public Function Lista_CB() As Object
        Dim sqlQuery As String
        Dim cmd As DbCommand
        sqlQuery = "SELECT codigo_forma_pagoventa,forma_pagoventa,abreviado FROM m_forma_pagoventa with (nolock) WHERE ISNULL(codigo_estado,'01')='01' ORDER BY forma_pagoventa"
        Dim sqlDatabase As New SqlDatabase(Conexion())
        cmd = sqlDatabase.GetSqlStringCommand(sqlQuery)
        Try
            cmd.CommandTimeout = 100000000
            Dim ds As DataSet = sqlDatabase.ExecuteDataSet(cmd)
            Dim dt As DataTable = ds.Tables(0)
            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the code and name for one code. The table is empty when the code does not exist or
    ''' its codigo_estado is not exactly '01'. A Nothing argument is sent as "".
    ''' </summary>
    Public Function ObtenerFormaPago(strcodigo_forma_pagoventa As String) As DataTable
        Dim sqlQuery As String
        Dim cmd As DbCommand
        sqlQuery = "SELECT codigo_forma_pagoventa, forma_pagoventa FROM m_forma_pagoventa with (nolock)  where codigo_estado='01' and codigo_forma_pagoventa =@codigo_forma_pagoventa"
        Dim sqlDatabase As New SqlDatabase(Conexion())
        cmd = sqlDatabase.GetSqlStringCommand(sqlQuery)
        sqlDatabase.AddInParameter(cmd, "@codigo_forma_pagoventa", DbType.String, If(strcodigo_forma_pagoventa, ""))
        Try
            cmd.CommandTimeout = 100000000
            Dim a = sqlDatabase.ExecuteDataSet(cmd)
            Return a.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same two columns for every row whose codigo_estado is exactly '01'. No ORDER BY is given, so
    ''' row order is not guaranteed.
    ''' </summary>
    Public Function ObtenerFormaPagos() As DataTable
        Dim sqlQuery As String
        Dim cmd As DbCommand
        sqlQuery = "SELECT codigo_forma_pagoventa, forma_pagoventa FROM m_forma_pagoventa with (nolock)  where codigo_estado='01' "
        Dim sqlDatabase As New SqlDatabase(Conexion())
        cmd = sqlDatabase.GetSqlStringCommand(sqlQuery)
        Try
            cmd.CommandTimeout = 100000000
            Dim a = sqlDatabase.ExecuteDataSet(cmd)
            Return a.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
