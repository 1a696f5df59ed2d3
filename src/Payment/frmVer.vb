Namespace payMent
''' <summary>
''' Shows the program's name and version; opened from the Help menu's version item.
''' </summary>
Public Class frmVer

    Private Sub frmVer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            lblVer.Text = My.Application.Info.ProductName & "  Version " & My.Application.Info.Version.ToString
        Catch ex As Exception
            errProc("frmVer_Load", ex.ToString)
        End Try
    End Sub
End Class
End Namespace
