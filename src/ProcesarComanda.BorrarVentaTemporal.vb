' These methods remove a temporary sale and its kitchen-order rows from the database, and pick the
' business day a sale belongs to. BorrarVentaTemporal runs the removal in order: it records each
' detail line, calls AnularCabecera_Factura_Temp, and then deletes the detail lines, the header
' and the kitchen-send rows. All SQL is built by string concatenation and run through the
' ConexionNet passed in. AsignarDiaVenta reads per-key hour limits and returns today or yesterday.
Imports FireSharp.Config
Imports FireSharp.Response
Imports FireSharp.Interfaces
Imports ThoughtWorks.QRCode.Codec
Imports DisenoTicket
Imports UtilidadesNet

Partial Public Class ProcesarComanda

#Region "facturas con deudas temporal"

    Sub BorrarVentaTemporal(bd As ConexionNet, ByVal numVentaTemporal As Long, ByVal disco_num As String)


        ' Passing -1 means no line filter, so every line of the sale is recorded; this has to run
        ' before the deletes below, or nothing would be left to record.
        AnularDetalle_Factura_Temp(bd, numVentaTemporal, codigo:=-1, codEmp:=-1, linea:=-1)
        AnularCabecera_Factura_Temp(bd, disco_num, numVentaTemporal, -1)
        ' With codigo -1 the line filter is skipped and all lines of the sale are deleted.
        BorrarDetalle_Factura_Temp(bd, numVentaTemporal, -1, -1, -1, False)
        BorrarCabecera_Factura_Temp(bd, numVentaTemporal)
        ' LINEAS_MOVIMIENTOS is already empty for this sale at this point; this call also clears
        ' the closed and auxiliary line tables.
        BorrarEnviosAcocina(bd, numVentaTemporal)
    End Sub


#End Region


#Region "envio a cocina"


    ''' <summary>
    ''' The counts returned by GrabacionBD are stored but never checked, so a failed delete does not
    ''' stop the next one.
    ''' </summary>
    Sub BorrarEnviosAcocina(bd As ConexionNet, ByVal numVenta As Long)
        Dim sql As String = "DELETE FROM LINEAS_MOVIMIENTOS WHERE Numero_Factura=" & numVenta
        Dim resultado_insert As Integer = bd.GrabacionBD(sql)

        sql = "DELETE FROM Lineas_Movimientos_Cerrados WHERE Numero_Factura=" & numVenta
        resultado_insert = bd.GrabacionBD(sql)

        sql = "DELETE FROM Lineas_Movimientos_Auxiliar WHERE Numero_Factura=" & numVenta
        resultado_insert = bd.GrabacionBD(sql)

    End Sub

#End Region


#Region "Borrar venta temporal"

    Sub BorrarCabecera_Factura_Temp(bd As ConexionNet, ByVal numVenta As Long)
        Dim sql As String = "DELETE FROM MOVIMIENTOS WHERE Numero_Factura=" & numVenta
        Dim resultado_insert As Integer = bd.GrabacionBD(sql)
    End Sub


    ''' <summary>
    ''' With codigo -1, all lines of the sale go. With codigo 5 and borratodo False, only the row
    ''' with Venta=5, CodEmp=codEmp and Linea=linea goes, along with that key's
    ''' TECLAS_INTRO_MOVIMIENTOS rows. With codigo 5 and borratodo True, the whole sale goes and
    ''' TECLAS_INTRO_MOVIMIENTOS is left untouched.
    ''' </summary>
    Sub BorrarDetalle_Factura_Temp(bd As ConexionNet, ByVal numVenta As Long, Optional ByVal codigo As Long = -1, Optional ByVal codEmp As Long = -1, Optional linea As Integer = -1, Optional borratodo As Boolean = False)
        Dim sql As String = "DELETE FROM LINEAS_MOVIMIENTOS WHERE Numero_Factura=" & numVenta
        If codigo > -1 Then

            If borratodo = False Then
                sql = sql & " AND Venta=" & codigo & " AND  CodEmp=" & codEmp & " AND Linea=" & linea

                bd.GrabacionBD("DELETE FROM TECLAS_INTRO_MOVIMIENTOS WHERE Numero_Factura=" & numVenta & " And Tecla=" & codigo)
            End If

        End If
        Dim resultado_insert As Integer = bd.GrabacionBD(sql)
    End Sub


    ''' <summary>
    ''' For each matching line, this builds an INSERT INTO Lineas_movimientos_anuladas statement as
    ''' text and stores it in tbErrores, with quotes doubled. The insert itself is not executed
    ''' here.
    ''' </summary>
    Sub AnularDetalle_Factura_Temp(bd As ConexionNet, ByVal NumFactura As Long, Optional ByVal codigo As Long = -1, Optional codEmp As Long = -1, Optional linea As Integer = -1)

        Dim sqllog As String
        Dim sql As String = "SELECT * FROM LINEAS_MOVIMIENTOS WHERE Numero_Factura=" & NumFactura
        If codigo > -1 Then
            sql = sql & " AND Venta=" & codigo & " AND  CodEmp=" & codEmp & " AND Linea=" & linea
        End If
        Dim dt_reader_det As DataTableReader = bd.ConsultaBD_DataTableReader(sql)
        While dt_reader_det.Read

            sqllog = "INSERT INTO Lineas_movimientos_anuladas SET Usuario='" & dt_reader_det.Item("Usuario") & "',"
            sqllog = sqllog & "Fecha='" & dt_reader_det.Item("Fecha") & "',"
            sqllog = sqllog & "Hora='" & dt_reader_det.Item("Hora") & "',"
            sqllog = sqllog & "Venta=" & dt_reader_det.Item("Venta") & ","
            sqllog = sqllog & "Cen_Pro=" & dt_reader_det.Item("Cen_pro") & ","
            sqllog = sqllog & "Linea=" & dt_reader_det.Item("Linea") & ","
            sqllog = sqllog & "Numero_Factura=" & dt_reader_det.Item("Numero_Factura") & ","
            sqllog = sqllog & "CodEmp=" & dt_reader_det.Item("CodEmp") & ","
            ' Only -1 is kept as -1; any other flag value is written as 0.
            sqllog = sqllog & "PreUnitLibre=" & IIf(dt_reader_det.Item("PreUnitLibre") = -1, -1, 0) & ","
            sqllog = sqllog & "Invitacion=" & IIf(dt_reader_det.Item("Invitacion") = -1, -1, 0) & ","
            ' A null price is written as 0, so the stored statement still has a value.
            sqllog = sqllog & "Precio=" & IIf(IsDBNull(dt_reader_det.Item("Precio")), "0", dt_reader_det.Item("Precio")) & ","
            sqllog = sqllog & "Cantidad=" & dt_reader_det.Item("Cantidad") & ","
            sqllog = sqllog & "TipoIva=" & dt_reader_det.Item("TipoIva") & ","
            sqllog = sqllog & "CanSer=" & dt_reader_det.Item("CanSer") & ","
            sqllog = sqllog & "Mesa=" & dt_reader_det.Item("Mesa") & ","
            sqllog &= "TipoLinea=0,"
            ' The annulment date and time come from the local clock in the current culture's short
            ' formats.
            sqllog = sqllog & "FechaAnulacion='" & Date.Now.ToShortDateString() & "',"
            sqllog = sqllog & "HoraAnulacion='" & Date.Now.ToShortTimeString() & "',"
            sqllog = sqllog & "Terminal='" & dt_reader_det.Item("Terminal") & "',"
            sqllog &= "Estado=0"

            bd.Insert_BD_Local("tbErrores", "Sentencia='" & Replace(sqllog, "'", "''") & "'", "", False, "")
        End While

        dt_reader_det.Close()
    End Sub


#End Region

#Region "Dia de venta"

    ''' <summary>
    ''' Default limits are start 3 and end 4. At 02:30, the hour 2 is less than 3, so the result is
    ''' yesterday; at 10:00 it is today. If end is not greater than start, the result is always
    ''' today. The result keeps the current time of day.
    ''' </summary>
    Function AsignarDiaVenta(bd As ConexionNet, ByVal identificador As String) As Date
        Dim horaFinLimit As Integer = 4
        Dim horaInicioLimit As Integer = 3
        Dim fechaLimitacion As Date = Date.Now
        Dim horaActual As Integer = Date.Now.Hour
        Dim idTecla As Long
        ' If parsing fails, idTecla stays 0.
        Long.TryParse(identificador, idTecla)
        Dim sqlLimitacion As String = "SELECT * FROM TECLAS_LIMITACION WHERE Tecla=" & idTecla & " And offonAct=1 "

        Dim dt_reader As DataTableReader = bd.ConsultaBD_DataTableReader(sqlLimitacion)
        ' Only the first matching row is used.
        If dt_reader.Read Then

            If Not IsDBNull(dt_reader.Item("HoraFinInicio")) Then
                ' Only the hour is kept, so a limit of 03:45 acts as 3.
                horaFinLimit = CDate(dt_reader.Item("HoraFinInicio")).Hour
            End If

            If Not IsDBNull(dt_reader.Item("HoraInicio")) Then
                horaInicioLimit = CDate(dt_reader.Item("HoraInicio")).Hour
            End If

        End If
        dt_reader.Close()


        If horaFinLimit > horaInicioLimit Then
            If horaActual < horaInicioLimit Then
                fechaLimitacion = fechaLimitacion.AddDays(-1)
            End If
        End If


        Return fechaLimitacion

    End Function


#End Region


End Class
