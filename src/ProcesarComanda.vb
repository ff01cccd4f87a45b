Imports UtilidadesNet
Imports DisenoTicket

Partial Public Class ProcesarComanda
    Inherits ComprobarComandas

    ''' <summary>
    ''' Same connection object that the constructor also hands to the base class and to `bd`; every
    ''' query and update in this class goes through it.
    ''' </summary>
    Dim conexionBD As ConexionNet
    Public PERMITIR_SELECCION_CAMARERO_COMANDA As Boolean

    ''' <summary>
    ''' The connection goes to the base constructor and is also kept in both `conexionBD` and `bd`,
    ''' so base and derived code share one connection.
    ''' </summary>
    Public Sub New(bd As ConexionNet)
        MyBase.New(bd)
        conexionBD = bd
        Me.bd = bd
    End Sub

#Region "funciones generales"

    ''' <summary>
    ''' Looks up the `PuntoVentaZona` row whose `Terminal` equals `Tipo`. It returns `ImprimirEn`
    ''' and writes `numCaracteres`, plus the class-level `secuenciaCorte` and `puerto` that later
    ''' print calls read. With no matching row it returns "" and leaves all three unchanged. A NULL
    ''' `NumCaracteres` becomes 35.
    ''' </summary>
    Public Function obtenerImpresora(Tipo As String, ByRef numCaracteres As Integer) As String
        ' Single quotes are doubled so the value stays inside the SQL string literal.
        Dim cadenaSelect As String = "SELECT ImprimirEn,NumCaracteres,SecuenciaCorte,Puerto FROM PuntoVentaZona WHERE Terminal='" & Replace(Tipo, "'", "''") & "'"
        Dim modelo As DataTableReader
        modelo = conexionBD.ConsultaBD_DataTableReader(cadenaSelect)
        obtenerImpresora = ""
        If modelo.Read Then
            obtenerImpresora = modelo.Item("ImprimirEn")
            numCaracteres = IIf(IsDBNull(modelo.Item("NumCaracteres")), 35, modelo.Item("NumCaracteres"))
            secuenciaCorte = IIf(IsDBNull(modelo.Item("SecuenciaCorte")), "", modelo.Item("SecuenciaCorte"))
            puerto = IIf(IsDBNull(modelo.Item("Puerto")), "", modelo.Item("Puerto"))
        End If
        modelo.Close()
    End Function

    ''' <summary>
    ''' Same lookup narrowed to one zone and the current `Terminal` member rather than a parameter.
    ''' `fuente` is "TITULO" when no row matches, but "" when a row exists with a NULL `Fuente`.
    ''' </summary>
    Public Function obtenerImpresora(bd As ConexionNet, zona As Long, ByRef fuente As String, ByRef numCaracteres As Integer) As String
        Dim cadenaSelect As String = "SELECT ImprimirEn,Fuente,NumCaracteres,SecuenciaCorte,Puerto FROM PuntoVentaZona WHERE Zona=" & zona & " AND Terminal='" & Replace(Terminal, "'", "''") & "'"
        fuente = "TITULO"
        Dim modelo As DataTableReader
        modelo = bd.ConsultaBD_DataTableReader(cadenaSelect)
        obtenerImpresora = ""
        If modelo.Read Then
            fuente = IIf(IsDBNull(modelo.Item("Fuente")), "", modelo.Item("Fuente"))
            obtenerImpresora = modelo.Item("ImprimirEn")
            numCaracteres = IIf(IsDBNull(modelo.Item("NumCaracteres")), 35, modelo.Item("NumCaracteres"))
            secuenciaCorte = IIf(IsDBNull(modelo.Item("SecuenciaCorte")), "", modelo.Item("SecuenciaCorte"))
            puerto = IIf(IsDBNull(modelo.Item("Puerto")), "", modelo.Item("Puerto"))
        End If
        modelo.Close()
    End Function

#End Region

#Region "ticket"
    ''' <summary>
    ''' Prints every pending preticket (`Enviado='2'`) on the zone 1 printer and marks each as sent.
    ''' `ObtenerTerminal` runs first, so the printer lookup sees the current terminal. If no printer
    ''' is configured, or it names a screen ("pantalla:"), nothing is printed and the rows stay
    ''' pending for a later call.
    ''' </summary>
    Public Sub imprimirPreticket()

        ObtenerTerminal()
        Dim copias As Integer = ObtenerCopiasPreticket()
        Dim fuente As String = ""
        impTicket = obtenerImpresora(conexionBD, 1, fuente, numCaracteres_ImpTicket)

        Dim cadenadcSelect As String = "SELECT * from Documento WHERE Enviado='2' AND TipoDocumento='PreTicket'"
        Dim numdecimales = obtenerNumdecimales()
        Dim reader As DataTableReader
        reader = conexionBD.ConsultaBD_DataTableReader(cadenadcSelect)

        While reader.Read

            ' The test is case-insensitive, so "Pantalla:" also skips printing.
            If impTicket.Length > 0 AndAlso Not LCase(impTicket).Contains("pantalla:") Then
                ' The `Documento` value is translated through `obtenernumventaCabecera`; a result
                ' of 0 or less skips printing, but the row is still marked sent below.
                Dim NumVentaPD As Long = obtenernumventaCabecera(reader("NumVentaPD"))
                If NumVentaPD > 0 Then
                    Dim impresora As New Imprimir(conexionBD, idterminal, numdecimales, -1, 1, False)
                    ' Prints the same ticket `copias` times. With `CopiasPreticket` = 2 it prints
                    ' two cuts for one document row.
                    For i = 1 To copias
                        impresora.ImprimirTicket(impTicket, numCaracteres_ImpTicket, NumVentaPD, "", "", secuenciaCorte, puerto, True, False, False)
                    Next
                End If
                ' Filters on the `Documento` row's own `NumVentaPD`, not the translated one, so
                ' every pending PreTicket row for that sale is marked together.
                conexionBD.Update_BD_Local("Documento", "Enviado='1'", "", False, "NumVentaPD=" & reader("NumVentaPD") & " AND TipoDocumento='PreTicket'", False, "", "", "", -1)
            End If
        End While

        reader.Close()
    End Sub

    ''' <summary>
    ''' Reads only the first `PuntoVentaTerminal` row, with no filter. It yields 1 when the table is
    ''' empty or the column is NULL.
    ''' </summary>
    Public Function ObtenerCopiasPreticket() As Integer
        ObtenerCopiasPreticket = 1
        Dim cadenaPTSelect = "Select * From PuntoVentaTerminal"
        Dim reader As DataTableReader
        reader = conexionBD.ConsultaBD_DataTableReader(cadenaPTSelect)
        If reader.Read Then
            ObtenerCopiasPreticket = IIf(IsDBNull(reader("CopiasPreticket")), 1, reader("CopiasPreticket"))
        End If
        reader.Close()
    End Function

    ''' <summary>
    ''' Same flow as `imprimirPreticket`, but for kitchen reminders (`ImpRecordatorio`) on the zone
    ''' 5 printer, printed once per row. `ImpresionRecordatorioCocina` gets both the translated sale
    ''' number and the original `Documento` value.
    ''' </summary>
    Public Sub imprimirRecordatorio()
        ObtenerTerminal()

        Dim fuente As String = ""
        impTicket = obtenerImpresora(conexionBD, 5, fuente, numCaracteres_ImpTicket)
        Dim cadenadcSelect As String = "SELECT * from Documento WHERE Enviado='2' AND TipoDocumento='ImpRecordatorio'"
        Dim numdecimales = obtenerNumdecimales()
        Dim reader As DataTableReader
        reader = conexionBD.ConsultaBD_DataTableReader(cadenadcSelect)

        While reader.Read

            If impTicket.Length > 0 AndAlso Not LCase(impTicket).Contains("pantalla:") Then
                Dim NumVentaPD As Long = obtenernumventaCabecera(reader("NumVentaPD"))
                If NumVentaPD > 0 Then
                    Dim impresora As New Imprimir(conexionBD, idterminal, numdecimales, -1, 1, False)
                    impresora.ImpresionRecordatorioCocina(numCaracteres_ImpTicket, NumVentaPD, numdecimales, impTicket, reader("NumVentaPD"), -1, "", "")
                End If
                ' Marks the reminder sent even when the translated sale number was 0 or less and
                ' nothing printed.
                conexionBD.Update_BD_Local("Documento", "Enviado='1'", "", False, "NumVentaPD=" & reader("NumVentaPD") & " AND TipoDocumento='ImpRecordatorio'", False, "", "", "", -1)
            End If
        End While

        reader.Close()
    End Sub
    ''' <summary>
    ''' Recomputes four totals for one sale by summing its `VentasPDCabecera` rows, then writes them
    ''' into the matching `VentasPDTotales` row.
    ''' </summary>
    Public Sub ActualizarTotalesCabecera(NumVentaPD As Long)
        Dim tabla As String = "VentasPDCabecera"
        Dim where As String = "NumVentaPD"

        Dim cadenaselect = "SELECT SUM(" & tabla & ".DescuentoImporteTotal) AS SumaDescuentoImporteTotal, SUM(" & tabla & ".IVAImporte) AS SumaIVAImporte, SUM(" & tabla & ".ServicioImporteTotal) AS SumaServicioImporteTotal, SUM(" & tabla & ".RecargoImporteTotal) AS SumaRecargoImporteTotal FROM " & tabla & " WHERE " & where & "=" & NumVentaPD

        Dim reader As DataTableReader
        reader = conexionBD.ConsultaBD_DataTableReader(cadenaselect)
        ' An aggregate query returns one row even when no header rows match, with NULL sums. Those
        ' NULLs become 0 here, so a sale with no header rows gets '0' in every total.
        If reader.Read Then

            Dim camposYvalores As String = "ImporteDescuentosTotal='" & IIf(IsDBNull(reader("SumaDescuentoImporteTotal")), 0, reader("SumaDescuentoImporteTotal")) & "'"
            camposYvalores += ",ImporteIVAIncluido='" & IIf(IsDBNull(reader("SumaIVAImporte")), 0, reader("SumaIVAImporte")) & "'"
            camposYvalores += ",ImporteServicios='" & IIf(IsDBNull(reader("SumaServicioImporteTotal")), 0, reader("SumaServicioImporteTotal")) & "'"
            camposYvalores += ",ImporteRecargos='" & IIf(IsDBNull(reader("SumaRecargoImporteTotal")), 0, reader("SumaRecargoImporteTotal")) & "'"
            conexionBD.Update_BD_Local("VentasPDTotales", camposYvalores, "", False, "NumVentaPD=" & NumVentaPD, False, "", "", "", -1)

        Else
            ' Reached only if the query returns no row at all. It writes the same zeros as the
            ' NULL case.
            Dim camposYvalores As String = "ImporteDescuentosTotal='" & 0 & "'"
            camposYvalores += ",ImporteIVAIncluido='" & 0 & "'"
            camposYvalores += ",ImporteServicios='" & 0 & "'"
            camposYvalores += ",ImporteRecargos='" & 0 & "'"
            conexionBD.Update_BD_Local("VentasPDTotales", camposYvalores, "", False, "NumVentaPD=" & NumVentaPD, False, "", "", "", -1)
        End If

        reader.Close()

    End Sub
#End Region

End Class
