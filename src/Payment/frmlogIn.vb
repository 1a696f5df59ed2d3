Namespace payMent
''' <summary>
''' 評価期間終了後に limitSet から開くログイン画面。
''' </summary>
Public Class frmlogIn
    Inherits System.Windows.Forms.Form

    Private lblMsg As New Label
    Private WithEvents btnEnd As New Button

    Public Sub New()
        Me.Text = "ログイン"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(280, 100)
        With lblMsg
            .AutoSize = True
            .Location = New Point(20, 20)
            .Text = "評価期間が終了しました。"
        End With
        With btnEnd
            .Text = "閉じる"
            .Location = New Point(180, 60)
            .DialogResult = DialogResult.Cancel
        End With
        Me.Controls.Add(lblMsg)
        Me.Controls.Add(btnEnd)
        Me.CancelButton = btnEnd
    End Sub
End Class
End Namespace
