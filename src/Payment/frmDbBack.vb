' Copies the pay.mdb database from the application folder into a folder the user picks. Choosing a
' folder fills txtPath and enables btnCopy, so a copy can start only after a non-empty path has
' been chosen. chkDup, ticked on load, decides whether an existing pay.mdb at the target is
' overwritten or the copy is refused. After a confirmed copy succeeds the form closes, and each
' handler passes exceptions to errProc with its own name.
Namespace payMent
Public Class frmDbBack

    Private Sub frmDbBack_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            Me.Dispose()
        Catch ex As Exception
            Call errProc("frmDbBack_FormClosing", ex.ToString)
        End Try
    End Sub

    Private Sub frmDbBack_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
            ' Copying stays disabled until btnSelect_Click supplies a folder, and overwriting is
            ' the default.
            btnCopy.Enabled = False
            chkDup.Checked = True
        Catch ex As Exception
            Call errProc("frmDbBack_Load", ex.ToString)
        End Try
    End Sub

    Private Sub btnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect.Click
        Dim fs As New FolderBrowserDialog()
        Try
            fs.Description = "保存先（バックアップ先）を選択して下さい"
            fs.RootFolder = Environment.SpecialFolder.MyComputer
            fs.SelectedPath = "C:\"
            If fs.ShowDialog = Windows.Forms.DialogResult.OK Then
                With txtPath
                    .Text = Nothing
                    .Text = fs.SelectedPath
                End With
                '選択された時にコピーボタンを有効にする
                If Len(txtPath.Text) Then
                    ' Len returns the path length, which converts to True only when it is
                    ' non-zero.
                    btnCopy.Enabled = True
                End If
            End If

            fs.Dispose()
        Catch ex As Exception
            Call errProc("frmDbBack_btnSelect_Click", ex.ToString)
        End Try
    End Sub

    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click
        Dim rtn As String = Nothing
        Dim orgPath As String = Nothing
        Dim tgtPath As String = Nothing

        Try
            rtn = MsgBox("バックアップを実行します", MsgBoxStyle.YesNo Or MsgBoxStyle.Information, "payMent")
            ' Only a Yes answer continues; No leaves the form open with nothing copied.
            If rtn = vbYes Then


                'ファイルコピー中はマウスポインタを砂時計にする
                Cursor.Current = Cursors.WaitCursor

                '元となるファイル（Accessファイル）
                If Strings.Right(FETCHCLS.GetAppPath(), 1) = "\" Then
                    ' Adds a separator only when needed, so "C:\App" gives "C:\App\pay.mdb" and
                    ' "C:\" gives "C:\pay.mdb".
                    orgPath = FETCHCLS.GetAppPath() & "pay.mdb"
                Else
                    orgPath = FETCHCLS.GetAppPath() & "\pay.mdb"
                End If
                'コピー先となるファイル
                If Strings.Right(txtPath.Text, 1) = "\" Then
                    ' A folder of "D:\Backup" gives "D:\Backup\pay.mdb".
                    tgtPath = txtPath.Text & "pay.mdb"
                Else
                    tgtPath = txtPath.Text & "\pay.mdb"
                End If

                If chkDup.Checked Then
                    'バックアップの実行
                    System.IO.File.Copy(orgPath, tgtPath, True)
                Else
                    ' Dir returns an empty string when no file matches, and VB treats that as
                    ' equal to Nothing, so a non-empty result means pay.mdb already exists.
                    If Dir(tgtPath) <> Nothing Then
                        MsgBox("同一名のファイルが存在する為コピーできません", MsgBoxStyle.Exclamation, "バックアップ")
                        Exit Sub
                    End If
                    ' Passing False makes File.Copy throw if the target exists, and the Catch
                    ' below handles that.
                    System.IO.File.Copy(orgPath, tgtPath, False)
                End If

                'ファイルコピー終了後、Cursorsをデフォルトに戻す
                System.Windows.Forms.Cursor.Current = Cursors.Default
                MsgBox("バックアップが完了しました", MsgBoxStyle.Information, "payMent")
                'フォームを閉じる (FormClosing で解放)
                Me.Close()
            End If

        Catch ex As Exception
            ' A failed copy lands here, so the form stays open without the completion message.
            Call errProc("frmDbBack_btnCopy_Click", ex.ToString)
        End Try
    End Sub
End Class
End Namespace
