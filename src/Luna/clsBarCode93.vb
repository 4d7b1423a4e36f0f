Option Strict On
Namespace Luna
''' <summary>
''' CODE93 のパターン作成(公開規格)。パターンの数字はモジュール幅で、バーとスペースを交互に(バーから)並べる。
''' </summary>
Public Class clsBarCode93
    ''' <summary>値 0～42 の文字(43～46 はシフト文字)</summary>
    Private Const CHARS As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%"
    ''' <summary>
    ''' Indexed by value 0 to 46, where 43 to 46 are the four shift characters. Each six-digit
    ''' pattern sums to 9 modules; for example, "131112" is 1+3+1+1+1+2.
    ''' </summary>
    Private Shared ReadOnly PATTERNS() As String = { _
        "131112", "111213", "111312", "111411", "121113", "121212", "121311", "111114", "131211", "141111", _
        "211113", "211212", "211311", "221112", "221211", "231111", "112113", "112212", "112311", "122112", _
        "132111", "111123", "111222", "111321", "121122", "131121", "212112", "212211", "211122", "211221", _
        "221121", "222111", "112122", "112221", "122121", "123111", "121131", "311112", "311211", "321111", _
        "112131", "113121", "211131", "121221", "312111", "311121", "122211"}
    ''' <summary>
    ''' The same pattern is placed before the data and after the check characters.
    ''' </summary>
    Private Const START_STOP As String = "111141"

    ''' <summary>
    ''' スタート、データ、チェック文字 C・K、ストップのパターン。フルASCII はシフト文字で表す。表せない文字があれば ""。
    ''' </summary>
    Public Shared Function MakePattern(ByVal msg As String) As String
        ' Empty input yields an empty list, and a character with no mapping yields Nothing. Both
        ' give "".
        Dim vals As List(Of Integer) = to_values(msg)
        If vals Is Nothing OrElse vals.Count = 0 Then Return ""
        ' Appends C and then K after the data, so both get patterns in the loop below.
        add_check(vals)
        Dim sb As New System.Text.StringBuilder(START_STOP)
        For Each v As Integer In vals
            sb.Append(PATTERNS(v))
        Next
        sb.Append(START_STOP)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' プリンター送信用: データにチェック文字 C・K を付けた文字列。表せない文字があれば元のまま。
    ''' </summary>
    Public Shared Function MakeCmmText(ByVal txt As String) As String
        Dim vals As List(Of Integer) = to_values(txt)
        If vals Is Nothing OrElse vals.Count = 0 Then Return txt
        ' n marks where the data ends, so the loop below visits only the two check values.
        Dim n As Integer = vals.Count
        add_check(vals)
        ' シフト文字の付いたチェック文字はプリンター側で作るので、基本文字のときだけ付ける
        Dim sb As New System.Text.StringBuilder(txt)
        For i As Integer = n To vals.Count - 1
            ' If either C or K is a shift value, neither is appended; C is not kept alone.
            If vals(i) > 42 Then Return txt
            sb.Append(CHARS(vals(i)))
        Next
        Return sb.ToString
    End Function

    Private Shared Sub add_check(ByVal vals As List(Of Integer))
        ' Worked example for "AB", values [10,11]. For C the weights from the right are 1,2, so
        ' 11+20 = 31 ("V"). For K the list is [10,11,31] with weights 1,2,3, so 31+22+30 = 83, and
        ' 83 Mod 47 = 36 ("-"). MakeCmmText returns "ABV-".
        For Each maxw As Integer In New Integer() {20, 15}
            Dim sum As Integer = 0
            Dim w As Integer = 1
            For i As Integer = vals.Count - 1 To 0 Step -1
                sum += vals(i) * w
                ' Weights run 1 to 20 for C and 1 to 15 for K, then restart at 1. K includes C
                ' because C is already in the list.
                w = If(w = maxw, 1, w + 1)
            Next
            vals.Add(sum Mod 47)
        Next
    End Sub

    ''' <summary>フルASCII の文字を値の並びにする(43=($) 44=(%) 45=(/) 46=(+))</summary>
    Private Shared Function to_values(ByVal msg As String) As List(Of Integer)
        Dim vals As New List(Of Integer)
        For Each ch As Char In msg
            Dim c As Integer = AscW(ch)
            ' Characters in CHARS are matched first, so space, $, /, + and % map to their own
            ' single values even where they fall inside a range below. The match is
            ' case-sensitive, so lowercase letters fall through.
            Dim idx As Integer = CHARS.IndexOf(ch)
            If idx >= 0 Then
                vals.Add(idx)
            ElseIf c = 0 Then
                vals.AddRange({44, 30})
            ElseIf c >= 1 AndAlso c <= 26 Then
                vals.AddRange({43, 10 + c - 1})
            ElseIf c >= 27 AndAlso c <= 31 Then
                vals.AddRange({44, 10 + c - 27})
            ElseIf (c >= 33 AndAlso c <= 44) OrElse c = 58 Then
                ' For example, "!" (33) becomes (/)A, and ":" (58) is special-cased to (/)Z.
                vals.AddRange({45, 10 + If(c = 58, 25, c - 33)})
            ElseIf c >= 59 AndAlso c <= 63 Then
                vals.AddRange({44, 15 + c - 59})
            ElseIf c = 64 Then
                vals.AddRange({44, 31})
            ElseIf c >= 91 AndAlso c <= 95 Then
                vals.AddRange({44, 20 + c - 91})
            ElseIf c = 96 Then
                vals.AddRange({44, 32})
            ElseIf c >= 97 AndAlso c <= 122 Then
                ' For example, "a" (97) becomes (+)A, i.e. values 46 and 10.
                vals.AddRange({46, 10 + c - 97})
            ElseIf c >= 123 AndAlso c <= 127 Then
                vals.AddRange({44, 25 + c - 123})
            Else
                ' Codes above 127, and any code no branch covers, reject the whole message.
                Return Nothing
            End If
        Next
        Return vals
    End Function
End Class
End Namespace
