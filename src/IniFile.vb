''' <summary>
''' Reads an ini file such as the till's chaplin.ini: [section] headers and key=value lines.
''' </summary>
Public Class IniFile
    Private ReadOnly sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Reads the file; unless append is set, what an earlier Load read is dropped first.
    ''' </summary>
    Public Sub Load(ByVal path As String, ByVal append As Boolean)
        If Not append Then sections.Clear()
        Dim section As Dictionary(Of String, String) = Nothing
        For Each line As String In IO.File.ReadAllLines(path, System.Text.Encoding.Default)
            line = line.Trim()
            If line.StartsWith("[") And line.EndsWith("]") Then
                Dim name As String = line.Substring(1, line.Length - 2).Trim()
                If Not sections.TryGetValue(name, section) Then
                    section = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    sections(name) = section
                End If
            ElseIf section IsNot Nothing And line.Contains("=") And Not line.StartsWith(";") Then
                Dim at As Integer = line.IndexOf("="c)
                section(line.Substring(0, at).Trim()) = line.Substring(at + 1).Trim()
            End If
        Next
    End Sub

    ''' <summary>
    ''' The value of key in section, or "" when either is missing.
    ''' </summary>
    Public Function GetKeyValue(ByVal section As String, ByVal key As String) As String
        Dim keys As Dictionary(Of String, String) = Nothing
        Dim value As String = Nothing
        If sections.TryGetValue(section, keys) AndAlso keys.TryGetValue(key, value) Then Return value
        Return ""
    End Function
End Class
