Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities.General
Imports TelviZo.BusinessEntities
Imports Utilitarios
Imports System.Windows.Forms
Imports SPM
Imports System.Configuration

Partial Public Class Kardex_DAO

    ''' <summary>
    ''' Records a transfer as two linked stock-movement headers, one for BE.IdAlmacen and one for
    ''' BE.Idalmacen_destino. Each header gets its own copy of every detail line, and both
    ''' warehouses' document counters are advanced, all inside one transaction that this method
    ''' opens and owns. Tipo_movimiento "S" makes the source side an exit and the destination side
    ''' an entry; "I" swaps them. It returns the source header's document number after commit, and 0
    ''' when a step affects an unexpected row count or anything throws.
    ''' </summary>
    Public Shared Function Nuevo_Tranferencia_Ajuste(BE As Kardex_BE) As Integer
        Dim comando As DbCommand
        Dim idkardex As Integer
        Dim idkardex_ing As Integer
        Dim Numero_Documento As Integer
        Dim Numero_Documento_Ing As Integer
        ' Both queries read the same maximum because they run before either header is inserted.
        ' The UPDLOCK and HOLDLOCK hints keep their range locks until the transaction ends, so
        ' another run of this read waits until commit or rollback.
        Dim Cadena As String = "select max(idkardex)  as idkardex from cabecera_kardex  with(updlock, holdlock) "
        Dim Cadena2 As String = "select max(idkardex) as idkardex from cabecera_kardex  with(updlock, holdlock) "
        Dim database As New SqlDatabase(General.Conexion)
        comando = database.GetSqlStringCommand(Cadena)
        Dim comando1 As DbCommand = database.GetSqlStringCommand(Cadena2)
        Dim Secuencia As Integer = 0
        Dim Secuencia2 As Integer = 0
        Try

            Using Cn As DbConnection = database.CreateConnection

                Cn.Open()
                ' Every command below runs on Tran, and each reader is closed before the next
                ' command uses the same connection.
                Dim Tran As DbTransaction = Cn.BeginTransaction
                Try
                    Dim Dr As DbDataReader = database.ExecuteReader(comando, Tran)
                    If Dr.HasRows Then
                        While Dr.Read
                            ' With a maximum of 120 the source header gets 121. The loop keeps the
                            ' value from the last row read.
                            idkardex = Dr("idkardex") + 1
                        End While
                    Else
                        ' Reached only when the reader returns no rows at all.
                        idkardex = 1
                    End If
                    Dr.Close()

                    comando.Dispose()
                    Cadena = ""
                    ' The source warehouse's counter depends on direction: num_salida for an exit,
                    ' num_ingreso for an entry. The next number is the stored value plus one, so
                    ' 57 gives 58. The stored counter itself is incremented further down, after
                    ' both headers are written.
                    If BE.Tipo_movimiento = "S" Then
                        Cadena = "select num_salida as numero_documento from almacenes_empresas  with(nolock) where idempresa='" & ConfigurationManager.AppSettings("idempresa") & " ' and idalmacen='" & BE.IdAlmacen & "' ORDER BY numero_documento"
                    ElseIf BE.Tipo_movimiento = "I" Then
                        Cadena = "select num_ingreso as numero_documento from almacenes_empresas  with(nolock) where idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and idalmacen='" & BE.IdAlmacen & "' ORDER BY numero_documento"
                    End If
                    comando = database.GetSqlStringCommand(Cadena)
                    Dr = database.ExecuteReader(comando, Tran)
                    If Dr.HasRows Then
                        While Dr.Read
                            Numero_Documento = Dr("numero_documento") + 1
                        End While
                    Else
                        ' Without a counter row for the source warehouse, the method returns 0
                        ' before anything is inserted.
                        Return 0
                    End If
                    Dr.Close()
                    comando.Dispose()
                    Cadena = ""

                    Dr = database.ExecuteReader(comando1, Tran)
                    If Dr.HasRows Then
                        While Dr.Read
                            ' Adding two reserves the id after the source header's. With a maximum
                            ' of 120, the source gets 121 and the destination header gets 122, and
                            ' each header stores the other's id as its link.
                            idkardex_ing = Dr("idkardex") + 2
                        End While
                    Else
                        idkardex_ing = 1
                    End If

                    Dr.Close()
                    comando1.Dispose()
                    Cadena2 = ""
                    ' The destination warehouse uses the opposite counter, so an exit from the
                    ' source is numbered as an entry at the destination, and vice versa.
                    If BE.Tipo_movimiento = "S" Then
                        Cadena2 = "select num_ingreso as numero_documento from almacenes_empresas  with(nolock) where idempresa='" & ConfigurationManager.AppSettings("idempresa") & " ' and idalmacen='" & BE.Idalmacen_destino & "' ORDER BY numero_documento"
                    ElseIf BE.Tipo_movimiento = "I" Then
                        Cadena2 = "select num_salida as numero_documento from almacenes_empresas  with(nolock) where idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and idalmacen='" & BE.Idalmacen_destino & "' ORDER BY numero_documento"
                    End If
                    comando1 = database.GetSqlStringCommand(Cadena2)
                    Dr = database.ExecuteReader(comando1, Tran)
                    If Dr.HasRows Then
                        While Dr.Read
                            Numero_Documento_Ing = Dr("numero_documento") + 1
                        End While
                    Else
                        Return 0
                    End If
                    Dr.Close()
                    comando1.Dispose()
                    Cadena2 = ""

                    ' The source header sets its own id explicitly and uses series 1, estado '01'
                    ' and codigo_guia_tipo '02'. For an exit it stores idkardex_ing as the
                    ' destination link and the destination warehouse as
                    ' codigo_almacen_transferencia. For an entry, both values go into the origin
                    ' columns instead.
                    Cadena = "INSERT INTO cabecera_kardex (IDEMPRESA,idkardex,IDALMACEN,CODIGO_DOCUMENTO,NUMERO_SERIE,NUMERO_DOCUMENTO,FECHA,NOMBRE,GLOSA," & _
                                "CODIGO_ESTADO,CODIGO_INVENTARIO,codigo_guia_almacen_origen,codigo_guia_almacen_destino,codigo_guia_tipo,codigo_almacen_transferencia,codigo_almacen_origen,Codigo_Movimiento,FLAG_POS,FLAG_DIFERIDO,FLAG_RAPIDO) VALUES ('" & ConfigurationManager.AppSettings("idempresa") & "','" & idkardex & "','" & BE.IdAlmacen & "'," & _
                                "'" & BE.Codigo_Documento & "',1,'" & Numero_Documento & "','" & MiFecha(BE.Fecha.Date) & "',"
                    Cadena &= "@Nombre,@Glosa,"
                    Cadena &= "'01','" & BE.Idinventario & "'," & ""
                    Cadena &= "" & IIf(BE.Tipo_movimiento = "I", "'" & idkardex_ing & "'", "NULL") & ""
                    Cadena &= "," & IIf(BE.Tipo_movimiento = "S", "'" & idkardex_ing & "'", "NULL") & ""
                    Cadena &= "," & "'02'," & IIf(BE.Tipo_movimiento = "S", "'" & BE.Idalmacen_destino & "'", "NULL") & ""
                    Cadena &= "," & IIf(BE.Tipo_movimiento = "I", "'" & BE.Idalmacen_destino & "'", "NULL") & "," & ""
                    Cadena &= "" & IIf(BE.IdMovimiento = Nothing, "NULL", "'" & BE.IdMovimiento & "'") & ""
                    Cadena &= ",'N','N','N')"
                    comando = database.GetSqlStringCommand(Cadena)
                    ' An empty Nombre is stored as NULL, while a missing Glosa is stored as an
                    ' empty string. The destination header follows the same rule.
                    database.AddInParameter(comando, "@Nombre", DbType.String, IIf(BE.Nombre = "", DBNull.Value, BE.Nombre))
                    database.AddInParameter(comando, "@Glosa", DbType.String, If(BE.Glosa, ""))

                    'cabecera_guia_ing
                    Cadena2 = "INSERT INTO cabecera_kardex (CODIGO_EMPRESA,CODIGO_GUIA_ALMACEN,CODIGO_ALMACEN,CODIGO_DOCUMENTO,NUMERO_SERIE,NUMERO_DOCUMENTO,FECHA,NOMBRE,GLOSA," & _
                                "CODIGO_ESTADO,CODIGO_INVENTARIO,FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION,codigo_guia_almacen_origen,codigo_guia_almacen_destino,codigo_guia_tipo,codigo_almacen_transferencia,codigo_almacen_origen,Codigo_Movimiento,FLAG_POS,FLAG_DIFERIDO,FLAG_RAPIDO) VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & idkardex_ing & "','" & BE.Idalmacen_destino & "'," & _
                                "'" & BE.Codigo_Documento & "',1,'" & Numero_Documento_Ing & "','" & MiFecha(BE.Fecha.Date) & "',"
                    Cadena2 &= "@Nombre,@Glosa,"
                    Cadena2 &= "'01','" & BE.Idinventario & "'," & "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'," & ""
                    ' The destination header mirrors the source. For an exit it points back to
                    ' idkardex and BE.IdAlmacen through the origin columns; for an entry it does
                    ' so through the destination columns, so the two headers reference each other.
                    Cadena2 &= "" & IIf(BE.Tipo_movimiento = "I", "NULL", "'" & idkardex & "'") & ""
                    Cadena2 &= "," & IIf(BE.Tipo_movimiento = "S", "NULL", "'" & idkardex & "'") & ""
                    Cadena2 &= "," & "'02'," & IIf(BE.Tipo_movimiento = "S", "NULL", "'" & BE.IdAlmacen & "'") & ""
                    Cadena2 &= "," & IIf(BE.Tipo_movimiento = "I", "NULL", "'" & BE.IdAlmacen & "'") & "," & ""
                    Cadena2 &= "" & IIf(BE.IdMovimiento = Nothing, "NULL", "'" & BE.IdMovimiento & "'") & ""
                    Cadena2 &= ",'N','N','N')"
                    comando1 = database.GetSqlStringCommand(Cadena2)
                    database.AddInParameter(comando1, "@Nombre", DbType.String, IIf(BE.Nombre = "", DBNull.Value, BE.Nombre))
                    database.AddInParameter(comando1, "@Glosa", DbType.String, If(BE.Glosa, ""))
                    Dim Cadena_det As String = ""
                    Dim Cadena2_det As String = ""

                    ' Each header insert must report exactly one affected row. Any other count
                    ' skips to the rollback at the end.
                    If database.ExecuteNonQuery(comando, Tran) = 1 Then
                        If database.ExecuteNonQuery(comando1, Tran) = 1 Then
                            ' With no Detalles both batches stay empty, and the headers are
                            ' committed without lines.
                            If BE.Detalles Is Nothing Then
                                Cadena_det = ""
                                Cadena2_det = ""
                            Else
                                ' Each detail produces one INSERT in each batch, separated by
                                ' semicolons, with the same Secuencia, quantity and price. The
                                ' source copy carries the destination warehouse in
                                ' almacen_transferencia, and the destination copy carries the
                                ' source warehouse. Secuencia and Secuencia2 count the statements,
                                ' so both end equal to the number of details.
                                For Each DETALLE As Kardex_BE.DetalleBE In BE.Detalles
                                    Secuencia += 1
                                    Cadena_det &= "INSERT INTO detalle_kardex (CODIGO_EMPRESA,CODIGO_GUIA_ALMACEN,CODIGO_ALMACEN,"
                                    Cadena_det &= "SECUENCIA,CODIGO_MOVIMIENTO,FECHA,"
                                    Cadena_det &= "CANTIDAD,PRECIO_UNITARIO,CODIGO_PRODUCTO,"
                                    Cadena_det &= "VALOR_MANUAL,CODIGO_ESTADO,CODIGO_UNIMED,"
                                    Cadena_det &= "almacen_transferencia,secuencia_origen,"
                                    Cadena_det &= "FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION)"
                                    Cadena_det &= "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & idkardex & "','" & BE.IdAlmacen & "',"
                                    Cadena_det &= "'" & DETALLE.Secuencia & "','" & DETALLE.Idmovimiento & "','" & MiFecha(BE.Fecha.Date) & "',"
                                    Cadena_det &= "'" & DETALLE.Cantidad & "','" & DETALLE.Precio_Unitario & "','" & SqlTexto(DETALLE.Codigo_Producto) & "',"
                                    Cadena_det &= "'S','01',"
                                    Cadena_det &= "" & IIf(DETALLE.Codigo_UniMed = "", "NULL", "'" & SqlTexto(DETALLE.Codigo_UniMed) & "'") & ","
                                    Cadena_det &= "'" & BE.Idalmacen_destino & "','" & DETALLE.Secuencia & "',"
                                    Cadena_det &= "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'); "
                                    Secuencia2 += 1
                                    Cadena2_det &= "INSERT INTO detalle_kardex (CODIGO_EMPRESA,CODIGO_GUIA_ALMACEN,CODIGO_ALMACEN,"
                                    Cadena2_det &= "SECUENCIA,CODIGO_MOVIMIENTO,FECHA,"
                                    Cadena2_det &= "CANTIDAD,PRECIO_UNITARIO,CODIGO_PRODUCTO,"
                                    Cadena2_det &= "VALOR_MANUAL,CODIGO_ESTADO,CODIGO_UNIMED,"
                                    Cadena2_det &= "almacen_transferencia,secuencia_origen,"
                                    Cadena2_det &= "FECHA_CREACION, USUARIO_CREACION, MAQUINA_CREACION)"
                                    Cadena2_det &= "VALUES ('" & ConfigurationManager.AppSettings("codigo_empresa") & "','" & idkardex_ing & "','" & BE.Idalmacen_destino & "',"
                                    Cadena2_det &= "'" & DETALLE.Secuencia & "','" & DETALLE.Idmovimiento & "','" & MiFecha(BE.Fecha.Date) & "',"
                                    Cadena2_det &= "'" & DETALLE.Cantidad & "','" & DETALLE.Precio_Unitario & "','" & SqlTexto(DETALLE.Codigo_Producto) & "',"
                                    Cadena2_det &= "'S','01',"
                                    Cadena2_det &= "" & IIf(DETALLE.Codigo_UniMed = "", "NULL", "'" & SqlTexto(DETALLE.Codigo_UniMed) & "'") & ","
                                    Cadena2_det &= "'" & BE.IdAlmacen & "','" & DETALLE.Secuencia & "',"
                                    Cadena2_det &= "'" & MiFecha(Now) & "','" & ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "'); "

                                Next
                            End If

                            Dim Cadena_alma As String = ""
                            Dim Cadena2_alma As String = ""


                            ' An exit adds one to num_salida at the source and to num_ingreso at
                            ' the destination; an entry does the reverse. This matches the
                            ' counters read at the start of the transaction.
                            If BE.Tipo_movimiento = "S" Then

                                Cadena_alma = "update almacenes_empresas set num_salida=num_salida+1 where idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and idalmacen='" & BE.IdAlmacen & "'"
                            ElseIf BE.Tipo_movimiento = "I" Then
                                Cadena_alma = "update almacenes_empresas set num_ingreso=num_ingreso+1 where idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and idalmacen='" & BE.IdAlmacen & "'"
                            End If
                            Dim comandoAlma As DbCommand = database.GetSqlStringCommand(Cadena_alma)

                            If BE.Tipo_movimiento = "S" Then

                                Cadena2_alma = "update almacenes_empresas set num_ingreso=num_ingreso+1 where idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and idalmacen='" & BE.Idalmacen_destino & "'"
                            ElseIf BE.Tipo_movimiento = "I" Then
                                Cadena2_alma = "update almacenes_empresas set num_salida=num_salida+1 where idempresa='" & ConfigurationManager.AppSettings("idempresa") & "' and idalmacen='" & BE.Idalmacen_destino & "'"
                            End If
                            Dim comando2Alma As DbCommand = database.GetSqlStringCommand(Cadena2_alma)

                            ' Each update must touch exactly one almacenes_empresas row. A missing
                            ' row for either warehouse leads to the rollback, which also removes
                            ' both headers.
                            If database.ExecuteNonQuery(comandoAlma, Tran) = 1 Then
                                If database.ExecuteNonQuery(comando2Alma, Tran) = 1 Then

                                    ' An empty batch means there were no detail lines, either
                                    ' because Detalles was Nothing or because it held no items, so
                                    ' the method commits at once.
                                    If Cadena_det = "" Then
                                        Tran.Commit()
                                        Return Numero_Documento
                                    Else
                                        '---------------------PARA EL CASO DE QUE SI CONTENGAN DETALLES-----------------------
                                        Dim rComando_gd As DbCommand = database.GetSqlStringCommand(Cadena_det)
                                        Dim rComando_gd_2 As DbCommand = database.GetSqlStringCommand(Cadena2_det)
                                        rComando_gd.CommandTimeout = 100000000
                                        rComando_gd_2.CommandTimeout = 100000000
                                        ' ExecuteNonQuery on a batch returns the summed row count
                                        ' of its statements. With 3 details, each batch must
                                        ' report at least 3 rows before the commit.
                                        If database.ExecuteNonQuery(rComando_gd, Tran) >= Secuencia Then
                                            If database.ExecuteNonQuery(rComando_gd_2, Tran) >= Secuencia2 Then
                                                Tran.Commit()

                                                ' The caller receives the source document number,
                                                ' not either header id.
                                                Return Numero_Documento
                                            End If
                                        End If
                                    End If

                                End If

                            End If

                        End If

                    End If
                    ' Reached when any count check fails. The rollback undoes the headers, the
                    ' lines and the counter updates together.
                    Tran.Rollback()
                    Return 0
                Catch ex As Exception
                    ' The rollback comes first so that nothing written so far survives the
                    ' exception.
                    Tran.Rollback()

                    ' Only the message text survives, and the outer handler catches this new
                    ' exception too.
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception

            ' Every exception ends here, including the one rethrown above. Callers therefore get 0
            ' both for failed checks and for errors, and cannot tell the two apart.
            Return 0
        End Try

    End Function

End Class
