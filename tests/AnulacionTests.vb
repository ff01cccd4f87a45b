''' <summary>Removing a temporary sale with its cancellation record, and the sale day.</summary>
Public Class AnulacionTests
    Inherits BaseDatos

    ''' <summary>
    ''' Two temporary sale headers, sale 5 on table 3 and sale 6 on table 4, so that every test can
    ''' check that sale 5 is handled and sale 6 is left as it was.
    ''' </summary>
    Sub New()
        Sql("insert into TICKETS_TEMP_CABECERA (CAB_CODEMPRESA, CAB_CODMESA, CAB_IMPORTE_COBRADO, CAB_CODTIENDA, CAB_NUMTICKET, CAB_CAMBIO) values (5, 3, 12.5, 1, 44, 0.5), (6, 4, 1, 1, 45, 0)")
    End Sub

    ''' <summary>
    ''' Returns "a|b", the row counts in tabla for sale 5 and for sale 6. Once sale 5 has been
    ''' removed and sale 6 kept, the expected text is "0|1".
    ''' </summary>
    Private Function Cuenta(tabla As String, campo As String) As String
        Return Valor($"select (select count(*) from {tabla} where {campo}=5), (select count(*) from {tabla} where {campo}=6)")
    End Function

    <Fact>
    Sub ComprobarComandas_BorrarVentaTemporal_records_and_removes_the_sale()
        ' Sale 5 has two kitchen lines and sale 6 has one. Both sales are also seeded in the sale,
        ' invoice, print queue, dispatch and order queue tables, so each removal can be checked.
        Sql("insert into comanda_plato_temp values (5, 101, 2, 1, 'sin sal', '', 1, NULL, 3.5, 0, -1, 2, 21, 1, 3, 'T1'), (5, 102, 2, 2, '', '', 1, 'Ana', 1, 0, 0, 1, 10, 0, 3, 'T1'), " &
            "(6, 101, 2, 1, '', '', 1, 'Ana', 1, 0, 0, 1, 10, 0, 4, 'T1')",
            "insert into venta_tactil (NVenta) values (5), (6)", "insert into cabecera_factura_Temp (n_venta) values (5), (6)",
            "insert into e_cola_impre values (5), (6)", "insert into envio_impre values (5), (6)",
            "insert into cola_comanda values (5, 2, 1, 1, 'Ana'), (6, 2, 1, 1, 'Ana')")
        comprobar.BorrarVentaTemporal(bd, 5, "1")
        ' The first line of sale 5 must be copied into anulacion_comandas with user "web", state 0
        ' and today's date. The date is compared as the current culture's short date text.
        Assert.Equal("5|101|2|1|sin sal|3.5|0|-1|web|2|21|1|3|0|T1|0|" & Date.Today.ToShortDateString(),
                     Valor("select id_comanda, codigo_plato, empresa_plato, linea, modificadores_plato, precio_plato, preunitlibre_plato, invitacion_plato, usuario_plato, " &
                           "cantidad_plato, tipoiva_plato, canser_plato, mesa_plato, tipolinea_plato, terminal_plato, estado_plato, fechaanulacion_plato from anulacion_comandas where codigo_plato=101"))
        ' The count of 2 is both lines of sale 5 and none of sale 6.
        Assert.Equal("2", Valor("select count(*) from anulacion_comandas"))
        ' The header is expected in TICKETS_TEMP_ANULADOS with its amount, shop, ticket number and
        ' change, stamped with today's date.
        Assert.Equal("5|12.5|1|44|0.5|" & Date.Today.ToShortDateString(), Valor("select CAB_CODEMPRESA, CAB_IMPORTE_COBRADO, CAB_CODTIENDA, CAB_NUMTICKET, CAB_CAMBIO, FECHA_VENTA from TICKETS_TEMP_ANULADOS"))
        ' Each entry is "table|sale column". In every table, sale 5's row must be gone and sale
        ' 6's kept.
        For Each t In {"venta_tactil|NVenta", "cabecera_factura_Temp|n_venta", "e_cola_impre|codventa_cabecera", "envio_impre|num_pedido"}
            Assert.Equal("0|1", Cuenta(t.Split("|")(0), t.Split("|")(1)))
        Next
        ' Sale 5's order queue row is kept but reset. Served units and both flags are zeroed, and
        ' the waiter is emptied (Valor shows NULL as "").
        Assert.Equal("0|0|0|", Valor("select UNI_SERVIDAS, servido, sw_procesado, dependienta from cola_comanda where codventa_cabecera=5"))
        Assert.Equal("2|1|1|Ana", Valor("select UNI_SERVIDAS, servido, sw_procesado, dependienta from cola_comanda where codventa_cabecera=6"))
    End Sub

    <Fact>
    Sub ComprobarComandas_works_on_one_line()
        Sql("insert into comanda_plato_temp (id_comanda, codigo_plato, empresa_plato, linea) values (5, 101, 2, 1), (5, 102, 2, 2)",
            "insert into venta_tactil (NVenta, codigo, codEmp, cantidad) values (5, 101, 2, 1), (5, 102, 2, 2)", "insert into idpedidos values (5, 101), (5, 102)")
        comprobar.AnularDetalle_Factura_Temp(bd, 5, 101, 2, 1)
        comprobar.BorrarDetalle_Factura_Temp(bd, 5, 101, 2, 1)
        ' group_concat joins every matching value, so "101" proves exactly one cancelled line and
        ' "102" below proves exactly one line left.
        Assert.Equal("101", Valor("select group_concat(codigo_plato) from anulacion_comandas"))
        Assert.Equal("102", Valor("select group_concat(codigo) from venta_tactil"))
        Assert.Equal("102", Valor("select group_concat(articulo) from idpedidos"))
    End Sub

    <Fact>
    Sub ProcesarComanda_BorrarVentaTemporal_records_and_removes_the_sale()
        Sql("insert into LINEAS_MOVIMIENTOS values (5, 101, 2, 1, 'Ana', '2026-12-15', '10:00', 1, 0, -1, 3.5, 2, 21, 1, 3, 'T1'), (5, 102, 2, 2, 'Ana', '2026-12-15', '10:00', 1, 0, 0, NULL, 1, 10, 0, 3, 'T1'), " &
            "(6, 101, 2, 1, 'Ana', '2026-12-15', '10:00', 1, 0, 0, 1, 1, 10, 0, 4, 'T1')",
            "insert into MOVIMIENTOS values (5), (6)", "insert into Lineas_Movimientos_Cerrados values (5), (6)", "insert into Lineas_Movimientos_Auxiliar values (5), (6)")
        procesar.BorrarVentaTemporal(bd, 5, "1")
        ' The cancellation is checked through the INSERT text stored in tbErrores. instr gives the
        ' position p of "HoraAnulacion", 13 letters long, so p+14 characters end at the quote
        ' after its equals sign, just before the current hour.
        Assert.Equal("INSERT INTO Lineas_movimientos_anuladas SET Usuario='Ana',Fecha='2026-12-15',Hora='10:00',Venta=101,Cen_Pro=1,Linea=1,Numero_Factura=5,CodEmp=2," &
                     "PreUnitLibre=0,Invitacion=-1,Precio=3.5,Cantidad=2,TipoIva=21,CanSer=1,Mesa=3,TipoLinea=0,FechaAnulacion='" & Date.Today.ToShortDateString() & "',HoraAnulacion='",
                     Valor("select substr(Sentencia, 1, instr(Sentencia, 'HoraAnulacion') + 14) from tbErrores"))
        Assert.EndsWith("',Terminal='T1',Estado=0", Valor("select Sentencia from tbErrores where rowid=1"))
        Assert.Contains(",Precio=0,", Valor("select Sentencia from tbErrores where rowid=2"))
        ' Two statements, one for each line of sale 5.
        Assert.Equal("2", Valor("select count(*) from tbErrores"))
        Assert.Equal("5", Valor("select CAB_CODEMPRESA from TICKETS_TEMP_ANULADOS"))
        ' Numero_Factura is the sale column in all four tables.
        For Each t In {"LINEAS_MOVIMIENTOS", "MOVIMIENTOS", "Lineas_Movimientos_Cerrados", "Lineas_Movimientos_Auxiliar"}
            Assert.Equal("0|1", Cuenta(t, "Numero_Factura"))
        Next
    End Sub

    <Fact>
    Sub ProcesarComanda_works_on_one_line()
        Sql("insert into LINEAS_MOVIMIENTOS (Numero_Factura, Venta, CodEmp, Linea) values (5, 101, 2, 1), (5, 102, 2, 2)",
            "insert into TECLAS_INTRO_MOVIMIENTOS values (5, 101), (5, 102)")
        ' Only the line of article 101 is cancelled and deleted, so one statement mentions
        ' Venta=101 and article 102 stays in both tables.
        procesar.AnularDetalle_Factura_Temp(bd, 5, 101, 2, 1)
        procesar.BorrarDetalle_Factura_Temp(bd, 5, 101, 2, 1)
        Assert.Contains(",Venta=101,", Valor("select group_concat(Sentencia) from tbErrores"))
        Assert.Equal("102", Valor("select group_concat(Venta) from LINEAS_MOVIMIENTOS"))
        Assert.Equal("102", Valor("select group_concat(Tecla) from TECLAS_INTRO_MOVIMIENTOS"))
    End Sub

    ''' <summary>Limit hours written around the current hour; a previous-day case exists only before 22:00.</summary>
    <Fact>
    Sub AsignarDiaVenta_dates_a_sale_before_the_limit_hour_the_previous_day()
        ' Limits are the current hour and, before 22:00, the next hour. At 14:30 the loop tries 14
        ' and 15.
        Dim h = Date.Now.Hour
        For Each limite In If(h < 22, {h, h + 1}, {h})
            ' Both limit tables are cleared on each pass so that one row answers each lookup.
            ' Waiter X and key 7 get the same limit.
            Sql("delete from camareros", "delete from TECLAS_LIMITACION",
                $"insert into camareros values ('X', '23:00', '{limite:00}:00')", $"insert into TECLAS_LIMITACION values (7, 1, '{limite:00}:00', '23:00')")
            ' A limit later than the current hour means the sale day has not yet started. At
            ' 14:30, a 15:00 limit expects yesterday and a 14:00 limit expects today.
            Dim dia = If(limite > h, Date.Today.AddDays(-1), Date.Today)
            For Each fecha In {comprobar.AsignarDiaVenta(bd, "X"), procesar.AsignarDiaVenta(bd, "7")}
                Assert.Equal(dia, fecha.Date)
                ' Moving the result forward by the days taken off must give back the current time
                ' within a minute, so the time of day is kept.
                Assert.True((Date.Now - fecha.AddDays((Date.Today - dia).Days)).Duration() < TimeSpan.FromMinutes(1))
            Next
        Next
    End Sub
End Class
