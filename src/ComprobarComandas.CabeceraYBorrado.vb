Imports UtilidadesNet

Partial Public Class ComprobarComandas

    ''' <summary>
    ''' Passed by ActualizarCabeceraFacturaTemp to BorrarVentaTemporal, where it becomes the
    ''' identificador that AsignarDiaVenta looks up in camareros.
    ''' </summary>
    Public disco_num As String
    ''' <summary>
    ''' Returns the zona of the e_mesas row whose codigo equals cod. A NULL zona gives 4, and a
    ''' missing row gives 0, which is the Integer default. cod is spliced into the SQL without
    ''' quotes, so it must be numeric text.
    ''' </summary>
    Function obtenerZonaXcodigo(ByVal cod As String) As Integer
        Dim sSQL As String = "select * from e_mesas where e_mesas.codigo=" & cod
        Dim readerTemp2 As DataTableReader
        Dim precio As Integer
        readerTemp2 = bd.ConsultaBD_DataTableReader(sSQL)
        If readerTemp2.Read Then

            precio = IIf(IsDBNull(readerTemp2("zona")), 4, readerTemp2("zona"))
        End If
        readerTemp2.Close()

        Return precio

    End Function
    ''' <summary>
    ''' Adds up importe over every venta_tactil row of sale numero, counting NULL as 0. It then
    ''' rounds to the decimals from obtenerNumdecimales. For example, 3.456 + 1.2 = 4.656 comes out
    ''' as 4.66 with 2 decimals.
    ''' </summary>
    Function calcularTotal(ByVal numero As String) As Double

        Dim total As Double = 0
        Dim sql As String
        sql = "SELECT  * FROM  venta_tactil WHERE venta_tactil.n_venta=" & numero
        Dim reader As DataTableReader
        Dim temp As Double
        reader = bd.ConsultaBD_DataTableReader(sql)
        Do While (reader.Read)
            temp = IIf(IsDBNull(reader("importe")), 0, reader("importe"))
            total = total + temp
        Loop
        reader.Close()

        total = FormatNumber(total, obtenerNumdecimales)

        Return total
    End Function
    ''' <summary>
    ''' Returns the salon price of article cod, or -1 when there is no row or importe is NULL.
    ''' ActualizarDetalleFacturaTemp reads -1 as "no salon price" and falls back to pvp.
    ''' </summary>
    Function ObtenerPrecioSalon(ByVal cod As String, ByVal salon As String) As Double ' obtiene el precio de vender para un idarticulo concreto
        'e_codigossalon 
        ' identitypedido 
        Dim sSQL As String = "select * from e_codigossalon where e_codigossalon.codigo_completo=" & cod & " and e_codigossalon.identitypedido=" & salon
        Dim readerTemp2 As DataTableReader
        Dim precio As Double = -1
        readerTemp2 = bd.ConsultaBD_DataTableReader(sSQL)
        If readerTemp2.Read Then

            precio = IIf(IsDBNull(readerTemp2("importe")), -1, readerTemp2("importe"))
        End If

        readerTemp2.Close()


        Return precio

    End Function
    ''' <summary>
    ''' Walks every venta_tactil row. When empresas_principales has a row whose codigo equals
    ''' NVenta, the existing cabecera_factura_Temp header is updated. Otherwise a new header is
    ''' inserted, numbered by ObtenerNumVenta. In both cases the detail lines are synced through
    ''' ActualizarDetalleFacturaTemp. Rows whose id is -1 queue their padre for deletion, and the
    ''' deletions run after the loop. Only the last processed row's table gets its name and totals
    ''' refreshed.
    ''' </summary>
    Sub ActualizarCabeceraFacturaTemp()

        Dim lista As New List(Of Long)
        Dim readerTemp As DataTableReader
        Dim readerSql As DataTableReader
        ' Both hold values from the last row read. A mesa of -1 means no row was processed, so the
        ' block after the loop is skipped.
        Dim mesa As Long = -1
        Dim nombremesa As String = ""
        readerSql = bd.ConsultaBD_DataTableReader("SELECT id, receta,imprimir,codigo_mesa,cantidad,codEmp,NVenta,codCliente,obs,nombre  FROM venta_tactil")
        Do While (readerSql.Read)
            ' A NULL id becomes 0, so only an explicit -1 queues the sale for deletion.
            Dim id As Long = IIf(IsDBNull(readerSql("id")), 0, readerSql("id"))
            Dim receta As String = IIf(IsDBNull(readerSql("receta")), "", readerSql("receta"))
            readerTemp = bd.ConsultaBD_DataTableReader("SELECT TOP 1 emp_descrip,identidad from empresas_principales where codigo=" & readerSql("NVenta"))
            Dim padre As Long = 1
            If readerTemp.Read Then

                Dim mensaje As String
                mensaje = "n_cliente =  '" & TextoSQL(readerSql("codCliente")) & "', "
                mensaje = mensaje & "emp_desc = '" & TextoSQL(readerTemp("emp_descrip")) & "', "
                mensaje = mensaje & "fecha_factura =  " & "'" & Date.Now.ToShortDateString & "', "
                mensaje = mensaje & "hora_factura =  '" & Format(Date.Now, "yyyy-MM-dd HH:mm:ss") & "', "
                mensaje = mensaje & "imprimir = 1" & ", "
                mensaje = mensaje & "serie =VA" & ", "
                mensaje = mensaje & "obs =  '" & TextoSQL(readerSql("obs")) & "', "

                bd.Update_BD_Local("cabecera_factura_Temp", mensaje, "", False, "n_venta = " & readerSql("NVenta"), False, "", "", "", -1)

                Dim id_fact As Integer
                id_fact = bd.GrabacionBD("SELECT TOP 1 * FROM cabecera_factura_Temp WHERE cabecera_factura_Temp.n_venta=" & readerSql("NVenta"))
                ' In this branch the queued number is the identidad from empresas_principales. In
                ' the other branch it is the freshly consumed sale number.
                padre = readerTemp("identidad")

                mesa = readerSql("NVenta")
                nombremesa = readerSql("nombre")
                ActualizarDetalleFacturaTemp(readerSql("NVenta"), readerSql("codEmp"), readerSql("imprimir"))
            Else
                ObtenerTerminal()
                ' Each call uses up a CONTINUAR_TICKET value, so each inserted header gets a new
                ' n_pedido, and padre keeps that same number.
                padre = ObtenerNumVenta()

                Dim sSQL As String

                sSQL = "n_pedido = '" & padre & "', "
                sSQL = sSQL & "fecha_factura = '" & Date.Now.ToShortDateString & "', "
                sSQL = sSQL & "sw_traspaso = 0, "
                sSQL = sSQL & "n_venta = " & readerSql("NVenta") & ", "
                sSQL = sSQL & "nombre_mesa = '" & TextoSQL(readerSql("nombre")) & "', "
                sSQL = sSQL & "cod_emp = '" & TextoSQL(readerSql("codEmp")) & "', "
                sSQL = sSQL & "n_cliente = '" & TextoSQL(readerSql("codCliente")) & "', "
                sSQL = sSQL & "sw_procesado = 0, "
                sSQL = sSQL & "anulada = 0, "
                sSQL = sSQL & "hora_factura =  '" & Format(Date.Now, "yyyy-MM-dd HH:mm:ss") & "', "
                sSQL = sSQL & "mesa = '" & TextoSQL(readerSql("codigo_mesa")) & "', "
                sSQL = sSQL & "servido = '" & TextoSQL(readerSql("imprimir")) & "', "
                sSQL = sSQL & "terminal = '" & TextoSQL(Terminal) & "', "
                sSQL = sSQL & "total = 0, "
                sSQL = sSQL & "pagado = 0, "
                sSQL = sSQL & "serie =VA" & ", "
                sSQL = sSQL & "obs = '" & TextoSQL(readerSql("obs")) & "', "
                sSQL = sSQL & "receta = '" & TextoSQL(receta) & "', "
                ' A NULL cantidad is stored as '0'.
                sSQL = sSQL & "cantidad = '" & TextoSQL(IIf(IsDBNull(readerSql("cantidad")), 0, readerSql("cantidad"))) & "', "

                bd.Insert_BD_Local("cabecera_factura_Temp", sSQL, "", False, "")
                Dim id_fact As Integer
                id_fact = bd.GrabacionBD("SELECT TOP 1 * FROM cabecera_factura_Temp WHERE cabecera_factura_Temp.n_venta=" & readerSql("NVenta"))
                ActualizarDetalleFacturaTemp(readerSql("NVenta"), readerSql("codEmp"), readerSql("imprimir"))
                mesa = readerSql("NVenta")
                nombremesa = readerSql("nombre")
            End If

            ' Closed in both branches, after the detail sync has run.
            readerTemp.Close()

            If id = -1 Then
                lista.Add(padre)
            End If

        Loop
        readerSql.Close()
        ' Applies only to the NVenta of the last row. It runs only when that value is positive.
        If mesa > 0 Then

            Dim mesas As String = ObtenerNumMesaXCodigo(mesa)

            ' The stored name is "NUM_MESA,nombre", for example "12,Terraza". With no NUM_MESA
            ' found this becomes ",Terraza".
            GuardarNombreMesa(mesa, mesas & "," & nombremesa)
            ' Gives -1 when TICKETS_TEMP_CABECERA has no row for the table. That value is still
            ' passed on and written to info_mesas as numped.
            Dim numventa As Long = obtenernumventaCabecera(mesa)
            ActualizarTotalesCabecera(numventa)
            bd.Update_BD_Local("info_mesas", "numped='" & numventa & "', ", "", False, "identidad=0", False, "", "", "", -1)
        End If

        ' Deletions start only after the main reader has been closed.
        For Each v As Long In lista

            BorrarVentaTemporal(bd, v, disco_num)
        Next

    End Sub

    ''' <summary>
    ''' Nothing and DBNull both become an empty string, and any other value has its apostrophes
    ''' doubled, so O'Neil becomes O''Neil.
    ''' </summary>
    Private Function TextoSQL(ByVal valor As Object) As String
        If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
        Return CStr(valor).Replace("'", "''")
    End Function

    ''' <summary>
    ''' The two Anular calls read the rows that the Borrar calls then delete, so the cancellation
    ''' copies have to be written first. The kitchen queues are cleared last.
    ''' </summary>
    Sub BorrarVentaTemporal(bd As ConexionNet, numVentaTemporal As Long, disco_num As String)
        AnularDetalle_Factura_Temp(bd, numVentaTemporal, -1, -1, -1)
        AnularCabecera_Factura_Temp(bd, disco_num, numVentaTemporal, -1)
        BorrarDetalle_Factura_Temp(bd, numVentaTemporal, -1, -1, -1, False)
        BorrarCabecera_Factura_Temp(bd, numVentaTemporal)
        BorrarEnviosAcocina(bd, numVentaTemporal)

    End Sub

    ''' <summary>
    ''' Deletes the queued kitchen prints for the sale, resets its cola_comanda rows to unserved and
    ''' unprocessed, and removes its envio_impre rows.
    ''' </summary>
    Sub BorrarEnviosAcocina(bd As ConexionNet, numVenta As Long)
        Dim sSQL2 As String = "DELETE FROM e_cola_impre WHERE codventa_cabecera=" & numVenta
        Dim borrados As Integer = bd.GrabacionBD(sSQL2)
        sSQL2 = "UPDATE cola_comanda SET UNI_SERVIDAS =0, servido=0,sw_procesado=0,dependienta='' WHERE codventa_cabecera=" & numVenta
        Dim actualizados As Integer = bd.GrabacionBD(sSQL2)
        sSQL2 = "DELETE FROM envio_impre WHERE num_pedido=" & numVenta
        bd.GrabacionBD(sSQL2)
    End Sub
    Sub BorrarCabecera_Factura_Temp(bd As ConexionNet, numVenta As Long)
        Dim sSQL As String
        sSQL = "DELETE FROM cabecera_factura_Temp WHERE n_venta=" & numVenta
        Dim borradas As Integer = bd.GrabacionBD(sSQL)
    End Sub
    ''' <summary>
    ''' With codigo at -1, every venta_tactil row of the sale is deleted. With codigo of 0 or more
    ''' and borratodo False, only rows matching codigo and codEmp, with the cantidad column equal to
    ''' linea, are deleted, along with that article's idpedidos rows. Setting borratodo to True
    ''' falls back to deleting all rows of the sale.
    ''' </summary>
    Sub BorrarDetalle_Factura_Temp(bd As ConexionNet, numVenta As Long, Optional codigo As Long = -1, Optional codEmp As Long = -1, Optional linea As Integer = -1, Optional borratodo As Boolean = False)

        Dim sSQL As String
        'si todo esoty a cero borramos todas las lineas
        sSQL = "DELETE FROM venta_tactil WHERE NVenta=" & numVenta
        If codigo > -1 Then
            If Not borratodo Then
                sSQL = sSQL & " AND codigo=" & codigo & " AND codEmp=" & codEmp & " AND cantidad=" & linea
                bd.GrabacionBD("DELETE FROM idpedidos WHERE num_pedido=" & numVenta & "  and articulo = " & codigo)
            End If
        End If
        bd.GrabacionBD(sSQL)
    End Sub

End Class
