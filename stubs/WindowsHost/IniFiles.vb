' Stand-in for the Windows profile API of kernel32 (GetPrivateProfileStringW and
' WritePrivateProfileStringW): INI files in UTF-16 with a byte order mark, or 8-bit in the
' system code page (1252), read and written as Windows does. The Windows host redirects the
' program's calls here.
Imports System.Runtime.InteropServices

Public NotInheritable Class IniFiles

    ''' <summary>
    ''' The 8-bit code page is fixed at 1252 here, while Windows reads and writes such files in the
    ''' system's active ANSI code page, whatever it is.
    ''' </summary>
    Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    Private Shared ReadOnly Gate As New Object()

    ''' <summary>Copies the value, or the fallback without its trailing blanks, and returns its length.</summary>
    Public Shared Function GetPrivateProfileString(section As String, key As String, fallback As String,
                                                   result As StringBuilder, size As Integer, path As String) As Integer
        Dim value As String = Nothing
        ' A Nothing section or key only gives the fallback here, while the Windows function copies
        ' all section names, or all key names of the section, into the buffer instead.
        If section IsNot Nothing AndAlso key IsNot Nothing Then
            SyncLock Gate
                Dim lines = ReadLines(path, Nothing)
                Dim index = FindKey(lines, section, key)
                If index >= 0 Then value = Unquote(lines(index).Substring(lines(index).IndexOf("="c) + 1).Trim())
            End SyncLock
        End If
        If value Is Nothing Then value = If(fallback, "").TrimEnd(" "c)
        If size <= 0 Then Return 0
        If value.Length > size - 1 Then value = value.Substring(0, size - 1)
        result.Clear().Append(value)
        Return value.Length
    End Function

    ''' <summary>
    ''' Writes key=value, creating the section and the file. A value of Nothing deletes the key, a
    ''' key of Nothing the section; all three Nothing only flushes.
    ''' </summary>
    Public Shared Function WritePrivateProfileString(section As String, key As String, value As String, path As String) As Boolean
        If section Is Nothing AndAlso key Is Nothing AndAlso value Is Nothing Then Return True
        If section Is Nothing OrElse path Is Nothing Then Return Fail(87)
        Try
            SyncLock Gate
                Dim unicode As Boolean
                Dim lines = ReadLines(path, unicode)
                Dim start = FindSection(lines, section)
                If key Is Nothing Then
                    If start >= 0 Then lines.RemoveRange(start, SectionEnd(lines, start) - start)
                Else
                    Dim index = FindKey(lines, section, key)
                    If value Is Nothing Then
                        If index >= 0 Then lines.RemoveAt(index)
                    ElseIf index >= 0 Then
                        lines(index) = key & "=" & value
                    ElseIf start >= 0 Then
                        Dim last = SectionEnd(lines, start)
                        While last > start + 1 AndAlso lines(last - 1).Trim() = ""
                            last -= 1
                        End While
                        lines.Insert(last, key & "=" & value)
                    Else
                        lines.Add("[" & section & "]")
                        lines.Add(key & "=" & value)
                    End If
                End If
                Dim text = String.Join(vbCrLf, lines) & If(lines.Count > 0, vbCrLf, "")
                File.WriteAllText(path, text, If(unicode, New UnicodeEncoding(False, True), Ansi))
            End SyncLock
            Return True
        Catch ex As DirectoryNotFoundException
            Return Fail(3)
        Catch ex As UnauthorizedAccessException
            Return Fail(5)
        Catch ex As IOException
            Return Fail(32)
        End Try
    End Function

    Private Shared Function Fail(code As Integer) As Boolean
        ' Mono keeps the thread's last Win32 error here; the callers read it with GetLastWin32Error.
        GetType(Marshal).GetMethod("SetLastWin32Error", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)?.Invoke(Nothing, New Object() {code})
        Return False
    End Function

    Private Shared Function ReadLines(path As String, ByRef unicode As Boolean) As List(Of String)
        unicode = False
        If path Is Nothing OrElse Not File.Exists(path) Then Return New List(Of String)
        Dim bytes = File.ReadAllBytes(path)
        Dim text As String
        If bytes.Length >= 2 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HFE Then
            unicode = True
            text = Encoding.Unicode.GetString(bytes, 2, bytes.Length - 2)
        Else
            text = Ansi.GetString(bytes)
        End If
        Return text.Replace(vbCrLf, vbLf).Split(ControlChars.Lf).Reverse().SkipWhile(Function(line) line = "").Reverse().ToList()
    End Function

    Private Shared Function FindSection(lines As List(Of String), section As String) As Integer
        For index = 0 To lines.Count - 1
            Dim line = lines(index).Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") AndAlso
               line.Substring(1, line.Length - 2).Trim().Equals(section, StringComparison.OrdinalIgnoreCase) Then Return index
        Next
        Return -1
    End Function

    Private Shared Function SectionEnd(lines As List(Of String), start As Integer) As Integer
        Dim index = start + 1
        While index < lines.Count AndAlso Not lines(index).TrimStart().StartsWith("[")
            index += 1
        End While
        Return index
    End Function

    Private Shared Function FindKey(lines As List(Of String), section As String, key As String) As Integer
        Dim start = FindSection(lines, section)
        If start < 0 Then Return -1
        For index = start + 1 To SectionEnd(lines, start) - 1
            Dim line = lines(index)
            Dim equals = line.IndexOf("="c)
            If equals > 0 AndAlso Not line.TrimStart().StartsWith(";") AndAlso
               line.Substring(0, equals).Trim().Equals(key, StringComparison.OrdinalIgnoreCase) Then Return index
        Next
        Return -1
    End Function

    Private Shared Function Unquote(value As String) As String
        If value.Length >= 2 AndAlso (value(0) = """"c OrElse value(0) = "'"c) AndAlso value(value.Length - 1) = value(0) Then
            Return value.Substring(1, value.Length - 2)
        End If
        Return value
    End Function

End Class
