' Records what part of a restaurant sale still has to reach the kitchen, and keeps the sale
' header's totals in step with its lines. ImprimirPedido walks the sale's lines. Lines whose
' NOMDEPENDIENTE contains "barra" go to EnvioVisorCocina, which writes the pending quantities into
' ENVIO_COCINA and SEGUIMIENTO_ENVIOS_COCINA for a kitchen display to read; other named lines go
' to a printed ticket. ActualizarTotalesCabecera rolls line amounts up into PEDIDOS_VENTAS. All
' methods except ObtenerTerminal run through bd, which the constructor sets.
Imports UtilidadesNet
Imports DisenoTicket
Partial Public Class ComprobarComandas

    ''' <summary>
    ''' Machine name, filled by ObtenerTerminal; ImprimirPedido uses it to build the "Comandas_"
    ''' printer key.
    ''' </summary>
    Public Terminal As String
    ''' <summary>
    ''' Handed to obtenerImpresora and then to every kitchen ticket printed in ImprimirPedido.
    ''' </summary>
    Public numCaracteres_ImpTicket As String

    ''' <summary>
    ''' Passed to each Imprimir that ImprimirPedido creates.
    ''' </summary>
    Public idterminal As String
    Public preciosSalones As Boolean

    ''' <summary>
    ''' The caller's connection to the restaurant's database, which every method reads.
    ''' </summary>
    Public Sub New(conexion As ConexionNet)
        bd = conexion
    End Sub

    Public Sub ObtenerTerminal()
        Terminal = Environment.MachineName
    End Sub

    ''' <summary>
    ''' Recomputes the header totals of sale NumVentaPD from its lines and writes them to its
    ''' PEDIDOS_VENTAS row.
    ''' </summary>
    Public Sub ActualizarTotalesCabecera(NumVentaPD As Long)
        Dim nomtablaLinVenta As String = "LINEAS_PEDIDO_VENTA"
        Dim campoNumVenta As String = "NUMVENTA"

        Dim cad_totales As String = "SELECT SUM(CANTIDAD*PRECIO) AS TOTBIS, SUM(" & nomtablaLinVenta & ".DUAL1) AS TOTDUAL1, SUM(" & nomtablaLinVenta & ".DUAL2) AS TOTDUAL2, SUM(" & nomtablaLinVenta & ".DUAL3) AS TOTDUAL3, SUM(" & nomtablaLinVenta & ".DUAL4) AS TOTDUAL4 FROM " & nomtablaLinVenta & " WHERE " & campoNumVenta & " = " & NumVentaPD


        Dim dtr_Totales As DataTableReader = bd.ConsultaBD_DataTableReader(cad_totales)

        ' An aggregate without GROUP BY returns one row even when the sale has no lines, with NULL
        ' sums that the IsDBNull checks turn into 0; the Else branch runs only when no row comes
        ' back at all.
        If dtr_Totales.Read = True Then

            Dim strvalores As String

            strvalores = "TOTBIS =" & IIf(IsDBNull(dtr_Totales.Item("TOTBIS")), 0, dtr_Totales.Item("TOTBIS")) & ","

            strvalores = strvalores & "TOTDUAL1 =" & IIf(IsDBNull(dtr_Totales.Item("TOTDUAL1")), 0, dtr_Totales.Item("TOTDUAL1")) & ","
            strvalores = strvalores & "TOTDUAL2 =" & IIf(IsDBNull(dtr_Totales.Item("TOTDUAL2")), 0, dtr_Totales.Item("TOTDUAL2")) & ","
            strvalores = strvalores & "TOTDUAL3 =" & IIf(IsDBNull(dtr_Totales.Item("TOTDUAL3")), 0, dtr_Totales.Item("TOTDUAL3")) & ","

            bd.Update_BD_Local("PEDIDOS_VENTAS", strvalores, "", False, "WHERE NUMVENTA = " & NumVentaPD, False, "", "", "", -1)

        Else


            Dim strvalores As String

            strvalores = "TOTBIS =" & 0 & ","
            strvalores = strvalores & "TOTDUAL1 =" & 0 & ","
            strvalores = strvalores & "TOTDUAL2 =" & 0 & ","
            strvalores = strvalores & "TOTDUAL3 =" & 0 & ","

            bd.Update_BD_Local("PEDIDOS_VENTAS", strvalores, "", False, "WHERE NUMVENTA = " & NumVentaPD, False, "", "", "", -1)

        End If

        dtr_Totales.Close()

    End Sub

    ''' <summary>
    ''' ImprimirPedido sends each line of the sale to its destination, one line at a time.
    ''' </summary>
    Public Sub ImprimirPedido(numVenta As String, numDecimales As String, codMesa As String, nomMesa As String, nomSalon As String, nomEmpleado As String)
        ObtenerTerminal()
        ' Terminal must be set first, because the printer key is "Comandas_" plus the machine
        ' name.
        obtenerImpresora("Comandas_" & Terminal, numCaracteres_ImpTicket)
        'Comprobamos si hay que imprimir comandas
        Dim cadenaLinea = "SELECT * FROM LINEAS_PEDIDO_VENTA WHERE NUMVENTA=" & CLng(numVenta).ToString(Globalization.CultureInfo.InvariantCulture)
        Dim dtr_lineas = bd.ConsultaBD_DataTableReader(cadenaLinea)

        ' Each "barra" line triggers its own EnvioVisorCocina call. The first call for a zone
        ' sends every pending line of that zone and marks it sent, so later calls for the same
        ' zone in this loop find nothing pending.
        While dtr_lineas.Read
            ' A line with an empty NOMDEPENDIENTE passes this check but matches neither branch
            ' below, so it is skipped.
            If Not IsDBNull(dtr_lineas.Item("NOMDEPENDIENTE")) And Not IsDBNull(dtr_lineas.Item("CODTECLADO")) Then
                Dim nomdependiente As String = dtr_lineas.Item("NOMDEPENDIENTE")
                ' LCase makes the "barra" test case-insensitive. Every qualifying non-"barra" line
                ' gets its own Imprimir and its own ticket.
                If nomdependiente.Length > 0 AndAlso Not LCase(nomdependiente).Contains("barra") Then
                    'Imprimir por pedido
                    Dim it As New Imprimir(bd, idterminal, numDecimales)
                    it.imprimirEnvioCocina(numCaracteres_ImpTicket, numVenta, numDecimales, dtr_lineas.Item("NOMDEPENDIENTE"), dtr_lineas.Item("CODTECLADO"), dtr_lineas.Item("NOMZONA"), codMesa, nomMesa, nomSalon, nomEmpleado)
                ElseIf nomdependiente.Length > 0 AndAlso LCase(nomdependiente).Contains("barra") Then
                    'Enviar a la BBDD para que lo lea el visualizador de Cocina
                    EnvioVisorCocina(numVenta, dtr_lineas.Item("CODTECLADO"), dtr_lineas.Item("NOMZONA"))
                End If
            End If
        End While
        dtr_lineas.Close()
    End Sub

    ''' <summary>
    ''' For one sale and one zone code, turns the pending quantity of each "barra" line into a
    ''' single kitchen send (IDENVIO from obtenerIdEnvioCocina). It then marks those lines as sent.
    ''' </summary>
    Public Sub EnvioVisorCocina(numventa As Long, codzona As Long, nomzona As String)
        Dim nomtablaLinVenta As String = "LINEAS_PEDIDO_VENTA"
        Dim campoNumVentaLin As String = "LINEAS_PEDIDO_VENTA.NUMVENTA"
        Dim nomtablaCabVenta As String = "PEDIDOS_VENTAS"

        Dim dr_envio As DataTableReader
        Dim indice As Integer = 0

        '''Recoge todos los pendientes de enviar a cocina
        Dim indiceenviococina As Integer = obtenerIdEnvioCocina(numventa)

        Dim cadenaSELECT As String = "SELECT " & nomtablaCabVenta & ".MESA, " & nomtablaLinVenta & ".ID, " & nomtablaLinVenta & ".CANTIDAD, " & nomtablaLinVenta & ".CantidadEnviada, " & nomtablaLinVenta & ".NOMZONA, " & nomtablaLinVenta & ".EMPLEADO, " & nomtablaLinVenta & ".ESTADO FROM " & nomtablaCabVenta & ", " & nomtablaLinVenta & " WHERE " & campoNumVentaLin & " = " & nomtablaCabVenta & ".NUMVENTA AND " & campoNumVentaLin & " = " & numventa & " AND " & nomtablaLinVenta & ".NOMDEPENDIENTE LIKE '%barra%' AND CODTECLADO = " & codzona
        dr_envio = bd.ConsultaBD_DataTableReader(cadenaSELECT)

        While dr_envio.Read
            ' Pending quantity: CANTIDAD 3 with CantidadEnviada 1 gives 2.
            Dim res As Long = dr_envio.Item("CANTIDAD") - dr_envio.Item("CantidadEnviada")
            Dim lineaZona As String = dr_envio.Item("NOMZONA")
            ' Negative differences count as well, so a line cut from 3 to 1 after sending records
            ' -2.
            If res <> 0 Then

                ' Only the first pending line inserts the ENVIO_COCINA header, so a send is one
                ' header plus one tracking row per line. With nothing pending, no header is
                ' written.
                If indice = 0 Then
                    Dim stInsertEnvioCocina As String = ""
                    stInsertEnvioCocina = "IDENVIO =" & indiceenviococina & ","
                    stInsertEnvioCocina = stInsertEnvioCocina & "NUMVENTA =" & numventa & ","
                    stInsertEnvioCocina = stInsertEnvioCocina & "MESA =" & IIf(IsDBNull(dr_envio.Item("MESA")), "", dr_envio.Item("MESA")) & ","
                    stInsertEnvioCocina = stInsertEnvioCocina & "HORA =" & Date.Now.ToShortTimeString & ","
                    stInsertEnvioCocina = stInsertEnvioCocina & "NOMMESA =" & IIf(IsDBNull(dr_envio.Item("MESA")), "", dr_envio.Item("MESA")) & ","
                    stInsertEnvioCocina = stInsertEnvioCocina & "FECHA =" & Date.Now & ","
                    stInsertEnvioCocina = stInsertEnvioCocina & "EMPLEADO =" & dr_envio.Item("EMPLEADO") & ","
                    stInsertEnvioCocina = stInsertEnvioCocina & "NOMZONA =" & nomzona & ","
                    ' ESTADO falls back to 4 when the line has none.
                    stInsertEnvioCocina = stInsertEnvioCocina & "ESTADO =" & IIf(IsDBNull(dr_envio.Item("ESTADO")), 4, dr_envio.Item("ESTADO")) & ","
                    ' Rows of this send get no ENVIADO until after the loop, so ORDEN is one past
                    ' the sale's earlier sends.
                    stInsertEnvioCocina = stInsertEnvioCocina & "ORDEN =" & obtenerIndiceEnvioCocina(numventa) & ","
                    stInsertEnvioCocina &= "VISTO =0"

                    bd.Insert_BD_Local("ENVIO_COCINA", stInsertEnvioCocina, "", False, "")
                End If

                ' Setting CantidadEnviada to the full CANTIDAD makes the next call compute 0 until
                ' the quantity changes again.
                bd.Update_BD_Local("LINEAS_PEDIDO_VENTA", "CantidadEnviada = " & dr_envio.Item("CANTIDAD") & ",", "", False, "WHERE NUMVENTA=" & numventa & " AND ID='" & dr_envio.Item("ID") & "'", False, "", "", "", -1)
                ' Zone names have their quotes doubled; the logged quantity is the difference, not
                ' the total.
                Dim insertcantidadenviada As String = "INSERT INTO SEGUIMIENTO_ENVIOS_COCINA (ID_ENVIO,NOMZONA_LINEA,NOMZONA,CANTIDAD_ENVIADA,NUMVENTA,ID_LINEA,CODZONA) VALUES (" & indiceenviococina & ",'" & Replace(lineaZona, "'", "''") & "','" & Replace(nomzona, "'", "''") & "'," & res & "," & numventa & "," & dr_envio.Item("ID") & "," & codzona & ")"
                bd.GrabacionBD(insertcantidadenviada)
                indice = indice + 1
            End If
        End While
        dr_envio.Close()

        'Actualizamos cantidades enviadas
        Dim cadenaActualizarCantidadEnviada As String = "SELECT ID FROM SEGUIMIENTO_ENVIOS_COCINA WHERE NUMVENTA=" & numventa & " AND ID_ENVIO=" & indiceenviococina & " ORDER BY ID"

        dr_envio = bd.ConsultaBD_DataTableReader(cadenaActualizarCantidadEnviada)

        While dr_envio.Read
            ' Every pass runs the same update for the whole send, and only rows still NULL change.
            ' Already stamped rows keep their ENVIADO value.
            bd.Update_BD_Local("SEGUIMIENTO_ENVIOS_COCINA", "ENVIADO=" & indiceenviococina & ",", "", False, "WHERE NUMVENTA = " & numventa & " AND ID_ENVIO=" & indiceenviococina & " AND ENVIADO IS NULL", False, "", "", "", -1)
        End While
        dr_envio.Close()
    End Sub

    ''' <summary>
    ''' Next send order for a sale: highest ENVIADO plus one, e.g. values 2 and 5 give 6.
    ''' </summary>
    Public Function obtenerIndiceEnvioCocina(numpedido As Long) As Integer
        Dim valor As Integer = 1

        Dim dtrOrden As DataTableReader
        Dim cadLinea As String = "SELECT MAX(ENVIADO) as Orden from SEGUIMIENTO_ENVIOS_COCINA WHERE NUMVENTA=" & numpedido
        dtrOrden = bd.ConsultaBD_DataTableReader(cadLinea)
        If dtrOrden.Read Then
            ' MAX returns NULL when the sale has no stamped rows, so the first send gets 1.
            If Not IsDBNull(dtrOrden.Item("Orden")) Then
                valor = dtrOrden.Item("Orden") + 1
            End If
        End If
        dtrOrden.Close()

        Return valor
    End Function


End Class
