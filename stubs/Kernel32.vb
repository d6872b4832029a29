' Stand-in for kernel32's GetPrivateProfileString and WritePrivateProfileString, which Mono does
' not provide: they read and write the INI file for real. Sections and keys match without
' regard to case; a missing file, section or key gives the default; writing keeps every other
' line.
Imports System.IO
Imports System.Text

Module Kernel32

    Public Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim lines As List(Of String) = ReadIni(lpFileName)
        Dim value As String = lpDefault
        Dim at As Integer = FindKey(lines, lpApplicationName, lpKeyName, Nothing)
        If at >= 0 Then value = lines(at).Substring(lines(at).IndexOf("="c) + 1).Trim()
        ' As the buffer does, the value is cut to nSize - 1 characters.
        If value.Length > nSize - 1 Then value = value.Substring(0, Math.Max(nSize - 1, 0))
        lpReturnedString.Length = 0
        lpReturnedString.Append(value)
        Return value.Length
    End Function

    ' Replaces the key's value, or adds the key at the end of its section, or adds the section and
    ' the key at the end of the file. Returns 0 when the file cannot be written.
    Public Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Dim lines As List(Of String) = ReadIni(lpFileName)
        Dim sectionEnd As Integer
        Dim at As Integer = FindKey(lines, lpApplicationName, lpKeyName, sectionEnd)
        Dim line As String = lpKeyName & "=" & lpString
        If at >= 0 Then
            lines(at) = line
        ElseIf sectionEnd >= 0 Then
            lines.Insert(sectionEnd, line)
        Else
            lines.Add("[" & lpApplicationName & "]")
            lines.Add(line)
        End If
        Try
            File.WriteAllText(lpFileName, String.Join(vbCrLf, lines) & vbCrLf)
        Catch ex As IOException
            Return 0
        End Try
        Return 1
    End Function

    Private Function ReadIni(ByVal psFileName As String) As List(Of String)
        If Not File.Exists(psFileName) Then Return New List(Of String)
        Return New List(Of String)(File.ReadAllLines(psFileName))
    End Function

    ' The line of the key within the section, or -1. SectionEnd is the line after the section's
    ' header or last key, or -1 when the file has no such section.
    Private Function FindKey(ByVal plLines As List(Of String), ByVal psSection As String, ByVal psKey As String, ByRef SectionEnd As Integer) As Integer
        Dim inSection As Boolean = False
        SectionEnd = -1
        For i As Integer = 0 To plLines.Count - 1
            Dim s As String = plLines(i).Trim()
            If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                inSection = String.Equals(s.Substring(1, s.Length - 2).Trim(), psSection, StringComparison.OrdinalIgnoreCase)
                If inSection Then SectionEnd = i + 1
            ElseIf inSection AndAlso s <> "" Then
                Dim eq As Integer = s.IndexOf("="c)
                If eq > 0 AndAlso String.Equals(s.Substring(0, eq).Trim(), psKey, StringComparison.OrdinalIgnoreCase) Then Return i
                SectionEnd = i + 1
            End If
        Next
        Return -1
    End Function

End Module
