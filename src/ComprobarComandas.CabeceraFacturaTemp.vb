Imports UtilidadesNet
Imports System.Data


Partial Public Class ComprobarComandas

    ''' <summary>
    ''' Reads the header of numFacturaAnular and, when it exists, writes one row to
    ''' CABECERA_FACTURA_TEMP_ANULADOS. Each field is joined to its value by SEPARADOR_VALOR and
    ''' chained to the next with SEPARADOR_CAMPOS. With no header, nothing is written.
    ''' BorrarVentaTemporal calls this after AnularDetalle_Factura_Temp and before the deletes, so
    ''' the header still exists here.
    ''' </summary>
    Public Sub AnularCabecera_Factura_Temp(bd As ConexionNet, identificador As String, numFacturaAnular As Long, Optional codEmpleadoElimina As Long = -1)

        Dim consulta As String
        Dim dia As Date
        Dim dr As DataTableReader

        ' The sale day uses the end-of-day hours stored for this identificador. With the defaults
        ' 4 and 3, a call at 02:30 puts yesterday's date in FECHA.
        dia = AsignarDiaVenta(bd, identificador)

        dr = bd.ConsultaBD_DataTableReader(SELECT_DATOS_CABECERA_FACTURA_TEMP & numFacturaAnular)

        If dr.Read Then
            consulta = NOMBRE_IDENTIFICADOR_TEMP & SEPARADOR_VALOR & dr(NOMBRE_IDENTIFICADOR_TEMP) & SEPARADOR_CAMPOS
            consulta &= FECHA_ELIMINADO & SEPARADOR_VALOR & Date.Now.ToShortDateString & SEPARADOR_CAMPOS
            consulta &= COD_EMPLEADO & SEPARADOR_VALOR & dr(COD_EMPLEADO) & SEPARADOR_CAMPOS
            ' A null tip, discount, cash given, charge message or cancelled flag is written as 0
            ' rather than left empty.
            consulta &= PROPINA & SEPARADOR_VALOR & IIf(IsDBNull(dr(PROPINA)), 0, dr(PROPINA)) & SEPARADOR_CAMPOS

            consulta &= PORCENTAJE_DESCUENTO & SEPARADOR_VALOR & IIf(IsDBNull(dr(PORCENTAJE_DESCUENTO)), 0, dr(PORCENTAJE_DESCUENTO)) & SEPARADOR_CAMPOS
            consulta &= NUMFACTURA & SEPARADOR_VALOR & dr(NUMFACTURA) & SEPARADOR_CAMPOS
            consulta &= DINERO_ENTREGADO & SEPARADOR_VALOR & IIf(IsDBNull(dr(DINERO_ENTREGADO)), 0, dr(DINERO_ENTREGADO)) & SEPARADOR_CAMPOS
            consulta &= MENSAJE_COBRO & SEPARADOR_VALOR & IIf(IsDBNull(dr(MENSAJE_COBRO)), 0, dr(MENSAJE_COBRO)) & SEPARADOR_CAMPOS

            consulta &= CANCELADO & SEPARADOR_VALOR & IIf(IsDBNull(dr(CANCELADO)), 0, dr(CANCELADO)) & SEPARADOR_CAMPOS
            ' FECHA_VENTA receives only the current time of day, while FECHA_ELIMINADO above gets
            ' today's date.
            consulta &= FECHA_VENTA & SEPARADOR_VALOR & Date.Now.ToShortTimeString & SEPARADOR_CAMPOS
            consulta &= TOTAL_FACTURA & SEPARADOR_VALOR & dr(TOTAL_FACTURA) & SEPARADOR_CAMPOS
            consulta &= DIVISION & SEPARADOR_VALOR & dr(DIVISION) & SEPARADOR_CAMPOS

            consulta &= NOMBRECLIENTE & SEPARADOR_VALOR & dr(NOMBRECLIENTE) & SEPARADOR_CAMPOS
            consulta &= CANTIDADENTREGADOCUENTA & SEPARADOR_VALOR & dr(CANTIDADENTREGADOCUENTA) & SEPARADOR_CAMPOS
            consulta &= FECHATARJETA & SEPARADOR_VALOR & dr(FECHATARJETA) & SEPARADOR_CAMPOS
            consulta &= CODAUTORIZACIONTARJETA & SEPARADOR_VALOR & dr(CODAUTORIZACIONTARJETA) & SEPARADOR_CAMPOS
            consulta &= IMPORTETARJETA & SEPARADOR_VALOR & dr(IMPORTETARJETA) & SEPARADOR_CAMPOS
            ' Each of the two financing flags keeps -1 and turns any other value into 0.
            consulta &= FINANCIACION_TICKETREST & SEPARADOR_VALOR & IIf(dr(FINANCIACION_TICKETREST) = -1, -1, 0) & SEPARADOR_CAMPOS
            consulta &= FECHA & SEPARADOR_VALOR & dia.ToShortDateString & SEPARADOR_CAMPOS
            consulta &= CERRADO & SEPARADOR_VALOR & dr(CERRADO) & SEPARADOR_CAMPOS
            consulta &= FINANCIACION_RRPP & SEPARADOR_VALOR & IIf(dr(FINANCIACION_RRPP) = -1, -1, 0) & SEPARADOR_CAMPOS
            consulta &= FECHA_FINANCIAR & SEPARADOR_VALOR & dr(FECHA_FINANCIAR) & SEPARADOR_CAMPOS
            consulta &= NOMBRETARJETA & SEPARADOR_VALOR & dr(NOMBRETARJETA) & SEPARADOR_CAMPOS
            ' NOMBRE_IDENTIFICADOR is filled from the identificador argument, not from a stored
            ' column.
            consulta &= NOMBRE_IDENTIFICADOR & SEPARADOR_VALOR & identificador & SEPARADOR_CAMPOS
            consulta &= OBSERVACIONES & SEPARADOR_VALOR & IIf(IsDBNull(dr(OBSERVACIONES)), "", dr(OBSERVACIONES)) & SEPARADOR_CAMPOS

            bd.Insert_BD_Local(CABECERA_FACTURA_TEMP_ANULADOS, consulta, "", False, "")

        End If
        dr.Close()

    End Sub


    Public Sub GuardarNombreMesa(codMesa As String, nombre As String)
        ' Quotes in nombre are doubled. codMesa must be numeric text, since CLng throws on
        ' anything else.
        bd.Update_BD_Local(CABECERA_FACTURA_TEMP, NOMBRE_MESA & SEPARADOR_VALOR & Replace(nombre, "'", "''") & SEPARADOR_CAMPOS, "", False,
                           NUMMESA & SEPARADOR_VALOR & CLng(codMesa), False, "", "", "", -1)
    End Sub

    Public Function obtenernumventaCabecera(mesa As Long) As Long
        Dim numventa As Long = -1
        Dim dr As DataTableReader
        Dim consulta As String

        ' Only the first matching header is read, and -1 is returned when the table has no header.
        consulta = SELECT_ & NUMFACTURA & FROM & CABECERA_FACTURA_TEMP & WHERE & NUMMESA & SEPARADOR_VALOR & mesa
        dr = bd.ConsultaBD_DataTableReader(consulta)
        If dr.Read Then
            numventa = dr(NUMFACTURA)
        End If
        dr.Close()
        Return numventa
    End Function

    ''' <summary>
    ''' When the table is empty, the maximum is null and 1 is returned with no update. Otherwise the
    ''' current maximum is returned and maximum + 1 is written to NUMFACTURA. Because + binds
    ''' tighter than &amp;, a maximum of 7 returns 7 and writes 8, not 71.
    ''' </summary>
    Public Function ObtenerNumVenta() As Long
        Dim IDCABECERA As Long = 1
        Dim consulta As String
        Dim drCabeceras As DataTableReader
        consulta = SELECT_MAX_CABECERA_FACTURA_TEMP
        drCabeceras = bd.ConsultaBD_DataTableReader(consulta)
        If drCabeceras.Read Then
            If IsDBNull(drCabeceras(ID_CABECERA_TEMP)) Then
                IDCABECERA = 1
            Else
                IDCABECERA = CLng(drCabeceras(ID_CABECERA_TEMP))
                bd.Update_BD_Local(CABECERA_FACTURA_TEMP, NUMFACTURA & SEPARADOR_VALOR & IDCABECERA + 1 & SEPARADOR_CAMPOS, "", False, "", False, "", "", "", -1)
            End If
        End If
        drCabeceras.Close()
        Return IDCABECERA

    End Function

    Public Function HayPendientes(numVenta As String) As Boolean

        Dim hay As Boolean = False
        Dim consulta As String

        ' numVenta must be numeric text for CLng.
        consulta = SELECT_CANTIDAD_LINEAS_FACTURA & CLng(numVenta)
        Dim drLineas As DataTableReader
        drLineas = bd.ConsultaBD_DataTableReader(consulta)


        While (drLineas.Read)
            ' A line is pending when its quantity minus the amount delivered on account is not
            ' zero. Values 3 and 3 give 0 and the loop goes on; 3 and 1 give 2 and it stops with
            ' True. With no lines, the result is False.
            hay = drLineas(CANTIDAD) - drLineas(NOMBRE_CANTIDAD_ENTREGADOCUENTA) <> 0
            If hay Then
                Exit While
            End If

        End While
        drLineas.Close()

        Return hay

    End Function



    ''' <summary>
    ''' Falls back to 2 decimals when DATOSEMPRESA has no row, but a null value gives 0.
    ''' calcularTotal rounds its sum with this result.
    ''' </summary>
    Public Function obtenerNumdecimales() As Integer
        Dim numDec As Integer = 2
        Dim consulta As String

        consulta = SELECT_ & NUM_DECIMALES & FROM & DATOSEMPRESA
        Dim dr As DataTableReader
        dr = bd.ConsultaBD_DataTableReader(consulta)
        If dr.Read Then
            numDec = IIf(IsDBNull(dr(NUM_DECIMALES)), 0, dr(NUM_DECIMALES))
        End If
        dr.Close()

        Return numDec
    End Function


End Class
