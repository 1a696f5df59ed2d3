' スタブ: WScript.Shell (Windows Script Host, COM) の代わり。CreateObject("WScript.Shell") が ProgId でこのクラスを作る。
' CreateShortcut(...).Save は .lnk の代わりに、同じ場所へ設定されたターゲットのデスクトップエントリ (.desktop) を書く。
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace IWshRuntimeLibrary

    <ProgId("WScript.Shell")>
    Public Class WshShell
        Public Function CreateShortcut(ByVal PathLink As String) As WshShortcut
            ' Any path is accepted here, while WshShell.CreateShortcut raises an error unless the
            ' name ends in .lnk or .url.
            Return New WshShortcut(DAO.DBEngine.LocalPath(PathLink))
        End Function
    End Class

    Public Class WshShortcut
        Private ReadOnly link As String

        Friend Sub New(ByVal link As String)
            Me.link = link
        End Sub

        Public Property TargetPath As String
        Public Property Description As String
        Public Property IconLocation As String
        Public Property WorkingDirectory As String

        Private ReadOnly Property FullName As String
            Get
                Return Path.ChangeExtension(link, ".desktop")
            End Get
        End Property

        Public Sub Save()
            Dim icon As String = If(IconLocation, "")
            If icon.Contains(",") Then icon = icon.Substring(0, icon.LastIndexOf(","c))
            Dim sb As New StringBuilder
            sb.AppendLine("[Desktop Entry]")
            sb.AppendLine("Type=Application")
            sb.AppendLine("Name=" & Path.GetFileNameWithoutExtension(link))
            sb.AppendLine("Comment=" & Description)
            ' .exe は mono で起動する
            sb.AppendLine("Exec=" & If(TargetPath.EndsWith(".exe", StringComparison.OrdinalIgnoreCase), "mono ", "") & """" & TargetPath & """")
            sb.AppendLine("Path=" & WorkingDirectory)
            sb.AppendLine("Icon=" & icon)
            Directory.CreateDirectory(Path.GetDirectoryName(FullName))
            File.WriteAllText(FullName, sb.ToString, New UTF8Encoding(False))
        End Sub
    End Class

End Namespace
