''' <summary>EnvioVisorCocina, reached through ImprimirPedido with the display on and the printer off.</summary>
Public Class VisorCocinaTests
    Inherits BaseDatos

    Sub New()
        Sql("insert into PuntoVentaTerminal values (1, 'CAJA1', 'T1', 1, 0)",
            "insert into venta (IDVENTA, MESA, IDSALON, IDCAMARERO) values (70, 3, 1, 9)",
            "insert into VENTA_TMP_ALERTAS values (70, 1, 5, 0)")
    End Sub

    Private Function Lineas() As String()
        Dim r = bd.ConsultaBD_DataTableReader("select LINEA from TEMPORAL_JSON order by rowid")
        Dim l As New List(Of String)
        While r.Read()
            l.Add(r(0))
        End While
        Return l.ToArray()
    End Function

    <Fact>
    Sub ProcesarComanda_sends_the_undelivered_lines_to_the_display()
        Sql("insert into venta_tmp_cocina (ID, IDVENTA, IDLINEA, UNIDADES, ENTREGADO, CODIGO, CODIGOZONA, CODZONA) values " &
            "(1, 70, 1, 2, 0, 101, 5, 5), (2, 70, 2, 1, 1, 102, 5, 5), (3, 70, 3, 1, 0, 103, 4, 4)")
        procesar.ImprimirPedido("70", "2", "3", "Mesa 3", "Terraza", "Ana")
        Dim l = Lineas()
        Assert.Equal(2, l.Length)
        Assert.Contains("""IdVenta"": 70,", l(0))
        Assert.Contains("""NomZona"":""PEDIDO PENDIENTE DE CONFIRMAR"",""CodigoZona"":5,", l(0))
        Assert.Equal("{""IdEnvio"":1,""Codigo"":101,""Descripcion"":""PEDIDO PENDIENTE DE CONFIRMAR"",""Unidades"":2,70,1,5,1}", l(1))
        Assert.Equal("2", Valor("select ENTREGADO from venta_tmp_cocina where IDLINEA=1"))
        Assert.Equal("0", Valor("select ENTREGADO from venta_tmp_cocina where IDLINEA=3"))
        Assert.Equal("1", Valor("select ENVIOCOCINA from VENTA_TMP_ALERTAS"))
        Assert.Empty(Impreso())
        procesar.ImprimirPedido("70", "2", "3", "Mesa 3", "Terraza", "Ana")
        Assert.Equal(2, Lineas().Length)
    End Sub

    <Fact>
    Sub ComprobarComandas_sends_the_order_the_same_way()
        Sql("insert into venta_tmp_cocina (ID, IDVENTA, IDLINEA, UNIDADES, ENTREGADO, CODIGO, CODIGOZONA, CODZONA, idEnvio) values (1, 70, 1, 3, 1, 101, 5, 5, 1)")
        comprobar.ImprimirPedido("70", "2", "3", "Mesa 3", "Terraza", "Ana")
        Dim l = Lineas()
        Assert.Contains("""NomZona"":"""",", l(0))
        Assert.Equal("{""IdEnvio"":2,""Codigo"":101,""Descripcion"":"""",""Unidades"":2,70,1,5,1}", l(1))
        Assert.Equal("3", Valor("select ENTREGADO from venta_tmp_cocina"))
        Assert.Empty(Impreso())
    End Sub

    <Fact>
    Sub A_delivered_line_writes_nothing()
        Sql("insert into venta_tmp_cocina (ID, IDVENTA, IDLINEA, UNIDADES, ENTREGADO, CODIGO, CODZONA) values (1, 70, 1, 2, 2, 101, 5)")
        procesar.ImprimirPedido("70", "2", "3", "Mesa 3", "Terraza", "Ana")
        Assert.Empty(Lineas())
    End Sub
End Class
