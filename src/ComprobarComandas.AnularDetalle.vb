Imports UtilidadesNet

Partial Public Class ComprobarComandas

    ''' <summary>
    ''' Copies each matching comanda_plato_temp line into anulacion_comandas and stamps the current
    ''' date and time as the cancellation moment. When codigo is left at -1, every line of order
    ''' NumFactura is copied. Any codigo of 0 or more narrows the copy to one dish. In that case
    ''' codEmp and linea must also be real values, because all three conditions are appended
    ''' together.
    ''' </summary>
    Public Sub AnularDetalle_Factura_Temp(ByVal bd As ConexionNet, ByVal NumFactura As Long, Optional ByVal codigo As Long = -1, Optional ByVal codEmp As Long = -1, Optional ByVal linea As Integer = -1)
        Dim sql As String
        sql = "select * from comanda_plato_temp where id_comanda =" & NumFactura
        If codigo > -1 Then
            sql = sql & " and codigo_plato = " & codigo & " and empresa_plato = " & codEmp & " and linea = " & linea
        End If
        Dim drc As DataTableReader = bd.ConsultaBD_DataTableReader(sql)
        While drc.Read
            sql = "id_comanda=" & drc.Item("id_comanda") & ","
            sql &= "codigo_plato=" & drc.Item("codigo_plato") & ","
            sql &= "empresa_plato=" & drc.Item("empresa_plato") & ","
            sql &= "linea=" & drc.Item("linea") & ","
            sql &= "modificadores_plato=" & drc.Item("modificadores_plato") & ","
            sql &= "modificadores_plato2=" & drc.Item("modificadores_plato2") & ","
            sql &= "caja_abierta=" & drc.Item("caja_abierta") & ","
            sql &= "precio_plato=" & drc.Item("precio_plato") & ","
            ' Only -1 is kept as a flag, and any other stored value (for example 1) is written as
            ' 0. invitacion_plato on the next line follows the same rule.
            sql &= "preunitlibre_plato=" & IIf(drc.Item("preunitlibre_plato") = -1, -1, 0) & ","
            sql &= "invitacion_plato=" & IIf(drc.Item("invitacion_plato") = -1, -1, 0) & ","
            ' A NULL user is recorded as "web".
            sql &= "usuario_plato=" & IIf(IsDBNull(drc("usuario_plato")), "web", drc("usuario_plato")) & ","
            sql &= "cantidad_plato=" & drc.Item("cantidad_plato") & ","
            sql &= "tipoiva_plato=" & drc.Item("tipoiva_plato") & ","
            sql &= "canser_plato=" & drc.Item("canser_plato") & ","
            sql &= "mesa_plato=" & drc.Item("mesa_plato") & ","
            sql &= "tipolinea_plato=0,"
            sql &= "fechaanulacion_plato=" & Date.Now.ToShortDateString & ","
            sql &= "horaanulacion_plato=" & Date.Now.ToShortTimeString & ","
            sql &= "terminal_plato=" & drc.Item("terminal_plato") & ","
            sql &= "estado_plato=0"
            bd.Insert_BD_Local("anulacion_comandas", sql, "", False, "")
        End While
        drc.Close()
    End Sub


    ''' <summary>
    ''' Works out which business day a sale counts for. The start and end hours default to 4 and 3
    ''' and are replaced by the hour parts of HoraInicio and HoraFin from the camareros row whose
    ''' codigo equals identificador. The date moves back one day only when the start hour is later
    ''' than the end hour and the current hour is earlier than the end hour. With the defaults,
    ''' 02:00 gives yesterday and 05:00 gives today. The time of day in the result is still that of
    ''' Date.Now.
    ''' </summary>
    Public Function AsignarDiaVenta(ByVal bd As ConexionNet, identificador As String) As Date
        Dim sql As String
        Dim fecha As Date
        Dim hora1 As Integer = 4
        Dim hora2 As Integer = 3
        Dim horaactual As Integer
        fecha = Date.Now
        horaactual = Date.Now.Hour
        sql = "select * from camareros where codigo = '" & Replace(identificador, "'", "''") & "'"
        Dim drc As DataTableReader
        drc = bd.ConsultaBD_DataTableReader(sql)
        If drc.Read Then
            If Not IsDBNull(drc!HoraInicio) Then hora1 = CDate(drc!HoraInicio).Hour
            If Not IsDBNull(drc!HoraFin) Then hora2 = CDate(drc!HoraFin).Hour
        End If
        drc.Close()
        If hora1 > hora2 Then
            If horaactual < hora2 Then
                fecha = fecha.AddDays(-1)
            End If
        End If
        Return fecha
    End Function

End Class
