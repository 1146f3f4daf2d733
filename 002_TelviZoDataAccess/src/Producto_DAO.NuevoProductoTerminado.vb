' Saves a finished product and its child variants to SQL Server through the Enterprise Library
' data block. The main routine opens one transaction, records an audit entry and movement, and
' inserts the product row. In the same transaction it adds batched inserts for characteristics,
' price-list rows and recipe lines, then commits. After the commit each child in Hijos is saved by
' rewriting the same entity and passing it to Nuevo; the second routine runs only that child loop.
' Three helpers build the batched SQL with positional parameters @p0, @p1… and bind them in the
' same order; the entity is changed in place, so the caller sees the last child's values
' afterwards.
Imports System.Configuration
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


Partial Public Class Producto_DAO

    ''' <summary>
    ''' Returns True only when the audit movement and the product row both succeeded and the commit
    ''' was done; it returns False after a rollback otherwise, and failures are rethrown.
    ''' </summary>
    Public Shared Function nuevoProductoTerminado(ByVal be As Producto_BE) As Boolean
        Dim comando, comando2 As DbCommand
        Dim cadena, cadena2 As String
        Dim db As New SqlDatabase(General.Conexion)
        Dim obe As New Producto_BE.CompraBE
        Dim carce_item As New Producto_BE.CaracteristicasBE
        Dim lista_carac = New List(Of Producto_BE.CaracteristicasBE)
        Dim lprecio As New Producto_BE.ListaPreciosBE
        Dim receta_produ As Producto_BE.RecetaBE
        ' Keeps the parent's own characteristics list before the child loop replaces
        ' be.Caracteristicas, so every child gets the parent's items rather than the previous
        ' child's.
        lista_carac = be.Caracteristicas

        Try
            Using conexion As DbConnection = db.CreateConnection

                conexion.Open()
                Dim tx As DbTransaction
                ' Every insert up to the commit shares this transaction, so a failed step undoes
                ' the audit entry as well as the product rows.
                tx = conexion.BeginTransaction()
                Try

                    ' An id of 0 means no audit record yet, so one is created inside the
                    ' transaction; a caller may instead pass an existing id.
                    If be.IdAuditoria = 0 Then
                        be.IdAuditoria = Auditoria_DAO.Nuevo("PRODUCTOS", tx)
                    End If

                    ' If no positive audit id is obtained, or the movement is not recorded,
                    ' nothing is inserted and control falls to the rollback that returns False.
                    If be.IdAuditoria > 0 Then
                        Dim okey_bit As Boolean = Auditoria_DAO.Nuevo_Movimientos(be.IdAuditoria, 1, be.Producto, tx)
                        If okey_bit = True Then

                            cadena = "INSERT INTO productos " &
                            "(codigo_producto,producto,codigo_estado,codigo_unimed," &
                            "idcategoria,idlinea,idsublinea,codigo_padre,codigo_marca,flag_inafecto,flag_percepcion," &
                            "secuencia_producto,flag_no_kardex,idempresa,idauditoria,producto2,codigo_barras," &
                            "flag_planificacion,codigo_botella ,codigo_caja,flag_retornable,factor,flag_maquinaria,flag_padre ,idpersona,tipo_producto,coleccion,nombre_producto,flag_automatico,flag_solo_padre)" &
                            " VALUES (" &
                            "@codigo_producto,@producto,@codigo_estado,@codigo_unimed," &
                            "@idcategoria,@idlinea,@idsublinea,@codigo_padre,@codigo_marca,@flag_inafecto,@flag_percepcion," &
                            "@secuencia_producto,@flag_no_kardex,@idempresa,@idauditoria,@producto2,@codigo_barras," &
                            "@flag_planificacion,@codigo_botella,@codigo_caja,@flag_retornable,@factor,@flag_maquinaria,@flag_padre,@idpersona,@tipo_producto,@coleccion,@nombre_producto,@flag_automatico,@flag_solo_padre)"

                            comando = db.GetSqlStringCommand(cadena)
                            AgregarParametroProductoTerminado(comando, "@codigo_producto", be.Codigo_Producto)
                            AgregarParametroProductoTerminado(comando, "@producto", be.Producto)
                            AgregarParametroProductoTerminado(comando, "@codigo_estado", be.Codigo_Estado)
                            ' Empty strings and zero ids become DBNull, so optional columns are
                            ' stored as NULL rather than as "" or 0.
                            AgregarParametroProductoTerminado(comando, "@codigo_unimed", IIf(be.Codigo_UniMed = "", DBNull.Value, be.Codigo_UniMed))
                            AgregarParametroProductoTerminado(comando, "@idcategoria", IIf(be.Idcategoria = 0, DBNull.Value, be.Idcategoria))
                            AgregarParametroProductoTerminado(comando, "@idlinea", IIf(be.Idlinea = 0, DBNull.Value, be.Idlinea))
                            AgregarParametroProductoTerminado(comando, "@idsublinea", IIf(be.Idsublinea = 0, DBNull.Value, be.Idsublinea))
                            AgregarParametroProductoTerminado(comando, "@codigo_padre", IIf(be.Codigo_Padre = "", DBNull.Value, be.Codigo_Padre))
                            AgregarParametroProductoTerminado(comando, "@codigo_marca", IIf(be.Codigo_Marca = 0, DBNull.Value, be.Codigo_Marca))
                            AgregarParametroProductoTerminado(comando, "@flag_inafecto", be.Flag_Inafecto)
                            AgregarParametroProductoTerminado(comando, "@flag_percepcion", be.Flag_Percepcion)
                            AgregarParametroProductoTerminado(comando, "@secuencia_producto", be.Secuencia_Producto)
                            AgregarParametroProductoTerminado(comando, "@flag_no_kardex", be.Flag_No_Kardex)
                            ' The company comes from the idempresa app setting, not from the
                            ' entity; if the setting is missing, the parameter helper binds "" in
                            ' its place.
                            AgregarParametroProductoTerminado(comando, "@idempresa", ConfigurationManager.AppSettings("idempresa"))
                            AgregarParametroProductoTerminado(comando, "@idauditoria", be.IdAuditoria)
                            AgregarParametroProductoTerminado(comando, "@producto2", be.Producto2)
                            AgregarParametroProductoTerminado(comando, "@codigo_barras", IIf(be.Codigo_Barras = "", DBNull.Value, be.Codigo_Barras))
                            AgregarParametroProductoTerminado(comando, "@flag_planificacion", be.Flag_planificacion)
                            AgregarParametroProductoTerminado(comando, "@codigo_botella", IIf(be.Codigo_botella = "", DBNull.Value, be.Codigo_botella))
                            AgregarParametroProductoTerminado(comando, "@codigo_caja", IIf(be.Codigo_caja = "", DBNull.Value, be.Codigo_caja))
                            AgregarParametroProductoTerminado(comando, "@flag_retornable", IIf(be.Flag_retornable = "", DBNull.Value, be.Flag_retornable))
                            AgregarParametroProductoTerminado(comando, "@factor", IIf(be.Factor = 0, DBNull.Value, be.Factor))
                            AgregarParametroProductoTerminado(comando, "@flag_maquinaria", be.Flag_maquinaria)
                            ' Unlike the other optional fields, an empty Flag_Padre is stored as
                            ' "N", not NULL.
                            AgregarParametroProductoTerminado(comando, "@flag_padre", IIf(be.Flag_Padre = "", "N", be.Flag_Padre))
                            AgregarParametroProductoTerminado(comando, "@idpersona", IIf(be.Idpersona = 0, DBNull.Value, be.Idpersona))
                            AgregarParametroProductoTerminado(comando, "@tipo_producto", IIf(be.Tipo_Producto = 0, DBNull.Value, be.Tipo_Producto))
                            AgregarParametroProductoTerminado(comando, "@coleccion", IIf(be.Coleccion = "", DBNull.Value, be.Coleccion))
                            AgregarParametroProductoTerminado(comando, "@nombre_producto", IIf(be.nombre_producto = "", DBNull.Value, be.nombre_producto))
                            AgregarParametroProductoTerminado(comando, "@flag_automatico", IIf(be.flag_automatico = "", DBNull.Value, be.flag_automatico))
                            AgregarParametroProductoTerminado(comando, "@flag_solo_padre", IIf(be.Flag_Solo_Padre = "", DBNull.Value, be.Flag_Solo_Padre))
                            comando.CommandTimeout = 100000000
                            ' Success requires exactly one affected row; any other count skips the
                            ' detail inserts and leads to the rollback.
                            Dim okey As Boolean = db.ExecuteNonQuery(comando, tx) = 1
                            If okey = True Then
                                If Not IsNothing(be.Caracteristicas) Then
                                    ' All characteristic inserts are joined into one batch so they
                                    ' run in a single round trip; the product code is one named
                                    ' parameter shared by every statement.
                                    cadena2 = ""
                                    Dim valores_caracteristicas As New List(Of Object)
                                    For Each carce_item In be.Caracteristicas
                                        ' Each Iditem gets the next positional name, e.g. three
                                        ' items give @p0, @p1, @p2 in list order.
                                        cadena2 = cadena2 & "insert into productos_caracteristicas(codigo_producto,iditem) values(@codigo_producto," & ParametroProductoTerminado(valores_caracteristicas, carce_item.Iditem) & "); "
                                    Next
                                    ' An empty Caracteristicas list leaves cadena2 empty, so no
                                    ' command is sent.
                                    If cadena2 <> "" Then
                                        comando2 = db.GetSqlStringCommand(cadena2)
                                        AgregarParametroProductoTerminado(comando2, "@codigo_producto", be.Codigo_Producto)
                                        AgregarParametrosProductoTerminado(comando2, valores_caracteristicas)
                                        comando2.CommandTimeout = 100000000
                                        db.ExecuteNonQuery(comando2, tx)
                                    End If
                                End If
                                ''Detalle de Lista de Precios
                                If Not IsNothing(be.ListaPrecios) Then
                                    ' Marks the first price line, so the header row for the list
                                    ' is written only once.
                                    Dim ban_padre_lista As Boolean = True
                                    cadena = ""
                                    Dim valores_precios As New List(Of Object)
                                    For Each lprecio In be.ListaPrecios
                                        ' Price rows are built only for a parent product; for any
                                        ' other flag cadena stays empty and nothing is inserted.
                                        If be.Flag_Padre = "S" Then
                                            If ban_padre_lista Then
                                                ban_padre_lista = False
                                                ' The header row uses the Idlista of the first price
                                                ' line only; every line, the first included, then
                                                ' adds its own item row.
                                                cadena = " insert into lista_precios_detalle(idlista,codigo_producto)  values(" & ParametroProductoTerminado(valores_precios, lprecio.Idlista) & ",@codigo_producto);" ''inserta precio padre
                                            End If
                                            cadena = cadena & " insert into lista_precios_detalle_item(idlista,idprecio,codigo_producto,precio,porc_descuento) values(" &
                                                ParametroProductoTerminado(valores_precios, lprecio.Idlista) & "," &
                                                ParametroProductoTerminado(valores_precios, lprecio.Idprecio) & ",@codigo_producto," &
                                                ParametroProductoTerminado(valores_precios, lprecio.Precio) & "," &
                                                ParametroProductoTerminado(valores_precios, lprecio.Descuento) & ");"  ''inserta precio hijo
                                        End If
                                    Next

                                    If cadena <> "" Then
                                        ' Releases the product insert command before the variable
                                        ' is reused for the price batch.
                                        comando.Dispose()
                                        comando = db.GetSqlStringCommand(cadena)
                                        AgregarParametroProductoTerminado(comando, "@codigo_producto", be.Codigo_Producto)
                                        AgregarParametrosProductoTerminado(comando, valores_precios)
                                        db.ExecuteNonQuery(comando, tx)
                                    End If

                                    ''dejamos de enviar la lista de precios al servidor
                                    If General.CredencialSistema = 155 Then
                                        ' When the system credential is 155, the price list is
                                        ' cleared on the entity after it has been saved, so it is
                                        ' no longer on the entity during the child saves or when
                                        ' the caller gets it back.
                                        be.ListaPrecios = Nothing
                                    End If

                                End If
                                If Not IsNothing(be.Receta) Then
                                    cadena = ""
                                    ' Disposes whichever command the variable holds at this point,
                                    ' the product insert or the price batch, before the recipe
                                    ' batch reuses it.
                                    comando.Dispose()

                                    receta_produ = New Producto_BE.RecetaBE
                                    Dim valores_receta As New List(Of Object)
                                    For Each receta_produ In be.Receta
                                        ' Each recipe line adds three positional values, so two
                                        ' lines use @p0 to @p5; the parent code fills the first
                                        ' column through the shared named parameter.
                                        cadena = cadena & "insert into productos_receta_produccion (idproducto,codigo_producto,codigo_unimed,cantidad) values(@codigo_producto," &
                                            ParametroProductoTerminado(valores_receta, receta_produ.codigo_producto) & "," &
                                            ParametroProductoTerminado(valores_receta, receta_produ.codigo_unimed) & "," &
                                            ParametroProductoTerminado(valores_receta, receta_produ.cantidad) & ");"
                                    Next

                                    If cadena <> "" Then
                                        comando = db.GetSqlStringCommand(cadena)
                                        AgregarParametroProductoTerminado(comando, "@codigo_producto", be.Codigo_Producto)
                                        AgregarParametrosProductoTerminado(comando, valores_receta)
                                        comando.CommandTimeout = 100000000
                                        db.ExecuteNonQuery(comando, tx)
                                    End If
                                End If
                                ' Children are saved as non-parents. Codigo_Padre must take the
                                ' parent code here, before Codigo_Producto is overwritten with
                                ' each child's code.
                                be.Flag_Padre = "N"
                                be.Codigo_Padre = "N"
                                be.Codigo_Padre = be.Codigo_Producto
                                ' The parent's rows are committed before any child is saved, so a
                                ' failure in a child does not undo the parent.
                                tx.Commit()
                                Dim hijos As New Producto_BE.HijosBE, carce_aux As New Producto_BE.CaracteristicasBE, carce_aux_item As New Producto_BE.CaracteristicasBE
                                ' Each child reuses the same entity: its code, description,
                                ' cleared audit id and characteristics replace the previous
                                ' values, and Nuevo saves it outside the committed transaction.
                                For Each hijos In be.Hijos
                                    Dim lista_carac2 = New List(Of Producto_BE.CaracteristicasBE)

                                    carce_aux = New Producto_BE.CaracteristicasBE
                                    ' Each child's characteristics start with its color and size
                                    ' items, followed by the parent's own items.
                                    carce_aux.Iditem = hijos.Iditem_color
                                    lista_carac2.Add(carce_aux)
                                    carce_aux = New Producto_BE.CaracteristicasBE
                                    carce_aux.Iditem = hijos.Iditem_talla
                                    lista_carac2.Add(carce_aux)


                                    If Not IsNothing(lista_carac) Then
                                        For Each carce_aux_item In lista_carac
                                            lista_carac2.Add(carce_aux_item)
                                        Next
                                    End If
                                    be.Codigo_Producto = hijos.Codigo_hijo
                                    be.Producto = hijos.Descripcion
                                    ' Clears the audit id carried over from the parent or the
                                    ' previous child before this child is saved.
                                    be.IdAuditoria = 0
                                    be.Caracteristicas = lista_carac2
                                    Nuevo(be)
                                Next


                                Return True
                            End If
                        End If
                    End If
                    ' Reached when the audit step fails or the product insert does not affect
                    ' exactly one row.
                    tx.Rollback()
                    Return False
                Catch ex As Exception
                    ' After a commit or rollback the transaction's Connection is Nothing, so this
                    ' check avoids a second rollback when a child save throws after the commit.
                    If tx.Connection IsNot Nothing Then tx.Rollback()
                    ' Resets the audit id so that a retry with this entity creates a new audit
                    ' record instead of reusing one whose transaction was rolled back.
                    be.IdAuditoria = 0
                    ' Only the message is passed on to the caller; the original exception is not
                    ' attached.
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Saves only the child variants of an existing parent. The transaction is opened and committed
    ''' with nothing run in it, so each child is saved on its own through Nuevo.
    ''' </summary>
    Public Shared Function nuevoHijoProductoTerminado(ByVal be As Producto_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim obe As New Producto_BE.CompraBE
        Dim hijos_aux_color As String = ""
        Dim carce As New Producto_BE.CaracteristicasBE
        Dim lista_carac = New List(Of Producto_BE.CaracteristicasBE)
        ' Kept before the loop for the same reason as in nuevoProductoTerminado:
        ' be.Caracteristicas is replaced for every child.
        lista_carac = be.Caracteristicas

        Try
            Using conexion As DbConnection = db.CreateConnection

                conexion.Open()
                Dim tx As DbTransaction
                tx = conexion.BeginTransaction()
                Try
                    be.Flag_Padre = "N"
                    be.Codigo_Padre = "N"
                    ' Sets the parent code from the current product code before the loop changes
                    ' it to each child's code.
                    be.Codigo_Padre = be.Codigo_Producto
                    ' Keeps the parent name, because be.nombre_producto is overwritten for every
                    ' child.
                    hijos_aux_color = be.nombre_producto
                    tx.Commit()
                    Dim hijos As New Producto_BE.HijosBE, carce_aux As New Producto_BE.CaracteristicasBE, carce_aux_item As New Producto_BE.CaracteristicasBE
                    For Each hijos In be.Hijos
                        Dim lista_carac2 = New List(Of Producto_BE.CaracteristicasBE)

                        carce_aux = New Producto_BE.CaracteristicasBE
                        carce_aux.Iditem = hijos.Iditem_color
                        lista_carac2.Add(carce_aux)
                        carce_aux = New Producto_BE.CaracteristicasBE
                        carce_aux.Iditem = hijos.Iditem_talla
                        lista_carac2.Add(carce_aux)


                        If Not IsNothing(lista_carac) Then
                            For Each carce_aux_item In lista_carac
                                lista_carac2.Add(carce_aux_item)
                            Next
                        End If
                        be.Codigo_Producto = hijos.Codigo_hijo
                        be.Producto = hijos.Descripcion
                        ' Builds the child name from the saved parent name, e.g. "Polo", "Rojo"
                        ' and "M" give "Polo Rojo M". Without the saved copy, a second child would
                        ' be named "Polo Rojo M Azul L".
                        be.nombre_producto = hijos_aux_color & " " & hijos.Colores & " " & hijos.Tallas
                        be.IdAuditoria = 0
                        be.Caracteristicas = lista_carac2
                        Nuevo(be)
                    Next
                    ' Returns True once all children have been handed to Nuevo; an exception from
                    ' any child is rethrown instead.
                    Return True
                Catch ex As Exception
                    If tx.Connection IsNot Nothing Then tx.Rollback()
                    be.IdAuditoria = 0
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Private Shared Function ParametroProductoTerminado(ByVal valores As List(Of Object), ByVal valor As Object) As String
        valores.Add(valor)
        Return "@p" & (valores.Count - 1)
    End Function

    Private Shared Sub AgregarParametrosProductoTerminado(ByVal comando As DbCommand, ByVal valores As List(Of Object))
        For i As Integer = 0 To valores.Count - 1
            AgregarParametroProductoTerminado(comando, "@p" & i, valores(i))
        Next
    End Sub

    Private Shared Sub AgregarParametroProductoTerminado(ByVal comando As DbCommand, ByVal nombre As String, ByVal valor As Object)
        Dim parametro As DbParameter = comando.CreateParameter()
        parametro.ParameterName = nombre
        ' Nothing is bound as an empty string, not NULL; DBNull.Value is not Nothing, so callers
        ' that want NULL pass DBNull explicitly.
        parametro.Value = If(valor, "")
        comando.Parameters.Add(parametro)
    End Sub

End Class
