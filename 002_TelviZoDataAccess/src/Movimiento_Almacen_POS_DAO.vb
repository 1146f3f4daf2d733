' Reads and writes warehouse movement definitions in table m_movimiento_almacenes through an
' Enterprise Library SqlDatabase built from BusinessEntities.General.Conexion. Listar_Todos
' returns every movement with related names resolved. Nuevo assigns the next numeric code and
' inserts, Obtener loads one movement into a Movimiento_Almacen_POS_BE, and Actualiza writes it
' back by code. Lista_CB feeds a selection list of active movements of one type. The class keeps
' no state; each method creates its own database object and command, and the audit date, user id
' and machine name are concatenated into the SQL text while every other value goes in as a
' parameter.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration

''' <summary>
''' Holds only Shared functions, so it is used without creating an instance.
''' </summary>
Public Class Movimiento_Almacen_POS_DAO
    Public Shared Function Listar_Todos() As DataTable
        ' The LEFT JOINs keep movements that have no type, inverse, mirror warehouse or mirror
        ' movement; those result columns then come back NULL. Aliases c and e join the same table
        ' back onto itself to turn the inverse and mirror codes into names. The company code from
        ' app settings is embedded as a literal, so a mirror warehouse is matched only within the
        ' configured company.
        Dim Sql As String = "SELECT a.codigo_movimiento,a.movimiento_almacen,a.codigo_estado," & _
                                  "b.descripcion AS tipo_movimiento_almacen,c.movimiento_almacen AS movimiento_inverso," & _
                                  "d.almacen AS almacen_espejo,e.movimiento_almacen AS movimiento_espejo " & _
                                  "FROM m_movimiento_almacenes a " & _
                                  "LEFT JOIN m_tipo_movimiento_almacenes b ON a.tipo_movimiento_almacen=b.tipo_movimiento_almacen " & _
                                  "LEFT JOIN m_movimiento_almacenes c ON a.codigo_movimiento_inverso=c.codigo_movimiento " & _
                                  "LEFT JOIN m_almacenes d ON a.codigo_almacen_espejo=d.codigo_almacen AND '" & ConfigurationManager.AppSettings("codigo_empresa") & "'=d.codigo_empresa " & _
                                  "LEFT JOIN m_movimiento_almacenes e ON a.codigo_movimiento_espejo=e.codigo_movimiento"
        Dim Db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        Try
            ' CommandTimeout is in seconds, so this value lets the query wait almost without
            ' limit.
            Cmd.CommandTimeout = 100000000
            Dim ds As DataSet = Db.ExecuteDataSet(Cmd)
            ' The single SELECT yields one result set, which is the first table of the DataSet.
            Return ds.Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message; the original
            ' exception type and stack are not attached, and the same pattern repeats in every
            ' method here.
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Nuevo(ByVal BE As BusinessEntities.Movimiento_Almacen_POS_BE) As Boolean
        Dim Sql As String
        Dim Codigo_Movimiento As String
        ' Casting to INT makes the ordering numeric, so "10" ranks above "9", where a text sort
        ' would put "9" first. A stored code that cannot convert to INT makes the query fail and
        ' surfaces through the Catch.
        Sql = "SELECT TOP 1 CAST(codigo_movimiento AS INT) AS codigo_movimiento FROM m_movimiento_almacenes " & _
                "ORDER BY CAST(codigo_movimiento AS INT) DESC"
        Dim Db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        Dim nu As Double
        Codigo_Movimiento = ""
        Try
            Cmd.CommandTimeout = 100000000
            Dim dr As DbDataReader = Db.ExecuteReader(Cmd)
            Try
                ' TOP 1 means the loop body runs at most once. For a highest code of 7 the result
                ' is "08"; for 99 it is "100", since the "00" format pads short numbers but never
                ' truncates. An empty table starts numbering at "01".
                If dr.HasRows Then
                    While dr.Read
                        nu = Val(dr("codigo_movimiento")) + 1
                        Codigo_Movimiento = nu.ToString("00")
                    End While
                Else
                    Codigo_Movimiento = "01"
                End If
            Finally
                ' The reader is closed before the INSERT runs, which frees the connection it was
                ' holding.
                If Not dr Is Nothing Then dr.Dispose()
            End Try

            Sql = ""
            ' The lookup command is released and the variable is reused for the INSERT below.
            Cmd.Dispose()

            ' The INSERT's column list and VALUES list must stay in the same order. Audit columns
            ' take the formatted current time, the configured user id and the machine name as
            ' literals; all other values are bound parameters.
            Sql = "INSERT INTO m_movimiento_almacenes " &
                "(codigo_movimiento,movimiento_almacen,abreviado,tipo_movimiento_almacen," &
                "codigo_movimiento_inverso,tipo_auxiliar,flag_auxiliar,flag_valorizar,flag_docref," &
                "codigo_estado,flag_transferencia,flag_conversion,codigo_movimiento_espejo," &
                "codigo_almacen_espejo,flag_cero,flag_sucursal,flag_automatico,flag_inverso_sucursal," &
                "flag_empresa_referencia,flag_ajuste,flag_transformaciones," &
                "fecha_creacion,usuario_creacion,maquina_creacion) VALUES (@codigo_movimiento,@movimiento_almacen," &
                "@abreviado,@tipo_movimiento_almacen," &
                "@codigo_movimiento_inverso," &
                "@tipo_auxiliar," &
                "@flag_auxiliar,@flag_valorizar,@flag_docref," &
                "@codigo_estado,@flag_transferencia,@flag_conversion," &
                "@codigo_movimiento_espejo," &
                "@codigo_almacen_espejo," &
                "@flag_cero,@flag_sucursal,@flag_automatico," &
                "@flag_inverso_sucursal,@flag_empresa_referencia," &
                "@flag_ajuste,@flag_transformaciones," &
                "'" & BusinessEntities.Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & BusinessEntities.Definiciones.Maquina & "')"
            Cmd = Db.GetSqlStringCommand(Sql)
            ' The code computed above is the one stored, so the caller's BE.Codigo_Movimiento is
            ' not used when inserting.
            Db.AddInParameter(Cmd, "@codigo_movimiento", DbType.String, Codigo_Movimiento)
            ' If(x, "") turns a Nothing property into an empty string, so these columns receive ""
            ' rather than NULL.
            Db.AddInParameter(Cmd, "@movimiento_almacen", DbType.String, If(BE.Movimiento_Almacen, ""))
            Db.AddInParameter(Cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
            Db.AddInParameter(Cmd, "@tipo_movimiento_almacen", DbType.String, If(BE.Tipo_Movimiento_Almacen, ""))
            ' For the optional references, an empty string is stored as NULL. VB compares Nothing
            ' as equal to "", so a Nothing property also becomes DBNull.Value here.
            Db.AddInParameter(Cmd, "@codigo_movimiento_inverso", DbType.String, IIf(BE.Codigo_Movimiento_Inverso = "", DBNull.Value, BE.Codigo_Movimiento_Inverso))
            Db.AddInParameter(Cmd, "@tipo_auxiliar", DbType.String, IIf(BE.Tipo_Auxiliar = "", DBNull.Value, BE.Tipo_Auxiliar))
            Db.AddInParameter(Cmd, "@flag_auxiliar", DbType.String, If(BE.Flag_Auxiliar, ""))
            Db.AddInParameter(Cmd, "@flag_valorizar", DbType.String, If(BE.Flag_Valorizar, ""))
            Db.AddInParameter(Cmd, "@flag_docref", DbType.String, If(BE.Flag_DocRef, ""))
            Db.AddInParameter(Cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
            Db.AddInParameter(Cmd, "@flag_transferencia", DbType.String, If(BE.Flag_Transferencia, ""))
            Db.AddInParameter(Cmd, "@flag_conversion", DbType.String, If(BE.Flag_Conversion, ""))
            Db.AddInParameter(Cmd, "@codigo_movimiento_espejo", DbType.String, IIf(BE.Codigo_Movimiento_Espejo = "", DBNull.Value, BE.Codigo_Movimiento_Espejo))
            Db.AddInParameter(Cmd, "@codigo_almacen_espejo", DbType.String, IIf(BE.Codigo_Almacen_Espejo = "", DBNull.Value, BE.Codigo_Almacen_Espejo))
            Db.AddInParameter(Cmd, "@flag_cero", DbType.String, If(BE.Flag_Cero, ""))
            Db.AddInParameter(Cmd, "@flag_sucursal", DbType.String, If(BE.Flag_Sucursal, ""))
            Db.AddInParameter(Cmd, "@flag_automatico", DbType.String, If(BE.Flag_Automatico, ""))
            Db.AddInParameter(Cmd, "@flag_inverso_sucursal", DbType.String, If(BE.Flag_Inverso_Sucursal, ""))
            Db.AddInParameter(Cmd, "@flag_empresa_referencia", DbType.String, If(BE.Flag_Empresa_Referencia, ""))
            Db.AddInParameter(Cmd, "@flag_ajuste", DbType.String, If(BE.Flag_Ajuste, ""))
            Db.AddInParameter(Cmd, "@flag_transformaciones", DbType.String, If(BE.Flag_Transformaciones, ""))
            Cmd.CommandTimeout = 100000000
            ' Returns True only when exactly one row was inserted.
            Return Db.ExecuteNonQuery(Cmd) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Obtener(ByVal Codigo_Movimiento As String) As BusinessEntities.Movimiento_Almacen_POS_BE
        Dim Sql As String = "SELECT codigo_movimiento,movimiento_almacen,abreviado,tipo_movimiento_almacen," & _
                                   "codigo_movimiento_inverso,tipo_auxiliar,flag_auxiliar,flag_valorizar,flag_docref," & _
                                   "codigo_estado,flag_transferencia,flag_conversion,codigo_movimiento_espejo," & _
                                   "codigo_almacen_espejo,flag_cero,flag_sucursal,flag_automatico,flag_inverso_sucursal," & _
                                   "flag_empresa_referencia,flag_ajuste,flag_transformaciones " & _
                            "FROM m_movimiento_almacenes " & _
                            "WHERE codigo_movimiento=@codigo_movimiento "
        Dim Db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        ' A Nothing code is searched as an empty string.
        Db.AddInParameter(Cmd, "@codigo_movimiento", DbType.String, If(Codigo_Movimiento, ""))
        Dim BE As New BusinessEntities.Movimiento_Almacen_POS_BE
        Try
            Cmd.CommandTimeout = 100000000
            Dim dr As DbDataReader = Db.ExecuteReader(Cmd)
            Try
                ' NULL columns are replaced with defaults: text and reference columns with "",
                ' flags with "N", and codigo_estado with "01", the same value Lista_CB uses to
                ' select active movements. If several rows matched, the last one read would win.
                If dr.HasRows Then
                    While dr.Read
                        BE.Codigo_Movimiento = IIf(IsDBNull(dr("codigo_movimiento")), "", dr("codigo_movimiento"))
                        BE.Movimiento_Almacen = IIf(IsDBNull(dr("movimiento_almacen")), "", dr("movimiento_almacen"))
                        BE.Abreviado = IIf(IsDBNull(dr("abreviado")), "", dr("abreviado"))
                        BE.Tipo_Movimiento_Almacen = IIf(IsDBNull(dr("tipo_movimiento_almacen")), "", dr("tipo_movimiento_almacen"))
                        BE.Codigo_Movimiento_Inverso = IIf(IsDBNull(dr("codigo_movimiento_inverso")), "", dr("codigo_movimiento_inverso"))
                        BE.Tipo_Auxiliar = IIf(IsDBNull(dr("tipo_auxiliar")), "", dr("tipo_auxiliar"))
                        BE.Flag_Auxiliar = IIf(IsDBNull(dr("flag_auxiliar")), "N", dr("flag_auxiliar"))
                        BE.Flag_Valorizar = IIf(IsDBNull(dr("flag_valorizar")), "N", dr("flag_valorizar"))
                        BE.Flag_DocRef = IIf(IsDBNull(dr("flag_docref")), "N", dr("flag_docref"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                        BE.Flag_Transferencia = IIf(IsDBNull(dr("flag_transferencia")), "N", dr("flag_transferencia"))
                        BE.Flag_Conversion = IIf(IsDBNull(dr("flag_conversion")), "N", dr("flag_conversion"))
                        BE.Codigo_Movimiento_Espejo = IIf(IsDBNull(dr("codigo_movimiento_espejo")), "", dr("codigo_movimiento_espejo"))
                        BE.Codigo_Almacen_Espejo = IIf(IsDBNull(dr("codigo_almacen_espejo")), "", dr("codigo_almacen_espejo"))
                        BE.Flag_Cero = IIf(IsDBNull(dr("flag_cero")), "N", dr("flag_cero"))
                        BE.Flag_Sucursal = IIf(IsDBNull(dr("flag_sucursal")), "N", dr("flag_sucursal"))
                        BE.Flag_Automatico = IIf(IsDBNull(dr("flag_automatico")), "N", dr("flag_automatico"))
                        BE.Flag_Inverso_Sucursal = IIf(IsDBNull(dr("flag_inverso_sucursal")), "N", dr("flag_inverso_sucursal"))
                        BE.Flag_Empresa_Referencia = IIf(IsDBNull(dr("flag_empresa_referencia")), "N", dr("flag_empresa_referencia"))
                        BE.Flag_Ajuste = IIf(IsDBNull(dr("flag_ajuste")), "N", dr("flag_ajuste"))
                        BE.Flag_Transformaciones = IIf(IsDBNull(dr("flag_transformaciones")), "N", dr("flag_transformaciones"))
                    End While
                    ' Returning inside the inner Try still runs the Finally, so the reader is
                    ' disposed.
                    Return BE
                End If
            Finally
                If Not dr Is Nothing Then dr.Dispose()
            End Try
            ' When no row matched, the returned entity carries an empty Codigo_Movimiento, which
            ' marks the not-found case.
            BE.Codigo_Movimiento = ""
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function Actualiza(ByVal BE As BusinessEntities.Movimiento_Almacen_POS_BE) As Boolean
        ' codigo_movimiento appears only in the WHERE clause, so an update can never change a
        ' movement's code. Together with Obtener, a NULL reference column reads as "" and is
        ' written back as NULL by the IIf calls below, so loading and saving an unchanged record
        ' keeps those columns NULL.
        Dim Sql As String = "UPDATE m_movimiento_almacenes " &
                            "SET movimiento_almacen=@movimiento_almacen," &
                            "abreviado=@abreviado," &
                            "tipo_movimiento_almacen=@tipo_movimiento_almacen," &
                            "codigo_movimiento_inverso=@codigo_movimiento_inverso," &
                            "tipo_auxiliar=@tipo_auxiliar," &
                            "flag_auxiliar=@flag_auxiliar," &
                            "flag_valorizar=@flag_valorizar," &
                            "flag_docref=@flag_docref," &
                            "codigo_estado=@codigo_estado," &
                            "flag_transferencia=@flag_transferencia," &
                            "flag_conversion=@flag_conversion," &
                            "codigo_movimiento_espejo=@codigo_movimiento_espejo," &
                            "codigo_almacen_espejo=@codigo_almacen_espejo," &
                            "flag_cero=@flag_cero," &
                            "flag_sucursal=@flag_sucursal," &
                            "flag_automatico=@flag_automatico," &
                            "flag_inverso_sucursal=@flag_inverso_sucursal," &
                            "flag_empresa_referencia=@flag_empresa_referencia," &
                            "flag_ajuste=@flag_ajuste," &
                            "flag_transformaciones=@flag_transformaciones," &
                            "fecha_actualiza='" & BusinessEntities.Definiciones.MiFecha(Now) & "'," &
                            "usuario_actualiza='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "'," &
                            "maquina_actualiza='" & BusinessEntities.Definiciones.Maquina & "' " &
                            "WHERE codigo_movimiento=@codigo_movimiento "
        ' Parameters are added in the order their placeholders appear, ending with the WHERE key.
        Dim Db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(Cmd, "@movimiento_almacen", DbType.String, If(BE.Movimiento_Almacen, ""))
        Db.AddInParameter(Cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
        Db.AddInParameter(Cmd, "@tipo_movimiento_almacen", DbType.String, If(BE.Tipo_Movimiento_Almacen, ""))
        Db.AddInParameter(Cmd, "@codigo_movimiento_inverso", DbType.String, IIf(BE.Codigo_Movimiento_Inverso = "", DBNull.Value, BE.Codigo_Movimiento_Inverso))
        Db.AddInParameter(Cmd, "@tipo_auxiliar", DbType.String, IIf(BE.Tipo_Auxiliar = "", DBNull.Value, BE.Tipo_Auxiliar))
        Db.AddInParameter(Cmd, "@flag_auxiliar", DbType.String, If(BE.Flag_Auxiliar, ""))
        Db.AddInParameter(Cmd, "@flag_valorizar", DbType.String, If(BE.Flag_Valorizar, ""))
        Db.AddInParameter(Cmd, "@flag_docref", DbType.String, If(BE.Flag_DocRef, ""))
        Db.AddInParameter(Cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        Db.AddInParameter(Cmd, "@flag_transferencia", DbType.String, If(BE.Flag_Transferencia, ""))
        Db.AddInParameter(Cmd, "@flag_conversion", DbType.String, If(BE.Flag_Conversion, ""))
        Db.AddInParameter(Cmd, "@codigo_movimiento_espejo", DbType.String, IIf(BE.Codigo_Movimiento_Espejo = "", DBNull.Value, BE.Codigo_Movimiento_Espejo))
        Db.AddInParameter(Cmd, "@codigo_almacen_espejo", DbType.String, IIf(BE.Codigo_Almacen_Espejo = "", DBNull.Value, BE.Codigo_Almacen_Espejo))
        Db.AddInParameter(Cmd, "@flag_cero", DbType.String, If(BE.Flag_Cero, ""))
        Db.AddInParameter(Cmd, "@flag_sucursal", DbType.String, If(BE.Flag_Sucursal, ""))
        Db.AddInParameter(Cmd, "@flag_automatico", DbType.String, If(BE.Flag_Automatico, ""))
        Db.AddInParameter(Cmd, "@flag_inverso_sucursal", DbType.String, If(BE.Flag_Inverso_Sucursal, ""))
        Db.AddInParameter(Cmd, "@flag_empresa_referencia", DbType.String, If(BE.Flag_Empresa_Referencia, ""))
        Db.AddInParameter(Cmd, "@flag_ajuste", DbType.String, If(BE.Flag_Ajuste, ""))
        Db.AddInParameter(Cmd, "@flag_transformaciones", DbType.String, If(BE.Flag_Transformaciones, ""))
        ' The key comes from the entity; a Nothing code is searched as "".
        Db.AddInParameter(Cmd, "@codigo_movimiento", DbType.String, If(BE.Codigo_Movimiento, ""))
        Try
            Cmd.CommandTimeout = 100000000
            ' Returns False when no row has this code, and True only when exactly one row was
            ' updated.
            Return Db.ExecuteNonQuery(Cmd) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' No return type is declared, so the DataTable is returned typed as Object. Only movements
    ''' with codigo_estado "01" and the given type are listed, sorted by name.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Tipo_Movimiento_Almacen As String, ByVal Flag_Ninguno As Boolean)
        Dim Sql As String = "SELECT codigo_movimiento,movimiento_almacen FROM m_movimiento_almacenes " & _
                            "WHERE codigo_estado='01' and tipo_movimiento_almacen=@tipo_movimiento_almacen " & _
                            "ORDER BY movimiento_almacen"
        Dim Db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim Cmd As DbCommand = Db.GetSqlStringCommand(Sql)
        Db.AddInParameter(Cmd, "@tipo_movimiento_almacen", DbType.String, If(Tipo_Movimiento_Almacen, ""))
        Dim Dt As New DataTable
        Try
            Cmd.CommandTimeout = 100000000
            ' The DataTable created at declaration is replaced by the query result.
            Dt = Db.ExecuteDataSet(Cmd).Tables(0)

            ' The extra row is appended after the sorted rows, so it shows last. Its empty code
            ' matches the convention in Nuevo and Actualiza, where an empty reference code is
            ' saved as NULL.
            If Flag_Ninguno Then
                Dim Nueva_Fila As DataRow
                Nueva_Fila = Dt.NewRow()
                Nueva_Fila("codigo_movimiento") = ""
                Nueva_Fila("movimiento_almacen") = "NINGUN MOVIMIENTO"
                Dt.Rows.Add(Nueva_Fila)
                ' AcceptChanges marks the added row as Unchanged, so the table does not report it
                ' as a pending insert.
                Dt.AcceptChanges()
            End If
            Return Dt
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
