''' <summary>
''' These tests cover cancelling, deleting and dating a tablet's temporary sale. BaseConVenta seeds
''' sale 7 next to sale 8, so each test can show that only sale 7 is touched. Cancellations are
''' expected as script rows in ScriptDatosPorSincronizar, one per affected line. Deleting a sale
''' should also keep a copy of its header among the annulled headers. AsignarDiaVenta is checked
''' against hours placed around the current hour.
''' </summary>
Public Class VentaTemporalTests

    ' Temporary sale 7 of tablet TAB1, with two lines, its header and its rows in every table; sale 8
    ' beside it. TAB1's working day never starts on the day before.
    Private Shared Function BaseConVenta() As ConexionNet
        Dim cn = NuevaBaseDatos()
        ' With both TAB1 hours at midnight, the current time is never before the second hour. So
        ' the working day is always today, and the Fecha checked below is today's date.
        cn.GrabacionBD("INSERT INTO configapptablet (Identificador, HoraFinJornada, horaapertura) VALUES ('TAB1', '00:00:00', '00:00:00');
            INSERT INTO facturasdetemp (numfactura, linea, cod, Codemp, cantidad, precio, descripcion, comentarios, relacionComanda, numComanda, fechahora, camarero, mesa, Identificador) VALUES
                (7, 1, 5, 1, 2, 1.5, 'Caña', NULL, 'R1', 'C1', '2026-12-15 10:00', 'Ana', '4', 'TAB1'),
                (7, 2, 6, 1, 1, 9, 'Tortilla', 'sin cebolla', 'R1', 'C1', '2026-12-15 10:00', 'Ana', '4', 'TAB1'),
                (8, 1, 5, 1, 1, 1.5, 'Caña', NULL, 'R2', 'C2', '2026-12-15 10:00', 'Ana', '5', 'TAB1');
            INSERT INTO CabeceraFacturaTemp (NumFactura, NumMesa, IdentificadorTemp, CodEmpleado, TotalFactura, Division, NombreCliente, CantidadEntregadoCuenta, ImporteTarjeta, Cerrado, NombreTarjeta, Observaciones) VALUES
                (7, 4, 'T7', 3, 12, 2, 'Luis', 0, 0, 0, 'VISA', 'junto a la ventana, por favor'), (8, 5, 'T8', 3, 1.5, 1, 'Eva', 0, 0, 0, '', '');
            INSERT INTO factura_temp (numventa_c, activo) VALUES (7, 'SI'), (8, 'SI');
            INSERT INTO factura_temp_det (cod_empresa, codigo, cod_empo, linea) VALUES (7, 5, 1, 1), (7, 6, 1, 2), (8, 5, 1, 1);
            INSERT INTO factura_temp_det_alm (cod_empresa, codigo) VALUES (7, 5), (7, 6), (8, 5);
            INSERT INTO cocina_lineasVendidas VALUES (7), (8); INSERT INTO cocina_lineasEliminadas VALUES (7), (8); INSERT INTO cocina_lineasEditadas VALUES (7), (8)")
        Return cn
    End Function

    <Fact>
    Sub BorrarVentaTemporal_EncolaLasAnulaciones_GuardaLaCabeceraAnulada_YBorraSoloEsaVenta()
        Dim cn = BaseConVenta()

        Call New ComprobarComandas(cn).BorrarVentaTemporal(cn, 7, "TAB1")

        ' There is one script per line of sale 7, each tagged with its relacionComanda R1 as
        ' idComandaAndroid.
        Assert.Equal(2L, Valor(cn, "SELECT COUNT(*) FROM ScriptDatosPorSincronizar WHERE Script LIKE 'insert into DetallesComandasTablet set idComandaAndroid=''R1'', %numfactura=''7''%'"))
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM ScriptDatosPorSincronizar WHERE Script LIKE '%linea=''2'',%comentarios=''sin cebolla'',%descripcion=''Tortilla''%'"))
        ' NuevaBaseDatos sets the invariant culture, so this short date has the same format the
        ' code under test writes.
        Dim hoy = Today.ToShortDateString()
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM CabeceraFacturaTempAnulados WHERE NumFactura = 7 AND IdentificadorTemp = 'T7' AND Identificador = 'TAB1' AND Division = 2 AND NombreTarjeta = 'VISA'
            AND Observaciones = 'junto a la ventana, por favor' AND FechaEliminado = '" & hoy & "' AND Fecha = '" & hoy & "'"))
        ' Only sale 7's header is copied; sale 8 is not annulled.
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM CabeceraFacturaTempAnulados"))
        ' Each entry pairs a table with its sale-number column, and the sale number is appended
        ' after " = ".
        For Each tabla In {"factura_temp WHERE numventa_c", "factura_temp_det WHERE cod_empresa", "cocina_lineasVendidas WHERE numventatemp2",
                           "cocina_lineasEliminadas WHERE numventatemp2", "cocina_lineasEditadas WHERE numventatemp2"}
            Assert.Equal(0L, Valor(cn, "SELECT COUNT(*) FROM " & tabla & " = 7"))
            Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM " & tabla & " = 8"))
        Next
    End Sub

    <Fact>
    Sub AnularDetalle_ConCodigo_EncolaSoloEsaLinea()
        Dim cn = BaseConVenta()

        Call New ComprobarComandas(cn).AnularDetalle_Factura_Temp(cn, 7, 6, 1, 2)

        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM ScriptDatosPorSincronizar"))
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM ScriptDatosPorSincronizar WHERE Script LIKE '%cod=''6''%linea=''2''%'"))
    End Sub

    <Fact>
    Sub BorrarDetalle_UnaLineaConSusAlmacenes_OTodasSinTocarLosAlmacenes()
        Dim cn = BaseConVenta()
        Dim comandas As New ComprobarComandas(cn)

        comandas.BorrarDetalle_Factura_Temp(cn, 7, 5, 1, 1, False)
        Assert.Equal(6L, Valor(cn, "SELECT codigo FROM factura_temp_det WHERE cod_empresa = 7"))
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM factura_temp_det WHERE cod_empresa = 7"))
        Assert.Equal(6L, Valor(cn, "SELECT codigo FROM factura_temp_det_alm WHERE cod_empresa = 7"))
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM factura_temp_det_alm WHERE cod_empresa = 7"))

        ' With True, the detail rows go, but article 6's row in factura_temp_det_alm remains.
        comandas.BorrarDetalle_Factura_Temp(cn, 7, 6, 1, 2, True)
        Assert.Equal(0L, Valor(cn, "SELECT COUNT(*) FROM factura_temp_det WHERE cod_empresa = 7"))
        Assert.Equal(1L, Valor(cn, "SELECT COUNT(*) FROM factura_temp_det_alm WHERE cod_empresa = 7"))
        ' Sale 8 keeps its one row in each table: 1 + 1 = 2.
        Assert.Equal(2L, Valor(cn, "SELECT (SELECT COUNT(*) FROM factura_temp_det WHERE cod_empresa = 8) + (SELECT COUNT(*) FROM factura_temp_det_alm WHERE cod_empresa = 8)"))
    End Sub

    <Fact>
    Sub AsignarDiaVenta_DiaAnteriorSoloAntesDeLaSegundaHoraCuandoLaPrimeraEsMayor()
        Dim cn = NuevaBaseDatos()
        Dim comandas As New ComprobarComandas(cn)
        ' The next hour wraps with Mod 24, so at 23:xx the opening hour written is 0.
        Dim siguiente = Now.Hour + 1
        ' HOY has end 23 and opening 0, but no time is before 0. AL_REVES has its first hour lower
        ' than its second. Both stay today. AYER has end 23 and opening one hour ahead, so now is
        ' before the opening and the day is yesterday.
        cn.GrabacionBD("INSERT INTO configapptablet VALUES ('HOY', '23:00:00', '00:00:00'), ('AL_REVES', '00:00:00', '23:00:00'),
            ('AYER', '23:00:00', '" & siguiente Mod 24 & ":00:00')")

        Assert.Equal(Today, comandas.AsignarDiaVenta(cn, "HOY").Date)
        Assert.Equal(Today, comandas.AsignarDiaVenta(cn, "AL_REVES").Date)
        ' From 22:00 no hour is both below 23 and above the hour now.
        If siguiente < 23 Then Assert.Equal(Today.AddDays(-1), comandas.AsignarDiaVenta(cn, "AYER").Date)
    End Sub

End Class
