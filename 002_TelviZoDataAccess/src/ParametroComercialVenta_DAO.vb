' Reads and writes the commercial and point-of-sale settings kept in comercial_parametros for the
' company whose id comes from the idempresa app setting. Obtener selects that company's row from
' either the central or the local database. It maps each column onto a ParametroComercialVenta_BE
' and turns NULLs into fixed defaults. Actualiza goes the other way: it writes an entity back into
' the local database and, in the same transaction, copies some of those values onto the branch
' rows in m_sucursales. For the id and code columns, a blank or zero saved by Actualiza is stored
' as NULL and read back by Obtener as the same blank or zero.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
''' <summary>
''' Holds only Shared functions and keeps no state. Each call builds its own SqlDatabase from a
''' connection string, so nothing is cached between calls.
''' </summary>
Public Class ParametroComercialVenta_DAO
    ''' <summary>
    ''' Flag_SC picks the source: True uses the connection string in the conexion_central app
    ''' setting, and False uses General.Conexion(). Returns the filled entity. When no row matches,
    ''' it returns a new entity with Nombre_Tienda set to "" and the other members left at their
    ''' defaults.
    ''' </summary>
    Public Shared Function Obtener(ByVal Flag_SC As Boolean) As ParametroComercialVenta_BE
        Dim db As Database
        ' IIf is a function, so both of its branches are evaluated before the choice is made.
        ' General.Conexion() is therefore called even when Flag_SC is True, and its result is then
        ' discarded.
        db = New SqlDatabase(IIf(Flag_SC = True, System.Configuration.ConfigurationManager.AppSettings("conexion_central"), General.Conexion()))
        Dim comando As DbCommand

        ' Every name in this list must match a lector("...") lookup below, because reading a
        ' column that was not selected raises an IndexOutOfRangeException at run time. The text
        ' ends with a space so the optional column, or the FROM clause, can be appended directly.
        Dim strSQL As String = "SELECT nombre_tienda,razon_social,giro,ruc,direccion1,direccion2,telefono,codigo_almacen,codigo_lista,codigo_canal,puerto_impresion,flag_numerador_caja,codigo_adelanto," &
                         "flag_venta_personal,porc_venta_personal,flag_separaciones,flag_permite_salidas_sin_stock,flag_requiere_obs_dscto,flag_reimprimir," &
                    "aplica_total_nc,flag_bloquea_cierre_diario_pos,flag_importarlista_omitir_dscto,top_reporte_negativos,tipo_auxiliar,codigo_auxiliar," &
                        "mov_sal_venta,mov_ing_dev_venta,mov_sal_canje," &
                        "mov_ing_dev_canje,doc_part_ing,doc_part_sal,doc_guia_rem,mov_ing_despacho,flag_central,ruta_imagenes_productos," &
                        "ruta_imagenes_tarjetas,impresion_etiquetas,puerto_codigo_barra,flag_venta_credito,pwd_venta_credito," &
                        "flag_doc_obligatorio,importe_doc_obligatorio,flag_actualiza_precio,ruta_imagenes_categorias,flag_gift_card," &
                        "flag_retrail,flag_fast_food,ruta_imagenes_lineas,ruta_imagenes_sublineas,ruta_logo_comercial,flag_stock_cero_consultas," &
                         "flag_restaurant,columnas_etiqueta,flag_cheque,flag_tarjeta_credito,redondea_igv,flag_no_ticket_ft,flag_no_ticket_nc," &
                        "ruta_reportes,ruta_imagenes_genericos,flag_gift_card_no_bv_ft,flag_saludo_onomastico,dias_antes_onomastico,dias_despues_onomastico,flag_mostrar_imagen,codigo_adelanto_separacion " &
                        ",idempresa,idlista,idcanal,idalmacen,idprecio,flag_venta_guia, motivo_anulacion " &
                                        ",doc_ticket_boleta,doc_comprobante_factura,doc_comprobante_boleta,doc_comprobante_notacredito" &
                        ",doc_boleta_manual,doc_ticket_factura,doc_factura_manual,doc_ticket_notacredito,doc_notacredito_manual,doc_notaventa" &
                        " ,flag_pago_puntos, ruta_xls, porc_onomastico "
        ' flag_replicar_clientes_sedecentral is requested only from the local database, and the
        ' read further down uses the same Flag_SC test. For False the text ends "porc_onomastico
        ' ,flag_replicar_clientes_sedecentral FROM comercial_parametros ...". For True it ends
        ' "porc_onomastico FROM ...".
        If Flag_SC = False Then
            strSQL = strSQL & ",flag_replicar_clientes_sedecentral "
        End If

        ' WITH (NOLOCK) reads the table at read-uncommitted isolation, without waiting on shared
        ' locks. The filter is by company only, so every row carrying that company id is returned.
        strSQL = strSQL & "FROM comercial_parametros with (nolock) WHERE idempresa=@idempresa"

        comando = db.GetSqlStringCommand(strSQL)
        ' When the idempresa key is missing, If substitutes "" and the query runs with an empty
        ' id.
        db.AddInParameter(comando, "@idempresa", DbType.AnsiString, If(System.Configuration.ConfigurationManager.AppSettings("idempresa"), ""))
        ' Created before the query so the same instance can be returned whether or not a row is
        ' found.
        Dim beLista As New ParametroComercialVenta_BE
        Try
            ' CommandTimeout is in seconds, so 100,000,000 lets the query run for over three years
            ' before ADO.NET gives up.
            comando.CommandTimeout = 100000000
            ' Using disposes the reader even when mapping a column throws, before the Catch below
            ' rewraps the error.
            Using lector As DbDataReader = db.ExecuteReader(comando)
                ' HasRows separates the two ways out. With rows, the entity is returned from
                ' inside the Using. Without rows, control falls through to the empty-name return
                ' after it.
                If lector.HasRows Then
                    ' Each row read overwrites the same entity. If several rows share the company
                    ' id, the entity returned holds the values of the last row read.
                    While lector.Read
                        ' Every mapping follows one pattern: a NULL column becomes a fixed
                        ' default, and any other value is assigned raw and converted to the
                        ' property's type at run time. IIf evaluates both branches, so each column
                        ' is looked up twice. A value that cannot be converted throws
                        ' InvalidCastException, which reaches the Catch below. Strings default to
                        ' "".
                        beLista.Nombre_Tienda = IIf(IsDBNull(lector("nombre_tienda")) = True, "", lector("nombre_tienda"))
                        beLista.Razon_Social = IIf(IsDBNull(lector("razon_social")) = True, "", lector("razon_social"))
                        beLista.Giro = IIf(IsDBNull(lector("giro")) = True, "", lector("giro"))
                        beLista.RUC = IIf(IsDBNull(lector("ruc")) = True, "", lector("ruc"))
                        beLista.Direccion1 = IIf(IsDBNull(lector("direccion1")) = True, "", lector("direccion1"))
                        beLista.Direccion2 = IIf(IsDBNull(lector("direccion2")) = True, "", lector("direccion2"))
                        beLista.Telefono = IIf(IsDBNull(lector("telefono")) = True, "", lector("telefono"))
                        beLista.Codigo_Almacen = IIf(IsDBNull(lector("codigo_almacen")) = True, "", lector("codigo_almacen"))
                        ' codigo_lista is numeric, so its NULL default is 0 rather than "". This
                        ' matches Actualiza, which writes a 0 back as NULL.
                        beLista.Codigo_Lista = IIf(IsDBNull(lector("codigo_lista")) = True, 0, lector("codigo_lista"))
                        beLista.Codigo_Canal = IIf(IsDBNull(lector("codigo_canal")) = True, "", lector("codigo_canal"))
                        beLista.Puerto_Impresion = IIf(IsDBNull(lector("puerto_impresion")) = True, "", lector("puerto_impresion"))
                        ' Yes/no flags such as this one default to "N" when NULL.
                        beLista.Flag_Numerador_Caja = IIf(IsDBNull(lector("flag_numerador_caja")) = True, "N", lector("flag_numerador_caja"))
                        beLista.Codigo_Adelanto = IIf(IsDBNull(lector("codigo_adelanto")) = True, "", lector("codigo_adelanto"))
                        beLista.Flag_Venta_Personal = IIf(IsDBNull(lector("flag_venta_personal")) = True, "N", lector("flag_venta_personal"))
                        beLista.Porc_Venta_Personal = IIf(IsDBNull(lector("porc_venta_personal")) = True, 0.0, lector("porc_venta_personal"))
                        beLista.Flag_Separaciones = IIf(IsDBNull(lector("flag_separaciones")) = True, "N", lector("flag_separaciones"))
                        beLista.Flag_Permite_Salidas_Sin_Stock = IIf(IsDBNull(lector("flag_permite_salidas_sin_stock")) = True, "N", lector("flag_permite_salidas_sin_stock"))
                        ' Unlike most flags, flag_requiere_obs_dscto defaults to "S" when NULL.
                        ' flag_tarjeta_credito and flag_mostrar_imagen below do the same.
                        beLista.Flag_Requiere_Obs_Dscto = IIf(IsDBNull(lector("flag_requiere_obs_dscto")) = True, "S", lector("flag_requiere_obs_dscto"))
                        beLista.Flag_ReImprimir = IIf(IsDBNull(lector("flag_reimprimir")) = True, "N", lector("flag_reimprimir"))
                        beLista.Aplica_Total_NC = IIf(IsDBNull(lector("aplica_total_nc")) = True, "", lector("aplica_total_nc"))
                        beLista.Flag_Bloquea_Cierre_Diario_Pos = IIf(IsDBNull(lector("flag_bloquea_cierre_diario_pos")) = True, "N", lector("flag_bloquea_cierre_diario_pos"))
                        beLista.Flag_Importarlista_Omitir_Dscto = IIf(IsDBNull(lector("flag_importarlista_omitir_dscto")) = True, "N", lector("flag_importarlista_omitir_dscto"))
                        beLista.Top_Reporte_Negativos = IIf(IsDBNull(lector("top_reporte_negativos")) = True, 0, lector("top_reporte_negativos"))
                        ' tipo_auxiliar defaults to "01" when NULL. Actualiza writes NULL here
                        ' whenever Codigo_Auxiliar is 0, so after such a save Obtener returns
                        ' Codigo_Auxiliar 0 with Tipo_Auxiliar "01".
                        beLista.Tipo_Auxiliar = IIf(IsDBNull(lector("tipo_auxiliar")) = True, "01", lector("tipo_auxiliar"))
                        beLista.Codigo_Auxiliar = IIf(IsDBNull(lector("codigo_auxiliar")) = True, 0, lector("codigo_auxiliar"))
                        beLista.Mov_Sal_Venta = IIf(IsDBNull(lector("mov_sal_venta")) = True, "", lector("mov_sal_venta"))
                        beLista.Mov_Ing_Dev_Venta = IIf(IsDBNull(lector("mov_ing_dev_venta")) = True, "", lector("mov_ing_dev_venta"))
                        beLista.Mov_Sal_Canje = IIf(IsDBNull(lector("mov_sal_canje")) = True, "", lector("mov_sal_canje"))
                        beLista.Mov_Ing_Dev_Canje = IIf(IsDBNull(lector("mov_ing_dev_canje")) = True, "", lector("mov_ing_dev_canje"))
                        beLista.Doc_Part_Ing = IIf(IsDBNull(lector("doc_part_ing")) = True, "", lector("doc_part_ing"))
                        beLista.Doc_Part_Sal = IIf(IsDBNull(lector("doc_part_sal")) = True, "", lector("doc_part_sal"))
                        beLista.Doc_Guia_Rem = IIf(IsDBNull(lector("doc_guia_rem")) = True, "", lector("doc_guia_rem"))
                        beLista.Mov_Ing_Despacho = IIf(IsDBNull(lector("mov_ing_despacho")) = True, "", lector("mov_ing_despacho"))
                        beLista.Flag_Central = IIf(IsDBNull(lector("flag_central")) = True, "N", lector("flag_central"))
                        beLista.Ruta_Imagenes_Productos = IIf(IsDBNull(lector("ruta_imagenes_productos")) = True, "", lector("ruta_imagenes_productos"))
                        beLista.Ruta_Imagenes_Tarjetas = IIf(IsDBNull(lector("ruta_imagenes_tarjetas")) = True, "", lector("ruta_imagenes_tarjetas"))
                        beLista.Impresion_Etiquetas = IIf(IsDBNull(lector("impresion_etiquetas")) = True, "", lector("impresion_etiquetas"))
                        beLista.Puerto_Codigo_Barra = IIf(IsDBNull(lector("puerto_codigo_barra")) = True, "", lector("puerto_codigo_barra"))
                        beLista.Flag_Venta_Credito = IIf(IsDBNull(lector("flag_venta_credito")) = True, "N", lector("flag_venta_credito"))
                        beLista.PWD_Venta_Credito = IIf(IsDBNull(lector("pwd_venta_credito")) = True, "", lector("pwd_venta_credito"))
                        beLista.Flag_Doc_Obligatorio = IIf(IsDBNull(lector("flag_doc_obligatorio")) = True, "N", lector("flag_doc_obligatorio"))
                        beLista.Importe_Doc_Obligatorio = IIf(IsDBNull(lector("importe_doc_obligatorio")) = True, 0.0, lector("importe_doc_obligatorio"))
                        beLista.Flag_Actualiza_Precio = IIf(IsDBNull(lector("flag_actualiza_precio")) = True, "N", lector("flag_actualiza_precio"))
                        beLista.Ruta_Imagenes_Categorias = IIf(IsDBNull(lector("ruta_imagenes_categorias")) = True, "", lector("ruta_imagenes_categorias"))
                        beLista.Flag_Gift_Card = IIf(IsDBNull(lector("flag_gift_card")) = True, "N", lector("flag_gift_card"))
                        beLista.Flag_Retrail = IIf(IsDBNull(lector("flag_retrail")) = True, "N", lector("flag_retrail"))
                        beLista.Flag_Fast_Food = IIf(IsDBNull(lector("flag_fast_food")) = True, "N", lector("flag_fast_food"))
                        beLista.Ruta_Imagenes_Lineas = IIf(IsDBNull(lector("ruta_imagenes_lineas")) = True, "", lector("ruta_imagenes_lineas"))
                        beLista.Ruta_Imagenes_SubLineas = IIf(IsDBNull(lector("ruta_imagenes_sublineas")) = True, "", lector("ruta_imagenes_sublineas"))
                        beLista.Ruta_Logo_Comercial = IIf(IsDBNull(lector("ruta_logo_comercial")) = True, "", lector("ruta_logo_comercial"))
                        beLista.Flag_Stock_Cero_Consultas = IIf(IsDBNull(lector("flag_stock_cero_consultas")) = True, "N", lector("flag_stock_cero_consultas"))
                        beLista.Flag_Restaurant = IIf(IsDBNull(lector("flag_restaurant")) = True, "N", lector("flag_restaurant"))
                        ' columnas_etiqueta defaults to 1 when NULL. Actualiza writes the number
                        ' as given, so a stored 0 comes back as 0, and only a NULL becomes 1.
                        beLista.Columnas_Etiqueta = IIf(IsDBNull(lector("columnas_etiqueta")) = True, 1, lector("columnas_etiqueta"))
                        beLista.Flag_Cheque = IIf(IsDBNull(lector("flag_cheque")) = True, "N", lector("flag_cheque"))
                        beLista.Flag_Tarjeta_Credito = IIf(IsDBNull(lector("flag_tarjeta_credito")) = True, "S", lector("flag_tarjeta_credito"))
                        beLista.Redondea_Igv = IIf(IsDBNull(lector("redondea_igv")) = True, "N", lector("redondea_igv"))
                        beLista.Flag_No_Ticket_FT = IIf(IsDBNull(lector("flag_no_ticket_ft")) = True, "N", lector("flag_no_ticket_ft"))
                        beLista.Flag_No_Ticket_NC = IIf(IsDBNull(lector("flag_no_ticket_nc")) = True, "N", lector("flag_no_ticket_nc"))
                        beLista.Ruta_Reportes = IIf(IsDBNull(lector("ruta_reportes")) = True, "", lector("ruta_reportes"))
                        beLista.Ruta_Imagenes_Genericos = IIf(IsDBNull(lector("ruta_imagenes_genericos")) = True, "", lector("ruta_imagenes_genericos"))
                        beLista.Flag_Gift_Card_No_BV_FT = IIf(IsDBNull(lector("flag_gift_card_no_bv_ft")) = True, "N", lector("flag_gift_card_no_bv_ft"))
                        beLista.Flag_Saludo_Onomastico = IIf(IsDBNull(lector("flag_saludo_onomastico")) = True, "N", lector("flag_saludo_onomastico"))
                        beLista.Dias_Antes_Onomastico = IIf(IsDBNull(lector("dias_antes_onomastico")) = True, 0, lector("dias_antes_onomastico"))
                        beLista.Dias_Despues_Onomastico = IIf(IsDBNull(lector("dias_despues_onomastico")) = True, 0, lector("dias_despues_onomastico"))
                        beLista.Flag_Mostrar_Imagen = IIf(IsDBNull(lector("flag_mostrar_imagen")) = True, "S", lector("flag_mostrar_imagen"))
                        beLista.Codigo_Adelanto_Separacion = IIf(IsDBNull(lector("codigo_adelanto_separacion")) = True, "", lector("codigo_adelanto_separacion"))
                        ' The id columns default to 0 when NULL. Actualiza stores a 0 in
                        ' idalmacen, idcanal, idlista and idprecio as NULL, so 0 round-trips as 0.
                        ' idempresa is only read here; Actualiza uses it solely in its WHERE
                        ' clause.
                        beLista.Idempresa = IIf(IsDBNull(lector("idempresa")), 0, lector("idempresa"))
                        beLista.Idcanal = IIf(IsDBNull(lector("idcanal")), 0, lector("idcanal"))
                        beLista.Idlista = IIf(IsDBNull(lector("idlista")), 0, lector("idlista"))
                        beLista.Idprecio = IIf(IsDBNull(lector("idprecio")), 0, lector("idprecio"))
                        beLista.Idalmacen = IIf(IsDBNull(lector("idalmacen")), 0, lector("idalmacen"))

                        beLista.Flag_venta_guia = IIf(IsDBNull(lector("flag_venta_guia")), "N", lector("flag_venta_guia"))

                        beLista.Doc_ticket_boleta = IIf(IsDBNull(lector("doc_ticket_boleta")), "", lector("doc_ticket_boleta"))
                        beLista.Doc_boleta_manual = IIf(IsDBNull(lector("doc_boleta_manual")), "", lector("doc_boleta_manual"))
                        beLista.Doc_ticket_factura = IIf(IsDBNull(lector("doc_ticket_factura")), "", lector("doc_ticket_factura"))
                        beLista.Doc_factura_manual = IIf(IsDBNull(lector("doc_factura_manual")), "", lector("doc_factura_manual"))

                        beLista.Doc_ticket_notacredito = IIf(IsDBNull(lector("doc_ticket_notacredito")), "", lector("doc_ticket_notacredito"))
                        beLista.Doc_notacredito_manual = IIf(IsDBNull(lector("doc_notacredito_manual")), "", lector("doc_notacredito_manual"))
                        beLista.Doc_notaventa = IIf(IsDBNull(lector("doc_notaventa")), "", lector("doc_notaventa"))
                        ' This value can still be replaced by "N" further down for certain system
                        ' credentials.
                        beLista.flag_pago_puntos = IIf(IsDBNull(lector("flag_pago_puntos")), "N", lector("flag_pago_puntos"))

                        beLista.Ruta_XLS = IIf(IsDBNull(lector("ruta_xls")), "", lector("ruta_xls"))
                        beLista.porc_onomastico = IIf(IsDBNull(lector("porc_onomastico")), 0, lector("porc_onomastico"))
                        beLista.Motivo_Anulacion = IIf(IsDBNull(lector("motivo_anulacion")), "", lector("motivo_anulacion"))

                        beLista.doc_comprobante_factura = IIf(IsDBNull(lector("doc_comprobante_factura")), "", lector("doc_comprobante_factura"))
                        beLista.doc_comprobante_boleta = IIf(IsDBNull(lector("doc_comprobante_boleta")), "", lector("doc_comprobante_boleta"))
                        beLista.doc_comprobante_notacredito = IIf(IsDBNull(lector("doc_comprobante_notacredito")), "", lector("doc_comprobante_notacredito"))

                        ' Uses the same guard as the query text: the column exists only in the
                        ' local result, so reading it for the central query would throw. With
                        ' Flag_SC True, the member keeps the entity's default.
                        If Flag_SC = False Then
                            beLista.Flag_replicar_clientes_sedecentral = IIf(IsDBNull(lector("flag_replicar_clientes_sedecentral")), "N", lector("flag_replicar_clientes_sedecentral"))
                        End If

                        ' For the three credential values tested here, the points-payment flag is
                        ' set to "N" whatever the database holds. The code writes "N" into both
                        ' the entity and the flag_pago_puntos key of AppSettings. This sits inside
                        ' the row loop, so it runs after each row; Or evaluates all three
                        ' comparisons without short-circuiting.
                        If General.CredencialSistema = CredencialSista_.SOLURED_Mobile Or General.CredencialSistema = CredencialSista_.SoluRed_Old Or General.CredencialSistema = CredencialSista_.SOLURED_CHATBOT Then
                            Configuration.ConfigurationManager.AppSettings.Set("flag_pago_puntos", "N")
                            beLista.flag_pago_puntos = "N"
                        End If

                    End While
                    ' Returning from inside Using still disposes the reader before the caller
                    ' receives the entity.
                    Return beLista
                End If
            End Using
            ' Reached only when the query returned no rows. Nothing has been mapped from the
            ' database, so the entity carries only its constructor defaults plus this empty
            ' Nombre_Tienda.
            beLista.Nombre_Tienda = ""
            Return beLista
        Catch ex As Exception
            ' The new Exception keeps only the message. The original type (for example
            ' SqlException), its stack trace and its inner exception are not passed on, so callers
            ' can catch only Exception.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Saves BE into comercial_parametros on the local database for the configured company. If that
    ''' update touches exactly one row, it also updates the configured branch in m_sucursales, all
    ''' in one transaction. Returns True after commit, or False after rollback when the first update
    ''' affects zero or several rows. Any error is thrown as a plain Exception.
    ''' </summary>
    Public Shared Function Actualiza(BE As ParametroComercialVenta_BE, BE_Sede As Sede_Central_BE) As Boolean
        Dim db As Database
        Dim comando As DbCommand
        ' porc_onomastico, idempresa, flag_replicar_clientes_sedecentral and the three
        ' doc_comprobante columns are read by Obtener but have no SET here. Saving an entity
        ' therefore leaves those columns unchanged.
        Dim strSQL As String = "UPDATE comercial_parametros SET nombre_tienda=@nombre_tienda," &
                                 "razon_social=@razon_social," &
                                 "giro=@giro," &
                                 "ruc=@ruc," &
                                 "direccion1=@direccion1," &
                                 "direccion2=@direccion2," &
                                 "telefono=@telefono," &
                                 "codigo_almacen=@codigo_almacen," &
                                 "codigo_lista=@codigo_lista," &
                                 "codigo_canal=@codigo_canal," &
                                 "puerto_impresion=@puerto_impresion," &
                                 "flag_numerador_caja=@flag_numerador_caja," &
                                 "codigo_adelanto=@codigo_adelanto," &
                                 "flag_venta_personal=@flag_venta_personal," &
                                 "porc_venta_personal=@porc_venta_personal," &
                                 "flag_separaciones=@flag_separaciones," &
                                 "flag_permite_salidas_sin_stock=@flag_permite_salidas_sin_stock," &
                                 "flag_requiere_obs_dscto=@flag_requiere_obs_dscto," &
                                 "flag_reimprimir=@flag_reimprimir," &
                                 "aplica_total_nc=@aplica_total_nc," &
                                 "flag_bloquea_cierre_diario_pos=@flag_bloquea_cierre_diario_pos," &
                                 "flag_importarlista_omitir_dscto=@flag_importarlista_omitir_dscto," &
                                 "top_reporte_negativos=@top_reporte_negativos," &
                                 "tipo_auxiliar=@tipo_auxiliar," &
                                 "codigo_auxiliar=@codigo_auxiliar," &
                                 "mov_sal_venta=@mov_sal_venta," &
                                 "mov_ing_dev_venta=@mov_ing_dev_venta," &
                                 "mov_sal_canje=@mov_sal_canje," &
                                 "mov_ing_dev_canje=@mov_ing_dev_canje," &
                                 "doc_part_ing=@doc_part_ing," &
                                 "doc_part_sal=@doc_part_sal," &
                                 "doc_guia_rem=@doc_guia_rem," &
                                 "mov_ing_despacho=@mov_ing_despacho," &
                                 "flag_central=@flag_central," &
                                 "ruta_imagenes_productos=@ruta_imagenes_productos," &
                                 "ruta_imagenes_tarjetas=@ruta_imagenes_tarjetas," &
                                 "impresion_etiquetas=@impresion_etiquetas," &
                                 "puerto_codigo_barra=@puerto_codigo_barra," &
                                 "flag_venta_credito=@flag_venta_credito," &
                                 "pwd_venta_credito=@pwd_venta_credito," &
                                 "flag_doc_obligatorio=@flag_doc_obligatorio," &
                                 "importe_doc_obligatorio=@importe_doc_obligatorio," &
                                 "flag_actualiza_precio=@flag_actualiza_precio," &
                                 "ruta_imagenes_categorias=@ruta_imagenes_categorias," &
                                 "flag_gift_card=@flag_gift_card," &
                                 "flag_retrail=@flag_retrail," &
                                 "flag_fast_food=@flag_fast_food," &
                                 "ruta_imagenes_lineas=@ruta_imagenes_lineas," &
                                 "ruta_imagenes_sublineas=@ruta_imagenes_sublineas," &
                                 "ruta_logo_comercial=@ruta_logo_comercial," &
                                 "flag_stock_cero_consultas=@flag_stock_cero_consultas," &
                                 "flag_restaurant=@flag_restaurant," &
                                 "columnas_etiqueta=@columnas_etiqueta," &
                                 "flag_cheque=@flag_cheque," &
                                 "flag_tarjeta_credito=@flag_tarjeta_credito," &
                                 "redondea_igv=@redondea_igv," &
                                 "flag_no_ticket_ft=@flag_no_ticket_ft," &
                                 "flag_no_ticket_nc=@flag_no_ticket_nc," &
                                 "ruta_reportes=@ruta_reportes," &
                                 "ruta_imagenes_genericos=@ruta_imagenes_genericos," &
                                 "flag_gift_card_no_bv_ft=@flag_gift_card_no_bv_ft," &
                                 "flag_saludo_onomastico=@flag_saludo_onomastico," &
                                 "dias_antes_onomastico=@dias_antes_onomastico," &
                                 "dias_despues_onomastico=@dias_despues_onomastico," &
                                 "flag_mostrar_imagen=@flag_mostrar_imagen " &
                                 ",codigo_adelanto_separacion=@codigo_adelanto_separacion " &
                                   ",idalmacen=@idalmacen " &
                                   ",idcanal=@idcanal " &
                                   ",idlista=@idlista " &
                                   ",idprecio=@idprecio " &
                                   ",flag_venta_guia=@flag_venta_guia " &
                                    ",doc_ticket_boleta=@doc_ticket_boleta " &
                                    ",doc_boleta_manual=@doc_boleta_manual " &
                                    ",doc_ticket_factura=@doc_ticket_factura " &
                                    ",doc_factura_manual=@doc_factura_manual " &
                                    ",doc_ticket_notacredito=@doc_ticket_notacredito " &
                                    ",doc_notacredito_manual=@doc_notacredito_manual " &
                                    ",motivo_anulacion=@motivo_anulacion " &
                                    ",doc_notaventa=@doc_notaventa " &
                                      ",flag_pago_puntos=@flag_pago_puntos " &
                                      ",ruta_xls=@ruta_xls " &
                                "WHERE idempresa=@idempresa"

        ' Prepared before the transaction opens and run last inside it. It sets flag_filtro_marca
        ' for one branch, matched on both the company id and the branch id.
        Dim strSQL2 As String = "UPDATE M_SUCURSALES SET  flag_filtro_marca=@1 " &
                                                         "WHERE idempresa=@2 and idsucursal=@3 "

        ' Always uses the local connection from General.Conexion(); unlike Obtener there is no
        ' Flag_SC choice here.
        db = New SqlDatabase(General.Conexion())
        comando = db.GetSqlStringCommand(strSQL)
        ' Plain text fields use If(value, ""), so a Nothing property is stored as an empty string,
        ' never as NULL.
        db.AddInParameter(comando, "@nombre_tienda", DbType.AnsiString, If(BE.Nombre_Tienda, ""))
        db.AddInParameter(comando, "@razon_social", DbType.AnsiString, If(BE.Razon_Social, ""))
        db.AddInParameter(comando, "@giro", DbType.AnsiString, If(BE.Giro, ""))
        db.AddInParameter(comando, "@ruc", DbType.AnsiString, If(BE.RUC, ""))
        db.AddInParameter(comando, "@direccion1", DbType.AnsiString, If(BE.Direccion1, ""))
        db.AddInParameter(comando, "@direccion2", DbType.AnsiString, If(BE.Direccion2, ""))
        db.AddInParameter(comando, "@telefono", DbType.AnsiString, If(BE.Telefono, ""))
        ' Code fields use IIf(value = "", DBNull.Value, value). In VB a Nothing string compares
        ' equal to "", so both Nothing and "" are stored as NULL, and Obtener turns that NULL back
        ' into "".
        db.AddInParameter(comando, "@codigo_almacen", DbType.AnsiString, IIf(BE.Codigo_Almacen = "", DBNull.Value, BE.Codigo_Almacen))
        ' Here 0 means "not set": Codigo_Lista = 0 is sent as NULL, and Obtener maps the NULL back
        ' to 0.
        db.AddInParameter(comando, "@codigo_lista", DbType.Int32, IIf(BE.Codigo_Lista = 0, DBNull.Value, BE.Codigo_Lista))
        db.AddInParameter(comando, "@codigo_canal", DbType.AnsiString, IIf(BE.Codigo_Canal = "", DBNull.Value, BE.Codigo_Canal))
        db.AddInParameter(comando, "@puerto_impresion", DbType.AnsiString, If(BE.Puerto_Impresion, ""))
        db.AddInParameter(comando, "@flag_numerador_caja", DbType.AnsiString, If(BE.Flag_Numerador_Caja, ""))
        db.AddInParameter(comando, "@codigo_adelanto", DbType.AnsiString, IIf(BE.Codigo_Adelanto = "", DBNull.Value, BE.Codigo_Adelanto))
        db.AddInParameter(comando, "@flag_venta_personal", DbType.AnsiString, If(BE.Flag_Venta_Personal, ""))
        ' Decimal and plain integer values like this one are sent unchanged, so a 0 is stored as
        ' 0, not NULL.
        db.AddInParameter(comando, "@porc_venta_personal", DbType.Decimal, BE.Porc_Venta_Personal)
        db.AddInParameter(comando, "@flag_separaciones", DbType.AnsiString, If(BE.Flag_Separaciones, ""))
        db.AddInParameter(comando, "@flag_permite_salidas_sin_stock", DbType.AnsiString, If(BE.Flag_Permite_Salidas_Sin_Stock, ""))
        db.AddInParameter(comando, "@flag_requiere_obs_dscto", DbType.AnsiString, If(BE.Flag_Requiere_Obs_Dscto, ""))
        db.AddInParameter(comando, "@flag_reimprimir", DbType.AnsiString, If(BE.Flag_ReImprimir, ""))
        db.AddInParameter(comando, "@aplica_total_nc", DbType.AnsiString, If(BE.Aplica_Total_NC, ""))
        db.AddInParameter(comando, "@flag_bloquea_cierre_diario_pos", DbType.AnsiString, If(BE.Flag_Bloquea_Cierre_Diario_Pos, ""))
        db.AddInParameter(comando, "@flag_importarlista_omitir_dscto", DbType.AnsiString, If(BE.Flag_Importarlista_Omitir_Dscto, ""))
        db.AddInParameter(comando, "@top_reporte_negativos", DbType.Int32, BE.Top_Reporte_Negativos)
        ' tipo_auxiliar is not taken from BE.Tipo_Auxiliar; it is derived from Codigo_Auxiliar.
        ' Codigo_Auxiliar = 15 stores tipo_auxiliar "01" with codigo_auxiliar 15. Codigo_Auxiliar
        ' = 0 stores NULL in both columns.
        db.AddInParameter(comando, "@tipo_auxiliar", DbType.AnsiString, IIf(BE.Codigo_Auxiliar = 0, DBNull.Value, "01"))
        db.AddInParameter(comando, "@codigo_auxiliar", DbType.Int32, IIf(BE.Codigo_Auxiliar = 0, DBNull.Value, BE.Codigo_Auxiliar))
        db.AddInParameter(comando, "@mov_sal_venta", DbType.AnsiString, IIf(BE.Mov_Sal_Venta = "", DBNull.Value, BE.Mov_Sal_Venta))
        db.AddInParameter(comando, "@mov_ing_dev_venta", DbType.AnsiString, IIf(BE.Mov_Ing_Dev_Venta = "", DBNull.Value, BE.Mov_Ing_Dev_Venta))
        db.AddInParameter(comando, "@mov_sal_canje", DbType.AnsiString, IIf(BE.Mov_Sal_Canje = "", DBNull.Value, BE.Mov_Sal_Canje))
        db.AddInParameter(comando, "@mov_ing_dev_canje", DbType.AnsiString, IIf(BE.Mov_Ing_Dev_Canje = "", DBNull.Value, BE.Mov_Ing_Dev_Canje))
        db.AddInParameter(comando, "@doc_part_ing", DbType.AnsiString, IIf(BE.Doc_Part_Ing = "", DBNull.Value, BE.Doc_Part_Ing))
        db.AddInParameter(comando, "@doc_part_sal", DbType.AnsiString, IIf(BE.Doc_Part_Sal = "", DBNull.Value, BE.Doc_Part_Sal))
        db.AddInParameter(comando, "@doc_guia_rem", DbType.AnsiString, IIf(BE.Doc_Guia_Rem = "", DBNull.Value, BE.Doc_Guia_Rem))
        db.AddInParameter(comando, "@mov_ing_despacho", DbType.AnsiString, IIf(BE.Mov_Ing_Despacho = "", DBNull.Value, BE.Mov_Ing_Despacho))
        db.AddInParameter(comando, "@flag_central", DbType.AnsiString, If(BE.Flag_Central, ""))
        db.AddInParameter(comando, "@ruta_imagenes_productos", DbType.AnsiString, If(BE.Ruta_Imagenes_Productos, ""))
        db.AddInParameter(comando, "@ruta_imagenes_tarjetas", DbType.AnsiString, If(BE.Ruta_Imagenes_Tarjetas, ""))
        ' Impresion_Etiquetas passes through Definiciones.TextoLimpio before saving. If that
        ' returns Nothing, "" is stored instead.
        db.AddInParameter(comando, "@impresion_etiquetas", DbType.AnsiString, If(Definiciones.TextoLimpio(BE.Impresion_Etiquetas), ""))
        db.AddInParameter(comando, "@puerto_codigo_barra", DbType.AnsiString, If(BE.Puerto_Codigo_Barra, ""))
        db.AddInParameter(comando, "@flag_venta_credito", DbType.AnsiString, If(BE.Flag_Venta_Credito, ""))
        db.AddInParameter(comando, "@pwd_venta_credito", DbType.AnsiString, If(BE.PWD_Venta_Credito, ""))
        db.AddInParameter(comando, "@flag_doc_obligatorio", DbType.AnsiString, If(BE.Flag_Doc_Obligatorio, ""))
        db.AddInParameter(comando, "@importe_doc_obligatorio", DbType.Decimal, BE.Importe_Doc_Obligatorio)
        db.AddInParameter(comando, "@flag_actualiza_precio", DbType.AnsiString, If(BE.Flag_Actualiza_Precio, ""))
        db.AddInParameter(comando, "@ruta_imagenes_categorias", DbType.AnsiString, If(BE.Ruta_Imagenes_Categorias, ""))
        db.AddInParameter(comando, "@flag_gift_card", DbType.AnsiString, If(BE.Flag_Gift_Card, ""))
        db.AddInParameter(comando, "@flag_retrail", DbType.AnsiString, If(BE.Flag_Retrail, ""))
        db.AddInParameter(comando, "@flag_fast_food", DbType.AnsiString, If(BE.Flag_Fast_Food, ""))
        db.AddInParameter(comando, "@ruta_imagenes_lineas", DbType.AnsiString, If(BE.Ruta_Imagenes_Lineas, ""))
        db.AddInParameter(comando, "@ruta_imagenes_sublineas", DbType.AnsiString, If(BE.Ruta_Imagenes_SubLineas, ""))
        db.AddInParameter(comando, "@ruta_logo_comercial", DbType.AnsiString, If(BE.Ruta_Logo_Comercial, ""))
        db.AddInParameter(comando, "@flag_stock_cero_consultas", DbType.AnsiString, If(BE.Flag_Stock_Cero_Consultas, ""))
        db.AddInParameter(comando, "@flag_restaurant", DbType.AnsiString, If(BE.Flag_Restaurant, ""))
        db.AddInParameter(comando, "@columnas_etiqueta", DbType.Int32, BE.Columnas_Etiqueta)
        db.AddInParameter(comando, "@flag_cheque", DbType.AnsiString, If(BE.Flag_Cheque, ""))
        db.AddInParameter(comando, "@flag_tarjeta_credito", DbType.AnsiString, If(BE.Flag_Tarjeta_Credito, ""))
        db.AddInParameter(comando, "@redondea_igv", DbType.AnsiString, If(BE.Redondea_Igv, ""))
        db.AddInParameter(comando, "@flag_no_ticket_ft", DbType.AnsiString, If(BE.Flag_No_Ticket_FT, ""))
        db.AddInParameter(comando, "@flag_no_ticket_nc", DbType.AnsiString, If(BE.Flag_No_Ticket_NC, ""))
        db.AddInParameter(comando, "@ruta_reportes", DbType.AnsiString, If(BE.Ruta_Reportes, ""))
        db.AddInParameter(comando, "@ruta_imagenes_genericos", DbType.AnsiString, If(BE.Ruta_Imagenes_Genericos, ""))
        db.AddInParameter(comando, "@flag_gift_card_no_bv_ft", DbType.AnsiString, If(BE.Flag_Gift_Card_No_BV_FT, ""))
        db.AddInParameter(comando, "@flag_saludo_onomastico", DbType.AnsiString, If(BE.Flag_Saludo_Onomastico, ""))
        db.AddInParameter(comando, "@dias_antes_onomastico", DbType.Int32, BE.Dias_Antes_Onomastico)
        db.AddInParameter(comando, "@dias_despues_onomastico", DbType.Int32, BE.Dias_Despues_Onomastico)
        db.AddInParameter(comando, "@flag_mostrar_imagen", DbType.AnsiString, If(BE.Flag_Mostrar_Imagen, ""))
        db.AddInParameter(comando, "@codigo_adelanto_separacion", DbType.AnsiString, IIf(BE.Codigo_Adelanto_Separacion = "", DBNull.Value, BE.Codigo_Adelanto_Separacion))
        ' The four ids below follow the 0-to-NULL rule in this table. The m_sucursales update
        ' further down receives the same ids unchanged, so a 0 lands there as 0.
        db.AddInParameter(comando, "@idalmacen", DbType.Int32, IIf(BE.Idalmacen = 0, DBNull.Value, BE.Idalmacen))
        db.AddInParameter(comando, "@idcanal", DbType.Int32, IIf(BE.Idcanal = 0, DBNull.Value, BE.Idcanal))
        db.AddInParameter(comando, "@idlista", DbType.Int32, IIf(BE.Idlista = 0, DBNull.Value, BE.Idlista))
        db.AddInParameter(comando, "@idprecio", DbType.Int32, IIf(BE.Idprecio = 0, DBNull.Value, BE.Idprecio))
        db.AddInParameter(comando, "@flag_venta_guia", DbType.AnsiString, If(BE.Flag_venta_guia, ""))
        db.AddInParameter(comando, "@doc_ticket_boleta", DbType.AnsiString, If(BE.Doc_ticket_boleta, ""))
        db.AddInParameter(comando, "@doc_boleta_manual", DbType.AnsiString, If(BE.Doc_boleta_manual, ""))
        db.AddInParameter(comando, "@doc_ticket_factura", DbType.AnsiString, If(BE.Doc_ticket_factura, ""))
        db.AddInParameter(comando, "@doc_factura_manual", DbType.AnsiString, If(BE.Doc_factura_manual, ""))
        db.AddInParameter(comando, "@doc_ticket_notacredito", DbType.AnsiString, If(BE.Doc_ticket_notacredito, ""))
        db.AddInParameter(comando, "@doc_notacredito_manual", DbType.AnsiString, If(BE.Doc_notacredito_manual, ""))
        db.AddInParameter(comando, "@motivo_anulacion", DbType.AnsiString, If(BE.Motivo_Anulacion, ""))
        db.AddInParameter(comando, "@doc_notaventa", DbType.AnsiString, If(BE.Doc_notaventa, ""))
        db.AddInParameter(comando, "@flag_pago_puntos", DbType.AnsiString, If(BE.flag_pago_puntos, ""))
        ' An empty or Nothing Ruta_XLS is stored as NULL. Otherwise a missing trailing backslash
        ' is added, so "C:\Excel" becomes "C:\Excel\" and "C:\Excel\" stays as it is. CObj gives
        ' both branches of the outer If the type Object, letting DBNull and String be mixed.
        db.AddInParameter(comando, "@ruta_xls", DbType.AnsiString, If(String.IsNullOrEmpty(BE.Ruta_XLS), CObj(DBNull.Value), If(Not BE.Ruta_XLS.EndsWith("\"), BE.Ruta_XLS & "\", BE.Ruta_XLS)))
        ' Same company key as Obtener, and it drives the WHERE clause. An id that matches no row
        ' gives a row count of 0, which leads to rollback and False.
        db.AddInParameter(comando, "@idempresa", DbType.AnsiString, If(System.Configuration.ConfigurationManager.AppSettings("idempresa"), ""))
        Try
            ' The connection is opened explicitly so all three statements can share one
            ' transaction. Using closes it on every exit, including Return and Throw.
            Using con As DbConnection = db.CreateConnection()
                con.Open()
                ' Passing tran to each ExecuteNonQuery below runs every statement on this
                ' connection inside this one transaction, so they commit or roll back together.
                Dim tran As DbTransaction = con.BeginTransaction
                Try
                    comando.CommandTimeout = 100000000
                    ' Only a row count of exactly 1 goes on: 0 means no row for the company, and
                    ' more than 1 means duplicates. Both fall through to the rollback and return
                    ' False.
                    If db.ExecuteNonQuery(comando, tran) = 1 Then

                        ' The first command is disposed and the variable reused. Its parameters
                        ' are not carried over, so each later statement defines its own.
                        comando.Dispose()
                        ' Copies the ticket printer port and the store ids onto the branch row
                        ' chosen by the idsucursal app setting. This WHERE has no company filter,
                        ' unlike strSQL2, and tipo_negocio receives BE.Flag_Retrail.
                        strSQL = "update m_sucursales set puerto_ticketera=@1,idalmacen=@2 ,idcanal=@3 ,idlista=@4 ,idprecio=@5,tipo_negocio=@6  where idsucursal=@20"

                        comando = db.GetSqlStringCommand(strSQL)
                        comando.CommandTimeout = 100000000
                        ' These parameters are built as SqlClient.SqlParameter directly rather
                        ' than through AddInParameter. That works because SqlDatabase produces
                        ' SqlCommand objects. Values are assigned unchanged, with no 0-to-NULL or
                        ' Nothing-to-"" substitution.
                        comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar)) : comando.Parameters("@1").Value = BE.Puerto_Impresion
                        comando.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int)) : comando.Parameters("@2").Value = BE.Idalmacen
                        comando.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.Int)) : comando.Parameters("@3").Value = BE.Idcanal
                        comando.Parameters.Add(New SqlClient.SqlParameter("@4", SqlDbType.Int)) : comando.Parameters("@4").Value = BE.Idlista
                        comando.Parameters.Add(New SqlClient.SqlParameter("@5", SqlDbType.Int)) : comando.Parameters("@5").Value = BE.Idprecio
                        comando.Parameters.Add(New SqlClient.SqlParameter("@6", SqlDbType.VarChar)) : comando.Parameters("@6").Value = BE.Flag_Retrail
                        ' The config string is assigned to an Int parameter, so SqlClient converts
                        ' it when the command runs. A non-numeric value makes the execute throw,
                        ' which rolls back all three statements.
                        comando.Parameters.Add(New SqlClient.SqlParameter("@20", SqlDbType.Int)) : comando.Parameters("@20").Value = System.Configuration.ConfigurationManager.AppSettings("idsucursal")

                        ' The row count is not checked. If no branch matches idsucursal, nothing
                        ' changes here and the transaction still commits.
                        db.ExecuteNonQuery(comando, tran)

                        comando.Dispose()
                        comando = db.GetSqlStringCommand(strSQL2)

                        comando.CommandTimeout = 100000000
                        ' Flag_filtro_marca is saved only on M_SUCURSALES, never in
                        ' comercial_parametros, and Obtener does not read it back.
                        comando.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.VarChar)) : comando.Parameters("@1").Value = BE.Flag_filtro_marca
                        ' Company and branch ids come from the same config keys used above. Both
                        ' go to Int parameters, so both keys must hold numeric text.
                        comando.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int)) : comando.Parameters("@2").Value = System.Configuration.ConfigurationManager.AppSettings("idempresa")
                        comando.Parameters.Add(New SqlClient.SqlParameter("@3", SqlDbType.Int)) : comando.Parameters("@3").Value = System.Configuration.ConfigurationManager.AppSettings("idsucursal")

                        ' As with the previous statement, the row count is ignored and the commit
                        ' follows whatever it is.
                        db.ExecuteNonQuery(comando, tran)


                        ' Reached only after all three statements ran without throwing. Returning
                        ' True inside the Using still closes the connection.
                        tran.Commit()
                        Return True
                    End If
                    ' Reached when the first update did not affect exactly one row; nothing from
                    ' this call is kept.
                    tran.Rollback()
                    Return False
                Catch ex As Exception
                    ' Any error in the three statements or the commit rolls back and is rewrapped
                    ' with only its message. The outer Catch then wraps it once more, so callers
                    ' get a plain Exception carrying the original text.
                    tran.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Also catches failures in CreateConnection, Open and BeginTransaction, which happen
            ' before the inner Try starts.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
