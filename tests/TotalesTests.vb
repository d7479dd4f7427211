''' <summary>
''' These tests cover the totals: header totals rebuilt from the sale lines, and a temporary sale's
''' total rounded to the company's decimal count.
''' </summary>
Public Class TotalesTests

    <Fact>
    Sub ActualizarTotalesCabecera_EscribeLosTotalesDeLasLineas_YCeroSinLineas()
        Dim cn = NuevaBaseDatos()
        ' Sale 1 has two lines, and sale 2 has none but a stale TOTBIS of 99. The line of sale 3
        ' has no header and must not affect either sale.
        cn.GrabacionBD("INSERT INTO PEDIDOS_VENTAS (NUMVENTA, TOTBIS) VALUES (1, NULL), (2, 99);
            INSERT INTO LINEAS_PEDIDO_VENTA (NUMVENTA, CANTIDAD, PRECIO, DUAL1, DUAL2, DUAL3) VALUES (1, 2, 3.5, 1, 2, 3), (1, 1, 4, 1, 2, 3), (3, 9, 9, 9, 9, 9)")
        Dim comandas As New ComprobarComandas(cn)

        comandas.ActualizarTotalesCabecera(1)
        comandas.ActualizarTotalesCabecera(2)

        ' TOTBIS = 2 × 3.5 + 1 × 4 = 11, whereas TOTDUAL3 is the plain sum 3 + 3 = 6.
        Assert.Equal(11.0, Valor(cn, "SELECT TOTBIS FROM PEDIDOS_VENTAS WHERE NUMVENTA = 1"))
        Assert.Equal(6.0, Valor(cn, "SELECT TOTDUAL3 FROM PEDIDOS_VENTAS WHERE NUMVENTA = 1"))
        ' With no lines, 99 is overwritten with 0 rather than left in place.
        Assert.Equal(0.0, Valor(cn, "SELECT TOTBIS FROM PEDIDOS_VENTAS WHERE NUMVENTA = 2"))
        Assert.Equal(0.0, Valor(cn, "SELECT TOTDUAL1 FROM PEDIDOS_VENTAS WHERE NUMVENTA = 2"))
    End Sub

    <Fact>
    Sub CalcularTotal_SumaSoloLasActivas_RedondeadoALosDecimalesDeLaEmpresa()
        Dim cn = NuevaBaseDatos()
        cn.GrabacionBD("INSERT INTO factura_temp (numventa_c, linea, activo, total) VALUES (5, 1, 'SI', 10.1), (5, 2, 'SI', 2.234), (5, 3, 'NO', 100), (6, 1, 'SI', 50)")
        Dim comandas As New ComprobarComandas(cn)

        ' Only active rows of sale 5 count: 10.1 + 2.234 = 12.334, rounded to 12.33. Row 3 (NO)
        ' and sale 6 are excluded.
        Assert.Equal(12.33, comandas.calcularTotal("5"))
        cn.GrabacionBD("INSERT INTO DatosEmpresa (NumDecimales) VALUES (1)")
        Assert.Equal(12.3, comandas.calcularTotal("5"))
    End Sub

End Class
