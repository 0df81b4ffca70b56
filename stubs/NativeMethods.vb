''' <summary>
''' Stand-in, in managed code, for the two Windows kernel32 profile-string functions that
''' NativeMethods declares on Windows: GetPrivateProfileString and WritePrivateProfileString.
''' Sections are [name] lines, keys key=value lines, names matched ignoring case.
''' </summary>
Friend NotInheritable Class NativeMethods

    ''' <summary>
    ''' Copies the key's value, or the default where the file, section or key is missing, into
    ''' retVal, at most size - 1 characters, and returns how many were copied.
    ''' </summary>
    Public Shared Function GetPrivateProfileString(ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByVal retVal As System.Text.StringBuilder, ByVal size As Integer, ByVal filePath As String) As Integer
        Dim lines As List(Of String) = ReadLines(filePath)
        Dim sectionEnd As Integer
        Dim index As Integer = FindKey(lines, section, key, sectionEnd)
        Dim value As String = defaultValue
        If index >= 0 Then value = lines(index).Substring(lines(index).IndexOf("="c) + 1).Trim()
        If value.Length > size - 1 Then value = value.Substring(0, Math.Max(size - 1, 0))
        retVal.Clear().Append(value)
        Return value.Length
    End Function

    ''' <summary>
    ''' Sets the key in its section, replacing its value or adding the key, and the section and
    ''' the file where they are missing. Returns 1, as the Windows function does on success.
    ''' </summary>
    Public Shared Function WritePrivateProfileString(ByVal section As String, ByVal key As String, ByVal value As String, ByVal filePath As String) As Integer
        Dim lines As List(Of String) = ReadLines(filePath)
        Dim sectionEnd As Integer
        Dim index As Integer = FindKey(lines, section, key, sectionEnd)
        If index >= 0 Then
            lines(index) = key & "=" & value
        Else
            If sectionEnd < 0 Then
                lines.Add("[" & section & "]")
                sectionEnd = lines.Count
            End If
            lines.Insert(sectionEnd, key & "=" & value)
        End If
        System.IO.File.WriteAllLines(filePath, lines)
        Return 1
    End Function

    Private Shared Function ReadLines(ByVal filePath As String) As List(Of String)
        If Not System.IO.File.Exists(filePath) Then Return New List(Of String)
        Return New List(Of String)(System.IO.File.ReadAllLines(filePath))
    End Function

    ' Gives the index of the key's line in the section, or -1. sectionEnd is where a new key of
    ' the section goes (after its last non-empty line), or -1 where the section is missing.
    Private Shared Function FindKey(ByVal lines As List(Of String), ByVal section As String, ByVal key As String, ByRef sectionEnd As Integer) As Integer
        Dim inSection As Boolean = False
        sectionEnd = -1
        For i As Integer = 0 To lines.Count - 1
            Dim line As String = lines(i).Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                inSection = String.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
                If inSection Then sectionEnd = i + 1
            ElseIf inSection AndAlso line.Length > 0 Then
                sectionEnd = i + 1
                Dim pos As Integer = line.IndexOf("="c)
                If pos > 0 AndAlso String.Equals(line.Substring(0, pos).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
            End If
        Next
        Return -1
    End Function
End Class
