' Handles the payment form's menu commands and list refreshes: saving client records or subscriber
' settings, opening the print, export, backup, delete, version and help dialogs, and reloading the
' list views. The selected index of yubinTab routes most actions: indexes below 4 read 依頼人データ,
' index 4 reads 送付履歴データ, and index 0 makes a save write a client record, while other indexes write
' subscriber settings to the ini file. A refresh goes through 依頼dataDisp, 一覧表dataDisp or
' 履歴dataDisp, which call GetDispData to build and run the filtered query before handing over to
' intFunc or rirekiFunc. SQL is built by concatenation, with control text quoted through sqlStr
' and the amount converted with CLng. Handlers catch exceptions inside their Try blocks and pass
' the text to errProc with a label naming the source.
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace payMent
Partial Public Class frmpayMent
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Its SelectedIndex picks the action in most handlers here: 0 saves a client record, 2 and 3
    ''' show client lists, and 4 shows the send history.
    ''' </summary>
    Friend WithEvents yubinTab As System.Windows.Forms.TabControl
    Friend WithEvents myouji As System.Windows.Forms.TextBox
    Friend WithEvents kozano As System.Windows.Forms.TextBox
    Friend WithEvents namae As System.Windows.Forms.TextBox
    Friend WithEvents kozakigou As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Client list shown on tab 2; GetDispData fills 依頼人Array and intFunc displays it.
    ''' </summary>
    Friend WithEvents yubinView As System.Windows.Forms.ListView
    Friend WithEvents txt金額 As System.Windows.Forms.TextBox
    Friend WithEvents txt電話番号 As System.Windows.Forms.TextBox
    Friend WithEvents txt住所２ As System.Windows.Forms.TextBox
    Friend WithEvents txt住所１ As System.Windows.Forms.TextBox
    Friend WithEvents txt郵便番号 As System.Windows.Forms.TextBox
    Friend WithEvents txt依頼人名 As System.Windows.Forms.TextBox
    Friend WithEvents ToolStripStatusLabelDate As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Timer As System.Windows.Forms.Timer
    ''' <summary>
    ''' List view focused on tab 3, and on every tab but 2 in cmbkana_SelectedIndexChanged;
    ''' 一覧表dataDisp clears it when no rows are found.
    ''' </summary>
    Friend WithEvents kanriView As System.Windows.Forms.ListView
    Friend WithEvents txtフリガナ As System.Windows.Forms.TextBox
    ''' <summary>
    ''' When checked, it enables cmbkana and switches GetDispData to the kana-range filter and
    ''' ordering by フリガナ.
    ''' </summary>
    Friend WithEvents chkKana As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' Prefecture filter: any text other than 全て keeps only rows whose address starts with exactly
    ''' this text.
    ''' </summary>
    Friend WithEvents cmbKen As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Kana range selector; GetDispData takes its first character as the lower bound and uses
    ''' SelectedIndex minus one to choose the upper bound.
    ''' </summary>
    Friend WithEvents cmbkana As System.Windows.Forms.ComboBox
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents txtAdr2 As System.Windows.Forms.TextBox
    Friend WithEvents txtAdr1 As System.Windows.Forms.TextBox
    Friend WithEvents txtZipNo As System.Windows.Forms.TextBox

    Private Const MessageBoxCaption As String = "payMent"

    ''' <summary>
    ''' Keeps cmbkana usable only while chkKana is checked, then reloads the list that belongs to
    ''' the current tab.
    ''' </summary>
    Private Sub chkKana_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkKana.Click

        Try
            '表示順指定チェックボックスのフォーカスセット時に以下処理
            cmbkana.Enabled = chkKana.Checked

            '表示金融機関名の初期値セット
            If chkKana.Checked = False Then
                ' Setting index 0 raises SelectedIndexChanged only if the index changes, so
                ' cmbkana_SelectedIndexChanged may already refresh the list before the refresh
                ' below runs.
                cmbkana.SelectedIndex = 0
            End If


            '検索結果の表示処理要求
            If yubinTab.SelectedIndex = 2 Then
                '処理選択標準以外チェック
                If 依頼dataDisp() = False Then
                    Dim stCaption As String = MessageBoxCaption
                    Dim stBody As String = "依頼人データ表示に失敗しました"
                    errProc("frmpayMent-chkKana_Click", stBody)
                End If

            ElseIf yubinTab.SelectedIndex = 3 Then
                ' Tab 3 reloads through 一覧表dataDisp into kanriView; any tab other than 2 and 3
                ' falls through to the history reload.
                If 一覧表dataDisp() = False Then
                    Dim stCaption As String = MessageBoxCaption
                    Dim stBody As String = "一覧表データ表示に失敗しました"
                    errProc("frmpayMent-chkKana_Click", stBody)
                End If
            Else
                If 履歴dataDisp() = False Then
                    Dim stCaption As String = MessageBoxCaption
                    Dim stBody As String = "履歴データ表示に失敗しました"
                    errProc("frmpayMent-chkKana_Click", stBody)
                End If

            End If

        Catch ex As Exception
            Dim stCaption As String = MessageBoxCaption
            Dim stBody As String = ex.ToString
            errProc("frmpayMent-chkKana_Click", stBody)
        End Try

    End Sub

    ''' <summary>
    ''' Each tick writes the current date and time into the status bar label; toolstripEnd_Click
    ''' stops the timer before disposing the form.
    ''' </summary>
    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick

        Try
            'ステータスバーの日時の設定
            Me.ToolStripStatusLabelDate.Text = Now

        Catch ex As Exception
            Dim stCaption As String = MessageBoxCaption
            Dim stBody As String = ex.ToString
            errProc("frmpayMent_Timer_Tick", stBody)
        End Try


    End Sub

    ''' <summary>
    ''' Reloads the list after the kana range changes, then refreshes button states through
    ''' objEnabled.
    ''' </summary>
    Private Sub cmbkana_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbkana.SelectedIndexChanged

        Try
            'リストビューにフォーカスセット
            If yubinTab.SelectedIndex = 2 Then
                ' Tab 2 focuses yubinView; every other tab, including 4, focuses kanriView.
                yubinView.Focus()
            Else
                kanriView.Focus()

            End If

            '表示指定のコンボボックスが変更された場合の処理
            If yubinTab.SelectedIndex = 2 Or yubinTab.SelectedIndex = 3 Then
                ' Tabs 2 and 3 both reload through 依頼dataDisp here, unlike chkKana_Click, which
                ' sends tab 3 to 一覧表dataDisp.
                If 依頼dataDisp() = False Then

                    Dim stCaption As String = MessageBoxCaption
                    Dim stBody As String = "リストビュー設定に失敗しました"

                    errProc("frmpayMent-cmbkana_SelectedIndexChanged", stBody)
                End If
            Else
                ' GetDispData still picks the table by tab, so on tabs 0 and 1 this reads 依頼人データ
                ' before rirekiFunc runs.
                If 履歴dataDisp() = False Then
                    Dim stCaption As String = MessageBoxCaption
                    Dim stBody As String = "履歴データ表示に失敗しました"
                    errProc("frmpayMent-chkKana_Click", stBody)
                End If
            End If

            'ボタンオブジェクト制御関数
            objEnabled()


        Catch ex As Exception
            Dim stCaption As String = MessageBoxCaption
            Dim stBody As String = ex.ToString
            errProc("frmpayMent_cmbkana_SelectedIndexChanged", stBody)
        End Try

    End Sub

    ''' <summary>
    ''' Saves the entry form as a client row (insert or update) on tab 0, or saves the subscriber
    ''' settings to the ini file on other tabs after a Yes confirmation.
    ''' </summary>
    Private Sub toolstripItemSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim stCaption As String
        Dim stBody As String = Nothing
        Dim stSql As String = Nothing
        Dim stSql2 As String = Nothing
        Dim arAddress As New ArrayList
        Dim stMsgResult As String = Nothing

        Try
            If yubinTab.SelectedIndex = 0 Then
                '依頼人データ追加処理
                stCaption = "払込取扱票"
                ' inpCheck returns Nothing when the input passes and a message otherwise; a
                ' message is shown in the Else branch and nothing is written.
                stBody = inpCheck()

                If stBody = Nothing Then
                    'データ追加sql
                    If lngDatKey = 0 Then
                        ' lngDatKey 0 means no existing record is being edited, so a new row is
                        ' inserted.
                        stSql = "insert into 依頼人データ(依頼人名,フリガナ,敬称,郵便番号,住所１,住所２,"
                        stSql = stSql & "電話番号,金額,通信欄１,通信欄２,通信欄３,"
                        stSql = stSql & "通信欄４,通信欄５,伝票日付,入金日付,入金額)"

                        stSql = stSql & " values('" & sqlStr(txt依頼人名.Text) & "',"
                        ' StrConv with Katakana turns hiragana into katakana, so the stored フリガナ
                        ' is always katakana whatever was typed.
                        stSql = stSql & "'" & sqlStr(StrConv(txtフリガナ.Text, VbStrConv.Katakana)) & "',"
                        stSql = stSql & "'" & sqlStr(cmb敬称.Text) & "',"
                        stSql = stSql & "'" & sqlStr(txt郵便番号.Text) & "',"
                        stSql = stSql & "'" & sqlStr(txt住所１.Text) & "',"
                        stSql = stSql & "'" & sqlStr(txt住所２.Text) & "',"
                        stSql = stSql & "'" & sqlStr(txt電話番号.Text) & "',"
                        ' CLng throws on empty or non-numeric text, which ends the save in the
                        ' Catch block with nothing written.
                        stSql = stSql & "" & CLng(txt金額.Text) & ","
                        stSql = stSql & "'" & sqlStr(spaceSet(txt通信欄１.Text)) & "',"
                        stSql = stSql & "'" & sqlStr(spaceSet(txt通信欄２.Text)) & "',"
                        ' The sixteen listed columns get sixteen values: 通信欄３, 通信欄４, 通信欄５, 伝票日付
                        ' and 入金日付 each get a single space, and 入金額 gets 0.
                        stSql = stSql & "'" & " " & "',"
                        stSql = stSql & "'" & " " & "',"
                        stSql = stSql & "'" & " " & "',"

                        stSql = stSql & "'" & " " & "',"
                        stSql = stSql & "'" & " " & "',"
                        stSql = stSql & 0 & ")"
                    Else
                        '依頼人データチェック
                        stSql2 = "select * from 依頼人データ"
                        ' Reads every row with the entered 依頼人名 to decide whether the update
                        ' should cover all of them.
                        stSql2 = stSql2 & " where 依頼人名 ='" & sqlStr(txt依頼人名.Text) & "'"

                        If FETCHCLS.fetch依頼人データ(stSql2, arAddress, False) = True Then
                            '該当無しの場合に存在する既存データの件数をチェック
                            If arAddress.Count > 1 Then
                                ' Asked only when two or more rows share the name; with zero or
                                ' one, stMsgResult stays Nothing and the update below targets the
                                ' lngDatKey row alone.
                                stMsgResult = CType(MsgBox("同一名称の依頼人データが存在します、" & vbCrLf & _
                                                    "纏めてデータ修正を実行しますか", MsgBoxStyle.Exclamation Or _
                                                    MsgBoxStyle.YesNo, "データ登録"), String)
                            End If
                        End If

                        'データ修正sql
                        stSql = "update 依頼人データ "
                        stSql = stSql & " set 依頼人名 ='" & sqlStr(txt依頼人名.Text) & "',"
                        stSql = stSql & "フリガナ = '" & sqlStr(StrConv(txtフリガナ.Text, VbStrConv.Katakana)) & "',"
                        stSql = stSql & "敬称 ='" & sqlStr(cmb敬称.Text) & "',"
                        stSql = stSql & "郵便番号 ='" & sqlStr(txt郵便番号.Text) & "',"
                        stSql = stSql & "住所１ ='" & sqlStr(txt住所１.Text) & "',"
                        stSql = stSql & "住所２ ='" & sqlStr(txt住所２.Text) & "',"
                        stSql = stSql & "電話番号 ='" & sqlStr(txt電話番号.Text) & "',"
                        stSql = stSql & "金額 =" & CLng(txt金額.Text) & ","
                        stSql = stSql & "通信欄１ = '" & sqlStr(spaceSet(txt通信欄１.Text)) & "',"
                        stSql = stSql & "通信欄２ = '" & sqlStr(spaceSet(txt通信欄２.Text)) & "'"

                        ' Example: three rows share the name and the user answers Yes, so all
                        ' three get the new values; No updates only the row whose データNo equals
                        ' lngDatKey. The name match uses the trimmed text, while the set clause
                        ' stores it untrimmed.
                        If stMsgResult = vbYes Then
                            stSql = stSql & " where 依頼人名 ='" & sqlStr(Trim(txt依頼人名.Text)) & "'"
                        Else
                            stSql = stSql & " where データNo =" & lngDatKey
                        End If

                    End If

                    '登録処理
                    If FETCHCLS.exeSQL(stSql, Nothing, Nothing) = True Then
                        ' After a successful write the form is cleared for the next entry, and
                        ' resetting lngDatKey to 0 makes the next save an insert.
                        Me.txt依頼人名.Text = Nothing
                        Me.txtフリガナ.Text = Nothing
                        Me.txt郵便番号.Text = Nothing
                        Me.txt住所１.Text = Nothing
                        Me.txt住所２.Text = Nothing
                        Me.txt電話番号.Text = Nothing
                        Me.txt金額.Text = Nothing
                        cmb敬称Set()
                        Me.txt通信欄１.Text = Nothing
                        Me.txt通信欄２.Text = Nothing
                        Me.btnZipSearch.Enabled = False
                        Me.txt依頼人名.Focus()
                        lngDatKey = 0
                    Else
                        'MDB更新sqlに失敗した場合のステータスセット
                        Dim stCaption2 As String = MessageBoxCaption
                        Dim stBody2 As String = "データ削除に失敗しました"
                        errProc("frmpaMent-toolStripItemSave_Click", stBody2)
                    End If
                Else
                    'チェックNG時の処理
                    MsgBox(stBody, MsgBoxStyle.Exclamation, "データ登録")
                End If
            Else
                '加入者情報メニュー登録処理
                stMsgResult = CType(MsgBox("加入者情報を保存します、よろしいですか", _
                                        MsgBoxStyle.Exclamation _
                                        Or MsgBoxStyle.YesNo, "払込取扱票"), String)

                ' Each value is trimmed and written under section yubin of payment_sys.ini in the
                ' application folder; the keys are written one at a time, so an exception partway
                ' leaves the earlier keys saved.
                If stMsgResult = vbYes Then

                    IniFileWrite("yubin", "myouji", Trim(myouji.Text), FETCHCLS.GetAppPath() & "\payment_sys.ini")
                    IniFileWrite("yubin", "namae", Trim(namae.Text), FETCHCLS.GetAppPath() & "\payment_sys.ini")
                    IniFileWrite("yubin", "kozakigou", Trim(kozakigou.Text), FETCHCLS.GetAppPath() & "\payment_sys.ini")
                    IniFileWrite("yubin", "kozano", Trim(kozano.Text), FETCHCLS.GetAppPath() & "\payment_sys.ini")
                    IniFileWrite("yubin", "zipno", Trim(txtZipNo.Text), FETCHCLS.GetAppPath() & "\payment_sys.ini")
                    IniFileWrite("yubin", "adr1", Trim(txtAdr1.Text), FETCHCLS.GetAppPath() & "\payment_sys.ini")
                    IniFileWrite("yubin", "adr2", Trim(txtAdr2.Text), FETCHCLS.GetAppPath() & "\payment_sys.ini")
                    IniFileWrite("yubin", "sashidashi", Trim(txtName.Text), FETCHCLS.GetAppPath() & "\payment_sys.ini")

                    stCaption = "加入者情報登録"
                    stBody = "加入者情報の保存が完了しました。"

                    MsgBox(stBody, MsgBoxStyle.Information, stCaption)

                End If

            End If

        Catch ex As Exception
            stCaption = MessageBoxCaption
            stBody = ex.ToString
            errProc("frmpayMent-toolstripItemSave_Click", stBody)
        End Try


    End Sub

    ''' <summary>
    ''' Re-runs the current query for the active tab and refreshes button states only if the reload
    ''' succeeds.
    ''' </summary>
    Private Sub toolstripSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Try

            'リストビューにフォーカスセット
            If yubinTab.SelectedIndex = 2 Then
                ' Focus goes to yubinView on tab 2, kanriView on tab 3 and rirekiView on any other
                ' tab.
                yubinView.Focus()
            ElseIf yubinTab.SelectedIndex = 3 Then
                kanriView.Focus()
            Else
                rirekiView.Focus()
            End If

            '表示指定のコンボボックスが変更された場合の処理
            If yubinTab.SelectedIndex = 4 Then
                ' Tab 4 reloads history; every other tab, including 3, reloads through 依頼dataDisp,
                ' and objEnabled runs only after a successful reload.
                If 履歴dataDisp() Then
                    'ボタンオブジェクト制御関数
                    objEnabled()
                Else

                    Dim stCaption As String = MessageBoxCaption
                    Dim stBody As String = "リストビュー設定に失敗しました"

                    errProc("frmpayMent-toolstripSearch_Click", stBody)

                End If

            Else
                '履歴再検索時の処理
                If 依頼dataDisp() Then

                    'ボタンオブジェクト制御関数
                    objEnabled()
                Else

                    Dim stCaption As String = MessageBoxCaption
                    Dim stBody As String = "リストビュー設定に失敗しました"

                    errProc("frmpayMent-toolstripSearch_Click", stBody)

                End If
            End If

        Catch ex As Exception
            Dim stCaption As String = MessageBoxCaption
            Dim stBody As String = ex.ToString
            errProc("frmpayMent-toolstripSearch_Click", stBody)
        End Try


    End Sub

    ''' <summary>
    ''' inp加入者Check runs before the Try block, so an exception from it is not caught by this
    ''' handler's Catch.
    ''' </summary>
    Private Sub toolstripPrintyubin_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim stCaption As String
        Dim stBody As String
        Dim stMsgResult As String = Nothing
        Dim lngNo As Long = 0

        'チェック用文字列設定
        stBody = inp加入者Check()

        Try
            ' Without the subscriber's name and account the slips are not printed.
            If stBody <> Nothing Then
                MsgBox(stBody, MsgBoxStyle.Exclamation, "払込取扱票")
                Exit Sub
            End If
            ' flagSet runs before the modal print dialog opens; ShowDialog blocks until that
            ' dialog closes.
            flagSet()
            frmyubinPrint.ShowDialog()
        Catch ex As Exception
            stCaption = MessageBoxCaption
            stBody = ex.ToString

            errProc("frmpayMent-toolstripItemPrintyubin_Click", stBody)
        End Try


    End Sub

    Private Sub toolstripPrintLabel_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            '画面起動前の各フラグ開放
            flagSet()
            ' Opened modally after the flags are reset; nothing runs after it closes.
            frmLabelPrint.ShowDialog()
        Catch ex As Exception
            Dim stCaption As String = MessageBoxCaption
            Dim stBody As String = ex.ToString
            errProc("frmpayMent-toolstripItemPrintLabel_Click", stBody)
        End Try

    End Sub

    Private Sub toolstripExcelyubin_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim stCaption As String
        Dim stBody As String = Nothing
        Dim stMsgResult As String = Nothing

        Try
            ' The export runs only on Yes; a False result from 払込取扱票Excel is logged, and
            ' exceptions it throws are caught below.
            stMsgResult = CType(MsgBox("払込取扱票データをエクセルに出力します", _
                                        MsgBoxStyle.Information _
                                        Or MsgBoxStyle.YesNo, "エクセル出力"), String)

            If stMsgResult = vbYes Then

                If 払込取扱票Excel() = False Then
                    stCaption = MessageBoxCaption
                    stBody = "エクセル出力に失敗しました"
                    errProc("frmpayMent-toolstripExcelyubin_Click", stBody)
                End If

            End If

        Catch ex As Exception
            stCaption = MessageBoxCaption
            stBody = ex.ToString
            errProc("frmpayMent-toolstripItemExcelyubin_Click", stBody)
        End Try

    End Sub

    Private Sub toolstripExcelAtena_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim stCaption As String
        Dim stBody As String = Nothing
        Dim stMsgResult As String = Nothing


        Try
            stMsgResult = CType(MsgBox("宛先データをエクセルに出力します", MsgBoxStyle.YesNo Or _
                                        MsgBoxStyle.Information, "エクセル出力"), String)

            '依頼人宛先Excelファイルを作成
            If stMsgResult = vbYes Then

                ' Runs only after a Yes; a False result is logged as an export failure.
                If 宛先Excel() = False Then

                    stCaption = MessageBoxCaption
                    stBody = "エクセル出力に失敗しました"

                    errProc("frmpayMent-toolstripExcelAtena_Click", stBody)

                End If

            End If

        Catch ex As Exception
            stCaption = MessageBoxCaption
            stBody = ex.ToString
            errProc("frmpayMent-toolstripItemExcelAtena_Click", stBody)
        End Try

    End Sub

    Private Sub toolstripExcelHikae_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim stCaption As String
        Dim stBody As String = Nothing
        Dim stMsgResult As String = Nothing

        Try
            stMsgResult = CType(MsgBox("払込票送付履歴をエクセルに出力します", _
                                        MsgBoxStyle.Information _
                                        Or MsgBoxStyle.YesNo, "エクセル出力"), String)

            '控えExcelファイル作成
            If stMsgResult = vbYes Then

                ' Exports the send history only after a Yes; a False result is logged.
                If 履歴Excel() = False Then
                    stCaption = MessageBoxCaption
                    stBody = "エクセル出力に失敗しました"
                    errProc("frmpayMent-toolstripExcelHikae_Click", stBody)
                End If

            End If

        Catch ex As Exception
            stCaption = MessageBoxCaption
            stBody = ex.ToString
            errProc("frmpayMent-toolstripItemExcelHikae_Click", stBody)
        End Try

    End Sub

    Private Sub toolstripHelpR_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            ' The help form gets its title and page before ShowDialog, so it opens already loaded.
            With frmhelpWeb
                .Text = "payMentのヘルプ"
                .WebBrowser.Navigate(New System.Uri("http://help.example/archives/13639142.html"))
                .ShowDialog()
            End With

        Catch ex As Exception
            Dim stCaption As String = MessageBoxCaption
            Dim stBody As String = ex.ToString
            errProc("frmpayMent-toolstripHelpR_Click", stBody)
        End Try

    End Sub

    Private Sub toolstripBackUp_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            ' Modal backup dialog; this handler does nothing after it closes.
            frmDbBack.ShowDialog()
        Catch ex As Exception
            Dim stCaption As String = MessageBoxCaption
            Dim stBody As String = ex.ToString
            errProc("frmpayMent-frmmenuBackUp_Click", stBody)
        End Try

    End Sub

    Private Sub toolstripDel_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            ' The history list is reloaded after the delete dialog closes, so rirekiView shows the
            ' current rows.
            frmrirekiDel.ShowDialog()
            '履歴再検索時の処理
            If 履歴dataDisp() = False Then
                Dim stCaption As String = MessageBoxCaption
                Dim stBody As String = "送付履歴データ再表示に失敗しました"
                errProc("frmpayMent-toolStripDel_Click", stBody)
            End If
        Catch ex As Exception
            Dim stCaption As String = MessageBoxCaption
            Dim stBody As String = ex.ToString
            errProc("frmpayMent-toolstripDel_Click", stBody)
        End Try

    End Sub

    Private Sub toolstripHelpShortCut_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Late-bound COM object, so CreateShortcut and the shortcut properties are resolved at run
        ' time; it is created before the Try block.
        Dim objShell As Object = CreateObject("WScript.Shell")
        Dim objShortcut As Object
        Dim stDestDir As String = Nothing
        Dim strResult As String = Nothing
        Dim stCaption As String
        Dim stBody As String

        Try

            strResult = CType(MsgBox("デスクトップにショートカットを作成します", _
                                MsgBoxStyle.YesNo Or _
                                MsgBoxStyle.Information, "payMent"), String)


            If strResult = vbYes Then

                'ショートカット作成
                stDestDir = System.Environment.GetFolderPath( _
                    System.Environment.SpecialFolder.DesktopDirectory)

                ' Creates payMent.lnk in the desktop folder pointing at the running executable,
                ' using its icon at index 0 and the desktop as working directory; nothing is
                ' written to disk until Save.
                With objShell
                    objShortcut = .CreateShortcut(stDestDir & "\payMent.lnk")

                End With
                With objShortcut
                    .TargetPath = Application.ExecutablePath
                    .Description = "payMent"
                    .Iconlocation = Application.ExecutablePath & ",0"
                    .WorkingDirectory = stDestDir
                    .Save()
                End With

                objShortcut = Nothing
            End If

        Catch ex As Exception
            stCaption = MessageBoxCaption
            stBody = ex.ToString
            errProc("frmpayMent-menuShortCut_Click", stBody)
        End Try

    End Sub

    Private Sub toolstripVer_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            ' Modal version dialog; nothing runs after it closes.
            frmVer.ShowDialog()
        Catch ex As Exception
            Dim stCaption As String = MessageBoxCaption
            Dim stBody As String = ex.ToString
            errProc("frmpayMent-toolstripVer_Click", stBody)
        End Try

    End Sub

    Private Sub toolstripEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try

            ' dbOpt is evaluated on exit: only True stops the timer and disposes the form;
            ' otherwise the form stays open and errProc is called.
            If dbOpt = True Then

                'メインメニューを終了
                Timer.Stop()

                'メインメニューを開放
                Me.Dispose()
            Else
                errProc("frmpayMent-toolstripEnd_Click", "MDB最適化に失敗しました")
            End If

        Catch ex As Exception
            Dim stCaption As String = MessageBoxCaption
            Dim stBody As String = ex.ToString
            errProc("frmpayMent-toolstripEnd_Click", stBody)
        End Try


    End Sub

    ''' <summary>
    ''' Selects all of the focused box's text so typing replaces it; if sender is not a TextBox, tx
    ''' is Nothing and the With block throws into the Catch.
    ''' </summary>
    Private Sub TextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        'テキストボックスフォーカス時処理

        Dim tx = TryCast(sender, TextBox)
        Try
            With tx
                .SelectionStart = 0
                .SelectionLength = Len(.Text)
                .Focus()
            End With
        Catch ex As Exception
            Dim stCaption As String = MessageBoxCaption
            Dim stBody As String = ex.ToString
            errProc("frmpayMent-textBox_GotFocus", stBody)
        End Try

    End Sub

    ''' <summary>
    ''' Reloads client data: GetDispData fills 依頼人Array, intFunc rebuilds the display, and flagSet
    ''' runs only when at least one row came back; a False fetch clears yubinView. It returns True
    ''' whenever it finishes and rethrows any exception to the caller's Catch.
    ''' </summary>
    Public Function 依頼dataDisp() As Boolean

        Dim bolCheck As Boolean

        Try
            '該当郵便番号の依頼人情報をリストビューに表示の戻り値を返す
            bolCheck = GetDispData()

            If bolCheck = True Then
                '各種フラグ開放
                If intFunc() Then
                    '各種コントロール制御要求
                    If 依頼人Array.Count > 0 Then
                        flagSet()
                    End If
                Else
                    errProc("frmPayment-依頼dataDisp", "初期表示に失敗しました。")
                End If
            Else
                '該当データが無い場合はリストビューをクリア
                yubinView.Items.Clear()
            End If

            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Same flow as 依頼dataDisp, but flagSet depends on 一覧表Array, which GetDispData fills on tab 3
    ''' through 依頼人データ抜出, and a False fetch clears kanriView.
    ''' </summary>
    Public Function 一覧表dataDisp() As Boolean

        Dim bolCheck As Boolean

        Try
            '該当郵便番号の依頼人情報をリストビューに表示の戻り値を返す
            bolCheck = GetDispData()

            If bolCheck = True Then
                '各種フラグ開放
                If intFunc() Then
                    '各種コントロール制御要求
                    If 一覧表Array.Count > 0 Then
                        flagSet()
                    End If
                Else
                    errProc("frmpayMent-一覧表dataDisp", "初期表示に失敗しました。")
                End If
            Else
                '該当データが無い場合はリストビューをクリア
                kanriView.Items.Clear()
            End If

            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reloads through rirekiFunc when the fetch succeeds and clears rirekiView when it fails; it
    ''' returns True whenever it finishes and rethrows any exception.
    ''' </summary>
    Public Function 履歴dataDisp() As Boolean

        Dim bolCheck As Boolean

        Try
            '検索文字列該当送付履歴データ情報をリストビューに表示の戻り値を返す
            bolCheck = GetDispData()

            If bolCheck = True Then
                '各種フラグ開放
                If rirekiFunc() = False Then
                    errProc("frmPayment-送付履歴dataDisp", "初期表示に失敗しました。")
                End If
            Else
                '該当データが無い場合はリストビューをクリア
                rirekiView.Items.Clear()
            End If
            Return True

        Catch ex As Exception
            Throw
        End Try

    End Function

    Private Function GetDispData() As Boolean
        '表示条件に従い依頼人または送付履歴データを取得

        Dim bolCheck As Boolean
        ' intLen is the length of the prefecture text, so left(住所１, intLen) compares exactly that
        ' many leading characters; for example, a three-character entry compares the first three
        ' characters of the address.
        Dim intLen As Integer
        Dim stSql As String = Nothing
        ' Ten katakana used as exclusive upper bounds of the kana range, chosen by
        ' cmbkana.SelectedIndex minus one.
        Dim ar五十音(9) As String

        '都道府県名の文字数
        intLen = Len(cmbKen.Text)

        '五十音配列
        ar五十音(0) = "カ"
        ar五十音(1) = "サ"
        ar五十音(2) = "タ"
        ar五十音(3) = "ナ"
        ar五十音(4) = "ハ"
        ar五十音(5) = "マ"
        ar五十音(6) = "ヤ"
        ar五十音(7) = "ラ"
        ar五十音(8) = "ワ"
        ar五十音(9) = "ン"

        ' chkKana_Click is detached here and reattached just before the return, so a Click raised
        ' in between does not start another refresh.
        Try
            'チェックボックスのイベントを一時解除
            RemoveHandler chkKana.Click, AddressOf chkKana_Click

            'カーソルをビジー状態にする
            Cursor.Current = Cursors.WaitCursor

            ' Every tab index below 4 reads 依頼人データ into 依頼人Array; index 4 and above read 送付履歴データ
            ' into 送付履歴Array.
            If yubinTab.SelectedIndex < 4 Then
                If chkKana.Checked = True Then
                    'チェックがある場合
                    stSql = "select * from 依頼人データ"

                    If cmbKen.Text <> "全て" Then
                        ' Omitted when the combo shows 全て, so all prefectures are returned.
                        stSql = stSql & " where left(住所１," & intLen & ") = '" & sqlStr(cmbKen.Text) & "'"
                    End If

                    If cmbkana.Text <> "全て" Then
                        '検索テキストのカウント
                        If stSql.IndexOf("where") = -1 Then
                            ' The connector depends on whether the prefecture clause already added
                            ' where: with no where yet this opens one, otherwise the kana clause
                            ' is joined with and.
                            stSql = stSql & " where"
                            stSql = stSql & " left(フリガナ,1) between " & "'" & _
                                    sqlStr(Microsoft.VisualBasic.Left(cmbkana.Text, 1)) & "'"
                        Else
                            stSql = stSql & " and left(フリガナ,1) between " & "'" & _
                                    sqlStr(Microsoft.VisualBasic.Left(cmbkana.Text, 1)) & "'"
                        End If

                        ' Example: SelectedIndex 1 picks ar五十音(0), カ, so the range runs from the
                        ' combo text's first character up to カ, and the <> clause drops カ itself
                        ' to make the upper bound exclusive. SelectedIndex must be 1 to 10 for the
                        ' lookup to fall inside the array.
                        stSql = stSql & " and '" & ar五十音(cmbkana.SelectedIndex - 1) & "'"
                        stSql = stSql & " and left(フリガナ,1) <> '" & ar五十音(cmbkana.SelectedIndex - 1) & "'"

                    End If

                    ' With the kana filter on, rows come back in フリガナ order.
                    stSql = stSql & " order by フリガナ"

                Else
                    stSql = "select * from 依頼人データ"

                    If cmbKen.Text <> "全て" Then
                        stSql = stSql & " where left(住所１," & intLen & ") = '" & sqlStr(cmbKen.Text) & "'"
                    End If

                    ' Without the kana filter, client rows come back in データNo order.
                    stSql = stSql & " order by データNo"
                End If

                '条件に該当するデータを取得
                依頼人Array.Clear()
                ' The array is cleared first, so only rows from this query remain; the fetch's
                ' result becomes this function's return value.
                bolCheck = FETCHCLS.fetch依頼人データ(stSql, 依頼人Array, True)

                '処理選択が一覧表メニューの場合
                If yubinTab.SelectedIndex = 3 Then
                    '表示対象データを抜き出し
                    If 依頼人データ抜出() = False Then
                        ' On tab 3 the fetched rows are further reduced by 依頼人データ抜出; its failure
                        ' is logged, but bolCheck from the fetch is still returned.
                        errProc("frmpayMent-GetDispData", "データ抜き出しに失敗しました")
                    End If
                End If

            Else
                If chkKana.Checked = True Then
                    'チェックがある場合
                    stSql = "select * from 送付履歴データ"
                    If cmbKen.Text <> "全て" Then
                        ' History rows match the prefecture against 住所 rather than 住所１.
                        stSql = stSql & " where left(住所," & intLen & ") = '" & sqlStr(cmbKen.Text) & "'"
                    End If
                    If cmbkana.Text <> "全て" Then
                        '検索テキストのカウント
                        If stSql.IndexOf("where") = -1 Then
                            stSql = stSql & " where"
                            stSql = stSql & " left(フリガナ,1) between " & "'" & _
                                    sqlStr(Microsoft.VisualBasic.Left(cmbkana.Text, 1)) & "'"
                        Else
                            stSql = stSql & " and left(フリガナ,1) between " & "'" & _
                                    sqlStr(Microsoft.VisualBasic.Left(cmbkana.Text, 1)) & "'"
                        End If

                        ' Same exclusive kana range as for client data, applied to the history
                        ' table's フリガナ.
                        stSql = stSql & " and '" & ar五十音(cmbkana.SelectedIndex - 1) & "'"
                        stSql = stSql & " and left(フリガナ,1) <> '" & ar五十音(cmbkana.SelectedIndex - 1) & "'"

                    End If
                    stSql = stSql & " order by フリガナ"
                Else
                    stSql = "select * from 送付履歴データ"
                    If cmbKen.Text <> "全て" Then
                        stSql = stSql & " where left(住所," & intLen & ") = '" & sqlStr(cmbKen.Text) & "'"
                    End If
                    ' Unfiltered history is ordered by 作成日.
                    stSql = stSql & " order by 作成日"
                End If

                '条件に該当するデータを取得
                送付履歴Array.Clear()
                ' Clears and refills 送付履歴Array; the fetch result is returned as for client data.
                bolCheck = FETCHCLS.fetch送付履歴データ(stSql, 送付履歴Array, True, False)

            End If

            'カーソルをビジー状態解除
            Cursor.Current = Cursors.Default
            AddHandler chkKana.Click, AddressOf chkKana_Click

            Return bolCheck

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal; for example,
    ''' it's becomes it''s.
    ''' </summary>
    Private Function sqlStr(ByVal stValue As String) As String
        'SQL文字列リテラル用に単一引用符をエスケープ
        Return Replace(stValue, "'", "''")
    End Function

End Class
End Namespace
