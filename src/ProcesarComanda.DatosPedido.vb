Imports UtilidadesNet

Partial Public Class ProcesarComanda

    Public Sub obtenerDatosPedido()

        Dim numDecimales As Integer
        ' Read once before the loop and passed on as text, so every sale printed in this pass uses
        ' the same decimal count.
        numDecimales = obtenerNumdecimales()
        Dim sql As String
        ' Only unprinted mobile sales in situation 0 are picked up; the IMPRESA=1 update inside
        ' the loop keeps each one from being taken again on a later call.
        sql = "select IDVENTA, IDPROCESADO, RECIBIENDO, MIDIENDO, MESA, IDSALON, DESCRIPCION1, IDSITUACION, IMPRESA, MOVIL from venta  where  IDSITUACION = 0 AND MOVIL  = 1 AND IMPRESA = 0"
        Dim dRjEntradas = bd.ConsultaBD_DataTableReader(sql)
        While dRjEntradas.Read()
            Dim numpedido As String
            numpedido = CStr(dRjEntradas("IDVENTA"))
            Dim IdMesa As String = CStr(dRjEntradas("MESA"))
            Dim numMesa As String
            numMesa = ObtenerNumMesaXCodigo(CLng(IdMesa))
            Dim salon As String
            salon = ObtenerNomSalonXCodigo(CLng(dRjEntradas("IDSALON")))
            Dim observ As String
            observ = CStr(dRjEntradas("DESCRIPCION1"))
            ' The sale is marked printed after this check whether or not anything was pending, so
            ' a sale with nothing pending is never retried.
            If HayPendientes(numpedido) Then
                ' The sale's description is passed in the position ImprimirPedido names
                ' nomEmpleado.
                ImprimirPedido(numpedido, CStr(numDecimales), IdMesa, numMesa, salon, observ)

            End If

            'Ahora Marcamos como ya impresa la venta
            Dim so As Integer = bd.Update_BD_Local("venta", "IMPRESA=1", "", False, "WHERE IDVENTA=" & dRjEntradas("IDVENTA"), False, "", "", "", -1)


        End While
        dRjEntradas.Close()

    End Sub

    Public Function ObtenerNomSalonXCodigo(codigo As Long) As String
        Dim ret As String = ""
        Dim dr As DataTableReader
        ' Returns an empty string when the code has no row or the name is null.
        Dim sql As String = "select NOM_SALON from salones Where CODSALON=" & codigo
        dr = bd.ConsultaBD_DataTableReader(sql)
        If dr.Read Then
            If Not IsDBNull(dr("NOM_SALON")) Then
                ret = CStr(dr("NOM_SALON"))
            End If
        End If
        dr.Close()
        Return ret
    End Function

    Public Function ObtenerImpuestoIncluido(bd As ConexionNet) As Boolean
        Dim impuestoIncluido As Boolean = True

        Dim dr As DataTableReader
        dr = bd.ConsultaBD_DataTableReader("select NUMERIC_VAL from variables_entorno where CAMPO='IMPUESTO_INCLUIDO'")
        If dr.Read Then
            ' Defaults to True when the setting row is missing; a nonzero NUMERIC_VAL converts to
            ' True and 0 to False. It queries the connection passed in, not the class field.
            impuestoIncluido = CBool(dr("NUMERIC_VAL"))
        End If
        dr.Close()
        Return impuestoIncluido
    End Function

End Class
