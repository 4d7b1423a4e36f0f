Public Class SettingTests
    <Fact> Public Sub SettingsAndFormPlacesSurviveSaveAndLoad()
        Dim home As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home)
        Assert.StartsWith(home, LunaSetting.UserFolderName())
        LunaSetting.SettingLoad()
        LunaSetting.ItemString("taxRate") = "10"
        Dim info As New LunaSetting.tFormInfo With {.name = "frmMain", .state = Windows.Forms.FormWindowState.Normal, .rect = New Drawing.Rectangle(10, 20, 300, 200)}
        LunaSetting.SaveFormInfo("frmMain", info)
        LunaSetting.SettingSave()
        LunaSetting.SettingLoad()
        Assert.Equal("10", LunaSetting.ItemString("taxRate"))
        Assert.Equal("8", LunaSetting.ItemString("taxType", "8"))
        Dim back As LunaSetting.tFormInfo
        Assert.True(LunaSetting.LoadFormInfo("frmMain", back))
        Assert.Equal(New Drawing.Rectangle(10, 20, 300, 200), back.rect)
        Directory.Delete(home, True)
    End Sub
End Class
