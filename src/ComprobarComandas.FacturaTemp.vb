' Manages the temporary sale tables that hold orders coming from mobile devices: headers in
' factura_temp, lines in factura_temp_det, plus related kitchen and task rows.
' ActualizarCabeceraFacturaTemp is the main path: it scans headers flagged LC or LCD, either
' refreshes an existing header or inserts a new one under a fresh sale number, and hands the lines
' to ActualizarDetalleFacturaTemp. It then updates the table name, totals and uso_mesas for the
' last order seen, and finally purges LCD entries through BorrarVentaTemporal. Smaller helpers
' read article zone, salon price and active total. SQL is built by concatenation, using Val for
' numbers and TextoConsulta for quoted text.
Imports UtilidadesNet

Partial Public Class ComprobarComandas

    ''' <summary>
    ''' Connection used by the instance queries; the Borrar* methods take their own connection
    ''' argument instead.
    ''' </summary>
    Private bd As ConexionNet

    ''' <summary>
    ''' Passed on to AnularCabecera_Factura_Temp when a temporary sale is purged.
    ''' </summary>
    Public disco_num As String

    ''' <summary>
    ''' Returns the article's zona, 4 when the column is null, and 0 when no article matches because
    ''' zon is never assigned.
    ''' </summary>
    Public Function obtenerZonaXcodigo(cod As String) As Integer
        ' Val keeps the query numeric: "7A" becomes 7 and non-numeric text becomes 0.
        Dim selectZon As String = "select zona from articulos where codigo=" & Val(cod)
        Dim zon As Integer
        Dim readerZon As DataTableReader = bd.ConsultaBD_DataTableReader(selectZon)
        If readerZon.Read Then
            zon = IIf(IsDBNull(readerZon("zona")), 4, readerZon("zona"))
        End If
        Return zon
    End Function

    ''' <summary>
    ''' Sums the totals of the sale's active lines (activo='SI'), counting a null total as 0.
    ''' </summary>
    Public Function calcularTotal(numero As String) As Double
        Dim total As Double = 0
        Dim selectTotal As String = "select linea,total from factura_temp where activo='SI' and numventa_c=" & Val(numero)
        Dim readerTotal As DataTableReader = bd.ConsultaBD_DataTableReader(selectTotal)
        Dim totallinea As Double
        While readerTotal.Read
            totallinea = IIf(IsDBNull(readerTotal("total")), 0, readerTotal("total"))
            total = total + totallinea
        End While
        readerTotal.Close()


        ' FormatNumber rounds to the configured decimals and yields text that is converted back to
        ' Double, e.g. 10.456 with 2 decimals gives 10.46.
        total = FormatNumber(total, obtenerNumdecimales)
        Return total
    End Function

    ''' <summary>
    ''' Looks up the price of an article for one salon (cod_empo) in descompo; -1 signals either no
    ''' row or a null price, so callers can tell "no salon price" apart from a price of 0.
    ''' </summary>
    Public Function ObtenerPrecioSalon(cod As String, salon As String) As Double

        Dim precio As Double = -1
        Dim sqlPrecio As String = "select precio as total from descompo where codigo=" & Val(cod) & " AND cod_empo=" & Val(salon)
        Dim readerart As DataTableReader = bd.ConsultaBD_DataTableReader(sqlPrecio)

        If readerart.Read Then
            precio = IIf(IsDBNull(readerart("total")), -1, readerart("total"))
        End If
        readerart.Close()

        Return precio
    End Function

    Public Sub ActualizarCabeceraFacturaTemp()

        ' Sale numbers to purge once every pending header has been processed.
        Dim lista_numVentasTemporales As New List(Of Long)
        Dim readerdet As DataTableReader
        Dim reader As DataTableReader
        ' Stays -1 when no header is processed, which skips the table update after the loop;
        ' otherwise holds the last row's numventa_c.
        Dim mesa_comanda_movil As Long = -1
        Dim cliente_comanda_movil As String = ""

        reader = bd.ConsultaBD_DataTableReader("select numventa_c, activo,num_mesa, motivo, cliente_comanda, observaciones, cliente, linea, eliminaproductos, comensales, zona_pedida from factura_temp where activo='LC' or activo='LCD'")

        While reader.Read
            Dim activo As String = IIf(IsDBNull(reader("activo")), "", reader("activo"))
            Dim motivoMovil As String = IIf(IsDBNull(reader("motivo")), "", reader("motivo"))

            ' A non-null MAX(linea) means lines already exist for this order, so the header is
            ' updated rather than inserted.
            readerdet = bd.ConsultaBD_DataTableReader("select MAX(linea) as linea from factura_temp_det where cod_empresa=" & Val(reader("numventa_c")))
            Dim max_linea_det_num As Long = 1

            If readerdet.Read AndAlso Not IsDBNull(readerdet("linea")) Then

                'obtener datos
                Dim valoresCabecera As String = "num_mesa='" & TextoConsulta(reader("num_mesa")) & "'"
                valoresCabecera = valoresCabecera & ", cliente='" & TextoConsulta(reader("cliente_comanda")) & "'"
                ' ToShortDateString follows the current culture's date format.
                valoresCabecera = valoresCabecera + ", fechafactura='" + DateTime.Now.ToShortDateString + "'"
                valoresCabecera = valoresCabecera + ", horafactura='" + Format(DateTime.Now, "HH:mm:ss") + "'"
                valoresCabecera = valoresCabecera + ",autorizacion='',fechaautorizacion=''"
                valoresCabecera = valoresCabecera + ", activo = 'SI'"
                valoresCabecera = valoresCabecera & ", observaciones='" & TextoConsulta(reader("observaciones")) & "'"

                'actualizar las cabeceras
                bd.Update_BD_Local("factura_temp", valoresCabecera, "", False, " numventa_c='" & TextoConsulta(reader("numventa_c")) & "'", False, "", "", "", -1)
                ' Marks the order's pending tasks as taken by another terminal.
                bd.GrabacionBD("UPDATE tareastemp SET terminal='OTROPC', estado = 1 WHERE numventat_c= " & Val(reader("numventa_c")))

                'sucesivas
                max_linea_det_num = readerdet("linea")
                mesa_comanda_movil = reader("numventa_c")
                cliente_comanda_movil = reader("cliente")
                ActualizarDetalleFacturaTemp(reader("numventa_c"), reader("linea"), reader("eliminaproductos"))
            Else
                'obtener datos
                ObtenerTerminal()
                ' In this branch max_linea_det_num is the new sale number, stored as numventatemp.
                max_linea_det_num = ObtenerNumVenta()

                'INSERTAR EL REGISTRO
                Dim valoresCabecera As String = "numventatemp='" & max_linea_det_num & "'"
                valoresCabecera = valoresCabecera + ", fechapedido='" + DateTime.Now.ToShortDateString + "'"
                valoresCabecera = valoresCabecera + ", origen='MOVIL',"
                valoresCabecera = valoresCabecera & " numventa_c='" & TextoConsulta(reader("numventa_c")) & "'"
                valoresCabecera = valoresCabecera & ", cliente_nombre='" & TextoConsulta(reader("cliente")) & "'"
                valoresCabecera = valoresCabecera & ", linea='" & TextoConsulta(reader("linea")) & "'"
                valoresCabecera = valoresCabecera & ", num_mesa='" & TextoConsulta(reader("num_mesa")) & "'"
                valoresCabecera = valoresCabecera + ", autorizacion=''"
                valoresCabecera = valoresCabecera + ", fechaautorizacion=''"
                valoresCabecera = valoresCabecera + ", horafactura='" + Format(DateTime.Now, "HH:mm:ss") + "'"
                valoresCabecera = valoresCabecera & ", comensales='" & TextoConsulta(reader("comensales")) & "'"
                valoresCabecera = valoresCabecera & ", eliminaproductos='" & TextoConsulta(reader("eliminaproductos")) & "'"
                valoresCabecera = valoresCabecera + ", terminal='" + TextoConsulta(Terminal) + "'"
                valoresCabecera = valoresCabecera + ", total='0'"
                valoresCabecera = valoresCabecera + ", impreso='NO'"
                valoresCabecera = valoresCabecera + ", activo = 'SI'"
                valoresCabecera = valoresCabecera & ", observaciones='" & TextoConsulta(reader("observaciones")) & "'"
                ' Doubles quotes directly, the same escaping TextoConsulta applies.
                valoresCabecera = valoresCabecera + ", motivo='" + motivoMovil.Replace("'", "''") + "'"
                ' A null requested zone is stored as 0.
                valoresCabecera = valoresCabecera & ", zona_pedida='" & TextoConsulta(IIf(IsDBNull(reader("zona_pedida")), 0, reader("zona_pedida"))) & "'"

                'insertar la cabecera
                bd.Insert_BD_Local("factura_temp", valoresCabecera, "", False, "")


                bd.GrabacionBD("UPDATE tareastemp SET terminal='OTROPC', estado = 1 WHERE numventat_c= " & Val(reader("numventa_c")))

                'insertar el detalle

                ActualizarDetalleFacturaTemp(reader("numventa_c"), reader("linea"), reader("eliminaproductos"))

                mesa_comanda_movil = reader("numventa_c")
                cliente_comanda_movil = reader("cliente")
            End If

            readerdet.Close()

            ' Only LCD rows are queued for deletion; LC rows stay as live sales.
            If activo = "LCD" Then lista_numVentasTemporales.Add(max_linea_det_num)
        End While

        reader.Close()


        ' Only the last processed order updates its table, so with several pending orders the
        ' earlier ones do not get a name or total update here.
        If mesa_comanda_movil > 0 Then
            Dim nombreMesa As String = ObtenerNumMesaXCodigo(mesa_comanda_movil)
            ' The stored name joins table name and client, e.g. "T5" and "CLIENTE" give
            ' "T5/CLIENTE".
            GuardarNombreMesa(mesa_comanda_movil, nombreMesa + "/" + cliente_comanda_movil)

            Dim comanda As Long = obtenernumventaCabecera(mesa_comanda_movil)
            ActualizarTotalesCabecera(comanda)

            bd.Update_BD_Local("uso_mesas", "ESTADO='OC', COMANDA = '" + CStr(comanda) + "'",
            "", False, "WHERE MESA=" & mesa_comanda_movil, False, "", "", "", -1)
        End If

        ' Purging runs after the reader is closed and the totals are written.
        For Each VentaTemp As Long In lista_numVentasTemporales
            BorrarVentaTemporal(bd, VentaTemp, disco_num)
        Next


    End Sub

    ''' <summary>
    ''' Purges a whole temporary sale: the -1 arguments remove every filter, lines and header are
    ''' annulled first, then deleted, then the kitchen records are removed.
    ''' </summary>
    Public Sub BorrarVentaTemporal(bd As ConexionNet, numVentaTemporal As Long, disco_num As String)
        AnularDetalle_Factura_Temp(bd, numVentaTemporal, -1, -1, -1)
        AnularCabecera_Factura_Temp(bd, disco_num, numVentaTemporal, -1)
        BorrarDetalle_Factura_Temp(bd, numVentaTemporal, -1, -1, -1, False)
        BorrarCabecera_Factura_Temp(bd, numVentaTemporal)
        BorrarEnviosAcocina(bd, numVentaTemporal)

    End Sub


    ''' <summary>
    ''' Clears the sent, removed and edited kitchen line records for the sale.
    ''' </summary>
    Public Sub BorrarEnviosAcocina(bd As ConexionNet, numVenta As Long)
        Dim delete_comanda As String = "DELETE FROM cocina_lineasVendidas where numventatemp2=" & numVenta
        bd.GrabacionBD(delete_comanda)

        delete_comanda = "DELETE FROM cocina_lineasEliminadas where numventatemp2=" & numVenta
        bd.GrabacionBD(delete_comanda)


        delete_comanda = "DELETE FROM cocina_lineasEditadas where numventatemp2=" & numVenta
        bd.GrabacionBD(delete_comanda)
    End Sub


    Public Sub BorrarCabecera_Factura_Temp(bd As ConexionNet, numVenta As Long)
        bd.GrabacionBD("DELETE FROM factura_temp WHERE numventa_c = " & numVenta)
    End Sub

    ''' <summary>
    ''' With codigo at -1, or with borratodo True, every line of the sale is deleted; otherwise only
    ''' the one line matching code, company and line number is removed.
    ''' </summary>
    Public Sub BorrarDetalle_Factura_Temp(bd As ConexionNet, numVenta As Long, _
                                          Optional codigo As Long = -1, Optional codEmp As Long = -1, _
                                          Optional linea As Integer = -1, Optional borratodo As Boolean = False)
        Dim sqlDelete As String = "DELETE FROM factura_temp_det WHERE cod_empresa = " & numVenta
        If codigo > -1 Then
            If borratodo = False Then
                ' E.g. sale 100, codigo 12, codEmp 3, linea 2 gives "... cod_empresa = 100 AND
                ' codigo = 12 AND cod_empo = 3 AND linea = 2".
                sqlDelete = sqlDelete + " AND codigo = " + CStr(codigo) + " AND cod_empo = " + CStr(codEmp) + " AND linea = " + CStr(linea)
                ' Removes the factura_temp_det_alm rows for that code in the sale, filtered only
                ' by sale and code, not by line.
                bd.GrabacionBD("DELETE FROM factura_temp_det_alm WHERE cod_empresa = " & numVenta & " AND codigo = " & codigo)
            End If

        End If
        bd.GrabacionBD(sqlDelete)

    End Sub

    ''' <summary>
    ''' Turns a value into text for a quoted SQL literal: Nothing or DBNull become "", and single
    ''' quotes are doubled, so D'ORO becomes D''ORO.
    ''' </summary>
    Private Shared Function TextoConsulta(valor As Object) As String
        If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
        Return CStr(valor).Replace("'", "''")
    End Function



End Class
