' Reads price-list data for the company named by the codigo_empresa app setting: one header record
' from cabecera_lista_precios, plus single values (two kinds of price and a discount) computed by
' database scalar functions. Each method builds its own SqlDatabase from General.Conexion, binds
' the company and list codes as string parameters, reads through a DbDataReader and maps DBNull to
' a default. The methods share no state, so they can be called in any order. Any failure reaches
' the caller as a plain Exception carrying only the message text.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports SPM.Datos
Imports TelviZo.BusinessEntities
Imports System.Configuration
Partial Public Class Lista_Precio_DAO
    ''' <summary>
    ''' Returns a Lista_Precio_BE for the given list. When no row matches, the entity comes back
    ''' with Codigo_Lista set to 0, which callers can test as a not-found signal. Null text columns
    ''' become "" and null flag columns become "N".
    ''' </summary>
    Public Shared Function Obtener_Cabecera(ByVal Codigo_Lista As Integer) As Lista_Precio_BE
        Dim querySQL As String = "SELECT codigo_lista,lista,abreviado,codigo_moneda,flag_vigente,flag_puntoventa,flag_exportacion,flag_precio_editable,flag_descuento_editable,codigo_almacen " & _
                                 "FROM cabecera_lista_precios " & _
                                 "WHERE codigo_empresa=@codigo_empresa AND codigo_lista=@codigo_lista "
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim ocmdSQL As DbCommand = db.GetSqlStringCommand(querySQL)
        ' If the codigo_empresa setting is missing, an empty string is bound, so only rows whose
        ' codigo_empresa equals '' can match.
        db.AddInParameter(ocmdSQL, "@codigo_empresa", DbType.String, If(ConfigurationManager.AppSettings("codigo_empresa"), ""))
        ' The integer is bound as DbType.String, so a list code of 5 is sent as "5".
        db.AddInParameter(ocmdSQL, "@codigo_lista", DbType.String, CStr(Codigo_Lista))
        Dim objLista_Precio_BE As New Lista_Precio_BE
        Try
            ' CommandTimeout is measured in seconds, so this value effectively removes any time
            ' limit.
            ocmdSQL.CommandTimeout = 100000000
            Using drSQL As DbDataReader = db.ExecuteReader(ocmdSQL)
                If drSQL.HasRows = True Then
                    ' If several rows share the company and list codes, each row overwrites the
                    ' fields set by the previous one, so the last row read wins.
                    While drSQL.Read()
                        ' IIf evaluates both branches and returns Object, so each value is
                        ' converted to the property's type by late binding.
                        objLista_Precio_BE.Codigo_Lista = IIf(IsDBNull(drSQL("codigo_lista")) = True, 0, drSQL("codigo_lista"))
                        objLista_Precio_BE.Lista = IIf(IsDBNull(drSQL("lista")) = True, "", drSQL("lista"))
                        objLista_Precio_BE.Abreviado = IIf(IsDBNull(drSQL("abreviado")) = True, "", drSQL("abreviado"))
                        objLista_Precio_BE.Codigo_Moneda = IIf(IsDBNull(drSQL("codigo_moneda")) = True, "", drSQL("codigo_moneda"))
                        objLista_Precio_BE.Flag_Vigente = IIf(IsDBNull(drSQL("flag_vigente")) = True, "N", drSQL("flag_vigente"))
                        objLista_Precio_BE.Flag_PuntoVenta = IIf(IsDBNull(drSQL("flag_puntoventa")) = True, "N", drSQL("flag_puntoventa"))
                        objLista_Precio_BE.Flag_Exportacion = IIf(IsDBNull(drSQL("flag_exportacion")) = True, "N", drSQL("flag_exportacion"))
                        objLista_Precio_BE.Flag_Precio_Editable = IIf(IsDBNull(drSQL("flag_precio_editable")) = True, "N", drSQL("flag_precio_editable"))
                        objLista_Precio_BE.Flag_Descuento_Editable = IIf(IsDBNull(drSQL("flag_descuento_editable")) = True, "N", drSQL("flag_descuento_editable"))
                        objLista_Precio_BE.Codigo_Almacen = IIf(IsDBNull(drSQL("codigo_almacen")) = True, "", drSQL("codigo_almacen"))
                    End While
                    Return objLista_Precio_BE
                End If
            End Using
            ' This line is reached only when the reader returned no rows. The zero code marks the
            ' entity as not found.
            objLista_Precio_BE.Codigo_Lista = 0
            Return objLista_Precio_BE
        Catch ex As Exception
            ' Callers receive a new Exception that holds the original message, with no inner
            ' exception attached.
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns the value that the scalar function obtiene_Precio_Lista2 gives for this list,
    ''' product and price type. A null product code or price type is bound as "". A NULL result
    ''' becomes 0.
    ''' </summary>
    Public Shared Function Obtener_Precio_MN(ByVal Codigo_Lista As Integer, ByVal Codigo_Producto As String, ByVal tipo_precio As String) As Decimal
        Dim querySQL As String = "SELECT DBO.obtiene_Precio_Lista2 (@codigo_empresa,@codigo_lista,@codigo_producto,@tipo_precio) AS precio "
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim ocmdSQL As DbCommand = db.GetSqlStringCommand(querySQL)
        db.AddInParameter(ocmdSQL, "@codigo_empresa", DbType.String, If(ConfigurationManager.AppSettings("codigo_empresa"), ""))
        db.AddInParameter(ocmdSQL, "@codigo_lista", DbType.String, CStr(Codigo_Lista))
        db.AddInParameter(ocmdSQL, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
        db.AddInParameter(ocmdSQL, "@tipo_precio", DbType.String, If(tipo_precio, ""))
        ' Nothing assigned to a Decimal is 0, so every path that reads no value returns 0.
        Dim objPrecio As Decimal = Nothing
        Try
            ocmdSQL.CommandTimeout = 100000000
            Using drSQL As DbDataReader = db.ExecuteReader(ocmdSQL)
                If drSQL.HasRows = True Then
                    While drSQL.Read()
                        ' A SELECT without a FROM clause yields exactly one row, so this loop body
                        ' runs once.
                        objPrecio = IIf(IsDBNull(drSQL("precio")) = True, 0.00, drSQL("precio"))
                    End While
                    Return objPrecio
                End If
            End Using
            Return objPrecio
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as Obtener_Precio_MN but calls obtiene_Precio_Lista_ME2 instead. It
    ''' returns 0 when that function yields NULL.
    ''' </summary>
    Public Shared Function Obtener_Precio_ME(ByVal Codigo_Lista As Integer, ByVal Codigo_Producto As String, ByVal tipo_precio As String) As Decimal
        Dim querySQL As String = "SELECT DBO.obtiene_Precio_Lista_ME2 (@codigo_empresa,@codigo_lista,@codigo_producto,@tipo_precio) AS precio "
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim ocmdSQL As DbCommand = db.GetSqlStringCommand(querySQL)
        db.AddInParameter(ocmdSQL, "@codigo_empresa", DbType.String, If(ConfigurationManager.AppSettings("codigo_empresa"), ""))
        db.AddInParameter(ocmdSQL, "@codigo_lista", DbType.String, CStr(Codigo_Lista))
        db.AddInParameter(ocmdSQL, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
        db.AddInParameter(ocmdSQL, "@tipo_precio", DbType.String, If(tipo_precio, ""))
        Dim objPrecio As Decimal = Nothing
        Try
            ocmdSQL.CommandTimeout = 100000000
            Using drSQL As DbDataReader = db.ExecuteReader(ocmdSQL)
                If drSQL.HasRows = True Then
                    While drSQL.Read()
                        objPrecio = IIf(IsDBNull(drSQL("precio")) = True, 0.00, drSQL("precio"))
                    End While
                    Return objPrecio
                End If
            End Using
            Return objPrecio
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Returns the result of obtiene_Descuento_Lista2 with its fourth argument fixed to 'P'. Unlike
    ''' the two price lookups, this method takes no price-type parameter.
    ''' </summary>
    Public Shared Function Obener_Dscto(ByVal Codigo_Lista As Integer, ByVal Codigo_Producto As String) As Decimal
        Dim querySQL As String = "SELECT DBO.obtiene_Descuento_Lista2 (@codigo_empresa,@codigo_lista,@codigo_producto,'P') AS porc_dcto "
        Dim db As New Sql.SqlDatabase(General.Conexion)
        Dim ocmdSQL As DbCommand = db.GetSqlStringCommand(querySQL)
        db.AddInParameter(ocmdSQL, "@codigo_empresa", DbType.String, If(ConfigurationManager.AppSettings("codigo_empresa"), ""))
        db.AddInParameter(ocmdSQL, "@codigo_lista", DbType.String, CStr(Codigo_Lista))
        db.AddInParameter(ocmdSQL, "@codigo_producto", DbType.String, If(Codigo_Producto, ""))
        Dim objDscto As Decimal = Nothing
        Try
            ocmdSQL.CommandTimeout = 100000000
            Using drSQL As DbDataReader = db.ExecuteReader(ocmdSQL)
                If drSQL.HasRows = True Then
                    While drSQL.Read()
                        ' A NULL from the function becomes 0, so a product without a discount
                        ' reads as 0.
                        objDscto = IIf(IsDBNull(drSQL("porc_dcto")) = True, 0.00, drSQL("porc_dcto"))
                    End While
                    Return objDscto
                End If
            End Using
            ' This line is reached only if the reader reports no rows, and it then returns the
            ' default of 0.
            Return objDscto
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
