' Sets fixed column widths on worksheet objects, which are passed in late-bound as Object, with
' one width layout for each kind of printed sheet, and builds a sort label from the kana checkbox.
' Each format function takes the worksheet, assigns widths in Excel character units through its
' Columns collection, and returns True. Any failure, such as an object with no Columns member, is
' rethrown unchanged to the caller. The functions share no state, so they can be called in any
' order on any sheet.
Namespace payMent
Partial Public Class frmpayMent
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets widths for columns A through H. The result is True whenever the function returns at
    ''' all, so a caller never sees False from it; problems arrive only as exceptions.
    ''' </summary>
    Private Function haraikomiFormat(ByVal wsName As Object) As Boolean
        '=処理内容==================================================================================================
        ' 払込依頼書フォーマット設定します。
        Try
            With wsName
                .Columns("A").ColumnWidth = 20                                          '　Ａ列の横幅
                .Columns("B").ColumnWidth = 20                                          '　Ｂ列の横幅
                .Columns("C").ColumnWidth = 5                                           '　Ｃ列の横幅（ヘッダー名：No）
                .Columns("D").ColumnWidth = 10                                          '　Ｄ列の横幅（ヘッダー名：種別）
                .Columns("E").ColumnWidth = 24                                          '　Ｅ列の横幅（ヘッダー名：古い人コード）
                .Columns("F").ColumnWidth = 24                                          '　Ｆ列の横幅（ヘッダー名：古い住宅）
                .Columns("G").ColumnWidth = 10                                          '　Ｇ列の横幅（ヘッダー名：料金）
                .Columns("H").ColumnWidth = 10                                          '　Ｈ列の横幅（ヘッダー名：部屋名）
            End With
            Return True
        Catch ex As Exception
            ' A bare Throw rethrows the same exception with its original stack trace, so this Try
            ' block adds no handling of its own.
            Throw
        End Try
        '==============================================================================================================
    End Function

    ''' <summary>
    ''' Uses the same widths as haraikomiFormat for A to G but never touches column H, which keeps
    ''' whatever width the sheet already has.
    ''' </summary>
    Private Function atenaFormat(ByVal wsName As Object) As Boolean
        '=処理内容==================================================================================================
        ' 宛名印刷フォーマット設定します。

        Try
            With wsName
                .Columns("A").ColumnWidth = 20                                          '　Ａ列の横幅
                .Columns("B").ColumnWidth = 20                                          '　Ｂ列の横幅
                .Columns("C").ColumnWidth = 5                                           '　Ｃ列の横幅（ヘッダー名：No）
                .Columns("D").ColumnWidth = 10                                          '　Ｄ列の横幅（ヘッダー名：種別）
                .Columns("E").ColumnWidth = 24                                          '　Ｅ列の横幅（ヘッダー名：古い人コード）
                .Columns("F").ColumnWidth = 24                                          '　Ｆ列の横幅（ヘッダー名：古い住宅）
                .Columns("G").ColumnWidth = 10                                          '　Ｇ列の横幅（ヘッダー名：料金）
            End With
            Return True
        Catch ex As Exception
            Throw
        End Try
        '==============================================================================================================
    End Function
    ''' <summary>
    ''' Uses its own layout: D at 50 is by far the widest, B is 20, and A, C, E and F are each 10.
    ''' </summary>
    Private Function hikaeFormat(ByVal wsName As Object) As Boolean
        '=処理内容==================================================================================================
        ' 払込依頼書フォーマット設定します。

        Try
            With wsName
                .Columns("A").ColumnWidth = 10                                          '　Ａ列の横幅
                .Columns("B").ColumnWidth = 20                                          '　Ｂ列の横幅
                .Columns("C").ColumnWidth = 10                                          '　Ｃ列の横幅
                .Columns("D").ColumnWidth = 50                                          '　Ｄ列の横幅
                .Columns("E").ColumnWidth = 10                                          '　Ｅ列の横幅
                .Columns("F").ColumnWidth = 10                                          '　Ｆ列の横幅
            End With
            Return True
        Catch ex As Exception
            Throw
        End Try
        '==============================================================================================================
    End Function
    ''' <summary>
    ''' Returns the bracketed label only when chkKana is checked; otherwise the result is Nothing
    ''' rather than an empty string.
    ''' </summary>
    Private Function sortName() As String
        '=処理内容==================================================================================================
        ' カナ順かを調べ設定します。
        Dim resv As String = Nothing
        Try
            If chkKana.Checked Then
                resv = "【カナ順】"
            End If
            Return resv
        Catch ex As Exception
            Throw
        End Try
        '==============================================================================================================
    End Function
End Class
End Namespace
