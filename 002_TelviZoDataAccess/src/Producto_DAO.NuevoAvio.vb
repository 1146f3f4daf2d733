' Inserts a product row with its characteristic rows, then creates one derived child product for
' each entry in its Hijos list. nuevoAvio opens a connection and a transaction, gets or reuses an
' audit id, records an audit movement, inserts the productos and productos_caracteristicas rows,
' and commits before it loops over the children. Each child is registered by passing the same
' Producto_BE, changed in place with the child's code, description and colour characteristic, to
' Nuevo. nuevoHijoAvios runs only that child loop, for a parent that already exists.
' TextoParametroAvio turns parameter values into text before they are bound.
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Configuration
Imports Newtonsoft.Json

Partial Public Class Producto_DAO


    ''' <summary>
    ''' Converts a value to text for a string parameter. Nothing becomes an empty string, so
    ''' AddInParameter never gets a null reference. Other values go through CStr, so numbers are
    ''' formatted with the current culture.
    ''' </summary>
    Private Shared Function TextoParametroAvio(ByVal valor As Object) As String
        If valor Is Nothing Then
            Return ""
        End If
        Return CStr(valor)
    End Function


    ''' <summary>
    ''' Returns True only when the audit steps succeed and the insert affects exactly one row;
    ''' otherwise it rolls back and returns False. On return, be has been changed in place and holds
    ''' the last child's code, description and colour instead of the parent's values.
    ''' </summary>
    Public Shared Function nuevoAvio(ByVal be As Producto_BE) As Boolean

        Dim ctacon As New Sql.SqlDatabase(General.Conexion)
        Dim be_Compra As New Producto_BE.CompraBE
        Dim be_caracteristicasBE As New Producto_BE.CaracteristicasBE

        Dim lista_caracteristicas As New List(Of Producto_BE.CaracteristicasBE)
        ' lista_caracteristicas points to the same list object as be.Caracteristicas, so additions
        ' made in the child loop are visible through both.
        lista_caracteristicas = be.Caracteristicas
        Try
            Dim cnn As DbConnection = CType(ctacon, Database).CreateConnection()
            Try
                cnn.Open()

                Dim tran As DbTransaction

                ' Audit creation, the movement and both inserts share this transaction, so a
                ' failure in any of them before the commit undoes all of them.
                tran = cnn.BeginTransaction
                ' Records whether Commit has run, so the catch block never rolls back a
                ' transaction that is already committed.
                Dim tranConfirmada As Boolean = False

                Try

                    ' An id of zero means no audit record exists yet. A caller can pass an
                    ' existing positive id to reuse it.
                    If be.IdAuditoria = 0 Then
                        be.IdAuditoria = Auditoria_DAO.Nuevo("PRODUCTOS", tran)
                    End If

                    If be.IdAuditoria > 0 Then
                        ' The movement is logged with type 1 and the product description. If it
                        ' returns False, control falls through to the rollback below.
                        If Auditoria_DAO.Nuevo_Movimientos(be.IdAuditoria, 1, be.Producto, tran) = True Then

                            Dim sql As String

                            sql = "INSERT INTO productos (codigo_producto,producto,codigo_estado,codigo_unimed,idcategoria,idlinea,idsublinea,codigo_padre,codigo_marca," _
                                & "flag_inafecto,flag_percepcion,secuencia_producto,flag_no_kardex,idempresa,idauditoria,producto2,codigo_barras,flag_planificacion,codigo_botella ,codigo_caja," _
                                & "flag_retornable,factor,flag_maquinaria,flag_padre ,idpersona" _
                                & " ) VALUES (@codigo_producto,@producto,@codigo_estado,@codigo_unimed,@idcategoria,@idlinea,@idsublinea,@codigo_padre,@codigo_marca," _
                                & "@flag_inafecto,@flag_percepcion,@secuencia_producto,@flag_no_kardex,@idempresa,@idauditoria,@producto2,@codigo_barras,@flag_planificacion,@codigo_botella,@codigo_caja," _
                                & "@flag_retornable,@factor,@flag_maquinaria,@flag_padre,@idpersona" _
                                & ")"

                            Dim comando As DbCommand = ctacon.GetSqlStringCommand(sql)
                            ctacon.AddInParameter(comando, "@codigo_producto", DbType.String, TextoParametroAvio(be.Codigo_Producto))
                            ctacon.AddInParameter(comando, "@producto", DbType.String, TextoParametroAvio(be.Producto))
                            ctacon.AddInParameter(comando, "@codigo_estado", DbType.String, TextoParametroAvio(be.Codigo_Estado))
                            ' In VB a Nothing string compares equal to "", so missing and empty
                            ' codes are both stored as NULL. The zero numeric ids below are
                            ' likewise stored as NULL rather than 0.
                            ctacon.AddInParameter(comando, "@codigo_unimed", DbType.String, IIf(be.Codigo_UniMed = "", DBNull.Value, TextoParametroAvio(be.Codigo_UniMed)))
                            ctacon.AddInParameter(comando, "@idcategoria", DbType.String, IIf(be.Idcategoria = 0, DBNull.Value, TextoParametroAvio(be.Idcategoria)))
                            ctacon.AddInParameter(comando, "@idlinea", DbType.String, IIf(be.Idlinea = 0, DBNull.Value, TextoParametroAvio(be.Idlinea)))
                            ctacon.AddInParameter(comando, "@idsublinea", DbType.String, IIf(be.Idsublinea = 0, DBNull.Value, TextoParametroAvio(be.Idsublinea)))
                            ctacon.AddInParameter(comando, "@codigo_padre", DbType.String, IIf(be.Codigo_Padre = "", DBNull.Value, TextoParametroAvio(be.Codigo_Padre)))
                            ctacon.AddInParameter(comando, "@codigo_marca", DbType.String, IIf(be.Codigo_Marca = 0, DBNull.Value, TextoParametroAvio(be.Codigo_Marca)))
                            ctacon.AddInParameter(comando, "@flag_inafecto", DbType.String, TextoParametroAvio(be.Flag_Inafecto))
                            ctacon.AddInParameter(comando, "@flag_percepcion", DbType.String, TextoParametroAvio(be.Flag_Percepcion))
                            ctacon.AddInParameter(comando, "@secuencia_producto", DbType.String, TextoParametroAvio(be.Secuencia_Producto))
                            ctacon.AddInParameter(comando, "@flag_no_kardex", DbType.String, TextoParametroAvio(be.Flag_No_Kardex))
                            ' The company id comes from the idempresa app setting. If the key is
                            ' absent, an empty string is bound.
                            ctacon.AddInParameter(comando, "@idempresa", DbType.String, TextoParametroAvio(ConfigurationManager.AppSettings("idempresa")))
                            ctacon.AddInParameter(comando, "@idauditoria", DbType.Int32, be.IdAuditoria)
                            ctacon.AddInParameter(comando, "@producto2", DbType.String, TextoParametroAvio(be.Producto2))
                            ctacon.AddInParameter(comando, "@codigo_barras", DbType.String, IIf(be.Codigo_Barras = "", DBNull.Value, TextoParametroAvio(be.Codigo_Barras)))
                            ctacon.AddInParameter(comando, "@flag_planificacion", DbType.String, TextoParametroAvio(be.Flag_planificacion))
                            ctacon.AddInParameter(comando, "@codigo_botella", DbType.String, IIf(be.Codigo_botella = "", DBNull.Value, TextoParametroAvio(be.Codigo_botella)))
                            ctacon.AddInParameter(comando, "@codigo_caja", DbType.String, IIf(be.Codigo_caja = "", DBNull.Value, TextoParametroAvio(be.Codigo_caja)))
                            ctacon.AddInParameter(comando, "@flag_retornable", DbType.String, IIf(be.Flag_retornable = "", DBNull.Value, TextoParametroAvio(be.Flag_retornable)))
                            ctacon.AddInParameter(comando, "@factor", DbType.Decimal, IIf(be.Factor = 0, DBNull.Value, be.Factor))
                            ctacon.AddInParameter(comando, "@flag_maquinaria", DbType.String, TextoParametroAvio(be.Flag_maquinaria))
                            ' An unset parent flag is stored as "N".
                            ctacon.AddInParameter(comando, "@flag_padre", DbType.String, IIf(be.Flag_Padre = "", "N", TextoParametroAvio(be.Flag_Padre)))
                            ctacon.AddInParameter(comando, "@idpersona", DbType.Int32, IIf(be.Idpersona = 0, DBNull.Value, be.Idpersona))
                            comando.CommandTimeout = 100000000
                            ' Success needs exactly one affected row. Any other count leads to the
                            ' rollback and a False result.
                            Dim res2 As Boolean = ctacon.ExecuteNonQuery(comando, tran) = 1
                            If res2 = True Then




                                Dim ins_caracteristcas As String = ""




                                ' When the list is Nothing or empty, no characteristic rows are
                                ' written. An empty list leaves sqlCaracteristicas empty, so no
                                ' command is built.
                                If Not IsNothing(be.Caracteristicas) Then


                                    Dim sqlCaracteristicas As String = ""
                                    Dim indiceCaracteristica As Integer = 0

                                    For Each be_caracteristicasBE In be.Caracteristicas

                                        ' Builds a single batch with numbered parameters. With two
                                        ' characteristics, the text holds two inserts that use
                                        ' @iditem0 and @iditem1 and share @codigo_producto.
                                        sqlCaracteristicas = sqlCaracteristicas & "insert into productos_caracteristicas(codigo_producto,iditem) " _
                                            & "values(@codigo_producto,@iditem" & indiceCaracteristica & "); "
                                        indiceCaracteristica += 1
                                    Next

                                    If sqlCaracteristicas <> "" Then


                                        Dim comandoCaract As DbCommand = ctacon.GetSqlStringCommand(sqlCaracteristicas)
                                        ctacon.AddInParameter(comandoCaract, "@codigo_producto", DbType.String, TextoParametroAvio(be.Codigo_Producto))
                                        ' Reset so the parameter numbers match those in the SQL
                                        ' text. Both loops walk the list in the same order.
                                        indiceCaracteristica = 0
                                        For Each caracteristica As Producto_BE.CaracteristicasBE In be.Caracteristicas
                                            ctacon.AddInParameter(comandoCaract, "@iditem" & indiceCaracteristica, DbType.String, TextoParametroAvio(caracteristica.Iditem))
                                            indiceCaracteristica += 1
                                        Next
                                        comandoCaract.CommandTimeout = 100000000
                                        ' The affected row count of the characteristic batch is
                                        ' not checked.
                                        ctacon.ExecuteNonQuery(comandoCaract, tran)
                                    End If


                                End If
                                'NUEVO
                                be.Flag_Padre = "N"
                                be.Codigo_Padre = "N"
                                ' This overwrites the "N" assignment just above, so children
                                ' receive the parent's own code as Codigo_Padre.
                                be.Codigo_Padre = be.Codigo_Producto
                                ' Committing here saves the parent before any child is created. If
                                ' Nuevo then throws for a child, the rollback is skipped and the
                                ' exception propagates while the parent stays saved.
                                tran.Commit()
                                tranConfirmada = True


                                Dim be_hijosBE As New Producto_BE.HijosBE
                                Dim be_caracteristicasBE2 As New Producto_BE.CaracteristicasBE

                                be_caracteristicasBE2 = Nothing

                                ' Every child reuses the same be object. The colour characteristic
                                ' added for the previous child is removed first, so each child
                                ' carries the parent's characteristics plus only its own colour.
                                ' Example: with a parent list [A,B] and child colours C1 and C2,
                                ' the children get [A,B,C1] and then [A,B,C2].
                                For Each be_hijosBE In be.Hijos


                                    If Not IsNothing(be_caracteristicasBE2) Then
                                        be.Caracteristicas.Remove(be_caracteristicasBE2)
                                    End If


                                    Dim lista_caracteristicas2 As New List(Of Producto_BE.CaracteristicasBE)
                                    be_caracteristicasBE2 = New Producto_BE.CaracteristicasBE
                                    be_caracteristicasBE2.Iditem = be_hijosBE.Iditem_color
                                    be.Codigo_Producto = be_hijosBE.Codigo_hijo
                                    be.Producto = be_hijosBE.Descripcion
                                    ' Cleared so that the parent's audit id is not passed to the
                                    ' child.
                                    be.IdAuditoria = 0
                                    If Not IsNothing(lista_caracteristicas) Then

                                        ' This assigns the parent's list itself, not a copy, so
                                        ' the Add below grows the parent's list. When the parent
                                        ' had no list, each child gets a fresh list.
                                        lista_caracteristicas2 = lista_caracteristicas
                                    End If

                                    lista_caracteristicas2.Add(be_caracteristicasBE2)
                                    be.Caracteristicas = lista_caracteristicas2

                                    Nuevo(be)


                                Next

                                Return True
                            End If

                        End If


                    End If

                    ' Reached when the audit id is not positive, the movement fails, or the insert
                    ' count is not one.
                    tran.Rollback()
                    Return False

                Catch ex As Exception

                    If Not tranConfirmada Then
                        tran.Rollback()
                    End If
                    ' The rollback covers failures before Commit. The new Exception keeps only the
                    ' message and drops the original type and stack trace.
                    Throw New Exception(ex.Message)


                End Try

            Finally


                If Not cnn Is Nothing Then
                    ' Runs on every path, including the returns inside the inner Try.
                    CType(cnn, IDisposable).Dispose()
                End If

            End Try
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function



    ''' <summary>
    ''' Creates the children of a parent that is already saved, without inserting the parent or
    ''' opening a transaction here. Each child goes through Nuevo with the same in-place changes to
    ''' be as in nuevoAvio. The loop stops at the first exception, which is rethrown with only its
    ''' message.
    ''' </summary>
    Public Shared Function nuevoHijoAvios(ByVal be As Producto_BE) As Boolean

        Dim ctacon As New Sql.SqlDatabase(General.Conexion)
        Dim be_Compra As New Producto_BE.CompraBE
        Dim be_caracteristicasBE As New Producto_BE.CaracteristicasBE

        Dim lista_caracteristicas As New List(Of Producto_BE.CaracteristicasBE)
        lista_caracteristicas = be.Caracteristicas
        Try
            'NUEVO
            be.Flag_Padre = "N"
            be.Codigo_Padre = "N"
            ' Must run before the loop changes Codigo_Producto, because every child takes the
            ' incoming code as its parent code.
            be.Codigo_Padre = be.Codigo_Producto
            Dim be_hijosBE As New Producto_BE.HijosBE
            Dim be_caracteristicasBE2 As New Producto_BE.CaracteristicasBE
            be_caracteristicasBE2 = Nothing
            For Each be_hijosBE In be.Hijos


                If Not IsNothing(be_caracteristicasBE2) Then
                    be.Caracteristicas.Remove(be_caracteristicasBE2)
                End If


                Dim lista_caracteristicas2 As New List(Of Producto_BE.CaracteristicasBE)
                be_caracteristicasBE2 = New Producto_BE.CaracteristicasBE
                be_caracteristicasBE2.Iditem = be_hijosBE.Iditem_color
                be.Codigo_Producto = be_hijosBE.Codigo_hijo
                be.Producto = be_hijosBE.Descripcion
                be.IdAuditoria = 0
                If Not IsNothing(lista_caracteristicas) Then
                    lista_caracteristicas2 = lista_caracteristicas
                End If

                lista_caracteristicas2.Add(be_caracteristicasBE2)
                be.Caracteristicas = lista_caracteristicas2

                Nuevo(be)

            Next

            ' Returns True whenever the loop finishes, since the return value of Nuevo is ignored.
            Return True


        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
