' スタブ: kernel32 の GetPrivateProfileStringA / WritePrivateProfileStringA (Mono にはない) の代わり。
' ini ファイルを Shift_JIS のテキストとして読み書きする。セクション名とキー名は大文字小文字を区別しない。
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Public Module Kernel32Ini

    Private ReadOnly ShiftJis As Encoding = Encoding.GetEncoding(932)

    Private Function ReadLines(ByVal file As String) As List(Of String)
        If Not IO.File.Exists(file) Then Return New List(Of String)
        Return New List(Of String)(IO.File.ReadAllLines(file, ShiftJis))
    End Function

    ''' <summary>
    ''' キーの行番号を返す。sectionEnd にはセクションの最後の行の次を、セクションがなければ -1 を入れる。
    ''' </summary>
    Private Function FindKey(ByVal lines As List(Of String), ByVal section As String, ByVal key As String, _
                             ByRef sectionEnd As Integer) As Integer
        Dim inSection As Boolean = False
        sectionEnd = -1
        For i As Integer = 0 To lines.Count - 1
            Dim line As String = lines(i).Trim()
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                inSection = String.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
                If inSection Then sectionEnd = i + 1
            ElseIf inSection Then
                If line <> "" Then sectionEnd = i + 1
                Dim eq As Integer = line.IndexOf("="c)
                If eq > 0 AndAlso String.Equals(line.Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' 値 (なければ既定値) を Chr(0) で終えて lpReturnedString に入れ、その文字数を返す。
    ''' </summary>
    Public Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, _
                                            ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim lines = ReadLines(DAO.DBEngine.LocalPath(lpFileName))
        Dim sectionEnd As Integer
        Dim index As Integer = FindKey(lines, lpAppName, lpKeyName, sectionEnd)
        ' A Nothing section or key just gives the default here, where Windows instead lists the
        ' section or key names.
        Dim value As String = If(lpDefault, "")
        If index >= 0 Then
            Dim line As String = lines(index)
            value = line.Substring(line.IndexOf("="c) + 1).Trim()
        End If
        If value.Length > nSize - 1 Then value = value.Substring(0, Math.Max(nSize - 1, 0))
        lpReturnedString = value & Chr(0) & Space(Math.Max(nSize - value.Length - 1, 0))
        Return value.Length
    End Function

    ''' <summary>
    ''' キーの値を書き換える。キーやセクションがなければ追加し、ファイルがなければ作る。
    ''' </summary>
    Public Function WritePrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, _
                                              ByVal lpFileName As String) As Integer
        Dim file As String = DAO.DBEngine.LocalPath(lpFileName)
        Dim lines = ReadLines(file)
        Dim sectionEnd As Integer
        Dim index As Integer = FindKey(lines, lpAppName, lpKeyName, sectionEnd)
        ' A Nothing value writes "key=" here, where Windows deletes the key, and a Nothing key
        ' removes no section.
        Dim entry As String = lpKeyName & "=" & lpString
        If index >= 0 Then
            lines(index) = entry
        ElseIf sectionEnd >= 0 Then
            lines.Insert(sectionEnd, entry)
        Else
            lines.Add("[" & lpAppName & "]")
            lines.Add(entry)
        End If
        IO.File.WriteAllLines(file, lines, ShiftJis)
        Return 1
    End Function
End Module
