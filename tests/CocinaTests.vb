''' <summary>
''' These tests cover the kitchen path of ComprobarComandas. Each test builds a fresh in-memory
''' database, runs one public method, then reads tables back with Valor and the printed tickets with
''' Consola. A kitchen line is expected to print one console line. A bar line is expected instead to
''' add rows to ENVIO_COCINA and SEGUIMIENTO_ENVIOS_COCINA, whether its post is written Barra or
''' BARRA.
''' </summary>
Public Class CocinaTests

    ' Order 10 in hall 1 (listed in TPV_DATOSGLOBALES), waiting with DESCUADRE=2: one kitchen line
    ' and one bar line, nothing sent yet.
    Private Shared Function BaseConPedido() As ConexionNet
        Dim cn = NuevaBaseDatos()
        cn.GrabacionBD("INSERT INTO TPV_DATOSGLOBALES (CODSALON) VALUES (1);
            INSERT INTO SALONES (CODIGO, NOMBRE) VALUES (1, 'Terraza'), (2, 'Comedor');
            INSERT INTO PEDIDOS (CODIGO, NUMPEDIDO, CAMARERO, MESA, CODIGOSALON, DESCUADRE) VALUES (10, 4, 'Ana', '4', 1, 2);
            INSERT INTO PEDIDOS_VENTAS (NUMVENTA, MESA) VALUES (10, '4');
            INSERT INTO LINEAS_PEDIDO_VENTA (ID, NUMVENTA, CANTIDAD, NOMDEPENDIENTE, CODTECLADO, NOMZONA, EMPLEADO) VALUES
                (1, 10, 2, 'Cocina', 1, 'Calientes', 'Ana'), (2, 10, 3, 'Barra', 2, 'Bebidas', 'Ana')")
        Return cn
    End Function

    <Fact>
    Sub ObtenerDatosPedido_ImprimeLaCocina_EnviaLaBarraAlVisor_YMarcaElPedido()
        Dim cn = BaseConPedido()
        Dim comandas As New ComprobarComandas(cn)

        ' WriteLine ends each ticket with a newline. Splitting on vbLf and dropping empty entries
        ' gives exactly one element per printed ticket.
        Dim tickets = Consola(AddressOf comandas.obtenerDatosPedido).Split(vbLf, StringSplitOptions.RemoveEmptyEntries)

        Assert.Single(tickets)
        Assert.Contains("Cocina", tickets(0))
        ' In the ticket format, "Mesa " is followed by two values. Both are 4 here, because order
        ' 10 has NUMPEDIDO 4 and MESA '4'.
        Assert.Contains("Mesa 4 4 |", tickets(0))
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM ENVIO_COCINA WHERE NUMVENTA = 10"))
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM SEGUIMIENTO_ENVIOS_COCINA"))
        ' The bar line (ID 2, CANTIDAD 3) is expected to be tracked as sent in full, with a
        ' non-null ENVIADO.
        Assert.Equal(3.0, Valor(cn, "SELECT CANTIDAD_ENVIADA FROM SEGUIMIENTO_ENVIOS_COCINA WHERE ID_LINEA = 2 AND ENVIADO IS NOT NULL"))
        Assert.Equal(3.0, Valor(cn, "SELECT CantidadEnviada FROM LINEAS_PEDIDO_VENTA WHERE ID = 2"))
        Assert.Equal(3L, Valor(cn, "SELECT DESCUADRE FROM PEDIDOS WHERE CODIGO = 10"))
    End Sub

    <Fact>
    Sub ObtenerDatosPedido_DejaLosPedidosDeOtroSalonOEstado_YMarcaSinImprimirLosYaEnviados()
        Dim cn = BaseConPedido()
        ' Order 10 now has nothing left to send. Order 11 belongs to hall 2, which is not in
        ' TPV_DATOSGLOBALES, and order 12 has DESCUADRE 1, so the query skips both.
        cn.GrabacionBD("UPDATE LINEAS_PEDIDO_VENTA SET CantidadEnviada = CANTIDAD;
            INSERT INTO PEDIDOS (CODIGO, NUMPEDIDO, CAMARERO, CODIGOSALON, DESCUADRE) VALUES (11, 5, 'Ana', 2, 2), (12, 6, 'Ana', 1, 1);
            INSERT INTO LINEAS_PEDIDO_VENTA (NUMVENTA, CANTIDAD, NOMDEPENDIENTE, CODTECLADO, NOMZONA) VALUES (11, 1, 'Cocina', 1, 'Z'), (12, 1, 'Cocina', 1, 'Z')")

        Assert.Equal("", Consola(AddressOf New ComprobarComandas(cn).obtenerDatosPedido))

        Assert.Equal(3L, Valor(cn, "SELECT DESCUADRE FROM PEDIDOS WHERE CODIGO = 10"))
        ' Orders 11 and 12 keep their DESCUADRE because they were never selected, unlike order 10.
        Assert.Equal(2L, Valor(cn, "SELECT DESCUADRE FROM PEDIDOS WHERE CODIGO = 11"))
        Assert.Equal(1L, Valor(cn, "SELECT DESCUADRE FROM PEDIDOS WHERE CODIGO = 12"))
        Assert.Equal(0L, Valor(cn, "SELECT COUNT(*) FROM ENVIO_COCINA"))
    End Sub

    <Fact>
    Sub EnvioVisorCocina_NoRepiteLoEnviado_YElSiguienteEnvioSigueElOrden()
        Dim cn = BaseConPedido()
        Dim comandas As New ComprobarComandas(cn)

        comandas.EnvioVisorCocina(10, 2, "Bebidas")
        comandas.EnvioVisorCocina(10, 2, "Bebidas")
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM ENVIO_COCINA"))
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM SEGUIMIENTO_ENVIOS_COCINA"))

        ' Raising CANTIDAD from 3 to 5 leaves 2 units unsent. The next call should therefore add a
        ' second dispatch.
        cn.GrabacionBD("UPDATE LINEAS_PEDIDO_VENTA SET CANTIDAD = 5 WHERE ID = 2")
        comandas.EnvioVisorCocina(10, 2, "Bebidas")

        Assert.Equal(2L, Valor(cn, "SELECT COUNT(*) FROM ENVIO_COCINA"))
        ' With two rows, MAX - MIN + 1 = 2 holds only when the ORDEN values are consecutive.
        Assert.Equal(2L, Valor(cn, "SELECT MAX(ORDEN) - MIN(ORDEN) + 1 FROM ENVIO_COCINA"))
        ' The newest tracking row carries just the difference: 5 - 3 = 2.
        Assert.Equal(2.0, Valor(cn, "SELECT CANTIDAD_ENVIADA FROM SEGUIMIENTO_ENVIOS_COCINA ORDER BY ID DESC"))
    End Sub

    <Fact>
    Sub ImprimirPedido_SinPuestoOTeclado_NiImprimeNiEnvia_YBarraEnCualquierCasoVaAlVisor()
        Dim cn = BaseConPedido()
        cn.GrabacionBD("DELETE FROM LINEAS_PEDIDO_VENTA;
            INSERT INTO LINEAS_PEDIDO_VENTA (ID, NUMVENTA, CANTIDAD, NOMDEPENDIENTE, CODTECLADO, NOMZONA) VALUES
                (1, 10, 1, NULL, 1, 'Z'), (2, 10, 1, 'Cocina', NULL, 'Z'), (3, 10, 1, '', 1, 'Z'), (4, 10, 1, 'BARRA', 2, 'Z')")

        Assert.Equal("", Consola(Sub() Call New ComprobarComandas(cn).ImprimirPedido("10", "2", "4", "4", "Terraza", "Ana")))

        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM ENVIO_COCINA"))
        Assert.Equal(4L, Valor(cn, "SELECT ID_LINEA FROM SEGUIMIENTO_ENVIOS_COCINA"))
    End Sub

End Class
