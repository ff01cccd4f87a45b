-- The POS database that ConexionAndroid reads and writes, in SQLite's dialect.
CREATE TABLE comandastickets (tipo TEXT, campoTexto TEXT, idImpresora INTEGER, Zona INTEGER, textoSalas TEXT);
CREATE TABLE Impresoras (idImpresora INTEGER, CaracteresLineaPapel INTEGER, nombreFuente TEXT);
CREATE TABLE TerminalesPuertos (idimpresora INTEGER, puerto INTEGER, terminal TEXT);
CREATE TABLE PuertoTerminales (idPuerto INTEGER, idterminal TEXT, secuenciaCorte TEXT, puerto TEXT);
CREATE TABLE ventasPreticket (numVenta INTEGER, impresa INTEGER DEFAULT 0);
CREATE TABLE detallesventas (numVenta INTEGER, base1 REAL, iva1 REAL, total1 REAL, base2 REAL, iva2 REAL, total2 REAL,
  base3 REAL, iva3 REAL, total3 REAL, propina REAL);
CREATE TABLE VentasPendientes (numVenta INTEGER, Base1 REAL, iva1 REAL, total1 REAL, Base2 REAL, iva2 REAL, total2 REAL,
  Base3 REAL, iva3 REAL, total3 REAL, propina REAL);
CREATE TABLE temporalTeclasEspeciales_PedidoMovil2 (codComandaCab INTEGER, codigoArticulo TEXT, referencia TEXT,
  descripcionArticulo TEXT, pvp REAL, impuesto REAL, unidades REAL, numventa INTEGER, codMesa INTEGER, codSalon INTEGER,
  codCamarero INTEGER, fecha TEXT, hora TEXT, observaciones TEXT, codFamilia INTEGER, codSubfamilia INTEGER, orden INTEGER,
  codTerminal TEXT, codComanda TEXT, fechaSincronizacion TEXT);
CREATE TABLE DetalleFactura (codArticulo TEXT, numventa INTEGER, codComanda TEXT, referencia TEXT, cantidad REAL,
  unidades REAL, impuestoImporte REAL, precioVentaNeto REAL);
CREATE TABLE ArticuloPersonalizado2 (codArticulo TEXT, descripcionArticulo TEXT, cantidad REAL, impuestoImporte REAL,
  precioVentaNeto REAL, numventa INTEGER, codMesa INTEGER, codigoArticulo TEXT, codSalon INTEGER, unidades REAL,
  impuesto REAL, codCamarero INTEGER, fecha TEXT, hora TEXT, observaciones TEXT, codFamilia INTEGER,
  codSubfamilia INTEGER, orden INTEGER, codTerminal TEXT, codzona INTEGER);
CREATE TABLE e_mesas (codigo INTEGER, zona INTEGER);
CREATE TABLE e_codigossalon (codigo_completo INTEGER, identitypedido INTEGER, importe REAL);
CREATE TABLE venta_tactil (id INTEGER, receta TEXT, imprimir INTEGER DEFAULT 0, codigo_mesa INTEGER, cantidad REAL,
  codEmp INTEGER, NVenta INTEGER, n_venta INTEGER, importe REAL, codigo INTEGER, codCliente TEXT, obs TEXT, nombre TEXT);
CREATE TABLE empresas_principales (codigo INTEGER, emp_descrip TEXT, identidad INTEGER);
CREATE TABLE cabecera_factura_Temp (n_venta INTEGER, n_pedido INTEGER, n_cliente TEXT, emp_desc TEXT,
  fecha_factura TEXT, hora_factura TEXT, imprimir INTEGER DEFAULT 0, serie TEXT, obs TEXT, sw_traspaso INTEGER DEFAULT 0,
  nombre_mesa TEXT, cod_emp INTEGER, sw_procesado INTEGER DEFAULT 0, anulada INTEGER DEFAULT 0, mesa INTEGER,
  servido INTEGER DEFAULT 0, terminal TEXT, total REAL DEFAULT 0, pagado REAL DEFAULT 0, receta TEXT, cantidad REAL);
CREATE TABLE info_mesas (identidad INTEGER, numped INTEGER);
CREATE TABLE mesas (codMesa INTEGER, NUM_MESA TEXT, COD_MESA INTEGER, NOMBRE TEXT);
CREATE TABLE e_cola_impre (codventa_cabecera INTEGER);
CREATE TABLE cola_comanda (codventa_cabecera INTEGER, UNI_SERVIDAS REAL DEFAULT 0, servido INTEGER DEFAULT 0,
  sw_procesado INTEGER DEFAULT 0, dependienta TEXT);
CREATE TABLE envio_impre (num_pedido INTEGER);
CREATE TABLE idpedidos (num_pedido INTEGER, articulo INTEGER);
CREATE TABLE comanda_plato_temp (id_comanda INTEGER, codigo_plato INTEGER, empresa_plato INTEGER, linea INTEGER,
  modificadores_plato TEXT, modificadores_plato2 TEXT, caja_abierta INTEGER, usuario_plato TEXT, precio_plato REAL,
  preunitlibre_plato INTEGER DEFAULT 0, invitacion_plato INTEGER DEFAULT 0, cantidad_plato REAL, tipoiva_plato INTEGER,
  canser_plato REAL DEFAULT 0, mesa_plato INTEGER, terminal_plato TEXT);
CREATE TABLE anulacion_comandas (id_comanda INTEGER, codigo_plato INTEGER, empresa_plato INTEGER, linea INTEGER,
  modificadores_plato TEXT, modificadores_plato2 TEXT, caja_abierta INTEGER, precio_plato REAL,
  preunitlibre_plato INTEGER, invitacion_plato INTEGER, usuario_plato TEXT, cantidad_plato REAL, tipoiva_plato INTEGER,
  canser_plato REAL, mesa_plato INTEGER, tipolinea_plato INTEGER, fechaanulacion_plato TEXT, horaanulacion_plato TEXT,
  terminal_plato TEXT, estado_plato INTEGER);
CREATE TABLE camareros (codigo TEXT, HoraInicio TEXT, HoraFin TEXT);
CREATE TABLE TICKETS_TEMP_CABECERA (CAB_CODEMPRESA INTEGER, CAB_CODMESA INTEGER, CAB_IMPORTE REAL DEFAULT 0,
  CAB_IMPORTE_COBRADO REAL DEFAULT 0, CAB_CODTIENDA INTEGER, CAB_CODCOMANDA INTEGER, CAB_HORA_COBRADO TEXT, CAB_PAX INTEGER,
  CAB_DESCUENTO REAL, CAB_CODCAJA INTEGER, CAB_NUMTICKET INTEGER, CAB_CODEMPLEADO INTEGER, CAB_TIPO INTEGER,
  TIPO_DESCUENTO INTEGER, IMPORTE_DESCUENTO REAL, CAB_FACTURADO INTEGER DEFAULT 0, TIPO_IVA INTEGER,
  CAB_IMPRESO INTEGER DEFAULT 0, IMPORTE_IVA REAL, CAB_CAMBIO REAL);
CREATE TABLE TICKETS_TEMP_ANULADOS (CAB_CODEMPRESA INTEGER, FECHA_ANULACION TEXT, CAB_CODTIENDA INTEGER,
  CAB_CODCOMANDA INTEGER, CAB_CODMESA INTEGER, CAB_IMPORTE_COBRADO REAL, CAB_HORA_COBRADO TEXT, CAB_PAX INTEGER,
  CAB_DESCUENTO REAL, HORA_ANULACION TEXT, CAB_CODCAJA INTEGER, CAB_CAMPO12 TEXT, CAB_NUMTICKET INTEGER,
  CAB_CODEMPLEADO INTEGER, CAB_TIPO INTEGER, TIPO_DESCUENTO INTEGER, IMPORTE_DESCUENTO REAL, CAB_FACTURADO INTEGER,
  FECHA_VENTA TEXT, TIPO_IVA INTEGER, CAB_IMPRESO INTEGER, IMPORTE_IVA REAL, CAB_CAMPO23 TEXT, CAB_CAMPO24 TEXT,
  CAB_CAMBIO TEXT);
CREATE TABLE CIERRES_CAJA (ID INTEGER, CONTINUAR_TICKET INTEGER);
CREATE TABLE FULLTACTIL (N_DECIMALES INTEGER);
CREATE TABLE PuntoVentaZona (Terminal TEXT, Zona INTEGER, ImprimirEn TEXT, Fuente TEXT, NumCaracteres INTEGER,
  SecuenciaCorte TEXT, Puerto TEXT);
CREATE TABLE PuntoVentaTerminal (CopiasPreticket INTEGER, Terminal TEXT, IdTerminal TEXT,
  MostrarVisorCocina INTEGER DEFAULT 0, UtilizaImpresora INTEGER DEFAULT 0);
CREATE TABLE Documento (NumVentaPD INTEGER, TipoDocumento TEXT, Enviado TEXT);
CREATE TABLE VentasPDCabecera (NumVentaPD INTEGER, DescuentoImporteTotal REAL, IVAImporte REAL,
  ServicioImporteTotal REAL, RecargoImporteTotal REAL);
CREATE TABLE VentasPDTotales (NumVentaPD INTEGER, ImporteDescuentosTotal REAL, ImporteIVAIncluido REAL,
  ImporteServicios REAL, ImporteRecargos REAL);
CREATE TABLE ventas_detalle (numventa INTEGER, codterminal TEXT, enviococina TEXT, codzona INTEGER, cantidad REAL,
  ranurapago TEXT, impreso INTEGER DEFAULT 0);
CREATE TABLE venta_envios (numventa INTEGER, idenvio INTEGER);
CREATE TABLE check_Impresoras (accion TEXT, copias INTEGER);
CREATE TABLE venta (IDVENTA INTEGER, IDPROCESADO INTEGER, RECIBIENDO INTEGER, MIDIENDO INTEGER, MESA INTEGER,
  IDSALON INTEGER, IDCAMARERO INTEGER, DESCRIPCION1 TEXT, IDSITUACION INTEGER DEFAULT 0, IMPRESA INTEGER DEFAULT 0,
  MOVIL INTEGER DEFAULT 0);
CREATE TABLE venta_tmp_cocina (ID INTEGER, IDVENTA INTEGER, IDLINEA INTEGER, UNIDADES INTEGER DEFAULT 0,
  ENTREGADO INTEGER DEFAULT 0, CODIGO INTEGER, CODIGOZONA INTEGER, CODZONA INTEGER, idEnvio INTEGER);
CREATE TABLE venta_tmp_Det (idVenta INTEGER, idEnvio INTEGER);
CREATE TABLE VENTA_TMP_ALERTAS (IDVENTA INTEGER, IDLINEA INTEGER, IDPRODUCTO INTEGER, ENVIOCOCINA INTEGER DEFAULT 0);
CREATE TABLE TEMPORAL_JSON (LINEA TEXT);
CREATE TABLE salones (CODSALON INTEGER, NOM_SALON TEXT);
CREATE TABLE variables_entorno (CAMPO TEXT, NUMERIC_VAL REAL);
CREATE TABLE detallecomandatemp (id INTEGER, codmesa INTEGER, codigo INTEGER, precio REAL, porcentaje REAL,
  cantidad REAL, codcomandaactualdetallecomandatemp INTEGER, idlineacomanda INTEGER, iva REAL, descripcion TEXT,
  servido INTEGER DEFAULT 0, codigocliente INTEGER, camarero INTEGER, comensales INTEGER, observaciones TEXT,
  hora TEXT, fecha TEXT);
CREATE TABLE detallefacturatemp (idlineadetallefacturatemp INTEGER, idallineadtallefactemp INTEGER,
  idalineascomandadetallefacturatemp INTEGER, idmesadetallefacturatemp INTEGER, numventadetallefacturatemp INTEGER,
  codigo INTEGER, PrecioUnitarioDetalleFacturaTemp REAL, UnidadesDetalleFacturaTemp REAL,
  ImporteSinIVADetalleFacturaTemp REAL, ImporteIvaDetalleFacturaTemp REAL, ivadetallefacturatemp REAL,
  porcentajeivadetallefacturatemp REAL, Total REAL, Descripcion TEXT, Servido INTEGER DEFAULT 0,
  codigoclientedetallefacturatemp INTEGER, camarerodetallefacturatemp INTEGER, comensalesdetallefacturatemp INTEGER,
  observacionesdetallefacturatemp TEXT, horadetallefacturatemp TEXT, fechadetallefacturatemp TEXT,
  zonadetallefacturatemp INTEGER);
CREATE TABLE LINEAS_MOVIMIENTOS (Numero_Factura INTEGER, Venta INTEGER, CodEmp INTEGER, Linea INTEGER, Usuario TEXT,
  Fecha TEXT, Hora TEXT, Cen_pro INTEGER, PreUnitLibre INTEGER DEFAULT 0, Invitacion INTEGER DEFAULT 0, Precio REAL,
  Cantidad REAL, TipoIva INTEGER, CanSer REAL DEFAULT 0, Mesa INTEGER, Terminal TEXT);
CREATE TABLE Lineas_Movimientos_Cerrados (Numero_Factura INTEGER);
CREATE TABLE Lineas_Movimientos_Auxiliar (Numero_Factura INTEGER);
CREATE TABLE MOVIMIENTOS (Numero_Factura INTEGER);
CREATE TABLE TECLAS_INTRO_MOVIMIENTOS (Numero_Factura INTEGER, Tecla INTEGER);
CREATE TABLE TECLAS_LIMITACION (Tecla INTEGER, offonAct INTEGER DEFAULT 0, HoraInicio TEXT, HoraFinInicio TEXT);
CREATE TABLE tbErrores (Sentencia TEXT);
