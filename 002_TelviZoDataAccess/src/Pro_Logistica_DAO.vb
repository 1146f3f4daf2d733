' Supports inventory recalculation. Two queries list the product and warehouse pairs that have
' kardex movements or stored balances. Two methods run the recalculation procedures, either for a
' whole warehouse and year or for one product over a date range. The company always comes from app
' settings.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Configuration
Public Class Pro_Logistica_DAO
    Public Shared Function Listar_Kardex_Recalculo(ByVal IdAlmacen As Integer, ByVal Anio As Integer) As DataTable
        Dim strSQL As String = "SELECT ISNULL(a.codigo_producto,'') AS codigo_producto,b.idalmacen FROM detalle_kardex a LEFT JOIN cabecera_kardex b ON a.idkardex=b.idkardex " & _
            "WHERE YEAR(b.fecha)=@anio AND b.idempresa=@idempresa "

        ' This filter must be appended before the UNION ALL so it applies to the kardex branch;
        ' the second branch gets its own copy below.
        If IdAlmacen > 0 Then : strSQL = strSQL & "AND b.idalmacen=@idalmacen " : End If
        strSQL = strSQL & "UNION ALL SELECT ISNULL(codigo_producto,'') AS codigo_producto,idalmacen " & _
            "FROM almacenes_saldo_inicial_anio WHERE anio=@anio AND idempresa=@idempresa "

        If IdAlmacen > 0 Then : strSQL = strSQL & "AND idalmacen=@idalmacen " : End If
        strSQL = strSQL & "GROUP BY codigo_producto,idalmacen"

        Dim Database As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand = Database.GetSqlStringCommand(strSQL)
        Database.AddInParameter(dbCommand, "@anio", DbType.Int32, Anio)
        Database.AddInParameter(dbCommand, "@idempresa", DbType.String, ConfigurationManager.AppSettings.Item("idempresa"))
        ' The parameter is bound under the same condition that put @idalmacen into the text, so
        ' placeholders and parameters stay in step.
        If IdAlmacen > 0 Then : Database.AddInParameter(dbCommand, "@idalmacen", DbType.Int32, IdAlmacen) : End If

        Try
            dbCommand.CommandTimeout = 100000000
            Return Database.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns distinct company, product and warehouse rows for one warehouse from three sources:
    ''' current-year kardex movements, current-year initial balances and the stored balances. The
    ''' current year is taken from the server's GETDATE, not the client clock.
    ''' </summary>
    Public Shared Function listaProductosParaREcalculo(ByVal idalmacen As Integer) As DataTable
        ' Writing between @2 and @2 matches exactly one warehouse. @1 and @2 appear several times
        ' in the text but are bound only once each.
        Dim strsql As String = "select c.idempresa,codigo_producto,c.idalmacen from detalle_kardex  d with(nolock)  inner join cabecera_kardex c on c.idkardex=d.idkardex where c.idempresa=@1 and c.idalmacen between @2 and @2 and year(c.fecha)=year(getdate()) group by c.idempresa,codigo_producto,c.idalmacen union select idempresa,codigo_producto,idalmacen from almacenes_saldo_inicial_anio with(nolock) where idempresa=@1 and idalmacen between @2 and @2 and anio=year(getdate()) group by idempresa,codigo_producto,idalmacen union select idempresa,codigo_producto,idalmacen from almacenes_saldos with (nolock) where idempresa=@1 and idalmacen between @2 and @2 group by idempresa,codigo_producto,idalmacen order by c.idempresa,codigo_producto,c.idalmacen "

        Dim Database As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand = Database.GetSqlStringCommand(strsql)
        dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        dbCommand.Parameters("@1").Value = ConfigurationManager.AppSettings.Item("idempresa")

        dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.Int))
        dbCommand.Parameters("@2").Value = idalmacen
        Try
            dbCommand.CommandTimeout = 100000000
            Return Database.ExecuteDataSet(dbCommand).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Recalculates a whole warehouse for a year and always requests a balance update. Any nonzero
    ''' count from ExecuteNonQuery returns True, including the -1 that ADO.NET reports when row
    ''' counts are suppressed.
    ''' </summary>
    Public Shared Function Recalcular(ByVal IdAlmacen As Integer, ByVal anio As Integer) As Boolean
        Dim Database As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand
        Try
            dbCommand = Database.GetStoredProcCommand("USP_LOGISTICA_PROCESO_RECALCULA_ALMACEN")
            dbCommand.CommandTimeout = 100000000
            Database.AddInParameter(dbCommand, "@p_anio", DbType.Int32, anio)
            Database.AddInParameter(dbCommand, "@p_idempresa", DbType.Int32, ConfigurationManager.AppSettings.Item("idempresa"))
            Database.AddInParameter(dbCommand, "@p_idalmacen", DbType.Int32, IdAlmacen)
            Database.AddInParameter(dbCommand, "@actualiza_saldos", DbType.String, "S")

            If Database.ExecuteNonQuery(dbCommand) <> 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Recalculates one product in one warehouse between two dates, which MiFecha formats as
    ''' strings after the time part is dropped. The company comes from the codigo_empresa setting,
    ''' not from idempresa.
    ''' </summary>
    Public Shared Function recalculaPorProducto(ByVal Codigo_Producto As String, _
                                     ByVal Codigo_Almacen As Integer, _
                                     ByVal Fecha_Incio As Date, _
                                     ByVal Fecha_Fin As Date) As Boolean
        Dim Database As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim dbCommand As Common.DbCommand = Database.GetStoredProcCommand("USP_LOGISTICA_PROCESO_RECALCULA_KARDEX")
        Try
            dbCommand.CommandTimeout = 100000000
            Database.AddInParameter(dbCommand, "@idempresa", DbType.String, ConfigurationManager.AppSettings.Item("codigo_empresa"))
            Database.AddInParameter(dbCommand, "@codigo_producto", DbType.String, Codigo_Producto)
            Database.AddInParameter(dbCommand, "@idalmacen", DbType.Int32, Codigo_Almacen)
            Database.AddInParameter(dbCommand, "@fechaIni", DbType.String, BusinessEntities.Definiciones.MiFecha(Fecha_Incio.Date))
            Database.AddInParameter(dbCommand, "@fechafin", DbType.String, BusinessEntities.Definiciones.MiFecha(Fecha_Fin.Date))
            ' A balance update is requested only when the start date's year equals the local
            ' clock's current year; any other year sends N.
            If Fecha_Incio.Year = Now.Year Then
                Database.AddInParameter(dbCommand, "@actualiza_saldos", DbType.String, "S")
            Else
                Database.AddInParameter(dbCommand, "@actualiza_saldos", DbType.String, "N")
            End If
            If Database.ExecuteNonQuery(dbCommand) <> 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
