Partial Public Class ComprobarComandas


    ''' <summary>
    ''' For each detallefacturatemp row of codMesa, looks for a matching articulo row on the ticket.
    ''' When one is found, the local detail's prices are rewritten; otherwise a new detail row is
    ''' inserted. Both paths then copy termina with a direct UPDATE. ActualizarCabeceraFacturaTemp
    ''' passes numventa_c, linea and eliminaproductos as codMesa, codSalon and impuestoIncluido. The
    ''' preciosSalones flag decides whether per-salon prices from ObtenerPrecioSalon replace the
    ''' stored ones.
    ''' </summary>
    Public Sub ActualizarDetalleFacturaTemp(ByVal codMesa As Long, ByVal codSalon As Long, impuestoIncluido As Boolean)
        Dim tableReaderTemp As DataTableReader
        Dim readerDetalle As DataTableReader = bd.ConsultaBD_DataTableReader("SELECT * FROM detallefacturatemp where codvtacab = " & codMesa)
        Do While readerDetalle.Read = True
            ' The ticket number is looked up again for every row. When codMesa has no header it is
            ' -1, so the articulo query uses numvta = -1 and the update or insert is keyed on -1.
            Dim numTicket As Long = obtenernumventaCabecera(codMesa)
            ' The article code appears twice in the condition, with its quotes doubled in both
            ' copies.
            Dim sql As String = "SELECT * FROM articulo WHERE codart = '" & readerDetalle.Item("codart").ToString.Replace("'", "''") & "' and numvta = " & numTicket & " and Codart='" & readerDetalle.Item("codart").ToString.Replace("'", "''") & "'"
            tableReaderTemp = bd.ConsultaBD_DataTableReader(sql)
            If tableReaderTemp.Read = True Then
                Dim strUpdate As String
                If preciosSalones = True Then
                    ' A result of -1 means the article has no price for this salon or its price is
                    ' null, so the stored unit price is used instead.
                    Dim precioSalon As Double = ObtenerPrecioSalon(tableReaderTemp.Item("codart"), codSalon)
                    If precioSalon = -1 Then
                        precioSalon = IIf(IsDBNull(readerDetalle.Item("preciouni")), 0, readerDetalle.Item("preciouni"))
                        If impuestoIncluido = False Then
                            ' When tax is not included, the stored tax amount is subtracted:
                            ' preciouni 12.1 with importeimpuesto 2.1 gives 10. Null values count
                            ' as 0.
                            precioSalon = precioSalon - (IIf(IsDBNull(readerDetalle.Item("importeimpuesto")), 0, readerDetalle.Item("importeimpuesto")))
                        End If
                        'PrecioUni
                        strUpdate = "preciouni = " & precioSalon & ", "
                        'Total
                        strUpdate = strUpdate & " total = " & (IIf(IsDBNull(readerDetalle.Item("total")), 0, readerDetalle.Item("total"))) & ", "
                        'ImporteImpuesto
                        strUpdate = strUpdate & " importeimpuesto = " & (IIf(IsDBNull(readerDetalle.Item("importeimpuesto")), 0, readerDetalle.Item("importeimpuesto"))) & ", "
                    Else
                        ' The value called cantidad comes from the total column. With a salon
                        ' price of 2.5 and a total of 4, preciouni becomes 10 and
                        ' precioconimpuesto becomes 2.5. The tax comes from ObtenerValorImpuesto
                        ' applied to 10 with the row's rate.
                        Dim cantidad As Double = IIf(IsDBNull(readerDetalle.Item("total")), 0, readerDetalle.Item("total"))
                        Dim impuesto As Double = ObtenerValorImpuesto(impuestoIncluido, precioSalon * cantidad, readerDetalle.Item("tasaImpuesto"))
                        'PrecioUni
                        strUpdate = "preciouni = " & precioSalon * cantidad & ", "
                        'Total
                        strUpdate = strUpdate & " total = " & IIf(IsDBNull(readerDetalle.Item("total")), 0, readerDetalle.Item("total")) & ", "
                        'ImporteImpuesto
                        strUpdate = strUpdate & " importeimpuesto = " & impuesto & ", "
                        'PrecioConImpuesto
                        strUpdate = strUpdate & " precioconimpuesto =  " & precioSalon & ", "
                    End If

                Else
                    Dim precioSalon As Double = IIf(IsDBNull(readerDetalle.Item("preciouni")), 0, readerDetalle.Item("preciouni"))
                    If impuestoIncluido = False Then
                        precioSalon = precioSalon - (IIf(IsDBNull(readerDetalle.Item("importeimpuesto")), 0, readerDetalle.Item("importeimpuesto")))
                    End If
                    'PrecioUni
                    strUpdate = "preciouni = " & precioSalon & ", "
                    'Total
                    strUpdate = strUpdate & " total = " & IIf(IsDBNull(readerDetalle.Item("total")), 0, readerDetalle.Item("total")) & ", "
                    'ImporteImpuesto
                    strUpdate = strUpdate & " importeimpuesto = " & IIf(IsDBNull(readerDetalle.Item("importeimpuesto")), 0, readerDetalle.Item("importeimpuesto")) & ", "
                End If

                ' The local update matches on numTicket and codart, while the termina update below
                ' matches on the source row's own Codvtacab.
                bd.Update_BD_Local("detallefacturatemp", strUpdate, "", False, "Codvtacab=" & numTicket & " and Codart='" & readerDetalle.Item("codart").ToString.Replace("'", "''") & "'", False, "", "", "", -1)

                'Update a la base de datos remota
                bd.GrabacionBD("UPDATE detallefacturatemp SET termina='" & readerDetalle.Item("termina").ToString.Replace("'", "''") & "' where Codvtacab=" & readerDetalle.Item("Codvtacab") & " and Codart='" & readerDetalle.Item("codart").ToString.Replace("'", "''") & "'")

            Else
                'realizar insert
                Dim sSQLInsert As String = ""
                ' Text columns go through TextoConsulta, which turns null into empty text and
                ' doubles quotes. Numeric columns such as Tipo, CodVta and total are appended just
                ' as they come from the reader.
                sSQLInsert = "codart = '" & TextoConsulta(readerDetalle.Item("codart")) & "', "
                sSQLInsert = sSQLInsert & " Tipo = " & readerDetalle.Item("Tipo") & ", "
                If preciosSalones = True Then
                    ' Uses the same salon pricing as the update branch. When the salon price is
                    ' missing or null, however, the stored importeimpuesto and precioconimpuesto
                    ' are copied unchanged.
                    Dim precioSalon As Double = ObtenerPrecioSalon(readerDetalle.Item("codart"), codSalon)
                    If precioSalon = -1 Then
                        precioSalon = IIf(IsDBNull(readerDetalle.Item("preciouni")), 0, readerDetalle.Item("preciouni"))
                        If impuestoIncluido = False Then
                            precioSalon = precioSalon - (IIf(IsDBNull(readerDetalle.Item("importeimpuesto")), 0, readerDetalle.Item("importeimpuesto")))
                        End If
                        'PrecioUni
                        sSQLInsert = sSQLInsert & " preciouni = " & precioSalon & ", "
                        'ImporteImpuesto
                        sSQLInsert = sSQLInsert & " importeimpuesto = " & readerDetalle.Item("importeimpuesto") & ", "
                        'PrecioConImpuesto
                        sSQLInsert = sSQLInsert & " precioconimpuesto =  " & readerDetalle.Item("precioconimpuesto") & ", "
                    Else
                        ' As in the update branch, a total of 4 and a salon price of 2.5 give
                        ' preciouni 10 and precioconimpuesto 2.5, and the tax is computed on 10.
                        Dim cantidad As Double = IIf(IsDBNull(readerDetalle.Item("total")), 0, readerDetalle.Item("total"))
                        Dim impuesto As Double = ObtenerValorImpuesto(impuestoIncluido, precioSalon * cantidad, readerDetalle.Item("tasaImpuesto"))
                        'PrecioUni
                        sSQLInsert = sSQLInsert & " preciouni = " & precioSalon * cantidad & ", "
                        'ImporteImpuesto
                        sSQLInsert = sSQLInsert & " importeimpuesto = " & impuesto & ", "
                        'PrecioConImpuesto
                        sSQLInsert = sSQLInsert & " precioconimpuesto =  " & precioSalon & ", "
                    End If

                Else
                    ' Without salon pricing, the stored price is used, less the tax when tax is
                    ' not included, and both tax amounts are copied as stored.
                    Dim precioSalon As Double = IIf(IsDBNull(readerDetalle.Item("preciouni")), 0, readerDetalle.Item("preciouni"))
                    If impuestoIncluido = False Then
                        precioSalon = precioSalon - (IIf(IsDBNull(readerDetalle.Item("importeimpuesto")), 0, readerDetalle.Item("importeimpuesto")))
                    End If
                    'PrecioUni
                    sSQLInsert = sSQLInsert & " preciouni = " & precioSalon & ", "
                    'ImporteImpuesto
                    sSQLInsert = sSQLInsert & " importeimpuesto = " & readerDetalle.Item("importeimpuesto") & ", "
                    'PrecioConImpuesto
                    sSQLInsert = sSQLInsert & " precioconimpuesto =  " & readerDetalle.Item("precioconimpuesto") & ", "
                End If

                'CodVtaCab
                sSQLInsert = sSQLInsert & "Codvtacab=" & numTicket & ", "
                'CodVta
                sSQLInsert = sSQLInsert & " CodVta = " & readerDetalle.Item("CodVta") & ", "
                ' termina is written here with the new row and set again by the UPDATE that
                ' follows the insert.
                sSQLInsert = sSQLInsert & " termina = '" & TextoConsulta(readerDetalle.Item("termina")) & "', "
                'CodFpago
                sSQLInsert = sSQLInsert & " CodFpago = " & readerDetalle.Item("CodFpago") & ", "
                'Total
                sSQLInsert = sSQLInsert & " total = " & readerDetalle.Item("total") & ", "
                'TasaImpuesto
                sSQLInsert = sSQLInsert & " tasaImpuesto = " & readerDetalle.Item("tasaImpuesto") & ", "
                'detalle
                sSQLInsert = sSQLInsert & " detalle = '" & TextoConsulta(readerDetalle.Item("detalle")) & "', "
                'codtar
                sSQLInsert = sSQLInsert & " codtar = " & readerDetalle.Item("codtar") & ", "
                'nomtar
                sSQLInsert = sSQLInsert & " nomtar = '" & TextoConsulta(readerDetalle.Item("nomtar")) & "', "
                'nombreImpuesto
                sSQLInsert = sSQLInsert & " nombreImpuesto = '" & TextoConsulta(readerDetalle.Item("nombreImpuesto")) & "', "
                'grams
                sSQLInsert = sSQLInsert & " grams = " & readerDetalle.Item("grams") & ", "
                'Usuario
                sSQLInsert = sSQLInsert & " Usuario = '" & TextoConsulta(readerDetalle.Item("Usuario")) & "', "
                'controlEditar
                sSQLInsert = sSQLInsert & " controlEditar = " & readerDetalle.Item("controlEditar") & ", "
                'nuevoEditado
                sSQLInsert = sSQLInsert & " nuevoEditado = " & readerDetalle.Item("nuevoEditado") & ", "
                'zona
                sSQLInsert = sSQLInsert & " zona = " & obtenerZonaXcodigo(readerDetalle.Item("codart")) & ", "
                ' The new row's zone comes from obtenerZonaXcodigo: 4 when the article's zone is
                ' null, 0 when no article matches the code.
                bd.Insert_BD_Local("detallefacturatemp", sSQLInsert, "", False, "")

                ' This is the same termina update as in the update branch, so both paths end with
                ' it.
                bd.GrabacionBD("UPDATE detallefacturatemp SET termina='" & readerDetalle.Item("termina").ToString.Replace("'", "''") & "' where Codvtacab=" & readerDetalle.Item("Codvtacab") & " and Codart='" & readerDetalle.Item("codart").ToString.Replace("'", "''") & "'")
            End If
            ' The article reader is closed once per detail row. The outer reader stays open until
            ' every row has been handled.
            tableReaderTemp.Close()
        Loop
        readerDetalle.Close()

    End Sub

End Class
