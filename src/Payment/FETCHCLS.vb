' Wraps access to a password-protected Access file, pay.mdb, kept in the executable's folder,
' through a DAO engine held in shared fields. Each query method opens the database, opens a
' recordset from the caller's SQL and copies rows into a caller-supplied ArrayList as instances of
' the nested row classes. It then closes the recordset and database and passes both to
' COMMONMDL.UnSetClass before returning. Most methods reassign the shared Db and rs, so calls must
' run one at a time. DBNAME derives the file path from GetAppPath, and mdbOpt compacts the file
' and swaps the copy in.
Imports System.Runtime.InteropServices
Imports System.Reflection

Namespace payMent
Public Class FETCHCLS

    ''** (定義エリア) ********************************************************************************

    Private Shared DbEngine As New DAO.DBEngine
    ''' <summary>
    ''' Db and rs hold whichever database and recordset the latest call opened; a nested or
    ''' concurrent call would overwrite them while another method is still reading.
    ''' </summary>
    Private Shared Db As DAO.Database
    Private Shared rs As DAO.Recordset


    ''** GetAppPath:実行ファイルのフォルダ (関数) **************************************************
    Public Shared Function GetAppPath() As String
        Dim objAssembly As System.Reflection.Assembly
        '実行ファイルのフルパスを取得する
        objAssembly = System.Reflection.Assembly.GetEntryAssembly
        ' GetEntryAssembly gives Nothing when no managed entry assembly exists; the path is then
        ' reported through errProc and Nothing is returned.
        If Not objAssembly Is Nothing Then
            'ファイルパスを返す
            GetAppPath = System.IO.Path.GetDirectoryName(objAssembly.Location)
        Else
            GetAppPath = Nothing
            errProc("FETCHCLS-GetMDBPath", "実行ファイルのフルパスを取得できません")
        End If
    End Function

    ''** DBNAME:データベース名 (関数) **************************************************************
    Public Shared Function DBNAME() As String
        DBNAME = Nothing
        ' VB's string equality treats Nothing and "" alike, so an empty folder path also ends here
        ' and DBNAME stays Nothing.
        If GetAppPath() = Nothing Then
            errProc("FETCHCLS-DBNAME", "データベースのフルパスを取得できません")
            Exit Function
        End If
        ' GetDirectoryName keeps the trailing backslash only for a root folder: "C:\" gives
        ' "C:\pay.mdb", while "C:\App" gives "C:\App\pay.mdb".
        If Right(GetAppPath(), 1) = "\" Then
            DBNAME = GetAppPath() & "pay.mdb"
        Else
            DBNAME = GetAppPath() & "\pay.mdb"
        End If
    End Function

    
    ''** fetch依頼人データ：依頼人一覧 (関数) *******************************************************
    Public Shared Function fetch依頼人データ(ByVal strSQL As String, _
                                             ByRef 依頼人Array As ArrayList, _
                                             Optional ByVal DispFlag As Boolean = False) As Boolean
        ' Clears the list first, so it ends up holding only this query's rows. Returns True when
        ' at least one row was read and False when none. Exceptions are rethrown, and Finally
        ' always restores the default cursor.
        Try
            Call 依頼人Array.Clear()
            Db = DbEngine.OpenDatabase(DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
            rs = Db.OpenRecordset(strSQL)
            ' A nonzero RecordCount is used only as a has-rows test; the loop reads until EOF
            ' rather than relying on the count.
            If rs.RecordCount <> 0 Then
                Cursor.Current = Cursors.WaitCursor
                If DispFlag = True Then
                    frmpayMent.ToolStripStatusLabelOp.Text = "データベースを読込中です..."
                    ' DoEvents lets the status label repaint before the row loop holds the UI
                    ' thread.
                    Application.DoEvents()
                End If
                rs.MoveFirst()
                Do Until rs.EOF
                    ' Each column name must appear in the caller's SELECT, because a missing name
                    ' makes the Fields lookup throw, and that exception reaches the caller.
                    Dim d = New 依頼人()
                    d.データNo = rs.Fields("データNo").Value
                    d.依頼人名 = rs.Fields("依頼人名").Value
                    d.フリガナ = rs.Fields("フリガナ").Value
                    d.敬称 = rs.Fields("敬称").Value
                    d.郵便番号 = rs.Fields("郵便番号").Value
                    d.住所１ = rs.Fields("住所１").Value
                    d.住所２ = rs.Fields("住所２").Value
                    d.電話番号 = rs.Fields("電話番号").Value
                    d.金額 = rs.Fields("金額").Value
                    d.通信欄１ = rs.Fields("通信欄１").Value
                    d.通信欄２ = rs.Fields("通信欄２").Value
                    d.通信欄３ = rs.Fields("通信欄３").Value
                    d.通信欄４ = rs.Fields("通信欄４").Value
                    d.通信欄５ = rs.Fields("通信欄５").Value
                    d.伝票日付 = rs.Fields("伝票日付").Value
                    d.入金日付 = rs.Fields("入金日付").Value
                    d.入金額 = rs.Fields("入金額").Value
                    Call 依頼人Array.Add(d)
                    Call rs.MoveNext()
                Loop
                fetch依頼人データ = True
            Else
                fetch依頼人データ = False
            End If
            ' The label is cleared on both the rows and the no-rows paths, but not when an
            ' exception is rethrown.
            If DispFlag = True Then
                frmpayMent.ToolStripStatusLabelOp.Text = Nothing
                Application.DoEvents()
            End If
            Call rs.Close()
            Call Db.Close()
            COMMONMDL.UnSetClass(rs)
            COMMONMDL.UnSetClass(Db)
        Catch ex As Exception
            Throw
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Function

    ''** fetch一覧表データ：依頼人一覧 (関数) *******************************************************
    Public Shared Function fetch一覧表データ(ByVal strSQL As String, _
                                             ByRef 一覧表Array As ArrayList) As Boolean
        ' Same open, read and close sequence as fetch依頼人データ, but only 依頼人名 is filled, so the query
        ' needs just that column; every other field keeps its default.
        Try
            Call 一覧表Array.Clear()
            Db = DbEngine.OpenDatabase(DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
            rs = Db.OpenRecordset(strSQL)
            If rs.RecordCount <> 0 Then
                Cursor.Current = Cursors.WaitCursor
                rs.MoveFirst()
                Do Until rs.EOF
                    Dim d = New 依頼人()
                    d.依頼人名 = rs.Fields("依頼人名").Value
                    Call 一覧表Array.Add(d)
                    Call rs.MoveNext()
                Loop
                fetch一覧表データ = True
            Else
                fetch一覧表データ = False
            End If
            Call rs.Close()
            Call Db.Close()
            COMMONMDL.UnSetClass(rs)
            COMMONMDL.UnSetClass(Db)
        Catch ex As Exception
            Throw
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Function


    ''** fetch送付履歴データ：依頼人データ (関数) *******************************************************
    Public Shared Function fetch送付履歴データ(ByVal strSQL As String, _
                                               ByRef 送付履歴Array As ArrayList, _
                                               Optional ByVal DispFlag As Boolean = False, _
                                               Optional ByVal delSw As Boolean = False) As Boolean
        ' delSw True keeps every row and also reads フリガナ. delSw False drops rows whose 削除フラグ is
        ' "1" and leaves フリガナ unset, so that query must return 削除フラグ. Example: flags "0","1","0"
        ' with delSw False yield 2 items.
        Try
            Call 送付履歴Array.Clear()
            Db = DbEngine.OpenDatabase(DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
            rs = Db.OpenRecordset(strSQL)
            If rs.RecordCount <> 0 Then
                Cursor.Current = Cursors.WaitCursor
                If DispFlag = True Then
                    frmpayMent.ToolStripStatusLabelOp.Text = "データベースを読込中です..."
                    Application.DoEvents()
                End If
                rs.MoveFirst()
                Do Until rs.EOF
                    If delSw = True Then
                        Dim d = New 送付履歴()
                        d.作成日 = rs.Fields("作成日").Value
                        d.依頼人名 = rs.Fields("依頼人名").Value
                        d.フリガナ = rs.Fields("フリガナ").Value
                        d.郵便番号 = rs.Fields("郵便番号").Value
                        d.住所 = rs.Fields("住所").Value
                        d.電話番号 = rs.Fields("電話番号").Value
                        d.金額 = rs.Fields("金額").Value
                        Call 送付履歴Array.Add(d)
                    Else
                        If rs.Fields("削除フラグ").Value <> "1" Then
                            Dim d = New 送付履歴()
                            d.作成日 = rs.Fields("作成日").Value
                            d.依頼人名 = rs.Fields("依頼人名").Value
                            d.郵便番号 = rs.Fields("郵便番号").Value
                            d.住所 = rs.Fields("住所").Value
                            d.電話番号 = rs.Fields("電話番号").Value
                            d.金額 = rs.Fields("金額").Value
                            Call 送付履歴Array.Add(d)
                        End If
                    End If
                    Call rs.MoveNext()
                Loop
                ' True means the query returned rows, not that any survived the filter: if every
                ' row is flagged "1", the list is empty and the result is still True.
                fetch送付履歴データ = True
            Else
                fetch送付履歴データ = False
            End If
            ' Unlike fetch依頼人データ, this method calls no DoEvents after clearing the label.
            If DispFlag = True Then
                frmpayMent.ToolStripStatusLabelOp.Text = Nothing
            End If
            Call rs.Close()
            Call Db.Close()
            COMMONMDL.UnSetClass(rs)
            COMMONMDL.UnSetClass(Db)
        Catch ex As Exception
            Throw
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Function

    ''** fetch送付履歴データ：一覧表以降 (関数) *******************************************************
    Public Shared Function fetch送付履歴first(ByVal strSQL As String, _
                                               ByRef strfirstDate As String) As Boolean
        ' Takes 作成日 from the first row only, so the caller's ORDER BY decides which date comes
        ' back. strfirstDate is left unchanged when there are no rows, and this method does not
        ' touch the cursor.
        Try
            Db = DbEngine.OpenDatabase(DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
            rs = Db.OpenRecordset(strSQL)
            If rs.RecordCount <> 0 Then
                rs.MoveFirst()
                strfirstDate = rs.Fields("作成日").Value
                fetch送付履歴first = True
            Else
                fetch送付履歴first = False
            End If
            Call rs.Close()
            Call Db.Close()
            COMMONMDL.UnSetClass(rs)
            COMMONMDL.UnSetClass(Db)
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''*** tbDataCnt:テーブル(依頼人)件数(数量のみ) 20110706 *********************************************
    Public Shared Function tbDataCnt(ByVal strSQL As String) As Long
        tbDataCnt = 0
        Try
            Db = DbEngine.OpenDatabase(DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
            rs = Db.OpenRecordset(strSQL)
            ' DAO's RecordCount on a dynaset or snapshot counts only the rows visited so far;
            ' lngDataCnt walks to EOF instead, so the two counts can differ for the same SQL.
            tbDataCnt = rs.RecordCount
            Call rs.Close()
            Call Db.Close()
            COMMONMDL.UnSetClass(rs)
            COMMONMDL.UnSetClass(Db)
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''*** 現在の制限件数を取得 *****************************************************************
    Public Shared Function fetchMDB() As String
        Dim LIMIT_Z As String = Nothing
        Dim strSQL As String = Nothing
        Try
            ' Reads LIMIT_Z from the first row of MDBLOCK and returns Nothing when the table has
            ' no rows.
            strSQL = "select LIMIT_Z from MDBLOCK"
            Db = DbEngine.OpenDatabase(DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
            rs = Db.OpenRecordset(strSQL)
            If rs.RecordCount <> 0 Then
                rs.MoveFirst()
                LIMIT_Z = rs.Fields("LIMIT_Z").Value
            End If
            Call rs.Close()
            Call Db.Close()
            COMMONMDL.UnSetClass(rs)
            COMMONMDL.UnSetClass(Db)
            fetchMDB = LIMIT_Z
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''** exeSQL:INSERT,UPDATE,DELETE文 (関数) *******************************************************
    ' 発行する SQL に ';'が含まれると複文になる
    ' 複文にする場合必ず;で区切る
    ' 複文とする場合、1つでもエラーになった場合は全てのSQL文をROLLBACKする
    Public Shared Function exeSQL(ByVal strSQL As String, _
                                  Optional ByVal MtSw As String = Nothing, _
                                  Optional ByRef MtArray As ArrayList = Nothing) As Boolean
        '--- Split関数用 Dim Varを Dim Str() As String に変更
        Dim wkSql() As String = {} '--- 初期化
        ' The pieces run inside one transaction, and the loop stops at the first empty piece:
        ' "A;B;" runs A and B, while "A;;B" runs only A. True is returned after the commit; an
        ' exception from the outer block is passed to errProc, and the result is then False.
        Dim I As Integer = 0

        Try
            Cursor.Current = Cursors.WaitCursor '20100524
            Db = DbEngine.OpenDatabase(DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
            DbEngine.BeginTrans()
            wkSql = Split(strSQL, ";")
            For I = 0 To UBound(wkSql)
                ' IsNullOrEmpty catches the empty tail left by a trailing ';', which ends the
                ' loop.
                If String.IsNullOrEmpty(wkSql(I)) Then
                    Exit For
                Else
                    Try
                        Call Db.Execute(wkSql(I))
                    Catch ex As Exception
                        DbEngine.Rollback()
                        errProc("FETCHCLS-exeSQL", Err.ToString)
                    End Try
                End If
            Next
            DbEngine.CommitTrans()
            Call Db.Close()
            COMMONMDL.UnSetClass(rs)
            COMMONMDL.UnSetClass(Db)
            exeSQL = True
        Catch ex As Exception
            errProc("FETCHCLS-exeSQL", ex.ToString)
            Exit Try
        End Try
    End Function


    ''** 依頼人データ存在チェック (関数) ************************************************************
    Public Shared Function existCheck(ByVal strSQL As String) As Boolean
        ' True when the query yields at least one row; the rows themselves are not read.
        Try
            Db = DbEngine.OpenDatabase(DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
            rs = Db.OpenRecordset(strSQL)
            If rs.RecordCount <> 0 Then
                existCheck = True
            Else
                existCheck = False
            End If
            Call rs.Close()
            Call Db.Close()
            COMMONMDL.UnSetClass(rs)
            COMMONMDL.UnSetClass(Db)
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''** mdbOpt:最適化 (関数) ********************************************************************
    Public Shared Function mdbOpt(ByVal strPathName As String) As Boolean
        '--- default用
        Dim strNewDBPath As String = Nothing
        Dim wkDBstr As String = Nothing
        ' Writes a compacted copy named newpay.mdb into the same folder, deletes pay.mdb and
        ' renames the copy to pay.mdb. The order matters: the original may be deleted only after
        ' the copy exists. No open handle may remain on the file. Also, DAO's CompactDatabase
        ' fails if the target file already exists.
        Try
            Cursor.Current = Cursors.WaitCursor
            frmpayMent.ToolStripStatusLabelOp.Text = "データベースを最適化中です…"
            Application.DoEvents()
            wkDBstr = DBNAME()
            ' Dir returns "" for a missing file, and "" equals Nothing in VB, so a missing
            ' database skips the compaction and the method still returns True.
            If Dir(wkDBstr) <> Nothing Then
                strNewDBPath = Replace(DBNAME(), "pay.mdb", "")
                strNewDBPath = strNewDBPath & "newpay.mdb"
                '--- データベースを最適化し、newpay.mdbという名前でコピー
                DbEngine.CompactDatabase(DBNAME(), strNewDBPath, Missing.Value, Missing.Value, ";pwd=YOUR_DB_PASSWORD")
                '--- 元のデータベースを削除
                Kill(DBNAME())
                '--- newpay.mdbの名前をpay.mdbに変更
                System.IO.File.Move(strNewDBPath, wkDBstr)
            End If
            ' The label is cleared only on success, but Finally resets the cursor on every path.
            frmpayMent.ToolStripStatusLabelOp.Text = Nothing
            mdbOpt = True
        Catch ex As Exception
            Throw
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Function

    ''*** lngDataCnt:件数 *********************************************************************
    Public Shared Function lngDataCnt(ByVal strSQL As String) As Long
        ' Counts by stepping through every row, so the result is exact: 3 rows give 3, and no rows
        ' give 0 without any move.
        Dim lngCnt As Long = 0
        Try
            Db = DbEngine.OpenDatabase(DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
            rs = Db.OpenRecordset(strSQL)
            If rs.RecordCount <> 0 Then
                rs.MoveFirst()
                Do Until rs.EOF
                    lngCnt += 1
                    rs.MoveNext()
                Loop
            End If
            Call rs.Close()
            Call Db.Close()
            COMMONMDL.UnSetClass(rs)
            COMMONMDL.UnSetClass(Db)
            lngDataCnt = lngCnt
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''*** テーブルの存在チェック *****************************************************************
    '' .Attributes <>0 はシステムテーブル
    ''*** tbExist:テーブルの存在チェック *********************************************************
    Public Shared Function tbExist(ByVal tbName As String) As Boolean
        ' Uses its own local Database object rather than the shared Db, so it does not disturb
        ' those fields. The result is True at the first name match and stays False when no table
        ' matches.
        Dim dbs As DAO.Database = DbEngine.OpenDatabase(DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
        Dim tdf As New DAO.TableDef
        Try
            For Each tdf In dbs.TableDefs
                ' Entries with any attribute bit set are skipped before the name comparison.
                If tdf.Attributes <> 0 Then
                Else
                    If tdf.Name = tbName Then tbExist = True : Exit For
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''** zipFETCH:郵便番号からデータ取得 (関数) ******************************************************
    Public Class zipData
        ''' <summary>
        ''' Postal-table row filled by zipFETCH and zipDataSearch from the columns zipCode, kenName,
        ''' shiname and choName.
        ''' </summary>
        Public zipCode As String
        Public kenName As String
        Public shiname As String
        Public choName As String
    End Class

    ''' <summary>
    ''' Builds its own query and doubles each single quote, so O'X becomes the literal 'O''X'. Rows
    ''' are appended without clearing zipDataR. Any exception returns False, which looks the same to
    ''' the caller as finding no match.
    ''' </summary>
    Public Shared Function zipFETCH(ByVal strZipCode As String, _
                                    ByRef zipDataR As ArrayList) As Boolean
        Dim strSQL As String = Nothing
        Try
            Db = DbEngine.OpenDatabase(DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
            strSQL = "select * from ziptb where zipcode = '" + Replace(strZipCode, "'", "''") + "'"
            rs = Db.OpenRecordset(strSQL)
            If rs.RecordCount = 0 Then
                zipFETCH = False
            Else
                rs.MoveFirst()
                Do Until rs.EOF
                    Dim d = New zipData()
                    d.zipCode = rs.Fields("zipCode").Value
                    d.kenName = rs.Fields("kenName").Value
                    d.shiname = rs.Fields("shiname").Value
                    d.choName = rs.Fields("choName").Value
                    Call zipDataR.Add(d)
                    Call rs.MoveNext()
                Loop
                zipFETCH = True
            End If
            rs.Close()
            Db.Close()
            COMMONMDL.UnSetClass(rs)
            COMMONMDL.UnSetClass(Db)
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Class zipTyp
        ''' <summary>
        ''' Holds one name per row, read from a column named strName, so the caller's SQL must
        ''' return that column or an alias of it.
        ''' </summary>
        Public strName As String
    End Class

    ''*** zipName:人名一覧 *******************************************************************
    Public Shared Function zipName(ByVal strSQL As String, _
                                   ByRef zipTypR As ArrayList) As Boolean
        ' Appends to zipTypR without clearing it; True means at least one row was added, and any
        ' exception returns False.
        Try
            Db = DbEngine.OpenDatabase(DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
            rs = Db.OpenRecordset(strSQL)
            If rs.RecordCount <> 0 Then
                rs.MoveFirst()
                Do Until rs.EOF
                    Dim d = New zipTyp()
                    d.strName = rs.Fields("strName").Value
                    Call zipTypR.Add(d)
                    Call rs.MoveNext()
                Loop
                zipName = True
            Else
                zipName = False
            End If
            Call rs.Close()
            Call Db.Close()
            COMMONMDL.UnSetClass(rs)
            COMMONMDL.UnSetClass(Db)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''** zipDataSearch:郵便番号マスター SELECT (関数) *****************************************
    Public Shared Function zipDataSearch(ByVal strSQL As String, _
                                   ByRef zipDataR As ArrayList) As Boolean
        ' Same row mapping and failure handling as zipFETCH, but runs the caller's SQL unchanged,
        ' which must return all four postal columns.
        Try
            Db = DbEngine.OpenDatabase(DBNAME(), False, False, ";pwd=YOUR_DB_PASSWORD")
            rs = Db.OpenRecordset(strSQL)
            If rs.RecordCount = 0 Then
                zipDataSearch = False
            Else
                rs.MoveFirst()
                Do Until rs.EOF
                    Dim d = New zipData()
                    d.zipCode = rs.Fields("zipCode").Value
                    d.kenName = rs.Fields("kenName").Value
                    d.shiname = rs.Fields("shiname").Value
                    d.choName = rs.Fields("choName").Value
                    Call zipDataR.Add(d)
                    Call rs.MoveNext()
                Loop
                zipDataSearch = True
            End If
            rs.Close()
            Db.Close()
            COMMONMDL.UnSetClass(rs)
            COMMONMDL.UnSetClass(Db)
        Catch ex As Exception
            Return False
        End Try
    End Function



    Public Shared Function GetPassWord() As String
        Try
            ' Reads key PASS_WORD from section yubin of payment_sys.ini in the executable's
            ' folder, passing "" as the third argument. Any exception is rethrown.
            Return IniFileRead("yubin", "PASS_WORD", "", filePathName(GetAppPath(), "payment_sys.ini"))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Row type for the client queries; none of the fetch methods in this class set printFlag.
    ''' </summary>
    Public Class 依頼人
        Public データNo As Long
        Public 依頼人名 As String
        Public フリガナ As String
        Public 敬称 As String
        Public 郵便番号 As String
        Public 住所１ As String
        Public 住所２ As String
        Public 電話番号 As String
        Public 金額 As Long
        Public 通信欄１ As String
        Public 通信欄２ As String
        Public 通信欄３ As String
        Public 通信欄４ As String
        Public 通信欄５ As String
        Public 伝票日付 As String
        Public 入金日付 As String
        Public 入金額 As Long
        Public printFlag As String
    End Class

    ''' <summary>
    ''' Row type for fetch送付履歴データ; 住所 is a single field here, and printFlag is not set by this
    ''' class.
    ''' </summary>
    Public Class 送付履歴
        Public 作成日 As String
        Public 依頼人名 As String
        Public フリガナ As String
        Public 郵便番号 As String
        Public 住所 As String
        Public 電話番号 As String
        Public 金額 As Long
        Public printFlag As String
    End Class
End Class
End Namespace
