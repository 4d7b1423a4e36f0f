Namespace LunaLib.Win32.Util

''' <summary>SetBkMode の背景モード</summary>
Public Enum BackgroundMode As Integer
    ''' <summary>
    ''' As with Win32 TRANSPARENT, text drawing leaves the background behind the glyphs unpainted.
    ''' </summary>
    TRANSPARENT = 1
End Enum

''' <summary>SetMapMode のマッピングモード</summary>
Public Enum MapMode As Integer
    ''' <summary>
    ''' As with Win32 MM_TEXT, one logical unit is one device pixel and y grows downward.
    ''' </summary>
    TEXT = 1
End Enum

''' <summary>DrawText の書式フラグ</summary>
<Flags()>
Public Enum DrawTextFormatFlags As UInteger
    ''' <summary>
    ''' DT_LEFT is zero, so it cannot be tested with And. Left alignment is simply the absence of
    ''' DT_CENTER and DT_RIGHT.
    ''' </summary>
    DT_LEFT = &H0
    DT_CENTER = &H1
    DT_RIGHT = &H2
    ''' <summary>
    ''' As in Win32 DrawText, DT_VCENTER and DT_BOTTOM take effect only together with DT_SINGLELINE.
    ''' </summary>
    DT_VCENTER = &H4
    DT_BOTTOM = &H8
    DT_WORDBREAK = &H10
    DT_SINGLELINE = &H20
    ''' <summary>
    ''' Measures only: DrawText widens or heightens the rectangle to fit the text and draws nothing.
    ''' </summary>
    DT_CALCRECT = &H400
    DT_NOPREFIX = &H800
End Enum

''' <summary>LOGFONT.lfCharSet</summary>
Public Enum FontCharSet As Byte
    [DEFAULT] = 1
End Enum

''' <summary>LOGFONT.lfOutPrecision</summary>
Public Enum FontPrecision As Byte
    OUT_TT_PRECIS = 4
End Enum

''' <summary>LOGFONT.lfClipPrecision</summary>
Public Enum FontClipPrecision As Byte
    CLIP_DEFAULT_PRECIS = 0
End Enum

End Namespace
