Imports System.Reflection

' 二つのコレクションが同じプロセスで payMent を起動するので、同時には動かさない
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' cups-pdf の PDF プリンタを既定にしてから (cupsd が動いていなければ起動する) payMent を起動する。
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly P As Program
    ''' <summary>
    ''' HOME must be set, because Path.Combine throws on a Nothing part and the failure then
    ''' surfaces as a type initializer exception on first use of Dialogs.
    ''' </summary>
    Public Shared ReadOnly PdfDir As String = IO.Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")

    Public Sub New()
        ' lpstat -r tells whether the scheduler is running; if it is not, cupsd is started and
        ' given 2 s before the queue commands below talk to it.
        If Not Sh("lpstat", "-r").Contains("is running") Then
            Sh("cupsd", "")
            Threading.Thread.Sleep(2000)
        End If
        ' A missing queue named PDF is created on the cups-pdf backend and enabled with -E; an
        ' existing one is left as it is, so the fixture can run again on the same machine.
        If Not Sh("lpstat", "-p PDF").StartsWith("printer PDF") Then
            Sh("lpadmin", "-p PDF -E -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd")
        End If
        ' PDF becomes the default destination before payMent starts, so its prints land as files
        ' that Pdf below can find.
        Sh("lpadmin", "-d PDF")
        P = New Program()
    End Sub

    Public Shared Function Sh(ByVal file As String, ByVal args As String) As String
        ' Only standard output is returned. The exit code is not checked, and Process.Start throws
        ' when the command cannot be found.
        Dim psi As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using pr = Process.Start(psi)
            ' Output is read to the end before WaitForExit, so a process that fills the pipe is
            ' not left blocked waiting for a reader.
            Dim text = pr.StandardOutput.ReadToEnd()
            pr.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>since より後に cups-pdf が書いた PDF (印刷待ちの仕事がなくなるまで待つ)。</summary>
    Public Shared Function Pdf(ByVal since As Date) As String
        ' Polls every 500 ms for up to 60 s. The folder must exist and lpstat -o must list no
        ' jobs, so a PDF still being produced is not taken. Of the files written at or after
        ' since, the latest wins, and callers take since just before printing so earlier tests'
        ' PDFs are skipped.
        Dim until As Date = Now.AddSeconds(60)
        Do
            Threading.Thread.Sleep(500)
            If IO.Directory.Exists(PdfDir) AndAlso Sh("lpstat", "-o").Trim() = "" Then
                Dim files = New IO.DirectoryInfo(PdfDir).GetFiles("*.pdf").Where(Function(f) f.LastWriteTime >= since).OrderBy(Function(f) f.LastWriteTime).ToArray()
                If files.Length > 0 Then Return files.Last().FullName
            End If
        Loop While Now < until
        Throw New TimeoutException("PDF が出力されません")
    End Function

    Public Shared Function PdfText(ByVal file As String, Optional ByVal page As Integer = 0) As String
        ' For page 2 the arguments are -f 2 -l 2 -layout "file" -, so only that page is converted
        ' and its text goes to standard output, which Sh returns; page 0 drops -f and -l and
        ' converts every page.
        Return Sh("pdftotext", If(page > 0, "-f " & page & " -l " & page & " ", "") & "-layout """ & file & """ -")
    End Function

    Public Shared Function Pages(ByVal file As String) As Integer
        ' pdfinfo prints a line such as "Pages: 3", and the six characters of "Pages:" are cut off
        ' before the rest is trimmed and parsed. First throws if no line starts that way, and CInt
        ' throws if the rest is not a number.
        Return CInt(Sh("pdfinfo", """" & file & """").Split({vbLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("Pages:")).Substring(6).Trim())
    End Function

    ''' <summary>
    ''' 画面のスレッドで action を実行し、開いた T の画面を handle で操作する (画面のスレッドで、後から)。
    ''' その間に開いたメッセージボックスには answer で答え、その本文を開いた順に返す。
    ''' </summary>
    Public Function Open(Of T As Form)(ByVal action As Action, ByVal handle As Action(Of T), Optional ByVal answer As DialogResult = DialogResult.Yes) As String()
        ' The watch is set up first, because action may show T modally and not return until it
        ' closes; meanwhile only the timer can reach the form.
        Dim tm = P.Run(Function() [When](Function(f) TypeOf f Is T, Sub(f) handle(DirectCast(f, T))))
        Try
            Dim msgs = P.Answer(action, answer)
            ' 画面が自分のボタンで閉じたあと、メイン画面がまた入力を受け付ける
            Assert.True(P.Run(Function() P.Form.Enabled))
            Return msgs
        Finally
            ' The timer is disposed even when action or the assertion fails, so a leftover watch
            ' cannot seize a form that a later test opens.
            P.Run(Sub() tm.Dispose())
        End Try
    End Function

    ''' <summary>画面のスレッドで呼ぶ: 最初に見えた match の画面を、後から handle で操作する。</summary>
    Public Function [When](ByVal match As Func(Of Form, Boolean), ByVal handle As Action(Of Form)) As Windows.Forms.Timer
        ' Ticks every 200 ms on the thread that created the timer, scanning OpenForms; only the
        ' first visible match is taken.
        Dim tm As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler tm.Tick, Sub()
                                For Each f As Form In Application.OpenForms
                                    If f.Visible AndAlso match(f) Then
                                        ' Stopping before handle is queued keeps a later tick from
                                        ' handling the same form twice. BeginInvoke returns at
                                        ' once, so handle runs afterwards from the form's message
                                        ' loop rather than inside Tick.
                                        tm.Stop()
                                        f.BeginInvoke(New Action(Sub() handle(f)))
                                        Exit For
                                    End If
                                Next
                            End Sub
        tm.Start()
        ' The caller owns the returned timer: it is stopped after a match but never disposed here.
        Return tm
    End Function

    ''' <summary>開いたファイル選択画面 (Mono の FileDialog) でファイル名を入れて開く。</summary>
    Public Shared Sub PickFile(ByVal form As Form, ByVal file As String)
        ' Searches the form's non-public instance fields for the first one holding a FileDialog;
        ' First throws if there is none.
        Const Bf = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim dlg = form.GetType().GetFields(Bf).Select(Function(fi) fi.GetValue(form)).OfType(Of FileDialog)().First()
        ' fileNameComboBox and openSaveButton are private fields of Mono's FileDialog. Typing the
        ' name and clicking the button does what a user choosing the file would do. Where those
        ' fields do not exist, GetField gives Nothing and the call fails.
        DirectCast(GetType(FileDialog).GetField("fileNameComboBox", Bf).GetValue(dlg), ComboBox).Text = file
        DirectCast(GetType(FileDialog).GetField("openSaveButton", Bf).GetValue(dlg), Button).PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The UI thread is given at most 30 s to end. Join's result is not checked, so a thread
        ' that is still running does not fail the disposal.
        P.Dispose()
        P.UiThread.Join(30000)
    End Sub
End Class

''' <summary>
''' xUnit creates one Dialogs for all classes in the "dialogs" collection and disposes it after
''' their last test, so those tests share one payMent and one printer setup.
''' </summary>
<CollectionDefinition("dialogs")>
Public Class DialogCollection
    Implements ICollectionFixture(Of Dialogs)
End Class

''' <summary>
''' payMent の印刷・エクセル・インポート・住所検索・バックアップ・履歴削除・ヘルプを、起動したメイン画面のメニューから行う。
''' </summary>
<Collection("dialogs")>
Public Class DialogTests
    Private ReadOnly D As Dialogs
    Private ReadOnly P As Program

    Public Sub New(ByVal dialogs As Dialogs)
        D = dialogs
        P = dialogs.P
        ' 日付を年/月/日で分ける処理があり、画面のスレッドで動かす処理 (Invoke) はこのスレッドの書式で動くので、日本の書式にする
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ja-JP")
        ' xUnit builds a new DialogTests for each test, so both tables are emptied before every
        ' test. History().Single() and Assert.Empty(Names()) below depend on this.
        P.Run(Sub() FETCHCLS.exeSQL("delete from 依頼人データ;delete from 送付履歴データ"))
    End Sub

    Private ReadOnly Property F As frmpayMent
        Get
            Return P.Form
        End Get
    End Property

    ''' <summary>依頼人を書き込み、依頼人一覧のタブを開く。</summary>
    Private Sub Requesters(ByVal ParamArray rows()() As String)
        ' All rows become one SQL string of inserts joined by ";" and run in a single exeSQL call.
        ' Values are pasted in without escaping, so no field may contain a quote, and r(5) goes in
        ' unquoted as 金額, so it must be a number. For example, the 山田太郎 row ends in
        ' ...,'03-1234-5678',12000,' ',' ',' ',' ',' ',' ',' ',0).
        Dim sql As String = ""
        For Each r In rows
            sql &= "insert into 依頼人データ(依頼人名,フリガナ,敬称,郵便番号,住所１,住所２,電話番号,金額,通信欄１,通信欄２,通信欄３,通信欄４,通信欄５,伝票日付,入金日付,入金額)" &
                   " values ('" & r(0) & "','" & r(1) & "','様','" & r(2) & "','" & r(3) & "','" & r(4) & "','03-1234-5678'," & r(5) & ",' ',' ',' ',' ',' ',' ',' ',0);"
        Next
        P.Run(Sub() FETCHCLS.exeSQL(sql))
        P.SelectTab(2)
    End Sub

    ''' <summary>山田太郎と鈴木一郎を書き込み、依頼人一覧で山田太郎にだけ印を付ける。</summary>
    Private Sub YamadaCheckedBesideSuzuki()
        Requesters({"山田太郎", "ヤマダタロウ", "100-0005", "東京都千代田区", "丸の内", "12000"},
                   {"鈴木一郎", "スズキイチロウ", "530-0001", "大阪府大阪市北区", "梅田", "5000"})
        ' IndexOf finds 山田太郎's position among the listed names. If the name were missing it would
        ' give -1, and Items(-1) would throw.
        P.Run(Sub() F.yubinView.Items(Array.IndexOf(P.Names(F.yubinView), "山田太郎")).Checked = True)
    End Sub

    Private Function History() As List(Of FETCHCLS.送付履歴)
        Dim list As New ArrayList
        P.Run(Sub() FETCHCLS.fetch送付履歴データ("select * from 送付履歴データ order by 作成日", list, False, True))
        Return list.Cast(Of FETCHCLS.送付履歴).ToList()
    End Function

    <Fact>
    Public Sub Slip_PrintsTheCheckedRowsToPdfAndWritesTheirHistory()
        YamadaCheckedBesideSuzuki()
        ' 加入者の口座番号がなければ印刷画面を開かない
        Dim ini = IO.Path.Combine(Program.Dir, "payment_sys.ini")
        Dim sjis = System.Text.Encoding.GetEncoding(932)
        ' The ini is written in Shift_JIS (code page 932), the encoding the
        ' GetPrivateProfileString module reads, and it replaces whatever an earlier test left. It
        ' has myouji and kozakigou but no kozano line.
        IO.File.WriteAllText(ini, "[yubin]" & vbCrLf & "myouji=郵便" & vbCrLf & "kozakigou=001001" & vbCrLf, sjis)
        Dim opened = False
        ' The message is answered with OK. opened staying False shows that frmyubinPrint was never
        ' shown, so its handle never ran.
        Assert.Equal({"口座番号が設定されていません"}, D.Open(Of frmyubinPrint)(P.Press("toolstripPrintyubin_Click"),
                                                              Sub(w)
                                                                  opened = True
                                                                  w.btnEnd.PerformClick()
                                                              End Sub, DialogResult.OK))
        Assert.False(opened)
        ' Appending the kozano line completes the settings, and the same menu command now opens
        ' the print form.
        IO.File.AppendAllText(ini, "kozano=123456" & vbCrLf, sjis)
        Dim since = Now
        Dim listed As String() = Nothing
        D.Open(Of frmyubinPrint)(P.Press("toolstripPrintyubin_Click"),
                                 Sub(w)
                                     ' listed is read before printing: only the checked 山田太郎 is
                                     ' offered, not 鈴木一郎.
                                     listed = w.printView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()
                                     w.btnPrint.PerformClick()
                                 End Sub)
        Assert.Equal({"山田太郎"}, listed)

        ' since was taken just before the print, so Pdf returns this print's file. 鈴木一郎 must be
        ' absent because his row was not checked.
        Dim text = Dialogs.PdfText(Dialogs.Pdf(since))
        Assert.Contains("山田太郎", text)
        Assert.Contains("丸の内", text)
        Assert.DoesNotContain("鈴木一郎", text)

        Dim h = History().Single()
        ' 作成日 is compared as today's date in yyyy/MM/dd form. 住所 is 住所１ and 住所２ joined with no
        ' space: 東京都千代田区 + 丸の内.
        Assert.Equal({Format(Date.Today, "yyyy/MM/dd"), "山田太郎", "ヤマダタロウ", "東京都千代田区丸の内"}, {h.作成日, h.依頼人名, h.フリガナ, h.住所})
        Assert.Equal(12000L, h.金額)
        P.SelectTab(4)
        ' Tab 4 now lists exactly one history row, named by its 作成日.
        Assert.Equal({h.作成日}, P.Names(F.rirekiView))
    End Sub

    <Fact>
    Public Sub Label_PrintsTwelveLabelsAPageFromTheStartLabelWithTheSender()
        ' This ini carries the sender's postcode, two address lines and name, replacing the one
        ' from any earlier test.
        IO.File.WriteAllText(IO.Path.Combine(Program.Dir, "payment_sys.ini"),
                             "[yubin]" & vbCrLf & "zipno=1000005" & vbCrLf & "adr1=東京都千代田区" & vbCrLf & "adr2=丸の内1-1" & vbCrLf & "sashidashi=郵便商会" & vbCrLf,
                             Text.Encoding.GetEncoding(932))
        ' Fourteen requesters 依頼人1 to 依頼人14, each with address 丸の内 plus its own number, so each
        ' label can be told apart in the PDF text.
        Requesters(Enumerable.Range(1, 14).Select(Function(i) New String() {"依頼人" & i, "イライニン", "1000005", "東京都千代田区", "丸の内" & i, "100"}).ToArray())
        P.SelectTab(3)
        Dim since = Now
        Dim shown As String() = Nothing
        Dim msgs = D.Open(Of frmLabelPrint)(P.Press("toolstripPrintLabel_Click"),
                                            Sub(w)
                                                ' shown is taken before anything is changed; the
                                                ' assertion below expects 14 in txt印刷対象 and chk差出人
                                                ' enabled.
                                                shown = {w.txt印刷対象.Text, CStr(w.chk差出人.Enabled)}
                                                ' Index 11 is start label 12, with index 0 for label
                                                ' 1.
                                                w.cmbStart.SelectedIndex = 11
                                                w.chk差出人.Checked = True
                                                Program.Handler(w, "toolStriItemPrint_Click")
                                                Program.Handler(w, "toolstripEnd_Click")
                                            End Sub)
        Assert.Equal({"14", "True"}, shown)
        Assert.Equal({"宛名ラベル印刷（差出人付）を開始します" & vbCrLf & "用紙セットを確認して下さい。"}, msgs)
        Dim pdf = Dialogs.Pdf(since)
        ' 12 番から始めると 1 ページ目は 1 枚 (12 番)、2 ページ目は 12 枚、3 ページ目は 1 枚 (1 番)
        Assert.Equal(3, Dialogs.Pages(pdf))
        ' Trace from start label 12: page 1 holds 依頼人1 alone, page 2 holds 依頼人2 to 依頼人13, and page
        ' 3 holds 依頼人14. So 丸の内2 is absent from page 1 and present on page 2, and the lookahead
        ' (?!\d) stops it matching when a digit follows.
        Assert.DoesNotMatch("丸の内2(?!\d)", Dialogs.PdfText(pdf, 1))
        Assert.Matches("丸の内2(?!\d)", Dialogs.PdfText(pdf, 2))
        Dim last = Dialogs.PdfText(pdf, 3)
        ' The last page carries 依頼人14 together with the sender 郵便商会, since chk差出人 was checked.
        Assert.Contains("丸の内14", last)
        Assert.Contains("依頼人14", last)
        Assert.Contains("郵便商会", last)
    End Sub

    ''' <summary>Excel の代わりがマイドキュメントに書き出した最新のブック (読んだら消す)。</summary>
    Private Function Sheet() As String
        ' Picks the most recently written Book*_*.xml, the name pattern Excel.Application.Save
        ' uses; Last throws if there is none. Deleting the file after reading it means a later
        ' call cannot pass on a file left by this one.
        Dim file = New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)).GetFiles("Book*_*.xml").OrderBy(Function(f) f.LastWriteTime).Last().FullName
        Dim xml = IO.File.ReadAllText(file)
        IO.File.Delete(file)
        Return xml
    End Function

    <Fact>
    Public Sub Excel_WritesSlipAddressAndHistorySheetsOfTheFlaggedRows()
        YamadaCheckedBesideSuzuki()
        ' Only setting Visible to True writes a book, so each export below must do so for Sheet to
        ' find a file.
        Assert.Equal({"払込取扱票データをエクセルに出力します"}, P.Answer(P.Press("toolstripExcelyubin_Click"), DialogResult.Yes))
        Dim xml = Sheet()
        ' The > and < around each text make it match the whole text of an element, so ">12,000<"
        ' needs the amount written as exactly that text.
        Assert.Contains(">払込取扱票<", xml)
        Assert.Contains(">依頼人名<", xml)
        Assert.Contains(">12,000<", xml)
        Assert.DoesNotContain("鈴木一郎", xml)
        ' Landscape comes from PageSetup.Orientation = 2 in Worksheet.Write; any other value
        ' writes Portrait.
        Assert.Contains("x:Orientation=""Landscape""", xml)

        P.SelectTab(3)
        P.Answer(P.Press("toolstripExcelAtena_Click"), DialogResult.Yes)
        xml = Sheet()
        Assert.Contains(">宛先データ一覧表<", xml)
        Assert.Contains(">山田太郎<", xml)
        Assert.Contains(">鈴木一郎<", xml)

        ' The history row is inserted straight into the table, because the constructor left it
        ' empty and this test prints nothing.
        P.Run(Sub() FETCHCLS.exeSQL("insert into 送付履歴データ values ('2026/01/10','鈴木一郎','スズキイチロウ','530-0001','大阪府大阪市北区梅田','06-0000-0000',5000,'0')"))
        P.SelectTab(4)
        P.Answer(P.Press("toolstripExcelHikae_Click"), DialogResult.Yes)
        xml = Sheet()
        Assert.Contains(">払込票送付履歴<", xml)
        Assert.Contains(">2026/01/10<", xml)
        Assert.Contains(">大阪府大阪市北区梅田<", xml)
    End Sub

    Private Function Csv(ByVal name As String, ByVal ParamArray lines() As String) As String
        ' Lines are written in Shift_JIS by File.WriteAllLines, which ends each line with
        ' Environment.NewLine, so the line ends follow the platform.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), name)
        IO.File.WriteAllLines(file, lines, Text.Encoding.GetEncoding(932))
        Return file
    End Function

    ''' <summary>インポート画面で CSV を選び、列を対応付け、プレビューの行の色を colors に入れてからインポートする。</summary>
    Private Function Import(ByVal file As String, ByRef colors As String(), Optional ByVal kana As Integer = 2) As String()
        ' VB lambdas cannot use a ByRef parameter, so the preview colors go through this local and
        ' are copied to colors after the form closes. They stay Nothing when the file is rejected
        ' and txtCsv stays empty.
        Dim previewColors As String() = Nothing
        Dim msgs = D.Open(Of frmImportData)(P.Press("btnImp_Click"),
                                            Sub(w)
                                                ' The watch is registered before cmdImp is clicked,
                                                ' since the click may wait in the file dialog until
                                                ' the timer's PickFile fills in the name and presses
                                                ' its button.
                                                D.When(Function(f) f.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).Any(Function(fi) TypeOf fi.GetValue(f) Is FileDialog),
                                                       Sub(f) Dialogs.PickFile(f, file))
                                                w.cmdImp.PerformClick()
                                                ' An empty txtCsv means the file was not accepted;
                                                ' then no columns are mapped and only the closing
                                                ' step runs.
                                                If w.txtCsv.Text <> "" Then
                                                    w.chkSkip.Checked = True
                                                    w.cmbフリガナ.SelectedIndex = kana : w.cmb郵便番号.SelectedIndex = 3 : w.cmb住所１.SelectedIndex = 4
                                                    w.cmb住所２.SelectedIndex = 5 : w.cmb電話番号.SelectedIndex = 6 : w.cmb金額.SelectedIndex = 6
                                                    w.tabPage.SelectedIndex = 1
                                                    Program.Handler(w, "tabPage_Click")
                                                    ' Colors are read by name, so a valid row reads
                                                    ' "White" and a row with a bad amount reads "Red",
                                                    ' as the assertions expect.
                                                    previewColors = w.dataView.Items.Cast(Of ListViewItem).Select(Function(i) i.BackColor.Name).ToArray()
                                                    Program.Handler(w, "toolstripUpd_Click")
                                                End If
                                                ' 閉じたあと次のインポートは新しい画面で
                                                Program.Handler(w, "toolstripEnd_Click") : w.Dispose()
                                            End Sub)
        colors = previewColors
        Return msgs
    End Function

    Private Function Names() As String()
        ' Each row becomes name, kana and amount joined by single spaces, for example "山田太郎 ヤマダタロウ
        ' 1200".
        Return P.Rows().Select(Function(r) r.依頼人名 & " " & r.フリガナ & " " & r.金額).ToArray()
    End Function

    <Fact>
    Public Sub Import_MapsTheColumnsMarksBadAmountsAndInsertsTheRows()
        Const Head = "名前,ふりがな,郵便番号,住所1,住所2,電話,金額"
        Dim colors As String() = Nothing
        Dim msgs As String()

        ' Six fields under a seven-column header: the load is refused with one message, and colors
        ' stay Nothing because no preview was built.
        msgs = Import(Csv("bad-columns.csv", Head, "山田太郎,やまだたろう,1000005,東京都千代田区,丸の内,03-1234-5678"), colors)
        Assert.Single(msgs)
        Assert.EndsWith("のファイル構造が不正です、csvファイルを開いて確認して下さい。", msgs(0))
        Assert.Null(colors)

        ' The second row's amount 千円 is not a number, so its preview row is Red and the import is
        ' refused, leaving Names() empty.
        msgs = Import(Csv("bad-amount.csv", Head, "山田太郎,やまだたろう,1000005,東京都千代田区,丸の内,03-1234-5678,1200", "鈴木一郎,すずきいちろう,5300001,大阪府大阪市北区,梅田,06-0000-0000,千円"), colors)
        Assert.Equal({"White", "Red"}, colors)
        Assert.Equal("金額に非数値タイプが存在する為インポートできません", msgs.Last())
        Assert.Empty(Names())

        ' 見出しを飛ばしても最初のデータ行の金額を調べる
        msgs = Import(Csv("bad-first-amount.csv", Head, "鈴木一郎,すずきいちろう,5300001,大阪府大阪市北区,梅田,06-0000-0000,千円", "山田太郎,やまだたろう,1000005,東京都千代田区,丸の内,03-1234-5678,1200"), colors)
        Assert.Equal("金額に非数値タイプが存在する為インポートできません", msgs.Last())
        Assert.Empty(Names())

        ' 空行のあとの列の足りない行も見つける
        msgs = Import(Csv("blank-line.csv", Head, "山田太郎,やまだたろう,1000005,東京都千代田区,丸の内,03-1234-5678,1200", "", "鈴木一郎,すずきいちろう"), colors)
        Assert.EndsWith("のファイル構造が不正です、csvファイルを開いて確認して下さい。", msgs.Single())

        ' The kana come in as hiragana yet are listed as katakana: やまだたろう becomes ヤマダタロウ.
        msgs = Import(Csv("good.csv", Head, "山田太郎,やまだたろう,1000005,東京都千代田区,丸の内,03-1234-5678,1200", "鈴木一郎,すずきいちろう,5300001,大阪府大阪市北区,梅田,06-0000-0000,3000"), colors)
        Assert.Equal("データインポート完了しました。", msgs.Last())
        Assert.Equal({"山田太郎 ヤマダタロウ 1200", "鈴木一郎 スズキイチロウ 3000"}, Names())

        ' フリガナを対応付けず (--)、金額に円記号 (Shift_JIS の 81 8F、Mono では書けない) が付いていても取り込む
        Dim sjis = Text.Encoding.GetEncoding(932), noKana = IO.Path.Combine(IO.Path.GetTempPath(), "no-kana.csv")
        ' The CSV is assembled as bytes: the header and row encoded up to the amount field, then
        ' the raw pair &H81 &H8F, then 2500 and an LF. The amount field is therefore those two
        ' bytes followed by 2500.
        IO.File.WriteAllBytes(noKana, sjis.GetBytes(Head & vbLf & "後藤三郎,ごとうさぶろう,5420076,大阪府大阪市中央区,難波,06-0000-0000,").Concat({&H81, &H8F}).Concat(sjis.GetBytes("2500" & vbLf)).ToArray())
        msgs = Import(noKana, colors, 0)
        Assert.Equal("データインポート完了しました。", msgs.Last())
        Assert.Equal("後藤三郎   2500", Names().Last())
    End Sub

    <Fact>
    Public Sub ZipSearch_PrefectureCityAndTownGiveThePostcodeForTheEntryAndSubscriberTabs()
        ' Pages 0 and 1 each have their own postcode and address boxes: txt郵便番号 and txt住所１/２ on
        ' page 0, and txtZipNo and txtAdr1/2 on page 1.
        For Each page In {0, 1}
            P.SelectTab(page)
            D.Open(Of frmZipSearch)(P.Press("btnSearch_Click"),
                                    Sub(w)
                                        w.cmbKen.SelectedItem = "東京都"
                                        w.cmbShi.SelectedItem = "千代田区"
                                        w.listCho.SelectedItem = "丸の内"
                                        Program.Handler(w, "listCho_Click")
                                        ' OK must write the chosen postcode and both address lines
                                        ' into whichever tab was open, as the assertions below
                                        ' check.
                                        w.cmdOk.PerformClick()
                                    End Sub)
            If page = 0 Then
                Assert.Equal({"1000005", "東京都千代田区", "丸の内"}, P.Run(Function() New String() {F.txt郵便番号.Text, F.txt住所１.Text, F.txt住所２.Text}))
            Else
                Assert.Equal({"1000005", "東京都千代田区", "丸の内"}, P.Run(Function() New String() {F.txtZipNo.Text, F.txtAdr1.Text, F.txtAdr2.Text}))
            End If
        Next
        P.SelectTab(0)
        ' 町を選んだあと都道府県を変えると、書き込む郵便番号は新しく表示された町のもの
        D.Open(Of frmZipSearch)(P.Press("btnSearch_Click"),
                                Sub(w)
                                    w.cmbKen.SelectedItem = "東京都" : w.cmbShi.SelectedItem = "千代田区" : w.listCho.SelectedItem = "丸の内"
                                    Program.Handler(w, "listCho_Click")
                                    w.cmbKen.SelectedItem = "大阪府"
                                    w.cmdOk.PerformClick()
                                End Sub)
        ' After switching to 大阪府, the written values are 5420076, 大阪府大阪市中央区 and 難波, not the 丸の内
        ' postcode chosen before.
        Assert.Equal({"5420076", "大阪府大阪市中央区", "難波"}, P.Run(Function() New String() {F.txt郵便番号.Text, F.txt住所１.Text, F.txt住所２.Text}))
    End Sub

    ''' <summary>バックアップ画面で保存先を選び (選択画面の代わりに入力し)、上書きの指定をしてコピーする。</summary>
    Private Function Backup(ByVal dir As String, ByVal overwrite As Boolean) As String()
        Return D.Open(Of frmDbBack)(P.Press("toolstripBackUp_Click"),
                                    Sub(w)
                                        ' btnCopy is enabled by hand because PerformClick does
                                        ' nothing on a disabled button; chkDup carries the
                                        ' overwrite choice.
                                        w.txtPath.Text = dir : w.btnCopy.Enabled = True : w.chkDup.Checked = overwrite
                                        w.btnCopy.PerformClick()
                                        ' The form may already have closed itself after the copy,
                                        ' so Close is called only if it is still there.
                                        If Not w.IsDisposed Then w.Close()
                                    End Sub)
    End Function

    <Fact>
    Public Sub Backup_CopiesPayMdbAndRefusesToOverwriteUnlessAsked()
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "payMent-backup")
        ' The folder is recreated empty, so the first backup finds no pay.mdb to clash with.
        If IO.Directory.Exists(dir) Then IO.Directory.Delete(dir, True)
        IO.Directory.CreateDirectory(dir)
        Dim copy = IO.Path.Combine(dir, "pay.mdb")

        Assert.Equal({"バックアップを実行します", "バックアップが完了しました"}, Backup(dir, False))
        Assert.Equal(IO.File.ReadAllBytes(IO.Path.Combine(Program.Dir, "pay.mdb")), IO.File.ReadAllBytes(copy))

        ' A pay.mdb with other content now sits in the target. Without overwrite the copy is
        ' refused and "old" is kept.
        IO.File.WriteAllText(copy, "old")
        Assert.Equal({"バックアップを実行します", "同一名のファイルが存在する為コピーできません"}, Backup(dir, False))
        Assert.Equal("old", IO.File.ReadAllText(copy))

        ' With chkDup checked, the same copy replaces the file byte for byte.
        Assert.Equal({"バックアップを実行します", "バックアップが完了しました"}, Backup(dir, True))
        Assert.Equal(IO.File.ReadAllBytes(IO.Path.Combine(Program.Dir, "pay.mdb")), IO.File.ReadAllBytes(copy))
    End Sub

    <Fact>
    Public Sub HistoryDelete_MarksRowsBeforeTheChosenDateDeletedAndReloadsTheTab()
        ' Three history rows dated 2026/01/09, 01/10 and 01/11, all with 削除フラグ '0'.
        P.Run(Sub() FETCHCLS.exeSQL("insert into 送付履歴データ values ('2026/01/09','後藤三郎','ゴトウサブロウ','542-0076','大阪府大阪市中央区','06',3000,'0');" &
                                    "insert into 送付履歴データ values ('2026/01/10','鈴木一郎','スズキイチロウ','530-0001','大阪府大阪市北区','06',5000,'0');" &
                                    "insert into 送付履歴データ values ('2026/01/11','加藤次郎','カトウジロウ','160-0022','東京都新宿区','03',8000,'0')"))
        P.SelectTab(4)
        Assert.Equal(3, P.Names(F.rirekiView).Length)
        Dim msgs = D.Open(Of frmrirekiDel)(P.Press("toolstripDel_Click"),
                                           Sub(w)
                                               w.cmbNen.SelectedItem = "2026"
                                               w.cmbMonth.SelectedItem = "01"
                                               w.cmbDay.SelectedItem = "10"
                                               w.btnOk.PerformClick()
                                               w.btnEnd.PerformClick()
                                           End Sub)
        ' Choosing 2026/01/10 flags only the 01/09 row with 削除フラグ '1'. That row stays in the table
        ' but leaves the list, so the list keeps 01/10 and 01/11. The row dated the chosen day
        ' itself is kept.
        Assert.Equal({"2026/01/10以前の送付済データを削除します"}, msgs)
        Assert.Equal({"2026/01/10", "2026/01/11"}, P.Names(F.rirekiView))
        Dim deleted As New ArrayList
        P.Run(Sub() FETCHCLS.fetch送付履歴データ("select * from 送付履歴データ where 削除フラグ = '1'", deleted, False, True))
        Assert.Equal({"後藤三郎"}, deleted.Cast(Of FETCHCLS.送付履歴).Select(Function(h) h.依頼人名))

        ' 全て削除すると一覧は空になる
        D.Open(Of frmrirekiDel)(P.Press("toolstripDel_Click"),
                                Sub(w)
                                    ' With 2026/01/12, both remaining rows fall before the date
                                    ' and are flagged, so the reloaded list is empty.
                                    w.cmbNen.SelectedItem = "2026" : w.cmbMonth.SelectedItem = "01" : w.cmbDay.SelectedItem = "12"
                                    w.btnOk.PerformClick()
                                    w.btnEnd.PerformClick()
                                End Sub)
        Assert.Empty(P.Names(F.rirekiView))
    End Sub

    <Fact>
    Public Sub Help_OpensTheHelpPageCreatesTheShortcutAndShowsTheVersion()
        Dim help As String() = Nothing
        D.Open(Of frmhelpWeb)(P.Press("toolstripHelpR_Click"),
                              Sub(w)
                                  ' Title and dock are read inside handle before Close, because
                                  ' the form is gone afterwards.
                                  help = {w.Text, w.WebBrowser.Dock.ToString()}
                                  w.Close()
                              End Sub)
        ' Mono の WebBrowser にはブラウザエンジンがなく (ネットワークもない)、ページは空のまま
        Assert.Equal({"payMentのヘルプ", "Fill"}, help)

        Dim desktop = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "payMent.desktop")
        ' Deleting the file first ensures that the file read below was written by this command.
        If IO.File.Exists(desktop) Then IO.File.Delete(desktop)
        Assert.Equal({"デスクトップにショートカットを作成します"}, P.Answer(P.Press("toolstripHelpShortCut_Click"), DialogResult.Yes))
        Dim entry = IO.File.ReadAllText(desktop)
        ' WshShortcut.Save writes payMent.desktop in place of the .lnk and prefixes mono because
        ' the target ends in .exe; Application.ExecutablePath is expected as that target.
        Assert.Contains("Exec=mono """ & Application.ExecutablePath & """", entry)
        IO.File.Delete(desktop)

        Dim version As String = Nothing
        D.Open(Of frmVer)(P.Press("toolstripVer_Click"),
                          Sub(w)
                              ' All label texts are joined with spaces, so the version may sit in
                              ' any label. The expected text is "Version " plus the four-part
                              ' assembly version.
                              version = String.Join(" ", w.Controls.OfType(Of Label).Select(Function(l) l.Text))
                              w.Close()
                          End Sub)
        Assert.Contains("Version " & GetType(frmpayMent).Assembly.GetName().Version.ToString(), version)
    End Sub
End Class
