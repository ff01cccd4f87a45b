Imports UtilidadesNet
Partial Public Class ComprobarComandas

    ''' <summary>
    ''' Handles each temporalTeclasEspeciales_PedidoMovil2 row of table codMesa. It finds the open
    ''' sale number, then either updates the matching DetalleFactura line or inserts an
    ''' ArticuloPersonalizado2 row, and finally stamps the source row as synchronized. When
    ''' usarPreciosSalonesMesas is set, codSalon selects salon prices. impuestoIncluido says whether
    ''' pvp already contains tax. ActualizarCabeceraFacturaTemp calls this with NVenta, codEmp and
    ''' imprimir.
    ''' </summary>
    Public Sub ActualizarDetalleFacturaTemp(codMesa As Long, codSalon As Long, impuestoIncluido As Boolean)

        Dim DTRDetalleFacturaTemporal As DataTableReader = ConsultaBD_DataTableReader("SELECT * FROM temporalTeclasEspeciales_PedidoMovil2 WHERE codComandaCab = " & codMesa)
        While DTRDetalleFacturaTemporal.Read()
            ' Looked up again for each row. When the table has no TICKETS_TEMP_CABECERA row this
            ' is -1, and the lookup then searches numventa=-1.
            Dim numventa As Long = obtenernumventaCabecera(codMesa)
            Dim consulta As String = "SELECT * FROM DetalleFactura Where codArticulo='" & DTRDetalleFacturaTemporal.Item("codigoArticulo").ToString.Replace("'", "''") & "' and numventa=" & numventa & " and codComanda='" & DTRDetalleFacturaTemporal.Item("referencia").ToString.Replace("'", "''") & "'"

            If usarPreciosSalonesMesas Then
                Dim precioCajaSalon As Double = ObtenerPrecioSalon(DTRDetalleFacturaTemporal.Item("referencia"), codSalon)
                If precioCajaSalon > -1 Then
                    consulta = "SELECT * FROM DetalleFactura Where codArticulo='" & DTRDetalleFacturaTemporal.Item("codigoArticulo").ToString.Replace("'", "''") & "' and numventa=" & numventa & " and codComanda='" & DTRDetalleFacturaTemporal.Item("referencia").ToString.Replace("'", "''") & "'"
                End If
            End If

            Dim DTRDetalleFactura As DataTableReader = ConsultaBD_DataTableReader(consulta)
            ' Only the first matching DetalleFactura row is read. The update below, though,
            ' targets every row sharing this numventa and codComanda.
            If DTRDetalleFactura.Read() Then
                'Actualizar registro
                Dim consCorreccion As String
                If usarPreciosSalonesMesas Then
                    Dim precioCajaSalon As Double = ObtenerPrecioSalon(DTRDetalleFactura.Item("referencia"), codSalon)
                    ' With no salon price the amount falls back to pvp. When tax is not included,
                    ' the impuesto column is subtracted, so pvp 12.10 with impuesto 2.10 gives 10.
                    ' Units are not multiplied in this path.
                    If precioCajaSalon = -1 Then
                        precioCajaSalon = IIf(IsDBNull(DTRDetalleFacturaTemporal("pvp")), 0, DTRDetalleFacturaTemporal("pvp"))
                        If Not impuestoIncluido Then precioCajaSalon -= IIf(IsDBNull(DTRDetalleFacturaTemporal("impuesto")), 0, DTRDetalleFacturaTemporal("impuesto"))

                        ' Replacing the comma keeps a point decimal in the SQL whatever the
                        ' culture, so 10,5 is written as 10.5.
                        consCorreccion = "cantidad=" & precioCajaSalon.ToString.Replace(",", ".") & ","
                        consCorreccion &= "unidades=" & IIf(IsDBNull(DTRDetalleFacturaTemporal("unidades")), 0, DTRDetalleFacturaTemporal("unidades")) & ","
                        consCorreccion &= "impuestoImporte=" & IIf(IsDBNull(DTRDetalleFacturaTemporal("impuesto")), 0, DTRDetalleFacturaTemporal("impuesto")).ToString.Replace(",", ".") & ","
                    Else
                        ' With a salon price, cantidad is price × units. The tax comes from
                        ' ObtenerValorImpuesto, which reads the impuesto column as a percentage
                        ' rate. For example, 5 × 3 = 15 at rate 10 with tax included gives 15 −
                        ' 15/1.1 = 1.364. Among the update branches, only this one sets
                        ' precioVentaNeto.
                        Dim unidades As Double = IIf(IsDBNull(DTRDetalleFacturaTemporal("unidades")), 0, DTRDetalleFacturaTemporal("unidades"))
                        Dim impuesto As Double = ObtenerValorImpuesto(impuestoIncluido, precioCajaSalon * unidades, DTRDetalleFacturaTemporal("impuesto"))
                        consCorreccion = "cantidad=" & (precioCajaSalon * unidades).ToString.Replace(",", ".") & ","
                        consCorreccion &= "unidades=" & IIf(IsDBNull(DTRDetalleFacturaTemporal("unidades")), 0, DTRDetalleFacturaTemporal("unidades")) & ","
                        consCorreccion &= "impuestoImporte=" & impuesto.ToString.Replace(",", ".") & ","
                        consCorreccion &= "precioVentaNeto=" & precioCajaSalon.ToString.Replace(",", ".") & ","
                    End If
                Else
                    ' Without salon prices, the amount is pvp, less the impuesto column when tax
                    ' is not included.
                    Dim precioCajaSalon As Double = IIf(IsDBNull(DTRDetalleFacturaTemporal("pvp")), 0, DTRDetalleFacturaTemporal("pvp"))
                    If Not impuestoIncluido Then precioCajaSalon -= IIf(IsDBNull(DTRDetalleFacturaTemporal("impuesto")), 0, DTRDetalleFacturaTemporal("impuesto"))

                    consCorreccion = "cantidad=" & precioCajaSalon.ToString.Replace(",", ".") & ","
                    consCorreccion &= "unidades=" & IIf(IsDBNull(DTRDetalleFacturaTemporal("unidades")), 0, DTRDetalleFacturaTemporal("unidades")) & ","
                    consCorreccion &= "impuestoImporte=" & IIf(IsDBNull(DTRDetalleFacturaTemporal("impuesto")), 0, DTRDetalleFacturaTemporal("impuesto")).ToString.Replace(",", ".") & ","
                End If

                Update_BD_Local("DetalleFactura", consCorreccion, "", False, "numventa=" & numventa & " and codComanda='" & DTRDetalleFacturaTemporal.Item("referencia").ToString.Replace("'", "''") & "'", False, "", "", "", -1)
                ' Uses the database server's clock, through getdate(), to mark the source row. The
                ' row is matched by article, sale and referencia.
                GrabacionBD("update temporalTeclasEspeciales_PedidoMovil2 set fechaSincronizacion=getdate() where codigoArticulo='" & DTRDetalleFacturaTemporal.Item("codigoArticulo").ToString.Replace("'", "''") & "' and numventa=" & DTRDetalleFacturaTemporal.Item("numventa") & " and referencia='" & DTRDetalleFacturaTemporal.Item("referencia").ToString.Replace("'", "''") & "'")
            Else

                ' Builds the new row as col=value pairs. Text columns are quoted with doubled
                ' apostrophes, and numeric and date columns are spliced in raw.
                Dim descripcionArticulo = ""
                descripcionArticulo = "codArticulo=" & DTRDetalleFacturaTemporal.Item("referencia") & ","
                descripcionArticulo &= "descripcionArticulo='" & Replace(DTRDetalleFacturaTemporal.Item("descripcionArticulo").ToString, "'", "''") & "',"

                If usarPreciosSalonesMesas Then
                    Dim precioCajaSalon As Double = ObtenerPrecioSalon(DTRDetalleFacturaTemporal.Item("referencia"), codSalon)
                    If precioCajaSalon = -1 Then
                        precioCajaSalon = IIf(IsDBNull(DTRDetalleFacturaTemporal("pvp")), 0, DTRDetalleFacturaTemporal("pvp"))
                        If Not impuestoIncluido Then precioCajaSalon -= IIf(IsDBNull(DTRDetalleFacturaTemporal("impuesto")), 0, DTRDetalleFacturaTemporal("impuesto"))
                        descripcionArticulo &= "cantidad=" & precioCajaSalon.ToString.Replace(",", ".") & ","
                        ' Here impuestoImporte copies the raw impuesto column rather than a
                        ' computed amount, and precioVentaNeto takes the same value as cantidad.
                        descripcionArticulo &= "impuestoImporte=" & DTRDetalleFacturaTemporal.Item("impuesto").ToString.Replace(",", ".") & ","
                        descripcionArticulo &= "precioVentaNeto=" & precioCajaSalon.ToString.Replace(",", ".") & ","
                    Else
                        Dim unidades As Double = IIf(IsDBNull(DTRDetalleFacturaTemporal("unidades")), 0, DTRDetalleFacturaTemporal("unidades"))
                        ' The same salon-price calculation as in the update branch: price × units,
                        ' with tax from ObtenerValorImpuesto.
                        Dim impuesto As Double = ObtenerValorImpuesto(impuestoIncluido, precioCajaSalon * unidades, DTRDetalleFacturaTemporal("impuesto"))
                        descripcionArticulo &= "cantidad=" & (precioCajaSalon * unidades).ToString.Replace(",", ".") & ","
                        descripcionArticulo &= "impuestoImporte=" & impuesto.ToString.Replace(",", ".") & ","
                        descripcionArticulo &= "precioVentaNeto=" & precioCajaSalon.ToString.Replace(",", ".") & ","
                    End If
                Else
                    Dim precioCajaSalon As Double = IIf(IsDBNull(DTRDetalleFacturaTemporal("pvp")), 0, DTRDetalleFacturaTemporal("pvp"))
                    If Not impuestoIncluido Then precioCajaSalon -= IIf(IsDBNull(DTRDetalleFacturaTemporal("impuesto")), 0, DTRDetalleFacturaTemporal("impuesto"))
                    descripcionArticulo &= "cantidad=" & precioCajaSalon.ToString.Replace(",", ".") & ","
                    descripcionArticulo &= "impuestoImporte=" & DTRDetalleFacturaTemporal.Item("impuesto").ToString.Replace(",", ".") & ","
                    descripcionArticulo &= "precioVentaNeto=" & precioCajaSalon.ToString.Replace(",", ".") & ","
                End If

                ' This is the open sale number from TICKETS_TEMP_CABECERA, not the numventa column
                ' of the source row.
                descripcionArticulo &= "numventa=" & numventa & ","
                descripcionArticulo &= "codMesa=" & DTRDetalleFacturaTemporal.Item("codMesa") & ","
                descripcionArticulo &= "codigoArticulo=" & DTRDetalleFacturaTemporal.Item("codigoArticulo") & ","
                descripcionArticulo &= "codSalon=" & DTRDetalleFacturaTemporal.Item("codSalon") & ","
                descripcionArticulo &= "unidades=" & DTRDetalleFacturaTemporal.Item("unidades") & ","
                descripcionArticulo &= "impuesto=" & DTRDetalleFacturaTemporal.Item("impuesto").ToString.Replace(",", ".") & ","
                descripcionArticulo &= "codCamarero=" & DTRDetalleFacturaTemporal.Item("codCamarero") & ","
                descripcionArticulo &= "fecha=" & DTRDetalleFacturaTemporal.Item("fecha") & ","
                descripcionArticulo &= "hora=" & DTRDetalleFacturaTemporal.Item("hora") & ","
                descripcionArticulo &= "observaciones='" & Replace(DTRDetalleFacturaTemporal.Item("observaciones").ToString, "'", "''") & "',"
                descripcionArticulo &= "codFamilia=" & DTRDetalleFacturaTemporal.Item("codFamilia") & ","
                descripcionArticulo &= "codSubfamilia=" & DTRDetalleFacturaTemporal.Item("codSubfamilia") & ","
                descripcionArticulo &= "orden=" & DTRDetalleFacturaTemporal.Item("orden") & ","
                descripcionArticulo &= "codTerminal=" & DTRDetalleFacturaTemporal.Item("codTerminal") & ","
                ' The zone comes from e_mesas looked up by referencia. It is 4 when zona is NULL
                ' and 0 when there is no row.
                descripcionArticulo &= "codzona=" & obtenerZonaXcodigo(DTRDetalleFacturaTemporal.Item("referencia")) & ","

                Insert_BD_Local("ArticuloPersonalizado2", descripcionArticulo, "", False, "")

                ' Stamps the source row as synchronized once the insert has been issued.
                GrabacionBD("update temporalTeclasEspeciales_PedidoMovil2 set fechaSincronizacion=getdate() where codigoArticulo='" & DTRDetalleFacturaTemporal.Item("codigoArticulo").ToString.Replace("'", "''") & "' and numventa = " & DTRDetalleFacturaTemporal.Item("numventa") & " and codComanda='" & DTRDetalleFacturaTemporal.Item("referencia").ToString.Replace("'", "''") & "'")

            End If

            ' The inner reader is closed on each pass, and the outer one after the loop.
            DTRDetalleFactura.Close()

        End While
        DTRDetalleFacturaTemporal.Close()


    End Sub

End Class
