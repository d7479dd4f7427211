' Prints pending kitchen orders and provides lookup helpers and a tax calculation.
' obtenerDatosPedido reads every order with descuadre=2 whose room joins to TPV_DATOSGLOBALES and
' SALONES. For each one it gathers the NUMPEDIDO from ObtenerNumMesaXCodigo and the room name from
' ObtenerNomSalonXCodigo, and passes them to ImprimirPedido when HayPendientes holds. Each order
' read is then set to descuadre 3 so that later passes skip it. All queries go through the shared
' bd object.
Partial Public Class ComprobarComandas

    ''' <summary>
    ''' Returns the stored maximo for the order plus 2, because the query already adds 1 and the
    ''' code adds another. For example, maximo 4 comes back from SQL as 5, and 6 is returned. With
    ''' no row or a null value, it returns 1.
    ''' </summary>
    Public Function obtenerIdEnvioCocina(ByVal numpedido As Long) As Long
        Dim num As Integer = 1
        Dim sql As String = "select maximo +1 as maximo from tabla1 where numpedido=" & numpedido
        Dim dtrEnvioCocina As DataTableReader
        dtrEnvioCocina = bd.ConsultaBD_DataTableReader(sql)
        If dtrEnvioCocina.Read Then
            If IsDBNull(dtrEnvioCocina("maximo")) = False Then
                num = dtrEnvioCocina("maximo") + 1
            End If
        End If
        dtrEnvioCocina.Close()
        Return num
    End Function

    Public Sub obtenerDatosPedido()

        ' The decimal count is read once and reused for every order printed in the loop.
        Dim numdecimales As Integer = obtenerNumdecimales()

        Dim sql As String = "select P.CODIGO, P.FECHA,P.NUMPEDIDO, P.CAMARERO,P.MESA,P.CODIGOSALON, S.NOMBRE as SALON from PEDIDOS P inner join TPV_DATOSGLOBALES D ON P.CODIGOSALON=D.CODSALON inner join salones S ON P.CODIGOSALON=S.CODIGO where P.descuadre=2"
        Dim dtrDatosPedido As DataTableReader
        dtrDatosPedido = bd.ConsultaBD_DataTableReader(sql)
        While dtrDatosPedido.Read
            Dim codigoPedido As String = dtrDatosPedido("CODIGO")
            Dim numPedido As String = dtrDatosPedido("NUMPEDIDO")
            Dim numMesa As String = ObtenerNumMesaXCodigo(codigoPedido)
            Dim nombreSalon As String = ObtenerNomSalonXCodigo(dtrDatosPedido("CODIGOSALON"))
            Dim numcamarero As String = dtrDatosPedido("CAMARERO")

            ' Orders with nothing pending are not printed, but they are still marked below, so
            ' they are not picked up again.
            If HayPendientes(codigoPedido) Then
                ImprimirPedido(codigoPedido, numdecimales, numPedido, numMesa, nombreSalon, numcamarero)
            End If
            'Actualizamos el pedido y ponemos la columna descuadre=3 para indicar que ya se ha imprimido
            bd.Update_BD_Local("Pedidos", "DESCUADRE=3", "", False, "WHERE CODIGO=" & dtrDatosPedido("CODIGO"), False, "", "", "", -1)
        End While
        dtrDatosPedido.Close()

    End Sub
    ''' <summary>
    ''' Returns the order's NUMPEDIDO as text, or an empty string when there is no row or the value
    ''' is null.
    ''' </summary>
    Public Function ObtenerNumMesaXCodigo(codigo As Long) As String
        Dim resultado As String = ""
        Dim consultaMesa As String = "select NUMPEDIDO from PEDIDOS where CODIGO=" & codigo
        Dim dtrMesa As DataTableReader
        dtrMesa = bd.ConsultaBD_DataTableReader(consultaMesa)
        If dtrMesa.Read Then
            If IsDBNull(dtrMesa("NUMPEDIDO")) = False Then
                resultado = dtrMesa("NUMPEDIDO")
            End If
        End If
        Return resultado
    End Function
    Public Function ObtenerNomSalonXCodigo(codigo As Long) As String
        ' "Salon" is the fallback name when the room code has no row or a null NOMBRE.
        Dim resultado As String = "Salon"
        Dim consultaSalon As String = "select NOMBRE from SALONES where CODIGO=" & codigo
        Dim dtrSalon As DataTableReader
        dtrSalon = bd.ConsultaBD_DataTableReader(consultaSalon)
        If dtrSalon.Read Then
            If IsDBNull(dtrSalon("NOMBRE")) = False Then
                resultado = dtrSalon("NOMBRE")
            End If
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' With impuestoIncluido, base is a gross amount and the tax is extracted from it: base 121 at
    ''' 21 gives 121 - 121/1.21 = 21. Otherwise the tax is added on top: base 100 at 21 gives 21.
    ''' Both results are rounded to 3 decimals.
    ''' </summary>
    Public Function ObtenerValorImpuesto(impuestoIncluido As Boolean, base As Double, tipoImpuesto As Double) As Double
        Dim impuesto As Double = 0
        If impuestoIncluido Then
            impuesto = base - (base / (1 + (tipoImpuesto / 100)))
        Else
            'Hay que añadirle el impuesto al total
            impuesto = base * (tipoImpuesto / 100)
        End If
        impuesto = Math.Round(impuesto, 3)
        ObtenerValorImpuesto = impuesto
    End Function

End Class
