''' <summary>
''' Checks clsKinsoku's line-break rules. IsHeaderChar marks the characters kept off a line start
''' and IsTrailerChar those kept off a line end, and custom header characters combine with the
''' chosen rule type.
''' </summary>
Public Class KinsokuTests
    <Fact> Public Sub JapaneseRulesKeepClosingMarksOffTheLineStart()
        Dim k As New clsKinsoku(clsKinsoku.enKinsokuType.JaJp)
        Assert.True(k.IsHeaderChar("。"))
        Assert.True(k.IsHeaderChar("ッ"))
        Assert.False(k.IsHeaderChar("あ"))
        ' The ASCII pair follows the same rule as the Japanese brackets: the closing > is kept off
        ' a line start and the opening < is not.
        Assert.True(k.IsHeaderChar(">"))
        Assert.False(k.IsHeaderChar("<"))
        Assert.True(k.IsTrailerChar("「"))
        Assert.False(k.IsTrailerChar("」"))
        Assert.True(k.IsOverTrailChar("、"))
    End Sub

    <Fact> Public Sub CustomSetsStandAloneAndNoneForbidsNothing()
        Dim k As New clsKinsoku(clsKinsoku.enKinsokuType.Custom)
        k.AddCustomHeader = "#"
        Assert.True(k.IsHeaderChar("#"))
        Assert.False(k.IsHeaderChar("。"))
        ' Custom header characters stay in effect after switching to JaJp, while type No turns off
        ' even the built-in set.
        k.Type = clsKinsoku.enKinsokuType.JaJp
        Assert.True(k.IsHeaderChar("#"))
        k.Type = clsKinsoku.enKinsokuType.No
        Assert.False(k.IsHeaderChar("。"))
    End Sub
End Class
