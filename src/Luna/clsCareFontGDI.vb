Namespace Luna
''' <summary>
''' 洗濯絵文字フォント(GDIフォント)の一覧と文字群
''' </summary>
''' <remarks>洗濯絵文字フォントは記号を英数字の位置に収めたフォント</remarks>
Public Class clsCareFontGDI

    ''' <summary>
    ''' インストールされている洗濯絵文字フォントの名前
    ''' </summary>
    Public Shared Function FontNames() As List(Of String)
        Dim names As New List(Of String)
        ' InstalledFontCollection is disposable, and Using releases it once the names are copied
        ' out.
        Using fc As New Drawing.Text.InstalledFontCollection
            For Each ff As FontFamily In fc.Families
                ' ToUpper makes the "CARE" match case-insensitive, while "洗濯" is matched as a
                ' plain substring.
                If ff.Name.Contains("洗濯") OrElse ff.Name.ToUpper.Contains("CARE") Then names.Add(ff.Name)
            Next
        End Using
        Return names
    End Function

    ''' <summary>
    ''' フォントが持つ文字群(並び順が画像の番号)
    ''' </summary>
    Public Shared Function FontChars(ByVal fname As String) As String
        ' fname is only checked for empty. Any non-empty name gets the same characters.
        If String.IsNullOrEmpty(fname) Then Return ""
        Dim sb As New System.Text.StringBuilder
        ' Printable ASCII without space, 94 characters: "!" is image 0 and "~" is image 93.
        For c As Integer = &H21 To &H7E
            sb.Append(ChrW(c))
        Next
        Return sb.ToString
    End Function

End Class
End Namespace
