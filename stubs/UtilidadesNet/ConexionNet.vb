' Stand-in for the maker's UtilidadesNet library: a small working replacement of its database
' class ConexionNet, with only the members ComprobarComandas calls, over SQLite
' (Microsoft.Data.Sqlite).
Imports Microsoft.Data.Sqlite

Public Class ConexionNet

    Private ReadOnly conexion As SqliteConnection

    ' One pair of the values text: a field name, "=", and a value quoted or bare. A comma outside
    ' single quotes ends the value only when a field name and "=" follow it, or at the end.
    Private Shared ReadOnly Campo As New Regex("\G\s*([A-Za-z_]\w*)\s*=\s*(?:'((?:[^']|'')*)'|((?:'(?:[^']|'')*'|[^'])*?))\s*(?:,(?=\s*[A-Za-z_]\w*\s*=)|,?\s*$)")

    Public Sub New(cadenaConexion As String)
        conexion = New SqliteConnection(cadenaConexion)
        conexion.Open()
    End Sub

    Public Function ConsultaBD_DataTableReader(sql As String) As DataTableReader
        Dim tabla As New DataTable
        Using comando = New SqliteCommand(sql, conexion), lector = comando.ExecuteReader()
            ' Columns of type Object, as a SQLite column may hold values of several types.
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

    Public Function GrabacionBD(sql As String) As Integer
        Using comando = New SqliteCommand(sql, conexion)
            Return comando.ExecuteNonQuery()
        End Using
    End Function

    Public Function Insert_BD_Local(tabla As String, valores As String, opcion1 As String, opcion2 As Boolean, opcion3 As String) As Integer
        Using comando As New SqliteCommand("", conexion)
            Dim campos = SepararCampos(valores, comando)
            comando.CommandText = "INSERT INTO " & tabla & " (" & String.Join(", ", campos) & ") VALUES (" & String.Join(", ", campos.Select(Function(c, i) "@p" & i)) & ")"
            Return comando.ExecuteNonQuery()
        End Using
    End Function

    Public Function Update_BD_Local(tabla As String, valores As String, opcion1 As String, opcion2 As Boolean, where As String,
                                    opcion3 As Boolean, opcion4 As String, opcion5 As String, opcion6 As String, opcion7 As Integer) As Integer
        where = where.Trim()
        If where.Length > 0 AndAlso Not where.StartsWith("WHERE ", StringComparison.OrdinalIgnoreCase) Then where = "WHERE " & where
        Using comando As New SqliteCommand("", conexion)
            Dim campos = SepararCampos(valores, comando)
            comando.CommandText = "UPDATE " & tabla & " SET " & String.Join(", ", campos.Select(Function(c, i) c & " = @p" & i)) & " " & where
            Return comando.ExecuteNonQuery()
        End Using
    End Function

    ' Adds each value as parameter @p0, @p1, … of the command and returns the field names in order.
    Private Shared Function SepararCampos(valores As String, comando As SqliteCommand) As List(Of String)
        Dim campos As New List(Of String)
        Dim m = Campo.Match(valores)
        While m.Success
            Dim valor = If(m.Groups(2).Success, m.Groups(2).Value.Replace("''", "'"), m.Groups(3).Value)
            comando.Parameters.AddWithValue("@p" & campos.Count, valor)
            campos.Add(m.Groups(1).Value)
            m = m.NextMatch()
        End While
        Return campos
    End Function

End Class
