' Stand-in for the maker's library DisenoTicket: Imprimir, its ticket printing (a printer driver).
' Each call writes one line to standard output naming the method, the printer, the sale and, where
' given, the zone. It reads no database and lays out no ticket.
Imports UtilidadesNet

Public Class Imprimir
    Public Sub New(bd As ConexionNet, idterminal As String, numDecimales As Integer, a As Integer, b As Integer, Optional c As Boolean = False)
    End Sub

    Public Sub ImprimirTicket(impresora As String, numCaracteres As Integer, numVenta As Long, a As String, b As String,
                              secuenciaCorte As String, puerto As String, c As Boolean, Optional d As Boolean = False, Optional e As Boolean = False)
        Linea("ImprimirTicket", impresora, numVenta)
    End Sub

    Public Function imprimirEnvioCocina(numCaracteres As Integer, numVenta As Object, numDecimales As Object, impresora As Object, zona As Object,
                                        textoSalas As Object, codMesa As Object, nomMesa As Object, nomSalon As Object, nomEmpleado As Object,
                                        Optional a As Boolean = False, Optional b As Integer = -1, Optional c As Integer = -1) As String
        Return Linea("imprimirEnvioCocina", impresora, numVenta, zona)
    End Function

    Public Sub ImpresionRecordatorioCocina(numCaracteres As Integer, numVenta As Long, numDecimales As Integer, impresora As String,
                                           a As Object, b As Integer, c As String, d As String)
        Linea("ImpresionRecordatorioCocina", impresora, numVenta)
    End Sub

    Public Sub ReimpresionEnvioCocina(numCaracteres As Integer, numVenta As Object, numDecimales As Object, impresora As Object, numEnvio As Integer,
                                      zona As Object, ranuraPago As Object, nomSalon As Object)
        Linea("ReimpresionEnvioCocina", impresora, numVenta, zona)
    End Sub

    Private Shared Function Linea(metodo As String, impresora As Object, venta As Object, Optional zona As Object = Nothing) As String
        Dim texto As String = metodo & " impresora=" & impresora & " venta=" & venta & If(zona Is Nothing, "", " zona=" & zona)
        Console.WriteLine(texto)
        Return texto
    End Function
End Class
