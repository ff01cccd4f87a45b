<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A fresh SQLite database made from the schema script, handed to both classes as the
''' example does; what the stand-in printer writes is caught.</summary>
Public MustInherit Class BaseDatos
    Protected ReadOnly bd As New ConexionNet("Data Source=:memory:")
    Protected ReadOnly procesar As ProcesarComanda
    Protected ReadOnly comprobar As ComprobarComandas
    Private ReadOnly salida As New IO.StringWriter()

    Protected Sub New()
        bd.GrabacionBD(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Esquema.sql")))
        GFunciones.Conexion = bd
        procesar = New ProcesarComanda(bd) With {.disco_num = "1", .procesador = "1"}
        comprobar = New ComprobarComandas(bd) With {.disco_num = "1"}
        Console.SetOut(salida)
    End Sub

    Protected Sub Sql(ParamArray sentencias As String())
        For Each s In sentencias
            bd.GrabacionBD(s)
        Next
    End Sub

    ''' <summary>The query's first row as invariant text, its values joined by "|" ("" for NULL).</summary>
    Protected Function Valor(consulta As String) As String
        Dim r = bd.ConsultaBD_DataTableReader(consulta)
        If Not r.Read() Then Return Nothing
        Return String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) Convert.ToString(r(i), Globalization.CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>The lines printed since the last call.</summary>
    Protected Function Impreso() As String()
        Dim texto = salida.ToString()
        salida.GetStringBuilder().Clear()
        Return texto.Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries)
    End Function
End Class
