Namespace Luna
''' <summary>
''' winspool / shell32 / user32 の宣言。文字列は Unicode (W 版) で渡す
''' </summary>
Public Class API

    ''' <summary>
    ''' For SHGetFileInfo, SHGFI_TYPENAME asks for the type description in szTypeName.
    ''' SHGFI_USEFILEATTRIBUTES makes the call work from the path's extension and the given
    ''' attributes without opening the file. Together (&amp;H410) they give a type name even for a
    ''' path that does not exist.
    ''' </summary>
    Public Const SHGFI_TYPENAME As Integer = &H400
    Public Const SHGFI_USEFILEATTRIBUTES As Integer = &H10

    ''' <summary>
    ''' Mirrors the Win32 PRINTER_INFO_2 layout field for field, so the order must not change.
    ''' GetPrinter with Level 2 fills an unmanaged buffer that is read into this structure. The
    ''' string fields point into that same buffer, so it must stay allocated until the read is done.
    ''' </summary>
    <Serializable, Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Public Structure PRINTER_INFO_2
        Public pServerName As String
        Public pPrinterName As String
        Public pShareName As String
        Public pPortName As String
        Public pDriverName As String
        Public pComment As String
        Public pLocation As String
        ''' <summary>
        ''' Points to a DEVMODE inside the buffer filled by GetPrinter, not to memory owned
        ''' separately.
        ''' </summary>
        Public pDevMode As IntPtr
        Public pSepFile As String
        Public pPrintProcessor As String
        Public pDatatype As String
        Public pParameters As String
        Public pSecurityDescriptor As IntPtr
        Public Attributes As Integer
        Public Priority As Integer
        Public DefaultPriority As Integer
        Public StartTime As Integer
        Public UntilTime As Integer
        Public Status As Integer
        Public cJobs As Integer
        Public AveragePPM As Integer
    End Structure

    ''' <summary>
    ''' With the Unicode charset each string marshals as a pointer to a wide string. A pOutputFile
    ''' of Nothing marshals as null, so the job goes to the printer's own port.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Public Structure DOC_INFO_1
        Public pDocName As String
        Public pOutputFile As String
        Public pDatatype As String
    End Structure

    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Public Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As Integer
        ''' <summary>
        ''' SizeConst 260 and 80 match the fixed WCHAR arrays of the Win32 structure. Pass
        ''' Marshal.SizeOf of this structure as cbFileInfo.
        ''' </summary>
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szDisplayName As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=80)>
        Public szTypeName As String
    End Structure

    ''' <summary>
    ''' On True, phPrinter holds a handle that must be released with ClosePrinter. On False,
    ''' Marshal.GetLastWin32Error gives the reason, because SetLastError is on.
    ''' </summary>
    <Runtime.InteropServices.DllImport("winspool.drv", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
    Public Shared Function OpenPrinter(pPrinterName As String, ByRef phPrinter As IntPtr, pDefault As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("winspool.drv", SetLastError:=True)>
    Public Shared Function ClosePrinter(hPrinter As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' fMode 0 はバッファサイズを返す。DM_OUT_BUFFER(2) / DM_IN_PROMPT(4) / DM_IN_BUFFER(8) の組合せ
    ''' </summary>
    <Runtime.InteropServices.DllImport("winspool.drv", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
    Public Shared Function DocumentProperties(hWnd As IntPtr, hPrinter As IntPtr, pDeviceName As String, pDevModeOutput As IntPtr, pDevModeInput As IntPtr, fMode As Integer) As Integer
    End Function

    ''' <summary>
    ''' Called twice: first with cbBuf 0 to learn the size in pcbNeeded (that call returns False),
    ''' then with a buffer of that size.
    ''' </summary>
    <Runtime.InteropServices.DllImport("winspool.drv", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
    Public Shared Function GetPrinter(hPrinter As IntPtr, Level As Integer, pPrinter As IntPtr, cbBuf As Integer, ByRef pcbNeeded As Integer) As Boolean
    End Function

    ''' <summary>Level 1 (DOC_INFO_1)。戻り値 0 は失敗</summary>
    <Runtime.InteropServices.DllImport("winspool.drv", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
    Public Shared Function StartDocPrinter(hPrinter As IntPtr, Level As Integer, ByRef pDocInfo As DOC_INFO_1) As Integer
    End Function

    ''' <summary>
    ''' Valid only between StartDocPrinter and EndDocPrinter. pcWritten reports the bytes accepted,
    ''' which can be fewer than cbBuf.
    ''' </summary>
    <Runtime.InteropServices.DllImport("winspool.drv", SetLastError:=True)>
    Public Shared Function WritePrinter(hPrinter As IntPtr, pBuf As Byte(), cbBuf As Integer, ByRef pcWritten As Integer) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("winspool.drv", SetLastError:=True)>
    Public Shared Function EndDocPrinter(hPrinter As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("shell32.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Public Shared Function SHGetFileInfo(pszPath As String, dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, cbFileInfo As Integer, uFlags As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Queues the message and returns at once, without waiting for the target window to handle it.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Public Shared Function PostMessage(hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
    End Function

End Class
End Namespace
