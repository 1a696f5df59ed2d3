' スタブ: Scripting.FileSystemObject / TextStream (Windows Script Runtime) の代わり。
' 呼ばれるメンバーだけを持ち、テキストファイルを Shift_JIS で読み書きする。
Imports System.IO
Imports System.Text

Namespace Scripting

    Public Enum IOMode
        ForReading = 1
        ForWriting = 2
        ForAppending = 8
    End Enum

    Public Class FileSystemObject

        Private Shared ReadOnly ShiftJis As Encoding = Encoding.GetEncoding(932)

        Private Shared Function LocalPath(ByVal path As String) As String
            Return DAO.DBEngine.LocalPath(path)
        End Function

        Public Function FileExists(ByVal FileSpec As String) As Boolean
            Return File.Exists(LocalPath(FileSpec))
        End Function

        Public Function CreateTextFile(ByVal FileName As String, Optional ByVal Overwrite As Boolean = True, _
                                       Optional ByVal Unicode As Boolean = False) As TextStream
            Dim mode As FileMode = If(Overwrite, FileMode.Create, FileMode.CreateNew)
            ' Unicode is ignored and the file is always Shift_JIS, where the Script Runtime writes
            ' UTF-16 when it is True.
            Return New TextStream(New StreamWriter(New FileStream(LocalPath(FileName), mode, FileAccess.Write), ShiftJis))
        End Function

        Public Function OpenTextFile(ByVal FileName As String, Optional ByVal IOMode As IOMode = IOMode.ForReading, _
                                     Optional ByVal Create As Boolean = False, Optional ByVal Format As Integer = 0) As TextStream
            Dim file As String = LocalPath(FileName)
            If Not Create AndAlso Not IO.File.Exists(file) Then
                Throw New FileNotFoundException("ファイルが見つかりません: " & FileName, FileName)
            End If
            ' Format is ignored too. Create with ForReading still throws here when the file is
            ' missing, because StreamReader opens only existing files, while the real method
            ' creates the file empty.
            Select Case IOMode
                Case IOMode.ForReading
                    Return New TextStream(New StreamReader(file, ShiftJis))
                Case IOMode.ForAppending
                    Return New TextStream(New StreamWriter(file, True, ShiftJis))
                Case Else
                    Return New TextStream(New StreamWriter(file, False, ShiftJis))
            End Select
        End Function
    End Class

    Public Class TextStream
        Private ReadOnly reader As StreamReader
        Private ReadOnly writer As StreamWriter

        Friend Sub New(ByVal reader As StreamReader)
            Me.reader = reader
        End Sub

        Friend Sub New(ByVal writer As StreamWriter)
            Me.writer = writer
            writer.NewLine = vbCrLf
        End Sub

        Public ReadOnly Property AtEndOfStream As Boolean
            Get
                Return reader.Peek() = -1
            End Get
        End Property

        Public ReadOnly Property AtEndOfLine As Boolean
            Get
                Dim c As Integer = reader.Peek()
                Return c = -1 OrElse c = 13 OrElse c = 10
            End Get
        End Property

        Public Function ReadLine() As String
            Return reader.ReadLine()
        End Function

        Public Sub WriteLine(Optional ByVal Text As String = "")
            writer.WriteLine(Text)
        End Sub

        Public Sub Close()
            If reader IsNot Nothing Then reader.Close()
            If writer IsNot Nothing Then writer.Close()
        End Sub
    End Class
End Namespace
