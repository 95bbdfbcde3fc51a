' Stand-in for kernel32's GetPrivateProfileString and WritePrivateProfileString, which Config calls
' and Mono can't load: they read and write the INI file that they are given.
Public Module Kernel32
    ''' <summary>
    ''' Gives the key's value, else lpDefault, in lpReturnedString (at most nSize-1 characters) and
    ''' returns its length.
    ''' </summary>
    Public Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByRef lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
        Dim Lines As List(Of String) = ReadLines(lpFileName)
        Dim Index As Integer = FindKey(Lines, lpApplicationName, lpKeyName)
        Dim Value As String = If(lpDefault, "")
        If Index >= 0 Then Value = Lines(Index).Substring(Lines(Index).IndexOf("="c) + 1).Trim
        If Value.Length > nSize - 1 Then Value = Value.Substring(0, Math.Max(nSize - 1, 0))
        lpReturnedString = Value
        Return Value.Length
    End Function

    ''' <summary>
    ''' Sets the key in its section, adding the section or the file when missing. Returns 0 when
    ''' the file can't be written.
    ''' </summary>
    Public Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Try
            Dim Lines As List(Of String) = ReadLines(lpFileName)
            Dim Entry As String = lpKeyName & "=" & lpString
            Dim Index As Integer = FindKey(Lines, lpApplicationName, lpKeyName)
            Dim Section As Integer = Lines.FindIndex(Function(l) IsSection(l, lpApplicationName))
            If Index >= 0 Then
                Lines(Index) = Entry
            ElseIf Section < 0 Then
                Lines.Add("[" & lpApplicationName & "]")
                Lines.Add(Entry)
            Else
                Dim NextSection As Integer = Lines.FindIndex(Section + 1, Function(l) l.Trim.StartsWith("["))
                Lines.Insert(If(NextSection < 0, Lines.Count, NextSection), Entry)
            End If
            File.WriteAllLines(lpFileName, Lines)
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Function ReadLines(ByVal FileName As String) As List(Of String)
        If File.Exists(FileName) Then Return New List(Of String)(File.ReadAllLines(FileName))
        Return New List(Of String)
    End Function

    Private Function IsSection(ByVal Line As String, ByVal Section As String) As Boolean
        Return String.Equals(Line.Trim, "[" & Section & "]", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function FindKey(ByVal Lines As List(Of String), ByVal Section As String, ByVal Key As String) As Integer
        Dim InSection As Boolean = False
        For i As Integer = 0 To Lines.Count - 1
            Dim Line As String = Lines(i).Trim
            If Line.StartsWith("[") Then
                InSection = IsSection(Line, Section)
            ElseIf InSection AndAlso Line.IndexOf("="c) > 0 AndAlso String.Equals(Line.Substring(0, Line.IndexOf("="c)).Trim, Key, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function
End Module
