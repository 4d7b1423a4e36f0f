Imports System.Drawing

Public Class TextLayoutTests
    ''' <summary>
    ''' Measures text in IPAGothic at a 20-unit character height on a bitmap's device context with a
    ''' line width of 100, collecting each character's rectangle in order; the Finally releases the
    ''' DC even if measuring throws.
    ''' </summary>
    Private Shared Function Layout(text As String, kinsoku As clsKinsoku.enKinsokuType) As List(Of clsMeasureCharacterRanges.stMeasureStringInfo)
        Dim chars As New List(Of clsMeasureCharacterRanges.stMeasureStringInfo)
        Using bmp As New Bitmap(400, 400), g As Graphics = Graphics.FromImage(bmp)
            Dim hdc As IntPtr = g.GetHdc()
            Try
            Dim lf As New clsFont.LOGFONT With {.lfHeight = -20, .lfWeight = 400, .lfCharSet = 1, .lfFaceName = "IPAGothic"}
            Dim hfont As IntPtr = GDI.CreateFontIndirect(lf)
            Dim old As IntPtr = GDI.SelectObject(hdc, hfont)
            Dim param As New Uniscribe.strUniscribeFormatInfo With {.width = 100, .kinsoku = New clsKinsoku(kinsoku), .itemize_header = ""}
            Dim m As New clsMeasureCharacterRanges(hdc, text, param)
            Dim ms As clsMeasureCharacterRanges.stMeasureStringInfo
            While m.GetChar(ms)
                chars.Add(ms)
            End While
            GDI.SelectObject(hdc, old)
            GDI.DeleteObject(hfont)
            Finally
                g.ReleaseHdc(hdc)
            End Try
        End Using
        Return chars
    End Function

    <Fact> Public Sub LinesWrapAtTheWidthAndKinsokuKeepsSmallKanaOffTheLineStart()
        Dim plain = Layout("あいうえおかきくけこッさ", clsKinsoku.enKinsokuType.No)
        Assert.Equal(12, plain.Count)
        ' About 20 units a character puts five on a 100-wide line, so index 5 starts line two and,
        ' with no kinsoku, index 10 (ッ) begins line three at the left edge.
        Assert.True(plain(4).rct.Right <= 100)
        Assert.True(plain(5).rct.Top > plain(4).rct.Top)
        Assert.Equal(plain(0).rct.Left, plain(10).rct.Left)
        Dim ja = Layout("あいうえおかきくけこッさ", clsKinsoku.enKinsokuType.JaJp)
        ' Under JaJp rules the small ッ may not begin a line, so it no longer sits at the left
        ' edge.
        Assert.NotEqual(ja(0).rct.Left, ja(10).rct.Left)
    End Sub

    ' a text field formatted while no layout hands a culture over, as when it is printed
    <Fact> Public Sub NumericFormatReadsTheTextWithoutAGivenCulture()
        Dim fmt As New clsLayoutFormat With {.TextFormat = clsLayoutFormat.enFormat.Comma}
        ' 1234.5 becomes 1,235, grouped and rounded to no decimals; non-numeric text comes back as
        ' it was.
        Assert.Equal("1,235", fmt.Format("1234.5"))
        Assert.Equal("abc", fmt.Format("abc"))
    End Sub
End Class
