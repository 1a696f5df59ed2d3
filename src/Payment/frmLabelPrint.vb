' Prints address labels onto a 12-slot A4 sheet for the records in 依頼人Array whose printFlag is
' "*", and can add a sender block read from payment_sys.ini to each label. Loading the form fills
' in the counts and options and builds the toolbar. The print button asks the user to confirm, has
' intPrint build a fresh PrintDocument and font, then calls Print. Each PrintPage event stores the
' page Graphics in prtObj and lets printMei or printMei差出人 draw up to 12 labels through prtProc
' and prtLine, returning whether another page follows. Those two functions keep their resume
' position in Static locals between pages and reset them when the job ends.
Option Strict Off
Option Explicit On
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Windows.Forms
Namespace payMent
Public Class frmLabelPrint

    ''' <summary>
    ''' intPrint rebuilds this document for every print job, first disposing the previous document,
    ''' font and preview dialog.
    ''' </summary>
    Private prtDoc As PrintDocument   'PrintDocumentオブジェクト

    ''' <summary>
    ''' prtProc and prtLine use this font for drawing and also to turn a row number into a vertical
    ''' position, so intPrint must run before any page is drawn.
    ''' </summary>
    Private prtFont As Font

    '印刷用フォント

    Private prtObj As Graphics

    'Graphicsオブジェクト

    Private prtView As PrintPreviewDialog    'プレビューダイアログ

    ''' <summary>
    ''' These are created with the form; toolStripMenuSet gives them text and icons, adds them to
    ''' the ToolStrip and wires their Click handlers.
    ''' </summary>
    Private toolStripItemPrint As New ToolStripMenuItem
    Private toolStripSep As New ToolStripSeparator
    Private toolStripItemEnd As New ToolStripButton

    ''' <summary>
    ''' Slot geometry, indexed by slot number minus one: slots fill left then right across six rows,
    ''' so odd slots start at column 100 and even slots at 440, and each pair sits 10 text rows
    ''' below the previous pair. For example, slot 3 uses top row 16 and left edge 100.
    ''' </summary>
    Private intTopLoc() As Integer = {6, 6, 16, 16, 26, 26, 36, 36, 46, 46, 56, 56}
    Private intSideLoc() As Integer = {100, 440, 100, 440, 100, 440, 100, 440, 100, 440, 100, 440}
    ''' <summary>
    ''' Two-entry tables indexed by z, which is 0 for left-column slots and 1 for right-column ones;
    ''' the honorific position is 10 units to the right of the name position.
    ''' </summary>
    Private intNameLoc() As Integer = {330, 670}
    Private intKeiLoc() As Integer = {340, 680}

    'データロード
    Private Sub frmLabelPrint_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer = 0
        ' The sender's postal code, two address lines and name come from section yubin of
        ' payment_sys.ini in the application folder, with an empty default.
        Dim sZip As String = IniFileRead("yubin", "zipno", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
        Dim s住所１ As String = IniFileRead("yubin", "adr1", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
        Dim s住所２ As String = IniFileRead("yubin", "adr2", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
        Dim s差出人 As String = IniFileRead("yubin", "sashidashi", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))

        Try
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
            '件数を表示
            txtデータ総件数.Text = frmpayMent.kanriView.Items.Count
            ' When nothing is checked in the main window's list, every row counts as a print
            ' target; otherwise only the checked rows count.
            If frmpayMent.kanriView.CheckedItems.Count = 0 Then
                txt印刷対象.Text = frmpayMent.kanriView.Items.Count
            Else
                txt印刷対象.Text = frmpayMent.kanriView.CheckedItems.Count
            End If

            '用紙名をセット
            With Me.cmbPaperName
                .Items.Clear()
                ' Only one paper type is offered; its text appears in the status message shown
                ' before printing.
                .Items.Add("GB861-A4タックシール 12面")
                .SelectedIndex = 0
            End With

            With Me.cmbStart
                .Items.Clear()
                ' Start slots run from 1 to 12, so a partly used sheet can be reused; printMei
                ' reads this value only for the first page of a job.
                For i = 1 To 12
                    .Items.Add(i)
                Next
                .SelectedIndex = 0
            End With

            ' VB string comparison treats Nothing and an empty string as equal, so any sender
            ' value that is missing or blank in the ini file disables the sender option.
            If sZip = Nothing Or s住所１ = Nothing Or s住所２ = Nothing Or s差出人 = Nothing Then
                chk差出人.Enabled = False
            End If

            Call toolStripMenuSet(ToolStrip)

        Catch ex As Exception
            ' Errors here go to errProc instead of stopping the form from loading.
            errProc("frmLabelPrint_Load", ex.ToString)
        End Try
    End Sub

    '印刷　メニュー/ツールバー　イベント
    Private Sub toolStriItemPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim str確認メッセージ As String = Nothing   'ユーザー用メッセージ
        Dim s抽出メッセージ As String = Nothing

        Try
            ' The confirmation wording depends on whether the sender block will be added.
            If chk差出人.Checked = True Then
                str確認メッセージ = "宛名ラベル印刷（差出人付）を開始します"
            Else
                str確認メッセージ = "宛名ラベル印刷を開始します"
            End If

            Me.ToolStripStatusLabelInfo.Text = "プリンタの用紙【" & cmbPaperName.Text & "】セットを確認して下さい"
            s抽出メッセージ = MsgBox(str確認メッセージ & vbCrLf & "用紙セットを確認して下さい。", MsgBoxStyle.YesNo Or MsgBoxStyle.Information, "宛名ラベル印刷")

            ' Printing starts only after a Yes answer; intPrint rethrows its own exceptions, so a
            ' setup failure reaches the Catch below.
            If s抽出メッセージ = MsgBoxResult.Yes Then
                If intPrint() Then
                    '印刷実行
                    prtDoc.DocumentName = "宛名ラベル" '印刷物名設定
                    ' Print raises PrintPage once per page for as long as the page handler sets
                    ' HasMorePages.
                    prtDoc.Print() '印刷実行
                Else
                    Call errProc("frmLabelPrint-toolstripItemPrintyubin_Click,", "印刷初期設定に失敗しました")
                End If
            End If
        Catch ex As Exception
            Call errProc("frmLabelPrint-toolstripItemPrintyubin_Click", ex.ToString)
        End Try
    End Sub

    '終了　メニュー/ツールバー　イベント
    Private Sub toolstripEnd_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Close gives the main window back; Dispose releases this instance.
            Close()
            Dispose()
        Catch ex As Exception
            errProc("frmLabelPrint-toolstripEnd_Click", ex.ToString)
        End Try
    End Sub

    '----------------------------------------------------------------------
    '名称：printMei
    '機能：名簿を印刷する
    '返り：ありなし
    '機能説明：
    '引数説明：無し
    '備考：なし
    '----------------------------------------------------------------------
    Private Function printMei() As Boolean
        ' These Static locals survive between PrintPage calls within a job: startIc is the index
        ' in 依頼人Array where the next page resumes, and printIc records that the user's start slot
        ' has already been applied. Every exit that ends the job sets them back to 0 and False so
        ' the next job starts fresh.
        Static startIc As Integer    '次ページの開始データ位置
        Static printIc As Boolean    '開始位置設定済みフラグ
        Static rec As Integer        'データ位置
        ' i is the label slot on the current page, from 1 to 12.
        Dim i As Integer = 1     '始点／改行カウント
        Dim s As String   'プリンタ名
        Dim bNext As Boolean     '続きのデータをチェック
        Dim str名前 As String = Nothing
        Dim str郵便 As String = Nothing
        Dim x As Single

        ' This extra document serves only to read the default printer's name for the status
        ' message.
        Dim prt As New System.Drawing.Printing.PrintDocument
        s = prt.PrinterSettings.PrinterName  'プリンタ名を取得

        Try
            Me.ToolStripStatusLabelInfo.Text = "プリンタ(" & s & ")にデータを送信中です"
            ' DoEvents lets the status text repaint before drawing begins.
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor

            '印刷開始位置設定
            If printIc = False Then
                ' The first page starts at the chosen slot, converted from the combo text;
                ' choosing 5, for example, leaves slots 1 to 4 blank and begins at row 26 in the
                ' left column. Later pages start at slot 1.
                i = Me.cmbStart.Text
                printIc = True
            Else
                i = 1
            End If

            For rec = startIc To 依頼人Array.Count - 1
                With 依頼人Array(rec)
                    ' Records without the "*" flag are skipped and use up no slot.
                    If .printFlag = "*" Then
                        ' A 13th label does not fit, so this record's index is kept for the next
                        ' page, and bNext, set by the last nextDataCheck, tells PrintPage whether
                        ' to request that page.
                        If i > 12 Then
                            '次ページのデータセット
                            startIc = rec
                            If bNext = False Then
                                startIc = 0
                                printIc = False
                                Call toolBarClr()
                            End If
                            Return bNext
                        End If

                        '印刷実行。郵便番号をハイフン付きに整形
                        str郵便 = .郵便番号
                        ' A code that is non-empty, not a single space and has no hyphen is split
                        ' after its third character, so "1234567" becomes "123-4567"; Mid takes at
                        ' most four characters starting at the fourth.
                        If str郵便 <> vbNullString And str郵便 <> " " AndAlso str郵便.IndexOf("-") < 0 Then
                            str郵便 = Microsoft.VisualBasic.Left(str郵便, 3) & "-" & Mid(str郵便, 4, 4)
                        End If
                        ' Rows are counted in text lines from the top of the page and columns in
                        ' drawing units: the postal code goes on the slot's top row and the
                        ' address lines two and three rows down, indented by 20.
                        Call prtProc(intTopLoc(i - 1), intSideLoc(i - 1), "〒 " & str郵便)

                        '住所１の印刷
                        Call prtProc(intTopLoc(i - 1) + 2, intSideLoc(i - 1) + 20, .住所１)

                        '住所２の印刷
                        Call prtProc(intTopLoc(i - 1) + 3, intSideLoc(i - 1) + 20, .住所２)

                        ' Names longer than 15 characters are cut to 15 so they fit on the label.
                        str名前 = Microsoft.VisualBasic.Left(.依頼人名, 15)
                        ' Odd slots take z = 0 and even slots z = 1; for slot 4, 4 Mod 2 = 0,
                        ' which gives name position 670 and honorific position 680.
                        x = i Mod 2
                        Dim z As Integer = 0
                        If x = 0 Then
                            z = 1
                        Else
                            z = 0
                        End If

                        ' The name is drawn with the right-to-left direction flag and the
                        ' honorific is drawn normally beside it, both five rows below the slot's
                        ' top.
                        Call prtProc(intTopLoc(i - 1) + 5, intNameLoc(z), str名前, True)
                        Call prtProc(intTopLoc(i - 1) + 5, intKeiLoc(z), 敬称Set(.敬称), False)

                        ' nextDataCheck uses the current index and the array to decide whether
                        ' another record remains; when it reports none, the job ends here without
                        ' another page.
                        bNext = nextDataCheck(rec, 依頼人Array)

                        If bNext = False Then
                            startIc = 0
                            printIc = False
                            Call toolBarClr()
                            Return bNext
                        End If
                        i = i + 1
                    End If
                End With
            Next
            ' This point is reached when the loop passes the end of the array; the state is reset
            ' and False ends the job.
            Cursor.Current = Cursors.Default
            startIc = 0
            printIc = False
            Call toolBarClr()
            Cursor.Current = Cursors.Default
            Return False
        Catch ex As Exception
            Throw ' 呼び出し場所に例外を送出します
        End Try
    End Function

    '----------------------------------------------------------------------
    '名称：printMei差出人
    '機能：差出人と併せて名簿を印刷する
    '返り：ありなし
    '機能説明：
    '引数説明：無し
    '備考：なし
    '----------------------------------------------------------------------
    Private Function printMei差出人() As Boolean
        ' This function keeps the same paging state as printMei but in separate Static variables,
        ' so the two layouts do not share resume positions.
        Static startIc2 As Integer    '次ページの開始データ位置
        Static printIc2 As Boolean    '開始位置設定済みフラグ
        Static rec As Integer         'データ位置
        Dim i As Integer = 1     '始点／改行カウント
        Dim s As String   'プリンタ名
        Dim bNext As Boolean     '続きのデータをチェック
        Dim str名前 As String = Nothing
        Dim str郵便 As String = Nothing
        Dim x As Single
        ' Sender details are read again from payment_sys.ini on every page.
        Dim s苗字 As String = IniFileRead("yubin", "myouji", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
        Dim s名前 As String = IniFileRead("yubin", "namae", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
        Dim s郵便番号 As String = IniFileRead("yubin", "zipno", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
        Dim s住所１ As String = IniFileRead("yubin", "adr1", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
        Dim s住所２ As String = IniFileRead("yubin", "adr2", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
        Dim s差出人 As String = IniFileRead("yubin", "sashidashi", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))

        Dim prt As New System.Drawing.Printing.PrintDocument
        s = prt.PrinterSettings.PrinterName  'プリンタ名を取得

        Try
            Me.ToolStripStatusLabelInfo.Text = "プリンタ(" & s & ")にデータを送信中です"
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor

            '印刷開始位置設定
            If printIc2 = False Then
                ' The first page uses the chosen start slot and later pages use slot 1, as in
                ' printMei.
                i = Me.cmbStart.Text
                printIc2 = True
            Else
                i = 1
            End If

            For rec = startIc2 To 依頼人Array.Count - 1
                With 依頼人Array(rec)
                    If .printFlag = "*" Then
                        If i > 12 Then
                            '次ページのデータセット
                            startIc2 = rec
                            If bNext = False Then
                                startIc2 = 0
                                printIc2 = False
                                Call toolBarClr()
                            End If
                            Return bNext
                        End If

                        '印刷実行。郵便番号をハイフン付きに整形
                        str郵便 = .郵便番号
                        If str郵便 <> vbNullString And str郵便 <> " " AndAlso str郵便.IndexOf("-") < 0 Then
                            str郵便 = Microsoft.VisualBasic.Left(str郵便, 3) & "-" & Mid(str郵便, 4, 4)
                        End If
                        ' The recipient block sits one row higher than in printMei and the name
                        ' sits at offset 4 rather than 5, which leaves room for the sender block
                        ' below.
                        Call prtProc(intTopLoc(i - 1) - 1, intSideLoc(i - 1), "〒 " & str郵便)

                        '住所１の印刷
                        Call prtProc(intTopLoc(i - 1) - 1 + 2, intSideLoc(i - 1) + 20, .住所１)

                        '住所２の印刷
                        Call prtProc(intTopLoc(i - 1) - 1 + 3, intSideLoc(i - 1) + 20, .住所２)

                        str名前 = Microsoft.VisualBasic.Left(.依頼人名, 15)
                        x = i Mod 2
                        Dim z As Integer = 0
                        If x = 0 Then
                            z = 1
                        Else
                            z = 0
                        End If

                        Call prtProc(intTopLoc(i - 1) - 1 + 4, intNameLoc(z), str名前, True)
                        Call prtProc(intTopLoc(i - 1) - 1 + 4, intKeiLoc(z), 敬称Set(.敬称), False)

                        '差出人の郵便番号設定
                        str郵便 = s郵便番号
                        ' The sender's postal code gets the same hyphen formatting as the
                        ' recipient's.
                        If str郵便 <> vbNullString And str郵便 <> " " AndAlso str郵便.IndexOf("-") < 0 Then
                            str郵便 = Microsoft.VisualBasic.Left(str郵便, 3) & "-" & Mid(str郵便, 4, 4)
                        End If
                        ' A gray rule at offset 5 separates recipient from sender and runs from
                        ' the slot's left edge to 20 units past the honorific; for slot 1 that is
                        ' 100 to 360.
                        Call prtLine(intTopLoc(i - 1) - 1 + 5, intSideLoc(i - 1), intKeiLoc(z) + 20)
                        ' The sender's postal code and first address line share one line; the
                        ' second address line goes one row lower, indented by 91.
                        Dim str差出人 As String = "〒 " & str郵便 & s住所１

                        Call prtProc(intTopLoc(i - 1) - 1 + 5, intSideLoc(i - 1), str差出人)
                        Call prtProc(intTopLoc(i - 1) - 1 + 6, intSideLoc(i - 1) + 91, s住所２)
                        '差出人を印字
                        Call prtProc(intTopLoc(i - 1) - 1 + 7, intNameLoc(z), s差出人, True)


                        bNext = nextDataCheck(rec, 依頼人Array)

                        If bNext = False Then
                            startIc2 = 0
                            printIc2 = False
                            Call toolBarClr()
                            Return bNext
                        End If
                        i = i + 1
                    End If
                End With
            Next
            Cursor.Current = Cursors.Default
            startIc2 = 0
            printIc2 = False
            Call toolBarClr()
            Cursor.Current = Cursors.Default
            Return False
        Catch ex As Exception
            Throw ' 呼び出し場所に例外を送出します
        End Try
    End Function


    '自動印刷処理
    Private Function intPrint() As Boolean

        Try
            ' Disposing the previous job's objects before creating new ones stops repeated prints
            ' from piling up documents, fonts and dialogs.
            If prtView IsNot Nothing Then prtView.Dispose()
            If prtDoc IsNot Nothing Then prtDoc.Dispose()
            If prtFont IsNot Nothing Then prtFont.Dispose()
            prtDoc = New PrintDocument() 'PrintDocumentオブジェクト作成

            Dim prtPaper As PaperSize = Nothing    '用紙サイズオブジェクト
            With prtDoc.PrinterSettings
                ' PS is typed Object, so Option Strict Off lets PaperName be read through late
                ' binding.
                For Each PS As Object In .PaperSizes    'PaperSizeCollectionコレクションのすべてのPaperSizeを順にPSに取得
                    ' The first paper size whose name contains A4 is used; if none matches, the
                    ' printer's default size is kept.
                    If PS.PaperName Like "*A4*" Then '用紙名が"*A4*"に一致した場合
                        prtPaper = PS  'その用紙を採用
                        Exit For
                    End If
                Next PS
            End With

            If prtPaper IsNot Nothing Then prtDoc.DefaultPageSettings.PaperSize = prtPaper

            prtFont = New Font("ＭＳ Ｐゴシック", 12)     '印刷フォント
            prtDoc.DefaultPageSettings.Landscape = False 'PrintDocumentオブジェクトの用紙の向きを縦に設定

            ' StandardPrintController sends pages straight to the printer without the default
            ' progress dialog.
            prtDoc.PrintController = New System.Drawing.Printing.StandardPrintController()     '印刷設定

            'PrintPageイベントハンドラの追加
            AddHandler prtDoc.PrintPage, AddressOf prtDoc_PrintPage

            '印刷プレビュー用ダイアログの作成
            prtView = New PrintPreviewDialog()
            ' The preview dialog is set up for the same document, at 800 by 600 and half zoom.
            prtView.Document = prtDoc     'PrionPreviewDialogで使うPrintDocument
            prtView.StartPosition = FormStartPosition.CenterScreen    '表示位置の設定
            '幅を800にする
            prtView.Width = 800
            prtView.Height = 600
            'ページサイズの50％で表示
            prtView.PrintPreviewControl.Zoom = 0.5

            ' The function returns True whenever setup finishes; any exception is rethrown instead
            ' of returning False.
            Return True
        Catch ex As Exception
            Throw ' 呼び出し場所に例外を送出します
        End Try
    End Function

    '印刷
    Private Sub prtProc(ByVal Row As Integer, ByVal Col As Integer, ByVal printStr As String, Optional ByVal printFalg As Boolean = False)
        Dim spanY As Integer = 0
        Dim prtVertical As StringFormat = New StringFormat()

        Try
            ' The vertical position is the row number times the font's line height on the current
            ' page Graphics, and Col is used directly as x. prtObj is set only inside
            ' prtDoc_PrintPage, so this may run only while a page is being drawn.
            spanY = CInt(Row * prtFont.GetHeight(prtObj))
            If printFalg = True Then
                ' With printFalg set, the string is drawn with the right-to-left direction flag;
                ' otherwise it uses default formatting.
                prtVertical.FormatFlags = StringFormatFlags.DirectionRightToLeft
                prtObj.DrawString(printStr, prtFont, Brushes.Black, Col, spanY, prtVertical)
            Else
                prtObj.DrawString(printStr, prtFont, Brushes.Black, Col, spanY) '印刷実行
            End If
        Catch ex As Exception
            Throw ' 呼び出し場所に例外を送出します
        End Try
    End Sub


    '印刷　罫線を引く
    Private Sub prtLine(ByVal Row As Integer, ByVal startCol As Integer, ByVal endCol As Integer)
        Dim spanY As Integer = 0

        ' The same row-to-position rule as in prtProc keeps a rule in line with text drawn at the
        ' same row.
        spanY = CInt(Row * prtFont.GetHeight(prtObj))

        prtObj.DrawLine(System.Drawing.Pens.Gray, startCol, spanY, endCol, spanY)
    End Sub

    '実際に印刷するイベントハンドラ
    Private Sub prtDoc_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Try
            ' The page Graphics is stored so prtProc and prtLine draw on whichever page is
            ' current.
            prtObj = e.Graphics

            '改ページのための判断

            If chk差出人.Checked = False Then
                '名簿を印刷する
                e.HasMorePages = printMei()
            Else
                ' The sender checkbox is read on every page, and the chosen function's return
                ' value decides whether PrintPage fires again.
                e.HasMorePages = printMei差出人()
            End If

        Catch ex As Exception
            Throw ' 呼び出し場所に例外を送出します
        End Try
    End Sub


    'ツールバー／メニューバー追加
    Private Sub toolStripMenuSet(ByVal toolStripName As ToolStrip)
        Try
            With toolStripItemPrint
                .Text = "印刷(&P)"
                ' Icons load from the icons folder under the application path; a missing file
                ' throws and is reported through errProc.
                .Image = New Bitmap(FETCHCLS.GetAppPath() & "/icons/action_print.gif")
            End With

            toolStripName.Items.Add(toolStripItemPrint)

            toolStripName.Items.Add(toolStripSep)

            With toolStripItemEnd
                .Text = "閉じる(&E)"
                .Image = New Bitmap(FETCHCLS.GetAppPath() & "/icons/action_stop.gif")
            End With

            toolStripName.Items.Add(toolStripItemEnd)

            ' Each call adds the items and handlers again, so this method runs only once, from the
            ' Load handler.
            AddHandler toolStripItemPrint.Click, AddressOf toolStriItemPrint_Click
            AddHandler toolStripItemEnd.Click, AddressOf toolstripEnd_Click

        Catch ex As Exception
            Call errProc("frmLabelPrint-toolStripMenuSet", ex.ToString)
        End Try
    End Sub

    Private Function 敬称Set(ByVal str敬称 As String) As String
        Dim intLoc As Integer = 0
        Dim str敬称Disp As String = Nothing
        ' Only these four honorifics pass through unchanged; anything else, including an empty
        ' string or Nothing, becomes 様. For example, "殿" stays "殿" while "さん" prints as "様".
        Dim str敬称Master() As String = {"様", "御中", "先生", "殿"}

        Try
            For intLoc = LBound(str敬称Master) To UBound(str敬称Master)
                If str敬称 = str敬称Master(intLoc) Then
                    str敬称Disp = str敬称Master(intLoc)
                    Exit For
                End If
            Next
            If str敬称Disp = Nothing Then
                str敬称Disp = "様"
            End If
            Return str敬称Disp
        Catch ex As Exception
            Throw
        End Try
    End Function

    '印刷終了後、ツールバーの文字をクリア
    Private Sub toolBarClr()
        Try
            ' Every end of a print job calls this to clear the progress message; DoEvents makes
            ' the change show at once.
            Me.ToolStripStatusLabelInfo.Text = Nothing
            Application.DoEvents()
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
End Namespace
