' スタブ (DAO.vb の続き): DAO の QueryDef / Parameter。Database.CreateQueryDef で作り、パラメータを値として SQLite に渡す。
Imports System.Collections.Generic

Namespace DAO

    Partial Public Class Database
        Public Function CreateQueryDef(Optional ByVal Name As String = "", Optional ByVal SQLText As String = "") As QueryDef
            Return New QueryDef(Me, SQLText)
        End Function

        Friend Sub Execute(ByVal Query As String, ByVal params As Dictionary(Of String, Parameter))
            Using cmd = Command(Query)
                For Each p As KeyValuePair(Of String, Parameter) In params
                    cmd.Parameters.AddWithValue("@" & p.Key, p.Value.Value)
                Next
                cmd.ExecuteNonQuery()
            End Using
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

        Public ReadOnly Property Parameters(ByVal Name As String) As Parameter
            Get
                If Not params.ContainsKey(Name) Then params(Name) = New Parameter
                Return params(Name)
            End Get
        End Property

        Public Sub Execute(Optional ByVal Options As Object = Nothing)
            Dim parts() As String = sqlText.Split("'"c)
            For i As Integer = 0 To parts.Length - 1 Step 2
                For Each name As String In params.Keys
                    parts(i) = Text.RegularExpressions.Regex.Replace(parts(i), "(?<![\w@])" & Text.RegularExpressions.Regex.Escape(name) & "(?!\w)", "@" & name)
                Next
            Next
            db.Execute(String.Join("'", parts), params)
        End Sub
    End Class

    Public Class Parameter
        Public Value As Object
    End Class

End Namespace
