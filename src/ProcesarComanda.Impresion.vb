' Prints the kitchen and bar tickets of a sale and their extra copies, or sends the sale to the
' kitchen display when that display is on without a printer. ImprimirPedido reads the sale's
' detail lines for the current terminal and prints one send ticket for each line that qualifies.
' After each ticket it reprints copies using the latest send id from ObtenerUltimoEnvio.
' continuarImprimiendo decides whether copies are still due. The copy counts come from printer
' settings, defaulting to 1. Sale numbers go into SQL only after NumeroVentaSql has parsed them.
Imports System.Drawing.Printing
Imports System.Globalization
Imports UtilidadesNet
Imports DisenoTicket
Imports Newtonsoft.Json

Partial Public Class ProcesarComanda
    ''' <summary>
    ''' Connection used by the query methods here; the two copy-count functions take their own
    ''' connection argument instead.
    ''' </summary>
    Dim bd As ConexionNet
    ''' <summary>
    ''' Joined after disco_num to form the terminal id given to the Imprimir objects that print
    ''' copies.
    ''' </summary>
    Public procesador As String

#Region "IMPRESION"
    Public Sub ImprimirPedido(ByVal numVenta As String, ByVal numDecimales As String, ByVal codMesa As String, ByVal nomMesa As String, ByVal nomSalon As String, ByVal nomEmpleado As String)
        ' Must run first, because the display check and the detail query depend on what it loads,
        ' such as Terminal.
        ObtenerTerminal()
        If (MostrarVisorCocina = True And Utilizaimpresora = False) Then
            EnvioVisorCocina(numVenta, 5, "PEDIDO PENDIENTE DE CONFIRMAR")
            Exit Sub
        End If
        Dim copias_cocina As Integer = ObtenerCopiasCocina(bd)
        Dim copias_barra As Integer = ObtenerCopiasBarra(bd)
        Dim impresora As String = obtenerImpresora(bd, 5, "", numCaracteres_ImpTicket)
        ' Single quotes in Terminal are doubled so that the value stays inside its SQL string
        ' literal.
        Dim consulta As String = "SELECT enviococina, codzona, cantidad, ranurapago FROM ventas_detalle WHERE numventa=" & NumeroVentaSql(numVenta) & " AND codterminal='" & Replace(Terminal, "'", "''") & "'"
        Dim table As DataTableReader
        table = bd.ConsultaBD_DataTableReader(consulta)
        Do While table.Read
            If (Not IsDBNull(table("enviococina"))) AndAlso (Not IsDBNull(table("codzona"))) Then
                Dim prebill As String = table("enviococina")
                ' Skips lines with an empty send mark and any mark that contains "P".
                If prebill.Length > 0 AndAlso prebill.Contains("P") = False Then
                    ' Evaluated before the ticket below is printed, so it reflects the line's
                    ' print state at that moment.
                    Dim seguirImprimiendo As Boolean = continuarImprimiendo(numVenta, table("codzona"))
                    Dim ds_ImpTicket As New Imprimir(bd, idterminal, numDecimales, -1, 1, True)
                    Dim datos As String = ds_ImpTicket.imprimirEnvioCocina(numCaracteres_ImpTicket, numVenta, numDecimales, table("enviococina"), table("codzona"), table("ranurapago"), codMesa, nomMesa, nomSalon, nomEmpleado, False, -1, -1)
                    'PER-637-ImpC ---- INICIO -- copias de tickets --Impresión de cocina
                    Dim dsImpTicket As Imprimir
                    Dim copia As Integer
                    ' The copy count includes the original ticket. For example, copias_barra = 3
                    ' runs the loop for copies 1 to 2, which gives two reprints plus the original.
                    If copias_barra > 1 And seguirImprimiendo = True Then
                        ' The mark is a string compared with a number, so a mark of "4" matches.
                        ' Value 4 uses the bar count and value 5 below uses the kitchen count.
                        If table("enviococina") = 4 Then
                            Dim numenvios As Integer = ObtenerUltimoEnvio(numVenta)
                            For copia = 1 To copias_barra - 1
                                dsImpTicket = New Imprimir(bd, disco_num & procesador, numDecimales, -1, 1, False)
                                dsImpTicket.ReimpresionEnvioCocina(numCaracteres_ImpTicket, numVenta, numDecimales, table("enviococina"), numenvios, table("codzona"), table("ranurapago"), nomSalon)
                            Next
                        End If
                    End If
                    If copias_cocina > 1 And seguirImprimiendo = True Then
                        If table("enviococina") = 5 Then
                            Dim numenvios As Integer = ObtenerUltimoEnvio(numVenta)
                            For copia = 1 To copias_cocina - 1
                                dsImpTicket = New Imprimir(bd, disco_num & procesador, numDecimales, -1, 1, False)
                                dsImpTicket.ReimpresionEnvioCocina(numCaracteres_ImpTicket, numVenta, numDecimales, table("enviococina"), numenvios, table("codzona"), table("ranurapago"), nomSalon)
                            Next
                        End If
                    End If
                    'PER-637-ImpC ---- FIN -- copias de tickets --Impresión de cocina
                End If
            End If
        Loop
        table.Close()
    End Sub

    Function ObtenerUltimoEnvio(ByVal numpedido As String) As Integer
        ' Stays -1 when the sale has no send rows, because MAX then returns NULL.
        ObtenerUltimoEnvio = -1
        Dim tabla As DataTableReader
        Dim consulta As String
        consulta = "select max(idenvio) as 'numenvios' from venta_envios where numventa=" + NumeroVentaSql(numpedido)
        tabla = bd.ConsultaBD_DataTableReader(consulta)
        If tabla.Read Then
            If Not IsDBNull(tabla("numenvios")) Then
                ObtenerUltimoEnvio = tabla("numenvios")
            End If
        End If
        tabla.Close()
    End Function

    Private Shared Function NumeroVentaSql(ByVal numVenta As String) As String
        ' Throws on text that is not a whole number, so only digits and an optional sign reach the
        ' SQL. NumberStyles.Integer trims white space, so " 42 " becomes "42".
        Return Long.Parse(numVenta, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' numventa is declared Integer, so a sale number passed as a string is converted on the call.
    ''' </summary>
    Function continuarImprimiendo(ByVal numventa As Integer, ByVal codzona As Long) As Boolean
        continuarImprimiendo = False
        Dim consulta As String = "select count(*) as 'pendientes_imprimir', sum(impreso) as 'impresos' from ventas_detalle where numventa=" & numventa & " and codzona=" & codzona
        Dim tabla As DataTableReader
        tabla = bd.ConsultaBD_DataTableReader(consulta)
        Do While tabla.Read
            ' The aggregate gives one row. For example, 5 lines with 3 marked printed leaves 2
            ' pending, which returns True.
            Dim pendientes_imprimir As Long = tabla("pendientes_imprimir") - tabla("impresos")
            If pendientes_imprimir <> 0 Then 'AÚN QUEDAN PRODUCTOS POR IMPRIMIR
                continuarImprimiendo = True
                Exit Do
            End If
        Loop
        tabla.Close()
    End Function

    Public Function ObtenerCopiasCocina(ByVal bd As ConexionNet) As Integer
        ObtenerCopiasCocina = 1
        Dim tabla As DataTableReader
        tabla = bd.ConsultaBD_DataTableReader("SELECT copias FROM check_Impresoras WHERE accion='IMPRESORA COCINA'")
        If tabla.Read Then
            ' Only the first settings row is used. A NULL count falls back to 1.
            ObtenerCopiasCocina = IIf(IsDBNull(tabla("copias")), 1, tabla("copias"))
        End If
        tabla.Close()
    End Function

    Public Function ObtenerCopiasBarra(ByVal bd As ConexionNet) As Integer
        ObtenerCopiasBarra = 1
        Dim tabla As DataTableReader
        tabla = bd.ConsultaBD_DataTableReader("SELECT copias FROM check_Impresoras WHERE accion='IMPRESORA BARRA'")
        If tabla.Read Then
            ObtenerCopiasBarra = IIf(IsDBNull(tabla("copias")), 1, tabla("copias"))
        End If
        tabla.Close()
    End Function
#End Region

End Class
