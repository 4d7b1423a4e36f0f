Namespace Luna
''' <summary>
''' CMM プリンターへのコマンドの出力先。出力先名がパスならそのファイル (デバイスファイル) に、
''' そうでなければその名前の Windows プリンターのスプーラーに RAW で書き込む
''' </summary>
Public Class clsPrinterCmmDevice
    Implements IDisposable

    ''' <summary>
    ''' Used only as the spooler document name in StartDoc.
    ''' </summary>
    Private mprinter_name As String
    Private mdevice_name As String
    Private mstream As IO.FileStream = Nothing
    ''' <summary>
    ''' After Open gets past its try block, only one of mstream (path target) and mhprinter (spooler
    ''' target) is set; Send, EndDoc and Close branch on which one is.
    ''' </summary>
    Private mhprinter As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' True from StartDoc until EndDoc; for a file target it only tracks that state, as no spooler
    ''' call is made.
    ''' </summary>
    Private mdoc_open As Boolean = False
    Private mlast_error As String = ""

    ''' <param name="printer_name">CMM の機種名 (文書名に使う)</param>
    ''' <param name="device_name">出力先 (ファイルパス、デバイスファイル、Windows のプリンター名)</param>
    Public Sub New(ByVal printer_name As String, ByVal device_name As String)
        mprinter_name = printer_name
        mdevice_name = device_name
    End Sub

    Private Function is_path() As Boolean
        ' A name counts as a path when it is rooted or contains any slash or backslash, e.g.
        ' "/dev/usb/lp0" or "out\cmd.bin"; a bare name such as "lp0" goes to the spooler.
        Return IO.Path.IsPathRooted(mdevice_name) OrElse mdevice_name.IndexOfAny({"/"c, "\"c}) >= 0
    End Function

    ''' <summary>出力先を開き、最初の文書を開始する</summary>
    Public Function Open() As Boolean
        Try
            If is_path() Then
                ' Append adds to the end of an existing file instead of replacing it, and creates
                ' the file if it is missing.
                mstream = New IO.FileStream(mdevice_name, IO.FileMode.Append, IO.FileAccess.Write)
            ElseIf Not API.OpenPrinter(mdevice_name, mhprinter, IntPtr.Zero) Then
                ' Win32Exception with no arguments takes the last Win32 error, so its message says
                ' why OpenPrinter failed; the catch below puts it into mlast_error.
                Throw New System.ComponentModel.Win32Exception()
            End If
        Catch ex As Exception
            mlast_error = String.Format(clsMessage.Text("出力先 {0} を開けません"), mdevice_name) & vbCrLf & ex.Message
            Return False
        End Try
        ' Only reached when the target opened; if StartDoc fails the target stays open, so Close
        ' is still needed.
        Return StartDoc()
    End Function

    Public Function GetLastError() As String
        Return mlast_error
    End Function

    Public Function StartDoc() As Boolean
        ' Only a spooler handle needs StartDocPrinter; a second call while a document is open just
        ' returns True.
        If mhprinter <> IntPtr.Zero AndAlso Not mdoc_open Then
            Dim di As New API.DOC_INFO_1
            di.pDocName = mprinter_name
            ' RAW makes the spooler pass the bytes to the printer unchanged, so the CMM commands
            ' are not rendered by a driver.
            di.pDatatype = "RAW"
            If API.StartDocPrinter(mhprinter, 1, di) = 0 Then
                mlast_error = New System.ComponentModel.Win32Exception().Message
                Return False
            End If
        End If
        mdoc_open = True
        Return True
    End Function

    ''' <summary>data(offset) から count バイト (-1 は最後まで) を送る</summary>
    Public Function Send(ByVal data() As Byte, ByVal offset As Integer, ByVal count As Integer) As Boolean
        ' Any negative count means from offset to the end, e.g. 100 bytes with offset 10 sends 90
        ' bytes.
        If count < 0 Then count = data.Length - offset
        Try
            ' With neither target open nothing is written and True is still returned.
            If mstream IsNot Nothing Then
                mstream.Write(data, offset, count)
            ElseIf mhprinter <> IntPtr.Zero Then
                ' WritePrinter is called here with an array and a length only, so the slice
                ' starting at offset is copied to its own buffer first.
                Dim buf(count - 1) As Byte
                Array.Copy(data, offset, buf, 0, count)
                Dim written As Integer
                ' A partial write, where written is less than count, is reported as a failure in
                ' the same way as a False return.
                If Not API.WritePrinter(mhprinter, buf, count, written) OrElse written <> count Then
                    Throw New System.ComponentModel.Win32Exception()
                End If
            End If
        Catch ex As Exception
            mlast_error = ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Sub EndDoc()
        If mdoc_open Then
            ' The stream is only flushed, not closed, so StartDoc can begin another document on
            ' the same stream.
            If mstream IsNot Nothing Then mstream.Flush()
            If mhprinter <> IntPtr.Zero Then API.EndDocPrinter(mhprinter)
            mdoc_open = False
        End If
    End Sub

    ''' <summary>
    ''' Ends any open document before releasing the target, and clears the fields so a second Close
    ''' or Dispose does nothing.
    ''' </summary>
    Public Sub Close()
        EndDoc()
        If mstream IsNot Nothing Then
            mstream.Close()
            mstream = Nothing
        End If
        If mhprinter <> IntPtr.Zero Then
            API.ClosePrinter(mhprinter)
            mhprinter = IntPtr.Zero
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    ''' <summary>
    ''' USB 接続のプリンターのデバイスファイル (/dev/usb/lp*) を list に加え、list の件数を返す
    ''' </summary>
    Public Shared Function UsbDeviceList(ByVal list As List(Of String)) As Integer
        ' Only adds entries and never clears list, so the returned count includes items the caller
        ' put in before; without /dev/usb the list is unchanged.
        If IO.Directory.Exists("/dev/usb") Then list.AddRange(IO.Directory.GetFiles("/dev/usb", "lp*"))
        Return list.Count
    End Function

End Class
End Namespace
