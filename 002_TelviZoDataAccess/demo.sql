-- TelviZo: demo data for a hand run of start.sh only (the tests do not use it). start.sh runs it
-- after schema.sql on each new database of its data folder. It gives:
--   user admin, password admin (stored as Definiciones.ClaveCrear("admin")), with the modules
--   20 (security) and 30 (point of sale) and every point-of-sale button;
--   company 1 and its branch 1 (the idempresa/idsucursal/idlista of app.config), their commercial
--   parameters, price list 1, one cash register, the documents, currencies, the exchange rate of
--   the day the database is made, the IGV rate of each month of that year, the sales books, and
--   the payment forms (a credit card with its image); for the quick sale: two products priced in
--   list 1, the generic customer and one with a DNI, the ticket series of the register and its
--   warehouse.

-- Sign-in and accesses
INSERT INTO sys_usuarios (codigo_usuario, nombre, cargo, codigo_estado, clave) VALUES ('admin', 'ADMINISTRADOR', 'CAJERO', '01', 'uptkh')
INSERT INTO sys_usuarios_empresas (codigo_usuario, idempresa) VALUES ('admin', 1)
INSERT INTO erp_acceso (tipo, codigo_usuario) VALUES ('U', 'admin')
INSERT INTO erp_acceso_det (idacceso, codigo, idmodulo) SELECT idacceso, 0, 20 FROM erp_acceso WHERE codigo_usuario = 'admin'
INSERT INTO erp_acceso_det (idacceso, codigo, idmodulo) SELECT idacceso, 0, 30 FROM erp_acceso WHERE codigo_usuario = 'admin'
INSERT INTO erp_acceso_det (idacceso, codigo, idmodulo) SELECT a.idacceso, p.codigo, 30 FROM erp_acceso a CROSS JOIN (
    SELECT 5016 AS codigo UNION ALL SELECT 6057 UNION ALL SELECT 6058 UNION ALL SELECT 6059 UNION ALL SELECT 6060
    UNION ALL SELECT 6061 UNION ALL SELECT 6062 UNION ALL SELECT 6065 UNION ALL SELECT 6066 UNION ALL SELECT 6067
    UNION ALL SELECT 6068 UNION ALL SELECT 6069 UNION ALL SELECT 6129 UNION ALL SELECT 6130 UNION ALL SELECT 6131
    UNION ALL SELECT 6132 UNION ALL SELECT 6133 UNION ALL SELECT 6134 UNION ALL SELECT 6135 UNION ALL SELECT 6137
    UNION ALL SELECT 6138 UNION ALL SELECT 6146 UNION ALL SELECT 6148) p WHERE a.codigo_usuario = 'admin'
GO

-- Company, branch and their parameters
INSERT INTO empresas (idempresa, empresa, abreviado, ruc, direccion, telefono, cabecera_reporte, flag_default, codigo_estado, idsucursal_fiscal, idsucursal_cd)
    VALUES (1, 'TELVIZO DEMO S.A.C.', 'TELVIZO', '20123456789', 'AV. PRINCIPAL 123, LIMA', '01-5550000', 'TELVIZO DEMO S.A.C.', 'S', '01', 1, 1)
INSERT INTO M_SUCURSALES (IDSUCURSAL, IDEMPRESA, SUCURSAL, ABREVIADO, NOMBRE_TIENDA, DIRECCION1, IDALMACEN, IDLISTA, IDPRECIO, CODIGO_MARCA, FLAG_FILTRO_MARCA, IDTIPO_SUCURSAL, CODIGO_ESTADO)
    VALUES (1, 1, 'TIENDA PRINCIPAL', 'PRINCIPAL', 'TIENDA PRINCIPAL', 'AV. PRINCIPAL 123, LIMA', 1, 1, 1, 1, 'N', 1, '01')
INSERT INTO comercial_parametros (idempresa, nombre_tienda, razon_social, ruc, direccion1, idlista, idalmacen, codigo_almacen, motivo_anulacion,
    doc_ticket_factura, doc_ticket_boleta, doc_ticket_notacredito, flag_pago_puntos, flag_central)
    VALUES (1, 'TIENDA PRINCIPAL', 'TELVIZO DEMO S.A.C.', '20123456789', 'AV. PRINCIPAL 123, LIMA', 1, 1, '1', 'ERROR EN LA EMISION', '001', '002', '003', 'N', 'N')
INSERT INTO sys_parametros_comercial (idempresa, flag_tiene_pos, flag_tiene_ticket, flag_numerador_caja) VALUES (1, 'S', 'S', 'N')
INSERT INTO lista_precios_cabecera (idlista, lista, codigo_moneda, flag_precio_editable, flag_descuento_editable, flag_maestro, codigo_estado)
    VALUES (1, 'LISTA GENERAL', '01', 'N', 'S', 'S', '01')
INSERT INTO sys_parametros (anio, mes, tasa_igv) SELECT YEAR(GETDATE()), m.mes, 18 FROM (
    SELECT 1 AS mes UNION ALL SELECT 2 UNION ALL SELECT 3 UNION ALL SELECT 4 UNION ALL SELECT 5 UNION ALL SELECT 6
    UNION ALL SELECT 7 UNION ALL SELECT 8 UNION ALL SELECT 9 UNION ALL SELECT 10 UNION ALL SELECT 11 UNION ALL SELECT 12) m
INSERT INTO libro_contable_automatico (concepto, codigo_libro, codigo_estado) VALUES ('REGISTRO DE VENTAS', '14', '01')
INSERT INTO libro_contable_automatico (concepto, codigo_libro, codigo_estado) VALUES ('REGISTRO DE COMPRAS', '08', '01')
INSERT INTO libro_contable_automatico (concepto, codigo_libro, codigo_estado) VALUES ('CAJA Y BANCOS - INGRESOS', '01', '01')
INSERT INTO libro_contable_automatico (concepto, codigo_libro, codigo_estado) VALUES ('CAJA Y BANCOS - EGRESOS', '02', '01')
GO

-- Currencies, exchange rate, documents, states, payment forms and the cash register
INSERT INTO m_moneda (codigo_moneda, moneda, abreviado, simbolo, codigo_estado) VALUES ('01', 'SOLES', 'S/', 'S/', '01')
INSERT INTO m_moneda (codigo_moneda, moneda, abreviado, simbolo, codigo_estado) VALUES ('02', 'DOLARES', 'US$', '$', '01')
INSERT INTO tipo_cambio (codigo_moneda, fecha, codigo_moneda_cambio, tc_compra, tc_venta, tipo_cambio_comercial)
    VALUES ('02', CONVERT(datetime, CONVERT(char(8), GETDATE(), 112)), '01', 3.72, 3.76, 3.74)
INSERT INTO documentos (codigo_documento, documento, abreviado, codigo_sunat, flag_venta, codigo_estado) VALUES ('001', 'FACTURA', 'FT', '01', 'S', '01')
INSERT INTO documentos (codigo_documento, documento, abreviado, codigo_sunat, flag_venta, codigo_estado) VALUES ('002', 'BOLETA DE VENTA', 'BV', '03', 'S', '01')
INSERT INTO documentos (codigo_documento, documento, abreviado, codigo_sunat, flag_venta, flag_notacredito, codigo_estado) VALUES ('003', 'NOTA DE CREDITO', 'NC', '07', 'S', 'S', '01')
INSERT INTO m_estados (codigo_estado, estado) VALUES ('01', 'ACTIVO')
INSERT INTO m_forma_pagoventa (codigo_forma_pagoventa, forma_pagoventa, abreviado, flag_efectivo, codigo_estado) VALUES ('001', 'EFECTIVO', 'EFE', 'S', '01')
INSERT INTO m_forma_pagoventa (codigo_forma_pagoventa, forma_pagoventa, abreviado, imagen, flag_credito, flag_tarjeta_credito, codigo_estado)
    VALUES ('002', 'VISA', 'VISA', 0x89504E470D0A1A0A0000000D4948445200000018000000100802000000834628C20000001A49444154789C6390922FA40A62183568D4A05183460DA20C01005C1BFF01807E5B700000000049454E44AE426082, 'S', 'S', '01')
INSERT INTO m_forma_pagoventa (codigo_forma_pagoventa, forma_pagoventa, abreviado, flag_gift_card, codigo_estado) VALUES ('003', 'GIFT CARD', 'GIFT', 'S', '01')
INSERT INTO m_cajabanco (codigo_banco, caja_banco, codigo_estado) VALUES ('001', 'CAJA', '01')
INSERT INTO m_cajabanco (codigo_banco, caja_banco, codigo_estado) VALUES ('000', 'CAJAS POS', '01')
INSERT INTO m_cuentabanco (idempresa, codigo_banco, cuenta_banco, idsucursal, descripcion, codigo_moneda, flag_pos, flag_touch_panel, serie_documento, numero_actual, observacion_documentos, codigo_estado)
    VALUES (1, '001', 'CAJA 01', 1, 'CAJA 01', '01', 'S', 'N', '1', 0, 'GRACIAS POR SU COMPRA', '01')
GO

-- Quick sale: products and their prices (IGV included), customers, ticket series and warehouse
INSERT INTO PRODUCTOS (CODIGO_PRODUCTO, PRODUCTO, CODIGO_UNIMED, CODIGO_ESTADO) VALUES ('P001', 'POLO BASICO', 'NIU', '01')
INSERT INTO PRODUCTOS (CODIGO_PRODUCTO, PRODUCTO, CODIGO_UNIMED, CODIGO_ESTADO) VALUES ('P002', 'GORRA', 'NIU', '01')
INSERT INTO lista_precios_detalle_item (idlista, idprecio, codigo_producto, precio, porc_descuento) VALUES (1, 1, 'P001', 59.90, 0)
INSERT INTO lista_precios_detalle_item (idlista, idprecio, codigo_producto, precio, porc_descuento) VALUES (1, 1, 'P002', 20.00, 0)
INSERT INTO m_auxiliares (codigo_empresa, tipo_auxiliar, codigo_auxiliar, auxiliar, numero_identidad, flag_multiple, codigo_estado) VALUES ('1', '01', 1, 'CLIENTES VARIOS', '', 'S', '01')
INSERT INTO m_auxiliares (codigo_empresa, tipo_auxiliar, codigo_auxiliar, auxiliar, numero_identidad, flag_multiple, codigo_estado) VALUES ('1', '01', 2, 'ANA RUIZ', '40404040', 'N', '01')
INSERT INTO m_caja_banco_documento (codigo_empresa, codigo_banco, cuenta_banco, codigo_documento, serie, numero_actual, predeterminado, codigo_estado) VALUES ('1', '001', 'CAJA 01', '001', 'F001', 0, 'S', '01')
INSERT INTO m_caja_banco_documento (codigo_empresa, codigo_banco, cuenta_banco, codigo_documento, serie, numero_actual, predeterminado, codigo_estado) VALUES ('1', '001', 'CAJA 01', '002', 'B001', 0, 'S', '01')
INSERT INTO m_almacenes (codigo_empresa, codigo_almacen, almacen, num_ingreso, num_salida) VALUES ('1', '1', 'PRINCIPAL', 0, 0)
INSERT INTO PROMOCION_MOTOR_CABECERA (DESCRIPCION, FECHA_INICIO, FECHA_FIN, CODIGO_ESTADO) VALUES ('ACTUALIZACION DE DATOS TELVIZO', '20260101', '20301231', '01')
INSERT INTO PROMOCION_MOTOR_DNI (IDMOTOR, SECUENCIA, NUMERO_IDENTIDAD, DESCUENTO) VALUES (1, 1, '00000000', 20)
GO
