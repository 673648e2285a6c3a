''' <summary>
''' Reads and writes ini files ("[Section]" lines followed by "Key=Value" lines) in managed code, the
''' way GetPrivateProfileString and WritePrivateProfileString treat them: section and key names match
''' without regard to case, and a missing file or key gives the default.
''' </summary>
Public Module inihandler

    ''' <summary>
    ''' Returns the value of Key in Section, cut to BufferSize - 1 characters, or DefaultValue.
    ''' </summary>
    Public Function ReadValue(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByVal IniFile As String, Optional ByVal BufferSize As Integer = 1024) As String
        On Error Resume Next
        Dim lines As List(Of String) = ReadLines(IniFile)
        Dim i As Integer = FindKey(lines, Section, Key)
        ReadValue = DefaultValue
        If i > -1 Then ReadValue = Trim(Mid(lines(i), InStr(lines(i), "=") + 1))
        ReadValue = Strings.Left(ReadValue, BufferSize - 1)
        Err.Clear()
    End Function

    ''' <summary>
    ''' Sets Key in Section, adding the section at the end and the key at the end of its section when
    ''' they are missing. The file is created when it does not exist.
    ''' </summary>
    Public Sub WriteValue(ByVal Section As String, ByVal Key As String, ByVal Value As String, ByVal IniFile As String)
        On Error Resume Next
        Dim lines As List(Of String) = ReadLines(IniFile)
        Dim i As Integer = FindKey(lines, Section, Key)
        If i > -1 Then
            lines(i) = Key & "=" & Value
        Else
            i = FindSection(lines, Section)
            If i = -1 Then
                lines.Add("[" & Section & "]")
                i = lines.Count - 1
            End If
            i = i + 1
            Do While i < lines.Count AndAlso Not Trim(lines(i)).StartsWith("[")
                i = i + 1
            Loop
            lines.Insert(i, Key & "=" & Value)
        End If
        IO.File.WriteAllLines(IniFile, lines)
        Err.Clear()
    End Sub

    Public Sub DeleteKey(ByVal Section As String, ByVal Key As String, ByVal IniFile As String)
        On Error Resume Next
        Dim lines As List(Of String) = ReadLines(IniFile)
        Dim i As Integer = FindKey(lines, Section, Key)
        If i > -1 Then
            lines.RemoveAt(i)
            IO.File.WriteAllLines(IniFile, lines)
        End If
        Err.Clear()
    End Sub

    Private Function ReadLines(ByVal IniFile As String) As List(Of String)
        If IO.File.Exists(IniFile) Then Return New List(Of String)(IO.File.ReadAllLines(IniFile))
        Return New List(Of String)
    End Function

    Private Function FindSection(ByVal lines As List(Of String), ByVal Section As String) As Integer
        For i As Integer = 0 To lines.Count - 1
            If LCase(Trim(lines(i))) = "[" & LCase(Trim(Section)) & "]" Then Return i
        Next
        Return -1
    End Function

    Private Function FindKey(ByVal lines As List(Of String), ByVal Section As String, ByVal Key As String) As Integer
        Dim i As Integer = FindSection(lines, Section)
        If i = -1 Then Return -1
        For i = i + 1 To lines.Count - 1
            If Trim(lines(i)).StartsWith("[") Then Exit For
            If InStr(lines(i), "=") > 0 AndAlso LCase(Trim(Split(lines(i), "=")(0))) = LCase(Trim(Key)) Then Return i
        Next
        Return -1
    End Function
End Module
