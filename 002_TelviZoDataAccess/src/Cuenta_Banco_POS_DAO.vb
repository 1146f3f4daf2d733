Imports System.Configuration
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
''' <summary>
''' Reads and writes cash-register accounts stored in m_cuenta_banco under bank code '000', for the
''' company named by the codigo_empresa app setting. Each shared method builds its own SqlDatabase
''' from General.Conexion, so the methods share no state and can be called in any order.
''' Listar_Todos and Obtener read rows. Nuevo computes the next account code and inserts inside one
''' transaction, and Actualiza rewrites one row by its code. Lista_CB reads a joined view filtered
''' by the idempresa and idsucursal settings and numbers the rows for a combo box. Every failure is
''' rethrown as a new Exception that carries only the original message.
''' </summary>
Public Class Cuenta_Banco_POS_DAO

#Region "Listar Todos"
    Public Shared Function Listar_Todos() As DataTable
        Dim strsql As String
        ' Only rows with flag_pos='S' are listed, which includes every account Nuevo creates.
        ' There is no ORDER BY, so rows come back in whatever order the server returns them.
        strsql = "SELECT cuenta_banco,descripcion,serie_impresora,serie_documento,numero_actual,nombre_pc_caja,puerto_impresion,codigo_estado,flag_touch_panel from m_cuenta_banco WHERE codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND codigo_banco='000' AND flag_pos='S' "
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Try
            ' CommandTimeout is in seconds, so this value puts practically no time limit on the
            ' query.
            command.CommandTimeout = 100000000
            ' Only the first table of the DataSet is used. An empty result still gives a table
            ' with the selected columns and no rows.
            Return db.ExecuteDataSet(command).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Nuevo"
    ''' <summary>
    ''' Returns True when the insert affects exactly one row. The account code is computed here from
    ''' existing rows, so any value in BE.Cuenta_Banco is ignored.
    ''' </summary>
    Public Shared Function Nuevo(BE As Cuenta_Banco_POS_BE) As Boolean
        Dim strSql As String
        ' UPDLOCK with HOLDLOCK keeps update range locks until the transaction ends, so the same
        ' read from a concurrent call waits rather than seeing the same highest code. Casting to
        ' INT makes the sort numeric, so '010' ranks above '009'. The lookup covers every account
        ' under bank '000', not only POS ones.
        strSql = "SELECT TOP 1 CAST(cuenta_banco AS INT) AS cuenta_banco FROM m_cuenta_banco WITH (UPDLOCK, HOLDLOCK) WHERE codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND codigo_banco='000' ORDER BY CAST(cuenta_banco AS INT) DESC"
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strSql)
        Dim Cuenta_Banco_Real As String = ""
        Try
            command.CommandTimeout = 100000000
            Using conn As DbConnection = db.CreateConnection()
                conn.Open()
                Using tran As DbTransaction = conn.BeginTransaction()
                    'Ejecuta la consulta
                    Using dr As DbDataReader = db.ExecuteReader(command, tran)
                        If dr.HasRows Then
                            While dr.Read
                                ' TOP 1 means the loop runs at most once. For example, a highest
                                ' code of 41 gives 42, formatted '042', and 7 gives '008'; a
                                ' highest of 999 gives the four-character '1000'.
                                Cuenta_Banco_Real = (Val(dr("cuenta_banco")) + 1).ToString("000")
                            End While
                        Else
                            Cuenta_Banco_Real = "001" 'se inicia en 001
                        End If
                    End Using
                    ' The reader has already been closed by its Using block, which must happen
                    ' before the insert can run on the same connection and transaction.
                    strSql = ""
                    command.Dispose()
                    'Crea la sentencia SQL
                    strSql = "INSERT INTO m_cuenta_banco " &
                            "(" &
                            "codigo_empresa,codigo_banco,cuenta_banco,descripcion,serie_impresora,serie_documento,numero_actual,nombre_pc_caja," &
                            "puerto_impresion,codigo_estado,flag_touch_panel,flag_recibo,flag_chequera,caja_pos,flag_pos,flag_caja_chica,flag_cheque_gerencia,fecha_creacion,usuario_creacion,maquina_creacion) " &
                            "VALUES " &
                            "('" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "'," &
                            "'000'," &
                            "'" & Cuenta_Banco_Real & "',@descripcion,@serie_impresora,@serie_documento," &
                            "@numero_actual,@nombre_pc_caja,@puerto_impresion,@codigo_estado,@flag_touch_panel," &
                            "'S','N','S','S','S','N','" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina & "')"
                    'Crea el objeto command
                    command = db.GetSqlStringCommand(strSql)
                    ' Text values fall back to an empty string when BE leaves them Nothing, so
                    ' these parameters never write NULL. The fixed literals after the placeholders
                    ' set flag_recibo 'S', flag_chequera 'N', caja_pos 'S', flag_pos 'S',
                    ' flag_caja_chica 'S' and flag_cheque_gerencia 'N'.
                    db.AddInParameter(command, "@descripcion", DbType.String, If(BE.Descripcion, ""))
                    db.AddInParameter(command, "@serie_impresora", DbType.String, If(BE.Serie_Impresora, ""))
                    db.AddInParameter(command, "@serie_documento", DbType.String, If(BE.Serie_Documento, ""))
                    ' Numero_Actual is passed as Int32 with no fallback value.
                    db.AddInParameter(command, "@numero_actual", DbType.Int32, BE.Numero_Actual)
                    db.AddInParameter(command, "@nombre_pc_caja", DbType.String, If(BE.Nombre_PC_Caja, ""))
                    db.AddInParameter(command, "@puerto_impresion", DbType.String, If(BE.Puerto_Impresion, ""))
                    db.AddInParameter(command, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
                    db.AddInParameter(command, "@flag_touch_panel", DbType.String, If(BE.Flag_Touch_Panel, ""))
                    command.CommandTimeout = 100000000
                    'Ejecuta la sentencia SQL
                    Dim Resultado As Boolean = (db.ExecuteNonQuery(command, tran) = 1)
                    ' Committing releases the locks taken by the code lookup. If the insert
                    ' throws, the transaction is disposed without a commit and rolls back, so no
                    ' code is used up.
                    tran.Commit()
                    Return Resultado
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Obtener"
    ''' <summary>
    ''' Always returns an object and never Nothing. When no row matches, Cuenta_Banco is set to an
    ''' empty string, which marks the absence. Unlike Listar_Todos, there is no flag_pos filter, so
    ''' non-POS accounts under bank '000' are returned too.
    ''' </summary>
    Public Shared Function Obtener(Cuenta_Banco As String) As Cuenta_Banco_POS_BE
        Dim strSql As String = "SELECT cuenta_banco,descripcion,serie_impresora,serie_documento,numero_actual,nombre_pc_caja,puerto_impresion,codigo_estado,flag_touch_panel " &
        "FROM m_cuenta_banco WHERE codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND codigo_banco='000' AND cuenta_banco=@cuenta_banco "
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strSql)
        db.AddInParameter(command, "@cuenta_banco", DbType.String, If(Cuenta_Banco, ""))
        Dim Cuenta_Banco_BE As New Cuenta_Banco_POS_BE
        Try
            command.CommandTimeout = 100000000
            'Ejecuta la consulta
            Using dr As DbDataReader = db.ExecuteReader(command)
                If dr.HasRows Then
                    While dr.Read
                        ' DBNull columns become an empty string, or 0 for numero_actual. If
                        ' several rows matched, the last row read would win.
                        Cuenta_Banco_BE.Cuenta_Banco = IIf(IsDBNull(dr("cuenta_banco")), "", dr("cuenta_banco"))
                        Cuenta_Banco_BE.Descripcion = IIf(IsDBNull(dr("descripcion")), "", dr("descripcion"))
                        Cuenta_Banco_BE.Serie_Impresora = IIf(IsDBNull(dr("serie_impresora")), "", dr("serie_impresora"))
                        Cuenta_Banco_BE.Serie_Documento = IIf(IsDBNull(dr("serie_documento")), "", dr("serie_documento"))
                        Cuenta_Banco_BE.Numero_Actual = IIf(IsDBNull(dr("numero_actual")), 0, dr("numero_actual"))
                        Cuenta_Banco_BE.Nombre_PC_Caja = IIf(IsDBNull(dr("nombre_pc_caja")), "", dr("nombre_pc_caja"))
                        Cuenta_Banco_BE.Puerto_Impresion = IIf(IsDBNull(dr("puerto_impresion")), "", dr("puerto_impresion"))
                        Cuenta_Banco_BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                        Cuenta_Banco_BE.Flag_Touch_Panel = IIf(IsDBNull(dr("flag_touch_panel")), "", dr("flag_touch_panel"))
                    End While
                    Return Cuenta_Banco_BE
                End If
            End Using
            Cuenta_Banco_BE.Cuenta_Banco = ""
            Return Cuenta_Banco_BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Actualizar"
    ''' <summary>
    ''' Updates only the row whose code equals BE.Cuenta_Banco for this company and bank '000', and
    ''' returns False when no row matches. The code itself, the flags set by Nuevo and the creation
    ''' audit columns stay unchanged. The update audit columns are stamped with the current time,
    ''' the usuario_id setting and the machine.
    ''' </summary>
    Public Shared Function Actualiza(BE As Cuenta_Banco_POS_BE) As Boolean
        Dim strSql As String = "UPDATE m_cuenta_banco SET descripcion=@descripcion,serie_impresora=@serie_impresora,serie_documento=@serie_documento,numero_actual=@numero_actual,nombre_pc_caja=@nombre_pc_caja," &
        "puerto_impresion=@puerto_impresion,codigo_estado=@codigo_estado,flag_touch_panel=@flag_touch_panel,fecha_actualiza='" & Definiciones.MiFecha(Now) & "',usuario_actualiza='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "',maquina_actualiza='" & Definiciones.Maquina & "' " &
        "WHERE codigo_empresa='" & System.Configuration.ConfigurationManager.AppSettings("codigo_empresa") & "' AND codigo_banco='000' AND cuenta_banco=@cuenta_banco "
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strSql)
        db.AddInParameter(command, "@descripcion", DbType.String, If(BE.Descripcion, ""))
        db.AddInParameter(command, "@serie_impresora", DbType.String, If(BE.Serie_Impresora, ""))
        db.AddInParameter(command, "@serie_documento", DbType.String, If(BE.Serie_Documento, ""))
        db.AddInParameter(command, "@numero_actual", DbType.Int32, BE.Numero_Actual)
        db.AddInParameter(command, "@nombre_pc_caja", DbType.String, If(BE.Nombre_PC_Caja, ""))
        db.AddInParameter(command, "@puerto_impresion", DbType.String, If(BE.Puerto_Impresion, ""))
        db.AddInParameter(command, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        db.AddInParameter(command, "@flag_touch_panel", DbType.String, If(BE.Flag_Touch_Panel, ""))
        db.AddInParameter(command, "@cuenta_banco", DbType.String, If(BE.Cuenta_Banco, ""))
        Try
            command.CommandTimeout = 100000000
            'Ejecuta la sentencia SQL
            Return (db.ExecuteNonQuery(command) = 1)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "ListadoParaComboBox"
    ''' <summary>
    ''' Unlike the other methods, this one reads m_cuentabanco with currency and bank joins. It
    ''' filters by the idempresa and idsucursal settings instead of codigo_empresa and covers active
    ''' accounts of every bank, not only '000'. The declaration leaves the return type as Object,
    ''' but the value is a DataTable.
    ''' </summary>
    Public Shared Function Lista_CB(Flag_Todos As Boolean, Filtro As String)
        Dim strsql As String
        ' For POS or bank-'000' accounts, descripcion is the currency abbreviation plus the
        ' description; for other accounts, caja_banco goes in front as well. Under SQL Server's
        ' default null concatenation, a missing joined row makes that text NULL.
        strsql = "SELECT a.codigo_banco,a.cuenta_banco,descripcion=CASE WHEN a.flag_pos='S' OR a.codigo_banco='000' THEN (b.abreviado + ' ' + a.descripcion) ELSE (c.caja_banco + ' ' + b.abreviado + ' ' + a.descripcion) END,a.serie_impresora,a.flag_touch_panel,a.puerto_impresion,ISNULL(a.nombre_pc_caja,'') AS nombre_pc_caja,a.codigo_moneda,c.caja_banco, a.descripcion AS cuenta_banco_desc ,serie_documento=isnull(serie_documento,0),numero_actual=isnull(numero_actual,0) , observacion_documentos=isnull(observacion_documentos,'')" &
        "FROM m_cuentabanco a with (nolock) LEFT JOIN m_moneda b with (nolock) ON a.codigo_moneda=b.codigo_moneda LEFT JOIN m_cajabanco c with (nolock) ON a.codigo_banco=c.codigo_banco WHERE a.codigo_estado='01' AND a.idempresa='" & System.Configuration.ConfigurationManager.AppSettings("idempresa") & "' and idsucursal = '" & System.Configuration.ConfigurationManager.AppSettings("idsucursal") & "' "
        ' Filtro is appended as given after AND, so it must be a complete condition on these
        ' aliases, for example "a.flag_pos='S'". An empty string adds nothing.
        If Filtro <> "" Then strsql = strsql & "AND " & Filtro
        Dim db As New SqlDatabase(General.Conexion)
        Dim command As DbCommand = db.GetSqlStringCommand(strsql)
        Dim tabla As New DataTable
        Dim Columna As New DataColumn
        Dim indice As Integer = 0
        Try
            command.CommandTimeout = 100000000
            tabla = db.ExecuteDataSet(command).Tables(0)
            ' The indice column numbers rows from 1 in the order they were returned, so three rows
            ' get 1, 2 and 3.
            Columna = New DataColumn
            Columna.DataType = System.Type.GetType("System.Int32")
            Columna.ColumnName = "indice"
            tabla.Columns.Add(Columna)
            ' AcceptChanges marks the rows as unchanged, so a later update through this table sees
            ' no pending edits.
            tabla.AcceptChanges()
            For Each fila As DataRow In tabla.Rows
                indice = indice + 1
                fila("indice") = indice
            Next
            tabla.AcceptChanges()
            ' The 'TODAS LAS CAJAS' row gets indice 0 and empty codes, but it is appended last, so
            ' it stays at the end unless the caller sorts by indice. Its other columns stay
            ' DBNull.
            If Flag_Todos Then
                Dim dr As DataRow = tabla.NewRow
                dr("indice") = 0
                dr("codigo_banco") = "" ' Codigo de caja
                dr("cuenta_banco") = "" ' Codigo de caja
                dr("descripcion") = "TODAS LAS CAJAS"
                tabla.Rows.Add(dr)
                tabla.AcceptChanges()
            End If
            Return (tabla)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

End Class
