' Builds a new Excel workbook through late-bound COM automation and fills Sheet1 with the
' payment-slip send history held in 送付履歴Array. Only entries flagged for output are written, one
' row each. A title row and a header row come first, and data starts at row 3. The status-bar
' progress bar follows the loop over the whole array. Sheet layout and page setup are handed to
' hikaeFormat and printSetup, and any exception is rethrown to the caller.
Namespace payMent
Partial Public Class frmpayMent
    Inherits System.Windows.Forms.Form


#Region "送付履歴Excel"
    '**********************************************************************************
    '　処理名：送付履歴の一覧をExcelに出力する処理
    '
    '　機能：送付履歴一覧をExcelシートに転送する
    '
    '　戻り値：True-正常終了
    '　機能：Excelシートにデータを設定する
    '      
    '　備考：
    '**********************************************************************************
    Private Function 履歴Excel() As Boolean

        ' Declared As Object so every Excel member is resolved at run time, with no interop
        ' reference needed.
        Dim xlAppExcel As Object
        Dim i As Integer
        ' Next worksheet row to write; it advances only when an entry is output, so skipped
        ' entries leave no blank rows.
        Dim lngA As Long

        '初期値設定
        i = 0
        lngA = 0

        Try
            'フラグセット
            Call flagSet()

            'マウスポインタ変更
            Cursor.Current = Cursors.WaitCursor
            'Excelオブジェクト取得
            xlAppExcel = CreateObject("Excel.Application")
            With xlAppExcel
                'ブックを開く
                .Workbooks.Add()

                'ワークシートの設定
                With .Worksheets("Sheet1")
                    .Select()
                    'ワークシート体裁設定処理
                    If Not hikaeFormat(xlAppExcel.Worksheets("Sheet1")) Then
                        ' When layout fails, the Else branch is skipped, so neither the headers
                        ' nor the data are written.
                        Call errProc("frmpayMent-履歴Excel", "ｼｰﾄ定義に失敗しました。")
                    Else
                        '各種項目名セット
                        .Cells(1, 1).Value = Date.Now & "作成"
                        With .Cells(1, 4)
                            .Value = "払込票送付履歴"
                            .HorizontalAlignment = xlCenter
                        End With
                        ' Row 1 holds the creation timestamp in A, the title in D and the result
                        ' of sortName in F.
                        .Cells(1, 6).Value = sortName()
                        .Cells(2, 1).Value = "作成日"
                        .Cells(2, 2).Value = "依頼人名"
                        .Cells(2, 3).Value = "郵便番号"
                        .Cells(2, 4).Value = "住所"
                        .Cells(2, 5).Value = "電話番号"
                        .Cells(2, 6).Value = "金額"
                        .Range(.Cells(2, 1), .Cells(2, 6)).HorizontalAlignment = xlCenter
                        With .Range(.Cells(2, 1), .Cells(2, 6))
                            .HorizontalAlignment = xlCenter
                            .Borders(xlEdgeTop).LineStyle = xlContinuous
                            .Borders(xlEdgeBottom).LineStyle = xlContinuous
                        End With

                        With ToolStripProgressBar
                            'プログレスバー設定処理
                            .Maximum = 送付履歴Array.Count
                            .Visible = True
                        End With
                        ToolStripStatusLabelOp.Text = "エクセルにデータ出力中です..."

                        '配列の値を取得する
                        '一行目は項目名だから、二行目からデータを設定する
                        lngA = 3
                        ' For example, flags "*", "", "*" on entries 0 to 2 write rows 3 and 4.
                        For i = 0 To 送付履歴Array.Count - 1
                            'データが存在する項目のみ出力処理を行う
                            If 送付履歴Array(i).printFlag = "*" Then
                                ' Text format is set before the value so Excel keeps entries such
                                ' as postal codes and phone numbers as typed, including leading
                                ' zeros.
                                .Cells(lngA, 1).NumberFormat = "@"
                                .Cells(lngA, 1).Value = 送付履歴Array(i).作成日

                                .Cells(lngA, 2).NumberFormat = "@"
                                .Cells(lngA, 2).Value = 送付履歴Array(i).依頼人名

                                .Cells(lngA, 3).NumberFormat = "@"
                                .Cells(lngA, 3).Value = 送付履歴Array(i).郵便番号

                                .Cells(lngA, 4).NumberFormat = "@"
                                .Cells(lngA, 4).Value = 送付履歴Array(i).住所

                                .Cells(lngA, 5).numberformat = "@"
                                .Cells(lngA, 5).Value = 送付履歴Array(i).電話番号

                                ' Written as a comma-grouped string; for example, 1234567 becomes
                                ' 1,234,567.
                                .Cells(lngA, 6).Value = Format(送付履歴Array(i).金額, "#,##0")
                                lngA = lngA + 1
                            End If

                            'progress
                            ToolStripProgressBar.Value = i + 1
                            'メッセージポンプ
                            System.Windows.Forms.Application.DoEvents()
                        Next

                        'ページ設定
                        If Not printSetup(xlAppExcel.Worksheets("Sheet1"), "$1:$2", 0, 0) Then
                            ' Unlike the layout check, this failure does not skip the remaining
                            ' steps of this method.
                            Call errProc("frmpayMent-履歴Excel", "ﾍﾟｰｼﾞ設定に失敗しました。")
                        End If

                        ' Applied after all rows exist, so the size covers the title, header and
                        ' data rows alike.
                        .UsedRange.Font.Size = 10
                        .Cells(3, 1).Select()

                        '処理終了
                        ToolStripStatusLabelOp.Text = Nothing
                        ToolStripProgressBar.Visible = False
                    End If

                End With

                'マウスポインタをもとに戻す
                Cursor.Current = Cursors.Default

                'Excelをフォームに表示
                'CreateObjectでいきなり表示しようとすると、パソコンによっては変更を保存するかどうか
                '確認するプロンプトを出さずに、プログラム上ではいきなり終了するなどの支障をきたす
                '場合があります。
                .Visible = True
            End With

            ' Reached whenever no exception escapes the Try block.
            Return True

        Catch ex As Exception
            ' Rethrows with the original stack trace, leaving handling to the caller.
            Throw
        End Try

    End Function
#End Region

End Class
End Namespace
