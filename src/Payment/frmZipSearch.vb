' Looks up postal codes through a cascade of prefecture, city and town lists read from the ziptb
' table, then copies the result into frmpayMent. The Shown handler fills the prefecture combo.
' Setting each list's SelectedIndex to 0 fires the next handler, so one selection refills every
' list below it. cmdOk stays disabled until a town click finds a code. Only after that does
' changing the town look up a new code on its own.
Namespace payMent
Public Class frmZipSearch



    Private Sub frmZipSearch_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Catch ex As Exception
            Call errProc("frmZipSearch_Load", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' This runs after the form is on screen, so the first database load happens while the form is
    ''' visible with the wait cursor.
    ''' </summary>
    Private Sub frmZipSearch_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown

        Try

            If initClr() = False Then
                Call errProc("frmZipSearch_Shown", "初期設定に失敗しました。")
            End If
        Catch ex As Exception
            Call errProc("frmZipSearch_Shown", ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Returns False when zipName fails or any step throws, and the Shown handler then reports it.
    ''' The cmdOk.Enabled = False state set here is what keeps the automatic town selection from
    ''' looking up a code.
    ''' </summary>
    Private Function initClr() As Boolean

        Dim ary As New ArrayList
        Dim q As String = Nothing
        Dim i As Long = 0

        Try

            initClr = True
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            cmdOk.Enabled = False
            q = "select distinct kenname as strName from ziptb"

            ' zipName is expected to fill ary with rows whose strName holds the selected column,
            ' and to return True on success.
            If zipName(q, ary) = True Then
                With cmbKen

                    .Items.Clear()
                    .BeginUpdate()

                    For i = 0 To ary.Count - 1
                        .Items.Add(ary(i).strName)
                    Next
                    ' Setting index 0 here raises cmbKen_SelectedIndexChanged, which fills the
                    ' city list and, through it, the town list.
                    .SelectedIndex = 0
                    .EndUpdate()
                End With
                chkCopy.Checked = True
            Else
                initClr = False
            End If

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        Catch ex As Exception
            initClr = False

        End Try

    End Function

    Private Sub cmbKen_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbKen.SelectedIndexChanged

        Dim ary As New ArrayList
        Dim q As String = Nothing
        Dim i As Long = 0

        Try

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            ' Single quotes are doubled to stay inside the SQL literal; for example O'ya becomes
            ' O''ya. Trim keeps padded text from missing the match.
            q = "select shiname as strName from ziptb where kenname ='" & Replace(Trim(cmbKen.Text), "'", "''") & "'"
            q = q & " group by shiname"

            If zipName(q, ary) = True Then
                With cmbShi

                    .Items.Clear()
                    .BeginUpdate()

                    For i = 0 To ary.Count - 1

                        .Items.Add(ary(i).strName)

                    Next
                    ' This again raises the next handler, so the town list follows the first city.
                    .SelectedIndex = 0
                    .EndUpdate()
                End With
            End If

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Catch ex As Exception

            Call errProc("frmZipSearch-cmbKen_Click", ex.ToString)

        End Try

    End Sub

    Private Sub cmbShi_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbShi.SelectedIndexChanged

        Dim ary As New ArrayList
        Dim q As String = Nothing
        Dim i As Long = 0

        Try

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            ' Both prefecture and city are matched, because the same city name may exist under
            ' more than one prefecture.
            q = "select choname as strName from ziptb where kenname ='" & Replace(Trim(cmbKen.Text), "'", "''") & "'"
            q = q & " and shiname = '" & Replace(Trim(cmbShi.Text), "'", "''") & "'"

            If zipName(q, ary) = True Then
                With Me.listCho

                    .Items.Clear()
                    .BeginUpdate()

                    For i = 0 To ary.Count - 1

                        .Items.Add(ary(i).strName)

                    Next
                    ' Selecting the first town does not look up a code until cmdOk has been
                    ' enabled by a click.
                    .SelectedIndex = 0
                    .EndUpdate()
                End With
                listCho.Focus()

            End If
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        Catch ex As Exception

            Call errProc("frmZipSearch-cmbShi_Click", ex.ToString)

        End Try

    End Sub

    Private Sub listCho_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles listCho.SelectedIndexChanged
        ' Once a code is shown, a town changed by keyboard or by another prefecture or city
        ' gets its own code. (Mono raises this after Click, also for the same town.)
        If cmdOk.Enabled Then listCho_Click(sender, e)
    End Sub

    Private Sub listCho_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles listCho.Click

        Dim ary As New ArrayList
        Dim q As String = Nothing
        Dim i As Long = 0

        Try
            ' All three names are matched, and only the first returned code, ary(0), is shown,
            ' even when several rows match.
            q = "select zipcode as strName from ziptb where kenname ='" & Replace(Trim(cmbKen.Text), "'", "''") & "'"
            q = q & " and shiname = '" & Replace(Trim(cmbShi.Text), "'", "''") & "'"
            q = q & " and choname ='" & Replace(Trim(listCho.Text), "'", "''") & "'"

            If zipName(q, ary) = True Then
                With txtZipNo

                    .Text = Nothing
                    .Text = ary(0).strName

                End With
                ' Enabling OK also arms listCho_SelectedIndexChanged, so later town changes fetch
                ' their own code.
                cmdOk.Enabled = True
            End If
        Catch ex As Exception

            Call errProc("frmZipSearch-listCho_Click", ex.ToString)

        End Try

    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click

        Dim strMsg As String = Nothing
        Dim rtn As String = Nothing

        Try
            ' dataStat returns Nothing when every part is chosen; otherwise it returns the message
            ' for the first missing part.
            rtn = dataStat()
            If rtn = Nothing Then
                With frmpayMent
                    ' Tab 0 of yubinTab uses the 郵便番号/住所 fields, and any other tab uses the
                    ' txtZipNo/txtAdr fields of the payment form.
                    If .yubinTab.SelectedIndex = 0 Then
                        .txt郵便番号.Text = txtZipNo.Text
                        .txt住所１.Text = cmbKen.Text & cmbShi.Text
                        .txt住所２.Text = listCho.Text
                        With .txt住所２
                            ' Selecting the whole town text and focusing it leaves the payment
                            ' form ready for the rest of the address to be typed.
                            .SelectionStart = 0
                            '  文字列の選択数を設定
                            .SelectionLength = Len(.Text)
                            ' フォーカスをセット
                            .Focus()
                        End With

                    Else
                        .txtZipNo.Text = txtZipNo.Text
                        .txtAdr1.Text = cmbKen.Text & cmbShi.Text
                        .txtAdr2.Text = listCho.Text
                        With .txtAdr2
                            .SelectionStart = 0
                            '  文字列の選択数を設定
                            .SelectionLength = Len(.Text)
                            ' フォーカスをセット
                            .Focus()
                        End With
                    End If

                End With

                ' The form is disposed as well as closed, so a new instance is needed for the next
                ' search.
                Me.Close()
                Me.Dispose()
            Else

                MsgBox(rtn, vbOKOnly + vbInformation, "郵便番号検索")
            End If


        Catch ex As Exception

            Call errProc("frmZipSearch-cmdOk_Click", ex.ToString)

        End Try

    End Sub

    Private Sub cmdEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEnd.Click

        Try
            Me.Close()
            Me.Dispose()
        Catch ex As Exception

            Call errProc("frmZipSearch-cmdEnd_Click", ex.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' The checks run prefecture, city, town, then code, and the first unmet one decides the
    ''' message.
    ''' </summary>
    Private Function dataStat() As String
        Try

            If cmbKen.SelectedIndex <> -1 Then
                If cmbShi.SelectedIndex <> -1 Then

                    If listCho.SelectedIndex <> -1 Then

                        ' Only half-width spaces are removed, so a code made only of spaces counts
                        ' as not chosen.
                        If Len(Replace(txtZipNo.Text, " ", "")) <> 0 Then
                            Return Nothing
                        Else
                            Return "郵便番号が選択されていません。"
                        End If

                    Else

                        Return "町名が選択されていません"

                    End If

                Else

                    Return "市区名が選択されていません"

                End If

            Else

                Return "県名が選択されていません"

            End If

        Catch ex As Exception
            ' The exception is rethrown unchanged, to be reported by cmdOk_Click's handler.
            Throw

        End Try
    End Function


End Class
End Namespace
