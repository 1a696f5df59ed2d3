' Imports payer rows from a user-chosen CSV file into the 依頼人データ table. cmdImp picks the file,
' reads it, checks its structure and fills the mapping combo boxes, where each combo chooses which
' CSV column feeds one field. Selecting a tab other than the first previews the mapped rows in
' dataView. The toolbar import button re-reads the file, verifies every amount, builds one insert
' statement per row and runs them all in a single call. txtCsv.Text and the combos' selected
' indexes are the state shared by these steps, so a file must be loaded and mapped before preview
' or import.
Option Explicit On

Namespace payMent
Public Class frmImportData

    ''' <summary>
    ''' Toolbar items are created with the form but only appear once toolStripMenuSet adds them to
    ''' the ToolStrip.
    ''' </summary>
    Private toolStripItemUpd As New ToolStripButton
    Private toolStripItemDel As New ToolStripButton
    Private toolStripSep As New ToolStripSeparator
    Private toolStripItemEnd As New ToolStripButton
    ''' <summary>
    ''' Shows the full CSV path when hovering over txtCsv, since the box may be too narrow to show
    ''' all of it.
    ''' </summary>
    Private ToolTip_text As New ToolTip

    ''' <summary>
    ''' Fixes the border, builds the toolbar and keeps import disabled until cmdImp accepts a file.
    ''' </summary>
    Private Sub frmImportData_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
            ' ツールバー設定
            Call toolStripMenuSet(Me.ToolStrip)
            toolStripItemUpd.Enabled = False
        Catch ex As Exception
            Call errProc("frmImportData_Load", ex.ToString)
            Exit Sub
        End Try
    End Sub

    Private Sub tabPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabPage.Click
        Try
            If tabPage.SelectedIndex = 0 Then
                ' txtCsv only receives a path after cmdImp has loaded and mapped a file, so an
                ' empty box keeps import disabled.
                If txtCsv.Text <> Nothing Then
                    toolStripItemUpd.Enabled = True
                Else
                    toolStripItemUpd.Enabled = False
                End If
            Else
                ' Any tab other than the first is the preview, so the toolbar buttons are disabled
                ' there and the list is rebuilt from the current mappings.
                toolStripItemUpd.Enabled = False
                toolStripItemDel.Enabled = False
                If csvDataDisp() = False Then
                    Call errProc("frmImportData-tabPage_Click", "csvデータ表示に失敗しました")
                End If
            End If
        Catch ex As Exception
            Call errProc("frmImportData-tabPage_Click", ex.ToString)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the user picks a file. The file must exist, load through csvDataSet, pass
    ''' csvErrCheck (which returns Nothing when it finds no error) and fill every combo. Only then
    ''' are the path and tooltip shown and import enabled.
    ''' </summary>
    Private Sub cmdImp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdImp.Click
        Dim csvPathName As String = Nothing    ' csvのフルパス
        Dim csvArray() As String = {}   ' csvデータ格納用
        Dim rtnStr As String = Nothing  ' csvデータセットサブルーチン戻り値
        Try
            ' 開くファイル名の取得
            csvPathName = GetPathName()
            ' ファイル名が存在し
            If csvPathName <> Nothing Then
                ' 該当フォルダにcsvファイルが存在する場合
                If System.IO.File.Exists(csvPathName) Then
                    ' csvデータを配列にセット
                    If csvDataSet(csvPathName, csvArray) = True Then
                        ' csvチェック（エラー無し）
                        If csvErrCheck(csvPathName) = Nothing Then
                            ' 取得したデータをもとにコンボにセットする
                            rtnStr = DataDisp(csvArray)
                            ' Nothing from DataDisp means every combo was filled; otherwise rtnStr
                            ' names the first field that failed.
                            If rtnStr = Nothing Then
                                ' テクストボックスへの表示
                                txtCsv.Text = csvPathName
                                ' ツールチップヒント
                                ToolTip_text.SetToolTip(txtCsv, csvPathName)
                                ' アップデートボタン使用可
                                toolStripItemUpd.Enabled = True
                            Else
                                Call errProc("frmImportData-cmdImp_Click", rtnStr)
                            End If
                            ' エラーあり
                        Else
                            ' Shown when csvErrCheck returns any non-Nothing value, i.e. the
                            ' file's structure was rejected.
                            MsgBox("「" & csvPathName & "」" & vbCrLf & _
                                "のファイル構造が不正です、csvファイルを開いて確認して下さい。", MsgBoxStyle.Exclamation, "データインポート処理")
                        End If
                    End If
                Else    ' ファイルが存在しない場合
                    ' A file missing at this point is ignored without a message.
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            Call errProc("frmImportData-cmdImp_Click", ex.ToString)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' コンボボックスへのデータセット
    ''' </summary>
    ''' <param name="csvArray">csvデータ</param>
    Private Function DataDisp(ByRef csvArray() As String) As String
        ' Fills the combos in a fixed order and stops at the first one cmbSet fails on, returning
        ' a message that names that field; Nothing means success. 依頼人 and 金額 get no "--" choice,
        ' while the other fields get "--" to mean "not imported". This is why later code reads
        ' those combos at SelectedIndex - 1.
        Dim errMsg As String = Nothing
        Try
            ' コンボセット
            If cmbSet(Me.cmb依頼人, csvArray, Nothing) = True Then
                If cmbSet(Me.cmbフリガナ, csvArray, "--") = True Then
                    If cmbSet(Me.cmb郵便番号, csvArray, "--") = True Then
                        If cmbSet(Me.cmb住所１, csvArray, "--") = True Then
                            If cmbSet(Me.cmb住所２, csvArray, "--") = True Then
                                If cmbSet(Me.cmb電話番号, csvArray, "--") = True Then
                                    If cmbSet(Me.cmb金額, csvArray, Nothing) = True Then
                                    Else
                                        errMsg = "金額セットエラー"
                                    End If
                                Else
                                    errMsg = "電話番号セットエラー"
                                End If
                            Else
                                errMsg = "住所２セットエラー"
                            End If
                        Else
                            errMsg = "住所１セットエラー"
                        End If
                    Else
                        errMsg = "郵便番号セットエラー"
                    End If
                Else
                    errMsg = "フリガナセットエラー"
                End If
            Else
                errMsg = "依頼人名セットエラー"
            End If
        Catch ex As Exception
            ' Rethrows so the failure reaches cmdImp_Click's handler and is reported there.
            Throw
        End Try
        Return errMsg
    End Function
    ''' <summary>
    ''' insert用sqlの作成
    ''' </summary>
    ''' <param name="i">配列添字</param>
    ''' <param name="csvArray">csvデータ</param>
    ''' <returns>作成したinsert文字列</returns>
    Private Function insSQL(ByVal i As Long, ByRef csvArray(,) As String) As String
        ' Builds one insert for row i of the two-dimensional CSV array, filling all 16 columns in
        ' the order listed. Text values are wrapped in single quotes with embedded quotes doubled.
        ' Fields mapped to "--", and the columns this import never fills, get a single space. The
        ' statement ends in ";" so rows can be concatenated into one batch.
        Dim strSQL As String
        strSQL = "insert into 依頼人データ(依頼人名,フリガナ,敬称,郵便番号,住所１,住所２,"
        strSQL = strSQL & "電話番号,金額,通信欄１,通信欄２,通信欄３,"
        strSQL = strSQL & "通信欄４,通信欄５,伝票日付,入金日付,入金額) values ("

        ' The requester combo has no "--" entry, so its SelectedIndex is the CSV column itself.
        strSQL = strSQL & "'" & Replace(csvArray(i, Me.cmb依頼人.SelectedIndex), "'", "''") & "',"
        If Me.cmbフリガナ.Text = "--" Then
            strSQL = strSQL & "' ',"
        Else
            ' With "--" at index 0 the column is SelectedIndex - 1, e.g. index 3 reads column 2.
            ' The reading is converted to katakana before spaceSet and quote escaping.
            strSQL = strSQL & "'" & Replace(spaceSet(StrConv(csvArray(i, Me.cmbフリガナ.SelectedIndex - 1), VbStrConv.Katakana, 0)), "'", "''") & "',"
        End If
        ' 敬称
        strSQL = strSQL & "' ',"
        ' 郵便番号
        If Me.cmb郵便番号.Text = "--" Then
            strSQL = strSQL & "' ',"
        Else
            ' The postal code is trimmed of surrounding spaces before spaceSet is applied.
            strSQL = strSQL & "'" & Replace(spaceSet(Trim(csvArray(i, Me.cmb郵便番号.SelectedIndex - 1))), "'", "''") & "',"
        End If
        ' 住所１ 
        If Me.cmb住所１.Text = "--" Then
            strSQL = strSQL & "' ',"
        Else
            strSQL = strSQL & "'" & Replace(spaceSet(csvArray(i, Me.cmb住所１.SelectedIndex - 1)), "'", "''") & "',"
        End If

        ' 住所２
        If Me.cmb住所２.Text = "--" Then
            strSQL = strSQL & "' ',"
        Else
            strSQL = strSQL & "'" & Replace(spaceSet(csvArray(i, Me.cmb住所２.SelectedIndex - 1)), "'", "''") & "',"
        End If
        ' 電話番号
        If Me.cmb電話番号.Text = "--" Then
            strSQL = strSQL & "' ',"
        Else
            strSQL = strSQL & "'" & Replace(spaceSet(csvArray(i, Me.cmb電話番号.SelectedIndex - 1)), "'", "''") & "',"
        End If
        ' 金額
        ' 数値のチェック。
        If IsNumeric(csvArray(i, Me.cmb金額.SelectedIndex)) Then
            ' Invariant culture keeps the decimal point as "." regardless of the user's locale,
            ' e.g. a cell "1500" becomes 1500 with no quotes.
            strSQL = strSQL & CDec(csvArray(i, Me.cmb金額.SelectedIndex)).ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        Else
            ' A non-numeric amount becomes 0, though toolstripUpd_Click has already refused the
            ' import when numCheck found one.
            strSQL = strSQL & CStr(0) & ","
        End If
        ' 通信欄１～５
        strSQL = strSQL & "' ',"
        strSQL = strSQL & "' ',"
        strSQL = strSQL & "' ',"
        strSQL = strSQL & "' ',"
        strSQL = strSQL & "' ',"
        ' 日付
        strSQL = strSQL & "' ',"
        strSQL = strSQL & "' ',"
        ' 入金額 is always written as 0.
        strSQL = strSQL & CStr(0) & ");"

        Return strSQL
    End Function

    ''' <summary>
    ''' Shows an open dialog starting in the user's documents folder. It returns the chosen path, or
    ''' Nothing when the user cancels.
    ''' </summary>
    Private Function GetPathName() As String
        Dim fileName As String = Nothing

        ' OpenFileDialogクラスのインスタンスを作成
        Dim ofd As New OpenFileDialog()

        Try
            With ofd
                ' 初期表示するディレクトリ
                .InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                ' [ファイルの種類]に表示する選択肢を指定する
                ' 指定しない(すべてのファイルが表示される)
                .Filter = "CSVファイル(*.CSV;*.csv)|"
                ' タイトルを設定する
                .Title = "データインポートファイル(csv)を選択して下さい"
                ' ダイアログボックスを閉じる前に現在のディレクトリを復元する
                .RestoreDirectory = True
                ' 指定したファイルが存在しないときエラーにする
                .CheckFileExists = True
                ' 指定したパスが存在しないときエラーにする
                .CheckPathExists = True
            End With

            ' ダイアログを表示する
            If ofd.ShowDialog() = DialogResult.OK Then
                ' 開いたファイル名を表示する
                fileName = ofd.FileName
            End If

        Catch ex As Exception
            Throw
        Finally
            ' The dialog is disposed whether or not showing it succeeded.
            ofd.Dispose()
        End Try
        ' ファイル名を返す
        Return fileName
    End Function

    ''' <summary>
    ''' Import button handler. It asks for confirmation with the current mappings and skip setting,
    ''' then re-reads the file named in txtCsv. If every amount is numeric, it builds an insert per
    ''' row and sends all of them to FETCHCLS.exeSQL at once.
    ''' </summary>
    Private Sub toolstripUpd_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim csvArray(,) As String = {}                ' csvデータ格納用
        Dim i As Long = 0                   '　汎用カウンタ
        Dim y As Long = 0                   ' 連番用
        Dim rtn As String = Nothing         ' keyinボックス戻り値
        Dim workStr As String = Nothing     ' 汎用文字列
        Dim selSQL As String = Nothing      ' sql文字列
        Dim myPath As String                ' csvパス
        Dim rtn2 As String = Nothing        ' numCheck戻り値

        Try
            ' 一行目スキップチェック時
            If chkSkip.Checked = True Then
                workStr = "【一行目を見出しとしてスキップする】"
            Else
                workStr = "【一行目を見出しとしてスキップしない】"
            End If
            ' メッセージ
            rtn = CStr(MsgBox("下記内容でインポートを開始します" & vbCrLf & vbCrLf & _
                       workStr & vbCrLf & vbCrLf & _
                       "依頼人名 : " & Me.cmb依頼人.Text & vbCrLf & _
                       "フリガナ : " & Me.cmbフリガナ.Text & vbCrLf & _
                       "郵便番号 : " & Me.cmb郵便番号.Text & vbCrLf & _
                       "住所１　 : " & Me.cmb住所１.Text & vbCrLf & _
                       "住所２　 : " & Me.cmb住所２.Text & vbCrLf & _
                       "電話番号 : " & Me.cmb電話番号.Text & vbCrLf & _
                       "金額　　 : " & Me.cmb金額.Text & vbCrLf, _
                        MsgBoxStyle.Information Or MsgBoxStyle.YesNo, "データインポート処理"))
            ' はいボタン押下時のみインポートを実行
            If CDbl(rtn) = MsgBoxResult.Yes Then

                myPath = Nothing
                If Microsoft.VisualBasic.Right(FETCHCLS.GetAppPath, 1) = "\" Then
                    myPath = FETCHCLS.GetAppPath()
                Else
                    myPath = FETCHCLS.GetAppPath() & "\"
                End If

                ' csvDataGet reads the file again with the skip flag, so the array holds only data
                ' rows; a failed read shows the capture-failure message.
                If csvDataGet(Me.txtCsv.Text, Me.chkSkip.Checked, csvArray) = True Then
                    ' 数値以外の場合エラー
                    If numCheck(csvArray) = True Then
                        Me.Cursor = Cursors.WaitCursor
                        For i = LBound(csvArray, 1) To UBound(csvArray, 1)
                            Me.Cursor = Cursors.WaitCursor
                            ' Insert文作成
                            selSQL = selSQL & insSQL(i, csvArray)
                            y = y + 1
                            ToolStripStatusLabelInfo.Text = "インサートSQLを作成中です…(" & y & "件)"
                            ' Lets the status label repaint and keeps the form responsive while
                            ' the loop runs.
                            Application.DoEvents()
                        Next i
                        ToolStripStatusLabelInfo.Text = "インサートSQLを実行中です…"
                        ' A failure is reported through errProc, after which the cursor is reset
                        ' and the completion message follows.
                        If FETCHCLS.exeSQL(selSQL, Nothing, Nothing) = False Then
                            Call errProc("frmImportData-menuExe_Click", "データインポートに失敗しました。")
                        End If
                        ' Clears the date label on the main payment form after the import call.
                        frmpayMent.ToolStripStatusLabelDate.Text = Nothing
                        Me.Cursor = Cursors.Default
                        MsgBox("データインポート完了しました。", MsgBoxStyle.Information, "データインポート処理")
                    Else
                        MsgBox("金額に非数値タイプが存在する為インポートできません", MsgBoxStyle.Exclamation, "データインポート処理")
                    End If
                Else
                    MsgBox("インポートデータ取り込みに失敗しました", MsgBoxStyle.Exclamation, "データインポート処理")
                End If
            End If

        Catch ex As Exception
            Call errProc("frmImportData_toolstripUpd_Click", ex.ToString)
            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' Closes this form; wired to the toolbar's close button by toolStripMenuSet.
    ''' </summary>
    Private Sub toolstripEnd_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' この画面を閉じる
        Try
            Me.Close()
        Catch ex As Exception
            Call errProc("frmImportData-toolstripEnd_Click", ex.ToString)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the preview list from the file in txtCsv using the current combo mappings and skip
    ''' setting. Rows whose amount is not numeric after trimming are painted red. It returns True on
    ''' every path that does not throw; errors are rethrown to tabPage_Click.
    ''' </summary>
    Private Function csvDataDisp() As Boolean
        Dim csvArray(,) As String = {}                ' csvデータ格納用
        Dim i As Long = 0                   '　汎用カウンタ
        Dim items As Long = 0               ' 連番用
        Dim item As ListViewItem
        Try
            With Me.dataView
                ' Columns are cleared first because this runs on every tab click; without it
                ' headers would pile up.
                .Columns.Clear()
                .Width = 455
                .View = View.Details            ' 表示スタイル:詳細
                .LabelEdit = False              ' ラベル編集:許可しない
                .HideSelection = False          ' フォーカスを失っても選択項目を表示する
                .AllowColumnReorder = True      ' カラムヘッダーの並べ替え:ユーザーによる並べ替えを許可する
                .FullRowSelect = True           ' ユーザーがアイテムを選択すると行全体が選択される
                .GridLines = True              ' アイテム間の罫線を表示する
                .Columns.Add("依頼人名", 80, HorizontalAlignment.Left)
                .Columns.Add("フリ", 30, HorizontalAlignment.Left)
                .Columns.Add("郵便番号", 60, HorizontalAlignment.Left)
                .Columns.Add("住所①", 80, HorizontalAlignment.Left)
                .Columns.Add("住所②", 80, HorizontalAlignment.Left)
                .Columns.Add("電話番号", 60, HorizontalAlignment.Left)
                .Columns.Add("金額", 60, HorizontalAlignment.Right)
            End With

            ' With no file loaded only the column headers are set up, and the user is told no CSV
            ' is selected.
            If Me.txtCsv.Text = Nothing Then
                MsgBox("csvデータが未選択です", MsgBoxStyle.Exclamation, "商品インポート")
            ElseIf csvDataGet(Me.txtCsv.Text, Me.chkSkip.Checked, csvArray) = True Then
                ' 表示
                Me.Cursor = Cursors.WaitCursor
                Dim lv As ListView = Me.dataView
                ' データをクリア
                lv.Items.Clear()

                ' データを追加
                lv.BeginUpdate()

                For i = LBound(csvArray, 1) To UBound(csvArray, 1)
                    item = New ListViewItem
                    ' Columns follow the same offset rule as insSQL: requester and amount use
                    ' SelectedIndex directly, and the "--"-capable fields use SelectedIndex - 1.
                    item.Text = csvArray(i, Me.cmb依頼人.SelectedIndex)
                    If Me.cmbフリガナ.Text = "--" Then
                        item.SubItems.Add(" ")
                    Else
                        item.SubItems.Add(csvArray(i, Me.cmbフリガナ.SelectedIndex - 1))
                    End If
                    If Me.cmb郵便番号.Text = "--" Then
                        item.SubItems.Add(" ")
                    Else
                        item.SubItems.Add(csvArray(i, Me.cmb郵便番号.SelectedIndex - 1))
                    End If
                    If Me.cmb住所１.Text = "--" Then
                        item.SubItems.Add(" ")
                    Else
                        item.SubItems.Add(csvArray(i, Me.cmb住所１.SelectedIndex - 1))
                    End If
                    If Me.cmb住所２.Text = "--" Then
                        item.SubItems.Add(" ")
                    Else
                        item.SubItems.Add(csvArray(i, Me.cmb住所２.SelectedIndex - 1))
                    End If
                    If Me.cmb電話番号.Text = "--" Then
                        item.SubItems.Add(" ")
                    Else
                        item.SubItems.Add(csvArray(i, Me.cmb電話番号.SelectedIndex - 1))
                    End If
                    item.SubItems.Add(csvArray(i, Me.cmb金額.SelectedIndex))
                    ' 数値じゃない場合セル色変更
                    If IsNumeric(Trim(csvArray(i, Me.cmb金額.SelectedIndex))) Then
                        item.BackColor = System.Drawing.Color.White
                    Else
                        item.BackColor = System.Drawing.Color.Red
                    End If

                    lv.Items.Add(item)
                    Application.DoEvents()
                Next i
                lv.EndUpdate()
                Me.Cursor = Cursors.Default
                ' The list is widened by 14 pixels when the row array's upper bound is 20 or more,
                ' which is 21 rows or more if it starts at 0.
                If UBound(csvArray, 1) >= 20 Then
                    lv.Width = 469
                Else
                    lv.Width = 455
                End If
                lv = Nothing
            Else
                MsgBox("表示データがありません", MsgBoxStyle.Information, "データインポート")
            End If

            ' Reached for the no-file, no-data and filled cases alike.
            Return True
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' ツールストリップセット
    ''' </summary>
    ''' <param name="toolStripName">ツールストリップオブジェクト</param>
    Private Sub toolStripMenuSet(ByVal toolStripName As System.Windows.Forms.ToolStrip)
        ' Adds the import button, a separator and the close button to the given ToolStrip, with
        ' images loaded from the icons folder under the application path. It then wires their
        ' click handlers. If an icon is missing, the Bitmap constructor throws and errProc reports
        ' it.
        Try
            ' 表示名
            With toolStripItemUpd
                .Text = "インポート"
                .Image = New Bitmap(FETCHCLS.GetAppPath() & "/icons/action_refresh_blue.gif")
            End With
            toolStripName.Items.Add(toolStripItemUpd)
            toolStripName.Items.Add(toolStripSep)
            With toolStripItemEnd
                .Text = "閉じる"
                .Image = New Bitmap(FETCHCLS.GetAppPath() & "/icons/action_stop.gif")
            End With

            toolStripName.Items.Add(toolStripItemEnd)
            ' アップデートクリック時
            AddHandler toolStripItemUpd.Click, AddressOf toolstripUpd_Click
            ' The handlers have no Handles clause, so they are attached here; calling this method
            ' a second time would attach them twice.
            AddHandler toolStripItemEnd.Click, AddressOf toolstripEnd_Click
        Catch ex As Exception
            Call errProc("frmImportData-toolStripMenuSet", ex.ToString)
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' 数値チェック
    ''' </summary>
    ''' <param name="csvArray">csvデータ</param>
    Private Function numCheck(ByRef csvArray(,) As String) As Boolean
        ' Returns False if any row's amount cell is not numeric. The loop does not stop at the
        ' first failure but visits every row.
        Dim i As Long = 0
        numCheck = True
        Try
            ' With chkSkip set, csvDataGet has already dropped the header, so every row from
            ' the first one is checked.
            For i = LBound(csvArray, 1) To UBound(csvArray, 1)
                ' Unlike the preview, the value is tested without trimming.
                If Not IsNumeric(csvArray(i, Me.cmb金額.SelectedIndex)) Then
                    numCheck = False
                End If
            Next i
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
