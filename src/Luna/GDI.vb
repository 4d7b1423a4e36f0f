' Collects the Win32 GDI and user32 interop this program uses: constants, structures laid out to
' match native memory, P/Invoke declarations for device contexts, drawing, text measurement,
' fonts, paths and printing, and two managed helpers. The class holds no fields; every handle
' travels as an IntPtr that the caller owns. Pens, brushes and fonts made here are selected into a
' DC with SelectObject, and the handle it returns is reselected before the new object is passed to
' DeleteObject. Printing runs StartDoc, then StartPage and EndPage for each page, then EndDoc, or
' AbortDoc on failure.
Namespace Luna
Public Class GDI

    ''' <summary>
    ''' Values for SetBkMode: TRANSPARENT leaves the pixels behind text glyphs untouched, while
    ''' OPAQUE fills them with the SetBkColor color first.
    ''' </summary>
    Public Const TRANSPARENT As Integer = 1
    Public Const OPAQUE As Integer = 2
    ''' <summary>
    ''' Mapping modes for SetMapMode. In MM_TEXT one logical unit is one device pixel with y growing
    ''' downward; in MM_LOMETRIC a unit is 0.1 mm with y growing upward.
    ''' </summary>
    Public Const MM_TEXT As Integer = 1
    Public Const MM_LOMETRIC As Integer = 2
    Public Const MM_ISOTROPIC As Integer = 7
    Public Const MM_ANISOTROPIC As Integer = 8


    ''' <summary>
    ''' DrawText format bits, combined with Or. DT_LEFT and DT_TOP are zero, so they are the
    ''' defaults. DT_VCENTER and DT_BOTTOM take effect only together with DT_SINGLELINE; for example
    ''' DT_CENTER Or DT_VCENTER Or DT_SINGLELINE gives &amp;H25. With DT_CALCRECT, DrawText draws
    ''' nothing and only grows the ByRef rectangle to fit the text.
    ''' </summary>
    Public Const DT_LEFT As UInteger = &H0
    Public Const DT_CENTER As UInteger = &H1
    Public Const DT_RIGHT As UInteger = &H2
    Public Const DT_TOP As UInteger = &H0
    Public Const DT_VCENTER As UInteger = &H4
    Public Const DT_BOTTOM As UInteger = &H8
    Public Const DT_SINGLELINE As UInteger = &H20
    Public Const DT_WORDBREAK As UInteger = &H10
    Public Const DT_NOPREFIX As UInteger = &H800
    Public Const DT_CALCRECT As UInteger = &H400

    ''' <summary>
    ''' Makes GetGlyphIndices write &amp;HFFFF for characters the selected font has no glyph for.
    ''' </summary>
    Public Const GGI_MARK_NONEXISTING_GLYPHS As UInteger = &H1
    ''' <summary>
    ''' Flags for AddFontResourceEx: FR_PRIVATE keeps the font to this process and FR_NOT_ENUM hides
    ''' it from enumeration. RemoveFontResourceEx needs the same flags the font was added with.
    ''' </summary>
    Public Const FR_PRIVATE As Long = &H10
    Public Const FR_NOT_ENUM As Long = &H20
    ''' <summary>
    ''' BI_RGB marks uncompressed pixel data in biCompression. DIB_PAL_COLORS makes the color table
    ''' hold palette indices instead of RGB values.
    ''' </summary>
    Public Const BI_RGB As Integer = 0
    Public Const DIB_RGB_COLORS As Integer = 0     ' color table in RGBs
    Public Const DIB_PAL_COLORS As Integer = 1
    ''' <summary>
    ''' Values for the font description fields: FW_DONTCARE lets the mapper choose the weight,
    ''' OUT_TT_PRECIS prefers TrueType outlines, and DEFAULT_PITCH accepts any pitch.
    ''' </summary>
    Public Const FW_DONTCARE As Integer = 0, OUT_TT_PRECIS As Byte = 4, ANTIALIASED_QUALITY As Byte = 4, DEFAULT_PITCH As Byte = 0




#Region "Structures"

    ''' <summary>
    ''' Explicit offsets reproduce the native 40-byte header, with the last field at 36 plus 4
    ''' bytes. Set biSize to 40 before any call. A positive biHeight describes a bottom-up bitmap
    ''' and a negative one a top-down bitmap.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Explicit)>
    Public Structure BITMAPINFOHEADER
        <Runtime.InteropServices.FieldOffset(0)>
        Public biSize As Integer '; // @4
        <Runtime.InteropServices.FieldOffset(4)>
        Public biWidth As Integer '; // @4
        <Runtime.InteropServices.FieldOffset(8)>
        Public biHeight As Integer '; // @4
        <Runtime.InteropServices.FieldOffset(12)>
        Public biPlanes As Short '; // @2
        <Runtime.InteropServices.FieldOffset(14)>
        Public biBitCount As Short '; // @2
        <Runtime.InteropServices.FieldOffset(16)>
        Public biCompression As Integer '; // @4
        <Runtime.InteropServices.FieldOffset(20)>
        Public biSizeImage As Integer '; // @4
        <Runtime.InteropServices.FieldOffset(24)>
        Public biXPelsperMeter As Integer '; // @4
        <Runtime.InteropServices.FieldOffset(28)>
        Public biYPelsPerMeter As Integer '; // @4
        <Runtime.InteropServices.FieldOffset(32)>
        Public biClrUsed As Integer '; // @4
        <Runtime.InteropServices.FieldOffset(36)>
        Public biClrImportant As Integer '; // @4
    End Structure

    ''' <summary>
    ''' Pack 1 keeps the header at 14 bytes. Default alignment would put 2 padding bytes after
    ''' bfType and shift bfSize to offset 4, so the struct would no longer match the bytes of a .bmp
    ''' file.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, pack:=1)>
    Public Structure BITMAPFILEHEADER
        Public bfType As UInt16         ' 00-01 
        Public bfSize As UInt32         ' 02-05 
        Public bfReserved1 As UInt16    ' 06-07 
        Public bfReserved2 As UInt16    ' 08-09 
        Public bfOffBits As UInt32      ' 10-13
    End Structure

    ''' <summary>
    ''' One Integer stands in for the four color bytes. In little-endian memory those bytes are
    ''' blue, green, red, reserved, so the value is R&lt;&lt;16 Or G&lt;&lt;8 Or B. Pure red is
    ''' &amp;HFF0000 here but &amp;HFF as a COLORREF from ColorToCOLORREF.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, pack:=4)>
    Public Structure RGBQUAD
        Public rgb As Integer
    End Structure

    ''' <summary>
    ''' The ByValArray of size 1 marshals the header followed by exactly one inline color entry, not
    ''' an array pointer. BI_RGB data of more than 8 bits per pixel with biClrUsed 0 needs no color
    ''' table, so that single entry is not read.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, pack:=4)>
    Public Structure BITMAPINFO
        Public bmiHeader As BITMAPINFOHEADER
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=1)>
        Public bmiCollors0() As RGBQUAD
    End Structure

    ''' <summary>
    ''' Header plus two inline color entries, the table size of a 1-bit bitmap. GetDIBits takes this
    ''' type, and for a monochrome request it writes the bitmap's two colors into bmiCollors0 and
    ''' bmiCollors1.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, pack:=4)>
    Public Structure BITMAPINFO_BW
        Public bmiHeader As BITMAPINFOHEADER
        Public bmiCollors0 As RGBQUAD
        Public bmiCollors1 As RGBQUAD
    End Structure


    ''' <summary>
    ''' Unicode marshalling makes each ByValTStr name a fixed buffer of WCHARs. A DEVMODE sent to
    ''' CreateDC or ResetDC is read only for the members whose bits are set in dmFields.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)> _
    Public Structure DEVMODE
        ''' <summary>
        ''' Character counts of the fixed name buffers. Marshalling cuts longer strings to fit, and
        ''' the terminating null takes one of those characters.
        ''' </summary>
        Public Const CCHDEVICENAME As Integer = 32
        Public Const CCHFORMNAME As Integer = 32
        ''' <summary>
        ''' Values for dmOrientation; DMORIENT_PORTAIT is spelled as declared.
        ''' </summary>
        Public Const DMORIENT_PORTAIT As Short = 1
        Public Const DMORIENT_LANDSCAPE As Short = 2
        <Runtime.InteropServices.MarshalAsAttribute(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=DEVMODE.CCHDEVICENAME)> _
        Public dmDeviceName As String
        Public dmSpecVersion As Int16
        Public dmDriverVersion As Int16
        Public dmSize As Int16
        Public dmDriverExtra As Int16
        ''' <summary>
        ''' Bits for dmFields, one for each member that carries a value. Changing orientation and
        ''' copy count means setting Orientation Or Copies, which is &amp;H101.
        ''' </summary>
        <Flags>
        Public Enum DM As Integer
            Orientation = &H1
            PaperSize = &H2
            PaperLength = &H4
            PaperWidth = &H8
            Scale = &H10
            Position = &H20
            NUP = &H40
            DisplayOrientation = &H80
            Copies = &H100
            DefaultSource = &H200
            PrintQuality = &H400
            Color = &H800
            Duplex = &H1000
            YResolution = &H2000
            TTOption = &H4000
            Collate = &H8000
            FormName = &H10000
            LogPixels = &H20000
            BitsPerPixel = &H40000
            PelsWidth = &H80000
            PelsHeight = &H100000
            DisplayFlags = &H200000
            DisplayFrequency = &H400000
            ICMMethod = &H800000
            ICMIntent = &H1000000
            MediaType = &H2000000
            DitherType = &H4000000
            PanningWidth = &H8000000
            PanningHeight = &H10000000
            DisplayFixedOutput = &H20000000
        End Enum
        Public dmFields As DM

        Public dmOrientation As Int16
        Public dmPaperSize As Int16
        Public dmPaperLength As Int16
        Public dmPaperWidth As Int16
        Public dmScale As Int16
        Public dmCopies As Int16
        Public dmDefaultSource As Int16
        Public dmPrintQuality As Int16
        Public dmColor As Int16
        Public dmDuplex As Int16
        Public dmYResolution As Int16
        Public dmTTOption As Int16
        Public dmCollate As Int16
        <Runtime.InteropServices.MarshalAsAttribute(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=DEVMODE.CCHFORMNAME)> _
        Public dmFormName As String
        Public dmLogPixels As Int16
        Public dmBitsPerPel As Int32
        Public dmPelsWidth As Int32
        Public dmPelsHeight As Int32
        Public dmDisplayFlags As Int32
        Public dmDisplayFrequency As Int32
        Public dmICMMethod As Int32
        Public dmICMIntent As Int32
        Public dmMediaType As Int32
        Public dmDitherType As Int32
        Public dmReserved1 As Int32
        Public dmReserved2 As Int32
        Public dmPanningWidth As Int32
        Public dmPanningHeight As Int32
        Public dmPositionX As Int32
        Public dmPositionY As Int32
    End Structure

    ''' <summary>
    ''' Job description for StartDoc. cbSize must hold the marshalled size of this structure. Each
    ''' string is passed as a pointer to a UTF-16 string, and a Nothing pOutputFile sends output to
    ''' the device itself.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Public Structure DOCINFO
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.I4)>
        Public cbSize As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)>
        Public pDocName As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)>
        Public pOutputFile As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)>
        Public pDataType As String
    End Structure


    ''' <summary>
    ''' Styles for CreatePen, cast to Integer. The dashed and dotted styles keep their pattern only
    ''' at width 1. PS_NULL draws nothing, which is useful for filling shapes without an outline.
    ''' </summary>
    Public Enum PenStyle As Integer
        PS_SOLID = 0
        PS_DASH = 1       '/* -------  */
        PS_DOT = 2        '/* .......  */
        PS_DASHDOT = 3    '/* _._._._  */
        PS_DASHDOTDOT = 4 '/* _.._.._  */

        PS_NULL = 5
        PS_INSIDEFRAME = 6
        PS_USERSTYLE = 7
        PS_ALTERNATE = 8
    End Enum

    ''' <summary>
    ''' Mix modes for SetROP2, which combine pen color with destination pixels. R2_COPYPEN is the
    ''' default. With R2_XORPEN, drawing the same line twice restores the original pixels, so a
    ''' temporary outline can be erased by redrawing it.
    ''' </summary>
    Public Enum Rop2 As Integer
        R2_BLACK = 1
        R2_NOTMERGEPEN = 2
        R2_MASKNOTPEN = 3
        R2_NOTCOPYPEN = 4
        R2_MASKPENNOT = 5
        R2_NOT = 6
        R2_XORPEN = 7
        R2_NOTMASKPEN = 8
        R2_MASKPEN = 9
        R2_NOTXORPEN = 10
        R2_NOP = 11
        R2_MERGENOTPEN = 12
        R2_COPYPEN = 13
        R2_MERGEPENNOT = 14
        R2_MERGEPEN = 15
        R2_WHITE = 16
    End Enum

    ''' <summary>
    ''' Raster operations for BitBlt and StretchDIBits, which combine the source, the destination
    ''' and the selected brush as each existing comment states.
    ''' </summary>
    Public Enum ROP As UInteger
        SRCCOPY = &HCC0020      'dest = source
        SRCPAINT = &HEE0086     'dest = source OR dest
        SRCAND = &H8800C6       'dest = source AND dest
        SRCINVERT = &H660046    'dest = source XOR dest
        SRCERASE = &H440328     'dest = source AND (NOT dest )
        NOTSRCCOPY = &H330008   'dest = (NOT source)
        NOTSRCERASE = &H1100A6  'dest = (NOT src) AND (NOT dest)
        MERGECOPY = &HC000CA    'dest = (source AND pattern)
        MERGEPAINT = &HBB0226   'dest = (NOT source) OR dest
        PATCOPY = &HF00021      'dest = pattern
        PATPAINT = &HFB0A09     'dest = DPSnoo
        PATINVERT = &H5A0049    'dest = pattern XOR dest
        DSTINVERT = &H550009    'dest = (NOT dest)
        BLACKNESS = &H42        'dest = BLACK
        WHITENESS = &HFF0062    'dest = WHITE
    End Enum

    ''' <summary>
    ''' Indexes for GetStockObject, cast to Integer. Stock handles belong to the system, so they can
    ''' be selected into a DC freely but are never passed to DeleteObject. HOLLOW_BRUSH is the same
    ''' object as NULL_BRUSH.
    ''' </summary>
    Public Enum StockObjects As Integer
        WHITE_BRUSH = 0
        LTGRAY_BRUSH = 1
        GRAY_BRUSH = 2
        DKGRAY_BRUSH = 3
        BLACK_BRUSH = 4
        NULL_BRUSH = 5
        HOLLOW_BRUSH = NULL_BRUSH
        WHITE_PEN = 6
        BLACK_PEN = 7
        NULL_PEN = 8
        OEM_FIXED_FONT = 10
        ANSI_FIXED_FONT = 11
        ANSI_VAR_FONT = 12
        SYSTEM_FONT = 13
        DEVICE_DEFAULT_FONT = 14
        DEFAULT_PALETTE = 15
        SYSTEM_FIXED_FONT = 16
        DEFAULT_GUI_FONT = 17
        DC_BRUSH = 18
        DC_PEN = 19
    End Enum

    ''' <summary>
    ''' Option bits for GetCharacterPlacement, combined with Or.
    ''' </summary>
    <Flags()> _
    Public Enum GCPFlags As UInteger
        GCP_DBCS = &H1
        GCP_REORDER = &H2
        GCP_USEKERNING = &H8
        GCP_GLYPHSHAPE = &H10
        GCP_LIGATE = &H20
        GCP_DIACRITIC = &H100
        GCP_KASHIDA = &H400
        GCP_ERROR = &H8000
        GCP_JUSTIFY = &H10000
        GCP_CLASSIN = &H80000
        GCP_MAXEXTENT = &H100000
        GCP_JUSTIFYIN = &H200000
        GCP_DISPLAYZWG = &H400000
        GCP_SYMSWAPOFF = &H800000
        GCP_NUMERICOVERRIDE = &H1000000
        GCP_NEUTRALOVERRIDE = &H2000000
        GCP_NUMERICSLATIN = &H4000000
        GCP_NUMERICSLOCAL = &H8000000
    End Enum

    ''' <summary>
    ''' In/out block for GetCharacterPlacement. Set lStructSize to its marshalled size. Each IntPtr
    ''' is either IntPtr.Zero, when that output is not wanted, or an unmanaged buffer the caller
    ''' allocates and frees. nGlyphs goes in as the capacity of those buffers and comes back as the
    ''' count written, and nMaxFit returns how many characters fit.
    ''' </summary>
    Public Structure GCP_RESULTS
        Public lStructSize As Integer
        Public lpOutString As IntPtr
        Public lpOrder As IntPtr
        Public lpDX As IntPtr
        Public lpCaretPos As IntPtr
        Public lpClass As IntPtr
        Public lpGlyphs As IntPtr
        Public nGlyphs As Integer
        Public nMaxFit As Integer
    End Structure


#End Region

#Region "WINAPI Declarations"

    ''' <summary>
    ''' For a printer, lpszDriver can be Nothing and lpszDevice holds the printer name. lpInitData
    ''' points at a marshalled DEVMODE, or is IntPtr.Zero for the driver defaults. A DC made here is
    ''' released with DeleteDC.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)> _
    Public Shared Function CreateDC(lpszDriver As String, lpszDevice As String, lpszOutput As String, lpInitData As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Applies a new DEVMODE to an existing DC, for example a different orientation. Call it
    ''' between pages, outside StartPage and EndPage.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function ResetDC(hdc As IntPtr, lpInitData As IntPtr) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function DeleteDC(hdc As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The new memory DC starts with a 1x1 monochrome bitmap selected, so a bitmap must be selected
    ''' into it before drawing gives a usable picture. IntPtr.Zero makes it compatible with the
    ''' screen.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function CreateCompatibleDC(hDC As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Returns the previous mode so a caller can restore it.
    ''' </summary>
    Declare Function SetMapMode Lib "gdi32.dll" (ByVal hDc As IntPtr, ByVal fnMapMode As Integer) As IntPtr

    ''' <summary>
    ''' Draws from the current position set by MoveToEx up to, but not including, the end point, and
    ''' then moves the current position there.
    ''' </summary>
    Declare Function LineTo Lib "gdi32.dll" Alias "LineTo" (ByVal hDC As IntPtr, ByVal pX As Integer, ByVal pY As Integer) As Boolean

    ''' <summary>
    ''' Outlines with the selected pen and fills with the selected brush; the right and bottom edges
    ''' are exclusive.
    ''' </summary>
    Declare Function Rectangle Lib "gdi32.dll" (ByVal hDC As IntPtr, _
            ByVal pLeft As Integer, _
            ByVal pTop As Integer, _
            ByVal pRight As Integer, _
            ByVal pBottom As Integer) As Boolean

    ''' <summary>
    ''' The native call reads the structure's four Integer fields as left, top, right, bottom. The
    ''' brush does not have to be selected into the DC, and FillRect does not delete it.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Public Shared Function FillRect(hDC As IntPtr, ByRef rct As Drawing.Rectangle, hBrsh As IntPtr) As Boolean
    End Function


    ''' <summary>
    ''' Both take a COLORREF such as ColorToCOLORREF returns. The returned handle belongs to the
    ''' caller: deselect it, then pass it to DeleteObject.
    ''' </summary>
    Declare Function CreatePen Lib "gdi32.dll" (ByVal penstyle As Integer, ByVal penwidth As Integer, ByVal pencolor As Integer) As IntPtr
    Declare Function CreateSolidBrush Lib "gdi32.dll" Alias "CreateSolidBrush" (ByVal color As Integer) As IntPtr

    ''' <summary>
    ''' Takes a Rop2 value and returns the previous mode.
    ''' </summary>
    Declare Function SetROP2 Lib "gdi32.dll" (ByVal hDC As IntPtr, ByVal nDrawMode As Integer) As IntPtr

    ''' <summary>
    ''' Sets the current position used by LineTo and writes the old one into lpPoint.
    ''' </summary>
    Declare Function MoveToEx Lib "gdi32.dll" (ByVal hDC As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByRef lpPoint As System.Drawing.Point) As Boolean

    ''' <summary>
    ''' The DC keeps its own copy of the region, so the caller still deletes its handle. IntPtr.Zero
    ''' removes clipping.
    ''' </summary>
    Declare Function SelectClipRgn Lib "gdi32.dll" Alias "SelectClipRgn" (ByVal hDC As IntPtr, ByVal hrgn As IntPtr) As IntPtr
    ''' <summary>
    ''' Returns the object of the same kind that was selected before; keep it and reselect it before
    ''' deleting the object selected now.
    ''' </summary>
    Declare Function SelectObject Lib "gdi32.dll" Alias "SelectObject" (ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
    ''' <summary>
    ''' An object that is still selected into a DC cannot be deleted.
    ''' </summary>
    Declare Function DeleteObject Lib "gdi32.dll" Alias "DeleteObject" (ByVal hObject As IntPtr) As IntPtr

    Declare Function GetStockObject Lib "gdi32.dll" (ByVal fnObject As Integer) As IntPtr

    ''' <summary>
    ''' Hit tests against a region, such as one made by PathToRegion.
    ''' </summary>
    Declare Function PtInRegion Lib "gdi32.dll" Alias "PtInRegion" (ByVal hRgn As IntPtr, ByVal X As Integer, ByVal Y As Integer) As Boolean
    Declare Function RectInRegion Lib "gdi32.dll" Alias "RectInRegion" (ByVal hRgn As IntPtr, ByRef rct As Drawing.Rectangle) As Boolean

    ''' <summary>
    ''' The bitmap must not be selected into any DC during this call. lpvBits needs cScanLines rows,
    ''' each padded to 4 bytes: ((width * bits + 31) \ 32) * 4, so a 1-bit row 100 pixels wide takes
    ''' 16 bytes. Returns the number of lines copied, or 0 on failure.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function GetDIBits(hdc As IntPtr, hbmp As IntPtr, uStartScan As UInt32, cScanLines As UInt32, <Runtime.InteropServices.Out> lpvBits() As Byte, ByRef lpbmi As BITMAPINFO_BW, uUsage As UInt32) As Integer
    End Function

    ''' <summary>
    ''' Copies a block from hdcSrc, combining it with the destination by dwRop. Coordinates are in
    ''' logical units of each DC.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function BitBlt(hdc As IntPtr, nXDest As Int32, nYDest As Int32, nWidth As Int32, nHeight As Int32, hdcSrc As IntPtr, nXSrc As Int32, nYSrc As Int32, dwRop As ROP) As Boolean
    End Function

    ''' <summary>
    ''' lpBits points at unmanaged pixel data laid out as lpBitsInfo describes. For a bottom-up DIB,
    ''' YSrc is counted from the bottom row. Returns the number of scan lines copied.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function StretchDIBits(hdc As IntPtr, XDest As Integer, YDest As Integer, nDestWidth As Integer, nDestHeight As Integer, _
                                         XSrc As Integer, YSrc As Integer, nSrcWidth As Integer, nSrcHeight As Integer, _
                                         lpBits As IntPtr, ByRef lpBitsInfo As BITMAPINFO, iUsage As UInt32, dwRop As ROP) As IntPtr

    End Function

    ''' <summary>
    ''' The HFONT returned must be selected into a DC to take effect, and the caller deletes it
    ''' after deselecting it.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)> _
    Public Shared Function CreateFontIndirect(ByRef lplf As clsFont.LOGFONT) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function GetTextCharset(hDC As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Draws charCount characters at (x, y) using the DC's current font, text color and background
    ''' mode.
    ''' </summary>
    Declare Auto Function TextOut Lib "gdi32.dll" (ByVal hDC As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal textstring As String, ByVal charCount As Integer) As Boolean

    ''' <summary>
    ''' The rectangle is ByRef so DT_CALCRECT can return the measured bounds in it. An nCount of -1
    ''' measures the whole string.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)> _
    Public Shared Function DrawText(hDc As IntPtr, lpString As String, nCount As Integer, ByRef lpRect As Drawing.Rectangle, uFormat As UInteger) As Integer
    End Function


    ''' <summary>
    ''' Each setter returns the previous value so state can be restored after drawing.
    ''' </summary>
    Declare Function SetTextColor Lib "gdi32.dll" (ByVal hDC As IntPtr, ByVal color As Integer) As IntPtr
    Declare Function SetBkColor Lib "gdi32.dll" (ByVal hDC As IntPtr, ByVal color As Integer) As IntPtr
    Declare Function SetBkMode Lib "gdi32.dll" (ByVal hDC As IntPtr, ByVal bkmode As Integer) As IntPtr

    ''' <summary>
    ''' Writes the width and height of the first cbString characters, in the current font and
    ''' logical units.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)> _
    Public Shared Function GetTextExtentPoint32(hDC As IntPtr, lpString As String, cbString As Integer, ByRef lpSize As Drawing.Size) As IntPtr
    End Function

    ''' <summary>
    ''' Counts in lpnFit how many characters fit within nMaxExtent and fills alpDx with running
    ''' widths. alpDx must hold cchString entries or be Nothing. For widths 5, 6 and 7 it holds 5,
    ''' 11, 18, and with nMaxExtent 12, lpnFit is 2.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)> _
    Public Shared Function GetTextExtentExPoint(hDC As IntPtr, lpszStr As String, cchString As Integer, nMaxExtent As Integer, ByRef lpnFit As Integer, alpDx() As Integer, ByRef lpSize As Drawing.Size) As Integer
    End Function

    ''' <summary>
    ''' Adds the given spacing after each character and returns the previous setting.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function SetTextCharacterExtra(hDC As IntPtr, nCharExtra As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' pgi must have room for c entries; glyph lookup uses the font selected into the DC.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)> _
    Public Shared Function GetGlyphIndices(hDC As IntPtr, lpString As String, c As Int32, pgi() As UInt16, fl As UInt32) As UInteger
    End Function

    ''' <summary>
    ''' GCP_RESULTS is ByRef so nGlyphs and nMaxFit come back updated. On success the return packs
    ''' the width in the low word and the height in the high word.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)> _
    Public Shared Function GetCharacterPlacement(hdc As IntPtr, lpString As String, nCount As Integer, nMaxExtent As Integer, ByRef lpResult As GCP_RESULTS, dwFlags As GCPFlags) As UInteger
    End Function

    ''' <summary>
    ''' A dwTable of 0 reads from the start of the font file. Calling with lpvBuffer Nothing and
    ''' cbData 0 returns the size to allocate before a second call.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)> _
    Public Shared Function GetFontData(hDC As IntPtr, dwTable As UInt32, dwOffset As UInt32, lpvBuffer() As Byte, cbData As UInt32) As UInteger
    End Function

    ''' <summary>
    ''' Installs fonts from a font file image in memory for this process only, with pcFonts
    ''' receiving the count. The returned handle is what RemoveFontMemResourceEx later takes.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function AddFontMemResourceEx(lpFont As IntPtr, cbFont As Integer, pdv As IntPtr, ByRef pcFonts As UInt32) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function RemoveFontMemResourceEx(fh As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns the number of fonts added, zero on failure.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function AddFontResourceEx(lpszFilename As String, fl As UInteger, pdv As IntPtr) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function RemoveFontResourceEx(lpFileName As String, fl As UInteger, pdv As IntPtr) As Boolean
    End Function


    ''' <summary>
    ''' Drawing calls between BeginPath and EndPath build a path instead of painting.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function BeginPath(hdc As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function EndPath(hdc As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' StrokePath, StrokeAndFillPath and PathToRegion each consume the path ended by EndPath. The
    ''' region from PathToRegion belongs to the caller.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function StrokePath(hdc As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function StrokeAndFillPath(hdc As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function PathToRegion(hdc As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Writes the region's bounding box and returns the region's complexity, or 0 on error.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function GetRgnBox(rgn As IntPtr, ByRef rc As Drawing.Rectangle) As Integer
    End Function


    ''' <summary>
    ''' Returns a job identifier greater than zero, or a value of zero or less on failure.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode)> _
    Public Shared Function StartDoc(hdc As IntPtr, ByRef lpdi As DOCINFO) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function EndDoc(hdc As IntPtr) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function StartPage(hdc As IntPtr) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function EndPage(hdc As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Cancels the job in place of EndDoc after a failure.
    ''' </summary>
    <Runtime.InteropServices.DllImport("gdi32.dll")> _
    Public Shared Function AbortDoc(hdc As IntPtr) As IntPtr
    End Function

#End Region

    ''' <summary>
    ''' COLORREF keeps red in the low byte and blue in the third byte, and drops alpha. Each part is
    ''' at most 255, so the shifted values never overlap and + works like Or. FromArgb(255, 10, 20,
    ''' 30) gives 30&lt;&lt;16 + 20&lt;&lt;8 + 10 = 1,971,210, which is &amp;H1E140A.
    ''' </summary>
    Public Shared Function ColorToCOLORREF(c As System.Drawing.Color) As Integer
        Dim colref As Integer
        colref = (CInt(c.B) << 16) + (CInt(c.G) << 8) + CInt(c.R)
        Return colref
    End Function

    ''' <summary>
    ''' Turns a rectangle with negative width or height, such as one dragged up or to the left, into
    ''' one with the same edges and positive size by swapping those edges in FromLTRB. Rectangle(50,
    ''' 40, -30, -20) has Right 20 and Bottom 20, so it becomes X 20, Y 20, width 30, height 20.
    ''' Zero sizes are returned unchanged.
    ''' </summary>
    Public Shared Function RectNormalize(rct As System.Drawing.Rectangle) As System.Drawing.Rectangle
        If rct.Width < 0 Then
            If rct.Height < 0 Then
                Return Drawing.Rectangle.FromLTRB(rct.Right, rct.Bottom, rct.Left, rct.Top)
            Else
                Return Drawing.Rectangle.FromLTRB(rct.Right, rct.Top, rct.Left, rct.Bottom)
            End If
        Else
            If rct.Height < 0 Then
                Return Drawing.Rectangle.FromLTRB(rct.Left, rct.Bottom, rct.Right, rct.Top)
            Else
                Return rct
            End If
        End If
    End Function

End Class
End Namespace
