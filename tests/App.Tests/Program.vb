Imports System.Reflection
Imports System.Threading
Imports Xunit.Abstractions
Imports Xunit.Sdk

''' <summary>
''' payMent.exe をその Main から (STA スレッド上で) 起動し、メイン画面をそのスレッドで操作する。
''' 起動前に pay.mdb の依頼人データと送付履歴データを空にする。
''' </summary>
Public Class Program
    Implements IDisposable

    ''' <summary>
    ''' In A2's second domain this resolves to the copied folder.
    ''' </summary>
    Public Shared ReadOnly Dir As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Form As frmpayMent
    Public ReadOnly UiThread As Thread
    ''' <summary>
    ''' Filled by the timer and read by Answer; both run on the UI thread.
    ''' </summary>
    Private ReadOnly texts As New List(Of String)
    ''' <summary>
    ''' Stays OK outside Answer, so message boxes opened at any other time are still closed, with
    ''' OK.
    ''' </summary>
    Private reply As DialogResult = DialogResult.OK

    Public Sub New()
        ' Emptying both tables gives the fixture a known empty start.
        Dim db = New DAO.DBEngine().OpenDatabase(IO.Path.Combine(Dir, "pay.mdb"))
        db.Execute("delete from 依頼人データ")
        db.Execute("delete from 送付履歴データ")
        db.Close()
        UiThread = New Thread(Sub()
                                  Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ja-JP")
                                  ' ExecuteAssembly runs payMent.exe's entry point in this domain
                                  ' and blocks until it returns, so UiThread ends only when the
                                  ' program exits.
                                  AppDomain.CurrentDomain.ExecuteAssembly(IO.Path.Combine(Dir, "payMent.exe"))
                              End Sub)
        ' Windows Forms needs an STA thread; as a background thread it cannot keep the test
        ' process alive.
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.IsBackground = True
        UiThread.Start()
        Dim until As Date = Now.AddSeconds(60)
        ' Polls for up to 60 seconds; TryCast leaves Form Nothing while the first open form is
        ' some other form, and the loop goes on.
        Do While Form Is Nothing OrElse Not Form.IsHandleCreated OrElse Not Form.Visible
            If Now > until Then Throw New TimeoutException("メイン画面が開きません")
            Thread.Sleep(200)
            If Application.OpenForms.Count > 0 Then Form = TryCast(Application.OpenForms(0), frmpayMent)
        Loop
        ' Load の間の Invoke は呼んだスレッドで動くことがあるので、Load のあと画面のスレッドで動く BeginInvoke で始める
        Dim started As New ManualResetEvent(False)
        Form.BeginInvoke(New Action(Sub()
                                        Dim t As New Windows.Forms.Timer With {.Interval = 200}
                                        AddHandler t.Tick, AddressOf AnswerDialogs
                                        t.Start()
                                        started.Set()
                                    End Sub))
        If Not started.WaitOne(60000) Then Throw New TimeoutException("メイン画面が入力を受け付けません")
    End Sub

    ''' <summary>画面のスレッドで実行する。</summary>
    Public Function Run(Of T)(ByVal f As Func(Of T)) As T
        ' Invoke blocks until the delegate has run on the UI thread and passes its exceptions back
        ' to the caller.
        Return DirectCast(Form.Invoke(f), T)
    End Function

    Public Sub Run(ByVal a As Action)
        Form.Invoke(a)
    End Sub

    ''' <summary>画面の Private なイベント処理を、利用者の操作と同じ引数で呼ぶ (その画面のスレッドで)。</summary>
    Public Shared Sub Handler(ByVal form As Form, ByVal name As String)
        ' The form is passed as sender and EventArgs.Empty as arguments; an unknown name makes
        ' GetMethod return Nothing and the call then fails.
        form.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(form, {form, EventArgs.Empty})
    End Sub

    ''' <summary>メイン画面のイベント処理 (メニュー・ボタン・一覧の操作) を呼ぶ処理。Run や Answer に渡す。</summary>
    Public Function Press(ByVal name As String) As Action
        ' A delegate is returned instead of being run, so Answer can wrap it with dialog
        ' answering.
        Return Sub() Handler(Form, name)
    End Function

    Public Sub Click(ByVal name As String)
        Run(Press(name))
    End Sub

    ''' <summary>
    ''' 開いたメッセージボックスに reply で答え、本文を texts に残す (テストが止まらないよう常に動く)。
    ''' </summary>
    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms
            ' Only visible boxes not yet answered are taken, one per tick, so a box opened after
            ' another is answered on a later tick.
            If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible AndAlso f.DialogResult = DialogResult.None Then
                ' If the field is absent, ?. yields Nothing and Nothing is recorded.
                texts.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)?.GetValue(f)))
                f.DialogResult = reply
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' 画面のスレッドで action を実行し、その間に開いたメッセージボックスすべてに result で答える。
    ''' 答えたメッセージの本文を開いた順に返す。
    ''' </summary>
    Public Function Answer(ByVal action As Action, ByVal result As DialogResult) As String()
        ' The timer keeps ticking in the modal loop of each box that action opens, which is how
        ' those boxes get answered while the UI thread is still inside action.
        Return Run(Function()
                       texts.Clear()
                       reply = result
                       Try
                           action()
                       Finally
                           ' Restored even if action throws, so later boxes go back to OK.
                           reply = DialogResult.OK
                       End Try
                       Return texts.ToArray()
                   End Function)
    End Function

    ''' <summary>タブを選ぶ (利用者がタブをクリックしたときと同じく yubinTab_Click が動く)。</summary>
    Public Sub SelectTab(ByVal index As Integer)
        ' Setting SelectedIndex alone does not raise the tab's Click handler.
        Run(Sub() Form.yubinTab.SelectedIndex = index)
        Click("yubinTab_Click")
    End Sub

    ''' <summary>一覧の各行の 1 列目。</summary>
    Public Function Names(ByVal view As ListView) As String()
        Return Run(Function() view.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
    End Function

    ''' <summary>依頼人データの行 (データNo の順)。</summary>
    Public Function Rows() As List(Of FETCHCLS.依頼人)
        Dim list As New ArrayList
        Run(Sub() FETCHCLS.fetch依頼人データ("select * from 依頼人データ order by データNo", list))
        Return list.Cast(Of FETCHCLS.依頼人).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Queues disposal without waiting and skips it once the program has exited; A2 joins
        ' UiThread itself afterwards.
        If UiThread.IsAlive AndAlso Not Form.IsDisposed Then Form.BeginInvoke(New Action(AddressOf Form.Dispose))
    End Sub
End Class

''' <summary>
''' xUnit creates one Program for the whole collection and passes it to the constructor of each test
''' class in it.
''' </summary>
<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of Program)
End Class

''' <summary>名前の順に実行する (最後の Z_ が画面を閉じる)。</summary>
Public Class ByName
    Implements ITestCaseOrderer

    Public Function OrderTestCases(Of TTestCase As ITestCase)(ByVal testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) _
        Implements ITestCaseOrderer.OrderTestCases
        ' Ordinal order puts '2' (0x32) before '_' (0x5F), so A2_ runs before A_ and B2_ before
        ' B_; Z_ runs last.
        Return testCases.OrderBy(Function(c) c.TestMethod.Method.Name, StringComparer.Ordinal)
    End Function
End Class
