' Works against a local sales database through ConexionNet. It copies a pending ticket header into
' the annulled-tickets table, renames a table, finds the open sale number of a table, and hands
' out consecutive sale numbers from a stored counter. It also checks whether a sale still owes
' money and reads the configured number of decimals. Every method except the cancellation one
' queries through the ConexionLocal field, so that field must hold a connection before they are
' called.
Imports UtilidadesNet.ConexionNet
Imports DisenoTicket.Ticket_Modelo_2
Imports UtilidadesNet
Imports PanelTactil2017.Utilidades
Imports ThoughtWorks.QRCode.Codec
Imports System.Media
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Partial Public Class ComprobarComandas
    Dim ConexionLocal As ConexionNet
    ''' <summary>
    ''' Reads the pending header whose CAB_CODEMPRESA equals NumFactura and inserts one row into
    ''' TICKETS_TEMP_ANULADOS. The VALUES list is positional, so its order must match that table's
    ''' column order. Null columns become 0 or an empty string. If no header matches, nothing is
    ''' written.
    ''' </summary>
    Public Sub AnularCabecera_Factura_Temp(ByVal bd As UtilidadesNet.ConexionNet, ByVal identificador As String, ByVal NumFactura As Long,
                                           Optional ByVal codEmpleadoElimina As Long = -1)
        Dim FechaVenta As Date = AsignarDiaVenta(bd, identificador)
        Dim dt As DataTableReader
        dt = bd.ConsultaBD_DataTableReader("SELECT * FROM TICKETS_TEMP_CABECERA WHERE CAB_CODEMPRESA=" & NumFactura)
        If dt.Read() Then
            Dim SQL As String
            SQL = "INSERT INTO " & "TICKETS_TEMP_ANULADOS" & " VALUES( " & "'" & dt("CAB_CODEMPRESA") & "'"
            ' The cancellation date here and the time below come from the clock, while FechaVenta
            ' further down stores the business sale day.
            SQL = SQL + ", '" & Date.Now.ToShortDateString & "'"
            SQL = SQL + ", '" & dt("CAB_CODTIENDA") & "'"
            SQL = SQL + ", '" & IIf(IsDBNull(dt("CAB_CODCOMANDA")), 0, dt("CAB_CODCOMANDA")) & "'"
            SQL = SQL + ", '" & IIf(IsDBNull(dt("CAB_CODMESA")), 0, dt("CAB_CODMESA")) & "'"
            SQL = SQL + ", '" & dt("CAB_IMPORTE_COBRADO") & "'"
            SQL = SQL + ", '" & IIf(IsDBNull(dt("CAB_HORA_COBRADO")), 0, dt("CAB_HORA_COBRADO")) & "'"
            SQL = SQL + ", '" & IIf(IsDBNull(dt("CAB_PAX")), 0, dt("CAB_PAX")) & "'"
            SQL = SQL + ", '" & IIf(IsDBNull(dt("CAB_DESCUENTO")), 0, dt("CAB_DESCUENTO")) & "'"
            SQL = SQL + ", '" & Date.Now.ToShortTimeString & "'"
            SQL = SQL + ", '" & dt("CAB_CODCAJA") & "'"
            SQL = SQL + ", ''"
            SQL = SQL + ", '" & dt("CAB_NUMTICKET") & "'"
            SQL = SQL + ", '" & dt("CAB_CODEMPLEADO") & "'"
            SQL = SQL + ", '" & dt("CAB_TIPO") & "'"
            SQL = SQL + ", '" & dt("TIPO_DESCUENTO") & "'"
            SQL = SQL + ", '" & dt("IMPORTE_DESCUENTO") & "'"
            ' Normalises the flag: -1 stays -1 and any other value is stored as 0. CAB_IMPRESO is
            ' handled the same way.
            SQL = SQL + ", '" & IIf(dt("CAB_FACTURADO") = -1, -1, 0) & "'"
            SQL = SQL + ", '" & FechaVenta.ToShortDateString & "'"
            SQL = SQL + ", '" & dt("TIPO_IVA") & "'"
            SQL = SQL + ", '" & IIf(dt("CAB_IMPRESO") = -1, -1, 0) & "'"
            SQL = SQL + ", '" & dt("IMPORTE_IVA") & "'"
            SQL = SQL + ", ''"
            SQL = SQL + ", ''"
            SQL = SQL + ", '" & IIf(IsDBNull(dt("CAB_CAMBIO")), "", dt("CAB_CAMBIO")) & "')"
            bd.GrabacionBD(SQL)
        End If
        dt.Close()
    End Sub

    Public Sub GuardarNombreMesa(codMesa As String, nombre As String)
        ' Single quotes in the name are doubled so it fits inside the quoted literal. A
        ' non-numeric codMesa makes Long.Parse throw.
        ConexionLocal.Update_BD_Local("MESAS", "NOMBRE='" & Replace(nombre, "'", "''") & "'", "", False, "COD_MESA=" & Long.Parse(codMesa), False, "", "", "", -1)

    End Sub

    ''' <summary>
    ''' Returns -1 when the table has no pending header. If several rows match, the first one read
    ''' wins.
    ''' </summary>
    Public Function obtenernumventaCabecera(mesa As Long) As Long
        obtenernumventaCabecera = -1
        Dim sql As String
        Dim dt As DataTableReader
        sql = "SELECT CAB_CODEMPRESA FROM TICKETS_TEMP_CABECERA WHERE CAB_CODMESA=" & mesa
        dt = ConexionLocal.ConsultaBD_DataTableReader(sql)
        If dt.Read Then
            obtenernumventaCabecera = dt("CAB_CODEMPRESA")
        End If
        dt.Close()

    End Function

    ''' <summary>
    ''' The counter lives in the CIERRES_CAJA row with ID 0. The stored value is returned and that
    ''' value plus one is written back, so two calls yield for example 5 and then 6. A null value or
    ''' any error returns 1 without advancing the counter.
    ''' </summary>
    Public Function ObtenerNumVenta() As Long
        Dim sql As String
        sql = "SELECT * FROM CIERRES_CAJA where ID=0"
        ObtenerNumVenta = 1
        On Error Resume Next
        Dim dt As DataTableReader
        dt = ConexionLocal.ConsultaBD_DataTableReader(sql)
        If dt.Read Then
            If IsDBNull(dt("CONTINUAR_TICKET")) Then
                ObtenerNumVenta = 1
            Else
                ObtenerNumVenta = dt("CONTINUAR_TICKET")
                ConexionLocal.Update_BD_Local("CIERRES_CAJA", "CONTINUAR_TICKET='" & ObtenerNumVenta + 1 & "'", "", False, "", False, "", "", "", -1)
            End If
        End If
        dt.Close()
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' True as soon as any header row of the sale has CAB_IMPORTE minus CAB_IMPORTE_COBRADO not
    ''' equal to zero; for example, 20 minus 15 gives 5 and therefore True. No rows gives False.
    ''' </summary>
    Public Function HayPendientes(ByVal numVenta As String) As Boolean
        HayPendientes = False
        Dim dt As DataTableReader
        Dim sql As String
        sql = "SELECT * FROM TICKETS_TEMP_CABECERA WHERE CAB_CODEMPRESA = " & Long.Parse(numVenta)
        dt = ConexionLocal.ConsultaBD_DataTableReader(sql)
        Do While dt.Read
            HayPendientes = dt("CAB_IMPORTE") - dt("CAB_IMPORTE_COBRADO") <> 0
            If HayPendientes Then
                Exit Do
            End If
        Loop
        dt.Close()
    End Function

    ''' <summary>
    ''' Defaults to 2 when FULLTACTIL has no row, but a null N_DECIMALES yields 0.
    ''' </summary>
    Public Function obtenerNumdecimales() As Integer
        obtenerNumdecimales = 2
        Dim sql As String
        Dim dt As DataTableReader
        sql = "SELECT  N_DECIMALES FROM FULLTACTIL"
        dt = ConexionLocal.ConsultaBD_DataTableReader(sql)
        If dt.Read Then
            obtenerNumdecimales = IIf(IsDBNull(dt("N_DECIMALES")), 0, dt("N_DECIMALES"))
        End If
        dt.Close()
    End Function


End Class
