' The host's part, and no more: opens the SQLite file named on the command line (applying the
' schema when it has no tables yet), hands the connection to the library and runs one round of
' what the POS polls.
Module Program
    Sub Main(args As String())
        Dim bd As New ConexionNet("Data Source=" & args(0))
        If Not bd.ConsultaBD_DataTableReader("select name from sqlite_master where type='table'").HasRows Then
            bd.GrabacionBD(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Esquema.sql")))
        End If
        GFunciones.Conexion = bd
        Dim procesar As New ProcesarComanda(bd) With {.disco_num = "1", .procesador = "1"}
        Dim comprobar As New ComprobarComandas(bd) With {.disco_num = "1"}
        procesar.obtenerDatosPedido()
        procesar.imprimirPreticket()
        procesar.imprimirRecordatorio()
        comprobar.imprimirPreticket()
        comprobar.ActualizarCabeceraFacturaTemp()
    End Sub
End Module
