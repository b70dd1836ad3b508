' Stand-in for the Windows profile functions of kernel32 (GetPrivateProfileString and
' WritePrivateProfileString), which do not exist under Mono on Linux. Same names and arguments
' as the Declare lines they replace; the file is kept in UTF-8.
Module Kernel32

    ''' <summary>
    ''' Windows strips one pair of enclosing quotes from a value that is read; this stub returns the
    ''' value with its quotes.
    ''' </summary>
    Private Function FindKey(lines As List(Of String), section As String, key As String, ByRef sectionEnd As Integer) As Integer
        Dim inSection As Boolean = False
        sectionEnd = -1
        For i As Integer = 0 To lines.Count - 1
            Dim t = lines(i).Trim()
            If t.StartsWith("[") AndAlso t.EndsWith("]") Then
                If inSection Then Return -1
                inSection = t.Substring(1, t.Length - 2).Trim().Equals(section, StringComparison.OrdinalIgnoreCase)
                If inSection Then sectionEnd = i + 1
            ElseIf inSection AndAlso t.Contains("=") Then
                If t.Split({"="c}, 2)(0).Trim().Equals(key, StringComparison.OrdinalIgnoreCase) Then Return i
                sectionEnd = i + 1
            End If
        Next
        Return -1
    End Function

    Private Function ReadLines(fileName As String) As List(Of String)
        If Not IO.File.Exists(fileName) Then Return New List(Of String)
        Return New List(Of String)(IO.File.ReadAllLines(fileName, System.Text.Encoding.UTF8))
    End Function

    Public Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim lines = ReadLines(lpFileName), sectionEnd As Integer
        Dim i = FindKey(lines, lpApplicationName, lpKeyName, sectionEnd)
        Dim value = If(i < 0, lpDefault, lines(i).Split({"="c}, 2)(1).Trim())
        If value.Length > nSize - 1 Then value = value.Substring(0, nSize - 1)
        lpReturnedString.Clear().Append(value)
        Return value.Length
    End Function

    ''' <summary>
    ''' A Nothing lpString writes "key=" here, where Windows deletes the key, and a Nothing
    ''' lpKeyName is not treated as the request to delete the whole section.
    ''' </summary>
    Public Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Dim lines = ReadLines(lpFileName), sectionEnd As Integer
        Dim i = FindKey(lines, lpApplicationName, lpKeyName, sectionEnd)
        If i >= 0 Then
            lines(i) = $"{lpKeyName}={lpString}"
        ElseIf sectionEnd >= 0 Then
            lines.Insert(sectionEnd, $"{lpKeyName}={lpString}")
        Else
            lines.Add($"[{lpApplicationName}]")
            lines.Add($"{lpKeyName}={lpString}")
        End If
        IO.File.WriteAllLines(lpFileName, lines)
        Return 1
    End Function
End Module
