' Reports on the file of the assembly this code runs in: its version resource and its last-write
' time on disk, both read afresh from the assembly's location at each call.
Namespace Luna
''' <summary>
''' 本ライブラリの情報クラス
''' </summary>
''' <remarks></remarks>
Public Class clsLibInfo

    Public Sub New()

    End Sub
    ''' <summary>
    ''' DLLのバージョンを取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetVersion() As System.Diagnostics.FileVersionInfo
        Return System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
    End Function
    ''' <summary>
    ''' ビルド時刻を取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFileTime() As System.DateTime
        ' File.GetLastWriteTime gives local time, and it reflects the last write of the file,
        ' which a copy or reinstall can change.
        Return System.IO.File.GetLastWriteTime(System.Reflection.Assembly.GetExecutingAssembly.Location)
    End Function
End Class
End Namespace
