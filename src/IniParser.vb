''' <summary>
''' Reads an ini file: [section] lines and key=value lines; names are not case sensitive and lines
''' starting with ; are comments.
''' </summary>
Public Class IniParser
    Private ReadOnly _values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(path As String)
        Dim section As String = ""
        For Each raw In IO.File.ReadAllLines(path)
            Dim line = raw.Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                section = line.Substring(1, line.Length - 2).Trim()
            ElseIf line.Contains("=") AndAlso Not line.StartsWith(";") Then
                Dim i = line.IndexOf("=")
                _values(section & "|" & line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
            End If
        Next
    End Sub

    Public Function GetSetting(section As String, key As String) As String
        Dim value As String = Nothing
        _values.TryGetValue(section & "|" & key, value)
        Return value
    End Function

End Class
