' スタブ: Microsoft DAO (Access データベースエンジン) の代わり。
' pay.mdb と名付けられた SQLite ファイルを Mono.Data.Sqlite で開き、プログラムの Access SQL をそのまま実行する。
' Access の left() は SQLite の関数として登録する。QueryDef のパラメータは SQLite のパラメータとして渡す。パスワード引数は使わない。
Imports System.Collections.Generic
Imports Mono.Data.Sqlite

Namespace DAO

    ''' <summary>
    ''' データベースを開き、開いているデータベースにまとめてトランザクションをかける。
    ''' </summary>
    Public Class DBEngine
        Private ReadOnly openDbs As New List(Of Database)

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(LeftFunction))
        End Sub

        Friend Shared Function LocalPath(ByVal path As String) As String
            If IO.Path.DirectorySeparatorChar = "/"c Then Return path.Replace("\"c, "/"c)
            Return path
        End Function

        ''' <summary>
        ''' Options, ReadOnly and Connect are ignored here. In DAO, a True ReadOnly opens the
        ''' database read-only.
        ''' </summary>
        Public Function OpenDatabase(ByVal Name As String, Optional ByVal Options As Object = Nothing, _
                                     Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Connect As Object = Nothing) As Database
            Dim file As String = LocalPath(Name)
            If Not IO.File.Exists(file) Then
                Throw New IO.FileNotFoundException("データベースが見つかりません: " & Name, Name)
            End If
            Dim db As New Database(Me, file)
            openDbs.Add(db)
            Return db
        End Function

        Friend Sub Closed(ByVal db As Database)
            openDbs.Remove(db)
        End Sub

        Public Sub BeginTrans()
            For Each db In openDbs
                db.Begin()
            Next
        End Sub

        Public Sub CommitTrans()
            EndTrans(True, "CommitTrans")
        End Sub

        Public Sub Rollback()
            EndTrans(False, "Rollback")
        End Sub

        Private Sub EndTrans(ByVal commit As Boolean, ByVal name As String)
            Dim done As Boolean = False
            For Each db In openDbs
                done = db.Finish(commit) Or done
            Next
            If Not done Then Throw New InvalidOperationException("BeginTrans なしで " & name & " が呼ばれました")
        End Sub

        ''' <summary>
        ''' 元のファイルを詰めて新しいファイルに書き出す。書き出し先があれば DAO と同じく失敗する。
        ''' </summary>
        Public Sub CompactDatabase(ByVal SrcName As String, ByVal DstName As String, Optional ByVal DstLocale As Object = Nothing, _
                                   Optional ByVal Options As Object = Nothing, Optional ByVal SrcLocale As Object = Nothing)
            Dim dst As String = LocalPath(DstName)
            If IO.File.Exists(dst) Then Throw New IO.IOException("ファイルが既に存在します: " & DstName)
            Dim db = OpenDatabase(SrcName)
            Try
                db.Execute("vacuum into '" & dst.Replace("'", "''") & "'")
            Finally
                db.Close()
            End Try
        End Sub
    End Class

    Public Class Database
        Private ReadOnly engine As DBEngine
        Private conn As SqliteConnection
        Private trans As SqliteTransaction

        Friend Sub New(ByVal engine As DBEngine, ByVal file As String)
            Me.engine = engine
            conn = New SqliteConnection("Data Source=" & file & ";Version=3")
            conn.Open()
        End Sub

        ''' <summary>
        ''' 遅延ロックで始める (Jet と同じく、書き込むまで他の接続を待たせない)。
        ''' </summary>
        Friend Sub Begin()
            If trans Is Nothing Then trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
        End Sub

        Friend Function Finish(ByVal commit As Boolean) As Boolean
            If trans Is Nothing Then Return False
            If commit Then trans.Commit() Else trans.Rollback()
            trans = Nothing
            Return True
        End Function

        ''' <summary>
        ''' SQL の文字列リテラルの外の部分だけを edit で書き換える。
        ''' </summary>
        Friend Shared Function OutsideLiterals(ByVal sql As String, ByVal edit As Func(Of String, String)) As String
            Dim parts() As String = sql.Split("'"c)
            For i As Integer = 0 To parts.Length - 1 Step 2
                parts(i) = edit(parts(i))
            Next
            Return String.Join("'", parts)
        End Function

        ''' <summary>
        ''' SQLite では left はキーワードなので、文字列リテラルの外の left( を "left"( にする。
        ''' params があれば @名前 のパラメータとして渡す。
        ''' </summary>
        Private Function Command(ByVal sql As String, Optional ByVal params As Dictionary(Of String, Parameter) = Nothing) As SqliteCommand
            Dim cmd = conn.CreateCommand()
            cmd.CommandText = OutsideLiterals(sql, Function(part) Text.RegularExpressions.Regex.Replace(part, "\bleft\s*\(", """left""(", _
                                                                                                      Text.RegularExpressions.RegexOptions.IgnoreCase))
            cmd.Transaction = trans
            If params IsNot Nothing Then
                For Each p As KeyValuePair(Of String, Parameter) In params
                    cmd.Parameters.AddWithValue("@" & p.Key, p.Value.Value)
                Next
            End If
            Return cmd
        End Function

        ''' <summary>
        ''' Name is always run as SQL, and Type, Options and LockEdit are ignored. DAO also accepts
        ''' a table name here. All rows are read up front, and the result cannot be edited.
        ''' </summary>
        Public Function OpenRecordset(ByVal Name As String, Optional ByVal Type As Object = Nothing, _
                                      Optional ByVal Options As Object = Nothing, Optional ByVal LockEdit As Object = Nothing) As Recordset
            Dim table As New DataTable
            Using cmd = Command(Name), reader = cmd.ExecuteReader()
                table.Load(reader)
            End Using
            Return New Recordset(table)
        End Function

        Public Sub Execute(ByVal Query As String, Optional ByVal Options As Object = Nothing)
            Run(Query, Nothing)
        End Sub

        Friend Sub Run(ByVal sql As String, ByVal params As Dictionary(Of String, Parameter))
            Using cmd = Command(sql, params)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Name is ignored. In DAO, a non-empty name saves the query in the database.
        ''' </summary>
        Public Function CreateQueryDef(Optional ByVal Name As String = "", Optional ByVal SQLText As String = "") As QueryDef
            Return New QueryDef(Me, SQLText)
        End Function

        ''' <summary>
        ''' 表の一覧。SQLite の内部表は Attributes がゼロでない (DAO のシステムオブジェクトと同じ扱い)。
        ''' </summary>
        Public ReadOnly Property TableDefs As List(Of TableDef)
            Get
                Dim defs As New List(Of TableDef)
                With OpenRecordset("select name from sqlite_master where type = 'table'")
                    Do Until .EOF
                        Dim def As New TableDef
                        def.Name = .Fields("name").Value
                        If def.Name.StartsWith("sqlite_") Then def.Attributes = &H80000002
                        defs.Add(def)
                        .MoveNext()
                    Loop
                End With
                Return defs
            End Get
        End Property

        Public Sub Close()
            If trans IsNot Nothing Then Finish(False)
            If conn IsNot Nothing Then
                conn.Close()
                conn.Dispose()
                conn = Nothing
            End If
            engine.Closed(Me)
        End Sub
    End Class

    Public Class TableDef
        Public Name As String
        Public Attributes As Integer
    End Class

    ''' <summary>
    ''' 開いた時点で結果行をすべて読み込んだ前方へ進むレコードセット。
    ''' </summary>
    Public Class Recordset
        Private ReadOnly table As DataTable
        Private position As Integer

        Friend Sub New(ByVal table As DataTable)
            Me.table = table
        End Sub

        ''' <summary>
        ''' The full row count is available at once. In DAO, a dynaset reports only the rows visited
        ''' so far until MoveLast.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                Return table.Rows.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return position >= table.Rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            position = 0
        End Sub

        Public Sub MoveNext()
            position += 1
        End Sub

        Public ReadOnly Property Fields(ByVal Name As String) As Field
            Get
                If EOF Then Throw New InvalidOperationException("現在のレコードがありません")
                Return New Field(table.Rows(position)(Name))
            End Get
        End Property

        ''' <summary>
        ''' The body is empty, so the recordset stays usable after Close. In DAO, using a closed
        ''' recordset raises an error.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class Field
        Public ReadOnly Value As Object

        Friend Sub New(ByVal value As Object)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' パラメータ付きのクエリ。SQL の中のパラメータ名 (文字列リテラルの外) を値に結び付けて実行する。
    ''' </summary>
    Public Class QueryDef
        Private ReadOnly db As Database
        Private ReadOnly sqlText As String
        Private ReadOnly params As New Dictionary(Of String, Parameter)

        Friend Sub New(ByVal db As Database, ByVal sql As String)
            Me.db = db
            sqlText = sql
        End Sub

        ''' <summary>
        ''' Any name is created the first time it is asked for. In DAO, a name the query does not
        ''' declare raises an error.
        ''' </summary>
        Public ReadOnly Property Parameters(ByVal Name As String) As Parameter
            Get
                If Not params.ContainsKey(Name) Then params(Name) = New Parameter
                Return params(Name)
            End Get
        End Property

        Public Sub Execute(Optional ByVal Options As Object = Nothing)
            db.Run(Database.OutsideLiterals(sqlText, Function(part)
                                                         For Each name As String In params.Keys
                                                             part = Text.RegularExpressions.Regex.Replace(part, "(?<![\w@])" & Text.RegularExpressions.Regex.Escape(name) & "(?!\w)", "@" & name)
                                                         Next
                                                         Return part
                                                     End Function), params)
        End Sub
    End Class

    Public Class Parameter
        Public Value As Object
    End Class

    ''' <summary>
    ''' Access の left(文字列, 文字数)。
    ''' </summary>
    <SqliteFunction(Name:="left", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class LeftFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
            Return Microsoft.VisualBasic.Left(CStr(args(0)), CInt(args(1)))
        End Function
    End Class
End Namespace
