' Fills the form's list views from the shared requester and send-history arrays, and prepares a
' portrait B4 print job with a preview dialog. intFunc fills yubinView or kanriView depending on
' the selected tab, and rirekiFunc fills rirekiView; both then call searchRet. intPrint must run
' before the preview is used: it rebuilds prtDoc, prtFont and prtView and hooks PrintPage. The
' PrintPage handler stores each page's Graphics in prtObj so prtProc can draw text rows with
' prtFont, and printing continues while printMei returns True.
Option Strict Off
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Data

Namespace payMent
Partial Public Class frmpayMent
    Inherits System.Windows.Forms.Form

    Friend WithEvents ToolStripStatusLabelOp As System.Windows.Forms.ToolStripStatusLabel


    ''' <summary>
    ''' Created anew by each intPrint call; the previous instance is disposed first.
    ''' </summary>
    Friend prtDoc As Printing.PrintDocument

    Dim prtFont As Font

    ''' <summary>
    ''' Holds the Graphics of the page being printed, set at the start of each PrintPage event;
    ''' prtProc draws on it, so it is only usable during that event.
    ''' </summary>
    Dim prtObj As Graphics
    Friend prtView As PrintPreviewDialog

    ''' <summary>
    ''' Returns True once the view is filled; any exception is rethrown unchanged. TmpView ends up
    ''' referring to the form's real view, so changes made through it apply to that control.
    ''' </summary>
    Private Function intFunc() As Boolean
        Dim zCount As Integer = 0

        Dim TmpView As New System.Windows.Forms.ListView
        Dim keyPoint As Single
        Try
            ToolStripStatusLabelOp.Text = "データをビューに表示中です..."
            Me.Cursor = Cursors.WaitCursor : Application.DoEvents()
            Dim listItem As System.Windows.Forms.ListViewItem

            ' Tab index 2 fills yubinView with an amount column and message highlighting; every
            ' other tab fills kanriView with the address columns only.
            If Me.yubinTab.SelectedIndex = 2 Then
                ' With no requesters nothing is shown here: the fetch then returns False, and
                ' 依頼dataDisp clears the view itself.
                If COMMONMDL.依頼人Array.Count > 0 Then
                    TmpView = yubinView


                    With TmpView
                        .Items.Clear()
                        .BeginUpdate()
                        For zCount = 0 To COMMONMDL.依頼人Array.Count - 1
                            listItem = New System.Windows.Forms.ListViewItem
                            listItem.Text = COMMONMDL.依頼人Array(zCount).依頼人名
                            listItem.SubItems.Add(COMMONMDL.依頼人Array(zCount).郵便番号)
                            listItem.SubItems.Add(COMMONMDL.依頼人Array(zCount).住所１)
                            listItem.SubItems.Add(COMMONMDL.依頼人Array(zCount).住所２)
                            listItem.SubItems.Add(COMMONMDL.依頼人Array(zCount).電話番号)
                            ' Amounts get thousands separators, e.g. 1234567 becomes "1,234,567".
                            listItem.SubItems.Add(Format(COMMONMDL.依頼人Array(zCount).金額, "#,##0"))

                            '通信欄に記載があったら色変え

                            If COMMONMDL.依頼人Array(zCount).通信欄１ <> " " Or COMMONMDL.依頼人Array(zCount).通信欄２ <> " " Then
                                listItem.BackColor = Color.AliceBlue
                            End If

                            .Items.Add(listItem)
                        Next zCount
                        .EndUpdate()

                        ' Count - 1 >= 14 means 15 or more rows, which widens the view from 465 to
                        ' 479 pixels.
                        If COMMONMDL.依頼人Array.Count - 1 >= 14 Then
                            TmpView.Width = 479
                        Else
                            TmpView.Width = 465
                        End If

                        .Select()
                    End With
                End If
                '送付管理
            Else
                If COMMONMDL.依頼人Array.Count > 0 Then
                    TmpView = kanriView

                    With TmpView
                        .Items.Clear()
                        .BeginUpdate()
                        For zCount = 0 To COMMONMDL.依頼人Array.Count - 1
                            listItem = New System.Windows.Forms.ListViewItem
                            listItem.Text = COMMONMDL.依頼人Array(zCount).依頼人名
                            listItem.SubItems.Add(COMMONMDL.依頼人Array(zCount).郵便番号)
                            listItem.SubItems.Add(COMMONMDL.依頼人Array(zCount).住所１)
                            listItem.SubItems.Add(COMMONMDL.依頼人Array(zCount).住所２)
                            listItem.SubItems.Add(COMMONMDL.依頼人Array(zCount).電話番号)

                            .Items.Add(listItem)

                        Next zCount
                        .EndUpdate()

                        ' The threshold here is one row lower than for yubinView: 14 or more rows
                        ' widen kanriView.
                        If COMMONMDL.依頼人Array.Count - 1 >= 13 Then
                            TmpView.Width = 479
                        Else
                            TmpView.Width = 465
                        End If

                        .Select()
                    End With
                End If

            End If

            ' Runs even when the array is empty and no view was touched.
            Call searchRet()

            ' On an exception the rethrow skips this line, so the wait cursor is not reset there.
            Me.Cursor = Cursors.Default

            Return True

        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function rirekiFunc() As Boolean
        Dim zCount As Integer = 0

        Dim TmpView As New System.Windows.Forms.ListView
        Dim keyPoint As Single
        Try
            ToolStripStatusLabelOp.Text = "データをビューに表示中です..."
            Me.Cursor = Cursors.WaitCursor : Application.DoEvents()

            Dim listItem As System.Windows.Forms.ListViewItem


            ' Cleared before the count check, so an empty history leaves rirekiView empty. This
            ' differs from intFunc, which leaves its views as they were.
            rirekiView.Items.Clear()
            If COMMONMDL.送付履歴Array.Count > 0 Then
                    TmpView = rirekiView

                    With TmpView
                        .Items.Clear()
                        .BeginUpdate()
                        For zCount = 0 To COMMONMDL.送付履歴Array.Count - 1
                            listItem = New System.Windows.Forms.ListViewItem
                            ' History rows start with the creation date and carry a single address
                            ' field, unlike the requester rows.
                            listItem.Text = COMMONMDL.送付履歴Array(zCount).作成日
                            listItem.SubItems.Add(COMMONMDL.送付履歴Array(zCount).依頼人名)
                            listItem.SubItems.Add(COMMONMDL.送付履歴Array(zCount).郵便番号)
                            listItem.SubItems.Add(COMMONMDL.送付履歴Array(zCount).住所)
                            listItem.SubItems.Add(COMMONMDL.送付履歴Array(zCount).電話番号)
                            listItem.SubItems.Add(Format(COMMONMDL.送付履歴Array(zCount).金額, "#,##0"))


                            .Items.Add(listItem)
                        Next zCount
                        .EndUpdate()

                        ' 15 or more history rows widen the view to 479 pixels.
                        If COMMONMDL.送付履歴Array.Count - 1 >= 14 Then
                            TmpView.Width = 479
                        Else
                            TmpView.Width = 465
                        End If

                        .Select()
                    End With

            End If

            Call searchRet()

            Me.Cursor = Cursors.Default

            Return True

        Catch ex As Exception
            Throw
        End Try
    End Function

    '　印刷時の明細部処理


    Friend Function intPrint() As Boolean

        Try
            ' Disposing the old preview, document and font first means repeated calls leave only
            ' one live set. The handler is added to the fresh document, so it is attached once per
            ' document.
            If prtView IsNot Nothing Then prtView.Dispose()
            If prtDoc IsNot Nothing Then prtDoc.Dispose()
            If prtFont IsNot Nothing Then prtFont.Dispose()
            prtDoc = New Printing.PrintDocument
            ' If no paper name contains B4, ps stays Nothing and the printer's default size is kept.
            Dim ps As PaperSize = Nothing
            With prtDoc.PrinterSettings
                Dim pSize As Object
                For Each pSize In .PaperSizes
                    ' Late-bound because pSize is Object under Option Strict Off. Like matches any
                    ' paper name containing B4, and the first match wins.
                    If pSize.PaperName Like "*B4*" Then
                        ps = pSize
                        Exit For
                    End If
                Next
            End With
            'プリンタデフォルト設定を使用

            If ps IsNot Nothing Then prtDoc.DefaultPageSettings.PaperSize = ps

            '　印刷フォントの設定
            prtFont = New Font("ＭＳ Ｐゴシック", 12)

            ' Pages print in portrait.
            prtDoc.DefaultPageSettings.Landscape = False

            ' 　印刷コントローラーの指定
            prtDoc.PrintController = New StandardPrintController()

            '　印刷実行イベントを直接記述
            AddHandler prtDoc.PrintPage, AddressOf prtDoc_PrintPage

            ' intPrint only builds and configures the dialog; showing it is left to the caller.
            prtView = New PrintPreviewDialog()

            prtView.Document = prtDoc
            prtView.StartPosition = FormStartPosition.CenterScreen
            prtView.Width = 800
            prtView.Height = 600

            ' The preview opens at half size.
            prtView.PrintPreviewControl.Zoom = 0.5

            Return True

        Catch ex As Exception

            Throw

        End Try

    End Function

    '　印刷文字列処理プロシージャ
    '　flagを追加　2016.05.01
    Private Sub prtProc(ByVal Row As Integer, ByVal Col As Integer, _
        ByVal printStr As String, Optional ByVal printFalg As Boolean = False)
        Dim prtLine As Integer = 0
        Dim fm As StringFormat = New StringFormat

        ' The y position is the row number times the font's line height, stored as an Integer. For
        ' example, row 3 with a height of 16.2 gives 48.6, which rounds to 49.
        Try
            '　行の計算
            prtLine = Row * prtFont.GetHeight(prtObj)
            ' With DirectionRightToLeft and a point origin, the string is laid out leftward from
            ' Col. This lets values line up on their right edge.
            If printFalg Then
                fm.FormatFlags = StringFormatFlags.DirectionRightToLeft
                prtObj.DrawString(printStr, prtFont, Brushes.Black, Col, prtLine, fm)
            Else
                '　文字列を印刷する
                prtObj.DrawString(printStr, prtFont, Brushes.Black, Col, prtLine)
            End If
        Catch ex As Exception

            Throw

        End Try

    End Sub

    '　印刷実行ルーチン
    Private Sub prtDoc_PrintPage(ByVal sender As Object, _
        ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Try
            ' Must be set before printMei runs, because prtProc draws on prtObj.
            prtObj = e.Graphics
            ' printMei's result decides whether another PrintPage event follows.
            e.HasMorePages = printMei()

        Catch ex As Exception

            Throw

        End Try

    End Sub

End Class
End Namespace
