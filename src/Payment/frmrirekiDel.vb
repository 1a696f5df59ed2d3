' Lets the user pick a year, month and day, then marks every 送付履歴データ row created before that day
' as deleted. On load, the three combo boxes are filled through COMMONMDL in year, month, day
' order. btnOk_Click later joins their text into the cutoff for an UPDATE, which FETCHCLS.exeSQL
' runs only after a Yes/No confirmation. btnEnd_Click closes and disposes the form.
Namespace payMent
Public Class frmrirekiDel

    Private Sub frmrirekiDel_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '=示方法設定==================================================================================================
        Try
            Me.FormBorderStyle = FormBorderStyle.FixedSingle                            '　フォームの端を固定の一重線の境界に変更してます。
            ' Each fill runs only if the one before it succeeded, so a failed year setup leaves
            ' month and day unfilled and only the first failure is reported through errProc.
            If COMMONMDL.setNen(cmbNen, Nothing, False, False) Then                     '　年コンボボックスのアイテムを設定します。
                If COMMONMDL.setMdate(cmbMonth, Nothing, False) Then                    '　月コンボボックスのアイテムを設定します。
                    If Not COMMONMDL.setDay(cmbDay, Nothing) Then                       '　日コンボボックスのアイテムを設定します。
                        COMMONMDL.errProc("frmrirekiDel-_Load", "日設定に失敗しました")
                    End If
                Else
                    COMMONMDL.errProc("frmrirekiDel-_Load", "月設定に失敗しました")
                End If
            Else
                COMMONMDL.errProc("frmrirekiDel-_Load", "年設定に失敗しました")
            End If
        Catch ex As Exception
            COMMONMDL.errProc("frmrirekiDel_Load", ex.ToString)
        End Try
        '==============================================================================================================
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        '=処理内容----------------------------------------------------------------------------------------------------
        '　送付履歴データ削除設定した年月日より前のデータを削除します。データは削除フラグ「1」に設定されます。
        '　データは削除されません。
        '-------------------------------------------------------------------------------------------------------------
        Dim r As String = Nothing                                                           ' メッセージ返り値
        Dim sql As String = Nothing                                                         ' SQLバッファ
        ' The cutoff is the raw combo text joined with slashes in year/month/day order; it is not
        ' checked here to be a real calendar date.
        Dim tgDay As String = cmbNen.Text & "/" & cmbMonth.Text & "/" & cmbDay.Text         ' 対象年月日

        Try
            '　SQL文作成▲
            sql = "update 送付履歴データ"
            sql = sql & " set 削除フラグ = '1'"
            ' The comparison is strictly less than, so rows whose 作成日 equals the chosen day stay
            ' unflagged; tgDay goes inside quotes as literal text.
            sql = sql & " where 作成日 < '" & tgDay & "'"
            '　▲
            '　メニューの確認▼-----------------------------------------------------------------------------------------
            r = MsgBox(tgDay & "以前の送付済データを削除します", _
                             vbCritical + vbYesNo + vbQuestion, "送付履歴削除")
            If r = vbYes Then
                ' A False result from exeSQL is reported through errProc; on success the form
                ' stays open and shows no further message.
                If Not FETCHCLS.exeSQL(sql, Nothing, Nothing) Then                              '　SQL実行
                    COMMONMDL.errProc("frmrirekiDel-btnOk_Click", "データ削除に失敗しました")
                End If
            End If
            '　▲
        Catch ex As Exception
            COMMONMDL.errProc("frmrirekiDel-btnOk_Click", ex.ToString)
        End Try
    End Sub

    Private Sub btnEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEnd.Click
        '=処理内容----------------------------------------------------------------------------------------------------
        '　フォームを閉じます。
        '-------------------------------------------------------------------------------------------------------------
        Try
            ' Close gives the main window back; Dispose releases the form, so the next opening
            ' starts fresh.
            Me.Close()
            Me.Dispose()                                                                            ' フォーム閉じる
        Catch ex As Exception
            COMMONMDL.errProc("frmrirekiDel-btnEnd_Click", ex.ToString)
        End Try
    End Sub
End Class
End Namespace
