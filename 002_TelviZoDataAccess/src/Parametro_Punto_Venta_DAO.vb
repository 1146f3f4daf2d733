' Loads and saves the single point-of-sale parameter row in m_parametro_puntoventa for a company
' code read from the application settings. Obtener reads that row from either the local database
' or the central one, depending on its flag, and copies each column into a
' Parametro_Punto_Venta_BE, putting a fixed default wherever the column is NULL. Actualiza writes
' a Parametro_Punto_Venta_BE back to the local database. In the same transaction it calls
' Sede_Central_DAO.Actualiza, and it commits only when both updates succeed. The class keeps no
' state between calls; each call builds its own SqlDatabase and command.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports System.Configuration
Imports System.Data.Common

''' <summary>
''' Data access for the point-of-sale parameters; every member is Shared, so callers use the class
''' without creating an instance.
''' </summary>
Public Class Parametro_Punto_Venta_DAO
    ''' <summary>
    ''' Turns Nothing into an empty string so that string parameters are never bound as Nothing; any
    ''' other value, including "", is returned unchanged.
    ''' </summary>
    Private Shared Function Texto(ByVal Valor As String) As String
        Return If(Valor, "")
    End Function

    ''' <summary>
    ''' Returns one filled entity; Flag_SC True reads the central database with the central company
    ''' code, and False reads the local database with the local code and also loads the replication
    ''' flag.
    ''' </summary>
    Public Shared Function Obtener(ByVal Flag_SC As Boolean) As Parametro_Punto_Venta_BE
        Dim Punto_Venta As Parametro_Punto_Venta_BE

        ' The trailing space after the last column lets either the optional extra column or the
        ' FROM clause be appended directly.
        Dim Sql = "SELECT nombre_tienda,razon_social,giro,ruc,direccion1,direccion2,telefono," & _
                        "codigo_almacen,codigo_lista,codigo_canal,puerto_impresion," & _
                        "flag_numerador_caja,codigo_adelanto,flag_venta_personal," & _
                        "porc_venta_personal,flag_separaciones,flag_permite_salidas_sin_stock," & _
                        "flag_requiere_obs_dscto,flag_reimprimir,aplica_total_nc," & _
                        "flag_bloquea_cierre_diario_pos,flag_importarlista_omitir_dscto," & _
                        "top_reporte_negativos,tipo_auxiliar,codigo_auxiliar," & _
                        "mov_sal_venta,mov_ing_dev_venta,mov_sal_canje,mov_ing_dev_canje," & _
                        "doc_part_ing,doc_part_sal,doc_guia_rem,mov_ing_despacho,flag_central," & _
                        "ruta_imagenes_productos,ruta_imagenes_tarjetas,impresion_etiquetas," & _
                        "puerto_codigo_barra,flag_venta_credito,pwd_venta_credito," & _
                        "flag_doc_obligatorio,importe_doc_obligatorio,flag_actualiza_precio," & _
                        "ruta_imagenes_categorias,flag_gift_card,flag_retrail,flag_fast_food," & _
                        "ruta_imagenes_lineas,ruta_imagenes_sublineas,ruta_logo_comercial," & _
                        "flag_stock_cero_consultas,flag_restaurant,columnas_etiqueta,flag_cheque," & _
                        "flag_tarjeta_credito,redondea_igv,flag_no_ticket_ft,flag_no_ticket_nc," & _
                        "ruta_reportes,ruta_imagenes_genericos,flag_gift_card_no_bv_ft,flag_saludo_onomastico," & _
                        "dias_antes_onomastico,dias_despues_onomastico,flag_mostrar_imagen,codigo_adelanto_separacion "

        ' The replication column is requested only for the local read, and the mapping further
        ' down reads it under the same condition; the two checks must stay in step or the reader
        ' will ask for a column the query did not return.
        If Flag_SC = False Then
            Sql += ",flag_replicar_clientes_sedecentral "
        End If

        ' The company code is bound as a parameter, so the WHERE clause stays the same text for
        ' both databases.
        Sql += "FROM m_parametro_puntoventa " & _
               "WHERE codigo_empresa=@codigo_empresa"

        ' IIf evaluates both of its arguments, so the local connection setting and the
        ' "conexion_central" setting are both read on every call; only the one matching Flag_SC is
        ' used.
        Dim bd As Database = New SqlDatabase(CStr(IIf(Flag_SC, ConfigurationManager.AppSettings.Item("conexion_central"), BusinessEntities.General.Conexion)))
        Dim cmd = bd.GetSqlStringCommand(Sql)
        ' The setting key follows the same choice as the connection, so the central database is
        ' always filtered by "codigo_empresa_central". A missing key yields Nothing, which Texto
        ' turns into "".
        bd.AddInParameter(cmd, "@codigo_empresa", DbType.String, Texto(ConfigurationManager.AppSettings.Item(IIf(Flag_SC, "codigo_empresa_central", "codigo_empresa"))))
        ' The entity is created before the query runs, so all three exits below return an object
        ' rather than Nothing.
        Punto_Venta = New Parametro_Punto_Venta_BE
        Try
            ' CommandTimeout is in seconds, so this large value keeps the query from timing out in
            ' practice.
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = bd.ExecuteReader(cmd)

                ' HasRows separates a missing company row from a found one; the found case returns
                ' inside the Using block, so the reader is closed before the value leaves the
                ' method.
                If dr.HasRows Then
                    ' Each row overwrites every property, so if the WHERE clause matched several
                    ' rows, the values of the last row read are the ones returned.
                    While dr.Read

                        ' IIf returns Object, so each assignment converts the column value to the
                        ' property's type at run time; a stored value that cannot convert raises
                        ' an error, which is caught below.
                        Punto_Venta.Nombre_Tienda = IIf(IsDBNull(dr("nombre_tienda")), "", dr("nombre_tienda"))
                        Punto_Venta.Razon_Social = IIf(IsDBNull(dr("razon_social")), "", dr("razon_social"))
                        Punto_Venta.Giro = IIf(IsDBNull(dr("giro")), "", dr("giro"))
                        Punto_Venta.RUC = IIf(IsDBNull(dr("ruc")), "", dr("ruc"))
                        Punto_Venta.Direccion1 = IIf(IsDBNull(dr("direccion1")), "", dr("direccion1"))
                        Punto_Venta.Direccion2 = IIf(IsDBNull(dr("direccion2")), "", dr("direccion2"))
                        Punto_Venta.Telefono = IIf(IsDBNull(dr("telefono")), "", dr("telefono"))
                        Punto_Venta.Codigo_Almacen = IIf(IsDBNull(dr("codigo_almacen")), "", dr("codigo_almacen"))
                        ' Numeric columns default to 0 when NULL. Actualiza writes a Codigo_Lista
                        ' of 0 back as NULL, so a NULL list code survives a load and save
                        ' unchanged.
                        Punto_Venta.Codigo_Lista = IIf(IsDBNull(dr("codigo_lista")), 0, dr("codigo_lista"))
                        Punto_Venta.Codigo_Canal = IIf(IsDBNull(dr("codigo_canal")), "", dr("codigo_canal"))
                        Punto_Venta.Puerto_Impresion = IIf(IsDBNull(dr("puerto_impresion")), "", dr("puerto_impresion"))
                        ' Flags are single-character strings; most default to "N" when NULL, but a
                        ' few default to "S", so the default depends on the column.
                        Punto_Venta.Flag_Numerador_Caja = IIf(IsDBNull(dr("flag_numerador_caja")), "N", dr("flag_numerador_caja"))
                        Punto_Venta.Codigo_Adelanto = IIf(IsDBNull(dr("codigo_adelanto")), "", dr("codigo_adelanto"))
                        Punto_Venta.Flag_Venta_Personal = IIf(IsDBNull(dr("flag_venta_personal")), "N", dr("flag_venta_personal"))
                        Punto_Venta.Porc_Venta_Personal = IIf(IsDBNull(dr("porc_venta_personal")), 0, dr("porc_venta_personal"))
                        Punto_Venta.Flag_Separaciones = IIf(IsDBNull(dr("flag_separaciones")), "N", dr("flag_separaciones"))
                        Punto_Venta.Flag_Permite_Salidas_Sin_Stock = IIf(IsDBNull(dr("flag_permite_salidas_sin_stock")), "N", dr("flag_permite_salidas_sin_stock"))
                        ' This flag defaults to "S" rather than "N", so a NULL in the database
                        ' behaves as switched on.
                        Punto_Venta.Flag_Requiere_Obs_Dscto = IIf(IsDBNull(dr("flag_requiere_obs_dscto")), "S", dr("flag_requiere_obs_dscto"))
                        Punto_Venta.Flag_ReImprimir = IIf(IsDBNull(dr("flag_reimprimir")), "N", dr("flag_reimprimir"))
                        Punto_Venta.Aplica_Total_NC = IIf(IsDBNull(dr("aplica_total_nc")), "", dr("aplica_total_nc"))
                        Punto_Venta.Flag_Bloquea_Cierre_Diario_Pos = IIf(IsDBNull(dr("flag_bloquea_cierre_diario_pos")), "N", dr("flag_bloquea_cierre_diario_pos"))
                        Punto_Venta.Flag_Importarlista_Omitir_Dscto = IIf(IsDBNull(dr("flag_importarlista_omitir_dscto")), "N", dr("flag_importarlista_omitir_dscto"))
                        Punto_Venta.Top_Reporte_Negativos = IIf(IsDBNull(dr("top_reporte_negativos")), 0, dr("top_reporte_negativos"))
                        ' A NULL type becomes "01". Actualiza does not write Tipo_Auxiliar from
                        ' the entity; it writes '01' or NULL based only on Codigo_Auxiliar.
                        Punto_Venta.Tipo_Auxiliar = IIf(IsDBNull(dr("tipo_auxiliar")), "01", dr("tipo_auxiliar"))
                        Punto_Venta.Codigo_Auxiliar = IIf(IsDBNull(dr("codigo_auxiliar")), 0, dr("codigo_auxiliar"))
                        Punto_Venta.Mov_Sal_Venta = IIf(IsDBNull(dr("mov_sal_venta")), "", dr("mov_sal_venta"))
                        Punto_Venta.Mov_Ing_Dev_Venta = IIf(IsDBNull(dr("mov_ing_dev_venta")), "", dr("mov_ing_dev_venta"))
                        Punto_Venta.Mov_Sal_Canje = IIf(IsDBNull(dr("mov_sal_canje")), "", dr("mov_sal_canje"))
                        Punto_Venta.Mov_Ing_Dev_Canje = IIf(IsDBNull(dr("mov_ing_dev_canje")), "", dr("mov_ing_dev_canje"))
                        Punto_Venta.Doc_Part_Ing = IIf(IsDBNull(dr("doc_part_ing")), "", dr("doc_part_ing"))
                        Punto_Venta.Doc_Part_Sal = IIf(IsDBNull(dr("doc_part_sal")), "", dr("doc_part_sal"))
                        Punto_Venta.Doc_Guia_Rem = IIf(IsDBNull(dr("doc_guia_rem")), "", dr("doc_guia_rem"))
                        Punto_Venta.Mov_Ing_Despacho = IIf(IsDBNull(dr("mov_ing_despacho")), "", dr("mov_ing_despacho"))
                        Punto_Venta.Flag_Central = IIf(IsDBNull(dr("flag_central")), "N", dr("flag_central"))
                        Punto_Venta.Ruta_Imagenes_Productos = IIf(IsDBNull(dr("ruta_imagenes_productos")), "", dr("ruta_imagenes_productos"))
                        Punto_Venta.Ruta_Imagenes_Tarjetas = IIf(IsDBNull(dr("ruta_imagenes_tarjetas")), "", dr("ruta_imagenes_tarjetas"))
                        Punto_Venta.Impresion_Etiquetas = IIf(IsDBNull(dr("impresion_etiquetas")), "", dr("impresion_etiquetas"))
                        Punto_Venta.Puerto_Codigo_Barra = IIf(IsDBNull(dr("puerto_codigo_barra")), "", dr("puerto_codigo_barra"))
                        Punto_Venta.Flag_Venta_Credito = IIf(IsDBNull(dr("flag_venta_credito")), "N", dr("flag_venta_credito"))
                        Punto_Venta.PWD_Venta_Credito = IIf(IsDBNull(dr("pwd_venta_credito")), "", dr("pwd_venta_credito"))
                        Punto_Venta.Flag_Doc_Obligatorio = IIf(IsDBNull(dr("flag_doc_obligatorio")), "N", dr("flag_doc_obligatorio"))
                        Punto_Venta.Importe_Doc_Obligatorio = IIf(IsDBNull(dr("importe_doc_obligatorio")), 0, dr("importe_doc_obligatorio"))
                        Punto_Venta.Flag_Actualiza_Precio = IIf(IsDBNull(dr("flag_actualiza_precio")), "N", dr("flag_actualiza_precio"))
                        Punto_Venta.Ruta_Imagenes_Categorias = IIf(IsDBNull(dr("ruta_imagenes_categorias")), "", dr("ruta_imagenes_categorias"))
                        Punto_Venta.Flag_Gift_Card = IIf(IsDBNull(dr("flag_gift_card")), "N", dr("flag_gift_card"))
                        Punto_Venta.Flag_Retrail = IIf(IsDBNull(dr("flag_retrail")), "N", dr("flag_retrail"))
                        Punto_Venta.Flag_Fast_Food = IIf(IsDBNull(dr("flag_fast_food")), "N", dr("flag_fast_food"))
                        Punto_Venta.Ruta_Imagenes_Lineas = IIf(IsDBNull(dr("ruta_imagenes_lineas")), "", dr("ruta_imagenes_lineas"))
                        Punto_Venta.Ruta_Imagenes_SubLineas = IIf(IsDBNull(dr("ruta_imagenes_sublineas")), "", dr("ruta_imagenes_sublineas"))
                        Punto_Venta.Ruta_Logo_Comercial = IIf(IsDBNull(dr("ruta_logo_comercial")), "", dr("ruta_logo_comercial"))
                        Punto_Venta.Flag_Stock_Cero_Consultas = IIf(IsDBNull(dr("flag_stock_cero_consultas")), "N", dr("flag_stock_cero_consultas"))
                        Punto_Venta.Flag_Restaurant = IIf(IsDBNull(dr("flag_restaurant")), "N", dr("flag_restaurant"))
                        ' A NULL column count becomes 1 rather than 0, so the label layout always
                        ' gets at least one column.
                        Punto_Venta.Columnas_Etiqueta = IIf(IsDBNull(dr("columnas_etiqueta")), 1, dr("columnas_etiqueta"))
                        Punto_Venta.Flag_Cheque = IIf(IsDBNull(dr("flag_cheque")), "N", dr("flag_cheque"))
                        ' Credit-card payment defaults to "S" when the column is NULL, unlike the
                        ' check flag just above.
                        Punto_Venta.Flag_Tarjeta_Credito = IIf(IsDBNull(dr("flag_tarjeta_credito")), "S", dr("flag_tarjeta_credito"))
                        Punto_Venta.Redondea_Igv = IIf(IsDBNull(dr("redondea_igv")), "N", dr("redondea_igv"))
                        Punto_Venta.Flag_No_Ticket_FT = IIf(IsDBNull(dr("flag_no_ticket_ft")), "N", dr("flag_no_ticket_ft"))
                        Punto_Venta.Flag_No_Ticket_NC = IIf(IsDBNull(dr("flag_no_ticket_nc")), "N", dr("flag_no_ticket_nc"))
                        Punto_Venta.Ruta_Reportes = IIf(IsDBNull(dr("ruta_reportes")), "", dr("ruta_reportes"))
                        Punto_Venta.Ruta_Imagenes_Genericos = IIf(IsDBNull(dr("ruta_imagenes_genericos")), "", dr("ruta_imagenes_genericos"))
                        Punto_Venta.Flag_Gift_Card_No_BV_FT = IIf(IsDBNull(dr("flag_gift_card_no_bv_ft")), "N", dr("flag_gift_card_no_bv_ft"))
                        Punto_Venta.Flag_Saludo_Onomastico = IIf(IsDBNull(dr("flag_saludo_onomastico")), "N", dr("flag_saludo_onomastico"))
                        Punto_Venta.Dias_Antes_Onomastico = IIf(IsDBNull(dr("dias_antes_onomastico")), 0, dr("dias_antes_onomastico"))
                        Punto_Venta.Dias_Despues_Onomastico = IIf(IsDBNull(dr("dias_despues_onomastico")), 0, dr("dias_despues_onomastico"))
                        ' Showing images also defaults to "S" when NULL.
                        Punto_Venta.Flag_Mostrar_Imagen = IIf(IsDBNull(dr("flag_mostrar_imagen")), "S", dr("flag_mostrar_imagen"))
                        Punto_Venta.Codigo_Adelanto_Separacion = IIf(IsDBNull(dr("codigo_adelanto_separacion")), "", dr("codigo_adelanto_separacion"))

                        ' Only the local query selected this column, so reading it on the central
                        ' path would fail with a missing-column error.
                        If Flag_SC = False Then
                            Punto_Venta.Flag_replicar_clientes_sedecentral = IIf(IsDBNull(dr("flag_replicar_clientes_sedecentral")), "N", dr("flag_replicar_clientes_sedecentral"))
                        End If
                    End While
                    ' Reached only after at least one row has been read.
                    Return Punto_Venta
                End If
            End Using

            ' No row matched the company code. The returned entity keeps its constructor defaults,
            ' and Nombre_Tienda is set to "". A found row whose nombre_tienda is NULL also gives
            ' "", so this field alone cannot tell the two cases apart.
            Punto_Venta.Nombre_Tienda = ""
            Return Punto_Venta
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message text, whatever
            ' the original exception type was.
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns True only after both this table and the central-site data are updated and committed.
    ''' It returns False, with nothing changed, when the UPDATE does not touch exactly one row or
    ''' when Sede_Central_DAO.Actualiza reports failure.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Parametro_Punto_Venta_BE, ByVal BE_Sede As Sede_Central_BE) As Boolean
        ' Most values are bound parameters, but a few are written straight into the SQL text.
        ' Codigo_Lista becomes NULL when it is 0 and a quoted literal otherwise. For example,
        ' Codigo_Auxiliar = 25 gives tipo_auxiliar='01' and codigo_auxiliar='25', while 0 sets
        ' both columns to NULL. The numeric fields are quoted literals, and Impresion_Etiquetas is
        ' inlined after passing through Definiciones.TextoLimpio.
        Dim Sql As String = "UPDATE m_parametro_puntoventa SET " & _
                            "nombre_tienda=@nombre_tienda," & _
                            "razon_social=@razon_social," & _
                            "giro=@giro," & _
                            "ruc=@ruc," & _
                            "direccion1=@direccion1," & _
                            "direccion2=@direccion2," & _
                            "telefono=@telefono," & _
                            "codigo_almacen=@codigo_almacen," & _
                            "codigo_lista=" & IIf(BE.Codigo_Lista = 0, "NULL", "'" & BE.Codigo_Lista & "'") & "," & _
                            "codigo_canal=@codigo_canal," & _
                            "puerto_impresion=@puerto_impresion," & _
                            "flag_numerador_caja=@flag_numerador_caja," & _
                            "codigo_adelanto=@codigo_adelanto," & _
                            "flag_venta_personal=@flag_venta_personal," & _
                            "porc_venta_personal='" & BE.Porc_Venta_Personal & "'," & _
                            "flag_separaciones=@flag_separaciones," & _
                            "flag_permite_salidas_sin_stock=@flag_permite_salidas_sin_stock," & _
                            "flag_requiere_obs_dscto=@flag_requiere_obs_dscto," & _
                            "flag_reimprimir=@flag_reimprimir," & _
                            "aplica_total_nc=@aplica_total_nc," & _
                            "flag_bloquea_cierre_diario_pos=@flag_bloquea_cierre_diario_pos," & _
                            "flag_importarlista_omitir_dscto=@flag_importarlista_omitir_dscto," & _
                            "top_reporte_negativos='" & BE.Top_Reporte_Negativos & "'," & _
                            "tipo_auxiliar=" & IIf(BE.Codigo_Auxiliar = 0, "NULL", "'01'") & "," & _
                            "codigo_auxiliar=" & IIf(BE.Codigo_Auxiliar = 0, "NULL", "'" & BE.Codigo_Auxiliar & "'") & "," & _
                            "mov_sal_venta=@mov_sal_venta," & _
                            "mov_ing_dev_venta=@mov_ing_dev_venta," & _
                            "mov_sal_canje=@mov_sal_canje," & _
                            "mov_ing_dev_canje=@mov_ing_dev_canje," & _
                            "doc_part_ing=@doc_part_ing," & _
                            "doc_part_sal=@doc_part_sal," & _
                            "doc_guia_rem=@doc_guia_rem," & _
                            "mov_ing_despacho=@mov_ing_despacho," & _
                             "flag_central=@flag_central," & _
                            "ruta_imagenes_productos=@ruta_imagenes_productos," & _
                            "ruta_imagenes_tarjetas=@ruta_imagenes_tarjetas," & _
                            "impresion_etiquetas='" & Definiciones.TextoLimpio(BE.Impresion_Etiquetas) & "'," & _
                            "puerto_codigo_barra=@puerto_codigo_barra," & _
                            "flag_venta_credito=@flag_venta_credito," & _
                            "pwd_venta_credito=@pwd_venta_credito," & _
                            "flag_doc_obligatorio=@flag_doc_obligatorio," & _
                            "importe_doc_obligatorio='" & BE.Importe_Doc_Obligatorio & "'," & _
                            "flag_actualiza_precio=@flag_actualiza_precio," & _
                            "ruta_imagenes_categorias=@ruta_imagenes_categorias," & _
                            "flag_gift_card=@flag_gift_card," & _
                            "flag_retrail=@flag_retrail," & _
                            "flag_fast_food=@flag_fast_food," & _
                            "ruta_imagenes_lineas=@ruta_imagenes_lineas," & _
                            "ruta_imagenes_sublineas=@ruta_imagenes_sublineas," & _
                            "ruta_logo_comercial=@ruta_logo_comercial," & _
                            "flag_stock_cero_consultas=@flag_stock_cero_consultas," & _
                            "flag_restaurant=@flag_restaurant," & _
                            "columnas_etiqueta='" & BE.Columnas_Etiqueta & "'," & _
                            "flag_cheque=@flag_cheque," & _
                            "flag_tarjeta_credito=@flag_tarjeta_credito," & _
                            "redondea_igv=@redondea_igv," & _
                            "flag_no_ticket_ft=@flag_no_ticket_ft," & _
                            "flag_no_ticket_nc=@flag_no_ticket_nc," & _
                            "ruta_reportes=@ruta_reportes," & _
                            "ruta_imagenes_genericos=@ruta_imagenes_genericos," & _
                            "flag_gift_card_no_bv_ft=@flag_gift_card_no_bv_ft," & _
                            "flag_saludo_onomastico=@flag_saludo_onomastico," & _
                            "dias_antes_onomastico='" & BE.Dias_Antes_Onomastico & "',"
        ' The text is appended in pieces, so every fragment except the last must end with a comma.
        Sql += "dias_despues_onomastico='" & BE.Dias_Despues_Onomastico & "',"
        ' flag_mostrar_imagen goes back to being a bound parameter after the inlined day counts.
        Sql += "flag_mostrar_imagen=@flag_mostrar_imagen,"
        ' The replication flag is always written here, even though Obtener loads it only on the
        ' local path; an entity read with Flag_SC True sends whatever that property holds.
        Sql += "codigo_adelanto_separacion=@codigo_adelanto_separacion, " & _
                            "flag_replicar_clientes_sedecentral=@flag_replicar_clientes_sedecentral " & _
                            "WHERE codigo_empresa=@codigo_empresa"

        ' Updates always go to the local database, whatever source the entity was read from.
        Dim bd As Database = New SqlDatabase(BusinessEntities.General.Conexion)
        Dim cmd = bd.GetSqlStringCommand(Sql)
        ' Descriptive text and flag fields go through Texto, so Nothing is stored as an empty
        ' string rather than NULL.
        bd.AddInParameter(cmd, "@nombre_tienda", DbType.String, Texto(BE.Nombre_Tienda))
        bd.AddInParameter(cmd, "@razon_social", DbType.String, Texto(BE.Razon_Social))
        bd.AddInParameter(cmd, "@giro", DbType.String, Texto(BE.Giro))
        bd.AddInParameter(cmd, "@ruc", DbType.String, Texto(BE.RUC))
        bd.AddInParameter(cmd, "@direccion1", DbType.String, Texto(BE.Direccion1))
        bd.AddInParameter(cmd, "@direccion2", DbType.String, Texto(BE.Direccion2))
        bd.AddInParameter(cmd, "@telefono", DbType.String, Texto(BE.Telefono))
        ' Code fields use a different rule: VB's = treats Nothing as equal to "", so both an empty
        ' and an unset code are bound as DBNull and the column becomes NULL.
        bd.AddInParameter(cmd, "@codigo_almacen", DbType.String, IIf(BE.Codigo_Almacen = "", DBNull.Value, BE.Codigo_Almacen))
        bd.AddInParameter(cmd, "@codigo_canal", DbType.String, IIf(BE.Codigo_Canal = "", DBNull.Value, BE.Codigo_Canal))
        bd.AddInParameter(cmd, "@puerto_impresion", DbType.String, Texto(BE.Puerto_Impresion))
        ' A Nothing flag becomes "", not NULL and not the "N" default that Obtener applies on
        ' read.
        bd.AddInParameter(cmd, "@flag_numerador_caja", DbType.String, Texto(BE.Flag_Numerador_Caja))
        ' An empty advance code is stored as NULL, which Obtener maps back to "" on the next load.
        bd.AddInParameter(cmd, "@codigo_adelanto", DbType.String, IIf(BE.Codigo_Adelanto = "", DBNull.Value, BE.Codigo_Adelanto))
        bd.AddInParameter(cmd, "@flag_venta_personal", DbType.String, Texto(BE.Flag_Venta_Personal))
        bd.AddInParameter(cmd, "@flag_separaciones", DbType.String, Texto(BE.Flag_Separaciones))
        bd.AddInParameter(cmd, "@flag_permite_salidas_sin_stock", DbType.String, Texto(BE.Flag_Permite_Salidas_Sin_Stock))
        bd.AddInParameter(cmd, "@flag_requiere_obs_dscto", DbType.String, Texto(BE.Flag_Requiere_Obs_Dscto))
        bd.AddInParameter(cmd, "@flag_reimprimir", DbType.String, Texto(BE.Flag_ReImprimir))
        bd.AddInParameter(cmd, "@aplica_total_nc", DbType.String, Texto(BE.Aplica_Total_NC))
        bd.AddInParameter(cmd, "@flag_bloquea_cierre_diario_pos", DbType.String, Texto(BE.Flag_Bloquea_Cierre_Diario_Pos))
        bd.AddInParameter(cmd, "@flag_importarlista_omitir_dscto", DbType.String, Texto(BE.Flag_Importarlista_Omitir_Dscto))
        ' The movement and document codes below follow the same rule as the codes above: an empty
        ' string or Nothing is bound as NULL.
        bd.AddInParameter(cmd, "@mov_sal_venta", DbType.String, IIf(BE.Mov_Sal_Venta = "", DBNull.Value, BE.Mov_Sal_Venta))
        bd.AddInParameter(cmd, "@mov_ing_dev_venta", DbType.String, IIf(BE.Mov_Ing_Dev_Venta = "", DBNull.Value, BE.Mov_Ing_Dev_Venta))
        bd.AddInParameter(cmd, "@mov_sal_canje", DbType.String, IIf(BE.Mov_Sal_Canje = "", DBNull.Value, BE.Mov_Sal_Canje))
        bd.AddInParameter(cmd, "@mov_ing_dev_canje", DbType.String, IIf(BE.Mov_Ing_Dev_Canje = "", DBNull.Value, BE.Mov_Ing_Dev_Canje))
        bd.AddInParameter(cmd, "@doc_part_ing", DbType.String, IIf(BE.Doc_Part_Ing = "", DBNull.Value, BE.Doc_Part_Ing))
        bd.AddInParameter(cmd, "@doc_part_sal", DbType.String, IIf(BE.Doc_Part_Sal = "", DBNull.Value, BE.Doc_Part_Sal))
        bd.AddInParameter(cmd, "@doc_guia_rem", DbType.String, IIf(BE.Doc_Guia_Rem = "", DBNull.Value, BE.Doc_Guia_Rem))
        bd.AddInParameter(cmd, "@mov_ing_despacho", DbType.String, IIf(BE.Mov_Ing_Despacho = "", DBNull.Value, BE.Mov_Ing_Despacho))
        bd.AddInParameter(cmd, "@flag_central", DbType.String, Texto(BE.Flag_Central))
        bd.AddInParameter(cmd, "@ruta_imagenes_productos", DbType.String, Texto(BE.Ruta_Imagenes_Productos))
        bd.AddInParameter(cmd, "@ruta_imagenes_tarjetas", DbType.String, Texto(BE.Ruta_Imagenes_Tarjetas))
        bd.AddInParameter(cmd, "@puerto_codigo_barra", DbType.String, Texto(BE.Puerto_Codigo_Barra))
        bd.AddInParameter(cmd, "@flag_venta_credito", DbType.String, Texto(BE.Flag_Venta_Credito))
        ' The value is bound exactly as the entity holds it, after Texto only, with no other
        ' change in this method.
        bd.AddInParameter(cmd, "@pwd_venta_credito", DbType.String, Texto(BE.PWD_Venta_Credito))
        bd.AddInParameter(cmd, "@flag_doc_obligatorio", DbType.String, Texto(BE.Flag_Doc_Obligatorio))
        bd.AddInParameter(cmd, "@flag_actualiza_precio", DbType.String, Texto(BE.Flag_Actualiza_Precio))
        bd.AddInParameter(cmd, "@ruta_imagenes_categorias", DbType.String, Texto(BE.Ruta_Imagenes_Categorias))
        bd.AddInParameter(cmd, "@flag_gift_card", DbType.String, Texto(BE.Flag_Gift_Card))
        bd.AddInParameter(cmd, "@flag_retrail", DbType.String, Texto(BE.Flag_Retrail))
        bd.AddInParameter(cmd, "@flag_fast_food", DbType.String, Texto(BE.Flag_Fast_Food))
        bd.AddInParameter(cmd, "@ruta_imagenes_lineas", DbType.String, Texto(BE.Ruta_Imagenes_Lineas))
        bd.AddInParameter(cmd, "@ruta_imagenes_sublineas", DbType.String, Texto(BE.Ruta_Imagenes_SubLineas))
        bd.AddInParameter(cmd, "@ruta_logo_comercial", DbType.String, Texto(BE.Ruta_Logo_Comercial))
        bd.AddInParameter(cmd, "@flag_stock_cero_consultas", DbType.String, Texto(BE.Flag_Stock_Cero_Consultas))
        bd.AddInParameter(cmd, "@flag_restaurant", DbType.String, Texto(BE.Flag_Restaurant))
        bd.AddInParameter(cmd, "@flag_cheque", DbType.String, Texto(BE.Flag_Cheque))
        bd.AddInParameter(cmd, "@flag_tarjeta_credito", DbType.String, Texto(BE.Flag_Tarjeta_Credito))
        bd.AddInParameter(cmd, "@redondea_igv", DbType.String, Texto(BE.Redondea_Igv))
        bd.AddInParameter(cmd, "@flag_no_ticket_ft", DbType.String, Texto(BE.Flag_No_Ticket_FT))
        bd.AddInParameter(cmd, "@flag_no_ticket_nc", DbType.String, Texto(BE.Flag_No_Ticket_NC))
        bd.AddInParameter(cmd, "@ruta_reportes", DbType.String, Texto(BE.Ruta_Reportes))
        bd.AddInParameter(cmd, "@ruta_imagenes_genericos", DbType.String, Texto(BE.Ruta_Imagenes_Genericos))
        bd.AddInParameter(cmd, "@flag_gift_card_no_bv_ft", DbType.String, Texto(BE.Flag_Gift_Card_No_BV_FT))
        bd.AddInParameter(cmd, "@flag_saludo_onomastico", DbType.String, Texto(BE.Flag_Saludo_Onomastico))
        bd.AddInParameter(cmd, "@flag_mostrar_imagen", DbType.String, Texto(BE.Flag_Mostrar_Imagen))
        ' The reservation advance code is also bound as NULL when it is empty.
        bd.AddInParameter(cmd, "@codigo_adelanto_separacion", DbType.String, IIf(BE.Codigo_Adelanto_Separacion = "", DBNull.Value, BE.Codigo_Adelanto_Separacion))
        ' A Nothing replication flag is bound as "" rather than NULL.
        bd.AddInParameter(cmd, "@flag_replicar_clientes_sedecentral", DbType.String, Texto(BE.Flag_replicar_clientes_sedecentral))
        ' The row is chosen by the local "codigo_empresa" setting, with no central variant here,
        ' unlike Obtener.
        bd.AddInParameter(cmd, "@codigo_empresa", DbType.String, Texto(ConfigurationManager.AppSettings.Item("codigo_empresa")))
        Try
            ' The connection is opened explicitly so that a transaction can be started on it and
            ' shared with Sede_Central_DAO; the Using block closes it on every exit.
            Using cn As DbConnection = bd.CreateConnection
                cn.Open()
                ' The transaction ties this UPDATE to the central-site update, so neither change
                ' is kept unless both succeed.
                Dim Tx As DbTransaction = cn.BeginTransaction
                Try
                    cmd.CommandTimeout = 100000000
                    ' ExecuteNonQuery with the transaction runs the command on that transaction's
                    ' connection and returns the number of rows affected.
                    Dim Fila As Integer = bd.ExecuteNonQuery(cmd, Tx)
                    ' Exactly one row is required: 0 means no parameter row exists for the company
                    ' code, and more than 1 means the code is not unique. Both cases fall through
                    ' to the rollback.
                    If Fila = 1 Then
                        ' The same transaction is passed along, so the central-site update runs on
                        ' this connection and is committed or rolled back together with this one.
                        If Sede_Central_DAO.Actualiza(BE_Sede, Tx) Then
                            Tx.Commit()
                            Return True
                        End If
                    End If
                    ' Reached when the row count is not 1 or the central-site update returns
                    ' False; the parameter row update is undone before False is returned.
                    Tx.Rollback()
                    Return False
                Catch ex As Exception
                    ' Any error in either update undoes both before the exception leaves the
                    ' method.
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' Errors from opening the connection or starting the transaction land here too, and
            ' each wrap keeps only the message text.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
