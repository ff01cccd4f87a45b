Imports UtilidadesNet

Partial Public Class ComprobarComandas

    Public Sub AnularDetalle_Factura_Temp(ByVal bd As ConexionNet, ByVal NumFactura As Long, Optional ByVal codigo As Long = -1, Optional ByVal codEmp As Long = -1, Optional ByVal linea As Integer = -1)
        Dim sql As String
        sql = "select * from comanda_plato_temp where id_comanda =" & NumFactura
        If codigo > -1 Then
            sql = sql & " and codigo_plato = " & codigo & " and empresa_plato = " & codEmp & " and linea = " & linea
        End If
        Dim drc As DataTableReader = bd.ConsultaBD_DataTableReader(sql)
        While drc.Read
            sql = "" & drc.Item("id_comanda") & ","
            sql &= "" & drc.Item("codigo_plato") & ","
            sql &= "" & drc.Item("empresa_plato") & ","
            sql &= "" & drc.Item("linea") & ","
            sql &= "" & drc.Item("modificadores_plato") & ","
            sql &= "" & drc.Item("modificadores_plato2") & ","
            sql &= "" & drc.Item("caja_abierta") & ","
            sql &= "" & drc.Item("") & ","
            sql &= "" & IIf(drc.Item("") = -1, -1, 0) & ","
            sql &= "" & IIf(drc.Item("") = -1, -1, 0) & ","
            sql &= "" & IIf(IsDBNull(drc("usuario_plato")), "web", drc("usuario_plato")) & ","
            sql &= "" & drc.Item("") & ","
            sql &= "" & drc.Item("") & ","
            sql &= "" & drc.Item("") & ","
            sql &= "" & drc.Item("") & ","
            sql &= ""
            sql &= "" & Date.Now.ToShortDateString & ","
            sql &= "" & Date.Now.ToShortTimeString & ","
            sql &= "" & drc.Item("") & ","
            sql &= ""
            bd.Insert_BD_Local("anulacion_comandas", sql, "", False, "")
        End While
        drc.Close()
    End Sub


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
        If hora1 > hora2 Then
            If horaactual < hora2 Then
                fecha = fecha.AddDays(-1)
            End If
        End If
        Return fecha
    End Function

End Class
