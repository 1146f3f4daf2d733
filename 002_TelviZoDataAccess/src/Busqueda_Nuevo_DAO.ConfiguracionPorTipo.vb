Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Busqueda_Nuevo_DAO

    ''' <summary>
    ''' Maps a search kind to three settings: the key column (ValueMember), the column shown to the
    ''' user (DisplayMember) and the name of the form that adds a new record (NombreFormulario). A
    ''' kind that matches no case below still returns an object, but none of the three properties is
    ''' set by this method.
    ''' </summary>
    Public Shared Function Obtener(ByVal Tipo As General.eBusqueda_Nuevo) As Busqueda_Nuevo_BE

        ' A new object is built on every call, so a caller that changes the returned settings does
        ' not affect what later calls return.
        Dim obeBusqueda As New Busqueda_Nuevo_BE
        ' Nothing inside the Try opens a connection or runs a query. The block only compares Tipo
        ' and assigns three strings, so any exception caught below comes from that comparison or
        ' from the property setters of Busqueda_Nuevo_BE.
        Try
            ' Select Case runs only the first case whose value equals Tipo. Some cases use bare
            ' integer literals instead of named enum members. If a literal has the same value as
            ' an earlier named member, that literal's settings can never be reached. Keep the
            ' literals in step with the enum values.
            Select Case Tipo
                ' Every case below assigns all three properties, so for a matched Tipo the
                ' returned values come only from that case. Trace for Producto: ValueMember
                ' becomes "codigo_producto", DisplayMember becomes "producto" and NombreFormulario
                ' becomes "Man_Producto_Edit".
                Case General.eBusqueda_Nuevo.Producto
                    ' These strings are column names, so they must match the column names in the
                    ' data the caller pairs with these settings. The compiler does not check the
                    ' spelling, and a misspelled name fails only when that column is looked up.
                    obeBusqueda.ValueMember = "codigo_producto"
                    obeBusqueda.DisplayMember = "producto"
                    ' The form is identified only by this text. The compiler does not check it, so
                    ' if the form is renamed this string must be changed by hand.
                    obeBusqueda.NombreFormulario = "Man_Producto_Edit"
                Case General.eBusqueda_Nuevo.Trabajador
                    obeBusqueda.ValueMember = "codigo_trabajador"
                    obeBusqueda.DisplayMember = "trabajador"
                    ' An empty form name marks a search that has no form for adding a new record.
                    ' Only Producto, Auxiliar and ProductoFinal set a form name here.
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Auxiliar
                    obeBusqueda.ValueMember = "codigo_auxiliar"
                    obeBusqueda.DisplayMember = "auxiliar"
                    ' The form name here does not follow the kind's name, so form names cannot be
                    ' derived from Tipo and must be written out in each case that has one.
                    obeBusqueda.NombreFormulario = "Man_Cliente_POS_Edit"
                Case General.eBusqueda_Nuevo.Vendedor
                    obeBusqueda.ValueMember = "codigo_vendedor"
                    obeBusqueda.DisplayMember = "vendedor"
                    obeBusqueda.NombreFormulario = ""
                ' Produccion uses the same key and display columns as Producto but has an empty
                ' form name. Moving a search from Producto to Produccion keeps the columns and
                ' drops the add-new form.
                Case General.eBusqueda_Nuevo.Produccion
                    obeBusqueda.ValueMember = "codigo_producto"
                    obeBusqueda.DisplayMember = "producto"
                    obeBusqueda.NombreFormulario = ""
                ' The key column "centro_costo" is also used by 5032 and centro_costo_negocio.
                ' Centro_Costo and 5032 return identical settings.
                Case General.eBusqueda_Nuevo.Centro_Costo
                    obeBusqueda.ValueMember = "centro_costo"
                    obeBusqueda.DisplayMember = "descripcion"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Almacen
                    obeBusqueda.ValueMember = "codigo_almacen"
                    obeBusqueda.DisplayMember = "almacen"
                    obeBusqueda.NombreFormulario = ""
                ' Many kinds show "descripcion", including Centro_Costo, Area_trabajo, conceptos,
                ' CuentaContable, maes_seg, codigonaturaleza, codigofuncion, idprecio, 5004 and
                ' 5024. The display column alone therefore does not tell which kind produced the
                ' settings; only the key column separates them.
                Case General.eBusqueda_Nuevo.Area_trabajo
                    obeBusqueda.ValueMember = "area_trabajo"
                    obeBusqueda.DisplayMember = "descripcion"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Alumno
                    obeBusqueda.ValueMember = "codigo_admision"
                    obeBusqueda.DisplayMember = "alumno"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Proyecto
                    obeBusqueda.ValueMember = "idproyecto"
                    obeBusqueda.DisplayMember = "proyecto"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Partida
                    obeBusqueda.ValueMember = "partida"
                    obeBusqueda.DisplayMember = "partida_nombre"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Documento
                    obeBusqueda.ValueMember = "codigo_documento"
                    obeBusqueda.DisplayMember = "documento"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.conceptos
                    obeBusqueda.ValueMember = "codigo_concepto"
                    obeBusqueda.DisplayMember = "descripcion"
                    obeBusqueda.NombreFormulario = ""
                ' 5028 names the same two columns in upper case, "CUENTA" and "DESCRIPCION".
                ' Letter case is the only difference between that case and this one.
                Case General.eBusqueda_Nuevo.CuentaContable
                    obeBusqueda.ValueMember = "cuenta"
                    obeBusqueda.DisplayMember = "descripcion"
                    obeBusqueda.NombreFormulario = ""
                ' This case is matched by its integer value. It does not depend on a named enum
                ' member.
                Case 17
                    obeBusqueda.ValueMember = "idprovision"
                    ' "mostrar" is also the display column for Transacciones. The key columns,
                    ' "idprovision" here and "idtransaccion" there, are what keep the two kinds
                    ' apart.
                    obeBusqueda.DisplayMember = "mostrar"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Ubigeo
                    obeBusqueda.ValueMember = "codigo_ubigeo"
                    obeBusqueda.DisplayMember = "ubicacion_geografica"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.tipo_sustento
                    obeBusqueda.ValueMember = "codigo_sustento"
                    obeBusqueda.DisplayMember = "tipo_sustento"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Concepto_Retenciones
                    obeBusqueda.ValueMember = "codigo_concepto_retencion"
                    obeBusqueda.DisplayMember = "concepto_retencion"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Movimientos
                    obeBusqueda.ValueMember = "codigo_movimiento"
                    obeBusqueda.DisplayMember = "movimiento_almacen"
                    obeBusqueda.NombreFormulario = ""
                ' "idpersona" is the key column here and for 5024, 5026, 5031, 5035 and idpersona,
                ' and 5033 uses it as "IDPERSONA". These kinds differ mainly in the display
                ' column, so choose the kind by which name column the data carries.
                Case General.eBusqueda_Nuevo.maes_seg
                    obeBusqueda.ValueMember = "idpersona"
                    obeBusqueda.DisplayMember = "descripcion"
                    obeBusqueda.NombreFormulario = ""
                ' 5031 and 5035 give identical settings. Changing one does not change the other.
                Case 5031
                    obeBusqueda.ValueMember = "idpersona"
                    obeBusqueda.DisplayMember = "nombre_comercial"
                    obeBusqueda.NombreFormulario = ""
                Case 5035
                    obeBusqueda.ValueMember = "idpersona"
                    obeBusqueda.DisplayMember = "nombre_comercial"
                    obeBusqueda.NombreFormulario = ""
                ' 5024 uses the same key column as maes_seg and shows the same display column.
                Case 5024
                    obeBusqueda.ValueMember = "idpersona"
                    obeBusqueda.DisplayMember = "descripcion"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.codigonaturaleza
                    obeBusqueda.ValueMember = "codigo_naturaleza"
                    obeBusqueda.DisplayMember = "descripcion"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.codigofuncion
                    obeBusqueda.ValueMember = "codigo_funcion"
                    obeBusqueda.DisplayMember = "descripcion"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.codigotransportista
                    obeBusqueda.ValueMember = "codigo_transportista"
                    obeBusqueda.DisplayMember = "transportista"
                    obeBusqueda.NombreFormulario = ""
                ' Almacen keys on "codigo_almacen" but this kind keys on "idalmacen", and both
                ' show "almacen". Which of the two warehouse kinds is used has to match the key
                ' column the data actually has.
                Case General.eBusqueda_Nuevo.Almacen_sin_stock
                    obeBusqueda.ValueMember = "idalmacen"
                    obeBusqueda.DisplayMember = "almacen"
                    obeBusqueda.NombreFormulario = ""
                ' Movimientos keys on "codigo_movimiento", this case keys on "idmovimiento", and
                ' 5034 keys on "IDMOVIMIENTO". All three show the same movement column, in upper
                ' case for 5034.
                Case General.eBusqueda_Nuevo.Movimientos_sustento
                    obeBusqueda.ValueMember = "idmovimiento"
                    obeBusqueda.DisplayMember = "movimiento_almacen"
                    obeBusqueda.NombreFormulario = ""
                ' Same columns and the same add-new form as Producto. A change to either case has
                ' to be repeated in the other to keep them alike.
                Case General.eBusqueda_Nuevo.ProductoFinal
                    obeBusqueda.ValueMember = "codigo_producto"
                    obeBusqueda.DisplayMember = "producto"
                    obeBusqueda.NombreFormulario = "Man_Producto_Edit"
                Case General.eBusqueda_Nuevo.Transacciones
                    obeBusqueda.ValueMember = "idtransaccion"
                    obeBusqueda.DisplayMember = "mostrar"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Anexos
                    obeBusqueda.ValueMember = "idanexo"
                    obeBusqueda.DisplayMember = "anexo"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.TipoAnexo
                    obeBusqueda.ValueMember = "idtipoanexo"
                    obeBusqueda.DisplayMember = "tipoanexo"
                    obeBusqueda.NombreFormulario = ""
                ' Vendedor keys on "codigo_vendedor" and Vendedor_web keys on "idvendedor", and
                ' both display "vendedor". Only the key column separates the two seller kinds.
                Case General.eBusqueda_Nuevo.Vendedor_web
                    obeBusqueda.ValueMember = "idvendedor"
                    obeBusqueda.DisplayMember = "vendedor"
                    obeBusqueda.NombreFormulario = ""
                ' The 5026 case below returns exactly these settings. A change here is not carried
                ' over to 5026.
                Case General.eBusqueda_Nuevo.idpersona
                    obeBusqueda.ValueMember = "idpersona"
                    obeBusqueda.DisplayMember = "persona"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Moneda
                    obeBusqueda.ValueMember = "codigo_moneda"
                    obeBusqueda.DisplayMember = "moneda"
                    obeBusqueda.NombreFormulario = ""
                ' tipoventa reuses the product key and display columns and has no add-new form.
                Case General.eBusqueda_Nuevo.tipoventa
                    obeBusqueda.ValueMember = "codigo_producto"
                    obeBusqueda.DisplayMember = "producto"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.ProductoServicio
                    ' ProductoServicio, tipoventa and Produccion all return "codigo_producto" and
                    ' "producto" with no form. Producto and ProductoFinal use the same columns and
                    ' differ from these three only by the form name.
                    obeBusqueda.ValueMember = "codigo_producto"
                    obeBusqueda.DisplayMember = "producto"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Usuario
                    ' Usuario and 5030 share the key column "codigo_usuario". Their display
                    ' columns differ only in letter case: "Nombre" here and "nombre" in 5030.
                    obeBusqueda.ValueMember = "codigo_usuario"
                    obeBusqueda.DisplayMember = "Nombre"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Forma_Pago
                    obeBusqueda.ValueMember = "codigo_forpag"
                    obeBusqueda.DisplayMember = "forma_pago"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Sucursal
                    obeBusqueda.ValueMember = "idsucursal"
                    obeBusqueda.DisplayMember = "sucursal"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.LugarEntrega
                    ' The key is written in mixed case as "idLugarEntrega", and the display column
                    ' is "ciudad" rather than a column named after the kind.
                    obeBusqueda.ValueMember = "idLugarEntrega"
                    obeBusqueda.DisplayMember = "ciudad"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.idmaquinaria
                    obeBusqueda.ValueMember = "idmaquinaria"
                    obeBusqueda.DisplayMember = "serie"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.iddistribucion
                    obeBusqueda.ValueMember = "iddistribucion"
                    obeBusqueda.DisplayMember = "documento"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.idcluster
                    obeBusqueda.ValueMember = "idcluster"
                    obeBusqueda.DisplayMember = "cluster"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.idcanal
                    obeBusqueda.ValueMember = "idcanal"
                    obeBusqueda.DisplayMember = "canal"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.idtipo_negocio
                    obeBusqueda.ValueMember = "idtipo_negocio"
                    obeBusqueda.DisplayMember = "tipo_negocio"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.idtipo_cliente
                    obeBusqueda.ValueMember = "idtipo_cliente"
                    obeBusqueda.DisplayMember = "tipo_cliente"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.idgarantia
                    obeBusqueda.ValueMember = "idgarantia"
                    obeBusqueda.DisplayMember = "garantia"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.idzona
                    obeBusqueda.ValueMember = "idzona"
                    obeBusqueda.DisplayMember = "zona"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.idruta
                    obeBusqueda.ValueMember = "idruta"
                    obeBusqueda.DisplayMember = "ruta"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.idmodulo
                    obeBusqueda.ValueMember = "idmodulo"
                    obeBusqueda.DisplayMember = "modulo"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.idplantilla
                    obeBusqueda.ValueMember = "idplantilla"
                    obeBusqueda.DisplayMember = "plantilla"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.idprecio
                    obeBusqueda.ValueMember = "idprecio"
                    obeBusqueda.DisplayMember = "descripcion"
                    obeBusqueda.NombreFormulario = ""
                ' The settings here are the same as idcanal's. Whichever of the two cases is
                ' reached first for a given value wins.
                Case 54
                    obeBusqueda.ValueMember = "idcanal"
                    obeBusqueda.DisplayMember = "canal"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.idlista
                    obeBusqueda.ValueMember = "idlista"
                    obeBusqueda.DisplayMember = "lista"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.idfactor
                    obeBusqueda.ValueMember = "idfactor"
                    obeBusqueda.DisplayMember = "factor"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.centro_costo_negocio
                    ' The key column is the same as in Centro_Costo and 5032. The display column
                    ' is "idfactor", which is also the key column of the idfactor case above.
                    obeBusqueda.ValueMember = "centro_costo"
                    obeBusqueda.DisplayMember = "idfactor"
                    obeBusqueda.NombreFormulario = ""
                ' These integer cases run from 5000 to 5034 with gaps. A value in a gap, such as
                ' 5013, matches nothing and returns the unset object.
                Case 5000
                    ' The key and display columns are set exactly as for the other kinds. The
                    ' shown text comes from the "anio" column.
                    obeBusqueda.ValueMember = "idplancontable"
                    obeBusqueda.DisplayMember = "anio"
                    obeBusqueda.NombreFormulario = ""
                Case 5001
                    obeBusqueda.ValueMember = "idcaracteristica"
                    obeBusqueda.DisplayMember = "caracteristica"
                    obeBusqueda.NombreFormulario = ""
                Case 5002
                    ' 5020, Item and Cod_Lista return these same "iditem" and "item" settings, so
                    ' there are four cases to keep alike when the item columns change.
                    obeBusqueda.ValueMember = "iditem"
                    obeBusqueda.DisplayMember = "item"
                    obeBusqueda.NombreFormulario = ""
                Case 5003
                    obeBusqueda.ValueMember = "codigo_tejido"
                    obeBusqueda.DisplayMember = "tejido"
                    obeBusqueda.NombreFormulario = ""
                Case 5004
                    obeBusqueda.ValueMember = "codigo_insumos_linea_proveedor"
                    obeBusqueda.DisplayMember = "descripcion"
                    obeBusqueda.NombreFormulario = ""
                Case 5005
                    obeBusqueda.ValueMember = "codigo_diseno_proveedor"
                    obeBusqueda.DisplayMember = "codigo"
                    obeBusqueda.NombreFormulario = ""
                Case 5006
                    obeBusqueda.ValueMember = "codigo_despacho"
                    obeBusqueda.DisplayMember = "glosa"
                    obeBusqueda.NombreFormulario = ""
                Case 5007
                    obeBusqueda.ValueMember = "idimpresora"
                    obeBusqueda.DisplayMember = "marca"
                    obeBusqueda.NombreFormulario = ""
                Case 5008
                    obeBusqueda.ValueMember = "idtipotarjeta"
                    ' "nombre" in lower case is also the display column of 5030. The key column
                    ' "idtipotarjeta" is what separates the two.
                    obeBusqueda.DisplayMember = "nombre"
                    obeBusqueda.NombreFormulario = ""
                Case 5009
                    obeBusqueda.ValueMember = "idimportacion_concepto"
                    obeBusqueda.DisplayMember = "concepto"
                    obeBusqueda.NombreFormulario = ""
                Case 5010
                    obeBusqueda.ValueMember = "idmarca_vehiculo"
                    obeBusqueda.DisplayMember = "marca"
                    obeBusqueda.NombreFormulario = ""
                Case 5011
                    obeBusqueda.ValueMember = "idtipo_vehiculo"
                    obeBusqueda.DisplayMember = "tipo_vehiculo"
                    obeBusqueda.NombreFormulario = ""
                Case 5012
                    obeBusqueda.ValueMember = "idmodelo_vehiculo"
                    obeBusqueda.DisplayMember = "modelo_vehiculo"
                    obeBusqueda.NombreFormulario = ""
                Case 5014
                    ' 5014 keys on "idlocal" and shows "nombre_local". The local case and 5023 use
                    ' the same key but show "local", so the display column decides which of these
                    ' fits the data.
                    obeBusqueda.ValueMember = "idlocal"
                    obeBusqueda.DisplayMember = "nombre_local"
                    obeBusqueda.NombreFormulario = ""
                Case 5015
                    obeBusqueda.ValueMember = "codigo_punto_emision"
                    obeBusqueda.DisplayMember = "punto_emision"
                    obeBusqueda.NombreFormulario = ""
                ' No literal case covers 5016 through 5019. Unless a named enum member has one of
                ' those values, such a Tipo leaves the object unset.
                Case 5020
                    obeBusqueda.ValueMember = "iditem"
                    obeBusqueda.DisplayMember = "item"
                    obeBusqueda.NombreFormulario = ""
                Case 5021
                    obeBusqueda.ValueMember = "codigo_lista"
                    obeBusqueda.DisplayMember = "lista"
                    obeBusqueda.NombreFormulario = ""
                Case 5022
                    obeBusqueda.ValueMember = "idmotivo"
                    obeBusqueda.DisplayMember = "motivo"
                    obeBusqueda.NombreFormulario = ""

                ' These named cases come after the literal block. If one of them has the same
                ' value as a literal above, it is never reached.
                Case General.eBusqueda_Nuevo.local
                    ' The local case and 5023 return identical settings: "idlocal" as the key and
                    ' "local" as the display column.
                    obeBusqueda.ValueMember = "idlocal"
                    obeBusqueda.DisplayMember = "local"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.marca
                    ' "marca" is also the display column of 5007 and 5010, each paired with a
                    ' different key column.
                    obeBusqueda.ValueMember = "codigo_marca"
                    obeBusqueda.DisplayMember = "marca"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.lineas
                    obeBusqueda.ValueMember = "idlinea"
                    obeBusqueda.DisplayMember = "linea"
                    obeBusqueda.NombreFormulario = ""
                Case General.eBusqueda_Nuevo.Item
                    obeBusqueda.ValueMember = "iditem"
                    obeBusqueda.DisplayMember = "item"
                    obeBusqueda.NombreFormulario = ""
                ' Cod_Lista has the same key and display columns as Item and 5020.
                Case General.eBusqueda_Nuevo.Cod_Lista
                    obeBusqueda.ValueMember = "iditem"
                    obeBusqueda.DisplayMember = "item"
                    obeBusqueda.NombreFormulario = ""
                ' Literal cases resume here after the named ones. If local, marca, lineas, Item or
                ' Cod_Lista has the value of one of the literals below, that named case runs and
                ' the literal is skipped.
                Case 5023
                    obeBusqueda.ValueMember = "idlocal"
                    obeBusqueda.DisplayMember = "local"
                    obeBusqueda.NombreFormulario = ""
                Case 5025
                    obeBusqueda.ValueMember = "ubigeo_dinet"
                    obeBusqueda.DisplayMember = "ubigeo"
                    obeBusqueda.NombreFormulario = ""
                Case 5026
                    ' These settings are identical to the idpersona case. 5033 gives the same
                    ' columns in upper case.
                    obeBusqueda.ValueMember = "idpersona"
                    obeBusqueda.DisplayMember = "persona"
                    obeBusqueda.NombreFormulario = ""
                Case 5027
                    obeBusqueda.ValueMember = "idagencia"
                    obeBusqueda.DisplayMember = "agencia"
                    obeBusqueda.NombreFormulario = ""
                ' Unlike the other entries, these column names are upper case. They are kept
                ' exactly as written.
                Case 5028
                    obeBusqueda.ValueMember = "CUENTA"
                    obeBusqueda.DisplayMember = "DESCRIPCION"
                    obeBusqueda.NombreFormulario = ""
                Case 5029
                    obeBusqueda.ValueMember = "SECUENCIA"
                    obeBusqueda.DisplayMember = "DIRECCION"
                    obeBusqueda.NombreFormulario = ""
                Case 5030
                    obeBusqueda.ValueMember = "codigo_usuario"
                    obeBusqueda.DisplayMember = "nombre"
                    obeBusqueda.NombreFormulario = ""
                Case 5032
                    obeBusqueda.ValueMember = "centro_costo"
                    obeBusqueda.DisplayMember = "descripcion"
                    obeBusqueda.NombreFormulario = ""
                Case 5033
                    ' "IDPERSONA" and "PERSONA" are the upper-case spelling of the columns used by
                    ' the idpersona case and 5026.
                    obeBusqueda.ValueMember = "IDPERSONA"
                    obeBusqueda.DisplayMember = "PERSONA"
                    obeBusqueda.NombreFormulario = ""
                Case 5034
                    ' No Case Else follows this last case, so a Tipo with no match raises no
                    ' error. A caller can tell such a result apart only by checking the properties
                    ' it gets back.
                    obeBusqueda.ValueMember = "IDMOVIMIENTO"
                    obeBusqueda.DisplayMember = "MOVIMIENTO_ALMACEN"
                    obeBusqueda.NombreFormulario = ""

            End Select

        Catch ex As Exception
            ' Callers receive a plain System.Exception that carries only the message of the caught
            ' exception.
            Throw New System.Exception(ex.Message)
        End Try

        ' For an unmatched Tipo this is the object exactly as it was constructed.
        Return obeBusqueda

    End Function

End Class
