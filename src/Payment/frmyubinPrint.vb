Namespace payMent
''' <summary>
''' Slip print dialog, opened from the Print menu's slip item. Lists the requesters marked by
''' flagSet, prints their slips through frmpayMent's print routines (intPrint / printMei) and writes
''' the printed requesters to 送付履歴データ.
''' </summary>
Public Class frmyubinPrint

    ''' <summary>
    ''' VisibleChanged fires on hide as well as on show, so this exit stops the list being rebuilt
    ''' while the dialog closes. Each show rebuilds it from the current printFlag marks.
    ''' </summary>
    Private Sub frmyubinPrint_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        If Not Me.Visible Then Exit Sub
        Try
            '印を付けた依頼人だけを表示
            printView.Items.Clear()
            For Each 依頼人 As FETCHCLS.依頼人 In 依頼人Array
                If 依頼人.printFlag = "*" Then
                    ' Items.Add returns the new ListViewItem, so the subitems are added in column
                    ' order: postal code, the two address lines joined, then the amount grouped,
                    ' e.g. 1234567 becomes "1,234,567".
                    With printView.Items.Add(依頼人.依頼人名)
                        .SubItems.Add(依頼人.郵便番号)
                        .SubItems.Add(依頼人.住所１ & 依頼人.住所２)
                        .SubItems.Add(Format(依頼人.金額, "#,##0"))
                    End With
                End If
            Next
            lblCnt.Text = printView.Items.Count & "件の払込取扱票を印刷します"
            ' With no marked requester both buttons stay disabled, so intPrint is never started
            ' from here on an empty list.
            btnPreview.Enabled = printView.Items.Count > 0
            btnPrint.Enabled = printView.Items.Count > 0
        Catch ex As Exception
            errProc("frmyubinPrint_VisibleChanged", ex.ToString)
        End Try
    End Sub

    Private Sub btnPreview_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPreview.Click
        Try
            ' The preview opens only when intPrint returns True. A False result shows nothing and
            ' reports no message, unlike the print button.
            If frmpayMent.intPrint() Then
                frmpayMent.prtView.ShowDialog()
            End If
        Catch ex As Exception
            errProc("frmyubinPrint-btnPreview_Click", ex.ToString)
        End Try
    End Sub

    Private Sub btnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        Try
            If frmpayMent.intPrint() Then
                frmpayMent.prtDoc.DocumentName = "払込取扱票" '印刷物名設定
                ' History is written only after Print returns. If Print throws, the catch reports
                ' it, no history row is written and the dialog stays open.
                frmpayMent.prtDoc.Print() '印刷実行
                '印刷した依頼人を送付履歴に書き込む (履歴タブは開いたときに読み直す)
                If Not 履歴書込() Then
                    ' A history failure is reported, but the dialog still closes with OK because
                    ' the slips have already printed.
                    errProc("frmyubinPrint-btnPrint_Click", "送付履歴の書き込みに失敗しました")
                End If
                ' Setting DialogResult on a modally shown form closes it and returns this value to
                ' the caller.
                Me.DialogResult = DialogResult.OK
            Else
                errProc("frmyubinPrint-btnPrint_Click", "印刷初期設定に失敗しました")
            End If
        Catch ex As Exception
            errProc("frmyubinPrint-btnPrint_Click", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the marked requesters to 送付履歴データ in one transaction, dated today with
    ''' 削除フラグ "0".
    ''' </summary>
    Private Function 履歴書込() As Boolean
        Dim engine As New DAO.DBEngine
        Dim db As DAO.Database = Nothing
        Dim qd As DAO.QueryDef
        Try
            db = engine.OpenDatabase(FETCHCLS.DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
            ' The transaction starts after the database is open, so all the inserts below are
            ' committed or rolled back together.
            engine.BeginTrans()
            qd = db.CreateQueryDef("", "insert into 送付履歴データ (作成日, 依頼人名, フリガナ, 郵便番号, 住所, 電話番号, 金額, 削除フラグ)" & _
                                   " values (p作成日, p依頼人名, pフリガナ, p郵便番号, p住所, p電話番号, p金額, '0')")
            ' The one QueryDef is reused for every row. Its parameter values are overwritten
            ' before each Execute.
            For Each 依頼人 As FETCHCLS.依頼人 In 依頼人Array
                If 依頼人.printFlag = "*" Then
                    ' Every row of one run gets the same date text, formatted as year/month/day
                    ' with zero-padded month and day.
                    qd.Parameters("p作成日").Value = Format(Date.Today, "yyyy/MM/dd")
                    qd.Parameters("p依頼人名").Value = 依頼人.依頼人名
                    qd.Parameters("pフリガナ").Value = 依頼人.フリガナ
                    qd.Parameters("p郵便番号").Value = 依頼人.郵便番号
                    qd.Parameters("p住所").Value = 依頼人.住所１ & 依頼人.住所２
                    qd.Parameters("p電話番号").Value = 依頼人.電話番号
                    qd.Parameters("p金額").Value = 依頼人.金額
                    qd.Execute()
                End If
            Next
            engine.CommitTrans()
            db.Close()
            Return True
        Catch ex As Exception
            ' Rollback discards every row inserted so far, so a failure partway through leaves no
            ' partial history.
            engine.Rollback()
            If db IsNot Nothing Then db.Close()
            errProc("frmyubinPrint-履歴書込", ex.ToString)
            Return False
        End Try
    End Function
End Class
End Namespace
