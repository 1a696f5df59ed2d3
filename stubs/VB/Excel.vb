' スタブ: Excel.Application (COM) の代わり。CreateObject("Excel.Application") が ProgId でこのクラスを作る。
' プログラムが書くセル・書式・ページ設定だけを持ち、Visible = True で表を SpreadsheetML (Excel 2003 XML) の
' ファイルに書き出して、その場所を標準出力に知らせる。呼ばれるメンバーだけを持つ。
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text

Namespace Excel

    <ProgId("Excel.Application")>
    Public Class Application

        Private Shared bookNo As Integer
        Private sheets As New Dictionary(Of String, Worksheet)(StringComparer.OrdinalIgnoreCase)
        Private bookName As String
        Private blnVisible As Boolean

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return New Workbooks(Me)
            End Get
        End Property

        ''' <summary>
        ''' Each Add clears the sheet map and makes Sheet1 to Sheet3 anew, so the previous book's
        ''' cells are lost. Excel instead opens a further workbook beside those already open, and
        ''' its Workbooks.Add returns that Workbook, where this Add returns nothing.
        ''' </summary>
        Friend Sub AddBook()
            bookNo += 1
            bookName = "Book" & bookNo
            sheets.Clear()
            For i As Integer = 1 To 3
                sheets.Add("Sheet" & i, New Worksheet("Sheet" & i))
            Next
        End Sub

        Public ReadOnly Property Worksheets(ByVal Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then Return sheets(CStr(Index))
                Dim list As New List(Of Worksheet)(sheets.Values)
                Return list(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>表示にすると、ブックをマイドキュメントに書き出す。</summary>
        Public Property Visible As Boolean
            Get
                Return blnVisible
            End Get
            Set(ByVal value As Boolean)
                blnVisible = value
                If value AndAlso bookName IsNot Nothing Then Save()
            End Set
        End Property

        Private Sub Save()
            Dim dir As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            If dir = "" Then dir = Path.GetTempPath()
            Directory.CreateDirectory(dir)
            Dim file As String = Path.Combine(dir, bookName & "_" & Date.Now.ToString("yyyyMMddHHmmss") & ".xml")
            Dim sb As New StringBuilder
            Dim styles As New List(Of String)
            Dim body As New StringBuilder
            For Each ws As Worksheet In sheets.Values
                If ws.CellCount > 0 Then ws.Write(body, styles)
            Next
            sb.AppendLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            sb.AppendLine("<?mso-application progid=""Excel.Sheet""?>")
            sb.AppendLine("<Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:x=""urn:schemas-microsoft-com:office:excel"">")
            sb.AppendLine("<Styles>")
            For i As Integer = 0 To styles.Count - 1
                sb.AppendLine("<Style ss:ID=""s" & i & """>" & styles(i) & "</Style>")
            Next
            sb.AppendLine("</Styles>")
            sb.Append(body)
            sb.AppendLine("</Workbook>")
            IO.File.WriteAllText(file, sb.ToString, New UTF8Encoding(False))
            Console.WriteLine("Excel: " & file)
        End Sub
    End Class

    Public Class Workbooks
        Private app As Application

        Friend Sub New(ByVal app As Application)
            Me.app = app
        End Sub

        Public Sub Add()
            app.AddBook()
        End Sub
    End Class

    ''' <summary>セル一つの値と書式。</summary>
    Friend Class Cell
        Public Value As Object
        Public NumberFormat As String
        Public HorizontalAlignment As Integer
        Public FontSize As Double
        Public Borders As New List(Of Integer)
        Public MergeAcross As Integer
    End Class

    Public Class Worksheet

        Private ReadOnly sheetName As String
        Friend ReadOnly cellMap As New SortedDictionary(Of Long, Cell)
        Friend ReadOnly Widths As New SortedDictionary(Of Integer, Double)
        Private ReadOnly setup As New PageSetup

        Friend Sub New(ByVal name As String)
            sheetName = name
        End Sub

        Friend Function GetCell(ByVal r As Integer, ByVal c As Integer) As Cell
            Dim key As Long = CLng(r) * 100000 + c
            If Not cellMap.ContainsKey(key) Then cellMap(key) = New Cell
            Return cellMap(key)
        End Function

        Friend ReadOnly Property CellCount As Integer
            Get
                Return cellMap.Count
            End Get
        End Property

        Public Sub [Select]()
        End Sub

        Public ReadOnly Property Cells(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
            Get
                Return New Range(Me, RowIndex, ColumnIndex, RowIndex, ColumnIndex)
            End Get
        End Property

        Public ReadOnly Property Range(ByVal Cell1 As Range, ByVal Cell2 As Range) As Range
            Get
                Return New Range(Me, Cell1.Row1, Cell1.Col1, Cell2.Row2, Cell2.Col2)
            End Get
        End Property

        ''' <summary>列 ("A" など) の全行。</summary>
        Public ReadOnly Property Columns(ByVal Index As String) As Range
            Get
                Dim c As Integer = 0
                For Each ch As Char In Index.ToUpper
                    c = c * 26 + (AscW(ch) - AscW("A"c) + 1)
                Next
                Return New Range(Me, 1, c, 1048576, c)
            End Get
        End Property

        ''' <summary>
        ''' The range always starts at A1, and is A1 alone when there are no cells, while Excel's
        ''' UsedRange starts at the first used row and column. Reading Value or a format of any
        ''' Range also creates its top-left cell through GetCell, which widens this range.
        ''' </summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Dim r2 As Integer = 1, c2 As Integer = 1
                For Each key As Long In cellMap.Keys
                    r2 = Math.Max(r2, CInt(key \ 100000))
                    c2 = Math.Max(c2, CInt(key Mod 100000))
                Next
                Return New Range(Me, 1, 1, r2, c2)
            End Get
        End Property

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return setup
            End Get
        End Property

        Private Shared Function Esc(ByVal s As String) As String
            Return SecurityElement.Escape(s)
        End Function

        Private Shared Function StyleId(ByVal c As Cell, ByVal styles As List(Of String)) As Integer
            Dim sb As New StringBuilder
            Select Case c.HorizontalAlignment
                Case -4108 : sb.Append("<Alignment ss:Horizontal=""Center""/>")
                Case -4152 : sb.Append("<Alignment ss:Horizontal=""Right""/>")
                Case -4131 : sb.Append("<Alignment ss:Horizontal=""Left""/>")
            End Select
            If c.Borders.Count > 0 Then
                sb.Append("<Borders>")
                For Each b As Integer In c.Borders
                    sb.Append("<Border ss:Position=""" & Choose(b - 6, "Left", "Top", "Bottom", "Right") & """ ss:LineStyle=""Continuous"" ss:Weight=""1""/>")
                Next
                sb.Append("</Borders>")
            End If
            If c.FontSize > 0 Then sb.Append("<Font ss:Size=""" & c.FontSize & """/>")
            If c.NumberFormat IsNot Nothing Then sb.Append("<NumberFormat ss:Format=""" & Esc(c.NumberFormat) & """/>")
            Dim i As Integer = styles.IndexOf(sb.ToString)
            If i < 0 Then
                styles.Add(sb.ToString)
                i = styles.Count - 1
            End If
            Return i
        End Function

        Friend Sub Write(ByVal sb As StringBuilder, ByVal styles As List(Of String))
            sb.AppendLine("<Worksheet ss:Name=""" & Esc(sheetName) & """>")
            If setup.PrintTitleRows <> "" Then
                Dim rows() As String = setup.PrintTitleRows.Replace("$", "").Split(":"c)
                sb.AppendLine("<Names><NamedRange ss:Name=""Print_Titles"" ss:RefersTo=""=" & Esc(sheetName) & "!R" & rows(0) & ":R" & rows(1) & """/></Names>")
            End If
            sb.AppendLine("<Table>")
            For Each w As KeyValuePair(Of Integer, Double) In Widths
                ' 列幅 (文字数) をポイントにする
                sb.AppendLine("<Column ss:Index=""" & w.Key & """ ss:Width=""" & Math.Round(w.Value * 5.25 + 3.75, 2) & """/>")
            Next
            Dim lastRow As Integer = 0
            For Each kv As KeyValuePair(Of Long, Cell) In cellMap
                Dim r As Integer = CInt(kv.Key \ 100000), c As Integer = CInt(kv.Key Mod 100000)
                If r <> lastRow Then
                    If lastRow > 0 Then sb.AppendLine("</Row>")
                    sb.Append("<Row ss:Index=""" & r & """>")
                    lastRow = r
                End If
                sb.Append("<Cell ss:Index=""" & c & """ ss:StyleID=""s" & StyleId(kv.Value, styles) & """")
                If kv.Value.MergeAcross > 0 Then sb.Append(" ss:MergeAcross=""" & kv.Value.MergeAcross & """")
                sb.Append(">")
                Dim v As Object = kv.Value.Value
                If v IsNot Nothing Then
                    Dim isNum As Boolean = kv.Value.NumberFormat <> "@" AndAlso (TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Double)
                    sb.Append("<Data ss:Type=""" & If(isNum, "Number", "String") & """>" & Esc(CStr(v)) & "</Data>")
                End If
                sb.Append("</Cell>")
            Next
            If lastRow > 0 Then sb.AppendLine("</Row>")
            sb.AppendLine("</Table>")
            sb.Append("<WorksheetOptions xmlns=""urn:schemas-microsoft-com:office:excel""><PageSetup>")
            sb.Append("<Layout x:Orientation=""" & If(setup.Orientation = 2, "Landscape", "Portrait") & """/>")
            If setup.CenterFooter <> "" Then sb.Append("<Footer x:Data=""&amp;C" & Esc(setup.CenterFooter) & """/>")
            sb.Append("</PageSetup>")
            If setup.FitToPagesWide IsNot Nothing AndAlso setup.Zoom IsNot Nothing AndAlso Not CBool(setup.Zoom) Then
                sb.Append("<FitToPage/><Print><FitWidth>" & CInt(setup.FitToPagesWide) & "</FitWidth><FitHeight>" & CInt(setup.FitToPagesTall) & "</FitHeight></Print>")
            End If
            sb.AppendLine("</WorksheetOptions>")
            sb.AppendLine("</Worksheet>")
        End Sub
    End Class

    ''' <summary>セルの矩形。書式を設定すると範囲のすべてのセルに付く。</summary>
    Public Class Range

        Private ReadOnly ws As Worksheet
        Friend ReadOnly Row1, Col1, Row2, Col2 As Integer

        Friend Sub New(ByVal ws As Worksheet, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
            Me.ws = ws
            Row1 = r1 : Col1 = c1 : Row2 = r2 : Col2 = c2
        End Sub

        ''' <summary>範囲のすべてのセルに apply を行う。</summary>
        Friend Sub ForAll(ByVal apply As Action(Of Cell))
            For r As Integer = Row1 To Row2
                For c As Integer = Col1 To Col2
                    apply(ws.GetCell(r, c))
                Next
            Next
        End Sub

        ''' <summary>
        ''' The getter returns only the top-left value, where Excel returns a two-dimensional array
        ''' for a range of several cells.
        ''' </summary>
        Public Property Value As Object
            Get
                Return ws.GetCell(Row1, Col1).Value
            End Get
            Set(ByVal v As Object)
                ForAll(Sub(c) c.Value = v)
            End Set
        End Property

        Public Property NumberFormat As String
            Get
                ' This reads the top-left cell only, where Excel gives Null when the cells'
                ' formats differ.
                Return ws.GetCell(Row1, Col1).NumberFormat
            End Get
            Set(ByVal v As String)
                ForAll(Sub(c) c.NumberFormat = v)
            End Set
        End Property

        Public Property HorizontalAlignment As Integer
            Get
                Return ws.GetCell(Row1, Col1).HorizontalAlignment
            End Get
            Set(ByVal v As Integer)
                ForAll(Sub(c) c.HorizontalAlignment = v)
            End Set
        End Property

        Public Property MergeCells As Boolean
            Get
                Return ws.GetCell(Row1, Col1).MergeAcross > 0
            End Get
            Set(ByVal v As Boolean)
                ' Only the top-left cell records a span, and only across columns, so rows beyond
                ' the first are not merged and the other cells keep their values. Excel merges the
                ' whole rectangle and keeps only the top-left value.
                ws.GetCell(Row1, Col1).MergeAcross = If(v, Col2 - Col1, 0)
            End Set
        End Property

        Public Property ColumnWidth As Double
            Get
                Return If(ws.Widths.ContainsKey(Col1), ws.Widths(Col1), 8.38)
            End Get
            Set(ByVal v As Double)
                For c As Integer = Col1 To Col2
                    ws.Widths(c) = v
                Next
            End Set
        End Property

        Public ReadOnly Property Borders(ByVal Index As Integer) As Border
            Get
                Return New Border(Me, Index)
            End Get
        End Property

        Friend Sub SetBorder(ByVal index As Integer)
            For r As Integer = Row1 To Row2
                For c As Integer = Col1 To Col2
                    ' 7 左, 8 上, 9 下, 10 右 の辺にあるセルだけ
                    If (index = 7 AndAlso c = Col1) OrElse (index = 8 AndAlso r = Row1) OrElse _
                       (index = 9 AndAlso r = Row2) OrElse (index = 10 AndAlso c = Col2) Then
                        Dim cl As Cell = ws.GetCell(r, c)
                        If Not cl.Borders.Contains(index) Then cl.Borders.Add(index)
                    End If
                Next
            Next
        End Sub

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        ''' <summary>"$A$1:$H$10" の形の番地。</summary>
        Public ReadOnly Property Address As String
            Get
                Return Name(Row1, Col1) & If(Row1 = Row2 AndAlso Col1 = Col2, "", ":" & Name(Row2, Col2))
            End Get
        End Property

        Private Shared Function Name(ByVal r As Integer, ByVal c As Integer) As String
            Dim s As String = ""
            Do While c > 0
                s = ChrW(AscW("A"c) + (c - 1) Mod 26) & s
                c = (c - 1) \ 26
            Loop
            Return "$" & s & "$" & r
        End Function

        Public Sub [Select]()
        End Sub
    End Class

    Public Class Border
        Private ReadOnly rng As Range
        Private ReadOnly index As Integer
        Private style As Integer

        Friend Sub New(ByVal rng As Range, ByVal index As Integer)
            Me.rng = rng
            Me.index = index
        End Sub

        ''' <summary>1 (実線) を設定すると辺に線を引く。</summary>
        Public Property LineStyle As Integer
            Get
                ' Each Borders call makes a new Border, so this reads 0 until it is set on the
                ' same object, where Excel returns the edge's current style.
                Return style
            End Get
            Set(ByVal v As Integer)
                style = v
                ' Only 1, Excel's xlContinuous, draws a line. Any other value, xlNone included,
                ' leaves the cells' borders as they were.
                If v = 1 Then rng.SetBorder(index)
            End Set
        End Property
    End Class

    Public Class Font
        Private ReadOnly rng As Range
        Private fontSize As Double

        Friend Sub New(ByVal rng As Range)
            Me.rng = rng
        End Sub

        Public Property Size As Double
            Get
                ' Every Range.Font call gives a new Font, so this reads 0 unless it was set on the
                ' same object, where Excel reads the cells' size.
                Return fontSize
            End Get
            Set(ByVal v As Double)
                fontSize = v
                rng.ForAll(Sub(c) c.FontSize = v)
            End Set
        End Property
    End Class

    Public Class PageSetup
        ''' <summary>
        ''' PrintArea and PrintTitleColumns are stored, but Write never outputs them, so unlike in
        ''' Excel they change nothing.
        ''' </summary>
        Public Property PrintArea As String
        Public Property Orientation As Integer
        Public Property Zoom As Object
        Public Property FitToPagesTall As Object
        Public Property FitToPagesWide As Object
        Public Property PrintTitleRows As String
        Public Property PrintTitleColumns As String
        Public Property CenterFooter As String
    End Class

End Namespace
