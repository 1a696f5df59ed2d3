' Builds the form's toolstrip menu and its three list views, checks the entry fields and the payer
' settings read from payment_sys.ini, fills the prefecture combo from ziptb, and shows search
' counts in the status bar. It also prints payment slips. printMei prints only one flagged record
' of 依頼人Array per call, starting at field n. Fields m and n carry the position between calls, and
' the result of nextDataCheck decides whether n moves past the printed record or goes back to 0.
Option Explicit On

Imports System.Data.OleDb
Imports Microsoft.VisualBasic

Namespace payMent
Partial Public Class frmpayMent
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' These items are created with the form. toolStripMenuSet gives them their text, icons and
	''' shortcuts, adds them to a strip and attaches their Click handlers.
	''' </summary>
	Private toolStripItemSave As New ToolStripButton
	Private toolStripItemSearch As New ToolStripButton
	Private toolStripItemPrint As New ToolStripMenuItem
	Private toolStripPrintyubin As New ToolStripMenuItem
	Private toolStripPrintLabel As New ToolStripMenuItem
	Private toolStripExcel As New ToolStripMenuItem
	Private toolStripExcelyubin As New ToolStripMenuItem
	Private toolStripExcelAtena As New ToolStripMenuItem
	Private toolStripExcelHikae As New ToolStripMenuItem
	Private toolStripHelp As New ToolStripMenuItem
	Private toolStripHelpR As New ToolStripMenuItem
	Private toolStripHelpShortCut As New ToolStripMenuItem
	Private toolStripVer As New ToolStripMenuItem
	Private toolStripBackUp As New ToolStripMenuItem
	Private toolStripDel As New ToolStripMenuItem
	Private toolStripSep As New ToolStripSeparator
	Private toolStripItemEnd As New ToolStripButton
	''' <summary>
	''' m is printMei's loop index, kept as a field so it can be passed to nextDataCheck. n is the
	''' index the next printMei call starts scanning from, and it is reset to 0 whenever a call does
	''' not ask for another page.
	''' </summary>
	Private m As Integer
	Private n As Integer

	Friend WithEvents ToolStrip As System.Windows.Forms.ToolStrip

	''' <summary>
	''' Scans from n for the first record whose printFlag is "*" and sends its fields to prtProc,
	''' then returns at once. It returns True only when nextDataCheck reports True, and False when
	''' it reports False or when no flagged record remains. yPos starts at 1 on each call, so every
	''' record is laid out from the same origin.
	''' </summary>
	Private Function printMei() As Boolean
		Dim gyoCount As Integer
		Dim i As Integer
		Dim yPos As Long = 1
		Dim prcnt As Integer = 0
		Dim prvIndex As Integer

		Dim xPositions As Integer()

		Dim calDate As String
		Dim sendDate As String

		Dim ptValue As String

		Dim s苗字 As String = vbNullString
		Dim namae As String = vbNullString
		Dim s口座記号 As String = vbNullString
		Dim s口座番号 As String = vbNullString

		' Row for the message lines is fixed at 9 and does not follow yPos.
		gyoCount = 9

		calDate = vbNullString
		Dim prtDoc As Drawing.Printing.PrintDocument = New Drawing.Printing.PrintDocument
		Dim selPr As String = prtDoc.PrinterSettings.PrinterName
		Try
			' All four values come from the [yubin] section with an empty default. An empty value
			' makes its digit loops below print nothing.
			s苗字 = IniFileRead("yubin", "myouji", "", filePathName(FETCHCLS.GetAppPath, "payment_sys.ini"))
			namae = IniFileRead("yubin", "namae", "", filePathName(FETCHCLS.GetAppPath, "payment_sys.ini"))
			s口座記号 = IniFileRead("yubin", "kozakigou", "", filePathName(FETCHCLS.GetAppPath, "payment_sys.ini"))
			s口座番号 = IniFileRead("yubin", "kozano", "", filePathName(FETCHCLS.GetAppPath, "payment_sys.ini"))
			ToolStripStatusLabelOp.Text = "プリンタ(" & selPr & ")にデータを送信中です"
			Application.DoEvents()
			Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
			' Starting at n rather than 0 resumes after the record printed by the previous call.
			For m = n To 依頼人Array.Count - 1
				If 依頼人Array(m).printFlag = "*" Then
					yPos = yPos + 3

					'印刷位置の変数
					xPositions = New Integer() {80, 106, 130, 154, 180, 214}
					' The account symbol is printed left to right, up to six characters. A longer
					' setting runs past xPositions and throws.
					For i = 1 To s口座記号.Length
						prtProc(yPos, xPositions(i - 1), Mid(s口座記号, i, 1), False)
					Next i
					' The account number is right-aligned: the i-th character from the end goes to
					' xPositions(i - 1). For "1234", 4 lands at 400, 3 at 373, 2 at 350 and 1 at
					' 326. There are only seven slots.
					xPositions = New Integer() {400, 373, 350, 326, 305, 278, 254}
					For i = 1 To s口座番号.Length
						prtProc(yPos, xPositions(i - 1), s口座番号.Substring(s口座番号.Length - i, 1), False)
					Next i
					xPositions = New Integer() {620, 600, 576, 550, 524, 500, 470, 450}
					' The amount is right-aligned the same way and holds at most eight digits, so
					' 100000000 or more overflows xPositions.
					For i = 1 To CStr(依頼人Array(m).金額).Length
						prtProc(yPos, xPositions(i - 1), CStr(依頼人Array(m).金額).Substring(CStr(依頼人Array(m).金額).Length - i, 1), False)
					Next i
					' A second copy of the account symbol is printed further right on the same
					' row.
					xPositions = New Integer() {720, 744, 772, 798, 820, 860}
					For i = 1 To s口座記号.Length
						prtProc(yPos, xPositions(i - 1), Mid(s口座記号, i, 1), False)
					Next i

					yPos = yPos + 3
					prtProc(yPos, 110, s苗字 & namae, False)
					xPositions = New Integer() {898, 870, 848, 820, 798, 772, 740}
					For i = 1 To s口座番号.Length
						prtProc(yPos, xPositions(i - 1), s口座番号.Substring(s口座番号.Length - i, 1), False)
					Next i

					yPos = yPos + 2
					prtProc(yPos, 730, s苗字, False)
					yPos = yPos + 1
					prtProc(yPos, 730, namae, False)

					If 依頼人Array(m).通信欄１ <> " " Then
						prtProc(gyoCount, 112, 依頼人Array(m).通信欄１, False)
						gyoCount = gyoCount + 1
					End If
					If 依頼人Array(m).通信欄２ <> " " Then
						prtProc(gyoCount, 112, 依頼人Array(m).通信欄２, False)
					End If

					yPos = yPos + 4
					' The amount is printed a second time, right-aligned from 898 in eight slots.
					xPositions = New Integer() {898, 870, 848, 820, 798, 772, 750, 730}
					For i = 1 To CStr(依頼人Array(m).金額).Length
						prtProc(yPos, xPositions(i - 1), CStr(依頼人Array(m).金額).Substring(CStr(依頼人Array(m).金額).Length - i, 1), False)
					Next i

					yPos = yPos + 2
					' Hyphens are removed so the code can be split by position. "123-4567" prints
					' "123" at 130 and "4567" at 172, then again as "123-4567" after the 〒 mark at
					' 750.
					ptValue = Replace(依頼人Array(m).郵便番号, "-", "")
					prtProc(yPos, 130, Strings.Left(ptValue, 3), False)
					prtProc(yPos, 172, Mid(ptValue, 4, 4), False)
					prtProc(yPos, 730, "〒", False)

					Dim ptVal As String

					ptVal = Strings.Left(ptValue, 3) + "-" + Mid(ptValue, 4, 4)
					prtProc(yPos, 750, ptVal, False)

					yPos = yPos + 1
					prtProc(yPos, 730, (依頼人Array(m).住所１), False)
					yPos = yPos + 1
					' Each address line is printed in two places, at 730 and at 130, with the 130
					' copy one row lower.
					prtProc(yPos, 130, (依頼人Array(m).住所１), False)
					prtProc(yPos, 730, (依頼人Array(m).住所２), False)
					yPos = yPos + 1
					prtProc(yPos, 130, (依頼人Array(m).住所２), False)

					'宛先の作成
					yPos = yPos + 1
					' Only the first 10 characters of the requester name go at 890; the full name
					' goes at 420. Both calls pass True, unlike the rest.
					calDate = Strings.Left((依頼人Array(m).依頼人名), 10)
					prtProc(yPos, 890, calDate, True)
					yPos = yPos + 2
					sendDate = (依頼人Array(m).依頼人名)
					prtProc(yPos, 420, sendDate, True)
					yPos = yPos + 2

					' The split is fixed at 3-3-4 whatever the original hyphen placement.
					' "03-1234-5678" becomes "0312345678" and prints "031", "234" and "5678".
					ptVal = Replace(依頼人Array(m).電話番号, "-", "")
					prtProc(yPos, 210, Strings.Left(ptVal, 3), False)
					prtProc(yPos, 260, Mid(ptVal, 4, 3), False)
					prtProc(yPos, 302, Mid(ptVal, 7, 4), False)

					'次のデータを取得
					Dim checkDe As Boolean
					' On True, n moves one past the printed record so the next call continues from
					' there. On False, n and the status text are reset.
					checkDe = nextDataCheck(Me.m, 依頼人Array)
					If checkDe Then
						Me.n = Me.m + 1
						Return True
					Else
						Me.n = 0
						ToolStripStatusLabelOp.Text = vbNullString
						Return checkDe
					End If

				End If
			Next m
			' Reached only when no record from n onward is flagged. n returns to 0 so the next
			' print run starts from the top.
			Cursor.Current = System.Windows.Forms.Cursors.Default
			Me.n = 0
			ToolStripStatusLabelOp.Text = vbNullString
			Cursor.Current = System.Windows.Forms.Cursors.Default
			Return False
		Catch ptEx As Exception
			Throw
		End Try
	End Function
	''' <summary>
	''' Rebuilds the columns of all three list views, each 465 wide, with check boxes, full-row
	''' selection and grid lines. Columns.Clear comes first, so repeated calls do not stack columns.
	''' kanriView has no amount column; the other two show the amount right-aligned.
	''' </summary>
	Private Function viewInit() As Boolean
		Try
			With yubinView
				.Columns.Clear()
				.Width = 465
				.CheckBoxes = True
				.View = View.Details
				.LabelEdit = False
				.HideSelection = False
				.AllowColumnReorder = True
				.FullRowSelect = True
				.GridLines = True
				.Columns.Add("依頼人名", 80, HorizontalAlignment.Left)
				.Columns.Add("郵便番号", 60, HorizontalAlignment.Left)
				.Columns.Add("住所①", 100, HorizontalAlignment.Left)
				.Columns.Add("住所②", 100, HorizontalAlignment.Left)
				.Columns.Add("電話番号", 60, HorizontalAlignment.Left)
				.Columns.Add("金額", 60, HorizontalAlignment.Right)
			End With
			With kanriView
				.Columns.Clear()
				.Width = 465
				.CheckBoxes = True
				.View = View.Details
				.LabelEdit = False
				.HideSelection = False
				.AllowColumnReorder = True
				.FullRowSelect = True
				.GridLines = True
				.Columns.Add("依頼人名", 100, HorizontalAlignment.Left)
				.Columns.Add("郵便番号", 60, HorizontalAlignment.Left)
				.Columns.Add("住所①", 120, HorizontalAlignment.Left)
				.Columns.Add("住所②", 120, HorizontalAlignment.Left)
				.Columns.Add("電話番号", 60, HorizontalAlignment.Left)

			End With
			With rirekiView
				.Columns.Clear()
				.Width = 465
				.CheckBoxes = True
				.View = View.Details
				.LabelEdit = False
				.HideSelection = False
				.AllowColumnReorder = True
				.FullRowSelect = True
				.GridLines = True
				.Columns.Add("作成日", 90, HorizontalAlignment.Left)
				.Columns.Add("依頼人名", 100, HorizontalAlignment.Left)
				.Columns.Add("郵便番号", 60, HorizontalAlignment.Left)
				.Columns.Add("住所", 100, HorizontalAlignment.Left)
				.Columns.Add("電話番号", 60, HorizontalAlignment.Left)
				.Columns.Add("金額", 50, HorizontalAlignment.Right)
			End With
			Return True
		Catch ptEx As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Builds three dropdown groups (print, Excel output, help and maintenance) plus the save,
	''' search and close buttons on the given strip, then attaches one Click handler per actionable
	''' item. Icons load from the icons folder under the application path. Because one Try covers
	''' everything, a failed bitmap load skips all later items and handler attachments, and the
	''' error is passed to errProc.
	''' </summary>
	Private Sub toolStripMenuSet(toolStripName As ToolStrip)
		Try
			With toolStripItemSave
				.Text = "書込(&W)"
				.Image = New Bitmap(FETCHCLS.GetAppPath & "/icons/action_save.gif")
			End With

			toolStripName.Items.Add(toolStripItemSave)

			With toolStripItemSearch
				.Text = "検索(&S)"
				.Image = New Bitmap(FETCHCLS.GetAppPath & "/icons/page_find.gif")
			End With
			toolStripName.Items.Add(toolStripItemSearch)

			With toolStripItemPrint  '印刷
				.Text = "印刷(&P)"
				.Image = New Bitmap(FETCHCLS.GetAppPath & "/icons/action_print.gif")
			End With
			With toolStripPrintyubin '払込取扱票
				.Text = "払込取扱票(&y)"
				.ShortcutKeys = Keys.Y Or Keys.Control '払込取扱票
			End With
			toolStripItemPrint.DropDownItems.Add(toolStripPrintyubin)
			With toolStripPrintLabel  '宛名ラベル
				.Text = "宛名ラベル(&L)"
				.ShortcutKeys = Keys.L Or Keys.Control '宛名印刷

			End With
			toolStripItemPrint.DropDownItems.Add(toolStripPrintLabel)
			toolStripName.Items.Add(toolStripItemPrint)

			With toolStripExcel  'エクセル出力
				.Text = "エクセル(&E)"
				.Image = New Bitmap(FETCHCLS.GetAppPath & "/icons/table.gif")
			End With
			With toolStripExcelyubin
				.Text = "払込取扱票(&T)"
				.ShortcutKeys = Keys.T Or Keys.Control
			End With
			toolStripExcel.DropDownItems.Add(toolStripExcelyubin)
			With toolStripExcelAtena  '　依頼人管理一覧出力
				.Text = "宛先一覧(&A)"
				.ShortcutKeys = Keys.A Or Keys.Control
			End With
			toolStripExcel.DropDownItems.Add(toolStripExcelAtena)
			With toolStripExcelHikae
				.Text = "送付履歴(&R)"
				.ShortcutKeys = Keys.R Or Keys.Control
			End With
			toolStripExcel.DropDownItems.Add(toolStripExcelHikae)
			toolStripName.Items.Add(toolStripExcel)
			With toolStripHelp    'ヘルプ
				.Text = "ヘルプ(&H)"
				.Image = New Bitmap(FETCHCLS.GetAppPath & "/icons/icon_info.gif")
			End With
			With toolStripHelpR  'ヘルプ
				.Text = "ヘルプ(&I)"
				.ShortcutKeys = Keys.I Or Keys.Control 'ヘルプ
			End With
			toolStripHelp.DropDownItems.Add(toolStripHelpR)
			With toolStripHelpShortCut  'ショートカット
				.Text = "ショートカット(&S)"
				.ShortcutKeys = Keys.S Or Keys.Control 'ショートカット
			End With
			toolStripHelp.DropDownItems.Add(toolStripHelpShortCut)
			With toolStripVer  'バージョン
				.Text = "バージョン(&V)"
				.ShortcutKeys = Keys.V Or Keys.Control
			End With
			toolStripHelp.DropDownItems.Add(toolStripVer)
			With toolStripBackUp  'データーバックアップ
				.Text = "データバックアップ(&B)"
				.ShortcutKeys = Keys.B Or Keys.Control ' バックアップ作成　　
			End With
			toolStripHelp.DropDownItems.Add(toolStripBackUp)
			With toolStripDel  '送付履歴削除
				.Text = "送付履歴削除(&D)"
				.ShortcutKeys = Keys.D Or Keys.Control
			End With
			toolStripHelp.DropDownItems.Add(toolStripDel)
			toolStripName.Items.Add(toolStripHelp)

			toolStripName.Items.Add(toolStripSep)
			With toolStripItemEnd
				.Text = "閉じる(&E)"
				.Image = New Bitmap(FETCHCLS.GetAppPath & "/icons/action_stop.gif")
			End With
			toolStripName.Items.Add(toolStripItemEnd)
			AddHandler toolStripItemSave.Click, AddressOf toolstripItemSave_Click
			AddHandler toolStripItemSearch.Click, AddressOf toolstripSearch_Click
			AddHandler toolStripPrintyubin.Click, AddressOf toolstripPrintyubin_Click
			AddHandler toolStripPrintLabel.Click, AddressOf toolstripPrintLabel_Click
			AddHandler toolStripExcelyubin.Click, AddressOf toolstripExcelyubin_Click
			AddHandler toolStripExcelAtena.Click, AddressOf toolstripExcelAtena_Click
			AddHandler toolStripExcelHikae.Click, AddressOf toolstripExcelHikae_Click
			AddHandler toolStripHelpR.Click, AddressOf toolstripHelpR_Click
			AddHandler toolStripHelpShortCut.Click, AddressOf toolstripHelpShortCut_Click
			AddHandler toolStripVer.Click, AddressOf toolstripVer_Click
			AddHandler toolStripBackUp.Click, AddressOf toolstripBackUp_Click
			AddHandler toolStripDel.Click, AddressOf toolstripDel_Click
			AddHandler toolStripItemEnd.Click, AddressOf toolstripEnd_Click
		Catch ptEx As Exception
			errProc("frmpayMent-toolStripMenuSet", ptEx.ToString)
		End Try
	End Sub
	''' <summary>
	''' Returns the first failing rule's message in a fixed order, or vbNullString when every field
	''' passes. The requester name is not trimmed, so spaces alone pass that check, while the other
	''' fields are trimmed. The amount must also satisfy IsNumeric.
	''' </summary>
	Private Function inpCheck() As String
		Dim checkSet As String = vbNullString
		Try
			If txt依頼人名.Text = vbNullString Then
				checkSet = "依頼人名が未入力です"
			ElseIf Trim(txt郵便番号.Text) = vbNullString Then
				checkSet = "郵便番号が未入力です"
			ElseIf Trim(txt住所１.Text) = vbNullString Then
				checkSet = "住所１が未入力です"
			ElseIf Trim(txt電話番号.Text) = vbNullString Then
				checkSet = "電話番号が未入力です"
			ElseIf Trim(txt金額.Text) = vbNullString Then
				checkSet = "金額が未入力です"
			ElseIf Not IsNumeric(txt金額.Text) Then
				checkSet = "金額を数値で入力して下さい"
			End If
			Return checkSet
		Catch ptEx As Exception
			Throw
		End Try
	End Function
	''' <summary>
	''' Reads the same four settings that printMei prints. The name check fails only when both the
	''' surname and the given name are empty; then the account symbol and account number are checked
	''' in turn.
	''' </summary>
	Private Function inp加入者Check() As String
		Dim myou As String
		Dim namae As String
		Dim s口座記号 As String
		Dim s口座番号 As String
		Dim checkSet As String = vbNullString

		myou = IniFileRead("yubin", "myouji", "", filePathName(FETCHCLS.GetAppPath, "payment_sys.ini"))
		namae = IniFileRead("yubin", "namae", "", filePathName(FETCHCLS.GetAppPath, "payment_sys.ini"))
		s口座記号 = IniFileRead("yubin", "kozakigou", "", filePathName(FETCHCLS.GetAppPath, "payment_sys.ini"))
		s口座番号 = IniFileRead("yubin", "kozano", "", filePathName(FETCHCLS.GetAppPath, "payment_sys.ini"))
		Try
			If myou = vbNullString And namae = vbNullString Then
				checkSet = "加入者名が設定されていません"
			ElseIf s口座記号 = vbNullString Then
				checkSet = "口座記号が設定されていません"
			ElseIf s口座番号 = vbNullString Then
				checkSet = "口座番号が設定されていません"
			End If
			Return checkSet
		Catch ptEx As Exception
			Throw
		End Try

	End Function
	''' <summary>
	''' Fills cmbKen with a leading "全て" entry followed by each distinct kenname from ziptb, and
	''' selects the "全て" entry. It returns True only when zipName succeeds; otherwise it falls
	''' through and returns the default False. strName is read late-bound from each list element.
	''' </summary>
	Private Function kenDataSet() As Boolean
		Dim kenarray As New ArrayList
		Dim selectString As String = vbNullString
		Try
			selectString = "select distinct kenname as strName from ziptb"
			If FETCHCLS.zipName(selectString, kenarray) Then
				With cmbKen
					.Items.Clear()
					.BeginUpdate()
					cmbKen.Items.Add("全て")
					For i As Integer = 0 To kenarray.Count - 1
						.Items.Add(kenarray(i).strName)
					Next
					.SelectedIndex = 0
					.EndUpdate()
				End With
				Return True
			End If
		Catch ex As Exception
			Throw
		End Try
	End Function
	''' <summary>
	''' Chooses which list to count by tab index: 0 or 1 clears the status, 2 uses yubinView, 3 uses
	''' kanriView and any other index uses rirekiView. An empty list clears the text; 5 items show
	''' "5件のデータを検索しました".
	''' </summary>
	Private Sub searchRet()
		Try
			If yubinTab.SelectedIndex = 0 Or yubinTab.SelectedIndex = 1 Then
				ToolStripStatusLabelOp.Text = vbNullString
			ElseIf yubinTab.SelectedIndex = 2 Then
				If yubinView.Items.Count = 0 Then
					ToolStripStatusLabelOp.Text = vbNullString
				Else
					ToolStripStatusLabelOp.Text = yubinView.Items.Count & _
					"件のデータを検索しました"
				End If
			Else
				If yubinTab.SelectedIndex = 3 Then
					If kanriView.Items.Count = 0 Then
						ToolStripStatusLabelOp.Text = vbNullString
					Else
						ToolStripStatusLabelOp.Text = kanriView.Items.Count & _
						"件のデータを検索しました"
					End If
				Else
					If rirekiView.Items.Count = 0 Then
						ToolStripStatusLabelOp.Text = vbNullString
					Else
						ToolStripStatusLabelOp.Text = rirekiView.Items.Count & _
						"件のデータを検索しました"
					End If
				End If
			End If
		Catch ptEx As Exception
			Throw
		End Try
	End Sub
End Class
End Namespace
