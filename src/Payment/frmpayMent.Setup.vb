' Manages a payment form's tabbed screens: it enables toolbar items and filters for each tab,
' removes duplicate requester records, checks a stored trial-period date, and fills the kana-range
' and honorific combo boxes. objEnabled depends on the current tab index and on each list view's
' item count, and it calls kanacmbSet when the kana combo is still empty. 依頼人データ抜出 rewrites the
' shared 依頼人Array in place. limitSet reads the stored limit through fetchMDB, and it writes a
' first limit through exeSQL when none is stored. Every method rethrows any exception to its
' caller.
Imports Microsoft.VisualBasic.ErrObject
Imports Microsoft.VisualBasic.DateInterval
Imports Microsoft.VisualBasic.FileSystem
Imports Microsoft.VisualBasic.Constants
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices.Marshal
Namespace payMent
Partial Public Class frmpayMent
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Enabled only on tabs 0 and 1; objEnabled disables it on every other tab.
    ''' </summary>
    Friend WithEvents btnSearch As System.Windows.Forms.Button

    ''' <summary>
    ''' Call after a tab change or after a list view is refilled, because the result depends on
    ''' yubinTab.SelectedIndex and on the item counts of yubinView, kanriView and rirekiView. Delete
    ''' always starts disabled and is turned back on only on the history tab when it has rows.
    ''' </summary>
    Private Sub objEnabled()
        Try
            toolStripDel.Enabled = False
            If yubinTab.SelectedIndex = 0 Then
                toolStripItemSave.Enabled = True
                toolStripItemSearch.Enabled = False
                toolStripItemPrint.Enabled = False
                cmbKen.Enabled = False
                chkKana.Enabled = False
                cmbkana.Enabled = False
                btnSearch.Enabled = True
            ElseIf yubinTab.SelectedIndex = 1 Then
                toolStripItemSave.Enabled = True
                toolStripItemSearch.Enabled = False
                toolStripItemPrint.Enabled = False
                cmbKen.Enabled = False
                chkKana.Enabled = False
                cmbkana.Enabled = False
                btnSearch.Enabled = True
            Else
                ' Runs for any index other than 0 or 1, so the Excel menu stays enabled once it
                ' has been set and is not turned off again on tabs 0 and 1.
                toolStripExcel.Enabled = True
                If yubinTab.SelectedIndex = 2 Then
                    toolStripItemSave.Enabled = False
                    toolStripItemSearch.Enabled = True
                    toolStripItemPrint.Enabled = True
                    cmbKen.Enabled = True
                    chkKana.Enabled = True
                    If cmbkana.Items.Count = 0 Then
                        kanacmbSet()
                    End If
                    If Me.chkKana.Checked = True Then
                        cmbkana.Enabled = True
                    Else
                        cmbkana.Enabled = False
                    End If
                    btnSearch.Enabled = False
                    If yubinView.Items.Count > 0 Then
                        toolStripPrintyubin.Enabled = True
                        toolStripExcelyubin.Enabled = True
                        ' Only the export that matches this tab's list is left on; the other two
                        ' Excel exports are switched off here.
                        toolStripExcelAtena.Enabled = False
                        toolStripExcelHikae.Enabled = False
                    Else
                        toolStripPrintyubin.Enabled = False
                        toolStripExcelyubin.Enabled = False
                    End If
                    toolStripPrintLabel.Enabled = False
                ElseIf yubinTab.SelectedIndex = 3 Then
                    toolStripItemSave.Enabled = False
                    toolStripItemSearch.Enabled = True
                    toolStripItemPrint.Enabled = True
                    If kanriView.Items.Count <> 0 Then
                        toolStripPrintLabel.Enabled = True
                        toolStripExcelAtena.Enabled = True
                        toolStripExcelyubin.Enabled = False
                        toolStripExcelHikae.Enabled = False
                    Else
                        toolStripPrintLabel.Enabled = False
                        toolStripExcelAtena.Enabled = False
                    End If
                    toolStripPrintyubin.Enabled = False
                    cmbKen.Enabled = True
                    chkKana.Enabled = True
                    btnSearch.Enabled = False
                    If cmbkana.Items.Count = 0 Then
                        kanacmbSet()
                    End If
                    If Me.chkKana.Checked = True Then
                        cmbkana.Enabled = True
                    Else
                        cmbkana.Enabled = False
                    End If
                Else
                    toolStripItemSave.Enabled = False
                    toolStripItemSearch.Enabled = True
                    toolStripItemPrint.Enabled = False
                    If rirekiView.Items.Count <> 0 Then
                        toolStripDel.Enabled = True
                        toolStripExcelHikae.Enabled = True
                        toolStripExcelyubin.Enabled = False
                        toolStripExcelAtena.Enabled = False
                    Else
                        toolStripDel.Enabled = False
                        toolStripExcelHikae.Enabled = False
                    End If
                    cmbKen.Enabled = True
                    chkKana.Enabled = True
                    btnSearch.Enabled = False
                    If cmbkana.Items.Count = 0 Then
                        kanacmbSet()
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the first record for each distinct 依頼人名 and drops later records with the same name,
    ''' without adding up their 金額. For example, names A, B, A with amounts 100, 200, 300 become A
    ''' at 100 and B at 200.
    ''' </summary>
    Private Function 依頼人データ抜出() As Boolean
        Dim i As Long
        Dim orgArray As New ArrayList
        Dim DeletePoint As Long = 0  '重複データポイント
        Dim keyIndex As Long = 0
        i = 0
        Dim 依頼人List As New ArrayList
        Dim 依頼人 As FETCHCLS.依頼人
        Dim tmpArray As New ArrayList
        Try
            For i = 0 To 依頼人Array.Count - 1
                orgArray.Add(依頼人Array(i).依頼人名)
            Next
            For i = 0 To 依頼人Array.Count - 1
                ' IndexOf gives the first position of the name, so the fields copied below always
                ' come from the earliest record, whichever duplicate is being visited.
                DeletePoint = orgArray.IndexOf(依頼人Array(i).依頼人名)
                If DeletePoint <> -1 Then
                    ' tmpArray holds the names already emitted; -1 means this name has not been
                    ' kept yet.
                    keyIndex = tmpArray.IndexOf(依頼人Array(i).依頼人名)
                    If keyIndex = -1 Then
                        依頼人 = New FETCHCLS.依頼人
                        依頼人.依頼人名 = 依頼人Array(DeletePoint).依頼人名
                        依頼人.フリガナ = 依頼人Array(DeletePoint).フリガナ
                        依頼人.郵便番号 = 依頼人Array(DeletePoint).郵便番号
                        依頼人.住所１ = 依頼人Array(DeletePoint).住所１
                        依頼人.住所２ = 依頼人Array(DeletePoint).住所２
                        依頼人.電話番号 = 依頼人Array(DeletePoint).電話番号
                        依頼人.金額 = 依頼人Array(DeletePoint).金額
                        依頼人List.Add(依頼人)
                        tmpArray.Add(依頼人.依頼人名)
                    End If
                End If
            Next
            依頼人Array.Clear()
            ' 依頼人Array was cleared above and is refilled with new copies, so callers see the
            ' deduplicated list in the original first-occurrence order.
            For i = 0 To 依頼人List.Count - 1
                依頼人 = New FETCHCLS.依頼人
                依頼人.依頼人名 = 依頼人List(i).依頼人名
                依頼人.フリガナ = 依頼人List(i).フリガナ
                依頼人.郵便番号 = 依頼人List(i).郵便番号
                依頼人.住所１ = 依頼人List(i).住所１
                依頼人.住所２ = 依頼人List(i).住所２
                依頼人.電話番号 = 依頼人List(i).電話番号
                依頼人.金額 = 依頼人List(i).金額
                依頼人Array.Add(依頼人)
            Next
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored limit date through strLimit. When the stored value is not a date, it
    ''' first writes today plus two months; the SQL is built by string concatenation, so the date
    ''' text follows the current culture's date format.
    ''' </summary>
    Private Function limitSet(ByRef strLimit As String) As Boolean
        Dim strSQL As String
        Try
            strLimit = fetchMDB()
            If Not IsDate(strLimit) Then   '初回起動時
                strSQL = "update MDBLOCK set LIMIT_Z = '" & DateAdd("m", 2, Date.Today) & "'"
                strSQL = strSQL & " where ID = '1'"
                If Not exeSQL(strSQL, Nothing, Nothing) Then
                    errProc("frmpayMent-limitSet", "使用期限更新に失敗しました。")
                End If
            End If
            ' Reads the value again so that strLimit and the comparison below use what was
            ' actually stored rather than the computed date.
            strLimit = fetchMDB()

            ' The limit date itself still counts as usable; only a date before today disables Save
            ' and Print and opens frmlogIn modally.
            If CDate(strLimit) < Date.Today Then
                Me.ToolStripStatusLimit.Text = "評価期間が終了しました。"
                Me.toolStripItemSave.Enabled = False
                Me.toolStripItemPrint.Enabled = False
                frmlogIn.ShowDialog()
            Else
                Me.ToolStripStatusLimit.Text = strLimit & "まで試用できます。"
            End If
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Sub kanacmbSet()
        Dim i As Integer = 0
        Dim kanaArray() As String
        Try
            ' The handler is detached so that clearing the items and setting SelectedIndex to 0
            ' below do not run cmbkana_SelectedIndexChanged during filling; it is attached again
            ' afterwards.
            RemoveHandler cmbkana.SelectedIndexChanged, AddressOf cmbkana_SelectedIndexChanged
            '初期値セット
            kanaArray = New String(10) {"全て", "ア～オ迄", "カ～コ迄", "サ～ソ迄", "タ～ト迄", "ナ～ノ迄", "ハ～ホ迄", "マ～モ迄", "ヤ～ヨ迄", "ラ～ロ迄", "ワ～ン迄"}
            With Me.cmbkana
                .Items.Clear()
                For i = VB.LBound(kanaArray) To VB.UBound(kanaArray)
                    .Items.Add(kanaArray(i))
                Next
                .SelectedIndex = 0
            End With
            AddHandler cmbkana.SelectedIndexChanged, AddressOf cmbkana_SelectedIndexChanged
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Fills the honorific choices and selects the first one, 様, as the default.
    ''' </summary>
    Private Sub cmb敬称Set()
        Try
            With Me.cmb敬称
                .Items.Clear()
                .Items.Add("様")
                .Items.Add("御中")
                .Items.Add("殿")
                .Items.Add("先生")
                .SelectedIndex = 0
            End With
        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class
End Namespace
