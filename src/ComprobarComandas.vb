' Prints pending pre-tickets and kitchen orders for the local terminal, and recomputes the header
' totals of a pending sale. ObtenerTerminal loads the terminal's identity and display flags into
' public fields. The obtenerImpresora overloads find a printer's name and line width, and also
' write its cut sequence and port into the shared fields secuenciaCorte and puerto.
' imprimirPreticket and ImprimirPedido both call ObtenerTerminal first, because the printer
' lookups filter on Terminal and each Imprimir needs idterminal.
Imports System.Data
Imports UtilidadesNet
Imports DisenoTicket
Partial Public Class ComprobarComandas
    Dim bd As ConexionNet
    Public Terminal As String
    Public numCaracteres_ImpTicket As String
    Public idterminal As String
    Public secuenciaCorte As String
    Public puerto As String
    Public impTicket As String
    Public MostrarVisorCocina As Boolean
    Public Utilizaimpresora As Boolean
    Public usarPreciosSalonesMesas As Boolean

    Public Sub New(bd As ConexionNet)
        Me.bd = bd
        ' Besides the private field, the same connection is also assigned to ConexionLocal.
        ConexionLocal = bd
    End Sub

    ''' <summary>
    ''' Reads this terminal's row of PuntoVentaTerminal (the local database holds one).
    ''' </summary>
    Public Sub ObtenerTerminal()
        ' Only the first row is read. If the table is empty, every field keeps its previous value,
        ' so Terminal stays Nothing on a fresh instance.
        Dim DtR As DataTableReader = bd.ConsultaBD_DataTableReader("select Terminal,IdTerminal,MostrarVisorCocina,UtilizaImpresora from PuntoVentaTerminal")
        If DtR.Read Then
            ' Null columns become "" for text and False for flags.
            Terminal = IIf(IsDBNull(DtR("Terminal")), "", DtR("Terminal"))
            idterminal = IIf(IsDBNull(DtR("IdTerminal")), "", DtR("IdTerminal"))
            MostrarVisorCocina = IIf(IsDBNull(DtR("MostrarVisorCocina")), False, DtR("MostrarVisorCocina"))
            Utilizaimpresora = IIf(IsDBNull(DtR("UtilizaImpresora")), False, DtR("UtilizaImpresora"))
        End If
        DtR.Close()
    End Sub

    Public Function obtenerImpresora(Tipo As String, ByRef numCaracteres As Integer) As String
        ' LEFT JOINs keep a ticket type in the result even when it has no printer, port or
        ' terminal mapping. Single quotes in Tipo are doubled so they stay inside the SQL literal.
        Dim Consulta As String = "select comandastickets.campotexto,impresoras.CaracteresLineaPapel,puertoTerminales.secuenciaCorte,puertoTerminales.puerto " &
            "from comandastickets LEFT JOIN Impresoras on comandastickets.idImpresora=Impresoras.idImpresora " &
            "LEFT JOIN TerminalesPuertos on Impresoras.idImpresora=TerminalesPuertos.idimpresora " &
            "LEFT JOIN PuertoTerminales on (TerminalesPuertos.puerto=PuertoTerminales.idPuerto and TerminalesPuertos.terminal=PuertoTerminales.idterminal) " &
            "where comandastickets.tipo='" & Replace(Tipo, "'", "''") & "'"

        Dim DtR As DataTableReader = bd.ConsultaBD_DataTableReader(Consulta)
        obtenerImpresora = ""
        If DtR.Read Then
            obtenerImpresora = DtR("campoTexto")
            ' A printer without a configured line width falls back to 35 characters.
            numCaracteres = IIf(IsDBNull(DtR("CaracteresLineaPapel")), 35, DtR("CaracteresLineaPapel"))
            ' Setting these shared fields is a side effect that later printing calls read.
            secuenciaCorte = IIf(IsDBNull(DtR("secuenciaCorte")), "", DtR("secuenciaCorte"))
            puerto = IIf(IsDBNull(DtR("puerto")), "", DtR("puerto"))
        End If

        DtR.Close()
    End Function

    Public Function obtenerImpresora(bd As ConexionNet, zona As Long, ByRef fuente As String, ByRef numCaracteres As Integer) As String
        ' The INNER JOIN needs a real printer, and the filter on TerminalesPuertos.Terminal keeps
        ' only printers mapped to this terminal, so ObtenerTerminal must have run first.
        Dim Consulta As String = "select comandastickets.campoTexto,impresoras.CaracteresLineaPapel,puertoTerminales.secuenciaCorte,puertoTerminales.puerto,impresoras.nombreFuente " &
            "from comandastickets INNER JOIN Impresoras on comandastickets.idImpresora=Impresoras.idImpresora " &
            "LEFT JOIN TerminalesPuertos on Impresoras.idImpresora=TerminalesPuertos.idimpresora " &
            "LEFT JOIN PuertoTerminales on (TerminalesPuertos.puerto=PuertoTerminales.idPuerto and TerminalesPuertos.terminal=PuertoTerminales.idterminal) " &
            "where comandastickets.Zona=" & zona & " and TerminalesPuertos.Terminal='" & Replace(Terminal, "'", "''") & "'"
        ' "Courier New" survives only when no row matches. A matching row with a null font sets
        ' fuente to "".
        fuente = "Courier New"
        Dim DtR As DataTableReader = bd.ConsultaBD_DataTableReader(Consulta)
        obtenerImpresora = ""

        If DtR.Read Then
            fuente = IIf(IsDBNull(DtR("nombreFuente")), "", DtR("nombreFuente"))
            obtenerImpresora = DtR("campoTexto")
            numCaracteres = IIf(IsDBNull(DtR("CaracteresLineaPapel")), 35, DtR("CaracteresLineaPapel"))
            secuenciaCorte = IIf(IsDBNull(DtR("secuenciaCorte")), "", DtR("secuenciaCorte"))
            puerto = IIf(IsDBNull(DtR("puerto")), "", DtR("puerto"))
        End If
        DtR.Close()
    End Function

    Sub imprimirPreticket()
        ObtenerTerminal()
        ' Zone 1 picks the ticket printer. The literal "" discards the font. The Integer width is
        ' converted back into the string field numCaracteres_ImpTicket.
        impTicket = obtenerImpresora(bd, 1, "", numCaracteres_ImpTicket)
        Dim numdecimales As Integer = obtenerNumdecimales()
        Dim DtR As DataTableReader = bd.ConsultaBD_DataTableReader("select * from ventasPreticket where impresa=0")
        While DtR.Read
            ' An empty printer name, or one containing "videos" in any case, skips the row
            ' entirely. Such a row stays at impresa=0 because the update sits inside this If.
            If impTicket.Length > 0 AndAlso Not LCase(impTicket).Contains("videos") Then
                Dim numVenta As Long = obtenernumventaCabecera(DtR("numVenta"))
                ' The row is marked printed even when no header sale number is found, so it is not
                ' retried.
                If numVenta > 0 Then
                    Dim imprimir As New Imprimir(bd, idterminal, numdecimales, -1, 1)
                    imprimir.ImprimirTicket(impTicket, numCaracteres_ImpTicket, numVenta, "LOCAL", "/", secuenciaCorte, puerto, True)
                End If
                bd.Update_BD_Local("ventasPreticket", "impresa=1", "", False, "numVenta=" & DtR("numVenta"))
            End If
        End While
        DtR.Close()
    End Sub

    Sub ActualizarTotalesCabecera(NumVentaPD As Long)
        Dim Consulta As String
        ' Without GROUP BY the query returns one row even when there are no detail lines, with
        ' NULLs that the code below turns into 0. For example, lines with base1 10 and 5 give
        ' Base1 15.
        Consulta = "select SUM(base1) base1,SUM(iva1) iva1,SUM(total1) total1,SUM(Base2) base2,SUM(Iva2) iva2,SUM(total2) total2,SUM(Base3) base3,SUM(iva3) iva3,SUM(total3) total3,SUM(propina) as propina from detallesventas where numVenta=" & NumVentaPD
        Dim DtR As DataTableReader = bd.ConsultaBD_DataTableReader(Consulta)
        If DtR.Read Then
            ' The update string is a sequence of "<>field</>value" pairs.
            Dim oRegs As String = "<>Base1</>" & IIf(IsDBNull(DtR("base1")), 0, DtR("base1")) & ""
            oRegs = oRegs & "<>iva1</>" & IIf(IsDBNull(DtR("iva1")), 0, DtR("iva1")) & ""
            oRegs = oRegs & "<>total1</>" & IIf(IsDBNull(DtR("total1")), 0, DtR("total1")) & ""
            oRegs = oRegs & "<>Base2</>" & IIf(IsDBNull(DtR("base2")), 0, DtR("base2")) & ""
            oRegs = oRegs & "<>iva2</>" & IIf(IsDBNull(DtR("iva2")), 0, DtR("iva2")) & ""
            oRegs = oRegs & "<>total2</>" & IIf(IsDBNull(DtR("total2")), 0, DtR("total2")) & ""
            oRegs = oRegs & "<>Base3</>" & IIf(IsDBNull(DtR("base3")), 0, DtR("base3")) & ""
            oRegs = oRegs & "<>iva3</>" & IIf(IsDBNull(DtR("iva3")), 0, DtR("iva3")) & ""
            oRegs = oRegs & "<>total3</>" & IIf(IsDBNull(DtR("total3")), 0, DtR("total3")) & ""
            oRegs = oRegs & "<>propina</>" & IIf(IsDBNull(DtR("propina")), 0, DtR("propina")) & ""

            bd.Update_BD_Local("VentasPendientes", oRegs, "", False, "numVenta=" & NumVentaPD)
        Else
            ' This branch writes zero only to Base1, iva1, total1 and Base2.
            Dim oRegs As String = "<>Base1</>" & 0 & ""
            oRegs = oRegs & "<>iva1</>" & 0 & ""
            oRegs = oRegs & "<>total1</>" & 0 & ""
            oRegs = oRegs & "<>Base2</>" & 0 & ""

            bd.Update_BD_Local("VentasPendientes", oRegs, "", False, "numVenta=" & NumVentaPD)
        End If
        DtR.Close()
    End Sub


    Sub ImprimirPedido(numVenta As String, numDecimales As String, codMesa As String, nomMesa As String, nomSalon As String, nomEmpleado As String)
        ObtenerTerminal()
        ' A terminal that shows the kitchen display and has no printer sends the order to the
        ' display instead of printing.
        If MostrarVisorCocina = True And Not Utilizaimpresora Then
            EnvioVisorCocina(numVenta, 5, "")
        Else
            ' Called only for its side effects: it sets the width, cut sequence and port from the
            ' type "F" printer. The returned name is ignored.
            obtenerImpresora("F", numCaracteres_ImpTicket)
            ' Returns every zone whose printer is mapped to this terminal, and each zone gets its
            ' own kitchen slip.
            Dim Consulta As String = "select comandastickets.campoTexto,comandastickets.Zona,comandastickets.textoSalas,impresoras.CaracteresLineaPapel,puertoTerminales.secuenciaCorte,puertoTerminales.puerto " &
            "from comandastickets LEFT JOIN Impresoras on comandastickets.idImpresora=Impresoras.idImpresora " &
            "LEFT JOIN TerminalesPuertos on Impresoras.idImpresora=TerminalesPuertos.idimpresora " &
            "LEFT JOIN PuertoTerminales on (TerminalesPuertos.puerto=PuertoTerminales.idPuerto and TerminalesPuertos.terminal=PuertoTerminales.idterminal) " &
            "where comandastickets.Zona is not null and TerminalesPuertos.Terminal='" & Replace(Terminal, "'", "''") & "'"
            Dim DtR As DataTableReader = bd.ConsultaBD_DataTableReader(Consulta)
            While DtR.Read
                ' Rows missing either the printer text or the zone are skipped.
                If Not IsDBNull(DtR("campoTexto")) And Not IsDBNull(DtR("Zona")) Then
                    Dim impTicket As String = DtR("campoTexto")
                    If impTicket.Length > 0 AndAlso Not LCase(impTicket).Contains("videos") Then

                        Dim imprimir As New Imprimir(bd, idterminal, numDecimales, -1, 1)
                        ' Each zone is printed with the width taken from the "F" printer, not the
                        ' width in its own row.
                        imprimir.imprimirEnvioCocina(numCaracteres_ImpTicket, numVenta, numDecimales, DtR("campoTexto"), DtR("Zona"), DtR("textoSalas"), codMesa, nomMesa, nomSalon, nomEmpleado)
                    End If
                End If
            End While
            DtR.Close()
        End If
    End Sub


End Class
