''' <summary>
''' These tests cover the steps that turn tablet sales into table bills.
''' ActualizarCabeceraFacturaTemp activates pending orders and occupies their tables.
''' ActualizarDetalleFacturaTemp copies a table's lines into its bill. ObtenerNumVenta must fail
''' loudly, and ObtenerValorImpuesto does the tax arithmetic. Each test seeds its own in-memory
''' database and checks the rows afterwards through Valor.
''' </summary>
Public Class FacturaTempTests

    <Fact>
    Sub ActualizarCabeceraFacturaTemp_ActivaLasComandasDelMovil_OcupaLaMesa_YBorraLaLCD()
        Dim cn = NuevaBaseDatos()
        ' Orders 20 and 21 are LC with tasks pending on TAB1. Order 22 is LCD, and its table 22
        ' already has bill header 100. Order 7 is already active.
        cn.GrabacionBD("INSERT INTO factura_temp (numventa_c, activo, num_mesa, cliente_comanda, cliente, observaciones, linea, eliminaproductos, comensales, motivo) VALUES
                (20, 'LC', '3', 'Luis', 'Luis', 'sin sal, por favor', 1, -1, 2, ''),
                (21, 'LC', '5', 'Eva', 'Eva', '', 1, -1, 1, NULL),
                (22, 'LCD', '6', 'Marta', 'Marta', '', 1, -1, 4, NULL),
                (7, 'SI', '9', '', '', '', 1, -1, 1, NULL);
            INSERT INTO tareastemp (numventat_c, terminal, estado) VALUES (20, 'TAB1', 0), (21, 'TAB1', 0);
            INSERT INTO factura_temp_det (cod_empresa, linea) VALUES (20, 1), (20, 2), (22, 7), (7, 1);
            INSERT INTO CabeceraFacturaTemp (NumFactura, NumMesa) VALUES (100, 22);
            INSERT INTO PEDIDOS (CODIGO, NUMPEDIDO) VALUES (22, 8);
            INSERT INTO uso_mesas (MESA, ESTADO) VALUES (22, 'LI'), (20, 'LI')")

        Call New ComprobarComandas(cn).ActualizarCabeceraFacturaTemp()

        ' The comma inside 'sin sal, por favor' must survive, because ConexionNet only ends a
        ' value at a comma followed by a field name and '='.
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM factura_temp WHERE numventa_c = 20 AND activo = 'SI' AND fechafactura <> '' AND horafactura <> '' AND observaciones = 'sin sal, por favor'"))
        Assert.StartsWith(Now.ToString("HH:"), CStr(Valor(cn, "SELECT horafactura FROM factura_temp WHERE numventa_c = 20")))
        ' The pending tablet tasks of order 20 are expected to move to terminal OTROPC with estado
        ' 1.
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM tareastemp WHERE numventat_c = 20 AND terminal = 'OTROPC' AND estado = 1"))
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM factura_temp WHERE numventa_c = 21 AND origen = 'MOVIL' AND activo = 'SI' AND terminal = '" & Environment.MachineName & "'"))
        ' The table name 8/Marta joins order 22's NUMPEDIDO (8) and its client name with a slash.
        Assert.Equal("8/Marta", CStr(Valor(cn, "SELECT NombreMesa FROM CabeceraFacturaTemp WHERE NumMesa = 22")))
        Assert.Equal("OC", CStr(Valor(cn, "SELECT ESTADO FROM uso_mesas WHERE MESA = 22")))
        ' The occupied table must point to its bill, so COMANDA should equal header 100's
        ' NumFactura.
        Assert.Equal(Of Object)(Valor(cn, "SELECT NumFactura FROM CabeceraFacturaTemp WHERE NumMesa = 22"), Valor(cn, "SELECT COMANDA FROM uso_mesas WHERE MESA = 22"))
        ' Table 20 has no bill header and is expected to stay free (LI).
        Assert.Equal("LI", CStr(Valor(cn, "SELECT ESTADO FROM uso_mesas WHERE MESA = 20")))
        ' The LCD order kept 7, its highest detail line, and that temporary sale is deleted.
        Assert.Equal(0L, Valor(cn, "SELECT COUNT(*) FROM factura_temp WHERE numventa_c = 7"))
        Assert.Equal(0L, Valor(cn, "SELECT COUNT(*) FROM factura_temp_det WHERE cod_empresa = 7"))
        ' Order 20's two detail lines are left alone, while order 7's single line is gone.
        Assert.Equal(2L, Valor(cn, "SELECT COUNT(*) FROM factura_temp_det WHERE cod_empresa = 20"))
    End Sub

    ' Table 30, whose bill is 300, has two lines not yet on the bill: article 5, priced 4 in hall 1,
    ' and article 6, with no hall price.
    Private Shared Function BaseConMesa() As ConexionNet
        Dim cn = NuevaBaseDatos()
        ' The detail text contains both a doubled quote and a comma. The value parser must
        ' unescape the quote and keep the comma inside the value.
        cn.GrabacionBD("INSERT INTO CabeceraFacturaTemp (NumFactura, NumMesa) VALUES (300, 30);
            INSERT INTO articulos (codigo, zona) VALUES (5, 3), (6, 2);
            INSERT INTO descompo (codigo, cod_empo, precio) VALUES (5, 1, 4), (6, 2, 9);
            INSERT INTO detallefacturatemp (Codvtacab, codart, Tipo, preciouni, importeimpuesto, precioconimpuesto, total, tasaImpuesto, CodVta, termina, detalle) VALUES
                (30, '5', 1, 10, 1.5, 12.1, 2, 21, 1, 'T1', 'Caña d''Or, sin hielo'), (30, '6', 1, 10, 1.5, 12.1, 2, 21, 2, 'T1', '')")
        Return cn
    End Function

    <Fact>
    Sub ActualizarDetalleFacturaTemp_PasaLasLineasALaFacturaDeLaMesa_ConSuZona()
        Dim cn = BaseConMesa()

        ' The test passes table 30 and hall 1. Both lines should land on bill 300.
        Call New ComprobarComandas(cn).ActualizarDetalleFacturaTemp(30, 1, True)

        Assert.Equal(2L, Valor(cn, "SELECT COUNT(*) FROM detallefacturatemp WHERE Codvtacab = 300"))
        Assert.Equal(3L, Valor(cn, "SELECT zona FROM detallefacturatemp WHERE Codvtacab = 300 AND codart = '5'"))
        ' Without hall prices, the line's own unit price of 10 is kept.
        Assert.Equal(10.0, Valor(cn, "SELECT preciouni FROM detallefacturatemp WHERE Codvtacab = 300 AND codart = '5'"))
        Assert.Equal(12.1, Valor(cn, "SELECT precioconimpuesto FROM detallefacturatemp WHERE Codvtacab = 300 AND codart = '6'"))
        Assert.Equal("Caña d'Or, sin hielo", CStr(Valor(cn, "SELECT detalle FROM detallefacturatemp WHERE Codvtacab = 300 AND codart = '5'")))
    End Sub

    <Fact>
    Sub ActualizarDetalleFacturaTemp_ConPreciosDeSalon_TomaElPrecioDelSalon_OElDeLaLinea()
        Dim cn = BaseConMesa()
        ' Article 5 is already on the bill, so its line is updated, not added again.
        cn.GrabacionBD("INSERT INTO articulo (codart, numvta) VALUES ('5', 300); INSERT INTO detallefacturatemp (Codvtacab, codart) VALUES (300, '5')")
        Dim comandas As New ComprobarComandas(cn) With {.preciosSalones = True}

        comandas.ActualizarDetalleFacturaTemp(30, 1, True)

        ' The expected 8 is twice the hall-1 price of 4.
        Assert.Equal(8.0, Valor(cn, "SELECT preciouni FROM detallefacturatemp WHERE Codvtacab = 300 AND codart = '5'"))
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM detallefacturatemp WHERE Codvtacab = 300 AND codart = '5'"))
        ' Tax is included in 8 at 21%: 8 - 8/1.21 = 1.38843, which rounds to 1.388.
        Assert.Equal(1.388, Valor(cn, "SELECT importeimpuesto FROM detallefacturatemp WHERE Codvtacab = 300 AND codart = '5'"))
        ' Article 6 is priced only for hall 2, so its line values 10, 1.5 and 12.1 stay unchanged.
        Assert.Equal(10.0, Valor(cn, "SELECT preciouni FROM detallefacturatemp WHERE Codvtacab = 300 AND codart = '6'"))
        Assert.Equal(1.5, Valor(cn, "SELECT importeimpuesto FROM detallefacturatemp WHERE Codvtacab = 300 AND codart = '6'"))
        Assert.Equal(12.1, Valor(cn, "SELECT precioconimpuesto FROM detallefacturatemp WHERE Codvtacab = 300 AND codart = '6'"))
    End Sub

    <Fact>
    Sub ObtenerNumVenta_SiLaConsultaFalla_LanzaElErrorEnVezDeDarElUno()
        Dim cn = NuevaBaseDatos()
        cn.GrabacionBD("DROP TABLE CabeceraFacturaTemp")

        ' With the table dropped, the query must raise an error rather than fall back to sale
        ' number 1.
        Assert.ThrowsAny(Of Exception)(Function() New ComprobarComandas(cn).ObtenerNumVenta())
    End Sub

    <Fact>
    Sub ObtenerValorImpuesto_DentroOEncimaDeLaBase_ATresDecimales()
        Dim comandas As New ComprobarComandas(NuevaBaseDatos())

        Assert.Equal(21.0, comandas.ObtenerValorImpuesto(True, 121, 21))
        Assert.Equal(21.0, comandas.ObtenerValorImpuesto(False, 100, 21))
        ' 10 - 10/1.21 = 1.73554, and rounding to 3 places gives 1.736.
        Assert.Equal(1.736, comandas.ObtenerValorImpuesto(True, 10, 21))
    End Sub

End Class
