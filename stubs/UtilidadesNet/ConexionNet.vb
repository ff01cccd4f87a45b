' Stand-in for the maker's library UtilidadesNet: ConexionNet, its access to the POS's SQL Server
' database, which can't be had here. It hands every call on to SQLite (Microsoft.Data.Sqlite).
' Of SQL Server's own forms it takes getdate() and SELECT TOP n; nothing else is translated.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class ConexionNet
    Private ReadOnly conexion As SqliteConnection

    ''' <summary>cadenaConexion is a SQLite connection string; the connection stays open.</summary>
    Public Sub New(cadenaConexion As String)
        conexion = New SqliteConnection(cadenaConexion)
        conexion.Open()
        conexion.CreateFunction("getdate", Function() Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>Runs a query and returns the reader of a DataTable holding every row, in plain columns.</summary>
    Public Function ConsultaBD_DataTableReader(sql As String) As DataTableReader
        Dim tabla As New DataTable()
        Using cmd = Comando(sql), lector = cmd.ExecuteReader()
            For i = 0 To lector.FieldCount - 1
                tabla.Columns.Add(lector.GetName(i), GetType(Object))
            Next
            Dim valores(lector.FieldCount - 1) As Object
            While lector.Read()
                lector.GetValues(valores)
                tabla.Rows.Add(valores)
            End While
        End Using
        Return tabla.CreateDataReader()
    End Function

    ''' <summary>Runs a statement and returns the number of rows it changed.</summary>
    Public Function GrabacionBD(sql As String) As Integer
        Using cmd = Comando(sql)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>UPDATE tabla SET campos WHERE condicion; a leading WHERE in condicion is dropped, and an
    ''' empty condicion updates every row.</summary>
    Public Function Update_BD_Local(tabla As String, campos As String, x As String, y As Boolean, condicion As String,
                                    Optional a As Boolean = False, Optional b As String = "", Optional c As String = "",
                                    Optional d As String = "", Optional e As Integer = -1) As Integer
        Using cmd = Comando("")
            Dim nombres = Parametros(campos, cmd)
            condicion = Regex.Replace(If(condicion, ""), "^\s*WHERE\s", "", RegexOptions.IgnoreCase).Trim()
            cmd.CommandText = "UPDATE " & tabla & " SET " & String.Join(", ", nombres.Select(Function(n, i) n & "=@p" & i)) &
                If(condicion = "", "", " WHERE " & condicion)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>INSERT INTO tabla (its columns) VALUES (its values), from campos.</summary>
    Public Function Insert_BD_Local(tabla As String, campos As String, x As String, y As Boolean, z As String) As Integer
        Using cmd = Comando("")
            Dim nombres = Parametros(campos, cmd)
            cmd.CommandText = "INSERT INTO " & tabla & " (" & String.Join(", ", nombres) & ") VALUES (" &
                String.Join(", ", nombres.Select(Function(n, i) "@p" & i)) & ")"
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Function Comando(sql As String) As SqliteCommand
        Dim top = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s", RegexOptions.IgnoreCase)
        If top.Success Then sql = "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
        Dim cmd = conexion.CreateCommand()
        cmd.CommandText = sql
        Return cmd
    End Function

    ''' <summary>Reads campos, either "campo=valor, ..." items split at the commas that stand outside quotes,
    ''' or a run of "&lt;&gt;campo&lt;/&gt;valor" pairs, binds each value to cmd as @p0, @p1, ... and
    ''' returns the field names.</summary>
    Private Shared Function Parametros(campos As String, cmd As SqliteCommand) As List(Of String)
        Dim nombres As New List(Of String)
        Dim agregar = Sub(nombre As String, valor As Object)
                          cmd.Parameters.AddWithValue("@p" & nombres.Count, valor)
                          nombres.Add(nombre.Trim())
                      End Sub
        If campos.TrimStart().StartsWith("<>") Then
            For Each par In campos.Split("<>").Where(Function(p) p.Trim() <> "")
                Dim partes = par.Split("</>")
                agregar(partes(0), If(partes.Length > 1, partes(1), ""))
            Next
            Return nombres
        End If
        Dim item As New StringBuilder()
        Dim enComillas As Boolean = False
        For Each ch In campos & ","
            If ch = "'"c Then enComillas = Not enComillas
            If ch = ","c AndAlso Not enComillas Then
                Dim texto = item.ToString()
                item.Clear()
                If texto.Trim() = "" Then Continue For
                Dim igual = texto.IndexOf("="c)
                agregar(texto.Substring(0, igual), Valor(texto.Substring(igual + 1).Trim()))
            Else
                item.Append(ch)
            End If
        Next
        Return nombres
    End Function

    ''' <summary>A quoted SQL literal or a number keeps its value; anything else is text.</summary>
    Private Shared Function Valor(texto As String) As Object
        If texto.Length >= 2 AndAlso texto.StartsWith("'") AndAlso texto.EndsWith("'") Then
            Return texto.Substring(1, texto.Length - 2).Replace("''", "'")
        End If
        If Not Regex.IsMatch(texto, "^[+-]?(\d+\.?\d*|\.\d+)$") Then Return texto
        Dim entero As Long
        If Long.TryParse(texto, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, entero) Then Return entero
        Return Double.Parse(texto, CultureInfo.InvariantCulture)
    End Function
End Class
