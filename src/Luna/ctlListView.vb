Option Explicit On
Option Strict On

Namespace Luna

  ''' <summary>
  ''' クラス名ListViewを継承
  ''' </summary>
  Public Class ctlListView
    Inherits ListView


    ''' <summary>
    ''' ListViewの表示をスムーズ化
    ''' (listViewの表示がちらつく場合にtrueにする。標準はfalse)
    ''' </summary>
    Public Sub New()
      MyBase.New()
      ' Double buffering draws off-screen first, so repaints do not flicker.
      Me.DoubleBuffered = True
    End Sub

  End Class

End Namespace
