-- The tables and columns that ComprobarComandas reads and writes (SQLite).
CREATE TABLE PEDIDOS (CODIGO INTEGER, FECHA TEXT, NUMPEDIDO INTEGER, CAMARERO TEXT, MESA TEXT, CODIGOSALON INTEGER, DESCUADRE INTEGER);
CREATE TABLE TPV_DATOSGLOBALES (CODSALON INTEGER);
CREATE TABLE SALONES (CODIGO INTEGER, NOMBRE TEXT);
CREATE TABLE PEDIDOS_VENTAS (NUMVENTA INTEGER, MESA TEXT, TOTBIS REAL, TOTDUAL1 REAL, TOTDUAL2 REAL, TOTDUAL3 REAL);
CREATE TABLE LINEAS_PEDIDO_VENTA (ID INTEGER PRIMARY KEY, NUMVENTA INTEGER, CANTIDAD REAL, CantidadEnviada REAL DEFAULT 0, PRECIO REAL,
  DUAL1 REAL, DUAL2 REAL, DUAL3 REAL, DUAL4 REAL, NOMDEPENDIENTE TEXT, CODTECLADO INTEGER, NOMZONA TEXT, EMPLEADO TEXT, ESTADO INTEGER);
CREATE TABLE ENVIO_COCINA (IDENVIO INTEGER, NUMVENTA INTEGER, MESA TEXT, HORA TEXT, NOMMESA TEXT, FECHA TEXT, EMPLEADO TEXT, NOMZONA TEXT,
  ESTADO INTEGER, ORDEN INTEGER, VISTO INTEGER);
CREATE TABLE SEGUIMIENTO_ENVIOS_COCINA (ID INTEGER PRIMARY KEY, ID_ENVIO INTEGER, NOMZONA_LINEA TEXT, NOMZONA TEXT, CANTIDAD_ENVIADA REAL,
  NUMVENTA INTEGER, ID_LINEA INTEGER, CODZONA INTEGER, ENVIADO INTEGER);
CREATE TABLE tabla1 (numpedido INTEGER, maximo INTEGER);
CREATE TABLE DatosEmpresa (NumDecimales INTEGER);

CREATE TABLE factura_temp (numventa_c INTEGER, numventatemp INTEGER, activo TEXT, num_mesa TEXT, motivo TEXT, cliente_comanda TEXT, cliente TEXT,
  cliente_nombre TEXT, observaciones TEXT, linea INTEGER, eliminaproductos INTEGER, comensales INTEGER, zona_pedida INTEGER, fechapedido TEXT,
  fechafactura TEXT, horafactura TEXT, autorizacion TEXT, fechaautorizacion TEXT, origen TEXT, terminal TEXT, total REAL, impreso TEXT);
CREATE TABLE factura_temp_det (cod_empresa INTEGER, codigo INTEGER, cod_empo INTEGER, linea INTEGER);
CREATE TABLE factura_temp_det_alm (cod_empresa INTEGER, codigo INTEGER);
CREATE TABLE tareastemp (numventat_c INTEGER, terminal TEXT, estado INTEGER);
CREATE TABLE uso_mesas (MESA INTEGER, ESTADO TEXT, COMANDA INTEGER);
CREATE TABLE detallefacturatemp (Codvtacab INTEGER, codart TEXT, Tipo INTEGER, preciouni REAL, importeimpuesto REAL, precioconimpuesto REAL,
  total REAL, tasaImpuesto REAL, CodVta INTEGER, termina TEXT, CodFpago INTEGER, detalle TEXT, codtar INTEGER, nomtar TEXT, nombreImpuesto TEXT,
  grams REAL, Usuario TEXT, controlEditar INTEGER, nuevoEditado INTEGER, zona INTEGER);
CREATE TABLE articulo (codart TEXT, numvta INTEGER);
CREATE TABLE articulos (codigo INTEGER, zona INTEGER);
CREATE TABLE descompo (codigo INTEGER, cod_empo INTEGER, precio REAL);
CREATE TABLE cocina_lineasVendidas (numventatemp2 INTEGER);
CREATE TABLE cocina_lineasEliminadas (numventatemp2 INTEGER);
CREATE TABLE cocina_lineasEditadas (numventatemp2 INTEGER);

CREATE TABLE facturasdetemp (numfactura INTEGER, linea INTEGER, cod INTEGER, Codemp INTEGER, cantidad REAL, precio REAL, descripcion TEXT,
  comentarios TEXT, servido INTEGER DEFAULT 0, impreso INTEGER DEFAULT 0, relacionComanda TEXT, numComanda TEXT, fechahora TEXT, camarero TEXT,
  mesa TEXT, Identificador TEXT);
CREATE TABLE ScriptDatosPorSincronizar (ID INTEGER PRIMARY KEY, Script TEXT);
CREATE TABLE configapptablet (Identificador TEXT, HoraFinJornada TEXT, horaapertura TEXT);

-- Headers of the temporary bills; the annulled ones keep the same columns and FechaEliminado.
CREATE TABLE CabeceraFacturaTemp (NumFactura INTEGER, NumMesa INTEGER, NombreMesa TEXT, IdentificadorTemp TEXT, Identificador TEXT,
  CodEmpleado INTEGER, Propina REAL, PorcentajeDescuento REAL, DineroEntregado REAL, MensajeCobro TEXT, Cancelado INTEGER, FechaVenta TEXT,
  TotalFactura REAL, Division INTEGER, NombreCliente TEXT, CantidadEntregadoCuenta REAL, FechaTarjeta TEXT, CodAutorizacionTarjeta TEXT,
  ImporteTarjeta REAL, FinanciacionTicketRest INTEGER DEFAULT 0, Fecha TEXT, Cerrado INTEGER, FinanciacionRRPP INTEGER DEFAULT 0,
  FechaFinanciar TEXT, NombreTarjeta TEXT, Observaciones TEXT);
CREATE TABLE CabeceraFacturaTempAnulados AS SELECT *, '' AS FechaEliminado FROM CabeceraFacturaTemp WHERE 0;
