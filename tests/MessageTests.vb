''' <summary>
''' Saves a message table with a source column and an en-US/en-GB column, reloads it, and checks
''' lookups: the matching culture gives its text, unknown keys and unlisted cultures give the key
''' back, a padded key still matches, and clsMessage.Text can turn \n into CRLF.
''' </summary>
Public Class MessageTests
    <Fact> Public Sub TableGivesTheCultureTextAndTheSourceWhereItHasNone()
        Dim t As New clsMessageTable
        t.Cultures = New String() {"", "en-US,en-GB"}
        t.Add("保存", New String() {"保存", "Save"})
        Dim fn As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".msgx")
        Assert.True(t.Save(fn))
        Dim r As New clsMessageTable
        Assert.True(r.Load(fn))
        File.Delete(fn)
        r.DefaultCulture = "en-GB"
        Assert.Equal("Save", r.Text("保存"))
        Assert.Equal("削除", r.Text("削除"))
        r.DefaultCulture = "en-AU"
        Assert.Equal("保存", r.Text("保存"))
        Assert.Equal("Save", r.Search(" 保存 ", "en-US"))
        Assert.Equal("印刷", clsMessage.Text("印刷"))
        Assert.Equal("a" & vbCrLf & "b", clsMessage.Text("a\nb", True))
    End Sub
End Class
