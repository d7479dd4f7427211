Partial Public Class ComprobarComandas


    Public Sub ActualizarDetalleFacturaTemp(ByVal codMesa As Long, ByVal codSalon As Long, impuestoIncluido As Boolean)
        Dim tableReaderTemp As DataTableReader
        Dim DataTableReader As DataTableReader = bd.ConsultaBD_DataTableReader("SELECT * FROM detallefacturatemp where codvtacab = " & codMesa)
        Do While DataTableReader.Read = True
            Dim numTicket As Long = obtenernumventaCabecera(codMesa)
            Dim sql As String = "SELECT * FROM articulo WHERE codart = '" & DataTableReader.Item("codart").ToString.Replace("'", "''") & "' and numvta = " & numTicket & " and Codart='" & DataTableReader.Item("codart").ToString.Replace("'", "''") & "'"

            If preciosSalones = True Then
                Dim precioSalon As Double = ObtenerPrecioSalon(DataTableReader.Item("codart"), codSalon)
                If precioSalon > -1 Then
                    sql = "SELECT * FROM articulo WHERE codart = '" & DataTableReader.Item("codart").ToString.Replace("'", "''") & "' and numvta = " & numTicket & " and Codart='" & DataTableReader.Item("codart").ToString.Replace("'", "''") & "'"
                End If
            End If
            tableReaderTemp = bd.ConsultaBD_DataTableReader(sql)
            If tableReaderTemp.Read = True Then
                Dim strUpdate As String
                If preciosSalones = True Then
                    Dim precioSalon As Double = ObtenerPrecioSalon(tableReaderTemp.Item("codart"), codSalon)
                    If precioSalon = -1 Then
                        precioSalon = IIf(IsDBNull(DataTableReader.Item("preciouni")), 0, DataTableReader.Item("preciouni"))
                        If impuestoIncluido = False Then
                            precioSalon = precioSalon - (IIf(IsDBNull(DataTableReader.Item("importeimpuesto")), 0, DataTableReader.Item("importeimpuesto")))
                        End If
                        'PrecioUni
                        strUpdate = "preciouni = " & precioSalon & ", "
                        'Total
                        strUpdate = strUpdate & " total = " & (IIf(IsDBNull(DataTableReader.Item("total")), 0, DataTableReader.Item("total"))) & ", "
                        'ImporteImpuesto
                        strUpdate = strUpdate & " importeimpuesto = " & (IIf(IsDBNull(DataTableReader.Item("importeimpuesto")), 0, DataTableReader.Item("importeimpuesto"))) & ", "
                    Else
                        Dim cantidad As Double = IIf(IsDBNull(DataTableReader.Item("total")), 0, DataTableReader.Item("total"))
                        Dim impuesto As Double = ObtenerValorImpuesto(impuestoIncluido, precioSalon * cantidad, DataTableReader.Item("tasaImpuesto"))
                        'PrecioUni
                        strUpdate = "preciouni = " & precioSalon * cantidad & ", "
                        'Total
                        strUpdate = strUpdate & " total = " & IIf(IsDBNull(DataTableReader.Item("total")), 0, DataTableReader.Item("total")) & ", "
                        'ImporteImpuesto
                        strUpdate = strUpdate & " importeimpuesto = " & impuesto & ", "
                        'PrecioConImpuesto
                        strUpdate = strUpdate & " precioconimpuesto =  " & precioSalon & ", "
                    End If

                Else
                    Dim precioSalon As Double = IIf(IsDBNull(DataTableReader.Item("preciouni")), 0, DataTableReader.Item("preciouni"))
                    If impuestoIncluido = False Then
                        precioSalon = precioSalon - (IIf(IsDBNull(DataTableReader.Item("importeimpuesto")), 0, DataTableReader.Item("importeimpuesto")))
                    End If
                    'PrecioUni
                    strUpdate = "preciouni = " & precioSalon & ", "
                    'Total
                    strUpdate = strUpdate & " total = " & IIf(IsDBNull(DataTableReader.Item("total")), 0, DataTableReader.Item("total")) & ", "
                    'ImporteImpuesto
                    strUpdate = strUpdate & " importeimpuesto = " & IIf(IsDBNull(DataTableReader.Item("importeimpuesto")), 0, DataTableReader.Item("importeimpuesto")) & ", "
                End If

                bd.Update_BD_Local("detallefacturatemp", strUpdate, "", False, "Codvtacab=" & numTicket & " and Codart='" & DataTableReader.Item("codart").ToString.Replace("'", "''") & "'", False, "", "", "", -1)

                'Update a la base de datos remota
                bd.GrabacionBD("UPDATE detallefacturatemp SET termina='" & DataTableReader.Item("termina").ToString.Replace("'", "''") & "' where Codvtacab=" & DataTableReader.Item("Codvtacab") & " and Codart='" & DataTableReader.Item("codart").ToString.Replace("'", "''") & "'")

            Else
                'realizar insert
                Dim sSQLInsert As String = ""
                sSQLInsert = "codart = '" & TextoConsulta(DataTableReader.Item("codart")) & "', "
                sSQLInsert = sSQLInsert & " Tipo = " & DataTableReader.Item("Tipo") & ", "
                If preciosSalones = True Then
                    Dim precioSalon As Double = ObtenerPrecioSalon(DataTableReader.Item("codart"), codSalon)
                    If precioSalon = -1 Then
                        precioSalon = IIf(IsDBNull(DataTableReader.Item("preciouni")), 0, DataTableReader.Item("preciouni"))
                        If impuestoIncluido = False Then
                            precioSalon = precioSalon - (IIf(IsDBNull(DataTableReader.Item("importeimpuesto")), 0, DataTableReader.Item("importeimpuesto")))
                        End If
                        'PrecioUni
                        sSQLInsert = sSQLInsert & " preciouni = " & precioSalon & ", "
                        'ImporteImpuesto
                        sSQLInsert = sSQLInsert & " importeimpuesto = " & DataTableReader.Item("importeimpuesto") & ", "
                        'PrecioConImpuesto
                        sSQLInsert = sSQLInsert & " precioconimpuesto =  " & DataTableReader.Item("precioconimpuesto") & ", "
                    Else
                        Dim cantidad As Double = IIf(IsDBNull(DataTableReader.Item("total")), 0, DataTableReader.Item("total"))
                        Dim impuesto As Double = ObtenerValorImpuesto(impuestoIncluido, precioSalon * cantidad, DataTableReader.Item("tasaImpuesto"))
                        'PrecioUni
                        sSQLInsert = sSQLInsert & " preciouni = " & precioSalon * cantidad & ", "
                        'ImporteImpuesto
                        sSQLInsert = sSQLInsert & " importeimpuesto = " & impuesto & ", "
                        'PrecioConImpuesto
                        sSQLInsert = sSQLInsert & " precioconimpuesto =  " & precioSalon & ", "
                    End If

                Else
                    Dim precioSalon As Double = IIf(IsDBNull(DataTableReader.Item("preciouni")), 0, DataTableReader.Item("preciouni"))
                    If impuestoIncluido = False Then
                        precioSalon = precioSalon - (IIf(IsDBNull(DataTableReader.Item("importeimpuesto")), 0, DataTableReader.Item("importeimpuesto")))
                    End If
                    'PrecioUni
                    sSQLInsert = sSQLInsert & " preciouni = " & precioSalon & ", "
                    'ImporteImpuesto
                    sSQLInsert = sSQLInsert & " importeimpuesto = " & DataTableReader.Item("importeimpuesto") & ", "
                    'PrecioConImpuesto
                    sSQLInsert = sSQLInsert & " precioconimpuesto =  " & DataTableReader.Item("precioconimpuesto") & ", "
                End If

                'CodVtaCab
                sSQLInsert = sSQLInsert & "Codvtacab=" & numTicket & ", "
                'CodVta
                sSQLInsert = sSQLInsert & " CodVta = " & DataTableReader.Item("CodVta") & ", "
                sSQLInsert = sSQLInsert & " termina = '" & TextoConsulta(DataTableReader.Item("termina")) & "', "
                'CodFpago
                sSQLInsert = sSQLInsert & " CodFpago = " & DataTableReader.Item("CodFpago") & ", "
                'Total
                sSQLInsert = sSQLInsert & " total = " & DataTableReader.Item("total") & ", "
                'TasaImpuesto
                sSQLInsert = sSQLInsert & " tasaImpuesto = " & DataTableReader.Item("tasaImpuesto") & ", "
                'detalle
                sSQLInsert = sSQLInsert & " detalle = '" & TextoConsulta(DataTableReader.Item("detalle")) & "', "
                'codtar
                sSQLInsert = sSQLInsert & " codtar = " & DataTableReader.Item("codtar") & ", "
                'nomtar
                sSQLInsert = sSQLInsert & " nomtar = '" & TextoConsulta(DataTableReader.Item("nomtar")) & "', "
                'nombreImpuesto
                sSQLInsert = sSQLInsert & " nombreImpuesto = '" & TextoConsulta(DataTableReader.Item("nombreImpuesto")) & "', "
                'grams
                sSQLInsert = sSQLInsert & " grams = " & DataTableReader.Item("grams") & ", "
                'Usuario
                sSQLInsert = sSQLInsert & " Usuario = '" & TextoConsulta(DataTableReader.Item("Usuario")) & "', "
                'controlEditar
                sSQLInsert = sSQLInsert & " controlEditar = " & DataTableReader.Item("controlEditar") & ", "
                'nuevoEditado
                sSQLInsert = sSQLInsert & " nuevoEditado = " & DataTableReader.Item("nuevoEditado") & ", "
                'zona
                sSQLInsert = sSQLInsert & " zona = " & obtenerZonaXcodigo(DataTableReader.Item("codart")) & ", "
                bd.Insert_BD_Local("detallefacturatemp", sSQLInsert, "", False, "")

                bd.GrabacionBD("UPDATE detallefacturatemp SET termina='" & DataTableReader.Item("termina").ToString.Replace("'", "''") & "' where Codvtacab=" & DataTableReader.Item("Codvtacab") & " and Codart='" & DataTableReader.Item("codart").ToString.Replace("'", "''") & "'")
            End If
            tableReaderTemp.Close()
        Loop
        DataTableReader.Close()

    End Sub

End Class
