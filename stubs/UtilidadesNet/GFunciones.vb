' Stand-in for the maker's library UtilidadesNet: module GFunciones, the same database calls as
' ConexionNet, made on the connection that the host hands in through Conexion.
Public Module GFunciones
    Public Conexion As ConexionNet

    Public Function ConsultaBD_DataTableReader(sql As String) As DataTableReader
        Return Conexion.ConsultaBD_DataTableReader(sql)
    End Function

    Public Function GrabacionBD(sql As String) As Integer
        Return Conexion.GrabacionBD(sql)
    End Function

    Public Function Update_BD_Local(tabla As String, campos As String, x As String, y As Boolean, condicion As String,
                                    Optional a As Boolean = False, Optional b As String = "", Optional c As String = "",
                                    Optional d As String = "", Optional e As Integer = -1) As Integer
        Return Conexion.Update_BD_Local(tabla, campos, x, y, condicion, a, b, c, d, e)
    End Function

    Public Function Insert_BD_Local(tabla As String, campos As String, x As String, y As Boolean, z As String) As Integer
        Return Conexion.Insert_BD_Local(tabla, campos, x, y, z)
    End Function
End Module
