Imports UtilidadesNet

Partial Public Class ComprobarComandas

    ''' <summary>
    ''' Builds kitchen-display JSON text in TEMPORAL_JSON. It looks at each venta_tmp_cocina line of
    ''' the sale in zone codzona where UNIDADES minus ENTREGADO is not zero. Before the first such
    ''' line it writes one header row, then one row per pending line, and marks each of those lines
    ''' as fully delivered. Afterwards it stamps the sale's alert rows with the same send number.
    ''' The header, the lines and the alerts all share ind.
    ''' </summary>
    Public Sub EnvioVisorCocina(numventa As Long, codzona As Long, nomzona As String)
        Dim sTablaCocina As String = "venta_tmp_cocina"
        Dim sCampoVenta As String = "IDVENTA"
        Dim sTablaVenta As String = "venta"
        Dim registros_det As DataTableReader

        Dim contLineas As Integer = 0
        Dim ind As Integer = 1
        ' Gives the highest idEnvio in venta_tmp_cocina plus one, or 1 when there is none. A
        ' maximum of 3 gives 4.
        ind = CInt(obtenerIdEnvioCocina(numventa))

        Dim sql_Array As String = "Select " & sTablaVenta & ".MESA, " & sTablaCocina & ".ID, " & sTablaCocina & ".IDLINEA, " & sTablaCocina & ".UNIDADES, " & sTablaCocina & ".ENTREGADO, " & sTablaCocina & ".CODIGO, " & sTablaCocina & ".CODIGOZONA, " &
                                   sTablaVenta & ".IDSALON FROM " & sTablaCocina & " inner join venta on venta_tmp_cocina." & sCampoVenta & " = " & sTablaVenta & ".IDVENTA WHERE venta_tmp_cocina." & sCampoVenta & " = " & numventa &
                                   " and " & sTablaCocina & ".CODZONA = " & codzona
        registros_det = bd.ConsultaBD_DataTableReader(sql_Array)
        Dim SqlAlert As String
        Dim lvCopias As Long
        Dim lvCodigo As String
        While registros_det.Read()
            ' Pending copies: 5 ordered and 2 delivered gives 3. Negative results are also
            ' processed, because only 0 is skipped.
            lvCopias = CLng(registros_det("Unidades") - registros_det("Entregado"))
            lvCodigo = CStr(registros_det("CODIGO"))
            ' A NULL ID is written as 1.
            Dim lvId As Long = CLng(IIf(IsDBNull(registros_det("ID")), 1, registros_det("ID")))
            If lvCopias <> 0 Then
                'Inserta cabecera
                If contLineas = 0 Then
                    ' The header is written once per call, taking its Mesa and CODIGOZONA from the
                    ' first pending row.
                    Dim lvLinea As String = ""
                    lvLinea = ChrW(34) & "IdEnvio" & ChrW(34) & ":" & CStr(ind) & ","
                    lvLinea = lvLinea & ChrW(34) & "IdVenta" & ChrW(34) & ": " & CStr(numventa) & ","
                    lvLinea = lvLinea & ChrW(34) & "NumMesa" & ChrW(34) & ":" & ChrW(34) & IIf(IsDBNull(registros_det("Mesa")), "", registros_det("Mesa")) & ChrW(34) & ","
                    lvLinea = lvLinea & ChrW(34) & "Observaciones" & ChrW(34) & "  :" & ChrW(34) & Date.Now.ToShortTimeString() & ChrW(34) & ","
                    lvLinea = lvLinea & ChrW(34) & "IdCocinero" & ChrW(34) & ": " & ChrW(34) & IIf(IsDBNull(registros_det("Mesa")), "", registros_det("Mesa")) & ChrW(34) & ","
                    ' Holds only the date part, formatted by the current culture.
                    lvLinea = lvLinea & ChrW(34) & "FechaHora" & ChrW(34) & ":" & ChrW(34) & CStr(Date.Now().Date()) & ChrW(34) & ","
                    lvLinea = lvLinea & ChrW(34) & "Mesa" & ChrW(34) & ":" & ChrW(34) & registros_det("MESA") & ChrW(34) & ","
                    lvLinea = lvLinea & ChrW(34) & "NomZona" & ChrW(34) & ":" & ChrW(34) & nomzona & ChrW(34) & ","
                    lvLinea = lvLinea & ChrW(34) & "CodigoZona" & ChrW(34) & ":" & IIf(IsDBNull(registros_det("CODIGOZONA")), 4, registros_det("CODIGOZONA")) & ","
                    ' This counter is based on venta_tmp_Det, unlike ind, which is based on
                    ' venta_tmp_cocina.
                    lvLinea = lvLinea & ChrW(34) & "IdPedido" & ChrW(34) & ":" & CStr(obtenerIndiceEnvioCocina(numventa)) & ","
                    lvLinea += ChrW(34) & "Lineas" & ChrW(34) & ":["
                    lvLinea = lvLinea & ChrW(34) & "IdCamarero" & ChrW(34) & ":" & ObtenerCodCamarero(bd, numventa) & ","
                    lvLinea = lvLinea & ChrW(34) & "IdSalon" & ChrW(34) & ":" & ObtenerCodSalon(bd, numventa) & ","

                    ' Apostrophes are doubled so the JSON text fits inside the SQL literal.
                    bd.Insert_BD_Local("TEMPORAL_JSON", "LINEA='" & Replace(lvLinea, "'", "''") & "'", "", False, "")
                End If
                ' Setting entregado to the full UNIDADES leaves 0 pending, so a later call skips
                ' this line.
                Dim li As Integer = bd.Update_BD_Local("venta_tmp_cocina", "entregado = " & registros_det("Unidades") & " ", "", False, "WHERE IDVENTA = " & CStr(numventa) & " AND IDLINEA = " & registros_det("IDLINEA") & " ", False, "", "", "", -1)

                ' Writes the line's JSON: IdEnvio, Codigo (unquoted), Descripcion (which holds
                ' nomzona) and Unidades (the pending copies). These are followed by numventa,
                ' IDLINEA, codzona and ID as unnamed values.
                bd.GrabacionBD("INSERT INTO TEMPORAL_JSON(LINEA) " &
                                             "VALUES('" & "{" & ChrW(34) & "IdEnvio" & ChrW(34) & ":" & CStr(ind) & "," & ChrW(34) & "Codigo" & ChrW(34) & ":" & lvCodigo & "," & ChrW(34) & "Descripcion" &
                                                ChrW(34) & ":" & ChrW(34) & Replace(nomzona, "'", "''") & ChrW(34) & "," & ChrW(34) & "Unidades" & ChrW(34) & ":" & CStr(lvCopias) & "," & CStr(numventa) & "," & registros_det("IDLINEA") & "," &
                                                codzona & "," & lvId & "}')")
                ' The count is used only to decide whether the header has already been written.
                contLineas = contLineas + 1
            End If
        End While
        registros_det.Close()
        'Ahora las alertas porque se ha pedido el total de las unidades
        SqlAlert = "Select IDLINEA FROM VENTA_TMP_ALERTAS  WHERE Idventa=" & CStr(numventa) & " and IDPRODUCTO= " & 5 & " "

        ' Alert rows of the sale with IDPRODUCTO 5 get ENVIOCOCINA set to ind.
        registros_det = bd.ConsultaBD_DataTableReader(SqlAlert)
        While registros_det.Read()
            Dim li As Integer = bd.Update_BD_Local("VENTA_TMP_ALERTAS", "ENVIOCOCINA = " & CStr(ind) & " ", "", False, "WHERE IDVENTA = " & CStr(numventa) & " and IDPRODUCTO= " & 5 & " ", False, "", "", "", -1)
        End While
        registros_det.Close()

    End Sub

    ''' <summary>
    ''' Returns the IDSALON of the venta row, or -1 when there is no row or the value is NULL.
    ''' Because no return type is declared, the Long comes back as Object.
    ''' </summary>
    Public Function ObtenerCodSalon(bd As ConexionNet, numventa As Long)
        Dim lvSalida As Long = -1
        Dim sql As String = "select IDSALON, IDCAMARERO From venta Where idVenta=" & CStr(numventa)
        Dim dRjEntradas = bd.ConsultaBD_DataTableReader(sql)
        If dRjEntradas.Read = True Then
            lvSalida = CLng(IIf(IsDBNull(dRjEntradas("IDSALON")), -1, dRjEntradas("IDSALON")))
        End If
        dRjEntradas.Close()
        Return lvSalida
    End Function

    ''' <summary>
    ''' Same as ObtenerCodSalon, except that it reads IDCAMARERO.
    ''' </summary>
    Public Function ObtenerCodCamarero(bd As ConexionNet, numventa As Long)
        Dim lvSalida As Long = -1
        Dim sql As String = "select IDSALON, IDCAMARERO From venta Where idVenta=" & CStr(numventa)
        Dim dRjEntradas = bd.ConsultaBD_DataTableReader(sql)
        If dRjEntradas.Read = True Then
            lvSalida = CLng(IIf(IsDBNull(dRjEntradas("IDCAMARERO")), -1, dRjEntradas("IDCAMARERO")))
        End If
        dRjEntradas.Close()
        Return lvSalida
    End Function


    ''' <summary>
    ''' Returns the highest idEnvio in venta_tmp_Det for the sale plus one. It returns 1 when there
    ''' are no rows, because MAX is then NULL.
    ''' </summary>
    Function obtenerIndiceEnvioCocina(numpedido As Long) As Integer

        Dim indice As Integer = 1
        Dim sql As String = "Select max(idEnvio) as IdEnvio From venta_tmp_Det Where idVenta=" & CStr(numpedido)
        Dim dRjEntradas = bd.ConsultaBD_DataTableReader(sql)
        If dRjEntradas.Read = True Then
            If Not IsDBNull(dRjEntradas("IdEnvio")) Then
                indice = CInt(dRjEntradas("IdEnvio") + 1)
            End If
        End If
        dRjEntradas.Close()
        Return indice

    End Function

    ''' <summary>
    ''' Same rule as obtenerIndiceEnvioCocina, but reads venta_tmp_cocina. The value is computed as
    ''' an Integer and returned as a Long.
    ''' </summary>
    Function obtenerIdEnvioCocina(numpedido As Long) As Long

        Dim indice As Integer = 1
        Dim sql As String = "Select max(idEnvio) as IdEnvio From venta_tmp_cocina Where idVenta=" & CStr(numpedido)
        Dim dRjEntradas = bd.ConsultaBD_DataTableReader(sql)
        If dRjEntradas.Read = True Then
            If Not IsDBNull(dRjEntradas("IdEnvio")) Then
                indice = CInt(dRjEntradas("IdEnvio") + 1)
            End If
        End If
        dRjEntradas.Close()
        Return indice

    End Function

    ''' <summary>
    ''' Returns NUM_MESA as text, or an empty string when there is no row or the value is NULL.
    ''' </summary>
    Public Function ObtenerNumMesaXCodigo(codigo As Long) As String
        Dim ret As String = ""
        Dim dr As DataTableReader
        Dim sql As String = "select NUM_MESA from mesas where codMesa=" & codigo
        dr = bd.ConsultaBD_DataTableReader(sql)
        If dr.Read Then
            If Not IsDBNull(dr("NUM_MESA")) Then
                ret = CStr(dr("NUM_MESA"))
            End If
        End If
        dr.Close()
        Return ret
    End Function

    ''' <summary>
    ''' Computes the tax amount from a base and a percentage rate. With tax included it is base −
    ''' base/(1 + rate/100), so 121 at 21 gives 21. With tax excluded it is base × rate/100, so 100
    ''' at 21 gives 21. The result is rounded to 3 decimals, and Math.Round sends midpoints to the
    ''' even digit.
    ''' </summary>
    Public Function ObtenerValorImpuesto(impuestoIncluido As Boolean, base As Double, tipoImpuesto As Double) As Double
        Dim resImpuesto As Double = 0.0
        If impuestoIncluido Then
            resImpuesto = base - (base / (1 + (tipoImpuesto / 100)))
        Else
            resImpuesto = base * (tipoImpuesto / 100)
        End If
        resImpuesto = Math.Round(resImpuesto, 3)
        Return resImpuesto
    End Function

End Class
