''' <summary>
''' SQL words, separators, and the tables and columns of schema.sql that ComprobarComandas builds
''' its SQL from.
''' </summary>
Public Module Constantes

    ''' <summary>
    ''' SELECT_ ends with a space, and FROM and WHERE have one on each side. The queries built below
    ''' are therefore plain concatenations and need no spacing of their own.
    ''' </summary>
    Public Const SELECT_ As String = "SELECT "
    Public Const FROM As String = " FROM "
    Public Const WHERE As String = " WHERE "
    Public Const SEPARADOR_VALOR As String = "="
    Public Const SEPARADOR_CAMPOS As String = ","

    Public Const DATOSEMPRESA As String = "DatosEmpresa"
    ''' <summary>
    ''' This is the column read for the company's decimal count. TotalesTests expects calcularTotal
    ''' to round 12.334 to 12.33 while DatosEmpresa is empty, and to 12.3 once it holds NumDecimales
    ''' 1.
    ''' </summary>
    Public Const NUM_DECIMALES As String = "NumDecimales"

    Public Const CANTIDAD As String = "CANTIDAD"
    Public Const NOMBRE_CANTIDAD_ENTREGADOCUENTA As String = "CantidadEnviada"
    ''' <summary>
    ''' This expands to "SELECT CANTIDAD, CantidadEnviada FROM LINEAS_PEDIDO_VENTA WHERE NUMVENTA =
    ''' ". It ends at the equals sign, so the caller must append the sale number.
    ''' </summary>
    Public Const SELECT_CANTIDAD_LINEAS_FACTURA As String = SELECT_ & CANTIDAD & ", " & NOMBRE_CANTIDAD_ENTREGADOCUENTA & FROM & "LINEAS_PEDIDO_VENTA" & WHERE & "NUMVENTA = "

    ' Headers of the temporary bills, and the annulled ones (the same columns plus FECHA_ELIMINADO).
    Public Const CABECERA_FACTURA_TEMP As String = "CabeceraFacturaTemp"
    Public Const CABECERA_FACTURA_TEMP_ANULADOS As String = "CabeceraFacturaTempAnulados"
    Public Const NUMFACTURA As String = "NumFactura"
    Public Const NUMMESA As String = "NumMesa"
    Public Const NOMBRE_MESA As String = "NombreMesa"
    ''' <summary>
    ''' VentaTemporalTests expects an annulled header to keep its own IdentificadorTemp (T7) and to
    ''' get the terminal passed to BorrarVentaTemporal (TAB1) as Identificador.
    ''' </summary>
    Public Const NOMBRE_IDENTIFICADOR As String = "Identificador"
    Public Const NOMBRE_IDENTIFICADOR_TEMP As String = "IdentificadorTemp"
    Public Const FECHA_ELIMINADO As String = "FechaEliminado"
    Public Const COD_EMPLEADO As String = "CodEmpleado"
    Public Const PROPINA As String = "Propina"
    Public Const PORCENTAJE_DESCUENTO As String = "PorcentajeDescuento"
    Public Const DINERO_ENTREGADO As String = "DineroEntregado"
    Public Const MENSAJE_COBRO As String = "MensajeCobro"
    Public Const CANCELADO As String = "Cancelado"
    Public Const FECHA_VENTA As String = "FechaVenta"
    Public Const TOTAL_FACTURA As String = "TotalFactura"
    Public Const DIVISION As String = "Division"
    Public Const NOMBRECLIENTE As String = "NombreCliente"
    Public Const CANTIDADENTREGADOCUENTA As String = "CantidadEntregadoCuenta"
    Public Const FECHATARJETA As String = "FechaTarjeta"
    Public Const CODAUTORIZACIONTARJETA As String = "CodAutorizacionTarjeta"
    Public Const IMPORTETARJETA As String = "ImporteTarjeta"
    Public Const FINANCIACION_TICKETREST As String = "FinanciacionTicketRest"
    Public Const FECHA As String = "Fecha"
    Public Const CERRADO As String = "Cerrado"
    Public Const FINANCIACION_RRPP As String = "FinanciacionRRPP"
    Public Const FECHA_FINANCIAR As String = "FechaFinanciar"
    Public Const NOMBRETARJETA As String = "NombreTarjeta"
    Public Const OBSERVACIONES As String = "Observaciones"

    Public Const ID_CABECERA_TEMP As String = "ID_CABECERA_TEMP"
    ''' <summary>
    ''' This expands to "SELECT * FROM CabeceraFacturaTemp WHERE NumFactura = ", and the bill number
    ''' is appended by the caller.
    ''' </summary>
    Public Const SELECT_DATOS_CABECERA_FACTURA_TEMP As String = SELECT_ & "*" & FROM & CABECERA_FACTURA_TEMP & WHERE & NUMFACTURA & " = "
    ''' <summary>
    ''' On an empty CabeceraFacturaTemp this aggregate still yields one row, with a NULL
    ''' ID_CABECERA_TEMP, so readers must check for DBNull rather than for a missing row.
    ''' </summary>
    Public Const SELECT_MAX_CABECERA_FACTURA_TEMP As String = SELECT_ & "MAX(" & NUMFACTURA & ") AS " & ID_CABECERA_TEMP & FROM & CABECERA_FACTURA_TEMP

End Module
