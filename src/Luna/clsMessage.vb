' Translates program messages through one shared clsMessageTable, loaded on first use from
' MessageTable.msgx in the startup folder and set to the UI culture. If loading fails, the table
' is Nothing and every Text overload returns the source text.
Imports System.IO

Namespace Luna
Public Class clsMessage

    'メッセージテーブルのカレントカルチャを設定する
    Public Shared Sub ChangeCulture(ByVal cur As String)
        If cls_msg_table Is Nothing = False Then
            cls_msg_table.DefaultCulture = cur
        End If
    End Sub
    '文字列書き換え
    Public Overloads Shared Function Text(ByVal src As String) As String
        If cls_msg_table Is Nothing = False Then
            Return cls_msg_table.Text(src)
        Else
            Return src
        End If
    End Function

    '文字列書き換え（\nを改行に変換する）
    Public Overloads Shared Function Text(ByVal src As String, ByVal newline As Boolean) As String
        Dim msg As String = Text(src)
        If newline Then
            ' Turns the two characters backslash and n into a line break.
            Return msg.Replace("\n", vbCrLf)
        End If
        Return msg
    End Function
    '書き換えられなかった時は、prefixの文字数分だけ先頭を取り除く
    Public Overloads Shared Function Text(ByVal src As String, ByVal prefix As Integer, ByVal newline As Boolean) As String
        Dim msg As String = Text(src)

        ' Only untranslated text loses its prefix; e.g. prefix 3 turns an untranslated "ab_Close"
        ' into "Close".
        If src = msg AndAlso prefix > 0 Then
            msg = msg.Remove(0, prefix)
        End If
        If newline Then
            Return msg.Replace("\n", vbCrLf)
        End If
        Return msg
    End Function

    'オブジェクトの作成（メッセージテーブルを読み込む）
    Shared Sub New()
        Dim fn As String = _
        IO.Path.Combine(Application.StartupPath, "MessageTable.msgx")
        cls_msg_table = New clsMessageTable
        If cls_msg_table.Load(fn) Then
            ChangeCulture(My.Application.UICulture.Name)
        Else
            cls_msg_table = Nothing
        End If
    End Sub
    Private Shared cls_msg_table As clsMessageTable = Nothing


End Class
End Namespace
