' The library's example: one phone order with a kitchen line and a bar line is carried on to the
' kitchen ticket and the kitchen display.
Module Program

    Sub Main()
        Dim ruta = Path.Combine(AppContext.BaseDirectory, "ejemplo.db")
        ' File.Delete does nothing when the file is absent, so every run starts from a new, empty
        ' database file.
        File.Delete(ruta)
        Dim cn As New ConexionNet("Data Source=" & ruta)
        cn.GrabacionBD(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")))
        ' Seeds one order: a PEDIDOS row with CODIGO 10 and DESCUADRE 2, plus two
        ' LINEAS_PEDIDO_VENTA rows for NUMVENTA 10, with 2 units for Cocina and 3 for Barra.
        cn.GrabacionBD("INSERT INTO TPV_DATOSGLOBALES (CODSALON) VALUES (1);
            INSERT INTO SALONES (CODIGO, NOMBRE) VALUES (1, 'Terraza');
            INSERT INTO PEDIDOS (CODIGO, NUMPEDIDO, CAMARERO, MESA, CODIGOSALON, DESCUADRE) VALUES (10, 4, 'Ana', '4', 1, 2);
            INSERT INTO PEDIDOS_VENTAS (NUMVENTA, MESA) VALUES (10, '4');
            INSERT INTO LINEAS_PEDIDO_VENTA (NUMVENTA, CANTIDAD, NOMDEPENDIENTE, CODTECLADO, NOMZONA, EMPLEADO) VALUES
                (10, 2, 'Cocina', 1, 'Calientes', 'Ana'), (10, 3, 'Barra', 2, 'Bebidas', 'Ana')")

        Dim comandas As New ComprobarComandas(cn)
        comandas.obtenerDatosPedido()

        Dim envios = cn.ConsultaBD_DataTableReader("SELECT * FROM ENVIO_COCINA")
        While envios.Read()
            ' Each row is printed as name=value pairs, one pair per column, joined by " | ".
            Console.WriteLine("ENVIO_COCINA: " & String.Join(" | ", Enumerable.Range(0, envios.FieldCount).Select(Function(i) envios.GetName(i) & "=" & envios(i).ToString())))
        End While
        ' DESCUADRE is read back after the check runs, showing what the check left where 2 was
        ' seeded.
        Dim pedido = cn.ConsultaBD_DataTableReader("SELECT DESCUADRE FROM PEDIDOS WHERE CODIGO = 10")
        pedido.Read()
        Console.WriteLine("DESCUADRE: " & pedido(0).ToString())
    End Sub

End Module
