' Shows a print dialog that edits the PrinterSettings of a caller-supplied PrintDocument in place:
' page range, print-to-file and printer choice. On load it seeds the page controls from those
' settings and fills the printer list, and selecting a printer applies any settings block saved
' earlier for it in setting_path. The Property button opens the driver's own settings window and,
' on OK, applies the result and saves it as a .DEV file that the next selection of that printer
' reads back. OK writes the range back and closes with DialogResult.OK; Cancel closes with
' DialogResult.Cancel, but printer and driver changes already applied stay on the document.
Imports System.Windows.Forms
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing

Namespace Luna
Public Class frmPrintDialog
    Inherits clsBaseForm
    ''' <summary>
    ''' Folder for saved .DEV files, set in Load before the printer list selection reads from it.
    ''' </summary>
    Dim setting_path As String = ""
    Const DEV_EXT As String = ".DEV"
    Const DEV_FOLDER As String = "Printer Settings"

    ''' <summary>
    ''' The caller sets this before showing the form; the dialog changes this object's
    ''' PrinterSettings directly, so the caller reads the choices back from the same object.
    ''' </summary>
    Public Property Document As Printing.PrintDocument
        Get
            Return _printDoc
        End Get
        Set(ByVal value As Printing.PrintDocument)
            _printDoc = value
        End Set
    End Property

    Private _printDoc As New PrintDocument

    Private Sub frmPrintDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Must come before the printer selection at the end of Load, which raises
        ' SelectedIndexChanged and reads saved settings from this folder.
        setting_path = clsFileName.MyDocumentsPath(DEV_FOLDER)

        rbAll.Checked = True
        numUDFrom.Enabled = False
        numUDTo.Enabled = False

        ' Limits are set before values because NumericUpDown rejects a Value outside Minimum to
        ' Maximum; a non-positive limit falls back to a default, so with MaximumPage 0 the range
        ' becomes 1 to 100.
        If _printDoc.PrinterSettings.MinimumPage > 0 Then
            numUDFrom.Minimum = _printDoc.PrinterSettings.MinimumPage
            numUDTo.Minimum = _printDoc.PrinterSettings.MinimumPage
        Else
            numUDFrom.Minimum = 1
            numUDTo.Minimum = 1
        End If

        If _printDoc.PrinterSettings.MaximumPage > 0 Then
            numUDFrom.Maximum = _printDoc.PrinterSettings.MaximumPage
            numUDTo.Maximum = _printDoc.PrinterSettings.MaximumPage
        Else
            numUDFrom.Maximum = 100
            numUDTo.Maximum = 100
        End If

        If _printDoc.PrinterSettings.FromPage > 0 Then
            numUDFrom.Value = _printDoc.PrinterSettings.FromPage
        Else
            numUDFrom.Value = 1
        End If

        If _printDoc.PrinterSettings.ToPage > 0 Then
            numUDTo.Value = _printDoc.PrinterSettings.ToPage
        Else
            numUDTo.Value = 1
        End If

        'プリンターの一覧を取得
        cbxPrinter.Items.Clear()
        ' IndexOf gives -1 when the document's printer is not in the list, which leaves nothing
        ' selected.
        cbxPrinter.Items.AddRange(clsPrinter.GetPrinterNames)

        '選択されているプリンターを取得
        cbxPrinter.SelectedIndex = cbxPrinter.Items.IndexOf(_printDoc.DefaultPageSettings.PrinterSettings.PrinterName)
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        ' Select Case True takes the first checked radio button; with From 5 and To 3 the page
        ' case shows a warning and exits before anything is written, so the dialog stays open.
        Select Case True
            Case rbAll.Checked
                _printDoc.PrinterSettings.PrintRange = Printing.PrintRange.AllPages
            Case rbCurrent.Checked
                _printDoc.PrinterSettings.PrintRange = Printing.PrintRange.CurrentPage
            Case rbPage.Checked
                'ページ指定のチェック
                If numUDFrom.Value > numUDTo.Value Then
                    MessageBox.Show(clsMessage.Text("ページの範囲を 開始 < 終了 となるように指定してください"), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                _printDoc.PrinterSettings.PrintRange = Printing.PrintRange.SomePages
                ' The Decimal control values are converted to Integer page numbers.
                _printDoc.PrinterSettings.FromPage = numUDFrom.Value
                _printDoc.PrinterSettings.ToPage = numUDTo.Value
        End Select
        _printDoc.PrinterSettings.PrintToFile = cbFile.Checked

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cbxPrinter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxPrinter.SelectedIndexChanged
        Dim printer As String = cbxPrinter.Text
        ' setting refers to the document's own PrinterSettings object, so each change below lands
        ' on _printDoc.
        Dim setting As Printing.PrinterSettings = _printDoc.PrinterSettings
        Dim h As IntPtr

        setting.PrinterName = printer
        ' The duplex and color checkboxes follow the capabilities of the newly named printer.
        cbDuplex.Enabled = setting.CanDuplex
        cbColor.Enabled = setting.SupportsColor

        h = LoadPrinterSetting(printer)
        If h <> IntPtr.Zero Then
            Try
                ' SetHdevmode reads the block during the call, so the unmanaged copy from
                ' LoadPrinterSetting is freed right after.
                setting.SetHdevmode(h)
                Marshal.FreeHGlobal(h)
            Catch ex As Exception
            End Try
        End If
        setting = Nothing
    End Sub
    Private Sub rbPage_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbPage.CheckedChanged
        ' ページ指定のときだけ範囲を入力できる
        numUDFrom.Enabled = rbPage.Checked
        numUDTo.Enabled = rbPage.Checked
    End Sub
    Private Sub cmdProperty_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProperty.Click
        '設定ウインドウを開いてPrinterSettingsに反映

        'デバイス名とIntPtr変数を定義
        Dim devMode, newDevMode As IntPtr
        ' Byte size of the settings block, from the size query with mode 0; both buffers are
        ' allocated at this size.
        Dim retDevMode As Integer
        Dim hPrinter As IntPtr = IntPtr.Zero

        devMode = IntPtr.Zero : newDevMode = IntPtr.Zero
        Try
            Dim deviceName As String = _printDoc.PrinterSettings.PrinterName
            ' Zero when nothing was saved for this printer; otherwise an unmanaged block that
            ' Finally frees.
            devMode = LoadPrinterSetting(deviceName)

            ' Exit Sub here still runs Finally, where freeing zero pointers has no effect.
            If Not API.OpenPrinter(deviceName, hPrinter, IntPtr.Zero) Then
                Exit Sub
            End If

            'デバイスコンテキストの取得に必要なバイト数を取得
            retDevMode = API.DocumentProperties(Me.Handle, hPrinter, deviceName, IntPtr.Zero, IntPtr.Zero, 0)
            If devMode = IntPtr.Zero Then
                ' 保存した設定がないときはドライバーの既定値(DM_OUT_BUFFER)から始める
                devMode = Marshal.AllocHGlobal(retDevMode)
                API.DocumentProperties(Me.Handle, hPrinter, deviceName, devMode, IntPtr.Zero, 2)
            End If

            ' The mode 14 call below combines 8 (read devMode as input), 4 (show the driver
            ' window) and 2 (write into newDevMode); a return of 1 means the user pressed OK, and
            ' any other value leaves the settings and the file unchanged.
            newDevMode = Marshal.AllocHGlobal(retDevMode)

            '概観表示設定ウインドウを開く
            If API.DocumentProperties(Me.Handle, hPrinter, deviceName, newDevMode, devMode, 14) = 1 Then
                '新しいデバイスコンテキストをPrinterSettingsに設定する
                _printDoc.PrinterSettings.SetHdevmode(newDevMode)
                'プリンター設定をファイルに保存
                Dim arr(retDevMode - 1) As Byte
                ' These bytes are what LoadPrinterSetting reads back unchanged on the next
                ' selection of this printer.
                Runtime.InteropServices.Marshal.Copy(newDevMode, arr, 0, retDevMode)
                If Not IO.Directory.Exists(setting_path) Then
                    IO.Directory.CreateDirectory(setting_path)
                End If

                ' A network printer's "\\server\name" is kept as one file name in the folder.
                Dim path As String = IO.Path.Combine(setting_path, clsFileName.RemoveInvalidChar(deviceName) & DEV_EXT)
                ' FileMode.Create replaces an earlier file saved for the same printer.
                Using fs As New FileStream(path, FileMode.Create, FileAccess.Write)
                    fs.Write(arr, 0, arr.Length)
                    fs.Close()
                End Using
            End If
        Catch ex As Exception
        Finally
            Marshal.FreeHGlobal(devMode)
            Marshal.FreeHGlobal(newDevMode)
            '必ずClosePrinterでグローバルメモリを解放する必要がある
            API.ClosePrinter(hPrinter)
        End Try

    End Sub

    ''' <summary>
    ''' Returns an unmanaged copy of a saved settings file, or IntPtr.Zero when there is none or
    ''' reading fails; the caller owns the block and must free it with FreeHGlobal.
    ''' </summary>
    Private Function LoadPrinterSetting(ByVal printerName As String) As IntPtr
        Dim h As IntPtr = IntPtr.Zero
        Dim path As String

        ' A name without an extension maps to a file in setting_path, so "Office Printer" becomes
        ' setting_path\Office Printer.DEV; a name that has one, such as "C:\saved\a.DEV", is used
        ' as the path itself.
        If IO.Path.GetExtension(printerName).Length = 0 Then
            path = IO.Path.Combine(setting_path, clsFileName.RemoveInvalidChar(printerName) & DEV_EXT)
        Else
            path = printerName
        End If

        '前回保存した設定を読む
        Try
            If File.Exists(path) Then
                Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
                    Dim arr(CInt(fs.Length - 1)) As Byte
                    fs.Read(arr, 0, CInt(fs.Length))
                    h = Marshal.AllocHGlobal(arr.Length)
                    Marshal.Copy(arr, 0, h, arr.Length)
                    fs.Close()
                End Using
            End If
        Catch ex As Exception
        End Try
        Return h
    End Function
End Class
End Namespace
