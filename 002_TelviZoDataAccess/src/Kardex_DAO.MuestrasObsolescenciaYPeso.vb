' Data access for kardex reports: sample detail per person, obsolescence listing, destination
' ubigeo code and gross weight. The two list methods open a connection and transaction, run the
' procedure with ExecuteNonQuery, commit only when it reports at least one affected row, then run
' the same command again with ExecuteDataSet and return its first table. The two lookups run a
' single scalar query with no transaction. Every method rethrows failures as a plain Exception
' carrying only the message.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports Newtonsoft.Json

Partial Public Class Kardex_DAO

    Public Shared Function Detalle_Muestra(IdPersona As Integer, Fecha_Inicio As Date, Fecha_Fin As Date, Optional filtro As String = "") As DataTable
        Dim cmd As DbCommand
        ' IdPersona and the formatted dates are concatenated into the text, while the filter is
        ' bound as @filtro.
        Dim ssql As String = " EXEC USP_DETALLE_MUESTRA " & IdPersona & ",'" & Definiciones.MiFecha(Fecha_Inicio.Date) & "','" & Definiciones.MiFecha(Fecha_Fin.Date) & "',@filtro "
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using Cn As DbConnection = db.CreateConnection()
                Cn.Open()
                Dim tx As DbTransaction = Cn.BeginTransaction()
                Try
                    cmd = db.GetSqlStringCommand(ssql)
                    ' A comma is always appended, so "A,B" is sent as "A,B," and the empty default
                    ' as ",".
                    db.AddInParameter(cmd, "@filtro", DbType.String, filtro & ",")
                    ' The timeout is in seconds, so 100000000 is over three years.
                    cmd.CommandTimeout = 100000000
                    Dim i As Integer = db.ExecuteNonQuery(cmd, tx)
                    ' A reported count below 1 returns Nothing without committing.
                    If (i >= 1) Then
                        tx.Commit()
                        Dim ds As DataSet
                        ' This call takes no transaction, so the procedure runs a second time
                        ' after the commit.
                        ds = db.ExecuteDataSet(cmd)
                        Return ds.Tables(0)
                    Else
                        Return Nothing
                    End If
                Catch ex As Exception
                    ' Only the message is kept; the original exception type and stack trace are
                    ' lost.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    Public Shared Function Listar_Obsolescencia(Fecha_Inicio As Date, Fecha_Fin As Date) As DataTable
        Dim cmd As DbCommand
        ' Only the first 8 characters of each formatted date are sent.
        Dim ssql As String = " EXEC USP_CONSULTAR_OBSOLESCENCIA '" & Left(Definiciones.MiFecha(Fecha_Inicio.Date), 8) & "','" & Left(Definiciones.MiFecha(Fecha_Fin.Date), 8) & "' "
        Dim db As New SqlDatabase(General.Conexion)
        Try
            Using Cn As DbConnection = db.CreateConnection()
                Cn.Open()
                Dim tx As DbTransaction = Cn.BeginTransaction()
                Try
                    cmd = db.GetSqlStringCommand(ssql)
                    cmd.CommandTimeout = 100000000
                    Dim i As Integer = db.ExecuteNonQuery(cmd, tx)
                    If (i >= 1) Then
                        tx.Commit()
                        Dim ds As DataSet
                        ds = db.ExecuteDataSet(cmd)
                        Return ds.Tables(0)
                    Else
                        Return Nothing
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function UbigeoDestino(IdAlmacenDestino As Integer) As Integer
        Dim cmd As DbCommand
        Dim codigoUbigeoDestino As Integer
        Dim ssql As String = " SELECT CODIGO_UBIGEO FROM M_UBICACION_GEOGRAFICA WITH (NOLOCK) WHERE CODIGO_UBIGEO_DINET IN ( " & _
                        " SELECT UBIGEO_DINET FROM ALMACENES_UBIGEO WITH (NOLOCK) WHERE IDALMACEN =" & IdAlmacenDestino & " )"
        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(ssql)
        Try
            cmd.CommandTimeout = 100000000
            ' The first column of the first row is taken when the subquery matches several
            ' ubigeos; no row gives Nothing, which converts to 0.
            codigoUbigeoDestino = db.ExecuteScalar(cmd)
            Return codigoUbigeoDestino
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Shared Function PesoBruto(cantidad As Integer, codigo_producto As String) As Decimal
        Dim cmd As DbCommand
        ' The quantity is multiplied in SQL, so cantidad 3 with PESO 2.5 yields 7.5.
        Dim Ssql As String = "SELECT " & cantidad & " * PESO AS PESO_BRUTO " & _
                                    " FROM  PRODUCTOS B WITH (NOLOCK) " & _
                                    "  INNER JOIN FAMILIA_LINEAS_PESOS C WITH (NOLOCK) ON B.IDLINEA = C.IDLINEA  WHERE B.CODIGO_PRODUCTO=@codigo_producto"
        Dim db As New SqlDatabase(General.Conexion)
        cmd = db.GetSqlStringCommand(Ssql)
        ' A Nothing product code is sent as an empty string.
        db.AddInParameter(cmd, "@codigo_producto", DbType.String, If(codigo_producto, ""))

        Try
            cmd.CommandTimeout = 100000000
            ' With no matching product, Nothing converts to 0.
            Dim peso_bruto As Decimal = db.ExecuteScalar(cmd)
            Return peso_bruto
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
