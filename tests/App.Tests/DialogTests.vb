' 二つのコレクションが同じプロセスで payMent を起動するので、同時には動かさない
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' cups-pdf の PDF プリンタを既定にしてから (cupsd が動いていなければ起動する) payMent を起動する。
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly P As Program
    Public Shared ReadOnly PdfDir As String = IO.Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")

    Public Sub New()
        If Not Sh("lpstat", "-r").Contains("is running") Then
            Sh("cupsd", "")
            Threading.Thread.Sleep(2000)
        End If
        If Not Sh("lpstat", "-p PDF").StartsWith("printer PDF") Then
            Sh("lpadmin", "-p PDF -E -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_opt.ppd")
        End If
        Sh("lpadmin", "-d PDF")
        P = New Program()
    End Sub

    Public Shared Function Sh(ByVal file As String, ByVal args As String) As String
        Dim psi As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using pr = Process.Start(psi)
            Dim text = pr.StandardOutput.ReadToEnd()
            pr.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>since より後に cups-pdf が書いた PDF (印刷待ちの仕事がなくなるまで待つ)。</summary>
    Public Shared Function Pdf(ByVal since As Date) As String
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

    Public Shared Function PdfText(ByVal file As String) As String
        Return Sh("pdftotext", "-layout """ & file & """ -")
    End Function

    Public Shared Function Pages(ByVal file As String) As Integer
        Return CInt(Sh("pdfinfo", """" & file & """").Split({vbLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("Pages:")).Substring(6).Trim())
    End Function

    ''' <summary>
    ''' 画面のスレッドで action を実行し、開いた T の画面を handle で操作する (画面のスレッドで、後から)。
    ''' その間に開いたメッセージボックスには answer で答え、その本文を開いた順に返す。
    ''' </summary>
    Public Function Open(Of T As Form)(ByVal action As Action, ByVal handle As Action(Of T), Optional ByVal answer As DialogResult = DialogResult.Yes) As String()
        Dim handled As Boolean = False
        Dim tm As Windows.Forms.Timer = P.Run(Function() New Windows.Forms.Timer With {.Interval = 200})
        P.Run(Sub()
                  AddHandler tm.Tick, Sub()
                                          For Each f As Form In Application.OpenForms
                                              If TypeOf f Is T AndAlso f.Visible AndAlso Not handled Then
                                                  handled = True
                                                  f.BeginInvoke(New Action(Sub() handle(DirectCast(f, T))))
                                                  Exit For
                                              End If
                                          Next
                                      End Sub
                  tm.Start()
              End Sub)
        Try
            Return P.Answer(action, answer)
        Finally
            P.Run(Sub() tm.Dispose())
        End Try
    End Function

    ''' <summary>メイン画面のメニューの処理を、利用者がメニューを選んだときと同じ引数で呼ぶ。</summary>
    Public Function Menu(ByVal handler As String) As Action
        Return Sub() P.Invoke(handler, P.Form, EventArgs.Empty)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        P.Dispose()
        P.UiThread.Join(30000)
    End Sub
End Class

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
        P.Run(Sub() FETCHCLS.exeSQL("delete from 依頼人データ;delete from 送付履歴データ"))
    End Sub

    Private ReadOnly Property F As frmpayMent
        Get
            Return P.Form
        End Get
    End Property

    ''' <summary>依頼人を書き込み、依頼人一覧のタブを開く。</summary>
    Private Sub Requesters(ByVal ParamArray rows()() As String)
        Dim sql As String = ""
        For Each r In rows
            sql &= "insert into 依頼人データ(依頼人名,フリガナ,敬称,郵便番号,住所１,住所２,電話番号,金額,通信欄１,通信欄２,通信欄３,通信欄４,通信欄５,伝票日付,入金日付,入金額)" &
                   " values ('" & r(0) & "','" & r(1) & "','様','" & r(2) & "','" & r(3) & "','" & r(4) & "','03-1234-5678'," & r(5) & ",' ',' ',' ',' ',' ',' ',' ',0);"
        Next
        P.Run(Sub() FETCHCLS.exeSQL(sql))
        P.SelectTab(2)
    End Sub

    Private Function History() As List(Of FETCHCLS.送付履歴)
        Dim list As New ArrayList
        P.Run(Sub() FETCHCLS.fetch送付履歴データ("select * from 送付履歴データ order by 作成日", list, False, True))
        Return list.Cast(Of FETCHCLS.送付履歴).ToList()
    End Function

    <Fact>
    Public Sub Slip_PrintsTheCheckedRowsToPdfAndWritesTheirHistory()
        Requesters({"山田太郎", "ヤマダタロウ", "100-0005", "東京都千代田区", "丸の内", "12000"},
                   {"鈴木一郎", "スズキイチロウ", "530-0001", "大阪府大阪市北区", "梅田", "5000"})
        P.Run(Sub() F.yubinView.Items(Array.IndexOf(P.Names(F.yubinView), "山田太郎")).Checked = True)
        Dim since = Now
        Dim listed As String() = Nothing
        D.Open(Of frmyubinPrint)(D.Menu("toolstripPrintyubin_Click"),
                                 Sub(w)
                                     listed = w.printView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()
                                     w.btnPrint.PerformClick()
                                 End Sub)
        Assert.Equal({"山田太郎"}, listed)

        Dim text = Dialogs.PdfText(Dialogs.Pdf(since))
        Assert.Contains("山田太郎", text)
        Assert.Contains("丸の内", text)
        Assert.DoesNotContain("鈴木一郎", text)

        Dim h = History().Single()
        Assert.Equal({Format(Date.Today, "yyyy/MM/dd"), "山田太郎", "ヤマダタロウ", "東京都千代田区丸の内"}, {h.作成日, h.依頼人名, h.フリガナ, h.住所})
        Assert.Equal(12000L, h.金額)
        P.SelectTab(4)
        Assert.Equal({h.作成日}, P.Names(F.rirekiView))
    End Sub
End Class
