Imports UtilidadesNet
Imports FireSharp.Response
Imports System.Data.SqlClient
Partial Public Class ProcesarComanda

#Region "detallefacturatemp"

    ''' <summary>
    ''' Merges the comanda lines of one table into detallefacturatemp. Each line either updates the
    ''' invoice rows that already hold its product at the same unit price or is inserted as a new
    ''' row. Either way, rows of that product on the table that belong to another comanda line are
    ''' then deleted. codSalon is used only when PERMITIR_SELECCION_CAMARERO_COMANDA is on, and
    ''' impuestoIncluido decides whether the comanda price is kept as is or reduced by its tax
    ''' percentage.
    ''' </summary>
    Public Sub ActualizarDetalleFacturaTemp(codMesa As Long, codSalon As Long, impuestoIncluido As Boolean)
        'obtener las lineas desde detallecomandatemp
        Dim drDetalleComandaTemp As DataTableReader = GFunciones.ConsultaBD_DataTableReader("SELECT * FROM detallecomandatemp WHERE codmesa = " & codMesa)

        ' Rows are handled one at a time and each one can delete rows written earlier in this
        ' loop, so a later comanda line with the same product code can remove invoice rows made
        ' for an earlier one.
        While drDetalleComandaTemp.Read()

            ' The sale number is looked up again for every line, always from the same table code.
            Dim numventa As Long = obtenernumventaCabecera(codMesa)
            ' Existing rows are found by unit price, sale, product code and table. Any decimal
            ' comma in the price text is turned into a dot, so 2,5 becomes '2.5' before it is
            ' compared with the stored value.
            Dim consulta As String = "SELECT * FROM detallefacturatemp WHERE ImporteSinIVADetalleFacturaTemp = '" & drDetalleComandaTemp.Item("precio").ToString().Replace(",", ".") & "' AND numventadetallefacturatemp = '" & numventa & "' AND idallineadtallefactemp = '" & drDetalleComandaTemp.Item("codigo") & "'" & " AND idmesadetallefacturatemp = " & drDetalleComandaTemp.Item("codmesa")
            If PERMITIR_SELECCION_CAMARERO_COMANDA Then
                ' A result of -1 is treated as no salon price; any other value replaces the
                ' comanda price in the lookup.
                Dim precioSalon As Double = ObtenerPrecioSalon(drDetalleComandaTemp.Item("codigo"), codSalon)
                If precioSalon > -1 Then
                    consulta = "SELECT * FROM detallefacturatemp WHERE ImporteSinIVADetalleFacturaTemp = '" & precioSalon.ToString().Replace(",", ".") & "' AND numventadetallefacturatemp = '" & numventa & "' AND idallineadtallefactemp = '" & drDetalleComandaTemp.Item("codigo") & "'" & " AND idmesadetallefacturatemp = " & drDetalleComandaTemp.Item("codmesa")
                End If
            End If
            If Not impuestoIncluido Then
                ' Without included tax the lookup uses the net unit price, price / (1 + percentage
                ' / 100): a price of 12.5 at 25 gives 10. This replaces any salon-price query
                ' chosen above.
                Dim precioSinImp As Double = drDetalleComandaTemp.Item("precio") / (1 + drDetalleComandaTemp.Item("porcentaje") / 100)
                ' ACTUALIZAMOS SI EXISTE
                consulta = "SELECT * FROM detallefacturatemp WHERE ImporteSinIVADetalleFacturaTemp = '" & precioSinImp.ToString().Replace(",", ".") & "' AND numventadetallefacturatemp = '" & numventa & "' AND idallineadtallefactemp = '" & drDetalleComandaTemp.Item("codigo") & "'" & " AND idmesadetallefacturatemp = " & drDetalleComandaTemp.Item("codmesa")
                If PERMITIR_SELECCION_CAMARERO_COMANDA Then
                    ' The query built here is the same as the one just above, so in this mode the
                    ' salon price never enters the lookup.
                    Dim precioSalon As Double = ObtenerPrecioSalon(drDetalleComandaTemp.Item("codigo"), codSalon)
                    If precioSalon > -1 Then
                        consulta = "SELECT * FROM detallefacturatemp WHERE ImporteSinIVADetalleFacturaTemp = '" & precioSinImp.ToString().Replace(",", ".") & "' AND numventadetallefacturatemp = '" & numventa & "' AND idallineadtallefactemp = '" & drDetalleComandaTemp.Item("codigo") & "'" & " AND idmesadetallefacturatemp = " & drDetalleComandaTemp.Item("codmesa")
                    End If
                End If
            End If

            ' Any match is enough to take the update path; only the first returned row is read.
            Dim rdoFacturaTemp As DataTableReader = GFunciones.ConsultaBD_DataTableReader(consulta)

            If rdoFacturaTemp.Read Then
                Dim qry As String
                ' On the update path the price fields are rebuilt from the comanda row, so the
                ' stored amounts and quantity are replaced, not added to.
                If PERMITIR_SELECCION_CAMARERO_COMANDA Then
                    'Se Actualiza Campos de Unidades, total y ImporteSinIVA del DetalleFacturaTemp   
                    Dim precioSalon As Double = ObtenerPrecioSalon(drDetalleComandaTemp.Item("codigo"), codSalon)
                    ' The salon price is fetched again rather than reused from the lookup; -1
                    ' again means none.
                    If precioSalon = -1 Then
                        If impuestoIncluido Then
                            ' With tax included, UnidadesDetalleFacturaTemp receives the line
                            ' amount (price × quantity, nulls read as 0) and Total receives the
                            ' quantity, while ImporteSinIVADetalleFacturaTemp keeps its stored
                            ' value. A price of 2.5 and a quantity of 4 store 10 and 4.
                            Dim prec As Double = If(IsDBNull(drDetalleComandaTemp.Item("precio")), 0, drDetalleComandaTemp.Item("precio")) * If(IsDBNull(drDetalleComandaTemp.Item("cantidad")), 0, drDetalleComandaTemp.Item("cantidad"))
                            Dim importeIva As Double = ObtenerValorImpuesto(impuestoIncluido, prec, drDetalleComandaTemp.Item("porcentaje"))
                            qry = "UnidadesDetalleFacturaTemp = '" & prec.ToString().Replace(",", ".") & "', "
                            qry = qry & "Total = '" & If(IsDBNull(drDetalleComandaTemp.Item("cantidad")), 0, drDetalleComandaTemp.Item("cantidad")) & "', "
                            qry += "ImporteIvaDetalleFacturaTemp = '" & importeIva.ToString().Replace(",", ".") & "', "
                        Else
                            ' Here precio holds the quantity and porcentaje holds the net unit
                            ' price, and the line amount is their product. A price of 12.5, tax 25
                            ' and quantity 3 store 30 as the amount, 3 as Total and 10 as the net
                            ' unit price.
                            Dim precio As Double = drDetalleComandaTemp.Item("cantidad")
                            Dim porcentaje As Double = drDetalleComandaTemp.Item("precio") / (1 + drDetalleComandaTemp.Item("porcentaje") / 100)
                            Dim importeNoSinIva = porcentaje * precio
                            Dim importeIva As Double = ObtenerValorImpuesto(impuestoIncluido, importeNoSinIva, drDetalleComandaTemp.Item("porcentaje"))
                            qry = "UnidadesDetalleFacturaTemp = '" & importeNoSinIva.ToString().Replace(",", ".") & "', "
                            qry += "Total = '" & precio & "', "
                            qry += "ImporteIvaDetalleFacturaTemp = '" & importeIva.ToString().Replace(",", ".") & "', "
                            qry += "ImporteSinIVADetalleFacturaTemp = '" & porcentaje.ToString().Replace(",", ".") & "', "
                        End If
                    Else
                        If impuestoIncluido Then
                            Dim cantidad As Double = If(IsDBNull(drDetalleComandaTemp.Item("cantidad")), 0, drDetalleComandaTemp.Item("cantidad"))
                            ' With a salon price and tax included, both the line amount and the
                            ' net unit price come from the salon price, not the comanda price.
                            Dim ImporteIva As Double = ObtenerValorImpuesto(impuestoIncluido, precioSalon * cantidad, drDetalleComandaTemp.Item("porcentaje"))
                            qry = "UnidadesDetalleFacturaTemp = '" & (precioSalon * cantidad).ToString().Replace(",", ".") & "', "
                            qry = qry & "Total = '" & If(IsDBNull(drDetalleComandaTemp.Item("cantidad")), 0, drDetalleComandaTemp.Item("cantidad")) & "', "
                            qry += "ImporteIvaDetalleFacturaTemp = '" & ImporteIva.ToString().Replace(",", ".") & "', "
                            qry += "ImporteSinIVADetalleFacturaTemp = '" & precioSalon.ToString().Replace(",", ".") & "', "
                        Else
                            ' Without included tax the salon price is ignored, and the same net
                            ' calculation as above is applied to the comanda price.
                            Dim porc As Double = drDetalleComandaTemp.Item("cantidad")
                            Dim porcentaje As Double = drDetalleComandaTemp.Item("precio") / (1 + drDetalleComandaTemp.Item("porcentaje") / 100)
                            Dim cant As Double = porcentaje * porc
                            Dim ImporteIva As Double = ObtenerValorImpuesto(impuestoIncluido, cant, drDetalleComandaTemp.Item("porcentaje"))
                            qry = "UnidadesDetalleFacturaTemp = '" & cant.ToString().Replace(",", ".") & "', "
                            qry += "Total = '" & porc & "', "
                            qry += "ImporteIvaDetalleFacturaTemp = '" & ImporteIva.ToString().Replace(",", ".") & "', "
                            qry += "ImporteSinIVADetalleFacturaTemp = '" & porcentaje.ToString().Replace(",", ".") & "', "
                        End If
                    End If
                Else
                    ' With the option off, the calculations match the no-salon-price branches
                    ' above.
                    If impuestoIncluido Then
                        Dim prec As Double = If(IsDBNull(drDetalleComandaTemp.Item("precio")), 0, drDetalleComandaTemp.Item("precio")) * If(IsDBNull(drDetalleComandaTemp.Item("cantidad")), 0, drDetalleComandaTemp.Item("cantidad"))
                        Dim importeIva As Double = ObtenerValorImpuesto(impuestoIncluido, prec, drDetalleComandaTemp.Item("porcentaje"))
                        qry = "UnidadesDetalleFacturaTemp = '" & prec.ToString().Replace(",", ".") & "', "
                        qry = qry & "Total = '" & If(IsDBNull(drDetalleComandaTemp.Item("cantidad")), 0, drDetalleComandaTemp.Item("cantidad")) & "', "
                        qry += "ImporteIvaDetalleFacturaTemp = '" & importeIva.ToString().Replace(",", ".") & "', "
                    Else
                        Dim precio As Double = drDetalleComandaTemp.Item("cantidad")
                        Dim porcentaje As Double = drDetalleComandaTemp.Item("precio") / (1 + drDetalleComandaTemp.Item("porcentaje") / 100)
                        Dim cant As Double = porcentaje * precio
                        Dim importeIva As Double = ObtenerValorImpuesto(impuestoIncluido, cant, drDetalleComandaTemp.Item("porcentaje"))
                        qry = "UnidadesDetalleFacturaTemp = '" & cant.ToString().Replace(",", ".") & "', "
                        qry += "Total = '" & precio & "', "
                        qry += "ImporteIvaDetalleFacturaTemp = '" & importeIva.ToString().Replace(",", ".") & "', "
                        qry += "ImporteSinIVADetalleFacturaTemp = '" & porcentaje.ToString().Replace(",", ".") & "', "
                    End If
                End If
                ' The update filters only by sale, product code and table, not by price, so every
                ' such row is rewritten with these amounts, not just the one that matched.
                Dim res As Integer = GFunciones.Update_BD_Local("detallefacturatemp", qry, "", False, "numventadetallefacturatemp = '" & numventa & "' AND idallineadtallefactemp = '" & drDetalleComandaTemp.Item("codigo") & "'" & " AND idmesadetallefacturatemp=" & drDetalleComandaTemp.Item("codmesa"), False, "", "", "", -1)
                ' Next, rows of this product on the table whose invoice line id differs from the
                ' comanda row's current line id are deleted. This filter does not include the sale
                ' number.
                Dim result = GFunciones.GrabacionBD("DELETE FROM detallefacturatemp WHERE idmesadetallefacturatemp = '" & drDetalleComandaTemp.Item("codmesa") & "' AND idlineadetallefacturatemp <> '" & drDetalleComandaTemp.Item("codcomandaactualdetallecomandatemp") & "' AND idallineadtallefactemp= '" & drDetalleComandaTemp.Item("codigo") & "'")
            Else
                'Se  Inserta Nuevo Registro en DetalleFacturaTemp   
                Dim sql As String = ""

                ' The new row takes the comanda row's current line id, which is the id that the
                ' update path's delete keeps.
                sql = "idallineadtallefactemp = '" & drDetalleComandaTemp.Item("codigo") & "', "
                sql += "idlineadetallefacturatemp = '" & drDetalleComandaTemp.Item("codcomandaactualdetallecomandatemp") & "', "
                ' The insert repeats the update path's branching on the option, the salon price
                ' and the tax mode, but writes different fields in each case.
                If PERMITIR_SELECCION_CAMARERO_COMANDA Then
                    Dim precioSalon As Double = ObtenerPrecioSalon(drDetalleComandaTemp.Item("codigo"), codSalon)
                    If precioSalon = -1 Then
                        If impuestoIncluido Then
                            ' With tax included and no salon price, the comanda price is stored as
                            ' both unit price and net price, tax is computed on price × quantity,
                            ' and no line amount is written.
                            Dim prec As Double = If(IsDBNull(drDetalleComandaTemp.Item("precio")), 0, drDetalleComandaTemp.Item("precio"))
                            Dim ImporteIva As Double = ObtenerValorImpuesto(impuestoIncluido, prec * If(IsDBNull(drDetalleComandaTemp.Item("cantidad")), 0, drDetalleComandaTemp.Item("cantidad")), drDetalleComandaTemp.Item("porcentaje"))
                            ' si impuesto incluido el importe sin iva es el mismo que el precio
                            sql += "PrecioUnitarioDetalleFacturaTemp = '" & (prec).ToString().Replace(",", ".") & "', "
                            sql += "ImporteIvaDetalleFacturaTemp = '" & ImporteIva.ToString().Replace(",", ".") & "', "
                            sql += "ImporteSinIVADetalleFacturaTemp = '" & drDetalleComandaTemp.Item("precio").ToString().Replace(",", ".") & "', "
                        Else
                            ' Without included tax, only the line amount, net unit price and tax
                            ' are written; PrecioUnitarioDetalleFacturaTemp is not set.
                            Dim precio As Double = drDetalleComandaTemp.Item("cantidad")
                            Dim porcentaje As Double = drDetalleComandaTemp.Item("precio") / (1 + drDetalleComandaTemp.Item("porcentaje") / 100)
                            Dim cant As Double = porcentaje * precio
                            Dim importeIva As Double = ObtenerValorImpuesto(impuestoIncluido, cant, drDetalleComandaTemp.Item("porcentaje"))
                            sql += "UnidadesDetalleFacturaTemp = '" & (cant).ToString().Replace(",", ".") & "', "
                            sql += "ImporteSinIVADetalleFacturaTemp = '" & porcentaje.ToString().Replace(",", ".") & "', "
                            sql += "ImporteIvaDetalleFacturaTemp = '" & importeIva.ToString().Replace(",", ".") & "', "
                        End If
                    Else
                        If impuestoIncluido Then
                            Dim cantidad As Double = If(IsDBNull(drDetalleComandaTemp.Item("cantidad")), 0, drDetalleComandaTemp.Item("cantidad"))
                            ' A salon price fills both the unit price and the net price, with tax
                            ' computed on salon price × quantity.
                            Dim ImporteIva As Double = ObtenerValorImpuesto(impuestoIncluido, precioSalon * cantidad, drDetalleComandaTemp.Item("porcentaje"))
                            sql += "PrecioUnitarioDetalleFacturaTemp = '" & precioSalon.ToString().Replace(",", ".") & "', "
                            sql += "ImporteIvaDetalleFacturaTemp = '" & ImporteIva.ToString().Replace(",", ".") & "', "
                            sql += "ImporteSinIVADetalleFacturaTemp = '" & precioSalon.ToString().Replace(",", ".") & "', "
                        Else
                            ' As on the update path, the salon price plays no part when tax is not
                            ' included.
                            Dim precio As Double = drDetalleComandaTemp.Item("cantidad")
                            Dim porcentaje As Double = drDetalleComandaTemp.Item("precio") / (1 + drDetalleComandaTemp.Item("porcentaje") / 100)
                            Dim cant As Double = porcentaje * precio
                            Dim importeIva As Double = ObtenerValorImpuesto(impuestoIncluido, cant, drDetalleComandaTemp.Item("porcentaje"))
                            sql += "UnidadesDetalleFacturaTemp = '" & (cant).ToString().Replace(",", ".") & "', "
                            sql += "ImporteSinIVADetalleFacturaTemp = '" & porcentaje.ToString().Replace(",", ".") & "', "
                            sql += "ImporteIvaDetalleFacturaTemp = '" & importeIva.ToString().Replace(",", ".") & "', "
                        End If
                    End If
                Else
                    If impuestoIncluido Then
                        Dim prec As Double = If(IsDBNull(drDetalleComandaTemp.Item("precio")), 0, drDetalleComandaTemp.Item("precio"))
                        Dim ImporteIva As Double = ObtenerValorImpuesto(impuestoIncluido, prec * If(IsDBNull(drDetalleComandaTemp.Item("cantidad")), 0, drDetalleComandaTemp.Item("cantidad")), drDetalleComandaTemp.Item("porcentaje"))
                        ' si impuesto incluido el importe sin iva es el mismo que el precio
                        sql += "PrecioUnitarioDetalleFacturaTemp = '" & prec.ToString().Replace(",", ".") & "', "
                        sql += "ImporteIvaDetalleFacturaTemp = '" & ImporteIva.ToString().Replace(",", ".") & "', "
                        sql += "ImporteSinIVADetalleFacturaTemp = '" & drDetalleComandaTemp.Item("precio").ToString().Replace(",", ".") & "', "
                    Else
                        Dim precio As Double = drDetalleComandaTemp.Item("cantidad")
                        Dim porcentaje As Double = drDetalleComandaTemp.Item("precio") / (1 + drDetalleComandaTemp.Item("porcentaje") / 100)
                        Dim cant As Double = porcentaje * precio
                        Dim importeIva As Double = ObtenerValorImpuesto(impuestoIncluido, cant, drDetalleComandaTemp.Item("porcentaje"))
                        sql += "UnidadesDetalleFacturaTemp = '" & (cant).ToString().Replace(",", ".") & "', "
                        sql += "ImporteSinIVADetalleFacturaTemp = '" & porcentaje.ToString().Replace(",", ".") & "', "
                        sql += "ImporteIvaDetalleFacturaTemp = '" & importeIva.ToString().Replace(",", ".") & "', "
                    End If
                End If
                ' The fields below are written on every insert, copied from the comanda row
                ' whichever price branch ran.
                sql += "numventadetallefacturatemp = '" & numventa & "', "
                sql += "idalineascomandadetallefacturatemp = '" & drDetalleComandaTemp.Item("idlineacomanda") & "', "
                sql += "idmesadetallefacturatemp = '" & drDetalleComandaTemp.Item("codmesa") & "', "
                sql += "ivadetallefacturatemp = '" & drDetalleComandaTemp.Item("iva") & "', "
                ' Total holds the quantity, as on the update path.
                sql += "Total = '" & drDetalleComandaTemp.Item("cantidad") & "', "
                sql += "porcentajeivadetallefacturatemp = '" & drDetalleComandaTemp.Item("porcentaje") & "', "
                ' Single quotes in the description, and in the notes below, are doubled so the
                ' text stays inside its SQL literal.
                sql += "Descripcion = '" & Replace(drDetalleComandaTemp.Item("descripcion").ToString, "'", "''") & "', "
                sql += "Servido = '" & drDetalleComandaTemp.Item("servido") & "', "
                sql += "codigoclientedetallefacturatemp = '" & drDetalleComandaTemp.Item("codigocliente") & "', "
                sql += "camarerodetallefacturatemp = '" & drDetalleComandaTemp.Item("camarero") & "', "
                sql += "comensalesdetallefacturatemp = '" & drDetalleComandaTemp.Item("comensales") & "', "
                sql += "observacionesdetallefacturatemp = '" & Replace(drDetalleComandaTemp.Item("observaciones").ToString, "'", "''") & "', "
                sql += "horadetallefacturatemp = '" & drDetalleComandaTemp.Item("hora") & "', "
                sql += "fechadetallefacturatemp = '" & drDetalleComandaTemp.Item("fecha") & "', "
                ' The zone is looked up from the product code, not copied from the comanda row.
                sql += "zonadetallefacturatemp = '" & obtenerZonaXcodigo(drDetalleComandaTemp.Item("codigo")) & "', "

                GFunciones.Insert_BD_Local("detallefacturatemp", sql, "", False, "")
                ' After the insert, rows of this product on the table from any other comanda line
                ' are deleted, again without filtering by sale. This delete keys on
                ' idalineascomandadetallefacturatemp, a different column than the one the update
                ' path's delete uses.
                Dim result = GFunciones.GrabacionBD("DELETE FROM detallefacturatemp WHERE idmesadetallefacturatemp = '" & drDetalleComandaTemp.Item("codmesa") & "' AND idalineascomandadetallefacturatemp <> '" & drDetalleComandaTemp.Item("idlineacomanda") & "' AND idallineadtallefactemp = '" & drDetalleComandaTemp.Item("codigo") & "'")
            End If
            ' The lookup reader is closed on each pass, before the next comanda line is read.
            rdoFacturaTemp.Close()
        End While
        ' The comanda reader is closed only after every line of the table has been merged.
        drDetalleComandaTemp.Close()
    End Sub

#End Region

End Class
