' The program loads its settings once at start; the tests do the same. Mono's first PrintDocument
' (clsLabel makes one) fails when made on two threads at once, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestSettings
    Private mloaded As Boolean
    Sub EnsureLoaded()
        If Not mloaded Then LunaSetting.SettingLoad()
        mloaded = True
    End Sub
End Module
