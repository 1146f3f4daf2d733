Imports TelviZo.Utilitarios
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common.Configuration
Imports System.Configuration

''' <summary>
''' Shared data-access methods for the clientes_vendedores table. Each call builds its own
''' SqlDatabase from a connection string and keeps no state between calls. Any failure is rethrown
''' as a plain Exception that carries only the original message, so callers see neither the original
''' exception type nor its stack.
''' </summary>
Public Class ClienteVendedor_DAO

    ''' <summary>
    ''' Returns the first table of the result set with five columns per vendor. There is no WHERE
    ''' clause, so rows in every codigo_estado are included.
    ''' </summary>
    Public Shared Function Listar_Todos() As DataTable
        Dim sSql As String = "SELECT idvendedor,vendedor,documento_identidad,telefono,codigo_estado FROM clientes_vendedores with (nolock) "
        Dim db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            ' Only the message text survives; the inner exception is not attached.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a vendor row and returns its new idvendedor, or 0 when the insert does not affect
    ''' exactly one row. Flag_SC = True reads the "conexion_central" app setting instead of the
    ''' default connection string, so the id is computed and inserted in whichever database was
    ''' chosen.
    ''' </summary>
    Public Shared Function Nuevo(BE As BusinessEntities.ClienteVendedor_BE, Optional Flag_SC As Boolean = False) As Integer
        Dim db As SqlDatabase = New SqlDatabase(IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion))

        Dim Codigo As Integer
        ' UPDLOCK and HOLDLOCK keep the lock on the highest row until the transaction ends. A
        ' second Nuevo running at the same time therefore waits here instead of reading the same
        ' maximum and trying to insert the same id.
        Dim sSql As String = "SELECT TOP 1 idvendedor FROM clientes_vendedores WITH (UPDLOCK, HOLDLOCK) ORDER BY idvendedor DESC"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)
        Dim cn As DbConnection = db.CreateConnection()
        Dim tr As DbTransaction = Nothing
        Try
            cn.Open()
            ' The transaction is opened before the read, and both the read and the insert pass tr.
            ' This makes the lock taken by the SELECT last until Commit or Dispose.
            tr = cn.BeginTransaction()
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd, tr)
                If dr.HasRows Then
                    While dr.Read
                        ' TOP 1 with ORDER BY DESC yields the current maximum. For example, a
                        ' highest idvendedor of 41 gives Codigo 42; an empty table falls to the
                        ' Else branch and gives 1.
                        Codigo = dr("idvendedor") + 1
                    End While
                Else
                    Codigo = 1
                End If
                dr.Close()
            End Using
            cmd.Dispose()
            sSql = ""
            ' Codigo is embedded as a quoted literal. An Idpersona of 0 is written as SQL NULL,
            ' and any other value is concatenated as a number.
            sSql = "INSERT INTO clientes_vendedores " &
                   "(idvendedor,vendedor,abreviado,documento_identidad,codigo_estado,idpersona,telefono) " &
                   "VALUES ('" & CStr(Codigo) & "',@vendedor,@abreviado,@documento_identidad," &
                                "@codigo_estado," & IIf(BE.Idpersona = 0, "NULL", BE.Idpersona) & ",@telefono) "
            cmd = db.GetSqlStringCommand(sSql)
            ' Nothing strings are stored as empty strings, not NULL, for all five text parameters.
            db.AddInParameter(cmd, "@vendedor", DbType.String, If(BE.Vendedor, ""))
            db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
            db.AddInParameter(cmd, "@documento_identidad", DbType.String, If(BE.Documento_Identidad, ""))
            db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
            db.AddInParameter(cmd, "@telefono", DbType.String, If(BE.Telefono, ""))
            cmd.CommandTimeout = 100000000
            ' Commit happens only for exactly one affected row. Otherwise the method returns 0,
            ' and the Finally block disposes the uncommitted transaction, which rolls the insert
            ' back.
            If db.ExecuteNonQuery(cmd, tr) = 1 Then
                tr.Commit()
                Return Codigo
            End If
            Return 0
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' Runs on every path, including exceptions, so the connection is closed and the
            ' UPDLOCK/HOLDLOCK locks are released.
            If tr IsNot Nothing Then tr.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads one vendor by id, including FLAG_MAYORISTA, which SQL defaults to 'N' when NULL. When
    ''' no row matches, the method returns an object with Codigo_Vendedor = 0 rather than Nothing,
    ''' so callers test that field.
    ''' </summary>
    Public Shared Function Obtener(Codigo_Vendedor As Integer) As BusinessEntities.ClienteVendedor_BE
        Dim sSql As String = "SELECT idvendedor,vendedor,abreviado,documento_identidad,codigo_estado,idpersona,telefono, isnull(FLAG_MAYORISTA,'N') as FLAG_MAYORISTA, IDZONA, IDAREA, IDMODULO FROM clientes_vendedores with (nolock) WHERE idvendedor='" & Codigo_Vendedor & "'"
        Dim db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)
        Dim Detalle As New BusinessEntities.ClienteVendedor_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    ' If more than one row matched, the fields of the last row read are the ones
                    ' returned.
                    While dr.Read
                        Detalle.Codigo_Vendedor = IIf(IsDBNull(dr("idvendedor")), 0, dr("idvendedor"))
                        Detalle.Vendedor = IIf(IsDBNull(dr("vendedor")), "", dr("vendedor"))
                        Detalle.Abreviado = IIf(IsDBNull(dr("abreviado")), "", dr("abreviado"))
                        Detalle.Telefono = IIf(IsDBNull(dr("telefono")), "", dr("telefono"))
                        Detalle.Documento_Identidad = IIf(IsDBNull(dr("documento_identidad")), "", dr("documento_identidad"))
                        Detalle.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "", dr("codigo_estado"))
                        Detalle.Idpersona = IIf(IsDBNull(dr("Idpersona")), Nothing, dr("Idpersona"))

                        Detalle.flag_mayorista = IIf(IsDBNull(dr("FLAG_MAYORISTA")), Nothing, dr("FLAG_MAYORISTA"))
                        Detalle.idzona = IIf(IsDBNull(dr("IDZONA")), Nothing, dr("IDZONA"))
                        Detalle.idarea = IIf(IsDBNull(dr("IDAREA")), Nothing, dr("IDAREA"))
                        Detalle.idmodulo = IIf(IsDBNull(dr("IDMODULO")), Nothing, dr("IDMODULO"))

                    End While
                    Return Detalle
                End If
            End Using
            ' Reached only when the reader had no rows; the 0 marks "not found".
            Detalle.Codigo_Vendedor = 0
            Return Detalle
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Finds a vendor id by document number and fills only Codigo_Vendedor, using 0 for "not
    ''' found". There is no ORDER BY, so when several rows share a document the returned id is
    ''' whichever row is read last. Flag_SC selects the connection as in Nuevo.
    ''' </summary>
    Public Shared Function Obtener_Vendedor_NroDoc(Documento_Identidad As String, Optional Flag_SC As Boolean = False) As BusinessEntities.ClienteVendedor_BE
        Dim db As SqlDatabase = New SqlDatabase(IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion))
        Dim sSql As String = "SELECT idvendedor FROM clientes_vendedores with (nolock) WHERE documento_identidad=@documento_identidad"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)
        ' A Nothing document is sent as "", so it matches rows whose document is an empty string.
        db.AddInParameter(cmd, "@documento_identidad", DbType.String, If(Documento_Identidad, ""))
        Dim Resultado As New BusinessEntities.ClienteVendedor_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read
                        Resultado.Codigo_Vendedor = IIf(IsDBNull(dr("idvendedor")), 0, dr("idvendedor"))
                    End While
                    Return Resultado
                End If
            End Using
            Resultado.Codigo_Vendedor = 0
            Return Resultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as any row has this document. Unlike Obtener_Vendedor_NroDoc, it always
    ''' queries the default connection.
    ''' </summary>
    Public Shared Function Validar_Vendedor_NroDoc(Documento_Identidad As String) As Boolean
        Dim db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim sSql As String = "SELECT idvendedor FROM clientes_vendedores with (nolock) WHERE documento_identidad=@documento_identidad"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)
        db.AddInParameter(cmd, "@documento_identidad", DbType.String, If(Documento_Identidad, ""))
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    Return True
                End If
            End Using
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same lookup pattern as Obtener_Vendedor_NroDoc, but by exact vendedor text: only
    ''' Codigo_Vendedor is set, 0 means no match, and the last row read wins among duplicates.
    ''' </summary>
    Public Shared Function Obtener_Vendedor(Vendedor As String, Optional Flag_SC As Boolean = False) As BusinessEntities.ClienteVendedor_BE
        Dim db As SqlDatabase = New SqlDatabase(IIf(Flag_SC, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), BusinessEntities.General.Conexion))
        Dim sSql As String = "SELECT idvendedor FROM clientes_vendedores with (nolock) WHERE vendedor=@vendedor"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)
        db.AddInParameter(cmd, "@vendedor", DbType.String, If(Vendedor, ""))
        Dim Resultado As New BusinessEntities.ClienteVendedor_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read
                        Resultado.Codigo_Vendedor = IIf(IsDBNull(dr("idvendedor")), 0, dr("idvendedor"))
                    End While
                    Return Resultado
                End If
            End Using
            Resultado.Codigo_Vendedor = 0
            Return Resultado
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every editable column of the row whose idvendedor equals BE.Codigo_Vendedor. For
    ''' idpersona, idzona, idarea and idmodulo, a value of 0 is written as NULL, so 0 itself can
    ''' never be stored in those columns. The method returns True only when exactly one row changed;
    ''' False means no row had that id.
    ''' </summary>
    Public Shared Function Actualiza(BE As BusinessEntities.ClienteVendedor_BE) As Boolean
        Dim sSql As String = "UPDATE clientes_vendedores SET vendedor=@vendedor," &
                             "abreviado=@abreviado," &
                             "documento_identidad=@documento_identidad," &
                             "codigo_estado=@codigo_estado, " &
                             "telefono=@telefono, " &
                             "idpersona=" & IIf(BE.Idpersona = 0, "NULL", BE.Idpersona) & ", " &
                             "flag_mayorista=@flag_mayorista, " &
                             "idzona=" & IIf(BE.idzona = 0, "NULL", BE.idzona) & ", " &
                             "idarea=" & IIf(BE.idarea = 0, "NULL", BE.idarea) & ", " &
                             "idmodulo=" & IIf(BE.idmodulo = 0, "NULL", BE.idmodulo) & " " &
                             "WHERE idvendedor='" & BE.Codigo_Vendedor & "'"
        Dim db As SqlDatabase = New SqlDatabase(BusinessEntities.General.Conexion())
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSql)
        db.AddInParameter(cmd, "@vendedor", DbType.String, If(BE.Vendedor, ""))
        db.AddInParameter(cmd, "@documento_identidad", DbType.String, If(BE.Documento_Identidad, ""))
        db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        db.AddInParameter(cmd, "@telefono", DbType.String, If(BE.Telefono, ""))
        db.AddInParameter(cmd, "@abreviado", DbType.String, If(BE.Abreviado, ""))
        ' A Nothing flag is saved as "", not 'N'. Obtener turns only NULL into 'N', so a later
        ' read returns "" for such a row.
        db.AddInParameter(cmd, "@flag_mayorista", DbType.String, If(BE.flag_mayorista, ""))
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
