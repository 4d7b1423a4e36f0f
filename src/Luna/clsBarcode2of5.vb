Option Strict On
Namespace Luna
''' <summary>
''' 2OF5(インダストリアル、マトリクス、インターリーブ)のパターン作成(公開規格)。
''' パターンの "1" は細、"2" は太のエレメントで、バーとスペースを交互に(バーから)並べる。
''' </summary>
Public Class clsBarcode2of5
    ''' <summary>数字 0～9 の 5 エレメント(N=細, W=太)</summary>
    Private Shared ReadOnly DIGITS() As String = {"NNWWN", "WNNNW", "NWNNW", "WWNNN", "NNWNW", "WNWNN", "NWWNN", "NNNWW", "WNNWN", "NWNWN"}

    ''' <summary>
    ''' sub3 が ":" のときはチェックデジット(モジュラス10/ウエイト3)を付ける。数字以外があれば ""。
    ''' </summary>
    Public Shared Function MakePattern(ByVal msg As String, ByVal type As clsLayoutField.enFieldBarcode2of5Type, ByVal sub3 As String) As String
        ' Empty text and any non-digit both give "".
        If msg.Length = 0 Then Return ""
        For Each ch As Char In msg
            If ch < "0"c OrElse ch > "9"c Then Return ""
        Next
        Dim txt As String = msg
        ' Worked example for "123". From the right: 3×3 + 2×1 + 1×3 = 14, and (10 − 4) Mod 10 = 6,
        ' giving "1236". The outer Mod 10 turns a sum ending in 0 into digit 0 rather than 10.
        If sub3 = ":" Then
            Dim sum As Integer = 0
            For i As Integer = 0 To txt.Length - 1
                ' 右端から奇数桁に 3 を掛ける
                sum += (AscW(txt(txt.Length - 1 - i)) - 48) * If(i Mod 2 = 0, 3, 1)
            Next
            txt &= ((10 - sum Mod 10) Mod 10).ToString
        End If
        Dim sb As New System.Text.StringBuilder
        Select Case type
            Case clsLayoutField.enFieldBarcode2of5Type.Interleaved
                ' 2桁ずつ、1桁目をバー、2桁目をスペースに交互に置く
                If txt.Length Mod 2 = 1 Then txt = "0" & txt
                sb.Append("1111")
                For i As Integer = 0 To txt.Length - 1 Step 2
                    ' The first digit of each pair sets the five bar widths and the second sets
                    ' the five space widths, giving b0 s0 b1 s1 and so on.
                    Dim b As String = DIGITS(AscW(txt(i)) - 48), s As String = DIGITS(AscW(txt(i + 1)) - 48)
                    For k As Integer = 0 To 4
                        sb.Append(b(k)).Append(s(k))
                    Next
                Next
                sb.Append("WNN")
            Case clsLayoutField.enFieldBarcode2of5Type.Matrix
                ' 1文字は バー/スペース/バー/スペース/バー、文字の間は細スペース
                sb.Append("WNNNN")
                For Each ch As Char In txt
                    sb.Append("N").Append(DIGITS(AscW(ch) - 48))
                Next
                sb.Append("NWNNNN")
            ' Any type other than Interleaved and Matrix is drawn this way.
            Case Else
                ' インダストリアル: 5本のバーで1文字、スペースはすべて細
                sb.Append("WNWNN")
                For Each ch As Char In txt
                    For Each e As Char In DIGITS(AscW(ch) - 48)
                        ' Each digit element becomes a bar preceded by a narrow space, so a digit
                        ' is ten elements.
                        sb.Append("N").Append(e)
                    Next
                Next
                sb.Append("NWNNNW")
        End Select
        ' The interleaved start "1111" is already in digits, so only N and W need replacing.
        Return sb.ToString.Replace("N", "1").Replace("W", "2")
    End Function
End Class
End Namespace
