' Builds a printable list of payment slip data in a new Excel workbook driven through late-bound
' COM automation, which is why Option Strict is off. The routine first calls flagSet(), then lets
' haraikomiFormat prepare Sheet1, and writes a title row and column headings in rows 1 and 2. It
' then copies each requester in 依頼人Array whose printFlag is "*" into one row from row 3 on,
' advancing the status-bar progress bar for every entry. Finally it applies print settings through
' printSetup and shows Excel to the user, leaving the workbook open.
Option Strict Off
Option Explicit On

Namespace payMent
Partial Public Class frmpayMent
    Inherits System.Windows.Forms.Form
#Region "FUNCTION Region"
    '       *************************************************************
    '       機能  : 払込取扱票作成(エクセルデータes)
    '       *************************************************************
    Private Function 払込取扱票Excel() As Boolean

        Dim i As Integer = 0
        ' r is the next sheet row to write and moves apart from i because unflagged entries
        ' produce no row.
        Dim r As Long = 0
        Dim xlsAppChuo As Object
        Dim shTemp As Object

        Try
            Cursor.Current = Cursors.WaitCursor

            flagSet()

            ' Late binding needs an installed Excel; every later member call on this Object is
            ' resolved at run time.
            xlsAppChuo = CreateObject("Excel.Application")

            With xlsAppChuo
                .Workbooks.Add()
                shTemp = .Worksheets("Sheet1")
                shTemp.Select()
                'ｎ範印字用セル定義
                If haraikomiFormat(xlsAppChuo.Worksheets("Sheet1")) = False Then
                    ' When sheet formatting fails, nothing else is written, but Excel is still
                    ' shown and True is returned.
                    errProc("frmpayMent-払込取扱票Excel", "ｼｰﾄ定義に失敗しました。")
                Else

                    'ヘッダー出力

                    shTemp.Cells(1, 1).Value = Date.Today & "作成"
                    ' C1 to E1 are merged so the title written into C1 is centred across three
                    ' columns.
                    With shTemp.Range(shTemp.Cells(1, 3), shTemp.Cells(1, 5))
                        .MergeCells = True
                        .HorizontalAlignment = xlCenter
                    End With
                    shTemp.Cells(1, 3).Value = "払込取扱票"


                    shTemp.Cells(1, 8).Value = sortName()


                    shTemp.Cells(2, 1).Value = "依頼人名"
                    shTemp.Cells(2, 2).Value = "フリガナ"
                    shTemp.Cells(2, 3).Value = "敬称"
                    shTemp.Cells(2, 4).Value = "郵便番号"
                    shTemp.Cells(2, 5).Value = "住所①"
                    shTemp.Cells(2, 6).Value = "住所②"
                    shTemp.Cells(2, 7).Value = "電話番号"
                    shTemp.Cells(2, 8).Value = "金額"


                    shTemp.Range(shTemp.Cells(2, 1), shTemp.Cells(2, 8)).HorizontalAlignment = xlCenter            '中央寄せ
                    With shTemp.Range(shTemp.Cells(2, 1), shTemp.Cells(2, 8))
                        .HorizontalAlignment = xlCenter
                        .Borders(xlEdgeTop).LineStyle = xlContinuous
                        .Borders(xlEdgeBottom).LineStyle = xlContinuous
                    End With


                    With ToolStripProgressBar
                        ' Maximum is the full entry count, not the flagged count, because Value
                        ' advances for every entry, including skipped ones.
                        .Maximum = 依頼人Array.Count
                        .Visible = True
                    End With

                    ToolStripStatusLabelOp.Text = "エクセルにデータ出力中です..."

                    ''データ出力
                    r = 3
                    For i = 0 To 依頼人Array.Count - 1

                        ' Example: if only entries 0 and 2 are flagged, they land in rows 3 and 4.
                        If 依頼人Array(i).printFlag = "*" Then
                            ' The text format is set before the value so Excel keeps the value as
                            ' typed instead of converting it, for example keeping leading zeros in
                            ' postal codes and phone numbers.
                            shTemp.Cells(r, 1).NumberFormat = "@"
                            shTemp.Cells(r, 1).Value = 依頼人Array(i).依頼人名
                            shTemp.Cells(r, 2).NumberFormat = "@"
                            shTemp.Cells(r, 2).Value = 依頼人Array(i).フリガナ
                            shTemp.Cells(r, 3).NumberFormat = "@"
                            shTemp.Cells(r, 3).Value = 依頼人Array(i).敬称
                            shTemp.Cells(r, 4).NumberFormat = "@"
                            shTemp.Cells(r, 4).Value = 依頼人Array(i).郵便番号
                            shTemp.Cells(r, 5).NumberFormat = "@"
                            shTemp.Cells(r, 5).Value = 依頼人Array(i).住所１
                            shTemp.Cells(r, 6).NumberFormat = "@"
                            shTemp.Cells(r, 6).Value = 依頼人Array(i).住所２
                            shTemp.Cells(r, 7).NumberFormat = "@"
                            shTemp.Cells(r, 7).Value = 依頼人Array(i).電話番号
                            ' The amount is written as a pre-formatted string, so 12345 becomes
                            ' "12,345".
                            shTemp.Cells(r, 8).Value = Format(依頼人Array(i).金額, "#,##0")

                            r = r + 1
                        End If
                        ToolStripProgressBar.Value = i + 1
                    Next


                    '印刷設定
                    If printSetup(xlsAppChuo.Worksheets("Sheet1"), "$1:$2", 0, 0) = True Then
                        ToolStripProgressBar.Visible = False
                    Else
                        errProc("frmpayMent-払込取扱票Excel", "ﾍﾟｰｼﾞ設定に失敗しました。")
                    End If

                    ' Font size is set after all rows are written so that UsedRange covers every
                    ' filled cell.
                    shTemp.UsedRange.Font.Size = 10
                    shTemp.Cells(3, 1).Select()

                    ToolStripStatusLabelOp.Text = Nothing
                End If

                shTemp = Nothing
                Cursor.Current = Cursors.Default

                ' Excel is made visible only after all writing is done, and it is never quit here,
                ' so the user takes over the workbook.
                .Visible = True
            End With

            Return True

        Catch ex As Exception
            ' Any failure is rethrown unchanged to the caller.
            Throw
        End Try

    End Function

#End Region


End Class
End Namespace
