Namespace payMent
''' <summary>
''' バージョン情報を表示するダイアログ (ヘルプメニューのバージョンから開く)。
''' </summary>
Public Class frmVer
    Inherits System.Windows.Forms.Form

    Private lblVer As New Label
    Private WithEvents btnOk As New Button

    Public Sub New()
        Me.Text = "バージョン情報"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(260, 100)
        With lblVer
            .AutoSize = True
            .Location = New Point(20, 20)
            .Text = My.Application.Info.ProductName & "  Version " & My.Application.Info.Version.ToString
        End With
        With btnOk
            .Text = "OK"
            .Location = New Point(170, 60)
            .DialogResult = DialogResult.OK
        End With
        Me.Controls.Add(lblVer)
        Me.Controls.Add(btnOk)
        Me.AcceptButton = btnOk
    End Sub
End Class
End Namespace
