' Runs a Windows Forms screen for entering payers, looking up addresses by postal code, and
' browsing payer, summary and history lists. On load it creates the history table if needed, wires
' the text boxes, starts a timer, prepares the list view and prefecture data, and leaves the entry
' tab focused. Tab clicks and prefecture changes reload the list for the current tab. Row
' selection and deletion depend on 依頼人Array staying in the same order as the rows of yubinView.
' Closing the form optimizes the database before it stops the timer and disposes the form.
Namespace payMent
Partial Public Class frmpayMent
    Inherits System.Windows.Forms.Form

    Friend WithEvents TextBox8 As System.Windows.Forms.TextBox
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents TextBox9 As System.Windows.Forms.TextBox
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents TextBox10 As System.Windows.Forms.TextBox
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents TextBox11 As System.Windows.Forms.TextBox
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents TextBox12 As System.Windows.Forms.TextBox
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents cmb敬称 As System.Windows.Forms.ComboBox
    Friend WithEvents txt通信欄１ As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents txt通信欄２ As System.Windows.Forms.TextBox
    Friend WithEvents btnZipSearch As System.Windows.Forms.Button
    Friend WithEvents ToolStripStatusLimit As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents rirekiView As System.Windows.Forms.ListView
    Friend WithEvents ToolStripProgressBar As System.Windows.Forms.ToolStripProgressBar

    Private Sub frmPayment_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' The timer is stopped and the form disposed only if database optimization succeeds;
            ' otherwise the failure is reported through errProc and the close carries on.
            If dbOpt() Then
                Timer.Stop()
                Me.Dispose()
            Else
                errProc("frmpayMent-FormClosing_Click", "MDB最適化に失敗しました")
            End If
        Catch ex As Exception
            errProc("frmpayMent-FormClosing_Click", ex.ToString)
        End Try
    End Sub

    Private Sub frmPayment_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        Dim 向先 As String = Nothing
        Dim 履歴SQL As String = Nothing

        Try
            'フォーム設定
            Me.FormBorderStyle = FormBorderStyle.FixedSingle 'フォームをサイズ変更不可に'

            Me.ToolStripStatusLimit.Text = Nothing
            Me.Text = "payMent"


            toolStripMenuSet(Me.ToolStrip)
            ' Passing Nothing to limitSet is done here, after ToolStripStatusLimit has been
            ' blanked on the line above.
            limitSet(Nothing)

            '履歴テーブル作成
            If Not FETCHCLS.tbExist("送付履歴データ") Then
                履歴SQL = "create table 送付履歴データ("
                履歴SQL = 履歴SQL & "作成日 text not null,"
                履歴SQL = 履歴SQL & "依頼人名 text not null,"
                履歴SQL = 履歴SQL & "フリガナ text not null,"
                履歴SQL = 履歴SQL & "郵便番号 text not null,"
                履歴SQL = 履歴SQL & "住所 text not null,"
                履歴SQL = 履歴SQL & "電話番号 text not null,"
                履歴SQL = 履歴SQL & "金額 long not null,"
                履歴SQL = 履歴SQL & "削除フラグ text not null);"
                履歴SQL = 履歴SQL & "create index 送付履歴Ix on 送付履歴データ(作成日);"
                If Not FETCHCLS.exeSQL(履歴SQL, Nothing) Then
                    errProc("frmpayMent-frmpayMent_Load", "履歴テーブル作成に失敗しました")
                End If
            End If

            For Each CurForm As TabPage In yubinTab.TabPages
                For Each Curitem As Object In CurForm.Controls
                    ' Each TextBox directly on a tab page gets the shared GotFocus handler.
                    ' Controls nested inside containers such as GroupBox1 are not reached by this
                    ' loop.
                    If TypeOf Curitem Is TextBox Then
                        'テキストボックスでフォーカス取得時
                        AddHandler DirectCast(Curitem, TextBox).GotFocus, AddressOf TextBox_GotFocus
                        ' Assigning a new, empty ContextMenuStrip replaces the text box's built-in
                        ' right-click edit menu.
                        DirectCast(Curitem, TextBox).ContextMenuStrip = New ContextMenuStrip
                    End If
                Next
            Next


            For Each CurForm As TabPage In yubinTab.TabPages
                For Each Curitem As Object In CurForm.Controls
                    If TypeOf Curitem Is TextBox Then
                        'テキストボックスでフォーカス取得時
                        AddHandler DirectCast(Curitem, TextBox).GotFocus, AddressOf TextBox_GotFocus
                        DirectCast(Curitem, TextBox).ContextMenuStrip = New ContextMenuStrip
                    End If
                Next
            Next

            ' The 100 ms timer starts when the screen is shown and is stopped again in
            ' FormClosing.
            With Timer

                'タイマのインターバル設定
                .Interval = 100

                '画面表示時スタート
                .Start()
            End With

            ' kenDataSet runs only after the list view has been set up, and each failure gets its
            ' own errProc message.
            If viewInit() Then

                If kenDataSet() Then

                    ' The form opens on the entry tab, so the search, print, Excel and delete
                    ' tools and the prefecture and kana filters start out disabled.
                    Me.toolStripItemSearch.Enabled = False
                    Me.toolStripItemPrint.Enabled = False
                    Me.toolStripExcel.Enabled = False
                    Me.toolStripDel.Enabled = False

                    Me.cmbKen.Enabled = False
                    Me.chkKana.Enabled = False
                    Me.cmbkana.Enabled = False


                    Me.txt依頼人名.Focus()


                    '敬称項目作成
                    cmb敬称Set()

                Else
                    errProc("frmpayMent_Load,", "都道府県データセットに失敗しました")
                End If

            Else
                errProc("frmpayMent_Load,", "リストビュー設定に失敗しました")
            End If

        Catch ex As Exception
            errProc("frmpayMent_Load", ex.ToString)
        End Try
    End Sub
    Private Sub btnZipSearch_Click(sender As System.Object, e As System.EventArgs) Handles btnZipSearch.Click

        Dim SQL As String = Nothing
        Dim ListAdd As New ArrayList
        ' Hyphens are removed before the lookup, so "123-4567" is searched as "1234567".
        Dim Zip As String = Replace(txt郵便番号.Text, "-", "")

        Try
            ' Doubling single quotes keeps a quote typed into the postal code from ending the SQL
            ' string literal.
            SQL = "select * from ziptb where zipCode ='" & Replace(Zip, "'", "''") & "'"

            If FETCHCLS.zipDataSearch(SQL, ListAdd) Then

                With Me
                    ' Only the first match is used. The items in the ArrayList are late-bound
                    ' objects, so kenName, shiname and choName are resolved at run time.
                    .txt住所１.Text = ListAdd(0).kenName & ListAdd(0).shiname
                    With .txt住所２
                        .Text = ListAdd(0).choName
                        .SelectionStart = 0
                        ' Selecting the whole street part and focusing it lets the user overtype
                        ' or extend it straight away.
                        .SelectionLength = Len(.Text)
                        .Focus()
                    End With

                End With

            Else

                MsgBox("該当する住所データが存在しません", MsgBoxStyle.Exclamation, "データ登録")

            End If

        Catch ex As Exception
            errProc("frmpayMent_btnZipSearch_Click", ex.ToString)
        End Try
    End Sub
    Private Sub txt郵便番号_TextChanged(sender As System.Object, e As System.EventArgs) Handles txt郵便番号.TextChanged
        ' Any edit to the postal code re-enables the lookup button that btnClear_Click disables.
        btnZipSearch.Enabled = True
    End Sub
    Private Sub yubinTab_Click(sender As System.Object, e As System.EventArgs) Handles yubinTab.Click

        Dim 郡番 As String = Nothing
        Dim 名字読込 As String = Nothing
        Dim 郡番読込 As String = Nothing
        Dim ID読込 As String = Nothing

        Dim 住所１ As String = Nothing
        Dim 住所２ As String = Nothing

        Dim 差出人名 As String = Nothing

        Try
            ' 0 is the entry tab, 1 shows the sender settings from the ini file, 2 shows payer
            ' data, 3 shows the summary list, and any other index shows the history.
            Select Case yubinTab.SelectedIndex
                Case 0
                    With Me.txt依頼人名
                        .SelectionStart = 0
                        .SelectionLength = Len(.Text)
                        .Focus()
                    End With
                Case 1

                    名字読込 = IniFileRead("yubin", "myouji", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
                    Me.myouji.Text = 名字読込

                    ID読込 = IniFileRead("yubin", "namae", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
                    Me.namae.Text = ID読込

                    郡番読込 = IniFileRead("yubin", "kozakigou", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
                    Me.kozakigou.Text = 郡番読込

                    郡番 = IniFileRead("yubin", "kozano", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
                    Me.kozano.Text = 郡番

                    Dim 郵便番号 As String = Nothing

                    郵便番号 = IniFileRead("yubin", "zipno", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
                    Me.txtZipNo.Text = 郵便番号

                    住所１ = IniFileRead("yubin", "adr1", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
                    Me.txtAdr1.Text = 住所１

                    住所２ = IniFileRead("yubin", "adr2", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
                    Me.txtAdr2.Text = 住所２

                    差出人名 = IniFileRead("yubin", "sashidashi", "", filePathName(FETCHCLS.GetAppPath(), "payment_sys.ini"))
                    Me.txtName.Text = 差出人名


                Case 2
                    ' Each list tab is rebuilt from the database every time it is clicked, so it
                    ' reflects any additions or deletions made meanwhile.
                    If Not 依頼dataDisp() Then
                        errProc("frmpayMent-yubinTab_Click", "データ再表示に失敗しました")

                    End If
                Case 3
                    If Not 一覧表dataDisp() Then
                        errProc("frmpayMent-yubinTab_Click", "データ再表示に失敗しました")

                    End If
                Case Else
                    If Not 履歴dataDisp() Then
                        errProc("frmpayMent-yubinTab_Click", "データ再表示に失敗しました")

                    End If
            End Select

            'ツールバー設定'
            objEnabled()

            '都道府県コンボボックス処理'
            searchRet()

        Catch ex As Exception
            errProc("frmpayMent_yubinTab_Click", ex.ToString)
        End Try
    End Sub
    Private Sub btnClear_Click(sender As System.Object, e As System.EventArgs) Handles btnClear.Click

        Dim Ret As String = Nothing
        Try
            Ret = MsgBox("データをクリアします、よろしいですか", vbExclamation + vbYesNo, "データ登録")

            ' The fields are cleared only after the user confirms. The honorific combo and the
            ' sender settings on tab 1 are left as they are.
            If Ret = vbYes Then

                With Me
                    .txt依頼人名.Text = Nothing
                    .txtフリガナ.Text = Nothing
                    .txt郵便番号.Text = Nothing
                    .txt住所１.Text = Nothing
                    .txt住所２.Text = Nothing
                    .txt電話番号.Text = Nothing
                    .txt金額.Text = Nothing
                    .txt通信欄１.Text = Nothing
                    .txt通信欄２.Text = Nothing
                    ' The lookup button stays disabled until txt郵便番号 changes again.
                    .btnZipSearch.Enabled = False
                End With
            End If

        Catch ex As Exception
            errProc("frmpayMent_btnClear_Click", ex.ToString)
        End Try

    End Sub

    Private Sub btnSearch_Click(sender As System.Object, e As EventArgs) Handles btnSearch.Click

        Try
            Call frmZipSearch.ShowDialog()


        Catch ex As Exception
            errProc("frmpayMent_btnUpd_Click", ex.ToString)
        End Try

    End Sub
    Private Sub btnImp_Click(sender As System.Object, e As EventArgs) Handles btnImp.Click

        Try
            Call frmImportData.ShowDialog()


        Catch ex As Exception
            errProc("frmpayMent_btnImp_Click", ex.ToString)
        End Try

    End Sub

    Private Sub yubinView_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles yubinView.SelectedIndexChanged
        Dim 敬称Object() As String = {"様", "御中", "殿", "先生"}
        Dim 敬称Index As Integer = Nothing

        Dim Curitem As ListViewItem

        Try
            If yubinView.SelectedItems.Count > 0 Then
                Curitem = yubinView.SelectedItems(0)
                ' Curitem.Index is used directly as the index into 依頼人Array, so the list rows must
                ' be in the same order as the array filled by 依頼dataDisp. The selected record's
                ' key is kept in the form-level lngDatKey.
                lngDatKey = 依頼人Array(Curitem.Index).データNo

                With Me

                    .txt依頼人名.Text = 依頼人Array(Curitem.Index).依頼人名
                    .txtフリガナ.Text = 依頼人Array(Curitem.Index).フリガナ
                    .txt郵便番号.Text = 依頼人Array(Curitem.Index).郵便番号
                    .txt住所１.Text = 依頼人Array(Curitem.Index).住所１
                    .txt住所２.Text = 依頼人Array(Curitem.Index).住所２
                    .txt電話番号.Text = 依頼人Array(Curitem.Index).電話番号
                    ' The amount is shown with thousands separators, for example 12345 becomes
                    ' "12,345".
                    .txt金額.Text = Format(依頼人Array(Curitem.Index).金額, "#,##0")
                    .txt通信欄１.Text = 依頼人Array(Curitem.Index).通信欄１
                    .txt通信欄２.Text = 依頼人Array(Curitem.Index).通信欄２

                    With .cmb敬称
                        .Items.Clear()
                        ' A stored honorific other than a single space goes first in the list. The
                        ' standard four then follow, skipping any that match it, so there are no
                        ' duplicates. For example, stored "御中" gives 御中, 様, 殿, 先生, and a stored "
                        ' " gives 様, 御中, 殿, 先生.
                        If 依頼人Array(Curitem.Index).敬称 <> " " Then
                            .Items.Add(依頼人Array(Curitem.Index).敬称)
                        End If
                        For 敬称Index = LBound(敬称Object) To UBound(敬称Object)
                            If 敬称Object(敬称Index) <> 依頼人Array(Curitem.Index).敬称 Then
                                .Items.Add(敬称Object(敬称Index))
                            End If
                        Next
                        ' Index 0 is therefore either the record's own honorific or "様".
                        .SelectedIndex = 0

                    End With

                End With
            End If


        Catch ex As Exception
            errProc("frmpayMent_yubinView_Click", ex.ToString)
        End Try

    End Sub
    Private Sub yubinView_DoubleClick(sender As System.Object, e As System.EventArgs) Handles yubinView.DoubleClick

        Dim Ret As String = Nothing
        Dim SQL As String = Nothing
        Dim Curitem As ListViewItem

        Try
            ' If no row is selected, SelectedItems(0) throws, and the Catch below reports the
            ' error through errProc.
            Curitem = yubinView.SelectedItems(0)
            If Curitem.Text <> Nothing Then
                Ret = MsgBox("【" & Curitem.Text & "】を削除します、よろしいですか", vbExclamation + vbYesNo, "データ削除確認")

                If Ret = vbYes Then

                    ' The key is converted with CLng, so only a number is placed into the DELETE
                    ' statement.
                    SQL = "delete from 依頼人データ where データNo = " & CLng(依頼人Array(Curitem.Index).データNo)

                    If FETCHCLS.exeSQL(SQL, Nothing) Then
                        ' The list and 依頼人Array are reloaded together after a delete, so row
                        ' indexes still match array indexes on the next selection.
                        If Not 依頼dataDisp() Then
                            errProc("frmpaMent-yubinView_DoubleClick", "データ表示に失敗しました")
                            Exit Sub
                        End If
                    Else
                        errProc("frmpaMent-yubinView_DoubleClick", "データ削除に失敗しました")
                    End If

                End If
            Else
                MsgBox("削除対象データが存在しません", MsgBoxStyle.Exclamation, "データ削除")
            End If

        Catch ex As Exception
            errProc("frmpayMent_yubinView_DoubleClick", ex.ToString)
        End Try

    End Sub

    Private Sub cmbKen_SelectedIndexChanged(sender As System.Object, e As EventArgs) Handles cmbKen.SelectedIndexChanged

        Try
            ' Only the list tabs have their own case. With the entry tab (0) or the settings tab
            ' (1) selected, a prefecture change falls through to Case Else and reloads the history
            ' instead.
            Select Case yubinTab.SelectedIndex
                Case 2

                    If Not 依頼dataDisp() Then
                        errProc("frmpaMent-cmbKen_SelectedIndexChanged", "依頼人データ表示に失敗しました")
                        Exit Sub
                    End If
                Case 3
                    If Not 一覧表dataDisp() Then
                        errProc("frmpaMent-cmbKen_SelectedIndexChanged", "一覧表データ表示に失敗しました")
                    End If

                Case Else
                    If Not 履歴dataDisp() Then
                        errProc("frmpaMent-cmbKen_SelectedIndexChanged", "履歴データ表示に失敗しました")
                    End If
            End Select

        Catch ex As Exception
            errProc("frmpayMent-cmbKen_SelectedIndexChanged", ex.ToString)
        End Try
    End Sub

End Class
End Namespace
