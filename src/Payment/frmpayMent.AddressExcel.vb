' Exports a list of recipient addresses to a new Excel workbook through late-bound COM automation,
' which is why strict typing is off. flagSet runs first, and only entries of 依頼人Array whose
' printFlag is "*" become rows. Those rows sit under a two-row title and header block. A progress
' bar and the status label track the loop, and Excel is made visible at the end with the finished
' sheet.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Namespace payMent
Partial Public Class frmpayMent
  Inherits System.Windows.Forms.Form

#Region "フォーム独自処理"
  
#Region "メニュー""宛先印刷"""
#Region "宛先印刷 C印刷物"
  ''' <summary>
  ''' Returns True once Excel has been shown, even when sheet definition or page setup failed, since
  ''' those failures only go to errProc; exceptions are rethrown unchanged to the caller.
  ''' </summary>
  Private Function 宛先Excel() As Boolean
    Dim j As Integer
    Dim lngExcel宛先行 As Long

    Dim myExcel As Object
    Dim Sht As Object

    宛先Excel = False
    Try
      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

      'printFlagプロパティーのセット
      flagSet()

      ' Late binding starts whatever Excel is installed, with no compile-time reference, so every
      ' member call below is resolved at run time.
      myExcel = CreateObject("Excel.Application")
      With myExcel
        .Workbooks.Add()

        Sht = .Worksheets("Sheet1")
        Sht.Select()
        ' If the sheet format fails, no data is written, but Excel is still shown with the empty
        ' workbook.
        If atenaFormat(.Worksheets("Sheet1")) = False Then
          errProc("frmpayMent-宛先Excel", "ｼｰﾄ定義に失敗しました。")
        Else

          'A1にタイトルの設定
          Sht.Cells(1, 1).Value = Date.Today & "作成"
          With Sht.Range(Sht.Cells(1, 3), Sht.Cells(1, 5))
            .MergeCells = True                                          'セルの結合
            .HorizontalAlignment = xlCenter                             '中央に配置
          End With
          '宛先一覧表のセット
          Sht.Cells(1, 3).Value = "宛先データ一覧表"
          '当月分のセット
          Sht.Cells(1, 7).Value = sortName()

          Sht.Cells(2, 1).Value = "依頼人名"
          Sht.Cells(2, 2).Value = "フリガナ"
          Sht.Cells(2, 3).Value = "敬称"
          Sht.Cells(2, 4).Value = "郵便番号"
          Sht.Cells(2, 5).Value = "住所①"
          Sht.Cells(2, 6).Value = "住所②"
          Sht.Cells(2, 7).Value = "電話番号"

          Sht.Range(Sht.Cells(2, 1), Sht.Cells(2, 7)).HorizontalAlignment = xlCenter
          With Sht.Range(Sht.Cells(2, 1), Sht.Cells(2, 7))
            .HorizontalAlignment = xlCenter                             '中央に配置
            .Borders(xlEdgeTop).LineStyle = xlContinuous
            .Borders(xlEdgeBottom).LineStyle = xlContinuous
          End With

          'ﾌﾟﾛｸﾞﾚｽﾊﾞｰの配置
          With ToolStripProgressBar
            ' Maximum counts all entries, not only flagged ones, because Value advances on every
            ' loop pass and ends exactly at Count.
            .Maximum = 依頼人Array.Count
            .Visible = True
          End With

          'ｽﾃｰﾀｽﾊﾞｰの配置
          ToolStripStatusLabelOp.Text = "エクセルにデータ出力中です..."

          ' Rows 1 and 2 hold the title and headers, so data starts at row 3; the row counter
          ' moves only for flagged entries, so flags "*", "", "*" fill rows 3 and 4 with no gap.
          lngExcel宛先行 = 3
          For j = 0 To 依頼人Array.Count - 1
            If 依頼人Array(j).printFlag = "*" Then
              ' Text format "@" is set before each value so entries such as postal codes and phone
              ' numbers keep leading zeros instead of becoming numbers.
              Sht.Cells(lngExcel宛先行, 1).NumberFormat = "@"
              Sht.Cells(lngExcel宛先行, 1).Value = 依頼人Array(j).依頼人名
              Sht.Cells(lngExcel宛先行, 2).NumberFormat = "@"
              Sht.Cells(lngExcel宛先行, 2).Value = 依頼人Array(j).フリガナ
              Sht.Cells(lngExcel宛先行, 3).NumberFormat = "@"
              Sht.Cells(lngExcel宛先行, 3).Value = 依頼人Array(j).敬称
              Sht.Cells(lngExcel宛先行, 4).NumberFormat = "@"
              Sht.Cells(lngExcel宛先行, 4).Value = 依頼人Array(j).郵便番号
              Sht.Cells(lngExcel宛先行, 5).NumberFormat = "@"
              Sht.Cells(lngExcel宛先行, 5).Value = 依頼人Array(j).住所１
              Sht.Cells(lngExcel宛先行, 6).NumberFormat = "@"
              Sht.Cells(lngExcel宛先行, 6).Value = 依頼人Array(j).住所２
              Sht.Cells(lngExcel宛先行, 7).NumberFormat = "@"
              Sht.Cells(lngExcel宛先行, 7).Value = 依頼人Array(j).電話番号

              lngExcel宛先行 = lngExcel宛先行 + 1
            End If

            ToolStripProgressBar.Value = (j + 1)
          Next

          ' Passes rows 1 to 2 as the title range; the progress bar is hidden only when setup
          ' succeeds.
          If printSetup(.Worksheets("Sheet1"), "$1:$2", 0, 0) = True Then
            ToolStripProgressBar.Visible = False
          Else
            errProc("frmpayMent-宛先Excel", "ﾍﾟｰｼﾞ設定に失敗しました。")
          End If

          Sht.UsedRange.Font.Size = 10
          Sht.Cells(3, 1).Select()

          ToolStripStatusLabelOp.Text = vbNullString
        End If

        ' Only the sheet reference is released; the Excel application stays open for the user.
        Sht = Nothing

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        .Visible = True
      End With

      宛先Excel = True
    Catch ex As Exception
      Throw
    End Try
  End Function
#End Region
#End Region
  
#End Region
End Class
End Namespace
