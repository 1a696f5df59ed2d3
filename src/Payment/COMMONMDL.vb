' Shared helpers for the payment program: INI file access, error reporting that writes a log and
' ends the application, CSV reading through Scripting.FileSystemObject, date combo box filling,
' Shift_JIS byte handling, index sorting, Excel page setup and print-flag marking. Several flows
' chain calls here: setNen fills years through yearStart and FETCHCLS, setDay takes February's
' length from leapyear, csvDataGet sizes its array with csvDataCnt, and errProc logs through
' errLog_Write. Date strings are handled as text split on sMark, so a year/month/day order such as
' yyyy/MM/dd is assumed throughout. The module-level lists carry records whose printFlag is set by
' flagSet and read by nextDataCheck, with members reached by late binding under Option Strict Off.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports Scripting
Imports System
Imports System.IO
Imports System.Data.OleDb
Imports System.Text
Imports System.Net
Imports System.Runtime.InteropServices

Namespace payMent
Module COMMONMDL

    Public blnpassRet As Boolean
    ''' <summary>
    ''' Win32 values for RemoveMenu: SC_CLOSE is the Close command ID in a window's system menu, and
    ''' MF_BYCOMMAND makes nPosition a command ID rather than a position.
    ''' </summary>
    Public Const SC_CLOSE As Long = &HF060&
    Public Const MF_BYCOMMAND As Long = &H0&

    Public Declare Function GetSystemMenu Lib "user32.dll" _
       (ByVal hwnd As IntPtr, _
        ByVal bRevert As Integer) As IntPtr

    Public Declare Function RemoveMenu Lib "user32.dll" _
       (ByVal hMenu As IntPtr, _
        ByVal nPosition As Integer, _
        ByVal wFlags As Integer) As Integer


    ''' <summary>
    ''' Shared list of record objects exposing a printFlag member; flagSet marks its elements by
    ''' position and nextDataCheck scans a list of the same shape.
    ''' </summary>
    Public 依頼人Array As New ArrayList

    Public 一覧表Array As New ArrayList

    Public 送付履歴Array As New ArrayList

    Public lngDatKey As Long

    ''' <summary>
    ''' Two-digit month texts, so setMdate can match them against the zero-padded month field of a
    ''' split date string.
    ''' </summary>
    Public setMonth() As String = {"01", "02", "03", "04", "05", "06", "07", _
                                   "08", "09", "10", "11", "12"}
    ''' <summary>
    ''' Dates are split on this character, so callers' date strings and the culture's Date-to-String
    ''' output must use it between year, month and day.
    ''' </summary>
    Public Const sMark As String = "/" '区切り文字

    ''' <summary>
    ''' Named Excel enumeration values, letting late-bound worksheet code such as printSetup pass
    ''' them without an Excel type library reference.
    ''' </summary>
    Public Const xlLandscape As Integer = 2
    Public Const xlCenter As Integer = -4108
    Public Const xlRight As Integer = -4152
    Public Const xlLeft As Integer = -4131

    Public Const xlPageBreakManual As Integer = -4135

    Public Const xlContinuous As Integer = 1

    Public Const xlThin As Integer = 2

    Public Const xlEdgeLeft As Integer = 7
    Public Const xlEdgeRight As Integer = 10
    Public Const xlEdgeTop As Integer = 8
    Public Const xlEdgeBottom As Integer = 9

    Public Const xlManual As Integer = -4135

    Public Const xlPie As Integer = 5
    Public Const xlColumnClustered As Integer = 51

    Public Const xlConeBarClustered As Integer = 102

    Public Const xlLineMarkers As Integer = 65

    ''' <summary>
    ''' Day count for long months in setDay's month-length table and the last entry of its day list.
    ''' </summary>
    Public Const lastDay As String = "31"

    ''' <summary>
    ''' Reads one key from an INI file through GetPrivateProfileString, returning DefValue when the
    ''' section or key is absent.
    ''' </summary>
    Public Function IniFileRead(ByVal SecName As String, _
                        ByVal KeyName As String, _
                        ByVal DefValue As String, _
                        ByVal Filename As String) As String

        Dim DataR As String

        DataR = Space(255)

        GetPrivateProfileString( _
        SecName, KeyName, DefValue, _
        DataR, Len(DataR), Filename)
        ' The API writes the value and a terminating null into the 255-character buffer;
        ' everything before the first null is returned, so longer values come back truncated.
        IniFileRead = Left(DataR, InStr(DataR, Chr(0)) - 1)
    End Function

    Public Sub IniFileWrite(ByVal SecName As String, _
    ByVal KeyName As String, _
    ByVal Param As String, _
    ByVal Filename As String)
        WritePrivateProfileString(SecName, KeyName, Param, Filename)
    End Sub

    ''' <summary>
    ''' Reports a fatal error: shows errDescription in a message box titled errMsg, appends both to
    ''' err.Log, then ends the whole application.
    ''' </summary>
    Public Sub errProc(ByVal errMsg As String, ByVal errDescription As String)
        ' String comparison with Nothing is also true for an empty string, so the call does
        ' nothing only when both arguments are empty or Nothing.
        If Not errMsg = Nothing Or Not errDescription = Nothing Then
            MsgBox(errDescription, MsgBoxStyle.Exclamation, errMsg)

            ' The End statement right after the logging stops the process, so callers never regain
            ' control once a message has been shown.
            Call errLog_Write(errMsg, errDescription)
            End
        End If
    End Sub

    ''' <summary>
    ''' Appends one line to err.Log in the application folder, creating the file first if it does
    ''' not exist.
    ''' </summary>
    Private Sub errLog_Write(ByVal errMsg As String, ByVal errDescription As String)
        ' Any failure in here moves on to the next statement, so a log that cannot be written
        ' never raises an error back into errProc.
        On Error GoTo errLog_Write_Err

        Dim objFSO As New Scripting.FileSystemObject
        Dim objTextS As Scripting.TextStream

        If Not objFSO.FileExists(FETCHCLS.GetAppPath() & "\err.Log") Then
            objTextS = objFSO.CreateTextFile(FETCHCLS.GetAppPath() & "\err.Log", True)
            objTextS.Close()
        End If

        objTextS = objFSO.OpenTextFile(FETCHCLS.GetAppPath() & "\err.Log", IOMode.ForAppending, False)

        With objTextS
            ' Each entry reads as the current date and time, errMsg and errDescription joined by
            ' colons.
            .WriteLine(System.DateTime.Now & ":" & errMsg & ":" & errDescription)
        End With

        objTextS.Close()

        objTextS = Nothing
        objFSO = Nothing

        Exit Sub

errLog_Write_Err:
        Resume Next

    End Sub

    ''' <summary>
    ''' Joins a folder and a file name with exactly one backslash, e.g. "dir" and "a.ini" give
    ''' "dir\a.ini", and "dir\" gives the same.
    ''' </summary>
    Public Function filePathName(ByVal strPath As String, _
                               ByVal strFileName As String) As String

        Dim RtnStr As String = Nothing

        Try
            If Microsoft.VisualBasic.Right(strPath, 1) = "\" Then
                RtnStr = strPath & strFileName
            Else
                RtnStr = strPath & "\" & strFileName
            End If

            Return RtnStr
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns True when any element equals the trimmed usrId exactly; only usrId is trimmed, so
    ''' elements with spaces never match. With no match the function keeps its default False.
    ''' </summary>
    Public Function loginDataCheck(ByVal usrId As String, ByVal csvData() As String) As Boolean
        Dim idx As Long = 0

        Try
            Dim strcsv As String
            For Each strcsv In csvData
                If strcsv = Trim(usrId) Then
                    loginDataCheck = True
                    Exit For
                End If
            Next

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Decodes the bytes as Shift_JIS (code page 932) and splits on CR LF, so a trailing CR LF
    ''' leaves a final empty element and lines ending in a lone LF stay joined.
    ''' </summary>
    Public Sub cvByteToString(ByVal byteData() As Byte, ByRef csvData() As String)
        Dim strData As String = Nothing

        Try
            strData = Encoding.GetEncoding(932).GetString(byteData)

            csvData = Split(strData, vbCrLf)
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Downloads the response body at url into a byte array, reading the stream in 100 KB chunks
    ''' and appending each chunk to the result.
    ''' </summary>
    Public Function GetWebFile(ByVal url As String) As Byte()

        Dim ReadByte As Byte()
        Dim ReadStream As System.IO.Stream = Nothing
        Dim Response As System.Net.WebResponse = Nothing

        Try
            ' Building the Uri first makes a malformed url throw before any request is sent.
            Dim WebUri As New System.Uri(url)

            ' Starts as an empty array, so a response with no body returns zero bytes.
            GetWebFile = New Byte() {}

            Dim Request As HttpWebRequest = WebRequest.Create(url)
            Request.UserAgent = _
              "Mozilla/4.0 (compatible; MSIE 6.0; Windows XP)"
            Request.Headers.Add("Accept-Language", "ja")

            Response = Request.GetResponse

            '読み込みストリームの取得
            ReadStream = Response.GetResponseStream

            '読み込み
            Dim Ret As Integer
            Dim ReadCount As Integer = 0
            Do
                ' A fresh buffer each pass, because the trim below may shrink the previous one.
                ReadByte = New Byte(102400 - 1) {}
                Ret = ReadStream.Read(ReadByte, 0, ReadByte.Length)
                If Ret > 0 Then
                    ' The result grows by exactly the bytes just read; e.g. 250000 bytes arrive as
                    ' 102400, 102400 and 45200 and the array grows to 102400, 204800 and 250000.
                    ReDim Preserve GetWebFile(ReadCount + Ret - 1)
                    '最後の部分は切り出す
                    If Ret <> ReadByte.Length Then
                        ' CopyTo needs the whole source to fit, so a partial read is trimmed to
                        ' its real length before it is copied.
                        ReDim Preserve ReadByte(Ret - 1)
                    End If
                    '配列データ結合
                    ReadByte.CopyTo(GetWebFile, ReadCount)
                    '次読み込み開始位置
                    ReadCount += Ret
                End If
            Loop While Ret > 0

        Catch ex As Exception
            Throw ex

        Finally
            ' Runs whether or not the download failed, releasing the stream and then the response.
            If ReadStream IsNot Nothing Then
                ReadStream.Close()
                ReadStream = Nothing
            End If
            If Response IsNot Nothing Then
                Response.Close()
                Response = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Turns Nothing or an empty string into one space and trims anything else; a string of only
    ''' spaces therefore comes back empty, not as a space.
    ''' </summary>
    Public Function setChar(ByVal inpChar As String) As String
        Dim resultStr As String = Nothing
        Try
            If inpChar = Nothing Then
                resultStr = " "
            Else
                resultStr = Trim(inpChar)
            End If

            Return resultStr
        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Sub UnSetClass(ByVal UnSetObj As Object)
        If UnSetObj Is Nothing Then
            Exit Sub
        Else
            UnSetObj = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Fills setYear(0) to setYear(9) with ten consecutive years, starting from the year of the 作成日
    ''' value returned by FETCHCLS.fetch送付履歴first, or from today when that returns False. The caller
    ''' must pass an array with at least ten elements, as setNen does.
    ''' </summary>
    Public Function yearStart(ByRef setYear() As String) As Boolean
        Dim sqlStr As String = Nothing
        Dim arr() As String = Nothing
        Dim SpaceArray As New ArrayList

        '基準となる年
        Dim sDate As String = Nothing

        '次年以降の年
        Dim sYear As String = Nothing

        Dim intI As Integer = 0

        Dim selectDate As String = Nothing
        Dim retStr As String = Nothing

        Dim ret As Boolean

        Try
            ret = True

            ''実行するSQL文の作成
            sqlStr = "select DISTINCT 作成日 from 送付履歴データ"

            ' Which row's date comes back depends on FETCHCLS, since the query has no ORDER BY.
            If FETCHCLS.fetch送付履歴first(sqlStr, retStr) Then
                sDate = retStr
            Else
                sDate = Date.Today
            End If

            For intI = 0 To 9
                ' DateAdd returns a Date that becomes text in the current culture; splitting on
                ' sMark and taking the first part gives the year, e.g. a base year Y yields Y, Y+1
                ' up to Y+9.
                sYear = DateAdd("yyyy", intI, sDate)
                arr = Split(sYear, sMark)

                setYear(intI) = arr(0)

            Next
            ret = True

        Catch ex As Exception
            Throw

        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Rebuilds setCmb with the ten years from yearStart and selects the one matching the first
    ''' four characters of strDate, or of today's date when strDate is empty.
    ''' </summary>
    Public Function setNen(ByVal setCmb As ComboBox, Optional ByVal strDate As String = Nothing, Optional ByVal cmbSw As Boolean = False, Optional ByVal tegSw As Boolean = False) As Boolean
        Dim intI As Integer = 0
        Dim setDate(9) As String
        Dim cmbIdx As Integer = 0
        Dim breakFlg As Integer = 0
        Dim nowDate As String = Nothing

        Try
            If yearStart(setDate) Then

                If strDate = Nothing Then
                    nowDate = Date.Today
                Else
                    nowDate = strDate
                End If

                With setCmb
                    .BeginUpdate()

                    .Items.Clear()

                    If tegSw = True Then
                        For intI = 0 To UBound(setDate)
                            .Items.Add(setDate(intI))
                            ' When no year matches, cmbIdx stays 0 and the first year is selected.
                            If setDate(intI) = Microsoft.VisualBasic.Left(nowDate, 4) Then
                                cmbIdx = intI
                            End If
                        Next
                    Else
                        For intI = 0 To UBound(setDate)
                            .Items.Add(setDate(intI))
                            If setDate(intI) = Microsoft.VisualBasic.Left(nowDate, 4) Then
                                cmbIdx = intI
                            End If
                        Next
                    End If
                    .EndUpdate()
                    ' Clear left the selection at -1, so this assignment changes SelectedIndex and
                    ' raises SelectedIndexChanged on the caller's form.
                    .SelectedIndex = cmbIdx
                End With

                If cmbSw = True Then
                End If
            Else
                setNen = False
            End If

            setNen = True
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Fills setCmb with "01" to "12" and selects the month taken from the second field of nowDate,
    ''' or of today's date when nowDate is empty.
    ''' </summary>
    Public Function setMdate(ByVal setCmb As ComboBox, Optional ByVal nowDate As String = Nothing, Optional ByVal cmbSw As Boolean = False) As Boolean
        Dim arr() As String

        Dim cmbIdx As Integer = 0
        Dim intI As Integer = 0

        Try
            If nowDate <> Nothing Then
                arr = Split(nowDate, sMark)
            Else
                arr = Split(Date.Today, sMark)
            End If

            With setCmb
                .BeginUpdate()
                .Items.Clear()

                For intI = 0 To 11
                    .Items.Add(setMonth(intI))

                    ' The month field must be two digits to match; a field like "4" matches
                    ' nothing and leaves the first month selected.
                    If setMonth(intI) = arr(1) Then
                        cmbIdx = intI
                    End If
                Next
                .EndUpdate()
                .SelectedIndex = cmbIdx
            End With

            setMdate = True
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Fills setCmb with the days of the month named in nowDate (or today) and selects the day from
    ''' its third field; February's length comes from leapyear for the date's year.
    ''' </summary>
    Public Function setDay(ByVal setCmb As ComboBox, Optional ByVal nowDate As String = Nothing) As Boolean
        Dim ldayArr() As String = {lastDay, "29", lastDay, "30", lastDay, "30", _
                                  lastDay, lastDay, "30", lastDay, "30", lastDay}
        Dim setDayArr() As String = {"01", "02", "03", "04", "05", "06", _
                                   "07", "08", "09", "10", "11", "12", "13", _
                                    "14", "15", "16", "17", "18", "19", "20", "21", "22", "23", _
                                    "24", "25", "26", "27", "28", "29", "30", lastDay}

        Dim arr() As String
        Dim ldayNo As Integer
        Dim intI As Integer

        Try
            '該当日付をTODAYの値として取得し分割する
            If nowDate <> Nothing Then
                arr = Split(nowDate, sMark)
            Else
                arr = Split(Date.Today, sMark)
            End If

            ' Option Strict Off lets the Integer from leapyear be stored as text in the String
            ' array.
            ldayArr(1) = leapyear(CInt(arr(0)))

            With setCmb
                .BeginUpdate()
                .Items.Clear()
                ' The upper bound is the month's length minus one, e.g. month "02" in a year
                ' divisible by 4 reads 29 and adds "01" to "29".
                For intI = 0 To CDbl(ldayArr(CInt(arr(1)) - 1)) - 1
                    .Items.Add(setDayArr(intI))
                    If setDayArr(intI) = arr(2) Then
                        ldayNo = CInt(setDayArr(intI)) - 1
                    End If
                Next

                .EndUpdate()
                ' If the day field matches no item (not two digits, or beyond the month's end),
                ' ldayNo stays 0 and "01" is selected.
                .SelectedIndex = ldayNo
            End With

            setDay = True
        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Function zeroSet(ByVal inpVal As Long) As Long
        Try
            If Len(inpVal) = 0 Then
                zeroSet = 0
            Else
                zeroSet = inpVal
            End If
            Return zeroSet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 for empty or non-numeric text and the Single value otherwise, e.g. "1.5" gives 1.5
    ''' and "abc" gives 0.
    ''' </summary>
    Public Function SngzeroSet(ByVal inpVal As String) As Single
        Try
            If Len(inpVal) = 0 Or Not IsNumeric(inpVal) Then
                SngzeroSet = 0
            Else
                SngzeroSet = CSng(inpVal)
            End If
            Return SngzeroSet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Maps Nothing, an empty string or "--" to a single space and returns anything else unchanged.
    ''' </summary>
    Public Function spaceSet(ByVal inpData As String) As String
        Dim resultStr As String = Nothing

        Try
            If inpData = Nothing Or inpData = "--" Then
                resultStr = " "
            Else
                resultStr = inpData
            End If

            Return resultStr
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Sets up printing on a late-bound Excel worksheet: landscape, one page wide with as many
    ''' pages tall as needed, titleRow repeated on each page, and a centre footer of current page
    ''' over total pages using Excel's &amp;P and &amp;N codes. Zoom is set to False so the
    ''' FitToPages settings take effect.
    ''' </summary>
    Public Function printSetup(ByVal ws As Object, ByVal titleRow As String, _
                          Optional ByVal endRow As Long = 0, _
                          Optional ByVal endCol As Long = 0) As Boolean

        Try

            With ws.pageSetup
                ' A print area is set only when endRow is given; it then runs from A1 to row
                ' endRow, column endCol, so endCol must be at least 1 as well.
                If endRow <> 0 Then
                    .PrintArea = ws.Range(ws.Cells(1, 1), _
                                          ws.Cells(endRow, endCol)).Address
                End If

                '印刷向きを横に設定
                .Orientation = xlLandscape
                '印刷倍率自動に設定
                .Zoom = False
                'ブックの高さ
                .FitToPagesTall = False
                '用紙1枚に収める引きのばし設定
                .FitToPagesWide = 1


                'ヘッダーの設定
                .PrintTitleRows = titleRow
                .PrintTitleColumns = ""    '各ページに印刷する列の設定

                'フッターの設定（ページ数）
                .CenterFooter = "&P/&Nﾍﾟｰｼﾞ"
            End With

            printSetup = True

        Catch ex As Exception
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Opens the system's default mail handler with a new message to strMailAdr by starting a
    ''' mailto: URI, showing the wait cursor while the process starts.
    ''' </summary>
    Public Function runMail(ByVal strMailAdr As String) As Boolean
        Dim myProcess As Process

        Try
            'マウスポインタをビジー状態にする
            Cursor.Current = Cursors.WaitCursor

            myProcess = System.Diagnostics.Process.Start("mailto:" & strMailAdr)

            'マウスポインタを元に戻す
            Cursor.Current = Cursors.Default

            Return True
        Catch ex As Exception
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Computes a ten-cell progress bar text and a percentage from item index lngCnt out of lngMax;
    ''' returns at once when strMsg is Nothing.
    ''' </summary>
    Public Sub barDisp(Optional ByVal strMsg As String = Nothing, _
                       Optional ByVal lngCnt As Long = 0, _
                       Optional ByVal lngMax As Long = 0, _
                       Optional ByVal strEndMsg As String = Nothing)
        ' Static locals keep the last bar position and text between calls.
        Static intSeq As Integer = 0
        Static Msg As String = CStr(0)
        Dim lngCntS As Long = 0
        Dim sngPerCent As Single = 0
        Dim strBlack As String
        Dim strBlue As String
        strBlack = "□□□□□□□□□□"
        strBlue = "■■■■■■■■■■"
        Dim strRtn As String = Nothing

        Try
            If strEndMsg <> Nothing Then
            End If

            If strMsg = Nothing Then Exit Sub
            '以下進捗表示時の制御
            lngCntS = lngCnt + 1

            ' Index 0 marks the start of a new run, so the bar position resets.
            If lngCnt = 0 Then intSeq = 0
            If lngMax <> 0 Then

                If lngCnt <> lngMax Then
                    ' Uses the 1-based count, e.g. lngCnt 4 of lngMax 10 gives 5 filled and 5
                    ' empty cells and 50 percent. lngCnt must stay below lngMax, because a larger
                    ' intSeq exceeds the 10-character strings in Substring.
                    intSeq = Int((lngCntS * 10) / lngMax)
                    Msg = strBlue.Substring(0, intSeq) & strBlack.Substring(0, 10 - intSeq)
                End If

                If lngCntS <> 0 And lngMax <> 0 Then
                    sngPerCent = (lngCntS / lngMax) * 100
                End If
            End If
        Catch ex As Exception
            Throw

        End Try

    End Sub

    Public Sub barClr()
        Try
        Catch ex As Exception
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Checks that a CSV file exists and that every line has the same number of comma-separated
    ''' fields as the first, with at least two. Returns Nothing when the file passes, otherwise a
    ''' message describing the problem.
    ''' </summary>
    Public Function csvErrCheck(ByVal csvFilePath As String) As String

        Dim strErr As String = Nothing
        Dim objFSO As New Scripting.FileSystemObject
        Dim intLength As Integer = 0
        Dim objTextS As Scripting.TextStream = Nothing
        Dim strRead As String = Nothing
        Dim arr() As String
        Dim intC As Integer = 0


        Try
            If objFSO.FileExists(csvFilePath) = True Then
                objTextS = objFSO.OpenTextFile(csvFilePath, IOMode.ForReading)
                Do While objTextS.AtEndOfStream <> True
                    strRead = objTextS.ReadLine

                    ' Quotes are removed before splitting, so commas inside quoted fields count as
                    ' separators.
                    strRead = Replace(strRead, """", "")

                    arr = Split(strRead, ",")

                    ' The first line's field count becomes the reference, e.g. "a,b,c" sets UBound
                    ' 2 and a later "a,b" fails.
                    If intC = 0 Then
                        intC = UBound(arr)
                    End If


                    ' A blank line splits into one empty field (UBound 0), so any blank line also
                    ' fails the check.
                    If Not intC = UBound(arr) Or UBound(arr) <= 0 Then
                        'カラム数が異なる場合エラーをセットし処理を抜ける
                        strErr = "csvファイルの構造が不正です。"
                        Exit Do
                    End If
                Loop
                objTextS.Close()

                objTextS = Nothing
            Else
                strErr = "指定されたcsvファイルが存在しません。"
            End If

            Return strErr


        Catch ex As Exception
            Throw
        Finally
            ' Releases the COM FileSystemObject on both success and failure.
            If System.Runtime.InteropServices.Marshal.IsComObject(objFSO) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objFSO)
            objFSO = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads only the first line of the CSV file into csvArray, with quotes removed and split on
    ''' commas. Returns False when the file is empty or its first line is blank.
    ''' </summary>
    Public Function csvDataSet(ByVal csvFilePath As String, ByRef csvArray() As String) As Boolean
        Dim objFSO As New Scripting.FileSystemObject
        Dim objTextS As Scripting.TextStream = Nothing
        Dim strRead As String = Nothing
        Dim arr() As String
        Dim intC As Integer = 0

        Try
            objTextS = objFSO.OpenTextFile(csvFilePath, IOMode.ForReading)
            ' AtEndOfLine is already true at the start of an empty file or a blank first line,
            ' which is what selects the False branch.
            If objTextS.AtEndOfLine <> True Then
                csvDataSet = True

                strRead = objTextS.ReadLine

                strRead = Replace(strRead, """", "")

                arr = Split(strRead, ",")
                ReDim csvArray(UBound(arr))

                Dim listItem As String
                For intC = LBound(arr) To UBound(arr)

                    csvArray(intC) = arr(intC)

                Next
            Else
                csvDataSet = False
            End If

            objTextS.Close()

            objTextS = Nothing


        Catch ex As Exception
            Throw
        Finally
            If System.Runtime.InteropServices.Marshal.IsComObject(objFSO) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objFSO)
            objFSO = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Loads a whole CSV file into a two-dimensional array of rows by fields, removing quotes from
    ''' each field, and optionally skipping the first line as a header. Returns True once any line
    ''' has been read, so an empty file leaves the default False.
    ''' </summary>
    Public Function csvDataGet(ByVal csvFilePath As String, ByVal blnSkip As Boolean, ByRef csvArray(,) As String) As Boolean
        Dim objFSO As New Scripting.FileSystemObject
        Dim objTextS As Scripting.TextStream = Nothing
        Dim strRead As String = Nothing
        Dim arr() As String
        Dim intC As Integer = 0
        Dim intC1 As Integer = 0
        Dim lngMax As Long = 0
        Dim lngCnt As Integer = 0

        Try
            ' The row count comes from csvDataCnt, which ignores blank lines while this loop
            ' stores every line, so the file must have no blank lines. Every line also needs no
            ' more fields than the first stored line, or the row overflows.
            lngMax = csvDataCnt(csvFilePath)

            objTextS = objFSO.OpenTextFile(csvFilePath, IOMode.ForReading)
            Do While objTextS.AtEndOfStream = False

                csvDataGet = True
                strRead = objTextS.ReadLine

                lngCnt = lngCnt + 1

                If blnSkip Then
                    If lngCnt > 1 Then
                        arr = Split(strRead, ",")

                        If intC = 0 Then
                            ' With a header skipped the last row index is count minus 2, e.g. 4
                            ' lines give csvArray(2, n); a file with only a header never reaches
                            ' this ReDim, so csvArray is left as the caller passed it.
                            ReDim csvArray(lngMax - 2, UBound(arr))
                        End If

                        For intC1 = LBound(arr) To UBound(arr)

                            csvArray(intC, intC1) = Replace(arr(intC1), """", "")

                        Next
                        intC = intC + 1

                    End If
                Else
                    arr = Split(strRead, ",")

                    If intC = 0 Then
                        ReDim csvArray(lngMax - 1, UBound(arr))
                    End If

                    For intC1 = LBound(arr) To UBound(arr)

                        csvArray(intC, intC1) = Replace(arr(intC1), """", "")

                    Next
                    intC = intC + 1
                End If
            Loop
            objTextS.Close()

            objTextS = Nothing

        Catch ex As Exception
            Throw
        Finally
            If System.Runtime.InteropServices.Marshal.IsComObject(objFSO) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objFSO)
            objFSO = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Counts the non-empty lines of the file; csvDataGet uses this count to size its rows.
    ''' </summary>
    Public Function csvDataCnt(ByVal csvFilePath As String) As Long
        Dim objFSO As New Scripting.FileSystemObject
        Dim objTextS As Scripting.TextStream = Nothing
        Dim strRead As String = Nothing

        Try

            objTextS = objFSO.OpenTextFile(csvFilePath, IOMode.ForReading)
            Do While objTextS.AtEndOfStream = False
                strRead = objTextS.ReadLine

                ' An empty line equals Nothing and is not counted, but a line of spaces is.
                If strRead <> Nothing Then
                    csvDataCnt = csvDataCnt + 1
                End If

            Loop

            objTextS.Close()
            objTextS = Nothing

        Catch ex As Exception
            Throw
        Finally
            If System.Runtime.InteropServices.Marshal.IsComObject(objFSO) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objFSO)
            objFSO = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the combo from csvArray, optionally placing listItem first, and selects the first
    ''' entry.
    ''' </summary>
    Public Function cmbSet(ByVal cmbName As ComboBox, ByRef csvArray() As String, _
                           Optional ByVal listItem As String = Nothing) As Boolean
        Dim intC1 As Integer = 0

        Try
            With cmbName
                .Items.Clear()
                If listItem <> Nothing Then
                    .Items.Add(listItem)
                End If

                For intC1 = LBound(csvArray) To UBound(csvArray)
                    .Items.Add(csvArray(intC1))
                Next
                ' Selecting index 0 throws if the combo ended up with no items.
                .SelectedIndex = 0
            End With

            cmbSet = True

        Catch ex As Exception
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Returns the Shift_JIS byte length, where half-width characters take one byte and full-width
    ''' characters two, e.g. "aあ" gives 3; Nothing or an empty string gives 0.
    ''' </summary>
    Public Function ByteCnt(ByVal strChar As String) As Integer
        Dim byDat() As Byte
        Dim byCnt As Integer = 0

        Try

            If strChar <> Nothing Then
                byDat = Encoding.GetEncoding(932).GetBytes(strChar)
                byCnt = byDat.Length
            End If

            Return byCnt

        Catch ex As Exception
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Works on Shift_JIS bytes, e.g. for "abcあい" (7 bytes) a start of 4 and length 2 returns "あ",
    ''' and a start of 2 with length 0 returns "bcあい". intStart must lie between 1 and the string's
    ''' byte length, otherwise the array size or copy range becomes invalid.
    ''' </summary>
    Public Function cvCharByte(ByVal strChar As String, _
                              ByVal intStart As Integer, _
                              Optional ByVal intLength As Integer = 0) As String

        '文字列の中で指定されたバイト位置の文字列を返す
        'strChar:変換元文字列
        '引数：intStart:取り出す文字列の開始バイト数
        '引数：intLength:取り出す文字列の値の長さ
        'Shift_JIS エンコーディングでバイト単位で文字列継続

        Dim byteData() As Byte
        Dim enc As System.Text.Encoding
        Dim lngSize As Integer

        Try
            If strChar = Nothing Then
                cvCharByte = Nothing
                Exit Try
            End If

            'intLengthで0が指定された場合はリターン時に残りの文字を設定する
            '残文字数を計算
            lngSize = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(strChar) _
              - intStart + 1


            ' A length of 0, or one past the end, takes the rest of the string from intStart.
            If intLength = 0 OrElse intLength > lngSize Then
                intLength = lngSize
            End If

            Dim length As Integer = intLength

            'Shift_JISに設定
            enc = System.Text.Encoding.GetEncoding("Shift-JIS")

            ' byte配列の宣言
            byteData = CType(System.Array.CreateInstance(GetType(Byte), length), Byte())

            'バイト入力値をセットする
            Array.Copy(enc.GetBytes(strChar), intStart - 1, byteData, 0, intLength)

            'バイト文字列を文字列に変換
            Dim retStr As String = enc.GetString(byteData)

            Dim idx As Integer = 1

            '変換後の文字列数を計算
            lngSize = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(retStr) _
                    - intStart + 1

            '文字列の最後が Null 文字列の場合は取り除く
            If Microsoft.VisualBasic.Asc(Right(retStr, 1)) = 0 Then
                ' A trailing null character left in the decoded text is dropped.
                cvCharByte = retStr.Substring(0, retStr.Length - 1)
            ElseIf intLength = lngSize - 1 Then
                ' lngSize here is recomputed from the decoded text, so the last character is
                ' dropped when retStr re-encodes to exactly intStart bytes more than intLength,
                ' e.g. with intStart 1, intLength 3 and retStr taking 4 bytes.
                cvCharByte = retStr.Substring(0, retStr.Length - 1)
            Else
                cvCharByte = retStr
            End If

        Catch ex As Exception
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Sorts indexes rather than values: arrayIndex ends up listing the positions of Target in
    ''' ascending order, while Target itself is never moved. It is a comb sort with shrink factor
    ''' 1.3, and equal values keep their original index order. Target is expected to start at index
    ''' 0, since arrayIndex is sized to UBound(Target).
    ''' </summary>
    Public Function comSortAsc(ByRef Target() As Object, _
                               ByRef arrayIndex() As Long) As Boolean
        Dim lngTargetLBOund As Long = 0
        Dim lngTargetUBound As Long = 0
        '比較範囲
        Dim lngCnt As Long = 0
        Dim lngGap As Long = 0
        '交換完了
        Dim blnCheck As Boolean
        '不要のバックアップ
        Dim lngTMP As Long = 0

        Try
            lngTargetLBOund = LBound(Target)
            lngTargetUBound = UBound(Target)

            '結果列を確保し、初期化する
            ReDim arrayIndex(lngTargetUBound)

            For lngCnt = lngTargetLBOund To lngTargetUBound
                arrayIndex(lngCnt) = lngCnt
            Next

            '差比較値を計算:配列数÷1.3(この値が圧縮比)
            lngGap = lngTargetUBound - lngTargetLBOund

            blnCheck = True

            ' Stops only after a pass at gap 1 with no swaps, e.g. {30,10,20} starts with gap 2,
            ' shrinks to 1, swaps twice to {1,2,0}, then a clean pass ends it.
            Do Until lngGap <= 1 And Not blnCheck
                '差の値を変換:10と9の時は11へ以外は整数提供する
                lngGap = Int(lngGap / 1.3)
                If lngGap = 9 Or lngGap = 10 Then
                    lngGap = 11
                End If
                If lngGap < 1 Then
                    lngGap = 1
                End If

                '交換完了まで初期化
                blnCheck = False

                '比較処理
                For lngCnt = lngTargetLBOund To lngTargetUBound - lngGap

                    If Target(arrayIndex(lngCnt)) > Target(arrayIndex(lngCnt + lngGap)) Then
                        '内容が降順になっているときは交換する
                        lngTMP = arrayIndex(lngCnt)
                        arrayIndex(lngCnt) = arrayIndex(lngCnt + lngGap)
                        arrayIndex(lngCnt + lngGap) = lngTMP
                        blnCheck = True
                    ElseIf Target(arrayIndex(lngCnt)) = Target(arrayIndex(lngCnt + lngGap)) Then
                        ' Ties are ordered by original position, so a later pass never reverses
                        ' equal values.
                        If arrayIndex(lngCnt) > arrayIndex(lngCnt + lngGap) Then
                            '依頼人コードの昇順
                            lngTMP = arrayIndex(lngCnt)
                            arrayIndex(lngCnt) = arrayIndex(lngCnt + lngGap)
                            arrayIndex(lngCnt + lngGap) = lngTMP
                            blnCheck = True
                        End If
                    End If
                Next
            Loop

            comSortAsc = True

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Same index comb sort as comSortAsc, but arrayIndex lists Long values from largest to
    ''' smallest; ties still come in ascending original position, e.g. {10,30,10} gives {1,0,2}.
    ''' </summary>
    Public Function comSortDesc(ByVal Target() As Long, _
                           ByRef arrayIndex() As Long) As Boolean
        Dim lngTargetLBOund As Long = 0
        Dim lngTargetUBound As Long = 0
        '比較範囲
        Dim lngCnt As Long = 0
        Dim lngGap As Long = 0
        '交換完了
        Dim blnCheck As Boolean
        '不要のバックアップ
        Dim lngTMP As Long = 0

        Try
            lngTargetLBOund = LBound(Target)
            lngTargetUBound = UBound(Target)

            '結果列を確保し、初期化する
            ReDim arrayIndex(lngTargetUBound)

            For lngCnt = lngTargetLBOund To lngTargetUBound
                arrayIndex(lngCnt) = lngCnt
            Next

            '差比較値を計算:配列数÷1.3(この値が圧縮比)
            lngGap = lngTargetUBound - lngTargetLBOund

            blnCheck = True

            Do Until lngGap <= 1 And Not blnCheck
                '差の値を変換:10と9の時は11へ以外は整数提供する
                lngGap = Int(lngGap / 1.3)
                If lngGap = 9 Or lngGap = 10 Then
                    lngGap = 11
                End If
                If lngGap < 1 Then
                    lngGap = 1
                End If

                '交換完了まで初期化
                blnCheck = False

                '比較処理
                For lngCnt = lngTargetLBOund To lngTargetUBound - lngGap

                    ' The only difference from comSortAsc is this less-than comparison, which
                    ' moves larger values forward.
                    If Target(arrayIndex(lngCnt)) < Target(arrayIndex(lngCnt + lngGap)) Then
                        lngTMP = arrayIndex(lngCnt)
                        arrayIndex(lngCnt) = arrayIndex(lngCnt + lngGap)
                        arrayIndex(lngCnt + lngGap) = lngTMP
                        blnCheck = True
                    ElseIf Target(arrayIndex(lngCnt)) = Target(arrayIndex(lngCnt + lngGap)) Then
                        If arrayIndex(lngCnt) > arrayIndex(lngCnt + lngGap) Then
                            '依頼人コードの昇順
                            lngTMP = arrayIndex(lngCnt)
                            arrayIndex(lngCnt) = arrayIndex(lngCnt + lngGap)
                            arrayIndex(lngCnt + lngGap) = lngTMP
                            blnCheck = True
                        End If
                    End If
                Next
            Loop

            comSortDesc = True

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Removes the characters : \ / ? * [ ], the set Excel rejects in worksheet names, e.g. "a/b:c"
    ''' gives "abc"; Regex.Replace throws for a Nothing input.
    ''' </summary>
    Public Function chkItem(ByVal strItem As String) As String
        Dim tmpItem As String = Nothing

        Try
            tmpItem = System.Text.RegularExpressions.Regex.Replace( _
                                            strItem, _
                                            "[:\\/?*\[\]]", _
                                            "")

            Return tmpItem

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reports whether artemis_sys.ini exists in the application folder, adding a backslash only
    ''' when the folder path lacks one.
    ''' </summary>
    Public Function ExistINI() As Boolean
        Dim filePath As String = Nothing

        Try
            If Microsoft.VisualBasic.Right(FETCHCLS.GetAppPath, 1) = "\" Then
                filePath = FETCHCLS.GetAppPath() & "artemis_sys.ini"
            Else
                filePath = FETCHCLS.GetAppPath() & "\artemis_sys.ini"
            End If

            Return System.IO.File.Exists(filePath)
        Catch ex As Exception
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Reads the PATH key of section ARTeMiS from artemis_sys.ini and reports whether hk.mdb exists
    ''' in that folder.
    ''' </summary>
    Public Function ExistMDB() As Boolean
        Dim strDB As String = Nothing
        Dim mdbPath As String = Nothing

        Try
            ' Dir returns an empty string when nothing matches, which compares equal to Nothing
            ' below.
            strDB = IniFileRead("ARTeMiS", "PATH", "", filePathName(FETCHCLS.GetAppPath(), "artemis_sys.ini"))
            If Microsoft.VisualBasic.Right(strDB, 1) = "\" Then
                mdbPath = strDB & "hk.mdb"
            Else
                mdbPath = strDB & "\hk.mdb"
            End If

            If Microsoft.VisualBasic.Dir(mdbPath, 0) = Nothing Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Returns February's day count for setDay: 29 when yearInt is divisible by 4 and 28 otherwise.
    ''' </summary>
    Public Function leapyear(ByVal yearInt As Integer) As Integer
        Try
            If yearInt Mod 4 = 0 Then
                leapyear = 29
            ElseIf yearInt Mod 100 = 0 Then
                leapyear = 28
            ElseIf yearInt Mod 400 = 0 Then
                leapyear = 29
            Else
                leapyear = 28
            End If

            Return leapyear
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs FETCHCLS.mdbOpt on the application folder with the wait cursor showing; any failure or
    ''' exception goes to errProc, which ends the application, so a return always yields True.
    ''' </summary>
    Public Function dbOpt() As Boolean
        Dim strDbPath As String = Nothing

        Try
            Cursor.Current = Cursors.WaitCursor
            strDbPath = FETCHCLS.GetAppPath()

            If strDbPath <> Nothing Then
                If Not FETCHCLS.mdbOpt(strDbPath) Then
                    errProc("COMMONMDL-dbOp", "データベース最適化に失敗しました")
                End If
            End If

            dbOpt = True
        Catch ex As Exception
            errProc("COMMONMDL-dbOpt", ex.ToString)
        Finally
            Cursor.Current = Cursors.Default
        End Try

    End Function

    ''' <summary>
    ''' Sets printFlag on the shared records from the checkboxes of the ListView on the current
    ''' yubinTab page. With nothing checked every record gets "*", otherwise only records whose list
    ''' item at the same position is checked.
    ''' </summary>
    Public Sub flagSet()
        Dim tabList As ListView

        Dim blnCheck As Boolean = False
        Dim lngIdx As Integer = 0

        Try
            Cursor.Current = Cursors.WaitCursor

            ' Page 2 uses yubinView, page 3 kanriView and every other page rirekiView.
            If frmpayMent.yubinTab.SelectedIndex = 2 Then
                tabList = frmpayMent.yubinView
            ElseIf frmpayMent.yubinTab.SelectedIndex = 3 Then
                tabList = frmpayMent.kanriView
            Else
                tabList = frmpayMent.rirekiView
            End If

            If tabList.SelectedItems.Count >= 0 Then

                ' Finds whether at least one item is checked, which chooses between flagging all
                ' records and flagging only checked ones.
                For lngIdx = 0 To tabList.Items.Count - 1
                    If tabList.Items(lngIdx).Checked = True Then
                        blnCheck = True
                        Exit For
                    End If
                Next


                ' Pages up to 3 update 依頼人Array and later pages 送付履歴Array; every flag is cleared
                ' to a space before any "*" is set.
                If frmpayMent.yubinTab.SelectedIndex <= 3 Then
                    For lngIdx = 0 To 依頼人Array.Count - 1
                        依頼人Array(lngIdx).printFlag = " "
                    Next

                    If blnCheck = False Then
                        For lngIdx = 0 To 依頼人Array.Count - 1
                            依頼人Array(lngIdx).printFlag = "*"
                        Next
                    Else
                        For lngIdx = 0 To 依頼人Array.Count - 1
                            ' Records and list items are matched by position, so the list must
                            ' show the records in array order and have at least as many items as
                            ' the array.
                            If tabList.Items(lngIdx).Checked = True Then
                                依頼人Array(lngIdx).printFlag = "*"
                            End If
                        Next
                    End If

                Else
                    For lngIdx = 0 To 送付履歴Array.Count - 1
                        送付履歴Array(lngIdx).printFlag = " "
                    Next

                    If blnCheck = False Then
                        For lngIdx = 0 To 送付履歴Array.Count - 1
                            送付履歴Array(lngIdx).printFlag = "*"
                        Next
                    Else
                        For lngIdx = 0 To 送付履歴Array.Count - 1

                            If tabList.Items(lngIdx).Checked = True Then
                                送付履歴Array(lngIdx).printFlag = "*"
                            End If

                        Next
                    End If
                End If


            End If

            Cursor.Current = Cursors.Default
        Catch ex As Exception
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when any record after position i has printFlag "*", e.g. i = 2 checks from
    ''' index 3 on; the parameter hides the module-level list of the same name, so only the list
    ''' passed in is scanned.
    ''' </summary>
    Public Function nextDataCheck(ByVal i As Integer, ByRef 依頼人Array As ArrayList) As Boolean
        Dim lngCnt As Integer = 0

        Try
            For lngCnt = i + 1 To 依頼人Array.Count - 1
                If 依頼人Array(lngCnt).printFlag = "*" Then
                    nextDataCheck = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            Throw
        End Try

    End Function

End Module
End Namespace
