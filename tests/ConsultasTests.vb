''' <summary>The lookups that printing, totals, line sync and cancelling rest on.</summary>
Public Class ConsultasTests
    Inherits BaseDatos

    <Fact>
    Sub ObtenerNumVenta_returns_the_stored_number_and_stores_the_next()
        ' With no CIERRES_CAJA row the number is 1. With CONTINUAR_TICKET at 57 the call returns
        ' 57 and stores 58 for the next call.
        Assert.Equal(1L, comprobar.ObtenerNumVenta())
        Sql("insert into CIERRES_CAJA values (0, 57)")
        Assert.Equal(57L, comprobar.ObtenerNumVenta())
        Assert.Equal("58", Valor("select CONTINUAR_TICKET from CIERRES_CAJA"))
    End Sub

    <Fact>
    Sub obtenerNumdecimales_is_2_without_a_row_and_0_for_null()
        ' No FULLTACTIL row gives the default of 2 decimals. A row holding NULL gives 0.
        Assert.Equal(2, comprobar.obtenerNumdecimales())
        Sql("insert into FULLTACTIL values (NULL)")
        Assert.Equal(0, comprobar.obtenerNumdecimales())
    End Sub

    <Fact>
    Sub HayPendientes_is_true_for_a_difference_either_way()
        ' A sale is pending when the charged amount differs from the total, whether above or
        ' below. The unknown sale 4 is not pending.
        Sql("insert into TICKETS_TEMP_CABECERA (CAB_CODEMPRESA, CAB_IMPORTE, CAB_IMPORTE_COBRADO) values (1, 20, 15), (2, 15, 20), (3, 10, 10)")
        Assert.True(comprobar.HayPendientes("1"))
        Assert.True(comprobar.HayPendientes("2"))
        Assert.False(comprobar.HayPendientes("3"))
        Assert.False(comprobar.HayPendientes("4"))
    End Sub

    <Fact>
    Sub obtenernumventaCabecera_finds_the_tables_sale_or_minus_one()
        Sql("insert into TICKETS_TEMP_CABECERA (CAB_CODEMPRESA, CAB_CODMESA) values (70, 3)")
        Assert.Equal(70L, comprobar.obtenernumventaCabecera(3))
        ' -1 stands for a table with no header.
        Assert.Equal(-1L, comprobar.obtenernumventaCabecera(4))
    End Sub

    <Fact>
    Sub calcularTotal_adds_the_sales_amounts()
        ' The NULL amount is skipped and sale 6 is ignored: 1.5 + 2.25 = 3.75.
        Sql("insert into venta_tactil (n_venta, importe) values (5, 1.5), (5, 2.25), (5, NULL), (6, 100)")
        Assert.Equal(3.75, comprobar.calcularTotal("5"))
    End Sub

    <Fact>
    Sub ObtenerPrecioSalon_and_obtenerZonaXcodigo_read_the_article()
        Sql("insert into e_codigossalon values (101, 2, 3.5), (102, 2, NULL)", "insert into e_mesas values (101, 7), (102, NULL)")
        Assert.Equal(3.5, comprobar.ObtenerPrecioSalon("101", "2"))
        ' A NULL price and a salon with no row both give -1. Below, a NULL zone gives 4.
        Assert.Equal(-1.0, comprobar.ObtenerPrecioSalon("102", "2"))
        Assert.Equal(-1.0, comprobar.ObtenerPrecioSalon("101", "3"))
        Assert.Equal(7, comprobar.obtenerZonaXcodigo("101"))
        Assert.Equal(4, comprobar.obtenerZonaXcodigo("102"))
    End Sub

    <Fact>
    Sub GuardarNombreMesa_keeps_an_apostrophe()
        Sql("insert into mesas (COD_MESA, NOMBRE) values (3, 'x'), (4, 'y')")
        ' The apostrophe must survive quoting, and only table 3 may change.
        comprobar.GuardarNombreMesa("3", "O'Brien")
        Assert.Equal("O'Brien", Valor("select NOMBRE from mesas where COD_MESA=3"))
        Assert.Equal("y", Valor("select NOMBRE from mesas where COD_MESA=4"))
    End Sub

    <Fact>
    Sub obtenerImpresora_by_type_and_by_zone()
        ' Printer 1 has no character width but has a font. Printer 2 has a width of 42 and no
        ' font.
        Sql("insert into comandastickets (tipo, campoTexto, idImpresora, Zona) values ('F', 'Caja', 1, NULL), (NULL, 'Cocina', 2, 2)",
            "insert into Impresoras values (1, NULL, 'Arial'), (2, 42, NULL)",
            "insert into TerminalesPuertos values (1, 1, 'CAJA1'), (2, 2, 'CAJA1')",
            "insert into PuertoTerminales values (1, 'CAJA1', 'CORTE', 'COM1'), (2, 'CAJA1', 'CORTE2', 'COM2')")
        Dim numCaracteres As Integer
        ' A printer with no width is read as 35 characters. The lookup by type also fills in the
        ' cut sequence and the port.
        Assert.Equal("Caja", comprobar.obtenerImpresora("F", numCaracteres))
        Assert.Equal(35, numCaracteres)
        Assert.Equal("CORTE", comprobar.secuenciaCorte)
        Assert.Equal("COM1", comprobar.puerto)

        comprobar.Terminal = "CAJA1"
        Dim fuente As String = Nothing
        ' The lookup by zone picks the port for terminal CAJA1. A NULL font comes back as "".
        Assert.Equal("Cocina", comprobar.obtenerImpresora(bd, 2, fuente, numCaracteres))
        Assert.Equal(("", 42, "CORTE2", "COM2"), (fuente, numCaracteres, comprobar.secuenciaCorte, comprobar.puerto))
        ' An unknown zone gives an empty name and the font Courier New.
        Assert.Equal("", comprobar.obtenerImpresora(bd, 9, fuente, numCaracteres))
        Assert.Equal("Courier New", fuente)
    End Sub

    <Fact>
    Sub ObtenerValorImpuesto_included_and_added()
        ' Included: 121 gross at 21% holds 121 - 100 = 21. Added: 100 net at 21% gives 21.
        Assert.Equal(21.0, comprobar.ObtenerValorImpuesto(True, 121, 21))
        Assert.Equal(21.0, comprobar.ObtenerValorImpuesto(False, 100, 21))
    End Sub

    <Fact>
    Sub ObtenerImpuestoIncluido_and_ObtenerNomSalonXCodigo()
        ' With no variable the tax counts as included; the value 0 turns this off. An unknown
        ' salon gives "".
        Assert.True(procesar.ObtenerImpuestoIncluido(bd))
        Sql("insert into variables_entorno values ('IMPUESTO_INCLUIDO', 0)", "insert into salones values (1, 'Terraza')")
        Assert.False(procesar.ObtenerImpuestoIncluido(bd))
        Assert.Equal("Terraza", procesar.ObtenerNomSalonXCodigo(1))
        Assert.Equal("", procesar.ObtenerNomSalonXCodigo(2))
    End Sub
End Class
