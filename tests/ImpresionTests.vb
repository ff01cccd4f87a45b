''' <summary>Pre-tickets, kitchen reminders, orders to kitchen and bar, and new mobile orders.</summary>
Public Class ImpresionTests
    Inherits BaseDatos

    Sub New()
        ' Terminal CAJA1, plus sale 70 on table 3 with an amount of 20, which every print below
        ' names.
        Sql("insert into PuntoVentaTerminal values (2, 'CAJA1', 'T1', 0, 1)",
            "insert into TICKETS_TEMP_CABECERA (CAB_CODEMPRESA, CAB_CODMESA, CAB_IMPORTE) values (70, 3, 20)")
    End Sub

    ''' <summary>The ComprobarComandas printer of a zone, with its port for terminal CAJA1.</summary>
    Private Sub ImpresoraZona(id As Integer, zona As String, nombre As String)
        ' The printer row, the terminal link and the port all share id, so printer 2 uses COM2.
        ' zona is spliced in as written, so "NULL" leaves the printer without a zone.
        Sql($"insert into comandastickets (tipo, campoTexto, idImpresora, Zona, textoSalas) values ('Z{id}', '{nombre}', {id}, {zona}, 'S')",
            $"insert into Impresoras values ({id}, 40, NULL)", $"insert into TerminalesPuertos values ({id}, {id}, 'CAJA1')",
            $"insert into PuertoTerminales values ({id}, 'CAJA1', 'C', 'COM{id}')")
    End Sub

    <Fact>
    Sub ComprobarComandas_imprimirPreticket_prints_once_and_marks()
        ImpresoraZona(1, "1", "Caja")
        ' Rows for tables 3 and 4 are pending, but only table 3 has a header (sale 70). One ticket
        ' prints, yet both rows are marked (sum 2), so the second call prints nothing.
        Sql("insert into ventasPreticket (numVenta) values (3), (4)")
        comprobar.imprimirPreticket()
        Assert.Equal({"ImprimirTicket impresora=Caja venta=70"}, Impreso())
        Assert.Equal("2", Valor("select sum(impresa) from ventasPreticket"))
        comprobar.imprimirPreticket()
        Assert.Empty(Impreso())
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("Sala VIDEOS")>
    Sub ComprobarComandas_imprimirPreticket_skips_an_empty_or_videos_printer(nombre As String)
        ' An empty name or a "Sala VIDEOS" printer prints nothing and leaves the row unmarked.
        ImpresoraZona(1, "1", nombre)
        Sql("insert into ventasPreticket (numVenta) values (3)")
        comprobar.imprimirPreticket()
        Assert.Empty(Impreso())
        Assert.Equal("0", Valor("select impresa from ventasPreticket"))
    End Sub

    <Fact>
    Sub ComprobarComandas_ImprimirPedido_prints_to_each_zone_printer()
        ' Of the three printers only Barra, in zone 2, prints. The zone-less Ticket and the videos
        ' printer print nothing.
        ImpresoraZona(1, "NULL", "Ticket")
        ImpresoraZona(2, "2", "Barra")
        ImpresoraZona(3, "3", "videos")
        comprobar.ImprimirPedido("70", "2", "3", "Mesa 3", "Terraza", "Ana")
        Assert.Equal({"imprimirEnvioCocina impresora=Barra venta=70 zona=2"}, Impreso())
    End Sub

    <Fact>
    Sub ProcesarComanda_imprimirPreticket_prints_its_copies_and_marks_only_the_preticket()
        ' Two ticket lines are expected, and only the PreTicket row goes from 2 to 1. The reminder
        ' row stays at 2.
        Sql("insert into PuntoVentaZona values ('CAJA1', 1, 'Caja', NULL, 40, 'C', 'COM1')",
            "insert into Documento values (3, 'PreTicket', '2'), (3, 'ImpRecordatorio', '2')")
        procesar.imprimirPreticket()
        Assert.Equal({"ImprimirTicket impresora=Caja venta=70", "ImprimirTicket impresora=Caja venta=70"}, Impreso())
        Assert.Equal("1", Valor("select Enviado from Documento where TipoDocumento='PreTicket'"))
        Assert.Equal("2", Valor("select Enviado from Documento where TipoDocumento='ImpRecordatorio'"))
        procesar.imprimirPreticket()
        Assert.Empty(Impreso())
    End Sub

    <Fact>
    Sub ProcesarComanda_imprimirRecordatorio_prints_once_and_marks()
        ' The reminder goes to the zone 5 printer and is printed once. The PreTicket row stays at
        ' 2.
        Sql("insert into PuntoVentaZona values ('CAJA1', 5, 'Cocina', NULL, 40, 'C', 'COM1')",
            "insert into Documento values (3, 'ImpRecordatorio', '2'), (3, 'PreTicket', '2')")
        procesar.imprimirRecordatorio()
        Assert.Equal({"ImpresionRecordatorioCocina impresora=Cocina venta=70"}, Impreso())
        Assert.Equal("2", Valor("select Enviado from Documento where TipoDocumento='PreTicket'"))
        procesar.imprimirRecordatorio()
        Assert.Empty(Impreso())
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("PANTALLA:1")>
    Sub ProcesarComanda_skips_an_empty_or_screen_printer(nombre As String)
        ' Zones 1 and 5 share the same name. Nothing is printed, and min(Enviado) staying at 2
        ' shows that neither document was marked.
        Sql($"insert into PuntoVentaZona values ('CAJA1', 1, '{nombre}', NULL, 40, 'C', 'COM1')",
            $"insert into PuntoVentaZona values ('CAJA1', 5, '{nombre}', NULL, 40, 'C', 'COM1')",
            "insert into Documento values (3, 'PreTicket', '2'), (3, 'ImpRecordatorio', '2')")
        procesar.imprimirPreticket()
        procesar.imprimirRecordatorio()
        Assert.Empty(Impreso())
        Assert.Equal("2", Valor("select min(Enviado) from Documento"))
    End Sub

    <Fact>
    Sub ProcesarComanda_ImprimirPedido_prints_each_dispatch_with_its_reprints()
        ' Dispatch 4 in zone 2 should print three times in all and dispatch 5 in zone 3 twice,
        ' matching the counts 3 and 2. The 'P' row and the CAJA2 row add no prints.
        Sql("insert into check_Impresoras values ('IMPRESORA BARRA', 3), ('IMPRESORA COCINA', 2)",
            "insert into ventas_detalle (numventa, codterminal, enviococina, codzona, ranurapago) values " &
            "(70, 'CAJA1', '4', 2, 'R'), (70, 'CAJA1', '5', 3, 'R'), (70, 'CAJA1', 'P', 3, 'R'), (70, 'CAJA2', '5', 3, 'R')")
        procesar.ImprimirPedido("70", "2", "3", "Mesa 3", "Terraza", "Ana")
        Assert.Equal({"imprimirEnvioCocina impresora=4 venta=70 zona=2",
                      "ReimpresionEnvioCocina impresora=4 venta=70 zona=2", "ReimpresionEnvioCocina impresora=4 venta=70 zona=2",
                      "imprimirEnvioCocina impresora=5 venta=70 zona=3", "ReimpresionEnvioCocina impresora=5 venta=70 zona=3"}, Impreso())
    End Sub

    <Fact>
    Sub ProcesarComanda_ImprimirPedido_makes_no_reprints_once_the_zone_is_printed()
        ' With the zone already marked as printed (impreso=1), dispatch 5 prints once with no
        ' reprint, even though check_Impresoras holds 2.
        Sql("insert into check_Impresoras values ('IMPRESORA COCINA', 2)",
            "insert into ventas_detalle (numventa, codterminal, enviococina, codzona, impreso) values (70, 'CAJA1', '5', 3, 1)")
        procesar.ImprimirPedido("70", "2", "3", "Mesa 3", "Terraza", "Ana")
        Assert.Equal({"imprimirEnvioCocina impresora=5 venta=70 zona=3"}, Impreso())
    End Sub

    <Fact>
    Sub ImprimirPedido_prints_nothing_when_the_display_is_on_and_the_printer_off()
        ' With the display on and the printer off, neither class prints: not the detail row and
        ' not the zone printer.
        Sql("update PuntoVentaTerminal set MostrarVisorCocina=1, UtilizaImpresora=0",
            "insert into ventas_detalle (numventa, codterminal, enviococina, codzona) values (70, 'CAJA1', '5', 3)")
        ImpresoraZona(2, "2", "Barra")
        procesar.ImprimirPedido("70", "2", "3", "Mesa 3", "Terraza", "Ana")
        comprobar.ImprimirPedido("70", "2", "3", "Mesa 3", "Terraza", "Ana")
        Assert.Empty(Impreso())
    End Sub

    <Fact>
    Sub obtenerDatosPedido_prints_new_mobile_orders_once()
        ' Sale 70 is a mobile order and sale 71 is not. Only sale 70 prints and gets IMPRESA=1, so
        ' the second call finds nothing new.
        Sql("insert into venta (IDVENTA, MESA, IDSALON, DESCRIPCION1, MOVIL) values (70, 3, 1, 'Ana', 1), (71, 3, 1, 'Luis', 0)",
            "insert into ventas_detalle (numventa, codterminal, enviococina, codzona) values (70, 'CAJA1', '5', 3), (71, 'CAJA1', '5', 3)")
        procesar.obtenerDatosPedido()
        Assert.Equal({"imprimirEnvioCocina impresora=5 venta=70 zona=3"}, Impreso())
        Assert.Equal("1", Valor("select IMPRESA from venta where IDVENTA=70"))
        procesar.obtenerDatosPedido()
        Assert.Empty(Impreso())
    End Sub
End Class
