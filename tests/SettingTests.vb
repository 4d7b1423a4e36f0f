''' <summary>
''' Points XDG_CONFIG_HOME at a fresh temporary folder, then saves and reloads there: a setting
''' string, a form's placement and the printer offsets must come back equal, and a key never saved
''' yields the supplied default.
''' </summary>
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
        ' LoadFormInfo returns True when a placement was stored under that name, and fills back
        ' through its second argument.
        Assert.True(LunaSetting.LoadFormInfo("frmMain", back))
        Assert.Equal(New Drawing.Rectangle(10, 20, 300, 200), back.rect)
        Directory.Delete(home, True)
    End Sub

    ' 初回の起動でもプリンター設定の既定は設定フォルダを作って保存され、新しい設定に読み込まれる
    <Fact> Public Sub PrinterDefaultIsSavedOnAFreshHome()
        TestSettings.EnsureLoaded()
        Dim home As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home)
        Try
            Using info As New clsPrinterInfo
                info.OffsetX = 2.5F
                info.OffsetY = 1.5F
                info.SaveDefaultValue()
            End Using
            Using back As New clsPrinterInfo
                back.LoadDefaultValue()
                Assert.Equal(2.5F, back.OffsetX)
                Assert.Equal(1.5F, back.OffsetY)
            End Using
        Finally
            ' Resetting XDG_CONFIG_HOME in Finally keeps later tests away from a folder this test
            ' deletes, even when an assertion fails.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Nothing)
            If Directory.Exists(home) Then Directory.Delete(home, True)
        End Try
    End Sub
End Class
