Imports System.Text

''' <summary>
''' payMent の仕事を、起動したプログラムのメイン画面から順に行う (名前の順: A 起動 … Z 終了)。
''' </summary>
<Collection("program"), TestCaseOrderer("ByName", "App.Tests")>
Public Class JobTests
    Private ReadOnly P As Program

    Public Sub New(ByVal program As Program)
        P = program
    End Sub

    Private ReadOnly Property F As frmpayMent
        Get
            Return P.Form
        End Get
    End Property

    Private Sub Fill(ByVal name As String, ByVal kana As String, ByVal zip As String, ByVal adr1 As String, _
                     ByVal adr2 As String, ByVal tel As String, ByVal amount As String)
        P.Run(Sub()
                  F.txt依頼人名.Text = name : F.txtフリガナ.Text = kana : F.txt郵便番号.Text = zip
                  F.txt住所１.Text = adr1 : F.txt住所２.Text = adr2 : F.txt電話番号.Text = tel : F.txt金額.Text = amount
              End Sub)
    End Sub

    Private Function Save() As String()
        Return P.Answer(P.Press("toolstripItemSave_Click"), DialogResult.Yes)
    End Function

    <Fact>
    Public Sub A_Start_OpensMainWindowWithTabsToolbarClockAndPrefectures()
        Assert.Equal(5, P.Run(Function() F.yubinTab.TabPages.Count))
        Assert.Equal({"書込(&W)", "検索(&S)", "印刷(&P)", "エクセル(&E)", "ヘルプ(&H)", "", "閉じる(&E)"},
                     P.Run(Function() F.ToolStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray()))
        Threading.Thread.Sleep(300)
        Assert.True(IsDate(P.Run(Function() F.ToolStripStatusLabelDate.Text)))
        Assert.EndsWith("まで試用できます。", P.Run(Function() F.ToolStripStatusLimit.Text))
        Assert.Equal({"全て", "北海道", "東京都", "神奈川県", "愛知県", "京都府", "大阪府", "福岡県"},
                     P.Run(Function() F.cmbKen.Items.Cast(Of Object).Select(Function(i) CStr(i)).ToArray()))
    End Sub

    <Fact>
    Public Sub A2_Trial_PastItsEndTurnsSaveAndPrintOffAndOpensTheLogIn()
        ' 期限切れの pay.mdb の写しを持つフォルダから、別のアプリケーションドメインで起動する
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "payMent-expired")
        Dialogs.Sh("rm", "-rf """ & dir & """")
        Dialogs.Sh("cp", "-r """ & Program.Dir & """ """ & dir & """")
        Dim db = New DAO.DBEngine().OpenDatabase(IO.Path.Combine(dir, "pay.mdb"))
        ' A trial limit set long in the past is the only change to the copy, and it is what the
        ' assertion below expects to end the trial at start.
        db.Execute("update MDBLOCK set LIMIT_Z = '2000/01/01'")
        db.Close()
        ' With ApplicationBase on the copy, Program.Dir (which reads BaseDirectory) resolves to
        ' the copied folder inside the new domain, and the program's static state there is
        ' separate from the fixture's.
        Dim domain = AppDomain.CreateDomain("expired", Nothing, New AppDomainSetup With {.ApplicationBase = dir})
        domain.DoCallBack(AddressOf StartExpired)
        ' The expected values are the login message, the same text in the limit label, and Enabled
        ' False for toolbar items 0 and 2 (write and print). They cross the domain boundary as a
        ' plain string array.
        Assert.Equal({"評価期間が終了しました。", "評価期間が終了しました。", "False", "False"}, DirectCast(domain.GetData("shown"), String()))
        AppDomain.Unload(domain)
    End Sub

    ''' <summary>起動中に開く frmlogIn を閉じるボタンで閉じ、その本文とメイン画面の状態を "shown" に残す。</summary>
    Private Shared Sub StartExpired()
        ' logIn is also the stop flag of the polling loop: it stays Nothing until a visible
        ' frmlogIn has been found and its close button pressed.
        Dim logIn As String = Nothing
        Dim closer As New Threading.Thread(Sub()
                                               Do While logIn Is Nothing
                                                   Threading.Thread.Sleep(200)
                                                   Dim w = Application.OpenForms.OfType(Of frmlogIn)().FirstOrDefault(Function(f) f.Visible)
                                                   If w IsNot Nothing Then
                                                       ' The click runs through Invoke on the login form's
                                                       ' own thread, because the closer thread does not own
                                                       ' the control.
                                                       w.Invoke(New Action(AddressOf w.btnEnd.PerformClick))
                                                       logIn = w.lblMsg.Text
                                                   End If
                                               Loop
                                           End Sub) With {.IsBackground = True}
        closer.Start()
        ' The constructor waits until the main window is visible while the closer thread deals
        ' with the login window in parallel.
        Dim p As New Program()
        ' The wait is capped at 30 seconds, so a login window that never appears leaves logIn
        ' Nothing and the assertion fails instead of hanging.
        closer.Join(30000)
        AppDomain.CurrentDomain.SetData("shown", p.Run(Function() New String() {logIn, p.Form.ToolStripStatusLimit.Text,
                                                                              CStr(p.Form.ToolStrip.Items(0).Enabled), CStr(p.Form.ToolStrip.Items(2).Enabled)}))
        ' Dispose only queues the form's disposal, so the UI thread is joined here before the
        ' caller unloads the domain.
        p.Dispose()
        p.UiThread.Join(30000)
    End Sub

    <Fact>
    Public Sub B_Entry_SavesUpdatesRefusesLooksUpPostcodeAndClears()
        P.SelectTab(0)
        ' The address fields are left empty so the postcode lookup below must fill both of them.
        Fill("山田太郎", "やまだたろう", "100-0005", "", "", "03-1234-5678", "12000")
        P.Run(Sub() F.btnZipSearch.PerformClick())
        Assert.Equal({"東京都千代田区", "丸の内"}, P.Run(Function() New String() {F.txt住所１.Text, F.txt住所２.Text}))

        ' Single holds because the fixture emptied 依頼人データ and B2, which the ordinal order runs
        ' before this test, saves nothing.
        Save()
        Dim saved = P.Rows().Single()
        ' The kana was typed in hiragana but is stored in katakana, so saving converts it.
        Assert.Equal({"山田太郎", "ヤマダタロウ", "東京都千代田区", "丸の内"}, {saved.依頼人名, saved.フリガナ, saved.住所１, saved.住所２})
        Assert.Equal(12000L, saved.金額)
        Assert.Equal("", P.Run(Function() F.txt依頼人名.Text))

        ' Selecting the first row on tab 2 and returning to tab 0 loads that row into the entry
        ' fields, with the amount shown as "12,000".
        P.SelectTab(2)
        P.Run(Sub() F.yubinView.Items(0).Selected = True)
        P.SelectTab(0)
        Assert.Equal("12,000", P.Run(Function() F.txt金額.Text))
        P.Run(Sub() F.txt金額.Text = "15000")
        Save()
        Dim updated = P.Rows().Single()
        ' Saving a loaded row updates it in place: the row count stays one and データNo is kept.
        Assert.Equal(saved.データNo, updated.データNo)
        Assert.Equal(15000L, updated.金額)

        ' 書き込みの後も次の依頼人の郵便番号で住所を引ける
        Fill("佐藤花子", "さとうはなこ", "160-0022", "", "", "03-0000-0000", "100")
        P.Run(Sub() F.btnZipSearch.PerformClick())
        Assert.Equal({"東京都新宿区", "新宿"}, P.Run(Function() New String() {F.txt住所１.Text, F.txt住所２.Text}))

        Fill("佐藤花子", "さとうはなこ", "", "東京都新宿区", "", "03-0000-0000", "100")
        ' With a blank postcode only the warning appears, with no confirmation, and no row is
        ' written.
        Assert.Equal({"郵便番号が未入力です"}, Save())
        Assert.Single(P.Rows())

        Assert.Equal({"データをクリアします、よろしいですか"}, P.Answer(Sub() F.btnClear.PerformClick(), DialogResult.Yes))
        Assert.Equal("", P.Run(Function() F.txt依頼人名.Text & F.txt住所１.Text & F.txt電話番号.Text & F.txt金額.Text))
    End Sub

    <Fact>
    Public Sub B2_Entry_RefusesAnAmountThatIsNotANumber()
        P.SelectTab(0)
        Fill("佐藤花子", "さとうはなこ", "160-0022", "東京都新宿区", "", "03-0000-0000", "百円")
        ' The count is taken first because earlier tests leave rows in the table.
        Dim before = P.Rows().Count
        Assert.Equal({"金額を数値で入力して下さい"}, Save())
        Assert.Equal(before, P.Rows().Count)
    End Sub

    <Fact>
    Public Sub C_Subscriber_ShowsAndSavesTheYubinKeysOfTheIniFile()
        Dim ini As String = IO.Path.Combine(Program.Dir, "payment_sys.ini")
        Dim sjis = Encoding.GetEncoding(932)
        ' The file is overwritten with only the yubin section, written in code page 932 and read
        ' back with the same encoding, so tab 1 shows these two keys and an empty namae.
        IO.File.WriteAllText(ini, "[yubin]" & vbCrLf & "myouji=郵便" & vbCrLf & "kozano=123456" & vbCrLf, sjis)
        P.SelectTab(1)
        Assert.Equal({"郵便", "123456", ""}, P.Run(Function() New String() {F.myouji.Text, F.kozano.Text, F.namae.Text}))

        P.Run(Sub() F.namae.Text = "花子")
        ' On tab 1 the same save handler stores subscriber information instead of a client row,
        ' giving a confirmation and a completion message.
        Assert.Equal({"加入者情報を保存します、よろしいですか", "加入者情報の保存が完了しました。"}, Save())
        Dim text = IO.File.ReadAllText(ini, sjis)
        Assert.Contains("namae=花子", text)
        ' Keys that were not edited must survive the rewrite.
        Assert.Contains("myouji=郵便", text)
    End Sub

    <Fact>
    Public Sub D_Lists_FilterByPrefectureAndKanaRowNameListDeleteAndHistory()
        P.SelectTab(0)
        ' 鈴木一郎 is entered twice to test the de-duplicated name list, and the kana (カ, ガ, サ, ワ) sit
        ' on the edges of the kana ranges tested below.
        For Each r In {({"鈴木一郎", "すずきいちろう", "530-0001", "大阪府大阪市北区", "5000"}),
                       ({"加藤次郎", "かとうじろう", "160-0022", "東京都新宿区", "8000"}),
                       ({"後藤三郎", "ごとうさぶろう", "542-0076", "大阪府大阪市中央区", "3000"}),
                       ({"鈴木一郎", "すずきいちろう", "530-0001", "大阪府大阪市北区", "7000"}),
                       ({"佐藤花子", "さとうはなこ", "160-0022", "東京都新宿区", "100"}),
                       ({"和田健", "わだけん", "160-0022", "東京都新宿区", "200"})}
            Fill(r(0), r(1), r(2), r(3), "1-1", "06-0000-0000", r(4))
            Save()
        Next

        P.SelectTab(2)
        Assert.Equal(P.Rows().Count, P.Names(F.yubinView).Length)
        P.Run(Sub() F.cmbKen.SelectedItem = "大阪府")
        ' Rows are listed in the order they were saved.
        Assert.Equal({"鈴木一郎", "後藤三郎", "鈴木一郎"}, P.Names(F.yubinView))

        ' カ～コ迄: ガ行 (ゴトウ) は入り、サ行 (サトウ) は入らない
        P.Run(Sub() F.chkKana.Checked = True)
        ' Setting Checked does not run the click handler, so it is called directly.
        P.Click("chkKana_Click")
        P.Run(Sub() F.cmbkana.SelectedItem = "カ～コ迄")
        ' The prefecture and kana filters combine: 大阪府 together with カ～コ leaves only ゴトウ.
        Assert.Equal({"後藤三郎"}, P.Names(F.yubinView))
        P.Run(Sub() F.cmbKen.SelectedItem = "全て")
        Assert.Equal({"加藤次郎", "後藤三郎"}, P.Names(F.yubinView))
        ' ラ～ロ迄: ワ (ワダ) は入らない
        P.Run(Sub() F.cmbkana.SelectedItem = "ラ～ロ迄")
        Assert.Empty(P.Names(F.yubinView))

        P.Run(Sub() F.chkKana.Checked = False)
        P.Click("chkKana_Click")
        P.SelectTab(3)
        ' Tab 3 lists each client name once, so the duplicate 鈴木一郎 appears a single time.
        Dim names = P.Names(F.kanriView)
        Assert.Equal(names.Distinct().ToArray(), names)
        Assert.Contains("鈴木一郎", names)
        ' 該当のない都道府県でタブを開き直すと、一覧表も空になる
        P.SelectTab(2)
        P.Run(Sub() F.cmbKen.SelectedItem = "北海道")
        P.SelectTab(3)
        Assert.Empty(P.Names(F.kanriView))
        P.Run(Sub() F.cmbKen.SelectedItem = "全て")

        P.SelectTab(2)
        ' The index is looked up because the list order depends on rows saved earlier.
        Dim index = Array.IndexOf(P.Names(F.yubinView), "佐藤花子")
        P.Run(Sub() F.yubinView.Items(index).Selected = True)
        ' Double-clicking a selected row deletes it after confirmation; the removal is checked in
        ' both the list and the table.
        Assert.Equal({"【佐藤花子】を削除します、よろしいですか"}, P.Answer(P.Press("yubinView_DoubleClick"), DialogResult.Yes))
        Assert.DoesNotContain("佐藤花子", P.Names(F.yubinView))
        Assert.DoesNotContain("佐藤花子", P.Rows().Select(Function(r) r.依頼人名))

        ' The third history row, marked '1' in its last column, is expected not to appear on tab
        ' 4.
        P.Run(Sub() FETCHCLS.exeSQL("insert into 送付履歴データ values ('2026/01/10','鈴木一郎','スズキイチロウ','530-0001','大阪府大阪市北区1-1','06-0000-0000',5000,'0');" &
                                    "insert into 送付履歴データ values ('2026/01/11','加藤次郎','カトウジロウ','160-0022','東京都新宿区1-1','06-0000-0000',8000,'0');" &
                                    "insert into 送付履歴データ values ('2026/01/09','後藤三郎','ゴトウサブロウ','542-0076','大阪府大阪市中央区1-1','06-0000-0000',3000,'1')"))
        P.SelectTab(4)
        Assert.Equal({"2026/01/10", "2026/01/11"}, P.Names(F.rirekiView))
        P.Run(Sub() F.cmbKen.SelectedItem = "大阪府")
        Assert.Equal({"2026/01/10"}, P.Names(F.rirekiView))
        ' The filter is reset so the closing test starts with no prefecture chosen.
        P.Run(Sub() F.cmbKen.SelectedItem = "全て")
    End Sub

    <Fact>
    Public Sub Z_Close_CompactsTheDatabaseAndEndsTheProgram()
        Dim mdb As String = IO.Path.Combine(Program.Dir, "pay.mdb")
        Dim count = P.Rows().Count
        Dim old As New Date(2000, 1, 1)
        ' Backdating the file's write time lets the test detect that closing rewrote pay.mdb.
        IO.File.SetLastWriteTime(mdb, old)
        ' BeginInvoke queues Close without waiting, so this thread can then wait for the UI
        ' thread, which ends when the program's Main returns.
        F.BeginInvoke(New Action(AddressOf F.Close))
        Assert.True(P.UiThread.Join(30000))
        Assert.True(IO.File.GetLastWriteTime(mdb) > old)
        Assert.False(IO.File.Exists(IO.Path.Combine(Program.Dir, "newpay.mdb")))
        Dim list As New ArrayList
        ' Called directly rather than through P.Run, since the UI thread has ended; the rows must
        ' survive the compaction.
        FETCHCLS.fetch依頼人データ("select * from 依頼人データ", list)
        Assert.Equal(count, list.Count)
    End Sub
End Class
