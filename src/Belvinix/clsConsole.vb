' Opens a console window for debug output in a windowed program. ConsoleOpen allocates a console
' and sets its window and buffer size. It then wraps the standard output handle in a Shift_JIS
' StreamWriter, makes that writer Console.Out, and routes Debug output to it through a trace
' listener. ConsoleVisible turns True only when every step succeeds; any exception is swallowed
' and leaves it False.
Imports System
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO

Namespace Luna
''' <summary>
''' システムコンソールを開く
''' </summary>
''' <remarks></remarks>
Public Class clsConsole
    'コンソールを作成する
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)> _
    Private Shared Function GetStdHandle(nStdHandle As Integer) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)> _
    Private Shared Function AllocConsole() As Boolean
    End Function

    Private Const STD_OUTPUT_HANDLE As Integer = -11
    Const MY_CODE_PAGE As Integer = 437

    ''' <summary>
    ''' デバック用コンソールを開く
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub ConsoleOpen()

        Try
            '開く
            AllocConsole()
            'コンソールサイズと、スクロールバーの幅を調整
            Console.SetWindowSize(132, 25)
            ' A 5000-line buffer behind the 25-line window gives the console its scrollback.
            Console.SetBufferSize(132, 5000)


            ' 標準出力のハンドルを取得する
            Dim hStdOut = clsConsole.GetStdHandle(STD_OUTPUT_HANDLE)

            ' Shift_JISでコンソールに出力するStreamWriterを作成する
            Dim safeFileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(hStdOut, True)
            Dim fs = New FileStream(safeFileHandle, FileAccess.Write)
            Dim enc = Encoding.GetEncoding("shift_jis")
            Dim standardOutput = New StreamWriter(fs, enc)
            ' AutoFlush makes each Console write appear at once instead of waiting in the writer's
            ' buffer.
            standardOutput.AutoFlush = True
            Console.SetOut(standardOutput)

            ' Console.Out is the Shift_JIS writer at this point, so Debug messages use the same
            ' encoding; each call adds one more listener, so calling twice prints every Debug line
            ' twice.
            Debug.Listeners.Add(New TextWriterTraceListener(Console.Out))

            ConsoleVisible = True

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' コンソールは開かれている
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property ConsoleVisible() As Boolean = False

End Class
End Namespace
