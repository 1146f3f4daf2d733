' Inserts a new product with its audit record, an optional technical-sheet row and its
' characteristic rows inside one database transaction, then registers each child listed in
' be.Hijos by reusing and mutating the same Producto_BE. nuevaTela runs the transactional part and
' commits it. Only after the commit does it loop over the children, passing each one to Nuevo with
' the parent code, the child's code and description, and the child's color item appended to the
' characteristics. nuevoHijoTelas runs that same child loop on its own for a parent that is
' already stored. AgregarParametroInsercion is the shared helper that turns Nothing into DBNull
' for the generic parameters. Both public methods return with be holding the last child's values.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports System.Data.SqlClient

Partial Public Class Producto_DAO


    ''' <summary>
    ''' Returns False, after a rollback, when no audit id above zero is obtained, when the audit
    ''' movement is not recorded, or when the product insert does not affect exactly one row.
    ''' Returns True once the parent is committed and every child has been passed to Nuevo. Any
    ''' exception is rethrown as a new Exception that carries only the original message.
    ''' </summary>
    Public Shared Function nuevaTela(ByVal be As Producto_BE) As Boolean
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim objcompraBE As New Producto_BE.CompraBE
        Dim objCaracteristicaBE As New Producto_BE.CaracteristicasBE
        Dim objListCaracteristicasBE As New List(Of Producto_BE.CaracteristicasBE)
        ' This holds the same list instance as be.Caracteristicas, so the child loop below adds
        ' items to the caller's list.
        objListCaracteristicasBE = be.Caracteristicas
        Try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()
                ' The audit calls and every insert before the commit share this transaction, so a
                ' failure anywhere undoes all of them together.
                Dim transaction As DbTransaction = connection.BeginTransaction()
                ' Records whether Commit has run, so the catch block does not try to roll back a
                ' transaction that is already committed.
                Dim confirmado As Boolean = False
                Try
                    Dim dbCommand As DbCommand
                    Dim sqlCommand As String
                    ' Zero means no audit record yet, so one is created inside the transaction. A
                    ' nonzero id supplied by the caller is reused as it is.
                    If be.IdAuditoria = 0 Then
                        be.IdAuditoria = Auditoria_DAO.Nuevo("PRODUCTOS", transaction)
                    End If

                    If be.IdAuditoria > 0 Then
                        ' Records movement type 1 under the product name. A False result skips
                        ' every insert and ends in the rollback at the bottom.
                        If Auditoria_DAO.Nuevo_Movimientos(be.IdAuditoria, 1, be.Producto, transaction) Then
                            'INICIO
                            sqlCommand = "INSERT INTO productos (codigo_producto,producto,codigo_estado,codigo_unimed,idcategoria,idlinea,idsublinea,codigo_padre,codigo_marca,flag_inafecto,flag_percepcion,secuencia_producto,flag_no_kardex,idempresa,idauditoria,producto2,codigo_barras,flag_planificacion,codigo_botella ,codigo_caja,flag_retornable,factor,flag_maquinaria,flag_padre ,idpersona,tipo_producto) VALUES (@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11,@p12,@p13,@p14,@p15,@p16,@p17,@p18,@p19,@p20,@p21,@p22,@p23,@p24,@p25,@p26)"
                            'FIN
                            dbCommand = db.GetSqlStringCommand(sqlCommand)
                            dbCommand.CommandTimeout = 100000000
                            AgregarParametroInsercion(dbCommand, "@p1", be.Codigo_Producto)
                            AgregarParametroInsercion(dbCommand, "@p2", be.Producto)
                            AgregarParametroInsercion(dbCommand, "@p3", be.Codigo_Estado)
                            ' IIf evaluates both branches and returns Object. A Nothing string
                            ' compares equal to "" in VB, so a Codigo_UniMed of Nothing and one of
                            ' "" both store NULL.
                            AgregarParametroInsercion(dbCommand, "@p4", IIf(be.Codigo_UniMed = "", DBNull.Value, be.Codigo_UniMed))
                            ' Zero ids count as not set and are stored as NULL. The same applies
                            ' to brand, factor, person and product type below.
                            AgregarParametroInsercion(dbCommand, "@p5", IIf(be.Idcategoria = 0, DBNull.Value, be.Idcategoria))
                            AgregarParametroInsercion(dbCommand, "@p6", IIf(be.Idlinea = 0, DBNull.Value, be.Idlinea))
                            AgregarParametroInsercion(dbCommand, "@p7", IIf(be.Idsublinea = 0, DBNull.Value, be.Idsublinea))
                            AgregarParametroInsercion(dbCommand, "@p8", IIf(be.Codigo_Padre = "", DBNull.Value, be.Codigo_Padre))
                            AgregarParametroInsercion(dbCommand, "@p9", IIf(be.Codigo_Marca = 0, DBNull.Value, be.Codigo_Marca))
                            AgregarParametroInsercion(dbCommand, "@p10", be.Flag_Inafecto)
                            AgregarParametroInsercion(dbCommand, "@p11", be.Flag_Percepcion)
                            AgregarParametroInsercion(dbCommand, "@p12", be.Secuencia_Producto)
                            AgregarParametroInsercion(dbCommand, "@p13", be.Flag_No_Kardex)
                            ' Read from the app settings on each call. A missing key yields
                            ' Nothing, which the helper turns into DBNull.
                            AgregarParametroInsercion(dbCommand, "@p14", System.Configuration.ConfigurationManager.AppSettings("idempresa"))
                            AgregarParametroInsercion(dbCommand, "@p15", be.IdAuditoria)
                            AgregarParametroInsercion(dbCommand, "@p16", be.Producto2)
                            AgregarParametroInsercion(dbCommand, "@p17", IIf(be.Codigo_Barras = "", DBNull.Value, be.Codigo_Barras))
                            AgregarParametroInsercion(dbCommand, "@p18", be.Flag_planificacion)
                            AgregarParametroInsercion(dbCommand, "@p19", IIf(be.Codigo_botella = "", DBNull.Value, be.Codigo_botella))
                            AgregarParametroInsercion(dbCommand, "@p20", IIf(be.Codigo_caja = "", DBNull.Value, be.Codigo_caja))
                            AgregarParametroInsercion(dbCommand, "@p21", IIf(be.Flag_retornable = "", DBNull.Value, be.Flag_retornable))
                            AgregarParametroInsercion(dbCommand, "@p22", IIf(be.Factor = 0, DBNull.Value, be.Factor))
                            AgregarParametroInsercion(dbCommand, "@p23", be.Flag_maquinaria)
                            ' An empty Flag_Padre is stored as "N" instead of NULL.
                            AgregarParametroInsercion(dbCommand, "@p24", IIf(be.Flag_Padre = "", "N", be.Flag_Padre))
                            AgregarParametroInsercion(dbCommand, "@p25", IIf(be.Idpersona = 0, DBNull.Value, be.Idpersona))
                            AgregarParametroInsercion(dbCommand, "@p26", IIf(be.Tipo_Producto = 0, DBNull.Value, be.Tipo_Producto))
                            ' Only exactly one inserted row lets the dependent inserts and the
                            ' commit run. Any other count falls through to the rollback.
                            If db.ExecuteNonQuery(dbCommand, transaction) = 1 Then
                                If Not IsNothing(be.FichaTecnica) Then
                                    dbCommand.Dispose()
                                    sqlCommand = "insert into productos_ficha_tecnica(codigo_producto,ancho,densidad,rendimiento,tubular_abierta,codigo_insumos_linea_proveedor) values(@1,@2,@3,@4,@5,@6)"
                                    dbCommand = db.GetSqlStringCommand(sqlCommand)
                                    dbCommand.CommandTimeout = 100000000
                                    ' These parameters are typed explicitly as VarChar and Int,
                                    ' but they keep the same empty-to-NULL and zero-to-NULL
                                    ' mapping as the product insert.
                                    dbCommand.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
                                    dbCommand.Parameters("@1").Value = be.Codigo_Producto
                                    dbCommand.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
                                    dbCommand.Parameters("@2").Value = IIf(be.FichaTecnica.Ancho = "", DBNull.Value, be.FichaTecnica.Ancho)
                                    dbCommand.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
                                    dbCommand.Parameters("@3").Value = IIf(be.FichaTecnica.Densidad = "", DBNull.Value, be.FichaTecnica.Densidad)
                                    dbCommand.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
                                    dbCommand.Parameters("@4").Value = IIf(be.FichaTecnica.Rendimiento = "", DBNull.Value, be.FichaTecnica.Rendimiento)
                                    dbCommand.Parameters.Add(New SqlParameter("@5", SqlDbType.VarChar))
                                    dbCommand.Parameters("@5").Value = IIf(be.FichaTecnica.Tubular_abierta = "", DBNull.Value, be.FichaTecnica.Tubular_abierta)
                                    dbCommand.Parameters.Add(New SqlParameter("@6", SqlDbType.Int))
                                    dbCommand.Parameters("@6").Value = IIf(be.FichaTecnica.Codigo_insumos_linea_proveedor = 0, DBNull.Value, be.FichaTecnica.Codigo_insumos_linea_proveedor)
                                    db.ExecuteNonQuery(dbCommand, transaction)
                                End If
                                If Not IsNothing(be.Caracteristicas) Then
                                    Dim sqlCarac As String = ""
                                    Dim valoresCarac As New List(Of Object)
                                    For Each objCaracteristicaBE In be.Caracteristicas
                                        ' The index comes from the count before Add, so names
                                        ' match list positions. For two items the batch reads
                                        ' "...values(@cp,@ci0); ...values(@cp,@ci1); " and shares
                                        ' a single @cp.
                                        sqlCarac += "insert into productos_caracteristicas(codigo_producto,iditem) values(@cp,@ci" & valoresCarac.Count & "); "
                                        valoresCarac.Add(objCaracteristicaBE.Iditem)
                                    Next
                                    ' An empty Caracteristicas list leaves the string empty, so no
                                    ' command is sent.
                                    If sqlCarac <> "" Then
                                        Dim dbCommand2 As DbCommand = db.GetSqlStringCommand(sqlCarac)
                                        dbCommand2.CommandTimeout = 100000000
                                        AgregarParametroInsercion(dbCommand2, "@cp", be.Codigo_Producto)
                                        For i As Integer = 0 To valoresCarac.Count - 1
                                            AgregarParametroInsercion(dbCommand2, "@ci" & i, valoresCarac(i))
                                        Next
                                        db.ExecuteNonQuery(dbCommand2, transaction)
                                    End If
                                End If
                                ' The "N" in Codigo_Padre is replaced at once by the parent's own
                                ' code, so every child below is saved with this parent's code and
                                ' Flag_Padre "N".
                                be.Flag_Padre = "N"
                                be.Codigo_Padre = "N"
                                be.Codigo_Padre = be.Codigo_Producto
                                ' Commits before the children are processed. Nuevo is not given
                                ' this transaction, and a failing child leaves the parent stored
                                ' because confirmado blocks the rollback.
                                transaction.Commit()
                                confirmado = True
                                Dim objhijos As Producto_BE.HijosBE = New Producto_BE.HijosBE
                                Dim objCaracteristicaBE_AFETAR As Producto_BE.CaracteristicasBE = New Producto_BE.CaracteristicasBE
                                objCaracteristicaBE_AFETAR = Nothing
                                ' With original characteristics [A,B] and children colored 7 and
                                ' 9, the first pass saves [A,B,C7]. The second removes C7 and
                                ' saves [A,B,C9], which the list still holds afterwards.
                                For Each objhijos In be.Hijos
                                    If Not IsNothing(objCaracteristicaBE_AFETAR) Then
                                        be.Caracteristicas.Remove(objCaracteristicaBE_AFETAR)
                                    End If
                                    Dim objList As List(Of Producto_BE.CaracteristicasBE) = New List(Of Producto_BE.CaracteristicasBE)
                                    objCaracteristicaBE_AFETAR = New Producto_BE.CaracteristicasBE
                                    objCaracteristicaBE_AFETAR.Iditem = objhijos.Iditem_color
                                    be.Codigo_Producto = objhijos.Codigo_hijo
                                    be.Producto = objhijos.Descripcion
                                    ' Cleared so that the parent's audit id is not carried over to
                                    ' the child.
                                    be.IdAuditoria = 0
                                    If objListCaracteristicasBE Is Nothing Then objListCaracteristicasBE = New List(Of Producto_BE.CaracteristicasBE)
                                    objList = objListCaracteristicasBE
                                    objList.Add(objCaracteristicaBE_AFETAR)
                                    be.Caracteristicas = objList
                                    Call Nuevo(be)
                                Next
                                Return True
                            End If
                        End If
                    End If
                    ' Reached only when one of the checks above failed, so nothing from this call
                    ' remains in the database.
                    transaction.Rollback()
                    Return False
                Catch ex As Exception
                    ' Only the message is kept, so the original exception type and stack trace are
                    ' lost to the caller.
                    If Not confirmado Then transaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches failures from creating or opening the connection, and wraps the inner
            ' wrapper once more.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds a provider-neutral parameter. No DbType is set, so the type follows the assigned value.
    ''' </summary>
    Private Shared Sub AgregarParametroInsercion(ByVal cmd As DbCommand, ByVal nombre As String, ByVal valor As Object)
        Dim parametro As DbParameter = cmd.CreateParameter()
        parametro.ParameterName = nombre
        ' Nothing becomes DBNull.Value and any other value passes through unchanged, including
        ' values already set to DBNull by IIf.
        parametro.Value = If(valor, DBNull.Value)
        cmd.Parameters.Add(parametro)
    End Sub

    ''' <summary>
    ''' Saves the children of an existing parent with the same loop that nuevaTela runs after its
    ''' commit, but inserts no parent row and uses no transaction.
    ''' </summary>
    Public Shared Function nuevoHijoTelas(ByVal be As Producto_BE) As Boolean
        Dim db As New SqlDatabase(BusinessEntities.General.Conexion)
        Dim objcompraBE As New Producto_BE.CompraBE
        Dim objCaracteristicaBE As New Producto_BE.CaracteristicasBE
        Dim objListCaracteristicasBE As New List(Of Producto_BE.CaracteristicasBE)
        objListCaracteristicasBE = be.Caracteristicas
        Try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()
                Try
                    ' As in nuevaTela, the children take the current Codigo_Producto as their
                    ' parent code and get Flag_Padre "N".
                    be.Flag_Padre = "N"
                    be.Codigo_Padre = "N"
                    be.Codigo_Padre = be.Codigo_Producto
                    Dim objhijos As Producto_BE.HijosBE = New Producto_BE.HijosBE
                    Dim objCaracteristicaBE_AFETAR As Producto_BE.CaracteristicasBE = New Producto_BE.CaracteristicasBE
                    objCaracteristicaBE_AFETAR = Nothing
                    ' Each pass removes the previous child's color item from the shared list,
                    ' appends this child's, and saves the child through Nuevo, which mutates the
                    ' caller's list and be.
                    For Each objhijos In be.Hijos
                        If Not IsNothing(objCaracteristicaBE_AFETAR) Then
                            be.Caracteristicas.Remove(objCaracteristicaBE_AFETAR)
                        End If
                        Dim objList As List(Of Producto_BE.CaracteristicasBE) = New List(Of Producto_BE.CaracteristicasBE)
                        objCaracteristicaBE_AFETAR = New Producto_BE.CaracteristicasBE
                        objCaracteristicaBE_AFETAR.Iditem = objhijos.Iditem_color
                        be.Codigo_Producto = objhijos.Codigo_hijo
                        be.Producto = objhijos.Descripcion
                        be.IdAuditoria = 0
                        If objListCaracteristicasBE Is Nothing Then objListCaracteristicasBE = New List(Of Producto_BE.CaracteristicasBE)
                        objList = objListCaracteristicasBE
                        objList.Add(objCaracteristicaBE_AFETAR)
                        be.Caracteristicas = objList
                        Call Nuevo(be)
                    Next
                    ' Reached once every child has been passed to Nuevo. An empty Hijos list
                    ' returns True without saving anything.
                    Return True
                Catch ex As Exception
                    ' Exceptions from any child stop the loop. Children saved before it stay
                    ' saved, and the error is rethrown with only its message.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
