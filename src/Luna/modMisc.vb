Namespace Luna
''' <summary>
''' 共通の補助関数
''' </summary>
Public Module modMisc

    ''' <summary>
    ''' 色の名前(既知の色名、または Color.Name の16進 ARGB)から色を得る
    ''' </summary>
    Public Function ColorFromNameEx(ByVal name As String) As Color
        If String.IsNullOrEmpty(name) Then Return Color.Empty
        Dim c As Color = Color.FromName(name)
        If c.IsKnownColor Then Return c
        Dim argb As Integer
        ' Parses the hex form that Color.Name gives for unnamed colours, such as ff336699 for an
        ' opaque colour. A parsed 0 is treated as no colour and gives Color.Empty.
        If Integer.TryParse(name, Globalization.NumberStyles.HexNumber, Nothing, argb) AndAlso argb <> 0 Then
            Return Color.FromArgb(argb)
        End If
        Return Color.Empty
    End Function

End Module
End Namespace
